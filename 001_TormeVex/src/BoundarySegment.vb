' Holds one boundary piece (a line, an arc or a circle) tied to the drawing entity it came from,
' with shared helpers that draw, measure, intersect, hit-test, offset and transform such pieces.
' Instances come only from the NewLineSegment, NewArcSegment and NewCircleSegment factories,
' because the constructor is private. For arcs and circles Point0 is the center and Point1 is
' Nothing, while for lines both are endpoints. Almost every shared method switches on SegmentType
' and passes the geometry work to Vector2d or Box. GetOffsetSegment first moves the given segment
' in place through OffsetSegment and then builds a new entity from the moved values.
Imports MainClassLibrary
Public Class BoundarySegment
	Enum TypeEnum
		None = 0
		Line = 1
		Arc = 2
		Circle = 3
	End Enum
	''' <summary>
	''' The entity this segment was built from. GetOffsetSegment uses its EntityList and properties
	''' to create the offset entity.
	''' </summary>
	Private lEntity As eEntity
	''' <summary>
	''' For arcs and circles this holds the center. The factories replace this initial value with
	''' the cloned input.
	''' </summary>
	Private lPoint0 As Vector2d = New Vector2d
	''' <summary>
	''' Used only by lines. The arc and circle factories set it to Nothing, which is why Transform
	''' checks it before converting.
	''' </summary>
	Private lPoint1 As Vector2d = New Vector2d
	''' <summary>
	''' Passed with every arc and line query to Vector2d so that nearest-point and intersection
	''' tests follow one end rule per segment. Circles store 0 because they have no ends.
	''' </summary>
	Private lOnSegmentOption As OnSegmentOptionEnum
	Private lRadius As Double
	Private lSegmentType As TypeEnum
	Private lStartAngle As Double
	Private lSweepAngle As Double


	ReadOnly Property Entity As eEntity
		Get
			Return Me.lEntity
		End Get
	End Property

	Property OnSegmentOption As OnSegmentOptionEnum
		Get
			Return lOnSegmentOption
		End Get
		Set(value As OnSegmentOptionEnum)
			Me.lOnSegmentOption = value
		End Set
	End Property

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

	Property Radius As Double
		Get
			Return lRadius
		End Get
		Set(value As Double)
			lRadius = value
		End Set
	End Property

	ReadOnly Property SegmentType As TypeEnum
		Get
			Return lSegmentType
		End Get
	End Property

	Property StartAngle As Double
		Get
			Return lStartAngle
		End Get
		Set(value As Double)
			lStartAngle = value
		End Set
	End Property

	Property SweepAngle As Double
		Get
			Return lSweepAngle
		End Get
		Set(value As Double)
			lSweepAngle = value
		End Set
	End Property

	''' <summary>
	''' Measures to the point picked by GetClosestPoint, so it follows the same OnSegmentOption rule
	''' as that method.
	''' </summary>
	Public Shared Function Distance(p As Vector2d, b As BoundarySegment) As Double
		Return Vector2d.Distance(p, GetClosestPoint(p, b))
	End Function

	''' <summary>
	''' Converts each segment from model coordinates to page coordinates with t before drawing.
	''' Segments of type None are skipped.
	''' </summary>
	Public Shared Sub Draw(bs As IEnumerable(Of BoundarySegment), ByVal g As Graphics, ByVal pn As Pen, ByVal t As ITransformPCS)
		Dim x, sa, sw As Single
		Dim r As RectangleF
		For Each b As BoundarySegment In bs
			Select Case b.lSegmentType
				Case TypeEnum.Arc
					t.ToPCS(b.lPoint0, b.lRadius, b.lStartAngle, b.lSweepAngle, r, sa, sw)
					g.DrawArc(pn, r, sa, sw)
				Case TypeEnum.Circle
					Dim pt As PointF = t.ToPCS(b.lPoint0)
					' The radius is scaled on its own, and the circle is drawn as an ellipse in
					' the square around the center. For example, a center at (100,50) with x = 10
					' gives a 20 by 20 box starting at (90,40).
					x = t.ToPCS(b.lRadius)
					g.DrawEllipse(pn, pt.X - x, pt.Y - x, 2 * x, 2 * x)
				Case TypeEnum.Line
					Dim pt0 As PointF = t.ToPCS(b.lPoint0)
					Dim pt1 As PointF = t.ToPCS(b.lPoint1)
					g.DrawLine(pn, pt0, pt1)
			End Select
		Next
	End Sub

	''' <summary>
	''' Returns Nothing for a segment of type None, since no branch assigns pt.
	''' </summary>
	Public Shared Function GetClosestPoint(point As Vector2d, b As BoundarySegment) As Vector2d
		Dim pt As Vector2d = Nothing
		Select Case b.SegmentType
			Case TypeEnum.Arc
				pt = Vector2d.Nearest(point, b.lPoint0, b.lRadius, b.lStartAngle, b.lSweepAngle, b.lOnSegmentOption)
			Case TypeEnum.Circle
				pt = Vector2d.Nearest(point, b.lPoint0, b.lRadius)
			Case TypeEnum.Line
				pt = Vector2d.Nearest(point, b.lPoint0, b.lPoint1, b.lOnSegmentOption)
		End Select
		Return pt
	End Function

	''' <summary>
	''' Keeps the nearest result over all segments and reports its owner in retBdy. bFirst lets the
	''' first segment set dMin, because dMin starts at 0. Ties keep the earlier segment, since the
	''' test is strict: for distances 3, 1, 1 the second segment wins. With no segments the result
	''' is a fresh Vector2d and retBdy is left unchanged.
	''' </summary>
	Public Shared Function GetClosestPoint(point As Vector2d, boundaries As IEnumerable(Of BoundarySegment), ByRef retBdy As BoundarySegment) As Vector2d
		Dim pt As Vector2d = Nothing
		Dim ptClosest As New Vector2d
		Dim d, dMin As Double
		Dim bFirst As Boolean = True
		For Each b As BoundarySegment In boundaries
			Select Case b.SegmentType
				Case TypeEnum.Arc
					pt = Vector2d.Nearest(point, b.lPoint0, b.lRadius, b.lStartAngle, b.lSweepAngle, b.lOnSegmentOption)
				Case TypeEnum.Circle
					pt = Vector2d.Nearest(point, b.lPoint0, b.lRadius)
				Case TypeEnum.Line
					pt = Vector2d.Nearest(point, b.lPoint0, b.lPoint1, b.lOnSegmentOption)
			End Select
			d = Vector2d.Distance(pt, point)
			If bFirst OrElse d < dMin Then
				dMin = d
				' The result is copied into ptClosest rather than kept as pt, so that later
				' iterations reassigning pt cannot change the kept result.
				Vector2d.Assign(pt, ptClosest)
				bFirst = False
				retBdy = b
			End If
		Next
		Return ptClosest
	End Function

	Public Shared Function GetClosestPoint(point As Vector2d, boundaries As IEnumerable(Of BoundarySegment)) As Vector2d
		Dim bdy As BoundarySegment = Nothing
		Return GetClosestPoint(point, boundaries, bdy)
	End Function

	''' <summary>
	''' The angle is StartAngle plus SweepAngle, read in radians because Math.Cos and Math.Sin are
	''' used. For example, center (0,0), radius 2, start 0 and sweep π/2 give about (0,2).
	''' </summary>
	Public Shared Function GetArcEndPoint(arcSegment As BoundarySegment) As Vector2d
		Return New Vector2d(arcSegment.lPoint0(0) + arcSegment.lRadius * Math.Cos(arcSegment.lStartAngle + arcSegment.lSweepAngle),
							arcSegment.lPoint0(1) + arcSegment.lRadius * Math.Sin(arcSegment.lStartAngle + arcSegment.lSweepAngle))
	End Function

	Public Shared Function GetArcStartPoint(arcSegment As BoundarySegment) As Vector2d
		Return New Vector2d(arcSegment.lPoint0(0) + arcSegment.lRadius * Math.Cos(arcSegment.lStartAngle),
							arcSegment.lPoint0(1) + arcSegment.lRadius * Math.Sin(arcSegment.lStartAngle))
	End Function

	''' <summary>
	''' v points from the nearest point on b toward the drop point. The sign of its cross product
	''' with the segment direction chooses which side to offset on. b is changed in place before the
	''' new entity is built, and it stays changed even when this returns False.
	''' </summary>
	Public Shared Function GetOffsetSegment(b As BoundarySegment, point As Vector2d, distance As Double, ByRef retEnt As eEntity) As Boolean
		Dim pt As Vector2d = Nothing
		Dim u, v As Vector2d
		Dim invert As Boolean
		pt = GetClosestPoint(point, b)
		v = point - pt 'offset vector between closest point and drop point
		Select Case b.SegmentType
			Case TypeEnum.Arc
				' The radial unit vector is turned 90 degrees, with the direction depending on the
				' sweep sign. This gives a tangent along the arc's direction of travel, so the
				' side test works for both clockwise and counterclockwise arcs.
				u = Vector2d.UnitVector(pt - b.lPoint0)
				Vector2d.Rotate90(u, b.lSweepAngle < 0)
				invert = Vector2d.GetCross(v, u) > 0
				If Not BoundarySegment.OffsetSegment(b, invert, distance) Then Return False
				Dim arc As eArc = New eArc(b.lEntity.EntityList)
				arc.Open()
				eEntity.AssignPartial(b.lEntity, arc)
				pt = BoundarySegment.GetArcStartPoint(b)
				Vector2d.Assign(pt, arc.Point0)
				' The grip is the start point rotated about the center by half the sweep, which
				' places it at the arc's midpoint. The arc is then defined by its start, middle
				' and end points.
				Vector2d.Rotate(pt, b.Point0, b.SweepAngle / 2)
				Vector2d.Assign(pt, arc.Grip)
				Vector2d.Assign(BoundarySegment.GetArcEndPoint(b), arc.Point1)
				If arc.Close() Then
					retEnt = arc
					Return True
				End If
				Return False
			Case TypeEnum.Circle
				' A drop point outside the circle sets invert, and OffsetSegment then grows the
				' radius; a point inside shrinks it.
				invert = Vector2d.Distance(point, b.lPoint0) > b.lRadius
				If Not BoundarySegment.OffsetSegment(b, invert, distance) Then Return False
				Dim c As eCircle = New eCircle(b.lEntity.EntityList)
				c.Open()
				eEntity.AssignPartial(b.lEntity, c)
				Vector2d.Assign(b.lPoint0, c.Center)
				c.Radius = b.lRadius
				If c.Close() Then
					retEnt = c
					Return True
				End If
				Return False
			Case TypeEnum.Line
				u = Vector2d.UnitVector(b.lPoint1 - b.lPoint0)
				invert = Vector2d.GetCross(v, u) > 0
				' The return value is not checked here; for lines OffsetSegment returns True.
				BoundarySegment.OffsetSegment(b, invert, distance)
				Dim l As eLine = New eLine(b.lEntity.EntityList)
				l.Open()
				eEntity.AssignPartial(b.lEntity, l)
				Vector2d.Assign(b.Point0, l.Point0)
				Vector2d.Assign(b.Point1, l.Point1)
				If l.Close() Then
					retEnt = l
					Return True
				End If
				Return False
		End Select
	End Function

	''' <summary>
	''' Returns true if the specified segments intersect. If they intersect
	''' the intersections are returned in the parameter <c>intersectionPoints</c>
	''' </summary>
	''' <param name="bs0">the first segment</param>
	''' <param name="bs1">the second segment</param>
	''' <param name="intersectionPoints">an array of intersection points</param>
	''' <param name="fuzz">the tolerance</param>
	''' <returns></returns>
	Public Shared Function Intersect(bs0 As BoundarySegment, bs1 As BoundarySegment, ByRef intersectionPoints() As Vector2d, Optional fuzz As Double = 0.000001) As Boolean
		' Only the line-line case fills pt. That single point is then wrapped into
		' intersectionPoints, while every other pairing fills the array directly.
		Dim pt As Vector2d = Nothing
		Select Case bs0.SegmentType
			Case TypeEnum.Arc
				Select Case bs1.SegmentType
					Case TypeEnum.Arc
						If Vector2d.Intersection(bs0.lPoint0, bs0.lRadius, bs0.lStartAngle, bs0.SweepAngle, bs0.lOnSegmentOption,
												 bs1.Point0, bs1.Radius, bs1.StartAngle, bs1.SweepAngle, bs1.lOnSegmentOption,
												 intersectionPoints, fuzz) = IntersectionResult.Point Then Return True
					Case TypeEnum.Circle
						' The Vector2d.Intersection overloads take the simpler shape first (line
						' before circle before arc), so mixed pairs pass bs1 first whenever it is
						' the simpler shape.
						If Vector2d.Intersection(bs1.lPoint0, bs1.lRadius, bs0.lPoint0, bs0.Radius, bs0.lStartAngle, bs0.lSweepAngle, bs0.lOnSegmentOption, intersectionPoints, fuzz) =
						IntersectionResult.Point Then Return True
					Case TypeEnum.Line
						If Vector2d.Intersection(bs1.Point0, bs1.Point1, bs1.lOnSegmentOption, bs0.lPoint0, bs0.lRadius, bs0.lStartAngle, bs0.SweepAngle, bs0.lOnSegmentOption, intersectionPoints, fuzz) =
						IntersectionResult.Point Then Return True
				End Select
			Case TypeEnum.Circle
				Select Case bs1.SegmentType
					Case TypeEnum.Arc
						If Vector2d.Intersection(bs0.lPoint0, bs0.lRadius, bs1.lPoint0, bs1.Radius, bs1.lStartAngle, bs1.lSweepAngle, bs1.lOnSegmentOption, intersectionPoints, fuzz) =
					IntersectionResult.Point Then Return True
					Case TypeEnum.Circle
						If Vector2d.Intersection(bs0.lPoint0, bs0.lRadius, bs1.lPoint0, bs1.Radius, intersectionPoints, fuzz) =
											IntersectionResult.Point Then Return True
					Case TypeEnum.Line
						If Vector2d.Intersection(bs1.Point0, bs1.Point1, bs0.lPoint0, bs0.lRadius, bs1.lOnSegmentOption, intersectionPoints, fuzz) =
											IntersectionResult.Point Then Return True
				End Select
			Case TypeEnum.Line
				Select Case bs1.SegmentType
					Case TypeEnum.Arc
						If Vector2d.Intersection(bs0.lPoint0, bs0.lPoint1, bs0.lOnSegmentOption, bs1.lPoint0, bs1.Radius, bs1.lStartAngle, bs1.lSweepAngle, bs1.lOnSegmentOption, intersectionPoints, fuzz) =
											IntersectionResult.Point Then Return True
					Case TypeEnum.Circle
						If Vector2d.Intersection(bs0.Point0, bs0.Point1, bs1.lPoint0, bs1.lRadius, bs0.lOnSegmentOption, intersectionPoints, fuzz) =
											IntersectionResult.Point Then Return True
					Case TypeEnum.Line
						If Vector2d.Intersection(bs0.lPoint0, bs0.lPoint1, bs0.lOnSegmentOption, bs1.Point0, bs1.Point1, bs1.lOnSegmentOption, pt, fuzz) =
											IntersectionResult.Point Then
							intersectionPoints = New Vector2d() {pt}
							Return True
						End If
				End Select
		End Select
		' Also reached when either segment is of type None, or when a call returns any result
		' other than IntersectionResult.Point.
		Return False
	End Function

	''' <summary>
	''' Private, so a segment always gets its type and geometry from one of the factory methods.
	''' </summary>
	Private Sub New(e As eEntity)
		Me.lEntity = e
	End Sub

	Public Shared Function NewArcSegment(e As eEntity, center As Vector2d, radius As Double, startAngle As Double, sweepangle As Double, onsegmentOption As OnSegmentOptionEnum) As BoundarySegment
		Dim segment As BoundarySegment = New BoundarySegment(e)
		segment.lSegmentType = TypeEnum.Arc
		segment.lOnSegmentOption = onsegmentOption
		segment.lPoint0 = center.Clone
		' Arcs keep only center, radius and angles. GetArcStartPoint and GetArcEndPoint derive the
		' endpoints when they are needed.
		segment.lPoint1 = Nothing
		segment.lRadius = radius
		segment.lStartAngle = startAngle
		segment.lSweepAngle = sweepangle
		Return segment
	End Function
	Public Shared Function NewArcSegment(e As eEntity, ad As ArcData, onsegmentOption As OnSegmentOptionEnum) As BoundarySegment
		Return BoundarySegment.NewArcSegment(e, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, onsegmentOption)
	End Function

	Public Shared Function NewCircleSegment(e As eEntity, center As Vector2d, radius As Double) As BoundarySegment
		Dim segment As BoundarySegment = New BoundarySegment(e)
		segment.lSegmentType = TypeEnum.Circle
		segment.lOnSegmentOption = CType(0, OnSegmentOptionEnum)
		segment.lPoint0 = center.Clone
		segment.lPoint1 = Nothing
		segment.lRadius = radius
		Return segment
	End Function

	Public Shared Function NewLineSegment(e As eEntity, point0 As Vector2d, point1 As Vector2d, onSegmentOption As OnSegmentOptionEnum) As BoundarySegment
		Dim segment As BoundarySegment = New BoundarySegment(e)
		segment.lSegmentType = TypeEnum.Line
		segment.lOnSegmentOption = onSegmentOption
		segment.lPoint0 = point0.Clone
		segment.lPoint1 = point1.Clone
		segment.lRadius = 0.0
		Return segment
	End Function

	''' <summary>
	''' Changes b itself, not a copy. For arcs, offsetRight combined with a positive sweep grows the
	''' radius. For example, r = 5 with a positive sweep, offsetRight True and distance 1 gives 6.
	''' With offsetRight False and distance 5 the new radius would be 0, so the method returns False
	''' and leaves the radius unchanged.
	''' </summary>
	Public Shared Function OffsetSegment(b As BoundarySegment, offsetRight As Boolean, distance As Double) As Boolean
		Select Case b.SegmentType
			Case TypeEnum.Arc
				Dim r As Double = b.lRadius
				If offsetRight = (b.lSweepAngle > 0.0) Then
					r += distance
				Else
					r -= distance
				End If
				If r <= 0.0 Then
					Return False
				End If
				b.lRadius = r
				Return True
			Case TypeEnum.Circle
				Dim r As Double = b.lRadius
				If offsetRight Then
					r = r + distance
				Else
					r = r - distance
				End If
				If r <= 0.0 Then
					Return False
				End If
				b.lRadius = r
				Return True
			Case TypeEnum.Line
				Dim u, v As Vector2d
				' Both endpoints are shifted by distance along the normal of the line direction,
				' so the line keeps its length and direction.
				u = Vector2d.UnitVector(b.lPoint1 - b.lPoint0)
				v = distance * Vector2d.GetRotated90(u, offsetRight)
				VectorBase.Add(v, b.lPoint0)
				VectorBase.Add(v, b.lPoint1)
				Return True
		End Select
	End Function

	''' <summary>
	''' Tests the segment from point0 to point1, end points included, against the segment.
	''' </summary>
	Public Shared Function Selects(bs As BoundarySegment, point0 As Vector2d, point1 As Vector2d) As Boolean
		Dim arrPt() As Vector2d
		Select Case bs.SegmentType
			Case TypeEnum.Arc
				arrPt = Nothing
				If Vector2d.Intersection(point0, point1, bs.lPoint0, bs.lRadius, OnSegmentOptionEnum.IncludingEnds, arrPt) = IntersectionResult.Point Then
					For Each p As Vector2d In arrPt
						Dim antp As Vector2d = Nothing
						If Vector2d.OnArc(p, bs.lPoint0, bs.lRadius, bs.StartAngle, bs.SweepAngle, False, antp) Then
							Return True
						End If
					Next
				End If
				Return False
			Case TypeEnum.Circle
				' For circles any crossing of the full circle counts.
				Return Vector2d.Intersection(point0, point1, bs.lPoint0, bs.lRadius, OnSegmentOptionEnum.IncludingEnds, arrPt) = IntersectionResult.Point
			Case TypeEnum.Line
				Dim a As Vector2d = Nothing
				' Ends are included on both segments, so touching at an endpoint counts as a hit.
				Return Vector2d.Intersection(bs.Point0, bs.Point1, OnSegmentOptionEnum.IncludingEnds, point0, point1, OnSegmentOptionEnum.IncludingEnds, a) = IntersectionResult.Point
		End Select
	End Function

	''' <summary>
	''' radius is the pick tolerance around point and is passed to the matching Vector2d on-curve
	''' test for each type.
	''' </summary>
	Public Shared Function Selects(bs As BoundarySegment, point As Vector2d, radius As Double) As Boolean
		Dim pt As Vector2d = Nothing
		Select Case bs.SegmentType
			Case TypeEnum.Arc
				Return Vector2d.OnArc(point, bs.lPoint0, bs.lRadius, bs.StartAngle, bs.SweepAngle, False, pt, radius)
			Case TypeEnum.Circle
				Return Vector2d.OnCircle(point, bs.lPoint0, bs.lRadius, pt, radius)
			Case TypeEnum.Line
				Return Vector2d.OnSegment(point, bs.Point0, bs.Point1, 0.0, 0.0, pt, radius)
		End Select
	End Function

	''' <summary>
	''' crossing is handed straight to Box.Contains, which decides whether partial overlap is
	''' enough. Note that the line overload takes crossing before the points.
	''' </summary>
	Public Shared Function Selects(bs As BoundarySegment, b As MainClassLibrary.IBox, crossing As Boolean) As Boolean
		Select Case bs.SegmentType
			Case TypeEnum.Arc
				Return Box.Contains(b, bs.lPoint0, bs.lRadius, bs.StartAngle, bs.SweepAngle, crossing)
			Case TypeEnum.Circle
				Return Box.Contains(b, bs.lPoint0, bs.lRadius, crossing)
			Case TypeEnum.Line
				Return Box.Contains(b, crossing, bs.Point0, bs.Point1)
		End Select
	End Function
	''' <summary>
	''' Segments of type None produce only the type label.
	''' </summary>
	Public Overrides Function ToString() As String
		Dim str As String = ""
		str = "Segment type: " & Me.lSegmentType.ToString & " "
		Select Case Me.lSegmentType
			Case TypeEnum.Arc
				str &= "c = " & Me.lPoint0.ToString &
					   ", r = " & Me.lRadius.ToString &
					   ", sta = " & Me.lStartAngle.ToString &
					   ", swa = " & Me.lSweepAngle.ToString
			Case TypeEnum.Circle
				str &= "c = " & Me.lPoint0.ToString &
					   ", r = " & Me.lRadius.ToString
			Case TypeEnum.Line
				str &= Me.lPoint0.ToString & " -> " & Me.lPoint1.ToString
			Case TypeEnum.None
		End Select
		Return str
	End Function

	''' <summary>
	''' invert picks FromLocal, and otherwise ToLocal. Arcs go through one combined call that writes
	''' center, radius and both angles back, so the angles stay consistent with the transformed
	''' center.
	''' </summary>
	Public Sub Transform(t As TransformProvider, invert As Boolean)
		If (Me.lSegmentType = TypeEnum.Arc) Then
			If (invert) Then
				TransformProvider.FromLocal(t, Me.lPoint0, Me.lRadius, Me.lStartAngle, Me.lSweepAngle, Me.lPoint0, Me.lRadius, Me.lStartAngle, Me.lSweepAngle)
			Else
				TransformProvider.ToLocal(t, Me.lPoint0, Me.lRadius, Me.lStartAngle, Me.lSweepAngle, Me.lPoint0, Me.lRadius, Me.lStartAngle, Me.lSweepAngle)
			End If
		Else
			If (invert) Then
				' Circles have no Point1, so each point is converted only when present. Lines also
				' pass their radius of 0 through the transform.
				If (Not Me.lPoint0 Is Nothing) Then
					Me.lPoint0 = TransformProvider.FromLocal(t, Me.lPoint0)
				End If
				If (Not Me.lPoint1 Is Nothing) Then
					Me.lPoint1 = TransformProvider.FromLocal(t, Me.lPoint1)
				End If
				Me.lRadius = TransformProvider.FromLocal(t, Me.lRadius)
			Else
				If (Not Me.lPoint0 Is Nothing) Then
					Me.lPoint0 = TransformProvider.ToLocal(t, Me.lPoint0)
				End If
				If (Not Me.lPoint1 Is Nothing) Then
					Me.lPoint1 = TransformProvider.ToLocal(t, Me.lPoint1)
				End If
				Me.lRadius = TransformProvider.ToLocal(t, Me.lRadius)
			End If

		End If
	End Sub

End Class
