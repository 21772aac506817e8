Imports System.Reflection
Imports System.Windows.Forms
Imports MainClassLibrary
Imports TormeVex

''' <summary>
''' What entities compute through the Ie* interfaces: a polyline's length and centroid along an arc
''' segment, a shape's area and centroid, the point-in test, and the bounds after a Move.
''' </summary>
Public Class EntityTests

    ''' <summary>
    ''' An L of six corners: a 4 x 1 foot with a 1 x 2 leg on its left end.
    ''' </summary>
    Private Shared Function AddLShape(cp As TormeVex.CadPanel, clockwise As Boolean) As eShape
        Dim xy As Double() = {0, 0, 4, 0, 4, 1, 1, 1, 1, 3, 0, 3}
        Dim shp As New eShape(cp.CurrentEntityList)
        shp.Open()
        For i As Integer = 0 To xy.Length - 1 Step 2
            Dim j As Integer = If(clockwise, (xy.Length - i) Mod xy.Length, i)
            shp.AddPoint(New Vector2d(xy(j), xy(j + 1)))
        Next
        Assert.True(shp.Close())
        Return Add(cp, shp)
    End Function

    ''' <summary>
    ''' A line from (0,0) to (10,0), then a half circle of radius 5 over (15,5) to (20,0).
    ''' </summary>
    Private Shared Function AddPolylineWithArc(cp As TormeVex.CadPanel) As ePolyline
        Dim pl As New ePolyline(cp.CurrentEntityList)
        Dim grip As New Vector2d(15, 5)
        pl.Open()
        For Each p As Vector2d In {New Vector2d(0, 0), New Vector2d(10, 0), grip, New Vector2d(20, 0)}
            pl.AddPoint(p)
        Next
        Assert.True(DirectCast(pl.EntityClass, IcArcData).SetArcSegment(pl, grip))
        Assert.True(pl.Close())
        Return Add(cp, pl)
    End Function

    Private Shared Function Bounds(e As IeEntity) As Double()
        Return {Math.Round(e.BoundingBox.Left, 9), Math.Round(e.BoundingBox.Bottom, 9), Math.Round(e.BoundingBox.Right, 9), Math.Round(e.BoundingBox.Top, 9)}
    End Function

    ''' <summary>
    ''' The arc is measured along its fence: 20 chords of 9 degrees, each 2 * 5 * sin(pi/40) long.
    ''' The centroid weighs each piece by its length: the line at (5,0), the chords at x 15 and,
    ''' summed, at a mean height of 5 * cos(pi/40) / (20 * sin(pi/40)).
    ''' </summary>
    <Fact>
    Public Sub PolylineIsMeasuredAlongItsArcSegment()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim pl As IeLinear = AddPolylineWithArc(cp)
            Dim arc As Double = 200 * Math.Sin(Math.PI / 40)
            Dim length As Double = 10 + arc
            Assert.Equal(25.6918, length, 4)
            Assert.Equal(length, pl.Length, 9)
            Assert.Equal((10 * 5 + arc * 15) / length, pl.Centroid(0), 9)
            Assert.Equal(50 * Math.Cos(Math.PI / 40) / length, pl.Centroid(1), 9)
            ' With no thickness a polyline has no area; with one it is a strip of that width.
            Assert.Equal(0.0, pl.Area)
            cp.CurrentEntityList.Open()
            pl.Open()
            pl.Thickness = 0.5
            pl.Close()
            cp.CurrentEntityList.Close()
            Assert.Equal(length * 0.5, pl.Area, 9)
        End Using
    End Sub

    ''' <summary>
    ''' The L is a 4 x 1 rectangle centred at (2, 0.5) and a 1 x 2 one centred at (0.5, 2): area 6,
    ''' centroid (9/6, 6/6), perimeter 14. About the centroid, Ix = 1/3 + 4 * 0.5^2 + 2/3 + 2 * 1^2
    ''' = 4 and Iy = 16/3 + 4 * 0.5^2 + 1/6 + 2 * 1^2 = 8.5. The same corners given clockwise give
    ''' the same values.
    ''' </summary>
    <Fact>
    Public Sub ShapeAreaAndCentroidAreTheSameEitherWayRound()
        Using cp As TormeVex.CadPanel = NewPanel()
            For Each clockwise As Boolean In {False, True}
                Dim shp As IeShape = AddLShape(cp, clockwise)
                Assert.Equal(6.0, shp.Area, 9)
                Assert.Equal(1.5, shp.Centroid(0), 9)
                Assert.Equal(1.0, shp.Centroid(1), 9)
                Assert.Equal(14.0, shp.Length, 9)
                Assert.Equal(4.0, shp.Ix, 9)
                Assert.Equal(8.5, shp.Iy, 9)
                Assert.Equal(Not clockwise, DirectCast(shp, IeMeshableShape).PointsCounterClockwise)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A point in the leg is inside; one in the notch of the L and one beyond the foot are out. A
    ''' point on the inner edge counts as inside only while edge points are included.
    ''' </summary>
    <Fact>
    Public Sub ShapeContainsPointsInsideAndOnItsEdge()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim shp As IeShape = AddLShape(cp, False)
            Dim inLeg As New Vector2d(0.5, 2), inNotch As New Vector2d(2, 2), beyond As New Vector2d(5, 0.5), onEdge As New Vector2d(2, 1)
            Assert.Equal({True, False, False, True}, {shp.Contains(inLeg), shp.Contains(inNotch), shp.Contains(beyond), shp.Contains(onEdge)})
            Assert.False(shp.Contains(onEdge, False))
            Assert.True(shp.Contains(inLeg, False))
            ' A list is inside only when every point is, the first on the edge included.
            Assert.False(Vector2d.Contains(CType(shp, IeMeshableShape).FencePoints, {onEdge, beyond}))
            Assert.Equal({False, True, False}, {shp.ContainsOnEdge(inLeg), shp.ContainsOnEdge(onEdge), shp.ContainsOnEdge(New Vector2d(5, 1))})
        End Using
    End Sub

    ''' <summary>
    ''' A corner of the L lies on its edge.
    ''' </summary>
    <Fact>
    Public Sub ShapeCornerIsOnTheEdge()
        Using cp As TormeVex.CadPanel = NewPanel()
            Assert.True(AddLShape(cp, False).ContainsOnEdge(New Vector2d(4, 0)))
        End Using
    End Sub

    ''' <summary>
    ''' The L begun at (2,0), midway along its foot: the CleanShape command drops that first point
    ''' and keeps the six corners (seven entries with the closing one) and the area of 6.
    ''' </summary>
    <Fact>
    Public Sub CleanShapeDropsARedundantFirstPoint()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim xy As Double() = {2, 0, 4, 0, 4, 1, 1, 1, 1, 3, 0, 3, 0, 0}
            Dim shp As New eShape(cp.CurrentEntityList)
            shp.Open()
            For i As Integer = 0 To xy.Length - 1 Step 2
                shp.AddPoint(New Vector2d(xy(i), xy(i + 1)))
            Next
            Assert.True(shp.Close())
            Add(cp, shp)
            cp.SelectEntities({shp}, False, Nothing)
            Enter(cp, "clpl")
            Assert.Equal(7, shp.Points.Count)
            Assert.Equal(6.0, shp.Area, 9)
        End Using
    End Sub

    ''' <summary>
    ''' A thin ring of radius 2 and wall 0.1: each half, area pi*r*t, sits 2r/pi from the axis, so
    ''' Zx = 4 * t * r^2 = 1.6.
    ''' </summary>
    <Fact>
    Public Sub HollowCircleHasThePlasticModulusOfARing()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim c As New eCircle(cp.CurrentEntityList)
            c.Open()
            c.Radius = 2
            c.Thickness = 0.1
            c.IsHollowShape = True
            Assert.True(c.Close())
            Assert.Equal(1.6, DirectCast(Add(cp, c), IeLinear).Zx, 9)
        End Using
    End Sub

    ''' <summary>
    ''' The polyline's box reaches the top of its arc (y 5), not only its points; the Move command
    ''' shifts both boxes by (5,3), and the shape's centroid goes with it.
    ''' </summary>
    <Fact>
    Public Sub MoveCommandShiftsBoundsAndCentroid()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim pl As ePolyline = AddPolylineWithArc(cp)
            Dim shp As eShape = AddLShape(cp, False)
            Assert.Equal({0.0, 0.0, 20.0, 5.0}, Bounds(pl))
            Assert.Equal({0.0, 0.0, 4.0, 3.0}, Bounds(shp))

            cp.SelectEntities({pl, shp}, False, Nothing)
            Enter(cp, "m")
            Enter(cp, "0,0")
            Enter(cp, "5,3")
            Assert.Equal({5.0, 3.0, 25.0, 8.0}, Bounds(pl))
            Assert.Equal({5.0, 3.0, 9.0, 6.0}, Bounds(shp))
            Assert.Equal(6.5, DirectCast(shp, IeLinear).Centroid(0), 9)
            Assert.Equal(4.0, DirectCast(shp, IeLinear).Centroid(1), 9)
        End Using
    End Sub

    ''' <summary>
    ''' An arc between (10,0) and (20,0) through its grip (15,5). Removing the vertex before the
    ''' grip refits the arc to the grip's new neighbour; removing the end vertex after it leaves the
    ''' grip at the end, where it carries no arc. A shape refits its arc the same way.
    ''' </summary>
    <Fact>
    Public Sub VertexRemovedBesideArcGripRefitsTheArc()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim pl As ePolyline = AddPolylineWithArc(cp)
            Dim grip As Vector2d = pl.Points(2)
            cp.CurrentEntityList.Open()
            pl.Open()
            pl.RemovePoint(pl.Points(1))
            Assert.Equal({0.0, 0.0}, {pl.GetArcData(grip).Point0(0), pl.GetArcData(grip).Point0(1)})
            pl.RemovePoint(pl.Points(2))
            Assert.False(pl.IsArcVertex(grip))

            Dim shp As New eShape(cp.CurrentEntityList)
            grip = New Vector2d(12, 5)
            shp.Open()
            For Each p As Vector2d In {New Vector2d(0, 0), New Vector2d(10, 0), grip, New Vector2d(10, 10), New Vector2d(0, 10)}
                shp.AddPoint(p)
            Next
            Assert.True(DirectCast(shp.EntityClass, IcArcData).SetArcSegment(shp, grip))
            shp.RemovePoint(shp.Points(3))
            Dim ends As Vector2d() = {shp.GetArcData(grip).Point0, shp.GetArcData(grip).Point1}
            Assert.Equal({10.0, 0.0, 0.0, 10.0}, ends.SelectMany(Function(v) {v(0), v(1)}))
        End Using
    End Sub

    ''' <summary>
    ''' An arc whose grip lies on the line between its ends is a line: offset by 2 toward (5,3) it
    ''' moves up by 2 and stays a line.
    ''' </summary>
    <Fact>
    Public Sub LineShapedArcIsOffsetSideways()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim arc As New eArc(cp.CurrentEntityList)
            arc.Open()
            Vector2d.Assign(New Vector2d(0, 0), arc.Point0)
            Vector2d.Assign(New Vector2d(10, 0), arc.Point1)
            Vector2d.Assign(New Vector2d(5, 0), arc.Grip)
            Assert.True(arc.Close())
            Assert.True(arc.IsLine)
            Dim off As eArc = DirectCast(DirectCast(arc.EntityClass, IcOffset).GetOffsetClone(arc, New Vector2d(5, 3), 2), eArc)
            Assert.True(off.IsLine)
            Assert.Equal({0.0, 2.0, 5.0, 2.0, 10.0, 2.0}, {off.Point0, off.Grip, off.Point1}.SelectMany(Function(v) {Math.Round(v(0), 9), Math.Round(v(1), 9)}))
        End Using
    End Sub

    ''' <summary>
    ''' A left-aligned text mirrored about a line along its own direction keeps its alignment and
    ''' angle; mirrored about a cross line it turns right-aligned.
    ''' </summary>
    <Fact>
    Public Sub TextMirroredAlongItsDirectionKeepsItsAlignment()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim t As New eText(cp.CurrentEntityList)
            t.Open()
            t.Text = "Wall"
            t.Close()
            Add(cp, t)
            cp.SelectEntities({t}, False, Nothing)
            Enter(cp, "mi", "0,-1", "10,-1")
            Assert.Equal(HorizontalAlignmentEnum.Left, t.Alignment.H)
            Assert.Equal(0.0, t.Angle, 9)
            cp.SelectEntities({t}, False, Nothing)
            Enter(cp, "mi", "-1,0", "-1,10")
            Assert.Equal(HorizontalAlignmentEnum.Right, t.Alignment.H)
            Assert.Equal(0.0, t.Angle, 9)
        End Using
    End Sub

    ''' <summary>
    ''' A 2x10 wood section (1.5 x 9.25) at the origin: aligned bottom-centre it stands on its
    ''' location, centred across it; aligned top-right it hangs below and left of it.
    ''' </summary>
    <Fact>
    Public Sub CrossSectionAlignmentPlacesItAboutItsLocation()
        Using cp As TormeVex.CadPanel = NewPanel()
            For Each c In {New With {.A = Alignment.BottomCenter, .B = {-0.75, 0.0, 0.75, 9.25}}, New With {.A = Alignment.TopRight, .B = {-1.5, -9.25, 0.0, 0.0}}}
                Dim cs As New eCrossSection(cp.CurrentEntityList)
                cs.Open()
                cs.CrossSectionProviderID = TormeVex.CadPanel.CrossSectionProvider_Wood
                cs.CrossSectionName = "2x10"
                cs.Alignment = c.A
                Assert.True(cs.Close())
                Assert.Equal(c.B, Bounds(Add(cp, cs)))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Automatic properties turned on before the section has a provider: the 2x10 chosen then has
    ''' the area 1.5 x 9.25.
    ''' </summary>
    <Fact>
    Public Sub CrossSectionAutoCalcSetBeforeItsShapeIsKept()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim cs As New eCrossSection(cp.CurrentEntityList)
            cs.Open()
            cs.AutoCalcProperties = True
            cs.CrossSectionProviderID = TormeVex.CadPanel.CrossSectionProvider_Wood
            cs.CrossSectionName = "2x10"
            Assert.True(cs.Close())
            Assert.True(cs.AutoCalcProperties)
            Assert.Equal(1.5 * 9.25, cs.Area, 9)
        End Using
    End Sub

    ''' <summary>
    ''' A 10 x 10 square whose last side, from (0,10) back to (0,0), is an arc through (-5,5), drawn
    ''' once from (0,0) and once begun at the arc's grip, so its arc runs through the closing copy.
    ''' Broken at (5,0), each opens into a polyline from there round to there that keeps the arc
    ''' at its grip: 5 + 10 + 10 + 5 long, and the half circle measured along its fence of 20
    ''' chords, 200 * sin(pi/40).
    ''' </summary>
    <Fact>
    Public Sub ShapeBrokenBeforeItsClosingArcKeepsTheArc()
        Dim grip As New Vector2d(-5, 5)
        For Each corners As Vector2d() In New Vector2d()() {
            New Vector2d() {New Vector2d(0, 0), New Vector2d(10, 0), New Vector2d(10, 10), New Vector2d(0, 10), grip},
            New Vector2d() {grip, New Vector2d(0, 0), New Vector2d(10, 0), New Vector2d(10, 10), New Vector2d(0, 10)}}
            Using cp As TormeVex.CadPanel = NewPanel()
                Dim shp As New eShape(cp.CurrentEntityList)
                shp.Open()
                For Each p As Vector2d In corners
                    shp.AddPoint(p)
                Next
                Assert.True(DirectCast(shp.EntityClass, IcArcData).SetArcSegment(shp, grip))
                Assert.True(shp.Close())
                Add(cp, shp)
                Dim ret As New MainClassLibrary.List(Of eEntity)
                Assert.True(DirectCast(shp.EntityClass, IcBreak).Break(shp, New Vector2d(5, 0), 0.001, ret))
                Dim pl As ePolyline = DirectCast(ret(0), ePolyline)
                Assert.Equal({5.0, 0.0, 10.0, 0.0, 10.0, 10.0, 0.0, 10.0, -5.0, 5.0, 0.0, 0.0, 5.0, 0.0}, pl.Points.SelectMany(Function(v) {v(0), v(1)}))
                Assert.True(pl.IsArcVertex(pl.Points(4)))
                Assert.Equal(30 + 200 * Math.Sin(Math.PI / 40), pl.Length, 9)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' A 10 x 10 square begun at the grip (-5,5) of its closing half circle from (0,10) to (0,0).
    ''' A fillet pick on the arc finds the arc, and the chord from the grip to (0,0) is no side.
    ''' </summary>
    <Fact>
    Public Sub FilletPickOnShapeBegunAtArcGripFindsTheClosingArc()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim shp As eShape = AddShapeWithArc(cp, 0, -5, 5, 0, 0, 10, 0, 10, 10, 0, 10)
            Dim fillet As IcFillet = DirectCast(shp.EntityClass, IcFillet), seg As eEntity.CornerJoinerClass.Segment = Nothing
            Assert.True(fillet.GetFilletSegment(shp, New Vector2d(-3, 9), 0.01, seg))
            Assert.Equal(eEntity.CornerJoinerClass.Segment.TypeEnum.Arc, seg.SegmentType)
            Assert.Equal({0.0, 10.0, 0.0, 0.0}, {seg.FromPoint, seg.ToPoint}.SelectMany(Function(v) {v(0), v(1)}))
            Assert.False(fillet.GetFilletSegment(shp, New Vector2d(-2.5, 2.5), 0.01, seg))
        End Using
    End Sub

    ''' <summary>
    ''' A 10 x 10 square whose right side is a half circle through (15,5), cut along y = 5: the
    ''' cut at the grip splits the arc into two quarter arcs, one on each piece. Cut along
    ''' y = 5 + x / 2, which meets the arc only at its end (10,10), the arc stays whole.
    ''' </summary>
    <Fact>
    Public Sub ShapeCutOnItsArcKeepsTheArcPieces()
        For Each c In {New With {.P0 = New Vector2d(-10, 5), .P1 = New Vector2d(20, 5), .Grips = {13.5355, 8.5355, 13.5355, 1.4645}},
                       New With {.P0 = New Vector2d(-10, 0), .P1 = New Vector2d(20, 15), .Grips = {15.0, 5.0}}}
            Using cp As TormeVex.CadPanel = NewPanel()
                Dim shp As eShape = AddShapeWithArc(cp, 2, 0, 0, 10, 0, 15, 5, 10, 10, 0, 10)
                Dim ret As New MainClassLibrary.List(Of eEntity)
                Dim cutLine As New MainClassLibrary.List(Of BoundarySegment)({BoundarySegment.NewLineSegment(Nothing, c.P0, c.P1, OnSegmentOptionEnum.IncludingEnds)})
                Assert.True(DirectCast(shp.EntityClass, IcCut).Cut(shp, cutLine, ret))
                Dim grips = ret.Cast(Of ePolyline).SelectMany(Function(pl) pl.Points.Where(Function(p) pl.IsArcVertex(p)))
                Assert.Equal(c.Grips, grips.SelectMany(Function(v) {Math.Round(v(0), 4), Math.Round(v(1), 4)}))
            End Using
        Next
    End Sub

    ''' <summary>
    ''' A range given to a spline that already holds one of its points adds only the new one.
    ''' </summary>
    <Fact>
    Public Sub SplineRangeWithAPointItHoldsAddsTheRest()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim sp As New eSpline(cp.CurrentEntityList)
            Dim held As New Vector2d(5, 5)
            sp.Open()
            sp.AddPoint(New Vector2d(0, 0))
            sp.AddPoint(held)
            Assert.True(sp.AddPointRange({held, New Vector2d(10, 0)}))
            Assert.Equal(3, sp.PointCount)
            Assert.True(sp.Close())
        End Using
    End Sub

End Class
