Imports System.Reflection
Imports System.Windows.Forms
Imports MainClassLibrary
Imports TormeVex

''' <summary>
''' TormeVex drawing and editing commands typed on the panel's command line, and the input rules
''' they rest on: line/arc intersections, snapping to end and mid points, lengths in the panel's
''' units.
''' </summary>
Public Class CadCommandTests

    Private Shared Function Coordinates(ParamArray points As Vector2d()) As Double()
        Return points.SelectMany(Function(p) {Math.Round(p(0), 9), Math.Round(p(1), 9)}).ToArray
    End Function

#Region "Geometry and input"

    <Fact>
    Public Sub LineMeetsArcWithAndWithoutEndPoints()
        ' The quarter of the unit circle from (1, 0) to (0, 1), and a segment from the centre that
        ' ends on the arc's start point.
        Dim c As New Vector2d(0, 0), p1 As New Vector2d(1, 0), pts As Vector2d() = Nothing
        Assert.Equal(IntersectionResult.Point, Vector2d.Intersection(c, p1, OnSegmentOptionEnum.IncludingEnds, c, 1.0, 0.0, Math.PI / 2, OnSegmentOptionEnum.IncludingEnds, pts))
        Assert.Equal({1.0, 0.0}, Coordinates(pts.Single))
        ' Without end points, neither the segment's end nor the arc's start counts.
        Assert.Equal(IntersectionResult.None, Vector2d.Intersection(c, p1, OnSegmentOptionEnum.ExcludingEnds, c, 1.0, 0.0, Math.PI / 2, OnSegmentOptionEnum.IncludingEnds, pts))
        Assert.Equal(IntersectionResult.None, Vector2d.Intersection(c, p1, OnSegmentOptionEnum.IncludingEnds, c, 1.0, 0.0, Math.PI / 2, OnSegmentOptionEnum.ExcludingEnds, pts))
        ' A crossing inside both is found either way.
        Assert.Equal(IntersectionResult.Point, Vector2d.Intersection(c, New Vector2d(2, 2), OnSegmentOptionEnum.ExcludingEnds, c, 1.0, 0.0, Math.PI / 2, OnSegmentOptionEnum.ExcludingEnds, pts))
        Assert.Equal(Math.Sqrt(0.5), pts.Single()(0), 9)
    End Sub

    <Fact>
    Public Sub ClicksSnapToEndAndMidPoints()
        Using cp As TormeVex.CadPanel = NewPanel()
            AddLine(cp, 0, 0, 10, 0)
            ' The hover timer that a snapped point starts runs out at once.
            cp.CursorCP.HoverBasePointInterval = 100
            cp.CursorCP.SnapConstraint.Active = True
            Enter(cp, "line")
            Click(cp, 10.2, 0.2)
            Click(cp, 5.2, 0.3)
            Dim l As eLine = cp.CurrentEntityList.OfType(Of eLine).Last
            Assert.Equal({10.0, 0.0, 5.0, 0.0}, Coordinates(l.Point0, l.Point1))
        End Using
    End Sub

    ''' <summary>
    ''' A 10 x 10 square begun at the grip (-5,5) of its closing half circle from (0,10) to (0,0). A
    ''' click on the arc's lower half, near the chord from the grip to (0,0), snaps to the arc's
    ''' end (0,0), not to the chord's midpoint (-2.5,2.5).
    ''' </summary>
    <Fact>
    Public Sub ClickOnArcOfShapeBegunAtItsGripSnapsToTheArc()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim shp As eShape = AddShapeWithArc(cp, 0, -5, 5, 0, 0, 10, 0, 10, 10, 0, 10)
            cp.CursorCP.HoverBasePointInterval = 100
            cp.CursorCP.SnapConstraint.Active = True
            Enter(cp, "line")
            Click(cp, -3.2, 1.2)
            Click(cp, 5, 5)
            Assert.Equal({0.0, 0.0}, Coordinates(cp.CurrentEntityList.OfType(Of eLine).Single.Point0))
        End Using
    End Sub

    <Fact>
    Public Sub LengthsAreTakenInPanelUnits()
        Using cp As TormeVex.CadPanel = NewPanel()
            cp.LengthUnits = Units.GetUnits("ft")
            Assert.Equal(1.5, cp.Convert(18, "in", TormeVex.CadPanel.UnitsEnum.Length), 9)
            ' A typed point in other units is converted too.
            Enter(cp, "line")
            Enter(cp, "0,0")
            Enter(cp, "6in,18in")
            Assert.Equal({0.0, 0.0, 0.5, 1.5}, Coordinates(cp.CurrentEntityList.OfType(Of eLine).Single.Point0, cp.CurrentEntityList.OfType(Of eLine).Single.Point1))
        End Using
    End Sub

    <Fact>
    Public Sub ArcsMapThroughRotatedAndMirroredTransforms()
        ' The quarter of the unit circle from angle 0 to π/2, through a quarter turn, unmirrored
        ' and mirrored: the mapped start angle points at the mapped start point, and maps back.
        For Each mirrored As Boolean In {False, True}
            Dim t As New TransformProvider
            t.Angle = Math.PI / 2
            t.IsMirrored = mirrored
            Dim c As Vector2d = Nothing, r, startAngle, sweepAngle As Double
            TransformProvider.FromLocal(t, New Vector2d(0, 0), 1.0, 0.0, Math.PI / 2, c, r, startAngle, sweepAngle)
            Dim p As Vector2d = TransformProvider.FromLocal(t, New Vector2d(1, 0))
            Assert.Equal(Coordinates(p), Coordinates(New Vector2d(Math.Cos(startAngle), Math.Sin(startAngle))))
            TransformProvider.ToLocal(t, c, r, startAngle, sweepAngle, c, r, startAngle, sweepAngle)
            Assert.Equal({1.0, 0.0}, Coordinates(New Vector2d(Math.Cos(startAngle), Math.Sin(startAngle))))
        Next
    End Sub

#End Region

#Region "Editing commands"

    <Fact>
    Public Sub DivideSplitsLineIntoEqualPiecesAndCancelLeavesIt()
        Using cp As TormeVex.CadPanel = NewPanel()
            cp.SelectEntities({AddLine(cp, 0, 0, 10, 0)}, False, Nothing)
            Enter(cp, "div")
            Issue(cp, "", ConsoleControlEnum.Escape)
            Assert.EndsWith("canceled.", cp.StatusMessage)
            Assert.Equal(10.0, cp.CurrentEntityList.OfType(Of eLine).Single.Point1(0))

            Enter(cp, "div")
            Enter(cp, "4")
            Dim pieces As eLine() = cp.CurrentEntityList.OfType(Of eLine).ToArray
            Assert.Equal({0.0, 2.5, 5.0, 7.5}, pieces.Select(Function(l) l.Point0(0)))
            Assert.Equal({2.5, 5.0, 7.5, 10.0}, pieces.Select(Function(l) l.Point1(0)))
        End Using
    End Sub

    <Fact>
    Public Sub EraseRedundantRemovesEachOverlapOnceAndUndoRestoresThem()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim lines As eLine() = {AddLine(cp, 0, 0, 10, 0), AddLine(cp, 0, 0, 10, 0), AddLine(cp, 2, 0, 5, 0)}
            cp.UndoStack.PlaceUndoMark("lines")
            cp.SelectEntities(lines, False, Nothing)
            ' The short line lies on both long ones, but is removed once.
            Enter(cp, "er")
            Assert.EndsWith("(2) entities removed.", cp.StatusMessage)
            Assert.Same(lines(0), cp.CurrentEntityList.Single)
            Enter(cp, "u")
            Assert.Equal(3, cp.CurrentEntityList.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TrimCutsOffThePickedSide()
        Using cp As TormeVex.CadPanel = NewPanel()
            AddLine(cp, 5, -5, 5, 5)
            AddLine(cp, 0, 0, 10, 0)
            Enter(cp, "tr")
            Click(cp, 5, 3)
            Enter(cp, "")
            Click(cp, 8, 0)
            Enter(cp, "")
            ' The trimmed line takes the place of the one picked.
            Dim l As eLine = cp.CurrentEntityList.OfType(Of eLine).Last
            Assert.Equal({0.0, 0.0, 5.0, 0.0}, Coordinates(l.Point0, l.Point1))
        End Using
    End Sub

    <Fact>
    Public Sub FilletWithRadiusJoinsLinesByArc()
        Using cp As TormeVex.CadPanel = NewPanel()
            AddLine(cp, 0, 0, 10, 0)
            AddLine(cp, 10, 0, 10, 10)
            Enter(cp, "f")
            Key(cp, Keys.R)
            Enter(cp, "2")
            Click(cp, 5, 0)
            Click(cp, 10, 5)
            Dim pl As ePolyline = cp.CurrentEntityList.OfType(Of ePolyline).Single
            Assert.Equal({0.0, 0.0, 8.0, 0.0}, Coordinates(pl.Points(0), pl.Points(1)))
            Assert.Equal({10.0, 2.0, 10.0, 10.0}, Coordinates(pl.Points(3), pl.Points(4)))
        End Using
    End Sub

    ''' <summary>
    ''' A 10 x 10 square whose left side is an arc from (0,10) through (-2,5) to (0,0). Filleting
    ''' the arc with the bottom side rounds the corner at (0,0) and keeps the other corners.
    ''' </summary>
    <Fact>
    Public Sub FilletOfShapeArcWithASideKeepsItsOtherCorners()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim shp As eShape = AddShapeWithArc(cp, 4, 0, 0, 10, 0, 10, 10, 0, 10, -2, 5)
            Enter(cp, "f")
            Key(cp, Keys.R)
            Enter(cp, "1")
            Click(cp, -2, 5)
            Click(cp, 5, 0)
            Dim filleted As eShape = cp.CurrentEntityList.OfType(Of eShape).Single
            Assert.Equal({10.0, 0.0, 10.0, 10.0, 0.0, 10.0}, Coordinates(filleted.Points(3), filleted.Points(4), filleted.Points(5)))
        End Using
    End Sub

    <Fact>
    Public Sub ScaleByReferenceUsesRatioOfLengths()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim l As eLine = AddLine(cp, 0, 0, 10, 0)
            cp.SelectEntities({l}, False, Nothing)
            Enter(cp, "sc")
            Enter(cp, "0,0")
            Key(cp, Keys.R)
            Enter(cp, "10")
            Enter(cp, "5")
            Assert.Equal({0.0, 0.0, 5.0, 0.0}, Coordinates(l.Point0, l.Point1))
        End Using
    End Sub

    <Fact>
    Public Sub TrimWithCrossingLineCutsSpline()
        Using cp As TormeVex.CadPanel = NewPanel()
            AddLine(cp, 5, -5, 5, 5)
            Dim spl As New eSpline(cp.CurrentEntityList)
            spl.Open()
            spl.AddPointRange({New Vector2d(0, 0), New Vector2d(5, 1), New Vector2d(10, 0)})
            spl.Close()
            Add(cp, spl)
            Enter(cp, "tr")
            Click(cp, 5, 3)
            Enter(cp, "")
            ' L turns the selector into a crossing line, drawn across the right half.
            Key(cp, Keys.L)
            Click(cp, 8, -3)
            Click(cp, 8, 3)
            Enter(cp, "")
            Dim s As eSpline = cp.CurrentEntityList.OfType(Of eSpline).Single
            Assert.Equal({0.0, 0.0, 5.0, 1.0}, Coordinates(s.Points.First, s.Points.Last))
        End Using
    End Sub

    <Fact>
    Public Sub EllipseUndoAtThirdPointRepicksAxisEnd()
        Using cp As TormeVex.CadPanel = NewPanel()
            Enter(cp, "el")
            Enter(cp, "0,0", "10,0")
            ' U at the third point keeps the centre (5,0) and takes the axis end again.
            Key(cp, Keys.U)
            Enter(cp, "20,0", "5,3")
            Dim el As eEllipse = cp.CurrentEntityList.OfType(Of eEllipse).Single
            Assert.Equal({5.0, 0.0, 20.0, 0.0}, Coordinates(el.Center, el.Grip0))
            Assert.Equal(3.0, el.Radius1, 9)
        End Using
    End Sub

    <Fact>
    Public Sub HatchByPointTakesPatternFromPickedHatchedShape()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim src As eShape = AddShape(cp, 0, 0, 4, 0, 4, 4, 0, 4)
            AddShape(cp, 10, 0, 14, 0, 14, 4, 10, 4)
            cp.CurrentEntityList.Open()
            src.Open()
            src.HatchPattern = TormeVex.HatchPatternEnum.Cross
            src.Close()
            cp.CurrentEntityList.Close()
            Enter(cp, "h")
            Click(cp, 0, 2)
            Press(cp, 12, 2)
            Enter(cp, "")
            Assert.Equal(TormeVex.HatchPatternEnum.Cross, cp.CurrentEntityList.OfType(Of eHatch).Single.HatchPattern)
        End Using
    End Sub

    <Fact>
    Public Sub CreateIconSavesPngOfRequestedWidth()
        Using cp As TormeVex.CadPanel = NewPanel()
            cp.LengthUnits = Units.GetUnits("ft")
            AddLine(cp, -10, -10, 10, 10)
            Dim path As String = IO.Path.Combine(IO.Path.GetTempPath, "CreateIcon" & Guid.NewGuid.ToString("N") & ".png")
            ' A box 50 ft wide centred on the origin for the default 16 pixel icon: 0.32 pixels a foot, not a whole number.
            Enter(cp, "ico", "0,0")
            OnDialog(Of Form)(Sub(f)
                                  ' Mono's dialog names none of its controls: the file name box holds the proposed name.
                                  f.Controls.OfType(Of System.Windows.Forms.ComboBox).Single(Function(c) c.Text.StartsWith("Icon_")).Text = path
                                  f.Controls.OfType(Of System.Windows.Forms.Button).Single(Function(b) b.Text = "Save").PerformClick()
                              End Sub,
                              Sub() Enter(cp, "25,0"), Function(f) f.Text = "Save icon:")
            Using bmp As New Drawing.Bitmap(path)
                Assert.Equal(16, bmp.Width)
            End Using
            IO.File.Delete(path)
        End Using
    End Sub

#End Region

End Class
