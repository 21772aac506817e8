Imports System.Reflection
Imports System.Windows.Forms
Imports MainClassLibrary
Imports TormeVex

''' <summary>
''' TormeVex commands as the panel runs them: cut and paste through the clipboard, hatch by picking a
''' point, copy to another layout, the connectivity list, and the hatch patterns read from HatchPatterns.txt.
''' </summary>
Public Class CommandTests

    ''' <summary>
    ''' The program itself is started here, and the cut and paste are made in its document's panel.
    ''' </summary>
    <Fact>
    Public Sub CutThenPastePlacesEntitiesRelativeToBasePoint()
        Dim result As Double() = Nothing
        Dim tm As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler tm.Tick, Sub()
                                Dim mf As WeakStoryTool.MainForm = Application.OpenForms.OfType(Of WeakStoryTool.MainForm).FirstOrDefault
                                If mf Is Nothing OrElse mf.ActiveDocument Is Nothing Then Return
                                tm.Stop()
                                Try
                                    result = CutAndPaste(mf.ActiveDocument.CadPanel)
                                Finally
                                    mf.ActiveDocument.FileUpdated = True
                                    mf.Close()
                                End Try
                            End Sub
        tm.Start()
        AppDomain.CurrentDomain.ExecuteAssemblyByName("WeakStoryTool")
        tm.Dispose()
        ' Entities added less those cut, undo marks the cut placed, and the pasted corners: the one
        ' that was at the base point lands on the picked point.
        Assert.Equal({0, 1, 30, 10, 40, 20}, result)
    End Sub

    Private Shared Function CutAndPaste(cp As TormeVex.CadPanel) As Double()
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
        Return {left, marks, pasted.Points(0)(0), pasted.Points(0)(1), pasted.Points(2)(0), pasted.Points(2)(1)}
    End Function

    <Fact>
    Public Sub HatchByPointFillsClosedShapeAroundPoint()
        Using cp As TormeVex.CadPanel = NewPanel()
            AddShape(cp, 10, 10, 20, 10, 20, 20, 10, 20)
            cp.ZoomExtents(True)
            cp.BeginTransaction(cp.GetCommandTransactor("HatchByPoint"))
            Enter(cp, "")
            Press(cp, 12, 12)
            Assert.EndsWith("(1) created so far.", cp.StatusMessage)
            Press(cp, 30, 30)
            Assert.Contains("no closed boundary found around the point.", cp.StatusMessage)
            Enter(cp, "")

            Dim h As eHatch = cp.CurrentEntityList.OfType(Of eHatch).Single
            Assert.Equal(100.0, h.Fills.Single.Area, 6)
        End Using
    End Sub

    <Fact>
    Public Sub ShapeInsideAreaBecomesHoleAndPointOnBoundaryIsRefused()
        Using cp As TormeVex.CadPanel = NewPanel()
            AddShape(cp, 10, 10, 20, 10, 20, 20, 10, 20)
            AddShape(cp, 13, 13, 15, 13, 15, 15, 13, 15)
            Dim view As New BoxAligned(0, 0, 40, 40)
            Dim bdys As New List(Of BoundarySegment)
            For Each e As eEntity In cp.CurrentEntityList
                bdys.AddRange(DirectCast(e.EntityClass, IcBoundary).GetAllBoundaries(e, SelectionContext.GetNewWindowSelectionContext(view, True)))
            Next
            Dim fill As IeShape = Nothing, holes As IeShape() = Nothing, msg As String = "", tooClose As Boolean, hbf As HatchBoundaryFinder = Nothing

            Assert.True(HatchBoundaryFinder.FindHatchBoundary(cp.CurrentEntityList, view, New Vector2d(11, 11), bdys, fill, holes, msg, tooClose, hbf))
            Assert.Equal(100.0, fill.Area, 6)
            Assert.Equal(4.0, holes.Single.Area, 6)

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
            cp.SelectEntities({AddShape(cp, 0, 0, 1, 0, 1, 1)}, False, Nothing)
            cp.BeginTransaction(cp.GetCommandTransactor("CopyToLayout"))
            ' Enter takes the first layout offered.
            Enter(cp, "")
            Assert.Equal(1, lo.EntityList.Count)
            Assert.Equal(0.5, first.EntityList.OfType(Of eShape).Single.Area, 6)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectivityListsSharedNodesOnce()
        Using cp As TormeVex.CadPanel = NewPanel()
            cp.SelectEntities({AddShape(cp, 0, 0, 1, 0, 1, 1), AddShape(cp, 0, 0, 1, 1, 0, 1)}, False, Nothing)
            cp.BeginTransaction(cp.GetCommandTransactor("Connectivity"))

            Using frm As Form = Application.OpenForms.OfType(Of ConnectivityForm).Single
                Dim nodes As String() = frm.Controls.Find("tbNodes", True)(0).Text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim elements As String() = frm.Controls.Find("tbElements", True)(0).Text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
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
                For x As Integer = 2 To 97
                    For y As Integer = 2 To 97
                        If bmp.GetPixel(x, y).A > 0 Then inked += 1
                    Next
                Next
                Assert.True(inked > 0, pattern.ToString)
            End Using
        Next
    End Sub

End Class
