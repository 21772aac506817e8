Imports MainClassLibrary
''' <summary>
''' AddPoint and InsertPoint take their arguments ByRef, so an implementer may change the caller's
''' point or index variables. InsertPoint at index 0 puts the point at the start of the list.
''' </summary>
Public Interface IePointList
    Inherits IeEntity

#Region "Ienumerator"

#End Region

#Region "Public Properties"
    ReadOnly Property PointCount As Integer
    ReadOnly Property Points As ReadOnlyList(Of Vector2d)

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Adds point to the end of the existing list.
    ''' </summary>
    ''' <param name="point">The point to add to the list.</param>
    Function AddPoint(ByRef point As Vector2d) As Boolean

    ''' <summary>
    ''' Adds a range of points to the current list.
    ''' </summary>
    ''' <param name="points">An IList of Vector2d.</param>
    Function AddPointRange(points As IList(Of Vector2d)) As Boolean

    ''' <summary>
    ''' Empties the list. Arc data tied to vertices depends on the implementer.
    ''' </summary>
    Sub ClearPoints()

    ''' <summary>
    ''' Gets the closest segment using Vector2d Midpoint as reference.
    ''' </summary>
    ''' <returns>The index of the next point in the segment that is closest to 'point'.</returns>
    Function GetClosestSegment(point As Vector2d) As Integer

    ''' <summary>
    ''' Inserts a point just before 'index' may add point at beginning of list as long as index >= 0.
    ''' </summary>
    ''' <param name="point">The Vector2d point to insert.</param>
    ''' <param name="index">The location to insert.</param>
    ''' <returns>True if able to insert.  False if not.</returns>
    Function InsertPoint(ByRef point As Vector2d, ByRef index As Integer) As Boolean

    ''' <summary>
    ''' The point to remove is identified by its value, not its position in the list.
    ''' </summary>
    Function RemovePoint(point As Vector2d) As Boolean

#End Region

End Interface
