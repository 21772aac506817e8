Imports MainClassLibrary
''' <summary>
''' Vertices are identified by their Vector2d position, not by index.
''' </summary>
Public Interface IeArcData
    Inherits IePointList

#Region "'           Accessible Shared Methods"

#End Region

    ''' <summary>
    ''' Adds arcData to the specified point in the list.
    ''' </summary>
    ''' <param name="p">A Vector2d that specifies which vertex.</param>
    ''' <param name="ad">The ArcData.</param>
    Sub AddArcData(p As Vector2d, ad As ArcData)

    ''' <summary>
    ''' Determines if current location is arc.
    ''' </summary>
    ''' <param name="point">A Vector2d</param>
    ''' <returns>True if current location has arcData, else false.</returns>
    Function IsArcVertex(point As Vector2d) As Boolean

End Interface
