' Displays text through a TextObject and TextRenderer pair on a double-buffered, owner-drawn
' panel, with mouse selection, Ctrl+A and Ctrl+C, an optional image button at the top right, and a
' vertical scroll bar that shows only while hovered or dragged. Setters and size changes go
' through UpdateLayoutBounds, then either UpdateAutoSize, which resizes the control to the
' measured text, or SetAnchor, which places the text object and calls DrawInternal to repaint the
' buffer. A drag selection is kept as fractional character indices from mouse down to mouse up and
' drawn in OnDrawTemp. It is then committed through SetSelectionInternal, which raises
' SelectionChanged. The nested ScrollBarClass listens to this control's own mouse and size events,
' so it sees only what the overrides pass to the base class, and it reports scrolling back through
' NotifyScrollBarValueChanged.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms

Partial Public Class TextRendererMultilineControl
  Inherits PanelOwnerDrawDoubleBuffered

    ''' <summary>
    ''' When True, SetBufferGraphicsProperties picks the text rendering hint from the font size and
    ''' overwrites lGraphics_TextRenderingHint. When False, the stored hint is applied as given.
    ''' </summary>
    Private lAutoSetRenderingHint As Boolean = True
    Private lAutoSize As Boolean
    ''' <summary>
    ''' Total control width that UpdateAutoSize wraps to. Zero or less means no wrapping width is
    ''' set.
    ''' </summary>
    Private lAutoSizeWidth As Single

    ''' <summary>
    ''' Location and size of the optional image button. Its size comes from ButtonImage and its
    ''' location from UpdateLayoutBounds.
    ''' </summary>
    Protected buttonBounds As RectangleF
    Private buttonBrushDown As Brush
    Private buttonBrushHot As Brush
    Private lButtonImage As Image
    Private buttonIsHot As Boolean
    Private buttonIsMouseDown As Boolean

    Private lHorizontalAlignment As HorizontalAlignmentEnum
    Private lGraphics_TextRenderingHint As TextRenderingHint = TextRenderingHint.ClearTypeGridFit

    Private lHasButton As Boolean

    ''' <summary>
    ''' True only while OnDrawTemp runs, so code called during the overlay pass can tell it is
    ''' drawing on the buffer.
    ''' </summary>
    Protected isDrawingBuffer As Boolean
    ''' <summary>
    ''' True from a left mouse down on a valid character until mouse up, Escape or a double click
    ''' ends the drag selection.
    ''' </summary>
    Protected isTracking As Boolean

    Private lLayoutBounds As Rectangle
    Private lLayoutMargin As Integer = 2
    Private Const layoutMarginInternal As Integer = 2
    ''' <summary>
    ''' Time of the last mouse down that was not a button press. OnMouseDown uses it to detect
    ''' double clicks itself, because StandardDoubleClick is turned off.
    ''' </summary>
    Private mouseDownDate As Date

    Private lMultiline As Boolean = True

    ''' <summary>
    ''' Built as a field initializer with Me as its parent, so it subscribes to this control's mouse
    ''' events before the constructor body runs.
    ''' </summary>
    Protected scrollBar As New ScrollBarClass(Me, ScrollOrientation.VerticalScroll)
    Protected selectionBrush As New SolidBrush(Color1.FromHSL(210, 100, 60, 90))

    Private lSelectionEnd As Integer
    Private lSelectionLength As Integer
    Private lSelectionStart As Integer
    Private lSelectedText As String
    Private lTextLength As Integer

    Protected textObject As TextObject
    Protected textRenderer As TextRenderer

    ''' <summary>
    ''' Fractional character index under the drag start point, or -1 when no drag is active. The
    ''' fraction tells how far into a character the point lies, and OnMouseUp and OnDrawTemp round
    ''' it.
    ''' </summary>
    Protected trackingBaseCharIndex As Single
    Private trackingBaseIsOutOfBounds As Boolean
    Protected trackingBasePoint As PointF
    Private trackingPen As New Pen(Brushes.LightBlue)
    Protected trackingRect As RectangleF
    Protected trackingToCharIndex As Single
    Private trackingToIsOutOfBounds As Boolean
    Protected trackingToPoint As PointF

    ''' <summary>
    ''' Scrolling is only managed when the control does not size itself to its text. DrawInternal
    ''' checks this before it updates the scroll bar.
    ''' </summary>
    Protected Overridable ReadOnly Property AllowScroll As Boolean
        Get
            Return Not lAutoSize
        End Get
    End Property

    <Browsable(False)>
    Public Property AutoSetRenderingHint As Boolean
        Get
            Return lAutoSetRenderingHint
        End Get
        Set(value As Boolean)
            lAutoSetRenderingHint = value
        End Set
    End Property

    Public Overrides Property AutoSize As Boolean
        Get
            Return lAutoSize
        End Get
        Set(ByVal value As Boolean)
            If lAutoSize = value Then Return
            lAutoSize = value
            ' Turning AutoSize off keeps the current size. Only turning it on triggers a
            ' remeasure.
            If lAutoSize Then UpdateAutoSize()
        End Set
    End Property

    Public Property AutoSizeWidth As Single
        Get
            Return lAutoSizeWidth
        End Get
        Set(ByVal value As Single)
            If lAutoSizeWidth = value Then Return
            ' Zero is allowed and means that UpdateAutoSize sets no wrapping width.
            If value < 0 Then Throw New Exception("Value must be greater than or equal to zero.")
            lAutoSizeWidth = value
            If lAutoSize Then UpdateAutoSize()
        End Set
    End Property

    Public Overrides Property BackColor As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = value
            ' The text background is taken from BackColor only inside DrawInternal, so the buffer
            ' is redrawn at once.
            DrawInternal()
        End Set
    End Property

    <Browsable(False)>
    Public Overridable Property ButtonImage As Image
        Get
            Return lButtonImage
        End Get
        Set(ByVal value As Image)
            ' Reference comparison, so assigning the same Image object again does nothing.
            If value Is lButtonImage Then Return
            lButtonImage = value
            If lButtonImage Is Nothing Then
                ' Clearing the image drops any hot or pressed state, so OnDrawTemp will not paint
                ' a button.
                buttonIsHot = False
                buttonIsMouseDown = False
                buttonBrushHot.Dispose()
                buttonBrushDown.Dispose()
                lHasButton = False
            Else
                If lHasButton Then
                    buttonBrushHot.Dispose()
                    buttonBrushDown.Dispose()
                End If
                buttonBounds.Size = value.Size
                ' The button is at least as wide as the scroll bar, because both sit in the
                ' right-hand column. DrawInternal paints the button only while the scroll bar is
                ' not hot.
                buttonBounds.Width = Math.Max(buttonBounds.Width, scrollBar.Thickness)
                ' Translucent tints of the fore colour are used as hover and pressed backgrounds
                ' behind the image in OnDrawTemp.
                buttonBrushHot = New SolidBrush(Color.FromArgb(25, ForeColor))
                buttonBrushDown = New SolidBrush(Color.FromArgb(50, ForeColor))
                lHasButton = True
            End If
            ' Called directly so that UpdateLayoutBounds narrows or widens the text area for the
            ' button and SetAnchor redraws. The control's size itself does not change.
            OnResize(New EventArgs)
        End Set
    End Property

    Public Overrides Property ForeColor As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
            SetTextObjForeColor()
        End Set
    End Property

    <Browsable(False)>
    Public Property Graphics_TextRenderingHint As TextRenderingHint
        Get
            Return lGraphics_TextRenderingHint
        End Get
        Set(ByVal value As TextRenderingHint)
            If lGraphics_TextRenderingHint = value Then Return
            lGraphics_TextRenderingHint = value
            ' Before the handle exists only the field is stored. SetBufferGraphicsProperties
            ' applies it later, unless AutoSetRenderingHint replaces it first.
            If IsHandleCreated Then
                Graphics.TextRenderingHint = lGraphics_TextRenderingHint
                SetAnchor()
            End If
        End Set
    End Property

    Public ReadOnly Property HasButton As Boolean
        Get
            Return lHasButton
        End Get
    End Property

    ''' <summary>
    ''' Overloads hides the base Height, so this guard applies only to calls made through this type.
    ''' Code holding a plain Control reference still sets the base property.
    ''' </summary>
    Public Overloads Property Height As Integer
        Get
            Return MyBase.Height
        End Get
        Set(ByVal value As Integer)
            ' With AutoSize on, height is owned by UpdateAutoSize, so outside assignments are
            ' ignored.
            If lAutoSize Then Exit Property
            MyBase.Height = value
        End Set
    End Property

    <Browsable(True)>
    Public Property HorizontalAlignment As HorizontalAlignmentEnum
        Get
            Return lHorizontalAlignment
        End Get
        Set(ByVal value As HorizontalAlignmentEnum)
            If lHorizontalAlignment = value Then Return
            lHorizontalAlignment = value
            SetAnchor()
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property LayoutBounds As Rectangle
        Get
            Return lLayoutBounds
        End Get
    End Property

    <Browsable(False)>
    Public Property LayoutMargin As Integer
        Get
            Return lLayoutMargin
        End Get
        Set(ByVal value As Integer)
            If value < 0 Then Throw New ArgumentOutOfRangeException("LayoutMargin must be greater than or equal to zero.")
            lLayoutMargin = value
            UpdateLayoutBounds()
            ' A new margin changes the text area, so the control either remeasures itself or
            ' re-anchors the text in the new bounds.
            If lAutoSize Then UpdateAutoSize() Else SetAnchor()
        End Set
    End Property

    <Browsable(False)>
    Public Property LineSpacingFactor As Single
        Get
            Return textObject.LineSpacingFactor
        End Get
        Set(ByVal value As Single)
            If textObject.LineSpacingFactor = value Then Return
            textObject.LineSpacingFactor = value
            ' Line spacing changes the laid-out height, but only SetAnchor runs here, even when
            ' AutoSize is on.
            SetAnchor()
        End Set
    End Property

    Public Property Multiline As Boolean
        Get
            Return lMultiline
        End Get
        Set(ByVal value As Boolean)
            If lMultiline = value Then Return
            lMultiline = value
            ' For example, a measured line height of 15 gives a height of 42 when multiline and 27
            ' when single line. Both are set through MyBase.Size, so they are applied even with
            ' AutoSize on.
            Dim lLineHeight As Single = TextRenderer.GetMeasuredHeight(Font)
            If lMultiline Then
                MyBase.Size = New Size(Width, CInt(2 * lLineHeight + 12))
            Else
                ' Leaving multiline mode turns each line feed into a space, because this
                ' single-line layout cannot show breaks. The Text setter then raises TextChanged
                ' with reset arguments.
                If Text.Contains(vbLf) Then
                    Text = Text.Replace(vbLf, " ")
                End If
                MyBase.Size = New Size(Width, CInt(lLineHeight + 12))
            End If
        End Set
    End Property

    Public Overridable Property RenderMode As TextRenderer.RenderModeEnum
        Get
            Return textObject.RenderMode
        End Get
        Set(ByVal value As TextRenderer.RenderModeEnum)
            textObject.RenderMode = value
            ' Math-expression rendering forces auto sizing by setting the field directly. The
            ' AutoSize setter is bypassed, and the remeasure happens on the next line anyway.
            If value = TextRenderer.RenderModeEnum.AsMathExpression Then lAutoSize = True
            ' There is no equality check, so every assignment re-lays out the text and raises
            ' RenderModeChanged.
            If lAutoSize Then UpdateAutoSize() Else SetAnchor()
            OnRenderModeChanged(New EventArgs)
        End Set
    End Property

    Public ReadOnly Property SelectedCharRange As CharacterRange
        Get
            Dim lCharRange As New CharacterRange(lSelectionStart, lSelectionLength)
            Return lCharRange
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SelectedText As String
        Get
            Return lSelectedText
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property SelectionEnd As Integer
        Get
            Return lSelectionEnd
        End Get
    End Property

    <Browsable(False)>
    Public Property SelectionLength As Integer
        Get
            Return lSelectionLength
        End Get
        Set(ByVal value As Integer)
            ' Both setters go through SetSelectionInternal, which clamps the length to the text
            ' and raises SelectionChanged only when something changed.
            SetSelectionInternal(lSelectionStart, value)
        End Set
    End Property

    <Browsable(False)>
    Public Property SelectionStart As Integer
        Get
            Return lSelectionStart
        End Get
        Set(ByVal value As Integer)
            SetSelectionInternal(value, lSelectionLength)
        End Set
    End Property

    Public Overloads Property Size As Size
        Get
            Return MyBase.Size
        End Get
        Set(ByVal value As Size)
            ' With AutoSize on only the width is accepted, because the height follows the measured
            ' text.
            If lAutoSize Then
                MyBase.Width = value.Width
            Else
                MyBase.Size = value
            End If
            UpdateLayoutBounds()
            SetAnchor()
        End Set
    End Property

    <Browsable(True)>
    Public Overrides Property Text As String
        Get
            Return textRenderer.Text
        End Get
        Set(ByVal value As String)
            ' The comparison happens before PreProcessText, so a value that differs only in
            ' carriage returns still passes this check and is then normalised.
            If value = textRenderer.Text Then Return
            PreProcessText(value)
            ' A text replacement resets the selection to (0, 0). If that differs from the current
            ' one, SetTextInternal also raises SelectionChanged.
            SetTextInternal(TextChangeEventArgs.GetResetArgs(Me, value), 0, 0)
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property TextLength As Integer
        Get
            Return lTextLength
        End Get
    End Property

    Public Overloads Property Width As Integer
        Get
            Return MyBase.Width
        End Get
        Set(ByVal value As Integer)
            If lAutoSize Then Exit Property
            MyBase.Width = value
        End Set
    End Property

    Event ButtonMouseClick As MouseEventHandler
    Event ButtonMouseDown As MouseEventHandler
    Event ButtonMouseMove As MouseEventHandler
    Event ButtonMouseUp As MouseEventHandler
    Event RenderModeChanged As EventHandler
    Event SelectionChanged As EventHandler
    Event TextChanged As TextChangeEventHandler

    Public Sub New()
        MinimumSize = New Size(20, 15)
        ' Double clicks are detected in OnMouseDown from two presses within 300 ms, so the
        ' standard double click message is turned off here.
        SetStyle(ControlStyles.StandardDoubleClick, False)
        Cursor = Cursors.IBeam
        textRenderer = New TextRenderer
        ' SaveLayout keeps the text layout so that the hit tests below can map points to
        ' characters. They return -1 or Nothing while IsLayoutSaved is False.
        textRenderer.AddMarginXY = True
        textObject = New TextObject(textRenderer, New TextStyle(Font))
        textObject.RenderMode = TextRenderer.RenderModeEnum.Default
        textObject.SaveLayout = True
        ' The text object does not paint its own background. DrawInternal clears the whole buffer
        ' with TextStyle.BackColor instead.
        textObject.SuppressFillBackground = True
        ' A transparent control colour cannot be used to clear the buffer, so white is used as the
        ' text background.
        If BackColor = Color.Transparent Then
            textObject.TextStyle.BackColor = Color.White
        Else
            textObject.TextStyle.BackColor = BackColor
        End If
        textObject.TextStyle.ForeColor = ForeColor
    End Sub

    Public Overridable Sub ClearSelection()
        SetSelectionInternal(0, 0)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The button brushes exist only after an image has been set, so they are disposed only
        ' when the control has a button.
        If lHasButton Then
            buttonBrushDown.Dispose()
            buttonBrushHot.Dispose()
        End If
        textObject.Dispose()
        If disposing Then
            scrollBar.Dispose()
            selectionBrush.Dispose()
            trackingPen.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected Overridable Sub DrawInternal(Optional ByVal suppressRefresh As Boolean = False)
        ' The buffer Graphics is used below, so nothing is drawn before the window handle exists.
        If Not IsHandleCreated Then Exit Sub
        If BackColor = Color.Transparent Then
            textObject.TextStyle.BackColor = Color.White
        Else
            textObject.TextStyle.BackColor = BackColor
        End If
        With Graphics
            .Clear(textObject.TextStyle.BackColor)
            Dim lPreClipState As GraphicsState = .Save
            ' Text and its highlight are clipped to the text area. The scroll bar and button are
            ' drawn after Restore, so they can use the margin and the right-hand column.
            .SetClip(LayoutBounds)
            If AllowScroll Then
                ' The scroll range is recomputed on every draw from the laid-out text height. For
                ' example, text 400 px tall in a 100 px area activates the bar with Maximum 400,
                ' and text that fits turns it off.
                Dim lBounds As RectangleF = textObject.GetBounds(Graphics)
                If lBounds.Height <= lLayoutBounds.Height Then
                    scrollBar.IsActive = False
                Else
                    scrollBar.Maximum = lBounds.Height
                    scrollBar.IsActive = True
                End If
            End If
            textObject.Draw(Graphics)
            ' While a drag is active the committed selection is not drawn here. OnDrawTemp draws
            ' the live drag range over the buffer instead.
            If Focused AndAlso Not isTracking AndAlso lSelectionLength > 0 Then TextObject.DrawHighlight(textObject, Graphics, selectionBrush, New CharacterRange(lSelectionStart, lSelectionLength))
            .Restore(lPreClipState)
            scrollBar.Paint(Graphics)
            If lHasButton AndAlso Not scrollBar.IsHot Then
                .FillRectangle(textObject.TextStyle.BackBrush, Rectangle.Round(buttonBounds))
                .DrawImage(lButtonImage, buttonBounds)
            End If
        End With
        ' Callers pass True when they only want the buffer brought up to date, for example during
        ' handle creation or before a mouse-up selection redraw.
        If Not suppressRefresh Then Refresh()
    End Sub

    Protected Overridable Function GetClipboardText() As String
        ' Ctrl+C falls back to this when nothing is selected, so by default the whole text is
        ' copied. Subclasses may return something else.
        Return Text
    End Function

    Public Function GetCharLayoutArea(ByVal charIndex As Integer) As RectangleF
        If textRenderer.IsLayoutSaved Then
            Return TextRenderer.GetLayoutAreaAtCharIndex(textRenderer, charIndex)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetLayoutAreas(ByVal startIndex As Integer, length As Integer) As RectangleF()
        Return TextRenderer.GetCharLayoutAreas(textRenderer, New CharacterRange(startIndex, length))
    End Function

    Public Function GetLayoutAreas(ByVal chars As CharacterRange) As RectangleF()
        If textRenderer.IsLayoutSaved Then
            Return TextRenderer.GetCharLayoutAreas(textRenderer, chars)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns a fractional index, which callers round. This overload neither clamps points outside
    ''' the text to the nearest character nor reports out-of-bounds.
    ''' </summary>
    Public Function GetCharIndexAtPoint(ByVal point As PointF) As Single
        If textRenderer.IsLayoutSaved Then
            Return TextRenderer.GetCharIndexAtPoint(textRenderer, point, False, False)
        Else
            Return -1
        End If
    End Function

    Public Function GetCharIndexAtPoint(ByVal point As PointF, ByVal outOfBoundsClosestChar As Boolean, ByRef isOutOfBounds As Boolean) As Single
        If textRenderer.IsLayoutSaved Then
            Return TextRenderer.GetCharIndexAtPoint(textRenderer, point, outOfBoundsClosestChar, isOutOfBounds)
        Else
            Return -1
        End If
    End Function

    Private Sub NotifyScrollBarNotNeeded()
        scrollBar.IsActive = False
        TextObject.InvalidateLayout(textObject)
        SetAnchor()
    End Sub

    Private Sub NotifyScrollBarValueChanged()
        ' A new scroll value moves the text anchor up by that value and redraws.
        SetAnchor()
    End Sub

    Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
        ' Selection lightness is 40 on dark backgrounds (luminescence below 50) and 60 on light
        ' ones, so the highlight stays visible on either.
        Dim lLuminescence As Integer = Color1.GetLuminescence(BackColor)
        Dim lLight As Integer
        If lLuminescence < 50 Then lLight = 40 Else lLight = 60
        selectionBrush.Color = Color1.FromHSL(210, 100, lLight, 90)
        MyBase.OnBackColorChanged(e)
    End Sub

    Protected Overridable Sub OnButtonMouseClick(ByVal e As MouseEventArgs)
        RaiseEvent ButtonMouseClick(Me, e)
    End Sub

    Protected Overridable Sub OnButtonMouseDown(ByVal e As MouseEventArgs)
        RaiseEvent ButtonMouseDown(Me, e)
    End Sub

    Protected Overridable Sub OnButtonMouseMove(ByVal e As MouseEventArgs)
        RaiseEvent ButtonMouseMove(Me, e)
    End Sub

    Protected Overridable Sub OnButtonMouseUp(ByVal e As MouseEventArgs)
        RaiseEvent ButtonMouseUp(Me, e)
    End Sub

    Protected Overrides Sub OnDrawTemp(ByVal e As DrawTempEventArgs)
        ' Set around the base call so that any code run during the overlay pass can tell it is
        ' drawing on the buffer.
        isDrawingBuffer = True
        ' The overlays are drawn only at the AfterBuffer0 stage. Drag highlight has priority, then
        ' the pressed button, then the hot button.
        If e.DrawEventItem = DrawEventItemEnum.AfterBuffer0 Then
            If isTracking AndAlso TextLength > 0 Then
                If textRenderer.IsLayoutSaved AndAlso trackingBaseCharIndex >= 0 Then
                    Dim lCharIndex, lCharLength As Integer
                    ' The drag can run backwards, so the lower index becomes the start. For
                    ' example, base 7.4 and current 2.6 round to start 3 and length 4.
                    If trackingBaseCharIndex < trackingToCharIndex Then
                        lCharIndex = CInt(Math.Round(trackingBaseCharIndex))
                        lCharLength = CInt(Math.Round(trackingToCharIndex) - lCharIndex)
                    Else
                        lCharIndex = CInt(Math.Round(trackingToCharIndex))
                        lCharLength = CInt(Math.Round(trackingBaseCharIndex) - lCharIndex)
                    End If
                    ' A zero-length range, such as a drag still inside half a character, draws no
                    ' highlight.
                    If lCharIndex >= 0 AndAlso lCharLength > 0 Then TextObject.DrawHighlight(textObject, e.Graphics, selectionBrush, New CharacterRange(lCharIndex, lCharLength))
                End If
            ElseIf buttonIsMouseDown Then
                e.Graphics.FillRectangle(buttonBrushDown, Rectangle.Round(buttonBounds))
                e.Graphics.DrawImage(lButtonImage, buttonBounds)
            ElseIf buttonIsHot Then
                e.Graphics.FillRectangle(buttonBrushHot, Rectangle.Round(buttonBounds))
                e.Graphics.DrawImage(lButtonImage, buttonBounds)
            End If
        End If
        MyBase.OnDrawTemp(e)
        isDrawingBuffer = False
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        SetTextObjForeColor()
        MyBase.OnEnabledChanged(e)
    End Sub

    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
        ' Font assignments that compare equal skip re-layout, but the base handler still runs so
        ' the FontChanged event is raised.
        If FontManager.FontsEqual(Font, textObject.TextStyle.Font) Then
            MyBase.OnFontChanged(e)
            Exit Sub
        End If
        textObject.TextStyle.Font = Font
        ' The rendering hint depends on font size when it is chosen automatically, so the buffer
        ' Graphics settings are re-applied.
        If IsHandleCreated Then SetBufferGraphicsProperties()
        If lAutoSize Then
            UpdateAutoSize()
        Else
            If Not lMultiline Then
                ' In single-line mode the height follows the font. For example, a measured height
                ' of 15 gives 23 px.
                Dim lMinHeight As Integer = CInt(8 + TextRenderer.GetMeasuredHeight(Font))
                If Height <> lMinHeight Then Height = lMinHeight
            End If
            SetAnchor()
        End If
        MyBase.OnFontChanged(e)
    End Sub

    Protected Overrides Sub OnForeColorChanged(ByVal e As EventArgs)
        If lHasButton Then
            buttonBrushDown.Dispose()
            buttonBrushHot.Dispose()
            ' The button tints are rebuilt from the new fore colour, because SolidBrush keeps the
            ' colour it was built with.
            buttonBrushHot = New SolidBrush(Color.FromArgb(150, ForeColor))
            buttonBrushDown = New SolidBrush(Color.FromArgb(200, ForeColor))
        End If
        MyBase.OnForeColorChanged(e)
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' UpdateAutoSize does nothing without a handle, so auto sizing that was requested earlier
        ' first takes effect here.
        If lAutoSize Then UpdateAutoSize()
        ' The buffer is filled without a refresh, because the base class has just created it and
        ' the first paint will show it.
        DrawInternal(True)
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' A click that ends a text or scroll bar drag is passed on without being treated as a
        ' button click.
        If isTracking OrElse scrollBar.IsTracking Then
            MyBase.OnMouseClick(e)
            Exit Sub
        End If
        If lHasButton AndAlso buttonIsMouseDown Then
            ' Button events report coordinates relative to the button's top left corner.
            OnButtonMouseClick(New MouseEventArgs(e.Button, e.Clicks, e.X - buttonBounds.X, e.Y - buttonBounds.Y, e.Delta))
        Else
            MyBase.OnMouseClick(e)
        End If
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' A press that started on the button must not select a word.
        If buttonIsMouseDown Then Exit Sub
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Points outside the text snap to the nearest character. A negative result means there
            ' is no layout or no character to select.
            Dim lCharIndexDouble As Single = TextRenderer.GetCharIndexAtPoint(textRenderer, New PointF(CSng(e.X), CSng(e.Y)), True, False)
            If lCharIndexDouble < 0 Then
                If isTracking Then StopTracking()
            Else
                ' Tracking ends without a refresh, because SetSelectionInternal redraws right
                ' after.
                If isTracking Then StopTracking(True)
                Dim lWord As CharacterRange = TextRenderer.GetWholeWord(textRenderer, CInt(Math.Round(lCharIndexDouble)))
                SetSelectionInternal(lWord.StartIndex, lWord.Length)
            End If
        End If
        MyBase.OnMouseDoubleClick(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim lTime As DateTime = Date.Now
        ' buttonIsHot is set only by OnMouseMove while the pointer is over the button and the
        ' scroll bar is not hot. A press there goes to the button and captures the mouse.
        If lHasButton AndAlso buttonIsHot Then
            buttonIsHot = False
            buttonIsMouseDown = True
            Refresh()
            Capture = True
            ' MyBase.OnMouseDown is skipped, so the MouseDown event and the scroll bar's handler
            ' do not see button presses.
            OnButtonMouseDown(New MouseEventArgs(e.Button, e.Clicks, e.X - buttonBounds.X, e.Y - buttonBounds.Y, e.Delta))
        Else
            ' Two presses less than 300 ms apart count as a double click. Resetting mouseDownDate
            ' afterwards stops a third quick press from counting as another one.
            If (lTime - mouseDownDate).TotalMilliseconds < 300 Then
                OnMouseDoubleClick(e)
                mouseDownDate = Nothing
            Else
                mouseDownDate = lTime
                ' Presses over the scroll bar are left to the bar through MyBase.OnMouseDown
                ' below, so no drag selection starts there.
                If Not scrollBar.IsHot Then
                    Select Case e.Button
                        Case Windows.Forms.MouseButtons.Left
                            trackingBasePoint.X = e.X
                            trackingBasePoint.Y = e.Y
                            ' Points outside the text snap to the nearest character, and that
                            ' character becomes the drag anchor. A negative index means there is
                            ' no layout and no drag starts.
                            trackingBaseCharIndex = TextRenderer.GetCharIndexAtPoint(textRenderer, trackingBasePoint, True, trackingBaseIsOutOfBounds)
                            If trackingBaseCharIndex >= 0 Then
                                isTracking = True
                                Capture = True
                                ' At the start the drag has zero size, and the current point and
                                ' index equal the anchor.
                                trackingToPoint = trackingBasePoint
                                trackingRect.X = Math.Min(trackingBasePoint.X, trackingToPoint.X)
                                trackingRect.Y = Math.Min(trackingBasePoint.Y, trackingToPoint.Y)
                                trackingRect.Width = Math.Abs(trackingBasePoint.X - trackingToPoint.X)
                                trackingRect.Height = Math.Abs(trackingBasePoint.Y - trackingToPoint.Y)
                                trackingToCharIndex = trackingBaseCharIndex
                                trackingToIsOutOfBounds = trackingBaseIsOutOfBounds
                                ' The redraw removes the committed selection highlight, because
                                ' DrawInternal skips it while isTracking is set.
                                DrawInternal()
                            End If
                        Case Windows.Forms.MouseButtons.Right
                        Case Windows.Forms.MouseButtons.Middle
                    End Select
                End If
                MyBase.OnMouseDown(e)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        ' Leaving the control while hovering the button restores the text cursor. A pressed button
        ' keeps its state because the mouse is captured.
        If buttonIsHot Then
            Cursor = Cursors.IBeam
            buttonIsHot = False
            Refresh()
        End If
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        If isTracking Then
            trackingToPoint.X = e.X
            trackingToPoint.Y = e.Y
            trackingRect.X = Math.Min(trackingBasePoint.X, trackingToPoint.X)
            trackingRect.Y = Math.Min(trackingBasePoint.Y, trackingToPoint.Y)
            trackingRect.Width = Math.Abs(trackingBasePoint.X - trackingToPoint.X)
            trackingRect.Height = Math.Abs(trackingBasePoint.Y - trackingToPoint.Y)
            ' Only the fractional character under the pointer is updated. Refresh then lets
            ' OnDrawTemp paint the live range over the unchanged buffer.
            trackingToCharIndex = TextRenderer.GetCharIndexAtPoint(textRenderer, trackingToPoint, True, trackingToIsOutOfBounds)
            Refresh()
            MyBase.OnMouseMove(e)
        Else
            ' Button hover is ignored while the scroll bar is hot, because the button overlaps the
            ' scroll bar column.
            If lHasButton AndAlso Not scrollBar.IsHot Then
                If buttonBounds.Contains(e.X, e.Y) Then
                    If Not buttonIsMouseDown AndAlso Not buttonIsHot Then
                        Cursor = Cursors.Arrow
                        buttonIsHot = True
                        Refresh()
                    End If
                    ' Move events over the button are forwarded while it is hot or pressed, and
                    ' MyBase.OnMouseMove is skipped.
                    OnButtonMouseMove(New MouseEventArgs(e.Button, e.Clicks, e.X - buttonBounds.X, e.Y - buttonBounds.Y, e.Delta))
                Else
                    If Not buttonIsMouseDown AndAlso buttonIsHot Then
                        Cursor = Cursors.IBeam
                        buttonIsHot = False
                        Refresh()
                    End If
                    MyBase.OnMouseMove(e)
                End If
            Else
                MyBase.OnMouseMove(e)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim lCharIndex, lCharLength As Integer
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                If isTracking Then
                    ' The rounded range is committed. For example, base 2.0 and current 2.3 round
                    ' to length 0, but the gap is more than 0.1, so one character is selected.
                    ' Math.Round rounds halves to even, so 2.5 rounds to 2.
                    If trackingBaseCharIndex < trackingToCharIndex Then
                        lCharIndex = CInt(Math.Round(trackingBaseCharIndex))
                        lCharLength = CInt(Math.Round(trackingToCharIndex) - lCharIndex)
                        If lCharLength = 0 AndAlso trackingToCharIndex - trackingBaseCharIndex > 0.1 Then lCharLength = 1
                    Else
                        lCharIndex = CInt(Math.Round(trackingToCharIndex))
                        lCharLength = CInt(Math.Round(trackingBaseCharIndex) - lCharIndex)
                        If lCharLength = 0 AndAlso trackingBaseCharIndex - trackingToCharIndex > 0.1 Then lCharLength = 1
                    End If
                    ' Tracking is stopped before the selection is committed, so
                    ' SetSelectionInternal's redraw includes the final highlight.
                    StopTracking(True)
                    If lCharIndex >= 0 Then SetSelectionInternal(lCharIndex, lCharLength)
                ElseIf buttonIsMouseDown Then
                    buttonIsMouseDown = False
                    Capture = False
                    ' Releasing over the button leaves it hot. Releasing elsewhere restores the
                    ' I-beam cursor.
                    If buttonBounds.Contains(e.X, e.Y) AndAlso Not buttonIsMouseDown Then buttonIsHot = True
                    If Not buttonIsHot Then Cursor = Cursors.IBeam
                    Refresh()
                    OnButtonMouseUp(New MouseEventArgs(e.Button, e.Clicks, e.X - buttonBounds.X, e.Y - buttonBounds.Y, e.Delta))
                    ' MyBase.OnMouseUp is skipped, so the scroll bar and MouseUp subscribers do
                    ' not see button releases.
                    Exit Sub
                End If
            Case Windows.Forms.MouseButtons.Right
            Case Windows.Forms.MouseButtons.Middle
        End Select
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overridable Sub OnRenderModeChanged(ByVal e As EventArgs)
        RaiseEvent RenderModeChanged(Me, e)
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        ' The layout bounds must be current before the base call, because the scroll bar's size
        ' handler reads LayoutBounds. SetAnchor then redraws with the new bounds.
        UpdateLayoutBounds()
        MyBase.OnResize(e)
        SetAnchor()
    End Sub

    Protected Overridable Sub OnSelectionChanged(ByVal e As EventArgs)
        RaiseEvent SelectionChanged(Me, e)
    End Sub

    Protected Overridable Sub OnTextChanged(ByVal e As TextChangeEventArgs)
        RaiseEvent TextChanged(Me, e)
    End Sub

    Protected Sub PreProcessText(ByRef txt As String)
        ' Called with ByRef, so the caller's string is replaced. Nothing becomes an empty string,
        ' carriage returns are removed so only line feeds mark breaks, and single-line text turns
        ' breaks into spaces.
        If txt Is Nothing Then txt = ""
        txt = txt.Replace(vbCr, "")
        If Not lMultiline Then txt = txt.Replace(vbLf, " ")
    End Sub

    Public Sub SelectAll()
        SetSelectionInternal(0, TextLength)
    End Sub

    Protected Overridable Sub SetAnchor()
        ' The text is anchored at its top edge, and the anchor's X moves with the alignment. For
        ' example, in bounds (3, 3, 174, 44) centred text anchors at X 90. A scroll value of 40
        ' moves Y to -37.
        Dim lAnchor As New PointF(lLayoutBounds.X, lLayoutBounds.Y)
        Dim lHAlignment As HorizontalAlignmentEnum
        ' The layout width is reset to the text area width on every call, which undoes the
        ' wrapping width UpdateAutoSize may have set.
        textObject.Angle = 0
        textObject.LayoutWidth = lLayoutBounds.Width
        Select Case lHorizontalAlignment
            Case HorizontalAlignmentEnum.Left
                lAnchor.X = lLayoutBounds.Left
                lHAlignment = HorizontalAlignmentEnum.Left
            Case HorizontalAlignmentEnum.Center
                lAnchor.X = 0.5 * (lLayoutBounds.Left + lLayoutBounds.Right)
                lHAlignment = HorizontalAlignmentEnum.Center
            Case HorizontalAlignmentEnum.Right
                lAnchor.X = lLayoutBounds.Right
                lHAlignment = HorizontalAlignmentEnum.Right
        End Select
        textObject.Alignment = New Alignment(VerticalAlignmentEnum.Top, lHAlignment)
        If scrollBar.IsActive Then lAnchor.Y -= scrollBar.Value
        textObject.Anchor = lAnchor
        If IsHandleCreated Then DrawInternal()
    End Sub

    Protected Overrides Sub SetBufferGraphicsProperties()
        Graphics.SmoothingMode = SmoothingMode.AntiAlias
        If lAutoSetRenderingHint Then
            ' Fonts below 15 points use ClearType grid fitting, and larger ones use plain
            ' anti-aliasing. The choice is copied back so that the getter reports the hint in use.
            If Font.SizeInPoints < 15 Then
                Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            Else
                Graphics.TextRenderingHint = TextRenderingHint.AntiAlias
            End If
            lGraphics_TextRenderingHint = Graphics.TextRenderingHint
        Else
            Graphics.TextRenderingHint = lGraphics_TextRenderingHint
        End If
    End Sub

    Protected Sub SetSelectionInternal(ByVal start As Integer, ByVal length As Integer)
        ' A request equal to the current selection returns here, without a redraw or
        ' SelectionChanged.
        If start = lSelectionStart AndAlso length = lSelectionLength Then Exit Sub
        '----clamp selection within bounds
        If start + length >= lTextLength Then length = (lTextLength - start)

        ' Either value at -1 gives an empty selected text, but the -1 values are still stored.
        If start = -1 OrElse length = -1 Then
            lSelectedText = ""
        Else
            lSelectedText = Text.Substring(start, length)
        End If

        lSelectionStart = start
        lSelectionLength = length
        lSelectionEnd = lSelectionStart + lSelectionLength

        ' The redraw comes before the event, so handlers see the highlight already drawn.
        DrawInternal()
        OnSelectionChanged(New EventArgs)
    End Sub

    Protected Overridable Sub SetTextInternal(ByVal e As TextChangeEventArgs, ByVal selStart As Integer, ByVal selLength As Integer)
        ' The text object applies the change first, so the new TextLength is known before the
        ' selection is clamped against it.
        TextObject.EditText(textObject, e)
        lTextLength = textRenderer.TextLength
        Dim lTestSelection As Boolean = selStart <> lSelectionStart OrElse selLength <> lSelectionLength
        If lTestSelection Then
            '----clamp selection within bounds
            If selStart + selLength >= lTextLength Then selLength = (lTextLength - selStart)

            If selStart = -1 OrElse selLength = -1 Then
                lSelectedText = ""
            Else
                lSelectedText = Text.Substring(selStart, selLength)
            End If

            lSelectionStart = selStart
            lSelectionLength = selLength
            lSelectionEnd = lSelectionStart + lSelectionLength
        End If
        ' The control is resized or re-anchored before TextChanged, so handlers see the new
        ' layout. SelectionChanged follows only if the selection differed.
        If lAutoSize Then UpdateAutoSize() Else SetAnchor()
        OnTextChanged(e)
        If lTestSelection Then OnSelectionChanged(New EventArgs)
    End Sub

    Private Sub SetTextObjForeColor()
        If Enabled Then
            textObject.TextStyle.ForeColor = ForeColor
        Else
            ' A disabled control draws its text halfway between fore and back colour.
            textObject.TextStyle.ForeColor = Color1.GetInterpolatedColor(ForeColor, BackColor, 0.5)
        End If
        DrawInternal()
    End Sub

    Private Sub StopTracking(Optional ByVal suppressRefresh As Boolean = False)
        If Not isTracking Then Exit Sub
        isTracking = False
        ' The indices are reset to -1, which OnDrawTemp treats as no drag range.
        trackingBaseCharIndex = -1
        trackingToCharIndex = -1
        Capture = False
        DrawInternal(suppressRefresh)
    End Sub

    ''' <summary>
    ''' The text area: the client area less LayoutMargin on each side and the internal margin
    ''' shared between both sides, and less the button (and 4 px of space) at the right end, as
    ''' UpdateAutoSize counts them. The button sits at the top right corner.
    ''' </summary>
    Private Sub UpdateLayoutBounds()
        ' For example, a 200 x 50 client area with margin 2 and a 16 px button gives an inset of
        ' 3, width 200 - 4 - 2 - 20 = 174 and height 44. The button is placed at (182, 2).
        Dim m As Integer = lLayoutMargin + layoutMarginInternal \ 2
        Dim w As Integer = ClientSize.Width - 2 * lLayoutMargin - layoutMarginInternal
        If lHasButton Then
            w -= CInt(buttonBounds.Width) + 4
            buttonBounds.Location = New PointF(ClientSize.Width - lLayoutMargin - buttonBounds.Width, lLayoutMargin)
        End If
        ' Negative sizes from a very small control are clamped to zero.
        lLayoutBounds = New Rectangle(m, m, Math.Max(0, w), Math.Max(0, ClientSize.Height - 2 * lLayoutMargin - layoutMarginInternal))
    End Sub

    Private Sub UpdateAutoSize()
        ' Measuring needs the buffer Graphics, so nothing happens before the handle exists.
        ' OnHandleCreated runs it again then.
        If Not IsHandleCreated Then Exit Sub
        Dim lMargin As Single = 2 * lLayoutMargin + layoutMarginInternal
        Dim lHPadding As Single = lMargin
        ' The horizontal padding includes the margins, the button and its 4 px gap. For example,
        ' margin 2 and a 16 px button give 6 + 20 = 26.
        If lHasButton Then lHPadding += buttonBounds.Width + 4
        If lAutoSizeWidth <= 0 Then
            textObject.LayoutWidth = 0
        Else
            ' With AutoSizeWidth 300 and padding 26 the text wraps at 274. The final width can
            ' still be narrower if the text is shorter.
            textObject.LayoutWidth = lAutoSizeWidth - lHPadding
        End If
        Dim lBounds As RectangleF

        If TextLength = 0 Then
            ' Empty text is measured as one "M", so an empty control keeps the height of one line.
            lBounds = New RectangleF(New Point, Graphics.MeasureString("M", Font, 0, StringFormat.GenericDefault))
        Else
            lBounds = textObject.GetBoundsWithMargin(Graphics)
        End If
        ' With text bounds of 120 x 30, padding 26 and margin 6, the control becomes 146 x 36.
        ' MyBase.Size is used because the Size and Height overloads here ignore heights while
        ' AutoSize is on.
        MyBase.Size = New Size(CInt(Math.Ceiling(lBounds.Width + lHPadding)), CInt(Math.Ceiling(lBounds.Height + lMargin)))
        ' OnResize is called directly so the layout bounds and anchor follow the new size, even if
        ' the size did not change.
        OnResize(New EventArgs)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case CType(m.Msg, WM_MessageEnum)
            Case WM_MessageEnum.Char
                ' Character messages get no handling here and go straight to the base class.
                Exit Select
            Case WM_MessageEnum.KeyDown
                Dim lKey As Keys = CType(CInt(m.WParam), Keys)
                ' Ctrl is read from the live keyboard state when the message is handled, not from
                ' the message itself.
                Dim lCtrl As Boolean = ((Control.ModifierKeys And Keys.Control) > 0)
                If lCtrl Then
                    Select Case lKey
                        Case Keys.A
                            SelectAll()
                            ' Handled shortcuts return before MyBase.WndProc, so the base class
                            ' and KeyDown subscribers never see them.
                            Exit Sub
                        Case Keys.C
                            Dim lText As String
                            ' With no selection the fallback text is copied. If that is empty too,
                            ' the clipboard is left untouched.
                            If lSelectedText = "" Then
                                lText = GetClipboardText()
                            Else
                                lText = lSelectedText
                            End If
                            If lText = "" Then Exit Sub
                            Clipboard.SetText(lText)
                            Exit Sub
                    End Select
                Else
                    Select Case lKey
                        Case Windows.Forms.Keys.Escape
                            ' Escape first cancels a drag in progress. Only without one does it
                            ' clear a committed selection. The message still goes on to the base
                            ' class.
                            If isTracking Then
                                StopTracking()
                            ElseIf lSelectionLength > 0 Then
                                ClearSelection()
                            End If
                    End Select
                End If
        End Select
        MyBase.WndProc(m)
    End Sub

    Partial Protected Class ScrollBarClass
      Implements IDisposable

        Private backBrush As New SolidBrush(Color1.FromHSL(0, 0, 90, 255))
        Private boundsBack As Rectangle
        Private boundsFore As Rectangle
        Private foreBrush As New SolidBrush(Color1.FromHSL(0, 0, 70, 255))
        Private foreBrushHot As New SolidBrush(Color1.FromHSL(0, 0, 60, 255))
        Private foreBrushTracking As New SolidBrush(Color1.FromHSL(0, 0, 40, 255))
        Private lIsActive As Boolean
        Private lIsTracking As Boolean
        ''' <summary>
        ''' Lower bound for Value during clicks and drags. Wheel scrolling and resizing use 0
        ''' instead.
        ''' </summary>
        Private layoutOffset As Integer
        Private lMaximum As Single
        ''' <summary>
        ''' Largest allowed Value, which is Maximum less the visible length and never negative.
        ''' UpdateBounds recomputes it.
        ''' </summary>
        Private maxTop As Single
        Private mouseDown As MouseButtons
        Private mouseInBack As Boolean
        Private mouseInFore As Boolean
        ''' <summary>
        ''' Visible length recorded at the last UpdateBounds. Parent_SizeChanged compares the new
        ''' layout size against it.
        ''' </summary>
        Private oldParentSize As Single
        Private lOrientation As ScrollOrientation
        Private parent As TextRendererMultilineControl
        ''' <summary>
        ''' Thumb pixels per content unit, which is visible length divided by Maximum, or 1 when
        ''' Maximum is zero.
        ''' </summary>
        Private scale As Single
        Private lThickness As Integer = 15
        Private trackingBasePoint As Point
        Private trackingBaseValue As Integer
        Private lValue As Integer

        Public Property BackColor As Color
            Get
                Return backBrush.Color
            End Get
            Set(ByVal value As Color)
                backBrush.Color = value
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return foreBrush.Color
            End Get
            Set(ByVal value As Color)
                foreBrush.Color = value
            End Set
        End Property

        Public Property IsActive As Boolean
            Get
                Return lIsActive
            End Get
            Set(ByVal value As Boolean)
                ' Deactivating resets Value to 0 and clears hover and drag state, so a bar that
                ' becomes active again starts at the top.
                lIsActive = value
                If lIsActive Then
                    UpdateBounds()
                Else
                    lIsTracking = False
                    mouseInFore = False
                    mouseInBack = False
                    lValue = 0
                End If
            End Set
        End Property

        Public ReadOnly Property IsHot As Boolean
            Get
                ' The bar is hot only while active with the pointer over the track or the thumb.
                ' The parent uses this to hide its button and to leave presses to the bar.
                If Not lIsActive OrElse Not (mouseInFore OrElse mouseInBack) Then Return False
                Return True
            End Get
        End Property

        Public ReadOnly Property IsTracking As Boolean
            Get
                Return lIsTracking
            End Get
        End Property

        Public Property Maximum As Single
            Get
                Return lMaximum
            End Get
            Set(ByVal value As Single)
                lMaximum = value
                ' Re-derives maxTop, scale and the thumb, so a smaller Maximum also pulls Value
                ' back within range.
                UpdateBounds()
            End Set
        End Property

        Public ReadOnly Property Orientation As ScrollOrientation
            Get
                Return lOrientation
            End Get
        End Property

        Public ReadOnly Property Thickness As Integer
            Get
                Return lThickness
            End Get
        End Property

        Public Property Value As Integer
            Get
                Return lValue
            End Get
            Set(ByVal value As Integer)
                lValue = value
                ' UpdateBounds clamps the new value to maxTop before the parent re-anchors the
                ' text.
                UpdateBounds()
                parent.NotifyScrollBarValueChanged()
            End Set
        End Property

        Public Sub New(ByVal parent As TextRendererMultilineControl, ByVal orientation As ScrollOrientation)
            Me.parent = parent
            lOrientation = orientation
            ' These are the parent's public events, so they fire only when the parent's overrides
            ' call the base handlers. Button presses and handled double clicks never reach the
            ' bar.
            AddHandler parent.MouseDown, AddressOf Parent_MouseDown
            AddHandler parent.MouseLeave, AddressOf Parent_MouseLeave
            AddHandler parent.MouseMove, AddressOf Parent_MouseMove
            AddHandler parent.MouseUp, AddressOf Parent_MouseUp
            AddHandler parent.MouseWheel, AddressOf Parent_MouseWheel
            AddHandler parent.SizeChanged, AddressOf Parent_SizeChanged
        End Sub

        Public Sub Paint(ByVal g As Graphics)
            If Not lIsActive Then Exit Sub
            ' The bar is drawn only while dragged or hovered, so it stays hidden until the pointer
            ' reaches its track.
            If Not lIsTracking AndAlso Not mouseInBack Then Exit Sub
            g.FillRectangle(backBrush, boundsBack)
            If lIsTracking Then
                g.FillRectangle(foreBrushTracking, boundsFore)
            ElseIf mouseInFore Then
                g.FillRectangle(foreBrushHot, boundsFore)
            Else
                g.FillRectangle(foreBrush, boundsFore)
            End If
        End Sub

        Private Sub Parent_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
            If Not lIsActive Then Exit Sub
            ' A left press on the thumb or a middle press anywhere starts a drag. The value and
            ' point at the start are stored so that moves are measured from them.
            If (e.Button = Windows.Forms.MouseButtons.Left AndAlso mouseInFore) OrElse e.Button = Windows.Forms.MouseButtons.Middle Then
                trackingBaseValue = lValue
                trackingBasePoint = e.Location
                lIsTracking = True
                parent.Capture = True
                parent.DrawInternal()
                mouseDown = e.Button
            ElseIf e.Button = Windows.Forms.MouseButtons.Left AndAlso mouseInBack Then
                Dim lDelta As Integer
                If lOrientation = Windows.Forms.ScrollOrientation.HorizontalScroll Then
                    lDelta = Math.Sign(e.Location.X - lValue * scale)
                Else
                    lDelta = Math.Sign(e.Location.Y - lValue * scale)
                End If
                ' A left press on the track jumps a tenth of Maximum toward the press. For
                ' example, Maximum 400 gives a step of 40.
                lDelta = 0.1 * lMaximum * lDelta
                Value = Math1.Bounded(lValue + lDelta, layoutOffset, maxTop)
            End If
        End Sub

        Private Sub Parent_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
            ' Hover state is cleared only if the bar was hot, which avoids a redraw on every
            ' leave.
            If IsHot Then
                mouseInBack = False
                mouseInFore = False
                parent.Cursor = Cursors.IBeam
                parent.DrawInternal()
            End If
        End Sub

        Private Sub Parent_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
            If Not lIsActive Then Exit Sub
            If lIsTracking Then
                Dim lDelta As Integer
                If lOrientation = Windows.Forms.ScrollOrientation.HorizontalScroll Then
                    lDelta = e.Location.X - trackingBasePoint.X
                Else
                    lDelta = e.Location.Y - trackingBasePoint.Y
                End If
                If mouseDown = Windows.Forms.MouseButtons.Left Then
                    ' A thumb drag converts pixels to content units. For example, 10 px at scale
                    ' 0.25 moves Value by 40. A middle drag moves the content with the pointer one
                    ' to one, in the opposite direction.
                    Value = Math1.Bounded(trackingBaseValue + lDelta / scale, layoutOffset, maxTop)
                Else
                    Value = Math1.Bounded(trackingBaseValue - lDelta, layoutOffset, maxTop)
                End If
                ' The parent is re-anchored again after the Value setter has already done so
                ' through NotifyScrollBarValueChanged.
                parent.SetAnchor()
            Else
                UpdateVisibility(e.Location)
            End If
        End Sub

        Private Sub Parent_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
            If Not lIsActive Then Exit Sub
            If lIsTracking Then
                lIsTracking = False
                parent.Capture = False
                ' When a drag ends off the bar, hover is cleared here, because UpdateVisibility
                ' ignores moves while dragging.
                If Not boundsBack.Contains(e.Location) Then mouseInBack = False
                If Not boundsFore.Contains(e.Location) Then mouseInFore = False
                If Not IsHot Then parent.Cursor = Cursors.IBeam
                parent.DrawInternal()
            End If
        End Sub

        Private Sub Parent_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
            If Not lIsActive Then Exit Sub
            ' One wheel notch scrolls a tenth of Maximum. Scrolling away from the user gives a
            ' positive Delta and moves toward the top.
            Dim lDelta As Integer = -0.1 * lMaximum * Math.Sign(e.Delta)
            Value = Math1.Bounded(lValue + lDelta, 0, maxTop)
        End Sub

        Private Sub Parent_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            '----depends upon layout bounds being updated BEFORE this is fired
            Dim lDelta As Integer
            If lOrientation = Windows.Forms.ScrollOrientation.HorizontalScroll Then
                lDelta = CInt(parent.LayoutBounds.Width - oldParentSize)
            Else
                lDelta = CInt(parent.LayoutBounds.Height - oldParentSize)
            End If
            ' The new value uses the old scale and maxTop, before UpdateBounds refreshes them. For
            ' example, growing from 100 to 120 px at scale 0.25 adds 80.
            Dim lNewValue As Integer = Math1.Bounded(lValue + lDelta / scale, 0, maxTop)
            UpdateBounds()
            ' The value is assigned directly, without the Value setter, so the parent is not
            ' re-anchored here. DrawInternal is called only when the value actually changed.
            If lIsActive AndAlso lNewValue <> lValue Then
                lValue = lNewValue
                parent.DrawInternal()
            End If
        End Sub

        ''' <summary>
        ''' The track runs along the right (or bottom) edge of the control over the layout
        ''' bounds, and the thumb shows the visible share of Maximum at Value. Value runs from 0
        ''' to maxTop, Maximum less the visible length, and is kept within it.
        ''' </summary>
        Private Sub UpdateBounds()
            Dim lb As Rectangle = parent.LayoutBounds
            Dim visible As Single
            If lOrientation = Windows.Forms.ScrollOrientation.HorizontalScroll Then
                boundsBack = New Rectangle(lb.Left, parent.ClientSize.Height - lThickness, lb.Width, lThickness)
                visible = lb.Width
            Else
                boundsBack = New Rectangle(parent.ClientSize.Width - lThickness, lb.Top, lThickness, lb.Height)
                visible = lb.Height
            End If
            oldParentSize = visible
            ' For example, a 100 px area and Maximum 400 give maxTop 300, scale 0.25 and a 25 px
            ' thumb. A Value of 200 puts the thumb 50 px below the track top.
            maxTop = Math.Max(0, lMaximum - visible)
            If lValue > maxTop Then lValue = CInt(maxTop)
            If lMaximum > 0 Then scale = visible / lMaximum Else scale = 1
            ' When the content fits, the scale is above 1, and the thumb is capped at the track
            ' length.
            Dim thumbLength As Integer = CInt(Math.Min(visible, visible * scale))
            If lOrientation = Windows.Forms.ScrollOrientation.HorizontalScroll Then
                boundsFore = New Rectangle(CInt(boundsBack.Left + lValue * scale), boundsBack.Top, thumbLength, lThickness)
            Else
                boundsFore = New Rectangle(boundsBack.Left, CInt(boundsBack.Top + lValue * scale), lThickness, thumbLength)
            End If
        End Sub

        Private Sub UpdateVisibility(ByVal cursorLocation As Point)
            ' Hover state is frozen during a drag, so the bar stays drawn even if the pointer
            ' leaves it.
            If IsTracking Then Exit Sub
            Dim lNeedsRedraw As Boolean, lWasHot As Boolean = IsHot
            If mouseInBack AndAlso Not boundsBack.Contains(cursorLocation) Then
                mouseInBack = False
                lNeedsRedraw = True
            ElseIf Not mouseInBack AndAlso boundsBack.Contains(cursorLocation) Then
                mouseInBack = True
                lNeedsRedraw = True
            End If
            If mouseInFore AndAlso Not boundsFore.Contains(cursorLocation) Then
                mouseInFore = False
                lNeedsRedraw = True
            ElseIf Not mouseInFore AndAlso boundsFore.Contains(cursorLocation) Then
                mouseInFore = True
                lNeedsRedraw = True
            End If
            ' The cursor changes only when hot state flips, so moves inside the bar do not reset
            ' it on every event.
            If IsHot <> lWasHot Then
                If IsHot Then
                    parent.Cursor = Cursors.Arrow
                Else
                    parent.Cursor = Cursors.IBeam
                End If
            End If
            If lNeedsRedraw Then parent.DrawInternal()
        End Sub

        Private disposedValue As Boolean

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                    ' Detaching from the parent's events stops a disposed bar from handling the
                    ' parent's later mouse and size events.
                    RemoveHandler parent.MouseDown, AddressOf Parent_MouseDown
                    RemoveHandler parent.MouseLeave, AddressOf Parent_MouseLeave
                    RemoveHandler parent.MouseMove, AddressOf Parent_MouseMove
                    RemoveHandler parent.MouseUp, AddressOf Parent_MouseUp
                    RemoveHandler parent.MouseWheel, AddressOf Parent_MouseWheel
                    RemoveHandler parent.SizeChanged, AddressOf Parent_SizeChanged
                    backBrush.Dispose()
                    foreBrush.Dispose()
                    foreBrushHot.Dispose()
                    foreBrushTracking.Dispose()
                End If
            End If
            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Class
