' Acts as the CAD panel's idle editor: while no other command runs, it turns console input, mouse
' clicks and arrow keys into selection changes, grip edits and command starts on the panel.
' Console text goes to the nested GetCommandControl, which fills a CommandListBox popup with
' matching commands; Enter then starts the selected or default match through ProcessEditorCommand,
' which also records it as the last command. A left click either starts or finishes a window-box
' drag (held in lIsTracking and windowBoxSelector), picks at the cursor, or hands a highlighted
' grip to gripEditor after suspending this editor, and GripEditor_TransactionEnded resumes it.
' DrawTemp paints the box and the hot grip that the mouse handlers keep current.
Imports MainClassLibrary
Imports MainClassLibrary.IO1

Friend Class tMain
    Inherits tTransactorFree
    Implements ItEditor

#Region "Fields"
    Private bExportImage As ToolStripMenuItem
    Private bLastCommand As ToolStripMenuItem
    ''' <summary>
    ''' Built during field initialization, which in VB runs after MyBase.New, so the popup's
    ''' constructor sees whatever the base constructor stored in CadPanel.
    ''' </summary>
    Protected commandControl As New GetCommandControl(Me)
    Private gripEditor As tGripEditor
    ''' <summary>
    ''' True from the moment a grip is handed to gripEditor until GripEditor_TransactionEnded runs.
    ''' </summary>
    Private lGripEditorActive As Boolean
    ''' <summary>
    ''' Grip under the cursor on a selected entity, found by CadPanel_MouseMove; when it is not
    ''' Nothing, a left click edits grips instead of selecting entities, and it is cleared whenever
    ''' a command starts.
    ''' </summary>
    Protected highlightedGrip As Grip
    ''' <summary>
    ''' True while a window box is being dragged: set by a left click on empty space, cleared by a
    ''' second click, by mouse-up in drag mode, by Enter or by Escape.
    ''' </summary>
    Protected lIsTracking As Boolean
    ''' <summary>
    ''' Name repeated by an empty Enter and by the right-click menu; typed input stores it
    ''' upper-cased, while ProcessEditorCommand stores the command's first alias.
    ''' </summary>
    Private lLastCommand As String
    ''' <summary>
    ''' Re-synchronized with the cursor before every pick preview, so its position is only current
    ''' inside the handler that syncs it.
    ''' </summary>
    Protected pickPointSelector As sPickPoint
    Private rightClickMenu As New ContextMenuStrip
    Private tbAnnoScale As NumericValidationToolStripTextBox
    ''' <summary>
    ''' Corners are in model coordinates from FromPCS; Angle is non-zero only during a Ctrl drag or
    ''' when it copies the view angle, and is reset to 0 when tracking ends.
    ''' </summary>
    Private windowBoxSelector As sWindowBoxUI
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Both constructors run Init after the base constructor, so the selectors, grip editor and
    ''' menu exist before any handler can fire.
    ''' </summary>
    Friend Sub New(ByVal cp As CadPanel, ByVal name As String)
        MyBase.New(cp, name)
        Init()
    End Sub
    Friend Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Main")
        Init()
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property GripEditorActive() As Boolean
        Get
            Return Me.lGripEditorActive
        End Get
    End Property
    Public ReadOnly Property IsTracking() As Boolean
        Get
            Return Me.lIsTracking
        End Get
    End Property
    Public Property LastCommand() As String
        Get
            Return Me.lLastCommand
        End Get
        Friend Set(ByVal value As String)
            Me.lLastCommand = value
        End Set
    End Property
    ''' <summary>
    ''' Always True; this editor places its own undo marks for arrow moves, grip edits and
    ''' annotation scale changes.
    ''' </summary>
    Public Overrides ReadOnly Property SuppressUndoMark() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Methods"
#Region "Private"

    ''' <summary>
    ''' Starts the panel's "CopyClip" command from the context menu.
    ''' </summary>
    Private Sub bClipboardCopy_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim copy1 As tTransactor = Me.CadPanel.GetCommandTransactor("CopyClip")
        Me.CadPanel.BeginTransaction(copy1)
        Me.lLastCommand = Me.lLastCommand
    End Sub
    ''' <summary>
    ''' Exports only the selected entities; the menu item is enabled only when something is
    ''' selected. FilterIndex is 1-based, so 3 preselects JPEG. A metafile extension routes to
    ''' vector export, and every other extension goes to bitmap export.
    ''' </summary>
    Private Sub bExportImage_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim dlg As New SaveFileDialog
        dlg.Filter = "Bitmap files (*.bmp)|*.bmp|GIF files (*.gif)|*.gif|JPEG files (*.jpg)|*.jpg|PNG files (*.png)|*.png|TIFF files (*.tif)|*.tif|Enhanced Metafile (*.emf)|*.emf"
        dlg.FilterIndex = 3
        dlg.Title = "Export Image"
        Dim result As DialogResult = dlg.ShowDialog(Me.cadPanel)
        If (result = System.Windows.Forms.DialogResult.OK) Then
            If (ImageInfo.HasMetafileExtension(dlg.FileName)) Then
                CadPanel.ExportSelectedAsMetafile(Me.cadPanel, dlg.FileName)
            Else
                CadPanel.ExportSelectedAsBitmap(Me.cadPanel, dlg.FileName)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The menu item is disabled when the last command is unknown or disabled, so this runs only
    ''' for a command that was enabled when the menu opened.
    ''' </summary>
    Private Sub bLastCommand_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        Dim xAction As tTransactor = Me.CadPanel.GetCommandTransactor(Me.lLastCommand)
        Me.CadPanel.BeginTransaction(xAction)
        Me.lLastCommand = Me.lLastCommand
    End Sub
    ''' <summary>
    ''' Opens the "ModifyProperties" command for the current selection.
    ''' </summary>
    Private Sub bProperties_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim copy1 As tTransactor = Me.CadPanel.GetCommandTransactor("ModifyProperties")
        Me.CadPanel.BeginTransaction(copy1)
        Me.lLastCommand = Me.lLastCommand
    End Sub
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
    End Sub
    ''' <summary>
    ''' Runs on every console keystroke, so the popup appears, refreshes or hides as the typed text
    ''' changes.
    ''' </summary>
    Private Sub CadPanel_ConsoleTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.commandControl.FindCommands(Me.CadPanel.Console.Text)
    End Sub
    ''' <summary>
    ''' Moves selected entities with the arrow keys; every other message passes through to the base
    ''' handler unchanged.
    ''' </summary>
    Protected Overrides Sub CadPanelConsole_ProcessingMessage(ByVal sender As Object, ByVal e As ConsoleMessageEventArgs)
        Dim wm As WM_MessageEnum = CType(e.Message.Msg, WM_MessageEnum)
        Select Case wm
            'On key down, intercept arrow key commands and translate entities accordingly
            Case WM_MessageEnum.KeyDown
                Dim key As Keys = CType(CType(e.Message.WParam, Integer), Keys)
                ' Skipped while the popup is showing, because Up and Down then move through the
                ' command list instead of the entities.
                If Not Me.commandControl.IsShowing Then
                    If Me.CadPanel.SelectedEntityCount > 0 Then
                        Dim el As EntityList
                        Dim increment As Double
                        Dim vector As Vector2d = Nothing
                        el = Me.CadPanel.CurrentEntityList
                        ' Example: AnnotationScale 2 and ArrowMoveFactor 5 give a step of 10 when
                        ' only Ctrl is held, and 1 otherwise; Ctrl+Shift counts as not Ctrl and
                        ' takes the small step.
                        increment = el.AnnotationScale * Me.CadPanel.ArrowMoveFactor
                        If Control.ModifierKeys <> Keys.Control Then increment *= 0.1
                        Select Case key
                            Case Keys.Left
                                vector = New Vector2d(-increment, 0.0)
                            Case Keys.Right
                                vector = New Vector2d(increment, 0.0)
                            Case Keys.Up
                                vector = New Vector2d(0.0, increment)
                            Case Keys.Down
                                vector = New Vector2d(0.0, -increment)
                        End Select
                        ' Keys other than the four arrows leave vector as Nothing, so nothing
                        ' moves and the message is not marked handled.
                        If vector IsNot Nothing Then
                            ' The entity list and each entity are opened around the edits, and one
                            ' undo mark covers the whole nudge, so a single undo reverts every
                            ' entity moved.
                            el.Open()
                            For Each e2 As eEntity In Me.CadPanel.SelectedEntities
                                e2.Open()
                                e2.EntityClass.Translate(e2, vector)
                                e2.Close()
                            Next
                            el.Close()
                            Me.CadPanel.UndoStack.PlaceUndoMark("Arrow move")
                            e.Handled = True
                        End If
                    End If
                End If
        End Select
        ' The base handler still runs after a move, receiving the message with Handled already
        ' True.
        MyBase.CadPanelConsole_ProcessingMessage(sender, e)
    End Sub
    ''' <summary>
    ''' Maps console Enter, Escape, Delete and function keys to commands, selection changes and
    ''' display toggles.
    ''' </summary>
    Protected Overrides Sub CadPanelConsole_CommandIssued(ByVal sender As Object, ByVal e As ConsoleEventArgs)
        ' Delete is rewritten as Enter with a typed response, so it follows the same path as a
        ' typed "removepoints" (Ctrl held) or "erase".
        If e.Control = ConsoleControlEnum.Delete Then
            If Control.ModifierKeys = Keys.Control Then
                e.Response = "removepoints"
            Else
                e.Response = "erase"
            End If
            e.Control = ConsoleControlEnum.Enter
        End If
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                If Me.lIsTracking Then Me.lIsTracking = False
                Dim s As String = e.Response.ToUpper
                ' An empty Enter repeats lLastCommand; with no last command, nothing happens.
                If s = "" Then
                    If Me.lLastCommand = "" Then Exit Sub Else s = Me.lLastCommand
                End If
                ' Order of precedence: the highlighted list entry, then the popup's default (its
                ' first match), then select-all, then an exact registered name. The default is
                ' cleared by the popup's Hide, so a name reaches the registry check only when no
                ' matches are showing.
                If Me.commandControl.commandListBox.SelectedItem IsNot Nothing Then
                    Me.ProcessEditorCommand(DirectCast(commandControl.commandListBox.SelectedItem, ItCommand))
                    e.Handled = True
                ElseIf commandControl.DefaultCommand IsNot Nothing Then
                    Me.ProcessEditorCommand(commandControl.DefaultCommand)
                    e.Handled = True
                ElseIf s = "CONTROL+A" Then
                    If Control.ModifierKeys = Keys.Shift Then
                        Me.cadPanel.DeselectEntities(False)
                    Else
                        Me.cadPanel.SelectEntities(True, SelectionContext.NullSelectionContext)
                    End If
                    e.Handled = True
                ElseIf Me.cadPanel.CommandIsRegistered(s) Then
                    Dim cmd As ItCommand = Me.cadPanel.GetCommandTransactor(s)
                    If cmd.Enabled Then
                        Me.highlightedGrip = Nothing
                        Me.cadPanel.BeginTransaction(cmd)
                        Me.lLastCommand = s
                        e.Handled = True
                    Else
                        ' A disabled command only shows a status message; the event stays
                        ' unhandled.
                        Me.cadPanel.StatusMessage = "Command is disabled: " & s
                    End If
                Else
                    Me.cadPanel.StatusMessage = "Command not recognized: " & s
                End If
            ' During a drag, Escape cancels the box only; otherwise it clears grips, highlight and
            ' selection and redraws.
            Case ConsoleControlEnum.Escape
                If Me.lIsTracking Then
                    If Me.windowBoxSelector.Angle <> 0 Then Me.windowBoxSelector.Angle = 0
                    Me.lIsTracking = False
                Else
                    Me.highlightedGrip = Nothing
                    If Me.cadPanel.SelectedGrips.Count > 0 Then Me.cadPanel.SelectedGrips.Clear()
                    If Me.cadPanel.SelectedEntityCount > 0 Then Me.cadPanel.DeselectEntities(True)
                    Me.cadPanel.Regen()
                    Me.ResetStatus()
                End If
                e.Handled = True
            Case ConsoleControlEnum.Function
                ' F2 goes through ProcessEditorCommand, so it also becomes the last command; F4
                ' only flips the colour scheme. Neither marks the event handled.
                If e.KeyData = Keys.F2 Then
                    Me.ProcessEditorCommand(Me.cadPanel.GetCommandTransactor("EditAnnotation"))
                End If
                If e.KeyData = Keys.F4 Then
                    Me.cadPanel.DisplayAlternateColors = Not Me.cadPanel.DisplayAlternateColors
                End If
        End Select
    End Sub
    Protected Overrides Sub CadPanel_FlushAllTransactors(ByVal sender As Object, ByVal e As EventArgs)
    End Sub
    ''' <summary>
    ''' Left click drives selection and grip editing; right click refreshes and opens the context
    ''' menu.
    ''' </summary>
    Protected Overrides Sub CadPanel_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            ' A second left click while dragging ends the window box.
            If Me.lIsTracking Then
                Me.FinishTracking()
            ElseIf Me.highlightedGrip Is Nothing Then
                'No grip is highlighted, so start window box selection
                Me.pickPointSelector.SyncronizeWithCursor()
                Dim ent As New List(Of eEntity)
                Dim entFilter As New EntityFilter(AddressOf CadPanel.FilterEntitySelectable)
                ' Picks at the cursor with the selectable-entity filter; ent receives the hits,
                ' and its first item is used below.
                If Me.cadPanel.GetSelectionPreview(Me.pickPointSelector, True, entFilter, ent) Then
                    ' Shift removes the picked entities from the selection rather than adding
                    ' them.
                    If (Control.ModifierKeys = Keys.Shift) Then
                        Me.cadPanel.DeselectEntities(ent, False)
                    ElseIf Control.ModifierKeys = Keys.Control AndAlso GetType(IePointList).IsAssignableFrom(ent(0).GetType) Then
                        'Use the Add Point command if applicable
                        Dim cmd As tAddPoint = DirectCast(Me.CadPanel.GetCommandTransactor("addpoint"), tAddPoint)
                        cmd.preSelEnt = DirectCast(ent.Item(0), IePointList)
                        Me.CadPanel.BeginTransaction(cmd)
                        Exit Sub
                    Else
                        Me.cadPanel.SelectEntities(ent, True, SelectionContext.GetNewSelectionContext(Me.pickPointSelector))
                    End If
                    Me.ResetStatus()
                Else
                    ' A click on empty space starts a zero-size box at the click point, aligned
                    ' with the current view angle; MouseMove then stretches CornerPoint1.
                    Dim p1 As Vector2d = Me.cadPanel.FromPCS(e.X, e.Y)
                    Vector2d.Assign(p1, Me.windowBoxSelector.CornerPoint0)
                    Vector2d.Assign(p1, Me.windowBoxSelector.CornerPoint1)
                    Me.windowBoxSelector.Angle = Me.cadPanel.ViewAngle
                    Me.lIsTracking = True
                    Me.ResetStatus()
                End If
            Else
                'Grip selection
                Me.pickPointSelector.SyncronizeWithCursor()
                ' Bitwise tests, so extra modifiers may be held, unlike the exact equality tests
                ' used elsewhere in this editor.
                Dim gripShft As Boolean = (CInt(System.Windows.Forms.Control.ModifierKeys) And CInt(Keys.Shift)) > 0
                Dim gripCntr As Boolean = (CInt(System.Windows.Forms.Control.ModifierKeys) And CInt(Keys.Control)) > 0
                ' Passes (Shift without Ctrl) and (Shift with Ctrl) as the two flags, so each
                ' modifier combination asks SelectGrips for a different kind of grip selection.
                Me.cadPanel.SelectGrips(Me.cadPanel.SelectedEntities, Me.pickPointSelector, Nothing, gripShft AndAlso Not gripCntr,
                                                 gripShft AndAlso gripCntr, True)
                ' With any modifier only the grip selection changes, followed by a redraw; a plain
                ' click starts dragging the highlighted grip.
                If (gripShft AndAlso gripCntr) Then
                ElseIf (gripShft OrElse gripCntr) Then
                Else
                    ' Suspend also hides the command popup; this editor stays suspended until
                    ' GripEditor_TransactionEnded resumes it, and the early exit skips the redraw.
                    Me.Suspend()
                    Me.gripEditor.TrackingGrip = Me.highlightedGrip
                    Me.highlightedGrip = Nothing
                    Me.lGripEditorActive = True
                    Me.gripEditor.BeginTransaction(New TransactionArgs(Nothing, AddressOf Me.GripEditor_TransactionEnded, Nothing))
                    Exit Sub
                End If
                Me.cadPanel.Regen()
            End If
        ElseIf e.Button = MouseButtons.Right Then
            'Setup the right-click menu
            Dim lastCmd As ItCommand = Me.CadPanel.GetCommandTransactor(Me.lLastCommand)
            Me.bExportImage.Enabled = Me.CadPanel.SelectedEntityCount > 0
            If lastCmd Is Nothing OrElse Not lastCmd.Enabled Then
                Me.bLastCommand.Enabled = False
                Me.bLastCommand.Image = Nothing
                Me.bLastCommand.Text = "Repeat Last Command"
            Else
                Me.bLastCommand.Enabled = True
                Me.bLastCommand.Image = lastCmd.Icon
                Me.bLastCommand.Text = "Repeat " & lastCmd.Name
            End If
            Me.rightClickMenu.Show(Me.CadPanel, e.Location)
        End If
    End Sub
    ''' <summary>
    ''' Double-clicking an entity starts its class's double-click editor with the mouse event
    ''' attached.
    ''' </summary>
    Protected Overrides Sub CadPanel_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        If Not Me.IsActive Then Exit Sub
        Me.lIsTracking = False
        pickPointSelector.SyncronizeWithCursor()
        Dim ent As List(Of eEntity) = Nothing
        ' No filter here, unlike the single-click pick, so any entity under the cursor qualifies.
        If Me.cadPanel.GetSelectionPreview(Me.pickPointSelector, True, Nothing, ent) Then
            Dim e1 As eEntity = ent.Item(0)
            ' The entity is deselected before its editor starts.
            Me.cadPanel.DeselectEntities(e1, True)
            Dim dte As ItEditorByDoubleClick = e1.EntityClass.DoubleClickTransactor
            If dte.Enabled Then
                Me.highlightedGrip = Nothing
                dte.MouseDoubleClickArgs = e
                Me.cadPanel.BeginTransaction(dte)
            Else
                ' An unavailable editor only adds a status message.
                Me.AppendStatusMessage("Command '" & dte.Name & "' is not available right now.")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stretches the window box during a drag; otherwise it finds the hot grip on selected
    ''' entities.
    ''' </summary>
    Protected Overrides Sub CadPanel_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If Me.lIsTracking Then
            Vector2d.Assign(Me.cadPanel.FromPCS(e.X, e.Y), Me.windowBoxSelector.CornerPoint1)
            ' Holding Ctrl rotates the box to follow the drag direction, offset by the view angle.
            If Control.ModifierKeys = Keys.Control Then Me.windowBoxSelector.Angle = Vector2d.Angle(Me.windowBoxSelector.CornerPoint1 - Me.windowBoxSelector.CornerPoint0) + Me.cadPanel.ViewAngle
            Me.cadPanel.Refresh()
        ElseIf Me.cadPanel.SelectedEntityCount > 0 Then
            'Find hot grips if not editing a grip
            Dim oldGrip As Grip = Me.highlightedGrip
            ' Clearing first is required for the loop to search at all; the old grip is kept only
            ' for the change test.
            If Me.highlightedGrip IsNot Nothing Then Me.highlightedGrip = Nothing
            Me.pickPointSelector.SyncronizeWithCursor()
            Dim i As Integer
            ' Scans selected entities in order and stops at the first grip under the cursor, so
            ' overlapping grips resolve to the earliest entity.
            Do While Me.highlightedGrip Is Nothing AndAlso i < Me.cadPanel.SelectedEntityCount
                Me.highlightedGrip = Me.cadPanel.GetSelectedGripPreview(Me.cadPanel.SelectedEntities(i), Me.pickPointSelector)
                i += 1
            Loop
            ' Compares by reference and refreshes only when the hot grip changed, avoiding a
            ' repaint on every mouse move.
            If Not oldGrip Is Me.highlightedGrip Then
                Me.cadPanel.Refresh()
            End If
        End If
    End Sub
    Protected Overrides Sub CadPanel_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' In drag mode, releasing the button ends the box, so press-drag-release works as well as
        ' click-move-click.
        If Me.cadPanel.DownAndDragMode Then If Me.lIsTracking Then Me.FinishTracking()
    End Sub
    Protected Overridable Sub CadPanel_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.ResetStatus()
    End Sub
    ''' <summary>
    ''' Draws on top of the base overlay: the box while dragging, then the hot grip.
    ''' </summary>
    Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics)
        MyBase.DrawTemp(g)
        If Me.lIsTracking Then
            Me.windowBoxSelector.Draw(g)
        End If
        If Me.highlightedGrip IsNot Nothing Then
            Grip.DrawHighlighted(Me.highlightedGrip, g, Me.cadPanel)
        End If
    End Sub
    ''' <summary>
    ''' Always False, so this editor never consumes keys through this interface.
    ''' </summary>
    Public Function EditorProcessKeyDown(ByVal m As Message) As Boolean Implements ItEditor.EditorProcessKeyDown
        Return False
    End Function
    ''' <summary>
    ''' Grip selection is cleared before the base ends the transaction.
    ''' </summary>
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        Me.cadPanel.SelectedGrips.Clear()
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    ''' <summary>
    ''' Applies the finished window box to entities and grips, then restores the box angle and the
    ''' status.
    ''' </summary>
    Private Sub FinishTracking()
        Me.lIsTracking = False
        Dim ent As New List(Of eEntity)
        Dim entFilter As New EntityFilter(AddressOf CadPanel.FilterEntitySelectable)
        Dim desel As Boolean
        ' Uses the box with the selectable filter; the second argument is False here but True for
        ' single-click picks.
        If Me.cadPanel.GetSelectionPreview(Me.windowBoxSelector, False, entFilter, ent) Then
            If Control.ModifierKeys = Keys.Shift Then
                Me.cadPanel.DeselectEntities(ent, False)
            Else
                ' Grips inside the box are selected first; desel survives only when SelectEntities
                ' returns False, so Regen runs only when grips changed and the entity selection
                ' did not.
                desel = Me.cadPanel.SelectGrips(ent, Me.windowBoxSelector, Nothing, Control.ModifierKeys = Keys.Shift, True)
                If Me.cadPanel.SelectEntities(ent, True, SelectionContext.GetNewSelectionContext(Me.windowBoxSelector)) Then
                    desel = False
                End If
                If desel Then Me.cadPanel.Regen()
            End If
        Else
            ' An empty box still updates grip selection on the already selected entities.
            Me.cadPanel.SelectGrips(Me.cadPanel.SelectedEntities, Me.windowBoxSelector, Nothing, Control.ModifierKeys = Keys.Shift, False)
        End If
        If Me.windowBoxSelector.Angle <> 0 Then Me.windowBoxSelector.Angle = 0
        Me.ResetStatus()
    End Sub
    ''' <summary>
    ''' Callback passed to gripEditor in TransactionArgs: records one undo mark named after the grip
    ''' editor, then resumes this editor with status and prompt reset.
    ''' </summary>
    Private Sub GripEditor_TransactionEnded(ByVal e As TransactionArgs)
        Dim ge As tGripEditor = DirectCast(e.Transactor, tGripEditor)
        Me.cadPanel.UndoStack.PlaceUndoMark(ge.Name)
        Me.Resume(True, True)
        Me.lGripEditorActive = False
    End Sub
#Region "Initialization"
    ''' <summary>
    ''' Runs once per construction; SetupRightClickMenu reads CurrentLayout, so the panel must
    ''' already have a layout.
    ''' </summary>
    Private Sub Init()
        Me.lMonitorSelected = True
        Me.lStatusMessage = ""
        Me.pickPointSelector = New sPickPoint(Me.cadPanel)
        Me.windowBoxSelector = New sWindowBoxUI(Me.cadPanel, New Vector2d, New Vector2d)
        Me.gripEditor = New tGripEditor(Me.cadPanel)
        SetupRightClickMenu()
    End Sub
    ''' <summary>
    ''' Keeps the menu text box in step with the layout's scale without validating, so no Validated
    ''' handler runs and no extra undo mark is placed.
    ''' </summary>
    Private Sub EntityList_AnnotationScaleChanged(ByVal sender As Object, ByVal e As AnnotationScaleChangedEventArgs)
        Me.tbAnnoScale.SetNumberWithoutValidation(Me.CadPanel.CurrentLayout.AnnotationScale)
    End Sub
#End Region
    ''' <summary>
    ''' Shared by Enter, F2 and popup clicks: clears the hot grip, starts the command and stores its
    ''' first alias for repeating.
    ''' </summary>
    Private Sub ProcessEditorCommand(ByVal t As ItCommand)
        Me.highlightedGrip = Nothing
        Me.cadPanel.BeginTransaction(t)
        Me.lLastCommand = t.Commands(0)
    End Sub
    Public Overrides Sub [Resume](ByVal resetStatus As Boolean, ByVal resetPrompt As Boolean)
        MyBase.Resume(resetStatus, resetPrompt)
    End Sub
    ''' <summary>
    ''' Builds the context menu once; CadPanel_MouseDown updates the repeat and export items before
    ''' each showing.
    ''' </summary>
    Private Sub SetupRightClickMenu()
        Me.bLastCommand = New ToolStripMenuItem
        Me.bLastCommand.Name = "bLastCommand"
        Me.bLastCommand.Text = "Repeat Last Command"
        Me.rightClickMenu.Items.Add(Me.bLastCommand)
        AddHandler Me.bLastCommand.Click, AddressOf Me.bLastCommand_Click

        Dim button As New ToolStripMenuItem
        button.Name = "bAnnotationScale"
        button.Text = "Annotation Scale"
        button.Image = My.Resources.Icon_Zoom
        Me.rightClickMenu.Items.Add(button)

        Me.tbAnnoScale = New NumericValidationToolStripTextBox
        Me.tbAnnoScale.CausesValidation = True
        ' Accepts only values above zero: Minimum 0 with ExclusiveMin rejects 0 but accepts 0.5.
        Me.tbAnnoScale.UseRange = UseRangeEnum.Minimum
        Me.tbAnnoScale.Minimum = 0
        Me.tbAnnoScale.ExclusiveMin = True
        Me.tbAnnoScale.Name = "tbAnnotationScale"
        Me.tbAnnoScale.Text = Me.CadPanel.CurrentLayout.AnnotationScale.ToString
        button.DropDownItems.Add(Me.tbAnnoScale)
        AddHandler Me.tbAnnoScale.Validated, AddressOf Me.tbAnnoScale_Validated

        button = New ToolStripMenuItem
        button.Name = "bLineStyleScale"
        button.Text = "Line Style Scale"
        button.Image = My.Resources.Icon_Zoom
        Me.rightClickMenu.Items.Add(button)

        button = New ToolStripMenuItem
        button.Name = "bCopy"
        button.Text = "Copy"
        button.Image = My.Resources.Icon_CutClip
        Me.rightClickMenu.Items.Add(button)
        AddHandler button.Click, AddressOf Me.bClipboardCopy_Click

        Me.bExportImage = New ToolStripMenuItem
        Me.bExportImage.Name = "bExportImage"
        Me.bExportImage.Text = "Export Image"
        Me.bExportImage.Image = My.Resources.Icon16_Save
        Me.rightClickMenu.Items.Add(Me.bExportImage)
        AddHandler Me.bExportImage.Click, AddressOf Me.bExportImage_Click

        Me.rightClickMenu.Items.Add(New ToolStripSeparator)

        button = New ToolStripMenuItem
        button.Name = "bProperties"
        button.Text = "Properties"
        button.Image = My.Resources.Icon_Properties
        Me.rightClickMenu.Items.Add(button)
        AddHandler button.Click, AddressOf Me.bProperties_Click

        Me.rightClickMenu.AutoSize = True
        Me.rightClickMenu.ShowImageMargin = True
    End Sub
    ''' <summary>
    ''' Add and remove must stay symmetrical; RemoveHandler detaches only from the same Console and
    ''' CurrentEntityList objects that the matching AddHandler used.
    ''' </summary>
    Protected Overrides Sub SetHandlers(ByVal handleEvents As Boolean)
        If handleEvents Then
            AddHandler Me.CadPanel.Console.TextChanged, AddressOf Me.CadPanel_ConsoleTextChanged
            AddHandler Me.CadPanel.CurrentEntityList.AnnotationScaleChanged, AddressOf Me.EntityList_AnnotationScaleChanged
            AddHandler Me.CadPanel.SelectionChanged, AddressOf Me.CadPanel_SelectionChanged
        Else
            RemoveHandler Me.CadPanel.Console.TextChanged, AddressOf Me.CadPanel_ConsoleTextChanged
            RemoveHandler Me.CadPanel.CurrentEntityList.AnnotationScaleChanged, AddressOf Me.EntityList_AnnotationScaleChanged
            RemoveHandler Me.CadPanel.SelectionChanged, AddressOf Me.CadPanel_SelectionChanged
        End If
        MyBase.SetHandlers(handleEvents)
    End Sub
    ''' <summary>
    ''' Hides the popup so it does not stay open while another editor runs.
    ''' </summary>
    Public Overrides Sub Suspend()
        If Me.commandControl.IsShowing Then Me.commandControl.Hide()
        MyBase.Suspend()
    End Sub
    ''' <summary>
    ''' Writes the validated value to the current layout and records it as one undo step.
    ''' </summary>
    Private Sub tbAnnoScale_Validated(ByVal sender As Object, ByVal e As EventArgs)
        Dim tb As NumericValidationToolStripTextBox = DirectCast(sender, NumericValidationToolStripTextBox)
        Me.CadPanel.CurrentLayout.AnnotationScale = tb.Number
        Me.CadPanel.UndoStack.PlaceUndoMark("AnnotationScale")
    End Sub

#End Region

#End Region

#Region "Classes"

    ''' <summary>
    ''' Popup listing the commands that match the console text; Show attaches its list and console
    ''' handlers, and Hide detaches them.
    ''' </summary>
    Protected Class GetCommandControl
        Inherits TransctionEditorBase

#Region "Fields"
        ''' <summary>
        ''' Refilled by FindPossibleCommands on each text change; its first item becomes the default
        ''' command.
        ''' </summary>
        Private commands As New UniqueList(Of ItCommand)
        Friend commandListBox As CommandListBox
        Private lDefaultCommand As ItCommand
        Private main As tMain
        Private msg As String = "Enter command:"
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Rows are 30 pixels high on a light grey background; size and position are set later by
        ''' FindCommands.
        ''' </summary>
        Public Sub New(ByVal t As tMain)
            MyBase.New()
            Me.cadPanel = t.CadPanel
            Me.Name = "GetCommandControl"
            Me.main = t
            Me.commandListBox = New CommandListBox
            Me.commandListBox.Name = "commandListBox"
            Me.commandListBox.ItemHeight = 30
            Me.commandListBox.BackColor = Color.FromArgb(CInt(CByte(240)), CInt(CByte(240)), CInt(CByte(240)))
            Me.Controls.Add(Me.commandListBox)
        End Sub
#End Region

#Region "Properties"
        Public Property DefaultCommand() As ItCommand
            Get
                Return Me.lDefaultCommand
            End Get
            Set(ByVal value As ItCommand)
                Me.lDefaultCommand = value
            End Set
        End Property
        Public Overrides ReadOnly Property ConsolePreProcessKeyMessages() As Boolean
            Get
                Return True
            End Get
        End Property
#End Region

#Region "Methods"
#Region "Private"
        ''' <summary>
        ''' Clicking a row's button starts that command and closes the popup.
        ''' </summary>
        Private Sub commandListBox_ButtonClicked(ByVal sender As Object, ByVal e As ListBoxButtons.ButtonClickedEventArgs)
            Dim it As ItCommand = DirectCast(e.ClickedItem, ItCommand)
            If it IsNot Nothing Then
                Me.main.ProcessEditorCommand(it)
                Me.Hide()
            End If
        End Sub
        ''' <summary>
        ''' Copies the highlighted command's name into the console response.
        ''' </summary>
        Private Sub commandListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            If Me.commandListBox.SelectedIndex >= 0 Then
                Dim tran As ItCommand = DirectCast(Me.commandListBox.SelectedItem, ItCommand)
                cadPanel.Console.Response = tran.Name
            End If
        End Sub
        ''' <summary>
        ''' Forwards console key messages to the list, which consumes only navigation keys while
        ''' unfocused.
        ''' </summary>
        Private Sub Console_ProcessingKeyMessage(ByVal sender As Object, ByVal e As ConsoleMessageEventArgs)
            e.Handled = commandListBox.PreProcessMessage(e.Message)
        End Sub
        ''' <summary>
        ''' Shows matches for the typed text, or hides the popup when the text is blank or nothing
        ''' matches.
        ''' </summary>
        Public Sub FindCommands(ByVal text As String)

            ' Running widest-label width, starting at a 150-pixel minimum.
            Dim extraPixelsPerChar As Integer = 150
            Dim pad As Integer = 3

            If text.Replace(" ", "") <> "" AndAlso main.cadPanel.FindPossibleCommands(text, Me.commands) Then

                Dim spacing As Integer = 10

                Dim count As Integer = 0
                For Each tran As ItCommand In Me.commands
                    ' Label format "NAME (ALIAS1, ALIAS2)": each alias is followed by ", " and the
                    ' last separator is trimmed by Substring.
                    Dim s As String = tran.Commands(0)
                    If tran.Commands.Length > 1 Then
                        s &= " ("
                        For i As Integer = 1 To tran.Commands.Length - 1
                            s &= tran.Commands(i) & ", "
                        Next
                        s = s.Substring(0, s.Length - 2) & ")"
                    End If
                    If tran.Icon Is Nothing Then
                        extraPixelsPerChar = Math.Max(extraPixelsPerChar, System.Windows.Forms.TextRenderer.MeasureText(s, Me.Font).Width + 2 * pad)
                    Else
                        ' Example: a 200-pixel label with an icon needs 200+12+24=236; after
                        ' spacing the width is 246, the list is 252 and the form 258.
                        extraPixelsPerChar = Math.Max(extraPixelsPerChar, System.Windows.Forms.TextRenderer.MeasureText(s, Me.Font).Width + 4 * pad + 24)
                    End If
                    count += 1
                Next
                extraPixelsPerChar += spacing
                Me.commandListBox.Width = extraPixelsPerChar + 2 * pad
                ' Height is 3 + n*33 capped at a quarter of the panel: 4 matches give 135, but a
                ' 400-pixel panel caps it at 100.
                Me.commandListBox.Height = CInt(Math.Min(main.CadPanel.Height * 0.25, pad + Me.commands.Count * (pad + Me.commandListBox.ItemHeight)))
                Me.commandListBox.Top = pad
                Me.commandListBox.Left = pad
                Me.commandListBox.Items.Clear()
                Me.commandListBox.Items.AddRange(Me.commands.ToArray)
                Me.Width = Me.commandListBox.Width + (2 * pad)
                Me.Height = Me.commandListBox.Height + 2 * pad
                ' Sits just above the status label, 5 pixels from the left edge.
                Me.Top = CInt(cadPanel.LabelStatus.Y - Me.Height)
                Me.Left = 5
                Me.commandListBox.Visible = True
                Me.lDefaultCommand = Me.commands.Item(0)
                ' Shown only when hidden, so the handlers added in Show are attached once per
                ' showing.
                If Not Me.IsShowing Then Me.Show(cadPanel, CType(main, ItEditor))
            Else
                Me.commands.Clear()
                Me.commandListBox.Items.Clear()
                If Me.IsShowing Then Me.Hide()
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Clearing DefaultCommand lets Enter fall through to exact-name lookup after the popup
        ''' closes.
        ''' </summary>
        Public Overrides Sub Hide()
            RemoveHandler Me.commandListBox.ButtonClicked, AddressOf Me.commandListBox_ButtonClicked
            RemoveHandler Me.commandListBox.SelectedIndexChanged, AddressOf Me.commandListBox_SelectedIndexChanged
            RemoveHandler Me.cadPanel.Console.ProcessingMessage, AddressOf Me.Console_ProcessingKeyMessage
            Me.lDefaultCommand = Nothing
            Me.commandListBox.ClearSelected()
            MyBase.Hide()
        End Sub
        Public Overrides Sub Show(ByVal cp As CadPanel, ByVal owner As ItEditor)
            MyBase.Show(cp, owner)
            AddHandler Me.commandListBox.ButtonClicked, AddressOf Me.commandListBox_ButtonClicked
            AddHandler Me.commandListBox.SelectedIndexChanged, AddressOf Me.commandListBox_SelectedIndexChanged
            AddHandler Me.cadPanel.Console.ProcessingMessage, AddressOf Me.Console_ProcessingKeyMessage
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Owner-drawn list row: state background, optional icon and the same alias label that
    ''' FindCommands measures.
    ''' </summary>
    Protected Class CommandListBox
        Inherits ListBoxButtons

        Public Sub New()
        End Sub

        Protected Overrides Sub DrawItemInternal(ByVal g As Drawing.Graphics, ByVal e As System.Windows.Forms.DrawItemEventArgs)
            If e.Index <> -1 Then
                ' Guards against drawing an index that the list has already cleared.
                If e.Index >= Me.Items.Count Then Exit Sub
                Dim tran As ItCommand = DirectCast(Me.Items.Item(e.Index), ItCommand)
                Using backBrush As New SolidBrush(Me.BackColor)
                    g.FillRectangle(backBrush, e.Bounds)
                End Using
                Dim rect As Rectangle = Rectangle.Inflate(e.Bounds, -2, -2)

                'Draw background
                Select Case e.Index
                    Case mouseDownIndex
                        renderer.DrawBackground(g, rect, ListItemRenderer.StateEnum.Selected)
                    Case mouseHotIndex
                        renderer.DrawBackground(g, rect, ListItemRenderer.StateEnum.Hot)
                    Case Else
                        If CBool(e.State And DrawItemState.Selected) Then
                            renderer.DrawBackground(g, rect, ListItemRenderer.StateEnum.Normal)
                        End If
                End Select

                'Adjust for padding on text and icon
                rect.X += 2
                rect.Y += 2
                rect.Width -= 4

                If Not tran.Icon Is Nothing Then
                    ' The icon is drawn at 16x16, while the text offset uses the icon's actual
                    ' width.
                    g.DrawImage(tran.Icon, rect.X, rect.Y, 16, 16)
                    rect.X += tran.Icon.Width + 2
                    rect.Width -= tran.Icon.Width + 1
                End If

                Dim s As String = tran.Commands(0)
                If tran.Commands.Length > 1 Then
                    s &= " ("
                    For i As Integer = 1 To tran.Commands.Length - 1
                        s &= tran.Commands(i) & ", "
                    Next
                    s = s.Substring(0, s.Length - 2) & ")"
                End If
                ' WordEllipsis and SingleLine truncate long alias lists to fit the row.
                System.Windows.Forms.TextRenderer.DrawText(g, s, Me.Font, rect, Me.ForeColor, Color.Transparent, TextFormatFlags.WordEllipsis Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter)

            End If
        End Sub
        ''' <summary>
        ''' Lets the list scroll from the console without taking focus first.
        ''' </summary>
        Public Overrides Function PreProcessMessage(ByRef m As Message) As Boolean

            If Me.Focused Then Return MyBase.PreProcessMessage(m)

            Dim wm As WM_MessageEnum = CType(m.Msg, WM_MessageEnum)
            'This CommandListBox doesn't have the focus so we need to pass 
            'key down messages over to it manually
            Select Case wm
                Case WM_MessageEnum.KeyDown
                    Dim key As Keys = CType(CType(m.WParam, Integer), Keys)
                    Select Case key
                        ' Up, Down, Page Up and Page Down are copied into a message addressed to
                        ' the list, which takes focus and processes it; returning True stops the
                        ' console from also handling the key.
                        Case Keys.Up, Keys.Down, Keys.Prior, Keys.Next
                            Dim msg As New Message
                            msg.HWnd = New IntPtr(Me.Handle.ToInt64)
                            msg.Msg = m.Msg
                            msg.LParam = m.LParam
                            msg.WParam = m.WParam
                            Me.Focus()
                            MyBase.WndProc(msg)
                            Return True
                    End Select
            End Select


            Return MyBase.PreProcessMessage(m)
        End Function
    End Class

#End Region

End Class
