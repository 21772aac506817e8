' Hosts the application's MDI main window, which keeps the open DocumentForm children in a
' DocumentDictionary and drives opening, saving, printing, the recent-files menu and crash
' recovery. Many Overridable members return neutral defaults: an empty extension and filters, and
' Nothing for the menu, status strip, recent paths and new document. A derived form supplies
' these, and the base logic depends on them. OnLoad builds the recent-files menu, restores the
' window, finds a startup file, creates the print document, and then opens that file or a blank
' document. Open and SaveAs update the recent list and PreviousDocumentPath, and ChildForm_Closed
' drops closed children from the dictionary. The shared CreateExceptionMessage saves every open
' document into a timestamped folder and reports the crash.
Imports System.IO

Namespace ApplicationFramework
Public Class MainForm

    ''' <summary>
    ''' Shadows the base ActiveMdiChild with a DocumentForm-typed result; it is Nothing when no
    ''' child is active, and the DirectCast throws if the active child is not a DocumentForm.
    ''' </summary>
    Public ReadOnly Property ActiveMdiChild() As DocumentForm
        Get
            Return DirectCast(MyBase.ActiveMdiChild, DocumentForm)
        End Get
    End Property

    ''' <summary>
    ''' An empty result means no ClickOnce deployment; ApplicationVersion, GetAboutInfo and
    ''' CreateExceptionMessage all branch on that, so an override returns a non-empty version to
    ''' switch them over.
    ''' </summary>
    Public Overridable ReadOnly Property ApplicationClickOnceVersion() As String
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property ApplicationProductVersion() As String
        Get
            Return Application.ProductVersion
        End Get
    End Property

    Public ReadOnly Property ApplicationVersion() As String
        Get
            ' The overridable getter is evaluated twice here, so an override should be cheap and
            ' return the same value each time.
            If ApplicationClickOnceVersion = "" Then : Return ApplicationProductVersion
            Else : Return ApplicationClickOnceVersion
            End If
        End Get
    End Property

    Public ReadOnly Property AssemblyName() As String
        Get
            Return System.Reflection.Assembly.GetEntryAssembly.GetName.Name
        End Get
    End Property

    ''' <summary>
    ''' The default is a folder named "&lt;ProductName&gt; AutoSave" on the desktop;
    ''' CreateExceptionMessage creates a timestamped subfolder inside it for crash recovery files.
    ''' </summary>
    Public Overridable ReadOnly Property AutoSaveDir() As String
        Get
            Dim documentsDir As String = My.Computer.FileSystem.SpecialDirectories.Desktop
            Return documentsDir & "\" & Application.ProductName & " AutoSave"
        End Get
    End Property

    ''' <summary>
    ''' Passed to the PrintDocument constructor in OnLoad as the custom print-options handler;
    ''' Nothing by default.
    ''' </summary>
    Public Overridable ReadOnly Property CustomPrintOptionsDelegate() As Printing.PrintPageEventHandler
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' OnLoad compares this with Path.GetExtension(...).ToLower, so an override should be lowercase
    ''' and include the dot, such as ".abc"; with the empty default, every EndsWith test in
    ''' drag-drop and Save matches any path.
    ''' </summary>
    Public Overridable ReadOnly Property DocumentFileExtension() As String
        Get
            Return ""
        End Get
    End Property

    Public Overridable ReadOnly Property DocumentOpenFileFilter() As String
        Get
            Return ""
        End Get
    End Property

    Public Overridable ReadOnly Property DocumentSaveFileFilter() As String
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property Documents() As DocumentDictionary
        Get
            Return lDocuments
        End Get
    End Property

    Public ReadOnly Property PrintError() As String
        Get
            Return lPrintError
        End Get
    End Property

#Region "Constructor"
    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
#End Region

    ''' <summary>
    ''' Captures the bounds and state on close so an overriding setter can persist them for the next
    ''' OnLoad; the base setters discard the values.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        PreviousWindowBounds = Me.Bounds
        PreviousWindowState = Me.WindowState

        MyBase.OnClosed(e)
    End Sub

#Region "Variables and Events"

    Public Overridable ReadOnly Property FileMenu() As ToolStripMenuItem
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The base getter always answers "c:\" and the setter discards values; Open and SaveAs assign
    ''' it, and OpenUI reads it to preselect a file.
    ''' </summary>
    Public Overridable Property PreviousDocumentPath() As String
        Get
            Return "c:\"
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Maximized, so OnLoad maximizes the window unless an override returns Normal.
    ''' </summary>
    Public Overridable Property PreviousWindowState() As FormWindowState
        Get
            Return FormWindowState.Maximized
        End Get
        Set(ByVal value As FormWindowState)
        End Set
    End Property

    ''' <summary>
    ''' The default is 1000 by 700 at the origin and is used only when PreviousWindowState is
    ''' Normal; setters are no-ops unless overridden.
    ''' </summary>
    Public Overridable Property PreviousWindowBounds() As Rectangle
        Get
            Dim r As New Rectangle(0, 0, 1000, 700)
            Return r
        End Get
        Set(ByVal value As Rectangle)
        End Set
    End Property

    ''' <summary>
    ''' Returning Nothing turns the whole recent-files feature off, because ModifyRecentFiles exits
    ''' at once; a non-Nothing override also needs FileMenu overridden, since ModifyRecentFiles then
    ''' dereferences it.
    ''' </summary>
    Public Overridable ReadOnly Property RecentFilePaths() As System.Collections.Specialized.StringCollection
        Get
            Return Nothing
        End Get
    End Property

    Protected Friend Overridable ReadOnly Property SplashScreenIcon() As Icon
        Get
            Return Icon
        End Get
    End Property

    ''' <summary>
    ''' startupArgsEcho is filled in OnLoad, so before the form loads the startup section is empty.
    ''' </summary>
    Public Overridable Function GetAboutInfo() As String
        Dim s As String = ""
        Dim a As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = My.Application.Info
        s &= "Title: " & a.Title & vbLf
        s &= "Assembly Name = " & AssemblyName & vbLf
        s &= "Product Name: " & a.ProductName & vbLf
        s &= "Application Product Version: " & ApplicationProductVersion & vbLf
        If ApplicationClickOnceVersion = "" Then
            s &= "Application ClickOnce Version: Not deployed as ClickOnce application." & vbLf
        Else
            s &= "Application ClickOnce Version: " & ApplicationClickOnceVersion & vbLf
        End If
        s &= vbLf
        s &= "Product Version: " & a.Version.ToString & vbLf & vbLf
        s &= "Company Name: " & a.CompanyName.ToString & vbLf & vbLf
        s &= "Copyright: " & a.Copyright.ToString & vbLf
        s &= "Executable Path: " & Application.ExecutablePath.ToString & vbLf
        s &= "Current User Application Data Path: " & My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData & vbLf & vbLf
        s &= "Startup echo:" & vbLf & startupArgsEcho

        Return s
    End Function

    ''' <summary>
    ''' Factory hook for derived forms; AddNewForm returns quietly when this gives Nothing, while
    ''' Open uses the result directly.
    ''' </summary>
    Protected Friend Overridable Function GetNewDocument() As DocumentForm
        Return Nothing
    End Function

    ''' <summary>
    ''' Open looks documents up here by path, AddNewForm asks it for a fresh name, and
    ''' ChildForm_Closed removes closed forms.
    ''' </summary>
    Private lDocuments As New DocumentDictionary(Me)
    ''' <summary>
    ''' Delay passed to StatusStrip.PostMessage by Open, Save and SaveAs; the public PostMessage
    ''' uses a fixed 8000 instead.
    ''' </summary>
    Private lMessageDelay As Integer = 5000
    Private lPrintError As String
    ''' <summary>
    ''' Keyed by full path and mirrors the recent-file buttons currently in the File menu; a count
    ''' of zero also means no recent-files separator is present.
    ''' </summary>
    Private recentFileButtons As New Generic.Dictionary(Of String, ToolStripButton)
    Protected startupArgsEcho As String

#End Region
#Region "Handlers"

    ''' <summary>
    ''' Order matters: the recent menu and window bounds are set first, the startup file is found
    ''' next, then the print document is built, and only then is a document opened or created, so
    ''' the document can rely on the print setup.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Dim ssf As New SplashScreen
        ssf.Show(Me, 5, SplashScreenIcon)
        ssf.Increase("Loading...", 1)

        ' Clear and reload the recent file buttons.
        ModifyRecentFiles("", False)

        ' If the window state is normal (not minimized or maximized), set the window bounds to the 
        ' previous bounds.
        If PreviousWindowState = FormWindowState.Normal Then
            ' Zero-sized bounds, such as defaults never saved, fall back to maximized rather than
            ' restoring an unusable window.
            If PreviousWindowBounds.Height > 0 AndAlso PreviousWindowBounds.Width > 0 Then
                Me.Bounds = PreviousWindowBounds
            Else
                WindowState = FormWindowState.Maximized
            End If
        Else
            WindowState = FormWindowState.Maximized
        End If

        ssf.Increase("Looking for startup file...", 1)
        Dim startupPath As String = ""
        Dim wasDoubleClick As Boolean = False

        startupArgsEcho = ""
        ' The array includes the executable path; the loop takes the first argument whose
        ' lowercased extension equals DocumentFileExtension, and "-ro" marks the file for
        ' read-only opening.
        Dim clos() As String = Environment.GetCommandLineArgs()
        If Not clos Is Nothing Then
            startupArgsEcho &= "Command line argument count: " & clos.Length.ToString & vbLf
            ' The loop stops at the document argument, so this pre-check is what catches a "-ro"
            ' placed after the file path.
            If Array.IndexOf(clos, "-ro") >= 0 Then wasDoubleClick = True
            For Each s As String In clos
                startupArgsEcho &= s & vbLf
                If s = "-ro" Then
                    wasDoubleClick = True
                ElseIf Path.GetExtension(s).ToLower = DocumentFileExtension Then
                    startupPath = s
                    Exit For
                End If
            Next
        End If

        ' Falls back to ClickOnce activation data when the command line held no document.
        If startupPath = "" Then

            Dim activationAgs As System.Runtime.Hosting.ActivationArguments = AppDomain.CurrentDomain.SetupInformation.ActivationArguments

            If activationAgs Is Nothing Then
                startupArgsEcho &= "No activation arguments found." & vbLf
            Else
                startupArgsEcho &= "Activation arguments found." & vbLf
                Dim argsArray As String() = activationAgs.ActivationData
                If Not argsArray Is Nothing Then
                    startupArgsEcho &= "Activation data count: " & argsArray.Length.ToString & vbLf
                    For Each s As String In argsArray
                        startupArgsEcho &= s & vbLf
                        If s = "-ro" Then
                            wasDoubleClick = True
                        ElseIf s Like "file:///*" Then
                            ' psuedo Parse: pretty ugly as just want to remove the first 
                            ' "file:///" part.
                            s = s.Substring("file:///".Length).Replace("/", "\").Replace("%20", " ").Replace("%25", "%").Replace("%23", "#")
                        End If
                        ' Accepts the path only if the extension matches and the file exists;
                        ' either way the loop leaves after the first activation entry.
                        If Path.GetExtension(s).ToLower = DocumentFileExtension AndAlso File.Exists(s) Then
                            startupPath = s
                        End If
                        Exit For
                    Next
                End If
            End If

        End If

        If startupPath = "" Then
            startupArgsEcho &= "No clicked path found." & vbLf
        Else
            startupArgsEcho &= "Clicked path: " & startupPath & vbLf
        End If

        ' Get the print settings.
        ssf.Increase("Loading print settings...", 1)
        ' If PrintDocument construction fails, lPrintDocument stays Nothing and the message kept
        ' in lPrintError is shown later by Print and PrintItem.
        Try
            ' Paginate becomes the default pagination delegate; PrintItem swaps it temporarily and
            ' restores it.
            lPrintDocument = New Printing.PrintDocument(My.Application.Info.ProductName, AddressOf Paginate, CustomPrintOptionsDelegate)
            AddHandler lPrintDocument.RequestDocumentPath, AddressOf PrintDocument_RequestDocumentPath
        Catch ex As Exception
            lPrintError = "An error occurred while trying to load the print settings. Error message: " & ex.Message
        End Try

        If startupPath = "" Then
            ssf.Increase("Creating new document...", 1)
            AddNewForm()
        Else
            ssf.Increase("Opening file...", 1)
            Open(startupPath, wasDoubleClick)
        End If

        ' The splash is hidden before MyBase.OnLoad raises the Load event.
        ssf.Hide()
        MyBase.OnLoad(e)
    End Sub

    Public Sub PostMessage(ByVal msg As String, ByVal type As StatusMessageTypeEnum)
        Me.StatusStrip.PostMessage(msg, 8000, type)
    End Sub

    ''' <summary>
    ''' Gives the print document the active document's file path; Name holds the full path only when
    ''' the document came from a file.
    ''' </summary>
    Private Sub PrintDocument_RequestDocumentPath(ByVal sender As Object, ByVal e As RequestDocumentPathArgs)
        With Me.ActiveMdiChild
            If .IsFromFile Then
                e.DocumentPath = .Name
            End If
        End With
    End Sub

    ''' <summary>
    ''' Opens each dropped file whose name ends with the document extension, never read-only;
    ''' EndsWith here is case-sensitive, unlike the lowercased comparison in OnLoad.
    ''' </summary>
    Protected Overrides Sub OnDragDrop(ByVal e As System.Windows.Forms.DragEventArgs)
        Dim key As String = "FileDrop"
        If e.Data.GetDataPresent(key) Then
            Dim fn() As String = DirectCast(e.Data.GetData(key), String())
            For Each path As String In fn
                If path.EndsWith(DocumentFileExtension) Then
                    Open(path, False)
                End If
            Next
        End If

        MyBase.OnDragDrop(e)
    End Sub

    ''' <summary>
    ''' Allows the drop if at least one dropped file ends with the document extension; the combined
    ''' effect flags accept whichever operation the drag source offers.
    ''' </summary>
    Protected Overrides Sub OnDragEnter(ByVal e As System.Windows.Forms.DragEventArgs)
        Dim ok As Boolean = False
        Dim key As String = "FileDrop"
        If e.Data.GetDataPresent(key) Then
            Dim fn() As String = DirectCast(e.Data.GetData(key), String())
            For Each path As String In fn
                If path.EndsWith(DocumentFileExtension) Then
                    ok = True
                    Exit For
                End If
            Next
        End If

        If ok Then
            e.Effect = DragDropEffects.Link Or DragDropEffects.Copy Or DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If

        MyBase.OnDragEnter(e)
    End Sub

    ''' <summary>
    ''' The unique name from GetValidName is assigned before Add so the dictionary entry gets it;
    ''' the FormClosed handler later takes the form out of the dictionary again.
    ''' </summary>
    Protected Sub AddNewForm()
        Dim doc As DocumentForm = GetNewDocument()
        If doc Is Nothing Then : Return : End If
        doc.MdiParent = Me
        doc.Name = lDocuments.GetValidName
        doc.WindowState = FormWindowState.Maximized
        lDocuments.Add(doc)
        AddHandler doc.FormClosed, AddressOf ChildForm_Closed
        doc.Show()
    End Sub

    Private Sub bRecentFile_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Tag holds the full path set in ModifyRecentFiles; the late-bound sender.tag call needs
        ' Option Strict Off.
        Dim p As String = CStr(sender.tag)
        If System.IO.File.Exists(p) Then
            Open(p, False)
            ModifyRecentFiles(p, False)
        Else
            PostMessage("File not found: " & p, StatusMessageTypeEnum.Exclamation)
            ModifyRecentFiles(p, True)
        End If
    End Sub

    ''' <summary>
    ''' Removes the closed form from the dictionary and unhooks the handler so the form can be
    ''' released.
    ''' </summary>
    Private Sub ChildForm_Closed(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim form As DocumentForm = DirectCast(sender, DocumentForm)
        lDocuments.Remove(form)
        RemoveHandler form.FormClosed, AddressOf ChildForm_Closed
        ' Mono raises no MdiChildActivate when the last child closes.
        If ActiveMdiChild Is Nothing Then OnMdiChildActivate(EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Three modes: an empty filePath appends buttons for the stored paths, remove=True drops one
    ''' entry, and otherwise filePath moves to the front and the menu is rebuilt; each mode ends by
    ''' renumbering the captions.
    ''' </summary>
    Private Sub ModifyRecentFiles(ByVal filePath As String, ByVal remove As Boolean)

        If RecentFilePaths Is Nothing Then
            Exit Sub
        End If

        FileMenu.AutoSize = True
        FileMenu.DropDown.AutoSize = True

        Dim bRecent As ToolStripButton
        ' The rebuild only appends and never clears existing buttons, so callers must tear them
        ' down first; OnLoad starts from an empty menu.
        If filePath = "" Then
            If RecentFilePaths.Count > 0 Then
                Dim i As Integer = 0

                ' Index i advances only when a path is kept, because RemoveAt shifts the next
                ' entry into slot i; missing files are dropped from the stored list.
                While i < RecentFilePaths.Count
                    Dim s As String = RecentFilePaths(i)
                    If File.Exists(s) Then
                        ' The separator goes in just before the first button, so after the buttons
                        ' are removed it is the last File menu item.
                        If recentFileButtons.Count = 0 Then
                            FileMenu.DropDownItems.Add(New ToolStripSeparator)
                        End If
                        bRecent = New ToolStripButton
                        bRecent.Name = s
                        bRecent.Tag = s
                        bRecent.Text = Path.GetFileName(s)
                        ' The width is measured on the bare file name plus padding before the "&n"
                        ' prefix is added; NoPrefix keeps any ampersand in the name from being
                        ' read as a mnemonic.
                        bRecent.Width = Windows.Forms.TextRenderer.MeasureText("XXX" & bRecent.Text, bRecent.Font, Nothing, TextFormatFlags.NoPrefix).Width
                        recentFileButtons.Add(bRecent.Name, bRecent)
                        AddHandler bRecent.Click, AddressOf bRecentFile_Click
                        FileMenu.DropDownItems.Add(bRecent)
                        i += 1
                    Else
                        RecentFilePaths.RemoveAt(i)
                    End If
                End While
            End If

        Else
            If remove Then
                If RecentFilePaths.Contains(filePath) Then
                    ' Throws KeyNotFoundException if the path is in the list but has no button, so
                    ' the list and the button dictionary must stay in step.
                    bRecent = recentFileButtons(filePath)
                    FileMenu.DropDownItems.Remove(bRecent)
                    recentFileButtons.Remove(filePath)
                    RecentFilePaths.Remove(filePath)
                    RemoveHandler bRecent.Click, AddressOf bRecentFile_Click
                    If recentFileButtons.Count = 0 Then
                        ' Removes the separator once the last recent button is gone, relying on it
                        ' being the final File menu item.
                        FileMenu.DropDownItems.RemoveAt(FileMenu.DropDownItems.Count - 1)
                    End If
                Else
                    Exit Sub
                End If
            Else
                ' Moves the path to the front; for example opening b with [a, b, c] gives [b, a,
                ' c], which the rebuild shows as &1 b, &2 a, &3 c.
                If RecentFilePaths.Contains(filePath) Then : RecentFilePaths.Remove(filePath) : End If
                RecentFilePaths.Insert(0, filePath)

                For Each bRecent In recentFileButtons.Values
                    RemoveHandler bRecent.Click, AddressOf bRecentFile_Click
                    FileMenu.DropDownItems.Remove(bRecent)
                Next
                If recentFileButtons.Count > 0 Then
                    FileMenu.DropDownItems.RemoveAt(FileMenu.DropDownItems.Count - 1)
                End If
                recentFileButtons.Clear()

                ' Caps the list at nine entries so the mnemonics stay single digits, &1 to &9.
                While RecentFilePaths.Count > 9
                    RecentFilePaths.RemoveAt(RecentFilePaths.Count - 1)
                End While

                ModifyRecentFiles("", False)
            End If
        End If

        Dim i2 As Integer = 0
        For Each bRecent In recentFileButtons.Values
            ' Captions become "&1  name", "&2  name", and so on, following the button dictionary's
            ' order, and the tooltip shows the full path.
            bRecent.Text = "&" & (i2 + 1).ToString & "  " & Path.GetFileName(CStr(bRecent.Tag))
            bRecent.ToolTipText = CStr(bRecent.Tag)
            i2 += 1
        Next

    End Sub

    Protected Sub OpenUI()

        Dim ofd As OpenFileDialog = New OpenFileDialog

        ' Preselects the last used file and folder only if that file still exists.
        If File.Exists(PreviousDocumentPath) Then
            ofd.FileName = Path.GetFileName(PreviousDocumentPath)
            ofd.InitialDirectory = Path.GetDirectoryName(PreviousDocumentPath)
        End If

        ofd.Filter = DocumentOpenFileFilter

        If ofd.ShowDialog(Me) = DialogResult.OK Then
            Open(ofd.FileName, False)
        End If

    End Sub

    ''' <summary>
    ''' Returns True both when the file is newly opened and when it was already open and is just
    ''' activated; returns False only when DocumentForm.Open fails.
    ''' </summary>
    Public Function Open(ByVal path As String, ByVal openReadOnly As Boolean) As Boolean

        If lDocuments.ContainsKey(path) Then
            Me.StatusStrip.PostMessage("File already open.", lMessageDelay, StatusMessageTypeEnum.Information)
            lDocuments.Item(path).Activate()
        Else
            Dim doc As DocumentForm = GetNewDocument()
            ' Sizes the form to the client area before DocumentForm.Open loads the file into it.
            doc.Size = Me.ClientSize
            doc.WindowState = FormWindowState.Maximized

            Dim errMsg As String = ""

            If DocumentForm.Open(path, openReadOnly, doc, errMsg) Then
                doc.MdiParent = Me
                doc.WindowState = FormWindowState.Maximized
                lDocuments.Add(doc)
                doc.Show()
                ' A successful open moves the path to the top of the recent list and remembers it
                ' for the next open dialog.
                ModifyRecentFiles(path, False)
                PreviousDocumentPath = path
                AddHandler doc.FormClosed, AddressOf ChildForm_Closed
                Me.StatusStrip.PostMessage("File opened: '" & doc.Name & "'", lMessageDelay, StatusMessageTypeEnum.Information)
            Else
                Return False
            End If
        End If
        Return True
    End Function

#End Region
#Region "File Menu"

    ''' <summary>
    ''' Saves in place only when the document came from a file and already has the document
    ''' extension; otherwise it goes through Save As.
    ''' </summary>
    Protected Sub Save()
        Dim doc As DocumentForm = ActiveMdiChild
        If doc Is Nothing Then : Return : End If

        Dim docAlreadyReopened As Boolean = False

        If doc.IsFromFile AndAlso doc.Name.EndsWith(DocumentFileExtension) Then

            Dim sus As Boolean = True
            Dim saveFail As Boolean = False

            ' On the first failure it tries DocumentForm.Reopen once and loops again without
            ' asking; after that, each failure shows SaveErrorDialog, where Retry loops, SaveAs
            ' leaves and then calls SaveAs, and any other answer gives up.
            While sus
                Dim se As Exception = Nothing

                If DocumentForm.Save(doc, Me.StatusStrip, se) Then
                    Me.StatusStrip.PostMessage("File saved: '" & doc.Name & "'", lMessageDelay, StatusMessageTypeEnum.Information)
                    sus = False
                Else
                    Dim answer As SaveErrorDialog.AnswerEnum

                    If docAlreadyReopened OrElse Not DocumentForm.Reopen(doc) Then
                        ' Relies on DocumentForm.Save setting se whenever it returns False.
                        answer = SaveErrorDialog.Show(Me, "An error occurred while trying to save the document." & vbLf & vbLf & "Document name: " & doc.Name & vbLf & vbLf & "Error message: " & se.Message & vbLf & vbLf & "Stack Trace:" & vbLf & se.StackTrace & vbLf & "What would you like to do?", "Error Saving File", MessageBoxIcon.Exclamation)
                        Select Case answer
                            Case SaveErrorDialog.AnswerEnum.SaveAs
                                saveFail = True
                                Exit While
                            Case SaveErrorDialog.AnswerEnum.NoSave
                                Exit While
                            Case SaveErrorDialog.AnswerEnum.Retry
                                ' Do nothing.
                            Case Else
                                Exit While
                        End Select
                    Else    ' It reopened the document.
                        docAlreadyReopened = True
                    End If
                End If
            End While

            If saveFail Then
                SaveAs(doc)
            End If
        Else
            SaveAs()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only after a successful save; cancelling the dialog and giving up after errors
    ''' both end in "Save As canceled." and False.
    ''' </summary>
    Friend Function SaveAs(ByVal doc As DocumentForm) As Boolean
        Dim sfdl As New SaveFileDialog
        Dim newFullname As String

        newFullname = doc.Name
        ' Gives the suggested name the document extension, so "report.txt" becomes "report" plus
        ' the extension.
        If Not newFullname.EndsWith(DocumentFileExtension) Then
            newFullname = Path.GetFileNameWithoutExtension(newFullname) & DocumentFileExtension
        End If

        sfdl.OverwritePrompt = True
        If doc.IsFromFile Then
            sfdl.InitialDirectory = Path.GetDirectoryName(doc.Name)
        Else
            sfdl.InitialDirectory = newFullname
        End If

        sfdl.FileName = Path.GetFileName(newFullname)
        sfdl.Filter = DocumentSaveFileFilter

        If sfdl.ShowDialog(Me) = DialogResult.OK Then
            newFullname = sfdl.FileName

            ' Adds the extension if the user typed a name without it, keeping the chosen folder,
            ' so "C:\x\report" becomes "C:\x\report" plus the extension.
            If Not newFullname.EndsWith(DocumentFileExtension) Then
                newFullname = Path.Combine(Path.GetDirectoryName(newFullname), Path.GetFileNameWithoutExtension(newFullname) & DocumentFileExtension)
            End If

            ' Set before saving so the folder is remembered even if the save then fails.
            PreviousDocumentPath = newFullname

            Dim se As Exception

            ' A False result with no exception offers Retry or Cancel; a False result with an
            ' exception is shown once and ends the attempt.
            While True
                se = Nothing

                If DocumentForm.SaveAs(Me, doc, newFullname, se) Then
                    Me.StatusStrip.PostMessage("File saved: '" & doc.Name & "'", lMessageDelay, StatusMessageTypeEnum.Information)
                    ModifyRecentFiles(newFullname, False)
                    PreviousDocumentPath = newFullname
                    Return True
                ElseIf se Is Nothing Then
                    If MessageBox.Show("The file could not be saved; there is no error message.", "Error Saving File", MessageBoxButtons.RetryCancel, MessageBoxIcon.Exclamation) <> Windows.Forms.DialogResult.Retry Then
                        Exit While
                    End If
                Else
                    MessageBox.Show("The file could not be saved; error message: " & se.Message, "Error Saving File", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit While
                End If
            End While
        End If

        Me.StatusStrip.PostMessage("Save As canceled.", lMessageDelay, StatusMessageTypeEnum.Information)
        Return False
    End Function

    Protected Sub SaveAs()
        Dim doc As DocumentForm = Me.ActiveMdiChild
        If doc Is Nothing Then : Exit Sub : End If

        SaveAs(doc)

    End Sub

#End Region
#Region "Print"

    ''' <summary>
    ''' Stays Nothing if construction failed in OnLoad.
    ''' </summary>
    Private lPrintDocument As Printing.PrintDocument
    Public ReadOnly Property PrintDocument() As Printing.PrintDocument
        Get
            Return lPrintDocument
        End Get
    End Property

    Protected Sub Print()
        If Me.ActiveMdiChild Is Nothing Then : Return : End If
        If lPrintDocument Is Nothing Then
            MessageBox.Show(Me, PrintError, "Print Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            ' The print job is named after the active document's file name.
            lPrintDocument.DocumentName = Path.GetFileName(Me.ActiveMdiChild.Name)
            lPrintDocument.ShowPrintDialog(Me)
        End If
    End Sub

    ''' <summary>
    ''' Default pagination delegate; it forwards each page to the active child, so it needs an
    ''' active document while printing.
    ''' </summary>
    Protected Sub Paginate(ByVal e As Printing.PrintPageEventArgs)
        Me.ActiveMdiChild.Paginate(e)
    End Sub

    ''' <summary>
    ''' Replaces the pagination delegate and object for one print dialog, then resets them to
    ''' Nothing and Paginate so later Print calls print the active document again.
    ''' </summary>
    Public Sub PrintItem(ByVal e As Printing.PrintRequestEventArgs)
        If lPrintDocument Is Nothing Then
            MessageBox.Show(Me, PrintError, "Print Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        lPrintDocument.PaginationDelegate = e.PaginationDelegate
        lPrintDocument.PaginationObject = e.PaginationObject
        lPrintDocument.ShowPrintDialog(Me)
        lPrintDocument.PaginationObject = Nothing
        lPrintDocument.PaginationDelegate = AddressOf Paginate
    End Sub

#End Region
#Region "Error Handling"

    ''' <summary>
    ''' Open, Save, SaveAs and PostMessage all dereference this, so a derived form must override it.
    ''' </summary>
    Public Overridable ReadOnly Property StatusStrip() As StatusStrip
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Saves each open document into a new timestamped folder under AutoSaveDir, builds a report,
    ''' writes a screenshot and text dump when the dump folder exists, shows the report and finally
    ''' tries to send it by email.
    ''' </summary>
    Public Shared Sub CreateExceptionMessage(ByVal ex As Exception, ByVal mf As MainForm)
        Dim s As String = ""

        Dim dir As String = mf.AutoSaveDir & "\" & Date.Now.ToString("yyyy-MM-dd HH-mm-ss")
        If Directory.Exists(dir) = False Then
            Try
                Directory.CreateDirectory(dir)
            Catch e As Exception
                s &= "Could not create directory to save files." & vbLf
                s &= "Exception message: " & e.Message & vbLf & vbLf
            End Try
        End If

        Dim savedRecoveryFiles As Boolean = True

        If Directory.Exists(dir) Then
            For Each de2 As DocumentForm In mf.Documents
                Dim name As String = Path.GetFileName(de2.Name)
                ' Each status line pads the file name with dots to 50 characters before "Saved" or
                ' "Not Saved".
                s &= name.PadRight(50, "."c)
                If DocumentForm.SaveBeforeCrash(mf, de2, dir) Then
                    s &= "Saved" & vbLf
                Else
                    savedRecoveryFiles = False
                    s &= "Not Saved" & vbLf
                End If
            Next
        Else
            savedRecoveryFiles = False
            For Each de2 As DocumentForm In mf.Documents
                s &= de2.Name.PadRight(50, "."c) & "Not Saved" & vbLf
            Next
        End If

        Dim body As String = ""

        If mf.ApplicationClickOnceVersion = "" Then
            body &= Application.ProductName & " v: " & mf.ApplicationProductVersion & vbLf
        Else
            body &= Application.ProductName & " ClickOnce v: " & mf.ApplicationClickOnceVersion & vbLf
        End If

        Dim activeForm As DocumentForm = mf.ActiveMdiChild
        If Not (activeForm Is Nothing) Then
            If activeForm.IsFromFile Then
                If File.Exists(activeForm.Name) Then
                    body &= "Path: " & activeForm.Name & vbLf
                End If
            End If
        End If

        ' The body starts with the version and, if it still exists on disk, the active file's
        ' path, followed by the exception text from IO1.GetExceptionMessage.
        body &= IO1.GetExceptionMessage(ex)

        Dim sdir As String = "O:\TmpShare\JDoe\Dump"

        If Directory.Exists(sdir) Then

            Try
                Dim screens As System.Windows.Forms.Screen() = Screen.AllScreens
                Dim bounds As Rectangle
                For Each s2 As Screen In screens
                    ' bounds starts as the empty rectangle at the origin, so the union always
                    ' includes (0,0); screens at (0,0,1920,1080) and (1920,0,1280,1024) give
                    ' (0,0,3200,1080).
                    bounds = System.Drawing.Rectangle.Union(s2.Bounds, bounds)
                Next
                Dim bitmap As Bitmap
                bitmap = New Bitmap(bounds.Width, bounds.Height)
                Using gr As Graphics = Graphics.FromImage(bitmap)
                    gr.CopyFromScreen(bounds.Location, bounds.Location, bounds.Size)
                End Using
                bitmap.Save(sdir & "\" & Application.ProductName & " " & Environment.UserName & " " & Date.Now.ToString("yyyy-MM-dd HH-mm-ss") & ".jpg")
            Catch
            End Try

            Dim savepath As String = sdir & "\" & Application.ProductName & " " & Environment.UserName & " " & Date.Now.ToString("yyyy-MM-dd HH-mm-ss") & ".txt"

            Dim sw As New StreamWriter(savepath)
            sw.Write(body)
            sw.Flush()
            ' The body is flushed before derived forms append their own dump data.
            mf.AddToDumpFile(sw, activeForm, ex)
            sw.Close()
        End If

        s &= vbLf & vbLf & body

        Dim name1 As String = "Sorry, " & Application.ProductName & " has encountered a problem and must close." & vbLf & vbLf

        If savedRecoveryFiles Then
            name1 &= "Fortunuately, all documents were saved successfully."
        Else
            name1 &= "Unfortunuately, not all documents were saved successfully."
        End If

        name1 &= vbLf & "Directory: " & dir & vbLf & vbLf & s

        ' The dialog shows the recovery folder, each document's save status and the report body.
        LogForm.ShowDialog(mf, Application.ProductName & " Crash", name1, MessageBoxIcon.Error, False)

        Dim errMsg As String = ""
        ' Line breaks are encoded as "%0A" for the email body.
        If Not IO1.SendEmail("bugreports@company.example", Application.ProductName & " Bug Report", body.Replace(vbLf, "%0A"), errMsg) Then
            MessageBox.Show(mf, "Could not send error report: " & errMsg, "Could not send error report", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

    End Sub

    ''' <summary>
    ''' Empty hook for derived forms to add data to the crash dump; the writer is open and belongs
    ''' to the caller, which closes it.
    ''' </summary>
    Protected Overridable Sub AddToDumpFile(ByVal sw As StreamWriter, ByVal doc As DocumentForm, ByVal ex As Exception)
    End Sub

#End Region

End Class
End Namespace
