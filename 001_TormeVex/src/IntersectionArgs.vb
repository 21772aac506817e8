' Holds the geometry of one entity segment: a line by two points, a circle by center and radius,
' or an arc by center, radius, start and sweep angles. Alongside it is a SnapSet flagged
' ExtendedIntersection for the entity it came from. One of the three Set methods fills it, and
' Clear empties it. Transform rewrites it in place between outer and block-local coordinates, so a
' stored segment stays comparable with the current query as block references are entered and left.
Imports MainClassLibrary

Public Class IntersectionArgs
   ''' <summary>
   ''' Stays None, the enum's default, until a Set method runs, and Clear returns it to None.
   ''' Callers test for None to tell whether any segment is held.
   ''' </summary>
   Private lSegmentType As SegmentTypeEnum
   Private lPoint0 As New Vector2d
   Private lPoint1 As New Vector2d
   Private lOnSegmentOption As OnSegmentOptionEnum
   Private lRadius As Double
   Private lSnapSet As SnapSet
   Private lStartAngle As Double
   Private lSweepAngle As Double
   '
   Public ReadOnly Property SegmentType() As SegmentTypeEnum
      Get
         Return lSegmentType
      End Get
   End Property
   '
   Public ReadOnly Property OnSegmentOption() As OnSegmentOptionEnum
      Get
         Return lOnSegmentOption
      End Get
   End Property
   '
   Public ReadOnly Property Point0() As Vector2d
      Get
         Return lPoint0
      End Get
   End Property

   Public ReadOnly Property Point1() As Vector2d
      Get
         Return lPoint1
      End Get
   End Property

   Public ReadOnly Property Radius() As Double
      Get
         Return lRadius
      End Get
   End Property

   Public ReadOnly Property SnapSet() As SnapSet
      Get
         Return lSnapSet
      End Get
   End Property

   Public ReadOnly Property StartAngle() As Double
      Get
         Return lStartAngle
      End Get
   End Property

   Public ReadOnly Property SweepAngle() As Double
      Get
         Return lSweepAngle
      End Get
   End Property

   Public Sub Clear()
      lSegmentType = SegmentTypeEnum.None
      lPoint0 = Nothing
      lPoint1 = Nothing
      lRadius = 0
      lSnapSet = Nothing
   End Sub

   Public Sub SetArcArgs(ByVal sc As SnapConstraint, ByVal entity As eEntity,
                         ByVal currentPoint As Vector2d, ByVal center As Vector2d,
                         ByVal radius As Double, ByVal startAngle As Double,
                         ByVal sweepangle As Double, ByVal onsegmentOption As OnSegmentOptionEnum)
      lSegmentType = SegmentTypeEnum.Arc
      lOnSegmentOption = onsegmentOption
      ' For arcs and circles Point0 holds the center and Point1 stays Nothing; only lines use both
      ' points. The fields keep the Vector2d references passed in.
      lPoint0 = center
      lPoint1 = Nothing
      lRadius = radius
      lStartAngle = startAngle
      lSweepAngle = sweepangle
      lSnapSet = New SnapSet(sc, SnapFlagsEnum.ExtendedIntersection,
                             currentPoint, entity)
   End Sub

   Public Sub SetCircleArgs(ByVal sc As SnapConstraint, ByVal entity As eEntity,
                            ByVal currentPoint As Vector2d, ByVal center As Vector2d,
                            ByVal radius As Double)
      lSegmentType = SegmentTypeEnum.Circle
      ' Circles have no partial extent, so OnSegmentOption takes whichever member has value 0.
      lOnSegmentOption = CType(0, OnSegmentOptionEnum)
      lPoint0 = center
      lPoint1 = Nothing
      lRadius = radius
      lSnapSet = New SnapSet(sc, SnapFlagsEnum.ExtendedIntersection,
                                 currentPoint, entity)
   End Sub

   Public Sub SetLineArgs(ByVal sc As SnapConstraint, ByVal entity As eEntity,
                          ByVal currentPoint As Vector2d, ByVal point0 As Vector2d,
                          ByVal point1 As Vector2d, ByVal onSegmentOption As OnSegmentOptionEnum)
      lSegmentType = SegmentTypeEnum.Line
      lOnSegmentOption = onSegmentOption
      lPoint0 = point0
      lPoint1 = point1
      ' Lines carry no radius, so 0 replaces any radius left from an earlier arc or circle.
      lRadius = 0
      lSnapSet = New SnapSet(sc, SnapFlagsEnum.ExtendedIntersection,
                             currentPoint, entity)
   End Sub

   Public Sub Transform(ByVal t As TransformProvider, ByVal invert As Boolean)
      ' Arcs go through one overload that takes center, radius and both angles together, because a
      ' rotation or mirror in the transform changes the angles as well as the center. The results
      ' are written back into the same fields.
      If lSegmentType = IntersectionArgs.SegmentTypeEnum.Arc Then
         If invert = True Then
            TransformProvider.FromLocal(t, lPoint0, lRadius, lStartAngle, lSweepAngle,
                                        lPoint0, lRadius, lStartAngle, lSweepAngle)
         Else
            TransformProvider.ToLocal(t, lPoint0, lRadius, lStartAngle, lSweepAngle,
                                      lPoint0, lRadius, lStartAngle, lSweepAngle)
         End If
      Else
         ' invert True maps block-local values back out with FromLocal, and False maps them inward
         ' with ToLocal. Points are null-guarded because circles have no Point1 and cleared args
         ' hold neither point.
         If invert = True Then
            If lPoint0 IsNot Nothing Then lPoint0 = TransformProvider.FromLocal(t, lPoint0)
            If lPoint1 IsNot Nothing Then lPoint1 = TransformProvider.FromLocal(t, lPoint1)
            lRadius = TransformProvider.FromLocal(t, lRadius)
         Else
            If lPoint0 IsNot Nothing Then lPoint0 = TransformProvider.ToLocal(t, lPoint0)
            If lPoint1 IsNot Nothing Then lPoint1 = TransformProvider.ToLocal(t, lPoint1)
            lRadius = TransformProvider.ToLocal(t, lRadius)
         End If
      End If
   End Sub
   '
   Public Enum SegmentTypeEnum
      None
      Line
      Arc
      Circle
   End Enum

End Class
