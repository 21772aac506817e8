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

End Class
