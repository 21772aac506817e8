' Supplies the class-level behaviour of a straight line entity: trimming, cutting and breaking it
' into pieces, offsetting, filleting, snapping, selection, drawing, exploding and scaling its
' thickness under a transform. Each method receives the line as a parameter and casts it to eLine,
' then reads its endpoints along with the direction vectors and rectangle outline that eLine
' refreshes when it closes. Trim and Cut gather split points and pass each one to Break, which
' appends two new lines to the shared result list; the calling loop then removes the piece that
' was split. When DrawAsRectangle has given the line an outline (boundaryPoints is not Nothing),
' drawing, selection, the bounding box, explode and snapping use that outline rather than the
' centre segment. Endpoint edits are placed between Open and Close, so closing recomputes the
' derived data.
Imports MainClassLibrary
Imports MainClassLibrary.TormeVex
Imports MainClassLibrary.IO1
Imports MainClassLibrary.Numerical
Imports System.Windows.Forms
Imports System.Drawing
Imports MainClassLibrary.TextRenderer


Partial Public Class eLine

    ''' <summary>
    ''' Holds no per-line state apart from the I/O name list; every member works on the eLine passed
    ''' to it.
    ''' </summary>
    Public Class cLine
        Inherits eEntity.cEntity

        Implements IcReversePoints
        Implements IcTrim
        Implements IcAssignPartialHomogeneous
        Implements IcBreak
        Implements IcOffset
        Implements IcBoundary
        Implements IcExplode
        Implements IcCut
        Implements IcExtend
        Implements IcFillet
        Implements IcRedundant

        Public Sub New(cp As CadPanel)
            MyBase.New(cp, "Line")
        End Sub

        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Line
            End Get
        End Property

        Public Overrides ReadOnly Property eType As System.Type
            Get
                Return GetType(eLine)
            End Get
        End Property

#Region "IReversePoints"
        ''' <summary>
        ''' Swaps the endpoints. Point0 is cloned first because it is overwritten before Point1
        ''' receives its old value. A closed line is opened for the swap and closed again, so its
        ''' closing step recomputes angle, direction vectors and outline. A line that was already
        ''' open stays open for the caller to close.
        ''' </summary>
        Public Sub ReversePoints(ByVal e As eEntity) Implements IcReversePoints.ReversePoints
            Dim wasOpen = e.IsOpen
            If Not wasOpen Then e.Open()
            Dim ln = CType(e, eLine)
            Dim p0 = ln.lPoint0.Clone
            ' Point0's validation is switched off while it takes Point1's value, a moment when
            ' both ends coincide. It is switched back on before Point1 is restored.
            ln.Point0.CausesValidation = False
            Vector2d.Assign(ln.Point1, ln.Point0)
            ln.Point0.CausesValidation = True
            Vector2d.Assign(p0, ln.Point1)
            If Not wasOpen Then e.Close()
        End Sub

#End Region

#Region "ITrimSpecial"

        ''' <summary>
        ''' Splits the line at the boundary crossings that bracket each place the selector touches
        ''' it, then drops every piece the selector still touches. Returns False without adding to
        ''' retEntities when nothing meets the line or no boundary point lies next to a selector
        ''' hit. Otherwise retEntities ends up holding the surviving pieces, and it contains the
        ''' original line only if no break split it.
        ''' </summary>
        Public Function Trim(ByVal e As eEntity, ByVal boundaries As List(Of BoundarySegment), ByVal s As sSelector, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcTrim.Trim

            Dim split As Boolean

            Dim line = DirectCast(e, eLine)

            ' Passed to Break as its pick radius, so a trim point splits a piece only when it lies
            ' within 1e-6 of it.
            Dim eps = 0.000001

            Dim eHalf As eEntity

            Dim halfTrimPoint As eEntity.TrimControlPoint

            Dim cp As eEntity.TrimControlPoint

            Dim tps As List(Of Vector2d)

            Dim p As Vector2d = Nothing
            Dim preIntersectionPoints As Vector2d() = Nothing

            ' Each entry carries a Code that records whether it came from a boundary crossing or
            ' from the selector.
            Dim controlPoints = New List(Of Vector2d)(New Vector2d() {})
            Dim points = New List(Of Vector2d)(New Vector2d() {})

            Dim inv2 As Vector2d.LinearComparer

            ' The comparer is primed with the line's endpoints and is used later to sort the
            ' control points, so the pairing pass walks them in that sorted order.
            inv2 = New Vector2d.LinearComparer
            inv2.Reset(line.lPoint0, line.lPoint1)

            ' fill control points with boundary points

            For Each bs As BoundarySegment In boundaries
                ' Each boundary segment that meets the line, ends included, adds its crossings as
                ' Boundary points. Arcs and circles can add more than one.
                Select Case bs.SegmentType
                    Case BoundarySegment.TypeEnum.Arc
                        'arc
                        If Vector2d.Intersection(line.Point0, line.Point1, OnSegmentOptionEnum.IncludingEnds,
                                                 bs.Point0, bs.Radius, bs.StartAngle, bs.SweepAngle, OnSegmentOptionEnum.IncludingEnds,
                                                 preIntersectionPoints) = IntersectionResult.Point Then
                            eEntity.TrimControlPoint.AddNewToList(
                                preIntersectionPoints, eEntity.TrimControlPoint.CodeEnum.Boundary, controlPoints)
                        End If

                    Case BoundarySegment.TypeEnum.Circle
                        'circle
                        If Vector2d.Intersection(line.Point0, line.Point1, bs.Point0, bs.Radius, OnSegmentOptionEnum.IncludingEnds, preIntersectionPoints) = IntersectionResult.Point Then
                            eEntity.TrimControlPoint.AddNewToList(
                                preIntersectionPoints, eEntity.TrimControlPoint.CodeEnum.Boundary, controlPoints)
                        End If

                    Case BoundarySegment.TypeEnum.Line
                        ' line
                        If Vector2d.Intersection(
                            bs.Point0, bs.Point1, OnSegmentOptionEnum.IncludingEnds,
                            line.Point0, line.Point1, OnSegmentOptionEnum.IncludingEnds, p) = IntersectionResult.Point Then
                            eEntity.TrimControlPoint.AddNewToList(p, eEntity.TrimControlPoint.CodeEnum.Boundary, controlPoints)
                        End If

                End Select
            Next

            ' The selector adds Selection points: where a box edge or crossing line meets the
            ' line, or the point OnSegment reports when the pick point lies within the pick zone
            ' radius.
            With s
                Select Case .SelectorType
                    Case SelectorTypeEnum.Box
                        With CType(s, sWindowBox)
                            If Box.Intersects(s, line.Point0, line.Point1, points, , False) Then
                                eEntity.TrimControlPoint.AddNewToList(points, eEntity.TrimControlPoint.CodeEnum.Selection, controlPoints)
                                ' points is reused as scratch storage, so it is emptied once its
                                ' contents have been copied.
                                points.Clear()
                            End If
                        End With
                    Case SelectorTypeEnum.Line
                        With CType(s, sCrossingLine)
                            If Vector2d.Intersection(.Point0, .Point1, OnSegmentOptionEnum.IncludingEnds,
                                                     line.Point0, line.Point1, OnSegmentOptionEnum.IncludingEnds,
                                                     p) = IntersectionResult.Point Then
                                eEntity.TrimControlPoint.AddNewToList(p, eEntity.TrimControlPoint.CodeEnum.Selection, controlPoints)
                            End If
                        End With
                    Case SelectorTypeEnum.Point
                        With CType(s, sPickPoint)
                            If Vector2d.OnSegment(.PointWCS, line.Point0, line.Point1, p, CadPanel.CursorCP.PickZoneRadiusWCS) Then
                                eEntity.TrimControlPoint.AddNewToList(p, eEntity.TrimControlPoint.CodeEnum.Selection, controlPoints)
                            End If
                        End With

                End Select
            End With

            ' With no crossing and no selector hit there is nothing to trim.
            If controlPoints.Count = 0 Then

                Return False

            End If

            controlPoints.SortStacked(inv2)

            halfTrimPoint = Nothing
            tps = New List(Of Vector2d)(New Vector2d() {})

            ' Pairs selector hits with their neighbouring boundary points. A Boundary point seen
            ' before any Selection is held in halfTrimPoint and becomes a trim point once a
            ' Selection follows; a Boundary point that follows a Selection is taken at once.
            ' Example, sorted B1, S, B2: B1 is held, S adds B1 and sets split, and B2 is added, so
            ' the trim points are B1 and B2. With B1, B2, S only B2 is kept, because B2 replaces
            ' B1 in halfTrimPoint.
            For Each cp In controlPoints

                If cp.Code = eEntity.TrimControlPoint.CodeEnum.Boundary Then

                    If split Then
                        tps.Add(cp.Clone, False)
                    Else
                        halfTrimPoint = cp
                    End If

                    ' Any Boundary point ends the run that follows a selection, so split is reset
                    ' here.
                    split = False

                ElseIf cp.Code = eEntity.TrimControlPoint.CodeEnum.Selection Then

                    If halfTrimPoint IsNot Nothing Then

                        tps.Add(halfTrimPoint.Clone, False)
                        halfTrimPoint = Nothing

                    End If

                    split = True

                End If

            Next

            ' Selector hits with no boundary point beside them give nowhere to cut.
            If tps.Count = 0 Then

                Return False

            End If

            ' have in and out points
            ' calculate new broken segments

            retEntities.Add(line, False)

            ' The original line is already in retEntities, so the loop below treats it as the
            ' first piece to split.
            Dim i As Integer = 0
            Dim indx As Integer
            Dim a_point As Vector2d

            ' For each trim point the list of pieces is scanned. When Break splits a piece, its
            ' two halves are appended to the end of retEntities and the split piece is removed.
            ' The next trim point is then taken while the scan continues, and the inner loop exits
            ' once every trim point has been used.
            Do While i < tps.Count

                a_point = tps(i)
                indx = 0

                Do While indx < retEntities.Count

                    eHalf = retEntities(indx)

                    If Break(eHalf, a_point, eps, retEntities) Then

                        retEntities.RemoveAt(indx)

                        i = i + 1

                        If i >= tps.Count Then
                            Exit Do
                        Else
                            a_point = tps(i)
                        End If

                    End If

                    indx = indx + 1

                Loop

                i = i + 1

            Loop

            ' Second pass: a remaining piece that the selector still hits is the part being
            ' trimmed away, so it is removed. indx advances only when a piece is kept, because
            ' RemoveAt shifts the next piece into the current index.
            indx = 0

            Do While indx < retEntities.Count

                eHalf = retEntities(indx)

                'must remove this connector segment if it intersects the selector somewhere
                Select Case s.SelectorType
                    Case SelectorTypeEnum.Box
                        ' The box test is called with crossing set to True, so a piece is removed
                        ' on touching the box, not only when it lies wholly inside it.
                        If Selects(eHalf, CType(s, sWindowBox), True) Then
                            retEntities.RemoveAt(indx)
                        Else
                            indx = indx + 1
                        End If
                    Case SelectorTypeEnum.Line
                        With CType(s, sCrossingLine)
                            If Selects(eHalf, .Point0, .Point1) Then
                                retEntities.RemoveAt(indx)
                            Else
                                indx = indx + 1
                            End If
                        End With
                    Case SelectorTypeEnum.Point
                        With CType(s, sPickPoint)
                            ' A pick point removes any piece that lies within the pick zone radius
                            ' of it.
                            If Selects(eHalf, .PointWCS, CadPanel.CursorCP.PickZoneRadiusWCS) Then
                                retEntities.RemoveAt(indx)
                            Else
                                indx = indx + 1
                            End If
                        End With

                End Select

            Loop

            ' True means retEntities now holds the pieces that take the line's place.
            Return True

        End Function

#End Region

        ''' <summary>
        ''' Extents come from the two endpoints, or from the rectangle outline when one exists, so a
        ''' thick rectangle's box includes its width.
        ''' </summary>
        Protected Friend Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)


            With CType(e, eLine)
                If .boundaryPoints Is Nothing Then
                    BoundingBox.CalculateExtents(.BoundingBox, New Vector2d() {.Point0, .Point1})
                Else
                    BoundingBox.CalculateExtents(.BoundingBox, .boundaryPoints)
                End If
            End With

        End Sub

#Region "IcCut"
        ''' <summary>
        ''' Breaks the line at every point where a boundary meets it and keeps all the pieces, with
        ''' none of Trim's selector filtering. Returns False and adds nothing when no boundary meets
        ''' the line. Otherwise the line is added first and each split piece is replaced by its two
        ''' halves. A crossing that falls on an endpoint does not split, because Break rejects such
        ''' points.
        ''' </summary>
        Public Function Cut(ByVal e As eEntity, boundaries As List(Of BoundarySegment), ByRef retEntities As List(Of eEntity)) As Boolean Implements IcCut.Cut

            Dim line = DirectCast(e, eLine)
            Dim eps = 0.000001
            Dim eHalf As eEntity
            Dim p As Vector2d = Nothing
            Dim ip As Vector2d() = Nothing
            ' Unlike Trim, crossings are kept as plain points with no Boundary or Selection code,
            ' and every Intersection call receives the eps tolerance.
            Dim preIntersectionPoints = New List(Of Vector2d)(New Vector2d() {})
            Dim inv2 As Vector2d.LinearComparer

            inv2 = New Vector2d.LinearComparer
            inv2.Reset(line.lPoint0, line.lPoint1)

            ' fill intersection points with boundary points
            For Each bs As BoundarySegment In boundaries

                Select Case bs.SegmentType

                    Case BoundarySegment.TypeEnum.Arc
                        'arc
                        If Vector2d.Intersection(line.Point0, line.Point1, OnSegmentOptionEnum.IncludingEnds,
                                                 bs.Point0, bs.Radius, bs.StartAngle, bs.SweepAngle, OnSegmentOptionEnum.IncludingEnds,
                                                 ip, eps) = IntersectionResult.Point Then
                            preIntersectionPoints.AddRange(ip)
                        End If

                    Case BoundarySegment.TypeEnum.Circle
                        'circle
                        If Vector2d.Intersection(line.Point0, line.Point1, bs.Point0, bs.Radius, OnSegmentOptionEnum.IncludingEnds, ip, eps) = IntersectionResult.Point Then
                            preIntersectionPoints.AddRange(ip)
                        End If

                    Case BoundarySegment.TypeEnum.Line
                        'line
                        If Vector2d.Intersection(bs.Point0, bs.Point1, OnSegmentOptionEnum.IncludingEnds, line.Point0, line.Point1, OnSegmentOptionEnum.IncludingEnds, p, eps) = IntersectionResult.Point Then
                            preIntersectionPoints.Add(p, False)
                        End If

                End Select

            Next

            If preIntersectionPoints.Count = 0 Then Return False

            ' Sorting puts the crossings in the comparer's order, which is set from the line's
            ' endpoints.
            preIntersectionPoints.SortStacked(inv2)

            retEntities.Add(line, False)

            Dim indx As Integer
            Dim i As Integer
            Dim a_point As Vector2d

            ' Same break loop as in Trim. Halves are appended at the end and scanned again, so a
            ' later crossing can split a half produced by an earlier one.
            Do While indx < preIntersectionPoints.Count

                a_point = preIntersectionPoints(indx)
                i = 0

                Do While i < retEntities.Count

                    eHalf = DirectCast(retEntities(i), eLine)

                    ' eps again acts as the pick radius, so a crossing must lie within 1e-6 of a
                    ' piece to split it.
                    If Break(eHalf, a_point, eps, retEntities) Then

                        retEntities.RemoveAt(i)

                        indx = indx + 1

                        If indx >= preIntersectionPoints.Count Then

                            Exit Do

                        Else

                            a_point = preIntersectionPoints(indx)

                        End If

                    End If

                    i = i + 1

                Loop

                indx = indx + 1

            Loop

            Return True

        End Function

#End Region

#Region "IeEntityCustomDrawer"

        ''' <summary>
        ''' Draws the centre line as one pen stroke widened to the thickness, or, when an outline
        ''' exists, the outline polygon. In the vector context it then adds text labels and linear
        ''' annotations. GraphicsContext is tested as flags: Bitmap selects fills, while Vector
        ''' selects strokes and text.
        ''' </summary>
        Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)

            Dim ln = CType(e, eLine)
            Dim lineWidthD As Double = args.TransformPCS.ToPCS(ln.Thickness)

            ' While the line is open its vectors and outline may not match the endpoints being
            ' edited, so both are rebuilt and the drawing follows the edit.
            If ln.boundaryPoints IsNot Nothing AndAlso ln.IsOpen Then
                UpdateVectors(ln)
                UpdateBoundaryPoints(ln)
            End If

            If ln.boundaryPoints Is Nothing Then

                If args.GraphicsContext And GraphicsContextEnum.Vector Then

                    If ln.lIndicateEnds Then

                        If ln.IsOpen Then UpdateVectors(ln)

                        ' The end marker uses r = twice the thickness or a fiftieth of the
                        ' annotation scale, whichever is larger. Its circle is centred r along U
                        ' from Point0 with radius r/2. Example: thickness 0.5 and annotation scale
                        ' 100 give r = 2, so the circle has radius 1 and is centred 2 units along
                        ' the line from Point0.
                        Dim r As Double = Math.Max(ln.lThickness * 2, ln.EntityList.AnnotationScale / 50)
                        Dim ptPCS = args.TransformPCS.ToPCS(ln.lPoint0 + ln.lU * (r))
                        Dim axisPCS = args.TransformPCS.ToPCS(r / 2)

                        ' The marker is skipped when its radius in PCS units is 1 or less.
                        If axisPCS > 1 Then

                            Dim rc = New RectangleF(ptPCS.X - axisPCS, ptPCS.Y - axisPCS, 2 * axisPCS, 2 * axisPCS)
                            args.Graphics.DrawEllipse(args.LinePen, rc)

                        End If

                    End If

                    ' The pen is widened to the thickness converted to PCS but never narrowed
                    ' below its current width.
                    Layer.SetPenWidth(args.LinePen, CType(Math.Max(args.LinePen.Width, lineWidthD), Single))

                    If args.GraphicsContext And GraphicsContextEnum.Vector Then
                        args.Graphics.DrawLine(args.LinePen, args.TransformPCS.ToPCS(ln.Point0), args.TransformPCS.ToPCS(ln.Point1))
                    End If

                End If

            Else

                ' The outline is converted to PCS once and reused by both the fill and the stroke.
                Dim boundaryPCS = args.TransformPCS.ToPCS(ln.boundaryPoints)

                If (args.GraphicsContext And GraphicsContextEnum.Bitmap) Then
                    args.Graphics.FillPolygon(args.FillBrush, boundaryPCS)
                End If

                If (args.GraphicsContext And GraphicsContextEnum.Vector) Then

                    args.Graphics.DrawPolygon(args.LinePen, boundaryPCS)

                    If ln.lIndicateEnds Then

                        ' For the rectangle, the marker sits half a thickness in from Point0 with
                        ' radius a quarter of the thickness, so it stays inside the outline.
                        ' Example: thickness 4 gives a centre 2 along U and radius 1.
                        Dim t = ln.lThickness / 2
                        Dim ptPCS = args.TransformPCS.ToPCS(ln.lPoint0 + ln.lU * (t))
                        Dim axisPCS = args.TransformPCS.ToPCS(t / 2)

                        If axisPCS > 1 Then
                            Dim rc = New RectangleF(ptPCS.X - axisPCS, ptPCS.Y - axisPCS, 2 * axisPCS, 2 * axisPCS)
                            args.Graphics.DrawEllipse(args.LinePen, rc)

                        End If
                    End If

                End If

            End If

            If args.GraphicsContext And GraphicsContextEnum.Vector Then

                ' draw vector info
                If ln.lDisplayVectorComponents Then
                    ' Shows V, the vector from Point0 to Point1, at the centroid with no rotation;
                    ' the handle and tag labels below are rotated to the line's angle.
                    TextStyle.DrawText(
                        e, ln.lV.ToString("0.0"), CadPanel.TextStyleDictionary.GeometricalProperties,
                        ln.Centroid, 0, args, RenderModeEnum.IgnoreSpecialChars)
                End If

                ' draw handle info
                If e.DisplayHandle Then
                    TextStyle.DrawText(
                        e, "h" & ln.Handle.ToString, CadPanel.TextStyleDictionary.GeometricalProperties,
                        ln.Centroid, ln.lAngle, args, RenderModeEnum.IgnoreSpecialChars)
                End If

                ' The custom tag uses the Default render mode, while the vector and handle labels
                ' ignore special characters.
                If Not e.CustomTag = "" Then
                    TextStyle.DrawText(
                        e, e.CustomTag, CadPanel.TextStyleDictionary.GeometricalProperties,
                        ln.Centroid, ln.lAngle, args, RenderModeEnum.Default)
                End If

                eLinearEntity.DrawDisplayedItems(CType(e, IeLinear), args)

            End If

        End Sub

#End Region

#Region "IcExplode"
        ''' <summary>
        ''' Only a line drawn as a rectangle explodes. It becomes an eShape whose points are the
        ''' closed outline; thickness is set to 0 after the shared properties are copied. A plain
        ''' line returns False and adds nothing.
        ''' </summary>
        Public Function Explode(ByVal entity As eEntity, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcExplode.Explode

            Dim ln = CType(entity, eLine)

            If ln.boundaryPoints Is Nothing Then Return False

            Dim esh = New eShape(ln.EntityList)

            ' The shape is edited between Open and Close, the same pattern used for lines.
            esh.Open()
            eEntity.AssignPartial(ln, esh)
            esh.Thickness = 0
            esh.AddPointRange(ln.boundaryPoints)
            esh.Close()
            retEntities.Add(esh, False)

            Return True

        End Function
#End Region

#Region "IcBoundary"

        ''' <summary>
        ''' Offers the centre segment, ends included, as the only boundary, even for a line drawn as
        ''' a rectangle.
        ''' </summary>
        Public Function GetAllBoundaries(ByVal e As eEntity, ByVal sc As SelectionContext) As List(Of BoundarySegment) Implements IcBoundary.GetAllBoundaries

            Dim ln = CType(e, eLine)

            Dim retLst = New List(Of BoundarySegment)(New BoundarySegment() {})

            retLst.Add(BoundarySegment.NewLineSegment(e, ln.Point0, ln.Point1, OnSegmentOptionEnum.IncludingEnds), False)

            Return retLst

        End Function

        Protected Friend Overloads Overrides Function Indexes(ByVal e As IeEntity, ByVal b As IBox) As Boolean

            Return MyBase.Indexes(e, b)

        End Function
#End Region

#Region "Rectangle Snapping"

        ''' <summary>
        ''' Snaps against the rectangle outline. It finds the first outline edge within the pick
        ''' radius of the cursor and adds one SnapSet for each enabled flag, measured on that edge.
        ''' Returns False when no edge is near; otherwise returns True even if no flag produced a
        ''' snap set.
        ''' </summary>
        Private Function SnapToBoundary(ln As eLine, ByVal sc As SnapConstraint) As Boolean

            ' check if snaps constrained by boundary
            Dim pointIsNear As Boolean
            Dim snapPoint As Vector2d

            Dim si As Integer
            Dim intersectionPoints As Vector2d() = Nothing
            Dim nearestPoint As Vector2d = Nothing
            Dim bp As Vector2d() = ln.boundaryPoints

            ' The outline repeats its first corner at the end, so pairs 0-1 through 3-4 cover all
            ' four edges. si keeps the index of the edge found, and every flag below uses it.
            For si = 0 To (bp.Length - 2)
                If Vector2d.OnSegment(sc.PointToConstrain, bp(si), bp(si + 1), nearestPoint, sc.PickRadius) Then
                    pointIsNear = True
                    Exit For
                End If
            Next

            If pointIsNear = False Then Return False

            If pointIsNear Then

                For Each sf In sc.FlagsList

                    ' snapPoint starts each pass as a fresh clone of the cursor point, so one
                    ' flag's result does not carry into the next.
                    snapPoint = sc.PointToConstrain.Clone

                    Select Case sf
                        Case SnapFlagsEnum.EndPoint

                            ' The end point here is the nearer corner of the found edge, not one
                            ' of the line's own endpoints.
                            Vector2d.Assign(Vector2d.Closest(snapPoint, bp(si), bp(si + 1)), snapPoint)

                            sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                        Case SnapFlagsEnum.Insertion

                            ' Insertion snaps to the line's Point0, even though the cursor matched
                            ' the outline.
                            Vector2d.Assign(ln.lPoint0, snapPoint)
                            sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                        Case SnapFlagsEnum.Midpoint

                            Vector2d.Assign(Vector2d.InterpolatedPoint(bp(si), bp(si + 1), 0.5), snapPoint)
                            sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                        Case SnapFlagsEnum.Nearest

                            Vector2d.Assign(nearestPoint, snapPoint)
                            sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                        Case SnapFlagsEnum.Perpendicular

                            If sc.BasePoint IsNot Nothing Then

                                ' Foot of the perpendicular from the base point to the edge
                                ' extended past its ends. It is dropped when it coincides with the
                                ' base point.
                                snapPoint = Vector2d.Nearest(sc.BasePoint, bp(si), bp(si + 1), OnSegmentOptionEnum.Extend)

                                If Not Vector2d.Eq(snapPoint, CType(sc.BasePoint, Vector2d)) Then

                                    sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                                End If

                            End If

                        Case SnapFlagsEnum.Intersection

                            ' When no intersection operand is stored yet, this edge is stored as
                            ' one, extended. Otherwise the extended edge is intersected with the
                            ' stored arc, circle or line, and the crossing closest to the cursor
                            ' becomes the snap point.
                            If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then

                                sc.IntersectionArgs.SetLineArgs(sc, ln, nearestPoint, bp(si), bp(si + 1), OnSegmentOptionEnum.Extend)

                            Else

                                Select Case sc.IntersectionArgs.SegmentType


                                    Case IntersectionArgs.SegmentTypeEnum.Arc

                                        If Vector2d.Intersection(bp(si), bp(si + 1), OnSegmentOptionEnum.Extend,
                                                                 sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius,
                                                                 sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle,
                                                                 sc.IntersectionArgs.OnSegmentOption,
                                                                 intersectionPoints) = IntersectionResult.Point Then

                                            Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, intersectionPoints), snapPoint)
                                            sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                                        End If

                                    Case IntersectionArgs.SegmentTypeEnum.Circle

                                        If Vector2d.Intersection(bp(si), bp(si + 1), sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius,
                                                                 OnSegmentOptionEnum.Extend, intersectionPoints) = IntersectionResult.Point Then

                                            Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, intersectionPoints), snapPoint)
                                            sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                                        End If

                                    Case IntersectionArgs.SegmentTypeEnum.Line

                                        If Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption,
                                                                 bp(si), bp(si + 1), OnSegmentOptionEnum.Extend, snapPoint) = IntersectionResult.Point Then

                                            sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                                        End If


                                End Select

                            End If

                    End Select

                Next

                Return True

            End If

            Return pointIsNear

        End Function

#End Region

#Region "IcSnap"
        ''' <summary>
        ''' Snaps to the centre segment when the cursor is within the pick radius. An outline is
        ''' tried first, and its snap sets stay in sc even when the centre line is not near. Returns
        ''' False for an open line; otherwise returns whether the outline or the centre line was
        ''' near.
        ''' </summary>
        Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean

            If e.IsOpen Then Return False

            Dim ln = CType(e, eLine)

            Dim snapPoint As Vector2d
            Dim snappedToBoundary As Boolean

            If ln.boundaryPoints IsNot Nothing Then
                snappedToBoundary = SnapToBoundary(ln, sc)
            End If

            Dim intersectionPoints As Vector2d() = Nothing

            Dim nearestPoint As Vector2d = Nothing
            ' When the centre segment is not near, the result is simply whether the outline
            ' snapped.
            If Not Vector2d.OnSegment(sc.PointToConstrain, ln.Point0, ln.Point1, nearestPoint, sc.PickRadius) Then
                Return snappedToBoundary
            End If

            For Each sf In sc.FlagsList

                snapPoint = sc.PointToConstrain.Clone

                Select Case sf
                    ' Center and Insertion give no snap point on the centre line.
                    Case SnapFlagsEnum.Center

                    Case SnapFlagsEnum.EndPoint

                        ' Picks whichever endpoint is nearer to the cursor.
                        Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, ln.Point0, ln.Point1), snapPoint)

                        sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                    Case SnapFlagsEnum.Insertion

                    Case SnapFlagsEnum.Midpoint

                        ' Example: (0,0)-(10,4) gives the midpoint (5,2).
                        Vector2d.Assign(Vector2d.InterpolatedPoint(ln.lPoint0, ln.lPoint1, 0.5), snapPoint)
                        sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                    Case SnapFlagsEnum.Nearest

                        Vector2d.Assign(nearestPoint, snapPoint)
                        sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                    Case SnapFlagsEnum.Perpendicular

                        If sc.BasePoint IsNot Nothing Then

                            ' Foot of the perpendicular from the base point on the extended line.
                            ' It is skipped when it equals the base point, for example when the
                            ' base point lies on the line.
                            snapPoint = Vector2d.Nearest(sc.BasePoint, ln.Point0, ln.Point1, OnSegmentOptionEnum.Extend)

                            If Not Vector2d.Eq(snapPoint, CType(sc.BasePoint, Vector2d)) Then

                                sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                            End If

                        End If

                    Case SnapFlagsEnum.Intersection

                        ' The first call stores this line, extended, as an operand. Once an
                        ' operand is stored, the extended line is intersected with it, and for
                        ' arcs and circles the crossing nearest the cursor is chosen.
                        If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then

                            sc.IntersectionArgs.SetLineArgs(sc, ln, nearestPoint, ln.Point0, ln.Point1, OnSegmentOptionEnum.Extend)

                        Else

                            Select Case sc.IntersectionArgs.SegmentType


                                Case IntersectionArgs.SegmentTypeEnum.Arc

                                    If Vector2d.Intersection(ln.Point0, ln.Point1, OnSegmentOptionEnum.Extend,
                                                                sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius,
                                                                sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle,
                                                                sc.IntersectionArgs.OnSegmentOption,
                                                                intersectionPoints) = IntersectionResult.Point Then

                                        Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, intersectionPoints), snapPoint)
                                        sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                                    End If

                                Case IntersectionArgs.SegmentTypeEnum.Circle

                                    If Vector2d.Intersection(ln.Point0, ln.Point1, sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius,
                                                                OnSegmentOptionEnum.Extend, intersectionPoints) = IntersectionResult.Point Then

                                        Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, intersectionPoints), snapPoint)
                                        sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                                    End If

                                Case IntersectionArgs.SegmentTypeEnum.Line

                                    If Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption,
                                                              ln.Point0, ln.Point1, OnSegmentOptionEnum.Extend, snapPoint) = IntersectionResult.Point Then

                                        sc.SnapSets.Add(New SnapSet(sc, sf, snapPoint, ln))

                                    End If


                            End Select

                        End If

                End Select

            Next

            ' Returns True whenever the cursor was near the line, even if no flag added a snap
            ' set.
            Return True

        End Function

#End Region

#Region "IcTransform"

        ''' <summary>
        ''' After the base transform, thickness is multiplied by the provider's scale, or divided by
        ''' it when inverse is set, so a transform followed by its inverse restores the thickness.
        ''' Example: thickness 2 with scale 3 becomes 6, and the inverse turns 6 back into 2.
        ''' </summary>
        Public Overrides Sub Transform(ByVal e As IeEntity, ByVal tp As TransformProvider, ByVal inverse As Boolean, annoMetaScale As Double)

            MyBase.Transform(e, tp, inverse, annoMetaScale)

            'additional work to transform to section thickness

            Dim ln As eLine

            If inverse Then
                ln = CType(e, eLine)
                ln.lThickness = ln.lThickness / tp.Scale
            Else
                ln = CType(e, eLine)
                ln.lThickness = ln.lThickness * tp.Scale
            End If

        End Sub

#End Region

#Region "Selects (box)"

        ''' <summary>
        ''' A line with an outline is tested by its outline, so its width counts; otherwise only the
        ''' centre segment is tested. crossing is passed on unchanged.
        ''' </summary>
        Public Overloads Overrides Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean

            ' instance type of e as our entity
            Dim ln = CType(e, eLine)
            If ln.boundaryPoints Is Nothing Then

                Return Box.Contains(b, crossing, ln.Point0, ln.Point1)

            Else
                Return Box.Contains(b, crossing, ln.boundaryPoints)
            End If

        End Function

#End Region

#Region "Selects (point, line)"

        ''' <summary>
        ''' A plain line is hit when the point lies within radius of the segment, with the line's
        ''' thickness also passed to the test. A line with an outline is hit only near one of its
        ''' outline edges, so a point inside a wide rectangle that is farther than radius from every
        ''' edge does not select it.
        ''' </summary>
        Public Overloads Overrides Function Selects(e As IeEntity, point As Vector2d, radius As Double) As Boolean

            ' instance type of e as our entity
            Dim ln = CType(e, eLine)
            Dim hintIndex As Integer

            If ln.boundaryPoints Is Nothing Then

                'standard selection

                Return Vector2d.OnSegment(point, ln.Point0, ln.Point1, ln.lThickness, 0, Nothing, radius)

            Else

                'selected using shapes vertices

                For hintIndex = 0 To ln.boundaryPoints.Length - 2
                    If Vector2d.OnSegment(point, ln.boundaryPoints(hintIndex), ln.boundaryPoints(hintIndex + 1), radius) Then
                        Return True
                    End If
                Next

            End If

            Return False

        End Function

        ''' <summary>
        ''' Crossing-line selection is true when the given segment meets the centre segment, or any
        ''' outline edge, within 1e-6, ends included.
        ''' </summary>
        Public Overloads Overrides Function Selects(e As IeEntity, point0 As Vector2d, point1 As Vector2d) As Boolean

            ' instance type of e as our entity
            Dim ln = CType(e, eLine)
            Dim hintIndex As Integer

            If ln.boundaryPoints Is Nothing Then

                'standard selection

                Return Vector2d.Intersection(
                    ln.Point0, ln.Point1, OnSegmentOptionEnum.IncludingEnds,
                    point0, point1, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) = IntersectionResult.Point

            Else

                'selected using shapes vertices

                For hintIndex = 0 To ln.boundaryPoints.Length - 2
                    If Vector2d.Intersection(
                        ln.boundaryPoints(hintIndex), ln.boundaryPoints(hintIndex + 1), OnSegmentOptionEnum.IncludingEnds,
                    point0, point1, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) = IntersectionResult.Point Then
                        Return True
                    End If
                Next

            End If

            Return False

        End Function
#End Region

#Region "IcGetNew"

        ''' <summary>
        ''' Returns a new, empty line in the given entity list.
        ''' </summary>
        Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity

            Return New eLine(eLst)
        End Function

#End Region

#Region "IcEdit"

        ''' <summary>
        ''' A new editor is created on every read.
        ''' </summary>
        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                Return New EntityEditorLine(CadPanel)
            End Get
        End Property

#End Region

#Region "IcCopy"

        ''' <summary>
        ''' Full copy: the shared linear-entity data and the two flags are copied first, then both
        ''' endpoints. Each endpoint's validation is switched off for its own assignment and
        ''' switched back on right after.
        ''' </summary>
        Protected Friend Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)

            Dim isource As eLine = CType(source, eLine)
            Dim idest As eLine = CType(dest, eLine)
            AssignPartialHomogeneous(source, dest)
            idest.Point0.CausesValidation = False
            Vector2d.Assign(isource.Point0, idest.Point0)
            idest.Point0.CausesValidation = True
            idest.Point1.CausesValidation = False
            Vector2d.Assign(isource.Point1, idest.Point1)
            idest.Point1.CausesValidation = True

        End Sub
        ''' <summary>
        ''' Copies what two lines share besides their geometry: the linear-entity data and the
        ''' IndicateEnds and DrawAsRectangle flags. The outline is not copied; eLine rebuilds it
        ''' from these values when the destination closes.
        ''' </summary>
        Public Sub AssignPartialHomogeneous(ByVal source As eEntity, ByVal dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous

            Dim isource As eLine = CType(source, eLine)
            Dim idest As eLine = CType(dest, eLine)

            eLinearEntity.Assign(isource, idest)
            idest.lIndicateEnds = isource.lIndicateEnds
            idest.lDrawAsRectangle = isource.lDrawAsRectangle

        End Sub
#End Region

#Region "IBreak"

        ''' <summary>
        ''' Splits the line in two at the point p that OnSegment reports, provided point lies within
        ''' pickRadius. Both halves are new lines in the panel's current entity list, carry the
        ''' original's shared properties and are appended to retEntities. The original is neither
        ''' changed nor removed; that is left to the caller. Returns False when point is not near or
        ''' p lands on an endpoint, so no zero-length half is made. Example: (0,0)-(10,0) broken at
        ''' (4,0) gives (0,0)-(4,0) and (4,0)-(10,0).
        ''' </summary>
        Public Function Break(e As eEntity, point As Vector2d, pickRadius As Double, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcBreak.Break

            Dim line As eLine = CType(e, eLine)
            Dim p As Vector2d = Nothing

            If Not Vector2d.OnSegment(point, line.Point0, line.Point1, p, pickRadius) Then Return False

            If p = line.Point0 OrElse p = line.Point1 Then Return False

            Dim l0 = New eLine(CadPanel.CurrentEntityList)
            ' Endpoints are assigned between Open and Close, so closing computes each half's
            ' vectors and outline.
            l0.Open()
            eEntity.AssignPartial(e, l0)
            Vector2d.Assign(line.Point0, l0.Point0)
            Vector2d.Assign(p, l0.Point1)
            l0.Close()
            retEntities.Add(l0, False)

            Dim l1 = New eLine(CadPanel.CurrentEntityList)
            l1.Open()
            eEntity.AssignPartial(e, l1)
            Vector2d.Assign(p, l1.Point0)
            Vector2d.Assign(line.Point1, l1.Point1)
            l1.Close()
            retEntities.Add(l1, False)

            Return True

        End Function

#End Region

#Region "IcOffset"
        ''' <summary>
        ''' Returns a clone moved sideways by distance toward point. The offset is the unit vector
        ''' from the foot of the perpendicular on the extended line to point, scaled by distance.
        ''' Example: line (0,0)-(10,0), point (3,5) and distance 2 give foot (3,0) and direction
        ''' (0,1), so the clone runs (0,2)-(10,2). A distance of zero or less throws.
        ''' </summary>
        Public Function GetOffsetClone(e As eEntity, ByVal point As Vector2d, ByVal distance As Double) As eEntity Implements IcOffset.GetOffsetClone

            If distance <= 0 Then Throw New System.Exception("distance must be > 0")

            Dim line = CType(e.Clone, eLine)

            Dim offset = Vector2d.UnitVector(point - Vector2d.Nearest(point, line.Point0, line.Point1, OnSegmentOptionEnum.Extend)) * distance

            ' Both endpoints move by the same vector, so the clone keeps the original's length and
            ' angle.
            line.Open()
            Vector2d.Add(offset, line.Point0)
            Vector2d.Add(offset, line.Point1)

            line.Close()
            Return line

        End Function

#End Region

#Region "I_eExtend"

        Public Sub GetExtendableSegments(ByVal e As eEntity, ByVal segments As List(Of eEntity.ExtentableSegment)) Implements IcExtend.GetExtendableSegments

            Dim ln = CType(e, eLine)
            ' The whole centre segment may be extended at either end.
            segments.Add(eEntity.ExtentableSegment.NewLineSegment(ln, ln.Point0, ln.Point1, eEntity.ExtentableSegment.ExtendAllowedEnum.BothWays), False)

        End Sub
#End Region

#Region "ICornerJoiner"

        ''' <summary>
        ''' A line can be filleted against other entities but not against itself.
        ''' </summary>
        Public ReadOnly Property CanFilletWithOthers As Boolean Implements IcFillet.CanFilletWithOthers
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CanFilletWithItself As Boolean Implements IcFillet.CanFilletWithItself
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Succeeds when atPoint lies within fuzz of the line, recording the line's endpoints and
        ''' the point OnSegment found on it. Otherwise it returns False and leaves segment
        ''' unassigned.
        ''' </summary>
        Public Function GetFilletSegment(e As eEntity, ByVal atPoint As Vector2d, ByVal fuzz As Double, ByRef segment As eEntity.CornerJoinerClass.Segment) As Boolean Implements IcFillet.GetFilletSegment

            Dim ln As eLine
            Dim p As Vector2d

            ln = CType(e, eLine)

            p = Nothing
            If Vector2d.OnSegment(atPoint, ln.Point0, ln.Point1, p, fuzz) Then
                segment = eEntity.CornerJoinerClass.Segment.NewLineSegment(e, ln.Point0, ln.Point1, 0, p)
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Adds one point to the fillet path: Point1 when the segment is read in reverse, otherwise
        ''' Point0.
        ''' </summary>
        Public Sub GetFilletStub(ByVal segment As eEntity.CornerJoinerClass.Segment, ByVal indexLimit As Integer,
                                 ByRef points As List(Of Vector2d), ByRef arcGrips As List(Of Vector2d)) Implements IcFillet.GetFilletStub

            Dim line As eLine = CType(segment.Entity, eLine)

            If segment.ReadInReverse Then
                points.Add(line.Point1.Clone, False)
            Else
                points.Add(line.Point0.Clone, False)
            End If

        End Sub
#End Region

#Region "IcIsRedundant"
        ''' <summary>
        ''' redundantEnt is redundant when both of its endpoints lie within fuzz of the base
        ''' segment, meaning it lies along the base and inside it. Example: base (0,0)-(10,0) makes
        ''' (2,0)-(5,0) redundant, but not (2,0)-(12,0).
        ''' </summary>
        Public Function IsRedundant(baseEnt As eEntity, redundantEnt As eEntity, fuzz As Double) As Boolean Implements IcRedundant.IsRedundant

            Dim baseLn = CType(baseEnt, eLine)
            Dim redundantLn = CType(redundantEnt, eLine)

            If Vector2d.OnSegment(redundantLn.lPoint0, baseLn.lPoint0, baseLn.lPoint1, fuzz) AndAlso
                          Vector2d.OnSegment(redundantLn.lPoint1, baseLn.lPoint0, baseLn.lPoint1, fuzz) Then
                Return True
            End If

            Return False

        End Function

#End Region

#Region "I_eLinear"

        ''' <summary>
        ''' A bitmap context always prints. A vector context prints only a line with positive
        ''' thickness that is drawn as a rectangle. A context with neither flag throws.
        ''' </summary>
        Public Overrides Function PrintInContext(e As eEntity, args As DrawArgs) As Boolean

            If (CInt(args.GraphicsContext) And CInt(GraphicsContextEnum.Bitmap)) > 0 Then

                Return True

            ElseIf (CInt(args.GraphicsContext) And CInt(GraphicsContextEnum.Vector)) > 0 Then

                Return (CType(e, eLine).Thickness > 0) AndAlso CType(e, eLine).lDrawAsRectangle

            Else

                Throw New System.Exception("DrawArgs.GraphicsContext '" & args.GraphicsContext.ToString & "' not expected.")
            End If
        End Function

#End Region

#Region "IcSerialize"

        ''' <summary>
        ''' Adds nothing to the dependency list.
        ''' </summary>
        Protected Friend Overrides Sub GetClassSpecificDependecies(ByVal e As IeEntity, ByRef dependencyList As DependencyList)
        End Sub

        ''' <summary>
        ''' No class-specific data is read, so this always reports success.
        ''' </summary>
        Protected Friend Overrides Function ReadClassSpecificData(ByVal e As IeEntity, ByVal tr As Rdr,
                                                                  ByVal fileVersion As Version, ByVal ioContext As IOContextEnum,
                                                                  ByRef errorLog As String) As Boolean


            Return True

        End Function

        ''' <summary>
        ''' Writes no class-specific data.
        ''' </summary>
        Protected Friend Overrides Sub WriteClassSpecificData(ByVal e As IeEntity, ByVal tw As System.IO.TextWriter, ByVal ioContext As IOContextEnum)

        End Sub

        ''' <summary>
        ''' Property names exposed through IOPropertyNames for I/O. Endpoints, thickness, the
        ''' display flags and the two rectangle and end flags are listed here, since the
        ''' class-specific read and write methods handle nothing.
        ''' </summary>
        Private lIOPropertyNames As String() = {"Point0", "Point1",
                                                 "Thickness",
                                                 "AutoCalcProperties",
                                                 "DisplayCentroid",
                                                 "DisplayCentroidPlastic",
                                                 "DisplayProperties",
                                                 "IndicateEnds",
                                                 "DrawAsRectangle"}

        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property

#End Region

    End Class
End Class
