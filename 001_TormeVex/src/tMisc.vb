' Implements the interactive and one-shot commands that control the CAD panel's view and editing
' history: pan, paste from clipboard, redo, regen, save image, thin-line toggle, undo, view angle
' and zoom window. Each class is a transactor. Its BeginTransaction calls the base first and ends
' with EndTransaction, either at once or after mouse and console events have driven it. The
' interactive commands keep their drag or tracking state in private fields between events, and
' their EndTransaction overrides reset that state before calling the base. Most classes also
' expose command aliases, an enabled flag that raises EnabledChanged, an icon and a tip text.
Imports MainClassLibrary
Imports MainClassLibrary.IO1

''' <summary>
''' Drags the view with the left button and zooms with a right-button vertical drag. It does this by
''' intercepting the panel's Before* mouse events and cancelling the default handling.
''' </summary>
Public Class tPan
    Inherits tTransactorFree
    Implements ItCommand

    ''' <summary>
    ''' True only between a left press and its release (or the end of the transaction); gates the
    ''' pan branch in BeforeMouseMove.
    ''' </summary>
    Private isPanning As Boolean
    Private isZooming As Boolean
    ''' <summary>
    ''' Snapshot of the view limit when the current drag step began; the pan offset is added to its
    ''' location.
    ''' </summary>
    Private oldViewLimit As New BoxAligned
    Private panningBasePoint As PointF
    ''' <summary>
    ''' Screen point of the right press; every synthetic wheel event is centred here so zooming
    ''' stays anchored to where the drag started.
    ''' </summary>
    Private zoomBasePoint0 As PointF
    ''' <summary>
    ''' Screen point of the previous zoom move; only its Y is used, so each move zooms by the
    ''' vertical distance since the last move.
    ''' </summary>
    Private zoomBasePoint1 As PointF
    Private lCommands As String() = {"Pan", "p"}
    Private lEnabled As Boolean = True

    Protected Overrides Sub CadPanel_BeforeMouseDown(sender As Object, e1 As BeforeMouseEventArgs)

        With e1.MouseEventArgs
            If .Button = Windows.Forms.MouseButtons.Left Then
                isPanning = True
                ' Capturing the mouse keeps move and up events coming to the panel even when the
                ' cursor leaves it mid-drag.
                CadPanel.Capture = True
                panningBasePoint.X = .X
                panningBasePoint.Y = .Y
                oldViewLimit.SetValues(CadPanel.CurrentViewLimit)
                CadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.HandClosed)
                ' Cancel stops the panel's own mouse-down handling from also acting on this press.
                e1.Cancel = True
            ElseIf .Button = Windows.Forms.MouseButtons.Right Then
                isZooming = True
                zoomBasePoint0.X = .X
                zoomBasePoint0.Y = .Y
                ' Starts the delta reference at the press point, so the first move measures from
                ' there.
                zoomBasePoint1 = zoomBasePoint0
                CadPanel.Capture = True
                CadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.Zoom)
                e1.Cancel = True
            End If
        End With

    End Sub

    Protected Overrides Sub CadPanel_BeforeMouseMove(sender As Object, e1 As BeforeMouseEventArgs)

        If isPanning Then
            With e1.MouseEventArgs
                'pan
                Dim v1 As Vector2d = CadPanel.FromPCS(panningBasePoint.X, panningBasePoint.Y)
                ' v1 and v2 are the world points under the previous and current cursor positions.
                ' Adding v1 - v2 to the view location keeps the grabbed point under the cursor.
                ' Example: if the cursor moves from world x 10 to x 12, the view location shifts
                ' by -2.
                Dim v2 As Vector2d = CadPanel.FromPCS(.X, .Y)
                Dim v3 As Vector2d = v1 - v2
                Vector2d.Assign(oldViewLimit.Location + v3, CadPanel.CurrentViewLimit.Location)
                ' Rebasing both the screen point and the view snapshot makes every move an
                ' increment from the last one, not from the original press. This matters because
                ' FromPCS reads the view, and the view has just changed.
                panningBasePoint = .Location
                oldViewLimit.SetValues(CadPanel.CurrentViewLimit)
                CadPanel.Regen()
                'suppress default behaviour
                e1.Cancel = True
            End With
        ElseIf isZooming Then
            With e1.MouseEventArgs
                ' Each 100 pixels of vertical movement counts as one unit of scale. Example:
                ' moving 50 pixels gives 0.5, which becomes a wheel delta of 60, half of the
                ' standard 120-per-notch wheel step.
                Dim scale As Single = (.Y - zoomBasePoint1.Y) / 100
                Dim me1 As New MouseEventArgs(Windows.Forms.MouseButtons.Middle, 0,
                   zoomBasePoint0.X, zoomBasePoint0.Y, 120 * scale)
                ' Zooming is delegated to the panel's own wheel handling, so the zoom amount and
                ' direction follow whatever that method does with the delta.
                CadPanel.ProcessMouseWheel(me1)
                zoomBasePoint1.X = .X
                zoomBasePoint1.Y = .Y
                'suppress default behaviour
                e1.Cancel = True
            End With
        End If

    End Sub

    Protected Overrides Sub CadPanel_BeforeMouseUp(sender As Object, e1 As BeforeMouseEventArgs)

        With e1.MouseEventArgs
            If .Button = Windows.Forms.MouseButtons.Left Then
                ' The isPanning check ignores left releases from presses this tool did not start.
                If isPanning Then
                    isPanning = False
                    CadPanel.Capture = False
                    ' A final regen after the drag ends redraws the view at its resting position.
                    CadPanel.Regen()
                    CadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.HandOpen)
                    'suppress default behaviour
                    e1.Cancel = True
                End If
            ElseIf .Button = Windows.Forms.MouseButtons.Right Then
                ' As with panning, only a right release that follows this tool's own zoom press is
                ' consumed.
                If isZooming Then
                    isZooming = False
                    CadPanel.Capture = False
                    CadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.HandOpen)
                    'suppress default behaviour
                    e1.Cancel = True
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' Any console command ends the pan tool, treating the exit as successful.
    ''' </summary>
    Protected Overrides Sub CadPanelConsole_CommandIssued(sender As Object, e As ConsoleEventArgs)

        'end the transaction
        EndTransaction(TransactorResultEnum.Successful, "")

    End Sub

    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)

        ' Releases the mouse capture if the transaction ends mid-drag, so the panel is not left
        ' capturing after the tool is gone.
        If isPanning Then
            isPanning = False
            CadPanel.Capture = False
        ElseIf isZooming Then
            isZooming = False
            CadPanel.Capture = False
        End If

        MyBase.EndTransaction(result, returnMessage)

    End Sub

    Friend Sub New(cp As CadPanel)
        MyBase.New(cp, "Pan")
        ' Pan does not react to the selection set.
        lMonitorSelected = False
        lStatusMessage = "Pan: "
    End Sub

    Public Overrides ReadOnly Property SuppressGuidelines As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Pan only moves the view, so it asks for no undo mark.
    ''' </summary>
    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Friend Overrides Sub SetCursor()

        CadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.HandOpen)

    End Sub

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            ' EnabledChanged is raised on every assignment, even when the value does not change.
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon20_HandOpen
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Pan."
        End Get
    End Property

End Class

''' <summary>
''' Pastes clipboard entities as a floating preview that follows the tracking point until a point is
''' entered. Then it commits them to the current entity list.
''' </summary>
Public Class tPasteClip
    Inherits tTransactorConstrained
    Implements ItCommand

    ''' <summary>
    ''' The pasted entities, held outside the drawing until HandleEnteredData adds them; Nothing
    ''' when no paste is in progress.
    ''' </summary>
    Private ents As MainClassLibrary.List(Of eEntity)
    ''' <summary>
    ''' Running offset used by UpdateEntities to turn absolute cursor positions into incremental
    ''' translations; Shadows hides the base class member of the same name.
    ''' </summary>
    Private Shadows prevV As New Vector2d
    Private lCommands As String() = {"PasteClip", "Control+v"}
    Private lEnabled As Boolean = True

    Public Overrides Sub BeginTransaction(e As TransactionArgs)

        'set the tracking point to the cursor location
        TrackingPoint = CadPanel.CursorCP.LocationWCS

        'populate the entities from the clipboard
        Dim entText As String = ""
        ' ReadFromClipboard fills ents, BasePoint and entText. entText is only used as the failure
        ' message when nothing is read.
        If CadPanel.ReadFromClipboard(Me.CadPanel, ents, BasePoint, entText) Then
            'alter the console prompt since we will be tracking (prompt= "Pick Insertion Point")
            lConsolePrompt = "Pick insertion point: "
            'open all of the pasted entities
            For Each ent As eEntity In ents
                ent.Open()
            Next
            ' Moves the preview to the cursor at once, before any tracking event arrives.
            UpdateEntities()
            CadPanel.Refresh()
            ' Each time the tracking point validates, the preview is moved again.
            AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
            'must be called AFTER setting console prompt
            MyBase.BeginTransaction(e)
        Else
            'there are no entities in the clipboard
            MyBase.BeginTransaction(e)
            ' The base transaction is begun first so that EndTransaction has a started transaction
            ' to end.
            EndTransaction(TransactorResultEnum.Failed, entText)
        End If

    End Sub

    Protected Friend Overrides Sub DrawTemp(g As Graphics)
        MyBase.DrawTemp(g)
        ' Draws the preview only when entities exist and a base point is known, so nothing is
        ' drawn before or after a paste.
        If ents IsNot Nothing AndAlso HasBasePoint Then
            Dim args As New DrawArgs(CadPanel.CurrentEntityList, g, CadPanel, CadPanel, DrawContextEnum.Normal,
               CadPanel.DisplayAlternateColors, CadPanel.BackColor)
            args.ViewLimit = CadPanel.CurrentViewLimit
            eEntity.Draw(ents, args)
        End If

    End Sub

    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)

        'clear work variables
        VectorBase.Clear(prevV)
        ents = Nothing

        'remove the tracking point as a source of validating events
        If HasTrackingPoint Then RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        MyBase.EndTransaction(result, returnMessage)

    End Sub

    Protected Friend Overrides Sub HandleEnteredData()
        ' The handler is detached first so that clearing TrackingPoint cannot trigger another
        ' preview move.
        RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        TrackingPoint = Nothing
        ' Entities are closed before being added, and the list is opened and closed around
        ' AddRange, so the add happens as one bracketed change to the drawing.
        For Each ent As eEntity In ents
            ent.Close("")
        Next
        CadPanel.CurrentEntityList.Open()
        CadPanel.CurrentEntityList.AddRange(ents)
        ents.Clear()
        ents = Nothing
        CadPanel.CurrentEntityList.Close()
        ' ents is already Nothing here; EndTransaction clearing it again does no harm.
        EndTransaction(TransactorResultEnum.Successful, "successful.")

    End Sub

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "PasteClip")
        lStatusMessage = "Paste Entities from Clipboard: "
    End Sub

    Public Overrides ReadOnly Property AllowPreviousPoint As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Sub TrackingPoint_Validated(sender As Object, e As ValidatingEventArgs)

        UpdateEntities()

    End Sub

    Protected Sub UpdateEntities()

        ' The translation is the cursor's offset from the base point plus prevV. prevV holds the
        ' negative of the offset already applied, so the result is only the change since the last
        ' update. Example: base (0,0), first cursor (5,0) moves the entities by 5 and prevV
        ' becomes (-5,0). A next cursor of (7,0) then gives 7 - 0 - 5 = 2.
        Dim v1 As Vector2d = TrackingPoint - BasePoint + prevV
        For Each ent As eEntity In ents
            ent.EntityClass.Translate(ent, v1)
        Next
        ' Folds this step into prevV so the next call cancels the distance already moved.
        Vector2d.Subtract(v1, prevV)

    End Sub

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_PasteClip
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Paste entities from the clipboard."
        End Get
    End Property

End Class

Public Class tRedo
    Inherits tTransactor
    Implements ItCommand

    Private lCommands As String() = {"Redo", "Control+Y"}
    Private lEnabled As Boolean = True

    ''' <summary>
    ''' Reapplies the last undone action in a single call; the text handed to Redo becomes the
    ''' transaction's closing message.
    ''' </summary>
    Public Overrides Sub BeginTransaction(e As TransactionArgs)

        'begin and end the transaction immediately
        MyBase.BeginTransaction(e)
        Dim returnMessage As String = ""
        CadPanel.UndoStack.Redo(returnMessage)
        EndTransaction(TransactorResultEnum.Successful, returnMessage)

    End Sub

    ''' <summary>
    ''' Redo walks the undo stack itself, so it must not push a new undo mark.
    ''' </summary>
    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "Redo")

    End Sub

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Redo
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Redo last action that was undone"
        End Get
    End Property

End Class

Public Class tRegen
    Inherits tTransactor
    Implements ItCommand

    Private lCommands As String() = {"Regen", "Control+R", "re"}
    Private lEnabled As Boolean = True

    ''' <summary>
    ''' Rebuilds the panel display in one step; returnMessage stays empty, so the command reports no
    ''' text.
    ''' </summary>
    Public Overrides Sub BeginTransaction(e As TransactionArgs)

        'set the console response to blank
        'begin and end the transaction immediately
        Dim returnMessage As String = ""
        MyBase.BeginTransaction(e)
        CadPanel.Regen()
        EndTransaction(TransactorResultEnum.Successful, returnMessage)

    End Sub

    ''' <summary>
    ''' Regenerating changes no drawing data, so no undo mark is needed.
    ''' </summary>
    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "Regen")

    End Sub

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon16_Pencil
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Regenerate the drawing."
        End Get
    End Property

End Class

''' <summary>
''' Exports the selected entities to an image file whose format is chosen by the save dialog's
''' extension.
''' </summary>
Public Class tSaveImage
    Inherits tEditGeneric

    Private lCommands As String() = {"SaveImage"}
    Private lEnabled As Boolean = True

    Protected Overrides Sub OperateOnSelected()

        'get selected shapes
        Dim selectedCount As Integer = CadPanel.SelectedEntityCount

        'handle invalid selected counts
        If selectedCount = 0 Then
            ' An empty selection fails before the dialog is shown.
            EndTransaction(TransactorResultEnum.Failed, "nothing selected.")
            Exit Sub
        End If

        'export the current selection set to a new image file
        Using sfd As New SaveFileDialog
        sfd.Filter = "Bitmap files (*.bmp)|*.bmp|" &
           "GIF files (*.gif)|*.gif|" &
           "JPEG files (*.jpg)|*.jpg|" &
           "PNG files (*.png)|*.png|" &
           "TIFF files (*.tif)|*.tif|" &
           "Enhanced Metafile (*.emf)|*.emf"
        ' FilterIndex is 1-based, so 4 selects the PNG entry and makes it the default type.
        sfd.FilterIndex = 4 'png
        sfd.Title = "Save Image"
        Dim result As DialogResult = sfd.ShowDialog(CadPanel)
        If result = Windows.Forms.DialogResult.OK Then
            ' A metafile extension gets vector output; every other choice goes through the bitmap
            ' exporter.
            If ImageInfo.HasMetafileExtension(sfd.FileName) Then
                CadPanel.ExportSelectedAsMetafile(CadPanel, sfd.FileName)
            Else
                CadPanel.ExportSelectedAsBitmap(CadPanel, sfd.FileName)
            End If
            EndTransaction(TransactorResultEnum.Successful, "")
        Else
            ' Closing the dialog without OK counts as a cancel, not a failure.
            EndTransaction(TransactorResultEnum.Canceled, "")
        End If
        End Using

    End Sub

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "SaveImage", "Save image of selected entities: ")

    End Sub

    Public Overrides ReadOnly Property SelectionFilter As EntityFilter
        Get
            ' Only entities that pass the panel's unlocked filter can be part of the selection.
            Return AddressOf CadPanel.FilterEntityUnlocked
        End Get
    End Property

    Public Overrides ReadOnly Property Category As Integer
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property

    Public Overrides ReadOnly Property Commands As String()
        Get
            Return lCommands
        End Get
    End Property

    Public Overrides ReadOnly Property Icon As Bitmap
        Get
            Return My.Resources.Icon_Image
        End Get
    End Property

    Public Overrides ReadOnly Property TipText As String
        Get
            Return "Save image of selected entities."
        End Get
    End Property
End Class

Public Class tThinLines
    Inherits tTransactor
    Implements ItCommand

    Private lCommands As String() = {"ThinLines", "thl"}
    Private lEnabled As Boolean = True

    Public Overrides Sub BeginTransaction(e As TransactionArgs)

        'toggle the ThinLine property
        'begin and end the transaction immediately
        Dim returnMessage As String = ""
        MyBase.BeginTransaction(e)
        ' Flips the panel's thin-line display flag; running the command twice restores the
        ' original setting.
        CadPanel.ThinLines = Not CadPanel.ThinLines
        EndTransaction(TransactorResultEnum.Successful, returnMessage)

    End Sub

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "ThinLines")

    End Sub

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_ThinLine
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "ThinLines last action."
        End Get
    End Property

End Class

''' <summary>
''' Reverses the last recorded action in a single call; the text handed to Undo becomes the
''' transaction's closing message.
''' </summary>
Public Class tUndo
    Inherits tTransactor
    Implements ItCommand

    Private lCommands As String() = {"Undo", "Control+Z", "u"}
    Private lEnabled As Boolean = True

    Public Overrides Sub BeginTransaction(e As TransactionArgs)

        'begin and end the transaction immediately
        Dim returnMessage As String = ""
        MyBase.BeginTransaction(e)
        CadPanel.UndoStack.Undo(returnMessage)
        EndTransaction(TransactorResultEnum.Successful, returnMessage)

    End Sub

    ''' <summary>
    ''' Undo walks the undo stack itself, so it must not push a new undo mark.
    ''' </summary>
    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "Undo")

    End Sub

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Undo
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Undo last action."
        End Get
    End Property

End Class

''' <summary>
''' Sets the view angle by running a child angle-input transaction and applying its result when that
''' transaction ends.
''' </summary>
Public Class tViewAngle
    Inherits tTransactorFree
    Implements ItCommand

    Private lCommands As String() = {"ViewAngle", "va"}
    Private lEnabled As Boolean = True

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property

    ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_ViewAngle
        End Get
    End Property

    ReadOnly Property SelectionFilter As EntityFilter
        Get
            Return AddressOf CadPanel.FilterEntityUnlocked
        End Get
    End Property

    ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Set view angle."
        End Get
    End Property

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)

        'suspend the transaction while getting the new value
        Suspend()

        'invoke tGetAngle
        Dim t As New tGetAngle(CadPanel)
        ' The current view angle is offered as the default, so accepting it leaves the view as it
        ' is.
        t.DefaultValue = CadPanel.ViewAngle
        ' The callback is passed in the TransactionArgs, so the child reports back to
        ' GetAngle_TransactionEnded when it ends.
        t.BeginTransaction(New TransactionArgs(Me, AddressOf GetAngle_TransactionEnded, Nothing, False, False))

    End Sub

    Protected Overridable Sub GetAngle_TransactionEnded(e As TransactionArgs)

        'set the angle
        'get the desired angle
        [Resume](False, False)
        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Canceled, "failed: " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                Dim t As tGetAngle = e.Transactor
                ' A picked point turns the input into a rotation about that point by the
                ' difference from the current angle. Example: current 30 degrees, entered 90
                ' degrees rotates by 60 degrees.
                If t.HasBasePoint Then
                    'rotate the view about the picked (WCS) base point
                    CadPanel.RotateView(t.BasePoint, t.ReturnValue - CadPanel.ViewAngle)
                Else
                    'set the viewing angle and zoom to the extents
                    CadPanel.ViewAngle = t.ReturnValue
                    ' Without a point the angle is set directly, and the view is then zoomed to
                    ' the extents.
                    CadPanel.ZoomExtents(False)
                End If
                ' The message formats the angle the panel now holds, which is given to the
                ' formatter in radian units.
                EndTransaction(TransactorResultEnum.Successful,
                   "view angle set to " & CadPanel.AngleFormatTracking.
                   GetFormattedString(CadPanel.ViewAngle, Units.RadianUnits))
        End Select

    End Sub

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "ViewAngle")
        lStatusMessage = "Set view angle: "
    End Sub

End Class

''' <summary>
''' Zooms to a rectangle picked with two left clicks, or to the extents when E is entered. A
''' rubber-band box is drawn between the first corner and the cursor.
''' </summary>
Public Class tZoom
    Inherits tTransactorFree
    Implements ItCommand

    ''' <summary>
    ''' First corner in world coordinates, set by the first left click.
    ''' </summary>
    Private basePoint As Vector2d
    ''' <summary>
    ''' Reused box that DrawTemp refreshes from the two corners; the second click zooms to whatever
    ''' it last held.
    ''' </summary>
    Private box As New BoxAligned
    Private firstPrompt As String = "Pick first corner of zoom window or enter E for extents: "
    ''' <summary>
    ''' False while waiting for the first corner and true while waiting for the second; this drives
    ''' the click, Escape and drawing branches.
    ''' </summary>
    Private isTracking As Boolean
    Private nextPrompt As String = "Pick second corner of zoom window or enter E for extents: "
    Private trackingPoint As Vector2d
    Private lCommands As String() = {"Zoom", "z"}
    Private lEnabled As Boolean = True

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        SetConsolePrompt(firstPrompt)

    End Sub

    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        ' Clearing the corners and the tracking flag makes a later zoom on this instance start at
        ' the first-corner step.
        trackingPoint = Nothing
        basePoint = Nothing
        isTracking = False
        MyBase.EndTransaction(result, returnMessage)

    End Sub

    Protected Overrides Sub CadPanelConsole_CommandIssued(sender As Object, e As ConsoleEventArgs)

        Select Case e.Control
            Case ConsoleControlEnum.Enter
                ' The comparison ignores case, so "e" and "E" both zoom to the extents.
                Select Case e.Response.ToUpper
                    Case ""
                        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                        e.Handled = True
                    Case "E"
                        CadPanel.ZoomExtents(False)
                        EndTransaction(TransactorResultEnum.Successful, "zoomed to extents.")
                        e.Handled = True
                    ' Other responses are left unhandled for the base transactor to deal with.
                    Case Else
                End Select
            Case ConsoleControlEnum.Escape
                If isTracking Then
                    'revert to pre-base-point state
                    isTracking = False
                    ' Escape after the first corner only steps back to the first prompt; a second
                    ' Escape cancels the command.
                    SetConsolePrompt(firstPrompt)
                Else
                    EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                End If
                e.Handled = True
        End Select

    End Sub

    Protected Overrides Sub CadPanel_MouseDown(sender As Object,
                                               e As MouseEventArgs)

        If e.Button = Windows.Forms.MouseButtons.Left Then
            If isTracking Then
                'second click: Set viewlimit to user-picked window
                isTracking = False
                'suppresses guidline and temp display
                CadPanel.SetViewLimit(box, False)
                ' The box was last set by DrawTemp from the latest refresh, which follows each
                ' mouse move, so it matches the rectangle on screen.
                EndTransaction(TransactorResultEnum.Successful, "")
            Else
                'first click: record base point
                basePoint = CadPanel.FromPCS(e.X, e.Y)
                ' Cloning gives the moving corner its own vector, so the Assign in
                ' CadPanel_MouseMove cannot change basePoint.
                trackingPoint = basePoint.Clone
                isTracking = True
                SetConsolePrompt(nextPrompt)
                CadPanel.Refresh()
                ResetStatus()
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            ' A right click cancels the zoom at either step.
            EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End If

    End Sub

    Protected Overrides Sub CadPanel_MouseMove(sender As Object, e As MouseEventArgs)

        If isTracking Then
            Vector2d.Assign(CadPanel.FromPCS(e.X, e.Y), trackingPoint)
        End If
        ' Refreshes on every move, even before tracking, so DrawTemp can update the box and the
        ' panel's temporary graphics.
        CadPanel.Refresh()

    End Sub

    Protected Friend Overrides Sub DrawTemp(g As Graphics)
        MyBase.DrawTemp(g)
        If isTracking Then
            box.SetValues(basePoint, trackingPoint)
            ' The world box is converted to panel pixels before drawing; the tracking pen comes
            ' from the panel cursor, so it matches the other tracking graphics.
            Dim r As RectangleF = CadPanel.ToPCS(box)
            g.DrawRectangle(CadPanel.CursorCP.TrackingPen, r.X, r.Y, r.Width, r.Height)
        End If

    End Sub

    Protected Friend Overrides Sub SetCursor()
        CadPanel.CursorCP.SetMode(CadPanelCursor.CursorModeEnum.Zoom)

    End Sub

    Friend Sub New(cp As CadPanel)
        MyBase.New(cp, "Zoom")
        ' Zoom does not react to the selection set.
        lMonitorSelected = False
        lStatusMessage = "Zoom window: "
    End Sub

    ''' <summary>
    ''' Zooming only changes the view, so no undo mark is pushed.
    ''' </summary>
    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            Return True
        End Get
    End Property

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Control
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_ZoomAll
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Zoom."
        End Get
    End Property
End Class
