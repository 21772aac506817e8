' Handles the panel's events, input and window messages, and holds the shared entity filters.
' Every mouse and console handler checks the isHandlingEvent flag on entry, sets it while working
' and clears it on each way out, so a nested call is dropped. Panning runs across three handlers:
' middle-button down records a base point and a copy of the view limit, each move shifts the
' current view limit by the world-space distance travelled, and middle-button up restores the
' cursor. Setting changes flow through a chain in which units changes become document changes and
' document and global changes become setting changes, each of which ends in Regen.
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Threading
Imports MainClassLibrary
Imports MainClassLibrary.Drawing
Imports MainClassLibrary.IO1
Imports MainClassLibrary.Printing

Partial Public Class CadPanel
    Inherits Panel
    Implements IHelpProvider
    Implements IRaisesObjectChangedEvent
    Implements IRaisesStatusEvents
    Implements ITransformPCS
    Implements IUnitsProvider

    ''' <summary>
    ''' Shared version value returned by CurrentFileVersion; being Shared, every panel reports the
    ''' same value.
    ''' </summary>
    Private Shared lCurrentFileVersion As New Version(1, 0, 0, 24)
    Private Shared lRadianUnits As Units = Units.GetUnits("rad")

    ' Public events
    Public Event Opened As EventHandler
    ''' <summary>
    ''' Shadows the inherited Paint event, so handlers added through a CadPanel-typed reference
    ''' attach to this event and not to the base one.
    ''' </summary>
    Public Shadows Event Paint As PaintEventHandler
    Public Event ReadingComplete As EventHandler
    Public Event ReadingFromClipboard As ReadingFromClipboardEventHandler
    Public Event RequestPageSettings As Layout.PageSettingsRequestEventHandler
    Public Event RequestPrintItem As PrintRequestEventHandler
    Public Event RequestToResolveRelativePath As RelativePathRequestEventHandler
    Public Event SelectionChanged As EventHandler
    ''' <summary>
    ''' Private, so subscribers reach it only through the IRaisesObjectChangedEvent.Changed
    ''' interface member; OnSettingChanged raises it.
    ''' </summary>
    Private Event SettingChanged As ObjectChangedEventHandler Implements IRaisesObjectChangedEvent.Changed
    Public Event StatusChanged As StatusEventHandler Implements IRaisesStatusEvents.StatusChanged
    Public Event UnitsOrFormatChanged As ObjectChangedEventHandler
    Public Shared ReadOnly Property CurrentFileVersion As System.Version
        Get
            CurrentFileVersion = CadPanel.lCurrentFileVersion
        End Get
    End Property

#Region "Private EventHandlers"

    ' Private Event Handlers
    Private Sub CommandTransactor_EnabledChanged(sender As Object, e As EventArgs)
        Dim lCT As ItCommand
        Dim lCommandButton As System.Windows.Forms.ToolStripButton

        ' The sender is taken as the ItCommand whose Enabled changed, and its toolbar button is
        ' made to match.
        lCT = sender
        lCommandButton = GetCommandButton(lCT)
        lCommandButton.Enabled = lCT.Enabled

    End Sub
    Private Sub Console_CommandIssued(sender As Object, e As ConsoleEventArgs)
        ' Console commands are ignored while the regen monitor is checking, or when another
        ' handler already holds the isHandlingEvent flag.
        If lRegenMonitor.IsChecking Then Exit Sub
        If isHandlingEvent Then Exit Sub
        isHandlingEvent = True
        ' Outside subscribers are not told of console commands during a middle-button pan, but the
        ' function-key handling below still runs.
        If Not lIsPanning Then
            RaiseEvent ConsoleCommandIssued(Me, e)
        End If

        ' A subscriber that sets Handled skips the built-in function keys; the flag is cleared
        ' here because this path leaves before the reset at the end.
        If e.Handled = True Then
            isHandlingEvent = False
            Exit Sub
        End If

        ' Only F3, F7, F8 and F10 are acted on; any other function key is left unhandled for later
        ' processing.
        If e.Control = ConsoleControlEnum.Function Then
            If e.KeyData = Keys.F3 OrElse e.KeyData = Keys.F7 OrElse e.KeyData = Keys.F8 _
               OrElse e.KeyData = Keys.F10 Then
                Select Case e.KeyData
                Case Keys.F3
                    lCursorCP.SnapConstraint.ToggleActive()
                    If lCursorCP.SnapConstraint.Active Then
                        StatusMessage = "Snap constraint active."
                    Else
                        StatusMessage = "Snap constraint not active."
                    End If
                Case Keys.F7
                    lCursorCP.RoundingConstraint.ToggleActive()
                    If lCursorCP.RoundingConstraint.Active Then
                        StatusMessage = "Rounding constraint active."
                    Else
                        StatusMessage = "Rounding constraint not active."
                    End If
                ' F8 and F10 both toggle the same angle constraint.
                Case Keys.F8, Keys.F10
                    lCursorCP.AngleConstraint.ToggleActive()
                    If lCursorCP.AngleConstraint.Active Then
                        StatusMessage = "Angle constraint active."
                    Else
                        StatusMessage = "Angle constraint not active."
                    End If
                End Select
                e.Handled = True
            End If
        End If

        isHandlingEvent = False

    End Sub
    Private Sub Control_Resized(sender As Object, e As EventArgs)
        Refresh()
    End Sub
    Private Sub ChildGlobalSetting_Changed(sender As Object, e As ObjectChangedEventArgs)
        ' Rewraps the child's notice with the panel as source and the changed object's text as
        ' name, keeping the child's args inside, before the global-setting chain runs.
        OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, e.ChangedObject.ToString, e))
    End Sub
    Private Sub ChildDocumentSetting_Changed(sender As Object, e As ObjectChangedEventArgs)
        OnDocumentSettingChanged(e)
    End Sub

    Private Sub CurrentEntityList_Closed(sender As Object, e As EventArgs)
    End Sub
    Private Sub CurrentLayout_AnnotationScaleChanged(sender As Object, e As AnnotationScaleChangedEventArgs)
        ' If the current scale factor falls outside the layout's min/max view scale, the layout's
        ' own view limit is applied before regenerating.
        If lWCS_PCSScaleFactor > CurrentLayout.MaxViewScale OrElse lWCS_PCSScaleFactor < CurrentLayout.MinViewScale Then
            SetViewLimit(CurrentLayout.ViewLimit, False)
        End If
        Regen()
        RaiseEvent AnnotationScaleChanged(Me, e)
    End Sub
    Private Sub CurrentLayout_EntityListChanged(sender As Object, e As ListChangedEventArgs)
        RaiseEvent EntityList_Changed(Me, e)
    End Sub
    Protected Sub Dictionary_Closed(sender As Object, e As EventArgs)
        Regen()
        RaiseEvent DictionaryClosed(Me, New DictionaryClosedEventArgs(sender))
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Drawing is suppressed first and all editors are hidden before the base class disposes
        ' the control.
        suppressDrawInternal = True
        HideAllEditorsInternal(True, Nothing)
        MyBase.Dispose(disposing)
    End Sub
    Private Sub DimensionStyle_Changed(sender As Object, e As ObjectChangedEventArgs)
        OnUnitsOrFormatChanged(e)
    End Sub
    Private Sub EntityUIStates_Closed(sender As Object, e As EventArgs)
        ' After the UI-state list closes, entities that no longer pass FilterEntitySelectable are
        ' dropped from the current selection and the view is regenerated.
        DeselectByFilterCurrentSelection(AddressOf FilterEntitySelectable, False)
        Regen()
    End Sub
    Protected Overrides Sub OnBackColorChanged(e As EventArgs)
        lConsole.BackColor = BackColor
        ' The export image background follows the panel's back colour only while the sync flag is
        ' set; otherwise it keeps its own colour.
        If exportImageBackColorIsSyncronized Then
            lExportImageBackColor = BackColor
        End If
        labelCoordinates.TextStyle.BackColor = BackColor
        labelDiagnostics.TextStyle.BackColor = BackColor
        lLabelStatus.TextStyle.BackColor = BackColor
        lLabelTracking.TextStyle.BackColor = BackColor
        MyBase.OnBackColorChanged(e)
    End Sub
    Protected Overrides Sub OnControlAdded(ByVal e As System.Windows.Forms.ControlEventArgs)
        MyBase.OnControlAdded(e)
        ' Each added child gets the default colours, and every child except the console gets a
        ' resize hook that refreshes the panel.
        e.Control.ForeColor = DefaultForeColor
        e.Control.BackColor = DefaultBackColor
        If e.Control IsNot lConsole Then
            AddHandler e.Control.Resize, AddressOf Me.Control_Resized
        End If

    End Sub
    Protected Overrides Sub OnControlRemoved(ByVal e As System.Windows.Forms.ControlEventArgs)
        ' Mirrors OnControlAdded: the console never had the resize hook, so it is not removed from
        ' it.
        If e.Control IsNot lConsole Then RemoveHandler e.Control.Resize, AddressOf Me.Control_Resized
        MyBase.OnControlRemoved(e)
    End Sub
    Protected Overridable Sub OnDocumentSettingChanged(e As ObjectChangedEventArgs)
        ' Document changes raise DocumentSettingChanged and then go through OnSettingChanged,
        ' which raises SettingChanged and regenerates.
        RaiseEvent DocumentSettingChanged(Me, e)
        OnSettingChanged(e)
    End Sub
    Protected Overrides Sub OnForeColorChanged(e As EventArgs)
        lConsole.ForeColor = ForeColor
        labelCoordinates.TextStyle.ForeColor = ForeColor
        lLabelTracking.TextStyle.ForeColor = ForeColor
        lLabelStatus.TextStyle.ForeColor = ForeColor
        labelDiagnostics.TextStyle.ForeColor = ForeColor
        printAreaPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
        ' The print-area outline is a dashed, partly transparent copy of the fore colour (alpha
        ' 100 of 255).
        printAreaPen.Color = Color.FromArgb(100, ForeColor)
        MyBase.OnForeColorChanged(e)
    End Sub
    Protected Friend Overridable Sub OnGlobalSettingChanged(e As ObjectChangedEventArgs)
        ' Changes are ignored while global settings are being read and before the panel is loaded,
        ' so reading settings does not write them back out through WriteGlobalSettings.
        If isReadingGlobalSettings Then Exit Sub
        If Not isLoaded Then Exit Sub
        RaiseEvent GlobalSettingChanged(Me, e)
        OnSettingChanged(e)
        ' Global settings are written out after each accepted change, once subscribers and the
        ' regen have run.
        WriteGlobalSettings(Me)
    End Sub
    Protected Overrides Sub OnGotFocus(e As System.EventArgs)
        MyBase.OnGotFocus(e)
    End Sub
    Protected Overrides Sub OnHandleDestroyed(e As System.EventArgs)
        ' Pending transactions are flushed while the window handle still exists.
        FlushAllTransactions()
        MyBase.OnHandleDestroyed(e)
    End Sub
    Protected Overrides Sub OnInvalidated(e As System.Windows.Forms.InvalidateEventArgs)
        MyBase.OnInvalidated(e)
        ' Every invalidation is followed at once by a Refresh of the panel.
        Refresh()
    End Sub
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Double-clicks are dropped while lIsOpen is set or while another handler holds the
        ' isHandlingEvent flag.
        If lIsOpen Then Exit Sub
        If isHandlingEvent Then Exit Sub
        isHandlingEvent = True
        MyBase.OnMouseDoubleClick(e)
        isHandlingEvent = False
    End Sub
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)

        ' Stop the timer when the mouse button is pressed
        mouseHoverTimer.Stop()

        If lIsOpen Then Exit Sub
        If isHandlingEvent Then Exit Sub
        isHandlingEvent = True
        Dim lCommandText As String
        Dim lIT As ItCommand

        ' While the regen monitor is running only the middle button gets through; the GoTo still
        ' reaches the flag reset at SkipOut.
        If lRegenMonitor.IsMonitoring AndAlso e.Button <> Windows.Forms.MouseButtons.Middle Then GoTo SkipOut
        Dim lCancel As Boolean

        Dim lEventArgs As New BeforeMouseEventArgs(e)
        ' BeforeMouseDown subscribers may cancel; a cancelled press leaves the cursor location and
        ' panning state untouched.
        RaiseEvent BeforeMouseDown(Me, lEventArgs)

        If lEventArgs.Cancel Then GoTo SkipOut

        lCursorCP.LocationPCS = New Point(e.X, e.Y)
        ' Middle press starts a pan: mouse capture keeps moves and the release coming here even
        ' outside the panel, and the base point, a copy of the view limit and the cursor mode are
        ' saved for OnMouseMove and OnMouseUp.
        If e.Button = Windows.Forms.MouseButtons.Middle Then
            ' The console takes focus only when no command other than the main transactor is
            ' running.
            If lCurrentTransactor Is lMainTransactor Then
                lConsole.Focus()
            End If
            lIsPanning = True
            Capture = True

            panningBasePoint.X = e.X
            panningBasePoint.Y = e.Y

            oldViewLimit.SetValues(lCurrentViewLimit)

            lCursorModeBeforePanning = lCursorCP.CursorMode
            lCursorCP.SetMode(CadPanelCursor.CursorModeEnum.HandClosed)
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            If Not lConsole.Focused Then lConsole.Focus()
            lCommandText = lConsole.Response
            ' Right-click starts the command typed in the console when the panel is quiescent and
            ' the text is a registered command; otherwise the base handler gets the click.
            If IsQuiescent AndAlso lConsole.Response <> "" AndAlso CommandIsRegistered(lConsole.Response) Then
                lIT = GetCommandTransactor(lCommandText)
                If lIT.Enabled Then
                    BeginTransaction(lIT)
                    lMainTransactor.LastCommand = lCommandText
                Else
                    StatusMessage = "Command is disabled: " & lCommandText
                End If
            Else
                MyBase.OnMouseDown(e)
            End If
        Else
            If Not lConsole.Focused Then lConsole.Focus()
            MyBase.OnMouseDown(e)
        End If
SkipOut:
        isHandlingEvent = False

    End Sub
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)

        ' Stop the mouse hover tool timer when the mouse is moved
        mouseHoverTimer.Stop()

        If lIsOpen Then Exit Sub
        ' A move to the same point as the last recorded cursor location is ignored, before the
        ' flag check or any redraw.
        If lCursorCP.LocationPCS = e.Location Then Exit Sub
        If isHandlingEvent Then Exit Sub

        ' Start the mouse hover tool timer when the mouse is hovering over the
        ' drawing area and not tracking a command
        If lMainTransactor.IsActive AndAlso Not lMainTransactor.IsTracking Then

            If Not lConsole.Focused Then
                Dim lDrawingAreaBounds As Rectangle
                lDrawingAreaBounds = New Rectangle(0, 0, GetEditorLeft, drawingAreaHeight)
                ' Negative inflation shrinks the area to its central half: an 800 by 600 area is
                ' inset 200 and 150 on each side, leaving (200,150,400,300), so focus moves to the
                ' console only near the middle.
                lDrawingAreaBounds = Rectangle.Inflate(lDrawingAreaBounds, -0.25 * lDrawingAreaBounds.Width, -0.25 * lDrawingAreaBounds.Height)

                If lDrawingAreaBounds.Contains(e.X, e.Y) Then
                    lConsole.Focus()
                End If
            End If

            mouseHoverTimer.Start()

        End If

        Dim lCancel As Boolean

        isHandlingEvent = True

        lCursorCP.LocationPCS = New Point(e.X, e.Y)

        ' The coordinate readout shows the cursor's world position in the current length units and
        ' is measured on the back buffer graphics.
        labelCoordinates.Text = LengthFormatTracking.GetFormattedString(lCursorCP.LocationWCS, lLengthUnits)

        Dim lGraphics As Graphics = buffer1.Graphics

        Dim lBounds As RectangleF = labelCoordinates.GetBounds(lGraphics)

        ' The coordinates label sits 5 pixels left of the tool strip and 2 above the console, and
        ' the tracking label sits 15 pixels left of the coordinates label.
        labelCoordinates.Anchor = New PointF(DisplayRectangle.Right - lToolStrip.Width - 5, Console.Top - 2)
        lLabelTracking.Anchor = New PointF(lBounds.Left - 15, Console.Top - 2)

        Dim args As New BeforeMouseEventArgs(e)

        ' A cancelled BeforeMouseMove skips the pan, the base handler and the diagnostics label
        ' update.
        RaiseEvent BeforeMouseMove(Me, args)
        If args.Cancel Then
            GoTo SkipOut
        End If

        If lIsPanning Then

            Dim lOldViewLimitLocationWCS As Vector2d
            Dim lCurrentMouseLocationWCS As Vector2d
            Dim lLocationDelta As Vector2d

            lOldViewLimitLocationWCS = FromPCS(panningBasePoint.X, panningBasePoint.Y)
            lCurrentMouseLocationWCS = FromPCS(e.X, e.Y)

            ' The delta is base minus current in world units: if the base maps to (10,5) and the
            ' mouse now maps to (12,5), the delta is (-2,0), so the view location moves left by 2
            ' and the drawing follows the cursor.
            lLocationDelta = lOldViewLimitLocationWCS - lCurrentMouseLocationWCS

            ' Writes the old location plus the delta into the current view limit's location.
            Vector2d.Assign(oldViewLimit.Location + lLocationDelta, lCurrentViewLimit.Location)
            ' Resetting the base point and re-copying the view limit makes each move apply only
            ' the distance since the previous move.
            panningBasePoint = e.Location

            oldViewLimit.SetValues(lCurrentViewLimit)
            Regen(True)

        Else

            Refresh()

            MyBase.OnMouseMove(e)

        End If

        ' The diagnostics label is moved on every move that was not cancelled, whether panning or
        ' not.
        labelDiagnostics.Anchor = New Point(Left + 10, Bottom - 50)

SkipOut:
        isHandlingEvent = False

    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        If lIsOpen Then Exit Sub
        If isHandlingEvent Then Exit Sub
        isHandlingEvent = True
        ' As in OnMouseDown, only the middle button passes while the regen monitor runs.
        If lRegenMonitor.IsMonitoring AndAlso e.Button <> Windows.Forms.MouseButtons.Middle Then GoTo SkipOut
        Dim lCancel As Boolean

        Dim lEventArgs As New BeforeMouseEventArgs(e)

        RaiseEvent BeforeMouseUp(Me, lEventArgs)
        If lEventArgs.Cancel Then GoTo SkipOut

        lCursorCP.LocationPCS = New Point(e.X, e.Y)

        ' Only a middle release during a pan ends it: capture is released and the cursor mode
        ' saved at the press is restored. Any other release goes to the base handler.
        If e.Button = Windows.Forms.MouseButtons.Middle AndAlso lIsPanning Then
            lIsPanning = False
            Capture = False
            lCursorCP.SetMode(lCursorModeBeforePanning)
        Else

            MyBase.OnMouseUp(e)
        End If
SkipOut:
        isHandlingEvent = False
    End Sub
    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Wheel input is ignored during a pan, while lIsOpen is set, or when another handler holds
        ' the flag; otherwise ProcessMouseWheel runs before the base handler.
        If lIsPanning Then Exit Sub
        If lIsOpen Then Exit Sub
        If isHandlingEvent Then Exit Sub
        isHandlingEvent = True
        If lCurrentTransactor Is lMainTransactor Then
            lConsole.Focus()
        End If

        ProcessMouseWheel(e)

        MyBase.OnMouseWheel(e)

        isHandlingEvent = False
    End Sub
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The base OnPaint is not called, so painting comes from Refresh instead of the inherited
        ' Paint event.
        Refresh()
    End Sub
    Protected Overrides Sub OnParentChanged(e As System.EventArgs)
        ' The Paint hook moves from the previous parent to the new one, so the panel refreshes
        ' whenever its parent paints.
        If oldParent IsNot Nothing Then RemoveHandler oldParent.Paint, AddressOf Me.Parent_Paint
        If Parent IsNot Nothing Then
            AddHandler Parent.Paint, AddressOf Me.Parent_Paint
            oldParent = Parent
        End If
        ' Pending transactions are flushed on every parent change.
        FlushAllTransactions()
        MyBase.OnParentChanged(e)

    End Sub
    Protected Overridable Sub OnReadingFromClipboard(e As EventArgs)
        RaiseEvent ReadingFromClipboard(Me, e)
    End Sub
    Protected Overrides Sub OnSizeChanged(e As System.EventArgs)

        ' The drawing area height is updated even before load; the other layout work waits for
        ' load and for both sides to exceed 100 pixels.
        drawingAreaHeight = Height - lConsole.Height
        If isLoaded Then
            If Size.Width > 100 AndAlso Size.Height > 100 Then

                labelCoordinates.Text = LengthFormatTracking.GetFormattedString(lCursorCP.LocationWCS, lLengthUnits)

                Dim lBounds As RectangleF = labelCoordinates.GetBounds(buffer1.Graphics)
                labelCoordinates.Anchor = New PointF(DisplayRectangle.Right - lToolStrip.Width - 5, DisplayRectangle.Bottom - lBounds.Height - 15)
                lLabelStatus.Y = DisplayRectangle.Bottom - lBounds.Height - 15

                ' Buffers are rebuilt for the new size and the current view limit is applied again
                ' against it.
                CreateBuffers()

                SetViewLimit(lCurrentViewLimit, False)
            End If
        End If

        MyBase.OnSizeChanged(e)
    End Sub
    Protected Overridable Sub OnSelectionChanged(e As SelectionChangedEventArgs)
        ' While lIgnoreSelectionChanged is set, selection changes are not reported.
        If lIgnoreSelectionChanged Then Exit Sub
        RaiseEvent SelectionChanged(Me, e)
    End Sub
    Protected Overridable Sub OnSettingChanged(e As ObjectChangedEventArgs)
        RaiseEvent SettingChanged(Me, e)
        ' Every setting change, global or document, ends in a regen.
        Regen()
    End Sub
    Protected Friend Sub OnStatusChanged(e As StatusEventArgs)
        RaiseEvent StatusChanged(Me, e)
    End Sub
    Protected Overridable Sub OnUnitsOrFormatChanged(e As ObjectChangedEventArgs)
        RaiseEvent UnitsOrFormatChanged(Me, e)
        ' A units change also counts as a document setting named "UnitsOrFormat", so
        ' DimensionStyle_Changed leads to UnitsOrFormatChanged, DocumentSettingChanged,
        ' SettingChanged and a regen, in that order.
        OnDocumentSettingChanged(New ObjectChangedEventArgs(Me, "UnitsOrFormat"))
    End Sub
    Protected Overridable Sub Parent_Paint(sender As Object, e As PaintEventArgs)
        Refresh()
    End Sub

    Public Overrides Function PreProcessMessage(ByRef m As Message) As Boolean
        Dim msg As WM_MessageEnum
        Dim m2 As System.Windows.Forms.Message

        ' Wheel messages are caught before normal preprocessing and re-sent, with their WParam and
        ' LParam, to the base WndProc under this panel's handle. Returning True marks them
        ' processed. Calling MyBase.WndProc skips this class's WndProc override.
        msg = CType(m.Msg, WM_MessageEnum)
        Select Case msg
            Case WM_MessageEnum.MouseWheel
                m2 = New System.Windows.Forms.Message
                m2.HWnd = Handle.ToInt64
                m2.Msg = WM_MessageEnum.MouseWheel
                With m2
                    .LParam = m.LParam
                    .WParam = m.WParam
                End With
                MyBase.WndProc(m2)
                Return True
            Case Else
                Return MyBase.PreProcessMessage(m)
        End Select

    End Function
    Friend Sub RaiseRequestForPageSettings(e As Layout.PageSettingsRequestEventArgs)
        RaiseEvent RequestPageSettings(Me, e)
    End Sub

    Private lPrintDocument As PrintDocument
    ''' <summary>
    ''' The print arguments of the host's document (RequestPageSettings), or of the panel's own
    ''' document when the host supplies none.
    ''' </summary>
    Friend ReadOnly Property PrintPageArgs As PrintPageEventArgs
        Get
            ' When the host leaves PrintPageEventArgs empty, the panel's own document is created
            ' on first need, named after the panel, and reused on later calls.
            Dim e As New Layout.PageSettingsRequestEventArgs
            RaiseRequestForPageSettings(e)
            If e.PrintPageEventArgs IsNot Nothing Then Return e.PrintPageEventArgs
            If lPrintDocument Is Nothing Then lPrintDocument = New PrintDocument(Name, Nothing, Nothing)
            Return lPrintDocument.PrintPageEventArgs
        End Get
    End Property
    Public Sub RaiseRequestToPrintItem(e As PrintRequestEventArgs)
        RaiseEvent RequestPrintItem(Me, e)
    End Sub
    Public Sub RaiseRequestToResolveRelativePath(e As RelativePathRequestEventArgs)
        RaiseEvent RequestToResolveRelativePath(Me, e)
    End Sub
    Private Sub ToolStrip_MouseDown(sender As Object, e As EventArgs)
        Dim lToolStripButton As ToolStripButton
        Dim lIT As ItCommand

        lToolStripButton = sender
        ' The button's Tag holds its ItCommand; the first command string becomes LastCommand, and
        ' a command with no strings leaves LastCommand unchanged.
        lIT = lToolStripButton.Tag
        BeginTransaction(lIT)
        If lIT.Commands.Length > 0 Then
            lMainTransactor.LastCommand = lIT.Commands(0)
        End If
        lToolStrip.Refresh()
    End Sub
    Protected Overrides Sub WndProc(ByRef m As Windows.Forms.Message)
        Dim msg As WM_MessageEnum

        msg = CType(m.Msg, WM_MessageEnum)
        Select Case msg
            ' Paint, non-client paint and erase-background messages each trigger a Refresh before
            ' default processing.
            Case WM_MessageEnum.Paint, WM_MessageEnum.NCPaint, WM_MessageEnum.EraseBkgnd
                Refresh()
                MyBase.WndProc(m)

            ' Focus given to the panel goes to the console instead; the message is not passed to
            ' the base class.
            Case WM_MessageEnum.SetFocus
                lConsole.Focus()

            Case WM_MessageEnum.MiddleButtonDown
                If Not lConsole.Focused Then lConsole.Focus()
                MyBase.WndProc(m)
            Case WM_MessageEnum.MouseWheel
                ' The wheel message reaches the base class only when PreProcessMouseWheelMsg does
                ' not take it.
                If Not ControlExtensions.PreProcessMouseWheelMsg(Me, m) Then
                    MyBase.WndProc(m)
                End If

            Case WM_MessageEnum.LeftButtonDown, WM_MessageEnum.LeftButtonUp,
                 WM_MessageEnum.MouseMove
                MyBase.WndProc(m)

            Case Else
                MyBase.WndProc(m)
        End Select

    End Sub

    Private Shared Sub HandleFileDrop(cp As CadPanel, fileList As System.Collections.Specialized.StringCollection)
    End Sub
#End Region

#Region "Private Shared Methods"
    Public Shared Function FilterBoundaryEntities(e As eEntity) As Boolean
        ' Checks the type of the entity's EntityClass, not the entity itself, and always rejects
        ' hidden entities.
        If e.IsHidden OrElse Not GetType(IcBoundary).IsAssignableFrom(e.EntityClass.GetType) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Returns True when the layer is off, the reverse of FilterEntityVisible, which returns True
    ''' for shown entities.
    ''' </summary>
    Public Shared Function FilterEntityLayerHidden(e As eEntity) As Boolean
        Return e.Layer.IsOff
    End Function
    Public Shared Function FilterEntityAllowChangeLayer(e As eEntity) As Boolean
        Return e.EntityUIState.AllowChangeLayer
    End Function
    Public Shared Function FilterIeHoverHelp(e As eEntity) As Boolean
        If Not GetType(IeHoverHelp).IsAssignableFrom(e.GetType) Then Return False
        ' An entity qualifies only if it implements IeHoverHelp and its help text is not empty.
        Return CType(e, IeHoverHelp).HoverHelp <> ""
    End Function
    Public Shared Function FilterIePointList(e As eEntity) As Boolean
        Return GetType(IePointList).IsAssignableFrom(e.GetType)
    End Function
    Public Shared Function FilterIeShape(e As eEntity) As Boolean
        Return GetType(IeShape).IsAssignableFrom(e.GetType)
    End Function
    Public Shared Function FilterIeText(e As eEntity) As Boolean
        Dim lDataType As Type = e.GetType
        ' A leader is judged by HasText alone, whatever interfaces it implements; every other type
        ' by whether it implements IeText.
        If GetType(eLeader).IsAssignableFrom(lDataType) Then
            Return CType(e, eLeader).HasText
        Else
            Return GetType(IeText).IsAssignableFrom(lDataType)
        End If
    End Function
    Public Shared Function FilterEntitySelectable(e As eEntity) As Boolean
        Return e.IsSelectable
    End Function
    Public Shared Function FilterEntityUnlocked(e As eEntity) As Boolean
        Return Not e.IsLocked
    End Function
    Public Shared Function FilterEntityVisible(e As eEntity) As Boolean
        Return Not e.IsHidden
    End Function
    Public Shared Function FilterEntitySelected(e As eEntity) As Boolean
        Return e.IsSelected
    End Function
#End Region

#Region "Public Methods"
    Public Function CheckIfReadIsCanceled() As Boolean
        ' DoEvents lets the UI process pending messages during a long read; then any StatusChanged
        ' subscriber may set Cancel on the check-if-cancelled args to stop it.
        Application.DoEvents()
        Dim lEventArgs As StatusEventArgs = StatusEventArgs.GetCheckIfCanceledArgs
        OnStatusChanged(lEventArgs)
        If lEventArgs.Cancel Then Return True
        Return False
    End Function
#End Region

#Region "Friend Methods"
    Friend Sub DrawTo(entities As IEnumerable(Of eEntity), ByVal args As DrawArgs)
        Dim i As Integer = 0
        Dim lEntity As eEntity

        Dim enumerator As IEnumerator(Of eEntity) = Nothing

        ' The enumerator is walked by hand in Try/Finally, so it is disposed even when drawing an
        ' entity throws.
        Try
            enumerator = entities.GetEnumerator
            Do While enumerator.MoveNext
                lEntity = enumerator.Current
                eEntity.Draw(lEntity, args)
            Loop
        Finally
            If enumerator IsNot Nothing Then enumerator.Dispose()
        End Try

    End Sub
#End Region

#Region "Public Shared Methods"
    Public Shared Sub ExportSelectedAsMetafile(cp As CadPanel, path As String)
        ' Draw args join the Export and Unselected context flags with the panel's alternate-colour
        ' and background settings; the metafile holds the selected entities, framed by
        ' GetExportExtentsForSelection and in the lEMFType format.
        Dim lArgsSP1 As New DrawArgs(cp.CurrentEntityList,
                                     Nothing, Nothing, Nothing,
                                     DrawContextEnum.Export Or DrawContextEnum.Unselected,
                                     cp.lExportImageUsingAlternateColors, cp.lExportImageBackColor)
        CadPanelArea.SaveMetafile(path, cp.CurrentLayout, cp.SelectedEntities, GetExportExtentsForSelection(cp), cp.lEMFType, lArgsSP1)
    End Sub
#End Region

End Class
