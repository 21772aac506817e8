Imports System.Drawing.Printing
Imports System.Reflection
Imports WF = System.Windows.Forms
Imports MainClassLibrary
Imports WeakStoryTool

''' <summary>
''' Printing the report (J20): the print dialog with its options, pagination of the document by
''' option, the pages as printed, the print settings file, and the CAD panel's print commands.
''' </summary>
Public Class PrintingTests

    Private Const AllParts As DocumentForm.IncludeInReportEnum = DocumentForm.IncludeInReportEnum.SheatingAssemblies Or
        DocumentForm.IncludeInReportEnum.WallLayout Or DocumentForm.IncludeInReportEnum.WallTable Or DocumentForm.IncludeInReportEnum.Summary

    ''' <summary>
    ''' The program's first document as a two-story box, 30 x 40 ft, with walls on all four sides
    ''' of both stories.
    ''' </summary>
    Friend Shared Function NewBuilding(mf As MainForm) As DocumentForm
        mf.Show()
        ' The Levels view, where the user draws the levels.
        Tool(mf, "bView2").PerformClick()
        Dim d As DocumentForm = mf.ActiveDocument
        Dim a As SheathingAssembly = d.SheathingAssemblies.GetNew
        d.SheathingAssemblies.Add(a)
        a.AssemblySpec = "STUCCO+GWB"
        Dim corners As Vector2d() = {New Vector2d(0, 0), New Vector2d(360, 0), New Vector2d(360, 480), New Vector2d(0, 480)}
        For i As Integer = 0 To 2
            d.ActiveLevel = d.Levels(i)
            If i > 0 Then
                Dim s As New eLevel(d.CadPanel.CurrentEntityList)
                s.Open()
                eLevel.AddPointRange(s, corners)
                s.Close()
                Add(d, s)
            End If
            For j As Integer = 0 To If(i < 2, 3, -1)
                Dim w As New eShearwall(d.CadPanel.CurrentEntityList)
                w.Open()
                Vector2d.Assign(corners(j), w.Point0)
                Vector2d.Assign(corners((j + 1) Mod 4), w.Point1)
                w.SheathingAssembly = a
                w.Close()
                Add(d, w)
            Next
        Next
        Return d
    End Function

    Private Shared Sub Add(d As DocumentForm, en As TormeVex.eEntity)
        d.CadPanel.CurrentEntityList.Open()
        d.CadPanel.CurrentEntityList.Add(en)
        d.CadPanel.CurrentEntityList.Close()
    End Sub

    Private Shared Function PageCount(mf As MainForm, parts As DocumentForm.IncludeInReportEnum) As Integer
        mf.ActiveDocument.IncludeInReport = parts
        mf.PrintDocument.Paginate()
        Assert.False(mf.PrintDocument.PaginationError, mf.PrintDocument.PaginationErrorMessage)
        Return mf.PrintDocument.MaximumPage
    End Function

    Private Shared Function Preview(pd As MainClassLibrary.Printing.PrintDocument, page As Integer) As Bitmap
        Dim pb As Rectangle = pd.PrintPageEventArgs.PageBounds
        Dim bmp As New Bitmap(pb.Width, pb.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            pd.Preview(page, g)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Counts the pixels in r that are dark (text, lines) or strongly coloured (walls, curves).
    ''' </summary>
    Private Shared Function Inked(bmp As Bitmap, r As Rectangle, coloured As Boolean) As Integer
        For x As Integer = r.Left To r.Right - 1
            For y As Integer = r.Top To r.Bottom - 1
                Dim c As Color = bmp.GetPixel(x, y)
                Dim spread As Integer = Math.Max(c.R, Math.Max(c.G, c.B)) - Math.Min(c.R, Math.Min(c.G, c.B))
                If If(coloured, spread > 80, c.GetBrightness < 0.3) Then Inked += 1
            Next
        Next
    End Function

    ''' <summary>
    ''' Runs action on each idle turn of the message loop while a dialog is shown.
    ''' </summary>
    Private Shared Function OnIdle(action As Action) As EventHandler
        Dim h As EventHandler = Sub(s, e) action()
        AddHandler WF.Application.Idle, h
        Return h
    End Function

    <Fact>
    Public Sub PrintDialogOptionsChooseTheReportParts()
        Using mf As New MainForm
            mf.Show()
            Dim d As DocumentForm = mf.ActiveDocument
            Dim pagesBefore As Integer, optionsDone As Boolean
            Dim h As EventHandler = OnIdle(
                Sub()
                    Dim po As WF.Form = WF.Application.OpenForms.OfType(Of PrintOptionsForm).FirstOrDefault
                    Dim ps As WF.Form = WF.Application.OpenForms.OfType(Of MainClassLibrary.Printing.PrintSetupDialog).FirstOrDefault
                    If mf.PrintDocument.IsPaginating Then
                        Return
                    ElseIf po IsNot Nothing Then
                        CType(po.Controls.Find("WallTable", True)(0), WF.CheckBox).Checked = True
                        CType(po.Controls.Find("bOK", True)(0), WF.Button).PerformClick()
                        optionsDone = True
                    ElseIf ps IsNot Nothing AndAlso Not optionsDone Then
                        pagesBefore = mf.PrintDocument.MaximumPage
                        ps.Controls.OfType(Of WF.FlowLayoutPanel).Single.Controls.OfType(Of WF.Button).Single(Function(b) b.Text = "Options...").PerformClick()
                    ElseIf ps IsNot Nothing AndAlso ps.Controls.Find("lblPageNumber", True)(0).Text.EndsWith(" of " & mf.PrintDocument.MaximumPage) Then
                        ps.Close()
                    End If
                End Sub)
            Try
                mf.PrintDocument.ShowPrintDialog(mf)
            Finally
                RemoveHandler WF.Application.Idle, h
            End Try
            ' Wall Table is added to the default parts, and the preview shows the tables.
            Assert.Equal(DocumentForm.IncludeInReportEnum.GeneralProperties Or AllParts, d.IncludeInReport)
            Assert.True(mf.PrintDocument.MaximumPage > pagesBefore)
            Assert.True(IO.File.Exists(MainClassLibrary.Printing.PrintDocument.GetSettingsFilePath))
        End Using
    End Sub

    <Fact>
    Public Sub SummaryIsPrintedOnlyAfterAValidAnalysis()
        Using mf As New MainForm
            Dim d As DocumentForm = NewBuilding(mf)
            ' General alone: the texts; the reference geometry holds no entity, so no layout page.
            Assert.Equal(1, PageCount(mf, DocumentForm.IncludeInReportEnum.None))
            Assert.Equal(1, PageCount(mf, DocumentForm.IncludeInReportEnum.Summary))
            d.Analyze()
            Assert.True(PageCount(mf, DocumentForm.IncludeInReportEnum.Summary) > 1)
        End Using
    End Sub

    <Fact>
    Public Sub WallLayoutIsPrintedBelowItsTitle()
        Using mf As New MainForm
            NewBuilding(mf)
            Dim n As Integer = PageCount(mf, DocumentForm.IncludeInReportEnum.WallLayout)
            Dim mb As Rectangle = mf.PrintDocument.PrintPageEventArgs.MarginBounds
            Dim title As New Rectangle(mb.Left, mb.Top, mb.Width, 25)
            Dim layouts As Integer = 0
            For i As Integer = 1 To n
                Using bmp As Bitmap = Preview(mf.PrintDocument, i)
                    If Inked(bmp, New Rectangle(mb.Left, mb.Top + 25, mb.Width, mb.Height - 25), True) = 0 Then Continue For
                    ' The walls of the level are drawn under the title, which stays readable.
                    layouts += 1
                    Assert.True(Inked(bmp, title, False) > 50)
                    Assert.Equal(0, Inked(bmp, title, True))
                End Using
            Next
            ' Each level, and the ground level once more after retrofit.
            Assert.Equal(4, layouts)
        End Using
    End Sub

    <Fact>
    Public Sub PrintedPagesCarryChartAndFooter()
        Using mf As New MainForm
            NewBuilding(mf)
            Dim pd As MainClassLibrary.Printing.PrintDocument = mf.PrintDocument
            pd.HeaderFooter.FooterCenter = "Page [Page] of [Pages]"
            Dim n As Integer = PageCount(mf, DocumentForm.IncludeInReportEnum.SheatingAssemblies)
            Dim controller As New PreviewPrintController
            pd.PrintController = controller
            pd.PrinterSettings.PrintRange = PrintRange.AllPages
            pd.Print()
            Dim pages As PreviewPageInfo() = controller.GetPreviewPageInfo
            Assert.Equal(n, pages.Length)

            Dim e As MainClassLibrary.Printing.PrintPageEventArgs = pd.PrintPageEventArgs
            Dim footer As New Rectangle(e.PageBounds.Left + 50, e.PageBounds.Bottom - 40 - 20, e.PageBounds.Width - 100, 20)
            ' Page 3 is the layer chart, drawn at the top of the margins, 0.7 times as high as wide.
            Dim chart As New Rectangle(e.MarginBounds.Left, e.MarginBounds.Top, e.MarginBounds.Width, CInt(e.MarginBounds.Width * 0.7))
            Dim below As New Rectangle(chart.Left, chart.Bottom + 10, chart.Width, e.MarginBounds.Bottom - chart.Bottom - 10)
            Using bmp As New Bitmap(pages(2).Image)
                Assert.True(Inked(bmp, chart, True) > 500)
                Assert.Equal(0, Inked(bmp, below, False))
                Assert.True(Inked(bmp, footer, False) > 20)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PrintSettingsAreWrittenAndReadBack()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath, "PrintingTests.printsettings")
        Dim pd As New MainClassLibrary.Printing.PrintDocument("t", Nothing, Nothing)
        pd.DefaultPageSettings.Landscape = True
        pd.DefaultPageSettings.Margins = New Margins(60, 70, 80, 90)
        pd.FirstPageNumber = 4
        pd.HeaderFooter.HeaderLeft = "[File]"
        pd.HeaderFooter.FooterRight = "Page [Page]"
        MainClassLibrary.Printing.PrintDocument.WriteSettings(pd, path)

        Dim pd2 As New MainClassLibrary.Printing.PrintDocument("t", Nothing, Nothing)
        Dim msg As String = ""
        Assert.True(MainClassLibrary.Printing.PrintDocument.ReadSettings(pd2, path, msg), msg)
        Assert.True(pd2.DefaultPageSettings.Landscape)
        Assert.Equal(New Margins(60, 70, 80, 90), pd2.DefaultPageSettings.Margins)
        Assert.Equal(4, pd2.FirstPageNumber)
        Assert.True(pd.HeaderFooter = pd2.HeaderFooter)

        ' Another version of the file is refused, and so is a missing file.
        IO.File.WriteAllText(path, IO.File.ReadAllText(path).Replace("Version = 1.4", "Version = 1.3"))
        Assert.False(MainClassLibrary.Printing.PrintDocument.ReadSettings(pd2, path, msg))
        Assert.Equal("The version of the printer settings file is not current.", msg)
        Assert.False(MainClassLibrary.Printing.PrintDocument.ReadSettings(pd2, IO.Path.Combine(path, "none"), msg))
        IO.File.Delete(path)
    End Sub

    <Fact>
    Public Sub PrintAreaCommandsDecideTheLayoutPages()
        Using cp As New TormeVex.CadPanel
            cp.RegisterDefaultCommands()
            Dim lo As TormeVex.Layout = cp.CurrentLayout
            Dim pw As Double = lo.PrintablePaperSizeWCS(0), ph As Double = lo.PrintablePaperSizeWCS(1)
            ' A triangle three pages wide and half a page high; its long side crosses every page.
            Dim shp As New TormeVex.eShape(cp.CurrentEntityList)
            shp.Open()
            For Each p As Vector2d In {New Vector2d(0, 0), New Vector2d(3 * pw, 0), New Vector2d(3 * pw, 0.5 * ph)}
                shp.AddPoint(p)
            Next
            shp.Close()
            cp.CurrentEntityList.Open()
            cp.CurrentEntityList.Add(shp)
            cp.CurrentEntityList.Close()
            cp.Size = New Size(1000, 600)
            cp.ZoomExtents(True)
            Dim pages As Func(Of Integer) =
                Function()
                    Dim pd As New MainClassLibrary.Printing.PrintDocument("t", Nothing, Nothing)
                    lo.AssignPrintSettingsTo(pd)
                    pd.PrintPageEventArgs.Initialize(Graphics.FromImage(New Bitmap(1, 1)), True)
                    lo.Paginate(pd.PrintPageEventArgs, New TormeVex.Layout.PaginationArgs(Nothing, Nothing, Nothing))
                    Return pd.PrintPageEventArgs.PendingPage.Number
                End Function
            ' The layout follows the extents until a print area is picked.
            Assert.Equal(4, pages())

            cp.BeginTransaction(cp.GetCommandTransactor("pa"))
            Press(cp, 0, 0)
            Press(cp, 1.5 * pw, 0.5 * ph)
            Assert.False(lo.UseCadPanelExtents)
            Assert.Equal(1.5, lo.PrintArea.Width / pw, 2)
            Assert.Equal(2, pages())
            Assert.True(lo.ShowPrintArea)

            ' X, pressed at the prompt, goes back to the extents.
            Dim pa As TormeVex.tTransactor = cp.GetCommandTransactor("pa")
            cp.BeginTransaction(pa)
            GetType(TormeVex.tTransactor).GetMethod("HandleCharCommand", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pa, {"X"c})
            Assert.True(lo.UseCadPanelExtents)
            Assert.Equal(4, pages())

            cp.BeginTransaction(cp.GetCommandTransactor("prt"))
            Assert.False(lo.ShowPrintArea)

            ' A page frame drawn with prd lies on the no-plot layer "Pages".
            cp.BeginTransaction(cp.GetCommandTransactor("prd"))
            Press(cp, 0, 0)
            Dim pg As TormeVex.ePage = cp.CurrentEntityList.OfType(Of TormeVex.ePage).Single
            Assert.True(pg.Layer.Name = "Pages" AndAlso pg.Layer.IsNoPlot)
            Assert.Equal(pw, pg.BoundingBox.Width, 6)
        End Using
    End Sub

    ''' <summary>
    ''' The page boxes the panel draws follow the print area: a picked area of 1.5 pages, then the
    ''' extents again, then the extents grown by a line.
    ''' </summary>
    <Fact>
    Public Sub ScreenPagesFollowThePrintArea()
        Using cp As TormeVex.CadPanel = NewPanel()
            Dim lo As TormeVex.Layout = cp.CurrentLayout
            Dim pw As Double = lo.PrintablePaperSizeWCS(0), ph As Double = lo.PrintablePaperSizeWCS(1)
            AddShape(cp, 0, 0, 3 * pw, 0, 3 * pw, 0.5 * ph)
            Dim pages As Func(Of Integer) =
                Function()
                    ' Pages are kept where the spatial index, built on a worker thread, finds content.
                    Threading.SpinWait.SpinUntil(Function() CBool(M(M(cp.CurrentEntityList, "spacialIndex"), "IsUpdated")), 5000)
                    GetType(TormeVex.Layout).GetMethod("Paginate", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, System.Type.EmptyTypes, Nothing).Invoke(lo, Nothing)
                    Return M(lo, "pagesForScreen").Count
                End Function
            Dim extents As Integer = pages()
            Assert.Equal(4, extents)
            cp.BeginTransaction(cp.GetCommandTransactor("pa"))
            Press(cp, 0, 0)
            Press(cp, 1.5 * pw, 0.5 * ph)
            Assert.Equal(2, pages())
            Dim pa As TormeVex.tTransactor = cp.GetCommandTransactor("pa")
            cp.BeginTransaction(pa)
            GetType(TormeVex.tTransactor).GetMethod("HandleCharCommand", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pa, {"X"c})
            Assert.Equal(extents, pages())
            AddLine(cp, 0, 0, 6 * pw, 0)
            Assert.True(pages() > extents)
        End Using
    End Sub

    ''' <summary>
    ''' A description longer than a line is printed on several lines within the margins; a name too
    ''' long for the rest of its line is split there with no letter lost, and text added at the
    ''' right margin goes to the next line.
    ''' </summary>
    <Fact>
    Public Sub LongTextIsWrappedWithinTheMargins()
        Using mf As New MainForm
            mf.Show()
            mf.ActiveDocument.Description = String.Join(" ", Enumerable.Repeat("Corner store with two apartments above.", 12))
            Assert.Equal(1, PageCount(mf, DocumentForm.IncludeInReportEnum.None))
            Dim e As MainClassLibrary.Printing.PrintPageEventArgs = mf.PrintDocument.PrintPageEventArgs
            Dim mb As Rectangle = e.MarginBounds
            Dim font As New Font("Arial", 10)
            Dim name As String = "CornerStoreRetrofitScheme.wst", fitting As String = "", rest As String = ""
            Assert.False(MainClassLibrary.Printing.PageInfo.SplitTextFittingLine(name, font, 60, e.Graphics, fitting, rest))
            Assert.Equal(name, fitting & rest)
            e.AddPage()
            e.PendingPage.CursorX = mb.Right
            Assert.True(e.PendingPage.AddText("Retrofit", font, Brushes.Black))
            Using bmp As Bitmap = Preview(mf.PrintDocument, 1)
                Assert.True(Inked(bmp, New Rectangle(mb.Left, mb.Top, mb.Width \ 2, mb.Height), False) > 500)
                Assert.Equal(0, Inked(bmp, New Rectangle(mb.Right + 5, mb.Top, bmp.Width - mb.Right - 5, mb.Height), False))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The performance charts of an analysed building, P(Sd) (context 5) and Sc(P20) (context 6),
    ''' each have a page: the report ends in two chart pages.
    ''' </summary>
    <Fact>
    Public Sub PerformanceChartsArePrintedOnAPageEach()
        Using mf As New MainForm
            NewBuilding(mf).Analyze()
            Dim n As Integer = PageCount(mf, DocumentForm.IncludeInReportEnum.Summary)
            Dim mb As Rectangle = mf.PrintDocument.PrintPageEventArgs.MarginBounds
            Dim topChart As New Rectangle(mb.Left, mb.Top, mb.Width, mb.Height \ 2)
            For i As Integer = n - 1 To n
                ' The fragility curves are drawn in a pale red, which the log's black text never holds.
                Dim curve As Integer = 0
                Using bmp As Bitmap = Preview(mf.PrintDocument, i)
                    For x As Integer = topChart.Left To topChart.Right - 1
                        For y As Integer = topChart.Top To topChart.Bottom - 1
                            If CInt(bmp.GetPixel(x, y).R) - bmp.GetPixel(x, y).B > 30 Then curve += 1
                        Next
                    Next
                End Using
                Assert.True(curve > 500, "page " & i & " of " & n)
            Next
        End Using
    End Sub

End Class
