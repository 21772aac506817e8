' Defines a reinforcing-bar drawing entity built on a special polyline.
' UpdateConstrainedPolylineInternal turns the user-edited spine into a constrained polyline that
' carries the bar width, filleted bends, hook tails and optional head blocks. The bar size selects
' a stored area and diameter, and together with MetaScale that gives the model-space diameter used
' for bend radii, side offsets, drawing width and pick tolerance. The nested cRebar class supplies
' the type's drawing, snapping, selection, explode, mirror, transform and copy behaviour, working
' on the rebar's constrained polyline and termination blocks. Setters require the entity to be
' open for changes and rebuild the constrained polyline at once, and the rebar listens for unit or
' format changes only while its handle is nonzero.
Imports MainClassLibrary

Public Class eRebar
    Inherits ePolylineSpecial

#Region " Nested Types "
    ''' <summary>
    ''' Chooses where the bar body sits relative to the spine. Center uses the spine as drawn, while
    ''' Left and Right have GetOffsetSpine shift it sideways by half the model-space diameter.
    ''' Mirroring and mirrored transforms swap Left and Right.
    ''' </summary>
    Enum OffsetEnum
        Center
        Left
        Right
    End Enum

    ''' <summary>
    ''' Identifies the type of rebar termination.
    ''' </summary>
    Enum TerminationTypeEnum
        ''' <summary>
        ''' Bar terminates at end point.
        ''' </summary>
        None

        ''' <summary>
        ''' Bar termination forms a 90 degree hook bending to the left of the direction of the bar at its terminal point.
        ''' </summary>
        Hook090Left

        ''' <summary>
        ''' Bar termination forms a 90 degree hook bending to the right of the direction of the bar at its terminal point.
        ''' </summary>
        Hook090Right

        ''' <summary>
        ''' Bar termination forms a 135 degree hook bending to the left of the direction of the bar at its terminal point.
        ''' </summary>
        Hook135Left

        ''' <summary>
        ''' Bar termination forms a 135 degree hook bending to the right of the direction of the bar at its terminal point.
        ''' </summary>
        Hook135Right

        ''' <summary>
        ''' Bar termination forms a 180 degree hook bending to the left of the direction of the bar at its terminal point.
        ''' </summary>
        Hook180Left

        ''' <summary>
        ''' Bar termination forms a 180 degree hook bending to the right of the direction of the bar at its terminal point.
        ''' </summary>
        Hook180Right

        ''' <summary>
        ''' Bar termination forms a type 1 bearing plate head.
        ''' </summary>
        Type1Head

        ''' <summary>
        ''' Bar termination forms a type 2 bearing plate head.
        ''' </summary>
        Type2Head

        ''' <summary>
        ''' Bar termination is round.
        ''' </summary>
        Round
    End Enum
#End Region
#Region " cRebar "
    ''' <summary>
    ''' Type-level behaviour shared by every eRebar. Each method casts the entity argument to
    ''' eRebar, so it must only be given rebar entities. Most methods defer to the polyline-special
    ''' base first and then add the termination blocks or bar-specific state.
    ''' </summary>
    Public Class cRebar
        Inherits ePolylineSpecial.cPolylineSpecial
        Implements IcAssignPartialHomogeneous
#Region " Constructor "
        Public Sub New(cp As CadPanel)
            MyBase.New(cp, "Rebar")
        End Sub
#End Region
#Region " Properties & Methods "
        ''' <summary>
        ''' Property names handed out through IOPropertyNames. The shared array is returned itself
        ''' rather than a copy, so callers must not change its contents.
        ''' </summary>
        Private Shared lIOPropertyNames() As String = New String() _
            {"Size", "Offset", "MetaScale", "Termination0", "Termination1", "IsStirrup", "Outline"}
        Public Overrides ReadOnly Property eType() As Type
            Get
                Return GetType(eRebar)
            End Get
        End Property
        Public Overrides ReadOnly Property Editor() As EntityEditorClassSpecific
            Get
                ' A new editor instance is built on every read of this property.
                Return New EntityEditorRebar(CadPanel)
            End Get
        End Property
        Protected Friend Overrides ReadOnly Property IOPropertyNames() As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property
        ''' <summary>
        ''' Lets the base class explode the spine first, then appends a clone of each end block
        ''' whose termination is a head or Round type. UpdateConstrainedPolylineInternal creates
        ''' blocks only for Type1Head and Type2Head, so in practice only heads add entities. Always
        ''' reports success.
        ''' </summary>
        Public Overrides Function Explode(entity As eEntity, ByRef retEntities As List(Of eEntity)) As Boolean
            Dim eRebar As eRebar = CType(entity, eRebar)
            MyBase.Explode(entity, retEntities)
            Select Case eRebar.lTermination0
                Case TerminationTypeEnum.Type1Head, TerminationTypeEnum.Type2Head, TerminationTypeEnum.Round
                    If Not eRebar.lTerminationBlock0 Is Nothing Then
                        retEntities.Add(eRebar.lTerminationBlock0.Clone, False)
                    End If
            End Select
            Select Case eRebar.lTermination1
                Case TerminationTypeEnum.Type1Head, TerminationTypeEnum.Type2Head, TerminationTypeEnum.Round
                    If Not eRebar.lTerminationBlock1 Is Nothing Then
                        retEntities.Add(eRebar.lTerminationBlock1.Clone, False)
                    End If
            End Select
            Return True
        End Function
        Public Overrides Function GetNew(eLst As EntityList) As eEntity
            Return New eRebar(eLst)
        End Function
        ''' <summary>
        ''' Sets up the child's side-dependent state before the base mirror runs. Only Left and
        ''' Right offsets are written to the child, in swapped form, so a Center parent leaves the
        ''' child's offset as it was. Each hook is changed to its opposite-side variant.
        ''' </summary>
        Public Overrides Sub Mirror(parent As IeEntity, child As IeEntity, point0 As Vector2d, point1 As Vector2d)
            Dim eRebarParent As eRebar = CType(parent, eRebar)
            Dim eRebarChild As eRebar = CType(child, eRebar)
            Select Case eRebarParent.lOffset
                Case OffsetEnum.Right
                    eRebarChild.lOffset = OffsetEnum.Left
                Case OffsetEnum.Left
                    eRebarChild.lOffset = OffsetEnum.Right
            End Select
            eRebarChild.lTermination0 = GetFlippedHook(eRebarParent.lTermination0)
            eRebarChild.lTermination1 = GetFlippedHook(eRebarParent.lTermination1)
            MyBase.Mirror(parent, child, point0, point1)
        End Sub
        ''' <summary>
        ''' A rebar counts as selected if the base geometry or either termination block is hit. Each
        ''' block is tested through its own entity class, and a missing block is skipped.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, point0 As Vector2d, point1 As Vector2d) As Boolean
            If MyBase.Selects(e, point0, point1) Then Return True
            Dim eRebar As eRebar = CType(e, eRebar)
            If Not eRebar.lTerminationBlock0 Is Nothing Then
                If eRebar.lTerminationBlock0.EntityClass.Selects(eRebar.lTerminationBlock0, point0, point1) Then Return True
            End If
            If Not eRebar.lTerminationBlock1 Is Nothing Then
                If eRebar.lTerminationBlock1.EntityClass.Selects(eRebar.lTerminationBlock1, point0, point1) Then Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Same order as the two-point overload: the base geometry first, then the start block,
        ''' then the end block. Testing stops at the first hit.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, point As Vector2d, radius As Double) As Boolean
            If MyBase.Selects(e, point, radius) Then Return True
            Dim eRebar As eRebar = CType(e, eRebar)
            If Not eRebar.lTerminationBlock0 Is Nothing Then
                If eRebar.lTerminationBlock0.EntityClass.Selects(eRebar.lTerminationBlock0, point, radius) Then Return True
            End If
            If Not eRebar.lTerminationBlock1 Is Nothing Then
                If eRebar.lTerminationBlock1.EntityClass.Selects(eRebar.lTerminationBlock1, point, radius) Then Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Box selection follows the same fall-through order, and the crossing flag is passed
        ''' unchanged to each block's own test.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, b As IBox, crossing As Boolean) As Boolean
            If MyBase.Selects(e, b, crossing) Then Return True
            Dim eRebar As eRebar = CType(e, eRebar)
            If Not eRebar.lTerminationBlock0 Is Nothing Then
                If eRebar.lTerminationBlock0.EntityClass.Selects(eRebar.lTerminationBlock0, b, crossing) Then Return True
            End If
            If Not eRebar.lTerminationBlock1 Is Nothing Then
                If eRebar.lTerminationBlock1.EntityClass.Selects(eRebar.lTerminationBlock1, b, crossing) Then Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Tries the bar-specific snap on the constrained outline first. Termination blocks are
        ''' then offered for snapping only while the rebar is not open for changes. Finally the
        ''' polyline class's Snap is called with the rebar entity itself.
        ''' </summary>
        Public Overrides Function Snap(e As IeEntity, sc As SnapConstraint) As Boolean
            If SnapInternal(CType(e, eRebar), sc) Then Return True
            Dim eRebar As eRebar = CType(e, eRebar)
            If Not eRebar.IsOpen AndAlso Not eRebar.lTerminationBlock0 Is Nothing Then
                If eRebar.lTerminationBlock0.EntityClass.Snap(eRebar.lTerminationBlock0, sc) Then Return True
            End If
            If Not eRebar.IsOpen AndAlso Not eRebar.lTerminationBlock1 Is Nothing Then
                If eRebar.lTerminationBlock1.EntityClass.Snap(eRebar.lTerminationBlock1, sc) Then Return True
            End If
            Dim pLine As ePolyline.cPolyline = eRebar.lConstrainedPolyline.EntityClass
            Return pLine.Snap(e, sc)
        End Function
        ''' <summary>
        ''' Snap algorithm for rebar. Uses the outline (constrained polyline) of the rebar to snap.
        ''' </summary>
        Public Function SnapInternal(rb As eRebar, sc As SnapConstraint) As Boolean
            Dim ePline As ePolyline = rb.ConstrainedPolyline
            Dim pts As ReadOnlyList(Of Vector2d)
            Dim q0 As Vector2d = Nothing
            Dim atI As Vector2d() = Nothing
            pts = ePline.Points
            Dim index As Integer
            Dim found As Boolean
            ' While the rebar is open for changes, the last segment tested depends on the end
            ' termination. With an end hook the last segment ends at pts(Count-5), leaving the
            ' four hook points after it untested. With no hook the last segment ends at
            ' pts(Count-2). Otherwise the last segment ends at the final point.
            If rb.IsOpen Then
                Select Case rb.Termination1
                    Case TerminationTypeEnum.Hook090Left, TerminationTypeEnum.Hook090Right,
                        TerminationTypeEnum.Hook135Left, TerminationTypeEnum.Hook135Right,
                        TerminationTypeEnum.Hook180Left, TerminationTypeEnum.Hook180Right
                        index = pts.Count - 6
                    Case TerminationTypeEnum.None, TerminationTypeEnum.Type1Head, TerminationTypeEnum.Type2Head, TerminationTypeEnum.Round
                        index = pts.Count - 3
                    Case Else
                End Select
            Else
                index = pts.Count - 2
            End If
            Dim ad As ArcData = Nothing
            Dim c As Integer
            ' The upper bound is computed once when the loop starts, so the c += 1 below skips one
            ' point without changing how far the loop runs.
            For c = 0 To index
                ' A point flagged as an arc vertex starts a three-point arc. If ArcData.Snap
                ' succeeds, an Insertion candidate at the polyline centroid may be added and the
                ' method returns. If it fails, c is advanced so the next step starts at the arc's
                ' end point rather than inside the arc.
                If ePline.IsArcVertex(pts(c + 1)) Then
                    ad = ePline.GetArcData(pts(c + 1))
                    If ArcData.Snap(ePline, ad, sc) Then
                        If sc.FlagsList.Contains(SnapFlagsEnum.Insertion) Then
                            sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Insertion, ePline.Centroid.Clone, ePline))
                        End If
                        Return True
                    Else
                        c += 1
                    End If
                Else
                    ' The tolerance is widened by half the model-space diameter, so a pick
                    ' anywhere across the drawn bar width counts. For example, a pick radius of
                    ' 0.2 and a diameterMS of 0.625 accept points up to 0.5125 from the centre
                    ' line. q0 receives the nearest point on the segment.
                    If Vector2d.OnSegment(sc.PointToConstrain, pts(c), pts(c + 1), q0, sc.PickRadius + rb.diameterMS / 2) Then
                        found = True
                        Exit For
                    End If
                End If
            Next
            ' When found is set, Exit For leaves c at the matching segment's index, and every flag
            ' below works on pts(c) to pts(c + 1).
            If Not found Then Return False
            Dim p2 As Vector2d
            For Each sf As SnapFlagsEnum In sc.FlagsList
                p2 = sc.PointToConstrain.Clone
                Select Case sf
                    ' Center produces no candidate for a bar segment.
                    Case SnapFlagsEnum.Center
                    Case SnapFlagsEnum.EndPoint
                        ' Snaps to whichever segment end lies closer to the cursor.
                        Vector2d.Assign(Vector2d.Closest(p2, pts(c), pts(c + 1)), p2)
                        sc.SnapSets.Add(New SnapSet(sc, sf, p2, rb))
                    Case SnapFlagsEnum.Midpoint
                        Vector2d.Assign(Vector2d.InterpolatedPoint(pts(c), pts(c + 1), 0.5), p2)
                        sc.SnapSets.Add(New SnapSet(sc, sf, p2, rb))
                    Case SnapFlagsEnum.Nearest
                        Vector2d.Assign(q0, p2)
                        sc.SnapSets.Add(New SnapSet(sc, sf, p2, rb))
                    Case SnapFlagsEnum.Perpendicular
                        If Not sc.BasePoint Is Nothing Then
                            ' Drops a perpendicular from the base point onto the segment's
                            ' extended line. No candidate is added when the foot coincides with
                            ' the base point itself.
                            p2 = Vector2d.Nearest(sc.BasePoint, pts(c), pts(c + 1), OnSegmentOptionEnum.Extend)
                            If Not Vector2d.Eq(p2, sc.BasePoint) Then
                                sc.SnapSets.Add(New SnapSet(sc, sf, p2, rb))
                            End If
                        End If
                    Case SnapFlagsEnum.Intersection
                        ' On the first intersection pass no other geometry is recorded yet, so
                        ' this segment is stored as the line to intersect with. Continue For then
                        ' moves on to the next flag without adding a snap.
                        If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
                            sc.IntersectionArgs.SetLineArgs(sc, rb, q0, pts(c), pts(c + 1), OnSegmentOptionEnum.Extend)
                            Continue For
                        End If
                        Select Case sc.IntersectionArgs.SegmentType
                            Case IntersectionArgs.SegmentTypeEnum.Arc
                                If Vector2d.Intersection(pts(c), pts(c + 1), OnSegmentOptionEnum.Extend, sc.IntersectionArgs.Point0,
                                    sc.IntersectionArgs.Radius, sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle, sc.IntersectionArgs.OnSegmentOption,
                                    atI) = IntersectionResult.Point Then
                                    ' An arc or circle can meet the line at two points, so the one
                                    ' closer to the cursor is chosen.
                                    Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, atI), p2)
                                    sc.SnapSets.Add(New SnapSet(sc, sf, p2, rb))
                                End If
                            Case IntersectionArgs.SegmentTypeEnum.Circle
                                If Vector2d.Intersection(pts(c), pts(c + 1), sc.IntersectionArgs.Point0,
                                    sc.IntersectionArgs.Radius, , atI) = IntersectionResult.Point Then
                                    Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, atI), p2)
                                    sc.SnapSets.Add(New SnapSet(sc, sf, p2, rb))
                                End If
                            Case IntersectionArgs.SegmentTypeEnum.Line
                                If Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption,
                                    pts(c), pts(c + 1), OnSegmentOptionEnum.Extend, p2) = IntersectionResult.Point Then
                                    sc.SnapSets.Add(New SnapSet(sc, sf, p2, rb))
                                End If
                            Case Else
                        End Select
                    Case Else
                End Select
            Next
            Return True
        End Function
        ''' <summary>
        ''' In outline mode the bar is drawn as a hollow band the width of the bar, with its ends
        ''' capped. Otherwise the base drawing is used. In both modes, termination blocks, round end
        ''' dots and the optional handle or tag text are then drawn on top.
        ''' </summary>
        Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)
            Dim eRebar As eRebar = CType(e, eRebar)
            Dim ePLine As ePolyline = eRebar.lConstrainedPolyline
            If eRebar.lOutline AndAlso eRebar.PointCount > 1 Then
                If args.Context And DrawContextEnum.Highlight Then
                    Dim cpen As Pen = TormeVex.Layer.GetPen(eRebar.Layer, TormeVex.Layer.PenTypeEnum.Default, args)
                    ' Fades the highlighted spine by scaling SpineOpacity out of 10 into an alpha
                    ' value. For example, an opacity of 5 gives CInt(127.5) = 128, since Visual
                    ' Basic rounds halves to even.
                    cpen.Color = Color.FromArgb(CInt(ePolylineSpecial.SpineOpacity / 10 * 255), cpen.Color)
                    Dim gp As New Drawing2D.GraphicsPath
                    AddToPath(e, gp, args.TransformPCS)
                    args.Graphics.DrawPath(cpen, gp)
                    gp.Dispose()
                End If
                Dim args2 As New DrawArgs(args)
                ' The pen is cloned so that changing width, colour and compound bands does not
                ' alter the caller's LinePen. The clone is disposed after the end caps are drawn.
                Dim pen As Pen = args.LinePen.Clone
                args2.LinePen = pen
                ' The first pass fills the full bar width in the fill colour. The second pass
                ' reuses the same width with compound bands 0–0.1 and 0.9–1, which leaves two edge
                ' stripes in the line colour, each 10% of the width.
                pen.Width = args.TransformPCS.ToPCS(eRebar.diameterMS)
                pen.Color = args.FillBrush.Color
                ePLine.EntityClass.DrawClassSpecific(ePLine, args2)
                pen.Color = args.LinePen.Color
                pen.CompoundArray = New Single() {0, 0.1F, 0.9F, 1}
                ePLine.EntityClass.DrawClassSpecific(ePLine, args2)
                ' End caps are drawn as thin solid lines, one tenth of the bar width, so they
                ' match the edge stripes.
                args2.LinePen.Width *= 0.1
                args2.LinePen.CompoundArray = New Single() {0, 1}
                DrawOutlineEndcap(eRebar, True, args2)
                DrawOutlineEndcap(eRebar, False, args2)
                pen.Dispose()
            Else
                MyBase.DrawClassSpecific(e, args)
            End If
            If eRebar.PointCount > 1 Then
                If Not eRebar.lTerminationBlock0 Is Nothing Then
                    eEntity.Draw(eRebar.lTerminationBlock0, args)
                End If
                If Not eRebar.lTerminationBlock1 Is Nothing Then
                    eEntity.Draw(eRebar.lTerminationBlock1, args)
                End If
                ' A Round end is drawn as a filled circle one bar diameter across, centred on the
                ' first or last point of the constrained polyline.
                If eRebar.lTermination0 = TerminationTypeEnum.Round OrElse
                  eRebar.lTermination1 = TerminationTypeEnum.Round Then
                    Dim pts As ReadOnlyList(Of Vector2d) = ePLine.Points
                    Dim r As Single = args.TransformPCS.ToPCS(eRebar.diameterMS)
                    Dim brush As New SolidBrush(args.LinePen.Color)
                    Dim p As PointF
                    If eRebar.lTermination0 = TerminationTypeEnum.Round Then
                        p = args.TransformPCS.ToPCS(pts(0))
                        args.Graphics.FillEllipse(brush, p.X - r / 2, p.Y - r / 2, r, r)
                    End If
                    If eRebar.lTermination1 = TerminationTypeEnum.Round Then
                        p = args.TransformPCS.ToPCS(pts.Last)
                        args.Graphics.FillEllipse(brush, p.X - r / 2, p.Y - r / 2, r, r)
                    End If
                    brush.Dispose()
                End If
                ' The handle and custom tag are only drawn in vector output, and only when there
                ' are at least two fence points. The text runs along the first two fence points.
                If args.GraphicsContext And GraphicsContextEnum.Vector Then
                    If Not eRebar.FencePoints Is Nothing AndAlso eRebar.FencePoints.Count > 1 Then
                        If e.DisplayHandle Then
                            TextStyle.DrawText(eRebar, "h" & eRebar.Handle.ToString, CadPanel.TextStyleDictionary.GeometricalProperties,
                              eRebar.FencePoints(0), eRebar.FencePoints(1), args, TextRenderer.RenderModeEnum.IgnoreSpecialChars)
                        End If
                        If e.CustomTag <> "" Then
                            TextStyle.DrawText(e, e.CustomTag, CadPanel.TextStyleDictionary.GeometricalProperties,
                              eRebar.FencePoints(0), eRebar.FencePoints(1), args, TextRenderer.RenderModeEnum.Default)
                        End If
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Draws a line one model-space diameter long across the bar at one end of the constrained
        ''' polyline, closing the outline band. When the neighbouring point is an arc vertex, the
        ''' end direction is the arc tangent, obtained by turning the radius vector 90° in a
        ''' direction set by the sweep sign. Polylines with fewer than two points are skipped.
        ''' </summary>
        Private Sub DrawOutlineEndcap(rb As eRebar, atStart As Boolean, args As DrawArgs)
            If rb.lConstrainedPolyline.PointCount < 2 Then Exit Sub
            Dim p0 As Vector2d, p1 As Vector2d
            Dim ps As ReadOnlyList(Of Vector2d) = rb.ConstrainedPolyline.Points
            If atStart Then
                p0 = ps(0)
                p1 = ps(1)
            Else
                p0 = ps.Last
                p1 = ps(ps.Count - 2)
            End If
            Dim vec As Vector2d
            If rb.IsArcVertex(p1) Then
                Dim ad As ArcData = rb.GetArcData(p1)
                If atStart Then
                    vec = Vector2d.GetRotated90(p0 - ad.Center, ad.SweepAngle < 0)
                Else
                    vec = Vector2d.GetRotated90(p0 - ad.Center, ad.SweepAngle > 0)
                End If
            Else
                vec = p1 - p0
            End If
            ' Turning the along-bar direction by 90° gives the across-bar direction. After
            ' normalising, the cap spans diameterMS / 2 on each side of the end point.
            Vector2d.Rotate90(vec, False)
            Vector2d.ConvertToUnitVector(vec)
            Dim a As PointF = args.TransformPCS.ToPCS(p0 - vec * rb.diameterMS / 2)
            Dim b As PointF = args.TransformPCS.ToPCS(p0 + vec * rb.diameterMS / 2)
            args.Graphics.DrawLine(args.LinePen, a, b)
        End Sub
        ''' <summary>
        ''' Copies the style settings that do not depend on geometry or scale. UpdateBarProperties
        ''' must run before UpdateConstrainedPolyline because the rebuild reads the diameter it
        ''' derives. The destination keeps its own MetaScale, so its model-space diameter is
        ''' recomputed from that scale.
        ''' </summary>
        Public Sub AssignPartialHomogeneous(source As eEntity, dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
            Dim eRebarSource As eRebar = CType(source, eRebar)
            Dim rb As eRebar = CType(dest, eRebar)
            rb.lOffset = eRebarSource.lOffset
            rb.lOutline = eRebarSource.lOutline
            rb.lIsStirrup = eRebarSource.lIsStirrup
            rb.lSize = eRebarSource.lSize
            rb.lTermination0 = eRebarSource.lTermination0
            rb.lTermination1 = eRebarSource.lTermination1
            rb.UpdateBarProperties()
            rb.UpdateConstrainedPolyline()
        End Sub
        ''' <summary>
        ''' MetaScale and diameterMS are copied before AssignPartialHomogeneous so that its
        ''' UpdateBarProperties call recomputes diameterMS from the source's scale. The base
        ''' assignment runs last.
        ''' </summary>
        Protected Friend Overrides Sub Assign(source As eEntity, dest As eEntity)
            Dim eRebarSource As eRebar = CType(source, eRebar)
            Dim eRebarDest As eRebar = CType(dest, eRebar)
            eRebarDest.lMetaScale = eRebarSource.lMetaScale
            eRebarDest.diameterMS = eRebarSource.diameterMS
            AssignPartialHomogeneous(source, dest)
            MyBase.Assign(source, dest)
        End Sub
        ''' <summary>
        ''' Scale factors compound into both MetaScale and diameterMS, and an inverse transform
        ''' divides instead. For example, scale 2 turns MetaScale 1 into 2 and diameterMS 0.625 into
        ''' 1.25. A mirrored transform also swaps the offset side and the hook sides, so that bars
        ''' keep the same physical side after reflection.
        ''' </summary>
        Public Overrides Sub Transform(e As IeEntity, tp As TransformProvider, inverse As Boolean, annoMetaScale As Double)
            Dim eRebar As eRebar = CType(e, eRebar)
            If inverse Then
                eRebar.lMetaScale /= tp.Scale
                eRebar.diameterMS /= tp.Scale
            Else
                eRebar.lMetaScale *= tp.Scale
                eRebar.diameterMS *= tp.Scale
            End If
            If tp.IsMirrored Then
                Select Case eRebar.lOffset
                    Case OffsetEnum.Right
                        eRebar.lOffset = OffsetEnum.Left
                    Case OffsetEnum.Left
                        eRebar.lOffset = OffsetEnum.Right
                End Select
                eRebar.lTermination0 = GetFlippedHook(eRebar.lTermination0)
                eRebar.lTermination1 = GetFlippedHook(eRebar.lTermination1)
            End If
            MyBase.Transform(e, tp, inverse, annoMetaScale)
        End Sub
#End Region
    End Class
#End Region
#Region " eRebar "
#Region " Constructors "
    ''' <summary>
    ''' Constructs an entity of this type.
    ''' </summary>
    Public Sub New(eLst As EntityList)
        ' The constrained polyline must exist before anything rebuilds it. UpdateBarProperties
        ' then fills in the area and diameter for the default size 5.
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(eRebar.cRebar)))
        lConstrainedPolyline = New ePolyline(eLst)
        UpdateBarProperties()
    End Sub
#End Region
#Region " Properties "
    Public Shadows ReadOnly Property EntityClass() As cRebar
        Get
            Return CType(MyBase.EntityClass, cRebar)
        End Get
    End Property

    ''' <summary>
    ''' Cross-sectional area looked up by bar size in UpdateBarProperties. It is later used in the
    ''' weight calculation.
    ''' </summary>
    Private lBarAreaImperial As Double
    <UnitsAttribute("in2")>
    Public ReadOnly Property BarAreaImperial() As Double
        Get
            Return lBarAreaImperial
        End Get
    End Property

    ''' <summary>
    ''' Shared inch unit used to convert every size-based table value into the panel's length units,
    ''' and back again for the weight.
    ''' </summary>
    Private Shared inUnits As Units = Units.GetUnits("in")

    ''' <summary>
    ''' Bar diameter in panel length units, converted from lDiameterImperial. Unlike diameterMS, it
    ''' does not include MetaScale.
    ''' </summary>
    Private lDiameter As Double
    <UnitsProvider("CadPanel", 2)>
    Public ReadOnly Property Diameter() As Double
        Get
            Return lDiameter
        End Get
    End Property

    Private lDiameterImperial As Double
    <UnitsAttribute("in")>
    Public ReadOnly Property DiameterImperial() As Double
        Get
            Return lDiameterImperial
        End Get
    End Property

    Private lIsStirrup As Boolean
    ''' <summary>
    ''' Gets or sets a value indicating whether the rebar is a stirrup.
    ''' </summary>
    Public Property IsStirrup() As Boolean
        Get
            Return lIsStirrup
        End Get
        Set(ByVal value As Boolean)
            ' Every setter in this class throws unless Open has been called. Changing IsStirrup
            ' rebuilds the outline because it changes bend radii and hook tail lengths.
            If Not IsOpen Then Throw New Exception("Not open for changes. Call 'Open' method first.")
            lIsStirrup = value
            UpdateConstrainedPolyline()
        End Set
    End Property

    Public Overrides Property Layer() As Layer
        Get
            Return MyBase.Layer
        End Get
        Set(ByVal value As Layer)
            ' The new layer is pushed to the constrained polyline and to any termination blocks,
            ' opening and closing each around the change so their own open-for-changes checks
            ' pass.
            MyBase.Layer = value
            lConstrainedPolyline.Open()
            lConstrainedPolyline.Layer = value
            lConstrainedPolyline.Close()
            If Not lTerminationBlock0 Is Nothing Then
                lTerminationBlock0.Open()
                lTerminationBlock0.Layer = lLayer
                lTerminationBlock0.Close()
            End If
            If Not lTerminationBlock1 Is Nothing Then
                lTerminationBlock1.Open()
                lTerminationBlock1.Layer = lLayer
                lTerminationBlock1.Close()
            End If
        End Set
    End Property

    Private lMetaScale As Double = 1.0
    ''' <summary>
    ''' Gets or sets the board scale factor.
    ''' </summary>
    Public Property MetaScale() As Double
        Get
            Return lMetaScale
        End Get
        Set(ByVal value As Double)
            If Not IsOpen Then Throw New Exception("Not open for changes. Call 'Open' method first.")
            lMetaScale = value
            ' Keeps diameterMS equal to lDiameter times MetaScale. For example, a 0.625 diameter
            ' at scale 2 gives 1.25. The outline is rebuilt because bend radii and offsets depend
            ' on it.
            diameterMS = lDiameter * lMetaScale
            UpdateConstrainedPolyline()
        End Set
    End Property

    ''' <summary>
    ''' Model-space diameter, equal to lDiameter × lMetaScale. It is used for drawing width,
    ''' offsets, bend radii, hook geometry and pick tolerance. Transform scales it directly along
    ''' with MetaScale.
    ''' </summary>
    Private diameterMS As Double

    Private lOffset As OffsetEnum
    ''' <summary>
    ''' Gets or sets the offset type.
    ''' </summary>
    Public Property Offset() As OffsetEnum
        Get
            Return lOffset
        End Get
        Set(ByVal value As OffsetEnum)
            If Not IsOpen Then Throw New Exception("Not open for changes. Call 'Open' method first.")
            lOffset = value
            UpdateConstrainedPolyline()
        End Set
    End Property

    Private lOutline As Boolean
    ''' <summary>
    ''' Gets or sets a value indicating whether the bar is drawn as an outline.
    ''' </summary>
    Public Property Outline() As Boolean
        Get
            Return lOutline
        End Get
        Set(ByVal value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for changes. Call 'Open' method first.")
            ' Only affects drawing, so no rebuild is triggered.
            lOutline = value
        End Set
    End Property

    Private lSize As Integer = 5

    <NumericValidationAttributes(UseRangeEnum.Both, 3, 18, False, False, False)>
    Public Property Size() As Integer
        Get
            Return lSize
        End Get
        Set(ByVal value As Integer)
            If Not IsOpen Then Throw New Exception("Not open for changes. Call 'Open' method first.")
            ' After the new size is stored, any head the size no longer supports is reset to None.
            ' Type1Head is kept only for sizes 4–11, and Type2Head only for sizes of 5 and above.
            ' For example, setting size 3 turns a Type1Head into None. The bar properties and
            ' outline are then recomputed.
            lSize = value
            If lTermination0 = TerminationTypeEnum.Type1Head Then
                If lSize < 4 OrElse lSize > 11 Then lTermination0 = TerminationTypeEnum.None
            End If
            If lTermination0 = TerminationTypeEnum.Type2Head Then
                If lSize < 5 Then lTermination0 = TerminationTypeEnum.None
            End If
            If lTermination1 = TerminationTypeEnum.Type1Head Then
                If lSize < 4 OrElse lSize > 11 Then lTermination1 = TerminationTypeEnum.None
            End If
            If lTermination1 = TerminationTypeEnum.Type2Head Then
                If lSize < 5 Then lTermination1 = TerminationTypeEnum.None
            End If
            UpdateBarProperties()
            UpdateConstrainedPolyline()
        End Set
    End Property

    Private lTermination0, lTermination1 As TerminationTypeEnum
    ''' <summary>
    ''' Gets or sets the termination type of the rebar at the start point of the underlying spine.
    ''' </summary>
    Public Property Termination0() As TerminationTypeEnum
        Get
            Return lTermination0
        End Get
        Set(ByVal value As TerminationTypeEnum)
            If Not IsOpen Then Throw New Exception("Not open for changes. Call 'Open' method first.")
            ' A head type the current size cannot support is ignored without an error. Exit
            ' Property leaves the old termination in place and skips the rebuild.
            Select Case value
                Case TerminationTypeEnum.Type1Head
                    If lSize < 4 OrElse lSize > 11 Then Exit Property
                Case TerminationTypeEnum.Type2Head
                    If lSize < 5 Then Exit Property
            End Select
            lTermination0 = value
            UpdateBarProperties()
            UpdateConstrainedPolyline()
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the termination type of the rebar at the end point of the underlying spine.
    ''' </summary>
    Public Property Termination1() As TerminationTypeEnum
        Get
            Return lTermination1
        End Get
        Set(ByVal value As TerminationTypeEnum)
            If Not IsOpen Then Throw New Exception("Not open for changes. Call 'Open' method first.")
            ' Same size checks as Termination0: Type1Head needs size 4–11 and Type2Head needs size
            ' 5 or more. Otherwise the assignment is silently dropped.
            Select Case value
                Case TerminationTypeEnum.Type1Head
                    If lSize < 4 OrElse lSize > 11 Then Exit Property
                Case TerminationTypeEnum.Type2Head
                    If lSize < 5 Then Exit Property
            End Select
            lTermination1 = value
            UpdateBarProperties()
            UpdateConstrainedPolyline()
        End Set
    End Property

    ''' <summary>
    ''' Block references drawn at a head termination. UpdateConstrainedPolylineInternal creates them
    ''' when needed and sets them to Nothing for None, Round and hook ends.
    ''' </summary>
    Private lTerminationBlock0, lTerminationBlock1 As eBlockReference
    ''' <summary>
    ''' Gets the termination block at the start point, if any.
    ''' </summary>
    Public ReadOnly Property TerminationBlock0() As eBlockReference
        Get
            Return lTerminationBlock0
        End Get
    End Property

    ''' <summary>
    ''' Gets the termination block at the end point, if any.
    ''' </summary>
    Public ReadOnly Property TerminationBlock1() As eBlockReference
        Get
            Return lTerminationBlock1
        End Get
    End Property

    ''' <summary>
    ''' Returns False, while UpdateConstrainedPolylineInternal sets the constrained polyline's
    ''' thickness itself to the model-space diameter.
    ''' </summary>
    Protected Overrides ReadOnly Property ThicknessAppliesToConstrainedPline() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Set only at the end of UpdateConstrainedPolylineInternal, or set to zero when the spine has
    ''' no usable segments.
    ''' </summary>
    Private lWeight As Double
    ''' <summary>
    ''' Gets the total estimated weight.
    ''' </summary>
    <UnitsAttribute("lbs")>
    Public ReadOnly Property Weight() As Double
        Get
            Return lWeight
        End Get
    End Property
#End Region
#Region " Methods "
    ''' <summary>
    ''' Appends the four points of a hook at one end to the constrained outline: the bend start, the
    ''' arc midpoint, the bend end and the tail tip. The arc midpoint is also recorded in arcGrips.
    ''' The bend is a 90° arc around a centre bendRadiusCL to one side of the bar. For 135° and 180°
    ''' hooks the arc end and tail are rotated a further 45° or 90° about that centre.
    ''' </summary>
    Private Shared Sub AddHookExtensionSegments(rb As eRebar, ps As ReadOnlyList(Of Vector2d), atStart As Boolean, bendRadiusCL As Double,
        ByRef points As List(Of Vector2d), ByRef arcGrips As List(Of Vector2d))
        Dim a, clipLength As Double
        Dim p1, p2, p3 As Vector2d, atCW As Boolean
        Dim termination As TerminationTypeEnum
        If atStart Then termination = rb.lTermination0 Else termination = rb.lTermination1
        ' Tail length depends on stirrup use, hook angle and size. For example, a non-stirrup size
        ' 5 bar with a 90° hook in inch units gets 12 × 0.625 = 7.5. A size 4 stirrup with a 135°
        ' hook gets max(3 in, 6 × 0.5) = 3. Other terminations leave clipLength at zero.
        If rb.lIsStirrup Then
            Select Case termination
                Case TerminationTypeEnum.Hook090Left, TerminationTypeEnum.Hook090Right
                    If rb.lSize < 6 Then
                        clipLength = 6 * rb.lDiameter
                    Else
                        clipLength = 12 * rb.lDiameter
                    End If
                Case TerminationTypeEnum.Hook135Left, TerminationTypeEnum.Hook135Right
                    clipLength = Math.Max(Units.Convert(3, inUnits, rb.CadPanel.LengthUnits), 6 * rb.lDiameter)
                Case TerminationTypeEnum.Hook180Left, TerminationTypeEnum.Hook180Right
                    clipLength = Math.Max(Units.Convert(2.5, inUnits, rb.CadPanel.LengthUnits), 4 * rb.lDiameter)
                Case Else
            End Select
        Else
            Select Case termination
                Case TerminationTypeEnum.Hook090Left, TerminationTypeEnum.Hook090Right
                    clipLength = 12 * rb.lDiameter
                Case TerminationTypeEnum.Hook135Left, TerminationTypeEnum.Hook135Right
                    clipLength = 12 * rb.lDiameter
                Case TerminationTypeEnum.Hook180Left, TerminationTypeEnum.Hook180Right
                    clipLength = Math.Max(Units.Convert(2.5, inUnits, rb.CadPanel.LengthUnits), 4 * rb.lDiameter)
                Case Else
            End Select
        End If
        ' The tail is scaled by MetaScale so it matches the model-space bar width.
        clipLength *= rb.lMetaScale
        Select Case termination
            ' Left hooks are clockwise at the start. Reversing at the end accounts for the end
            ' tangent pointing back along the bar.
            Case TerminationTypeEnum.Hook090Left, TerminationTypeEnum.Hook135Left, TerminationTypeEnum.Hook180Left
                atCW = True
            Case Else
        End Select
        If Not atStart Then atCW = Not atCW
        If atStart Then
            p2 = ps(0)
            p3 = ps(1)
        Else
            p2 = ps.Last
            p3 = ps(ps.Count - 2)
        End If
        Dim sign As Double = 1
        If atCW Then sign = -1
        Dim vec As Vector2d
        ' vec points from the end into the bar. For an arc it is the tangent found by turning the
        ' radius vector 90°, with the turn direction taken from the sweep sign.
        If rb.IsArcVertex(p3) Then
            Dim ad As ArcData = rb.GetArcData(p3)
            If atStart Then
                vec = Vector2d.GetRotated90(p2 - ad.Center, ad.SweepAngle < 0)
            Else
                vec = Vector2d.GetRotated90(p2 - ad.Center, ad.SweepAngle > 0)
            End If
        Else
            vec = p3 - p2
        End If
        ' Left and Right offsets move the bend by plus or minus half the model-space diameter
        ' along the bar. Center leaves offsetDist at zero.
        Dim offsetDist As Double
        If rb.lOffset = OffsetEnum.Left Then
            offsetDist = 1
        ElseIf rb.lOffset = OffsetEnum.Right Then
            offsetDist = -1
        End If
        offsetDist *= rb.diameterMS * 0.5
        Vector2d.ConvertToUnitVector(vec)
        Dim vec2 As Vector2d = Vector2d.GetRotated90(vec, Not atCW)
        ' With a centre line at the end point, r = bendRadiusCL and no offset: pOffset is r into
        ' the bar, p1 (the bend centre) is r to the hook side of pOffset, and p1a is r to that
        ' side of the end point. p3 lies clipLength beyond p1a. pOffset and p1a are each r from
        ' p1, so they bound a 90° arc.
        Dim pOffset As Vector2d = p2 + vec * (bendRadiusCL + offsetDist)
        p1 = pOffset + vec2 * bendRadiusCL
        Dim p1a As Vector2d = p2 + vec2 * bendRadiusCL + vec * offsetDist
        p3 = p1a + vec2 * clipLength
        ' seg is pOffset turned 45° about the bend centre, which is the midpoint of the 90° arc.
        Dim seg As Vector2d = Vector2d.GetRotated(pOffset, p1, Math.PI * sign / 4)
        Select Case termination
            Case TerminationTypeEnum.Hook090Left, TerminationTypeEnum.Hook090Right
                a = 0
            Case TerminationTypeEnum.Hook135Left, TerminationTypeEnum.Hook135Right
                a = sign * Math.PI / 4
            Case TerminationTypeEnum.Hook180Left, TerminationTypeEnum.Hook180Right
                a = sign * Math.PI / 2
            Case Else
        End Select
        ' Turning the arc end and the tail together by a about the centre extends the bend to 135°
        ' or 180°. seg turns by half of that so it stays at the middle of the longer arc.
        If a <> 0 Then
            Vector2d.Rotate(p1a, p1, a)
            Vector2d.Rotate(p3, p1, a)
            Vector2d.Rotate(seg, p1, a / 2)
        End If
        ' At the start the hook points are added tail-first so the outline runs from the tail tip
        ' into the bar. At the end they are added bar-first so the outline runs out to the tail
        ' tip.
        If atStart Then
            points.Add(p3, False)
            points.Add(p1a, False)
            points.Add(seg, False)
            points.Add(pOffset, False)
        Else
            points.Add(pOffset, False)
            points.Add(seg, False)
            points.Add(p1a, False)
            points.Add(p3, False)
        End If
        arcGrips.Add(seg, False)
    End Sub

    ''' <summary>
    ''' Rebuilds the outline whenever panel units or formatting change, because every size-based
    ''' length is converted into the panel's length units.
    ''' </summary>
    Protected Overridable Sub CadPanel_FormattingChanged(sender As Object, e As EventArgs)
        UpdateConstrainedPolyline()
    End Sub

    ''' <summary>
    ''' Swaps each hook's Left and Right variants and returns every other termination unchanged.
    ''' </summary>
    Private Shared Function GetFlippedHook(t As TerminationTypeEnum) As TerminationTypeEnum
        Select Case t
            Case TerminationTypeEnum.Hook090Left : Return TerminationTypeEnum.Hook090Right
            Case TerminationTypeEnum.Hook090Right : Return TerminationTypeEnum.Hook090Left
            Case TerminationTypeEnum.Hook135Left : Return TerminationTypeEnum.Hook135Right
            Case TerminationTypeEnum.Hook135Right : Return TerminationTypeEnum.Hook135Left
            Case TerminationTypeEnum.Hook180Left : Return TerminationTypeEnum.Hook180Right
            Case TerminationTypeEnum.Hook180Right : Return TerminationTypeEnum.Hook180Left
            Case Else : Return t
        End Select
    End Function

    ''' <summary>
    ''' Returns the spine the outline is built from. With a Center offset this is the rebar itself.
    ''' Otherwise it is an offset clone half a model-space diameter to the chosen side, and ps is
    ''' replaced with the clone's points so the caller works on them. If no clone is produced, the
    ''' rebar itself is used and ps is left unchanged.
    ''' </summary>
    Private Shared Function GetOffsetSpine(rb As eRebar, ByRef ps As ReadOnlyList(Of Vector2d)) As ePolyline
        Dim rVal As ePolyline = Nothing
        If rb.lOffset = OffsetEnum.Center Then
            rVal = rb
        Else
            Dim p0 As Vector2d, p1 As Vector2d
            p0 = ps(0)
            p1 = ps(1)
            Dim vec As Vector2d
            If rb.IsArcVertex(p1) Then
                Dim ad As ArcData = rb.GetArcData(p1)
                vec = Vector2d.GetRotated90(p0 - ad.Center, ad.SweepAngle < 0)
            Else
                vec = p1 - p0
            End If
            ' vec2 is a perpendicular of length diameterMS / 100. Adding or subtracting it at p0 +
            ' vec / 2, halfway along the first straight segment, gives a point just off the spine
            ' that tells GetOffsetClone which side to offset toward.
            Dim vec2 As Vector2d = vec.Clone
            Vector2d.ConvertToUnitVector(vec2)
            Vector2d.Scale(vec2, New Vector2d, rb.diameterMS / 100)
            Vector2d.Rotate90(vec2, False)
            Dim pLine As ePolyline.cPolyline
            pLine = rb.CadPanel.GetEntityClass(GetType(ePolyline.cPolyline))
            With rb
                Select Case .lOffset
                    Case OffsetEnum.Left
                        rVal = pLine.GetOffsetClone(rb, p0 + vec / 2 + vec2, .diameterMS / 2)
                    Case OffsetEnum.Right
                        rVal = pLine.GetOffsetClone(rb, p0 + vec / 2 - vec2, .diameterMS / 2)
                End Select
            End With
            If rVal Is Nothing Then
                rVal = rb
            Else
                ps = rVal.Points
            End If
        End If
        Return rVal
    End Function

    ''' <summary>
    ''' Returns the angle of the line perpendicular to the bar at one end of the spine, so that a
    ''' head block placed there lies across the bar. At an arc end the tangent comes from the radius
    ''' vector turned by 90°.
    ''' </summary>
    Private Shared Function GetTerminationBlockAngle(rb As eRebar, atStart As Boolean) As Double
        Dim p0 As Vector2d, p1 As Vector2d
        Dim ps As ReadOnlyList(Of Vector2d) = rb.Points
        If atStart Then
            p0 = ps(0)
            p1 = ps(1)
        Else
            p0 = ps.Last
            p1 = ps(ps.Count - 2)
        End If
        Dim vec As Vector2d
        If rb.IsArcVertex(p1) Then
            Dim ad As ArcData = rb.GetArcData(p1)
            If atStart Then
                vec = Vector2d.GetRotated90(p0 - ad.Center, ad.SweepAngle < 0)
            Else
                vec = Vector2d.GetRotated90(p0 - ad.Center, ad.SweepAngle > 0)
            End If
        Else
            vec = p1 - p0
        End If
        Vector2d.Rotate90(vec, False)
        Return Vector2d.Angle(vec)
    End Function

    ''' <summary>
    ''' Returns the head plate thickness for the rebar's size, converted from inches into panel
    ''' units. For example, a Type1Head on size 5 gives 0.4 in. Type1Head returns 0 outside sizes
    ''' 4–11. Type2Head returns 0 below size 5 and for any unlisted size, since v stays 0.
    ''' </summary>
    Public Shared Function GetHeadThickness(rb As eRebar, type As TerminationTypeEnum) As Double
        Dim v As Double
        Select Case type
            Case TerminationTypeEnum.Type1Head
                Select Case rb.lSize
                    Case Is < 4, Is > 11 : Return 0
                    Case 4 : v = 0.35
                    Case 5 : v = 0.4
                    Case 6 : v = 0.45
                    Case 7 : v = 0.52
                    Case 8 : v = 0.6
                    Case 9 : v = 0.68
                    Case 10 : v = 0.76
                    Case 11 : v = 0.85
                End Select
            Case TerminationTypeEnum.Type2Head
                Select Case rb.lSize
                    Case Is < 5 : Return 0
                    Case 5 : v = 0.5
                    Case 6 : v = 0.625
                    Case 7 : v = 0.625
                    Case 8 : v = 0.75
                    Case 9 : v = 0.75
                    Case 10 : v = 0.875
                    Case 11 : v = 1
                    Case 14 : v = 1.25
                    Case 18 : v = 1.5
                End Select
            Case Else
                Return 0
        End Select
        Return Units.Convert(v, inUnits, rb.CadPanel.LengthUnits)
    End Function

    ''' <summary>
    ''' Returns the head plate width, converted from inches like GetHeadThickness and with the same
    ''' zero results. For example, a Type2Head on size 8 gives 3 in. SetTerminationBlock uses width
    ''' and thickness as the rectangle's sides.
    ''' </summary>
    Public Shared Function GetHeadWidth(rb As eRebar, type As TerminationTypeEnum) As Double
        Dim v As Double
        Select Case type
            Case TerminationTypeEnum.Type1Head
                Select Case rb.lSize
                    Case Is < 4, Is > 11 : Return 0
                    Case 4 : v = 1.14
                    Case 5 : v = 1.42
                    Case 6 : v = 1.69
                    Case 7 : v = 1.97
                    Case 8 : v = 2.25
                    Case 9 : v = 2.56
                    Case 10 : v = 2.87
                    Case 11 : v = 3.19
                End Select
            Case TerminationTypeEnum.Type2Head
                Select Case rb.lSize
                    Case Is < 5 : Return 0
                    Case 5 : v = 2
                    Case 6 : v = 2.25
                    Case 7 : v = 2.5
                    Case 8 : v = 3
                    Case 9 : v = 3.25
                    Case 10 : v = 3.5
                    Case 11 : v = 4
                    Case 14 : v = 5
                    Case 18 : v = 7.2
                End Select
            Case Else
                Return 0
        End Select
        Return Units.Convert(v, inUnits, rb.CadPanel.LengthUnits)
    End Function

    ''' <summary>
    ''' Subscribes to panel unit and format changes when the handle changes from zero to nonzero,
    ''' and unsubscribes on the reverse change. Handle-to-handle changes leave the subscription as
    ''' it is, so it is never added twice.
    ''' </summary>
    Protected Overrides Sub OnHandleChanged(e As HandleChangedEventArgs)
        If Handle = 0 Then
            If e.OldHandle <> 0 Then RemoveHandler CadPanel.UnitsOrFormatChanged, AddressOf CadPanel_FormattingChanged
        Else
            If e.OldHandle = 0 Then AddHandler CadPanel.UnitsOrFormatChanged, AddressOf CadPanel_FormattingChanged
        End If
        MyBase.OnHandleChanged(e)
    End Sub

    ''' <summary>
    ''' Chooses the Left or Right variant of hook t from the side of the bar that the point lies on,
    ''' then assigns it to the chosen end. At the start, a positive dot product with the turned
    ''' tangent means Left. At the end the tangent points back into the bar, so sign = -1 inverts
    ''' the test. Non-hook types are assigned unchanged.
    ''' </summary>
    Public Shared Sub SetHookDirection(rb As eRebar, t As TerminationTypeEnum, atStart As Boolean, point As Vector2d)
        Dim p0 As Vector2d, p1 As Vector2d
        Dim ps As ReadOnlyList(Of Vector2d) = rb.Points
        If atStart Then
            p0 = ps(0)
            p1 = ps(1)
        Else
            p0 = ps.Last
            p1 = ps(ps.Count - 2)
        End If
        Dim vec As Vector2d
        If rb.IsArcVertex(p1) Then
            Dim ad As ArcData = rb.GetArcData(p1)
            If atStart Then
                vec = Vector2d.GetRotated90(p0 - ad.Center, ad.SweepAngle < 0)
            Else
                vec = Vector2d.GetRotated90(p0 - ad.Center, ad.SweepAngle > 0)
            End If
        Else
            vec = p1 - p0
        End If
        Vector2d.Rotate90(vec, False)
        Dim vec2 As Vector2d
        vec2 = point - p0
        Dim sign As Double = 1
        If Not atStart Then sign = -1
        If Vector2d.Dot(vec2, vec) * sign > 0 Then
            Select Case t
                Case TerminationTypeEnum.Hook090Left, TerminationTypeEnum.Hook090Right
                    t = TerminationTypeEnum.Hook090Left
                Case TerminationTypeEnum.Hook135Left, TerminationTypeEnum.Hook135Right
                    t = TerminationTypeEnum.Hook135Left
                Case TerminationTypeEnum.Hook180Left, TerminationTypeEnum.Hook180Right
                    t = TerminationTypeEnum.Hook180Left
                Case Else
            End Select
        Else
            Select Case t
                Case TerminationTypeEnum.Hook090Left, TerminationTypeEnum.Hook090Right
                    t = TerminationTypeEnum.Hook090Right
                Case TerminationTypeEnum.Hook135Left, TerminationTypeEnum.Hook135Right
                    t = TerminationTypeEnum.Hook135Right
                Case TerminationTypeEnum.Hook180Left, TerminationTypeEnum.Hook180Right
                    t = TerminationTypeEnum.Hook180Right
                Case Else
            End Select
        End If
        ' Opens the rebar only if it was closed, so the termination setter does not throw. The
        ' entity is then closed again to restore its original state.
        Dim bo As Boolean = rb.IsOpen
        If Not bo Then rb.Open()
        If atStart Then
            rb.Termination0 = t
        Else
            rb.Termination1 = t
        End If
        If Not bo Then rb.Close()
    End Sub

    ''' <summary>
    ''' Places the head block at one end of the given spine points. Only Type1Head and Type2Head are
    ''' handled, and the caller must already have created the block reference for that end. The
    ''' block definition named by head type and size is created once and reused by every rebar of
    ''' that size.
    ''' </summary>
    Private Shared Sub SetTerminationBlock(rb As eRebar, ps As ReadOnlyList(Of Vector2d), atStart As Boolean)
        Dim t As TerminationTypeEnum
        Dim block As eBlockReference
        If atStart Then
            t = rb.lTermination0
            block = rb.lTerminationBlock0
        Else
            t = rb.lTermination1
            block = rb.lTerminationBlock1
        End If
        Select Case t
            Case TerminationTypeEnum.Type1Head, TerminationTypeEnum.Type2Head
                Dim s As String
                If t = TerminationTypeEnum.Type1Head Then
                    s = "H1-" & rb.lSize.ToString
                Else
                    s = "H2-" & rb.lSize.ToString
                End If
                ' The definition is a rectangle centred on the insertion point and extending h to
                ' one side. For example, H1-5 in inches is 1.42 × 0.4, with corners at (0.71, 0),
                ' (0.71, 0.4), (-0.71, 0.4) and (-0.71, 0). It is drawn on the ByBlock layer so it
                ' takes the reference's layer.
                If Not rb.CadPanel.BlockDictionary.ContainsKey(s) Then
                    Dim bd As New BlockDefinition(rb.CadPanel.BlockDictionary)
                    Dim eShape As New eShape(rb.CadPanel.LayoutDictionary.DefaultItem.EntityList)
                    eShape.Open()
                    eShape.Layer = rb.CadPanel.LayerDictionary.ByBlockLayer
                    Dim w As Double = GetHeadWidth(rb, t)
                    Dim h As Double = GetHeadThickness(rb, t)
                    Dim pts(3) As Vector2d
                    pts(0) = New Vector2d(w / 2, 0)
                    pts(1) = New Vector2d(w / 2, h)
                    pts(2) = New Vector2d(-w / 2, h)
                    pts(3) = New Vector2d(-w / 2, 0)
                    eShape.AddPointRange(pts)
                    eShape.Close()
                    bd.Open()
                    bd.Name = s
                    bd.AddEntities(New eEntity() {eShape})
                    bd.Close()
                    rb.CadPanel.BlockDictionary.Open()
                    rb.CadPanel.BlockDictionary.Add(bd)
                    rb.CadPanel.BlockDictionary.Close()
                End If
                ' The reference uses unit scale. It is turned to lie across the bar and moved to
                ' the end point of ps, which is the offset spine when an offset applies.
                block.Open()
                block.BlockDefinition = rb.CadPanel.BlockDictionary(s)
                block.Layer = rb.Layer
                block.Transform.Scale = 1
                block.Transform.Angle = GetTerminationBlockAngle(rb, atStart)
                If atStart Then
                    Vector2d.Assign(ps(0), block.Transform.TranslationVector)
                Else
                    Vector2d.Assign(ps.Last, block.Transform.TranslationVector)
                End If
                block.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Looks up the area and inch diameter for the size, then derives lDiameter in panel units and
    ''' diameterMS. Only sizes 3–11, 14 and 18 have entries, and any other size keeps the values
    ''' already stored. For example, size 5 gives 0.31 and 0.625, and with MetaScale 2 in inch units
    ''' diameterMS becomes 1.25.
    ''' </summary>
    Private Sub UpdateBarProperties()
        Select Case lSize
            Case 3
                lBarAreaImperial = 0.11
                lDiameterImperial = 0.375
            Case 4
                lBarAreaImperial = 0.2
                lDiameterImperial = 0.5
            Case 5
                lBarAreaImperial = 0.31
                lDiameterImperial = 0.625
            Case 6
                lBarAreaImperial = 0.44
                lDiameterImperial = 0.75
            Case 7
                lBarAreaImperial = 0.6
                lDiameterImperial = 0.875
            Case 8
                lBarAreaImperial = 0.79
                lDiameterImperial = 1
            Case 9
                lBarAreaImperial = 1
                lDiameterImperial = 1.128
            Case 10
                lBarAreaImperial = 1.27
                lDiameterImperial = 1.27
            Case 11
                lBarAreaImperial = 1.56
                lDiameterImperial = 1.41
            Case 14
                lBarAreaImperial = 2.25
                lDiameterImperial = 1.693
            Case 18
                lBarAreaImperial = 4.0
                lDiameterImperial = 2.257
        End Select
        lDiameter = Units.Convert(lDiameterImperial, inUnits, CadPanel.LengthUnits)
        diameterMS = lDiameter * lMetaScale
    End Sub

    ''' <summary>
    ''' Rebuilds the constrained outline in four steps: start termination points, filleted segments
    ''' of the offset spine, end termination points, and finally thickness and weight. Termination
    ''' blocks are created or cleared on the way. The order of additions to points defines the
    ''' outline's direction from the start end to the final end.
    ''' </summary>
    Protected Overrides Sub UpdateConstrainedPolylineInternal(ByRef ps As ReadOnlyList(Of Vector2d),
        ByRef points As List(Of Vector2d), ByRef arcGrips As List(Of Vector2d))
        Dim segments As New List(Of eEntity.CornerJoinerClass.Segment)(New eEntity.CornerJoinerClass.Segment() {})
        Dim ad As ArcData = Nothing
        Dim bendRadius, bendRadiusCL As Double
        Dim ePolyline As ePolyline = GetOffsetSpine(Me, ps)
        ' The inner bend radius is 2 diameters for stirrups below size 6 and 3 diameters
        ' otherwise. bendRadiusCL adds half a diameter to reach the bar centre line. For example,
        ' a non-stirrup size 5 bar in inches at scale 1 gives 1.875 + 0.3125 = 2.1875.
        If lIsStirrup Then
            If lSize < 6 Then
                bendRadius = 2
            Else
                bendRadius = 3
            End If
        Else
            bendRadius = 3
        End If
        bendRadius *= diameterMS
        bendRadiusCL = bendRadius + diameterMS / 2
        Select Case lTermination0
            Case TerminationTypeEnum.None, TerminationTypeEnum.Round
                lTerminationBlock0 = Nothing
                points.Add(ps(0).Clone, False)
            Case TerminationTypeEnum.Type1Head, TerminationTypeEnum.Type2Head
                points.Add(ps(0).Clone, False)
                If lTerminationBlock0 Is Nothing Then lTerminationBlock0 = New eBlockReference(EntityList)
                SetTerminationBlock(Me, ps, True)
            Case Else
                lTerminationBlock0 = Nothing
                AddHookExtensionSegments(Me, ps, True, bendRadiusCL, points, arcGrips)
        End Select
        ' An arc vertex at i + 1 marks a three-point arc from ps(i) through ps(i + 1) to ps(i +
        ' 2), so i is advanced past the middle point. Arcs flagged as straight become line
        ' segments. Zero-length segments are dropped so the fillet step never sees degenerate
        ' corners.
        For i As Integer = 0 To ps.Count - 2
            If ePolyline.IsArcVertex(ps(i + 1)) Then
                ad = ePolyline.GetArcData(ps(i + 1))
                If ad.IsLine Then
                    If ps(i) <> ps(i + 1) Then
                        segments.Add(eEntity.CornerJoinerClass.Segment.NewLineSegment(ps(i), ps(i + 1)), False)
                    End If
                Else
                    segments.Add(eEntity.CornerJoinerClass.Segment.NewArcSegment(ps(i), ps(i + 1), ps(i + 2)), False)
                End If
                i += 1
            Else
                If ps(i) <> ps(i + 1) Then
                    segments.Add(eEntity.CornerJoinerClass.Segment.NewLineSegment(ps(i), ps(i + 1)), False)
                End If
            End If
        Next
        ' With no usable segment the outline is cleared and the weight set to zero. Points already
        ' added for the start termination remain in points.
        If segments.Count = 0 Then
            lConstrainedPolyline.Open()
            lConstrainedPolyline.ClearPoints()
            lConstrainedPolyline.Close()
            lWeight = 0
            Exit Sub
        End If
        ' Joins consecutive segments with fillets of radius bendRadiusCL, writing the resulting
        ' vertices and arc grips after the start termination points.
        eEntity.CornerJoiner.GetFilletedSegments(segments, bendRadiusCL, points, arcGrips)
        Select Case lTermination1
            Case TerminationTypeEnum.None, TerminationTypeEnum.Round
                lTerminationBlock1 = Nothing
                points.Add(ps.Last.Clone, False)
            Case TerminationTypeEnum.Type1Head, TerminationTypeEnum.Type2Head
                points.Add(ps.Last.Clone, False)
                If lTerminationBlock1 Is Nothing Then lTerminationBlock1 = New eBlockReference(EntityList)
                SetTerminationBlock(Me, ps, False)
            Case Else
                lTerminationBlock1 = Nothing
                AddHookExtensionSegments(Me, ps, False, bendRadiusCL, points, arcGrips)
        End Select
        lConstrainedPolyline.Thickness = diameterMS
        If Not lConstrainedPolyline.AutoCalcProperties Then
            lConstrainedPolyline.AutoCalcProperties = True
        End If
        ' Converts the outline length to inches, multiplies by the bar area, divides by 1728 and
        ' multiplies by 490. For example, 120 in of size 5 bar gives 120 × 0.31 / 1728 × 490 ≈
        ' 10.55 lbs. The length measured includes the hook tails.
        lWeight = Units.Convert(lConstrainedPolyline.Length, CadPanel.LengthUnits, inUnits) * lBarAreaImperial / 1728 * 490
    End Sub
#End Region
#End Region
End Class
