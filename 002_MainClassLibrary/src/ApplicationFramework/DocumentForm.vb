' A base form that ties one in-memory document to one file on disk. It tracks unsaved changes, an
' edit-in-progress flag and renames, and it reads or writes a plain-text file made of a header, a
' block of property lines and a special-data section. The shared Open, Save, SaveAs, Reopen and
' SaveBeforeCrash methods do the file work, while derived forms supply data through the
' overridable ReadSpecialData, WriteSpecialData, IOPropertyNames, RequestFileUpdate and
' UpdateStatusLocal hooks. Changes made between Open and Close are gathered into a single Changed
' event that is raised when Close runs.
Imports System.IO
Imports MainClassLibrary.Printing

Namespace ApplicationFramework

    ''' <summary>
    ''' A term used to describe a major object recognized within an application for 
    ''' purposes of listing and scripting. Each class is implemented through
    ''' its own form.
    ''' </summary>
    Public Class DocumentForm
        Inherits Form
        Implements IComponent

#Region "Declarations"

        ''' <summary>
        ''' Changed is raised only from OnChanged, and only when no edit is open, so handlers see
        ''' one event per edit rather than one per property set.
        ''' </summary>
        Public Event Changed As ObjectChangedEventHandler Implements IComponent.Changed
        Public Event Deleted As EventHandler Implements IComponent.Deleted
        Public Event NameValidated As ValidatingEventHandler Implements IComponent.NameValidated
        Public Event NameValidating As ValidatingEventHandler Implements IComponent.NameValidating
        Public Event Opened As EventHandler
        Public Event Saved As EventHandler
        Public Event Saving As EventHandler

        Protected lAutoSaveDir As String = ""

        ''' <summary>
        ''' The <c>Description</c> property.
        ''' </summary>
        Private lDescription As String = ""

        ''' <summary>
        ''' A <see cref="FileStream">FileStream</see> object used to store the associated
        ''' file for an opened document. If the document was created <i>de novo</i>,
        ''' this object is null.
        ''' </summary>
        Private lFileStream As FileStream

        ''' <summary>
        ''' A <c>Boolean</c> indicating if the form has unsaved changes.
        ''' </summary>
        Private lFileUpdated As Boolean = True

        ''' <summary>
        ''' The <c>FileVersion</c> property.
        ''' </summary>
        Private lFileVersion As System.Version

        ''' <summary>
        ''' The <c>IsFromFile</c> property.
        ''' </summary>
        Private lIsFromFile As Boolean

        ''' <summary>
        ''' The <c>IsLoaded</c> property.
        ''' </summary>
        Private lIsLoaded As Boolean

        ''' <summary>
        ''' The <c>IsOpenForEdit</c> property.
        ''' </summary>
        Private lIsOpenForEdit As Boolean

        ''' <summary>
        ''' The <c>IsValid</c> property.
        ''' </summary>
        Protected lIsValid As Boolean

        ''' <summary>
        ''' Set True for the span of the shared Open's read and reset to False on both the success
        ''' and error paths, so derived code can tell loading apart from user edits.
        ''' </summary>
        Protected isReadingFromFile As Boolean

        ''' <summary>
        ''' The <c>MainForm</c> property.
        ''' </summary>
        Private lMainForm As MainForm

        ''' <summary>
        ''' Holds a value only while the shared Open is running, and is Nothing at all other times;
        ''' Read and the derived ReadSpecialData report progress through it.
        ''' </summary>
        Protected openFileSplashScreen As SplashScreen

        ''' <summary>
        ''' The <c>Status</c> property.
        ''' </summary>
        Private lStatus As String

        ''' <summary>
        ''' The <c>UpdateStatusOnChange</c> property.
        ''' </summary>
        Protected lUpdateStatusOnChange As Boolean

        ''' <summary>
        ''' The <c>ValidationLog</c> property.
        ''' </summary>
        Private lValidationLog As String = ""

#End Region

#Region "Properties"

        ''' <summary>
        ''' The setter always goes through OnChanged, so setting a Description while loading marks
        ''' the document unsaved and invalid until Open resets FileUpdated.
        ''' </summary>
        Public Property Description As String _
        Implements IComponent.Description
            Get
                Return lDescription
            End Get
            Set(value As String)
                lDescription = value
                OnChanged(New ObjectChangedEventArgs(Me, "Description"))
            End Set
        End Property

        ''' <summary>
        ''' True shows the bare file name in the caption and False appends " *". For example, with a
        ''' Name of "C:\docs\plan.ext" and a value of False, the caption becomes "plan.ext *";
        ''' OnChanged sets it to False and each successful read or save sets it back to True.
        ''' </summary>
        Public Property FileUpdated() As Boolean
            Get
                Return lFileUpdated
            End Get
            Set(ByVal value As Boolean)
                lFileUpdated = value
                If lFileUpdated Then
                    Me.Text = Path.GetFileName(Me.Name)
                Else
                    Me.Text = Path.GetFileName(Me.Name) & " *"
                End If
            End Set
        End Property

        Public Property FileVersion() As version
            Get
                Return lFileVersion
            End Get
            Protected Set(ByVal value As version)
                lFileVersion = value
            End Set
        End Property

        Public ReadOnly Property IsFromFile() As Boolean
            Get
                Return lIsFromFile
            End Get
        End Property

        Public Property IsLoaded() As Boolean
            Get
                Return lIsLoaded
            End Get
            Protected Set(ByVal value As Boolean)
                lIsLoaded = value
            End Set
        End Property

        Property IsOpen() As Boolean
            Get
                Return lIsOpenForEdit
            End Get
            Set(ByVal value As Boolean)
                lIsOpenForEdit = value
            End Set
        End Property

        Public Overloads Property IsValid() As Boolean Implements IComponent.IsValid
            Get
                Return lIsValid
            End Get
            Protected Set(ByVal value As Boolean)
                lIsValid = value
            End Set
        End Property

        Public ReadOnly Property MainForm() As MainForm
            Get
                Return lMainForm
            End Get
        End Property

        ''' <summary>
        ''' The new name is put in place before NameValidating is raised, so handlers see it already
        ''' applied; if a handler cancels, the old name comes back and NameValidated is not raised.
        ''' </summary>
        Public Overloads Property Name() As String Implements IComponent.Name
            Get
                Return MyBase.Name
            End Get
            Set(ByVal value As String)
                ' A blank name throws here, while TryRename reports the same case through its
                ' message argument and returns False instead.
                If value = "" Then
                    Throw New Exception("Name cannot be blank.")
                End If

                Dim args As New ValidatingEventArgs(MyBase.Name, value)
                MyBase.Name = value

                RaiseEvent NameValidating(Me, args)

                If args.Cancel Then
                    MyBase.Name = args.OldValue
                Else
                    RaiseEvent NameValidated(Me, args)
                End If
            End Set
        End Property

        Public Property Status() As String Implements IComponent.Status
            Get
                Return lStatus
            End Get
            Protected Set(ByVal value As String)
                lStatus = value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Property UpdateStatusOnChange() As Boolean Implements IComponent.UpdateStatusOnChange
            Get
                Return lUpdateStatusOnChange
            End Get
            Protected Set(ByVal value As Boolean)
                lUpdateStatusOnChange = value
            End Set
        End Property

        Public Property ValidationLog() As String Implements IComponent.ValidationLog
            Get
                Return lValidationLog
            End Get
            Set(ByVal value As String)
                lValidationLog = value
            End Set
        End Property

#End Region

#Region "Methods"

#Region "Public"

        ''' <summary>
        ''' Calling this twice is harmless; it only raises the flag that makes OnChanged hold back
        ''' the Changed event until Close.
        ''' </summary>
        Public Sub Open() Implements IComponent.Open
            If Not lIsOpenForEdit Then
                lIsOpenForEdit = True
            End If
        End Sub

        ''' <summary>
        ''' Add, remove, reset and replace changes are reported under the list's Name; an item
        ''' change also passes the item's own change arguments, so listeners can see which inner
        ''' property moved.
        ''' </summary>
        Protected Sub Dictionary_Changed(sender As Object, e As ListChangedEventArgs) Implements IComponent.Dictionary_Changed
            Dim list As IBindingList = sender
            Select Case e.ListChangedType
                Case ListChangedType.AddItems, ListChangedType.RemoveItems, ListChangedType.Reset, ListChangedType.ReplaceItem
                    OnChanged(New ObjectChangedEventArgs(Me, list.Name))
                Case ListChangedType.ItemChanged
                    OnChanged(New ObjectChangedEventArgs(Me, list.Name, e.ItemChangedArgs))
            End Select
        End Sub

        ''' <summary>
        ''' This overwrites the caption with the full Name, which drops any " *" marker until
        ''' FileUpdated is next assigned.
        ''' </summary>
        Private Sub DocumentForm_NameValidated(sender As Object, e As ValidatingEventArgs) Handles Me.NameValidated
            Me.Text = Name
        End Sub

        ''' <summary>
        ''' This returns False without doing anything when no edit is open, so an unmatched Close
        ''' raises no event.
        ''' </summary>
        Public Overloads Function Close(Optional ByRef status As String = "") As Boolean Implements IComponent.Close
            If Not lIsOpenForEdit Then
                Return False
            End If
            ' The flag has to be cleared before OnChanged is called, or OnChanged would exit early
            ' and the gathered changes would never be announced.
            lIsOpenForEdit = False
            ' No property name is given, which tells listeners that the whole document may have
            ' changed.
            OnChanged(New ObjectChangedEventArgs(Me))
            status = Me.Status
            ' OnChanged has just cleared IsValid, so the result is False unless UpdateStatus ran
            ' (UpdateStatusOnChange is set) and an override of UpdateStatusLocal set it again.
            Return Me.IsValid
        End Function

        Public Sub NotifyDeleted() Implements IComponent.NotifyDeleted
            RaiseEvent Deleted(Me, New EventArgs)
        End Sub

        ''' <summary>
        ''' BeginEdit and EndEdit are Open and Close under the names the documents use; they share
        ''' one flag, so an edit begun by either is ended by either.
        ''' </summary>
        Public Sub BeginEdit()
            Open()
        End Sub

        Public Function EndEdit(Optional ByRef status As String = "") As Boolean
            Return Close(status)
        End Function

        Public ReadOnly Property IsOpenForEdit() As Boolean
            Get
                Return lIsOpenForEdit
            End Get
        End Property

        ''' <summary>
        ''' The comparison is by Name with the culture-sensitive, case-sensitive String.Compare; an
        ''' obj that is not an IComponent makes CType throw.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComponent.CompareTo
            Return String.Compare(Name, CType(obj, IComponent).Name)
        End Function

#End Region

#Region "Protected"

        ''' <summary>
        ''' This leaves MainForm as Nothing, but the drag handlers, the shared Open and
        ''' OnFormClosing all use it, so this constructor only suits forms that never reach those
        ''' paths.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
        End Sub

        Public Sub New(ByVal mainForm As MainForm)
            InitializeComponent()
            lMainForm = mainForm
        End Sub

        ''' <summary>
        ''' Marks the document as changed and raises the <c>Changed</c> event.
        ''' </summary>
        Protected Overridable Sub OnChanged(e As ObjectChangedEventArgs)
            ' The invalid and unsaved marks are applied even while an edit is open; only the
            ' status update and the Changed event are put off until Close.
            lIsValid = False
            FileUpdated = False
            If lIsOpenForEdit Then Exit Sub

            ' Status is recomputed only when UpdateStatusOnChange is set; otherwise the old Status
            ' and ValidationLog stay in place until UpdateStatus is called.
            If UpdateStatusOnChange Then
                UpdateStatus()
            End If
            RaiseEvent Changed(Me, e)
        End Sub

        ''' <summary>
        ''' Only documents backed by a file hold a stream; a document that was never saved has
        ''' nothing to close.
        ''' </summary>
        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            If lIsFromFile Then
                lFileStream.Close()
            End If
            MyBase.OnFormClosed(e)
        End Sub

        ''' <summary>
        ''' When the close is caused by a Windows shutdown, the prompts offer only Yes and No, so
        ''' the user cannot block the shutdown.
        ''' </summary>
        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            Dim style As MessageBoxButtons
            Dim message As String = ""

            If e.CloseReason = CloseReason.WindowsShutDown Then
                style = MessageBoxButtons.YesNo
            Else
                style = MessageBoxButtons.YesNoCancel
            End If

            ' FileUpdated False means there are unsaved edits; a clean document closes without any
            ' prompt.
            If Not lFileUpdated Then
                If lIsFromFile Then
                    Select Case MessageBox.Show(Me, "This document has changed since it was last saved." & vbLf & vbLf &
                    "Document name: " & Me.Name & vbLf & vbLf &
                    "Do you want to save before closing?", "Save File",
                    style, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        Case Windows.Forms.DialogResult.Yes
                            ' The loop repeats the Save only when the user picks Retry in the
                            ' error dialog; every other answer, including SaveAs, ends the loop
                            ' and lets the form close.
                            While True
                                Dim ex As Exception = Nothing
                                ' This passes MainForm.StatusStrip as the status monitor for the
                                ' save; the error, if any, comes back through ex.
                                If DocumentForm.Save(Me, MainForm.StatusStrip, ex) Then Exit While
                                Select Case SaveErrorDialog.Show(Me, "An error occurred while trying to save the document." & vbLf &
                                vbLf &
                                "Document name: " & Me.Name & vbLf &
                                vbLf &
                                "What would you like to do?", "Error Saving File", MessageBoxIcon.Exclamation)
                                    ' After SaveAs the loop ends whatever SaveAs returns, so the
                                    ' form goes on closing.
                                    Case SaveErrorDialog.AnswerEnum.SaveAs
                                        MainForm.SaveAs(Me)
                                        Exit While
                                    Case SaveErrorDialog.AnswerEnum.NoSave
                                        Exit While
                                    ' Retry has no body, so control falls back to the top of the
                                    ' While loop and the save is tried again.
                                    Case SaveErrorDialog.AnswerEnum.Retry
                                    Case Else
                                        Exit While
                                End Select
                            End While
                        ' Choosing No discards the changes and the close goes ahead.
                        Case Windows.Forms.DialogResult.No
                        Case Windows.Forms.DialogResult.Cancel
                            GoTo Cancel
                    End Select
                Else
                    Select Case MessageBox.Show(Me, "This document has never been saved." & vbLf & vbLf &
                    "Document name: " & Me.Name & vbLf & vbLf &
                    "Do you want to save before closing?", "Save File",
                    style, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        Case Windows.Forms.DialogResult.Yes
                            MainForm.SaveAs(Me)
                        Case Windows.Forms.DialogResult.No
                        Case Windows.Forms.DialogResult.Cancel
                            GoTo Cancel
                    End Select
                End If
            End If
            ' Both prompt paths that allow the close end here; the Cancel label is reached only
            ' through GoTo.
            GoTo Exit_Function

Cancel:
            e.Cancel = True
            Exit Sub
Exit_Function:
            ' The icon is removed only when the close goes ahead; a cancelled close leaves the
            ' form unchanged.
            Me.Icon = Nothing
            Me.ShowIcon = False
            Exit Sub
        End Sub

        ''' <summary>
        ''' Mono's close validates every child, and each Validated handler marks the document
        ''' changed; as on Windows, only the active control is validated.
        ''' </summary>
        Public Overrides Function ValidateChildren() As Boolean
            Return Validate(True)
        End Function

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
        End Sub

        Protected Overridable Sub OnOpened(e As EventArgs)
            RaiseEvent Opened(Me, e)
        End Sub

        Protected Overridable Sub OnSaved(e As EventArgs)
            RaiseEvent Saved(Me, e)
        End Sub

        Protected Overridable Sub OnSaving(e As EventArgs)
            RaiseEvent Saving(Me, e)
        End Sub

        ''' <summary>
        ''' This works like the Name setter, but it returns False with a message instead of
        ''' throwing, and it raises NameValidated in both cases.
        ''' </summary>
        Public Function TryRename(name As String, Optional ByRef msg As String = "") As Boolean
            If name = "" Then
                msg = "Name cannot be blank."
                Return False
            End If

            ' OldValue keeps the current name so a cancelling handler can have it restored; SaveAs
            ' depends on this when it renames a document to its new path.
            Dim args As New ValidatingEventArgs(MyBase.Name, name)
            MyBase.Name = name

            RaiseEvent NameValidating(Me, args)

            If args.Cancel Then
                MyBase.Name = args.OldValue
                msg = args.Message
            End If

            ' NameValidated fires even after a cancel, so the DocumentForm_NameValidated handler
            ' resets the caption to the restored name.
            RaiseEvent NameValidated(Me, args)

            Return Not args.Cancel
        End Function

#End Region

#Region "Friend/Public"

        ''' <summary>
        ''' Clears the validation log and updates the status of the document.
        ''' </summary>
        Public Sub UpdateStatus() Implements IComponent.UpdateStatus

            ' The log is cleared before the hook runs, so UpdateStatusLocal overrides start from
            ' an empty log; the base hook does nothing, so Status is left as it was.
            lValidationLog = ""
            UpdateStatusLocal()
        End Sub

        ''' <summary>
        ''' Updates the status of a derived document.
        ''' </summary>
        Protected Overridable Sub UpdateStatusLocal()

        End Sub
#End Region

#Region "Event Handlers"

        ''' <summary>
        ''' The DragDrop event handler.
        ''' </summary>
        Protected Overrides Sub OnDragDrop(e As DragEventArgs)
            ' Only Explorer-style file lists are handled; files whose names do not end with
            ' MainForm.DocumentFileExtension are skipped, using a case-sensitive comparison.
            Dim formatList As String = "FileDrop"
            If e.Data.GetDataPresent(formatList) Then
                Dim filename As String
                For Each filename In e.Data.GetData(formatList)
                    ' Each matching file is opened in read-write mode through MainForm, so
                    ' dropping several documents opens each one.
                    If (filename.EndsWith(lMainForm.DocumentFileExtension)) Then
                        lMainForm.Open(filename, False)
                    End If
                Next
            End If
            MyBase.OnDragDrop(e)
        End Sub

        ''' <summary>
        ''' The DragEnter event handler.
        ''' </summary>
        Protected Overrides Sub OnDragEnter(e As DragEventArgs)
            ' The drop is accepted as soon as one file in the list has the document extension,
            ' which mirrors the filter in OnDragDrop.
            Dim passedTest As Boolean
            Dim formatList As String = "FileDrop"
            If e.Data.GetDataPresent(formatList) Then
                Dim filename As String
                For Each filename In e.Data.GetData(formatList)
                    If (filename.EndsWith(lMainForm.DocumentFileExtension)) Then
                        passedTest = True
                        Exit For
                    End If
                Next
            End If
            If passedTest Then
                e.Effect = DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link
            Else
                e.Effect = DragDropEffects.None
            End If
            MyBase.OnDragEnter(e)
        End Sub

#End Region

#Region "I/O"

        ''' <summary>
        ''' Nothing means only Description is written into the properties block; derived forms list
        ''' extra property names here, and Write saves them with Reflection.GetFormattedValue.
        ''' </summary>
        Public Overridable ReadOnly Property IOPropertyNames As String() Implements IComponent.IOPropertyNames
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' This count is passed to the splash screen as its step total when a file is opened. The
        ''' base Read uses two steps, which leaves the rest for ReadSpecialData overrides.
        ''' </summary>
        Public Overridable Function GetOpenFileIncrements() As Integer
            Return 4
        End Function

        ''' <summary>
        ''' Used to open a predefined file and read it into memory.
        ''' </summary>
        ''' <param name="path">A <c>String</c> path to the file that contains the 
        ''' <see cref="FileStream">stored document</see>.</param>
        ''' <param name="openReadOnly">A <c>Boolean</c> that specifies if the file should be in 
        ''' read only mode.</param>
        ''' <param name="newDocument">A <c>DocumentForm</c> that contains the 
        ''' <see cref="FileStream">document to be read</see>.</param>
        ''' <param name="message">A <see cref="String">String</see> containing any 
        ''' error messages.</param>
        ''' <returns>A <c>Boolean</c> that is true if the file was successfully read,
        ''' otherwise false.</returns>
        ''' <remarks>Some argument checking is performed prior to calling this
        ''' method</remarks>
        Public Shared Function Open(path As String, openReadOnly As Boolean,
            ByRef newDocument As DocumentForm, ByRef message As String) As Boolean

            ' A missing file is reported right here with its own message box, and the message
            ' argument is left unchanged.
            If Not File.Exists(path) Then
                MessageBox.Show("File '" & path &
                        "' cannot be found.", "File Not Found", MessageBoxButtons.OK,
                        Windows.Forms.MessageBoxIcon.Warning)
                Return False
            End If

            Dim access As FileAccess
            If openReadOnly Then
                access = FileAccess.Read
            Else
                ' Read-write access is used only when the file can be opened that way; otherwise
                ' the user chooses between opening it read-only and giving up.
                If IO1.FileInfo.CheckAcessibility(path, IO1.FileInfo.AccessibilityEnum.ReadWrite) Then
                    access = FileAccess.ReadWrite
                Else
                    If MessageBox.Show(newDocument, "File '" & path & "' is in use by some " &
                            "other process. Would you like to open it read-only?", "File Already in Use",
                            MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.No _
                     Then
                        Return False
                    Else
                        access = FileAccess.Read
                    End If
                End If
            End If

            ' The splash screen is created before the Try block, so both the success and catch
            ' paths can hide and dispose of it.
            newDocument.openFileSplashScreen = New SplashScreen

            Try
                newDocument.isReadingFromFile = True
                newDocument.openFileSplashScreen.BaseText = "Reading file: " & IO.Path.GetFileName(path) & vbLf
                newDocument.openFileSplashScreen.Show(newDocument.lMainForm, newDocument.GetOpenFileIncrements(),
                                                      newDocument.lMainForm.SplashScreenIcon, True)
                ' FileShare.ReadWrite lets other processes keep reading and writing, which matches
                ' the read-only fallback offered above.
                newDocument.lFileStream = New FileStream(path, FileMode.Open, access, FileShare.ReadWrite)
                Dim sr As IO1.Rdr = New IO1.Rdr(newDocument.lFileStream)
                ' IsFromFile is set before reading so that Save and OnFormClosed treat the held
                ' stream as the document's backing file.
                newDocument.lIsFromFile = True
                ' The full path becomes the Name, which is the setter that raises the rename
                ' events, and Reopen later uses that Name as the path.
                newDocument.Name = path
                newDocument.Read(sr)
                ' A cancel from the splash screen does not stop Read; it is checked only after the
                ' whole read has finished.
                Dim isCanceled As Boolean = newDocument.openFileSplashScreen.IsCanceled
                If Not isCanceled Then
                    newDocument.FileUpdated = True
                End If
                newDocument.isReadingFromFile = False

                newDocument.openFileSplashScreen.Hide()
                newDocument.openFileSplashScreen.Dispose()
                newDocument.openFileSplashScreen = Nothing

                ' A cancelled open closes the stream and marks the document clean. Close then
                ' returns False at once, because Read has already ended its edit.
                If isCanceled Then
                    newDocument.lFileStream.Close()
                    newDocument.FileUpdated = True
                    newDocument.Close()
                    message = "Opening file was canceled."
                    Return False
                Else
                    newDocument.OnOpened(New EventArgs)
                    Return True
                End If

            Catch ex1 As Exception
                ' The stream can still be Nothing if the FileStream constructor itself threw.
                If Not newDocument.lFileStream Is Nothing Then
                    newDocument.lFileStream.Close()
                End If
                ' The document is marked clean before it is closed, so OnFormClosing will not ask
                ' to save a half-read file.
                newDocument.FileUpdated = True
                newDocument.Close()
                ExceptionDialog.Show(newDocument.lMainForm, ex1,
                "Could not open file '" & path & "'", "Error Opening File")

                newDocument.isReadingFromFile = False

                newDocument.openFileSplashScreen.Hide()
                newDocument.openFileSplashScreen.Dispose()
                newDocument.openFileSplashScreen = Nothing

                Return False
            End Try

        End Function

        ''' <summary>
        ''' Open puts Read inside an edit, so the property sets made while loading raise no Changed
        ''' events; the closing Close raises one Changed event for the whole load.
        ''' </summary>
        Private Sub Read(sr As IO1.Rdr)
            Me.Open()

            Dim version As String = ""
            sr.ReadUntilWildCardTag("Version:*", version)
            Dim ss As SplashScreen = openFileSplashScreen
            ' The Version line is split at its first colon. For example, "Version: 1.2.3" gives "
            ' 1.2.3", which trims to "1.2.3"; a value that Version cannot parse throws, and the
            ' shared Open handles it.
            Me.lFileVersion = New Version(version.Split(":")(1).Trim)

            ' The hook runs once FileVersion is known but before any property line is read, so an
            ' override can check the file's version before the data is loaded.
            RequestFileUpdate(sr)

            ss.Increase("Reading document properties...", 1)
            sr.ReadUntilTag("<<Begin Document Properties")

            ' Each line up to the end marker is handed whole to Reflection.SetPropertyValue; the
            ' literal "vbLf" tokens that Write put in place of line feeds are turned back into
            ' line feeds.
            Dim line As String = sr.ReadLine
            Do Until line = ">>End Document Properties"
                Reflection.SetPropertyValue(Me, line.Replace("vbLf", vbLf))
                line = sr.ReadLine
            Loop

            ss.Increase("Reading document data...", 1)
            ' The special data is read through the overload that takes the splash screen; the
            ' overload that takes only a reader is not called from Read.
            ReadSpecialData(sr, ss)

            ' Closing the edit here raises the single Changed event for the load. The caller then
            ' sets FileUpdated back to True, because OnChanged has marked the document unsaved.
            Me.Close("")
        End Sub

        Protected Overridable Overloads Sub ReadSpecialData(sr As IO1.Rdr, ss As SplashScreen)

        End Sub

        Protected Overridable Overloads Sub ReadSpecialData(sr As IO1.Rdr) Implements IComponent.ReadSpecialData
        End Sub

        ''' <summary>
        ''' Only the held stream is replaced; the content is not read again. The file is found
        ''' through Name, which holds the full path once the document has been opened or saved.
        ''' </summary>
        Public Shared Function Reopen(doc As DocumentForm) As Boolean
            If Not doc.IsFromFile Then
                Return False
            End If

            Dim access As FileAccess
            Dim path As String = doc.Name

            If Not File.Exists(path) Then
                MessageBox.Show("File '" & path &
                        "' cannot be found.", "File Not Found", MessageBoxButtons.OK,
                        Windows.Forms.MessageBoxIcon.Warning)
                Return False
            End If

            Try

                ' The old stream is closed first, so the new read-write open does not compete with
                ' this process's own handle.
                If Not doc.lFileStream Is Nothing Then
                    doc.lFileStream.Close()
                End If

                ' Reopen only succeeds with read-write access; it never falls back to read-only
                ' the way Open does.
                If IO1.FileInfo.CheckAcessibility(path, IO1.FileInfo.AccessibilityEnum.ReadWrite) Then
                    access = FileAccess.ReadWrite
                Else
                    Return False
                End If
                doc.lFileStream = New FileStream(path, FileMode.Open, access, FileShare.ReadWrite)
                Dim sr As IO1.Rdr = New IO1.Rdr(doc.lFileStream)
                ' The document is marked clean because, once reopened, it is taken to match the
                ' file on disk.
                doc.FileUpdated = True

                Return True

            Catch ex1 As Exception
                If Not doc.lFileStream Is Nothing Then
                    doc.lFileStream.Close()
                End If
                Return False
            End Try

        End Function

        ''' <summary>
        ''' This is called from Read after the version line has been parsed. The base version
        ''' ignores the reader and returns False.
        ''' </summary>
        Protected Overridable Function RequestFileUpdate(ByRef sr As IO1.Rdr) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The writer is flushed but never closed, because closing a StreamWriter closes its stream
        ''' and the document keeps using lFileStream after the save.
        ''' </summary>
        Public Shared Function Save(doc As DocumentForm, sm As IStatusMonitor,
                                    ByRef ex1 As Exception) As Boolean
            ' A document that has never been saved has no stream to write to, so this throws
            ' instead of returning False.
            If doc.lIsFromFile Then
                If Not doc.lFileStream.CanWrite Then
                    ex1 = New Exception("Document is opened read-only.")
                    Return False
                End If

                Try
                    ' Write rewinds and empties the stream first, so the new content replaces the
                    ' file instead of being added after the data read when it was opened.
                    Dim sw As StreamWriter = New StreamWriter(doc.lFileStream)
                    doc.OnSaving(New EventArgs)

                    doc.Write(sw)
                    ' FileUpdated is reset only after Write succeeds; if Write throws, the " *"
                    ' marker stays and the exception is returned to the caller.
                    doc.FileUpdated = True

                    doc.OnSaved(New EventArgs)
                    Return True

                Catch ex As Exception
                    ex1 = ex
                    Return False
                End Try

            Else
                Throw New Exception("Project has never been saved before, use 'SaveAs' method.")
            End If
        End Function

        ''' <summary>
        ''' The file is opened before the rename, so an unreachable path fails before the document's
        ''' Name changes.
        ''' </summary>
        Public Shared Function SaveAs(mf As MainForm, doc As DocumentForm, path As String, ByRef ex1 As Exception) As _
            Boolean
            Dim oldName As String = doc.Name

            Dim fs As FileStream = Nothing

            Try
                ' OpenOrCreate can open an existing, longer file; Write truncates it to zero
                ' length, so no old bytes remain at the end.
                fs = New FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Catch ex As Exception
                ex1 = ex
                Return False
            End Try

            Try
                Dim message As String = ""
                ' The document is renamed to the new path before writing; a handler that cancels
                ' the rename stops the save and closes the new stream.
                If Not doc.TryRename(path, message) Then
                    ex1 = New Exception(message)
                    fs.Close()
                    Return False
                End If

                ' As in Save, the writer is not closed, because the stream becomes the document's
                ' lFileStream.
                Dim sw As StreamWriter = New StreamWriter(fs)
                doc.OnSaving(New EventArgs)

                doc.Write(sw)

                ' The old backing stream is closed only after the new file has been written, so a
                ' failed write leaves the document tied to its old file.
                If doc.IsFromFile Then doc.lFileStream.Close()
                doc.lFileStream = fs
                doc.lIsFromFile = True
                doc.FileUpdated = True

                doc.OnSaved(New EventArgs)

                Return True
            Catch ex As Exception
                ex1 = ex
                ' If the failure came after fs was handed to the document, fs is now the
                ' document's live stream and must stay open.
                If fs IsNot doc.lFileStream Then fs.Close()
                doc.Name = oldName
                Return False
            End Try
        End Function

        ''' <summary>
        ''' This writes a copy to dir without touching the document's stream, Name or FileUpdated
        ''' flag. OnSaving is raised, but OnSaved is not.
        ''' </summary>
        Public Shared Function SaveBeforeCrash(mf As MainForm, doc As DocumentForm, dir As String) As Boolean
            ' The name is built from the document's name without its folder or extension. For
            ' example, a Name of "C:\docs\plan.ext" with a dir of "D:\tmp" gives the base
            ' "D:\tmp\plan".
            Dim path As String = dir & "\" & IO.Path.GetFileNameWithoutExtension(doc.Name)

            ' When "D:\tmp\plan.ext" already exists, numbers are tried starting from 0, so
            ' "plan0.ext", then "plan1.ext", and so on; the first free name is used, and existing
            ' files are never overwritten.
            If File.Exists(path & mf.DocumentFileExtension) Then
                Dim i As Integer
                While File.Exists(path & i.ToString & mf.DocumentFileExtension)
                    i += 1
                End While
                path &= i.ToString & mf.DocumentFileExtension
            Else
                path &= mf.DocumentFileExtension
            End If

            Dim sw As StreamWriter
            Try
                ' If the file cannot be created, this returns False before OnSaving runs.
                sw = New StreamWriter(path)
            Catch ex As Exception
                Return False
            End Try

            Try
                ' The Finally block closes the writer and its file whether or not the write
                ' succeeds; Write errors become a False result.
                doc.OnSaving(New EventArgs)

                doc.Write(sw)
                Return True

            Catch ex As Exception
                Return False
            Finally
                sw.Close()
            End Try
        End Function

        Private Sub SetCustomTableProperty(propertyName As String, propertyValue As String) _
        Implements IComponent.SetCustomTableProperty
        End Sub

        ''' <summary>
        ''' Writes the <see cref="DocumentForm">DocumentForm</see> object to the
        ''' specified stream: a header, the <c>Description</c> property value and the
        ''' values of the properties named in <c>IOPropertyNames</c>, followed by the
        ''' special data of the document.
        ''' </summary>
        ''' <param name="sw">The <c>StreamWriter</c> used to write the data.</param>
        Protected Sub Write(sw As StreamWriter)
            ' This is the width, in characters, of the "=" rule lines that frame the header.
            Dim i As Integer = 250
            ' Resetting the position and length makes each save replace the whole file, including
            ' when Save reuses a stream that was left at its end after reading.
            sw.BaseStream.Position = 0
            sw.BaseStream.SetLength(0)
            sw.WriteLine("".PadLeft(i, "="))
            sw.WriteLine()
            sw.WriteLine(Application.ProductName)
            ' Read looks for this "Version:" line and parses the text after the colon into
            ' FileVersion, so the two formats must match.
            sw.WriteLine("Version: " & MainForm.ApplicationProductVersion)
            sw.WriteLine("Date Saved: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            sw.WriteLine()
            sw.WriteLine("".PadLeft(i, "="))
            sw.WriteLine()

            sw.WriteLine("<<Begin Document Definition")

            sw.WriteLine("<<Begin Document Properties")
            ' Line feeds in Description are written as the literal token "vbLf" so the value stays
            ' on one line; Read turns the token back into line feeds.
            sw.WriteLine("Description = " & Description.Replace(vbLf, "vbLf"))

            If IOPropertyNames IsNot Nothing Then
                Dim propertyName As String
                For Each propertyName In IOPropertyNames
                    ' Each value is formatted by Reflection.GetFormattedValue with "|" as the
                    ' separator; Read hands each "Name = value" line back to
                    ' Reflection.SetPropertyValue.
                    sw.WriteLine(propertyName & " = " & Reflection.GetFormattedValue(Me, propertyName, "", False, Nothing, True, "|"c))
                Next
            End If

            sw.WriteLine(">>End Document Properties")
            sw.WriteLine()

            ' The special data comes after the properties end marker and before the definition end
            ' marker, which is the order ReadSpecialData reads it in.
            WriteSpecialData(sw)

            sw.WriteLine(">>End Document Definition")
            sw.Flush()
        End Sub

        Protected Overridable Overloads Sub WriteSpecialData(sw As StreamWriter) _
            Implements IComponent.WriteSpecialData
        End Sub

#End Region

#Region "Printing/Reporting"

        ''' <summary>
        ''' The base version prints nothing; derived documents override it to draw their pages.
        ''' </summary>
        Protected Friend Overridable Sub Paginate(ByVal e As PrintPageEventArgs)

        End Sub

#End Region

#End Region

    End Class

End Namespace
