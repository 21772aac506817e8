' A math-expression text box that floats three borderless, topmost forms around itself. A rendered
' preview of the expression sits above it, a panel showing the current function overload sits
' above the highlighted word, and a suggestion list sits below that word. Every popup and its
' child controls report focus changes back through NotifyGotFocus and NotifyLostFocus. Losing
' focus starts a one-shot 100 ms timer, and its handler hides the panels only if no part has
' regained focus by then, so moving focus between the box and a popup does not close them. Keys
' that reach a popup are forwarded to the text box's PreProcessMessage, except up/down, which
' cycle overloads or move the list selection. The popups and the timer are created in Init, so
' every member that touches them assumes Init has run.
#Region "Imports"

Imports System.Math
Imports System.Drawing.Drawing2D

#End Region

Namespace MathExpressions

    Public Class ExpressionTextBoxSugForms
        Inherits ExpressionTextBox

        Private lFunctionPanel As FunctionPanelClass
        ''' <summary>
        ''' True while the text box or any part of a popup holds focus. NotifyGotFocus and
        ''' NotifyLostFocus write it, and the timer handler reads it when the delay expires.
        ''' </summary>
        Private hasFocus As Boolean
        ''' <summary>
        ''' Screen location at which the popups were last repositioned by Refresh. It starts at
        ''' (0,0), so the first Refresh after the box leaves the origin repositions any visible
        ''' popup.
        ''' </summary>
        Private oldScreenLoc As PointF
        Private lPreviewPanel As ExpressionPreviewPanel
        Private lSuggestionListBox As SuggestionListBoxClass
        ''' <summary>
        ''' A System.Timers.Timer, so Elapsed is raised on a thread-pool thread rather than the UI
        ''' thread.
        ''' </summary>
        Private suggestionTimer As Timers.Timer

#Region "Public Overridden"

        'This control used in code
        Public Overrides ReadOnly Property FunctionPanel As IFunctionPanel
            Get
                Return lFunctionPanel
            End Get
        End Property

        'This control used in code
        Public Overrides ReadOnly Property PreviewPanel As IPreviewPanel
            Get
                Return lPreviewPanel
            End Get
        End Property

        Public Overrides Property RenderMode As TextRenderer.RenderModeEnum
            Get
                Return MyBase.RenderMode
            End Get
            Set(value As TextRenderer.RenderModeEnum)
                ' The base value is set first, because the check on the next line reads the
                ' property back through the getter.
                MyBase.RenderMode = value
                If RenderMode = TextRenderer.RenderModeEnum.AsMathExpressionPlain Then
                    'Show preview panel
                    If TextLength > 0 Then
                        lPreviewPanel.UpdatePosition()
                        ' Form.Show activates the popup, so Focus() takes keyboard focus back for
                        ' the text box.
                        lPreviewPanel.Show(Me)
                        Focus()
                    End If
                Else
                    'Hide preview panel
                    lPreviewPanel.Hide()
                End If
                'Resize also calls update, but only if shown
                If lFunctionPanel.Visible Then lFunctionPanel.UpdatePosition()
                ' A mode change can change the character layout, so each visible panel is
                ' realigned to it.
                If lSuggestionListBox.Visible Then lSuggestionListBox.UpdatePosition()
            End Set
        End Property

        Public Overrides ReadOnly Property SuggestionListBox As ISuggestionListBox
            Get
                Return lSuggestionListBox
            End Get
        End Property
#End Region

#Region "Construction"

        ''' <summary>Release resources</summary>
        ''' <param name="disposing"></param>
        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Each popup is disposed in its own Try, so a failure in one does not skip the others.
            ' Errors are only displayed when a debugger is attached and are otherwise swallowed.
            If disposing Then
                Try
                    lPreviewPanel.Dispose()
                Catch ex As Exception
                    If Debugger.IsAttached Then ExceptionDialog.Show(Me, ex, "An exception occurred while trying to dispose of the PreviewPanel.", "Unexpected Error")
                End Try
                Try
                    lSuggestionListBox.Dispose()
                Catch ex As Exception
                    If Debugger.IsAttached Then ExceptionDialog.Show(Me, ex, "An exception occurred while trying to dispose of the SuggestionListBox.", "Unexpected Error")
                End Try
                Try
                    lFunctionPanel.Dispose()
                Catch ex As Exception
                    If Debugger.IsAttached Then ExceptionDialog.Show(Me, ex, "An exception occurred while trying to dispose of the FunctionPanel.", "Unexpected Error")
                End Try
                ' The Elapsed handler is detached before the timer is disposed, so a later tick no
                ' longer calls HidePanels on this control.
                RemoveHandler suggestionTimer.Elapsed, AddressOf suggestionTmr_Elapsed
                suggestionTimer.Dispose()
                RemoveHandler lFunctionPanel.CurrentFunctionChanged, AddressOf FunctionPanel_CurrentFunctionChanged
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>Update the suggestion controls when a new function pattern is selected</summary>
        Private Sub FunctionPanel_CurrentFunctionChanged(sender As Object, e As System.EventArgs)
            ' Cycling overloads in the function panel rebuilds the suggestions unless the base
            ' class suppresses them. Any SetFunction call this leads to is ignored while the panel
            ' is raising the event, so the chosen overload is kept.
            If Not SuppressSuggestions Then UpdateSuggestions()
        End Sub

        ''' <summary>
        ''' Initialize postable components
        ''' </summary>
        Protected Overrides Sub Init(renderPlain As Boolean)
            ' Base initialisation runs first; the popups created below receive Me and read its
            ' state (font, text, layout) when positioned.
            MyBase.Init(renderPlain)

            ' Each popup keeps a reference to this text box so it can route focus and key messages
            ' back to it.
            lSuggestionListBox = New SuggestionListBoxClass(Me)
            lSuggestionListBox.Font = New Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            lSuggestionListBox.Name = "SuggestionListBox"

            lFunctionPanel = New FunctionPanelClass(Me)
            lFunctionPanel.Name = "FunctionPanel"

            lPreviewPanel = New ExpressionPreviewPanel(Me)

            'This is to ensure the Textbox does not remain highlighted when the focus moves to another control
            '(Focus checks don't seem to work in that case)
            suggestionTimer = New Timers.Timer
            ' 100 ms is the grace period between losing focus and hiding the panels. With
            ' AutoReset False, each Start produces at most one Elapsed.
            suggestionTimer.Interval = 100 '.1s
            suggestionTimer.AutoReset = False
            AddHandler suggestionTimer.Elapsed, AddressOf suggestionTmr_Elapsed

            ' Lets a click on the panel's prev/next buttons refresh the suggestion state.
            AddHandler lFunctionPanel.CurrentFunctionChanged, AddressOf FunctionPanel_CurrentFunctionChanged
        End Sub

        ''' <summary>
        ''' Default construction passes renderPlain = False to the base class.
        ''' </summary>
        Public Sub New()
            MyBase.New(False)
        End Sub

        Public Sub New(renderPlain As Boolean)
            MyBase.New(renderPlain)
        End Sub

#End Region

#Region "Focus"

        ' Handle transfers also
        ''' <summary>
        ''' Show suggestionlist and functionpanel
        ''' </summary>
        Private Sub NotifyGotFocus()

            'One of the array components of this compound textbox has the focus
            'Focus return is delayed by GotFocus so any weird flickering is not displayed
            suggestionTimer.Stop()
            ' The timer is stopped before the flag is set. When focus moves from the box to a
            ' popup, the box's LostFocus starts the timer and the popup's GotFocus stops it here.
            ' For example, clicking the suggestion list runs NotifyLostFocus then NotifyGotFocus,
            ' so the pending hide never fires.
            hasFocus = True

            'Show PreviewPanel only if in Plain expression mode, and the text length is not zero
            If RenderMode = TextRenderer.RenderModeEnum.AsMathExpressionPlain AndAlso TextLength > 0 Then
                'Don't show if already showing
                If Not lPreviewPanel.Visible Then
                    ' Positioning before Show means the form appears with its final bounds and
                    ' content instead of first flashing at its old size.
                    lPreviewPanel.UpdatePosition() 'Used to display background immediately
                    lPreviewPanel.Show(Me)
                End If
                'Don't update existing preview panel
            End If
            ' An already visible panel is left untouched; its content is refreshed through
            ' UpdateSuggestionPanelsInternal, not through focus changes.
            If HasFunction Then
                'Don't show if already showing
                If Not lFunctionPanel.Visible Then
                    lFunctionPanel.UpdatePosition() 'Used to display background immediately
                    lFunctionPanel.Show(Me) 'Paint
                End If
                'Don't update existing function panel
            End If
            ' Same pattern as the function panel: the list is shown only if hidden, and its items
            ' are not reloaded here.
            If HasSuggestion Then
                'Don't show if already showing
                If Not lSuggestionListBox.Visible Then
                    lSuggestionListBox.UpdatePosition() 'Used to display background immediately
                    lSuggestionListBox.Show(Me)
                End If
                'Don't update existing suggestion list
            End If
        End Sub

        ''' <summary>
        ''' Hide suggestionlist and functionpanel
        ''' </summary>
        Private Sub NotifyLostFocus()
            ' The flag is cleared at once, but hiding waits for the timer. If any part regains
            ' focus within 100 ms, the flag is True again when Elapsed checks it.
            hasFocus = False
            suggestionTimer.Start()
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
            ' Popup state is updated before base OnGotFocus raises GotFocus to subscribers.
            NotifyGotFocus()
            MyBase.OnGotFocus(e)
        End Sub

        Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
            ' The base handler runs first; then the delayed hide is scheduled.
            MyBase.OnLostFocus(e)
            NotifyLostFocus()
        End Sub

#End Region

#Region "On Events"

        Protected Overrides Sub OnTextChanged(ByVal e As TextChangeEventArgs)
            ' Runs only while the box itself has focus and is in plain-expression mode, because
            ' the preview shows only in that mode.
            MyBase.OnTextChanged(e)

            'Show PreviewPanel only if in Plain expression mode, and the text length is not zero
            If Focused AndAlso RenderMode = TextRenderer.RenderModeEnum.AsMathExpressionPlain Then
                If TextLength = 0 Then
                    ' Empty text hides the preview instead of drawing a 10 by 10 placeholder.
                    If lPreviewPanel.Visible Then lPreviewPanel.Hide()
                Else
                    ' A visible preview is redrawn and resized for the new text on each change.
                    lPreviewPanel.UpdatePosition()
                    If Not lPreviewPanel.Visible Then
                        ' Show activates the preview form, so focus is taken back. The preview is
                        ' then positioned again now that it is on screen.
                        lPreviewPanel.Show(Me)
                        Focus()
                        lPreviewPanel.UpdatePosition()
                    End If
                End If
            End If
        End Sub

#End Region

#Region "Refresh"

        ''' <summary>
        ''' The popups are separate top-level forms, so they do not move with the text box.
        ''' Comparing screen locations on each Refresh catches moves of the box inside nested
        ''' containers.
        ''' </summary>
        Public Overrides Sub Refresh()
            MyBase.Refresh()

            'Need to handle location updates on MDI child windows (including inside TabControls) -- Easier to perform check on Refresh()
            Dim loc As Point = PointToScreen(Location)
            ' Squared distance between the new and old screen points. Any whole-pixel move gives
            ' at least 1 > 0.1: (100,200) to (101,200) gives 1 and triggers repositioning, while
            ' an unchanged location gives 0 and skips it.
            If (loc.X - oldScreenLoc.X) ^ 2 + (loc.Y - oldScreenLoc.Y) ^ 2 > 0.1 Then
                ' Only visible popups are realigned; hidden ones are positioned when next shown.
                If lPreviewPanel.Visible Then lPreviewPanel.UpdatePosition()
                If lFunctionPanel.Visible Then lFunctionPanel.UpdatePosition()
                If lSuggestionListBox.Visible Then lSuggestionListBox.UpdatePosition()
                ' The new location is stored only when a move happened.
                oldScreenLoc = loc
            End If

        End Sub

#End Region

#Region "Hide/show"
        ''' <summary>
        ''' Runs on a thread-pool thread 100 ms after the last loss of focus. HidePanels is passed
        ''' through TryInvoke rather than called directly, and only when no part of the control has
        ''' regained focus.
        ''' </summary>
        Private Sub suggestionTmr_Elapsed(sender As Object, e As System.EventArgs)
            'Hide the panels unless one has the focus
            If Not hasFocus Then Me.TryInvoke(New IO1.GenericDelegate(AddressOf HidePanels))
        End Sub
#End Region

#Region "Suggestions"

        ''' <summary>
        ''' Update visibility/position of function and suggestion panels
        ''' </summary>
        Protected Overrides Sub UpdateSuggestionPanelsInternal()
            '  Panels take focus away (no text selection / rendering,prevents further WM_KEY events of textbox, ...)
            ' Suppressing TextChanged wont hurt and may help catch bugs
            ' Suppress KeyDown in RTB -- This case is handled by PreProcessMessage in this class

            If HasFunctionOrSuggestion Then

                ' The function panel and the suggestion list are shown or hidden independently,
                ' depending on what the current suggestion arguments contain.
                If HasFunction Then
                    ' Loads the overloads and resizes the panel before showing it. SetFunction
                    ' returns early while the panel is raising CurrentFunctionChanged from Cycle.
                    lFunctionPanel.SetFunction(CurrentSuggestionArgs)
                    If Not lFunctionPanel.Visible Then lFunctionPanel.Show(Me)
                Else
                    If lFunctionPanel.Visible Then lFunctionPanel.Hide()
                End If

                If HasSuggestion Then
                    ' Replaces the items, preselects the first one and repositions the list under
                    ' the highlighted word.
                    lSuggestionListBox.SetSuggestions(CurrentSuggestionArgs.Suggestions)
                    If Not lSuggestionListBox.Visible Then lSuggestionListBox.Show(Me)
                Else
                    If lSuggestionListBox.Visible Then lSuggestionListBox.Hide()
                    ' Items are cleared when the list hides, so SelectedSuggestion returns Nothing
                    ' until new suggestions arrive.
                    lSuggestionListBox.Clear()
                End If

                ' Showing a popup activates it, so focus is pulled back to the text box to keep
                ' typing there.
                Focus()
            Else
                ' Nothing to show: both popups are hidden, and list items are kept.
                If lFunctionPanel.Visible Then lFunctionPanel.Hide()
                If lSuggestionListBox.Visible Then lSuggestionListBox.Hide()
            End If
        End Sub

#End Region

#Region "wndproc"

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            Dim myMsg As WM_MessageEnum = m.Msg
            Select Case myMsg
                ' A double-click selects the currently highlighted word through
                ' SetSelectionInternal and is not passed on to the base class. The default
                ' handling runs only when either bound is -1, meaning no word is highlighted.
                Case WM_MessageEnum.LeftButtonDoubleClick
                    If highlightedWordStart = -1 OrElse highlightedWordLength = -1 Then
                        MyBase.WndProc(m)
                    Else
                        SetSelectionInternal(highlightedWordStart, highlightedWordLength)
                    End If
                Case Else
                    MyBase.WndProc(m)
            End Select
        End Sub

#End Region

#Region "Subclasses"

        ''' <summary>
        ''' Borderless, topmost, owned form that shows the expression rendered into an owner-drawn
        ''' panel and sits directly above the text box. Its own paint messages are dropped; all of
        ''' its drawing happens in UpdatePosition.
        ''' </summary>
        Public Class ExpressionPreviewPanel
            Inherits Form
            Implements IPreviewPanel

            Private tb As ExpressionTextBoxSugForms
            Private pnl As PanelOwnerDraw

            ''' <summary>
            ''' Shadows re-expose these Form members so they can implement the IPreviewPanel
            ''' interface members.
            ''' </summary>
            Public Shadows ReadOnly Property Right As Integer Implements IPreviewPanel.Right
                Get
                    Return MyBase.Right
                End Get
            End Property

            Public Shadows Property Visible As Boolean Implements IPreviewPanel.Visible
                Get
                    Return MyBase.Visible
                End Get
                Set(value As Boolean)
                    MyBase.Visible = value
                End Set
            End Property

            Public Overloads Sub Hide() Implements IPreviewPanel.Hide
                MyBase.Hide()
            End Sub

            Public Sub New(tb As ExpressionTextBoxSugForms)
                Me.tb = tb
                ' Initial 300 by 150 size only; UpdatePosition resizes the form to the laid-out
                ' expression.
                ClientSize = New Size(300, 150)
                FormBorderStyle = FormBorderStyle.None
                StartPosition = FormStartPosition.Manual
                ShowInTaskbar = False
                TopMost = True

                pnl = New PanelOwnerDraw
                pnl.Size = New Size(300, 150)
                Controls.Add(pnl)
                ' Focus changes on the inner panel are routed to the text box just like those of
                ' the form.
                AddHandler pnl.GotFocus, AddressOf pnl_GotFocus
                AddHandler pnl.LostFocus, AddressOf pnl_LostFocus
            End Sub

            'Handle transfers also
            'Prevent autohide on re-enter scroll
            Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
                ' Reports focus to the owning text box, so that clicking into the preview does not
                ' start the delayed hide.
                tb.NotifyGotFocus()
                MyBase.OnGotFocus(e)
            End Sub

            Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
                MyBase.OnLostFocus(e)
                ' Moving focus off the preview schedules the same delayed hide as the text box
                ' does.
                tb.NotifyLostFocus()
            End Sub

            Protected Overrides Sub OnMouseDown(e As System.Windows.Forms.MouseEventArgs)
                MyBase.OnMouseDown(e)

            End Sub

            'Handle mouse transfers onto and off the Panel
            Private Sub pnl_GotFocus(sender As Object, e As System.EventArgs)
                tb.NotifyGotFocus()
            End Sub

            Private Sub pnl_LostFocus(sender As Object, e As System.EventArgs)
                tb.NotifyLostFocus()
            End Sub

            Public Overrides Function PreProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements IPreviewPanel.PreProcessMessage
                ' Keys pressed while the preview has focus are handled as if typed into the text
                ' box.
                Return tb.PreProcessMessage(m)
            End Function

            Public Sub UpdatePosition() Implements IPreviewPanel.UpdatePosition

                ' The expression font is synced from the text box on every call, so font changes
                ' are reflected in the preview.
                tb.MathExpression.SetFont(tb.Font.FontFamily, tb.Font.Size)

                'Set form size to expression size
                tb.MathExpression.Layout(pnl.Graphics)
                Dim expSize As SizeF = tb.MathExpression.Size
                ' A zero dimension is replaced with 10, so an expression that lays out empty still
                ' gives a 10 by 10 form instead of a zero-sized one.
                If expSize.Width = 0.0F Then expSize.Width = 10
                If expSize.Height = 0.0F Then expSize.Height = 10

                ' The Single width and height are converted to whole pixels for SetBounds.
                pnl.SetBounds(0, 0, expSize.Width, expSize.Height)

                'Get expression
                pnl.Graphics.Clear(tb.BackColor)
                pnl.Graphics.TextRenderingHint = tb.Graphics.TextRenderingHint
                ' Drawing at a y of Ascent puts the baseline that far down, so the tallest glyphs
                ' start at the panel's top.
                tb.MathExpression.Draw(pnl.Graphics, New PointF(0, tb.MathExpression.Ascent), tb.ForeColor)

                Using borderPen As New Pen(Brushes.DarkGray)
                    ' Insetting by one pixel keeps the border inside the client area: a 120 by 40
                    ' panel gets a rectangle at (1,1) sized 118 by 38.
                    pnl.Graphics.DrawRectangle(borderPen, Rectangle.Inflate(pnl.ClientRectangle, -1, -1))
                End Using

                'Set form screen position
                Dim dLoc As Point = tb.PointToScreen(Nothing)
                ' Lifts the form by its own height so its bottom edge meets the box's top. With
                ' the origin at (400,300) and a 120 by 40 expression, the form goes to (400,260).
                dLoc.Y -= expSize.Height

                'Show the form
                Invalidate()
                SetBounds(dLoc.X, dLoc.Y, expSize.Width, expSize.Height)
                ' Refresh repaints the form after the bounds change.
                Refresh()
            End Sub

            Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
                Dim myMsg As WM_MessageEnum = m.Msg
                Select Case myMsg
                    ' EraseBkgnd, Paint and NCPaint are not passed on, so the form's default
                    ' painting does not run; what is shown comes from UpdatePosition drawing on
                    ' pnl.Graphics.
                    Case WM_MessageEnum.EraseBkgnd, WM_MessageEnum.Paint, WM_MessageEnum.NCPaint
                        'Suspended/unsuspended by Parent

                    Case WM_MessageEnum.MouseWheel
                        ' When PreProcessMouseWheelMsg does not handle the wheel message, the form
                        ' takes focus and processes the message itself.
                        If Not ControlExtensions.PreProcessMouseWheelMsg(Me, m) Then
                            Focus()
                            MyBase.WndProc(m)
                        End If
                    Case Else
                        MyBase.WndProc(m)
                End Select
            End Sub

        End Class

        Public Class XXX
            Implements IDisposable

            Private disposedValue As Boolean ' To detect redundant calls

            ' IDisposable
            Protected Overridable Sub Dispose(disposing As Boolean)
                If Not Me.disposedValue Then
                    If disposing Then
                    End If
                End If
                Me.disposedValue = True
            End Sub

            ' This code added by Visual Basic to correctly implement the disposable pattern.
            Public Sub Dispose() Implements IDisposable.Dispose
                ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
        End Class

        ''' <summary>
        ''' Borderless popup that shows a description of one overload of the function at the caret,
        ''' with an "i of n" label and prev/next buttons. SetFunction loads the overload list, Cycle
        ''' moves through it, and both end in UpdateCurrentFunction, which refreshes the controls
        ''' and the position.
        ''' </summary>
        Public Class FunctionPanelClass
            Inherits Form
            Implements IFunctionPanel

            ''' <summary>
            ''' Raised by Cycle after the shown overload changes, while ignoreSetFunction is True.
            ''' </summary>
            Public Event CurrentFunctionChanged As EventHandler Implements IFunctionPanel.CurrentFunctionChanged

            Private bNext As Windows.Forms.Button
            Private bPrev As Windows.Forms.Button
            Private lCurrentFunction As FunctionMetadata
            ''' <summary>
            ''' Argument position passed to GetDescription, so the description matches the argument
            ''' being typed.
            ''' </summary>
            Private currentFunctionArgIndex As Integer
            ''' <summary>
            ''' Index into currentFunctionList of the overload being shown; Cycle wraps it at both
            ''' ends.
            ''' </summary>
            Private currentFunctionIndex As Integer
            ''' <summary>
            ''' Starts empty; SetFunction passes it to GetOverloads on each call.
            ''' </summary>
            Private currentFunctionList As List(Of FunctionMetadata) = New List(Of FunctionMetadata)(New FunctionMetadata() {})
            ''' <summary>
            ''' True only while Cycle raises CurrentFunctionChanged, so SetFunction calls triggered
            ''' by handlers do not reset the index.
            ''' </summary>
            Private ignoreSetFunction As Boolean
            Private lblFunction As Windows.Forms.Label
            Private tb As ExpressionTextBoxSugForms
            Private tbFunc As FuncRenderer

            Public ReadOnly Property CurrentFunction As FunctionMetadata Implements IFunctionPanel.CurrentFunction
                Get
                    Return lCurrentFunction
                End Get
            End Property

            Public Shadows Property Visible As Boolean Implements IFunctionPanel.Visible
                Get
                    Return MyBase.Visible
                End Get
                Set(value As Boolean)
                    MyBase.Visible = value
                End Set
            End Property

            Private Sub bNext_Click(sender As System.Object, e As System.EventArgs)
                ' The next button moves down the list (index + 1).
                Cycle(False)
            End Sub

            Private Sub bPrev_Click(sender As System.Object, e As System.EventArgs)
                Cycle(True)
            End Sub

            ''' <summary>
            ''' Wraps around in both directions. With 3 overloads, up from index 0 gives 2 and down
            ''' from index 2 gives 0. The buttons are enabled, and the arrow keys handled, only when
            ''' there is more than one overload.
            ''' </summary>
            Private Sub Cycle(up As Boolean)
                If up Then
                    If currentFunctionIndex - 1 >= 0 Then
                        currentFunctionIndex -= 1
                    Else
                        currentFunctionIndex = currentFunctionList.Count - 1
                    End If
                Else 'down
                    If currentFunctionIndex + 1 < currentFunctionList.Count Then
                        currentFunctionIndex += 1
                    Else
                        currentFunctionIndex = 0
                    End If
                End If

                ' The labels and bounds are refreshed before listeners are told of the change.
                UpdateCurrentFunction()

                ' The flag brackets the event, so any SetFunction call made while handlers run
                ' returns early and the overload just chosen stays shown.
                ignoreSetFunction = True
                RaiseEvent CurrentFunctionChanged(Me, New EventArgs)
                ignoreSetFunction = False
            End Sub

            Public Overloads Sub Hide() Implements IFunctionPanel.Hide
                MyBase.Hide()
            End Sub

            'Initialize base form dockings
            'Can't use winforms Designer if inheriting from a subclass
            Private Sub InitializeComponent()

                'Create subcomponents
                bNext = New Button(tb)
                bPrev = New Button(tb)
                lblFunction = New Label

                ' 
                ' bNext
                ' 
                bNext.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
                bNext.Enabled = False
                bNext.Image = My.Resources.Icon08_SortDescending
                bNext.Location = New Point(280, 130)
                bNext.Name = "bNext"
                bNext.Size = New System.Drawing.Size(16, 16)
                bNext.TabIndex = 0
                ' 
                ' bPrev
                ' 
                bPrev.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
                bPrev.Enabled = False
                bPrev.Image = My.Resources.Icon08_SortAscending
                bPrev.Location = New Point(263, 130)
                bPrev.Name = "bPrev"
                bPrev.Size = New System.Drawing.Size(16, 16)
                bPrev.TabIndex = 1
                ' 
                ' lblFunction
                ' 
                lblFunction.Anchor = (CType(((AnchorStyles.Bottom Or AnchorStyles.Left) _
                            Or AnchorStyles.Right), AnchorStyles))
                lblFunction.Location = New Point(12, 130)
                lblFunction.Name = "lblFunction"
                lblFunction.Size = New Size(245, 16)
                lblFunction.TabIndex = 2
                lblFunction.Text = "Function 1 of 1"
                lblFunction.TextAlign = System.Drawing.ContentAlignment.MiddleRight
                ' 
                ' Form
                ' 
                Me.ClientSize = New Size(300, 150)

                Controls.Add(lblFunction)
                Controls.Add(bPrev)
                Controls.Add(bNext)

                FormBorderStyle = Windows.Forms.FormBorderStyle.None
                StartPosition = FormStartPosition.Manual
                ShowInTaskbar = False
                TopMost = True

            End Sub

            ''' <summary>
            ''' InitializeComponent runs first: it creates the buttons used below and sets the 300
            ''' by 150 client size that Width reflects on the AutoSizeWidth line.
            ''' </summary>
            Public Sub New(tb As ExpressionTextBoxSugForms)
                Me.tb = tb

                InitializeComponent()

                ' The description renderer also routes its focus and keys to the text box.
                Me.tbFunc = New FuncRenderer(Me.tb)
                tbFunc.Font = New Font("Courier New", 11)
                tbFunc.Anchor = AnchorStyles.Left Or AnchorStyles.Top
                tbFunc.Location = New Point(2, 2)
                tbFunc.AutoSize = True
                ' Width is 300 for this borderless form, so the description wraps at 290 pixels
                ' while its height follows the text.
                tbFunc.AutoSizeWidth = Width - 10
                Me.Controls.Add(Me.tbFunc)

                ' Button handlers are attached after the buttons exist, which InitializeComponent
                ' guarantees.
                AddHandler bNext.Click, AddressOf bNext_Click
                AddHandler bPrev.Click, AddressOf bPrev_Click
            End Sub

            'Handle transfers also
            'Prevent autohide on re-enter scroll
            Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
                ' Clicking into the panel reports focus to the text box, cancelling any pending
                ' hide.
                tb.NotifyGotFocus()
                MyBase.OnGotFocus(e)
            End Sub

            Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
                MyBase.OnLostFocus(e)
                ' Leaving the panel schedules the delayed hide.
                tb.NotifyLostFocus()
            End Sub

            ''' <summary>
            ''' The height changes with each overload, so the inset border is redrawn on every paint
            ''' to follow the current client area.
            ''' </summary>
            Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
                'Set border around variable-width client area
                MyBase.OnPaint(e)
                Using borderPen As New Pen(Brushes.DarkGray)
                    e.Graphics.DrawRectangle(borderPen, Rectangle.Inflate(ClientRectangle, -1, -1))
                End Using
            End Sub

            'Prevent mouse-click transfers off the Panel (the Select case mainly solves a deadlock problem)
            Public Overrides Function PreProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements IFunctionPanel.PreProcessMessage
                Dim myMsg As WM_MessageEnum = m.Msg

                ' Only KeyDown messages addressed to a window other than this form get the special
                ' handling; everything else, including the form's own messages, goes to the text
                ' box.
                If m.HWnd <> Handle AndAlso myMsg = WM_MessageEnum.KeyDown Then

                    'Redirect up/down keys to the textbox
                    Dim key As Keys = CType(CInt(m.WParam), Keys)
                    Select Case key
                        Case Keys.Up, Keys.Down
                            ' Up/down cycle overloads and are consumed only when there is more
                            ' than one. With a single overload, False lets the key be processed
                            ' normally.
                            If currentFunctionList.Count > 1 Then
                                Cycle(key = Keys.Up)
                                Return True
                            Else
                                Return False
                            End If

                        ' Other keys go through the base form's own preprocessing.
                        Case Else
                            'Pass through 
                            Return MyBase.PreProcessMessage(m)
                    End Select
                End If

                'Pass through to textbox (these messages are unintended)
                Return tb.PreProcessMessage(m)

            End Function

            Public Sub SetFunction(args As SuggestionsFoundArgs) Implements IFunctionPanel.SetFunction
                ' Ignored while Cycle is raising CurrentFunctionChanged.
                If ignoreSetFunction Then Exit Sub

                ' GetOverloads is given the function name, argument count and the shared list that
                ' UpdateCurrentFunction reads.
                FunctionManager.FunctionCollection.GetOverloads(args.FunctionName, args.FunctionArgCount, currentFunctionList)
                currentFunctionArgIndex = args.FunctionArgIndex

                'Search for a specific function to self-display
                If args.PreferredFunc Is Nothing OrElse Not currentFunctionList.Contains(args.PreferredFunc) Then
                    currentFunctionIndex = 0
                Else
                    currentFunctionIndex = currentFunctionList.IndexOf(args.PreferredFunc)
                End If

                UpdateCurrentFunction()
            End Sub

            Private Sub UpdateCurrentFunction()
                'Update visible controls and set size (this causes OnPaint to happen)
                lCurrentFunction = currentFunctionList(currentFunctionIndex)
                ' The description reflects which argument is currently being typed.
                tbFunc.Text = lCurrentFunction.GetDescription(currentFunctionArgIndex)
                ' Both buttons are enabled only when there is more than one overload, which keeps
                ' Cycle from running on an empty or single list.
                bNext.Enabled = currentFunctionList.Count > 1
                bPrev.Enabled = currentFunctionList.Count > 1
                ' Displays a 1-based position: index 1 of 3 overloads reads "2 of 3".
                lblFunction.Text = (currentFunctionIndex + 1).ToString & " of " & currentFunctionList.Count.ToString
                ' Reposition last, after the text change has updated the renderer's auto-sized
                ' height.
                UpdatePosition()
            End Sub

            Public Sub UpdatePosition() Implements IFunctionPanel.UpdatePosition
                'Get new size
                Dim tbFuncRect As RectangleF = tb.GetCharLayoutArea(Min(tb.highlightedWordStart, tb.TextLength))
                ' tbFunc.Height is read next, so its handle is created first through
                ' RequestCreateHandle if it does not exist yet.
                If Not tbFunc.IsHandleCreated Then tbFunc.RequestCreateHandle()
                ' The extra 24 pixels leave room for the bottom row holding the label and the
                ' 16-pixel buttons, which are anchored to the bottom. A 40-pixel description gives
                ' a 64-pixel panel.
                Dim panSize As Single = tbFunc.Height + 24

                'Set new location
                Dim dLoc As Point = tb.PointToScreen(New Point(CInt(tbFuncRect.X), 0))
                ' When the preview is showing, the panel moves to the preview's right edge so the
                ' two do not overlap.
                If tb.PreviewPanel.Visible Then dLoc.X = tb.PreviewPanel.Right
                ' Moves the panel up by its height so it sits on top of the box: with a box top at
                ' 300 and a 64-pixel panel, the panel's top goes to 236.
                dLoc.Y -= panSize

                Invalidate()
                ' Width is unchanged; only the position and the height are set.
                SetBounds(dLoc.X, dLoc.Y, Width, CInt(panSize))
                Refresh()
            End Sub

            Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
                Dim myMsg As WM_MessageEnum = m.Msg
                Select Case myMsg
                    Case WM_MessageEnum.MouseWheel
                        ' When PreProcessMouseWheelMsg does not handle the wheel message, the
                        ' panel takes focus and scrolls itself.
                        If Not ControlExtensions.PreProcessMouseWheelMsg(Me, m) Then
                            Focus()
                            MyBase.WndProc(m)
                        End If
                    Case Else
                        MyBase.WndProc(m)
                End Select
            End Sub

            ''' <summary>
            ''' Renders the overload description and routes its focus changes and key messages to
            ''' the owning text box.
            ''' </summary>
            Private Class FuncRenderer
                Inherits TextRendererMultilineControl

                'Trap mouse-click transfers to the Panel
                Private tb As ExpressionTextBoxSugForms

                Public Sub New(tb As ExpressionTextBoxSugForms)
                    Me.tb = tb
                End Sub

                'Prevent mouse-click transfers to the Panel
                Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
                    tb.NotifyGotFocus()
                    MyBase.OnGotFocus(e)
                End Sub

                Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
                    MyBase.OnLostFocus(e)
                    tb.NotifyLostFocus()
                End Sub

                'Prevent key transfers onto the Panel
                Public Overrides Function PreProcessMessage(ByRef msg As System.Windows.Forms.Message) As Boolean
                    ' Keys reaching the description renderer are handled by the text box instead.
                    Return tb.PreProcessMessage(msg)
                End Function

                ''' <summary>
                ''' Exposes the protected CreateHandle so UpdatePosition can create the handle
                ''' before reading Height.
                ''' </summary>
                Public Sub RequestCreateHandle()
                    'Extra access to protected member just for performance optimization
                    CreateHandle()
                End Sub
            End Class

            ''' <summary>
            ''' Prev/next button that reports focus changes to the text box and offers keyboard
            ''' messages to it first.
            ''' </summary>
            Private Class Button
                Inherits MainClassLibrary.Button

                Private tb As ExpressionTextBoxSugForms

                Public Sub New(tb As ExpressionTextBoxSugForms)
                    Me.tb = tb
                End Sub

                'Prevent mouse-click transfer off the Panel
                Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
                    tb.NotifyGotFocus()
                    MyBase.OnGotFocus(e)
                End Sub

                Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
                    MyBase.OnLostFocus(e)
                    tb.NotifyLostFocus()
                End Sub

                Public Overrides Function PreProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean
                    Select Case CType(m.Msg, WM_MessageEnum)
                        ' Keyboard messages are consumed if the text box handles them; otherwise
                        ' the button processes them normally. All other messages go straight to
                        ' the button.
                        Case WM_MessageEnum.KeyDown, WM_MessageEnum.KeyUp, WM_MessageEnum.Char, WM_MessageEnum.KeyLast
                            If tb.PreProcessMessage(m) Then Return True
                            Return MyBase.PreProcessMessage(m)
                        Case Else
                            Return MyBase.PreProcessMessage(m)
                    End Select
                End Function
            End Class

        End Class

        ''' <summary>
        ''' Borderless popup hosting an owner-drawn list of suggestions, placed below the text box
        ''' under the highlighted word.
        ''' </summary>
        Public Class SuggestionListBoxClass
            Inherits Form
            Implements ISuggestionListBox

            Private tb As ExpressionTextBoxSugForms
            Private lb As SuggestionListBoxInt

            Public ReadOnly Property SelectedSuggestion As EditingSuggestion Implements ISuggestionListBox.SelectedSuggestion
                Get
                    ' Returns Nothing when no item is selected, such as after Clear.
                    Return CType(lb.SelectedItem, EditingSuggestion)
                End Get
            End Property

            Public Shadows Property Visible As Boolean Implements ISuggestionListBox.Visible
                Get
                    Return MyBase.Visible
                End Get
                Set(value As Boolean)
                    MyBase.Visible = value
                End Set
            End Property

            Public Sub Clear() Implements ISuggestionListBox.Clear
                lb.Items.Clear()
            End Sub

            Public Overloads Sub Hide() Implements ISuggestionListBox.Hide
                MyBase.Hide()
            End Sub

            Public Sub New(tb As ExpressionTextBoxSugForms)
                Me.tb = tb

                FormBorderStyle = Windows.Forms.FormBorderStyle.None
                ShowInTaskbar = False
                TopMost = True

                ' The list fills the form. IntegralHeight False keeps the form height set by
                ' UpdatePosition from being rounded to whole rows.
                lb = New SuggestionListBoxInt(tb)
                lb.Dock = DockStyle.Fill
                lb.IntegralHeight = False
                lb.Width = 200
                Controls.Add(lb)

                StartPosition = FormStartPosition.Manual
            End Sub

            'Prevent transfer when clicking in listbox
            Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
                ' Clicking into the list reports focus to the text box, cancelling the delayed
                ' hide.
                tb.NotifyGotFocus()
                MyBase.OnGotFocus(e)
            End Sub

            Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
                MyBase.OnLostFocus(e)
                tb.NotifyLostFocus()
            End Sub

            Public Overrides Function PreProcessMessage(ByRef msg As System.Windows.Forms.Message) As Boolean Implements ISuggestionListBox.PreProcessMessage
                ' Key handling is done by the inner list, which forwards most keys to the text
                ' box.
                Return lb.PreProcessMessage(msg)
            End Function

            Public Sub SetSuggestions(suggestions() As EditingSuggestion) Implements ISuggestionListBox.SetSuggestions
                lb.Items.Clear()
                lb.Items.AddRange(suggestions)
                ' The first suggestion is preselected, so a suggestion is ready to insert at once.
                lb.SelectedIndex = 0
                UpdatePosition()
            End Sub

            Public Sub UpdatePosition() Implements ISuggestionListBox.UpdatePosition

                'Get char location
                Dim newLayoutCoords As RectangleF = tb.GetCharLayoutArea(Min(tb.highlightedWordStart, tb.TextLength))
                ' A Y of tb.Height puts the list's top at the text box's bottom edge.
                Dim newBoxLocScrn As Point = tb.PointToScreen(New Point(CInt(newLayoutCoords.Left), tb.Height))

                Invalidate()
                ' The height is one row more than the items, capped at 300. With 24-pixel rows, 5
                ' items give 144, while 20 items would give 504 and are capped to 300.
                SetBounds(newBoxLocScrn.X, newBoxLocScrn.Y, Width, Min(lb.ItemHeight * (lb.Items.Count + 1), 300))
                Refresh()
            End Sub

            Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
                Dim myMsg As WM_MessageEnum = m.Msg
                MyBase.WndProc(m)
            End Sub

            Private Class SuggestionListBoxInt
                Inherits ListBox

                Private tb As ExpressionTextBoxSugForms
                ''' <summary>
                ''' Shared by every OnDrawItem call: single line, left-aligned, vertically centred,
                ''' with an ellipsis when the text is too long.
                ''' </summary>
                Friend stringFormat As StringFormat

                'Handle all keys in preProcessMessage
                Protected Overrides Function IsInputKey(keyData As System.Windows.Forms.Keys) As Boolean
                    ' Treating Tab as an input key delivers it to the list as a key instead of the
                    ' form using it to move focus.
                    If keyData = Keys.Tab Then Return True
                    Return MyBase.IsInputKey(keyData)
                End Function

                Public Sub New(tb As ExpressionTextBoxSugForms)
                    Me.tb = tb

                    stringFormat = New StringFormat
                    stringFormat.FormatFlags = StringFormatFlags.NoWrap
                    stringFormat.Alignment = StringAlignment.Near
                    stringFormat.LineAlignment = StringAlignment.Center
                    stringFormat.Trimming = StringTrimming.EllipsisCharacter

                    Font = New Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                    ' Fixed owner drawing with ItemHeight 24 makes every row 24 pixels high and
                    ' drawn by OnDrawItem.
                    DrawMode = DrawMode.OwnerDrawFixed
                    Cursor = Cursors.Arrow
                    ItemHeight = 24
                End Sub

                Protected Overrides Sub OnDrawItem(e As System.Windows.Forms.DrawItemEventArgs)

                    ' Selected rows are filled with the back colour shifted by
                    ' Color1.ShiftLuminescence; other rows get the default background.
                    If (e.State And DrawItemState.Selected) <> 0 Then
                        'DrawBackground causes the highlighted selection to get mixed colours, but not in classic view :(
                        Using b As New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 20, -1))
                            e.Graphics.FillRectangle(b, e.Bounds)
                        End Using
                    Else
                        e.DrawBackground()
                    End If

                    If (e.State And DrawItemState.Focus) <> 0 Then
                        e.DrawFocusRectangle()
                    End If

                    ' Index is -1 when there is no item to draw, so only the background and focus
                    ' rectangle are painted.
                    If e.Index <> -1 Then

                        'Avoid exceptions when adding listbox items
                        If e.Index > Me.Items.Count - 1 Then Exit Sub

                        Dim element As EditingSuggestion = Me.Items(e.Index)

                        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
                        e.Graphics.SmoothingMode = SmoothingMode.HighQuality

                        Using textBrush As New SolidBrush(e.ForeColor)
                            ' Text is drawn across the whole row bounds with the shared format.
                            e.Graphics.DrawString(element.Text, e.Font, textBrush, e.Bounds, stringFormat)
                        End Using

                        'Draw the icon at the right, vertically centred
                        Dim iconLoc As Point = e.Bounds.Location
                        ' The icon sits 20 pixels in from the right edge. For a 24-pixel row and a
                        ' 16-pixel icon, (24 - 16) / 2 moves it down 4 pixels.
                        iconLoc.X = e.Bounds.Right - 20
                        iconLoc.Y += (e.Bounds.Height - element.Icon.Height) / 2
                        e.Graphics.DrawImage(element.Icon, iconLoc)

                    End If
                End Sub

                'Handles transfer and none allowed
                Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
                    ' List focus counts as control focus, so the panels stay visible.
                    tb.NotifyGotFocus()
                    MyBase.OnGotFocus(e)
                End Sub

                Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
                    MyBase.OnLostFocus(e)
                    tb.NotifyLostFocus()
                End Sub

                Protected Overrides Sub OnMouseDoubleClick(e As System.Windows.Forms.MouseEventArgs)
                    ' A double-click inserts the selected suggestion through the text box before
                    ' the base class raises the event.
                    tb.InsertSuggestion()
                    MyBase.OnMouseDoubleClick(e)
                End Sub

                'Pass back up/down key messages to the textbox
                Public Overrides Function PreProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean
                    Dim myMsg As WM_MessageEnum = m.Msg
                    ' Only KeyDown messages addressed to another window are intercepted;
                    ' everything else, and any other key, goes to the text box.
                    If m.HWnd <> Handle AndAlso myMsg = WM_MessageEnum.KeyDown Then

                        'Redirect up/down keys to the textbox 
                        Dim key As Keys = CType(CInt(m.WParam), Keys)
                        Select Case key

                            ' At the ends the key is consumed without moving: with 5 items and
                            ' index 4 selected, Down stays at 4. Otherwise the list takes focus
                            ' and replays the key into its own WndProc, so Down from index 2
                            ' selects 3.
                            Case Keys.Up, Keys.Down
                                'Check if at limit on textbox and pass through, otherwise handle it in WndProc
                                If key = Keys.Up AndAlso SelectedIndex = 0 Then
                                    Return True
                                ElseIf key = Keys.Down AndAlso SelectedIndex = Items.Count - 1 Then
                                    Return True
                                Else
                                    'Handle it itself in WndProc
                                    If Not Focused Then Focus()
                                    Dim mSim As New Message
                                    ' The copy carries the list's own handle, so the replayed key
                                    ' is processed as if it had been sent to the list.
                                    mSim.HWnd = New IntPtr(Handle.ToInt64)
                                    mSim.Msg = m.Msg
                                    mSim.LParam = m.LParam
                                    mSim.WParam = m.WParam
                                    WndProc(mSim)

                                    Return True
                                End If

                            Case Else
                                'Pass through
                                Return tb.PreProcessMessage(m)
                        End Select
                    Else 'Pass through
                        Return tb.PreProcessMessage(m)
                    End If
                End Function

                Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
                    Dim myMsg As WM_MessageEnum = m.Msg
                    Select Case myMsg

                        ' Keys that arrive at the list itself while it has focus are handled here.
                        Case WM_MessageEnum.KeyDown

                            Select Case CType(CInt(m.WParam), Keys)
                                Case Keys.Left, Keys.Right
                                    ' Left/right hand focus back to the text box and are not
                                    ' passed on, so the list's selection does not change.
                                    tb.Focus()
                                    'Index would be wrong if not popped up:
                                    'Make sure focus goes to textbox for the changed index

                                Case Keys.Up
                                    ' Up at the first row is offered to the text box and dropped
                                    ' if it handles it; otherwise the list processes it.
                                    If SelectedIndex = 0 AndAlso tb.PreProcessMessage(m) Then Exit Sub
                                    MyBase.WndProc(m)

                                Case Keys.Down
                                    ' Down at the last row is offered to the text box in the same
                                    ' way.
                                    If SelectedIndex = Items.Count - 1 AndAlso tb.PreProcessMessage(m) Then Exit Sub
                                    MyBase.WndProc(m)

                                Case Else
                                    ' Other keys go to the text box first; the list processes them
                                    ' only when the text box does not.
                                    If Not tb.PreProcessMessage(m) Then MyBase.WndProc(m)
                            End Select

                        Case Else
                            MyBase.WndProc(m)
                    End Select
                End Sub

            End Class

        End Class

#End Region

    End Class

End Namespace
