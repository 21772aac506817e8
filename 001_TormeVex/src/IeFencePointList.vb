Imports MainClassLibrary
''' <summary>
''' A point list drawn through fence points, the points that lie on the drawn line (for example
''' the points computed along arcs or spline segments).
''' </summary>
Public Interface IeFencePointList
    Inherits IePointList

    ReadOnly Property FencePointCount As Integer
    ReadOnly Property FencePoints As ReadOnlyList(Of Vector2d)

End Interface
