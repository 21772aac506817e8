' The main MDI window of the program. It opens, saves, prints and arranges document windows
' through the inherited application framework, and keeps the toolbar in step with whichever
' document is active. Child activation goes through OnMdiChildActivate into the ActiveDocument
' setter, which moves event subscriptions from the old document to the new one and enables or
' disables the document commands. The view buttons are found and tagged in the constructor, and
' their checked state follows the active document's control type. Import commands read plain-text
' coordinate lists into a level's shape or into shearwalls, wrapping the change in BeginEdit and
' EndEdit on the document.
Imports MainClassLibrary
Imports MainClassLibrary.ApplicationFramework
Imports MainClassLibrary.Printing

Public Class MainForm
    Inherits MainClassLibrary.ApplicationFramework.MainForm

#Region "Properties"
    Public Event UIColorChanged As EventHandler

    ''' <summary>
    ''' Backing field for ActiveDocument; Nothing whenever no child document is active.
    ''' </summary>
    Private lActiveDocument As DocumentForm
    Public Property ActiveDocument() As DocumentForm
        Get
            Return lActiveDocument
        End Get
        Set(ByVal value As DocumentForm)
            ' The MdiClient Layout hook in the constructor reaches this setter often, so returning
            ' on the same document keeps the handlers below from being attached twice, which would
            ' make every change handled more than once.
            If lActiveDocument Is value Then Return
            ' Handlers are detached from the outgoing document so that it no longer drives the
            ' toolbar and no longer receives edits from the annotation scale box.
            If (Not lActiveDocument Is Nothing) Then
                RemoveHandler lActiveDocument.ActiveControlTypeChanged, AddressOf Me.ActiveDocument_ActiveControlTypeChanged
                RemoveHandler lActiveDocument.CadPanel.AnnotationScaleChanged, AddressOf ActiveDocument_AnnoScaleChanged
                RemoveHandler tbAnnoScale.Validated, AddressOf tbAnnoScale_Validated
            End If
            lActiveDocument = value

            ' With no document, every document command is turned off and the status label is
            ' cleared, so no handler below runs against a Nothing document.
            If lActiveDocument Is Nothing Then
                lblBuildingStatus.Text = ""
                For Each b As ToolStripButton In lViewButtons
                    b.Enabled = False
                Next
                bAnalyze.Enabled = False
                bAutoAnalyze.Enabled = False
                bImport.Enabled = False
                bImportShape.Enabled = False
                bImportWalls.Enabled = False
                bPrint.Enabled = False
                bPrint1.Enabled = False
                bSave.Enabled = False
                bSave1.Enabled = False
                bSaveAs.Enabled = False
                tbAnnoScale.Enabled = False
            Else

                ' Every view button except bView3 is enabled; bView3 follows IsAnalysisValid. A
                ' button is checked when its Tag equals the document's ActiveControlType, so if
                ' that type has the value 2, only bView1, whose tag is 2, is checked.
                For Each b As ToolStripButton In lViewButtons
                    If b Is bView3 Then
                        bAnalyze.Enabled = lActiveDocument.IsValid
                        bView3.Enabled = lActiveDocument.IsAnalysisValid
                    Else
                        b.Enabled = True
                    End If
                    b.Checked = (b.Tag = lActiveDocument.ActiveControlType)
                Next
                bAnalyze.Enabled = lActiveDocument.IsValid
                bAutoAnalyze.Enabled = True
                bImport.Enabled = True
                bImportShape.Enabled = True
                bImportWalls.Enabled = True
                bPrint.Enabled = True
                bPrint1.Enabled = True
                bSave.Enabled = True
                bSave1.Enabled = True
                bSaveAs.Enabled = True

                tbAnnoScale.Enabled = True
                ' The box is loaded with the document's scale before Validated is attached below,
                ' and SetNumberWithoutValidation is used, so showing the value does not write it
                ' back to the layout.
                tbAnnoScale.SetNumberWithoutValidation(lActiveDocument.CadPanel.CurrentLayout.AnnotationScale)

                ' Attached last, once the controls already show the new document's state.
                AddHandler lActiveDocument.ActiveControlTypeChanged, AddressOf ActiveDocument_ActiveControlTypeChanged
                AddHandler lActiveDocument.CadPanel.AnnotationScaleChanged, AddressOf ActiveDocument_AnnoScaleChanged
                AddHandler tbAnnoScale.Validated, AddressOf tbAnnoScale_Validated
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property ApplicationClickOnceVersion() As String
        Get
            ' IsNetworkDeployed is true only for a ClickOnce install; otherwise an empty string is
            ' returned and DeploymentVersion is never reached.
            If My.Application.IsNetworkDeployed Then
                Return DeploymentVersion()
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Kept apart so that the deployment types, which Mono lacks, load only on a ClickOnce install.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Function DeploymentVersion() As String
        Return My.Application.Deployment.CurrentVersion.ToString()
    End Function

    ''' <summary>
    ''' VB's relaxed delegates let the parameterless ShowCustomPrintOptions stand in for a
    ''' PrintPageEventHandler, so the framework can call it without the sub taking the usual
    ''' arguments.
    ''' </summary>
    Public Overrides ReadOnly Property CustomPrintOptionsDelegate() As PrintPageEventHandler
        Get
            Return AddressOf ShowCustomPrintOptions
        End Get
    End Property

    Public Overrides ReadOnly Property DocumentFileExtension() As String
        Get
            Return ".wst"
        End Get
    End Property

    ''' <summary>
    ''' Filter strings use the dialog format of a description and a pattern separated by a bar.
    ''' </summary>
    Public Overrides ReadOnly Property DocumentOpenFileFilter() As String
        Get
            Return "Weak Story Tool Files (*.wst)|*.wst"
        End Get
    End Property

    Public Overrides ReadOnly Property DocumentSaveFileFilter() As String
        Get
            Return "Weak Story Tool Files (*.wst)|*.wst"
        End Get
    End Property

    Public Overrides ReadOnly Property FileMenu() As ToolStripMenuItem
        Get
            Return lFileMenu
        End Get
    End Property

    ''' <summary>
    ''' This and the following overrides are backed by My.Settings, so paths, window placement and
    ''' recent files persist across runs.
    ''' </summary>
    Public Overrides Property PreviousDocumentPath() As String
        Get
            Return My.Settings.PreviousDocumentPath
        End Get
        Set(ByVal value As String)
            My.Settings.PreviousDocumentPath = value
        End Set
    End Property

    Public Overrides Property PreviousWindowBounds() As Rectangle
        Get
            Return My.Settings.PreviousWindowBounds
        End Get
        Set(ByVal value As Rectangle)
            My.Settings.PreviousWindowBounds = value
        End Set
    End Property

    Public Overrides Property PreviousWindowState() As System.Windows.Forms.FormWindowState
        Get
            Return My.Settings.PreviousWindowState
        End Get
        Set(ByVal value As System.Windows.Forms.FormWindowState)
            My.Settings.PreviousWindowState = value
        End Set
    End Property

    Public Overrides ReadOnly Property RecentFilePaths() As System.Collections.Specialized.StringCollection
        Get
            Return My.Settings.RecentFiles
        End Get
    End Property

    Protected Overrides ReadOnly Property SplashScreenIcon() As Drawing.Icon
        Get
            Return My.Resources.Icon32_WSTIcon
        End Get
    End Property

    Public Overrides ReadOnly Property StatusStrip() As MainClassLibrary.StatusStrip
        Get
            Return lStatusStrip
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Shown modeless with this form as owner; the About box's close button is made visible for
    ''' this use.
    ''' </summary>
    Private Sub bAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bAbout.Click
        Dim myAboutBox As New AboutForm
        myAboutBox.bClose.Visible = True
        myAboutBox.Show(Me)
    End Sub

    Private Sub bAnalyze_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAnalyze.Click
        lActiveDocument.Analyze()
    End Sub

    Private Sub bAppendixA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAppendixA.Click
        Dim d As New ReleaseNotesForm
        d.ShowReleaseNotes(Me, ReleaseNotesForm.ItemTypeEnum.AppenixA)
    End Sub

    ''' <summary>
    ''' Turning auto-analyze on runs an analysis at once when the active document is valid; turning
    ''' it off does nothing here.
    ''' </summary>
    Private Sub bAutoAnalyze_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bAutoAnalyze.CheckedChanged
        If bAutoAnalyze.Checked AndAlso ActiveMdiChild.IsValid Then
            lActiveDocument.Analyze()
        End If
    End Sub

    Private Sub bCADCommands_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bCADCommands.Click
        If ActiveDocument Is Nothing Then Return
        ' Lists the commands known to the active document's CadPanel in an informational log
        ' window.
        LogForm.Show(Me, "CAD Commands List", TormeVex.CadPanel.GetCommandsList(ActiveDocument.CadPanel), MessageBoxIcon.Information, False)
    End Sub

    Private Sub bClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bClose.Click
        If ActiveDocument Is Nothing Then Return
        ' The form's Close; the document's own Close(status) only ends an edit.
        CType(ActiveDocument, Form).Close()
    End Sub

    Private Sub bExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExit.Click
        Me.Close()
    End Sub

    Private Sub bFAQ_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bFAQ.Click
        Dim d As New ReleaseNotesForm
        d.ShowReleaseNotes(Me, ReleaseNotesForm.ItemTypeEnum.FAQ)
    End Sub

#Region "Form Events"
    Private Sub bReleaseNotes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bReleaseNotes.Click
        Dim d As New ReleaseNotesForm
        d.ShowReleaseNotes(Me, ReleaseNotesForm.ItemTypeEnum.ReleaseNotes)
    End Sub

    ''' <summary>
    ''' Opens a mailto URI with a prefilled subject and body through the shell, which hands it to
    ''' the default mail client.
    ''' </summary>
    Private Sub bReportBug_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bReportBug.Click
        ' set your recepient here 
        Dim sTo As String = "bugreports@mail.example"
        Dim myProcess As New Process()

        ' assign the mailto: and append the e-mail 
        ' also add the query to create a subject 
        myProcess.StartInfo.FileName = "mailto:" & sTo & "?subject=Weak Story Tool Bug Report&body=Write about the bug here:"

        Try
            ' start the process 
            myProcess.Start()
        Catch ex As Exception
            ' Microsoft recommends developers use try/except when using Start() as thre are many things that can go wrong 
            Clipboard.SetText(sTo)
            ' In the fallback the address is placed on the clipboard before the message, so the
            ' user can paste it into a mail program.
            MessageBox.Show(Me, "Sorry, your default email client could not be launched." & _
                            vbLf & _
                            "You must launch your email application manually." & _
                            vbLf & _
                            "The email address '" & sTo & "' has been placed on the clipboard.", "No default email client", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' The window layout commands rearrange the open document windows inside the MDI area.
    ''' </summary>
    Private Sub CascadeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bCascade.Click
        LayoutMdi(MdiLayout.Cascade)
    End Sub
#End Region

    ''' <summary>
    ''' Factory called by the framework whenever a new document is needed; the document gets this
    ''' form as its main form.
    ''' </summary>
    Protected Overrides Function GetNewDocument() As MainClassLibrary.ApplicationFramework.DocumentForm
        Return New DocumentForm(Me)
    End Function

    Private Sub ArrangeIconsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        LayoutMdi(MdiLayout.ArrangeIcons)
    End Sub

    ''' <summary>
    ''' Keeps the view buttons' checks in step when the document changes its shown view, using the
    ''' same Tag comparison as the ActiveDocument setter.
    ''' </summary>
    Private Sub ActiveDocument_ActiveControlTypeChanged(ByVal sender As Object, ByVal e As EventArgs)
        For Each b As ToolStripButton In lViewButtons
            b.Checked = (b.Tag = lActiveDocument.ActiveControlType)
        Next
    End Sub

    ''' <summary>
    ''' Mirrors a scale change made in the CAD panel into the box without validation, so the echo
    ''' does not write back to the layout.
    ''' </summary>
    Private Sub ActiveDocument_AnnoScaleChanged(ByVal sender As Object, ByVal e As EventArgs)
        tbAnnoScale.SetNumberWithoutValidation(lActiveDocument.CadPanel.CurrentLayout.AnnotationScale)
    End Sub

    ''' <summary>
    ''' Each child form is closed in turn, and each one handles its own closing.
    ''' </summary>
    Private Sub CloseAllToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bCloseAll.Click
        For Each childForm As Form In MdiChildren
            childForm.Close()
        Next
    End Sub

    Private Sub TileVerticalToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bTileVertical.Click
        LayoutMdi(MdiLayout.TileVertical)
    End Sub

    Private Sub TileHorizontalToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bTileHorizontal.Click
        LayoutMdi(MdiLayout.TileHorizontal)
    End Sub

    ''' <summary>
    ''' The validation log is shown only when the document fails validation or its analysis is
    ''' invalid; otherwise the click does nothing.
    ''' </summary>
    Private Sub lblBuildingStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblBuildingStatus.Click
        If ActiveDocument Is Nothing Then Return
        Dim frm As DocumentForm = ActiveDocument
        If Not frm.IsValid OrElse Not frm.IsAnalysisValid Then
            LogForm.Show(frm, "Validation Info", frm.ValidationLog, MessageBoxIcon.Information)
        End If
    End Sub

    Public Sub New()
        InitializeComponent()

        ' Mono raises no MdiChildActivate when a child comes to the front by a click in it, on its
        ' title bar or in the window list, and its Activated only at times, but it always brings
        ' the child to the front of the MdiClient, which lays the MdiClient out.
        Dim client As MdiClient = Controls.OfType(Of MdiClient)().First()
        ' Each layout re-reads ActiveMdiChild through OnMdiChildActivate; the identity check in
        ' the ActiveDocument setter makes repeated calls for the same child do nothing.
        AddHandler client.Layout, Sub() OnMdiChildActivate(EventArgs.Empty)

        ' Buttons named bView0 to bView3 are looked up by name and given tags 1 to 4, so a
        ' button's tag is its index plus one; ViewButton_Click casts that tag to ControlTypeEnum.
        For i As Integer = 1 To lViewButtons.Length
            Dim btn As ToolStripButton = CType(ToolStrip.Items.Item("bView" & (i - 1).ToString()), ToolStripButton)
            lViewButtons(i - 1) = btn
            btn.Tag = i
            AddHandler btn.Click, AddressOf ViewButton_Click
        Next
        ' The first view is checked at startup, before any document exists.
        bView0.Checked = True
        ' The empty MDI area is the MdiClient control, whose clicks open a document. While a dialog
        ' is up, Mono passes a click on the program's windows to the form itself, so the form's own
        ' clicks are turned off.
        AddHandler client.Click, Sub() OnClick(EventArgs.Empty)
        SetStyle(ControlStyles.StandardClick, False)

        isLoaded = True
    End Sub

    ''' <summary>
    ''' Reached from clicks on the empty MDI area, which create a new document; any failure is shown
    ''' in an error dialog instead of escaping the event.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        Try
            AddNewForm()
        Catch ex As Exception
            MainClassLibrary.ExceptionDialog.Show(ex, "An unexpected error occurred.", "Unexpected Error")
        End Try
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        ' Mono saves a setting only when it is assigned, not when its collection changes in place.
        My.Settings.RecentFiles = My.Settings.RecentFiles
        MyBase.OnClosed(e)
    End Sub

    Protected Overrides Sub OnMdiChildActivate(ByVal e As EventArgs)
        ' With no active child, CType yields Nothing and the setter disables the document
        ' commands.
        ActiveDocument = CType(ActiveMdiChild, DocumentForm)
        MyBase.OnMdiChildActivate(e)
    End Sub

    Private Sub tbAnnoScale_Validated(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Attached only while a document is active, so an accepted value in the box always goes to
        ' that document's current layout.
        lActiveDocument.CadPanel.CurrentLayout.AnnotationScale = tbAnnoScale.Number
    End Sub

    Private Sub ViewButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' sender is late-bound to reach Checked and Tag. Clicking the view already shown does
        ' nothing, and the checks are not changed here.
        If sender.checked OrElse ActiveDocument Is Nothing Then Return
        ActiveDocument.ShowControl(CType(sender.tag, ControlTypeEnum))
    End Sub

    Private Sub bImportShape_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bImportShape.Click

        Dim d As DocumentForm = ActiveDocument
        If d Is Nothing Then Return

        Dim lvl As LevelBase = d.ActiveLevel
        ' Index 1 is treated as the ground floor, which takes no imported shape; a level that
        ' already has a shape must have it removed first.
        If lvl Is Nothing OrElse lvl.Index = 1 Then
            PostMessage("You must select a level above Ground Floor before importing its shape.", StatusMessageTypeEnum.Error)
            Return
        ElseIf Not lvl.CadShape Is Nothing Then
            PostMessage("You must delete the shape of the current level first.", StatusMessageTypeEnum.Error)
            Return
        End If
        Dim fd As New OpenFileDialog
        Dim errmsg As String = ""
        fd.InitialDirectory = My.Settings.PreviousDocumentPath
        fd.Filter = ModuleCommon.ImportShapeFilterString
        Dim result As DialogResult = fd.ShowDialog(Me)
        If result = Windows.Forms.DialogResult.OK Then
            Dim sr As New IO.StreamReader(fd.FileName)
            Try
                Dim pts As New List(Of Vector2d)()
                Dim v As Vector2d
                While Not sr.EndOfStream
                    ' Brackets and parentheses are stripped, so lines such as (3, 4) and [3, 4]
                    ' both reach Vector2d.Parse as 3, 4; a line it cannot parse stops the whole
                    ' import.
                    v = Vector2d.Parse(sr.ReadLine().Replace("[", "").Replace("]", "").Replace("(", "").Replace(")", ""))
                    If v Is Nothing Then
                        MessageBox.Show("Text file not in correct format. Expects one pair of numbers per line, each representing a point.", "Error Importing Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        ' Exit Try leaves the Try block, skipping every later step, and execution
                        ' continues at sr.Close.
                        Exit Try
                    End If
                    pts.Add(v)
                End While
                ' Fewer than three points cannot enclose an area, so nothing is built.
                If pts.Count < 3 Then
                    MessageBox.Show("Insufficient number of points were available to define the diaphragm. At least three points are required.", "Error Importing Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Try
                End If

                ' The shape is built and checked by Close(errmsg) before the document is touched,
                ' so a rejected shape leaves no edit open and no level changed.
                Dim dr As eLevel = New eLevel(d.CadPanel.CurrentEntityList)
                dr.Open()
                eLevel.AddPointRange(dr, pts)
                If Not dr.Close(errmsg) Then
                    MessageBox.Show("Invalid shape: " & errmsg, "Error Importing Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Try
                End If
                ' BeginEdit and EndEdit bracket the shape assignment and the entity list addition
                ' as one document edit.
                d.BeginEdit()
                lvl.CadShape = dr
                d.CadPanel.CurrentEntityList.Open()
                d.CadPanel.CurrentEntityList.Add(dr)
                d.CadPanel.CurrentEntityList.Close()
                d.EndEdit("")
            Catch ex As Exception
                MessageBox.Show("Text file not in correct format. Expects one pair of numbers per line representing a point.", "Error Importing Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            sr.Close()
        End If
    End Sub

    Private Sub bImportWalls_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bImportWalls.Click

        Dim d As DocumentForm = ActiveDocument
        If d Is Nothing Then Return

        Dim lvl As LevelBase = d.ActiveLevel
        If lvl Is Nothing Then
            PostMessage("You must select a level before importing new walls.", StatusMessageTypeEnum.Error)
            Return
        End If
        Dim ofd As New OpenFileDialog
        Dim errmsg As String = ""
        ofd.InitialDirectory = My.Settings.PreviousDocumentPath
        ofd.Filter = ImportShapeFilterString
        Dim result As DialogResult = ofd.ShowDialog(Me)
        If result = Windows.Forms.DialogResult.OK Then
            Dim sr As New IO.StreamReader(ofd.FileName)
            ' Tab, space and comma all separate numbers, and RemoveEmptyEntries merges runs of
            ' them; for example "(0, 0) (10, 0)" becomes 0, 0, 10, 0, a wall from (0, 0) to (10,
            ' 0).
            Dim tokls() As Char = ("" & vbTab & " " & ",").ToCharArray
            Try
                Dim pline() As String
                Dim v0 As Vector2d
                Dim v1 As Vector2d
                Dim dr As eShearwall
                Dim wallList As New List(Of eShearwall)()
                Do While Not sr.EndOfStream
                    pline = sr.ReadLine().Replace("[", "").Replace("]", "").Replace("(", "").Replace(")", "").Split(tokls, StringSplitOptions.RemoveEmptyEntries)
                    ' A line with fewer than four numbers, or one that is not a number, throws
                    ' here and ends in the Catch before BeginEdit, so no wall from the file is
                    ' added.
                    v0 = New Vector2d(CDbl(pline(0)), CDbl(pline(1)))
                    v1 = New Vector2d(CDbl(pline(2)), CDbl(pline(3)))
                    dr = New eShearwall(Me.ActiveDocument.CadPanel.CurrentEntityList)
                    dr.Open()
                    Vector2d.Assign(v0, dr.Point0)
                    Vector2d.Assign(v1, dr.Point1)
                    dr.Close(errmsg)
                    wallList.Add(dr)
                Loop
                d.BeginEdit()
                d.CadPanel.CurrentEntityList.Open()
                ' The walls go onto the level's shearwall list first, and what AddRange returns is
                ' then added to the CAD entity list.
                d.CadPanel.CurrentEntityList.AddRange(lvl.Shearwalls.AddRange(wallList).ToArray())
                d.CadPanel.CurrentEntityList.Close()
                ActiveMdiChild.EndEdit("")
            Catch ex As Exception
                MessageBox.Show("Text file not in correct format. Expects two pairs of numbers per line representing shearwall endpoints.", "Error Importing Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            sr.Close()
        End If
    End Sub

    ''' <summary>
    ''' Both new-document buttons go through AddNewForm, as does a click on the empty MDI area.
    ''' </summary>
    Private Sub bNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bNew.Click
        AddNewForm()
    End Sub

    Private Sub bNew1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bNew1.Click
        AddNewForm()
    End Sub

    Private Sub OpenFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bOpen.Click, bOpen1.Click
        OpenUI()
    End Sub

    Private Sub Save_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bSave.Click, bSave1.Click
        Save()
    End Sub

    Private Sub SaveAsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSaveAs.Click
        SaveAs()
    End Sub

    Private Sub bPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bPrint1.Click, bPrint.Click
        Print()
    End Sub

    ''' <summary>
    ''' The dialog starts from the document's current report flags, and they are written back only
    ''' on OK; Using disposes the dialog either way.
    ''' </summary>
    Private Sub ShowCustomPrintOptions()
        If ActiveDocument Is Nothing Then Return
        Using f As New PrintOptionsForm
            f.FlagsControl1.SelectedFlags = ActiveDocument.IncludeInReport
            If f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                ActiveDocument.IncludeInReport = CType(f.FlagsControl1.SelectedFlags, DocumentForm.IncludeInReportEnum)
            End If
        End Using
    End Sub
#End Region

#Region "Members"
    ''' <summary>
    ''' VB sizes this array by its upper bound, so it holds four buttons, filled by the constructor.
    ''' </summary>
    Private lViewButtons(3) As ToolStripButton
    Private isLoaded As Boolean

#End Region

End Class
