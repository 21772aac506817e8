' Holds a segment's two endpoints, which the constructor sets once and the properties expose
' read-only; because Vector2d is a class, the endpoints are shared references, not copies.
Imports MainClassLibrary

Public Structure LineSegment

#Region "  Fields"
  Private lPoint0 As Vector2d
  Private lPoint1 As Vector2d
#End Region  ' Fields

#Region "  Constructors"
  Sub New(point0 As Vector2d, point1 As Vector2d)
    lPoint0 = point0
    lPoint1 = point1
  End Sub
#End Region  ' Constructors

#Region "  Properties"
  ReadOnly Property Point0 As Vector2d
    Get
      Return lPoint0
    End Get
  End Property

  ReadOnly Property Point1 As Vector2d
    Get
      Return lPoint1
    End Get
  End Property
#End Region  ' Properties

End Structure
