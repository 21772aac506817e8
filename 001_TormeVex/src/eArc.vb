' Models a three-point arc entity: two end points and a grip point on the curve define the circle,
' and the center, radius, start angle, sweep and mid point are derived from them. When the grip
' coincides with an end point or lies on the segment between the end points, the entity becomes a
' straight line instead. Each of the three points has its Validated event wired to SyncRadius,
' which recomputes the derived values. Code that writes several points at once therefore turns
' CausesValidation off around the writes and syncs once afterwards, or syncs in PostTransform. The
' nested cArc class holds the shared behaviour (hit tests, snapping, drawing, fillet, offset,
' break, cut and trim), receiving the entity as a parameter and casting it. Cut and Trim sort
' intersection points along the arc and split the arc repeatedly through Break.
Imports System.ComponentModel
Imports MainClassLibrary
Imports MainClassLibrary.IO1

Public Class eArc
	Inherits eLinearEntity

	''' <summary>
	''' Center of the circle through Point0, Grip and Point1, set by SyncRadius; reset to (0,0)
	''' while the entity is line-shaped.
	''' </summary>
	Private lCenter As New Vector2d(0, 0)
	''' <summary>
	''' Angle in radians from the center to Point0, as returned by Vector2d.Angle; zero in the line
	''' case.
	''' </summary>
	Private lStartAngle As Double
	''' <summary>
	''' True when the grip lies exactly on an end point or on the segment between them while the two
	''' end points differ. If all three points coincide it stays False with radius 0, which
	''' CheckIfValid rejects.
	''' </summary>
	Private lIsLine As Boolean
	''' <summary>
	''' Third defining point; together with Point0 and Point1 it fixes the circle, and its position
	''' decides the sign of the sweep.
	''' </summary>
	Private lGrip As New Vector2d(0, 0)
	Private lMidPoint As New Vector2d ' in the middle of the arc
	Private lPoint0 As New Vector2d ' first point
	Private lPoint1 As New Vector2d ' second Point
	''' <summary>
	''' Stays 0 while the entity is line-shaped or not yet synced.
	''' </summary>
	Private lRadius As Double = 0.0
	''' <summary>
	''' Its sign follows the travel from Point0 through the grip to Point1, and SyncRadius keeps it
	''' within (-2π, 2π).
	''' </summary>
	Private lSweepAngle As Double ' right hand rule

	<UnitsProvider("CadPanel", 2)>
	Public ReadOnly Property Center() As Vector2d
		Get
			Return lCenter.Clone
		End Get
	End Property

	Public ReadOnly Property IsLine As Boolean
		Get
			Return lIsLine
		End Get
	End Property

	Public ReadOnly Property Grip() As Vector2d
		Get
			' Returns the live field rather than a copy; its Validated event is wired to
			' SyncRadius in the constructor, and Break writes into it directly.
			Return lGrip
		End Get
	End Property

	<UnitsProvider("CadPanel", 2)>
	Public ReadOnly Property MidPoint() As Vector2d
		Get
			Return lMidPoint.Clone
		End Get
	End Property

	<UnitsProvider("CadPanel", 2)>
	Public ReadOnly Property Point0() As Vector2d
		Get
			Return lPoint0
		End Get
	End Property

	<UnitsProvider("CadPanel", 2)>
	Public ReadOnly Property Point1() As Vector2d
		Get
			Return lPoint1
		End Get
	End Property

	' only set Radius upon creation without knowledge of other data or magic will happen: 
	<UnitsProvider("CadPanel", 2)>
	Public Property Radius() As Double
		Get
			Return lRadius
		End Get
		Set(ByVal value As Double)
			' Each point is moved onto the new circle with its validation switched off, so
			' SyncRadius does not fire on a half-updated set of points; start and sweep angles are
			' left as they were.
			If Not IsOpen Then Throw New System.Exception("Not open for editing.")
			lRadius = value
			lGrip.CausesValidation = False
			Vector2d.Assign(Vector2d.Nearest(lGrip, lCenter, lRadius), lGrip)
			lGrip.CausesValidation = True
			lPoint0.CausesValidation = False
			Vector2d.Assign(Vector2d.Nearest(lPoint0, lCenter, lRadius), lPoint0)
			lPoint0.CausesValidation = True
			lPoint1.CausesValidation = False
			Vector2d.Assign(Vector2d.Nearest(lPoint1, lCenter, lRadius), lPoint1)
			lPoint1.CausesValidation = True
			' lMidPoint has no validation handler attached, so it is assigned without toggling
			' CausesValidation.
			Vector2d.Assign(Vector2d.Nearest(lMidPoint, lCenter, lRadius), lMidPoint)
		End Set
	End Property

	<UnitsAttribute("rad")>
	Public ReadOnly Property StartAngle() As Double
		Get
			Return lStartAngle
		End Get
	End Property

	<UnitsAttribute("rad")>
	Public ReadOnly Property SweepAngle() As Double
		Get
			Return lSweepAngle
		End Get
	End Property

	''' <summary>
	''' Fills the inherited property fields (centroid, length, area, inertias, section moduli,
	''' plastic centroid and moduli). The line case passes the two end points as a point list; the
	''' arc case passes center, radius and angles.
	''' </summary>
	Protected Overrides Sub CalculateGeometricalPropertiesInternal()
		If IsLine Then
			Dim lstPnts As New List(Of Vector2d)(Point0, lPoint1)
			Vector2d.CalculateGeometricalProperties(lstPnts, lThickness, lCentroid, lLength,
																											lArea, lIx, lIy, lIz, lSx, lSy)
			Vector2d.CalculatePlasticSectionModuli(lstPnts, lThickness, lCentroidPlastic, lZx,
																											lZy, 100, 0.0001)
		Else
			Call Vector2d.CalculateGeometricalProperties(Center, Radius, lStartAngle, lSweepAngle,
																									lThickness, lCentroid, lLength, lArea, lIx,
																									lIy, lIz, lSx, lSy)
			Call Vector2d.CalculatePlasticSectionModuli(Center, Radius, lStartAngle, lSweepAngle,
																									lThickness, lCentroidPlastic, lZx, lZy, 10, 0.0001)
		End If
	End Sub

	''' <summary>
	''' Always forwards the arc parameters (center, radius, angles, thickness) to the Vector2d
	''' routine, which fills retAreas and retCentroids for the given axis.
	''' </summary>
	Protected Overrides Sub CalculateSplitAreaProperties(axisIndex As Integer, axisOrdinate As Double, ByRef retAreas As Double(), ByRef retCentroids As Double())
		Vector2d.CalculateSplitAreaProperties(lCenter, lRadius, lStartAngle, lSweepAngle, lThickness, axisIndex,
																					axisOrdinate, retAreas, retCentroids)
	End Sub

	''' <summary>
	''' A line-shaped entity is valid with radius 0, but an arc needs a positive radius; msg is
	''' never written.
	''' </summary>
	Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
		If Not lIsLine AndAlso lRadius <= 0.0 Then Return False
		Return True
	End Function

	''' <summary>
	''' Grip indices 0, 1 and 2 map to lGrip, lPoint0 and lPoint1. Each Grip gets the field object
	''' itself, which is what lets PreTransform reach these points through GrippedPoint.
	''' </summary>
	Protected Overrides Sub CreateGrips()
		lGrips.Clear()
		lGrips.Add(New Grip(Me, 0, lGrip))
		lGrips.Add(New Grip(Me, 1, lPoint0))
		lGrips.Add(New Grip(Me, 2, lPoint1))
		Call OnGripsCreated(New EventArgs)
	End Sub

	''' <summary>
	''' Forwards the arc parameters and the reference point; x, y and r are filled by
	''' Vector2d.FindMaxFiberDistance.
	''' </summary>
	Protected Overrides Sub FindMaxFiberDistance(referencePoint As Vector2d, ByRef x As Double, ByRef y As Double, ByRef r As Double)
		Call Vector2d.FindMaxFiberDistance(lCenter, lRadius, lStartAngle, lSweepAngle, referencePoint, x, y, r)
	End Sub

	''' <summary>
	''' A line-shaped arc yields just its two end points. Otherwise the arc is approximated by
	''' points from Vector2d.GetFencePoints, using the segment angle and minimum count given by the
	''' caller.
	''' </summary>
	Public Overloads Shared Function GetFencePoints(e As eArc, Optional angleSegment As Double = Math.PI / 10,
																									Optional minimumSegmentCount As Integer = 3) As List(Of Vector2d)
		If e.IsLine Then
			Dim rv As New List(Of Vector2d)
			rv.Add(e.lPoint0, False)
			rv.Add(e.lPoint1, False)
			Return rv
		End If
		Return Vector2d.GetFencePoints(e.lCenter, e.lRadius, e.lStartAngle, e.lSweepAngle, angleSegment,
																		minimumSegmentCount, 3, Math.PI / 10, True, True)
	End Function

	' not to be used by programmer. Used by Clone and Assign
	Public Sub New(eLst As EntityList)
		' Handlers are attached while all points are still (0,0), so no sync happens during
		' construction; the first edit of any defining point triggers SyncRadius.
		MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cArc)))
		' circumvent syncing upon creation
		Call EntityClass.AddValidationHandlers(Me, lPoint0)
		Call EntityClass.AddValidationHandlers(Me, lPoint1)
		Call EntityClass.AddValidationHandlers(Me, lGrip)
		AddHandler lPoint0.Validated, AddressOf SyncRadius
		AddHandler lPoint1.Validated, AddressOf SyncRadius
		AddHandler lGrip.Validated, AddressOf SyncRadius
		Call CreateGrips()
	End Sub

	''' <summary>
	''' Recomputes every derived field from the three defining points. It is the single source of
	''' center, radius, angles and mid point, and runs on point validation, from PostTransform, and
	''' whenever a grip is moved.
	''' </summary>
	Protected Friend Sub SyncRadius(ByVal sender As Object, ByVal e As MainClassLibrary.ValidatingEventArgs)
		If Vector2d.Eq(lPoint0, lGrip, 0) OrElse Vector2d.Eq(lPoint1, lGrip, 0) OrElse
			Vector2d.OnSegment(lGrip, lPoint0, lPoint1, 1.0E-06) Then
			' Point-equality tests use tolerance 0, while the on-segment test allows 1e-6. If the
			' end points also coincide, lIsLine stays False and the radius becomes 0.
			lIsLine = Not Vector2d.Eq(lPoint0, lPoint1, 0)
			If lIsLine Then
				Vector2d.Assign(Vector2d.InterpolatedPoint(lPoint0, lPoint1, 0.5), lMidPoint)
			End If
			lCenter.SetValues(0, 0)
			lRadius = 0
			lStartAngle = 0
			lSweepAngle = 0
		Else
			lIsLine = False
			Vector2d.GetCircle(lPoint0, lGrip, lPoint1, lRadius, lCenter)
			' Example: center (0,0), Point0 (1,0) gives a start angle of 0. With Grip (0,1),
			' a2=π/2 and Point1 (-1,0) gives a3=π, so a3>a2 and the sweep is +π. With Grip (0,-1),
			' a2=3π/2>a3, so the sweep is π−2π=−π, going the other way through the grip.
			lStartAngle = Vector2d.Angle(lPoint0(0) - lCenter(0), lPoint0(1) - lCenter(1))
			Dim a1 As Double = lStartAngle
			Dim a2 = Vector2d.Angle(lGrip(0) - lCenter(0), lGrip(1) - lCenter(1)) - a1 ' angle from start to grip
			Dim a3 = Vector2d.Angle(lPoint1(0) - lCenter(0), lPoint1(1) - lCenter(1)) - a1 ' angle from start to end point
			' Both relative angles are brought into [0, 2π), so comparing them tells whether the
			' grip is met before the end point when travelling in the positive direction.
			If a2 < 0 Then a2 += 2 * Math.PI 'angle to grip-point in positive direction (always)
			If a3 < 0 Then a3 += 2 * Math.PI ' angle to end-point in positive direction (always)
			' if a3 > a2 then positive sweep
			If a3 > a2 Then
				lSweepAngle = a3 ' cannot normalize because sweep angle possibly enlarges
			Else
				lSweepAngle = a3 - Math.PI * 2
			End If
			' The mid point is Point0 rotated by half the signed sweep; in the example above it is
			' (0,1) for sweep +π and (0,-1) for sweep −π.
			Vector2d.Assign(Vector2d.GetRotated(lPoint0, lCenter, lSweepAngle / 2), lMidPoint)
		End If
	End Sub

	''' <summary>
	''' Holds the behaviour shared by arc entities. Every method casts the IeEntity it receives to
	''' eArc, so it must only be handed arcs.
	''' </summary>
	Public Class cArc
		Inherits eEntity.cEntity
		Implements IcBoundary, IcExtend, IcFillet, IcBreak, IcOffset, IcTrim, IcCut
		' these offsets are calculated during Draw, an area that does not need to be re-created yet is re-used / overwritten
		' negative angles, the reason why: GDI displays negative or zero sweep angles as positive sweep, eg zero sweep will draw full circle, 
		' negative sweep is NOT drawn clockwise, but reversed to positive and drawn counterclockwise.
		Private lPCSBox As System.Drawing.RectangleF
		Private lPCSStartAngle, lPCSSweepAngle As Single ' on screen, clock-wise == positive

		''' <summary>
		''' An arc cannot be filleted with itself, only with other entities.
		''' </summary>
		Public ReadOnly Property CanFilletWithItself As Boolean Implements IcFillet.CanFilletWithItself
			Get
				Return False
			End Get
		End Property

		Public ReadOnly Property CanFilletWithOthers As Boolean Implements IcFillet.CanFilletWithOthers
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
			Get
				Return DrawOrderPriorityEnum.Line
			End Get
		End Property

		Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
			Get
				Return New EntityEditorArc(Me.CadPanel)
			End Get
		End Property

		Public Overrides ReadOnly Property eType As Type
			Get
				Return GetType(eArc)
			End Get
		End Property

		' public constructor is required to create a derived instance
		Public Sub New(cp As CadPanel)
			MyBase.New(cp, "Arc")
		End Sub

		''' <summary>
		''' For a line-shaped entity this is a plain segment/segment test. Otherwise the selection
		''' segment is intersected with the full circle, and a hit counts only if one intersection
		''' point falls within the arc's angular range.
		''' </summary>
		Public Overloads Overrides Function Selects(e As IeEntity, point0 As Vector2d, point1 As Vector2d) As Boolean
			Dim eArc As eArc = DirectCast(e, eArc)
			If eArc.IsLine Then Return Vector2d.Intersection(eArc.Point0, eArc.Point1, OnSegmentOptionEnum.IncludingEnds, point0, point1,
																											OnSegmentOptionEnum.IncludingEnds, , 1.0E-06) = IntersectionResult.Point
			Dim pt As Vector2d() = Nothing
			If Vector2d.Intersection(point0, point1, eArc.Center, eArc.Radius, OnSegmentOptionEnum.IncludingEnds, pt, 1.0E-06) = _
					IntersectionResult.Point Then
				For Each p In pt
					If Vector2d.OnArc(p, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, False, , 1.0E-06, 1.0E-06) Then Return True
				Next
			End If
			Return False
		End Function

		''' <summary>
		''' radius acts as the pick tolerance around point for both the segment and the arc test.
		''' </summary>
		Public Overloads Overrides Function Selects(e As IeEntity, point As Vector2d, radius As Double) As Boolean
			Dim eArc As eArc = DirectCast(e, eArc)
			If eArc.IsLine Then
				If Vector2d.OnSegment(point, eArc.Point0, eArc.Point1, radius) Then Return True
			Else
				If Vector2d.OnArc(point, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, False, , radius, 1.0E-06) _
					Then Return True
			End If
			Return False
		End Function

		''' <summary>
		''' crossing is passed through unchanged, so window versus crossing semantics are decided by
		''' Box.Contains.
		''' </summary>
		Public Overloads Overrides Function Selects(e As IeEntity, b As IBox, crossing As Boolean) As Boolean
			Dim eArc As eArc = DirectCast(e, eArc)
			If eArc.IsLine Then
				Return Box.Contains(b, crossing, {eArc.Point0, eArc.Point1})
			Else
				Return Box.Contains(b, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, crossing)
			End If
		End Function

		''' <summary>
		''' Open entities never snap. The cursor must first lie within PickRadius of the segment or
		''' arc, which also yields pt, the nearest point used by the Nearest and Intersection flags.
		''' The function returns True once that test passes, even if no SnapSet was added.
		''' </summary>
		Public Overrides Function Snap(e As IeEntity, sc As SnapConstraint) As Boolean
			If e.IsOpen Then Return False
			Dim eArc As eArc = DirectCast(e, eArc)
			Dim pt As Vector2d = Nothing
			Dim v As Vector2d
			Dim pArray As Vector2d() = Nothing
			If eArc.IsLine Then
				If Not Vector2d.OnSegment(sc.PointToConstrain, eArc.Point0, eArc.Point1, pt, sc.PickRadius) Then Return False
			ElseIf Not Vector2d.OnArc(sc.PointToConstrain, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle,
														False, pt,
														sc.PickRadius, 1.0E-06) Then
				Return False
			End If
			For Each sf As SnapFlagsEnum In sc.FlagsList
				' always make a new instance
				v = sc.PointToConstrain.Clone
				Select Case sf
					Case SnapFlagsEnum.Center
						Vector2d.Assign(eArc.Center, v)
						sc.SnapSets.Add(New SnapSet(sc, sf, v, eArc))
					Case SnapFlagsEnum.EndPoint
						' the Grip is not necessarily between the two end points, so use all three point to snap to
						Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain,
																			{eArc.Point0, eArc.Point1, eArc.Grip}), v)
						sc.SnapSets.Add(New SnapSet(sc, sf, v, eArc))
					Case SnapFlagsEnum.Insertion
						' Insertion snaps to a centroid only when properties are auto-calculated;
						' if both centroids are displayed, the one nearer the cursor wins.
						If eArc.AutoCalcProperties Then
							Dim vIns As Vector2d
							If eArc.DisplayCentroidPlastic AndAlso eArc.DisplayCentroid Then
								vIns = Vector2d.Closest(sc.PointToConstrain, {eArc.Centroid, eArc.CentroidPlastic})
							ElseIf eArc.DisplayCentroidPlastic Then
								vIns = eArc.CentroidPlastic
							Else
								vIns = eArc.Centroid
							End If
							Vector2d.Assign(vIns, v)
							sc.SnapSets.Add(New SnapSet(sc, sf, v, eArc))
						End If
					Case SnapFlagsEnum.Midpoint
						Vector2d.Assign(eArc.MidPoint, v)
						sc.SnapSets.Add(New SnapSet(sc, sf, v, eArc))
					Case SnapFlagsEnum.Nearest
						Vector2d.Assign(pt, v)
						sc.SnapSets.Add(New SnapSet(sc, sf, v, eArc))
					Case SnapFlagsEnum.Perpendicular
						If sc.BasePoint IsNot Nothing Then
							' two points on the site of the prpendicular to the circle that has BasePoint on it:
							Dim p0 As Vector2d = Vector2d.Nearest(sc.BasePoint, eArc.Center, eArc.Radius)
							Dim p1 As Vector2d = Vector2d.Farthest(sc.BasePoint, eArc.Center, eArc.Radius)
							v = Vector2d.Closest(v, {p0, p1})
							' It the basepoint is also the mousepoint (which happens!)
							' then the vector will be on the arc, so v will effectively not change.
							' adding the snapSet will add double entries.
							If Not Vector2d.Eq(v, sc.BasePoint, 0) Then sc.SnapSets.Add(New SnapSet(sc, sf, v, eArc))
						End If
					Case SnapFlagsEnum.Quadrant
						' GetQuadrantClosest may return Nothing, for example when no quadrant
						' point lies within the arc's sweep, and then no SnapSet is added.
						v = Vector2d.GetQuadrantClosest(eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, v)
						If v IsNot Nothing Then sc.SnapSets.Add(New SnapSet(sc, sf, v, eArc))
					Case SnapFlagsEnum.Intersection
						' Intersection snapping works in two phases: the first entity under the
						' cursor stores its arc data in sc.IntersectionArgs, and a later entity
						' intersects itself with those stored data. This arc is always treated
						' with OnSegmentOptionEnum.Extend.
						If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
							sc.IntersectionArgs.SetArcArgs(sc, eArc, pt, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle,
																							OnSegmentOptionEnum.Extend)
						Else
							Dim ir As IntersectionResult
							Select Case sc.IntersectionArgs.SegmentType
								Case IntersectionArgs.SegmentTypeEnum.Arc
									ir =
										Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius,
																						sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle,
																						sc.IntersectionArgs.OnSegmentOption, eArc.Center, eArc.Radius, eArc.StartAngle,
																						eArc.SweepAngle, OnSegmentOptionEnum.Extend, pArray, 1.0E-06, 1.0E-06)
								Case IntersectionArgs.SegmentTypeEnum.Circle
									ir =
										Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, eArc.Center,
																						eArc.Radius, eArc.StartAngle, eArc.SweepAngle,
																						OnSegmentOptionEnum.Extend, pArray, 1.0E-06, 1.0E-06)
								Case IntersectionArgs.SegmentTypeEnum.Line
									ir =
										Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1,
																						sc.IntersectionArgs.OnSegmentOption, eArc.Center, eArc.Radius, eArc.StartAngle,
																						eArc.SweepAngle, OnSegmentOptionEnum.Extend, pArray, 1.0E-06, 1.0E-06)
							End Select
							If ir = IntersectionResult.Point Then
								' When there are two intersection points, the one nearest the
								' cursor is used.
								Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, pArray), v)
								sc.SnapSets.Add(New SnapSet(sc, sf, v, eArc))
							End If
						End If
				End Select
			Next
			Return True
		End Function

		Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)
			Dim eArc As eArc = DirectCast(e, eArc)
			If e.DisplayHandle Then
				' Text is placed at the mid point and turned a quarter turn from the
				' center-to-mid-point direction, so it runs along the arc's tangent there.
				TextStyle.DrawText(eArc, "h" & eArc.Handle.ToString, CadPanel.TextStyleDictionary.GeometricalProperties,
												eArc.lMidPoint, Vector2d.Angle(eArc.lMidPoint - eArc.lCenter) + Math.PI / 2, args,
												TextRenderer.RenderModeEnum.IgnoreSpecialChars)
			End If
			If e.CustomTag <> "" Then
				TextStyle.DrawText(e, e.CustomTag, CadPanel.TextStyleDictionary.GeometricalProperties, eArc.lMidPoint,
												Vector2d.Angle(eArc.lMidPoint - eArc.lCenter) + Math.PI / 2, args,
												TextRenderer.RenderModeEnum.Default)
			End If

			' The pen is widened to the entity thickness converted to screen units, but never made
			' thinner than it already is.
			Call Layer.SetPenWidth(args.LinePen, Math.Max(args.LinePen.Width, args.TransformPCS.ToPCS(eArc.Thickness)))
			' A straight line is drawn instead of an arc when the entity is line-shaped, the
			' radius is 0, or the arc length |radius·sweep| maps to under one screen unit. For
			' example, radius 0.5 and sweep 1 rad give a length of 0.5, which is drawn as a
			' segment if ToPCS keeps it below 1. This avoids GDI turning a zero sweep into a full
			' circle.
			If eArc.lIsLine OrElse eArc.lRadius = 0 OrElse Math.Abs(args.TransformPCS.ToPCS(eArc.lRadius * eArc.lSweepAngle)) < 1 Then ' if the whole thingy is less than 1 pnt on screen
				args.Graphics.DrawLine(args.LinePen, args.TransformPCS.ToPCS(eArc.Point0),
															args.TransformPCS.ToPCS(eArc.Point1))
			Else
				' Converts the world-space arc into the screen bounding box and Single angles in
				' GDI's convention, written into the reusable lPCS fields.
				args.TransformPCS.ToPCS(eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, lPCSBox,
																lPCSStartAngle, lPCSSweepAngle)
				args.Graphics.DrawArc(args.LinePen, lPCSBox, lPCSStartAngle, lPCSSweepAngle)
			End If
			Call eLinearEntity.DrawDisplayedItems(eArc, args)
		End Sub

		Public Function GetAllBoundaries(e As eEntity, sc As SelectionContext) As List(Of BoundarySegment) _
			Implements IcBoundary.GetAllBoundaries
			Dim eArc As eArc = DirectCast(e, eArc)
			Dim lst As New List(Of BoundarySegment)
			' Reports a single arc boundary built from the derived arc parameters, ends included.
			lst.Add(BoundarySegment.NewArcSegment(e, eArc.Center, _
																						eArc.Radius, eArc.StartAngle, _
																						eArc.SweepAngle, OnSegmentOptionEnum.IncludingEnds), False)
			Return lst
		End Function

		Public Sub GetExtendableSegments(e As eEntity, segments As List(Of ExtentableSegment)) _
			Implements IcExtend.GetExtendableSegments
			Dim eArc As eArc = DirectCast(e, eArc)
			' Extension is described by the three defining points, and both ends may be extended.
			segments.Add(ExtentableSegment.NewArcSegment(eArc, eArc.Point0, eArc.Grip, eArc.Point1,
													ExtentableSegment.ExtendAllowedEnum.BothWays), False)
		End Sub


		Public Function GetFilletSegment(e As eEntity, atPoint As Vector2d, fuzz As Double,
																																	ByRef segment As CornerJoinerClass.Segment) As Boolean _
			Implements IcFillet.GetFilletSegment
			Dim eArc As eArc = DirectCast(e, eArc)
			Dim ptOn As Vector2d = Nothing
			' ptOn receives the point on the entity nearest atPoint; the segment carries it so the
			' fillet knows which side was picked.
			If eArc.IsLine AndAlso Vector2d.OnSegment(atPoint, eArc.Point0, eArc.Point1, ptOn, fuzz) Then
				segment = CornerJoinerClass.Segment.NewLineSegment(e, eArc.Point0, eArc.Point1, 0, ptOn)
				Return True
			ElseIf Vector2d.OnArc(atPoint, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, False, ptOn,
														fuzz, 1.0E-06) Then
				segment = CornerJoinerClass.Segment.NewArcSegment(e, eArc.Point0, eArc.Grip, eArc.Point1, 0, ptOn)
				Return True
			End If
			Return False
		End Function

		Public Sub GetFilletStub(segment As CornerJoinerClass.Segment, indexLimit As Integer,
																ByRef points As MainClassLibrary.List(Of MainClassLibrary.Vector2d), ByRef arcGrips As MainClassLibrary.List(Of Vector2d)) _
			Implements IcFillet.GetFilletStub
			Dim eLine As eArc = DirectCast(segment.Entity, eArc)
			' Only the starting point in the segment's reading direction is added: Point1 when
			' read in reverse, otherwise Point0.
			If segment.ReadInReverse Then
				points.Add(eLine.Point1.Clone, False)
			Else
				points.Add(eLine.Point0.Clone, False)
			End If
		End Sub

		Public Overrides Function GetNew(eLst As EntityList) As eEntity
			Return New eArc(eLst)
		End Function

		Public Function GetOffsetClone(e As eEntity, point As Vector2d,
																										distance As Double) As eEntity Implements IcOffset.GetOffsetClone
			' Throws for a non-positive distance; the pick point only chooses the side.
			If distance <= 0 Then Throw New System.Exception("distance must be > 0")
			Dim P As eArc = DirectCast(e, eArc)
			If P.IsLine Then
				' A line-shaped arc is moved sideways toward the pick point by distance.
				Dim dx As Double = P.Point1(0) - P.Point0(0)
				Dim dy As Double = P.Point1(1) - P.Point0(1)
				Dim s As Double = distance / Vector2d.Distance(P.Point0, P.Point1)
				' The cross product of the line direction with the vector to the pick point gives
				' the side. (-dy, dx)·s is a perpendicular of length distance. Example: P0 (0,0),
				' P1 (2,0), distance 1, pick (1,5): s=0.5, the cross product is 10>0, so every
				' point shifts by (0,1).
				If dx * (point(1) - P.Point0(1)) - dy * (point(0) - P.Point0(0)) < 0 Then s = -s
				Dim nl As eArc = DirectCast(P.Clone, eArc)
				nl.Open()
				For Each v As Vector2d In {nl.Point0, nl.Grip, nl.Point1}
					v.SetValues(v(0) - dy * s, v(1) + dx * s)
				Next
				nl.Close()
				Return nl
			End If
			Dim d_cp As Double = Vector2d.Distance(point, P.Center)
			' A pick inside the circle shrinks the radius, so a distance of at least the radius
			' would give zero or a negative radius and Nothing is returned. Example: radius 5,
			' distance 6 from inside returns Nothing, while distance 2 gives radius 3 and a pick
			' outside gives radius 7.
			If d_cp < P.Radius AndAlso distance >= P.Radius Then Return Nothing
			Dim n As eArc = DirectCast(P.Clone, eArc)
			n.Open()
			If d_cp > n.Radius Then
				' The Radius setter moves the points radially onto the new circle, so the offset
				' arc keeps its start and sweep angles.
				n.Radius += distance
			Else
				n.Radius -= distance
			End If
			n.Close()
			Return n
		End Function

		''' <summary>
		''' Validation is switched off while each defining point is copied so that SyncRadius does
		''' not run on a partly copied arc. The derived fields are then copied directly instead of
		''' being recomputed.
		''' </summary>
		Protected Friend Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
			Dim sourceArc As eArc = DirectCast(source, eArc)
			Dim destArc As eArc = DirectCast(dest, eArc)
			Call eLinearEntity.Assign(sourceArc, destArc)
			destArc.lGrip.CausesValidation = False
			Vector2d.Assign(sourceArc.lGrip, destArc.lGrip)
			destArc.lGrip.CausesValidation = True
			destArc.lPoint0.CausesValidation = False
			Vector2d.Assign(sourceArc.lPoint0, destArc.lPoint0)
			destArc.lPoint0.CausesValidation = True
			destArc.lPoint1.CausesValidation = False
			Vector2d.Assign(sourceArc.lPoint1, destArc.lPoint1)
			destArc.lPoint1.CausesValidation = True
			Vector2d.Assign(sourceArc.lCenter, destArc.lCenter)
			Vector2d.Assign(sourceArc.lMidPoint, destArc.lMidPoint)
			destArc.lIsLine = sourceArc.lIsLine
			destArc.lRadius = sourceArc.lRadius
			destArc.lStartAngle = sourceArc.lStartAngle
			destArc.lSweepAngle = sourceArc.lSweepAngle
			destArc.lThickness = sourceArc.lThickness
		End Sub

		''' <summary>
		''' Splits the arc at the point nearest point, within pickRadius. It fails when the split
		''' point is not on the arc or falls exactly on an end point. On success it appends two new
		''' arcs to retEntities, each gets a grip at its angular middle, and the original is left
		''' for the caller to remove.
		''' </summary>
		Public Function Break(e As eEntity, point As Vector2d, pickRadius As Double, ByRef retEntities As List(Of eEntity)) As Boolean _
			Implements IcBreak.Break

			Dim eArc As eArc = DirectCast(e, eArc)

			Dim ptOn As Vector2d = Nothing
			If Not Vector2d.OnArc(point, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, False,
														ptOn, pickRadius, 1.0E-06) Then Return False
			If ptOn = eArc.Point0 OrElse ptOn = eArc.Point1 Then Return False
			' a0 is the angle from Point0 to ptOn measured in the sweep's direction. Example:
			' center (0,0), Point0 (1,0), ptOn (0,1), positive sweep gives a0=π/2, so the first
			' piece's grip is at π/4, about (0.707, 0.707).
			Dim a0 As Double = Vector2d.Angle(eArc.Point0 - eArc.Center, ptOn - eArc.Center, eArc.SweepAngle > 0)
			Dim pt As Vector2d = Vector2d.GetRotated(eArc.Point0, eArc.Center, a0 / 2)
			' New pieces are created in the panel's current entity list and opened, so writing
			' their points triggers SyncRadius through validation.
			Dim e0 As eArc = New eArc(CadPanel.CurrentEntityList)
			e0.Open()
			eEntity.AssignPartial(e, e0)
			Vector2d.Assign(eArc.Point0, e0.Point0)
			Vector2d.Assign(pt, e0.Grip)
			Vector2d.Assign(ptOn, e0.Point1)
			e0.Close()
			retEntities.Add(e0, False)

			a0 = Vector2d.Angle(ptOn - eArc.Center, eArc.Point1 - eArc.Center, eArc.SweepAngle > 0)
			pt = Vector2d.GetRotated(ptOn, eArc.Center, a0 / 2)
			Dim e1 As eArc = New eArc(CadPanel.CurrentEntityList)
			e1.Open()
			eEntity.AssignPartial(e, e1)
			Vector2d.Assign(ptOn, e1.Point0)
			Vector2d.Assign(pt, e1.Grip)
			Vector2d.Assign(eArc.Point1, e1.Point1)
			e1.Close()
			retEntities.Add(e1, False)
			Return True
		End Function

		''' <summary>
		''' Extents are taken from the end points plus the quadrant points that lie within the
		''' sweep, since an arc can bulge past both ends.
		''' </summary>
		Protected Friend Overrides Sub CalculateBoundingBox(e As IeEntity)
			Dim eArc As eArc = DirectCast(e, eArc)

			BoundingBox.CalculateExtents(e.BoundingBox, {eArc.Point0, eArc.Point1})
			If eArc.IsLine Then
				BoundingBox.CalculateExtents(e.BoundingBox, {eArc.Point0, eArc.Point1})
				Return
			End If
			BoundingBox.CalculateExtents(e.BoundingBox,
																										New IEnumerable(Of Vector2d)() {New Vector2d() {eArc.Point0, eArc.Point1},
																										Vector2d.GetQuadrants(eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle)})
		End Sub

		''' <summary>
		''' Collects every intersection with the boundaries, sorts them along the arc with
		''' ArcPositionComparer, and breaks the arc at them in order. retEntities starts with the
		''' original arc.
		''' </summary>
		Public Function Cut(e As eEntity, boundaries As List(Of BoundarySegment),
																		ByRef retEntities As List(Of eEntity)) As Boolean Implements IcCut.Cut
			Dim eArc As eArc = DirectCast(e, eArc)
			Dim n0 As eArc
			Dim cmpr As Vector2d.ArcPositionComparer
			Dim j As Integer

			Dim lst As New List(Of Vector2d)
			Dim ptOn As Vector2d = Nothing
			Dim pArray As Vector2d() = Nothing
			cmpr = New Vector2d.ArcPositionComparer(eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle)
			For Each b In boundaries
				Select Case b.SegmentType
					Case BoundarySegment.TypeEnum.Arc
						If Vector2d.Intersection(eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle,
																				OnSegmentOptionEnum.IncludingEnds, b.Point0, b.Radius, b.StartAngle, b.SweepAngle,
																				OnSegmentOptionEnum.IncludingEnds, pArray, 1.0E-06, 1.0E-06) = IntersectionResult.Point Then lst.AddRange(pArray)

					Case BoundarySegment.TypeEnum.Circle
						If Vector2d.Intersection(b.Point0, b.Radius, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pArray, 1.0E-06, 1.0E-06) = IntersectionResult.Point Then lst.AddRange(pArray)
					Case BoundarySegment.TypeEnum.Line
						If Vector2d.Intersection(b.Point0, b.Point1, OnSegmentOptionEnum.IncludingEnds, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pArray, 1.0E-06, 1.0E-06) = IntersectionResult.Point Then lst.AddRange(pArray)
				End Select
			Next
			If lst.Count = 0 Then Return False
			' Sorting along the arc means each next point lies on the latest second piece, which
			' Break appends at the end of the list, so the inner scan reaches it after the current
			' index.
			lst.SortStacked(cmpr)

			retEntities.Add(eArc, False)
			For i As Integer = 0 To lst.Count - 1
				ptOn = lst(i)
				j = 0
				While j < retEntities.Count
					n0 = DirectCast(retEntities(j), eArc)
					' Break returns False for points on a piece's end or off that piece, so such a
					' piece is kept and the scan moves on.
					If Break(n0, ptOn, 1.0E-06, retEntities) Then
						retEntities.RemoveAt(j)
						i += 1
						If i >= lst.Count Then Exit While
						ptOn = lst(i)
					End If
					j += 1
				End While
			Next
			Return True
		End Function

		''' <summary>
		''' Finds boundary intersections and selection points as TrimControlPoints, picks break
		''' points around each selection, splits the arc there, then drops the pieces the selector
		''' touches.
		''' </summary>
		Public Function Trim(e As eEntity, boundaries As List(Of BoundarySegment),
										s As sSelector, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcTrim.Trim
			Dim eArc As eArc = DirectCast(e, eArc)
			Dim eToBeBroken As eEntity
			Dim Keep As Boolean
			Dim j As Integer
			Dim lst As New List(Of Vector2d)
			Dim ptOn As Vector2d = Nothing
			Dim pArray As Vector2d() = Nothing
			Dim lstTrimPoints = New List(Of Vector2d)
			Dim cmpr As Vector2d.ArcPositionComparer
			Dim cpToBeBroken As eEntity.TrimControlPoint = Nothing
			Dim retPoints As New List(Of Vector2d)
			cmpr = New Vector2d.ArcPositionComparer(eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle)
			For Each b In boundaries
				Select Case b.SegmentType
					Case BoundarySegment.TypeEnum.Arc
						If Vector2d.Intersection(eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle,
																				OnSegmentOptionEnum.IncludingEnds, b.Point0, b.Radius, b.StartAngle, b.SweepAngle,
																				OnSegmentOptionEnum.IncludingEnds, pArray, 1.0E-06, 1.0E-06) = IntersectionResult.Point _
								Then eEntity.TrimControlPoint.AddNewToList(pArray, eEntity.TrimControlPoint.CodeEnum.Boundary, lstTrimPoints)
					Case BoundarySegment.TypeEnum.Circle
						If Vector2d.Intersection(b.Point0, b.Radius, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pArray, 1.0E-06, 1.0E-06) = IntersectionResult.Point _
								Then eEntity.TrimControlPoint.AddNewToList(pArray, eEntity.TrimControlPoint.CodeEnum.Boundary, lstTrimPoints)
					Case BoundarySegment.TypeEnum.Line
						If Vector2d.Intersection(b.Point0, b.Point1, OnSegmentOptionEnum.IncludingEnds, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pArray, 1.0E-06, 1.0E-06) = IntersectionResult.Point _
								Then eEntity.TrimControlPoint.AddNewToList(pArray, eEntity.TrimControlPoint.CodeEnum.Boundary, lstTrimPoints)
				End Select
			Next

			Select Case s.SelectorType
				Case SelectorTypeEnum.Box
					Dim windowBox As sWindowBox = DirectCast(s, sWindowBox)
					' Box.Intersects fills lst with the points where the window edges cross the
					' arc; the list is cleared after use, since lst is not used again.
					If Box.Intersects(windowBox, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, lst, 1.0E-06, False) Then
						Call eEntity.TrimControlPoint.AddNewToList(lst, eEntity.TrimControlPoint.CodeEnum.Selection, lstTrimPoints)
						lst.Clear()
					End If
				Case SelectorTypeEnum.Line
					Dim crossingLine As sCrossingLine = DirectCast(s, sCrossingLine)
					If Vector2d.Intersection(crossingLine.Point0, crossingLine.Point1, OnSegmentOptionEnum.IncludingEnds, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pArray, 1.0E-06, 1.0E-06) = IntersectionResult.Point _
									Then Call eEntity.TrimControlPoint.AddNewToList(pArray, eEntity.TrimControlPoint.CodeEnum.Selection, lstTrimPoints)
				Case SelectorTypeEnum.Point
					Dim pickPoint As sPickPoint = DirectCast(s, sPickPoint)
					If Vector2d.OnArc(pickPoint.PointWCS, eArc.Center, eArc.Radius, eArc.StartAngle, eArc.SweepAngle, False,
														ptOn, CadPanel.CursorCP.PickZoneRadiusWCS, 1.0E-06) _
								Then Call eEntity.TrimControlPoint.AddNewToList(ptOn, eEntity.TrimControlPoint.CodeEnum.Selection, lstTrimPoints)
			End Select
			If lstTrimPoints.Count = 0 Then Return False

			lstTrimPoints.SortStacked(cmpr)
			' Walking along the arc, a boundary met before any selection is held in cpToBeBroken
			' and emitted when a selection follows, and a boundary met after a selection is
			' emitted directly. So each selection contributes its nearest boundary on each side.
			' Example: B1, B2, S, B3 yields B2 and B3.
			For Each cP As eEntity.TrimControlPoint In lstTrimPoints
				If cP.Code = eEntity.TrimControlPoint.CodeEnum.Boundary Then
					If Keep Then
						retPoints.Add(cP.Clone, False)
					Else
						cpToBeBroken = cP
					End If
					Keep = False
				ElseIf cP.Code = eEntity.TrimControlPoint.CodeEnum.Selection Then
					If cpToBeBroken IsNot Nothing Then
						retPoints.Add(cpToBeBroken.Clone, False)
						cpToBeBroken = Nothing
					End If
					Keep = True
				End If
			Next
			' Without at least one break point there is nothing to trim, and the arc is left
			' unchanged.
			If retPoints.Count = 0 Then Return False

			retEntities.Add(eArc, False)
			For i As Integer = 0 To retPoints.Count - 1
				ptOn = retPoints(i)
				j = 0
				While j < retEntities.Count
					eToBeBroken = retEntities(j)
					' breaks the eArc eToBeBroken creates 2 new eArcs,
					' removes eToBeBroken
					' adds 2 eArcs at the end of retEntities
					If Break(eToBeBroken, ptOn, 1.0E-06, retEntities) Then
						' index j in retEntities now is the first of the two new eArcs.
						' the loop will increase j, so effectively a new visit to a eArc will be started at
						' the second of the new arcs.
						retEntities.RemoveAt(j)
						i += 1
						If i >= retPoints.Count Then Exit While
						ptOn = retPoints(i)
					End If
					j += 1
				End While
			Next
			' The final pass removes every piece the same selector still hits; j advances only
			' when a piece is kept, because RemoveAt shifts the next piece into slot j.
			j = 0
			While j < retEntities.Count
				eToBeBroken = retEntities(j)
				Select Case s.SelectorType
					Case SelectorTypeEnum.Box
						Dim windowBox As sWindowBox = DirectCast(s, sWindowBox)
						If Selects(eToBeBroken, windowBox, True) Then
							retEntities.RemoveAt(j)
						Else
							j += 1
						End If
					Case SelectorTypeEnum.Line
						Dim crossingLine As sCrossingLine = DirectCast(s, sCrossingLine)
						If Selects(eToBeBroken, crossingLine.Point0, crossingLine.Point1) Then
							retEntities.RemoveAt(j)
						Else
							j += 1
						End If
					Case SelectorTypeEnum.Point
						Dim pickPoint As sPickPoint = DirectCast(s, sPickPoint)
						If Selects(eToBeBroken, pickPoint.PointWCS, CadPanel.CursorCP.PickZoneRadiusWCS) Then
							retEntities.RemoveAt(j)
						Else
							j += 1
						End If
				End Select
			End While
			Return True
		End Function

		Protected Overloads Friend Overrides ReadOnly Property IOPropertyNames() As String()
			Get
				Return lIOPropertyNames
			End Get
		End Property

		''' <summary>
		''' Only the three defining points and the display and thickness settings are listed;
		''' center, radius and angles derive from the points through SyncRadius.
		''' </summary>
		Private lIOPropertyNames() As String = {"Point0", "Grip", "Point1", "Thickness", "AutoCalcProperties",
																				"DisplayCentroid", "DisplayCentroidPlastic", "DisplayProperties"}

		Protected Friend Overrides Sub GetClassSpecificDependecies(e As IeEntity, ByRef dependencyList As DependencyList)
		End Sub

		''' <summary>
		''' Nothing beyond the listed properties is read, so this always reports success.
		''' </summary>
		Protected Friend Overrides Function ReadClassSpecificData(e As IeEntity, tr As Rdr, fileVersion As Version,
																															ioContext As IOContextEnum,
																															ByRef errorLog As String) As Boolean
			Return True
		End Function

		Protected Friend Overrides Sub WriteClassSpecificData(e As IeEntity, tw As IO.TextWriter, ioContext As IOContextEnum)
		End Sub

		''' <summary>
		''' Validation is switched off on all grip points before a transform so that moving them one
		''' by one does not resync against partly moved points. PostTransform must follow to restore
		''' validation.
		''' </summary>
		Protected Friend Overrides Sub PreTransform(transformType As TransformTypeEnum, child As IeEntity,
																														Optional selectedParentGrips As IList(Of Grip) = Nothing)
			For Each g In child.Grips
				g.GrippedPoint.CausesValidation = False
			Next
		End Sub

		Protected Friend Overrides Sub PostTransform(transformType As TransformTypeEnum, child As IeEntity,
																														Optional selectedParentGrips As IList(Of Grip) = Nothing)
			MyBase.PostTransform(transformType, child, selectedParentGrips)
			Dim eArc As eArc = DirectCast(child, eArc)
			' The transform moved the points with validation off, so the derived geometry is
			' recomputed once here, before validation is switched back on.
			eArc.SyncRadius(Nothing, Nothing)
			For Each g In child.Grips
				g.GrippedPoint.CausesValidation = True
			Next
		End Sub

		Public Overrides Sub Transform(e As IeEntity, tp As TransformProvider, inverse As Boolean,
																							annoMetaScale As Double)
			MyBase.Transform(e, tp, inverse, annoMetaScale)
			' Radius and StartAngle are calculated by x- and y- coordinates. Rotation has already happened.
			Dim eArc As eArc = DirectCast(e, eArc)
			' Thickness is not a point, so it is scaled separately: multiplied by tp.Scale on a
			' forward transform and divided on an inverse one.
			If inverse Then
				eArc.lThickness /= tp.Scale
			Else
				eArc.lThickness *= tp.Scale
			End If
			Return
		End Sub


	End Class

End Class
