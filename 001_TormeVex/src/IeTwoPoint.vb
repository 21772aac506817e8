Imports MainClassLibrary
''' <summary>
''' An entity defined by a start point and an end point.
''' </summary>
Public Interface IeTwoPoint
    Inherits IeEntity

    ReadOnly Property Point0 As Vector2d
    ReadOnly Property Point1 As Vector2d

End Interface
