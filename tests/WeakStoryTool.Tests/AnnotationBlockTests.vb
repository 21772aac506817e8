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

End Class
