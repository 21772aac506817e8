' Implements the behaviour of closed shape entities. A shape's outline is a list of vertices whose
' last entry is the same object as its first. Any vertex found in the entity's arc dictionary is
' the grip, or middle point, of a three-point arc through its two neighbours. Nearly every method
' walks the outline the same way: it starts at entry 1 when entry 0 is a grip, treats entries j to
' j+1 as a line, or entries j to j+2 as an arc when j+1 is a grip, and then skips past that grip.
' Drawing, selection, snapping, boundaries and offsetting read this walk, while Cut and Trim split
' the shape through Break into polylines. Point edits need the entity to be open, and closing it
' rebuilds the fence points and the hatch boundary.
Option Explicit On
Option Strict On
Option Infer Off
Imports System.Drawing.Drawing2D
Imports System.IO
Imports MainClassLibrary
Partial Public Class eShape : Inherits eShapeEntity
    Public Class cShape
        Inherits eEntity.cEntity
        Implements IcAssignPartialHomogeneous, IcArcData, IcReversePoints, IcFillet, IcRedundant, IcExtend, IcTrim, IcOffset, IcCut,
        IcExplode, IcBreak, IcBoundary, IcCleanShape, IcShape
        ''' <summary>
        ''' Largest arc step, π/20 or 9 degrees; UpdateFencePoints samples arcs with this same
        ''' angle.
        ''' </summary>
        Public Const maxArcAngle As Double = Math.PI / 20
        ''' <summary>
        ''' Property names handed to the IO layer through IOPropertyNames; both constructors fill in
        ''' the same list.
        ''' </summary>
        Protected lIOPropertyNames As String()
        ''' <summary>
        ''' Lets a derived entity class register under its own name while keeping the shape's IO
        ''' property list.
        ''' </summary>
        Protected Sub New(cp As CadPanel, name As String)
            MyBase.New(cp, name)
            lIOPropertyNames = New String() {"Thickness", "HatchAngle", "HatchPattern", "HatchOnlyBoundary", "HatchScale", "IsHollowShape",
                         "AutoCalcProperties", "DisplayCentroid", "DisplayCentroidPlastic", "DisplayProperties"}
        End Sub
        Public Sub New(cp As CadPanel)
            MyBase.New(cp, "Shape")
            lIOPropertyNames = New String() {"Thickness", "HatchAngle", "HatchPattern", "HatchOnlyBoundary", "HatchScale", "IsHollowShape",
                         "AutoCalcProperties", "DisplayCentroid", "DisplayCentroidPlastic", "DisplayProperties"}
        End Sub
        ''' <summary>
        ''' Fillets are made between two segments of the same shape; CanFilletWithOthers returns
        ''' False, so a shape is not filleted against another entity.
        ''' </summary>
        Public ReadOnly Property CanFilletWithItself As Boolean Implements IcFillet.CanFilletWithItself
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property CanFilletWithOthers As Boolean Implements IcFillet.CanFilletWithOthers
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Fill
            End Get
        End Property
        ''' <summary>
        ''' A new editor object is built on every read of this property, so a caller should keep the
        ''' instance it gets rather than reading it again.
        ''' </summary>
        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                Return New EntityEditorShape(Me.CadPanel)
            End Get
        End Property
        Public Overrides ReadOnly Property eType As Type
            Get
                Return GetType(eShape)
            End Get
        End Property
        ''' <summary>
        ''' Appends the outline to a caller's path in page coordinates without closing the figure.
        ''' When entry 0 is a grip the walk starts at 1, because the arc from the last-but-one entry
        ''' through the closing entry, which is the same object as entry 0, already reaches entry 1.
        ''' Example: for [A, B, C, D, A] with C a grip, the walk adds line A–B, arc B–C–D and line
        ''' D–A.
        ''' </summary>
        Public Overridable Sub AddToPath(e As IeShape, t As ITransformPCS, path As GraphicsPath) Implements IcShape.AddToPath
            Dim sh As eShape = DirectCast(e, eShape)
            Dim plst As ReadOnlyList(Of Vector2d) = sh.Points
            Dim ad As ArcData = Nothing
            Dim j As Int32
            Dim start As Int32 = 0
            If sh.arcDataDict.ContainsKey(plst(0)) Then start = 1
            For j = start To plst.Count - 2 'Last point must equal first point.
                If sh.arcDataDict.ContainsKey(plst(j + 1)) Then
                    ad = sh.arcDataDict(plst(j + 1))
                    ArcData.AddToPath(ad, path, t)
                    ' Together with the loop step this moves j onto the arc's end point, which is
                    ' the start of the next segment.
                    j += 1
                Else
                    path.AddLine(t.ToPCS(plst(j)), t.ToPCS(plst(j + 1)))
                End If
            Next
        End Sub
        ''' <summary>
        ''' Draws the hatch first and the outline on top of it. The outline path is built with the
        ''' same walk as AddToPath. When HatchOnlyBoundary has produced an inner offset shape, the
        ''' hatch is clipped so that the area inside that offset is excluded, which leaves a hatched
        ''' band along the edge.
        ''' </summary>
        Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)
            Dim sh As eShape = DirectCast(e, eShape)
            Dim path As New GraphicsPath
            Dim ad As ArcData = Nothing
            Dim start As Int32 = 0
            Dim plst As ReadOnlyList(Of Vector2d) = sh.Points
            If sh.arcDataDict.ContainsKey(plst(0)) Then start = 1
            Dim j As Int32
            For j = start To plst.Count - 2 'Last point must equal first point.
                If sh.arcDataDict.ContainsKey(plst(j + 1)) Then
                    ad = sh.arcDataDict(plst(j + 1))
                    ArcData.AddToPath(ad, path, args.TransformPCS)
                    j += 1
                Else
                    path.AddLine(args.TransformPCS.ToPCS(plst(j)), args.TransformPCS.ToPCS(plst(j + 1)))
                End If
            Next
            ' Closing the figure adds the final edge back to the start, so the fill treats the
            ' path as one closed region.
            path.CloseFigure()
            If HatchBrush.DrawInContext(sh.lHatchPattern, args) Then
                ' While the shape is open its points can still be changing, so the bounding box is
                ' recomputed before the hatch fill.
                If e.IsOpen Then Call CalculateBoundingBox(e)
                Dim pathBoundary As GraphicsPath = Nothing, state As GraphicsState = Nothing
                If sh.hatchBoundary IsNot Nothing Then
                    ' The graphics state is saved so the exclusion clip set below can be undone
                    ' once the hatch has been filled.
                    state = args.Graphics.Save
                    pathBoundary = New GraphicsPath
                    With sh.hatchBoundary
                        plst = .Points
                        If .arcDataDict.ContainsKey(plst(0)) Then start = 1
                        For j = start To plst.Count - 2
                            If .arcDataDict.ContainsKey(plst(j + 1)) Then
                                ad = .arcDataDict(plst(j + 1))
                                ArcData.AddToPath(ad, pathBoundary, args.TransformPCS)
                                j += 1
                            Else
                                pathBoundary.AddLine(args.TransformPCS.ToPCS(plst(j)), args.TransformPCS.ToPCS(plst(j + 1)))
                            End If
                        Next
                    End With
                    pathBoundary.CloseFigure()
                End If
                ' Exclude removes the inner boundary's area from the clip region, so only the band
                ' between the outline and the inner boundary gets hatched.
                If pathBoundary IsNot Nothing Then args.Graphics.SetClip(pathBoundary, CombineMode.Exclude)
                HatchBrush.FillPath(DirectCast(e, IeHatch), args, path)
                If pathBoundary IsNot Nothing Then args.Graphics.Restore(state)
            End If
            If (args.GraphicsContext And GraphicsContextEnum.Vector) <> 0 Then
                ' The outline pen is widened to the shape's thickness converted to page units, but
                ' it is never made thinner than the pen's current width.
                Layer.SetPenWidth(args.LinePen, Math.Max(args.LinePen.Width, args.TransformPCS.ToPCS(sh.Thickness)))
                args.Graphics.DrawPath(args.LinePen, path)
                ' Handle text and custom tag text are laid along the first fence edge, so at least
                ' two fence points are needed before either is drawn.
                If sh.lFencePoints IsNot Nothing AndAlso sh.lFencePoints.Count > 1 Then
                    If e.DisplayHandle Then _
                        TextStyle.DrawText(sh, "h" & sh.Handle.ToString, CadPanel.TextStyleDictionary.GeometricalProperties, sh.lFencePoints(0), sh.lFencePoints(1), args, TextRenderer.RenderModeEnum.IgnoreSpecialChars)
                    If e.CustomTag <> "" Then _
                        TextStyle.DrawText(e, e.CustomTag, CadPanel.TextStyleDictionary.GeometricalProperties, sh.lFencePoints(0), sh.lFencePoints(1), args, TextRenderer.RenderModeEnum.Default)
                End If
                ' Items shared with linear entities are drawn last, on top of the outline.
                eLinearEntity.DrawDisplayedItems(DirectCast(e, IeLinear), args)
            End If
        End Sub
        ''' <summary>
        ''' Replaces the outline with one eArc per arc segment and one eLine per straight segment,
        ''' each carrying the shape's common properties through AssignPartial. The shape itself is
        ''' not changed. Each new entity is opened, given its points and closed before it is added
        ''' to retEntities. The result is True for any shape that reaches the end of the walk.
        ''' </summary>
        Public Overridable Function Explode(entity As eEntity, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcExplode.Explode
            Dim sh As eShape = DirectCast(entity, eShape), lp As ReadOnlyList(Of Vector2d) = sh.Points, ad As ArcData
            Dim path As New GraphicsPath
            Dim j As Int32 = 0, start As Int32 = 0
            If sh.arcDataDict.ContainsKey(lp(0)) Then start = 1
            For j = start To lp.Count - 2 'Last point must equal first point.
                If sh.arcDataDict.ContainsKey(lp(j + 1)) Then
                    ad = sh.arcDataDict(lp(j + 1))
                    Dim a As New eArc(CadPanel.CurrentEntityList)
                    a.Open() : eEntity.AssignPartial(entity, a)
                    ' The arc's ends and grip are copied from the stored ArcData, which was built
                    ' from the grip and its two neighbouring vertices.
                    Vector2d.Assign(ad.Point0, a.Point0)
                    Vector2d.Assign(ad.Grip, a.Grip)
                    Vector2d.Assign(ad.Point1, a.Point1)
                    a.Close()
                    retEntities.Add(a, False)
                    j += 1
                Else
                    Dim l As New eLine(CadPanel.CurrentEntityList)
                    l.Open() : eEntity.AssignPartial(entity, l)
                    Vector2d.Assign(lp(j), l.Point0)
                    Vector2d.Assign(lp(j + 1), l.Point1)
                    l.Close()
                    retEntities.Add(l, False)
                End If
            Next
            Return True
        End Function
        ''' <summary>
        ''' Returns every edge as a BoundarySegment whose ends count as part of it, using the common
        ''' walk. Arcs are described by the centre, radius, start angle and sweep held in their
        ''' ArcData.
        ''' </summary>
        Public Function GetAllBoundaries(e As eEntity, sc As SelectionContext) As List(Of BoundarySegment) Implements IcBoundary.GetAllBoundaries
            Dim sh As eShape = DirectCast(e, eShape), bl As New List(Of BoundarySegment)(New BoundarySegment() {})
            Dim lp As ReadOnlyList(Of Vector2d) = sh.Points, ad As ArcData = Nothing, j As Int32, start As Int32
            If sh.arcDataDict.ContainsKey(lp(0)) Then start = 1 Else start = 0
            For j = start To lp.Count - 2
                If sh.arcDataDict.ContainsKey(lp(j + 1)) Then
                    ad = sh.arcDataDict(lp(j + 1))
                    bl.Add(BoundarySegment.NewArcSegment(e, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds), False)
                    j += 1
                Else
                    bl.Add(BoundarySegment.NewLineSegment(e, lp(j), lp(j + 1), OnSegmentOptionEnum.IncludingEnds), False)
                End If
            Next
            Return bl
        End Function
        ''' <summary>
        ''' Finds the outline point closest to point by testing each segment in turn. On return,
        ''' returnSegmentIndex is the segment's first vertex, returnSegmentArcData is the arc for an
        ''' arc segment or Nothing for a line, and returnTangent is the unit direction of travel
        ''' there. A segment within 1e-6 ends the search at once with isOnPoint set True; isOnPoint
        ''' is never set False here, so the caller provides its starting value.
        ''' </summary>
        Public Function GetClosestPointOnCurve(sh As eShape, point As Vector2d, ByRef returnSegmentIndex As Int32, ByRef returnSegmentArcData As ArcData, ByRef returnTangent As Vector2d, ByRef isOnPoint As Boolean) As Vector2d
            Dim lp As ReadOnlyList(Of Vector2d) = sh.Points, ad As ArcData
            Dim d, minD As Double, first As Boolean, start As Int32
            Dim nearestPt As Vector2d, tangent As Vector2d
            Dim cp As Vector2d = Nothing
            first = True
            start = 0
            If sh.arcDataDict.ContainsKey(lp(0)) Then start = 1
            Dim j As Int32
            For j = start To lp.Count - 2 'Last point must equal first point.
                If sh.arcDataDict.ContainsKey(lp(j + 1)) Then
                    ad = sh.arcDataDict(lp(j + 1))
                    nearestPt = Vector2d.Nearest(point, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds)
                    ' An ArcData flagged IsLine has collinear points, so its tangent is taken
                    ' along the chord.
                    If ad.IsLine Then
                        tangent = Vector2d.UnitVector(ad.Point1 - ad.Point0)
                    Else
                        ' On a circle the tangent is perpendicular to the radius; the sign of the
                        ' sweep picks the rotation direction so that the tangent follows the arc's
                        ' travel.
                        tangent = Vector2d.UnitVector(nearestPt - ad.Center)
                        Vector2d.Rotate90(tangent, ad.SweepAngle < 0)
                    End If
                    j += 1
                Else
                    ad = Nothing
                    nearestPt = Vector2d.Nearest(point, lp(j), lp(j + 1), OnSegmentOptionEnum.IncludingEnds)
                    tangent = Vector2d.UnitVector(lp(j + 1) - lp(j))
                End If
                d = Vector2d.Distance(nearestPt, point)
                If first OrElse d < minD Then
                    minD = d
                    returnSegmentIndex = j
                    returnSegmentArcData = ad
                    returnTangent = tangent
                    ' For an arc, j was already advanced to the grip, so one is taken off to
                    ' report the arc's start vertex. Example: an arc over entries 4, 5 and 6
                    ' leaves j at 5 and reports 4.
                    If ad IsNot Nothing Then returnSegmentIndex -= 1
                    cp = nearestPt
                    ' A distance under 1e-6 counts as lying on the outline, so searching the
                    ' remaining segments cannot improve the result.
                    If minD < 0.000001 Then
                        isOnPoint = True
                        Return cp
                    End If
                    first = False
                End If
            Next
            Return cp
        End Function
        ''' <summary>
        ''' Offers every edge to the Extend command in the OneWayBySelector mode; arcs are passed by
        ''' their start, grip and end points, lines by their two vertices.
        ''' </summary>
        Public Sub GetExtendableSegments(e As eEntity, segments As List(Of eEntity.ExtentableSegment)) Implements IcExtend.GetExtendableSegments
            Dim sh As eShape = DirectCast(e, eShape)
            Dim lp As ReadOnlyList(Of Vector2d) = sh.Points, ad As ArcData
            Dim j As Int32, start As Int32 = 0
            If sh.arcDataDict.ContainsKey(lp(0)) Then start = 1
            For j = start To lp.Count - 2 'Last point must equal first point.
                If sh.arcDataDict.ContainsKey(lp(j + 1)) Then
                    ad = sh.arcDataDict(lp(j + 1))
                    segments.Add(eEntity.ExtentableSegment.NewArcSegment(sh, ad.Point0, ad.Grip, ad.Point1, eEntity.ExtentableSegment.ExtendAllowedEnum.OneWayBySelector), False)
                    j += 1
                Else
                    segments.Add(eEntity.ExtentableSegment.NewLineSegment(sh, lp(j), lp(j + 1), eEntity.ExtentableSegment.ExtendAllowedEnum.OneWayBySelector), False)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Copies all data from source to dest. When both lists have the same number of entries,
        ''' the destination keeps its own point objects and only their coordinates change, so the
        ''' objects its handlers and grips refer to stay in place; otherwise a list of clones
        ''' replaces the old one. Arc data is then rebuilt on the destination's own point objects,
        ''' because the dictionary is keyed by grip object.
        ''' </summary>
        Protected Friend Overrides Sub Assign(source As eEntity, dest As eEntity)
            AssignPartialHomogeneous(source, dest)
            Dim src As eShape = DirectCast(source, eShape), dst As eShape = DirectCast(dest, eShape)
            Dim lPts As ReadOnlyList(Of Vector2d) = src.Points, mPts As List(Of Vector2d), mp As Vector2d
            Dim i As Int32
            If lPts.Count = dst.lPoints.Count Then
                ' The closing entry is skipped since it is the same object as entry 0 and takes
                ' its value through it.
                For i = 0 To lPts.Count - 2
                    ' Validation is suppressed while each value is copied, so the point's
                    ' validation handlers are not triggered by a partly copied outline.
                    mp = dst.lPoints(i) : mp.CausesValidation = False
                    Vector2d.Assign(lPts(i), mp) : mp.CausesValidation = True
                Next
            Else
                mPts = New List(Of Vector2d)(New Vector2d() {})
                For i = 0 To lPts.Count - 2
                    mp = lPts(i).Clone : mPts.Add(mp, False)
                Next
                ' Validation handlers move from the old point objects to the new ones before the
                ' list is swapped.
                dst.EntityClass.RemoveValidationHandlers(dst, dst.lPoints)
                dst.EntityClass.AddValidationHandlers(dst, mPts)
                ' Appending the first clone again restores the closing entry as the same object as
                ' entry 0, and OnPointListChanged rebuilds the grips for the new list.
                mPts.Add(mPts(0), False) : dst.lPoints.Clear() : dst.lPoints.AddRange(mPts) : dst.OnPointListChanged()
            End If
            Dim ad As ArcData, adc As Int32, indexPrevious As Int32, indexNext As Int32, p0 As Vector2d
            dst.arcDataDict.Clear()
            For Each ad In src.arcDataDict.Values
                ' The grip's index in the source picks the matching destination point; its
                ' neighbours wrap around the closing entry. Example: with 5 entries, a grip at 0
                ' gets neighbours 3 and 1, and a grip at 3 gets 2 and 4.
                adc = src.Points.IndexOf(ad.Grip)
                indexPrevious = adc - 1 : indexNext = adc + 1
                If indexPrevious = -1 Then indexPrevious = dst.lPoints.Count - 2
                If indexNext = dst.lPoints.Count Then indexNext = 1
                ad = New ArcData : p0 = dst.lPoints(adc)
                ad.SetPoints(dst.lPoints(indexPrevious), p0, dst.lPoints(indexNext))
                dst.arcDataDict.Add(p0, ad)
            Next
            ' Fence points and the hatch boundary are rebuilt only for a closed destination; an
            ' open one gets them when OnClosed runs.
            If Not dest.IsOpen Then UpdateFencePoints(CType(dest, eShape)) : UpdateHatchBoundary(CType(dest, eShape))
        End Sub
        ''' <summary>
        ''' Copies the common shape-entity properties and HatchOnlyBoundary. The property setter is
        ''' used rather than the field, so the hatch boundary is refreshed along with it.
        ''' </summary>
        Public Overridable Sub AssignPartialHomogeneous(source As eEntity, dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
            eShapeEntity.Assign(DirectCast(source, eShapeEntity), DirectCast(dest, eShapeEntity))
            Dim src As eShape = DirectCast(source, eShape), dst As eShape = DirectCast(dest, eShape)
            dst.HatchOnlyBoundary = src.lHatchOnlyBoundary
        End Sub
        ''' <summary>
        ''' Opens the closed shape at the outline point nearest to point and returns one polyline
        ''' that starts and ends at that cut point; the shape itself is left unchanged. Nothing is
        ''' produced when the nearest point is farther away than pickRadius. Vertices are copied in
        ''' order with fresh ArcData for every arc except the one being cut. The list is then
        ''' rotated so the cut segment's end comes first, and the cut point is added at both ends.
        ''' </summary>
        Public Function Break(e As eEntity, point As Vector2d, pickRadius As Double, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcBreak.Break
            Dim sh As eShape = DirectCast(e, eShape)
            Dim nearestArcData As ArcData = Nothing
            Dim i As Int32
            Dim pointIsOnLine As Boolean
            ' i receives the first vertex of the segment containing the cut, and nearestArcData
            ' receives the arc when the cut lies on one.
            Dim cp As Vector2d = Me.GetClosestPointOnCurve(sh, point, i, nearestArcData, Nothing, pointIsOnLine)
            If Vector2d.Distance(point, cp) > pickRadius Then Return False
            Dim pnts As ReadOnlyList(Of Vector2d) = sh.Points, newPnts As New List(Of Vector2d)(New Vector2d() {}), pl As ePolyline
            pl = New ePolyline(CType(CadPanel.CurrentEntityList, EntityList)) : pl.Open() : eEntity.AssignPartial(e, pl)
            Dim start As Int32
            If sh.arcDataDict.ContainsKey(pnts(0)) Then start = 1 Else start = 0
            Dim ad As ArcData, angle As Double, j As Int32
            For j = start To pnts.Count - 2 'Last point must = first point.
                ' Each segment's start is copied as a clone, so the new polyline does not share
                ' point objects with the shape.
                newPnts.Add(pnts(j).Clone, False)
                If sh.arcDataDict.ContainsKey(pnts(j + 1)) Then
                    ' The arc being cut loses its grip here and is rebuilt as up to two arcs once
                    ' the cut point has been placed.
                    If j = i Then
                        j += 1 'Skip gripIndex point and arc just after it.
                    Else
                        ad = New ArcData : newPnts.Add(pnts(j + 1).Clone, False)
                        ' When the arc ends on the closing entry, its end is the first copied
                        ' point, newPnts(0). The True flag counts indices from the end of newPnts.
                        If j + 2 >= pnts.Count - 1 Then 'We are at the last segment.
                            ad.SetPoints(newPnts(1, True), newPnts(0, True), newPnts(0))
                        Else
                            newPnts.Add(pnts(j + 2).Clone, False)
                            ad.SetPoints(newPnts(2, True), newPnts(1, True), newPnts(0, True))
                        End If
                        pl.AddArcData(ad.Grip, ad)
                        ' Together with the loop step, j moves past the grip and end already
                        ' copied.
                        j += 2
                    End If
                End If
            Next
            ' Moves the entries from pnts(start) to pnts(i) to the end so the cut point can be
            ' placed at both ends.
            For j = start To i
                newPnts.Add(newPnts(0), False) : newPnts.RemoveAt(0)
            Next
            ' cutAtEnd is True when the rotated list already begins at the cut point, and
            ' cutAtStart when it already ends there, so the cut point is not added twice.
            Dim cutAtEnd As Boolean = newPnts(0) = cp, cutAtStart As Boolean = newPnts.Last = cp
            If Not cutAtEnd Then newPnts.Insert(0, cp.Clone, False)
            If Not cutAtStart Then newPnts.Add(cp.Clone, False)
            ' A cut inside an arc splits it into two arcs, each with a new grip halfway along
            ' its own sweep. For a quarter arc cut 30° from its start, the first piece gets
            ' its grip at 15° and the second at 60°. A cut at an end of the arc keeps it
            ' whole, rebuilt on the one side it lies on.
            If nearestArcData IsNot Nothing Then 'Nearest is a point of an arc.
                Dim p1t, p2t, mp As Vector2d
                ' The first piece runs from the arc's start, now second to last, to the cut point
                ' at the end; its grip is inserted just before that last entry.
                If Not cutAtStart Then
                    p1t = newPnts(1, True) : p2t = newPnts(0, True)
                    ad = New ArcData
                    angle = Vector2d.Angle(p1t - nearestArcData.Center, p2t - nearestArcData.Center, nearestArcData.SweepAngle > 0)
                    mp = Vector2d.GetRotated(p1t, nearestArcData.Center, angle / 2)
                    ad.SetPoints(p1t, mp, p2t) : pl.AddArcData(mp, ad) : newPnts.Insert(newPnts.Count - 1, mp, False)
                End If
                ' The second piece runs from the cut point at the front to the arc's end at entry
                ' 1; its grip goes between the two.
                If Not cutAtEnd Then
                    p1t = newPnts(0) : p2t = newPnts(1)
                    ad = New ArcData
                    angle = Vector2d.Angle(p1t - nearestArcData.Center, p2t - nearestArcData.Center, nearestArcData.SweepAngle > 0)
                    mp = Vector2d.GetRotated(p1t, nearestArcData.Center, angle / 2)
                    ad.SetPoints(p1t, mp, p2t) : pl.AddArcData(mp, ad) : newPnts.Insert(1, mp, False)
                End If
            End If
            ' The finished polyline is closed and handed back; what happens to the original shape
            ' is left to the caller.
            pl.AddPointRange(newPnts)
            pl.Close() : retEntities.Add(pl, False)
            Return True
        End Function
        ''' <summary>
        ''' Arcs can bulge beyond their three points, so each arc adds its quadrant points that fall
        ''' within its sweep, plus its two ends, to the extents. Example: a unit arc from 10° to
        ''' 350° through 180° would otherwise miss its top at (0, 1) and its bottom at (0, -1).
        ''' </summary>
        Protected Friend Overrides Sub CalculateBoundingBox(e As IeEntity)
            Dim eShape As eShape = DirectCast(e, eShape), arcExtents As New List(Of Vector2d)(New Vector2d() {})
            Dim ad As ArcData
            For Each ad In eShape.arcDataDict.Values
                arcExtents.AddRange(Vector2d.GetQuadrants(ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle))
                arcExtents.Add(ad.Point0, False) : arcExtents.Add(ad.Point1, False)
            Next
            Dim bx As BoundingBox = eShape.BoundingBox
            BoundingBox.CalculateExtents(bx, eShape.Points, arcExtents)
        End Sub
#Region "IcCleanShape"
        ''' <summary>
        ''' Removes the points that Vector2d.CleanShape lists for deletion with tolerance fuzz, but
        ''' never goes below three unique vertices, which is four entries counting the closing one.
        ''' Returns False when nothing is listed or when the listed deletions would leave too few
        ''' vertices. Example: a shape with 7 entries accepts at most 3 deletions.
        ''' </summary>
        Public Function CleanShape(entToClean As eEntity, fuzz As Double) As Boolean Implements IcCleanShape.CleanShape
            Dim sh As eShape = DirectCast(entToClean, eShape)
            Dim deleteList As List(Of Vector2d) = Nothing
            If sh.lPoints.Count = 4 Then Return False
            If Vector2d.CleanShape(sh.lPoints, deleteList, fuzz) Then
                If deleteList.Count > sh.lPoints.Count - 4 Then Return False
                Dim wasOpen As Boolean = sh.IsOpen
                ' RemovePoint requires an open shape, so a closed one is opened around the
                ' removals and closed again, which rebuilds its fence points.
                If Not wasOpen Then sh.Open()
                For Each p As Vector2d In deleteList
                    sh.RemovePoint(p)
                    ' Stops as soon as only a triangle is left.
                    If sh.lPoints.Count = 4 Then Exit For
                Next
                If Not wasOpen Then sh.Close()
                Return True
            End If
            Return False
        End Function
#End Region 'IcCleanShape
        ''' <summary>
        ''' Splits the shape at every crossing with the boundaries. Intersection points are gathered
        ''' segment by segment and sorted along each segment, so the cut order follows the outline.
        ''' They are then applied through Break: the first cut turns the shape into a polyline, and
        ''' later cuts go to whichever resulting entity accepts the point. Returns False when no
        ''' boundary crosses the outline.
        ''' </summary>
        Public Function Cut(e As eEntity, boundaries As List(Of BoundarySegment), ByRef retEntities As List(Of eEntity)) As Boolean Implements IcCut.Cut
            Dim shape As eShape = DirectCast(e, eShape), ad As ArcData
            Dim lp As ReadOnlyList(Of Vector2d) = shape.Points, p1 As Vector2d = Nothing, pa() As Vector2d = Nothing
            Dim gripList As New List(Of Vector2d)(New Vector2d() {})
            Dim pointList As New List(Of Vector2d)(New Vector2d() {})
            Dim arcPositionComparer As New Vector2d.ArcPositionComparer
            Dim linearComparer As New Vector2d.LinearComparer
            Dim start, i, j As Int32
            If shape.arcDataDict.ContainsKey(lp(0)) Then start = 1
            For i = start To lp.Count - 2 'Last point must equal first point.
                If shape.arcDataDict.ContainsKey(lp(i + 1)) Then
                    ad = shape.arcDataDict(lp(i + 1))
                    For Each bd As BoundarySegment In boundaries
                        Select Case bd.SegmentType
                            Case BoundarySegment.TypeEnum.Arc
                                If Vector2d.Intersection(ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds, bd.Point0, bd.Radius, bd.StartAngle, bd.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pa, 0.000001, 0.000001) = IntersectionResult.Point Then
                                    pointList.AddRange(pa)
                                End If
                            Case BoundarySegment.TypeEnum.Circle
                                If Vector2d.Intersection(bd.Point0, bd.Radius, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pa, 0.000001, 0.000001) = IntersectionResult.Point Then
                                    pointList.AddRange(pa)
                                End If
                            Case BoundarySegment.TypeEnum.Line
                                If Vector2d.Intersection(bd.Point0, bd.Point1, OnSegmentOptionEnum.IncludingEnds, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pa, 0.000001, 0.000001) = IntersectionResult.Point Then
                                    pointList.AddRange(pa)
                                End If
                        End Select
                    Next
                    ' Points found on an arc are ordered by their position along its sweep.
                    If pointList.Count > 0 Then
                        arcPositionComparer.SetProperties(ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle)
                        pointList.SortStacked(arcPositionComparer)
                    End If : i += 1
                Else
                    For Each bd As BoundarySegment In boundaries
                        Select Case bd.SegmentType
                            Case BoundarySegment.TypeEnum.Arc
                                If Vector2d.Intersection(lp(i), lp(i + 1), OnSegmentOptionEnum.IncludingEnds, bd.Point0, bd.Radius, bd.StartAngle, bd.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pa, 0.000001, 0.000001) = IntersectionResult.Point Then
                                    pointList.AddRange(pa)
                                End If
                            Case BoundarySegment.TypeEnum.Circle
                                If Vector2d.Intersection(lp(i), lp(i + 1), bd.Point0, bd.Radius, OnSegmentOptionEnum.IncludingEnds, pa, 0.000001) = IntersectionResult.Point Then
                                    pointList.AddRange(pa)
                                End If
                            Case BoundarySegment.TypeEnum.Line
                                If Vector2d.Intersection(lp(i), lp(i + 1), OnSegmentOptionEnum.IncludingEnds, bd.Point0, bd.Point1, OnSegmentOptionEnum.IncludingEnds, p1, 0.000001) = IntersectionResult.Point Then
                                    pointList.Add(p1, False)
                                End If
                        End Select
                    Next
                    ' Points found on a line are ordered by their distance from the line's start.
                    If pointList.Count > 0 Then
                        linearComparer.Reset(lp(i), lp(i + 1))
                        pointList.SortStacked(linearComparer)
                    End If
                End If
                ' Each segment's sorted points are appended in outline order, and the buffer is
                ' cleared for the next segment.
                gripList.AddRange(pointList) : pointList.Clear()
            Next i
            If gripList.Count = 0 Then Return False
            ' The shape is the first candidate; Break leaves it unchanged, and the loop removes it
            ' from the list once it has been broken.
            retEntities.Add(shape, False)
            For i = 0 To gripList.Count - 1 : Dim p As Vector2d = gripList(i)
                j = 0
                Do While j < retEntities.Count
                    Dim e1 As eEntity = retEntities(j)
                    Dim bk As IcBreak = DirectCast(e1.EntityClass, IcBreak)
                    ' A 1e-6 radius makes Break accept p only when it lies on that entity. On
                    ' success the pieces have been appended to retEntities, the broken entity is
                    ' removed, and the next point is tried starting from the same position j.
                    If bk.Break(e1, p, 0.000001, retEntities) Then
                        retEntities.RemoveAt(j) : i += 1
                        If i >= gripList.Count Then Exit Do Else p = gripList(i)
                    Else
                        j += 1
                    End If
                Loop
            Next
            Return True
        End Function
        ''' <summary>
        ''' Finds the segment under atPoint within fuzz and describes it for the fillet tool, with
        ''' its start index j and the exact point cp on it. Segments are tested in outline order,
        ''' and the first match is returned.
        ''' </summary>
        Public Function GetFilletSegment(e As eEntity, atPoint As Vector2d, fuzz As Double, ByRef segment As eEntity.CornerJoinerClass.Segment) As Boolean Implements IcFillet.GetFilletSegment
            Dim sh As eShape = DirectCast(e, eShape)
            Dim lp As ReadOnlyList(Of Vector2d) = sh.Points, ad As ArcData = Nothing
            Dim cp As Vector2d = Nothing, start As Int32 = 0
            If sh.arcDataDict.ContainsKey(lp(0)) Then start = 1
            For j As Int32 = start To lp.Count - 2 'Last point must equal first point.
                If sh.arcDataDict.ContainsKey(lp(j + 1)) Then
                    ad = sh.arcDataDict(lp(j + 1))
                    If ad.IsLine AndAlso Vector2d.OnSegment(atPoint, ad.Point0, ad.Point1, cp, fuzz) Then
                        segment = eEntity.CornerJoinerClass.Segment.NewLineSegment(e, lp(j), lp(j + 1), j, cp)
                        Return True
                    End If
                    If Vector2d.OnArc(atPoint, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, False, cp, fuzz, 0.000001) Then
                        ' An arc whose grip is the first entry ends at the second.
                        segment = eEntity.CornerJoinerClass.Segment.NewArcSegment(e, lp(j), lp(j + 1), lp(If(j + 2 < lp.Count, j + 2, 1)), j, cp)
                        Return True
                    End If
                    ' Skips the grip so that the next test starts at the arc's end.
                    j += 1
                ElseIf Vector2d.OnSegment(atPoint, lp(j), lp(j + 1), cp, fuzz) Then
                    segment = eEntity.CornerJoinerClass.Segment.NewLineSegment(e, lp(j), lp(j + 1), j, cp)
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Collects clones of the vertices between the fillet segment and indexLimit, and adds the
        ''' clones that stand for grips to arcGrips. Reading in reverse runs from indexLimit, or
        ''' from the last entry when it is -1, down to this segment's end vertex. Reading forward
        ''' runs from entry 0, or from the end of the segment starting at indexLimit, up to this
        ''' segment's start vertex. Example: forward with indexLimit -1 and SegmentIndex 3 yields
        ''' entries 0 to 3.
        ''' </summary>
        Public Sub GetFilletStub(segment As eEntity.CornerJoinerClass.Segment, indexLimit As Int32, ByRef points As List(Of Vector2d), ByRef arcGrips As List(Of Vector2d)) Implements IcFillet.GetFilletStub
            Dim sh As eShape = DirectCast(segment.Entity, eShape)
            Dim i1, i2, increment As Int32, p1, p2 As Vector2d
            If segment.ReadInReverse Then
                i1 = If(indexLimit = -1, sh.Points.Count - 1, indexLimit)
                ' An arc segment spans two steps, so its end vertex lies one entry further than a
                ' line's.
                i2 = segment.SegmentIndex + 1 : If segment.SegmentType = eEntity.CornerJoinerClass.Segment.TypeEnum.Arc Then i2 += 1
                increment = -1
            Else
                If indexLimit = -1 Then
                    i1 = 0
                Else
                    ' indexLimit starts the other segment, which ends one entry further when it
                    ' is an arc.
                    i1 = indexLimit + 1
                    If sh.arcDataDict.ContainsKey(sh(i1)) Then i1 += 1
                End If
                i2 = segment.SegmentIndex : increment = 1
            End If
            For i As Int32 = i1 To i2 Step increment : p2 = sh(i) : p1 = p2.Clone
                points.Add(p1, False)
                ' The grip test uses the shape's own point object, because the dictionary is keyed
                ' by it, but the clone is what gets recorded.
                If sh.arcDataDict.ContainsKey(p2) Then arcGrips.Add(p1, False)
            Next
        End Sub
        Public Overrides Function GetNew(eLst As EntityList) As eEntity
            Return New eShape(eLst)
        End Function
        ''' <summary>
        ''' Offsets toward the side of the outline on which point lies. The closest outline point
        ''' and the tangent there are found first; the sign of the cross product of the gap, point
        ''' minus closest point, with that tangent chooses the offset side. A distance of zero or
        ''' less throws.
        ''' </summary>
        Public Function GetOffsetClone(e As eEntity, point As Vector2d, distance As Double) As eEntity Implements IcOffset.GetOffsetClone
            If distance <= 0 Then Throw New Exception("distance must be > 0")
            Dim sh As eShape = DirectCast(e, eShape), interiorGrip As Vector2d = Nothing
            Dim isP0 As Boolean
            Dim cp As Vector2d = GetClosestPointOnCurve(sh, point, Nothing, Nothing, interiorGrip, False), gap As Vector2d
            gap = point - cp
            isP0 = Vector2d.GetCross(gap, interiorGrip) > 0
            Return GetOffsetClone(e, isP0, distance, True)
        End Function
        ''' <summary>
        ''' Builds a new shape offset by distance to the side chosen by offsetRight. Each edge
        ''' becomes an extended BoundarySegment moved sideways. Neighbouring offsets are trimmed or
        ''' extended until they meet, loops formed where non-adjacent offsets cross are cut out, and
        ''' the remaining segments are turned back into vertices and arc grips. Nothing is returned
        ''' when an edge cannot be offset, two neighbours do not meet, or the new shape fails to
        ''' close.
        ''' </summary>
        Public Function GetOffsetClone(e As eEntity, offsetRight As Boolean, distance As Double, assignPartial As Boolean) As eEntity
            If distance <= 0 Then Throw New Exception("distance must be > 0")
            Dim sh As eShape = DirectCast(e, eShape), bs As BoundarySegment, bs0 As BoundarySegment = Nothing
            Dim pnts As ReadOnlyList(Of Vector2d) = sh.Points, ip() As Vector2d = Nothing
            Dim pnt As Vector2d, offsetList As New List(Of BoundarySegment)(New BoundarySegment() {})
            Dim ad As ArcData = Nothing, i, j, start As Int32, r As Boolean
            If sh.arcDataDict.ContainsKey(pnts(0)) Then start = 1 Else start = 0
            Dim p1, p2 As Vector2d
            For i = start To pnts.Count - 2 'Last point must equal first point.
                If sh.arcDataDict.ContainsKey(pnts(i + 1)) Then
                    bs = BoundarySegment.NewArcSegment(e, sh.arcDataDict(pnts(i + 1)), OnSegmentOptionEnum.Extend)
                    i += 1
                Else
                    ' Extend lets intersections be found beyond the edge's own ends, which the
                    ' joining step below relies on.
                    bs = BoundarySegment.NewLineSegment(e, pnts(i), pnts(i + 1), OnSegmentOptionEnum.Extend)
                End If
                If Not BoundarySegment.OffsetSegment(bs, offsetRight, distance) Then Return Nothing
                offsetList.Add(bs, False)
            Next
            ' Joins each offset segment to the next one, with the last segment wrapping round to
            ' the first.
            For i = 0 To offsetList.Count - 1
                bs = offsetList(i)
                If i = offsetList.Count - 1 Then
                    bs0 = offsetList(0)
                Else
                    bs0 = offsetList(i + 1)
                End If
                If Not BoundarySegment.Intersect(bs, bs0, ip, 0.000001) Then Return Nothing
                ' With two candidates, the one closer to where the current segment ends is used:
                ' the arc's end point, or Point1 for a line.
                If ip.Length = 1 Then
                    pnt = ip(0)
                Else
                    If bs.SegmentType = BoundarySegment.TypeEnum.Arc Then
                        pnt = Vector2d.Closest(BoundarySegment.GetArcEndPoint(bs), ip)
                    Else
                        pnt = Vector2d.Closest(bs.Point1, ip)
                    End If
                End If
                ' For an arc, Point0 is its centre; the sweep is recomputed from the unchanged
                ' start to the join point, keeping the arc's original direction.
                If bs.SegmentType = BoundarySegment.TypeEnum.Arc Then
                    p1 = BoundarySegment.GetArcStartPoint(bs) - bs.Point0
                    p2 = pnt - bs.Point0
                    bs.SweepAngle = Vector2d.Angle(p1, p2, bs.SweepAngle > 0)
                Else : Vector2d.Assign(pnt, bs.Point1) : End If
                ' The next segment now starts at the join: an arc gets a new start angle and a
                ' sweep that reaches its unchanged end.
                If bs0.SegmentType = BoundarySegment.TypeEnum.Arc Then
                    p1 = pnt - bs0.Point0
                    p2 = BoundarySegment.GetArcEndPoint(bs0) - bs0.Point0
                    bs0.StartAngle = Vector2d.Angle(p1)
                    bs0.SweepAngle = Vector2d.Angle(p1, p2, bs0.SweepAngle > 0)
                Else : Vector2d.Assign(pnt, bs0.Point0) : End If
            Next
            i = 0
            ' Loop removal. Each segment is tested against every later non-adjacent one with ends
            ' excluded. Where two cross, the segments between them are dropped and both are
            ' trimmed to meet at the crossing. Example: if offsets 2 and 5 cross, offsets 3 and 4
            ' are removed, and 2 now ends where 5 begins.
            Do While i < offsetList.Count - 2
                bs = offsetList(i) : bs.OnSegmentOption = OnSegmentOptionEnum.ExcludingEnds
                ' r stops the inner search after the first crossing found for this i.
                j = i + 2 : r = False
                Do While j < offsetList.Count AndAlso Not r
                    bs0 = offsetList(j) : bs0.OnSegmentOption = OnSegmentOptionEnum.ExcludingEnds
                    If BoundarySegment.Intersect(bs, bs0, ip, 0.000001) Then
                        r = True
                        offsetList.RemoveRange(i + 1, j - i - 1)
                        If ip.Length = 1 Then
                            pnt = ip(0)
                        Else
                            If bs.SegmentType = BoundarySegment.TypeEnum.Arc Then
                                pnt = Vector2d.Closest(BoundarySegment.GetArcStartPoint(bs), ip)
                            Else
                                pnt = Vector2d.Closest(bs.Point1, ip)
                            End If
                        End If
                        If bs.SegmentType = BoundarySegment.TypeEnum.Arc Then
                            p1 = BoundarySegment.GetArcStartPoint(bs) - bs.Point0
                            p2 = pnt - bs.Point0
                            bs.SweepAngle = Vector2d.Angle(p1, p2, bs.SweepAngle > 0)
                        Else : Vector2d.Assign(pnt, bs.Point1) : End If
                        If bs0.SegmentType = BoundarySegment.TypeEnum.Arc Then
                            p1 = pnt - bs0.Point0
                            p2 = BoundarySegment.GetArcEndPoint(bs0) - bs0.Point0
                            bs0.StartAngle = Vector2d.Angle(p1)
                            bs0.SweepAngle = Vector2d.Angle(p1, p2, bs0.SweepAngle > 0)
                        Else : Vector2d.Assign(pnt, bs0.Point0) : End If
                    End If
                    j += 1
                Loop
                i += 1
            Loop
            ' Converts segments back to vertices: a line contributes its start, and an arc
            ' contributes its start plus a grip halfway along its sweep, which is also recorded in
            ' gl.
            Dim pl As New List(Of Vector2d)(New Vector2d() {}), gl As New List(Of Vector2d)(New Vector2d() {})
            For Each bs In offsetList
                If bs.SegmentType = BoundarySegment.TypeEnum.Arc Then
                    pnt = BoundarySegment.GetArcStartPoint(bs) : pl.Add(pnt, False)
                    pnt = Vector2d.GetRotated(pnt, bs.Point0, bs.SweepAngle / 2)
                    pl.Add(pnt, False) : gl.Add(pnt, False)
                Else : pl.Add(bs.Point0, False) : End If
            Next
            Dim sOut As New eShape(sh.EntityList)
            sOut.Open() : If assignPartial Then eEntity.AssignPartial(sh, sOut)
            sOut.AddPointRange(pl)
            For Each p As Vector2d In gl
                ' The grip objects in gl are the same objects that were added to the point list,
                ' so SetArcSegment finds them by IndexOf.
                SetArcSegment(sOut, p)
            Next
            ' A shape that fails to close gives Nothing instead of a result.
            If sOut.Close Then Return sOut Else Return Nothing
        End Function
        ''' <summary>
        ''' Two shapes count as redundant when the shared overlap test finds their point lists
        ''' overlapping within fuzz; only the point lists are passed to it.
        ''' </summary>
        Public Function IsRedundant(baseEnt As eEntity, redundantEnt As eEntity, fuzz As Double) As Boolean Implements IcRedundant.IsRedundant
            Dim baseShape As eShape = DirectCast(baseEnt, eShape)
            Dim redundantShape As eShape = DirectCast(redundantEnt, eShape)
            Return Vector2d.OverlappingShapes(baseShape.Points, redundantShape.Points, fuzz)
        End Function
        ''' <summary>
        ''' Vector output always includes the shape. Bitmap output includes it only when its hatch
        ''' pattern can be drawn in that context, and any other context throws.
        ''' </summary>
        Public Overrides Function PrintInContext(e As eEntity, args As DrawArgs) As Boolean
            If (args.GraphicsContext And GraphicsContextEnum.Vector) > 0 Then Return True
            If (args.GraphicsContext And GraphicsContextEnum.Bitmap) > 0 Then
                Return HatchBrush.DrawInContext(DirectCast(e, IeShape).HatchPattern, args)
            End If
            Throw New Exception("DrawArgs.GraphicsContext '" & args.GraphicsContext.ToString & "' not expected.")
        End Function
        ''' <summary>
        ''' Reverses the winding. The closing entry is the same object as entry 0, so [A, B, C, A]
        ''' becomes [A, C, B, A] and still starts and ends with one object. Opening and closing
        ''' around the reversal lets OnClosed rebuild the fence points and the hatch boundary.
        ''' </summary>
        Public Sub ReversePoints(e As eEntity) Implements IcReversePoints.ReversePoints
            Dim sh As eShape = DirectCast(e, eShape)
            Dim wasOpen As Boolean = e.IsOpen
            If Not wasOpen Then e.Open()
            sh.lPoints.Reverse()
            If Not wasOpen Then e.Close()
        End Sub
        ''' <summary>
        ''' Line pick: True as soon as any edge meets the segment from point0 to point1.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, point0 As Vector2d, point1 As Vector2d) As Boolean
            Dim sh As eShape = DirectCast(e, eShape)
            Dim lp As ReadOnlyList(Of Vector2d) = sh.Points, ad As ArcData = Nothing
            Dim start As Int32 = 0, j As Int32
            If sh.arcDataDict.ContainsKey(lp(0)) Then start = 1
            For j = start To lp.Count - 2 'Last point must equal first point.
                If sh.arcDataDict.ContainsKey(lp(j + 1)) Then
                    ad = sh.arcDataDict(lp(j + 1))
                    If ArcData.Selects(ad, point0, point1) Then Return True
                    j += 1
                Else
                    If Vector2d.Intersection(lp(j), lp(j + 1), OnSegmentOptionEnum.IncludingEnds, point0, point1, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) = IntersectionResult.Point Then Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Point pick: True when point lies within radius of any edge; straight edges also take the
        ''' shape's thickness into account.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, point As Vector2d, radius As Double) As Boolean
            Dim sh As eShape = DirectCast(e, eShape)
            Dim lp As ReadOnlyList(Of Vector2d) = sh.Points, ad As ArcData = Nothing
            Dim start As Int32 = 0, j As Int32
            If sh.arcDataDict.ContainsKey(lp(0)) Then start = 1
            For j = start To lp.Count - 2 'Last point must equal first point.
                If sh.arcDataDict.ContainsKey(lp(j + 1)) Then
                    ad = sh.arcDataDict(lp(j + 1))
                    If ArcData.Selects(ad, point, radius) Then Return True
                    j += 1
                Else
                    If Vector2d.OnSegment(point, lp(j), lp(j + 1), sh.lThickness, 0.0, Nothing, radius) Then Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Crossing selection accepts the shape when any edge touches the box; window selection
        ''' requires every edge to lie inside it.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, b As IBox, crossing As Boolean) As Boolean
            Dim sh As eShape = DirectCast(e, eShape)
            Dim lp As ReadOnlyList(Of Vector2d) = sh.Points, ad As ArcData = Nothing
            Dim start As Int32 = 0, j As Int32
            If sh.arcDataDict.ContainsKey(lp(0)) Then start = 1
            If crossing Then
                For j = start To lp.Count - 2
                    If sh.arcDataDict.ContainsKey(lp(j + 1)) Then
                        ad = sh.arcDataDict(lp(j + 1))
                        If ArcData.Selects(ad, b, crossing) Then Return True
                        j += 1
                    Else
                        If Box.Contains(b, True, New Vector2d() {lp(j), lp(j + 1)}) Then Return True
                    End If
                Next
                Return False
            End If
            For j = start To lp.Count - 2
                If sh.arcDataDict.ContainsKey(lp(j + 1)) Then
                    ad = sh.arcDataDict(lp(j + 1))
                    If Not ArcData.Selects(ad, b, crossing) Then Return False
                    j += 1
                Else
                    If Not Box.Contains(b, False, New Vector2d() {lp(j), lp(j + 1)}) Then Return False
                End If
            Next
            Return True
        End Function
        ''' <summary>
        ''' Produces snap candidates for the first segment near the cursor; while the shape is open,
        ''' its last two segments are left out of the search. An arc delegates to ArcData.Snap,
        ''' adding the centroid when insertion snaps are wanted. A straight segment within the pick
        ''' radius then gives one snap set per requested flag. Returns False when no segment is near
        ''' enough.
        ''' </summary>
        Public Overrides Function Snap(e As IeEntity, sc As SnapConstraint) As Boolean
            Dim sh As eShape = DirectCast(e, eShape)
            Dim nearestPt As Vector2d = Nothing, pa() As Vector2d = Nothing
            Dim lp As ReadOnlyList(Of Vector2d) = sh.Points
            Dim lastIndex As Int32
            If sh.IsOpen Then
                lastIndex = lp.Count - 4
            Else
                lastIndex = lp.Count - 2
            End If
            Dim ad As ArcData = Nothing
            Dim found As Boolean
            Dim j As Int32, start As Int32 = 0
            If sh.arcDataDict.ContainsKey(lp(0)) Then start = 1
            For j = start To lastIndex
                If sh.arcDataDict.ContainsKey(lp(j + 1)) Then
                    ad = sh.arcDataDict(lp(j + 1))
                    If ArcData.Snap(e, ad, sc) Then
                        If sc.FlagsList.Contains(SnapFlagsEnum.Insertion) Then
                            sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Insertion, sh.Centroid.Clone, sh))
                        End If
                        Return True
                    End If
                    j += 1
                ElseIf Vector2d.OnSegment(sc.PointToConstrain, lp(j), lp(j + 1), nearestPt, sc.PickRadius) Then
                    found = True
                    Exit For
                End If
            Next
            If Not found Then Return False
            Dim flag As SnapFlagsEnum, p As Vector2d, snapPt As Vector2d
            For Each flag In sc.FlagsList
                ' Each flag works on a fresh clone, so snap sets do not share a point object.
                snapPt = sc.PointToConstrain.Clone
                Select Case flag
                    ' A straight segment has no centre, so this flag adds nothing here.
                    Case SnapFlagsEnum.Center
                    Case SnapFlagsEnum.EndPoint
                        Vector2d.Assign(Vector2d.Closest(snapPt, New Vector2d() {lp(j), lp(j + 1)}), snapPt)
                        sc.SnapSets.Add(New SnapSet(sc, flag, snapPt, sh))
                    Case SnapFlagsEnum.Insertion
                        ' Insertion snaps to whichever centroid is displayed, the centroid or the
                        ' plastic centroid, or to the one nearer the cursor when both are shown.
                        ' Nothing is offered unless properties are auto-calculated.
                        If sh.AutoCalcProperties Then
                            If sh.DisplayCentroidPlastic AndAlso sh.DisplayCentroid Then
                                p = Vector2d.Closest(sc.PointToConstrain, New Vector2d() {sh.Centroid, sh.CentroidPlastic})
                            ElseIf sh.DisplayCentroidPlastic Then
                                p = sh.CentroidPlastic
                            Else
                                p = sh.Centroid
                            End If
                            Vector2d.Assign(p, snapPt)
                            sc.SnapSets.Add(New SnapSet(sc, flag, snapPt, sh))
                        End If
                    Case SnapFlagsEnum.Midpoint
                        Vector2d.Assign(Vector2d.InterpolatedPoint(lp(j), lp(j + 1), 0.5), snapPt)
                        sc.SnapSets.Add(New SnapSet(sc, flag, snapPt, sh))
                    Case SnapFlagsEnum.Nearest
                        Vector2d.Assign(nearestPt, snapPt)
                        sc.SnapSets.Add(New SnapSet(sc, flag, snapPt, sh))
                    Case SnapFlagsEnum.Perpendicular
                        ' Perpendicular needs a base point; the foot on the extended line is
                        ' offered unless it coincides with the base point itself.
                        If sc.BasePoint IsNot Nothing Then
                            snapPt = Vector2d.Nearest(sc.BasePoint, lp(j), lp(j + 1), OnSegmentOptionEnum.Extend)
                            If Not Vector2d.Eq(snapPt, sc.BasePoint, 0) Then
                                sc.SnapSets.Add(New SnapSet(sc, flag, snapPt, sh))
                            End If
                        End If
                    Case SnapFlagsEnum.Intersection
                        ' The first intersection pick stores this line in IntersectionArgs. A
                        ' later pick intersects the extended line with the stored arc, circle or
                        ' line and, where there are several crossings, takes the one nearest the
                        ' cursor.
                        If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
                            sc.IntersectionArgs.SetLineArgs(sc, sh, nearestPt, lp(j), lp(j + 1), OnSegmentOptionEnum.Extend)
                        Else
                            Select Case sc.IntersectionArgs.SegmentType
                                Case IntersectionArgs.SegmentTypeEnum.Arc
                                    If Vector2d.Intersection(lp(j), lp(j + 1), OnSegmentOptionEnum.Extend, sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle, sc.IntersectionArgs.OnSegmentOption, pa, 0.000001, 0.000001) = IntersectionResult.Point Then
                                        Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, pa), snapPt)
                                        sc.SnapSets.Add(New SnapSet(sc, flag, snapPt, sh))
                                    End If
                                Case IntersectionArgs.SegmentTypeEnum.Circle
                                    If Vector2d.Intersection(lp(j), lp(j + 1), sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, OnSegmentOptionEnum.Extend, pa, 0.000001) = IntersectionResult.Point Then
                                        Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, pa), snapPt)
                                        sc.SnapSets.Add(New SnapSet(sc, flag, snapPt, sh))
                                    End If
                                Case IntersectionArgs.SegmentTypeEnum.Line
                                    If Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption, lp(j), lp(j + 1), OnSegmentOptionEnum.Extend, snapPt, 0.000001) = IntersectionResult.Point Then
                                        sc.SnapSets.Add(New SnapSet(sc, flag, snapPt, sh))
                                    End If
                            End Select
                        End If
                End Select
            Next
            Return True
        End Function
#Region "IcTrim"
        ''' <summary>
        ''' Trims away the parts of the outline touched by the selector, between boundary crossings.
        ''' Boundary crossings and selector hits are gathered per segment as coded control points
        ''' and sorted along it; the boundary points just before and just after each selector hit
        ''' become cut points. The shape is broken at them, pieces touched by the selector are
        ''' removed, and remaining polylines are closed back into shapes with the original's
        ''' properties. Returns False when there is nothing to cut.
        ''' </summary>
        Public Function Trim(e As eEntity, boundaries As List(Of BoundarySegment), s As sSelector, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcTrim.Trim
            Dim shape As eShape = DirectCast(e, eShape), ad As ArcData
            Dim lp As ReadOnlyList(Of Vector2d) = shape.Points, p1 As Vector2d = Nothing, pa() As Vector2d = Nothing
            Dim tpl As New List(Of Vector2d)(New Vector2d() {}), lastWasEndGrip As Boolean
            Dim gripList As New List(Of Vector2d)(New Vector2d() {})
            Dim pointList As New List(Of Vector2d)(New Vector2d() {}), q As New List(Of Vector2d)(New Vector2d() {})
            Dim arcPositionComparer As New Vector2d.ArcPositionComparer
            Dim linearComparer As New Vector2d.LinearComparer
            Dim start, i, j As Int32
            If shape.arcDataDict.ContainsKey(lp(0)) Then start = 1
            For i = start To lp.Count - 2 'Last point must equal first point.
                If shape.arcDataDict.ContainsKey(lp(i + 1)) Then
                    ad = shape.arcDataDict(lp(i + 1))
                    For Each bd As BoundarySegment In boundaries
                        Select Case bd.SegmentType
                            Case BoundarySegment.TypeEnum.Arc
                                If Vector2d.Intersection(ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds, bd.Point0, bd.Radius, bd.StartAngle, bd.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pa, 0.000001, 0.000001) = IntersectionResult.Point Then
                                    eEntity.TrimControlPoint.AddNewToList(pa, eEntity.TrimControlPoint.CodeEnum.Boundary, tpl)
                                End If
                            Case BoundarySegment.TypeEnum.Circle
                                If Vector2d.Intersection(bd.Point0, bd.Radius, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pa, 0.000001, 0.000001) = IntersectionResult.Point Then
                                    eEntity.TrimControlPoint.AddNewToList(pa, eEntity.TrimControlPoint.CodeEnum.Boundary, tpl)
                                End If
                            Case BoundarySegment.TypeEnum.Line
                                If Vector2d.Intersection(bd.Point0, bd.Point1, OnSegmentOptionEnum.IncludingEnds, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pa, 0.000001, 0.000001) = IntersectionResult.Point Then
                                    eEntity.TrimControlPoint.AddNewToList(pa, eEntity.TrimControlPoint.CodeEnum.Boundary, tpl)
                                End If
                        End Select
                    Next
                    ' Selector hits on this arc carry the Selection code, so that after sorting
                    ' they can be told apart from boundary crossings.
                    Select Case s.SelectorType
                        Case SelectorTypeEnum.Box
                            Dim bx As sWindowBox = DirectCast(s, sWindowBox)
                            If Box.Intersects(bx, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, q, 0.000001, False) Then
                                eEntity.TrimControlPoint.AddNewToList(q, eEntity.TrimControlPoint.CodeEnum.Selection, tpl) : q.Clear()
                            End If
                        Case SelectorTypeEnum.Line
                            Dim lnC As sCrossingLine = DirectCast(s, sCrossingLine)
                            If Vector2d.Intersection(lnC.Point0, lnC.Point1, OnSegmentOptionEnum.IncludingEnds, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pa, 0.000001, 0.000001) = IntersectionResult.Point Then
                                eEntity.TrimControlPoint.AddNewToList(pa, eEntity.TrimControlPoint.CodeEnum.Selection, tpl)
                            End If
                        Case SelectorTypeEnum.Point
                            Dim ptP As sPickPoint = DirectCast(s, sPickPoint)
                            ' A pick point counts when it lies on the arc within the cursor's pick
                            ' zone; p1 receives the matching point on the arc.
                            If Vector2d.OnArc(ptP.PointWCS, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, False, p1, CadPanel.CursorCP.PickZoneRadiusWCS, 0.000001) Then _
                                eEntity.TrimControlPoint.AddNewToList(p1, eEntity.TrimControlPoint.CodeEnum.Selection, tpl)
                    End Select
                    If tpl.Count > 0 Then
                        arcPositionComparer.SetProperties(ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle)
                        tpl.SortStacked(arcPositionComparer) : pointList.AddRange(tpl) : tpl.Clear()
                    End If
                    i += 1
                Else
                    For Each bd As BoundarySegment In boundaries
                        Select Case bd.SegmentType
                            Case BoundarySegment.TypeEnum.Arc
                                If Vector2d.Intersection(lp(i), lp(i + 1), OnSegmentOptionEnum.IncludingEnds, bd.Point0, bd.Radius, bd.StartAngle, bd.SweepAngle, OnSegmentOptionEnum.IncludingEnds, pa, 0.000001, 0.000001) = IntersectionResult.Point Then
                                    eEntity.TrimControlPoint.AddNewToList(pa, eEntity.TrimControlPoint.CodeEnum.Boundary, tpl)
                                End If
                            Case BoundarySegment.TypeEnum.Circle
                                If Vector2d.Intersection(lp(i), lp(i + 1), bd.Point0, bd.Radius, OnSegmentOptionEnum.IncludingEnds, pa, 0.000001) = IntersectionResult.Point Then
                                    eEntity.TrimControlPoint.AddNewToList(pa, eEntity.TrimControlPoint.CodeEnum.Boundary, tpl)
                                End If
                            Case BoundarySegment.TypeEnum.Line
                                If Vector2d.Intersection(lp(i), lp(i + 1), OnSegmentOptionEnum.IncludingEnds, bd.Point0, bd.Point1, OnSegmentOptionEnum.IncludingEnds, p1, 0.000001) = IntersectionResult.Point Then
                                    eEntity.TrimControlPoint.AddNewToList(p1, eEntity.TrimControlPoint.CodeEnum.Boundary, tpl)
                                End If
                        End Select
                    Next
                    Select Case s.SelectorType
                        Case SelectorTypeEnum.Box
                            Dim bx As sWindowBox = DirectCast(s, sWindowBox)
                            If Box.Intersects(bx, lp(i), lp(i + 1), q, 0.000001, False) Then
                                eEntity.TrimControlPoint.AddNewToList(q, eEntity.TrimControlPoint.CodeEnum.Selection, tpl) : q.Clear()
                            End If
                        Case SelectorTypeEnum.Line
                            Dim lnC As sCrossingLine = DirectCast(s, sCrossingLine)
                            If Vector2d.Intersection(lnC.Point0, lnC.Point1, OnSegmentOptionEnum.IncludingEnds, lp(i), lp(i + 1), OnSegmentOptionEnum.IncludingEnds, p1, 0.000001) = IntersectionResult.Point Then
                                eEntity.TrimControlPoint.AddNewToList(p1, eEntity.TrimControlPoint.CodeEnum.Selection, tpl)
                            End If
                        Case SelectorTypeEnum.Point
                            Dim ptP As sPickPoint = DirectCast(s, sPickPoint)
                            If Vector2d.OnSegment(ptP.PointWCS, lp(i), lp(i + 1), p1, CadPanel.CursorCP.PickZoneRadiusWCS) Then _
                                eEntity.TrimControlPoint.AddNewToList(p1, eEntity.TrimControlPoint.CodeEnum.Selection, tpl)
                    End Select
                    If tpl.Count > 0 Then
                        linearComparer.Reset(lp(i), lp(i + 1))
                        tpl.SortStacked(linearComparer) : pointList.AddRange(tpl) : tpl.Clear()
                    End If
                End If
            Next i
            If pointList.Count = 0 Then Return False
            Dim sp As eEntity.TrimControlPoint = Nothing, ttp As eEntity.TrimControlPoint
            Dim p As Vector2d
            gripList.Clear()
            ' Walks the sorted points. Each boundary point is held as the pending cut until a
            ' selection point arrives, and the first boundary point after a selection is cut at
            ' once. Example: B1 B2 S B3 B4 gives cuts at B2 and B3.
            For Each ttp In pointList
                If ttp.Code = eEntity.TrimControlPoint.CodeEnum.Boundary Then
                    If lastWasEndGrip Then
                        gripList.Add(ttp.Clone, False)
                    Else
                        sp = ttp
                    End If
                    lastWasEndGrip = False
                ElseIf ttp.Code = eEntity.TrimControlPoint.CodeEnum.Selection Then
                    If sp IsNot Nothing Then
                        gripList.Add(sp.Clone, False)
                        sp = Nothing
                    End If
                    lastWasEndGrip = True
                End If
            Next
            If gripList.Count = 0 Then Return False
            ' Breaking proceeds as in Cut: the pieces of each broken entity are appended to
            ' retEntities in its place.
            retEntities.Add(shape, False)
            For i = 0 To gripList.Count - 1 : p = gripList(i)
                j = 0
                Do While j < retEntities.Count
                    Dim e1 As eEntity = retEntities(j)
                    Dim bk As IcBreak = DirectCast(e1.EntityClass, IcBreak)
                    If bk.Break(e1, p, 0.000001, retEntities) Then
                        retEntities.RemoveAt(j) : i += 1
                        If i >= gripList.Count Then Exit Do Else p = gripList(i)
                    Else : j += 1 : End If
                Loop
            Next
            ' Removes every piece the selector touches, using the same selection tests that
            ' picking uses.
            i = 0
            Do While i < retEntities.Count
                Dim e1 As eEntity = retEntities(i), [myClass] As IcBreak = DirectCast(e1.EntityClass, IcBreak)
                Select Case s.SelectorType
                    Case SelectorTypeEnum.Box
                        Dim bx As sWindowBox = DirectCast(s, sWindowBox)
                        If [myClass].Selects(e1, bx, True) Then
                            retEntities.RemoveAt(i)
                        Else
                            i += 1
                        End If
                    Case SelectorTypeEnum.Line
                        Dim ln As sCrossingLine = DirectCast(s, sCrossingLine)
                        If [myClass].Selects(e1, ln.Point0, ln.Point1) Then
                            retEntities.RemoveAt(i)
                        Else
                            i += 1
                        End If
                    Case SelectorTypeEnum.Point
                        Dim pt As sPickPoint = DirectCast(s, sPickPoint)
                        If [myClass].Selects(e1, pt.PointWCS, CadPanel.CursorCP.PickZoneRadiusWCS) Then
                            retEntities.RemoveAt(i)
                        Else
                            i += 1
                        End If
                End Select
            Loop
            ' Remaining polylines are turned back into closed shapes; a piece that CloseShape
            ' rejects is dropped.
            i = 0 : Dim sh As IeShape = Nothing
            Do While i < retEntities.Count : Dim e1 As eEntity = retEntities(i)
                If e1.GetType Is GetType(ePolyline) Then
                    Dim pl As ePolyline.cPolyline = DirectCast(e1.EntityClass, ePolyline.cPolyline)
                    retEntities.RemoveAt(i)
                    If pl.CloseShape(e1, sh, "") Then eEntity.AssignPartial(shape, sh) : retEntities.Insert(i, DirectCast(sh, eEntity), False)
                End If : i += 1
            Loop
            Return True
        End Function
#End Region 'IcTrim
        ''' <summary>
        ''' A vertex may become a grip only if neither of its neighbours is one, because an arc
        ''' needs plain vertices at both ends. Neighbours wrap past the closing entry: in [A, B, C,
        ''' D, A] the neighbours of A are D and B.
        ''' </summary>
        Public Function CanSetArcData(e As eEntity, point As Vector2d, Optional ByRef msg As String = "") As Boolean Implements IcArcData.CanSetArcData
            Dim sh As eShape = DirectCast(e, eShape), previous, nextPt, index As Int32
            Dim p0, p2 As Vector2d
            index = sh.Points.IndexOf(point)
            If index < 0 Then Throw New Exception("Point not member of shape.")
            previous = index - 1 : nextPt = index + 1
            If previous = -1 Then previous = sh.Points.Count - 2
            If nextPt = sh.Points.Count Then nextPt = 1
            p0 = sh(previous) : p2 = sh(nextPt)
            If sh.arcDataDict.ContainsKey(p0) OrElse sh.arcDataDict.ContainsKey(p2) Then
                msg = "Index invalid; it cannot be adjacent to another vertex with Arc Data." : Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' Finds the arcs that an edit at currentPoint affects: its own arc when it is a grip,
        ''' otherwise the arcs of any neighbours that are grips, together with their indices.
        ''' InsertPoint and RemovePoint use this to re-anchor those arcs.
        ''' </summary>
        Public Function CheckForArcDataAtAdjacentPoint(e As eEntity, currentPoint As Vector2d, ByRef arcData As ArcData(), ByRef affectedIndices As Int32()) As Boolean
            Dim sh As eShape = DirectCast(e, eShape), i As Int32
            i = sh.Points.IndexOf(currentPoint)
            If sh.arcDataDict.ContainsKey(currentPoint) Then
                arcData = New ArcData() {sh.arcDataDict(currentPoint)}
                affectedIndices = New Int32() {i} : Return True
            ElseIf i >= 0 AndAlso i < sh.Points.Count Then
                Dim iPrvs, iNxt As Int32, p0, p2 As Vector2d
                iPrvs = i - 1 : iNxt = i + 1
                If iPrvs = -1 Then iPrvs = sh.Points.Count - 2
                If iNxt = sh.Points.Count Then iNxt = 1
                p0 = sh(iPrvs) : p2 = sh(iNxt)
                Dim adl As New List(Of ArcData)(New ArcData() {}), il As New List(Of Int32)(New Int32() {})
                If sh.arcDataDict.ContainsKey(p0) Then il.Add(iPrvs, False) : adl.Add(sh.arcDataDict(p0), False)
                If sh.arcDataDict.ContainsKey(p2) Then il.Add(iNxt, False) : adl.Add(sh.arcDataDict(p2), False)
                If il.Count > 0 Then
                    affectedIndices = il.ToArray : arcData = adl.ToArray : Return True
                End If
            End If
            Return False
        End Function
        ''' <summary>
        ''' Reports the arc whose grip follows currentPoint, wrapping to entry 1 after the closing
        ''' entry. A point not in the list gives index 0 and False.
        ''' </summary>
        Public Function CheckForArcDataAtNextPoint(e As eEntity, currentPoint As Vector2d, Optional ByRef retArcData As ArcData = Nothing, Optional ByRef gripIndex As Int32 = -1) As Boolean
            Dim sh As eShape = DirectCast(e, eShape)
            gripIndex = sh.Points.IndexOf(currentPoint) + 1
            If gripIndex > 0 AndAlso gripIndex <= sh.Points.Count Then
                If gripIndex = sh.Points.Count Then gripIndex = 1
                Dim p2 As Vector2d = sh(gripIndex)
                If sh.arcDataDict.ContainsKey(p2) Then
                    retArcData = sh.arcDataDict(p2) : Return True
                End If
            End If
            retArcData = Nothing : Return False
        End Function
        ''' <summary>
        ''' Toggles an arc at point: a grip loses its arc, and any other vertex becomes a grip whose
        ''' arc runs through its two neighbours. The shape must be open, and the adjacency check
        ''' runs before either action.
        ''' </summary>
        Public Function SetArcSegment(e As eEntity, point As Vector2d, Optional ByRef msg As String = "") As Boolean Implements IcArcData.SetArcSegment
            Dim sh As eShape = DirectCast(e, eShape)
            If Not sh.IsOpen Then Throw New Exception("Not open for editing.")
            Dim previous, nextPt, index As Int32, p0, p2 As Vector2d
            index = sh.Points.IndexOf(point)
            If index < 0 Then Throw New Exception("Point not member of shape.")
            previous = index - 1 : nextPt = index + 1
            If previous = -1 Then previous = sh.Points.Count - 2
            If nextPt = sh.Points.Count Then nextPt = 1
            p0 = sh(previous) : p2 = sh(nextPt)
            If sh.arcDataDict.ContainsKey(p0) OrElse sh.arcDataDict.ContainsKey(p2) Then
                msg = "Index invalid; it cannot be adjacent to another vertex with Arc Data." : Return False
            End If
            If sh.arcDataDict.ContainsKey(point) Then
                sh.arcDataDict.Remove(point)
            Else
                ' The ArcData is registered under the point object itself, so later lookups depend
                ' on that same object staying in the list.
                Dim ad As New ArcData : sh.arcDataDict.Add(point, ad)
                ad.SetPoints(p0, point, p2)
            End If
            Return True
        End Function
#Region "IO."
        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property
        Protected Friend Overrides Sub GetClassSpecificDependecies(e As IeEntity, ByRef dependencyList As DependencyList)
            'Nothing to do.
        End Sub
        ''' <summary>
        ''' Reads the block that WriteClassSpecificData writes: a "PointCount = n" line, n point
        ''' lines, then "ArcData indices = " with comma-separated grip indices, or -1 for none.
        ''' AddPointRange appends the closing entry. Example: "ArcData indices = 1, 4" makes entries
        ''' 1 and 4 grips, with arcs through entries 0–2 and 3–5.
        ''' </summary>
        Protected Friend Overrides Function ReadClassSpecificData(e As IeEntity, tr As IO1.Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            Dim rdPnts As String = tr.ReadLine, pointCount As Int32
            pointCount = Int32.Parse(Reflection.ParseAssignmentString(rdPnts))
            Dim pa(pointCount - 1) As Vector2d
            Dim i As Int32
            For i = 0 To pointCount - 1 : pa(i) = Vector2d.Parse(tr.ReadLine) : Next
            DirectCast(e, eShape).AddPointRange(pa)
            Dim s As String = Reflection.ParseAssignmentString(tr.ReadLine)
            Dim sa() As String = s.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries), ad As ArcData
            i = Int32.Parse(sa(0))
            Dim previous, nextPt As Int32, sh As eShape = DirectCast(e, eShape), rdInd As String
            ' -1 as the first value means the shape has no arcs.
            If i > -1 Then
                For Each rdInd In sa
                    ad = New ArcData : i = Int32.Parse(rdInd)
                    previous = i - 1 : nextPt = i + 1
                    If previous = -1 Then previous = sh.Points.Count - 2
                    If nextPt = sh.Points.Count Then nextPt = 1
                    ad.SetPoints(sh(previous), sh(i), sh(nextPt))
                    sh.arcDataDict.Add(sh(i), ad)
                Next
            End If
            Return True
        End Function
        ''' <summary>
        ''' Writes only the unique points, leaving out the closing entry, followed by each grip's
        ''' index in the point list. Example: the twelve-entry rounded rectangle writes PointCount =
        ''' 12 and the grip indices 1, 4, 7 and 10.
        ''' </summary>
        Protected Friend Overrides Sub WriteClassSpecificData(e As IeEntity, tw As TextWriter, ioContext As IOContextEnum)
            Dim sh As eShape = DirectCast(e, eShape), s As String, ad As ArcData, index As Int32
            tw.WriteLine("PointCount = " & (sh.Points.Count - 1).ToString)
            For index = 0 To sh.Points.Count - 2
                tw.WriteLine(sh(index).ToString)
            Next index
            s = ""
            For Each ad In sh.arcDataDict.Values
                s &= sh.Points.IndexOf(ad.Grip).ToString & ", "
            Next
            If s = "" Then s = "ArcData indices = -1" Else s = "ArcData indices = " & s.Substring(0, s.Length - 2)
            tw.WriteLine(s)
        End Sub
#End Region
        ''' <summary>
        ''' Arc updates are paused during the transform, so moving each point does not recompute
        ''' every arc; PostTransform lifts the pause, which refreshes all arcs once.
        ''' </summary>
        Protected Friend Overrides Sub PreTransform(transformType As eEntity.TransformTypeEnum, child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)
            DirectCast(child, eShape).SkipArcDataSync = True
            MyBase.PreTransform(transformType, child, selectedParentGrips)
        End Sub
        Protected Friend Overrides Sub PostTransform(transformType As eEntity.TransformTypeEnum, child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)
            MyBase.PostTransform(transformType, child, selectedParentGrips)
            DirectCast(child, eShape).SkipArcDataSync = False
        End Sub
        ''' <summary>
        ''' Thickness scales with the transform: it is multiplied by the scale, or divided by it
        ''' when the transform is undone. Example: scale 2 turns thickness 0.5 into 1.
        ''' </summary>
        Public Overrides Sub Transform(e As IeEntity, tp As TransformProvider, inverse As Boolean, annoMetaScale As Double)
            MyBase.Transform(e, tp, inverse, annoMetaScale)
            Dim sh As eShape
            If inverse Then
                sh = DirectCast(e, eShape) : sh.lThickness /= tp.Scale
            Else
                sh = DirectCast(e, eShape) : sh.lThickness *= tp.Scale
            End If
        End Sub
    End Class

End Class
