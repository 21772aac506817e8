Imports System.Drawing.Drawing2D
Imports MainClassLibrary

''' <summary>
''' Holds the three defining points (Point0, Grip, Point1) and the values Update derives from them:
''' center, radius, start and sweep angles, midpoint and whether the points form a line.
''' </summary>
Public Class ArcData
  Private lStartAngle As Double

  Private lCenter As New Vector2d(0, 0)

  Private lGrip As Vector2d

  Private lIsLine As Boolean

  Private lMidpoint As New Vector2d

  Private lPoint0 As Vector2d

  Private lPoint1 As Vector2d

  Private lRadius As Double = 0

  Private lSweepAngle As Double

  ''' <summary>
  ''' Shared scratch outputs for ToPCS. Every AddToPath call on any instance overwrites them, so
  ''' read them only right after the call that filled them.
  ''' </summary>
  Private Shared lPCSBox As System.Drawing.RectangleF

  Private Shared lPCSStartAngle As Single

  Private Shared lPCSSweepAngle As Single

  Public Sub New()
  End Sub

  Public ReadOnly Property Center() As Vector2d
    Get
      Return lCenter.Clone
    End Get
  End Property

  Public ReadOnly Property Grip() As Vector2d
    Get
      Return lGrip
    End Get
  End Property

  Public ReadOnly Property IsLine() As Boolean
    Get
      Return lIsLine
    End Get
  End Property

  ''' <summary>
  ''' An imaginary grip in the exact middle of the arc.
  ''' </summary>
  Public ReadOnly Property Midpoint() As Vector2d
    Get
      Return lMidpoint.Clone
    End Get
  End Property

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

  Public Shared Sub AddToPath(ByVal a As ArcData, ByVal pth As GraphicsPath, ByVal t As ITransformPCS)
    If a.lIsLine Then GoTo DoLine
    If a.lRadius = 0 Then GoTo DoLine
    ' An arc shorter than one PCS unit is drawn as its chord. For example, radius 10 and sweep
    ' 0.05 give an arc length of 0.5 model units, which is tested after conversion to PCS.
    If Math.Abs(t.ToPCS(a.lRadius * a.lSweepAngle)) < 1 Then GoTo DoLine

    'Do an arc:
    Call t.ToPCS(a.Center, a.Radius, a.StartAngle, a.SweepAngle, lPCSBox, lPCSStartAngle, lPCSSweepAngle)
    pth.AddArc(lPCSBox, lPCSStartAngle, lPCSSweepAngle)
    Exit Sub

DoLine:
    'Do a line:
    Call t.ToPCS(a.Center, a.Radius, a.StartAngle, a.SweepAngle, lPCSBox, lPCSStartAngle, lPCSSweepAngle)
    pth.AddLine(t.ToPCS(a.lPoint0), t.ToPCS(a.lPoint1))
  End Sub

  ''' <summary>
  ''' Returns the arc data for the argument eArc.
  ''' </summary>
  ''' <returns>
  ''' A new valid ArcData.
  ''' </returns>
  Public Shared Function FromArc(e As eArc) As ArcData
    ' Update is not run here. The derived values are taken from the eArc as they stand, so they
    ' must already agree with its points.
    Dim ad = New ArcData
    ad.lStartAngle = e.StartAngle
    Vector2d.Assign(e.Center, ad.lCenter)
    ad.lGrip = e.Grip
    ad.lIsLine = e.IsLine
    Vector2d.Assign(e.MidPoint, ad.lMidpoint)
    ad.lPoint0 = e.Point0
    ad.lPoint1 = e.Point1
    ad.lRadius = e.Radius
    ad.lSweepAngle = e.SweepAngle
    Return ad
  End Function

  ''' <summary>
  ''' Returns true if the point range selects the argument ArcData.
  ''' </summary>
  Public Shared Function Selects(ByVal a As ArcData, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
    If a.IsLine Then
      ' Tolerance 1e-6 applies to both segments, and only hits within both segments count.
      Return Vector2d.Intersection(a.Point0, a.Point1, OnSegmentOptionEnum.IncludingEnds, point0, point1, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) = IntersectionResult.Point
    Else
      Dim ar() As Vector2d = Nothing
      ' The pick segment is first intersected with the full circle, then each hit is kept only if
      ' it lies within the arc's angular span.
      If Vector2d.Intersection(point0, point1, a.Center, a.Radius, _
        OnSegmentOptionEnum.IncludingEnds, ar, 0.000001) = IntersectionResult.Point Then
        For Each v As Vector2d In ar
          If Vector2d.OnArc(v, a.Center, a.Radius, a.StartAngle, a.SweepAngle, False, Nothing, 0.000001, 0.000001) Then Return True
        Next
      End If
    End If
    Return False
  End Function

  ''' <summary>
  ''' Returns true if the argument Vector2d is within the argument ArcData within the argument radius.
  ''' </summary>
  Public Shared Function Selects(ByVal a As ArcData, ByVal point As Vector2d, ByVal radius As Double) As Boolean
    If a.IsLine Then
      If Vector2d.OnSegment(point, a.Point0, a.Point1, radius) Then Return True
    Else
      If Vector2d.OnArc(point, a.Center, a.Radius, a.StartAngle, a.SweepAngle, False, Nothing, radius, 0.000001) Then Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' crossing is passed unchanged to Box.Contains, which decides whether touching the box is enough
  ''' or full containment is needed.
  ''' </summary>
  Public Shared Function Selects(ByVal a As ArcData, ByVal b As IBox, ByVal crossing As Boolean) As Boolean
    If a.IsLine Then
      Return Box.Contains(b, crossing, a.Point0, a.Point1)
    Else
      Return Box.Contains(b, a.Center, a.Radius, a.StartAngle, a.SweepAngle, crossing)
    End If
  End Function

  ''' <summary>
  ''' Provide the three points that define the ArcData.
  ''' When point0 equals grip or point1, a line segment is implied.
  ''' When three distinct points are provided, an arclike object implied.
  ''' </summary>
  ''' <param name="point0">
  ''' One of the two end points that define the line or arc.
  ''' </param>
  ''' <param name="grip">
  ''' The point on the connected polyline segments containing the ArcData, which would be on the ArcData object if adjusted by drafting.
  ''' </param>
  ''' <param name="point1">
  ''' One of the two end points that define the line or arc.
  ''' </param>
  Friend Sub SetPoints(ByVal point0 As Vector2d, ByVal grip As Vector2d, ByVal point1 As Vector2d)
    lPoint0 = point0
    lGrip = grip
    lPoint1 = point1
    ' Update must run after all three points are set, or the derived values would mix old and new
    ' points.
    Call Update(Me)
  End Sub

  ''' <summary>
  ''' Snaps to the provided ArcData.
  ''' </summary>
  Public Shared Function Snap(e As IeEntity, a As ArcData, sc As TormeVex.SnapConstraint) As Boolean
    Dim n As Vector2d = Nothing, q As Vector2d
    Dim ar() As Vector2d = Nothing, flg As SnapFlagsEnum
    ' OnArc also fills n with the nearest point on the arc, which the Nearest case uses. The
    ' result is True whenever the pick is in range, even if no snap set is added.
    If Not Vector2d.OnArc(sc.PointToConstrain, a.Center, a.Radius, a.StartAngle, a.SweepAngle, False, n, sc.PickRadius, 0.000001) Then _
      Return False
    For Each flg In sc.FlagsList
      ' Each flag gets a fresh copy because SnapSets keep q, and Assign writes into q. Reusing one
      ' vector would move snaps that were already added.
      q = sc.PointToConstrain.Clone
      Select Case flg
        Case SnapFlagsEnum.Center
          Vector2d.Assign(a.Center, q)
          sc.SnapSets.Add(New SnapSet(sc, flg, q, e))
        Case SnapFlagsEnum.EndPoint
          ' The grip is offered as an end point alongside both ends.
          Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, _
                 {a.Point0, a.Point1, a.Grip}), q)
          sc.SnapSets.Add(New SnapSet(sc, flg, q, e))
        Case SnapFlagsEnum.Insertion
          'An arc does not support an insert point!!!
        Case SnapFlagsEnum.Midpoint
          Vector2d.Assign(a.Midpoint, q)
          sc.SnapSets.Add(New SnapSet(sc, flg, q, e))
        Case SnapFlagsEnum.Nearest
          Vector2d.Assign(n, q)
          sc.SnapSets.Add(New SnapSet(sc, flg, q, e))
        Case SnapFlagsEnum.Perpendicular
          If Not sc.BasePoint Is Nothing Then
            ' The nearest and farthest circle points from the base point are where a line from it
            ' meets the circle at a right angle. The one closer to the pick is used, and it is
            ' dropped if it coincides with the base point.
            Dim n0 = Vector2d.Nearest(sc.BasePoint, a.Center, a.Radius)
            Dim n1 = Vector2d.Farthest(sc.BasePoint, a.Center, a.Radius)
            q = Vector2d.Closest(q, n0, n1)
            If Not VectorBase.Eq(q, sc.BasePoint, 0) Then
              sc.SnapSets.Add(New SnapSet(sc, flg, q, e))
            End If
          End If
        Case SnapFlagsEnum.Quadrant
          q = Vector2d.GetQuadrantClosest(a.Center, a.Radius, a.StartAngle, _
            a.SweepAngle, q)
          ' GetQuadrantClosest can return Nothing, and then no snap is added.
          If Not q Is Nothing Then _
            sc.SnapSets.Add(New SnapSet(sc, flg, q, e))
        Case SnapFlagsEnum.Intersection
          Dim intScd As IntersectionResult
          ' Intersection takes two passes. The first entity picked stores its arc in
          ' IntersectionArgs and adds no snap. A later entity is intersected with the stored one
          ' and snaps to the hit closest to the pick.
          If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
            sc.IntersectionArgs.SetArcArgs(sc, e, n, a.Center, a.Radius, a.StartAngle, a.SweepAngle, OnSegmentOptionEnum.Extend)
          Else
            Select Case sc.IntersectionArgs.SegmentType
              Case IntersectionArgs.SegmentTypeEnum.Arc
                intScd = Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle, sc.IntersectionArgs.OnSegmentOption, a.Center, a.Radius, a.StartAngle, a.SweepAngle, OnSegmentOptionEnum.Extend, ar, 0.000001, 0.000001)
              Case IntersectionArgs.SegmentTypeEnum.Circle
                intScd = Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, a.Center, a.Radius, a.StartAngle, a.SweepAngle, OnSegmentOptionEnum.Extend, ar, 0.000001, 0.000001)
              Case IntersectionArgs.SegmentTypeEnum.Line
                intScd = Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption, a.Center, a.Radius, a.StartAngle, a.SweepAngle, OnSegmentOptionEnum.Extend, ar, 0.000001, 0.000001)
            End Select
            If intScd = IntersectionResult.Point Then
              Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, ar), q)
              sc.SnapSets.Add(New SnapSet(sc, flg, q, e))
            End If
          End If
      End Select
    Next
    Return True
  End Function

  Public Shared Sub Update(ByVal ad As ArcData)
    ' Assume a line until three distinct, non-collinear points prove otherwise. On the line path
    ' only the midpoint is set; center, radius and angles keep their previous values.
    ad.lIsLine = True
    Dim startRad As Double, p0, p1, p2, m As Vector2d, spn As Double
    p0 = ad.lPoint0 : p1 = ad.lGrip : p2 = ad.lPoint1
    If Vector2d.Eq(p0, p1, 0) OrElse Vector2d.Eq(p2, p1, 0) OrElse Vector2d.Eq(p0, p2, 0) _
      OrElse Vector2d.OnSegment(p1, p0, p2, 0.000001) Then
      'A line segment: the midpoint lies halfway between the end points.
      Vector2d.Assign(Vector2d.InterpolatedPoint(ad.lPoint0, ad.lPoint1, 0.5), ad.lMidpoint)
      Exit Sub
    End If

    'A circle is defined by three points, so create the center and radius.
    Dim cr As Double, cc As New Vector2d(0, 0)
    Vector2d.GetCircle(p0, p1, p2, cr, cc)
    ' An infinite radius means GetCircle found the points collinear, so the data stays a line.
    If Double.IsInfinity(cr) Then
      Vector2d.Assign(Vector2d.InterpolatedPoint(ad.lPoint0, ad.lPoint1, 0.5), ad.lMidpoint)
      Exit Sub
    End If
    ad.lRadius = cr
    Vector2d.Assign(cc, ad.lCenter)

    ad.lIsLine = False

    'The start and end angles.
    ad.lStartAngle = Vector2d.Angle(p0(0) - ad.lCenter(0), p0(1) - ad.lCenter(1))
    startRad = ad.lStartAngle
    Dim gripSpn = _
      Vector2d.Angle(p1(0) - ad.lCenter(0), p1(1) - ad.lCenter(1)) - startRad
    ' Grip and end angles are measured counterclockwise from the start and brought into [0, 2π).
    ' If the end lies beyond the grip, sweeping counterclockwise passes the grip first. Otherwise
    ' the arc runs clockwise with a negative sweep. For example, with start 0 and end π: a grip at
    ' π/2 gives sweep π, and a grip at 3π/2 gives sweep −π.
    spn = Vector2d.Angle(p2(0) - ad.lCenter(0), p2(1) - ad.lCenter(1)) - startRad
    If gripSpn < 0 Then gripSpn += 2 * Math.PI
    If spn < 0 Then spn += 2 * Math.PI
    If spn > gripSpn Then
      'Don't negate the span. The points are clockwise in a y-is-up system which yields negative radians.
      ad.lSweepAngle = spn
    Else
      ad.lSweepAngle = spn - 2 * Math.PI
    End If
    ' The midpoint is Point0 rotated about the center by half the signed sweep, so it always lies
    ' on the arc between the ends.
    m = Vector2d.GetRotated(ad.lPoint0, ad.lCenter, ad.lSweepAngle / 2)
    Vector2d.Assign(m, ad.lMidpoint)
  End Sub

End Class
