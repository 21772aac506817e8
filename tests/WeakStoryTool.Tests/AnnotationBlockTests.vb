Imports System.Reflection
Imports System.Windows.Forms
Imports MainClassLibrary
Imports TormeVex

''' <summary>
''' TormeVex block, annotation, clipboard and mesh commands typed on the panel's command line.
''' </summary>
Public Class AnnotationBlockTests

    ''' <summary>
    ''' What the console sends when a response is typed and Enter pressed; the typed text also
    ''' filters a keyword list.
    ''' </summary>
    Private Shared Sub Enter(cp As TormeVex.CadPanel, response As String)
        cp.Console.AppendText(response)
        Issue(cp, response, ConsoleControlEnum.Enter)
    End Sub

    ''' <summary>
    ''' Presses OK on the modal dialog of type T once it opens.
    ''' </summary>
    Private Shared Sub PressOKOn(Of T As Form)()
        Dim tm As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                Dim f As T = Application.OpenForms.OfType(Of T).FirstOrDefault
                                If f Is Nothing Then Return
                                tm.Dispose()
                                CType(f.Controls.Find("OK_Button", True)(0), System.Windows.Forms.Button).PerformClick()
                            End Sub
        tm.Start()
    End Sub

    <Fact>
    Public Sub DefinedBlockIsInsertedScaledAndTurnedAtPoint()
        Using cp As TormeVex.CadPanel = NewPanel()
            cp.SelectEntities({AddShape(cp, 0, 0, 10, 0, 10, 5)}, False, Nothing)
            cp.BeginTransaction(cp.GetCommandTransactor("b"))
            Enter(cp, "B1")
            Enter(cp, "0,0")
            ' The shape is replaced by one reference to the new block.
            Assert.Equal("B1", cp.CurrentEntityList.OfType(Of eBlockReference).Single.BlockDefinition.Name)

            ' With one block defined, its name is taken at once.
            cp.BeginTransaction(cp.GetCommandTransactor("i"))
            Enter(cp, "20,20")
            Enter(cp, "2")
            Enter(cp, "90")
            Dim b As BoundingBox = cp.CurrentEntityList.OfType(Of eBlockReference).Last.BoundingBox
            Assert.Equal({10.0, 20.0, 20.0, 40.0}, {b.Left, b.Bottom, b.Right, b.Top}.Select(Function(v) Math.Round(v, 9)))
        End Using
    End Sub

    <Fact>
    Public Sub CentroidAreaPutsAreaAndCentroidFromBasePointOnClipboard()
        Using cp As TormeVex.CadPanel = NewPanel()
            cp.SelectEntities({AddShape(cp, 0, 0, 4, 0, 4, 2, 0, 2)}, False, Nothing)
            cp.BeginTransaction(cp.GetCommandTransactor("CentroidArea"))
            Enter(cp, "1,1")
            Assert.Equal("8" & vbTab & "1" & vbTab & "0" & vbTab & "Shape" & vbLf, Clipboard.GetText)
        End Using
    End Sub

    <Fact>
    Public Sub MeshOfRectangleCoversItsArea()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim rect As eShape = AddShape(cp, 0, 0, 4, 0, 4, 2, 0, 2)
            cp.SelectEntities({rect}, False, Nothing)
            PressOKOn(Of MeshOptionsDialog)()
            cp.BeginTransaction(cp.GetCommandTransactor("Mesh"))
            ' No hole entities.
            Enter(cp, "")
            Dim elements As eShape() = cp.CurrentEntityList.OfType(Of eShape).Where(Function(s) s IsNot rect).ToArray
            Assert.True(elements.Length > 1)
            Assert.Equal(8.0, elements.Sum(Function(s) s.Area), 6)
        End Using
    End Sub

    <Fact>
    Public Sub EnumNumbersSelectedTextsFromTheTop()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim texts As New List(Of eText)
            For Each y As Double In {0, 20, 10}
                Dim t As New eText(cp.CurrentEntityList)
                t.Open()
                t.Text = "x"
                Vector2d.Assign(New Vector2d(0, y), t.TextLocation)
                t.Close()
                texts.Add(Add(cp, t))
            Next
            cp.SelectEntities(texts, False, Nothing)
            PressOKOn(Of TextEnumeratorDialog)()
            cp.BeginTransaction(cp.GetCommandTransactor("Enum"))
            Enter(cp, "Vertically")
            Assert.Equal({"3", "1", "2"}, texts.Select(Function(t) t.Text))
        End Using
    End Sub

    ''' <summary>
    ''' A text placed at a point of the panel's current list.
    ''' </summary>
    Private Shared Function AddText(cp As TormeVex.CadPanel, text As String, x As Double, y As Double) As eText
        Dim t As New eText(cp.CurrentEntityList)
        t.Open()
        t.Text = text
        Vector2d.Assign(New Vector2d(x, y), t.TextLocation)
        t.Close()
        Return Add(cp, t)
    End Function

    ''' <summary>
    ''' The texts of the panel's current list with their locations, and its linear dimensions with
    ''' their shown text, measurement and points.
    ''' </summary>
    Private Shared Function Describe(cp As TormeVex.CadPanel) As String
        Dim s As String = ""
        For Each t As eText In cp.CurrentEntityList.OfType(Of eText)
            s &= "|" & t.Text & " " & t.TextLocation.ToString
        Next
        For Each dm As eDimensionLinear In cp.CurrentEntityList.OfType(Of eDimensionLinear)
            s &= "|" & CType(dm, IeAnnotation).TextRenderer.Text & " " & dm.Measurement & " " & String.Join(" ", {dm.Point0, dm.Point1, dm.Span0, dm.Span1, dm.TextLocation}.Select(Function(v) v.ToString))
        Next
        Return s
    End Function

    ''' <summary>
    ''' A building whose drawing holds two texts and a linear dimension typed with d, saved (as File ▸
    ''' Save does for a new document) and opened again, gives them back with the same texts, points
    ''' and measured value.
    ''' </summary>
    <Fact>
    Public Sub TextsAndLinearDimensionSavedAndReopened()
        Using mf As New WeakStoryTool.MainForm
            mf.Show()
            Dim d As WeakStoryTool.DocumentForm = mf.ActiveDocument
            Dim cp As TormeVex.CadPanel = d.CadPanel
            AddText(cp, "first", 10, 20)
            AddText(cp, "second | line", 30, 80)
            cp.BeginTransaction(cp.GetCommandTransactor("d"))
            Enter(cp, "0,0")
            Enter(cp, "120,0")
            Enter(cp, "60,30")
            Dim before As String = Describe(cp)
            Dim path As String = IO.Path.Combine(IO.Path.GetTempPath, "AnnotationBlockTests.wst")
            Dim ex As Exception = Nothing
            Assert.True(ApplicationFramework.DocumentForm.SaveAs(mf, d, path, ex), ex?.Message)
            Tool(mf, "bClose").PerformClick()
            Assert.Empty(mf.MdiChildren)

            ' Under the test host, Application.ProductVersion is MainClassLibrary's: the program's goes in.
            Dim lines As String() = IO.File.ReadAllLines(path)
            lines(Array.FindIndex(lines, Function(l) l.StartsWith("Version: "))) = "Version: " & GetType(WeakStoryTool.MainForm).Assembly.GetName.Version.ToString
            IO.File.WriteAllLines(path, lines)
            Assert.True(mf.Open(path, False))
            Assert.Equal(before, Describe(mf.ActiveDocument.CadPanel))
        End Using
    End Sub

    ''' <summary>
    ''' An unselected text on the program's panel is drawn as its text, not as the outline of its
    ''' box: the drawing holds ink inside the box.
    ''' </summary>
    <Fact>
    Public Sub UnselectedTextDrawnAsText()
        Using mf As New WeakStoryTool.MainForm
            mf.Show()
            Dim cp As TormeVex.CadPanel = mf.ActiveDocument.CadPanel
            Dim t As eText = AddText(cp, "WWWWWWWW", 0, 0)
            Assert.False(t.IsSelected)
            ' Messages still pending from Show are handled first, as on screen before the next command.
            Application.DoEvents()
            cp.Regen()
            Dim b As BoundingBox = t.BoundingBox
            Dim p0 As PointF = cp.ToPCS(b.Left, b.Top), p1 As PointF = cp.ToPCS(b.Right, b.Bottom)
            Using bmp As New Bitmap(cp.Width, cp.Height), g As Graphics = Graphics.FromImage(bmp)
                CType(M(cp, "buffer0"), BufferedGraphics).Render(g)
                Dim ink As Integer = 0
                For x As Integer = CInt(p0.X) + 3 To CInt(p1.X) - 3
                    For y As Integer = CInt(p0.Y) + 3 To CInt(p1.Y) - 3
                        If bmp.GetPixel(x, y).ToArgb <> cp.BackColor.ToArgb Then ink += 1
                    Next
                Next
                Assert.True(ink > 50, ink.ToString)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A right click (Enter) before any point ends the spline shape and leaves the leader waiting
    ''' for points; U after two spline points takes the second one back.
    ''' </summary>
    <Fact>
    Public Sub SplineShapeAndLeaderTakeRightClickBeforeAnyPointAndUndo()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim rightClick As New MouseEventArgs(MouseButtons.Right, 1, 200, 200, 0)
            UserInput.Enter(cp, "sps")
            Raise(cp, "OnMouseDown", rightClick)
            Assert.EndsWith("canceled.", cp.StatusMessage)
            UserInput.Enter(cp, "tl")
            Raise(cp, "OnMouseDown", rightClick)
            Assert.EndsWith("(at least three).", cp.StatusMessage)
            Issue(cp, "", ConsoleControlEnum.Escape)

            UserInput.Enter(cp, "sps", "0,0", "10,0")
            Key(cp, Keys.U)
            UserInput.Enter(cp, "10,10", "0,10", "")
            Dim sp As eSplineShape = cp.CurrentEntityList.OfType(Of eSplineShape).Single
            Assert.Equal("0 0 10 10 0 10 0 0", String.Join(" ", sp.Points.SelectMany(Function(p) {p(0), p(1)})))
        End Using
    End Sub

    ''' <summary>
    ''' With its delete option checked, the mesh command removes the fill and the hole it was given.
    ''' </summary>
    <Fact>
    Public Sub MeshWithDeleteOptionRemovesFillAndHole()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim fill As eShape = AddShape(cp, 0, 0, 4, 0, 4, 4, 0, 4)
            Dim hole As eShape = AddShape(cp, 1, 1, 2, 1, 2, 2, 1, 2)
            cp.SelectEntities({fill}, False, Nothing)
            UserInput.Enter(cp, "Mesh")
            Click(cp, 1, 1.5)
            OnDialog(Of MeshOptionsDialog)(Sub(f)
                                               Find(Of System.Windows.Forms.CheckBox)(f, "chkbDelete").Checked = True
                                               Find(Of System.Windows.Forms.Button)(f, "OK_Button").PerformClick()
                                           End Sub, Sub() UserInput.Enter(cp, ""))
            Assert.DoesNotContain(fill, cp.CurrentEntityList)
            Assert.DoesNotContain(hole, cp.CurrentEntityList)
            Assert.Equal(15.0, cp.CurrentEntityList.OfType(Of eShape).Sum(Function(s) s.Area), 6)
        End Using
    End Sub

    ''' <summary>
    ''' A click on an entity after Escape has abandoned a selection box picks that entity.
    ''' </summary>
    <Fact>
    Public Sub PickAfterAbandonedSelectionBoxSelectsEntity()
        Using cp As TormeVex.CadPanel = NewPanel()
            AddShape(cp, 0, 0, 10, 0, 10, 5)
            UserInput.Enter(cp, "e")
            Click(cp, 2, 4)
            Issue(cp, "", ConsoleControlEnum.Escape)
            Click(cp, 5, 0)
            UserInput.Enter(cp, "")
            Assert.Empty(cp.CurrentEntityList)
        End Using
    End Sub

    ''' <summary>
    ''' The hatch pattern is copied from a picked hatched shape to the selected one.
    ''' </summary>
    <Fact>
    Public Sub HatchPatternIsCopiedFromPickedShape()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim src As eShape = AddShape(cp, 0, 0, 4, 0, 4, 4, 0, 4)
            Dim dst As eShape = AddShape(cp, 10, 0, 14, 0, 14, 4, 10, 4)
            cp.CurrentEntityList.Open()
            src.Open()
            src.HatchPattern = TormeVex.HatchPatternEnum.Cross
            src.Close()
            cp.CurrentEntityList.Close()
            cp.SelectEntities({dst}, False, Nothing)
            UserInput.Enter(cp, "hp")
            Click(cp, 0, 2)
            Assert.Equal(TormeVex.HatchPatternEnum.Cross, dst.HatchPattern)
        End Using
    End Sub

    ''' <summary>
    ''' U after the second arc point and after the circle's diameter option goes back one step, as
    ''' the prompts offer.
    ''' </summary>
    <Fact>
    Public Sub ArcAndCircleUndoGoBackOneStep()
        Using cp As TormeVex.CadPanel = NewPanel()
            UserInput.Enter(cp, "a", "0,0", "10,0")
            Key(cp, Keys.U)
            UserInput.Enter(cp, "5,5", "10,0")
            Dim a As eArc = cp.CurrentEntityList.OfType(Of eArc).Single
            Assert.Equal({5.0, 0.0, 5.0}, {a.Center(0), a.Center(1), a.Radius}.Select(Function(v) Math.Round(v, 9)))

            UserInput.Enter(cp, "c", "0,0")
            Key(cp, Keys.D)
            Key(cp, Keys.U)
            UserInput.Enter(cp, "5,5", "8,9")
            Dim c As eCircle = cp.CurrentEntityList.OfType(Of eCircle).Single
            Assert.Equal({5.0, 5.0, 5.0}, {c.Center(0), c.Center(1), c.Radius}.Select(Function(v) Math.Round(v, 9)))
        End Using
    End Sub

    ''' <summary>
    ''' A piece trimmed again in the same run, or given back by U, is what the drawing's undo and
    ''' redo take away and give back.
    ''' </summary>
    <Fact>
    Public Sub TrimOfTrimmedPieceIsUndoneAndRedone()
        For Each undoLastPick As Boolean In {False, True}
            Using cp As TormeVex.CadPanel = NewPanel()
                AddLine(cp, 3, -5, 3, 5)
                AddLine(cp, 6, -5, 6, 5)
                AddLine(cp, 0, 0, 10, 0)
                cp.UndoStack.PlaceUndoMark("lines")
                UserInput.Enter(cp, "tr")
                Click(cp, 3, 3)
                Click(cp, 6, 3)
                UserInput.Enter(cp, "")
                Click(cp, 8, 0)
                Click(cp, 4.5, 0)
                If undoLastPick Then Key(cp, Keys.U)
                UserInput.Enter(cp, "")
                Dim after As String = Ends(cp)
                Assert.Equal(If(undoLastPick, "0 6", "0 3"), after)
                UserInput.Enter(cp, "u")
                Assert.Equal("0 10", Ends(cp))
                UserInput.Enter(cp, "Redo")
                Assert.Equal(after, Ends(cp))
            End Using
        Next
    End Sub

    ''' <summary>
    ''' The x of the ends of the panel's lines on the x axis.
    ''' </summary>
    Private Shared Function Ends(cp As TormeVex.CadPanel) As String
        Return String.Join(" ", cp.CurrentEntityList.OfType(Of eLine).Where(Function(l) l.Point0(1) = 0 AndAlso l.Point1(1) = 0).Select(Function(l) Math.Round(l.Point0(0), 9) & " " & Math.Round(l.Point1(0), 9)))
    End Function

    ''' <summary>
    ''' A renderer of the text drawn in 12 px Arial at the origin, with its layout saved.
    ''' </summary>
    Private Shared Function LaidOut(text As String, g As Graphics, Optional mode As MainClassLibrary.TextRenderer.RenderModeEnum = MainClassLibrary.TextRenderer.RenderModeEnum.Default) As MainClassLibrary.TextRenderer
        Dim t As New MainClassLibrary.TextRenderer With {.RenderMode = mode, .Text = text, .SaveLayout = True}
        MainClassLibrary.TextRenderer.Draw(t, g, New PointF(0, 0), Color.Black, New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel), Alignment.TopLeft, False, False)
        Return t
    End Function

    ''' <summary>
    ''' In "a3/4" only the number before the slash is a numerator: the letter keeps its full size.
    ''' </summary>
    <Fact>
    Public Sub LetterBeforeFractionKeepsItsSize()
        Using bmp As New Bitmap(100, 50), g As Graphics = Graphics.FromImage(bmp)
            Assert.Equal(LaidOut("a", g).LayoutSize.Width + LaidOut("3/4", g).LayoutSize.Width, LaidOut("a3/4", g).LayoutSize.Width, 3)
        End Using
    End Sub

    ''' <summary>
    ''' The word picked in text that starts with a space leaves the space out.
    ''' </summary>
    <Fact>
    Public Sub FirstWordAfterLeadingSpaceLeavesSpaceOut()
        Using bmp As New Bitmap(100, 50), g As Graphics = Graphics.FromImage(bmp)
            Dim t As MainClassLibrary.TextRenderer = LaidOut(" ab cd", g)
            Dim r As CharacterRange = MainClassLibrary.TextRenderer.GetWholeWord(t, 2)
            Assert.Equal({1, 2}, {r.StartIndex, r.Length})
            r = MainClassLibrary.TextRenderer.GetWholeWords(t, 2, 2)
            Assert.Equal({1, 2}, {r.StartIndex, r.Length})
        End Using
    End Sub

    ''' <summary>
    ''' In math mode, a point outside every char, with no closest char asked for, is at no index.
    ''' </summary>
    <Fact>
    Public Sub MathPointOutsideCharsIsAtNoIndex()
        Using bmp As New Bitmap(100, 50), g As Graphics = Graphics.FromImage(bmp)
            Dim t As MainClassLibrary.TextRenderer = LaidOut("2+3", g, MainClassLibrary.TextRenderer.RenderModeEnum.AsMathExpression)
            Dim outside As Boolean
            Assert.Equal(-1.0F, MainClassLibrary.TextRenderer.GetCharIndexAtPoint(t, New PointF(500, 500), False, outside))
        End Using
    End Sub

    ''' <summary>
    ''' Matching into a renderer that already shows an expression gives it the source's text.
    ''' </summary>
    <Fact>
    Public Sub MatchIntoMathRendererTakesSourceText()
        Dim mode = MainClassLibrary.TextRenderer.RenderModeEnum.AsMathExpression
        Dim source As New MainClassLibrary.TextRenderer With {.RenderMode = mode, .Text = "2+3"}
        Dim dest As New MainClassLibrary.TextRenderer With {.RenderMode = mode, .Text = "1"}
        MainClassLibrary.TextRenderer.Match(source, dest)
        Assert.Equal("2+3", dest.MathExpression.InputString)
    End Sub

End Class
