' Supplies the spline entity's class-level behaviour: drawing, hit testing, snapping, bounding
' box, break, cut, trim, offset, explode, close-to-shape, extend, text IO and transforms. Its
' methods cast the entity argument to eSpline and work on one of two point lists: the spine points
' with their SplineNode tangents, or the fence points, the polyline that eSpline.Parameterize
' samples from the curve. Cut and Trim collect points in order along the spline and hand them one
' at a time to Break, which returns two new splines sharing the break tangent. Bulk edits switch
' CausesValidation off or set SkipParameterization so the per-point Validated handlers do not fire
' mid-change.
Imports System.Drawing.Drawing2D
Imports MainClassLibrary

Partial Public Class eSpline
    Public Class cSpline
        Inherits eEntity.cEntity
        Implements IcAddToPath
        Implements IcBoundary
        Implements IcBreak
        Implements IcCloseShape
        Implements IcCut
        Implements IcExplode
        Implements IcExtend
        Implements IcAssignPartialHomogeneous
        Implements IcOffset
        Implements IcTrim

#Region "Properties"
        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Line
            End Get
        End Property
        ''' <summary>
        ''' A new editor object is built on each read of this property.
        ''' </summary>
        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                Return New EntityEditorSpline(Me.CadPanel)
            End Get
        End Property
        Public Overrides ReadOnly Property eType As Type
            Get
                Return GetType(eSpline)
            End Get
        End Property
#End Region 'Properties

#Region "Methods"
        ''' <summary>
        ''' Converts each fence point to panel coordinates into spl.PCSPoints and adds them to the
        ''' path as one connected run of lines, so the drawn curve is the fence polyline rather than
        ''' the spine points. PCSPoints is sized by Parameterize to the fence point count, so
        ''' Parameterize must have run since the fence list last changed.
        ''' </summary>
        Public Sub AddToPath(ByVal e As eEntity, ByVal gp As System.Drawing.Drawing2D.GraphicsPath, ByVal t As ITransformPCS) Implements IcAddToPath.AddToPath
            Dim spl As eSpline = CType(e, eSpline)
            Dim pts As ReadOnlyList(Of Vector2d) = spl.Points
            pts = spl.FencePoints
            Dim i0 As Integer
            For i0 = 0 To pts.Count - 1
                ' transform points to PCS and add to e.PCSPoints which will be used to draw to screen
                spl.PCSPoints(i0) = t.ToPCS(pts(i0))
            Next
            gp.AddLines(spl.PCSPoints)
        End Sub
        ''' <summary>
        ''' Besides the base handlers, hooks the point's Validated event to Point_Validated and its
        ''' node's tangent point to TangentPoint_Validated. The node is looked up by the point, so
        ''' it has to be in Nodes before this runs; AddNodes, AddPoint, AddPointRange and
        ''' InsertPoint all add the node first.
        ''' </summary>
        Public Overloads Overrides Sub AddValidationHandlers(ByVal e As eEntity, ByVal item As IValidation)
            MyBase.AddValidationHandlers(e, item)
            Dim Spl As eSpline = CType(e, eSpline)
            Dim v As Vector2d = CType(item, Vector2d)
            Dim nd As SplineNode = Spl.Nodes(v)
            AddHandler v.Validated, AddressOf Spl.Point_Validated
            AddHandler nd.TangentPoint.Validated, AddressOf Spl.TangentPoint_Validated
        End Sub
        ''' <summary>
        ''' Copies the source spline's base properties, tension and nodes into dest. When both have
        ''' the same point count the destination's existing point and tangent point objects are
        ''' overwritten in place, so the handlers and grips bound to them stay attached; otherwise
        ''' the destination's points and nodes are rebuilt from clones.
        ''' </summary>
        Protected Friend Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
            Dim sSplEnt As eSpline = CType(source, eSpline)
            Dim dSplEnt As eSpline = CType(dest, eSpline)
            eLinearEntity.Assign(sSplEnt, dSplEnt)
            ' The field is written directly, bypassing the Tension setter, which would require
            ' dest to be open and would re-parameterize before the points are copied.
            dSplEnt.lTension = sSplEnt.lTension
            Dim i0 As Integer
            If sSplEnt.Points.Count = dSplEnt.lPoints.Count Then
                For i0 = 0 To sSplEnt.lPoints.Count - 1
                    Dim v As Vector2d = sSplEnt.lPoints(i0)
                    Dim sn As SplineNode = CType(sSplEnt.lNodes(v), SplineNode)
                    Dim v1 As Vector2d = dSplEnt.lPoints(i0)
                    Dim dn As SplineNode = CType(dSplEnt.lNodes(v1), SplineNode)
                    ' Validation is off while the point is overwritten so Point_Validated does not
                    ' drag the old tangent point along before the source tangent point is copied
                    ' over it.
                    v1.CausesValidation = False
                    Vector2d.Assign(v, v1)
                    v1.CausesValidation = True
                    dn.IsTangentCustom = sn.IsTangentCustom
                    Vector2d.Assign(sn.Tangent, CType(dn.Tangent, Vector2d))
                    Dim t1 As Vector2d = CType(dn.TangentPoint, Vector2d)
                    ' Guarded for a similar reason: TangentPoint_Validated would otherwise mark
                    ' the node custom and derive a new tangent from the tangent point.
                    t1.CausesValidation = False
                    Vector2d.Assign(sn.TangentPoint, t1)
                    t1.CausesValidation = True
                Next
                ' With all nodes copied silently, a single Parameterize rebuilds the automatic
                ' tangents, the fence points and the bounding points.
                eSpline.Parameterize(dSplEnt)
            Else
                ' Handlers come off before the lists are cleared because RemoveValidationHandlers
                ' looks each node up by its point.
                dSplEnt.EntityClass.RemoveValidationHandlers(dSplEnt, dSplEnt.lPoints)
                dSplEnt.lPoints.Clear()
                dSplEnt.lNodes.Clear()
                For i0 = 0 To sSplEnt.lPoints.Count - 1
                    Dim v As Vector2d = sSplEnt.lPoints(i0)
                    Dim sn As SplineNode = CType(sSplEnt.lNodes(v), SplineNode)
                    Dim v1 As Vector2d = v.Clone
                    Dim dn As New SplineNode(dSplEnt, v1)
                    dSplEnt.lPoints.Add(v1)
                    dSplEnt.lNodes.Add(v1, dn)
                    dn.IsTangentCustom = sn.IsTangentCustom
                    Vector2d.Assign(sn.Tangent, CType(dn.Tangent, Vector2d))
                    Vector2d.Assign(sn.TangentPoint, CType(dn.TangentPoint, Vector2d))
                Next
                ' Handlers are attached only after every node exists, so the copies made in the
                ' loop trigger nothing; OnPointListChanged then re-parameterizes and rebuilds the
                ' grips for the new point objects.
                dSplEnt.EntityClass.AddValidationHandlers(dSplEnt, dSplEnt.lPoints)
                dSplEnt.OnPointListChanged()
            End If
        End Sub
        ''' <summary>
        ''' Copies only Tension, through its setter, so dest must be open or the setter throws, and
        ''' dest is re-parameterized unless SkipParameterization is set.
        ''' </summary>
        Public Sub AssignPartialHomogeneous(ByVal source As eEntity, ByVal dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
            Dim sSplEnt As eSpline = CType(source, eSpline)
            Dim dSplEnt As eSpline = CType(dest, eSpline)
            dSplEnt.Tension = sSplEnt.Tension
        End Sub
        ''' <summary>
        ''' Splits the spline at the curve point nearest to point into two new splines appended to
        ''' retEntities; the original entity is only read, and the caller decides whether to drop
        ''' it. Returns False, adding nothing, when the nearest fence point is farther than
        ''' pickRadius or equals Points.Item(0) or Points.Item(0, True). Example: spine P0, P1, P2
        ''' with the nearest point C on the curve between P1 and P2 gives i1 = 1, a first piece P0,
        ''' P1, C and a second piece C, P2.
        ''' </summary>
        Public Function Break(e As eEntity, point As Vector2d, pickRadius As Double, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcBreak.Break
            Dim splEnt As eSpline = CType(e, eSpline)
            Dim segIdx As Integer
            Dim i1 As Integer
            ' segIdx receives the fence segment holding the nearest point and i1 the spine segment
            ' that contains it, found through GetSegmentIndex.
            Dim clPoint As Vector2d = GetClosestPointOnCurve(splEnt, point, segIdx, i1)
            If Vector2d.Distance(point, clPoint) > pickRadius Then Return False
            If splEnt.Points.Item(0) = clPoint OrElse splEnt.Points.Item(0, True) = clPoint Then Return False
            Dim spnts As ReadOnlyList(Of Vector2d) = splEnt.Points
            Dim nodes As New List(Of SplineNode)
            Dim m As Vector2d
            Dim sn As SplineNode
            Dim tsn As SplineNode
            Dim e1 As eSpline
            Dim i0 As Integer
            ' Both pieces receive this same custom tangent at the break, so the curve keeps its
            ' direction across the cut; its length is Tension times the spine segment length and
            ' its direction that of the fence segment.
            m = eSpline.GetTangent(splEnt, segIdx)
            ' Create new spline to store nodes between first spline point and clPoint, inclusive
            e1 = New eSpline(Me.CadPanel.CurrentEntityList)
            ' AssignPartial copies the shared entity properties; the new spline has to be open for
            ' AddNodes and for the Tension setter used on the second piece.
            e1.Open()
            eEntity.AssignPartial(e, e1)
            ' Spine points 0 through i1 are cloned with their tangents, tangent points and custom
            ' flags; i1 is the start point of the spine segment being split.
            For i0 = 0 To i1
                sn = splEnt.Nodes(spnts.Item(i0))
                tsn = New SplineNode(e1, spnts.Item(i0).Clone())
                Vector2d.Assign(sn.Tangent, CType(tsn.Tangent, Vector2d))
                Vector2d.Assign(sn.TangentPoint, CType(tsn.TangentPoint, Vector2d))
                tsn.IsTangentCustom = sn.IsTangentCustom
                nodes.Add(tsn)
            Next
            sn = nodes.Last
            ' When the break falls exactly on the last copied spine point no node is added, and
            ' that node's own tangent is replaced by the break tangent below.
            If sn.Point <> clPoint Then
                sn = New SplineNode(e1, clPoint.Clone)
                nodes.Add(sn)
            End If
            sn.IsTangentCustom = True : Vector2d.Assign(m, CType(sn.Tangent, Vector2d))
            ' The tangent point is put at the usual offset, TangentLengthFactor times the tangent
            ' from the node.
            Vector2d.Assign(sn.Point + (sn.Tangent * eSpline.lTangentLengthFactor), CType(sn.TangentPoint, Vector2d))
            ' Nodes are added in one call, so Parameterize and CreateGrips run once for the piece.
            e1.AddNodes(nodes)
            e1.Close()
            retEntities.Add(e1)

            nodes.Clear()
            e1 = New eSpline(Me.CadPanel.CurrentEntityList)
            e1.Open()
            e1.Layer = splEnt.Layer
            e1.EntityUIState = splEnt.EntityUIState
            e1.Thickness = splEnt.Thickness
            ' Tension is set after Open because its setter throws on an entity that is not open.
            e1.Tension = splEnt.Tension
            ' Create new spline to store nodes between clPoint and last spline point, inclusive
            For i0 = i1 + 1 To spnts.Count - 1
                sn = splEnt.Nodes(spnts.Item(i0))
                tsn = New SplineNode(e1, spnts.Item(i0).Clone())
                Vector2d.Assign(sn.Tangent, CType(tsn.Tangent, Vector2d))
                Vector2d.Assign(sn.TangentPoint, CType(tsn.TangentPoint, Vector2d))
                tsn.IsTangentCustom = sn.IsTangentCustom
                nodes.Add(tsn)
            Next
            ' When the break falls on spine point i1 + 1 that node starts the piece and takes the
            ' break tangent; otherwise a new start node at the break point is inserted in front.
            sn = nodes.Item(0)
            If sn.Point <> clPoint Then
                sn = New SplineNode(e1, clPoint.Clone)
                nodes.Insert(0, sn)
            End If
            ' The same tangent as on the end of the first piece, so the two pieces meet with
            ' matching direction.
            sn.IsTangentCustom = True : Vector2d.Assign(m, CType(sn.Tangent, Vector2d))
            Vector2d.Assign(sn.Point + (sn.Tangent * eSpline.lTangentLengthFactor), CType(sn.TangentPoint, Vector2d))
            e1.AddNodes(nodes)
            e1.Close()
            retEntities.Add(e1)

            Return True
        End Function
        ''' <summary>
        ''' The box is taken from boundingPoints, the spine points plus the X and Y extreme points
        ''' of each curve segment found by Parameterize, so it reaches bulges that pass beyond the
        ''' spine points.
        ''' </summary>
        Protected Friend Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)
            Dim spEnt As eSpline = CType(e, eSpline)
            MainClassLibrary.BoundingBox.CalculateExtents(spEnt.BoundingBox, New IEnumerable(Of Vector2d)() {spEnt.boundingPoints})
        End Sub
        ''' <summary>
        ''' Builds a closed eSplineShape from clones of the spine points only; tangents and custom
        ''' flags are not carried over. On failure the message from Close is prefixed, returned in
        ''' errorMsg, and the result is False.
        ''' </summary>
        Public Function CloseShape(e As eEntity, ByRef retShape As IeShape, ByRef errorMsg As String) As Boolean Implements IcCloseShape.CloseShape
            Dim spline As eSpline = CType(e, eSpline)
            Dim shp As New eSplineShape(Me.CadPanel.CurrentEntityList) : shp.Open()
            Dim pnts As New List(Of Vector2d)
            Dim count As Integer
            Dim p0 As Vector2d
            Dim i0 As Integer
            Dim p As Vector2d
            Dim msg As String
            Dim Pts As ReadOnlyList(Of Vector2d) = spline.Points
            ' When the first and last points compare equal the last one is left out so the shape
            ' does not repeat its start: five points with P0 = P4 give count = 3 and copy P0
            ' through P3.
            If Pts(0) = Pts.Last Then
                count = Pts.Count - 2
            Else
                count = Pts.Count - 1
            End If
            For i0 = 0 To count
                p0 = Pts(i0) : p = p0.Clone : pnts.Add(p)
            Next
            shp.AddPointRange(pnts)
            msg = ""
            If shp.Close(msg) Then
                retShape = shp
                Return True
            End If
            errorMsg = "Could not close spline: " & msg
            Return False
        End Function
        ''' <summary>
        ''' Cuts the spline wherever its spine segments cross a boundary and returns the pieces in
        ''' retEntities. Crossings are found on the straight segments between spine points; Break
        ''' then cuts at the point on the curve nearest to each crossing.
        ''' </summary>
        Public Function Cut(e As eEntity, boundaries As List(Of BoundarySegment), ByRef retEntities As List(Of eEntity)) As Boolean Implements IcCut.Cut
            Dim splEnt As eSpline = CType(e, eSpline)
            Dim spnts As ReadOnlyList(Of Vector2d) = splEnt.Points
            Dim cutPnts As New List(Of Vector2d)
            Dim steinerseg As New List(Of Vector2d)
            Dim cutPnt As Vector2d = Nothing
            Dim refPoints As Vector2d() = Nothing
            Dim bdry As BoundarySegment
            Dim comparer As New Vector2d.LinearComparer
            Dim i0 As Integer
            Dim i1 As Integer
            Dim eFirst As eSpline
            Dim pt As Vector2d
            ' Crossings are gathered per spine segment and sorted along it before being appended,
            ' so steinerseg lists them in order from the start of the spline to its end.
            For i0 = 0 To spnts.Count - 2
                For Each bdry In boundaries
                    Select Case bdry.SegmentType
                        Case BoundarySegment.TypeEnum.Arc
                            If Vector2d.Intersection(spnts(i0), spnts(i0 + 1), OnSegmentOptionEnum.IncludingEnds, bdry.Point0, bdry.Radius, bdry.StartAngle, bdry.SweepAngle, OnSegmentOptionEnum.IncludingEnds, refPoints) = IntersectionResult.Point Then
                                cutPnts.AddRange(refPoints)
                            End If
                        Case BoundarySegment.TypeEnum.Circle
                            If Vector2d.Intersection(spnts(i0), spnts(i0 + 1), bdry.Point0, bdry.Radius, OnSegmentOptionEnum.IncludingEnds, refPoints) = IntersectionResult.Point Then
                                cutPnts.AddRange(refPoints)
                            End If
                        Case BoundarySegment.TypeEnum.Line
                            If Vector2d.Intersection(spnts(i0), spnts(i0 + 1), OnSegmentOptionEnum.IncludingEnds, bdry.Point0, bdry.Point1, OnSegmentOptionEnum.IncludingEnds, cutPnt) = IntersectionResult.Point Then
                                cutPnts.Add(cutPnt)
                            End If
                    End Select
                Next
                If cutPnts.Count > 0 Then
                    comparer.Reset(spnts(i0), spnts(i0 + 1))
                    cutPnts.SortStacked(comparer)
                End If
                steinerseg.AddRange(cutPnts)
                cutPnts.Clear()
            Next
            ' With no crossing nothing is cut and retEntities is left untouched.
            If steinerseg.Count = 0 Then Return False
            ' The original spline seeds the list; each successful Break appends its two pieces at
            ' the end, and the entity it broke is then removed.
            retEntities.Add(splEnt)
            i1 = 0
            Do While i1 < steinerseg.Count
                pt = steinerseg.Item(i1)
                i0 = 0
                Do While i0 < retEntities.Count
                    eFirst = CType(retEntities(i0), eSpline)
                    ' The pick radius of 1.0E+12 lets any entity in the list accept the point, so
                    ' only Break's end-point check rejects it; the first entity that accepts
                    ' consumes the point, and the next point is tried against the following
                    ' entities.
                    If Break(eFirst, pt, 1.0E+12, retEntities) Then
                        retEntities.RemoveAt(i0)
                        i1 += 1 : If i1 >= steinerseg.Count Then
                            Exit Do
                        End If
                        pt = steinerseg.Item(i1)
                    End If
                    i0 += 1
                Loop
                i1 += 1
            Loop
            Return True
        End Function
        ''' <summary>
        ''' When the entity is drawn as selected, draws a line from each spine point to its tangent
        ''' point with a translucent copy of the line pen; then, in a vector context, strokes the
        ''' fence polyline, writes the handle and custom tag along the first fence segment and draws
        ''' the displayed items.
        ''' </summary>
        Public Overrides Sub DrawClassSpecific(e As IeEntity, ByVal args As DrawArgs)
            Dim spl As eSpline = CType(e, eSpline)
            Dim pnts As ReadOnlyList(Of Vector2d) = spl.Points
            ' A clone is used so changing its alpha leaves args.LinePen as it was; the clone is
            ' disposed at the end.
            Dim tangentPen As Pen = CType(args.LinePen.Clone, Pen)
            ' Draw tangent points and lines
            If args.ShouldDrawSelected(e) Then
                ' TangentOpacity runs from 0 to 10 and is scaled to an alpha of 0 to 255: the
                ' default 1.0 gives 25.5, which CInt rounds to 26.
                tangentPen.Color = System.Drawing.Color.FromArgb(CInt(eSpline.lTangentOpacity / 10 * 255), tangentPen.Color)
                Dim p0 As PointF
                Dim p1 As PointF
                Dim i0 As Integer
                For i0 = 0 To pnts.Count - 1
                    p0 = args.TransformPCS.ToPCS(pnts(i0))
                    p1 = args.TransformPCS.ToPCS(CType(spl.Nodes(pnts(i0)).TangentPoint, Vector2d))
                    args.Graphics.DrawLine(tangentPen, p0, p1)
                Next
            End If
            ' Draw spline
            If (args.GraphicsContext And GraphicsContextEnum.Vector) <> 0 Then
                ' Create graphics path
                Dim gp As New GraphicsPath
                AddToPath(e, gp, args.TransformPCS)

                ' Adjust pen width
                TormeVex.Layer.SetPenWidth(args.LinePen, Math.Max(args.LinePen.Width, args.TransformPCS.ToPCS(spl.Thickness)))
                ' The pen was just widened to the entity's thickness in panel units when that
                ' exceeds its current width; this changes args.LinePen itself.
                args.Graphics.DrawPath(args.LinePen, gp)
                gp.Dispose()

                ' Draw handle and custom tag
                If spl.lFencePoints IsNot Nothing AndAlso spl.lFencePoints.Count > 1 Then
                    ' The text uses the first two fence points as its baseline, which is why the
                    ' block above requires more than one fence point.
                    If e.DisplayHandle Then
                        TextStyle.DrawText(spl, "h" & spl.Handle.ToString(), Me.CadPanel.TextStyleDictionary.GeometricalProperties, spl.lFencePoints.Item(0), spl.lFencePoints.Item(1), args, MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars)
                    End If
                    If e.CustomTag <> "" Then
                        TextStyle.DrawText(e, e.CustomTag, Me.CadPanel.TextStyleDictionary.GeometricalProperties, spl.lFencePoints.Item(0), spl.lFencePoints.Item(1), args, MainClassLibrary.TextRenderer.RenderModeEnum.Default)
                    End If
                End If

                ' Displayed Items
                eLinearEntity.DrawDisplayedItems(CType(e, IeLinear), args)
            End If
            tangentPen.Dispose()
        End Sub
        ''' <summary>
        ''' Replaces the spline by an ePolyline through its fence points, so the result keeps the
        ''' drawn shape as straight segments but has no tangents; returns False when the polyline
        ''' does not close.
        ''' </summary>
        Public Function Explode(entity As eEntity, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcExplode.Explode
            Dim Spl As eSpline = CType(entity, eSpline)
            Dim pts As ReadOnlyList(Of Vector2d) = Spl.FencePoints
            Dim gp As New GraphicsPath
            Dim pl As New ePolyline(Me.CadPanel.CurrentEntityList)
            pl.Open() : eEntity.AssignPartial(entity, pl) : pl.AddPointRange(Spl.FencePoints)
            If pl.Close() Then retEntities.Add(pl) : Return True
            Return False
        End Function
        ''' <summary>
        ''' Scans the fence segments for the point nearest to point and returns it, reporting the
        ''' fence segment index and, through GetSegmentIndex, the spine segment that contains it.
        ''' With fewer than two fence points the loop does not run, Nothing is returned and
        ''' fenceSegmentIndex keeps the caller's value.
        ''' </summary>
        Public Function GetClosestPointOnCurve(e As eEntity, point As Vector2d, ByRef fenceSegmentIndex As Integer, ByRef spineSegmentIndex As Integer) As Vector2d
            Dim d As Double
            Dim mind As Double
            Dim clpt As Vector2d
            Dim i0 As Integer
            Dim Spl As eSpline = CType(e, eSpline)
            Dim Fp As ReadOnlyList(Of Vector2d) = Spl.FencePoints
            Dim retPoint As Vector2d = Nothing
            ' bIsMinimum forces the first segment to be taken, so mind needs no starting value.
            Dim bIsMinimum As Boolean = True
            For i0 = 0 To Fp.Count - 2
                clpt = Vector2d.Nearest(point, Fp(i0), Fp(i0 + 1), OnSegmentOptionEnum.IncludingEnds)
                d = Vector2d.Distance(clpt, point)
                If bIsMinimum OrElse d < mind Then
                    mind = d
                    fenceSegmentIndex = i0
                    retPoint = clpt : bIsMinimum = False
                End If
            Next
            spineSegmentIndex = eSpline.GetSegmentIndex(Spl, fenceSegmentIndex)
            Return retPoint
        End Function
        ''' <summary>
        ''' Offers lines along the end tangents for extension: at the start, the line from Point +
        ''' Tangent to the first point. A two-point spline gets only that line, marked BothWays;
        ''' longer splines get it marked OneWay plus the line from Point - Tangent to the last
        ''' point, also OneWay.
        ''' </summary>
        Public Sub GetExtendableSegments(e As eEntity, segments As List(Of eEntity.ExtentableSegment)) Implements IcExtend.GetExtendableSegments
            Dim spl As eSpline = CType(e, eSpline)
            Dim Nd As SplineNode
            Dim allow As eEntity.ExtentableSegment.ExtendAllowedEnum
            If spl.Points.Count = 2 Then
                allow = eEntity.ExtentableSegment.ExtendAllowedEnum.BothWays
            Else
                allow = eEntity.ExtentableSegment.ExtendAllowedEnum.OneWay
            End If
            Nd = spl.Nodes(spl.Points(0))
            segments.Add(eEntity.ExtentableSegment.NewLineSegment(spl, Nd.Point + Nd.Tangent, Nd.Point, allow))
            If spl.Points.Count > 2 Then
                Nd = spl.Nodes(spl.Points.Last)
                segments.Add(eEntity.ExtentableSegment.NewLineSegment(spl, Nd.Point - Nd.Tangent, Nd.Point, eEntity.ExtentableSegment.ExtendAllowedEnum.OneWay))
            End If
        End Sub
        Public Overrides Function GetNew(eLst As EntityList) As eEntity
            Return New eSpline(eLst)
        End Function
        ''' <summary>
        ''' Each fence segment becomes a line boundary, so other entities trim or extend against the
        ''' drawn curve; sc is not used.
        ''' </summary>
        Public Function GetAllBoundaries(ByVal e As eEntity, ByVal sc As SelectionContext) As List(Of BoundarySegment) Implements IcBoundary.GetAllBoundaries
            Dim spl As eSpline = CType(e, eSpline)
            Dim boundaries As New List(Of BoundarySegment) : Dim pnts As ReadOnlyList(Of Vector2d) = spl.FencePoints
            Dim i0 As Integer
            For i0 = 0 To pnts.Count - 2
                boundaries.Add(BoundarySegment.NewLineSegment(e, pnts(i0), pnts(i0 + 1), OnSegmentOptionEnum.IncludingEnds))
            Next
            Return boundaries
        End Function
        ''' <summary>
        ''' Builds a new spline whose spine points are the original spine points moved distance to
        ''' the side where point lies; the new curve is derived from automatic tangents, so custom
        ''' tangents are not kept.
        ''' </summary>
        Public Function GetOffsetClone(e As eEntity, point As Vector2d, distance As Double) As eEntity Implements IcOffset.GetOffsetClone
            If distance <= 0 Then Throw New Exception("distance must be > 0")

            Dim c As Double
            Dim isect As Boolean
            Dim j As Integer

            Dim Pts As List(Of Vector2d) = New List(Of Vector2d) : Dim i As Integer
            Dim p0 As Vector2d 'First point of the first segment
            Dim p1 As Vector2d 'Second point of the first segment
            Dim p2 As Vector2d 'The intersection point
            Dim p3 As Vector2d 'First point of the second segment
            Dim p4 As Vector2d 'Second point of the second segment
            Dim op As Vector2d 'The offset vector
            Dim spl As eSpline = CType(e, eSpline)
            Dim sPnts As ReadOnlyList(Of Vector2d) = spl.Points
            ' The side comes from the sign of the z component of the cross product of the nearest
            ' spine segment with the vector from its start to point; it is zero when point lies on
            ' that segment's line, which leaves every point where it is.
            Dim idx As Integer = spl.GetClosestSegment(point)
            Dim ln0 As Vector2d = sPnts(idx + 1) - sPnts(idx)
            Dim ln1 As Vector2d = point - sPnts(idx)
            Dim sign As Short = Math.Sign(Vector2d.Cross(ln0, ln1)(2))
            Dim count As Integer = sPnts.Count
            ' The first point moves perpendicular to its single segment.
            op = sign * distance * Vector2d.GetRotated90(Vector2d.UnitVector(sPnts(1) - sPnts(0)), False)
            Pts.Add(sPnts(0) + op)
            ' Interior points move along the bisector of their two segments. Cross(op, ln0) is the
            ' sine of the half-angle, so the move is distance divided by it: at a right-angle
            ' corner the sine is about 0.707 and the point moves about 1.414 times distance,
            ' keeping both offset segments distance away.
            For i = 1 To count - 2
                ln0 = Vector2d.UnitVector(sPnts(i - 1) - sPnts(i))
                ln1 = Vector2d.UnitVector(sPnts(i + 1) - sPnts(i))
                c = Vector2d.Dot(ln0, ln1)
                ' Collinear neighbours leave no bisector, so the perpendicular of ln0 is used; ln0
                ' points backward along the spline, hence the negated sign.
                If Math.Abs(c) = 1.0 Then
                    op = Vector2d.GetRotated90(ln0, False)
                    c = -sign * distance
                Else
                    op = Vector2d.UnitVector(ln0 + ln1)
                    c = sign * distance / Vector2d.Cross(op, ln0)(2)
                End If
                Pts.Add(sPnts(i) + c * op)
            Next
            ' After the loop i equals count - 1, the index of the last point, also when count is 2
            ' and the loop body never ran.
            op = sign * distance * Vector2d.GetRotated90(Vector2d.UnitVector(sPnts(i) - sPnts(i - 1)), False)
            Pts.Add(sPnts(i) + op)

            ' Removes loops formed where the offset of a tight bend crosses itself: when segment
            ' Pts(i-1) to Pts(i) crosses a later segment, the points between are replaced by the
            ' crossing point. Ends are excluded so neighbouring segments that share a point do not
            ' count as crossing.
            p2 = Nothing : p0 = Pts(0)
            i = 1
            Do While i < Pts.Count - 1
                p1 = Pts(i) : p3 = p1
                j = i + 1
                isect = False
                Do While j < Pts.Count And Not isect
                    p4 = Pts(j)
                    If Vector2d.Intersection(p0, p1, OnSegmentOptionEnum.ExcludingEnds, p3, p4, OnSegmentOptionEnum.ExcludingEnds, p2) = IntersectionResult.Point Then
                        Pts.RemoveRange(i, j - i)
                        Pts.Insert(i, p2)
                        p1 = p2
                        isect = True
                    End If
                    p3 = p4
                    j += 1
                Loop
                p0 = p1
                i += 1
            Loop
            Dim el As New eSpline(spl.EntityList)
            el.Open() : eEntity.AssignPartial(spl, el) : el.AddPointRange(Pts) : el.Close()
            Return el
        End Function
        Public Sub New(cp As CadPanel)
            MyBase.New(cp, "Spline")
        End Sub
        ''' <summary>
        ''' Mirrors AddValidationHandlers; the node is looked up by the point, so callers remove
        ''' handlers before removing the node, as ClearPoints and RemovePoint do.
        ''' </summary>
        Public Overrides Sub RemoveValidationHandlers(ByVal e As eEntity, ByVal item As IValidation)
            MyBase.RemoveValidationHandlers(e, item)
            Dim Spl As eSpline = CType(e, eSpline)
            Dim v As Vector2d = CType(item, Vector2d)
            Dim nd As SplineNode = Spl.Nodes(v)
            RemoveHandler v.Validated, AddressOf Spl.Point_Validated
            RemoveHandler nd.TangentPoint.Validated, AddressOf Spl.TangentPoint_Validated
        End Sub
        ''' <summary>
        ''' Crossing-line selection: true as soon as a fence segment intersects the segment from
        ''' point0 to point1.
        ''' </summary>
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
            Dim Pl As eSpline = CType(e, eSpline)
            Dim Fp As ReadOnlyList(Of Vector2d) = Pl.FencePoints
            Dim i0 As Integer
            For i0 = 0 To Fp.Count - 2
                If Vector2d.Intersection(Fp.Item(i0), Fp.Item(i0 + 1), OnSegmentOptionEnum.IncludingEnds, point0, point1, OnSegmentOptionEnum.IncludingEnds) = IntersectionResult.Point Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Pick selection against the fence segments; the spline's thickness is passed to OnSegment
        ''' together with the pick radius.
        ''' </summary>
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As Boolean
            Dim Pl As eSpline = CType(e, eSpline)
            Dim Fp As ReadOnlyList(Of Vector2d) = Pl.FencePoints
            Dim i0 As Integer
            For i0 = 0 To Fp.Count - 2
                If Vector2d.OnSegment(point, Fp.Item(i0), Fp.Item(i0 + 1), Pl.lThickness, 0, Nothing, radius) Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Window or crossing box selection is judged on the fence points alone.
        ''' </summary>
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean
            Dim Spl As eSpline = CType(e, eSpline)
            Return Box.Contains(b, Spl.FencePoints.ToArray, crossing)
        End Function
        ''' <summary>
        ''' Snaps only when the nearest fence segment lies within sc.PickRadius; it then adds
        ''' SnapSets for the flags it supports and returns True even when no flag produced one.
        ''' Center and Midpoint add nothing.
        ''' </summary>
        Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
            Dim d As Double
            Dim minDistance As Double
            Dim i0 As Integer
            Dim minSegIdx As Integer
            Dim pStack As Vector2d()
            Dim lSegIdx As Integer
            Dim returnPoint As Vector2d
            Dim bMinFound As Boolean
            Dim sfg As SnapFlagsEnum
            Dim snapPoint As Vector2d
            Dim pnts As ReadOnlyList(Of Vector2d)
            Dim spline As eSpline = CType(e, eSpline)
            returnPoint = Nothing : pStack = Nothing
            pnts = spline.FencePoints
            snapPoint = Nothing
            ' While the spline is open the search stops at fence segment FencePointLimit, which
            ' Parameterize sets to the fence index just before spine point n - 3; otherwise every
            ' fence segment is searched. A negative limit, such as the initial -1, ends the snap
            ' with False.
            If spline.IsOpen Then
                lSegIdx = spline.FencePointLimit
            Else
                lSegIdx = pnts.Count - 2
            End If
            If lSegIdx < 0 Then Return False
            For i0 = 0 To lSegIdx
                ' snapPoint keeps a clone of the nearest point because returnPoint is written
                ' again on each call.
                d = Vector2d.Distance(sc.PointToConstrain, pnts(i0), pnts(i0 + 1), OnSegmentOptionEnum.IncludingEnds, returnPoint)
                If i0 = 0 OrElse d < minDistance Then
                    minDistance = d
                    minSegIdx = i0
                    snapPoint = returnPoint.Clone
                End If
            Next
            bMinFound = minDistance <= sc.PickRadius
            If Not bMinFound Then Return False
            i0 = minSegIdx : returnPoint = snapPoint
            ' snapPoint is a fresh clone for each flag, so SnapSets added earlier are not altered
            ' by later flags.
            For Each sfg In sc.FlagsList
                snapPoint = sc.PointToConstrain.Clone
                Select Case sfg
                    Case SnapFlagsEnum.Center
                        ' do nothing
                    Case SnapFlagsEnum.EndPoint
                        ' EndPoint snaps to the nearest spine point, interior ones included.
                        Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, spline.Points.ToArray), snapPoint)
                        sc.SnapSets.Add(New SnapSet(sc, sfg, snapPoint, spline))
                    Case SnapFlagsEnum.Insertion
                        ' Centroid snaps exist only while geometric properties are
                        ' auto-calculated; when both centroids are displayed the nearer one is
                        ' used.
                        If Not spline.AutoCalcProperties Then Continue For
                        If spline.DisplayCentroidPlastic AndAlso spline.DisplayCentroid Then
                            Dim pt As Vector2d = Vector2d.Closest(sc.PointToConstrain, spline.Centroid, spline.CentroidPlastic)
                            Vector2d.Assign(pt, snapPoint)
                        ElseIf spline.DisplayCentroidPlastic Then
                            Vector2d.Assign(spline.CentroidPlastic, snapPoint)
                        Else
                            Vector2d.Assign(spline.Centroid, snapPoint)
                        End If
                        sc.SnapSets.Add(New SnapSet(sc, sfg, snapPoint, spline))
                    Case SnapFlagsEnum.Midpoint
                        ' do nothing
                    Case SnapFlagsEnum.Nearest
                        Vector2d.Assign(returnPoint, snapPoint)
                        sc.SnapSets.Add(New SnapSet(sc, sfg, snapPoint, spline))
                    Case SnapFlagsEnum.Perpendicular
                        ' Perpendicular snaps go to fence points whose distance from the base
                        ' point is a local minimum or maximum: (d1 - d0) * (d1 - d2) > 0 when the
                        ' middle distance is below both neighbours or above both. Example:
                        ' distances 5, 3, 4 give (3 - 5) * (3 - 4) = 2, so the middle point snaps.
                        ' The first pass loads points 0 to 2; later passes shift the window, and
                        ' indices at or past lSegIdx wrap back by lSegIdx.
                        If sc.BasePoint IsNot Nothing Then
                            Dim j0 As Integer
                            Dim d0 As Double
                            Dim d1 As Double
                            Dim d2 As Double
                            Dim pnt As Vector2d
                            For j0 = 0 To lSegIdx - 3
                                If j0 = 0 Then _
                                    pnt = pnts.Item(1) : d0 = Vector2d.Distance(sc.BasePoint, pnts.Item(0)) : d1 = Vector2d.Distance(sc.BasePoint, pnts.Item(1)) : d2 = Vector2d.Distance(sc.BasePoint, pnts.Item(2))
                                If (d1 - d0) * (d1 - d2) > 0.0R AndAlso Not Vector2d.Eq(pnt, sc.BasePoint) Then
                                    sc.SnapSets.Add(New SnapSet(sc, sfg, pnt, spline))
                                End If
                                d0 = d1 : d1 = d2
                                If j0 + 2 >= lSegIdx Then
                                    d2 = Vector2d.Distance(sc.BasePoint, pnts.Item(j0 + 2 - lSegIdx))
                                Else
                                    d2 = Vector2d.Distance(sc.BasePoint, pnts.Item(j0 + 3))
                                End If
                                If (j0 + 1 >= lSegIdx) Then
                                    pnt = pnts.Item(j0 + 1 - lSegIdx)
                                Else
                                    pnt = pnts.Item(j0 + 2)
                                End If
                            Next
                        End If
                    Case SnapFlagsEnum.Intersection
                        Dim j0 As Integer
                        ' The first intersection snap only records this nearest fence segment in
                        ' IntersectionArgs as a line; a later snap against another entity
                        ' intersects with that stored segment.
                        If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
                            sc.IntersectionArgs.SetLineArgs(sc, spline, returnPoint, pnts(i0), pnts(i0 + 1), OnSegmentOptionEnum.IncludingEnds)
                        Else
                            For j0 = 0 To lSegIdx
                                Select Case sc.IntersectionArgs.SegmentType
                                    Case IntersectionArgs.SegmentTypeEnum.Arc
                                        If Vector2d.Intersection(pnts(j0), pnts(j0 + 1), OnSegmentOptionEnum.IncludingEnds, sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle, sc.IntersectionArgs.OnSegmentOption, pStack) = IntersectionResult.Point Then
                                            Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, pStack), snapPoint)
                                            sc.SnapSets.Add(New SnapSet(sc, sfg, snapPoint, spline))
                                        End If
                                    Case IntersectionArgs.SegmentTypeEnum.Circle
                                        If Vector2d.Intersection(pnts(j0), pnts(j0 + 1), sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, OnSegmentOptionEnum.IncludingEnds, pStack) = IntersectionResult.Point Then
                                            Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, pStack), snapPoint)
                                            sc.SnapSets.Add(New SnapSet(sc, sfg, snapPoint, spline))
                                        End If
                                    ' The IsNot tests compare object identity, so a stored line
                                    ' that reuses this spline's own fence point objects is not
                                    ' intersected with the segments that share them.
                                    Case IntersectionArgs.SegmentTypeEnum.Line
                                        ' the check above occurs so polyline 'e' may be intersected (may be centerline of WALL)
                                        If sc.IntersectionArgs.Point0 IsNot pnts(j0) AndAlso sc.IntersectionArgs.Point0 IsNot pnts(j0 + 1) AndAlso _
                                            sc.IntersectionArgs.Point1 IsNot pnts(j0) AndAlso sc.IntersectionArgs.Point1 IsNot pnts(j0 + 1) AndAlso _
                                            Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption, pnts(j0), pnts(j0 + 1), OnSegmentOptionEnum.IncludingEnds, snapPoint) = IntersectionResult.Point Then
                                            sc.SnapSets.Add(New SnapSet(sc, sfg, snapPoint, spline))
                                        End If
                                End Select
                            Next
                        End If

                End Select
            Next

            Return True
        End Function
        ''' <summary>
        ''' Trims away the part of the spline picked by selector s between the boundary crossings
        ''' around it. Crossings with boundaries and with the selector are collected per fence
        ''' segment, tagged Boundary or Selection and sorted along the segment; the spline is broken
        ''' at the boundary points next to selection points, and pieces the selector still hits are
        ''' dropped from retEntities.
        ''' </summary>
        Public Function Trim(e As eEntity, boundaries As List(Of BoundarySegment), s As sSelector, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcTrim.Trim
            Dim isContour As Boolean
            Dim i0 As Integer
            Dim firstCP As TrimControlPoint = Nothing
            Dim splEnt As eSpline = CType(e, eSpline)
            Dim spnts As ReadOnlyList(Of Vector2d) = splEnt.FencePoints
            Dim refPoints As Vector2d() = Nothing
            Dim isectPoints As New List(Of Vector2d)
            Dim trimPnts As New List(Of Vector2d)
            Dim pointStack As New List(Of Vector2d)
            Dim trimStack As New List(Of Vector2d)
            Dim bdry As BoundarySegment
            Dim boxSlctr As sWindowBox
            Dim lineSlctr As sCrossingLine
            Dim pntSlctr As sPickPoint
            Dim comparer As New Vector2d.LinearComparer
            Dim i1 As Integer
            Dim eFirst As eEntity
            Dim pt As Vector2d = Nothing
            Dim cp As TrimControlPoint
            For i0 = 0 To spnts.Count - 2
                For Each bdry In boundaries
                    Select Case bdry.SegmentType
                        Case BoundarySegment.TypeEnum.Arc
                            If Vector2d.Intersection(spnts(i0), spnts(i0 + 1), OnSegmentOptionEnum.IncludingEnds, bdry.Point0, bdry.Radius, bdry.StartAngle, bdry.SweepAngle, OnSegmentOptionEnum.IncludingEnds, refPoints) = IntersectionResult.Point Then
                                TrimControlPoint.AddNewToList(refPoints, TrimControlPoint.CodeEnum.Boundary, trimStack)
                            End If
                        Case BoundarySegment.TypeEnum.Circle
                            If Vector2d.Intersection(spnts(i0), spnts(i0 + 1), bdry.Point0, bdry.Radius, OnSegmentOptionEnum.IncludingEnds, refPoints) = IntersectionResult.Point Then
                                TrimControlPoint.AddNewToList(refPoints, TrimControlPoint.CodeEnum.Boundary, trimStack)
                            End If
                        Case BoundarySegment.TypeEnum.Line
                            If Vector2d.Intersection(spnts(i0), spnts(i0 + 1), OnSegmentOptionEnum.IncludingEnds, bdry.Point0, bdry.Point1, OnSegmentOptionEnum.IncludingEnds, pt) = IntersectionResult.Point Then
                                TrimControlPoint.AddNewToList(pt, TrimControlPoint.CodeEnum.Boundary, trimStack)
                            End If
                    End Select
                Next
                Select Case s.SelectorType
                    Case SelectorTypeEnum.Box
                        boxSlctr = CType(s, sWindowBox)
                        If Box.Intersects(boxSlctr, spnts(i0), spnts.Item(i0 + 1), pointStack) Then
                            TrimControlPoint.AddNewToList(pointStack, TrimControlPoint.CodeEnum.Selection, trimStack)
                            pointStack.Clear()
                        End If
                    Case SelectorTypeEnum.Line
                        lineSlctr = CType(s, sCrossingLine)
                        If Vector2d.Intersection(lineSlctr.Point0, lineSlctr.Point1, OnSegmentOptionEnum.IncludingEnds, spnts.Item(i0), spnts.Item(i0 + 1), OnSegmentOptionEnum.IncludingEnds, pt) = IntersectionResult.Point Then
                            TrimControlPoint.AddNewToList(pt, TrimControlPoint.CodeEnum.Selection, trimStack)
                        End If
                    Case SelectorTypeEnum.Point
                        pntSlctr = CType(s, sPickPoint)
                        If Vector2d.OnSegment(pntSlctr.PointWCS, spnts.Item(i0), spnts.Item(i0 + 1), pt, Me.CadPanel.CursorCP.PickZoneRadiusWCS) Then
                            TrimControlPoint.AddNewToList(pt, TrimControlPoint.CodeEnum.Selection, trimStack)
                        End If
                End Select
                ' Sorting per segment keeps isectPoints ordered from the start of the curve to its
                ' end, which the bracketing pass below relies on.
                If trimStack.Count > 0 Then
                    comparer.Reset(spnts(i0), spnts(i0 + 1))
                    trimStack.SortStacked(comparer)
                    isectPoints.AddRange(trimStack)
                    trimStack.Clear()
                End If
            Next
            If isectPoints.Count = 0 Then Return False
            cp = Nothing
            ' Keeps the Boundary point just before a run of Selection points and the first
            ' Boundary point after it. For B1, S, B2 the trim points are B1 and B2; for B1, B2, S
            ' only B2, because firstCP is overwritten until a selection appears.
            For i1 = 0 To isectPoints.Count - 1
                cp = CType(isectPoints(i1), TrimControlPoint)
                If cp.Code = TrimControlPoint.CodeEnum.Boundary Then
                    If isContour Then
                        trimPnts.Add(cp.Clone)
                    Else
                        firstCP = cp
                    End If
                    isContour = False
                ElseIf cp.Code = TrimControlPoint.CodeEnum.Selection Then
                    If firstCP IsNot Nothing Then
                        trimPnts.Add(firstCP.Clone)
                        firstCP = Nothing
                    End If
                    isContour = True
                End If
            Next
            ' No boundary next to a selection means there is nothing to trim.
            If trimPnts.Count = 0 Then Return False
            retEntities.Add(splEnt)
            i1 = 0
            Do While i1 < trimPnts.Count
                pt = trimPnts.Item(i1)
                i0 = 0
                Do While i0 < retEntities.Count
                    eFirst = retEntities(i0)
                    ' The same break loop as in Cut: the huge pick radius lets any piece take the
                    ' point.
                    If Break(eFirst, pt, 1.0E+12, retEntities) Then
                        retEntities.RemoveAt(i0)
                        i1 += 1 : If i1 >= trimPnts.Count Then
                            Exit Do
                        End If
                        pt = trimPnts.Item(i1)
                    End If
                    i0 += 1
                Loop
                i1 += 1
            Loop
            ' Pieces the selector still hits are removed; the index advances only when a piece is
            ' kept.
            i0 = 0
            Do While i0 < retEntities.Count
                eFirst = retEntities.Item(i0)
                Select Case s.SelectorType
                    Case SelectorTypeEnum.Box
                        boxSlctr = CType(s, sWindowBox)
                        If Selects(eFirst, boxSlctr, True) Then
                            retEntities.RemoveAt(i0)
                        Else
                            i0 += 1
                        End If
                    Case SelectorTypeEnum.Line
                        lineSlctr = CType(s, sCrossingLine)
                        If Selects(eFirst, lineSlctr.Point0, lineSlctr.Point1) Then
                            retEntities.RemoveAt(i0)
                        Else
                            i0 += 1
                        End If
                    Case SelectorTypeEnum.Point
                        pntSlctr = CType(s, sPickPoint)
                        If Selects(eFirst, pntSlctr.PointWCS, Me.CadPanel.CursorCP.PickZoneRadiusWCS) Then
                            retEntities.RemoveAt(i0)
                        Else
                            i0 += 1
                        End If
                End Select
            Loop
            Return True
        End Function
#End Region 'Methods

#Region "IO"
        ''' <summary>
        ''' Names of the properties handled by the shared property IO, alongside the node block
        ''' written below.
        ''' </summary>
        Private Shared lIOPropertyNames() As String = {"Tension", "Thickness", "AutoCalcProperties", "DisplayCentroid", "DisplayCentroidPlastic", "DisplayProperties"}
        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property
        ''' <summary>
        ''' Splines report no class-specific dependencies.
        ''' </summary>
        Protected Friend Overrides Sub GetClassSpecificDependecies(ByVal e As IeEntity, ByRef dependencyList As DependencyList)
        End Sub
        ''' <summary>
        ''' Reads the block that WriteClassSpecificData writes: a PointCount assignment, then one
        ''' line per node with point, custom flag and tangent separated by semicolons. Tangent
        ''' points are not stored; each is rebuilt at point plus TangentLengthFactor times the
        ''' tangent, using the factor in effect at load time. AddNodes requires e to be open.
        ''' </summary>
        Protected Friend Overrides Function ReadClassSpecificData(ByVal e As IeEntity, ByVal tr As MainClassLibrary.IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            Dim Spl As eSpline = CType(e, eSpline)
            Dim n As Integer = Integer.Parse(MainClassLibrary.Reflection.ParseAssignmentString(tr.ReadLine))
            Dim Sn As SplineNode
            tr.ReadBlankLines()
            Dim nodes As New List(Of SplineNode)
            Dim sv As String()
            Dim i0 As Integer
            For i0 = 0 To n - 1
                sv = tr.ReadLine.Split(";"c)
                Sn = New SplineNode(e, Vector2d.Parse(sv(0)))
                Sn.IsTangentCustom = Boolean.Parse(sv(1))
                Vector2d.Assign(VectorBase.ConvertFrom(sv(2).Trim), Sn.Tangent)
                Vector2d.Assign((eSpline.lTangentLengthFactor * CType(Sn.Tangent, Vector2d)) + CType(Sn.Point, Vector2d), CType(Sn.TangentPoint, Vector2d))
                nodes.Add(Sn)
            Next
            Spl.AddNodes(nodes)
            Return True
        End Function
        ''' <summary>
        ''' Writes the node count, a header line, then Point; IsTangentCustom; Tangent for each
        ''' spine point in order.
        ''' </summary>
        Protected Friend Overrides Sub WriteClassSpecificData(ByVal e As IeEntity, ByVal tw As System.IO.TextWriter, ByVal ioContext As IOContextEnum)
            Dim Spl As eSpline = CType(e, eSpline)
            Dim i0 As Integer
            tw.WriteLine("PointCount = " & Spl.Points.Count.ToString)
            tw.WriteLine("Point; IsTangentCustom; Tangent")
            For i0 = 0 To Spl.Points.Count - 1
                Dim Sn As SplineNode = Spl.Nodes(Spl.Points.Item(i0))
                tw.WriteLine(Spl.Points.Item(i0).ToString & "; " & Sn.IsTangentCustom.ToString & "; " & CType(Sn.Tangent, Vector2d).ToString)
            Next
        End Sub
#End Region 'IO

#Region "Transform"
        ''' <summary>
        ''' Clearing SkipParameterization runs Parameterize in its setter, so the spline is rebuilt
        ''' once after the transform.
        ''' </summary>
        Protected Friend Overrides Sub PostTransform(ByVal transformType As eEntity.TransformTypeEnum, ByVal child As IeEntity, Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)
            Dim spl As eSpline = CType(child, eSpline)
            spl.SkipParameterization = False
        End Sub
        ''' <summary>
        ''' Set before the grips move so validation of each moved point does not re-parameterize
        ''' between moves.
        ''' </summary>
        Protected Friend Overrides Sub PreTransform(ByVal transformType As eEntity.TransformTypeEnum, ByVal child As IeEntity, Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)
            Dim Spl As eSpline = CType(child, eSpline)
            Spl.SkipParameterization = True
        End Sub
        ''' <summary>
        ''' Moves the grips, which cover both spine points and tangent points, by the matrix or its
        ''' inverse with validation off so Point_Validated and TangentPoint_Validated stay silent,
        ''' and scales thickness by the same factor. Custom tangents are then recovered from their
        ''' moved tangent points, so a rotation turns them too; clearing SkipParameterization
        ''' rebuilds automatic tangents and fence points once.
        ''' </summary>
        Public Overrides Sub Transform(ByVal e As IeEntity, ByVal tp As TransformProvider, ByVal inverse As Boolean, ByVal annoMetaScale As Double)
            Dim spl As eSpline = CType(e, eSpline)
            spl.SkipParameterization = True
            Dim gp As Grip
            For Each gp In e.Grips
                gp.GrippedPoint.CausesValidation = False
            Next
            If inverse Then
                Grip.Transform(e.Grips, tp.MatrixInv)
                spl.lThickness /= tp.Scale
            Else
                Grip.Transform(e.Grips, tp.Matrix)
                spl.lThickness *= tp.Scale
            End If

            For Each gp In e.Grips
                gp.GrippedPoint.CausesValidation = True
            Next
            Dim Sn As SplineNode
            For Each Sn In spl.lNodes.Values
                If Sn.IsTangentCustom Then
                    ' Example: with TangentLengthFactor 0.2, a tangent point 1 unit from its point
                    ' gives a tangent of length 5.
                    Vector2d.Assign((CType(Sn.TangentPoint, Vector2d) - Sn.Point) / eSpline.TangentLengthFactor, Sn.Tangent)
                End If
            Next
            spl.SkipParameterization = False
        End Sub
        ''' <summary>
        ''' Validation is off while the base class translates, so neither Point_Validated nor
        ''' TangentPoint_Validated runs during the move.
        ''' </summary>
        Public Overrides Sub Translate(ByVal e As IeEntity, ByVal v As MainClassLibrary.Vector2d)
            Dim spl As eSpline = CType(e, eSpline)
            Dim lgp As LinkedGrip
            For Each lgp In spl.Grips
                lgp.GrippedPoint.CausesValidation = False
            Next
            MyBase.Translate(e, v)
            For Each lgp In spl.Grips
                lgp.GrippedPoint.CausesValidation = True
            Next
        End Sub
#End Region 'Transform

    End Class
End Class
