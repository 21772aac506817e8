' Computes the points that soften the corner where two consecutive segments meet, holds the
' segment description those calculations read, and builds a new polyline or closed shape from
' joined point lists. GetSoftPoints sends each pair of segment types to its own helper. Each
' helper offsets both segments by the softening distance toward the inside of the turn and
' intersects the offsets to get a centre. It projects that centre back onto each original segment
' to get tangent points and rejects the result if either point falls outside the part that runs up
' to the corner. For a fillet it also adds a point midway on the arc, which goes into both the
' caller's points list and its arcGrips list.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports MainClassLibrary

Partial Public MustInherit Class eEntity : Implements IeEntity

   Partial Public Class CornerJoinerClass
      ''' <summary>
      ''' Appends the corner points to points, in travel order from s0 to s1, and returns False with
      ''' msg set when the softening does not fit. intersectionPoint is the corner itself, and each
      ''' helper measures both segments from it.
      ''' </summary>
      Private Function GetSoftPoints(s0 As Segment, s1 As Segment, softeningDistance As Double, cornerType As CornerTypeEnum, intersectionPoint As Vector2d, ByRef points As List(Of Vector2d),
                                     ByRef arcGrips As List(Of Vector2d), ByRef msg As String) As Boolean
         ' A zero distance keeps the sharp corner, so the corner point alone is appended and no
         ' arc grip is produced.
         If softeningDistance = 0 Then
            points.Add(intersectionPoint, False)
            Return True
         End If

         If s0.SegmentType = Segment.TypeEnum.Arc AndAlso s1.SegmentType = Segment.TypeEnum.Arc Then
            Return GetSoftPointsArcArc(s0, s1, softeningDistance, cornerType, intersectionPoint, points, arcGrips, msg)
         End If

         If s0.SegmentType = Segment.TypeEnum.Arc AndAlso s1.SegmentType = Segment.TypeEnum.Line Then
            Return GetSoftPointsArcLine(s0, s1, softeningDistance, cornerType, intersectionPoint, points, arcGrips, msg)
         End If

         If s0.SegmentType = Segment.TypeEnum.Line AndAlso s1.SegmentType = Segment.TypeEnum.Arc Then
            Return GetSoftPointsLineArc(s0, s1, softeningDistance, cornerType, intersectionPoint, points, arcGrips, msg)
         End If

         If s0.SegmentType = Segment.TypeEnum.Line AndAlso s1.SegmentType = Segment.TypeEnum.Line Then
            Return GetSoftPointsLineLine(s0, s1, softeningDistance, cornerType, intersectionPoint, points, arcGrips, msg)
         End If

         ' Any other pairing, such as a segment of type None, appends nothing and still reports
         ' success.
         Return True
      End Function

      ''' <summary>
      ''' The two arcs are offset into concentric circles whose radii differ from the originals by
      ''' softeningDistance. Their crossing is the fillet centre, so the fillet radius equals
      ''' softeningDistance.
      ''' </summary>
      Private Function GetSoftPointsArcArc(s0 As Segment, s1 As Segment, softeningDistance As Double, cornerType As CornerTypeEnum, intersectionPoint As Vector2d, ByRef points As List(Of Vector2d),
                                           ByRef arcGrips As List(Of Vector2d), ByRef msg As String) As Boolean
         Dim ad0 As ArcData = s0.ArcData
         ' Gives the signed angle from the arc's Point0 to the corner, measured in the arc's sweep
         ' direction. StartAngle + iAngle0 is then the corner's angle on the circle.
         Dim iAngle0 As Double = Vector2d.Angle(ad0.Point0 - ad0.Center, intersectionPoint - ad0.Center, ad0.SweepAngle > 0)
         Dim sideFactor0 As Double = Math.Sign(iAngle0)
         ' Forms the unit tangent (-sin, cos) at the corner, flipped by the sign of iAngle0 so
         ' that it follows the direction of travel into the corner.
         Dim uTan0 As New Vector2d(-sideFactor0 * Math.Sin(ad0.StartAngle + iAngle0), sideFactor0 * Math.Cos(ad0.StartAngle + iAngle0))
         ' Rotates the tangent 90 degrees counter-clockwise, which gives the radial normal used
         ' for offsetting.
         Dim vTan0 As New Vector2d(-uTan0(1), uTan0(0))

         Dim ad1 As ArcData = s1.ArcData
         Dim iAngle1 As Double = Vector2d.Angle(ad1.Point0 - ad1.Center, intersectionPoint - ad1.Center, ad1.SweepAngle > 0)
         ' The sign is negated for the second arc because travel leaves the corner along s1, so
         ' uTan1 points away from the corner.
         Dim sideFactor1 As Double = -Math.Sign(iAngle1)
         Dim uTan1 As New Vector2d(-sideFactor1 * Math.Sin(ad1.StartAngle + iAngle1), sideFactor1 * Math.Cos(ad1.StartAngle + iAngle1))
         Dim vTan1 As New Vector2d(-uTan1(1), uTan1(0))

         ' Is +1 when s1 turns toward vTan0, the left of s0, and -1 otherwise. Every offset is
         ' multiplied by it so that the fillet sits inside the turn.
         Dim signD As Double = Math.Sign(Vector2d.Dot(vTan0, uTan1))
         ' Moving the corner along the radial normal and measuring back to the centre gives the
         ' offset circle's radius, which is the original radius plus or minus softeningDistance.
         Dim arc0Radius As Double = Vector2d.Distance(ad0.Center, intersectionPoint + signD * softeningDistance * vTan0)
         Dim arc1Radius As Double = Vector2d.Distance(ad1.Center, intersectionPoint + signD * softeningDistance * vTan1)
         Dim returnPoints() As Vector2d = Nothing
         ' Extend makes the offset arcs act as full circles. Any result other than 1 is reported
         ' as an impossible fillet.
         If Not Vector2d.Intersection(ad0.Center, arc0Radius, ad0.StartAngle, iAngle0, OnSegmentOptionEnum.Extend, ad1.Center, arc1Radius, ad1.StartAngle, iAngle1,
                                      OnSegmentOptionEnum.Extend, returnPoints, 0.000001, 0.000001) = 1 Then
            msg = "Fillet not possible."
            Return False
         End If

         Dim interPoint As Vector2d
         If returnPoints.Length = 1 Then
            interPoint = returnPoints(0)
         Else
            ' Two circles can cross twice, and the crossing nearer the original corner is the
            ' centre that belongs to this corner.
            interPoint = Vector2d.Closest(intersectionPoint, returnPoints)
         End If

         ' Scales the centre-to-interPoint vector by originalRadius / offsetRadius, which lands on
         ' the original circle at the tangent point.
         Dim sinPoint As Vector2d = Vector2d.InterpolatedPoint(ad0.Center, interPoint, ad0.Radius / arc0Radius)
         ' Checks only the part of the arc from StartAngle through iAngle0, that is, up to the
         ' corner. A tangent point beyond that means the softening is too large for this arc.
         If Not Vector2d.OnArc(sinPoint, ad0.Center, ad0.Radius, ad0.StartAngle, iAngle0, False, Nothing, 0.000001, 0.000001) Then
            msg = "Fillet not possible."
            Return False
         End If
         points.Add(sinPoint, False)

         sinPoint = Vector2d.InterpolatedPoint(ad1.Center, interPoint, ad1.Radius / arc1Radius)
         If Not Vector2d.OnArc(sinPoint, ad1.Center, ad1.Radius, ad1.StartAngle, iAngle1, False, Nothing, 0.000001, 0.000001) Then
            msg = "Fillet not possible."
            Return False
         End If
         points.Add(sinPoint, False)

         If cornerType = CornerTypeEnum.Fillet Then
            ' Steps from the fillet centre by softeningDistance against the bisector of the two
            ' normals, giving the arc point that faces the corner.
            sinPoint = interPoint - signD * Vector2d.UnitVector(vTan0 + vTan1) * softeningDistance
            ' The two tangent points are already in the list, so inserting before the last one
            ' keeps the order tangent, mid-arc, tangent.
            points.Insert(points.Count - 1, sinPoint, False)
            arcGrips.Add(sinPoint, False)
         End If

         Return True
      End Function

      ''' <summary>
      ''' Offsets the line s1 by softeningDistance and arc s0 to a concentric circle, then
      ''' intersects them to find the fillet centre. Points are appended in order: the arc tangent,
      ''' the mid-arc point for a fillet, then the line tangent.
      ''' </summary>
      Private Function GetSoftPointsArcLine(s0 As Segment, s1 As Segment, softeningDistance As Double, cornerType As CornerTypeEnum, intersectionPoint As Vector2d, ByRef points As List(Of Vector2d),
                                            ByRef arcGrips As List(Of Vector2d), ByRef msg As String) As Boolean
         Dim interPoint As Vector2d = Nothing
         Dim returnPoints() As Vector2d = Nothing
         Dim lTempPoint As Vector2d

         Dim ad0 As ArcData = s0.ArcData
         Dim iAngle0 As Double = Vector2d.Angle(ad0.Point0 - ad0.Center, intersectionPoint - ad0.Center, ad0.SweepAngle > 0)
         Dim sideFactor0 As Double = Math.Sign(iAngle0)
         Dim uTan0 As New Vector2d(-sideFactor0 * Math.Sin(ad0.StartAngle + iAngle0), sideFactor0 * Math.Cos(ad0.StartAngle + iAngle0))
         Dim vTan0 As New Vector2d(-uTan0(1), uTan0(0))

         Dim startLine1 As Vector2d
         ' ReadInReverse decides which stored endpoint acts as the line's start, so one stored
         ' segment can be traversed either way.
         If s1.ReadInReverse Then
            startLine1 = s1.ToPoint
         Else
            startLine1 = s1.FromPoint
         End If

         ' Points from the corner toward startLine1, which is the direction of travel along s1
         ' after the corner.
         Dim uDir1 As Vector2d = startLine1 - intersectionPoint
         Vector2d.ConvertToUnitVector(uDir1)
         Dim vDir1 As New Vector2d(-uDir1(1), uDir1(0))
         ' Has the same meaning as in the arc-arc case: +1 when the line leaves toward the left
         ' normal of the arc.
         Dim signD As Double = Math.Sign(Vector2d.Dot(vTan0, uDir1))
         ' These two points define the offset line through the shifted corner and the shifted
         ' start. Extend then treats that line as unbounded.
         Dim intersectionPoint0 As Vector2d = intersectionPoint + signD * vDir1 * softeningDistance
         Dim intersectionPoint1 As Vector2d = startLine1 + signD * vDir1 * softeningDistance
         ' Gives the offset circle radius for arc s0, obtained the same way as in the arc-arc
         ' case.
         Dim d0 As Double = Vector2d.Distance(ad0.Center, intersectionPoint + signD * softeningDistance * vTan0)
         If Vector2d.Intersection(intersectionPoint0, intersectionPoint1, OnSegmentOptionEnum.Extend, ad0.Center, d0, ad0.StartAngle, iAngle0,
                                  OnSegmentOptionEnum.Extend, returnPoints, 0.000001, 0.000001) = 1 Then
            If returnPoints.Length = 1 Then
               interPoint = returnPoints(0)
            Else
               interPoint = Vector2d.Closest(intersectionPoint, returnPoints)
            End If

            lTempPoint = Vector2d.InterpolatedPoint(ad0.Center, interPoint, ad0.Radius / d0)
            If Not Vector2d.OnArc(lTempPoint, ad0.Center, ad0.Radius, ad0.StartAngle, iAngle0, False, Nothing, 0.000001, 0.000001) Then
               msg = "Fillet not possible."
               Return False
            End If
            points.Add(lTempPoint, False)

            If cornerType = CornerTypeEnum.Fillet Then
               ' The mid-arc point lies on the fillet circle, along the bisector of the arc normal
               ' and the line normal.
               lTempPoint = interPoint - signD * Vector2d.UnitVector(vTan0 + vDir1) * softeningDistance
               points.Add(lTempPoint, False)
               arcGrips.Add(lTempPoint, False)
            End If

            ' Dropping back from the centre along the line normal gives the foot of the
            ' perpendicular, which is the tangent point on the line.
            lTempPoint = interPoint - signD * vDir1 * softeningDistance
            ' The tangent point must lie between startLine1 and the corner, otherwise the line is
            ' too short for this softening.
            If Not Vector2d.OnSegment(lTempPoint, startLine1, intersectionPoint, 0.000001) Then
               msg = "Fillet not possible."
               Return False
            End If
            points.Add(lTempPoint, False)

            Return True

         Else
            msg = "Fillet not possible."
            Return False
         End If

      End Function

      ''' <summary>
      ''' Mirrors the arc-line case with the line first. The line tangent is appended first, then
      ''' the mid-arc point for a fillet, then the arc tangent.
      ''' </summary>
      Private Function GetSoftPointsLineArc(s0 As Segment, s1 As Segment, softeningDistance As Double, cornerType As CornerTypeEnum, intersectionPoint As Vector2d, ByRef points As List(Of Vector2d),
                                            ByRef arcGrips As List(Of Vector2d), ByRef msg As String) As Boolean
         Dim interPoint As Vector2d = Nothing
         Dim returnPoints() As Vector2d = Nothing
         Dim lTempPoint As Vector2d
         Dim startLine As Vector2d
         If s0.ReadInReverse Then
            startLine = s0.ToPoint
         Else
            startLine = s0.FromPoint
         End If

         ' Here the direction points from the line's start toward the corner, because s0 is
         ' travelled into the corner.
         Dim uDir As Vector2d = intersectionPoint - startLine
         Vector2d.ConvertToUnitVector(uDir)
         Dim vDir As New Vector2d(-uDir(1), uDir(0))

         Dim ad1 As ArcData = s1.ArcData
         Dim iAngle1 As Double = Vector2d.Angle(ad1.Point0 - ad1.Center, intersectionPoint - ad1.Center, ad1.SweepAngle > 0)
         Dim sideFactor1 As Double = -Math.Sign(iAngle1)
         Dim uTan1 As New Vector2d(-sideFactor1 * Math.Sin(ad1.StartAngle + iAngle1), sideFactor1 * Math.Cos(ad1.StartAngle + iAngle1))
         Dim vTan1 As New Vector2d(-uTan1(1), uTan1(0))

         Dim signD As Double = Math.Sign(Vector2d.Dot(vDir, uTan1))
         ' Offsets the whole of line s0 toward the inside of the turn, from its start to the
         ' corner.
         Dim intersectionPoint0 As Vector2d = startLine + signD * vDir * softeningDistance
         Dim intersectionPoint1 As Vector2d = intersectionPoint + signD * vDir * softeningDistance
         Dim d1 As Double = Vector2d.Distance(ad1.Center, intersectionPoint + signD * softeningDistance * vTan1)
         If Vector2d.Intersection(intersectionPoint0, intersectionPoint1, OnSegmentOptionEnum.Extend, ad1.Center, d1, ad1.StartAngle, iAngle1,
                                  OnSegmentOptionEnum.Extend, returnPoints, 0.000001, 0.000001) = 1 Then
            If returnPoints.Length = 1 Then
               interPoint = returnPoints(0)
            Else
               interPoint = Vector2d.Closest(intersectionPoint, returnPoints)
            End If

            ' Projects the centre onto the original line and requires the result to lie between
            ' the line's start and the corner.
            lTempPoint = interPoint - signD * vDir * softeningDistance
            If Not Vector2d.OnSegment(lTempPoint, startLine, intersectionPoint, 0.000001) Then
               msg = "Fillet not possible."
               Return False
            End If
            points.Add(lTempPoint, False)

            If cornerType = CornerTypeEnum.Fillet Then
               lTempPoint = interPoint - signD * Vector2d.UnitVector(vDir + vTan1) * softeningDistance
               points.Add(lTempPoint, False)
               arcGrips.Add(lTempPoint, False)
            End If

            lTempPoint = Vector2d.InterpolatedPoint(ad1.Center, interPoint, ad1.Radius / d1)
            If Not Vector2d.OnArc(lTempPoint, ad1.Center, ad1.Radius, ad1.StartAngle, iAngle1, False, Nothing, 0.000001, 0.000001) Then
               msg = "Fillet not possible."
               Return False
            End If
            points.Add(lTempPoint, False)

            Return True

         Else
            msg = "Fillet not possible."
            Return False
         End If

      End Function

      ''' <summary>
      ''' For example, take s0 from (0,0) to corner (10,0), s1 toward (10,10), and distance 2. The
      ''' offsets y=2 and x=8 meet at centre (8,2), the tangents are (8,0) and (10,2), and the
      ''' fillet point is about (9.414,0.586).
      ''' </summary>
      Private Function GetSoftPointsLineLine(s0 As Segment, s1 As Segment, softeningDistance As Double, cornerType As CornerTypeEnum, intersectionPoint As Vector2d, ByRef points As List(Of Vector2d),
                                             ByRef arcGrips As List(Of Vector2d), ByRef msg As String) As Boolean
         Dim startLine0 As Vector2d, interPoint As Vector2d = Nothing, lTempPoint As Vector2d
         If s0.ReadInReverse Then
            startLine0 = s0.ToPoint
         Else
            startLine0 = s0.FromPoint
         End If

         Dim uDir0 As Vector2d = intersectionPoint - startLine0
         Vector2d.ConvertToUnitVector(uDir0)
         Dim vDir0 As New Vector2d(-uDir0(1), uDir0(0))

         Dim startLine1 As Vector2d
         If s1.ReadInReverse Then
            startLine1 = s1.ToPoint
         Else
            startLine1 = s1.FromPoint
         End If

         Dim uDir1 As Vector2d = startLine1 - intersectionPoint
         Vector2d.ConvertToUnitVector(uDir1)
         Dim vDir1 As New Vector2d(-uDir1(1), uDir1(0))
         ' In the example vDir0 is (0,1) and uDir1 is (0,1), so signD is +1 and both lines shift
         ' to the left.
         Dim signD As Double = Math.Sign(Vector2d.Dot(vDir0, uDir1))
         Dim intersectionPoint0 As Vector2d = startLine0 + signD * vDir0 * softeningDistance
         Dim intersectionPoint1 As Vector2d = intersectionPoint + signD * vDir0 * softeningDistance
         Dim intersectionPoint2 As Vector2d = intersectionPoint + signD * vDir1 * softeningDistance
         Dim intersectionPoint3 As Vector2d = startLine1 + signD * vDir1 * softeningDistance
         ' On this path the method returns False and leaves msg as it was.
         If Vector2d.Intersection(intersectionPoint0, intersectionPoint1, OnSegmentOptionEnum.Extend, intersectionPoint2, intersectionPoint3, _
                                  OnSegmentOptionEnum.Extend, interPoint, 0.000001) <> 1 Then
            Return False
         Else
            lTempPoint = interPoint - signD * vDir0 * softeningDistance
            If Not Vector2d.OnSegment(lTempPoint, startLine0, intersectionPoint, 0.000001) Then
               msg = "Fillet not possible."
               Return False
            End If
            points.Add(lTempPoint, False)

            lTempPoint = interPoint - signD * vDir1 * softeningDistance
            If Not Vector2d.OnSegment(lTempPoint, startLine1, intersectionPoint, 0.000001) Then
               msg = "Fillet not possible."
               Return False
            End If
            points.Add(lTempPoint, False)

            If cornerType = CornerTypeEnum.Fillet Then
               lTempPoint = interPoint - signD * Vector2d.UnitVector(vDir0 + vDir1) * softeningDistance
               ' Puts the mid-arc point between the two tangent points already added.
               points.Insert(points.Count - 1, lTempPoint, False)
               arcGrips.Add(lTempPoint, False)
            End If

            Return True
         End If
      End Function

      ''' <summary>
      ''' Describes one line or arc piece of an entity's outline. Instances come only from the
      ''' shared factories, because the constructor is private.
      ''' </summary>
      Public Class Segment

         Public Enum TypeEnum
            None
            Line
            Arc
         End Enum

         '===========================  Factory  =======================================
         Public Shared Function GetIntersections(s0 As Segment, s1 As Segment, ByRef returnPoints As Vector2d()) As IntersectionResult
            ' Lines are treated as unbounded and arcs as full circles because of Extend.
            Dim interPoint As Vector2d, returnValue As IntersectionResult

            ' The stored endpoints are used as they are, whatever ReadInReverse says.
            If s0.lSegmentType = TypeEnum.Line AndAlso s1.lSegmentType = TypeEnum.Line Then
               interPoint = Nothing
               returnValue = Vector2d.Intersection(s0.lFromPoint, s0.lToPoint, OnSegmentOptionEnum.Extend, s1.lFromPoint, s1.lToPoint, OnSegmentOptionEnum.Extend, interPoint, 0.000001)
               ' The single point is wrapped in an array so that callers read every pairing the
               ' same way.
               returnPoints = {interPoint}
               Return returnValue
            End If

            If s0.lSegmentType = TypeEnum.Arc AndAlso s1.lSegmentType = TypeEnum.Arc Then
               Dim ad0 As ArcData = s0.lArcData
               Dim ad1 As ArcData = s1.lArcData
               Return Vector2d.Intersection(ad0.Center, ad0.Radius, ad0.StartAngle, ad0.SweepAngle, OnSegmentOptionEnum.Extend, ad1.Center, ad1.Radius,
                                            ad1.StartAngle, ad1.SweepAngle, OnSegmentOptionEnum.Extend, returnPoints, 0.000001, 0.000001)
            End If

            ' In both mixed cases the line is passed first, so the order of s0 and s1 does not
            ' change the call.
            If s0.lSegmentType = TypeEnum.Line AndAlso s1.lSegmentType = TypeEnum.Arc Then
               Dim ad1 As ArcData = s1.lArcData
               Return Vector2d.Intersection(s0.lFromPoint, s0.lToPoint, OnSegmentOptionEnum.Extend, ad1.Center, ad1.Radius, ad1.StartAngle, ad1.SweepAngle,
                                            OnSegmentOptionEnum.Extend, returnPoints, 0.000001, 0.000001)
            End If

            If s0.lSegmentType = TypeEnum.Arc AndAlso s1.lSegmentType = TypeEnum.Line Then
               Dim ad0 As ArcData = s0.lArcData
               Return Vector2d.Intersection(s1.lFromPoint, s1.lToPoint, OnSegmentOptionEnum.Extend, ad0.Center, ad0.Radius, ad0.StartAngle, ad0.SweepAngle,
                                            OnSegmentOptionEnum.Extend, returnPoints, 0.000001, 0.000001)
            End If
         End Function

         ''' <summary>
         ''' Builds the arc from the three points through ArcData.SetPoints and records which entity
         ''' and segment index it came from, plus a point on it.
         ''' </summary>
         Public Shared Function NewArcSegment(entity As eEntity, point0 As Vector2d, grip As Vector2d, point1 As Vector2d, segmentIndex As Integer, pointOnSegment As Vector2d) As Segment
            Dim seg As New Segment
            seg.lEntity = entity
            seg.lSegmentType = TypeEnum.Arc
            seg.lArcData = New ArcData
            seg.lArcData.SetPoints(point0, grip, point1)
            seg.lFromPoint = point0
            seg.lToPoint = point1
            seg.lSegmentIndex = segmentIndex
            seg.lPointOnSegment = pointOnSegment
            Return seg
         End Function

         ''' <summary>
         ''' Creates a free-standing arc. Entity, SegmentIndex and PointOnSegment keep their
         ''' defaults.
         ''' </summary>
         Public Shared Function NewArcSegment(point0 As Vector2d, grip As Vector2d, point1 As Vector2d) As Segment
            Dim seg As New Segment
            seg.lSegmentType = TypeEnum.Arc
            seg.lArcData = New ArcData
            seg.lArcData.SetPoints(point0, grip, point1)
            seg.lFromPoint = point0
            seg.lToPoint = point1
            Return seg
         End Function

         Public Shared Function NewLineSegment(entity As eEntity, fromPoint As Vector2d, toPoint As Vector2d, segmentIndex As Integer, pointOnSegment As Vector2d) As Segment
            Dim seg As New Segment
            seg.lEntity = entity
            seg.lSegmentType = TypeEnum.Line
            seg.lFromPoint = fromPoint
            seg.lToPoint = toPoint
            seg.lSegmentIndex = segmentIndex
            seg.lPointOnSegment = pointOnSegment
            Return seg
         End Function

         ''' <summary>
         ''' Creates a free-standing line with no owning entity or index.
         ''' </summary>
         Public Shared Function NewLineSegment(fromPoint As Vector2d, toPoint As Vector2d) As Segment
            Dim seg As New Segment
            seg.lSegmentType = TypeEnum.Line
            seg.lFromPoint = fromPoint
            seg.lToPoint = toPoint
            Return seg
         End Function

         '===========================  Constructor  =======================================

         Private Sub New()
            'Nop
         End Sub

         '==================================================================================

         Public ReadOnly Property ArcData As ArcData
            Get
               Return lArcData
            End Get
         End Property

         Public ReadOnly Property Entity As eEntity
            Get
               Return lEntity
            End Get
         End Property

         Public ReadOnly Property FromPoint As Vector2d
            Get
               Return lFromPoint
            End Get
         End Property

         Public ReadOnly Property PointOnSegment As Vector2d
            Get
               Return lPointOnSegment
            End Get
         End Property

         ''' <summary>
         ''' ReadInReverse is the only property that can change after creation. The corner methods
         ''' read it to pick the line's start point.
         ''' </summary>
         Public Property ReadInReverse As Boolean
            Get
               Return lReadInReverse
            End Get
            Set(v As Boolean)
               lReadInReverse = v
            End Set
         End Property

         Public ReadOnly Property SegmentIndex As Integer
            Get
               Return lSegmentIndex
            End Get
         End Property

         Public ReadOnly Property SegmentType As TypeEnum
            Get
               Return lSegmentType
            End Get
         End Property

         Public ReadOnly Property ToPoint As Vector2d
            Get
               Return lToPoint
            End Get
         End Property
         ''' <summary>
         ''' Resets only the geometry. Entity, index, point on segment and the reverse flag keep
         ''' their values.
         ''' </summary>
         Public Overridable Sub Clear()
            lSegmentType = TypeEnum.None
            lFromPoint = Nothing
            lToPoint = Nothing
            lArcData = Nothing
         End Sub

         ''' <summary>
         ''' Any type other than Line is tested as an arc over its full sweep, with the same 1e-6
         ''' tolerance that the corner code uses.
         ''' </summary>
         Public Function OnSegment(point As Vector2d) As Boolean
            If SegmentType = TypeEnum.Line Then
               Return Vector2d.OnSegment(point, FromPoint, lToPoint, 0.000001)
            End If

            Dim ad0 As ArcData = lArcData
            Return Vector2d.OnArc(point, ad0.Center, ad0.Radius, ad0.StartAngle, ad0.SweepAngle, False, Nothing, 0.000001, 0.000001)
         End Function

         '===========================  PrivateProperties  ====================================
         Private lArcData As ArcData
         Private lEntity As eEntity
         ''' <summary>
         ''' The endpoints start as new vectors, while the arc data stays Nothing until an arc
         ''' factory sets it.
         ''' </summary>
         Private lFromPoint As New Vector2d
         Private lPointOnSegment As Vector2d
         Private lReadInReverse As Boolean
         Private lSegmentIndex As Integer
         Private lSegmentType As TypeEnum
         Private lToPoint As New Vector2d
         '==================================================================================
      End Class

      ''' <summary>
      ''' Fillet adds a mid-arc point and an arc grip between the two tangent points. Chamfer leaves
      ''' only the two tangent points, so the corner becomes a straight cut.
      ''' </summary>
      Public Enum CornerTypeEnum
         Fillet
         Chamfer
      End Enum

   End Class
   Partial Public Class JoinerClass
      Public Sub New()
      End Sub

      ''' <summary>
      ''' Concatenates lst0 and then lst1, each optionally reversed. If the result closes on itself
      ''' it first tries a closed shape, and otherwise it builds a polyline. Each arc grip is turned
      ''' into an arc segment of the new entity.
      ''' </summary>
      Private Shared Function CreateJoinedEntity(ByRef seed As eEntity, fuzz As Double, lst0 As List(Of Vector2d), reverseList0 As Boolean, lst1 As List(Of Vector2d),
                                                 reverseList1 As Boolean, arcGrips As List(Of Vector2d), ByRef newEnt As IePointList, ByRef errMsg As String) As Boolean
         Dim newPts As New List(Of Vector2d)(New Vector2d() {}), i As Integer, m As Integer, lastPoint As Vector2d, arcClass As IcArcData
         Dim count As Integer = lst0.Count

         ' Copies lst0 instead of using it directly, so the caller's list is never reordered.
         If reverseList0 Then
            For i = 0 To count - 1
               newPts.Add(lst0(count - 1 - i), False)
            Next
         Else
            For i = 0 To count - 1
               newPts.Add(lst0(i), False)
            Next
         End If
         Dim p0 As Vector2d, p1 As Vector2d

         If lst1 IsNot Nothing Then
            count = lst1.Count
            ' When lst1 is read backwards, its last element is the first one appended, so that
            ' element is compared with the current end for a duplicate.
            If reverseList1 Then
               ' For example, newPts A,B,C and lst1 D,C read in reverse: C matches, m becomes 1,
               ' and only D is added, giving A,B,C,D.
               If Vector2d.Eq(newPts.Last, lst1.Last, fuzz) Then
                  m = 1
               Else
                  m = 0
               End If
               For i = m To count - 1
                  newPts.Add(lst1(count - 1 - i), False)
               Next
            Else
               If Vector2d.Eq(newPts.Last, lst1(0), fuzz) Then
                  m = 1
               Else
                  m = 0
               End If
               For i = m To count - 1
                  newPts.Add(lst1(i), False)
               Next
            End If
         End If

         ' A first point that equals the last point within fuzz means the outline is closed. The
         ' repeated end point is popped so that the shape does not hold it twice.
         If Vector2d.Eq(newPts(0), newPts.Last, fuzz) Then
            lastPoint = newPts.Pop
            newEnt = New eShape(seed.EntityList)
            arcClass = newEnt.EntityClass
            newEnt.Open()
            eEntity.AssignPartial(seed, newEnt)
            newEnt.AddPointRange(newPts)
            If arcGrips IsNot Nothing Then
               For Each p0 In arcGrips
                  arcClass.SetArcSegment(newEnt, p0, "")
               Next
            End If
            If newEnt.Close("") Then
               Return True
            End If
            ' If closing the shape fails, the popped point is restored and the code falls through
            ' to build a polyline instead. newEnt is then replaced.
            newPts.Add(lastPoint, False)
         End If

         ' A seed that is a polyline, or derived from one, supplies its own entity class. Any
         ' other seed gets the polyline class from its CAD panel.
         If GetType(ePolyline).IsAssignableFrom(seed.GetType) Then
            arcClass = seed.EntityClass

         Else
            arcClass = seed.CadPanel.GetEntityClass(GetType(ePolyline.cPolyline))
         End If
         newEnt = arcClass.GetNew(seed.EntityList)
         newEnt.Open()
         eEntity.AssignPartial(seed, newEnt)
         newEnt.AddPointRange(newPts)
         If arcGrips IsNot Nothing Then
            For Each p1 In arcGrips
               arcClass.SetArcSegment(newEnt, p1, "")
            Next
         End If
         ' The polyline's Close result is the method's result, and errMsg receives its message.
         Return newEnt.Close(errMsg)
      End Function
   End Class
End Class
