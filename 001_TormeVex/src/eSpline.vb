' Holds the spline entity: a list of unique spine points, a SplineNode per point with its tangent,
' tangent point and custom flag, and the fence points derived from them that approximate the
' curve. Changes to the points, the tension or a point's position end in Parameterize, which fills
' automatic tangents from the neighbouring points, samples each segment as a cubic Hermite curve
' until the chord error is within tolerance, and records each spine point's fence index and the
' curve's X and Y extremes. The cSpline methods read these lists for drawing, picking and editing;
' editing members require the entity to be open.
Imports MainClassLibrary

Partial Public Class eSpline
    Inherits eLinearEntity
    Implements IeFencePointList
    Implements IeAngle

#Region "Properties"
    ''' <summary>
    ''' Fraction of a segment's length allowed as the distance between the curve and each fence
    ''' chord; see dTol in Parameterize.
    ''' </summary>
    Private Shared lDiscretezationTolerance As Double = 0.001
    ''' <summary>
    ''' Tangent line opacity on a 0 to 10 scale, turned into an alpha value when drawing.
    ''' </summary>
    Private Shared lTangentOpacity As Double = 1.0
    ''' <summary>
    ''' Ratio between a tangent point's offset and the tangent: tangent point = point + tangent
    ''' times this factor.
    ''' </summary>
    Private Shared lTangentLengthFactor As Double = 0.2
    ''' <summary>
    ''' Percent of segment length used to render spline.
    ''' </summary>
    <NumericValidationAttributes(UseRangeEnum.Both, 0.0, 0.1, True, False, False)>
    Public Shared Property DiscretezationTolerance As Double
        Get
            Return lDiscretezationTolerance
        End Get
        Set(value As Double)
            lDiscretezationTolerance = value
        End Set
    End Property

    ''' <summary>
    ''' Spine points plus the X and Y extreme points of each segment, used for the bounding box and
    ''' rebuilt by Parameterize.
    ''' </summary>
    Friend boundingPoints As New List(Of Vector2d)
    Public ReadOnly Property EntityClass As cSpline
        Get
            Return CType(MyBase.EntityClass, cSpline)
        End Get
    End Property
    ''' <summary>
    ''' Fence index set by Parameterize for snapping while open; it keeps its last value when there
    ''' are fewer than three spine points.
    ''' </summary>
    Private lFencePointLimit As Integer = -1
    Public ReadOnly Property FencePointCount As Integer Implements IeFencePointList.FencePointCount
        Get
            Return lFencePoints.Count
        End Get
    End Property
    Private ReadOnly Property FencePointLimit As Integer
        Get
            Return lFencePointLimit
        End Get
    End Property
    Private lFencePoints As New List(Of Vector2d)
    Public ReadOnly Property FencePoints As ReadOnlyList(Of Vector2d) Implements IeFencePointList.FencePoints
        Get
            Return lFencePoints.ReadOnlyList
        End Get
    End Property
    Private ReadOnly fenceSegmentMap As New Dictionary(Of Integer, Integer) ' Key = spine segment index, Value = fence segment index
    ''' <summary>
    ''' Returns Nothing for a point without a node instead of throwing as lNodes.Item would.
    ''' </summary>
    Default Friend ReadOnly Property Nodes(ByVal point As Vector2d) As SplineNode
        Get
            If lNodes.ContainsKey(point) Then
                Return lNodes(point)
            End If
            Return Nothing
        End Get
    End Property
    Friend lNodes As New Dictionary(Of Vector2d, SplineNode)
    Public ReadOnly Property PointCount As Integer Implements IePointList.PointCount
        Get
            Return lPoints.Count
        End Get
    End Property
    ''' <summary>
    ''' The unique list refuses a point already present, which AddPoint and InsertPoint report as
    ''' False.
    ''' </summary>
    Private lPoints As New UniqueList(Of Vector2d)
    Public ReadOnly Property Points As ReadOnlyList(Of Vector2d) Implements IePointList.Points
        Get
            Return lPoints.ReadOnlyList
        End Get
    End Property
    ''' <summary>
    ''' Panel-coordinate buffer for the fence points; Parameterize sizes it and AddToPath fills it
    ''' before drawing.
    ''' </summary>
    Friend PCSPoints() As PointF
    Private lSkipParameterization As Boolean
    ''' <summary>
    ''' Setting False always calls Parameterize, even when the flag was already False, so clearing
    ''' it doubles as a rebuild request.
    ''' </summary>
    Friend Property SkipParameterization As Boolean
        Get
            Return lSkipParameterization
        End Get
        Set(value As Boolean)
            lSkipParameterization = value
            If Not value Then
                Parameterize(Me)
            End If
        End Set
    End Property
    <NumericValidationAttributes(UseRangeEnum.Both, 0.0, 1.0, True, False, False)>
    Public Shared Property TangentLengthFactor As Double
        Get
            Return lTangentLengthFactor
        End Get
        Set(value As Double)
            lTangentLengthFactor = value
        End Set
    End Property
    <NumericValidationAttributes(UseRangeEnum.Both, 0.0, 10.0, False, False, False)>
    Public Shared Property TangentOpacity As Double
        Get
            Return lTangentOpacity
        End Get
        Set(value As Double)
            lTangentOpacity = value
        End Set
    End Property
    ''' <summary>
    ''' Parameterize scales automatic tangents by 1 - tension, so the default 0.5 gives half the
    ''' span between neighbours and 0.9 only a tenth, a tighter curve.
    ''' </summary>
    Private lTension As Double = 0.5
    <NumericValidationAttributes(UseRangeEnum.Both, 0.1, 0.9, False, False, False)>
    Public Property Tension As Double
        Get
            Return lTension
        End Get
        Set(value As Double)
            If Not IsOpen Then Throw New Exception("Entity not valid for editing; call 'Open' method first.")
            If value = lTension Then Exit Property
            lTension = value
            If Not lSkipParameterization Then Parameterize(Me)
        End Set
    End Property
#End Region 'Properties

#Region "Methods"
    ''' <summary>
    ''' Adopts ready-made nodes, pointing each at this entity; point and node are added before the
    ''' handlers because AddValidationHandlers looks the node up. Parameterize and CreateGrips run
    ''' once for the whole batch.
    ''' </summary>
    Friend Sub AddNodes(nodes As List(Of SplineNode))
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        If nodes Is Nothing Then Exit Sub
        If nodes.Count = 0 Then Exit Sub
        Dim node As SplineNode
        For Each node In nodes
            node.Entity = Me
            Me.lPoints.Add(node.Point)
            Me.lNodes.Add(node.Point, node)
            Me.EntityClass.AddValidationHandlers(Me, node.Point)
        Next
        OnPointListChanged()
    End Sub
    ''' <summary>
    ''' A duplicate point is refused by the unique list, returning False with no node added.
    ''' </summary>
    Public Function AddPoint(ByRef point As Vector2d) As Boolean Implements IePointList.AddPoint
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        If Not lPoints.Add(point) Then
            Return False
        End If
        Me.lNodes.Add(point, New SplineNode(Me, point))
        Me.EntityClass.AddValidationHandlers(Me, point)
        OnPointListChanged()
        Return True
    End Function
    Public Function AddPointRange(points As IList(Of Vector2d)) As Boolean Implements IePointList.AddPointRange
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        If points Is Nothing OrElse points.Count = 0 Then Return False
        ' Only the points that the list accepted get nodes and handlers.
        Dim added As UniqueList(Of Vector2d) = Me.lPoints.AddRange(points)
        If added.Count = 0 Then
            Return False
        End If
        Dim point As Vector2d
        For Each point In added
            Me.lNodes.Add(point, New SplineNode(Me, point))
        Next
        Me.EntityClass.AddValidationHandlers(Me, added)
        OnPointListChanged()
        Return True
    End Function
    ''' <summary>
    ''' Section properties come from the fence polyline with the thickness, so they follow the curve
    ''' at the current discretization tolerance.
    ''' </summary>
    Protected Overrides Sub CalculateGeometricalPropertiesInternal()
        Vector2d.CalculateGeometricalProperties(lFencePoints, lThickness, lCentroid, lLength, lArea, lIx, lIy, lIz, lSx, lSy)
        Vector2d.CalculatePlasticSectionModuli(lFencePoints, lThickness, lCentroidPlastic, lZx, lZy)
    End Sub
    Protected Overrides Sub CalculateSplitAreaProperties(ByVal axisIndex As Integer, ByVal axisOrdinate As Double, ByRef retAreas() As Double, ByRef retCentroids() As Double)
        Vector2d.CalculateSplitAreaProperties(lFencePoints, lThickness, axisIndex, axisOrdinate, retAreas, retCentroids)
    End Sub
    ''' <summary>
    ''' Needs at least two spine points and no two consecutive spine points equal at zero tolerance.
    ''' </summary>
    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        If Me.lPoints.Count < 2 Then
            msg = "Not enough points."
            Return False
        End If
        Dim i0 As Integer
        For i0 = 0 To Me.lPoints.Count - 2
            Dim p0 As Vector2d = lPoints(i0)
            Dim p1 As Vector2d = lPoints(i0 + 1)
            If Vector2d.Eq(p0, p1, 0) Then
                msg = "Zero length segment in polyline at " & p0.ToString
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Handlers are removed before the nodes are cleared since removal looks each node up by its
    ''' point.
    ''' </summary>
    Public Sub ClearPoints() Implements IePointList.ClearPoints
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        Me.EntityClass.RemoveValidationHandlers(Me, lPoints)
        Me.lPoints.Clear()
        Me.lNodes.Clear()
        OnPointListChanged()
    End Sub
    ''' <returns>The given spline as the given polyline special geometry type.</returns>
    Public Shared Function Convert(e As eSpline, tp As ePolylineSpecial.PolylineType) As ePolyline
        ' The polyline is built from clones of the spine points, not the fence points, so it runs
        ' straight between the control points. A pipe with zero thickness gets 5.0.
        Dim retPoly As ePolyline = Nothing
        Select Case tp
            Case ePolylineSpecial.PolylineType.Breakline : retPoly = New eBreakLine(e.EntityList)
            Case ePolylineSpecial.PolylineType.Cloud : retPoly = New eCloud(e.EntityList)
            Case ePolylineSpecial.PolylineType.Pipe : retPoly = New ePipe(e.EntityList)
            Case ePolylineSpecial.PolylineType.Polyline : retPoly = New ePolyline(e.EntityList)
            Case ePolylineSpecial.PolylineType.Rebar : retPoly = New eRebar(e.EntityList)
            Case ePolylineSpecial.PolylineType.Roughline : retPoly = New eRoughLine(e.EntityList)
        End Select
        retPoly.Open()
        AssignPartial(e, retPoly)
        If tp = ePolylineSpecial.PolylineType.Pipe AndAlso retPoly.Thickness = 0 Then retPoly.Thickness = 5.0
        retPoly.AddPointRange(Vector2d.GetClones(e.lPoints))
        retPoly.Close()
        Return retPoly
    End Function
    ''' <summary>
    ''' Grips 0 to n - 1 follow the spine points and grips n to 2n - 1 the tangent points; each
    ''' tangent grip is constrained by the grip of its own point. Example with three points: grip 4
    ''' moves the tangent point of point 1 and is constrained by grip 1.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
        lGrips.Clear()
        Dim gr As LinkedGrip
        Dim endOfSpineGripIndex As Integer
        Dim i0 As Integer
        For i0 = 0 To lPoints.Count - 1
            gr = New LinkedGrip(Me, endOfSpineGripIndex, lPoints(i0))
            lGrips.Add(gr)
            endOfSpineGripIndex += 1
        Next
        Dim sn As SplineNode
        Dim tgr As LinearGrip
        For i0 = 0 To lPoints.Count - 1
            sn = lNodes(lPoints(i0))
            tgr = New LinearGrip(Me, endOfSpineGripIndex, sn.TangentPoint, Me)
            tgr.Appearance = GripAppearanceEnum.RightArrow
            lGrips.Add(tgr)
            gr = lGrips.Item(i0)
            tgr.ConstrainingGrips.Add(gr)
            gr.ConstrainedGrips.Add(tgr)
            endOfSpineGripIndex += 1
        Next
        OnGripsCreated(New EventArgs)
    End Sub
    Protected Overrides Sub FindMaxFiberDistance(ByVal referencePoint As Vector2d, ByRef x As Double, ByRef y As Double, ByRef r As Double)
        Vector2d.FindMaxFiberDistance(lFencePoints, referencePoint, x, y, r)
    End Sub
    ''' <summary>
    ''' Angle of the tangent grip's position measured from its constraining point grip.
    ''' </summary>
    Public Function GetAngle(ByVal g As LinearGrip) As Double Implements IeAngle.GetAngle
        Return Vector2d.Angle(g.GrippedPoint - g.ConstrainingGrips.Item(0).GrippedPoint)
    End Function
    ''' <summary>
    ''' Works on the spine segments; returns 0 when there are fewer than two points.
    ''' </summary>
    Public Function GetClosestSegment(ByVal point As Vector2d) As Integer Implements IePointList.GetClosestSegment
        Dim sd As Double
        Dim minsd As Double
        Dim minIdx As Integer
        Dim pNear As Vector2d
        Dim i0 As Integer
        For i0 = 0 To Points.Count - 2
            pNear = Vector2d.Nearest(point, Points(i0), Points(i0 + 1), OnSegmentOptionEnum.IncludingEnds)
            sd = Vector2d.Distance(point, pNear)
            If i0 = 0 OrElse sd < minsd Then
                minsd = sd
                minIdx = i0
            End If
        Next
        Return minIdx
    End Function
    ''' <summary>
    ''' Like AddPoint but at Index; a duplicate point returns False with no node added.
    ''' </summary>
    Public Function InsertPoint(ByRef point As Vector2d, ByRef Index As Integer) As Boolean Implements IePointList.InsertPoint
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        If Not lPoints.Insert(Index, point) Then
            Return False
        End If
        Me.lNodes.Add(point, New SplineNode(Me, point))
        Me.EntityClass.AddValidationHandlers(Me, point)
        OnPointListChanged()
        Return True
    End Function
    ''' <summary>
    ''' Any validated item re-parameterizes the spline unless a transform has set
    ''' SkipParameterization.
    ''' </summary>
    Protected Overrides Sub Item_Validated(sender As Object, e As ValidatingEventArgs)
        MyBase.Item_Validated(sender, e)
        If Not lSkipParameterization Then Parameterize(Me)
    End Sub
    Public Sub New(ByVal eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cSpline)))
    End Sub
    ''' <summary>
    ''' Keeps the tangent point at point + tangent times TangentLengthFactor as the point moves, so
    ''' the tangent itself is unchanged; validation is off on the tangent point so
    ''' TangentPoint_Validated does not treat the move as an edit.
    ''' </summary>
    Friend Sub Point_Validated(sender As Object, e As ValidatingEventArgs)
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        Dim v As Vector2d = CType(sender, Vector2d)
        Dim node As SplineNode = lNodes.Item(v)
        Dim stp As Vector2d = node.TangentPoint
        stp.CausesValidation = False
        Vector2d.Assign(v + (node.Tangent * Me.TangentLengthFactor), stp)
        stp.CausesValidation = True
    End Sub
    Protected Sub OnPointListChanged()
        Parameterize(Me)
        CreateGrips()
    End Sub
    ''' <summary>
    ''' Handlers come off before the node is removed, since removal looks the node up by point.
    ''' </summary>
    Public Function RemovePoint(point As Vector2d) As Boolean Implements IePointList.RemovePoint
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        If lPoints.IndexOf(point) = -1 Then Return False
        lPoints.Remove(point)
        Me.EntityClass.RemoveValidationHandlers(Me, point)
        lNodes.Remove(point)
        OnPointListChanged()
        Return True
    End Function
    ''' <summary>
    ''' Handles an edit of a tangent point. Placing it on its own point resets the node to an
    ''' automatic tangent with the same formula Parameterize uses; any other position makes the
    ''' tangent custom, equal to the offset divided by TangentLengthFactor. Example: with factor
    ''' 0.2, an offset of (1, 0) gives the tangent (5, 0).
    ''' </summary>
    Friend Sub TangentPoint_Validated(sender As Object, e As ValidatingEventArgs)
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        Dim stp As LinkedVector2d = CType(sender, LinkedVector2d)
        ' The tangent point is linked to its spine point, which is the key of its node.
        Dim node As SplineNode = lNodes.Item(stp.LinkedVector)
        Dim v As Vector2d = node.Point
        Dim idx As Integer = lPoints.IndexOf(v)
        Dim d As Double = Vector2d.Distance(stp, v)
        If d = 0 Then
            Dim scl As Double = 1 - lTension
            node.IsTangentCustom = False
            If idx = 0 Then
                Vector2d.Assign((lPoints(idx + 1) - lPoints(idx)) * scl, node.Tangent)
            ElseIf idx = lPoints.Count - 1 Then
                Vector2d.Assign((lPoints(idx) - lPoints(idx - 1)) * scl, node.Tangent)
            Else
                Vector2d.Assign((lPoints(idx + 1) - lPoints(idx - 1)) * scl, node.Tangent)
            End If
        Else
            node.IsTangentCustom = True
            Vector2d.Assign((stp - v) / Me.TangentLengthFactor, node.Tangent)
        End If
    End Sub
#End Region 'Methods

#Region "Shared Methods"
    ''' <summary>
    ''' Returns the point on the curve bounded by p0, p1 at the given 'U' coordinate 't' in [0, 1]
    ''' </summary>
    ''' <param name="m0x">Slope at p0 X component.</param>
    ''' <param name="m0y">Slope at p0 Y component.</param>
    ''' <param name="p0x">Curve's first point X component.</param>
    ''' <param name="p0y">Curve's first point Y component.</param>
    ''' <param name="m1x">Slope at p1 X component.</param>
    ''' <param name="m1y">Slope at p1 Y component.</param>
    ''' <param name="p1x">Curve's second point X component.</param>
    ''' <param name="p1y">Curve's second point Y component.</param>
    ''' <param name="t">The 'U' coordinate [0, 1] of the point</param>
    Public Shared Function GetPointOnCurve(ByVal p0x As Double, ByVal p0y As Double, ByVal m0x As Double, ByVal m0y As Double, _
                                           ByVal p1x As Double, ByVal p1y As Double, ByVal m1x As Double, ByVal m1y As Double, _
                                           ByVal t As Double) As Vector2d
        ' Cubic Hermite basis functions of t. At t = 0 only a is 1, giving p0; at t = 1 only c is
        ' 1, giving p1; at t = 0.5 they are 0.5, 0.125, 0.5 and -0.125.
        Dim a As Double = 2 * t ^ 3 - 3 * t ^ 2 + 1
        Dim b As Double = t ^ 3 - 2 * t ^ 2 + t
        Dim c As Double = -2 * t ^ 3 + 3 * t ^ 2
        Dim d As Double = t ^ 3 - t ^ 2
        Dim x As Double = (a * p0x) + (b * m0x) + (c * p1x) + (d * m1x)
        Dim y As Double = (a * p0y) + (b * m0y) + (c * p1y) + (d * m1y)
        Return New Vector2d(x, y)
    End Function
    ''' <returns>The spine segment index that contains the given fence segment index, -1 if not found.</returns>
    Public Shared Function GetSegmentIndex(spl As eSpline, ByVal fenceSegmentIndex As Integer) As Integer
        ' Returns one less than the first key, in the dictionary's enumeration, whose fence index
        ' exceeds the given fence segment index. Example: a map 0 to 0, 1 to 4, 2 to 9 sends fence
        ' segments 0 to 3 to spine segment 0 and 4 to 8 to spine segment 1. The last entry holds
        ' the last fence index, which is larger than any fence segment index, so only indices past
        ' the end give -1.
        Dim spineSegmentIndex As Integer
        For Each spineSegmentIndex In spl.fenceSegmentMap.Keys
            If spl.fenceSegmentMap.Item(spineSegmentIndex) > fenceSegmentIndex Then
                Return spineSegmentIndex - 1
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Tangent used by Break: Tension times the spine segment length, pointing along the given
    ''' fence segment.
    ''' </summary>
    Public Shared Function GetTangent(spl As eSpline, ByVal fenceSegmentIndex As Integer) As Vector2d
        Dim spineSegmentIndex As Integer = GetSegmentIndex(spl, fenceSegmentIndex)
        Dim ds As Double = Vector2d.Distance(spl.lPoints(spineSegmentIndex), spl.lPoints(spineSegmentIndex + 1))
        Return spl.lTension * ds * Vector2d.UnitVector(spl.lFencePoints(fenceSegmentIndex + 1) - spl.lFencePoints(fenceSegmentIndex))
    End Function
    ''' <summary>
    ''' Rebuilds automatic tangents, bounding points, fence points, the fence map and the PCS buffer
    ''' from the spine points and tangents; with fewer than two points everything is left as it was.
    ''' </summary>
    Private Shared Sub Parameterize(spl As eSpline)
        Dim n As Integer = spl.lPoints.Count
        If n < 2 Then Exit Sub
        Dim a As Double
        Dim b As Double
        Dim bdone As Boolean
        Dim d As Double
        Dim e As Double
        Dim disc As Double
        Dim f As Double
        Dim i As Integer
        Dim idx As Integer
        Dim sDist As Double
        Dim dTol As Double
        Dim root0 As Double
        Dim root1 As Double
        Dim p0x As Double
        Dim p0y As Double
        Dim m0x As Double
        Dim m0y As Double
        Dim p1x As Double
        Dim p1y As Double
        Dim m1x As Double
        Dim m1y As Double
        Dim n0 As SplineNode
        Dim n1 As SplineNode
        Dim v0 As Vector2d
        Dim v1 As Vector2d
        Dim x0 As Double
        Dim y0 As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim tol As Double = DiscretezationTolerance
        Dim l As Double = TangentLengthFactor
        Dim tn As Double = 1 - spl.lTension
        ' Automatic tangents: end points use their one segment, interior points the span between
        ' both neighbours, scaled by 1 - tension. Example: tension 0.5 with neighbours at (0, 0)
        ' and (4, 2) gives (2, 1). Tangent points are moved with validation off so
        ' TangentPoint_Validated does not mark the node custom.
        For i = 0 To n - 1
            n0 = spl.lNodes.Item(spl.lPoints(i))
            If Not n0.IsTangentCustom Then
                If i = 0 Then
                    Vector2d.Assign((spl.lPoints(i + 1) - spl.lPoints(i)) * tn, n0.Tangent)
                ElseIf i = n - 1 Then
                    Vector2d.Assign((spl.lPoints(i) - spl.lPoints(i - 1)) * tn, n0.Tangent)
                Else
                    Vector2d.Assign((spl.lPoints(i + 1) - spl.lPoints(i - 1)) * tn, n0.Tangent)
                End If
                n0.TangentPoint.CausesValidation = False
                Vector2d.Assign(spl.lPoints(i) + n0.Tangent * l, n0.TangentPoint)
                n0.TangentPoint.CausesValidation = True
            End If
        Next
        spl.boundingPoints.Clear()
        spl.boundingPoints.AddRange(spl.lPoints)
        spl.lFencePoints.Clear()
        spl.fenceSegmentMap.Clear()
        Dim Us As New List(Of Double)
        For i = 0 To n - 2
            ' Key i stores the index that spine point i receives in the fence list, so key 0
            ' holds 0. The entry added after the loop holds the index of the last fence point.
            spl.fenceSegmentMap.Add(i, spl.lFencePoints.Count)
            ' Records the fence index just before spine point n - 3 is added; cSpline.Snap uses it
            ' as the last fence segment while the spline is open.
            If i = n - 3 Then
                spl.lFencePointLimit = spl.lFencePoints.Count - 1
            End If
            Us.Clear()
            n0 = spl.lNodes.Item(spl.lPoints(i)) : v0 = CType(spl.lPoints(i), Vector2d) : x0 = v0(0) : y0 = v0(1)
            n1 = spl.lNodes.Item(spl.lPoints(i + 1)) : v1 = CType(spl.lPoints(i + 1), Vector2d) : x1 = v1(0) : y1 = v1(1)
            ' Here p0x, p0y, p1x, p1y hold the two end tangents, not points; m0x, m0y is first the
            ' unit chord direction.
            p0x = n0.Tangent(0) : p0y = n0.Tangent(1)
            p1x = n1.Tangent(0) : p1y = n1.Tangent(1)
            spl.lFencePoints.Add(CType(spl.lPoints(i), Vector2d), False)
            d = Math.Sqrt((x0 - x1) ^ 2 + (y0 - y1) ^ 2)
            ' The allowed chord error is tol times the segment length, but at least tol times a
            ' tenth of the annotation scale. Example: tol 0.001, d = 50 and scale 100 give 0.001
            ' times max(10, 50) = 0.05. It must be taken before d is reused below.
            dTol = tol * Math.Max(spl.EntityList.AnnotationScale / 10, d)
            m0x = (x1 - x0) / d : m0y = (y1 - y0) / d
            ' a, b and d are the coefficients in t of the cross product of the chord direction
            ' with the curve's derivative; its roots in (0, 1) are where the curve runs parallel
            ' to the chord, the points farthest from it, and become the first split parameters.
            a = -(3 * p0x + 6 * x0 - 6 * x1 + 3 * p1x) * m0y + (3 * p0y + 6 * y0 - 6 * y1 + 3 * p1y) * m0x
            b = -(-6 * x0 + 6 * x1 - 4 * p0x - 2 * p1x) * m0y + (-6 * y0 + 6 * y1 - 4 * p0y - 2 * p1y) * m0x
            d = -p0x * m0y + p0y * m0x
            e = b ^ 2 - 4 * a * d
            ' A near-zero a leaves the linear root -d / b, a near-zero discriminant the double
            ' root -b / 2a; a negative discriminant gives no split.
            If Math.Abs(a) < 1.0E-12 OrElse Math.Abs(e) < 1.0E-12 Then
                If Math.Abs(a) < 1.0E-12 Then
                    disc = -d / b
                Else
                    disc = (-b / 2.0R) / a
                End If
                If disc > 0 AndAlso disc < 1.0R Then
                    Us.Add(disc)
                End If
            ElseIf e > 0 Then
                e = Math.Sqrt(e)
                disc = (-b - e) / 2.0R / a
                If disc > 0 AndAlso disc < 1.0R Then
                    Us.Add(disc)
                End If
                disc = (-b + e) / 2.0R / a
                If disc > 0 AndAlso disc < 1.0R Then
                    Us.Add(disc)
                End If
            End If
            ' X extremes
            a = 3 * p0x + 3 * p1x + 6 * x0 - 6 * x1
            b = -4 * p0x - 2 * p1x - 6 * x0 + 6 * x1
            d = p0x
            e = b ^ 2 - 4 * a * d
            ' a, b and d now form the X component of the derivative; its roots in (0, 1) are the
            ' segment's X extremes, added to boundingPoints so the bounding box covers bulges past
            ' the spine points.
            If Math.Abs(a) < 1.0E-12 OrElse Math.Abs(e) < 1.0E-12 Then
                If Math.Abs(a) < 1.0E-12 Then
                    disc = -d / b
                Else
                    disc = (-b / 2.0R) / a
                End If
                If disc > 0 AndAlso disc < 1.0R Then
                    spl.boundingPoints.Add(GetPointOnCurve(x0, y0, p0x, p0y, x1, y1, p1x, p1y, disc))
                End If
            ElseIf e > 0 Then
                e = Math.Sqrt(e)
                disc = (-b - e) / 2.0R / a
                If disc > 0 AndAlso disc < 1.0R Then
                    spl.boundingPoints.Add(GetPointOnCurve(x0, y0, p0x, p0y, x1, y1, p1x, p1y, disc))
                End If
                disc = (-b + e) / 2.0R / a
                If disc > 0 AndAlso disc < 1.0R Then
                    spl.boundingPoints.Add(GetPointOnCurve(x0, y0, p0x, p0y, x1, y1, p1x, p1y, disc))
                End If
            End If
            ' Y extremes
            a = 3 * p0y + 3 * p1y + 6 * y0 - 6 * y1
            b = -4 * p0y - 2 * p1y - 6 * y0 + 6 * y1
            d = p0y
            e = b ^ 2 - 4 * a * d
            ' The same test on the Y component of the derivative.
            If Math.Abs(a) < 1.0E-12 OrElse Math.Abs(e) < 1.0E-12 Then
                If Math.Abs(a) < 1.0E-12 Then
                    disc = -d / b
                Else
                    disc = (-b / 2.0R) / a
                End If
                If disc > 0 AndAlso disc < 1.0R Then
                    spl.boundingPoints.Add(GetPointOnCurve(x0, y0, p0x, p0y, x1, y1, p1x, p1y, disc))
                End If
            ElseIf e > 0 Then
                e = Math.Sqrt(e)
                disc = (-b - e) / 2.0R / a
                If disc > 0 AndAlso disc < 1.0R Then
                    spl.boundingPoints.Add(GetPointOnCurve(x0, y0, p0x, p0y, x1, y1, p1x, p1y, disc))
                End If
                disc = (-b + e) / 2.0R / a
                If disc > 0 AndAlso disc < 1.0R Then
                    spl.boundingPoints.Add(GetPointOnCurve(x0, y0, p0x, p0y, x1, y1, p1x, p1y, disc))
                End If
            End If
            ' Adaptive refinement of [f, u], where u is the next split or 1: the parallel-to-chord
            ' test is repeated on the sub-curve from pa to pb, and a root whose curve point lies
            ' farther than dTol from that chord's line is inserted before u, so the shorter
            ' interval is checked again. An interval is accepted, and f moves to u, only when
            ' nothing is inserted; the loop ends once the interval ending at 1 passes.
            Us.Sort()
            idx = 0
            f = 0.0R
            bdone = False
            Do While Not bdone
                bdone = True
                Dim u As Double
                If idx = Us.Count Then
                    u = 1.0R
                Else
                    u = Us(idx)
                End If
                Dim pa As Vector2d = GetPointOnCurve(x0, y0, p0x, p0y, x1, y1, p1x, p1y, f)
                Dim pb As Vector2d = GetPointOnCurve(x0, y0, p0x, p0y, x1, y1, p1x, p1y, u)
                d = Math.Sqrt((pb(0) - pa(0)) ^ 2 + (pb(1) - pa(1)) ^ 2)
                m0x = (pb(0) - pa(0)) / d : m0y = (pb(1) - pa(1)) / d
                a = -(3 * p0x + 6 * x0 - 6 * x1 + 3 * p1x) * m0y + (3 * p0y + 6 * y0 - 6 * y1 + 3 * p1y) * m0x
                b = -(-6 * x0 + 6 * x1 - 4 * p0x - 2 * p1x) * m0y + (-6 * y0 + 6 * y1 - 4 * p0y - 2 * p1y) * m0x
                d = -p0x * m0y + p0y * m0x
                e = b ^ 2 - 4 * a * d
                If Math.Abs(a) < 1.0E-12 OrElse Math.Abs(e) < 1.0E-12 Then
                    If Math.Abs(a) < 1.0E-12 Then
                        disc = -d / b
                    Else
                        disc = (-b / 2.0R) / a
                    End If
                    If disc > f AndAlso disc < u Then
                        Dim v As Vector2d = GetPointOnCurve(x0, y0, p0x, p0y, x1, y1, p1x, p1y, disc)
                        sDist = Vector2d.Distance(v, pa, pb, OnSegmentOptionEnum.Extend)
                        If sDist > dTol Then
                            Us.Insert(idx, disc)
                            bdone = False
                        End If
                    End If
                ElseIf e > 0 Then
                    e = Math.Sqrt(e)
                    root0 = (-b - e) / 2.0R / a
                    root1 = (-b + e) / 2.0R / a
                    ' The larger root is inserted first; inserting the smaller one at the same
                    ' index then pushes it right, so Us stays sorted.
                    If root0 < root1 Then
                        disc = root0 : root0 = root1 : root1 = disc
                    End If
                    For Each disc In {root0, root1}
                        If disc > f AndAlso disc < u Then
                            Dim v As Vector2d = GetPointOnCurve(x0, y0, p0x, p0y, x1, y1, p1x, p1y, disc)
                            sDist = Vector2d.Distance(v, pa, pb, OnSegmentOptionEnum.Extend)
                            If sDist > dTol Then
                                Us.Insert(idx, disc)
                                bdone = False
                            End If
                        End If
                    Next
                End If
                If bdone AndAlso idx < Us.Count Then
                    idx += 1 : bdone = False
                    f = u
                End If
            Loop
            ' Only the interior split points are added here; the segment's end point enters as the
            ' next segment's start.
            For Each disc In Us
                spl.lFencePoints.Add(GetPointOnCurve(x0, y0, p0x, p0y, x1, y1, p1x, p1y, disc))
            Next
        Next
        ' After the loop i equals n - 1, so this adds the last spine point and the map entry that
        ' closes the last segment.
        spl.lFencePoints.Add(CType(spl.lPoints(i), Vector2d), False)
        spl.fenceSegmentMap.Add(i, spl.lFencePoints.Count - 1)
        ' PCSPoints is resized to the new fence count for AddToPath.
        ReDim spl.PCSPoints(spl.lFencePoints.Count - 1)
    End Sub
#End Region 'Shared Methods

End Class
