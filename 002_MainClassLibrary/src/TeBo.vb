' Implements a text-entry control on top of TextRendererMultilineControl: it turns Windows key and
' character messages into edits, cursor moves and selection changes, and keeps an undo/redo
' history of the change records it applies. Edits go through uiAddOrReplaceText or uiDeleteText,
' which build a TextChangeEventArgs and hand it to SetTextInternal; OnTextChanged then records or
' clears history. SetCursorIndexInternal is the single point that clamps and stores the cursor,
' scrolls it into view through EnsureCursorVisible and SetAnchor, and raises CursorIndexChanged. A
' System.Timers.Timer ticks on another thread to animate the cursor and the hidden-character
' popup, sharing its phase fields with the UI thread under cursorSyncObject and redrawing through
' Invoke. OnDrawTemp paints the cursor line and caches its end points, which vertical navigation
' and Shift+click read afterwards.
Imports System.ComponentModel
Imports System.Threading
Imports System.Timers

Public Class TeBo
    Inherits TextRendererMultilineControl

    ''' <summary>
    ''' Only read by IsInputKey, where it decides whether Tab combinations reach WndProc instead of
    ''' moving focus.
    ''' </summary>
    Private lAcceptsTab As Boolean
    Private lCursorIndex As Integer 'watch: CursorIndex should never set to -1. At the beginning it has value of 0
    ''' <summary>
    ''' Cursor colour; its RGB is chosen from the background luminance, and OnDrawTemp rewrites its
    ''' alpha on every paint to make the cursor blink.
    ''' </summary>
    Protected cursorPenBack As Pen = New Pen(Brushes.Black, 1)
    ''' <summary>
    ''' End points of the cursor line as last computed in OnDrawTemp; Up/Down use them as the
    ''' starting point, and Shift+click uses their midpoint as the selection anchor.
    ''' </summary>
    Private cursorPointBot As PointF
    Private cursorPointTop As PointF
    Private cursorPos As Single = 0.0F
    ''' <summary>
    ''' Step added per timer tick; its sign flips whenever the next value would leave 0..1.
    ''' </summary>
    Private cursorPosD As Single = 0.04F
    ''' <summary>
    ''' Guards cursorVisible and the animation phases, which the timer thread and the UI thread both
    ''' touch.
    ''' </summary>
    Private cursorSyncObject As New Object
    ''' <summary>
    ''' Ticks every 25 ms with AutoReset off; cursorTimer_Elapsed restarts it itself, so one tick is
    ''' never started before the previous redraw has finished.
    ''' </summary>
    Private cursorTimer As System.Timers.Timer
    Private cursorVisible As Boolean
    Private hasClearTextButton As Boolean
    ''' <summary>
    ''' Shared blink phase in 0..1, stepped by 0.03 per tick; OnDrawTemp maps it to the
    ''' hidden-character popup's alpha and to the cursor's alpha, so the two fade in opposition.
    ''' </summary>
    Private hChrOpacity As Single = 1.0F
    Private hChrOpacityD As Single = 0.03F
    ''' <summary>
    ''' Zero or less means no limit; a positive value caps both the text length and the cursor
    ''' index.
    ''' </summary>
    Private lMaxLength As Integer
    Private lPreProcessMessages As Boolean
    ''' <summary>
    ''' Created only while a prompt is set; it is drawn instead of the text when the text is empty.
    ''' </summary>
    Private promptRenderer As TextObject
    Private lReadOnly As Boolean
    ''' <summary>
    ''' Holds inverse change records made by Undo; any new user edit empties it.
    ''' </summary>
    Private redoStack As New Stack(Of TextChangeEventArgs)
    ''' <summary>
    ''' Horizontal offset added to the anchor when text does not wrap, giving horizontal scrolling
    ''' that follows the cursor.
    ''' </summary>
    Private shiftAnchorX As Single
    ''' <summary>
    ''' Toggled with Ctrl+H; when set, OnDrawTemp shows the characters at the cursor that the render
    ''' mode hides.
    ''' </summary>
    Private showHiddenChars As Boolean
    Public Sub New()
        MyBase.New()
        Me.TabStop = True
        MyBase.BackColor = Color.White
        MyBase.ForeColor = Color.Black
        BorderStyle = Windows.Forms.BorderStyle.Fixed3D

        ' Picks a light cursor on a dark background and a dark cursor on a light one: luminescence
        ' under 50 gives 90, otherwise 10; OnBackColorChanged repeats this rule.
        Dim luminance As Int32
        If Color1.GetLuminescence(MyBase.BackColor) < 50 Then
            luminance = 90
        Else
            luminance = 10
        End If

        cursorPenBack.Color = Color1.FromHSL(210, 100, luminance, 255)
        textObject.RenderMode = TextRenderer.RenderModeEnum.IgnoreSpecialChars

        ' The timer is created but not started here; OnGotFocus starts it and OnLostFocus stops
        ' it.
        cursorTimer = New System.Timers.Timer()
        cursorTimer.Interval = 25
        cursorTimer.AutoReset = False
        'updates the cursor and cursor hidden chars
        AddHandler cursorTimer.Elapsed, AddressOf cursorTimer_Elapsed
    End Sub
    ''' <summary>
    ''' Stops the timer and detaches its handler before disposing it, so no later tick calls Invoke
    ''' or Refresh on a control being torn down.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Me.cursorTimer.Stop()
        RemoveHandler cursorTimer.Elapsed, AddressOf cursorTimer_Elapsed
        Me.cursorTimer.Dispose()
        Me.cursorPenBack.Dispose()
        MyBase.Dispose(disposing)
    End Sub
    ''' <summary>
    ''' Set only while UndoInternal applies a change, so OnTextChanged does not record that change
    ''' as a new edit.
    ''' </summary>
    Private suppressUndo As Boolean
    ''' <summary>
    ''' Each user edit pushes its change record here; a Reset change clears this stack and the redo
    ''' stack.
    ''' </summary>
    Private undoStack As New Stack(Of TextChangeEventArgs)
    Private lWrapText As Boolean = True

    Public Event CursorIndexChanged As EventHandler

    ''' <summary>
    ''' Lets GetThreadSafeFocused pass itself to TryInvoke when called off the UI thread.
    ''' </summary>
    Private Delegate Function GetThreadSafeBooleanProperty() As Boolean

    Public Property AcceptsTab() As Boolean
        Get
            Return Me.lAcceptsTab
        End Get
        Set(ByVal value As Boolean)
            Me.lAcceptsTab = value
        End Set
    End Property

    ''' <summary>
    ''' Scrolling is refused in math-expression mode and for a single-line box that does not wrap,
    ''' since neither has content outside the visible line to scroll to.
    ''' </summary>
    <Browsable(False)>
    Protected Overrides ReadOnly Property AllowScroll() As Boolean
        Get
            If Me.RenderMode = TextRenderer.RenderModeEnum.AsMathExpression OrElse (Not Me.Multiline AndAlso Not Me.lWrapText) Then
                Return False
            End If
            Return True
        End Get
    End Property
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Always)>
    Public Overrides Property ButtonImage() As Image
        Get
            Return MyBase.ButtonImage
        End Get
        Set(ByVal value As Image)
            MyBase.ButtonImage = value
            ' Any explicitly assigned image stops acting as the clear button, so OnButtonMouseDown
            ' will no longer erase the text for it.
            Me.hasClearTextButton = False
        End Set
    End Property

    <Browsable(False)>
    Public Property CursorIndex() As Integer
        Get
            Return Me.lCursorIndex
        End Get
        Set(ByVal value As Integer)
            ' Values below 0 or above TextLength are silently ignored; a valid value collapses the
            ' selection there, e.g. with 5 characters, 5 moves to the end while 6 changes nothing.
            If value >= 0 Then
                If value <= Me.TextLength Then
                    Me.SetSelectionInternal(value, 0)
                End If
            End If
        End Set
    End Property

    Public Property MaxLength() As Integer
        Get
            Return Me.lMaxLength
        End Get
        Set(ByVal value As Integer)
            If value <> Me.lMaxLength Then
                Me.lMaxLength = value
                ' Shrinking the limit below the current length truncates the text as a Reset
                ' change, which also empties undo and redo; e.g. "abcdefgh" with MaxLength set to
                ' 5 becomes "abcde".
                If Me.lMaxLength > 0 AndAlso Me.TextLength > Me.lMaxLength Then
                    Me.SetTextInternal(TextChangeEventArgs.GetResetArgs(Me, Me.Text.Substring(0, Me.lMaxLength)), Me.TextLength, 0)
                    If Me.lCursorIndex > Me.lMaxLength Then
                        Me.SetCursorIndexInternal(Me.TextLength)
                    End If
                End If
            End If
        End Set
    End Property

    <Browsable(False)>
    Public Property PreProcessMessages() As Boolean
        Get
            Return Me.lPreProcessMessages
        End Get
        Set(ByVal value As Boolean)
            Me.lPreProcessMessages = value
        End Set
    End Property

    Public Property Prompt() As String
        Get
            If (Me.promptRenderer Is Nothing) Then
                Return ""
            End If
            Return Me.promptRenderer.Text
        End Get
        Set(ByVal value As String)
            ' Assigning an empty string drops the renderer so DrawInternal falls back to normal
            ' drawing; the renderer is built lazily on the first non-empty prompt.
            If value <> Me.Prompt Then
                If value = "" Then
                    Me.promptRenderer = Nothing
                Else
                    If Me.promptRenderer Is Nothing Then
                        ' The prompt uses an italic copy of the control font and the fore colour
                        ' at alpha 100; OnFontChanged and OnForeColorChanged keep both in step.
                        Me.promptRenderer = New TextObject(New TextStyle(FontManager.GetFont(Me.Font, FontStyle.Italic)))
                        Me.promptRenderer.AddMarginXY = True
                        Me.promptRenderer.TextStyle.ForeColor = Color.FromArgb(100, Me.ForeColor)
                    End If
                    Me.promptRenderer.Text = value
                End If
            End If
        End Set
    End Property

    Public Property [ReadOnly]() As Boolean
        Get
            Return Me.lReadOnly
        End Get
        Set(ByVal value As Boolean)
            Me.lReadOnly = value
        End Set
    End Property

    Public Property WrapText() As Boolean
        Get
            Return Me.lWrapText
        End Get
        Set(ByVal value As Boolean)
            If Me.lWrapText <> value Then
                Me.lWrapText = value
                ' Re-anchoring recomputes the layout width (full width when wrapping, 0 when not)
                ' and redraws.
                Me.SetAnchor()
            End If
        End Set
    End Property
    Public Shared Sub AddClearTextButton(ByVal tb As TeBo)
        ' The image must be set before the flag, because the ButtonImage setter clears
        ' hasClearTextButton.
        tb.ButtonImage = My.Resources.Icon13_X
        tb.hasClearTextButton = True
    End Sub
    Public Overrides Sub ClearSelection()
        ' Collapses the selection at the current cursor instead of at the selection start, so the
        ' cursor stays where it is.
        Me.SetSelectionInternal(Me.lCursorIndex, 0)
    End Sub
    ''' <summary>
    ''' Runs on a timer thread: it advances both animation phases under the lock, marshals the
    ''' redraw to the UI thread, then re-arms the one-shot timer.
    ''' </summary>
    Private Sub cursorTimer_Elapsed(ByVal sender As Object, ByVal e As EventArgs)
        'don't need to be updated/drawn if not visible
        SyncLock Me.cursorSyncObject
            ' Nothing advances while the control is unfocused, so the phases resume from where
            ' they stopped.
            If Not Me.cursorVisible Then
                Exit Sub
            End If
            ' The phase bounces between 0 and 1: the step is reversed before being applied
            ' whenever it would overshoot.
            Dim newPos As Single = Me.cursorPos + Me.cursorPosD
            If newPos < 0.0F OrElse newPos > 1.0F Then
                Me.cursorPosD *= -1
            End If
            Me.cursorPos += Me.cursorPosD

            'hidden chars opacity
            Dim newOpacity As Single = Me.hChrOpacity + Me.hChrOpacityD
            ' E.g. starting at 1.0 with step 0.03, 1.03 would exceed 1, so the step becomes -0.03
            ' and the opacity drops to 0.97; about 33 ticks (roughly 0.8 s) take it down to 0.
            If newOpacity < 0.0F OrElse newOpacity > 1.0F Then
                Me.hChrOpacityD *= -1
            End If
            Me.hChrOpacity += Me.hChrOpacityD
        End SyncLock


        ' While the base class is drawing its buffer the refresh is skipped; the timer is still
        ' restarted, so the next tick tries again.
        If Not Me.isDrawingBuffer Then
            Me.Invoke(New IO1.GenericDelegate(AddressOf Me.Refresh))
        End If
        Me.cursorTimer.Start()
    End Sub
    ''' <summary>
    ''' Replaces the base drawing with the prompt whenever the text is empty and a prompt exists;
    ''' otherwise defers to the base with its own refresh suppressed and refreshes here once.
    ''' </summary>
    Protected Overrides Sub DrawInternal(Optional ByVal suppressRefresh As Boolean = False)
        ' Without a window handle there is nothing to draw into yet; SetAnchor also checks this
        ' before drawing.
        If Not Me.IsHandleCreated Then
            Return
        End If
        If Me.Text = "" AndAlso Me.promptRenderer IsNot Nothing Then
            ' A transparent back colour cannot serve as the clearing colour, so white is used for
            ' the prompt background.
            If Me.BackColor = Color.Transparent Then
                Me.textObject.TextStyle.BackColor = Color.White
            Else
                Me.textObject.TextStyle.BackColor = Me.BackColor
            End If
            With Me.Graphics
                .Clear(Me.textObject.TextStyle.BackColor) 'this RECTANGLE ERASER is unfortunately necessary if your user select a shorter text when prompt is displayed

                ' The clip is saved and restored so restricting the prompt to LayoutBounds does
                ' not clip the button drawn after it.
                Dim state As System.Drawing.Drawing2D.GraphicsState = .Save
                .SetClip(Me.LayoutBounds)
                Me.promptRenderer.Draw(Me.Graphics)
                .Restore(state)
                ' Clearing the whole surface erased the button, so its area is filled and its
                ' image drawn again over the prompt.
                If Me.HasButton Then
                    .FillRectangle(Me.textObject.TextStyle.BackBrush, Rectangle.Round(Me.buttonBounds))
                    .DrawImage(Me.ButtonImage, Me.buttonBounds)
                End If
            End With
        Else
            MyBase.DrawInternal(True)
        End If
        If Not suppressRefresh Then
            Me.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Scrolls vertically through the scroll bar and horizontally through shiftAnchorX just far
    ''' enough that the character area at charIndex lies inside LayoutBounds, then re-anchors only
    ''' if anything moved.
    ''' </summary>
    Private Sub EnsureCursorVisible(ByVal charIndex As Integer)
        ' Character positions are only meaningful after layout; before that the method does
        ' nothing rather than scroll to stale coordinates.
        If Not Me.textObject.IsLayoutUpdated Then
            Exit Sub
        End If
        If Me.RenderMode = TextRenderer.RenderModeEnum.AsMathExpression Then
            Exit Sub
        End If
        Dim needRefreshAnchor As Boolean
        ' The layout area at the index is used instead of the exact character area; it is cheaper
        ' and good enough to decide scrolling.
        Dim cursorArea As RectangleF = TextRenderer.GetLayoutAreaAtCharIndex(Me.textRenderer, charIndex) 'this actual useful layout area = char area, but for optimization we skip GetCharArea
        Dim textRect As RectangleF = Me.LayoutBounds

        If Me.lWrapText OrElse Me.Multiline Then

            ' topPos is the cursor top as it would be with no scrolling, obtained by adding back
            ' the current scroll value.
            Dim topPos As Single = cursorArea.Top + Me.scrollBar.Value
            Dim scroll As Single
            ' Example: layout top 2, cursor top -18, scroll 40 gives topPos 22, scroll -20 and a
            ' new scroll value of 20, so after re-anchoring the cursor top sits at 22 - 20 = 2;
            ' below the bottom, e.g. bottom 100, cursor 100..115, scroll 0, the value becomes 15.
            If textRect.Top > cursorArea.Top Then
                scroll = textRect.Top - topPos
                needRefreshAnchor = True
            ElseIf textRect.Bottom < cursorArea.Bottom Then
                scroll = textRect.Bottom - cursorArea.Height - topPos 'scroll up
                needRefreshAnchor = True
            End If
            If needRefreshAnchor Then
                ' The scroll bar stores a positive offset while scroll holds the opposite sign,
                ' hence the negation; CInt rounds it to whole units.
                Me.scrollBar.Value = -CInt(scroll)
            End If
        End If
        ' Horizontal following applies only without wrapping; with wrapping every line already
        ' fits the layout width.
        If Not Me.lWrapText Then

            ' relAnchorX is the cursor left edge with the current horizontal shift removed.
            Dim relAnchorX As Single = cursorArea.Left - Me.shiftAnchorX
            ' Example: layout left 2, cursor left -10 with shift -30 gives relAnchorX 20 and a new
            ' shift of -18, putting the cursor at 20 - 18 = 2; the right edge is handled the same
            ' way using the cursor width.
            If textRect.Left > cursorArea.Left Then
                Me.shiftAnchorX = textRect.Left - relAnchorX
                needRefreshAnchor = True
            ElseIf textRect.Right < cursorArea.Right Then
                Me.shiftAnchorX = textRect.Right - cursorArea.Width - relAnchorX
                needRefreshAnchor = True
            End If
        End If
        If needRefreshAnchor Then
            Me.SetAnchor()
        End If
    End Sub

    ''' <summary>
    ''' Reads Focused on the UI thread: off that thread it calls itself again through TryInvoke and
    ''' returns the boolean that comes back.
    ''' </summary>
    Private Function GetThreadSafeFocused() As Boolean
        If Me.InvokeRequired Then
            Return CBool(Me.TryInvoke(New TeBo.GetThreadSafeBooleanProperty(AddressOf Me.GetThreadSafeFocused)))
        End If
        Return Me.Focused
    End Function

    ''' <summary>
    ''' Declares which keys WndProc must receive as KeyDown instead of letting the form use them for
    ''' focus navigation or default buttons.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal k As Keys) As Boolean
        Select Case k
            ' Tab with any mix of Ctrl and Shift is claimed only when AcceptsTab is set; otherwise
            ' it keeps moving focus.
            Case Keys.Tab, Keys.Tab Or Keys.Control, Keys.Tab Or Keys.Shift, Keys.Tab Or Keys.Shift Or Keys.Control
                Return Me.lAcceptsTab
            ' Plain Return becomes input only in multiline mode, where WndProc inserts a line
            ' break.
            Case Keys.Return
                Return Me.Multiline
        End Select
        ' Arrows, PageDown (Next) and PageUp (Prior) are claimed alone and with Ctrl, Shift or
        ' both, so word jumps and Shift-selection reach WndProc.
        Dim patt As Keys() = {Keys.Up, Keys.Down, Keys.Left, Keys.Right, Keys.Next, Keys.Prior}
        For Each k0 As Keys In patt
            If (k = k0 OrElse k = (Keys.Control Or k0) OrElse k = (Keys.Shift Or k0) OrElse k = (Keys.Control Or Keys.Shift Or k0)) Then
                Return True
            End If
        Next
        Return MyBase.IsInputKey(k)
    End Function

    ''' <summary>
    ''' Typed characters are claimed as input, so the form does not take them as menu mnemonics
    ''' (Mono's MenuStrip does so without Alt).
    ''' </summary>
    Protected Overrides Function IsInputChar(ByVal charCode As Char) As Boolean
        ' Returning True for every character keeps the form from treating any of them as a
        ' mnemonic.
        Return True
    End Function

    Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
        Dim luminance As Int32
        ' Same rule as in the constructor: a dark background gives a light blue cursor and vice
        ' versa, keeping the cursor readable after a colour change.
        If Color1.GetLuminescence(Me.BackColor) < 50 Then
            luminance = 90
        Else
            luminance = 10
        End If

        Me.cursorPenBack.Color = Color1.FromHSL(210, 100, luminance, 255)
        MyBase.OnBackColorChanged(e)
    End Sub

    Protected Overrides Sub OnButtonMouseDown(ByVal e As MouseEventArgs)
        ' Only the built-in clear button empties the text; any other button image just passes the
        ' click on to the base.
        If Me.hasClearTextButton Then
            Me.Text = ""
        End If
        MyBase.OnButtonMouseDown(e)
    End Sub

    Protected Overridable Sub OnCursorIndexChanged(ByVal e As EventArgs)
        RaiseEvent CursorIndexChanged(Me, e)
    End Sub


    ''' <summary>
    ''' Paints the cursor line over the buffered text and, when hidden characters are shown, a
    ''' fading box that lists them next to the cursor; the cursor end points computed here are
    ''' stored for later navigation.
    ''' </summary>
    Protected Overrides Sub OnDrawTemp(ByVal e As PanelOwnerDrawDoubleBuffered.DrawTempEventArgs)
        MyBase.OnDrawTemp(e)
        With e.Graphics
            If Me.cursorVisible Then
                ' The cursor line is recomputed on every paint, so cursorPointBot and
                ' cursorPointTop always match the last drawn layout.
                TextRenderer.GetCursorLine(Me.textRenderer, Me.lCursorIndex, Me.cursorPointBot, Me.cursorPointTop)
                ' At phase 0 (just after the cursor moved) the popup is not drawn; it fades in as
                ' the timer raises the phase.
                If Me.showHiddenChars AndAlso Me.textRenderer.IsLayoutSaved AndAlso Me.hChrOpacity > 0.0F Then
                    Dim hiddenChars As String = Nothing
                    Dim hiddenCharsRect As RectangleF
                    If TextRenderer.GetHiddenChars(Me.textRenderer, Me.lCursorIndex, cursorPointTop, hiddenChars, hiddenCharsRect) Then
                        With e.Graphics
                            .TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
                            ' Alpha = 240·sin²(phase·π/2): phase 1 gives 240, 0.5 gives 120, 0
                            ' gives 0.
                            Dim transparency As Byte = CByte(240 * Math.Pow(Math.Sin(Me.hChrOpacity * Math.PI / 2), 2))
                            Dim backgroundBrush As SolidBrush = New SolidBrush(Color.FromArgb(transparency, Me.BackColor))

                            Dim hiddenCharsBrush As SolidBrush = New SolidBrush(Color.FromArgb(transparency, Me.ForeColor))
                            Dim hiddenCharsPen As Pen = New Pen(Color.FromArgb(transparency, Me.selectionBrush.Color))
                            ' The frame is inflated by 10% of the text height on each side, e.g. a
                            ' 20-pixel-high rectangle gains 2 pixels all round.
                            Dim hiddenCharsOffset As Single = hiddenCharsRect.Height * 0.1
                            Dim hiddenCharsFrame As RectangleF = RectangleF.Inflate(hiddenCharsRect, hiddenCharsOffset, hiddenCharsOffset)

                            'If only last line is visible (common typing case) so don't let hidden char bounds to hidden beyond the textBox bounds
                            If Not Me.scrollBar.IsActive Then
                                ' Without an active scroll bar the popup is shifted vertically
                                ' into LayoutBounds; e.g. bounds bottom 50 and frame bottom 58
                                ' give -8, moving both the text and the frame up 8 pixels.
                                Dim diffFromExpected As Single = 0.0F
                                If LayoutBounds.Bottom < hiddenCharsFrame.Bottom Then
                                    diffFromExpected = LayoutBounds.Bottom - hiddenCharsFrame.Bottom
                                ElseIf LayoutBounds.Top > hiddenCharsFrame.Top Then
                                    diffFromExpected = LayoutBounds.Top - hiddenCharsFrame.Top
                                End If
                                hiddenCharsRect.Y += diffFromExpected
                                hiddenCharsFrame.Y += diffFromExpected
                            End If
                            .FillRectangle(backgroundBrush, hiddenCharsFrame)
                            .DrawRectangle(hiddenCharsPen, hiddenCharsFrame.X, hiddenCharsFrame.Y, hiddenCharsFrame.Width, hiddenCharsFrame.Height)
                            .DrawString(hiddenChars, Me.Font, hiddenCharsBrush, hiddenCharsRect.Location, TextRenderer.stringFormat)
                            ' The brushes and pen are created on every paint, so they are disposed
                            ' here each time.
                            backgroundBrush.Dispose()
                            hiddenCharsBrush.Dispose()
                            hiddenCharsPen.Dispose()
                        End With
                    End If
                End If
                ' Cursor alpha = 255·cos²(phase·π): fully opaque at phase 0 and 1 and invisible at
                ' 0.5, so the cursor blinks twice per fade cycle of the popup.
                Me.cursorPenBack.Color = Color.FromArgb(CInt(255 * Math.Pow(Math.Cos(Me.hChrOpacity * Math.PI), 2)), Me.cursorPenBack.Color)
                .DrawLine(Me.cursorPenBack, Me.cursorPointBot, Me.cursorPointTop)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The prompt keeps its own italic font, so it is rebuilt from the new font and re-anchored to
    ''' match the new metrics.
    ''' </summary>
    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
        If Me.promptRenderer IsNot Nothing Then
            Me.promptRenderer.TextStyle.Font = FontManager.GetFont(Me.Font, FontStyle.Italic)
            Me.SetAnchor()
        End If
        MyBase.OnFontChanged(e)
    End Sub

    Protected Overrides Sub OnForeColorChanged(ByVal e As EventArgs)
        If Me.promptRenderer IsNot Nothing Then
            Me.promptRenderer.TextStyle.ForeColor = Color.FromArgb(100, Me.ForeColor)
        End If
        MyBase.OnForeColorChanged(e)
    End Sub

    ''' <summary>
    ''' Makes the cursor visible and starts its animation; the flag is set under the lock because
    ''' the timer thread reads it.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        SyncLock cursorSyncObject
            Me.cursorVisible = True
        End SyncLock

        ' With a selection the whole buffer is redrawn, since the selection painting depends on
        ' focus; without one a plain refresh is enough to show the cursor.
        If Me.SelectionLength > 0 Then
            Me.DrawInternal(False)
        Else
            Me.Refresh()
        End If
        ' Starting the timer after the flag is set means the first tick already sees a visible
        ' cursor.
        Me.cursorTimer.Start()
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        ' The timer is stopped before the cursor is hidden, so no tick redraws it in between.
        Me.cursorTimer.Stop()
        SyncLock Me.cursorSyncObject
            Me.cursorVisible = False
        End SyncLock

        If Me.SelectionLength > 0 Then
            Me.DrawInternal(False)
        Else
            Me.Refresh()
        End If
        MyBase.OnLostFocus(e)
    End Sub

    ''' <summary>
    ''' After the base double-click handling, the cursor is placed at the end of the resulting
    ''' selection.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        Me.SetCursorIndexInternal(Me.SelectionEnd)
    End Sub

    ''' <summary>
    ''' Moves the cursor to the clicked character; with Shift held, the existing cursor position
    ''' becomes the fixed end of the selection that the click or drag extends.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If (Not Me.isTracking) Then
            Exit Sub
        End If
        ' The anchor is the midpoint of the last drawn cursor line, e.g. bottom (10,30) and top
        ' (10,14) give (10,22), and the tracking rectangle is rebuilt between that point and the
        ' click.
        If Me.lCursorIndex >= 0 AndAlso My.Computer.Keyboard.ShiftKeyDown Then
            Me.trackingBasePoint.X = (Me.cursorPointBot.X + Me.cursorPointTop.X) / 2
            Me.trackingBasePoint.Y = (Me.cursorPointBot.Y + Me.cursorPointTop.Y) / 2
            Me.trackingBaseCharIndex = Me.lCursorIndex
            Me.trackingRect.X = Math.Min(Me.trackingBasePoint.X, Me.trackingToPoint.X)
            Me.trackingRect.Y = Math.Min(Me.trackingBasePoint.Y, Me.trackingToPoint.Y)
            Me.trackingRect.Width = Math.Abs(Me.trackingBasePoint.X - Me.trackingToPoint.X)
            Me.trackingRect.Height = Math.Abs(Me.trackingBasePoint.Y - Me.trackingToPoint.Y)
            DrawInternal(False)
        End If

        Dim hitResult As Boolean = False
        ' GetCharIndexAtPoint maps the click position to a character index, and the cursor is then
        ' scrolled into view.
        Me.SetCursorIndexInternal(CInt(TextRenderer.GetCharIndexAtPoint(Me.textRenderer, Me.trackingToPoint, True, hitResult)))
        Me.EnsureCursorVisible(Me.lCursorIndex)
    End Sub

    ''' <summary>
    ''' While dragging, the cursor follows the character under the mouse and the view scrolls with
    ''' it; nothing happens if the character is unchanged.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Me.isTracking Then
            Dim charIndexAtPoint As Integer = CInt(Me.trackingToCharIndex)
            If Me.lCursorIndex <> charIndexAtPoint Then
                Me.SetCursorIndexInternal(charIndexAtPoint)
                Me.EnsureCursorVisible(Me.lCursorIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A new size changes LayoutBounds, so the cursor may now be outside them and is scrolled back
    ''' into view.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        Me.EnsureCursorVisible(Me.lCursorIndex)
    End Sub

    ''' <summary>
    ''' When the selection is empty, the cursor follows its start; with a non-empty selection the
    ''' cursor index is left as it is.
    ''' </summary>
    Protected Overrides Sub OnSelectionChanged(ByVal e As EventArgs)
        If Me.SelectionLength = 0 Then
            Me.SetCursorIndexInternal(Me.SelectionStart)
        End If
        MyBase.OnSelectionChanged(e)
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As TextChangeEventArgs)
        ' A Reset change (such as MaxLength truncation) invalidates all recorded changes, so both
        ' histories are emptied.
        If e.ChangeType = TextChangeEventArgs.ChangeTypeEnum.Reset Then
            Me.undoStack.Clear()
            Me.redoStack.Clear()
        ElseIf Not Me.suppressUndo Then
            ' A new user edit makes the redo history meaningless, so redo is cleared whenever one
            ' is recorded.
            Me.undoStack.Push(e)
            Me.redoStack.Clear()
        End If
        MyBase.OnTextChanged(e)
    End Sub

    ''' <summary>
    ''' Intercepts messages before dispatch; returning True marks a message as handled so it is not
    ''' dispatched any further.
    ''' </summary>
    Public Overrides Function PreProcessMessage(ByRef m As Message) As Boolean
        If (Me.IsDisposed OrElse Me.Disposing OrElse Not Me.IsHandleCreated) Then Return False
        ' Mouse-wheel messages are always reported as handled here, whatever the other settings
        ' are.
        Select Case CType(m.Msg, WM_MessageEnum)
            Case WM_MessageEnum.MouseWheel
                Return True
        End Select
        ' Unless PreProcessMessages is set, everything else takes the normal path.
        If (Not Me.lPreProcessMessages) Then
            Return MyBase.PreProcessMessage(m)
        End If
        ' Key and character messages are offered to the parent first; if it handles them, this
        ' control does not see them.
        If m.Msg = WM_MessageEnum.KeyDown OrElse m.Msg = WM_MessageEnum.KeyUp OrElse m.Msg = WM_MessageEnum.Char Then
            If Me.Parent IsNot Nothing AndAlso Me.Parent.PreProcessMessage(m) Then
                Return True
            End If
        End If
        ' The disposal check is repeated because the parent's preprocessing ran arbitrary code in
        ' between.
        If (Me.IsDisposed OrElse Me.Disposing OrElse Not Me.IsHandleCreated) Then Return False
        Select Case CType(m.Msg, WM_MessageEnum)
            ' A SetFocus message focuses this control if needed and is then reported as handled.
            Case WM_MessageEnum.SetFocus
                If Not Me.Focused Then
                    Me.Focus()
                    Return True
                End If
            Case Else
                ' Keystrokes addressed to another window are redirected: the control takes focus
                ' and a copy of the message retargeted at its own handle goes straight through
                ' WndProc.
                If (m.HWnd <> Me.Handle) AndAlso (m.Msg = WM_MessageEnum.KeyDown OrElse m.Msg = WM_MessageEnum.Char OrElse m.Msg = WM_MessageEnum.KeyUp) Then
                    Dim wParam As Keys = CType(CInt(m.WParam), Keys)
                    Select Case wParam 'add filtered keys here
                        Case Else
                            If Not Me.Focused Then
                                Me.Focus()
                            End If
                            ' Only the target handle changes; the message code and both parameters
                            ' are copied unchanged.
                            Dim msgCopy As New Message With {
                                .HWnd = CType(Me.Handle.ToInt64, IntPtr),
                                .Msg = m.Msg,
                                .LParam = m.LParam,
                                .WParam = m.WParam
                                }
                            Me.WndProc(msgCopy)
                            Return True
                    End Select
                ElseIf m.Msg = WM_MessageEnum.KeyDown Then
                    ' Keys addressed to this control itself are checked for shortcuts that must
                    ' act before normal dispatch.
                    Dim wParam As Keys = CType(CInt(m.WParam), Keys)
                    Select Case wParam 'add filtered keys here
                        ' Ctrl+P switches between IgnoreSpecialChars and Default render modes; any
                        ' other render mode also switches to IgnoreSpecialChars.
                        Case Keys.P
                            If (Control.ModifierKeys And Keys.Control) <> 0 Then
                                If Me.RenderMode = TextRenderer.RenderModeEnum.IgnoreSpecialChars Then
                                    Me.RenderMode = TextRenderer.RenderModeEnum.Default
                                Else
                                    Me.RenderMode = TextRenderer.RenderModeEnum.IgnoreSpecialChars
                                End If
                                Return True
                            End If
                    End Select
                End If
        End Select
        Return MyBase.PreProcessMessage(m)
    End Function

    ''' <summary>
    ''' Uses the same routine as Undo with the stacks swapped, so a redone change's inverse goes
    ''' back onto the undo stack.
    ''' </summary>
    Public Sub Redo()
        Me.UndoInternal(Me.redoStack, Me.undoStack)
    End Sub
    ''' <summary>
    ''' Builds a change record for inserting or replacing text at start and applies it with an empty
    ''' selection placed from the end of the added range, then moves the cursor to the new selection
    ''' start.
    ''' </summary>
    Protected Sub ReplaceText(ByVal txt As String, ByVal start As Integer, ByVal length As Integer)
        ' The text is passed through PreProcessText before the change record is built.
        Me.PreProcessText(txt)

        Dim newTextEventArgs As TextChangeEventArgs
        ' A zero length is recorded as a pure insertion; otherwise the replaced characters are
        ' captured from the renderer so Undo can restore them.
        If length = 0 Then
            newTextEventArgs = TextChangeEventArgs.GetAddedArgs(txt, New CharacterRange(start, txt.Length), Me.SelectedCharRange)
        Else
            newTextEventArgs = TextChangeEventArgs.GetReplacedArgs(txt, TextRenderer.Substring(Me.textRenderer, start, length), New CharacterRange(start, txt.Length), New CharacterRange(start, length), Me.SelectedCharRange)
        End If
        ' The new selection starts at CharsAdded.EndIndex + 1 with length 0, and the current
        ' selection is stored in the record for Undo.
        Me.SetTextInternal(newTextEventArgs, newTextEventArgs.CharsAdded.EndIndex + 1, 0)
        Me.SetCursorIndexInternal(Me.SelectionStart)
    End Sub
    Public Sub ReplaceSelected(ByVal txt As String, Optional ByVal selectNew As Boolean = False)
        ' The start is saved first because the replacement collapses the selection; with selectNew
        ' the inserted text is then selected, e.g. "xy" at index 4 selects 4..5.
        Dim selIdx As Integer = Me.SelectionStart
        Me.uiAddOrReplaceText(txt)
        If selectNew Then
            Me.SetSelectionInternal(selIdx, txt.Length)
        End If
    End Sub
    ''' <summary>
    ''' Computes where the text object is anchored from alignment, horizontal shift and scroll
    ''' offset, sets its wrapping width, copies the anchor to the prompt and redraws.
    ''' </summary>
    Protected Overrides Sub SetAnchor()
        Dim valignVal As HorizontalAlignmentEnum
        Dim leftPos As Single = Me.LayoutBounds.X
        Dim topPos As Single = Me.LayoutBounds.Y

        Me.textObject.Angle = 0.0

        ' With AutoSize the layout width is left to the base; otherwise wrapping uses the layout
        ' width and non-wrapping uses 0, meaning unbounded lines.
        If Not Me.AutoSize Then
            If Me.lWrapText Then
                Me.textObject.LayoutWidth = Me.LayoutBounds.Width
            Else
                Me.textObject.LayoutWidth = 0.0F
            End If
        End If
        ' The anchor x is the left edge, the midpoint or the right edge of LayoutBounds; e.g. left
        ' 4 and right 104 centred give 54.
        Select Case Me.HorizontalAlignment
            Case HorizontalAlignmentEnum.Left
                leftPos = Me.LayoutBounds.Left
                valignVal = HorizontalAlignmentEnum.Left
            Case HorizontalAlignmentEnum.Center
                leftPos = 0.5 * (Me.LayoutBounds.Left + Me.LayoutBounds.Right)
                valignVal = HorizontalAlignmentEnum.Center
            Case HorizontalAlignmentEnum.Right
                leftPos = Me.LayoutBounds.Right
                valignVal = HorizontalAlignmentEnum.Right
        End Select
        Me.textObject.Alignment = New Alignment(VerticalAlignmentEnum.Top, valignVal)
        ' The horizontal shift from EnsureCursorVisible is applied after alignment, e.g. 54 with a
        ' shift of -20 gives 34.
        leftPos += Me.shiftAnchorX
        ' Scrolling moves the text up by the scroll value, and only while the scroll bar is
        ' active.
        If Me.scrollBar.IsActive Then
            topPos -= Me.scrollBar.Value
        End If
        Me.textObject.Anchor = New PointF(leftPos, topPos)
        ' The prompt shares the text anchor so it appears exactly where typed text would start.
        If Me.promptRenderer IsNot Nothing Then
            Me.promptRenderer.Anchor = Me.textObject.Anchor
        End If
        If Me.IsHandleCreated Then
            Me.DrawInternal(False)
        End If
    End Sub
    Protected Overridable Sub SetCursorAndSelection(ByVal newCursorIndex As Integer, ByVal respectCurrentSelection As Boolean)
        ' Without Shift the selection collapses at the new index; with Shift and no selection, the
        ' range between the old and new cursor is selected; with a selection, its end opposite the
        ' cursor stays fixed.
        If Not respectCurrentSelection Then
            Me.SetSelectionInternal(newCursorIndex, 0)
        ElseIf Me.SelectionLength <= 0 Then
            'modified by 'select to word start and like
            Me.SetSelectionInternal(Math.Min(Me.lCursorIndex, newCursorIndex), Math.Abs(Me.lCursorIndex - newCursorIndex))
        ElseIf Me.lCursorIndex = Me.SelectionStart Then
            ' Cursor at the start means the selection end is the fixed point; e.g. selection 5..10
            ' with the cursor at 5: a move to 7 selects (7,3), a move to 12 selects (10,2), and a
            ' move to 10 collapses it.
            Dim charsCount As Integer = Me.SelectionEnd - newCursorIndex
            If charsCount = 0 Then
                Me.SetSelectionInternal(newCursorIndex, 0)
            Else
                If newCursorIndex > Me.SelectionEnd Then
                    Me.SetSelectionInternal(Me.SelectionEnd, Math.Abs(charsCount))
                Else
                    Me.SetSelectionInternal(newCursorIndex, Math.Abs(charsCount))
                End If
            End If
        ElseIf Me.lCursorIndex = Me.SelectionEnd Then
            ' Cursor at the end means the selection start is fixed; e.g. start 5 with a move to 3
            ' selects (3,2), a move to 8 selects (5,3).
            Dim charsCount As Integer = Me.SelectionStart - newCursorIndex
            If charsCount = 0 Then
                Me.SetSelectionInternal(newCursorIndex, 0)
            Else
                If newCursorIndex < Me.SelectionStart Then
                    Me.SetSelectionInternal(newCursorIndex, Math.Abs(charsCount))
                Else
                    Me.SetSelectionInternal(Me.SelectionStart, Math.Abs(charsCount))
                End If
            End If
        End If
        ' The cursor always ends at the requested index, even when it sat at neither end of a
        ' selection and the selection was kept.
        Me.SetCursorIndexInternal(newCursorIndex)
    End Sub
    ''' <summary>
    ''' The one place that stores the cursor: it clamps the index, restarts the blink, scrolls into
    ''' view, repaints when focused and raises CursorIndexChanged.
    ''' </summary>
    Protected Overridable Sub SetCursorIndexInternal(ByVal index As Integer)
        ' Clamps to 0..TextLength, further capped by MaxLength when that is positive; e.g. 20
        ' characters, MaxLength 8 and index 15 give 8.
        If Me.lMaxLength > 0 Then
            index = Math1.Bounded(index, 0, Math.Min(Me.TextLength, Me.lMaxLength))
        Else
            index = Math1.Bounded(index, 0, Me.TextLength)
        End If
        ' An unchanged index returns early, so no repaint happens and no event is raised.
        If Me.lCursorIndex = index Then
            Exit Sub
        End If
        ' Throws if the stored index is -1 at this point.
        If lCursorIndex = -1 Then
            Throw New Exception("cursor index not supposed to be set to -1")
        End If
        Me.lCursorIndex = index
        ' The timer is stopped while the cursor moves and restarted only if the control has focus.
        Me.cursorTimer.Stop()
        Me.EnsureCursorVisible(Me.lCursorIndex)

        ' Resetting the phase to 0 shows the cursor fully opaque and hides the popup right after
        ' every move.
        If Me.Focused Then
            Me.cursorVisible = True
            Me.hChrOpacity = 0.0F
            'NOTE: 'draw region' is not enough when new character is inserted causing to text to wrap at next line
            Me.Refresh()
            Me.cursorTimer.Start()
        End If
        ' Raised even when unfocused, so listeners follow programmatic cursor changes too.
        Me.OnCursorIndexChanged(New EventArgs)
    End Sub
    ''' <summary>
    ''' Entry point for typed or pasted text: it replaces the current selection, or inserts at the
    ''' cursor when nothing is selected, unless the control is read-only.
    ''' </summary>
    Protected Sub uiAddOrReplaceText(ByVal txt As String)
        If Me.lReadOnly Then
            Exit Sub
        End If
        Me.ReplaceText(txt, Me.SelectionStart, Me.SelectionLength)
    End Sub
    ''' <summary>
    ''' Deletes the selection, or with no selection one character after the cursor (Delete) or
    ''' before it (Backspace); nothing happens at the corresponding end of the text or when
    ''' read-only.
    ''' </summary>
    Private Sub uiDeleteText(ByVal nextIfNoSelection As Boolean)
        If Me.lReadOnly Then
            Exit Sub
        End If
        Dim length As Integer
        Dim startIndex As Integer
        ' E.g. cursor at 4 with no selection: Backspace deletes index 3 and Delete deletes index
        ' 4; Backspace at 0 and Delete at TextLength do nothing.
        If Me.SelectionLength = 0 Then
            If nextIfNoSelection Then
                If Me.SelectionStart >= Me.TextLength Then
                    Exit Sub
                End If
                startIndex = Me.SelectionStart
            Else
                If Me.SelectionStart <= 0 Then
                    Exit Sub
                End If
                startIndex = Me.SelectionStart - 1
            End If
            length = 1
        Else
            startIndex = Me.SelectionStart
            length = Me.SelectionLength
        End If
        ' The removed text is captured from the renderer before deleting so Undo can reinsert it;
        ' the selection collapses at startIndex.
        Me.SetTextInternal(TextChangeEventArgs.GetDeletedArgs(TextRenderer.Substring(Me.textRenderer, startIndex, length), New CharacterRange(startIndex, length), Me.SelectedCharRange), startIndex, 0)
        Me.SetCursorIndexInternal(Me.SelectionStart)
    End Sub
    Public Sub Undo()
        Me.UndoInternal(Me.undoStack, Me.redoStack)
    End Sub
    ''' <summary>
    ''' Pops the latest change from stk0, applies its inverse, and pushes that inverse onto stk1 so
    ''' the opposite command can reverse it again; an empty stk0 makes this a no-op.
    ''' </summary>
    Private Sub UndoInternal(ByVal stk0 As Stack(Of TextChangeEventArgs), ByVal stk1 As Stack(Of TextChangeEventArgs))
        If stk0.Count = 0 Then
            Exit Sub
        End If
        Dim te0 As TextChangeEventArgs = stk0.Pop()
        ' The inverse record turns additions into deletions and the reverse, built from the stored
        ' record.
        Dim te1 As TextChangeEventArgs = TextChangeEventArgs.GetUndoArgs(te0)
        stk1.Push(te1)
        ' The flag keeps OnTextChanged from treating the inverse as a fresh edit, which would push
        ' it on the undo stack and wipe the redo stack.
        Me.suppressUndo = True
        ' The selection recorded with the original change is restored along with the text.
        Me.SetTextInternal(te1, te0.Selection.StartIndex, te0.Selection.Length)
        Me.SetCursorIndexInternal(Me.SelectionEnd)
        Me.suppressUndo = False
    End Sub
    ''' <summary>
    ''' Handles character input and editing and navigation keys itself; handled cases exit early,
    ''' while the rest reach the base WndProc.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case CType(m.Msg, WM_MessageEnum) 'WM_CHAR is always raised after WM_KEYDOWN unlike here... types to say WM_KEYDOWN 'message doubling
            Case WM_MessageEnum.Char
                ' Only printable ASCII 32 to 126 is inserted; control characters such as those
                ' from Backspace, Tab or Enter are dropped here because their KeyDown cases do the
                ' editing.
                Dim charCode As Integer = CInt(m.WParam)
                If charCode < 32S OrElse charCode > 126S Then
                    Exit Sub
                Else
                    Me.uiAddOrReplaceText(Convert.ToChar(charCode))
                    Exit Sub
                End If
            Case WM_MessageEnum.KeyDown
                Dim wParam As Keys = CType(CInt(m.WParam), Keys)
                ' Modifier state is read from the keyboard at processing time, not taken from the
                ' message.
                Dim hasShift As Boolean = (Control.ModifierKeys And Keys.Shift) > 0
                Dim hasCtrl As Boolean = (Control.ModifierKeys And Keys.Control) > 0
                If hasCtrl Then
                    Select Case wParam
                        ' Ctrl+B, G, I, M, 6, minus, U and S toggle a two-character tag built from
                        ' a backslash and a letter or symbol around the selection.
                        Case Keys.B, Keys.I, Keys.D6, Keys.OemMinus, Keys.S, Keys.G, Keys.U, Keys.M
                            Dim beginTag As String = "\"
                            Select Case wParam
                                Case Keys.B
                                    beginTag += "b"
                                Case Keys.G
                                    beginTag += "g"
                                Case Keys.I
                                    beginTag += "i"
                                Case Keys.M
                                    beginTag += "m"
                                Case Keys.D6
                                    beginTag += "^"
                                Case Keys.OemMinus
                                    beginTag += "_"
                                Case Keys.U
                                    beginTag += "u"
                                Case Keys.S
                                    beginTag += "s"
                            End Select

                            Dim buf As String = Me.SelectedText
                            ' If the selection is already wrapped, e.g. "\babc\b", the tags are
                            ' removed to give "abc"; otherwise "abc" becomes "\babc\b".
                            If buf Like beginTag & "*" & beginTag Then
                                buf = buf.Substring(beginTag.Length, buf.Length - 2 * beginTag.Length)
                            Else
                                buf = beginTag & buf & beginTag
                            End If
                            ' The result is selected again so repeating the shortcut removes the
                            ' tags; this case has no Exit Sub, so the key also reaches the base
                            ' WndProc.
                            Me.ReplaceSelected(buf, True)
                        Case Keys.H
                            Me.showHiddenChars = Not Me.showHiddenChars
                            Exit Sub
                        Case Keys.V
                            ' Paste inserts the clipboard text through the normal edit path, so it
                            ' respects ReadOnly and is recorded for Undo.
                            If Clipboard.ContainsText Then
                                Me.uiAddOrReplaceText(Clipboard.GetText)
                            End If
                            Exit Sub
                        ' Cut copies the selection to the clipboard, then deletes it as an
                        ' undoable edit; with no selection nothing happens.
                        Case Keys.X
                            If Me.SelectionLength > 0 Then
                                Clipboard.SetText(Me.SelectedText)
                                Me.uiDeleteText(False)
                            End If
                            Exit Sub
                        Case Keys.Y
                            Me.Redo()
                            Exit Sub
                        Case Keys.Z
                            Me.Undo()
                            Exit Sub
                    End Select
                End If
                Select Case wParam
                    ' Backspace and Delete differ only in which neighbouring character goes when
                    ' nothing is selected.
                    Case Keys.Back
                        Me.uiDeleteText(False)
                        Exit Sub
                    Case Keys.Delete
                        Me.uiDeleteText(True)
                        Exit Sub
                    ' Ctrl moves to a word start; otherwise to the next printable character in
                    ' that direction. A negative result means there is nowhere to go, and the
                    ' cursor stays.
                    Case Keys.Left, Keys.Right
                        If hasCtrl Then
                            Dim newCursorIndex As Integer = TextRenderer.GetWordStart(Me.textRenderer, Me.lCursorIndex, wParam = Keys.Left)
                            If newCursorIndex >= 0 Then
                                Me.SetCursorAndSelection(newCursorIndex, hasShift)
                            End If
                        Else
                            Dim newCursorIndex As Integer = TextRenderer.GetFirstPrintableChar(Me.textRenderer, Me.lCursorIndex, wParam = Keys.Left)
                            If newCursorIndex >= 0 Then
                                Me.SetCursorAndSelection(newCursorIndex, hasShift)
                            End If
                        End If
                        Exit Sub
                    ' PageDown moves 10 lines and Down moves 1, measured from the bottom of the
                    ' last drawn cursor line.
                    Case Keys.Next, Keys.Down
                        Dim shift As Integer = If(wParam = Keys.Next, 10, 1)
                        Dim newCursorIndex As Integer = TextRenderer.GetCharIndexBelow(Me.textRenderer, Me.cursorPointBot, Me.CursorIndex, shift)
                        If newCursorIndex >= 0 Then
                            Me.SetCursorAndSelection(newCursorIndex, hasShift)
                        End If
                        Exit Sub
                    ' Ctrl+End goes to the end of the text; End goes to the end of the current
                    ' line.
                    Case Keys.End
                        If hasCtrl Then
                            Dim newCursorIndex As Integer = Me.TextLength
                            Me.SetCursorAndSelection(newCursorIndex, hasShift)
                        Else
                            Dim idx As Integer = TextRenderer.GetCharIndexLineEnd(Me.textRenderer, Me.lCursorIndex)
                            If idx >= 0 Then
                                Me.SetCursorAndSelection(idx, hasShift)
                            End If
                        End If
                        Exit Sub
                    ' Return inserts a line feed plus whatever continuation GetListNumberingHint
                    ' derives at the cursor, and only in multiline mode.
                    Case Keys.Return
                        If Me.Multiline Then
                            Me.uiAddOrReplaceText(TextRenderer.GetListNumberingHint(Me.textRenderer, Me.lCursorIndex, ControlChars.Lf)) 'this code provides text 'symbol continuation' for \n chars '
                        End If
                        Exit Sub
                    Case Keys.Tab
                        ' Shift+Tab removes the character before the cursor only when IsBackTab
                        ' accepts it there; otherwise it does nothing.
                        If hasShift Then
                            If TextRenderer.IsBackTab(Me.textRenderer, Me.lCursorIndex) Then
                                Me.uiDeleteText(False)
                            End If
                            Exit Sub
                        Else
                            Me.uiAddOrReplaceText(TextRenderer.GetListNumberingHint(Me.textRenderer, Me.lCursorIndex, vbTab)) 'this code provides text 'symbol continuation' for \n chars '
                            Exit Sub
                        End If
                    ' Ctrl+Home goes to index 0; Home goes to the start of the current line; Shift
                    ' extends the selection in both cases.
                    Case Keys.Home
                        If hasCtrl Then
                            Dim idx As Integer = 0
                            Me.SetCursorAndSelection(idx, hasShift)
                        Else
                            Dim idx As Integer = TextRenderer.GetCharIndexLineStart(Me.textRenderer, Me.lCursorIndex)
                            If idx >= 0 Then
                                Me.SetCursorAndSelection(idx, hasShift)
                            End If
                        End If
                        Exit Sub
                    ' PageUp moves 10 lines and Up moves 1, measured from the top of the last
                    ' drawn cursor line.
                    Case Keys.Up, Keys.Prior
                        Dim shift As Integer = If(wParam = Keys.Prior, 10, 1)
                        Dim newCursorIndex As Integer = TextRenderer.GetCharIndexAbove(Me.textRenderer, Me.cursorPointTop, Me.CursorIndex, shift)
                        If newCursorIndex >= 0 Then
                            Me.SetCursorAndSelection(newCursorIndex, hasShift)
                        End If
                        Exit Sub
                End Select
        End Select
        MyBase.WndProc(m)
    End Sub

End Class
