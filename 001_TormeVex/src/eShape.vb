' Holds a closed shape's data: a point list whose last entry is the same object as its first, a
' dictionary of arcs keyed by their grip vertex, fence points that replace arcs with straight
' steps, and an optional inner offset used to hatch only a band along the edge. Point edits
' require the entity to be open; they keep the closing entry in place, re-anchor arcs next to the
' edited vertex and rebuild grips. Closing rebuilds the fence points and then the hatch boundary.
' Area, section properties, containment and winding are computed from the fence points, and a
' validated point change refreshes every arc unless a transform has paused this.
Option Explicit On
Option Strict On
Option Infer Off
Imports System.Drawing.Drawing2D
Imports MainClassLibrary
Partial Public Class eShape : Inherits eShapeEntity : Implements IeMeshableShape, IeArcData, IeFencePointList
    ''' <summary>
    ''' Typed access to the shared class object that implements the shape's behaviour.
    ''' </summary>
    Public Shadows ReadOnly Property EntityClass As cShape
        Get
            Return DirectCast(MyBase.EntityClass, cShape)
        End Get
    End Property
#Region "IeFencePointList Implementation"
    ''' <summary>
    ''' Polygon used for containment, winding and section properties. It is the point list itself
    ''' when there are no arcs, otherwise a separate list in which each arc is sampled into steps.
    ''' </summary>
    Private lFencePoints As List(Of Vector2d)
    Public ReadOnly Property FencePointCount As Integer Implements IeFencePointList.FencePointCount, IeMeshableShape.FencePointCount
        Get
            Return lFencePoints.Count
        End Get
    End Property
    Public ReadOnly Property FencePoints As ReadOnlyList(Of Vector2d) Implements IeFencePointList.FencePoints, IeMeshableShape.FencePoints
        Get
            Return lFencePoints.ReadOnlyList
        End Get
    End Property
#End Region 'IeFencePointList Implementation
#Region "IeArcData Implementation"
    ''' <summary>
    ''' Maps each grip vertex to the data of the arc that runs through it and its two neighbours.
    ''' </summary>
    Protected arcDataDict As New Dictionary(Of Vector2d, ArcData) 'Has to be defined before eShape.New is called.
    ''' <summary>
    ''' Adds an arc directly, without the adjacency check that SetArcSegment makes.
    ''' </summary>
    Friend Sub AddArcData(p As Vector2d, ad As ArcData) Implements IeArcData.AddArcData
        arcDataDict.Add(p, ad)
    End Sub
#End Region 'IeArcData Implementation
    Private lHatchOnlyBoundary As Boolean
    ''' <summary>
    ''' Inner offset of this shape, used as an exclusion clip when hatching; Nothing unless
    ''' HatchOnlyBoundary is on and a pattern is set.
    ''' </summary>
    Private hatchBoundary As eShape
    ''' <summary>
    ''' The offset distance comes from the annotation scale, so the boundary is rebuilt whenever
    ''' that scale changes.
    ''' </summary>
    Private Sub EntityList_AnnotationScaleChanged(sender As Object, e As EventArgs)
        UpdateHatchBoundary(Me)
    End Sub
    Public Property HatchOnlyBoundary As Boolean
        Get
            Return lHatchOnlyBoundary
        End Get
        Set(value As Boolean)
            lHatchOnlyBoundary = value
            UpdateHatchBoundary(Me)
        End Set
    End Property
    Public Overrides Property HatchPattern As HatchPatternEnum
        Get
            Return MyBase.HatchPattern
        End Get
        Set(value As HatchPatternEnum)
            MyBase.HatchPattern = value
            UpdateHatchBoundary(Me)
        End Set
    End Property
    ''' <summary>
    ''' Creates or drops the inner hatch boundary. It exists only for at least three unique vertices
    ''' with HatchOnlyBoundary on and a hatch pattern set. Its offset is a tenth of the annotation
    ''' scale, so a scale of 20 gives 2, on the side chosen from the winding. The scale handler is
    ''' attached when a boundary first appears and detached when it is dropped, so it is not
    ''' attached twice.
    ''' </summary>
    Private Shared Sub UpdateHatchBoundary(sh As eShape)
        If sh.lPoints.Count > 3 AndAlso sh.lHatchOnlyBoundary AndAlso sh.lHatchPattern <> HatchPatternEnum.None Then
            If sh.hatchBoundary Is Nothing Then
                AddHandler sh.EntityList.AnnotationScaleChanged, AddressOf sh.EntityList_AnnotationScaleChanged
            End If
            sh.hatchBoundary = DirectCast(sh.EntityClass.GetOffsetClone(sh, Not sh.PointsCounterClockwise, sh.EntityList.AnnotationScale / 10, False), eShape)
        Else
            If sh.hatchBoundary IsNot Nothing Then
                RemoveHandler sh.EntityList.AnnotationScaleChanged, AddressOf sh.EntityList_AnnotationScaleChanged
            End If
            sh.hatchBoundary = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the fence polygon. Without arcs it shares the point list. With arcs it walks the
    ''' outline, adding each segment's start and, for an arc, points sampled along it, or only
    ''' Point0 for a collinear arc, and then closes the polygon on the walk's first vertex.
    ''' </summary>
    Private Shared Sub UpdateFencePoints(sh As eShape)
        If sh.arcDataDict.Count = 0 Then
            sh.lFencePoints = sh.lPoints
        Else
            Dim j, start As Int32
            Dim newFencePoints As New List(Of Vector2d)(New Vector2d() {})
            Dim lPoints As List(Of Vector2d) = sh.lPoints
            Dim ad As ArcData = Nothing
            start = 0
            If sh.arcDataDict.ContainsKey(lPoints(0)) Then start = 1
            For j = start To lPoints.Count - 2 'Last point must equal first point.
                newFencePoints.Add(lPoints(j), False)
                If sh.arcDataDict.ContainsKey(lPoints(j + 1)) Then
                    ad = sh.GetArcData(lPoints(j + 1))
                    If ad.IsLine Then
                        newFencePoints.Add(ad.Point0, False)
                    Else
                        ' Samples come from Vector2d.GetFencePoints, called with 3 and π/20, the
                        ' same angle as cShape.maxArcAngle.
                        newFencePoints.AddRange(Vector2d.GetFencePoints(ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, 3, Math.PI / 20, False, False))
                    End If
                    j += 1
                End If
            Next
            ' When entry 0 is a grip the walk began at entry 1, so the polygon is closed back to
            ' entry 1 instead of the closing entry.
            If start = 1 Then
                newFencePoints.Add(lPoints(1), False)
            Else
                newFencePoints.Add(lPoints.Last, False)
            End If
            sh.lFencePoints = newFencePoints
        End If
    End Sub
#Region "IeShape Implementation"
    ''' <summary>
    ''' The count includes the closing entry, so a triangle reports 4.
    ''' </summary>
    Public ReadOnly Property PointCount As Integer Implements IePointList.PointCount
        Get
            Return lPoints.Count
        End Get
    End Property
    <UnitsProviderAttribute("CadPanel", 2)>
    Default Public ReadOnly Property Point(ByVal index As Integer) As Vector2d
        Get
            Return lPoints(index)
        End Get
    End Property
    ''' <summary>
    ''' Once any point exists, the first and last entries are the same object; every editing method
    ''' here keeps that arrangement.
    ''' </summary>
    Dim lPoints As New List(Of Vector2d)(New Vector2d() {})
    Public ReadOnly Property Points As ReadOnlyList(Of Vector2d) Implements IePointList.Points
        Get
            Return lPoints.ReadOnlyList
        End Get
    End Property
    Protected lPointsCounterClockwise As Boolean
    ''' <summary>
    ''' Recomputes the winding from the fence points when properties are stale or the shape is
    ''' hollow, because the hollow branch of CalculateGeometricalPropertiesInternal does not set it.
    ''' </summary>
    Public ReadOnly Property PointsCounterClockwise As Boolean Implements IeMeshableShape.PointsCounterClockwise
        Get
            If Not propertiesUpdated OrElse lIsHollowShape Then
                Vector2d.CalculateGeometricalProperties(lFencePoints, New Vector2d, 0, 0, 0, 0, 0, 0, 0, lPointsCounterClockwise)
            End If
            Return lPointsCounterClockwise
        End Get
    End Property
#End Region 'IeShape Implementation
    Private lSkipArcDataSync As Boolean
    ''' <summary>
    ''' While set, point validation leaves the arcs alone; clearing it recomputes every arc at once.
    ''' </summary>
    Protected Property SkipArcDataSync As Boolean
        Get
            Return lSkipArcDataSync
        End Get
        Set(value As Boolean)
            lSkipArcDataSync = value
            If Not value Then
                Dim ad As ArcData
                For Each ad In arcDataDict.Values
                    ArcData.Update(ad)
                Next
            End If
        End Set
    End Property
    ''' <summary>
    ''' Inserts before the closing entry. The very first point is added twice, so the list is closed
    ''' from the start. Returns False when the list's Insert refuses the point.
    ''' </summary>
    Public Function AddPoint(ByRef point As Vector2d) As Boolean Implements IePointList.AddPoint
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        Dim crp As Integer = lPoints.Count
        If lPoints.Count = 0 Then
            lPoints.Add(point, False)
            lPoints.Add(point, False)
        ElseIf Not lPoints.Insert(lPoints.Count - 1, point, True) Then
            Return False
        End If
        EntityClass.AddValidationHandlers(Me, point)
        Call OnPointListChanged()
        Return True
    End Function
    ''' <summary>
    ''' Inserts a range before the closing entry. On an empty list the first point is repeated at
    ''' the end, unless the range already ends with that same object.
    ''' </summary>
    Public Function AddPointRange(ByVal points As IList(Of Vector2d)) As Boolean Implements IePointList.AddPointRange
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        If points Is Nothing OrElse points.Count = 0 Then Return False
        Dim crp As Integer = lPoints.Count
        If crp = 0 Then
            lPoints.AddRange(points)
            If lPoints(0) IsNot lPoints.Last Then lPoints.Add(points(0), False)
        ElseIf Not lPoints.InsertRange(True, crp - 1, points) Then
            Return False
        End If
        EntityClass.AddValidationHandlers(Me, points)
        OnPointListChanged()
        Return True
    End Function
    ''' <summary>
    ''' Hollow shapes are treated as thin walls of lThickness along the fence polygon, while solid
    ''' shapes use the polygon's enclosed area, which also yields the winding.
    ''' </summary>
    Protected Overrides Sub CalculateGeometricalPropertiesInternal()
        If IsHollowShape Then
            Vector2d.CalculateGeometricalProperties(lFencePoints, lThickness, lCentroid, lLength, lArea, lIx, lIy, lIz, lSx, lSy)
            Vector2d.CalculatePlasticSectionModuli(lFencePoints, lThickness, lCentroidPlastic, lZx, lZy, 100, 0.0001)
        Else
            Vector2d.CalculateGeometricalProperties(lFencePoints, lCentroid, lLength, lArea, lIx, lIy, lIz, lSx, lSy, lPointsCounterClockwise)
            Vector2d.CalculatePlasticSectionModuli(lFencePoints, lCentroidPlastic, lZx, lZy, 10, 0.0001)
        End If
    End Sub
    Protected Overrides Sub CalculateSplitAreaProperties(axisIndex As Integer, axisOrdinate As Double, ByRef retAreas() As Double, ByRef retCentroids() As Double)
        If IsHollowShape Then
            Vector2d.CalculateSplitAreaProperties(lFencePoints, lThickness, axisIndex, axisOrdinate, retAreas, retCentroids)
        Else
            Vector2d.CalculateSplitAreaProperties(lFencePoints, axisIndex, axisOrdinate, retAreas, retCentroids)
        End If
    End Sub
    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        ' Four entries make a triangle, since the closing entry repeats the first.
        If lPoints.Count < 4 Then
            msg = "Shape must have at least three unique points; the first and last are the same and count as only one."
            Return False
        End If
        If EdgesIntersect(Me, msg) Then
            msg = "Shape cant't have intersecting edges: " & msg
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Detaches validation from every entry and drops all the arcs together with the points.
    ''' </summary>
    Public Sub ClearPoints() Implements IePointList.ClearPoints
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        For Each v As Vector2d In lPoints
            EntityClass.RemoveValidationHandlers(Me, v)
        Next
        arcDataDict.Clear()
        lPoints.Clear()
        OnPointListChanged()
    End Sub
    ''' <summary>
    ''' Fence points are built on first use when they do not exist yet; fewer than four entries
    ''' means there is no area to contain the point.
    ''' </summary>
    Public Overrides Function Contains(point As Vector2d, Optional includeOnEdge As Boolean = True, Optional fuzz As Double = 1.0E-12) As Boolean
        If lFencePoints Is Nothing Then UpdateFencePoints(Me)
        If lFencePoints.Count < 4 Then Return False
        Return Vector2d.Contains(lFencePoints, point, includeOnEdge, fuzz)
    End Function
    Public Overrides Function ContainsOnEdge(point As Vector2d, Optional fuzz As Double = 1.0E-12) As Boolean
        If lFencePoints Is Nothing Then UpdateFencePoints(Me)
        If lFencePoints.Count < 4 Then Return False
        Return Vector2d.ContainsOnEdge(lFencePoints, point, fuzz)
    End Function
    ''' <summary>
    ''' One grip per unique vertex; the closing entry gets none, as it is the same object as entry
    ''' 0.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
        lGrips.Clear()
        For i As Integer = 0 To lPoints.Count - 2
            lGrips.Add(New Grip(Me, i, lPoints(i)))
        Next
        OnGripsCreated(New EventArgs)
    End Sub
    ''' <summary>
    ''' Checks every segment against each later one and reports the first problem found in msg: a
    ''' zero-length straight edge, a crossing away from the ends, or a vertex of a later edge lying
    ''' on an earlier straight edge. Neighbouring edges share an end, and ends are excluded, so they
    ''' do not count as crossing. The IsNot tests skip shared vertices, which also works for the
    ''' last edge because the closing entry is the same object as entry 0.
    ''' </summary>
    Public Shared Function EdgesIntersect(sh As eShape, ByRef msg As String) As Boolean
        Dim lP As List(Of Vector2d) = sh.lPoints
        Dim ad0, ad1 As ArcData
        Dim p0, p1, p2, p3 As Vector2d
        Dim fuzz As Double = 0.000001, angleFuzz As Double = 0.0001
        Dim start As Int32 = 0, i, j As Int32
        If sh.arcDataDict.ContainsKey(lP(0)) Then start = 1
        For i = start To lP.Count - 2
            If sh.arcDataDict.ContainsKey(lP(i + 1)) Then
                ad0 = sh.arcDataDict(lP(i + 1))
                p0 = Nothing : p1 = Nothing
                ' Skips the grip so that the inner loop starts after the arc.
                i += 1
            Else
                ad0 = Nothing
                p0 = lP(i) : p1 = lP(i + 1)
                If Vector2d.Eq(p0, p1, fuzz) Then
                    msg = "zero-length segment at point " & p0.ToString & "."
                    Return True
                End If
            End If
            For j = i + 1 To lP.Count - 2
                If sh.arcDataDict.ContainsKey(lP(j + 1)) Then
                    ad1 = sh.arcDataDict(lP(j + 1))
                    p2 = Nothing : p3 = Nothing
                    j += 1
                Else
                    ad1 = Nothing
                    p2 = lP(j) : p3 = lP(j + 1)
                    If Vector2d.Eq(p2, p3, fuzz) Then
                        msg = "zero-length segment at point (" & j.ToString & ") " & p2.ToString & "."
                        Return True
                    End If
                End If
                If ad0 Is Nothing Then
                    If ad1 Is Nothing Then
                        If Vector2d.Intersection(p0, p1, OnSegmentOptionEnum.ExcludingEnds, p2, p3, OnSegmentOptionEnum.ExcludingEnds, Nothing, fuzz) = IntersectionResult.Point Then
                            msg = "edges " & p0.ToString("auto") & "->" & p1.ToString("auto") & " and " & p2.ToString("auto") & "->" & p3.ToString("auto") & "."
                            Return True
                        End If
                        ' Catches a T-contact, which the ends-excluded intersection test above
                        ' does not report.
                        If p2 IsNot p0 AndAlso p2 IsNot p1 AndAlso Vector2d.OnSegment(p2, p0, p1, fuzz) Then
                            msg = "point " & p2.ToString("auto") & " on segment " & p0.ToString("auto") & "->" & p1.ToString("auto") & "."
                            Return True
                        End If
                        If p3 IsNot p0 AndAlso p3 IsNot p1 AndAlso Vector2d.OnSegment(p3, p0, p1, fuzz) Then
                            msg = "point " & p3.ToString("auto") & " on segment " & p0.ToString("auto") & "->" & p1.ToString("auto") & "."
                            Return True
                        End If
                    Else
                        If Vector2d.Intersection(p0, p1, OnSegmentOptionEnum.ExcludingEnds, ad1.Center, ad1.Radius, ad1.StartAngle, ad1.SweepAngle, OnSegmentOptionEnum.ExcludingEnds, Nothing, fuzz, angleFuzz) = IntersectionResult.Point Then
                            msg = "edges intersect."
                            Return True
                        End If
                    End If
                Else
                    If ad1 Is Nothing Then
                        If Vector2d.Intersection(p2, p3, OnSegmentOptionEnum.ExcludingEnds, ad0.Center, ad0.Radius, ad0.StartAngle, ad0.SweepAngle, OnSegmentOptionEnum.ExcludingEnds, Nothing, fuzz, angleFuzz) = IntersectionResult.Point Then
                            msg = "edges intersect."
                            Return True
                        End If
                    Else
                        If Vector2d.Intersection(ad0.Center, ad0.Radius, ad0.StartAngle, ad0.SweepAngle, OnSegmentOptionEnum.ExcludingEnds, ad1.Center, ad1.Radius, ad1.StartAngle, ad1.SweepAngle, OnSegmentOptionEnum.ExcludingEnds, Nothing, angleFuzz, fuzz) = IntersectionResult.Point Then
                            msg = "edges intersect."
                            Return True
                        End If
                    End If
                End If
            Next
        Next
        Return False
    End Function
    Protected Overrides Sub FindMaxFiberDistance(referencePoint As Vector2d, ByRef x As Double, ByRef y As Double, ByRef r As Double)
        Vector2d.FindMaxFiberDistance(lFencePoints, referencePoint, x, y, r)
    End Sub
    Public Function GetArcData(point As Vector2d) As ArcData
        If arcDataDict.ContainsKey(point) Then Return arcDataDict(point)
        Return Nothing
    End Function
    ''' <summary>
    ''' Treats every edge as straight, grips included, and returns the first entry of the closest
    ''' edge; on a tie the earlier edge wins.
    ''' </summary>
    Public Function GetClosestSegment(point As Vector2d) As Int32 Implements IePointList.GetClosestSegment
        Dim d As Double, minD As Double
        Dim minI As Int32
        Dim v As Vector2d
        For i As Int32 = 0 To lPoints.Count - 2
            v = Vector2d.Nearest(point, Me(i), Me(i + 1), OnSegmentOptionEnum.IncludingEnds)
            d = Vector2d.Distance(point, v)
            If i = 0 OrElse d < minD Then
                minD = d
                minI = i
            End If
        Next
        Return minI
    End Function
#Region "eShape / IeEntityList.AddRoundedRectangle Members"
    ''' <summary>
    ''' Builds a rectangle with rounded corners from the box: twelve entries, each corner made of a
    ''' point on one side, a grip and a point on the other side, with the grips at entries 1, 4, 7
    ''' and 10. The points are added with placeholder coordinates first, so that SetArcSegment can
    ''' find them, and are then moved into place. Returns whether the shape closes.
    ''' </summary>
    Public Shared Function GetRoundedRectangle(eLst As EntityList, b As IBox, ByRef retShape As eShape) As Boolean
        retShape = New eShape(eLst)
        retShape.Open()
        Dim lp As New List(Of Vector2d)(New Vector2d() {}), gripPnts As New List(Of Vector2d)(New Vector2d() {})
        Dim i As Integer
        For i = 0 To 11
            lp.Add(New Vector2d, False)
            ' (i - 1) Mod 3 is 0 for i = 1, 4, 7 and 10; for i = 0 VB gives -1.
            If ((i - 1) Mod 3) = 0 Then gripPnts.Add(lp.Last, False)
        Next
        retShape.AddPointRange(lp)
        Dim p As Vector2d
        For Each p In gripPnts
            retShape.EntityClass.SetArcSegment(retShape, p)
        Next
        Dim blp As Vector2d = b.GetBottomLeft
        Dim trp As Vector2d = b.GetTopRight
        Dim uv As New Vector2d(Math.Cos(b.Angle), Math.Sin(b.Angle))
        Dim vv As New Vector2d(-Math.Sin(b.Angle), Math.Cos(b.Angle))
        Dim difV As Vector2d = trp - blp
        Dim u As Double = Vector2d.Dot(difV, uv)
        Dim v As Double = Vector2d.Dot(difV, vv)
        Dim aEps As Double = eLst.AnnotationScale / 10
        Dim switch As Boolean = True
        Dim temp As Vector2d
        ' The corners are reordered so that blp is the bottom-left and trp the top-right in the
        ' box's own rotated frame, which makes u and v positive.
        If u < 0 AndAlso v < 0 Then
            temp = blp
            blp = trp
            trp = temp
        ElseIf u > 0 AndAlso v < 0 Then
            blp += v * vv
            trp -= v * vv
        ElseIf u < 0 AndAlso v > 0 Then
            blp += u * uv
            trp -= u * uv
        Else
            switch = False
        End If
        If switch Then
            difV = trp - blp
            u = Vector2d.Dot(difV, uv)
            v = Vector2d.Dot(difV, vv)
        End If
        ' The corner radius is a tenth of the annotation scale, but at most a third of either
        ' side. Example: a 30 by 12 box with annotation scale 50 gives r = min(5, 10, 4) = 4.
        Dim r As Double = Math1.Min(New Double() {aEps, u / 3, v / 3})
        Dim br As Vector2d = blp + u * uv, tl As Vector2d = blp + v * vv
        ' bm starts as the bisector of the two axes. Each corner's grip lies 0.4·r from the corner
        ' along it, and bm is turned 90° before each following corner.
        Dim bm As Vector2d = Vector2d.BisectingVector(uv, vv)
        Vector2d.Assign(blp + r * vv, lp(0))
        Vector2d.Assign(blp + 0.4 * r * bm, lp(1))
        Vector2d.Assign(blp + r * uv, lp(2))
        Vector2d.Rotate90(bm, False)
        Vector2d.Assign(br - r * uv, lp(3))
        Vector2d.Assign(br + 0.4 * r * bm, lp(4))
        Vector2d.Assign(br + r * vv, lp(5))
        Vector2d.Rotate90(bm, False)
        Vector2d.Assign(trp - r * vv, lp(6))
        Vector2d.Assign(trp + 0.4 * r * bm, lp(7))
        Vector2d.Assign(trp - r * uv, lp(8))
        Vector2d.Rotate90(bm, False)
        Vector2d.Assign(tl + r * uv, lp(9))
        Vector2d.Assign(tl + 0.4 * r * bm, lp(10))
        Vector2d.Assign(tl - r * vv, lp(11))
        Return retShape.Close
    End Function
#End Region 'eShape / IeEntityList.AddRoundedRectangle Members
    Public Function IsArcVertex(point As Vector2d) As Boolean Implements IeArcData.IsArcVertex
        Return arcDataDict.ContainsKey(point)
    End Function
    ''' <summary>
    ''' Inserts point at index, rejecting a point already in the list. Inserting at 0 replaces the
    ''' closing entry, so first and last stay the same object. Arcs whose grip sits next to the new
    ''' point are re-anchored to their new neighbours: inserting P between grip G and its end B
    ''' turns arc A–G–B into A–G–P.
    ''' </summary>
    Public Function InsertPoint(ByRef point As Vector2d, ByRef index As Int32) As Boolean Implements IePointList.InsertPoint
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        If lPoints.Contains(point) Then Return False
        If lPoints.Count = 0 Then
            If index <> 0 Then Return False
            lPoints.Add(point, False)
            lPoints.Add(point, False)
        Else
            If index = 0 Then
                lPoints.RemoveAt(lPoints.Count - 1)
                lPoints.Insert(0, point, True)
                lPoints.Add(point, False)
            Else
                lPoints.Insert(index, point, True)
            End If
        End If
        EntityClass.AddValidationHandlers(Me, point)
        Dim adjacentArcData As ArcData() = Nothing
        Dim AffectedIndices As Int32() = Nothing
        If EntityClass.CheckForArcDataAtAdjacentPoint(Me, point, adjacentArcData, AffectedIndices) Then
            Dim i As Integer
            For i = 0 To adjacentArcData.Length - 1
                eShape.ResetArcSegment(Me, adjacentArcData(i), AffectedIndices(i))
            Next
        End If
        Call OnPointListChanged()
        Return True
    End Function
    ''' <summary>
    ''' Same shape means the same number of entries, equal entries in order, and grips at the same
    ''' positions.
    ''' </summary>
    Protected Overrides Function IsSameShapeAsInternal(e As IeShape) As Boolean
        Dim sh As eShape = DirectCast(e, eShape)
        If sh.lPoints.Count <> lPoints.Count Then Return False
        Dim j As Int32
        For j = 0 To sh.lPoints.Count - 1
            If sh.lPoints(j) <> lPoints(j) Then Return False
            If sh.IsArcVertex(sh.lPoints(j)) <> IsArcVertex(lPoints(j)) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Any validated point change refreshes all arcs, not only those touching that point, unless a
    ''' transform has paused this.
    ''' </summary>
    Protected Overrides Sub Item_Validated(sender As Object, e As ValidatingEventArgs)
        MyBase.Item_Validated(sender, e)
        If Not lSkipArcDataSync Then
            Dim ad As ArcData
            For Each ad In arcDataDict.Values
                ArcData.Update(ad)
            Next
        End If
    End Sub
    Protected Sub New(eLst As EntityList, ci As eEntity.cEntity)
        MyBase.New(eLst, ci)
    End Sub
    ''' <summary>
    ''' The shared behaviour object is looked up from the panel by the class type.
    ''' </summary>
    Public Sub New(eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(eShape.cShape)))
    End Sub
    ''' <summary>
    ''' Fence points are rebuilt before the hatch boundary, because the boundary's offset side
    ''' depends on the winding computed from them.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As ObjectChangedEventArgs)
        UpdateFencePoints(Me)
        UpdateHatchBoundary(Me)
        MyBase.OnClosed(e)
    End Sub
    Protected Overridable Sub OnPointListChanged()
        CreateGrips()
    End Sub
    ''' <summary>
    ''' Removes point and re-anchors the arcs around it. Removing entry 0 drops both it and the
    ''' closing entry, then repeats the new first entry as the closing one; a list that becomes
    ''' empty stops there.
    ''' </summary>
    Public Function RemovePoint(point As Vector2d) As Boolean Implements IePointList.RemovePoint
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        If lPoints.Count = 0 Then Return False
        Dim i As Int32 = lPoints.IndexOf(point)
        If i = -1 Then Return False
        Dim IndexList As Int32(), adjacentArcData As ArcData()
        adjacentArcData = Nothing : IndexList = Nothing
        ' Arcs at or next to the point are found while it is still in the list. After removal
        ' each grip is looked up again; a removed grip comes back as -1 and ResetArcSegment
        ' drops its arc.
        Dim hasArcs As Boolean = EntityClass.CheckForArcDataAtAdjacentPoint(Me, point, adjacentArcData, IndexList)
        If i = 0 Then
            lPoints.Dequeue()
            lPoints.Pop()
            If lPoints.Count = 0 Then EntityClass.RemoveValidationHandlers(Me, point) : Call OnPointListChanged() : Return True
            lPoints.Add(lPoints(0), False)
        Else
            lPoints.RemoveAt(i)
        End If
        EntityClass.RemoveValidationHandlers(Me, point)
        If hasArcs Then
            For i = 0 To adjacentArcData.Length - 1
                eShape.ResetArcSegment(Me, adjacentArcData(i), lPoints.IndexOf(adjacentArcData(i).Grip))
            Next
        End If
        Call OnPointListChanged()
        Return True
    End Function
    ''' <summary>
    ''' Re-anchors an arc on the current neighbours of its grip, or removes the arc when gripIndex
    ''' is negative. Neighbours wrap around the closing entry. Example: with 6 entries, a grip at 4
    ''' uses entries 3 and 0.
    ''' </summary>
    Private Shared Sub ResetArcSegment(e As eShape, ad As ArcData, gripIndex As Int32)
        If gripIndex < 0 Then e.arcDataDict.Remove(ad.Grip) : Return
        Dim j As Int32 = gripIndex - 1, k As Int32 = gripIndex + 1
        If j = -1 Then j = e.lPoints.Count - 2
        If k = e.lPoints.Count - 1 Then k = 0
        Dim p0 As Vector2d = e.lPoints(j), p2 As Vector2d = e.lPoints(k)
        ad.SetPoints(p0, ad.Grip, p2)
    End Sub
End Class
