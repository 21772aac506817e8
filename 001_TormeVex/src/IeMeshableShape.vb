Imports MainClassLibrary
''' <summary>
''' A shape that the mesher can read as a closed polygon of fence points.
''' </summary>
Public Interface IeMeshableShape
    Inherits IeShape

    ReadOnly Property FencePointCount As Integer
    ReadOnly Property FencePoints As ReadOnlyList(Of Vector2d)
    ReadOnly Property PointsCounterClockwise As Boolean

End Interface
