Imports System.IO
Imports System.Reflection
Imports WF = System.Windows.Forms
Imports MainClassLibrary
Imports WeakStoryTool

''' <summary>
''' The program's shell as the user reaches it: start, new, open, save, close, the Windows and
''' Help menus and the status label of MainForm.
''' </summary>
Public Class ProgramTests

    ''' <summary>
    ''' Runs show and returns the text of the first visible form captioned caption that it opens
    ''' (modal or not): of its control name, else of its first text box. The form is then closed.
    ''' Nothing means no such form.
    ''' </summary>
    Private Shared Function OnForm(caption As String, show As Action, Optional name As String = Nothing) As String
        Dim result As String = Nothing
        Dim tm As New WF.Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                Dim f As WF.Form = WF.Application.OpenForms.Cast(Of WF.Form).FirstOrDefault(Function(x) x.Visible AndAlso x.Text = caption)
                                If f Is Nothing Then Return
                                tm.Stop()
                                result = If(name Is Nothing, f.Controls.OfType(Of WF.TextBoxBase).FirstOrDefault()?.Text, Text(f, name))
                                If result Is Nothing Then result = ""
                                f.Close()
                            End Sub
        tm.Start()
        Try
            show()
            For i As Integer = 1 To 20
                If result IsNot Nothing Then Exit For
                WF.Application.DoEvents() : Threading.Thread.Sleep(20)
            Next
        Finally
            tm.Dispose()
        End Try
        Return result
    End Function

    Private Shared Function Text(f As WF.Form, name As String) As String
        Return f.Controls.Find(name, True)(0).Text
    End Function

    ''' <summary>
    ''' The left button released over point p of c, as Mono passes the release to a window: the
    ''' message goes to the control's window procedure.
    ''' </summary>
    Private Shared Sub LeftButtonUp(c As WF.Control, p As Point)
        Dim m As WF.Message = WF.Message.Create(c.Handle, &H202, IntPtr.Zero, New IntPtr(p.Y << 16 Or p.X))
        GetType(WF.Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {m})
    End Sub

    ''' <summary>
    ''' A two-story box with one assembly, walls on both stories and the upper outlines.
    ''' </summary>
    Private Shared Function NewBuilding(mf As MainForm) As DocumentForm
        mf.Show()
        Dim d As DocumentForm = mf.ActiveDocument
        d.Description = "two" & vbLf & "lines"
        d.ShortPeriodMCEAcceleration = 1.5
        Dim a As SheathingAssembly = d.SheathingAssemblies.GetNew
        d.SheathingAssemblies.Add(a)
        a.AssemblySpec = "(2)GWB+WSP"
        For Each lv As LevelBase In d.Levels
            d.ActiveLevel = lv
            d.CadPanel.CurrentEntityList.Open()
            If lv.Index < 3 Then
                For Each p As Double() In {New Double() {0, 0, 240, 0}, New Double() {240, 0, 240, 360}, New Double() {240, 360, 0, 360}, New Double() {0, 360, 0, 0}}
                    Dim w As New eShearwall(d.CadPanel.CurrentEntityList)
                    w.Open()
                    Vector2d.Assign(New Vector2d(p(0), p(1)), w.Point0)
                    Vector2d.Assign(New Vector2d(p(2), p(3)), w.Point1)
                    w.SheathingAssembly = a
                    w.Close()
                    d.CadPanel.CurrentEntityList.Add(w)
                Next
            End If
            d.CadPanel.CurrentEntityList.Close()
            If lv.Index > 1 Then
                Dim s As New eLevel(d.CadPanel.CurrentEntityList)
                s.Open()
                eLevel.AddPointRange(s, {New Vector2d(0, 0), New Vector2d(240, 0), New Vector2d(240, 360), New Vector2d(0, 360)})
                s.Close()
                d.CadPanel.CurrentEntityList.Open()
                d.CadPanel.CurrentEntityList.Add(s)
                d.CadPanel.CurrentEntityList.Close()
            End If
        Next
        Return d
    End Function

    Private Shared Function Describe(d As DocumentForm) As String
        Dim s As String = d.Description & "|" & d.ShortPeriodMCEAcceleration & "|" & d.IsValid & "|" & d.CadPanel.CurrentEntityList.Count
        For Each a As SheathingAssembly In d.SheathingAssemblies
            s &= "|" & a.Name & " " & a.AssemblySpec
        Next
        For Each l As LevelBase In d.Levels
            s &= "|" & l.Name & " " & l.CadShape.Points.Count & " " & l.IsValid
            For Each w As eShearwall In l.Shearwalls
                s &= "|" & w.Name & w.Point0.ToString & w.Point1.ToString & w.Length & w.SheathingAssembly.Name & w.IsValid
            Next
        Next
        Return s
    End Function

    ''' <summary>
    ''' The program starts with a new document; File ▸ New and a click on the empty MDI area add
    ''' more, and a click on the status label of an invalid building shows its validation log.
    ''' </summary>
    <Fact>
    Public Sub StartNewDocumentsAndStatusLog()
        Using mf As New MainForm
            mf.Show()
            Assert.Single(mf.MdiChildren)
            Assert.Same(mf.MdiChildren(0), mf.ActiveDocument)
            Assert.Equal("Input status: Invalid (click here for details)", Tool(mf, "lblBuildingStatus").Text)
            Tool(mf, "bNew").PerformClick()
            Dim mdi As WF.MdiClient = mf.Controls.OfType(Of WF.MdiClient).First
            GetType(WF.Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(mdi, {EventArgs.Empty})
            Assert.Equal(3, mf.MdiChildren.Length)

            Assert.Contains("Input status: Invalid", OnForm("Validation Info", Sub() Tool(mf, "lblBuildingStatus").PerformClick()))
        End Using
    End Sub

    ''' <summary>
    ''' Save As then Open gives back the document, its assembly, levels, outlines and walls; File ▸
    ''' Close in between asks nothing and leaves no active document and the file commands off. File ▸
    ''' Save then writes a change in place.
    ''' </summary>
    <Fact>
    Public Sub DocumentSavedAndReopenedEqual()
        Using mf As New MainForm
            Dim d As DocumentForm = NewBuilding(mf)
            Assert.True(d.IsValid, d.ValidationLog)
            Dim before As String = Describe(d)
            Dim path As String = IO.Path.Combine(IO.Path.GetTempPath, "ProgramTests.wst")
            Dim ex As Exception = Nothing
            Assert.True(ApplicationFramework.DocumentForm.SaveAs(mf, d, path, ex))

            Assert.Null(OnForm("Save File", Sub() Tool(mf, "bClose").PerformClick()))
            Assert.Empty(mf.MdiChildren)
            Assert.Null(mf.ActiveDocument)
            Assert.False(Tool(mf, "bSave").Enabled)

            ' Under the test host, Application.ProductVersion is MainClassLibrary's: the program's goes in.
            Dim lines As String() = File.ReadAllLines(path)
            lines(Array.FindIndex(lines, Function(l) l.StartsWith("Version: "))) = "Version: " & GetType(MainForm).Assembly.GetName.Version.ToString
            File.WriteAllLines(path, lines)
            Assert.True(mf.Open(path, False))
            Assert.Equal(before, Describe(mf.ActiveDocument))
            Assert.True(mf.ActiveDocument.FileUpdated)

            mf.ActiveDocument.Description = "saved"
            Assert.Null(OnForm("Error Saving File", Sub() Tool(mf, "bSave").PerformClick()))
            Assert.Null(OnForm("Save File", Sub() Tool(mf, "bClose").PerformClick()))
            Assert.Contains("Description = saved", File.ReadAllText(path))
        End Using
    End Sub

    ''' <summary>
    ''' A file older than 1.3 is rewritten on open: the old layer columns go, and the walls get the
    ''' layer of their story.
    ''' </summary>
    <Fact>
    Public Sub FileOlderThan1_3UpdatedOnOpen()
        Using mf As New MainForm
            Dim d As DocumentForm = NewBuilding(mf)
            Dim path As String = IO.Path.Combine(IO.Path.GetTempPath, "ProgramTestsOld.wst")
            Assert.True(ApplicationFramework.DocumentForm.SaveAs(mf, d, path, Nothing))
            Assert.Null(OnForm("Save File", Sub() CType(d, WF.Form).Close()))

            ' The 1.2 layout: an older CAD section and wall tables without a Layer column.
            Dim lines As New List(Of String)(File.ReadAllLines(path))
            Dim i0 As Integer = lines.IndexOf("<<Begin CadPanel Data"), i1 As Integer = lines.IndexOf(">>End CadPanel Data")
            lines.RemoveRange(i0, i1 - i0)
            lines.InsertRange(i0, {"<<Begin CadPanel Data", "Version: 1.0.0.14", "IOOptions = LayerDictionary", "<<Begin LayerDictionary", "Count = 1",
                                   "Name|IsOff|IsUIAllowedToDelete|IsLocked|IsUIEntitiesReadOnly|IsUIVisible", "vbStrGround StoryvbStr|False|True|True|False|True", ">>End LayerDictionary"})
            Dim col As Integer = -1
            For i As Integer = lines.FindIndex(Function(l) l.StartsWith("Table = Levels(""Level 01")) To lines.Count - 1
                Dim p As New List(Of String)(lines(i).Split("|"c))
                If p.Contains("Layer") Then col = p.IndexOf("Layer")
                If p.Count > col AndAlso col > 0 Then p.RemoveAt(col) : lines(i) = String.Join("|", p)
            Next
            lines(lines.FindIndex(Function(l) l.StartsWith("Version: "))) = "Version: 1.2.0.0"
            File.WriteAllLines(path, lines)

            Assert.True(mf.Open(path, False))
            d = mf.ActiveDocument
            Assert.Equal(New Version(1, 3, 0, 0), d.FileVersion)
            Assert.True(d.CadPanel.LayerDictionary("Ground Story").IsLocked)
            Assert.Equal("Ground Story", d.Levels(0).Shearwalls(0).Layer.Name)
            Assert.Equal("Upper Stories", d.Levels(1).Shearwalls(0).Layer.Name)
            Assert.True(d.IsValid, d.ValidationLog)
            Assert.Contains("Version: 1.3.0.0", File.ReadAllText(path))
        End Using
    End Sub

    ''' <summary>
    ''' A file that cannot be read is reported and opens no window.
    ''' </summary>
    <Fact>
    Public Sub UnreadableFileReported()
        Using mf As New MainForm
            mf.Show()
            Dim path As String = IO.Path.Combine(IO.Path.GetTempPath, "ProgramTestsBad.wst")
            File.WriteAllText(path, "Weak Story Tool" & vbLf & "Version: none" & vbLf)
            Dim opened As Boolean = True
            Assert.Equal("Could not open file '" & path & "'", OnForm("Error Opening File", Sub() opened = mf.Open(path, False), "rtbMessage"))
            Assert.False(opened)
            Assert.Single(mf.MdiChildren)
        End Using
    End Sub

    ''' <summary>
    ''' Windows ▸ Tile and the window list, Close All, then Exit keeps the window placement for the
    ''' next start.
    ''' </summary>
    <Fact>
    Public Sub WindowsMenuCloseAllAndExit()
        Using mf As New MainForm
            mf.Show()
            Tool(mf, "bNew1").PerformClick()
            Tool(mf, "bTileVertical").PerformClick()
            Assert.NotEqual(mf.MdiChildren(0).Left, mf.MdiChildren(1).Left)
            Dim items As WF.ToolStripItemCollection = CType(Tool(mf, "WindowsMenu"), WF.ToolStripMenuItem).DropDownItems
            Assert.Contains(items.Cast(Of WF.ToolStripItem), Function(t) t.Text.EndsWith("New Document002"))

            Assert.Null(OnForm("Save File", Sub() Tool(mf, "bCloseAll").PerformClick()))
            Assert.Empty(mf.MdiChildren)
            Assert.Null(mf.ActiveDocument)

            Dim bounds As Rectangle = mf.Bounds
            Tool(mf, "bExit").PerformClick()
            Assert.True(mf.IsDisposed)
            Assert.Equal(bounds, mf.PreviousWindowBounds)
        End Using
    End Sub

    ''' <summary>
    ''' Help: the CAD commands list, Report bug (no mail client here: the address goes to the
    ''' clipboard), the three text pages and the About box with the version and its Close button in
    ''' view (the box has no border).
    ''' </summary>
    <Fact>
    Public Sub HelpMenu()
        Using mf As New MainForm
            mf.Show()
            Dim app As Object = GetType(MainForm).Assembly.GetType("WeakStoryTool.My.MyProject").GetProperty("Application", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
            app.ApplicationContext.MainForm = mf

            Dim cmds As String = OnForm("CAD Commands List", Sub() Tool(mf, "bCADCommands").PerformClick())
            Assert.Contains("Line", cmds)
            Assert.Contains("shearwall", cmds.ToLower)

            Assert.NotNull(OnForm("No default email client", Sub() Tool(mf, "bReportBug").PerformClick()))
            Assert.Equal("bugreports@mail.example", WF.Clipboard.GetText)

            ' Under the test host, Application.StartupPath is the host's folder: each page is asked
            ' for there by name, and ships in the program's Resources folder.
            For Each item As String() In {New String() {"bFAQ", "FEMA-P807 WST FAQ.txt"}, New String() {"bAppendixA", "FEMA-P807 AppA WST Guide.txt"}, New String() {"bReleaseNotes", "softwareproduct.txt"}}
                Dim ex As IOException = Assert.Throws(Of IOException)(Sub() Tool(mf, item(0)).PerformClick())
                Assert.EndsWith(Path.Combine(WF.Application.StartupPath, "Resources", item(1)), ex.Message)
                Assert.NotEmpty(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", item(1))))
            Next

            Tool(mf, "bAbout").PerformClick()
            Dim about As AboutForm = WF.Application.OpenForms.OfType(Of AboutForm).Single
            Assert.Equal("Version: " & mf.ApplicationProductVersion & vbLf, Text(about, "lblVersion"))
            Dim bClose As WF.Button = CType(about.Controls.Find("bClose", True)(0), WF.Button)
            Assert.True(about.ClientRectangle.Contains(bClose.Bounds))
            bClose.PerformClick()
            app.ApplicationContext.MainForm = Nothing
        End Using
    End Sub

    ''' <summary>
    ''' The General view, left for Levels and shown again, shows the building's values, and an edit
    ''' there reaches the document.
    ''' </summary>
    <Fact>
    Public Sub GeneralViewShowsBuildingAfterSwitch()
        Using mf As New MainForm
            mf.Show()
            Dim d As DocumentForm = mf.ActiveDocument
            Type(Find(Of WF.Control)(d, "tbStories"), "3")
            Type(Find(Of WF.Control)(d, "tbSMS"), "0.336")
            Type(Find(Of WF.Control)(d, "tbWallWidth"), "5.5")
            Type(Find(Of WF.Control)(d, "tbDescription"), "Corner store")
            Tool(mf, "bView2").PerformClick()
            Tool(mf, "bView0").PerformClick()

            Assert.Equal({"3", "0.336", "5.5", "Corner store"}, {"tbStories", "tbSMS", "tbWallWidth", "tbDescription"}.Select(Function(n) Text(d, n)))
            Type(Find(Of WF.Control)(d, "tbStories"), "2")
            Assert.Equal(2, d.NumberOfStories)
        End Using
    End Sub

    ''' <summary>
    ''' With two documents open, a click on the main window while a dialog opened from the panel is up
    ''' opens no document; with none open, the same click on the empty MDI area opens one.
    ''' </summary>
    <Fact>
    Public Sub ClickUnderDialogOpensNoDocument()
        Using mf As New MainForm
            mf.Show()
            Tool(mf, "bNew").PerformClick()
            Dim mdi As WF.MdiClient = mf.Controls.OfType(Of WF.MdiClient).First
            Dim middle As New Point(mdi.Width \ 2, mdi.Height \ 2)
            Dim tm As New WF.Timer With {.Interval = 50}
            AddHandler tm.Tick, Sub()
                                    Dim f As WF.Form = WF.Application.OpenForms.OfType(Of SmsLookupForm).FirstOrDefault(Function(x) x.Visible)
                                    If f Is Nothing Then Return
                                    tm.Stop()
                                    ' The dialog disables the program's windows, and Mono passes a release over them to the main window.
                                    LeftButtonUp(mf, mf.PointToClient(mdi.PointToScreen(middle)))
                                    f.Close()
                                End Sub
            tm.Start()
            Try
                CType(mf.ActiveDocument.Controls.Find("bCalcSms", True)(0), WF.Button).PerformClick()
            Finally
                tm.Dispose()
            End Try
            Assert.Equal(2, mf.MdiChildren.Length)

            Tool(mf, "bCloseAll").PerformClick()
            LeftButtonUp(mdi, middle)
            Assert.Single(mf.MdiChildren)
        End Using
    End Sub

    ''' <summary>
    ''' A document brought to the front, by a click into it (which Mono delivers to the document as
    ''' a parent notification of the mouse press) or from the Windows menu's window list, becomes
    ''' the active document: the annotation scale and the view buttons then act on it, switch after
    ''' switch.
    ''' </summary>
    <Fact>
    Public Sub ClickOrWindowListEntryActivatesDocument()
        Using mf As New MainForm
            mf.Show()
            Dim first As DocumentForm = mf.ActiveDocument
            first.CadPanel.CurrentLayout.AnnotationScale = 48
            Tool(mf, "bNew").PerformClick()
            Dim second As DocumentForm = mf.ActiveDocument
            Dim items As WF.ToolStripItemCollection = CType(Tool(mf, "WindowsMenu"), WF.ToolStripMenuItem).DropDownItems
            Dim choose As Action(Of DocumentForm) = Sub(d)
                                                        items.Cast(Of WF.ToolStripItem).First(Function(t) t.Text.EndsWith(d.Text)).PerformClick()
                                                        WF.Application.DoEvents()
                                                    End Sub
            Dim click As Action(Of DocumentForm) = Sub(d)
                                                       d.WindowTarget.OnMessage(WF.Message.Create(d.Handle, &H210, New IntPtr(&H201), IntPtr.Zero))
                                                       WF.Application.DoEvents()
                                                   End Sub

            choose(first)
            Assert.Same(first, mf.ActiveMdiChild)
            Assert.Same(first, mf.ActiveDocument)
            Assert.Equal("48", Tool(mf, "tbAnnoScale").Text)
            Tool(mf, "bView2").PerformClick()
            click(second)
            Assert.Same(second, mf.ActiveMdiChild)
            Assert.Same(second, mf.ActiveDocument)
            Assert.Equal("100", Tool(mf, "tbAnnoScale").Text)
            Tool(mf, "bView1").PerformClick()
            click(first)
            Assert.Same(first, mf.ActiveDocument)
            Assert.True(CType(Tool(mf, "bView2"), WF.ToolStripButton).Checked)
            choose(second)
            Assert.Same(second, mf.ActiveDocument)
            Assert.Equal({ControlTypeEnum.Levels, ControlTypeEnum.SheathingAssemblies}, {first.ActiveControlType, second.ActiveControlType})
        End Using
    End Sub

    ''' <summary>
    ''' Work run under a status dialog that fails is reported on the program's thread, and the
    ''' dialog closes.
    ''' </summary>
    <Fact>
    Public Sub FailedWorkUnderStatusDialogIsReported()
        Dim reported As Exception = Nothing
        Dim h As Threading.ThreadExceptionEventHandler = Sub(s, e) reported = e.Exception
        AddHandler WF.Application.ThreadException, h
        Try
            Using sd As New StatusDialog, tm As New WF.Timer With {.Interval = 5000}
                ' A dialog left up is closed by the timer.
                AddHandler tm.Tick, Sub() sd.Close()
                tm.Start()
                sd.ShowDialog(Sub(ss, args) Throw New InvalidOperationException("No walls to mesh."), Nothing)
            End Using
        Finally
            RemoveHandler WF.Application.ThreadException, h
        End Try
        Assert.Equal("No walls to mesh.", reported?.Message)
    End Sub

End Class
