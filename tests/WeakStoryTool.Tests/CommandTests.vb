Imports System.Reflection
Imports System.Windows.Forms
Imports MainClassLibrary
Imports TormeVex

''' <summary>
''' TormeVex commands as the panel runs them: cut and paste through the clipboard, hatch by picking a
''' point, copy to another layout, the connectivity list, the hatch patterns read from HatchPatterns.txt,
''' arrays, divide by length, repeated copies, conversion to a picked block, continued dimensions, undo
''' while adding points, and Escape in the text editor.
''' </summary>
Public Class CommandTests

    ''' <summary>
    ''' The program itself is started here, and the cut and paste are made in its document's panel.
    ''' </summary>
    <Fact>
    Public Sub CutThenPastePlacesEntitiesRelativeToBasePoint()
        Dim result As Double() = Nothing
        ' This WinForms timer runs its Tick on this thread, and it fires while the program's
        ' message loop runs on the same thread. Ticks every 100 ms wait until the main form has an
        ' active document, stop the timer, and then run the cut and paste there.
        Dim tm As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler tm.Tick, Sub()
                                Dim mf As WeakStoryTool.MainForm = Application.OpenForms.OfType(Of WeakStoryTool.MainForm).FirstOrDefault
                                If mf Is Nothing OrElse mf.ActiveDocument Is Nothing Then Return
                                tm.Stop()
                                Try
                                    result = CutAndPaste(mf.ActiveDocument.CadPanel)
                                Finally
                                    ' Placed in Finally so that the form is closed even when
                                    ' CutAndPaste throws, which ends the program run the test is
                                    ' waiting on.
                                    mf.ActiveDocument.FileUpdated = True
                                    mf.Close()
                                End Try
                            End Sub
        tm.Start()
        ' Runs the program synchronously. If no tick ever found a document, result stays Nothing.
        AppDomain.CurrentDomain.ExecuteAssemblyByName("WeakStoryTool")
        tm.Dispose()
        ' Entities added less those cut, undo marks the cut placed, and the pasted corners: the one
        ' that was at the base point lands on the picked point.
        Assert.Equal({0, 1, 30, 10, 40, 20}, result)
    End Sub

    Private Shared Function CutAndPaste(cp As TormeVex.CadPanel) As Double()
        ' The count is taken before the square is added, so a result of 0 for left means the cut
        ' removed the added square.
        Dim count As Integer = cp.CurrentEntityList.Count
        cp.SelectEntities({AddShape(cp, 10, 10, 20, 10, 20, 20, 10, 20)}, False, Nothing)
        Dim marks As Integer = cp.UndoStack.CountUndo
        cp.BeginTransaction(cp.GetCommandTransactor("CutClipBase"))
        Enter(cp, "10,10")
        Dim left As Integer = cp.CurrentEntityList.Count - count
        marks = cp.UndoStack.CountUndo - marks

        cp.BeginTransaction(cp.GetCommandTransactor("PasteClip"))
        Enter(cp, "30,10")
        Dim pasted As eShape = cp.CurrentEntityList.OfType(Of eShape).Single
        ' Points(0) and Points(2) are opposite corners of the square.
        Return {left, marks, pasted.Points(0)(0), pasted.Points(0)(1), pasted.Points(2)(0), pasted.Points(2)(1)}
    End Function

    <Fact>
    Public Sub HatchByPointFillsClosedShapeAroundPoint()
        Using cp As TormeVex.CadPanel = NewPanel()
            ' The square spans 10 to 20 on both axes. The view is fitted to the drawing before the
            ' picks are made.
            AddShape(cp, 10, 10, 20, 10, 20, 20, 10, 20)
            cp.ZoomExtents(True)
            cp.BeginTransaction(cp.GetCommandTransactor("HatchByPoint"))
            Enter(cp, "")
            Press(cp, 12, 12)
            Assert.EndsWith("(1) created so far.", cp.StatusMessage)
            ' The pick at (30, 30) is outside every closed shape, so it adds nothing. The Enter
            ' that follows ends the command.
            Press(cp, 30, 30)
            Assert.Contains("no closed boundary found around the point.", cp.StatusMessage)
            Enter(cp, "")

            Dim h As eHatch = cp.CurrentEntityList.OfType(Of eHatch).Single
            ' A single hatch is left, holding one fill of 10 by 10 = 100.
            Assert.Equal(100.0, h.Fills.Single.Area, 6)
        End Using
    End Sub

    <Fact>
    Public Sub ShapeInsideAreaBecomesHoleAndPointOnBoundaryIsRefused()
        Using cp As TormeVex.CadPanel = NewPanel()
            AddShape(cp, 10, 10, 20, 10, 20, 20, 10, 20)
            ' The inner square spans 13 to 15, an area of 4.
            AddShape(cp, 13, 13, 15, 13, 15, 15, 13, 15)
            Dim view As New BoxAligned(0, 0, 40, 40)
            Dim bdys As New List(Of BoundarySegment)
            For Each e As eEntity In cp.CurrentEntityList
                ' Gathers boundary segments from each entity through its class's IcBoundary,
                ' inside a window selection of 0 to 40.
                bdys.AddRange(DirectCast(e.EntityClass, IcBoundary).GetAllBoundaries(e, SelectionContext.GetNewWindowSelectionContext(view, True)))
            Next
            Dim fill As IeShape = Nothing, holes As IeShape() = Nothing, msg As String = "", tooClose As Boolean, hbf As HatchBoundaryFinder = Nothing

            ' The point (11, 11) is inside the outer square and outside the inner one. The result
            ' is a fill of area 100 and the inner square as its single hole.
            Assert.True(HatchBoundaryFinder.FindHatchBoundary(cp.CurrentEntityList, view, New Vector2d(11, 11), bdys, fill, holes, msg, tooClose, hbf))
            Assert.Equal(100.0, fill.Area, 6)
            Assert.Equal(4.0, holes.Single.Area, 6)

            ' The point (15, 14) lies on the right edge of the inner square, so no boundary is
            ' returned and tooClose is set.
            Assert.False(HatchBoundaryFinder.FindHatchBoundary(cp.CurrentEntityList, view, New Vector2d(15, 14), bdys, fill, holes, msg, tooClose, hbf))
            Assert.True(tooClose)
        End Using
    End Sub

    <Fact>
    Public Sub CopyToLayoutAddsCopiesToChosenLayout()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim first As Layout = cp.CurrentLayout
            Dim lo As Layout = CType(cp.LayoutDictionary.GetNewItem, Layout)
            cp.LayoutDictionary.Open()
            cp.LayoutDictionary.Add(lo)
            cp.LayoutDictionary.Close()
            cp.CurrentLayout = lo
            ' The triangle (0, 0), (1, 0), (1, 1), area 0.5, is drawn in the new current layout.
            cp.SelectEntities({AddShape(cp, 0, 0, 1, 0, 1, 1)}, False, Nothing)
            cp.BeginTransaction(cp.GetCommandTransactor("CopyToLayout"))
            ' Enter takes the first layout offered.
            Enter(cp, "")
            ' The original stays in lo, and the copy goes to the first layout.
            Assert.Equal(1, lo.EntityList.Count)
            Assert.Equal(0.5, first.EntityList.OfType(Of eShape).Single.Area, 6)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectivityListsSharedNodesOnce()
        Using cp As TormeVex.CadPanel = NewPanel()
            ' The two triangles share the corners (0, 0) and (1, 1), which makes 4 distinct nodes.
            cp.SelectEntities({AddShape(cp, 0, 0, 1, 0, 1, 1), AddShape(cp, 0, 0, 1, 1, 0, 1)}, False, Nothing)
            cp.BeginTransaction(cp.GetCommandTransactor("Connectivity"))

            ' The command opens the form, and it is found among the open forms. The Using disposes
            ' of it.
            Using frm As Form = Application.OpenForms.OfType(Of ConnectivityForm).Single
                Dim nodes As String() = frm.Controls.Find("tbNodes", True)(0).Text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim elements As String() = frm.Controls.Find("tbElements", True)(0).Text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                ' There is one leading line followed by n1 to n4. Index 3 is n3, at (1, 1). Both
                ' elements reuse n1 and n3 instead of listing those nodes again.
                Assert.Equal(5, nodes.Length)
                Assert.Equal("n3" & vbTab & "+1.0000000000000000E+000" & vbTab & "+1.0000000000000000E+000", nodes(3))
                Assert.Equal({"e1" & vbTab & "n1" & vbTab & "n2" & vbTab & "n3", "e2" & vbTab & "n1" & vbTab & "n3" & vbTab & "n4"}, elements.Skip(1))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub HatchPatternsAreReadFromTheirFile()
        For Each pattern As TormeVex.HatchPatternEnum In {TormeVex.HatchPatternEnum.Concrete, TormeVex.HatchPatternEnum.Earth, TormeVex.HatchPatternEnum.Gravel,
                                                          TormeVex.HatchPatternEnum.Sand, TormeVex.HatchPatternEnum.Wood, TormeVex.HatchPatternEnum.Zigzag}
            ' The swatch shows one tile of the pattern inside its frame.
            Using bmp As Bitmap = HatchBrush.GetSwatch(pattern, New Size(100, 100))
                Dim inked As Integer = 0
                ' Counts non-transparent pixels two pixels in from each edge, so that only the
                ' tile inside the frame is counted.
                For x As Integer = 2 To 97
                    For y As Integer = 2 To 97
                        If bmp.GetPixel(x, y).A > 0 Then inked += 1
                    Next
                Next
                Assert.True(inked > 0, pattern.ToString)
            End Using
        Next
    End Sub

    Private Shared Function Corners(cp As TormeVex.CadPanel) As String()
        ' Takes each shape's first point, rounded, as "x,y" and sorts the results ordinally, so
        ' the order does not depend on the list. '-' sorts before digits, so "-3,-3" comes before
        ' "-3,-6", which comes before "-3,0".
        Return cp.CurrentEntityList.OfType(Of eShape).Select(Function(s) Math.Round(s.Points(0)(0)) & "," & Math.Round(s.Points(0)(1))).OrderBy(Function(c) c, StringComparer.Ordinal).ToArray
    End Function

    <Fact>
    Public Sub ArraysFollowTheCursorAndAddNothingWithoutExtentsOrSpacing()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim shp As eShape = AddShape(cp, 0, 0, 1, 0, 1, 1, 0, 1)
            ' Exact spacing 3 over extents of -10 gives columns and rows at 0, -3 and -6.
            cp.SelectEntities({shp}, False, Nothing)
            Enter(cp, "arr", "", "3,3", "0,0", "-10,-10")
            ' The original square plus 8 copies gives the 9 corners.
            Assert.Equal({"-3,-3", "-3,-6", "-3,0", "-6,-3", "-6,-6", "-6,0", "0,-3", "0,-6", "0,0"}, Corners(cp))
            ' A next point on the base point adds no copies.
            cp.SelectEntities({shp}, False, Nothing)
            Enter(cp, "arr", "", "3,3", "0,0", "0,0")
            Assert.Equal(9, cp.CurrentEntityList.Count)

            ' A polar array with zero angular spacing adds no copies either.
            For Each arrayType As String In {"Max", "Exact"}
                cp.SelectEntities({shp}, False, Nothing)
                Enter(cp, "arp")
                Choose(cp, arrayType)
                ' The status still reports success, and the count stays at 9.
                Enter(cp, "0", "0,0", "0,10")
                Assert.EndsWith("successful.", cp.StatusMessage)
                Assert.Equal(9, cp.CurrentEntityList.Count)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DivideByZeroLengthFailsAndLeavesLine()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim l As New eLine(cp.CurrentEntityList)
            l.Open()
            ' Only Point1 is set, to (10, 0).
            Vector2d.Assign(New Vector2d(10, 0), l.Point1)
            l.Close()
            cp.SelectEntities({Add(cp, l)}, False, Nothing)
            Enter(cp, "divL", "0", "")
            Assert.EndsWith("target length cannot be zero", cp.StatusMessage)
            ' The failed command does not leave the entity list open, and the line's Point1 is
            ' unchanged.
            Assert.False(cp.CurrentEntityList.IsOpen)
            Assert.Equal(10.0, cp.CurrentEntityList.OfType(Of eLine).Single.Point1(0))
        End Using
    End Sub

    <Fact>
    Public Sub CopyAddAfterUndoMeasuresFromTheLastCopyLeft()
        Using cp As TormeVex.CadPanel = NewPanel()
            cp.SelectEntities({AddShape(cp, 20, 20, 21, 20, 21, 21)}, False, Nothing)
            ' The shapes at (0, 0) and (60, 20) stay in place while the copies are made.
            AddShape(cp, 0, 0, 1, 0)
            AddShape(cp, 60, 20, 61, 20)
            Enter(cp, "coa")
            ' The base point is (20, 20). Copies go to 30 and to 35.
            Click(cp, 20, 20)
            Click(cp, 30, 20)
            Click(cp, 35, 20)
            ' The copy at 35 goes, and the next distance is taken from the copy at 30.
            Key(cp, Keys.U)
            Click(cp, 40, 20)
            Enter(cp, "")
            ' The copy at 35 is gone, and one stands at 40 instead.
            Assert.Equal({"0,0", "20,20", "30,20", "40,20", "60,20"}, Corners(cp))
        End Using
    End Sub

    <Fact>
    Public Sub ConvertGivesBlockReferenceThePickedReferencesBlock()
        Using cp As TormeVex.CadPanel = NewPanel()
            For Each b As String In {"B1", "B2"}
                Dim x As Integer = If(b = "B1", 0, 20)
                ' Each triangle becomes a block, B1 at (0, 0) or B2 at (20, 0), with a reference
                ' to it.
                cp.SelectEntities({AddShape(cp, x, 0, x + 10, 0, x + 10, 5)}, False, Nothing)
                cp.BeginTransaction(cp.GetCommandTransactor("b"))
                Choose(cp, b)
                Choose(cp, x & ",0")
            Next
            cp.ZoomExtents(True)
            ' The first reference, the one to B1, is selected before the conversion.
            cp.SelectEntities({cp.CurrentEntityList.OfType(Of eBlockReference).First}, False, Nothing)
            ' The spatial indexes of the list and of each block are built on worker threads, and a
            ' block's finished index reaches the panel through its message queue, which requeues its
            ' references: pump until the list's index is up to date and a pick at 25,2 finds B2.
            Threading.SpinWait.SpinUntil(Function()
                                             Application.DoEvents()
                                             ' Waits until the list's index reports that it is up
                                             ' to date and a preview pick at (25, 2), within the
                                             ' cursor's pick radius, finds something. SpinUntil
                                             ' gives up after 5000 ms without throwing, so a slow
                                             ' index shows up as a failed assertion at 740.
                                             Return CBool(M(M(cp.CurrentEntityList, "spacialIndex"), "IsUpdated")) AndAlso TormeVex.CadPanel.GetSelectionPreview(cp.CurrentEntityList, New Vector2d(25, 2), cp.CursorCP.PickZoneRadiusWCS, True)
                                         End Function, 5000)
            Enter(cp, "conv")
            Click(cp, 25, 2)
            Assert.Equal({"B2", "B2"}, cp.CurrentEntityList.OfType(Of eBlockReference).Select(Function(r) r.BlockDefinition.Name))
        End Using
    End Sub

    <Fact>
    Public Sub ConvertToAPickedReferenceKeepsEachTargetsOwnPoints()
        Using cp As TormeVex.CadPanel = NewPanel()
            ' Draws a viewport from (20, 0) to (30, 10).
            Enter(cp, "vp", "20,0", "30,10")
            cp.SelectEntities({AddShape(cp, 0, 0, 10, 0, 10, 5, 0, 5)}, False, Nothing)
            Enter(cp, "conv")
            Click(cp, 30, 5)
            ' The rectangle becomes a viewport but keeps its own corner at (0, 0).
            Assert.Equal({"0,0", "20,0"}, Corners(cp))
            Assert.Equal(2, cp.CurrentEntityList.OfType(Of eViewport).Count)
        End Using
        ' A line to a picked spline and a shape to a picked spline shape: the reference lies right
        ' of x = 15, the target left of it.
        For Each c As String In {"line", "shape"}
            Using cp As TormeVex.CadPanel = NewPanel()
                Dim make As Func(Of Double, eEntity) = Function(x) If(c = "line", AddLine(cp, x, 0, x + 10, 10), AddShape(cp, x, 0, x + 10, 0, x + 10, 10))
                ' The reference starts at x 20 and the target at x 0.
                Dim ref As eEntity = make(20), target As eEntity = make(0)
                cp.SelectEntities({ref}, False, Nothing)
                Enter(cp, "conv")
                Choose(cp, "Spline")
                cp.SelectEntities({target}, False, Nothing)
                Enter(cp, "conv")
                Click(cp, 25, 5)
                ' The target is replaced rather than changed in place. Two point-list entities
                ' remain.
                Assert.DoesNotContain(target, cp.CurrentEntityList)
                Assert.Equal(2, cp.CurrentEntityList.OfType(Of IePointList).Count)
                For Each e As IePointList In cp.CurrentEntityList.OfType(Of IePointList)
                    ' Distinct on "x < 15" leaves a single value only when every point lies on the
                    ' same side of 15. This shows that the target kept its own points.
                    Assert.Single(e.Points.Select(Function(p) p(0) < 15).Distinct)
                Next
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ConvertShapeChosenAsPolylineToSplineTracesTheShape()
        ' A shape passes the Polyline kind's filter; it goes to the Spline keyword, then to a picked
        ' spline (made from a line right of x = 15).
        For Each picked As Boolean In {False, True}
            Using cp As TormeVex.CadPanel = NewPanel()
                If picked Then
                    cp.SelectEntities({AddLine(cp, 20, 0, 30, 10)}, False, Nothing)
                    Enter(cp, "conv")
                    Choose(cp, "Spline")
                End If
                ' The triangle (0, 0), (10, 0), (10, 10) is clicked on its bottom edge at (5, 0).
                Dim shp As eShape = AddShape(cp, 0, 0, 10, 0, 10, 10)
                Enter(cp, "conv")
                Choose(cp, "Polyline")
                Click(cp, 5, 0)
                Enter(cp, "")
                If picked Then Click(cp, 25, 5) Else Choose(cp, "Spline")
                Assert.DoesNotContain(shp, cp.CurrentEntityList)
                Dim spl As eSpline = cp.CurrentEntityList.OfType(Of eSpline).Single(Function(e) e.Points(0)(0) < 15)
                ' The spline traces the triangle and closes by repeating (0, 0).
                Assert.Equal({"0,0", "10,0", "10,10", "0,0"}, spl.Points.Select(Function(p) p(0) & "," & p(1)))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ConvertSplineShapeToShapeGivesAClosedValidShape()
        Using cp As TormeVex.CadPanel = NewPanel()
            ' Draws a spline shape through the corners of a 10 by 10 square.
            Enter(cp, "sps", "0,0", "10,0", "10,10", "0,10", "")
            cp.SelectEntities(cp.CurrentEntityList.ToArray, False, Nothing)
            ' Shape is the only kind offered, so it is taken at once.
            Enter(cp, "conv")
            Dim shp As eShape = cp.CurrentEntityList.OfType(Of eShape).Single
            ' The shape repeats its first point at the end and is closed and valid.
            Assert.Equal({"0,0", "10,0", "10,10", "0,10", "0,0"}, shp.Points.Select(Function(p) p(0) & "," & p(1)))
            Assert.True(shp.IsValid AndAlso Not shp.IsOpen, shp.ValidationMessage)
        End Using
    End Sub

    <Fact>
    Public Sub DimensionContinueTakesNextPointAfterFailedOne()
        Using cp As TormeVex.CadPanel = NewPanel()
            ' The first dimension runs from 0 to 10, placed at (5, 5).
            Enter(cp, "dc", "0,0", "10,0", "5,5")
            ' A dimension far too big for the drawing is refused, and the next point is taken.
            Enter(cp, "100000000,0")
            Assert.Contains("that one failed", cp.StatusMessage)
            Enter(cp, "20,0")
            ' The refused point adds nothing. Two dimensions remain, with Point1 x values of 10
            ' and 20.
            Assert.Equal({10.0, 20.0}, cp.CurrentEntityList.OfType(Of eDimensionLinear).Select(Function(d) d.Point1(0)))
        End Using
    End Sub

    <Fact>
    Public Sub AddPointUndoGoesBackNoFurtherThanItsOwnRun()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim a As eShape = AddShape(cp, 0, 0, 10, 0, 10, 10, 0, 10)
            Dim b As eShape = AddShape(cp, 20, 0, 30, 0, 30, 10, 20, 10)
            cp.SelectEntities({a}, False, Nothing)
            Enter(cp, "ap")
            ' The click adds a point to a at (5, 0), which gives it 5 points.
            Click(cp, 5, 0)
            Enter(cp, "")
            ' U before any point of the next run has nothing to take back.
            cp.SelectEntities({b}, False, Nothing)
            Enter(cp, "ap")
            Key(cp, Keys.U)
            Key(cp, Keys.U)
            Enter(cp, "")
            ' b keeps its 4 points, one fewer than a, and its first point still has x 20.
            Assert.Equal(a.Points.Count - 1, b.Points.Count)
            Assert.Equal(20.0, b.Points(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub EditAnnotationEscapeKeepsTheText()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim t As New eText(cp.CurrentEntityList)
            t.Open()
            t.Text = "Hello"
            t.Close()
            cp.SelectEntities({Add(cp, t)}, False, Nothing)
            Enter(cp, "ed")
            ' The editor's text is changed to "Changed" before Escape is pressed.
            CType(M(cp.Controls.Find("AnnotationEditor", True)(0), "textBox"), Control).Text = "Changed"
            ' A KeyDown message whose WParam is the Escape key code and whose window handle is
            ' zero. It is passed directly to the editor's key handler.
            Dim esc As Message = Message.Create(IntPtr.Zero, CInt(WM_MessageEnum.KeyDown), New IntPtr(CInt(Keys.Escape)), IntPtr.Zero)
            CType(cp.GetCommandTransactor("ed"), ItEditor).EditorProcessKeyDown(esc)
            Assert.Equal("Hello", t.Text)
        End Using
    End Sub

End Class
