' Supplies the type-wide behavior of linear dimensions through the nested cDimensionLinear class:
' copying, drawing, hit testing, snapping, break, cut and trim, reading and writing format
' overrides, and the geometric transforms. Each operation works directly on an instance's point
' array, then calls helpers from the other partial file. GetSegment gives the five drawn segments,
' SetAngleInternal realigns the axes from the spans, and UpdateForChangedExtents or
' SyncTextLocation rebuild the derived state. Cut and Trim both come down to repeated Break calls
' on a list of pieces ordered along the extent line. Transforms write points with validation
' switched off, so each must finish by recomputing angle, measurement or layout itself.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text.RegularExpressions
Imports MainClassLibrary
Imports MainClassLibrary.IO1

Partial Public Class eDimensionLinear
	Inherits eEntity
	Implements IeAngle, IeAnnotation, IeTwoPoint
	Public Class cDimensionLinear
		Inherits eEntity.cEntity
		Implements IcAssignPartialHomogeneous, IcBreak, IcCut, IcEditAnnotation, IcExtend, IcTrim

		Protected alignment As MainClassLibrary.Alignment
		Protected lPCSAngle As Single
		Protected lPCSBox As RectangleF
		Protected lPCSFont As Font
		Protected lPCSLocation As PointF
		''' <summary>
		''' The five segments that are drawn, hit tested and snapped to. Snap stops at the first
		''' segment within reach, so this order decides which segment wins where they meet.
		''' </summary>
		Protected lSegmentTypes() As eDimensionLinear.PointType = {PointType.Extent0, PointType.Extent1, PointType.Extent0Offset, PointType.Extent1Offset, PointType.Span0ExtendedX}
		Protected lIOPropertyNames() As String = {"MetaScale", "ArrowStyle", "ArrowStyleDifferent", "ArrowStyle1", "ArrowScale", "Angle",
			"Point0", "Point1", "Span0", "Text", "TextStyle", "Mask", "OverrideFormat", "TextLocation", "BestFit"}

		Public Sub New(cp As CadPanel)
			MyBase.New(cp, "DimensionLinear")
		End Sub

		Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
			Get
				Return DrawOrderPriorityEnum.Annotation
			End Get
		End Property

		Public Overrides ReadOnly Property DoubleClickTransactor As ItEditorByDoubleClick
			Get
				' The editor is looked up by name once, then cached for later double clicks.
				If lDoubleClickTransactor Is Nothing Then
					lDoubleClickTransactor = CType(CadPanel.GetCommandTransactor("EditAnnotation"), ItEditorByDoubleClick)
				End If
				Return lDoubleClickTransactor
			End Get
		End Property

		Public Overrides ReadOnly Property Editor() As EntityEditorClassSpecific
			Get
				Return New EntityEditorDimensionLinear(CadPanel)
			End Get
		End Property

		Public Overrides ReadOnly Property eType As Type
			Get
				Return GetType(eDimensionLinear)
			End Get
		End Property

		Public Overrides ReadOnly Property LayerForNewItem() As Layer
			Get
				Return CadPanel.LayerDictionary.DimensionsLayer
			End Get
		End Property

		''' <summary>
		''' Every point slot is copied with validation off so no handler reprojects the destination
		''' mid-copy. Scalar state, the layout box and the renderer are then matched, and the text
		''' is finally rebuilt from the copied measurement.
		''' </summary>
		Protected Friend Overrides Sub Assign(source As eEntity, dest As TormeVex.eEntity)
			Dim dst As eDimensionLinear = CType(dest, eDimensionLinear)
			With CType(source, eDimensionLinear)
				Dim pt As PointType
				For Each pt In System.Enum.GetValues(GetType(PointType))
					dst.lPoints(CByte(pt)).CausesValidation = False
					Vector2d.Assign(.lPoints(CByte(pt)), dst.lPoints(CByte(pt)))
					dst.lPoints(CByte(pt)).CausesValidation = True
				Next
				dst.lAngle = .lAngle
				dst.lArrowStyle = .lArrowStyle
				dst.lArrowStyle1 = .lArrowStyle1
				dst.lArrowStyleDifferent = .lArrowStyleDifferent
				dst.lArrowScale = .lArrowScale
				dst.lBestFit = .lBestFit
				dst.lBoundingBox.SetValues(.lBoundingBox)
				dst.lExtentsLeftToRight = .lExtentsLeftToRight
				dst.lMask = .lMask
				Box.Assign(.lLayoutBox, dst.lLayoutBox)
				dst.lMeasurement = .lMeasurement
				dst.lText = .lText
				MainClassLibrary.TextRenderer.Match(.lTextRenderer, dst.lTextRenderer)
				dst.lTextAlignment = .lTextAlignment
				dst.lTextStyle = .lTextStyle
				Vector2d.Assign(.Ux, dst.Ux)
				Vector2d.Assign(.Uy, dst.Uy)
				dst.lMetaScale = .lMetaScale
				' If the override flags already agree, only the text is rebuilt. Otherwise the
				' OverrideFormat setter is used so its handler bookkeeping runs, and then the
				' source's format values are copied over the default that the setter installed.
				If dst.lOverrideFormat = .lOverrideFormat Then
					dst.UpdateTextInternal()
				Else
					dst.OverrideFormat = .lOverrideFormat
					If dst.lOverrideFormat Then
						TormeVex.LengthFormat.Match(.lLengthFormat, dst.lLengthFormat)
					End If
				End If
				dst.OnMeasurementChanged(New EventArgs)
			End With
		End Sub

		''' <summary>
		''' Opens the destination only if it wasn't open, since the setters below throw otherwise,
		''' and closes it only in that case. ArrowStyleDifferent is set before ArrowStyle1 because
		''' that setter ignores values until the flag is on.
		''' </summary>
		Protected Sub AssignPartialHomogeneous(source As TormeVex.eEntity, dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
			Dim closeIt As Boolean = dest.IsOpen
			If Not closeIt Then dest.Open()
			Dim src As eDimensionLinear = CType(source, eDimensionLinear)
			With CType(dest, eDimensionLinear)
				.TextStyle = src.TextStyle
				.ArrowStyle = src.ArrowStyle
				.ArrowStyleDifferent = src.ArrowStyleDifferent
				.ArrowStyle1 = src.ArrowStyle1
				.ArrowScale = src.ArrowScale
				.OverrideFormat = src.lOverrideFormat
				If .lOverrideFormat Then
					TormeVex.LengthFormat.Match(src.lLengthFormat, .lLengthFormat)
				End If
			End With
			If Not closeIt Then dest.Close()
		End Sub

		''' <summary>
		''' Splits the dimension at the projection of point onto the extent line into two clones,
		''' [Point0, break] and [break, Point1], each appended to retEntities. The original isn't
		''' changed here. Validation stays on when the extents are assigned, so the clones' extent
		''' handlers recompute measurement and spans.
		''' </summary>
		Public Function Break(e As eEntity, point As Vector2d, pickRadius As Double, ByRef retEntities As MainClassLibrary.List(Of eEntity)) As Boolean Implements IcBreak.Break
			Dim dm As eDimensionLinear = CType(e, eDimensionLinear)

			Dim tstP As Vector2d = Nothing
			If Not Vector2d.OnSegment(point, dm.Point0, dm.Point1, tstP, pickRadius) Then Return False
			' A break exactly at an extent would leave a zero-length piece, so it is refused.
			If tstP = dm.Point0 OrElse tstP = dm.Point1 Then Return False

			Dim cp = CType(dm.Clone, eDimensionLinear)
			cp.Open()
			eEntity.AssignPartial(e, cp)
			Vector2d.Assign(dm.Point0, cp.Point0)
			Vector2d.Assign(tstP, cp.Point1)
			cp.Close()
			retEntities.Add(cp, False)

			cp = CType(dm.Clone, eDimensionLinear)
			cp.Open()
			eEntity.AssignPartial(e, cp)
			Vector2d.Assign(tstP, cp.Point0)
			Vector2d.Assign(dm.Point1, cp.Point1)
			cp.Close()
			retEntities.Add(cp, False)

			Return True

		End Function

		''' <summary>
		''' Intersections of the extent line with every boundary are gathered, then sorted along
		''' Point0 to Point1.
		''' </summary>
		Public Function Cut(e As eEntity, boundaries As MainClassLibrary.List(Of BoundarySegment), ByRef retEntities As MainClassLibrary.List(Of eEntity)) As Boolean Implements IcCut.Cut
			Dim dm As eDimensionLinear = CType(e, eDimensionLinear)

			Dim i As Integer
			Dim tst As New MainClassLibrary.List(Of Vector2d)(New Vector2d() {})
			Dim tstP As Vector2d = Nothing, tstPS() As Vector2d = Nothing
			Dim cP As eDimensionLinear

			Dim comp As New Vector2d.LinearComparer
			comp.Reset(dm.Point0, dm.Point1)

			For Each bP As BoundarySegment In boundaries
				Select Case bP.SegmentType
					Case BoundarySegment.TypeEnum.Arc
						If Vector2d.Intersection(dm.Point0, dm.Point1, OnSegmentOptionEnum.IncludingEnds, bP.Point0, bP.Radius, bP.StartAngle, bP.SweepAngle, OnSegmentOptionEnum.IncludingEnds, tstPS, 0.000001, 0.000001) = IntersectionResult.Point Then
							tst.AddRange(tstPS)
						End If
					Case BoundarySegment.TypeEnum.Circle
						If Vector2d.Intersection(dm.Point0, dm.Point1, bP.Point0, bP.Radius, OnSegmentOptionEnum.IncludingEnds, tstPS, 0.000001) = IntersectionResult.Point Then
							tst.AddRange(tstPS)
						End If
					Case BoundarySegment.TypeEnum.Line
						If Vector2d.Intersection(bP.Point0, bP.Point1, OnSegmentOptionEnum.IncludingEnds, dm.Point0, dm.Point1, OnSegmentOptionEnum.IncludingEnds, tstP, 0.000001) = IntersectionResult.Point Then
							tst.Add(tstP, False)
						End If
				End Select
			Next
			If tst.Count = 0 Then Return False
			tst.SortStacked(comp)

			retEntities.Add(dm, False)
			i = 0
			' For each cut point, the pieces list is scanned. A piece that breaks is removed (its
			' two halves were appended) and the next point is tried on the following pieces.
			' Points at piece ends fail Break and are passed over.
			While i < tst.Count
				tstP = tst(i)
				Dim j As Integer = 0
				While j < retEntities.Count
					cP = CType(retEntities(j), eDimensionLinear)
					If Break(cP, tstP, 0.000001, retEntities) Then
						retEntities.RemoveAt(j)
						i += 1
						If i >= tst.Count Then Exit While
						tstP = tst(i)
					End If
					j += 1
				End While
				i += 1
			End While
			Return True

		End Function


		''' <summary>
		''' With masking on, the linework is drawn first with the mask pen and brush, then the text,
		''' then the normal linework, so the mask pass lies under the text.
		''' </summary>
		Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)
			Dim dm As eDimensionLinear = CType(e, eDimensionLinear)
			If dm.lMask Then DrawLinework(dm, args, True)
			If dm.lText <> "" Then
				If Not dm.lIsEditing Then
					TormeVex.TextStyle.DrawText(CType(e, IeAnnotation), args, alignment)
				End If
			End If
			DrawLinework(dm, args, False)
		End Sub

		Private Sub DrawLinework(dm As eDimensionLinear, args As DrawArgs, mask As Boolean)
			Dim pen As Pen
			Dim brh As SolidBrush
			If mask Then
				pen = DrawArgs.GetMaskPen(dm.CadPanel, args)
				brh = DrawArgs.GetMaskBrush(dm.CadPanel, args)
			Else
				' Clones, so disposing them at the end leaves the caller's pen and brush intact.
				pen = CType(args.LinePen.Clone, Pen)
				brh = CType(args.FillBrush.Clone, SolidBrush)
			End If
			Dim aSc = CadPanel.AnnotationStyle.GetArrowScale(dm.EntityList.AnnotationScale * dm.lMetaScale, dm.ArrowScale)
			Dim state As System.Drawing.Drawing2D.GraphicsState = args.Graphics.Save()

			Dim cnt As Integer = 1
			Dim gp As New GraphicsPath
			' Or rather than OrElse, so both arrowheads are added to the path even when the first
			' one is closed. Closed arrowheads are then excluded from the clip so lines don't show
			' inside them.
			If AnnotationStyle.AddToPathIfClosed(gp, args.TransformPCS, dm.ArrowStyle, aSc, dm.Span1, dm.Span0) _
				Or AnnotationStyle.AddToPathIfClosed(gp, args.TransformPCS, dm.ArrowStyle1, aSc, dm.Span0, dm.Span1) Then
				args.Graphics.SetClip(gp, CombineMode.Exclude)
			End If
			Dim sg As LineSegment
			Dim pt As eDimensionLinear.PointType
			For Each pt In lSegmentTypes
				sg = GetSegment(dm, pt)
				args.Graphics.DrawLine(pen, args.TransformPCS.ToPCS(sg.Point0), args.TransformPCS.ToPCS(sg.Point1))
			Next
			' The clip is undone before the arrowheads are drawn, or they would be clipped away
			' themselves.
			args.Graphics.Restore(state)

			AnnotationStyle.DrawArrowHead(args.Graphics, args.TransformPCS, pen, brh, dm.ArrowStyle, aSc, dm.Span1, dm.Span0)
			AnnotationStyle.DrawArrowHead(args.Graphics, args.TransformPCS, pen, brh, dm.ArrowStyle1, aSc, dm.Span0, dm.Span1)
			gp.Dispose()
			pen.Dispose()
			brh.Dispose()

		End Sub

		''' <summary>
		''' The LengthFormat properties written and read, separated by '|', only when the format
		''' override is on.
		''' </summary>
		Private Shared ioProps() As String = { _
			 "LengthFormat.UnitsType", _
			 "LengthFormat.FormatType", _
			 "LengthFormat.Precision", _
			 "LengthFormat.ShowUnits" _
			 }

		Public Sub GetExtendableSegments(e As eEntity, segments As MainClassLibrary.List(Of eEntity.ExtentableSegment)) Implements IcExtend.GetExtendableSegments
			Dim dm As eDimensionLinear = CType(e, eDimensionLinear)
			segments.Add(eEntity.ExtentableSegment.NewLineSegment(dm, dm.Point0, dm.Point1, eEntity.ExtentableSegment.ExtendAllowedEnum.BothWays), False)
		End Sub

		Public Overrides Function GetNew(eLst As EntityList) As eEntity
			Return New eDimensionLinear(eLst)
		End Function

		Protected Overrides Sub ReplaceTextInternal(args As FindTextArgsCollection.FindTextArgs)
			Dim eDM As IeAnnotation = CType(args.Entity, IeAnnotation)
			eDM.Text = args.NewText
		End Sub

		Protected Overrides Function RequestMatchesInternal(e As IeEntity, c As FindTextArgsCollection) As Boolean
			With CType(e, IeAnnotation)
				Return c.TryMatch(.Text, e, Nothing, "Text")
			End With
		End Function

		''' <summary>
		''' A pick line selects the dimension if it touches any drawn segment or crosses the text
		''' box.
		''' </summary>
		Public Overrides Function Selects(e As IeEntity, point0 As Vector2d, point1 As Vector2d) As Boolean
			Dim dm As eDimensionLinear = CType(e, eDimensionLinear)
			Dim sg As LineSegment
			Dim pt As eDimensionLinear.PointType
			For Each pt In lSegmentTypes
				sg = GetSegment(dm, pt)
				If Vector2d.Intersection(point0, point1, OnSegmentOptionEnum.IncludingEnds, sg.Point0, sg.Point1, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) <> IntersectionResult.None Then
					Return True
				End If
			Next
			If Box.Intersects(dm.LayoutBox, point0, point1, Nothing, 0.000001, False) Then Return True
			Return False
		End Function

		''' <summary>
		''' Crossing selection needs just the text box or one segment touching the box. Window
		''' selection needs the text box and every segment inside it.
		''' </summary>
		Public Overrides Function Selects(e As IeEntity, b As IBox, crossing As Boolean) As Boolean
			Dim dm As eDimensionLinear = CType(e, eDimensionLinear)
			Dim sg As LineSegment
			Dim pt As eDimensionLinear.PointType
			If crossing Then
				If Box.Contains(b, dm.LayoutBox, crossing) Then Return True
				For Each pt In lSegmentTypes
					sg = GetSegment(dm, pt)
					If Box.Contains(b, crossing, sg.Point0, sg.Point1) Then Return True
				Next
				Return False
			Else
				If Not Box.Contains(b, dm.LayoutBox, crossing) Then Return False
				For Each pt In lSegmentTypes
					sg = GetSegment(dm, pt)
					If Not Box.Contains(b, crossing, sg.Point0, sg.Point1) Then Return False
				Next
				Return True
			End If
		End Function

		''' <summary>
		''' A point inside the text box, or within radius of a drawn segment, selects the dimension.
		''' </summary>
		Public Overrides Function Selects(e As IeEntity, point As Vector2d, radius As Double) As Boolean
			Dim dm As eDimensionLinear = CType(e, eDimensionLinear)
			If Box.Contains(dm.LayoutBox, point, True) Then Return True

			Dim sg As LineSegment
			Dim pt As eDimensionLinear.PointType

			For Each pt In lSegmentTypes
				sg = GetSegment(dm, pt)
				If Vector2d.OnSegment(point, sg.Point0, sg.Point1, radius) Then Return True
			Next
			Return False
		End Function

		''' <summary>
		''' Open entities offer no snaps. The first segment within pick radius supplies both the
		''' snap geometry and the segment type used below, and True is returned once a segment is
		''' hit even if no flag adds a snap set.
		''' </summary>
		Public Overrides Function Snap(e As IeEntity, sc As SnapConstraint) As Boolean
			If e.IsOpen Then Return False
			Dim sg As LineSegment

			Dim dm As eDimensionLinear = CType(e, eDimensionLinear)

			Dim pt1 As Vector2d = Nothing
			Dim cntPnts() As Vector2d = Nothing
			Dim pt As eDimensionLinear.PointType
			Dim b As Boolean
			For Each pt In lSegmentTypes
				sg = GetSegment(dm, pt)
				b = Vector2d.OnSegment(sc.PointToConstrain, sg.Point0, sg.Point1, pt1, sc.PickRadius)
				If b Then Exit For
			Next
			If Not b Then Return False

			Dim pt0 As Vector2d
			Dim sf As SnapFlagsEnum
			For Each sf In sc.FlagsList
				pt0 = sc.PointToConstrain.Clone
				Select Case sf
					Case SnapFlagsEnum.EndPoint
						' An extent segment starts at its extent point, so an endpoint snap on it
						' goes to the measured point. Other segments use whichever end is nearer.
						If (pt = eDimensionLinear.PointType.Extent0 OrElse pt = eDimensionLinear.PointType.Extent1) Then
							Vector2d.Assign(sg.Point0, pt0)
						Else
							Vector2d.Assign(Vector2d.Closest(pt0, sg.Point0, sg.Point1), pt0)
						End If
						sc.SnapSets.Add(New SnapSet(sc, sf, pt0, dm))
					Case SnapFlagsEnum.Midpoint
						If pt <> eDimensionLinear.PointType.Extent0 AndAlso pt <> eDimensionLinear.PointType.Extent1 Then
							Vector2d.Assign(Vector2d.InterpolatedPoint(sg.Point0, sg.Point1, 0.5), pt0)
							sc.SnapSets.Add(New SnapSet(sc, sf, pt0, dm))
						End If
					Case SnapFlagsEnum.Center
					Case SnapFlagsEnum.Nearest
						If pt <> eDimensionLinear.PointType.Extent0 AndAlso pt <> eDimensionLinear.PointType.Extent1 Then
							Vector2d.Assign(pt1, pt0)
							sc.SnapSets.Add(New SnapSet(sc, sf, pt0, dm))
						End If
					Case SnapFlagsEnum.Insertion
					Case SnapFlagsEnum.Perpendicular
						If sc.BasePoint IsNot Nothing AndAlso pt <> eDimensionLinear.PointType.Extent0 AndAlso pt <> eDimensionLinear.PointType.Extent1 Then
							pt0 = Vector2d.Nearest(sc.BasePoint, sg.Point0, sg.Point1, OnSegmentOptionEnum.Extend)
							If Not Vector2d.Eq(pt0, sc.BasePoint, 0.0) Then
								sc.SnapSets.Add(New SnapSet(sc, sf, pt0, dm))
							End If
						End If
					Case SnapFlagsEnum.Intersection
						If pt = eDimensionLinear.PointType.Extent0 OrElse pt = eDimensionLinear.PointType.Extent1 Then Continue For
						If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
							sc.IntersectionArgs.SetLineArgs(sc, dm, pt1, sg.Point0, sg.Point1, OnSegmentOptionEnum.Extend)
						Else
							Select Case sc.IntersectionArgs.SegmentType
								Case IntersectionArgs.SegmentTypeEnum.Arc
									If Vector2d.Intersection(sg.Point0, sg.Point1, OnSegmentOptionEnum.Extend, sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle, sc.IntersectionArgs.OnSegmentOption, cntPnts, 0.000001, 0.000001) = IntersectionResult.Point Then
										Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, cntPnts), pt0)
										sc.SnapSets.Add(New SnapSet(sc, sf, pt0, dm))
									End If
								Case IntersectionArgs.SegmentTypeEnum.Circle
									If Vector2d.Intersection(sg.Point0, sg.Point1, sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, OnSegmentOptionEnum.Extend, cntPnts, 0.000001) = IntersectionResult.Point Then
										Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, cntPnts), pt0)
										sc.SnapSets.Add(New SnapSet(sc, sf, pt0, dm))
									End If
								Case IntersectionArgs.SegmentTypeEnum.Line
									If Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption, sg.Point0, sg.Point1, OnSegmentOptionEnum.Extend, pt0, 0.000001) = IntersectionResult.Point Then
										sc.SnapSets.Add(New SnapSet(sc, sf, pt0, dm))
									End If
							End Select
						End If
				End Select
			Next
			Return True

		End Function

		''' <summary>
		''' Boundary crossings and selector hits on the extent line are gathered as coded control
		''' points, sorted along the line, and reduced to the boundary points that bracket each
		''' selection. The dimension is broken at those points, and the pieces the selector still
		''' hits are removed.
		''' </summary>
		Public Function Trim(e As eEntity, boundaries As MainClassLibrary.List(Of BoundarySegment), s As sSelector, ByRef retEntities As MainClassLibrary.List(Of eEntity)) As Boolean Implements IcTrim.Trim
			Dim dm As eDimensionLinear = CType(e, eDimensionLinear)

			Dim i As Integer
			Dim j As Integer
			Dim le As eEntity
			Dim tst As New MainClassLibrary.List(Of Vector2d)(New Vector2d() {})
			Dim tstP As Vector2d = Nothing, tstPS() As Vector2d = Nothing

			Dim tList As MainClassLibrary.List(Of Vector2d)
			Dim lse As Boolean

			tList = New MainClassLibrary.List(Of Vector2d)(New Vector2d() {})

			Dim comp As New Vector2d.LinearComparer
			comp.Reset(dm.Point0, dm.Point1)
			For Each bP As BoundarySegment In boundaries
				Select Case bP.SegmentType
					Case BoundarySegment.TypeEnum.Arc
						If Vector2d.Intersection(dm.Point0, dm.Point1, OnSegmentOptionEnum.IncludingEnds, bP.Point0, bP.Radius, bP.StartAngle, bP.SweepAngle, OnSegmentOptionEnum.IncludingEnds, tstPS, 0.000001, 0.000001) = IntersectionResult.Point Then
							eEntity.TrimControlPoint.AddNewToList(tstPS, eEntity.TrimControlPoint.CodeEnum.Boundary, tList)
						End If
					Case BoundarySegment.TypeEnum.Circle
						If Vector2d.Intersection(dm.Point0, dm.Point1, bP.Point0, bP.Radius, OnSegmentOptionEnum.IncludingEnds, tstPS, 0.000001) = IntersectionResult.Point Then
							eEntity.TrimControlPoint.AddNewToList(tstPS, eEntity.TrimControlPoint.CodeEnum.Boundary, tList)
						End If
					Case BoundarySegment.TypeEnum.Line
						If Vector2d.Intersection(bP.Point0, bP.Point1, OnSegmentOptionEnum.IncludingEnds, dm.Point0, dm.Point1, OnSegmentOptionEnum.IncludingEnds, tstP, 0.000001) = IntersectionResult.Point Then
							eEntity.TrimControlPoint.AddNewToList(tstP, eEntity.TrimControlPoint.CodeEnum.Boundary, tList)
						End If
				End Select
			Next
			Dim sbx As sWindowBox
			Dim ssl As sCrossingLine
			Dim spp As sPickPoint
			Select Case s.SelectorType
				Case SelectorTypeEnum.Box
					sbx = CType(s, sWindowBox)
					If Box.Intersects(sbx, dm.Point0, dm.Point1, tst, 0.000001, False) Then
						eEntity.TrimControlPoint.AddNewToList(tst, eEntity.TrimControlPoint.CodeEnum.Selection, tList)
						tst.Clear()
					End If
				Case SelectorTypeEnum.Line
					ssl = CType(s, sCrossingLine)
					If Vector2d.Intersection(ssl.Point0, ssl.Point1, OnSegmentOptionEnum.IncludingEnds, dm.Point0, dm.Point1, OnSegmentOptionEnum.IncludingEnds, tstP, 0.000001) = IntersectionResult.Point Then
						eEntity.TrimControlPoint.AddNewToList(tstP, eEntity.TrimControlPoint.CodeEnum.Selection, tList)
					End If
				Case SelectorTypeEnum.Point
					spp = CType(s, sPickPoint)
					If Vector2d.OnSegment(spp.PointWCS, dm.Point0, dm.Point1, tstP, CadPanel.CursorCP.PickZoneRadiusWCS) Then
						eEntity.TrimControlPoint.AddNewToList(tstP, eEntity.TrimControlPoint.CodeEnum.Selection, tList)
					End If
			End Select
			If tList.Count = 0 Then Return False

			tList.SortStacked(comp)
			Dim ePN As eEntity.TrimControlPoint = Nothing
			Dim eList As New MainClassLibrary.List(Of Vector2d)(New Vector2d() {})
			' Example: sorted codes B1 S B2 B3. B1 is held, S adds B1, B2 follows a selection and
			' is added, and B3 is only held. The breaks are at B1 and B2, so the piece between
			' them is the one cut away.
			For Each cP As eEntity.TrimControlPoint In tList
				If cP.Code = eEntity.TrimControlPoint.CodeEnum.Boundary Then
					If lse Then
						eList.Add(cP.Clone, False) ' do not renumber
					Else
						ePN = cP
					End If
					lse = False
				ElseIf cP.Code = eEntity.TrimControlPoint.CodeEnum.Selection Then
					If ePN IsNot Nothing Then
						eList.Add(ePN.Clone, False)
						ePN = Nothing
					End If
					lse = True
				End If
			Next
			If eList.Count = 0 Then Return False

			retEntities.Add(dm, False)
			i = 0
			While i < eList.Count
				tstP = eList(i)
				j = 0
				While j < retEntities.Count
					le = retEntities(j)
					If Break(le, tstP, 0.000001, retEntities) Then
						retEntities.RemoveAt(j)
						i += 1
						If i >= eList.Count Then Exit While
						tstP = eList(i)
					End If
					j += 1
				End While
				i += 1
			End While

			' The index advances only when a piece is kept, because RemoveAt shifts the next piece
			' into slot j.
			j = 0
			While j < retEntities.Count
				le = retEntities(j)
				Select Case s.SelectorType
					Case SelectorTypeEnum.Box
						sbx = CType(s, sWindowBox)
						If Selects(le, sbx, True) Then
							retEntities.RemoveAt(j)
						Else
							j += 1
						End If
					Case SelectorTypeEnum.Line
						ssl = CType(s, sCrossingLine)
						If Selects(le, ssl.Point0, ssl.Point1) Then
							retEntities.RemoveAt(j)
						Else
							j += 1
						End If
					Case SelectorTypeEnum.Point
						spp = CType(s, sPickPoint)
						If Selects(le, spp.PointWCS, CadPanel.CursorCP.PickZoneRadiusWCS) Then
							retEntities.RemoveAt(j)
						Else
							j += 1
						End If
				End Select
			End While
			Return True

		End Function

		Public Overridable ReadOnly Property CanEditMultiple As Boolean Implements IcEditAnnotation.CanEditMultiple
			Get
				Return True
			End Get
		End Property

		Public Overridable Function GetInternalAnnotationEditor(entities As ReadOnlyList(Of eEntity), t As tEditAnnotation) As tEditAnnotation.InternalAnnotationEditor Implements IcEditAnnotation.GetInternalAnnotationEditor
			Return New InternalAnnotationEditorText(t)
		End Function

		Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
			Get
				Return lIOPropertyNames
			End Get
		End Property

		''' <summary>
		''' The box first covers all eleven points, derived ones included, and then takes in the
		''' corners of the text box.
		''' </summary>
		Protected Friend Overrides Sub CalculateBoundingBox(e As IeEntity)
			With CType(e, eDimensionLinear)
				BoundingBox.CalculateExtents(e.BoundingBox, .lPoints)
				BoundingBox.CalculateExtents(e.BoundingBox, True, .lLayoutBox.GetPoints(False))
			End With
		End Sub

		''' <summary>
		''' The text is measured and each side raised to at least the font size, then the width is
		''' padded by half a font size. Example: measured 20 by 8 with font size 10 gives 25 by 10.
		''' The box starts half its width before the text location and is rotated about that
		''' location by Angle.
		''' </summary>
		Public Overridable Sub CalculateLayoutBox(dm As eDimensionLinear)
			With dm
				Dim font = .TextStyle.GetFont(dm.EntityList.AnnotationScale * .lMetaScale)
				Dim sz As SizeF = MainClassLibrary.TextRenderer.Layout(.lTextRenderer, CadPanel.Graphics, font, 0.0!, alignment, True, False)
				sz.Width = Math.Max(sz.Width, font.Size)
				sz.Height = Math.Max(sz.Height, font.Size)
				sz.Width = CSng(sz.Width + 0.5 * font.Size)

				Dim X0 As Double = .TextLocation(0) - sz.Width / 2.0! ' assume center alignment
				Dim Y0 As Double = .TextLocation(1)
				Dim p0 As New Vector2d(X0, Y0)
				Vector2d.Rotate(p0, .TextLocation, .Angle)
				.LayoutBox.SetValues(p0, CDbl(sz.Width), CDbl(sz.Height), .Angle)
				Dim Uy = .Uy
				Dim flip As Boolean
				' The box is flipped half a turn when the text would read upside down. Angle pi
				' gives Uy (0,-1), which flips; minus pi/2 gives Uy (1,0), which flips; pi/2 gives
				' Uy (-1,0), which doesn't.
				If Uy(0) > 0 Then
					If Uy(1) <= 0.1 Then
						flip = True
					End If
				ElseIf Uy(1) < 0 Then
					If -Uy(0) * 0.1 < -Uy(1) Then
						flip = True
					End If
				End If
				'Flip if upsidedown
				If flip Then
					Box.Rotate(dm.LayoutBox, .TextLocation, Math.PI)
				End If
			End With
		End Sub


		Protected Friend Overrides Sub GetClassSpecificDependecies(e As IeEntity, ByRef dependencyList As DependencyList)
			With CType(e, eDimensionLinear)
				' The text style is recorded by its ToString value.
				dependencyList.AddDependency(DependencyType.TextStyleRef, .TextStyle.ToString)
			End With
		End Sub

		Protected Friend Overrides Function ReadClassSpecificData(e As IeEntity, rdr As Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
			Select Case fileVersion
				Case Is < New Version(1, 0, 1, 0)
					Select Case fileVersion.Revision
						Case Is < 20
							Return ReadClassSpecificData_1_0_0_19(e, rdr, fileVersion, ioContext, errorLog)
						Case Else
							Return ReadClassSpecificData_1_0_0_20(e, rdr, fileVersion, ioContext, errorLog)
					End Select
				Case Else
					Return ReadClassSpecificData_1_0_0_20(e, rdr, fileVersion, ioContext, errorLog)
			End Select
		End Function

		Private Function ReadClassSpecificData_1_0_0_20(e As IeEntity, rdr As Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
			With CType(e, eDimensionLinear)
				If .lOverrideFormat Then
					MainClassLibrary.Reflection.ReadPropertyValues(rdr, e, ioProps, "|"c)
				End If
			End With
			Return True
		End Function

		Private Function ReadClassSpecificData_1_0_0_19(e As IeEntity, rdr As Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
			With CType(e, eDimensionLinear)
				If .lOverrideFormat Then
					' Files from revision 18 have the override lines between begin and end tags,
					' one property assignment per line. Older ones hold three values with the text
					' "vbLf" standing for a line feed.
					If fileVersion >= New Version(1, 0, 0, 18) Then
						rdr.ReadUntilTag("<<Begin format overrides")
						Dim ln As String = rdr.ReadLine
						While ln <> ">>End format overrides"
							MainClassLibrary.Reflection.SetPropertyValue(e, ln)
							ln = rdr.ReadLine
						End While
					Else
						MainClassLibrary.Reflection.SetPropertyValue(e, rdr.ReadBlankLines.Replace("vbLf", vbLf))
						MainClassLibrary.Reflection.SetPropertyValue(e, rdr.ReadBlankLines.Replace("vbLf", vbLf))
						MainClassLibrary.Reflection.SetPropertyValue(e, rdr.ReadBlankLines.Replace("vbLf", vbLf))
					End If
				End If
			End With
			Return True
		End Function

		''' <summary>
		''' Writes the override values only when the override is on; the readers check the same
		''' flag, so it must be read before this data.
		''' </summary>
		Protected Friend Overrides Sub WriteClassSpecificData(e As IeEntity, tw As TextWriter, ioContext As IOContextEnum)
			With CType(e, eDimensionLinear)
				If .lOverrideFormat Then
					MainClassLibrary.Reflection.WritePropertyValues(tw, e, ioProps, "|"c)
				End If
			End With
		End Sub

		''' <summary>
		''' Every point is mirrored. Mirroring reverses order along the dimension, so the direction
		''' flag is inverted. The angle is then taken from the span vector pointing in the extent
		''' direction, and the text is re-placed.
		''' </summary>
		Public Overrides Sub Mirror(parent As IeEntity, child As IeEntity, point0 As Vector2d, point1 As Vector2d)
			Dim par As eDimensionLinear = CType(parent, eDimensionLinear)
			With CType(child, eDimensionLinear)
				Dim ii As Byte
				For ii = 0 To CByte(.lPoints.Length - 1)
					.lPoints(ii).CausesValidation = False
					Vector2d.Assign(Vector2d.GetMirrored(par.lPoints(ii), point0, point1), .lPoints(ii))
					.lPoints(ii).CausesValidation = True
				Next
				.lExtentsLeftToRight = Not par.lExtentsLeftToRight
				If .lExtentsLeftToRight Then
					.SetAngleInternal(Vector2d.Angle(.lPoints(4) - .lPoints(3)))
				Else
					.SetAngleInternal(Vector2d.Angle(.lPoints(3) - .lPoints(4)))
				End If
				SyncTextLocation(CType(child, eDimensionLinear))
			End With
		End Sub

		''' <summary>
		''' Points are rotated, and the angle is recomputed from the spans so Ux and Uy turn with
		''' them. Distances don't change, so only the layout box is rebuilt.
		''' </summary>
		Public Overrides Sub Rotate(parent As IeEntity, child As IeEntity, centerPoint As Vector2d, angle As Double)
			Dim par As eDimensionLinear = CType(parent, eDimensionLinear)
			With CType(child, eDimensionLinear)
				Dim ii As Byte
				For ii = 0 To CByte(.lPoints.Length - 1)
					.lPoints(ii).CausesValidation = False
					Vector2d.Assign(Vector2d.GetRotated(par.lPoints(ii), centerPoint, angle), .lPoints(ii))
					.lPoints(ii).CausesValidation = True
				Next
				If .lExtentsLeftToRight Then
					.SetAngleInternal(Vector2d.Angle(.lPoints(4) - .lPoints(3)))
				Else
					.SetAngleInternal(Vector2d.Angle(.lPoints(3) - .lPoints(4)))
				End If
				.EntityClass.CalculateLayoutBox(CType(child, eDimensionLinear))
			End With
		End Sub

		''' <summary>
		''' The angle is copied before the points are scaled. UpdateForChangedExtents then
		''' recomputes the measurement, so a factor of 2 doubles it.
		''' </summary>
		Public Overrides Sub Scale(parent As IeEntity, child As IeEntity, basePoint As Vector2d, scaleFactor As Double)
			Dim par As eDimensionLinear = CType(parent, eDimensionLinear)
			With CType(child, eDimensionLinear)
				.SetAngleInternal(par.Angle)
				Dim ii As Byte
				For ii = 0 To CByte(.lPoints.Length - 1)
					.lPoints(ii).CausesValidation = False
					Vector2d.Assign(Vector2d.GetScaled(par.lPoints(ii), basePoint, scaleFactor), .lPoints(ii))
					.lPoints(ii).CausesValidation = True
				Next
				UpdateForChangedExtents(CType(child, eDimensionLinear))
			End With
		End Sub

		''' <summary>
		''' The angle is copied and the points are offset. A pure shift changes neither measurement
		''' nor direction, so only the layout box is rebuilt.
		''' </summary>
		Public Overrides Sub Translate(parent As IeEntity, child As IeEntity, v As Vector2d)
			Dim par As eDimensionLinear = CType(parent, eDimensionLinear)
			With CType(child, eDimensionLinear)
				.SetAngleInternal(par.Angle)
				Dim ii As Byte
				For ii = 0 To CByte(.lPoints.Length - 1)
					.lPoints(ii).CausesValidation = False
					Vector2d.Assign(par.lPoints(ii) + v, .lPoints(ii))
					.lPoints(ii).CausesValidation = True
				Next
				.EntityClass.CalculateLayoutBox(CType(child, eDimensionLinear))
			End With
		End Sub

		''' <summary>
		''' Moves the entity in place; like the other Translate, only the layout box needs
		''' rebuilding.
		''' </summary>
		Public Overrides Sub Translate(e As IeEntity, v As Vector2d)
			With CType(e, eDimensionLinear)
				Dim ii As Byte
				For ii = 0 To CByte(.lPoints.Length - 1)
					.lPoints(ii).CausesValidation = False
					Vector2d.Add(v, .lPoints(ii))
					.lPoints(ii).CausesValidation = True
				Next
				.EntityClass.CalculateLayoutBox(CType(e, eDimensionLinear))
			End With
		End Sub

		''' <summary>
		''' The meta scale is multiplied by tp.Scale times annoMetaScale, or divided by the same
		''' amount for the inverse matrix, so text size follows the transform. The points are
		''' transformed, then the angle and measurement are rebuilt from them.
		''' </summary>
		Public Overrides Sub Transform(e As IeEntity, tp As TransformProvider, inverse As Boolean, annoMetaScale As Double)
			With CType(e, eDimensionLinear)

				Dim trMat As MainClassLibrary.Matrix
				If inverse Then
					With CType(e, eDimensionLinear)
						.lMetaScale /= tp.Scale * annoMetaScale
					End With
					trMat = tp.MatrixInv
				Else
					With CType(e, eDimensionLinear)
						.lMetaScale *= tp.Scale * annoMetaScale
					End With
					trMat = tp.Matrix
				End If
				Dim ii As Byte

				For ii = 0 To CByte(.lPoints.Length - 1)
					.lPoints(ii).CausesValidation = False
					Vector2d.Transform(.lPoints(ii), trMat)
					.lPoints(ii).CausesValidation = True
				Next
				If .lExtentsLeftToRight Then
					.SetAngleInternal(Vector2d.Angle(.lPoints(4) - .lPoints(3)))
				Else
					.SetAngleInternal(Vector2d.Angle(.lPoints(3) - .lPoints(4)))
				End If
				UpdateForChangedExtents(CType(e, eDimensionLinear))
			End With
		End Sub

	End Class

End Class
