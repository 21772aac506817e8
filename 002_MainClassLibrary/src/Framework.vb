' Provides a bottom-docked status strip for progress and messages, and text boxes that hold either
' a number or a numeric range. The strip runs in one of two modes. In progress mode, StartProgress
' shows a caption, a bar and an optional button; SetProgress or Increase then move the bar, and
' EndProgress hides them all. In message mode, PostMessage shows text with a blinking icon that a
' timer clears. Progress calls made off the strip's creating thread are passed to TryInvoke with a
' delegate to the same method. NumericRangeTextBox keeps a pair of numbers inside
' Minimum..Maximum; NumericTextBox formats its text from the number held in its
' NumericValidationRules object.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Implements IStatusMonitor so work code can report progress through the interface or through
''' HandleStatusEvent without touching the strip's items directly.
''' </summary>
Public Class StatusStrip
    Inherits System.Windows.Forms.StatusStrip
    Implements IStatusMonitor

    ''' <summary>
    ''' These three delegate types match SetProgressInternal and the two StartProgress overloads, so
    ''' each can pass itself and its arguments to TryInvoke when InvokeRequired is true.
    ''' </summary>
    Delegate Sub SetProgressInternalHandler(ByVal val As Double, ByVal captionText As String, ByVal setCaption As Boolean)
    Delegate Sub StartProgressHandler(ByVal captionText As String, ByVal progressBarMaxValue As Double, ByVal buttonText As String, ByVal buttonImage As Image)
    Delegate Sub StartProgressHandler1(ByVal captionText As String, ByVal buttonText As String, ByVal buttonImage As Image)

    Public Event ButtonClick As EventHandler Implements IStatusMonitor.ButtonClick
    ''' <summary>
    ''' Length in milliseconds of the bright phase of a message icon; the dark phase lasts half as
    ''' long, and 0 turns blinking off in PostMessage.
    ''' </summary>
    Private lBlinkingInterval As Integer = 500
    Dim blinkTimer As New Timer
    Dim lButton As New ToolStripButton("tsb1")
    Dim buttonTextSeparator As New ToolStripSeparator
    ''' <summary>
    ''' Set only by DisableParentControls and cleared by EnableParentControls, so that repeated
    ''' calls of either method do nothing.
    ''' </summary>
    Dim controlsDisabled As Boolean
    ''' <summary>
    ''' Holds the sibling controls that were already disabled before DisableParentControls ran, so
    ''' EnableParentControls can leave them disabled.
    ''' </summary>
    Dim disabledControls As List(Of Control)
    ''' <summary>
    ''' Progress span that one of the bar's 20 divisions stands for; the bar is redrawn only when
    ''' the value has moved at least this far.
    ''' </summary>
    Dim divisionIncrement As Double
    Dim hideTimer As New System.Windows.Forms.Timer
    Dim imageBright As Boolean
    Dim label As New ToolStripLabel("")
    ''' <summary>
    ''' Time of the last Application.DoEvents call; SetProgressInternal uses it to pump messages no
    ''' more than about once a second.
    ''' </summary>
    Dim lastDoEventsTime As DateTime
    Dim messageType As StatusMessageTypeEnum = StatusMessageTypeEnum.None
    Dim progressBar As New ToolStripProgressBar("tsp1")

    Const progressBarDivisions = 20
    ''' <summary>
    ''' progressPreviousValue is the value at the last redraw of the bar, while progressCurrentValue
    ''' is the latest value given; Increase adds to the latest value.
    ''' </summary>
    Dim progressMaxValue, progressCurrentValue, progressPreviousValue As Double

    Property BlinkingInterval() As Integer
        Get
            BlinkingInterval = lBlinkingInterval
        End Get
        Set(ByVal value As Integer)
            lBlinkingInterval = value
        End Set
    End Property

    Public ReadOnly Property Button() As ToolStripButton
        Get
            Return lButton
        End Get
    End Property

    <Browsable(False)>
    Property LabelText() As String
        Get
            Return label.Text
        End Get
        Set(ByVal value As String)
            ' An empty string hides the label, so no empty gap is left in the strip.
            label.Text = value
            label.Visible = (value <> "")
        End Set
    End Property

    Private Sub Button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent ButtonClick(sender, e)
    End Sub

    ''' <summary>
    ''' Swaps between the bright and dark icon for the current message type. PostMessage sets
    ''' imageBright to True, so the first tick shows the dark icon for half the interval and the
    ''' next tick shows the bright one for the full interval. With 500, that is 250 ms dark and 500
    ''' ms bright.
    ''' </summary>
    Private Sub BlinkTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim im As Image = Nothing
        imageBright = Not imageBright
        Select Case messageType
            Case StatusMessageTypeEnum.Error
                If imageBright Then
                    im = My.Resources.Resources.Icon16_Error
                Else
                    im = My.Resources.Resources.Icon16_Error_Dark
                End If
            Case StatusMessageTypeEnum.Exclamation
                If imageBright Then
                    im = My.Resources.Icon16_Exclamation
                Else
                    im = My.Resources.Icon16_Exclamation_Dark
                End If
            Case StatusMessageTypeEnum.Information
                If imageBright Then
                    im = My.Resources.Icon16_Information
                Else
                    im = My.Resources.Icon16_Information_Dark
                End If
            Case StatusMessageTypeEnum.None
                im = Nothing
        End Select
        label.Image = im
        If imageBright Then
            blinkTimer.Interval = lBlinkingInterval
        Else
            blinkTimer.Interval = lBlinkingInterval / 2
        End If
    End Sub

    ''' <summary>
    ''' Stops both timers before clearing the label, so a pending tick cannot redraw an icon or
    ''' clear a message posted later.
    ''' </summary>
    Sub ClearMessage()
        hideTimer.Stop()
        blinkTimer.Stop()
        messageType = StatusMessageTypeEnum.None
        label.Image = Nothing
        label.Text = ""
        label.Visible = False
    End Sub

    ''' <summary>
    ''' Handlers are detached before the base disposes the items so the timers and items no
    ''' longer call back into this strip. The timers are stopped too: under Mono a message's
    ''' timer still running after its form has closed brings the process down.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        hideTimer.Dispose() : blinkTimer.Dispose()
        RemoveHandler hideTimer.Tick, AddressOf HideLabelTimer_Tick
        RemoveHandler blinkTimer.Tick, AddressOf BlinkTimer_Tick
        RemoveHandler lButton.Click, AddressOf Button_Click
        RemoveHandler label.Click, AddressOf Label_Click
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Disables every control on the parent form, then re-enables the strip itself, since the strip
    ''' is also one of Parent.Controls and must stay usable for its button.
    ''' </summary>
    Sub DisableParentControls()
        Dim c As Control
        If controlsDisabled Then Exit Sub
        disabledControls = New List(Of Control)
        For Each c In Parent.Controls
            If Not c.Enabled Then disabledControls.Add(c)
            c.Enabled = False
        Next
        controlsDisabled = True
        Enabled = True
    End Sub

    Sub EnableParentControls()
        Dim c As Control
        If Not controlsDisabled Then Exit Sub
        ' Skips the controls that were disabled before DisableParentControls ran, so their earlier
        ' state is restored rather than forced to enabled.
        For Each c In Parent.Controls
            If Not disabledControls.Contains(c) Then c.Enabled = True
        Next
        controlsDisabled = False
    End Sub

    Sub EndProgress() Implements IStatusMonitor.EndProgress
        If InvokeRequired Then
            TryInvoke(New IO1.GenericDelegate(AddressOf EndProgress))
        Else
            ' The caption label is hidden along with the bar and the button; the overload that
            ' takes a message shows the label again through PostMessage.
            label.Visible = False
            progressBar.Visible = False
            progressBar.Style = ProgressBarStyle.Blocks
            lButton.Visible = False
            buttonTextSeparator.Visible = False
            Parent.UseWaitCursor = False
        End If
    End Sub

    Sub EndProgress(msg As String, Optional delay As Integer = 8000,
                    Optional messageType As StatusMessageTypeEnum = StatusMessageTypeEnum.None)
        EndProgress()
        PostMessage(msg, delay, messageType)
    End Sub

    ''' <summary>
    ''' Turns a StatusEventArgs into the matching call. A Nothing caption selects the overload that
    ''' leaves the label unchanged, and a MaxValue of 0 selects the marquee form of StartProgress.
    ''' </summary>
    Public Sub HandleStatusEvent(e As StatusEventArgs) Implements IStatusMonitor.HandleStatusEvent
        Select Case e.EventType
            Case StatusEventType.ButtonClick
                Button_Click(Button, New EventArgs)
            Case StatusEventType.EndProgress
                If e.Message Is Nothing Then
                    EndProgress()
                Else
                    EndProgress(e.Message)
                End If
            Case StatusEventType.Caption
                label.Text = e.CaptionText
            Case StatusEventType.Increase
                If e.CaptionText Is Nothing Then
                    Increase(e.Increment)
                Else
                    Increase(e.CaptionText, e.Increment)
                End If
            Case StatusEventType.SetProgress
                If e.CaptionText Is Nothing Then
                    SetProgress(e.SetProgress)
                Else
                    SetProgress(e.SetProgress, e.CaptionText)
                End If
            Case StatusEventType.StartProgress
                If e.MaxValue = 0 Then
                    StartProgress(e.CaptionText, e.ButtonText, e.ButtonImage)
                Else
                    StartProgress(e.CaptionText, e.MaxValue, e.ButtonText, e.ButtonImage)
                End If
        End Select
    End Sub

    Private Sub HideLabelTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        ClearMessage()
    End Sub

    Sub Increase(Optional increment As Double = 1) Implements IStatusMonitor.Increase
        ' Adds to the last value given rather than the last value drawn. For example, with a
        ' maximum of 100, Increase(3) called twice moves progressCurrentValue from 0 to 6, even
        ' though the bar is redrawn only once the value reaches 5.
        SetProgressInternal(progressCurrentValue + increment, "", False)
    End Sub

    Sub Increase(captionText As String, Optional increment As Double = 1) _
        Implements IStatusMonitor.Increase
        SetProgressInternal(progressCurrentValue + increment, captionText, True)
    End Sub

    ''' <summary>
    ''' Clicking a message opens it in a message box, which shows text the strip might truncate.
    ''' With no message type, icon keeps its default value.
    ''' </summary>
    Private Sub Label_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim icon As MessageBoxIcon
        If label.Text <> "" Then
            Select Case messageType
                Case StatusMessageTypeEnum.Error
                    icon = MessageBoxIcon.Error
                Case StatusMessageTypeEnum.Exclamation
                    icon = MessageBoxIcon.Exclamation
                Case StatusMessageTypeEnum.Information
                    icon = MessageBoxIcon.Information
            End Select
            MessageBox.Show(Me, label.Text, "Message", MessageBoxButtons.OK, icon)
        End If
    End Sub

    ''' <summary>
    ''' Adds the bar, the button, the separator and the label in that order and hides them all;
    ''' StartProgress or PostMessage makes them visible. TextBeforeImage with MiddleRight places a
    ''' message icon to the right of its text.
    ''' </summary>
    Sub New()

        Me.Dock = Windows.Forms.DockStyle.Bottom
        Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() _
            {Me.progressBar, Me.lButton, Me.buttonTextSeparator, Me.label})
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "StatusStrip1"
        Me.progressBar.Size = New System.Drawing.Size(100, 16)
        Me.progressBar.Visible = False
        Me.lButton.Size = New System.Drawing.Size(100, 100)
        Me.lButton.AutoSize = True
        Me.lButton.Visible = False
        Me.buttonTextSeparator.Visible = False
        Me.label.Size = New System.Drawing.Size(111, 17)
        Me.label.Visible = False
        Me.label.Alignment = ToolStripItemAlignment.Left
        Me.label.TextImageRelation = TextImageRelation.TextBeforeImage
        Me.label.ImageAlign = Drawing.ContentAlignment.MiddleRight
        blinkTimer.Interval = lBlinkingInterval

        AddHandler hideTimer.Tick, AddressOf HideLabelTimer_Tick
        AddHandler blinkTimer.Tick, AddressOf BlinkTimer_Tick
        AddHandler lButton.Click, AddressOf Button_Click
        AddHandler label.Click, AddressOf Label_Click

    End Sub

    Sub PostMessage(msg As String, _
                    Optional ByVal delay As Integer = 8000, _
                    Optional ByVal messageType As StatusMessageTypeEnum = StatusMessageTypeEnum.None)

        ' Clearing first stops the timers of any earlier message, so its hide delay cannot cut the
        ' new message short.
        ClearMessage()
        ' Each line-feed character becomes a space. For example, "Saved" & vbLf & "3 files" shows
        ' as "Saved 3 files".
        label.Text = msg.Replace(Chr(10), " ")
        label.Visible = True
        Me.messageType = messageType
        imageBright = True
        Select Case Me.messageType
            Case StatusMessageTypeEnum.Error
                My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Hand)
                label.Image = My.Resources.Icon16_Error
            Case StatusMessageTypeEnum.Exclamation
                My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Exclamation)
                label.Image = My.Resources.Icon16_Exclamation
            Case StatusMessageTypeEnum.Information
                label.Image = My.Resources.Icon16_Information
        End Select

        ' A blinking interval of 0 leaves the icon steady in its bright form.
        If lBlinkingInterval <> 0 Then
            blinkTimer.Interval = lBlinkingInterval
            blinkTimer.Start()
        End If

        ' A delay of 0 keeps the message until ClearMessage, another PostMessage or StartProgress
        ' removes it.
        If delay <> 0 Then
            hideTimer.Interval = delay
            hideTimer.Start()
        End If

    End Sub

    Private Sub SetProgressInternal(ByVal val As Double, ByVal captionText As String, ByVal setCaption As Boolean)
        If InvokeRequired Then
            TryInvoke(New SetProgressInternalHandler(AddressOf SetProgressInternal), val, captionText, setCaption)
            Exit Sub
        End If
        ' In marquee style the bar animates by itself, so given values are ignored and only the
        ' caption can change.
        If progressBar.Style <> ProgressBarStyle.Marquee Then
            progressCurrentValue = val
            ' Worked example: with a maximum of 200, divisionIncrement is 10 and the bar's Maximum
            ' is 20. A value of 50 after a previous value of 40 differs by 10, so the bar is set
            ' to Min(50/200, 1)*20 = 5. A later value of 55 differs by only 5, so the bar stays at
            ' 5, but progressCurrentValue becomes 55. Math.Min keeps values past the maximum at
            ' the full 20.
            If val - progressPreviousValue >= divisionIncrement Then
                progressBar.Value = Math.Min(val / progressMaxValue, 1) * progressBarDivisions
                progressPreviousValue = val
            End If
        End If
        If setCaption Then label.Text = captionText
        ' Pumps the message queue so the bar and caption repaint during long work on the UI
        ' thread, but only once more than 1000 ms have passed, to limit the cost and the
        ' re-entrancy of DoEvents.
        If (DateTime.Now - lastDoEventsTime).TotalMilliseconds > 1000 Then
            Windows.Forms.Application.DoEvents()
            lastDoEventsTime = DateTime.Now
        End If
    End Sub

    Sub SetProgress(ByVal value As Double) Implements IStatusMonitor.SetProgress
        SetProgressInternal(value, "", False)
    End Sub

    Sub SetProgress(ByVal value As Double, ByVal captionText As String) Implements IStatusMonitor.SetProgress
        SetProgressInternal(value, captionText, True)
    End Sub

    Sub StartProgress(ByVal captionText As String,
                      ByVal progressBarMaxValue As Double,
                      Optional ByVal buttonText As String = "",
                      Optional ByVal buttonImage As Image = Nothing) Implements IStatusMonitor.StartProgress
        ' A maximum of zero or below cannot be divided into steps, so the indeterminate marquee
        ' form is used instead. This check runs before the thread check, so the fallback also
        ' marshals itself.
        If progressBarMaxValue <= 0 Then
            StartProgress(captionText, buttonText, buttonImage)
            Exit Sub
        End If
        If InvokeRequired Then
            TryInvoke(New StartProgressHandler(AddressOf StartProgress), captionText, progressBarMaxValue, buttonText, buttonImage)
        Else
            ClearMessage()
            Parent.UseWaitCursor = True
            ' For example, a maximum of 1000 gives steps of 50. The bar always runs from 0 to
            ' progressBarDivisions, whatever the caller's maximum is.
            divisionIncrement = progressBarMaxValue / progressBarDivisions
            progressBar.Maximum = progressBarDivisions
            progressBar.Style = ProgressBarStyle.Continuous
            progressMaxValue = progressBarMaxValue
            progressCurrentValue = 0
            progressPreviousValue = 0
            progressBar.Value = 0
            label.Text = captionText
            label.Visible = True
            progressBar.Visible = True
            ' The button and its separator appear only when there is text or an image for the
            ' button; otherwise they stay hidden from the previous run.
            If buttonText <> "" OrElse buttonImage IsNot Nothing Then
                lButton.Text = buttonText
                lButton.Image = buttonImage
                lButton.Visible = True
                buttonTextSeparator.Visible = True
            End If
            ' Shows the strip at once and starts the one-second DoEvents window for
            ' SetProgressInternal.
            Windows.Forms.Application.DoEvents()
            lastDoEventsTime = DateTime.Now
        End If
    End Sub

    Sub StartProgress(ByVal captionText As String,
                      Optional ByVal buttonText As String = "",
                      Optional ByVal buttonImage As Image = Nothing) Implements IStatusMonitor.StartProgress
        If InvokeRequired Then
            TryInvoke(New StartProgressHandler1(AddressOf StartProgress), captionText, buttonText, buttonImage)
        Else
            ClearMessage()
            Parent.UseWaitCursor = True
            ' Same setup as the counted overload, except for Marquee style; SetProgress and
            ' Increase then change only the caption.
            progressBar.Maximum = progressBarDivisions
            progressBar.Style = ProgressBarStyle.Marquee
            progressCurrentValue = 0
            progressPreviousValue = 0
            progressBar.Value = 0
            label.Text = captionText
            label.Visible = True
            progressBar.Visible = True
            If buttonText <> "" OrElse buttonImage IsNot Nothing Then
                lButton.Text = buttonText
                lButton.Image = buttonImage
                lButton.Visible = True
                buttonTextSeparator.Visible = True
            End If
            Windows.Forms.Application.DoEvents()
            lastDoEventsTime = DateTime.Now
        End If
    End Sub

End Class

''' <summary>
''' Text box for a single number "X" or a range "X, Y". It keeps Number0 &lt;= Number1, both within
''' Minimum..Maximum, and parses the text into them when the text is valid.
''' </summary>
Public Class NumericRangeTextBox
    Inherits ValidatingTextBox

    Private lMaximum As Double
    Private lMinimum As Double
    Private lNumber0 As Double
    Private lNumber1 As Double

    ''' <summary>
    ''' Moves the range and Minimum down so they fit under the new maximum, then rewrites the text
    ''' if anything moved. Example: Minimum 0 with range 2, 8; setting Maximum to 5 gives "2, 5".
    ''' Setting it to -1 gives Number1 = -1, Minimum = -1 and Number0 = -1, so the text becomes
    ''' "-1".
    ''' </summary>
    Property Maximum() As Double
        Get
            Return lMaximum
        End Get
        Set(ByVal value As Double)
            lMaximum = value
            Dim changed As Boolean
            If lNumber1 > lMaximum Then
                lNumber1 = lMaximum
                changed = True
            End If
            If lMaximum < lMinimum Then
                lMinimum = lMaximum
                changed = True
            End If
            If lNumber0 < lMinimum Then
                lNumber0 = lMinimum
                changed = True
            End If
            If lNumber0 > Number1 Then
                lNumber0 = lNumber1
                changed = True
            End If
            If changed Then SyncText()
        End Set
    End Property

    ''' <summary>
    ''' Mirror of Maximum: Number0 and Maximum are raised first, then Number1 is lifted to Number0
    ''' if needed. Example: Maximum 10 with range 2, 8; setting Minimum to 12 gives Number0 = 12,
    ''' Maximum = 12 and Number1 = 12, so the text becomes "12".
    ''' </summary>
    Property Minimum() As Double
        Get
            Return lMinimum
        End Get
        Set(ByVal value As Double)
            lMinimum = value
            Dim changed As Boolean
            If lNumber0 < lMinimum Then
                lNumber0 = lMinimum
                changed = True
            End If
            If lMaximum < lMinimum Then
                lMaximum = lMinimum
                changed = True
            End If
            If lNumber1 > lMaximum Then
                lNumber1 = lMaximum
                changed = True
            End If
            If lNumber0 > Number1 Then
                lNumber1 = lNumber0
                changed = True
            End If
            If changed Then SyncText()
        End Set
    End Property

    ReadOnly Property Number0() As Double
        Get
            Return lNumber0
        End Get
    End Property

    ReadOnly Property Number1() As Double
        Get
            Return lNumber1
        End Get
    End Property

    Protected Overrides Sub OnNotValidated(e As EventArgs)
        MyBase.OnNotValidated(e)
        ' Parses the text again so Number0 and Number1 follow it; they are updated only if the
        ' text is valid.
        TextIsValid()
    End Sub

    Protected Overrides Sub OnValidating(e As System.ComponentModel.CancelEventArgs)
        ' Unchanged text is not checked again. When e.Cancel is set, focus stays in the box, and
        ' Validating handlers registered through the base only run for valid text.
        If Text = lOldText Then Exit Sub
        Dim errMsg As String = ""
        e.Cancel = Not TextIsValid(errMsg)
        If errMsg <> "" Then SetError(errMsg)
        If Not e.Cancel Then MyBase.OnValidating(e)
    End Sub

    Public Overrides Sub SetTextWithoutValidation(ByVal text As String)
        MyBase.SetTextWithoutValidation(text)
        TextIsValid()
    End Sub

    ''' <summary>
    ''' Writes a single number when both ends are equal, which TextIsValid reads back as the same
    ''' pair.
    ''' </summary>
    Private Sub SyncText()
        If lNumber0 = lNumber1 Then
            Text = lNumber0.ToString
        Else
            Text = lNumber0.ToString & ", " & lNumber1.ToString
        End If
    End Sub

    ''' <summary>
    ''' Splits on commas: one part sets both ends to the same number, two parts give the two ends,
    ''' and any other count fails. "3, 7" gives 3 and 7, while "7, 3" fails because Y &lt; X. The
    ''' range check against Minimum and Maximum is inclusive. Number0 and Number1 change only when
    ''' every check passes.
    ''' </summary>
    Function TextIsValid(Optional ByRef errMsg As String = "") As Boolean
        Dim d0, d1 As Double
        Dim stringValues As String() = Text.Split(",".ToCharArray)
        If stringValues.Length = 1 Then
            If Not Double.TryParse(stringValues(0), d0) Then
                errMsg = "Text must have the form 'X' or 'X, Y' where 'X' and 'Y' are numbers"
                Return False
            Else
                d1 = d0
            End If
        ElseIf stringValues.Length = 2 Then
            If Not Double.TryParse(stringValues(0), d0) OrElse Not Double.TryParse(stringValues(1), d1) Then
                errMsg = "Invalid range string; text must have the form 'X, Y'."
                Return False
            End If
        Else
            errMsg = "Text must have the form 'X' or 'X, Y' where 'X' and 'Y' are numbers"
            Return False
        End If
        If d1 < d0 Then
            errMsg = "Invalid range string; text must have the form 'X, Y', where X is less than or " &
                "equal to Y."
            Return False
        ElseIf d0 < lMinimum OrElse d1 > lMaximum Then
            errMsg = "Invalid range string; numbers must be between " & lMinimum.ToString & " and " & _
                lMaximum.ToString & "."
            Return False
        End If
        lNumber0 = d0
        lNumber1 = d1
        Return True
    End Function

End Class

''' <summary>
''' Text box for a single number. The number and its limits are held in a NumericValidationRules
''' object, and the shown text is produced from the number through Format.
''' </summary>
Public Class NumericTextBox
    Inherits ValidatingTextBox

    ''' <summary>
    ''' "auto" picks formatting from IsIntegralValue, "" uses plain ToString, and any other value is
    ''' passed to Double.ToString as a format string.
    ''' </summary>
    Dim lFormat As String = "auto"
    Protected validationRules As NumericValidationRules = New NumericValidationRules

    <Category("Custom"), Description(
        "Determines whether blank is allowed.")>
    Property AllowBlank() As Boolean
        Get
            AllowBlank = validationRules.AllowBlank
        End Get
        Set(ByVal value As Boolean)
            validationRules.AllowBlank = value
        End Set
    End Property

    <Category("Custom"), Description(
        "True requires Text Value < Maximum; False, Text Value <= Maximum.")>
    Property ExclusiveMax() As Boolean
        Get
            Return validationRules.ExclusiveMax
        End Get
        Set(ByVal value As Boolean)
            validationRules.ExclusiveMax = value
        End Set
    End Property

    <Category("Custom"), Description(
        "True requires Text Value > Minimum; False, Text Value >= Minimum.")>
    Property ExclusiveMin() As Boolean
        Get
            Return validationRules.ExclusiveMin
        End Get
        Set(ByVal value As Boolean)
            validationRules.ExclusiveMin = value
        End Set
    End Property

    Public Property Format() As String
        Get
            Return lFormat
        End Get
        Set(ByVal value As String)
            lFormat = value
        End Set
    End Property

    Property IsIntegralValue() As Boolean
        Get
            Return validationRules.IsIntegralValue
        End Get
        Set(ByVal value As Boolean)
            ' Formatting is redone only when the number differs after the rule change, to avoid
            ' rewriting text that is already right.
            If value = validationRules.IsIntegralValue Then Exit Property
            Dim num As Double = Number
            validationRules.IsIntegralValue = value
            If num <> Number Then Text = GetFormattedText()
        End Set
    End Property

    <Bindable(True), Category("Custom"), Description("Maximum value allowed.")>
    Property Maximum() As Double
        Get
            Return validationRules.Maximum
        End Get
        Set(ByVal value As Double)
            validationRules.Maximum = value
            ' A number now above the maximum is pulled down to it without validation, so the limit
            ' change never raises an error.
            If Number > value Then SetNumberWithoutValidation(CDbl(value.ToString))
        End Set
    End Property

    <Bindable(True), Category("Custom"), Description("Minimum value allowed.")>
    Property Minimum() As Double
        Get
            Return validationRules.Minimum
        End Get
        Set(ByVal value As Double)
            validationRules.Minimum = value
            If Number < value Then SetNumberWithoutValidation(CDbl(value.ToString))
        End Set
    End Property

    <Browsable(False)>
    ReadOnly Property Number() As Double
        Get
            Return validationRules.Number
        End Get
    End Property

    <Category("Custom"), Description(
"Determines whether maximum and minimum range will be used.")>
    Property UseRange() As UseRangeEnum
        Get
            Return validationRules.UseRange
        End Get
        Set(ByVal value As UseRangeEnum)
            validationRules.UseRange = value
        End Set
    End Property

    Protected Overrides Function GetClipboardText() As String
        ' The copied text is the plain number, not the formatted text, so formats such as "0.00"
        ' do not cut digits from the pasted value.
        Return Number.ToString
    End Function

    Private Function GetFormattedText() As String
        Return GetFormattedText(Number)
    End Function

    ''' <summary>
    ''' Example: with Format "0.00", 3.14159 gives "3.14". With "auto" and IsIntegralValue set, it
    ''' gives "3".
    ''' </summary>
    Public Overridable Function GetFormattedText(ByVal number As Double) As String
        If format = "" Then ' no formatting
            Return number.ToString
        ElseIf format = "auto" Then
            If IsIntegralValue Then
                Return number.ToString("0")
            Else
                Return number.ToString(Math1.NumberFormat(Me.Number))
            End If
        Else
            Return number.ToString(format)
        End If
    End Function

    ''' <summary>
    ''' Checks text against the rules without being the validation step itself: it passes False
    ''' where OnValidating passes True.
    ''' </summary>
    Function PreviewTextValidation(ByVal txt As String, Optional ByRef errMsg As String = "") As Boolean
        Return validationRules.ValidateText(txt, False, Nothing, errMsg)
    End Function

    Protected Overrides Sub OnButtonMouseClick(ByVal e As MouseEventArgs)
        Clipboard.SetText(Number.ToString)
        MyBase.OnButtonMouseClick(e)
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnValidating(e As CancelEventArgs)
        If Text = lOldText Then Exit Sub
        Dim Msg As String = ""
        Dim oldNumber As Double = Number
        ' Passes True, as SetNumber and TrySetNumber do; afterwards Number is saved beforehand so
        ' a handler's cancel can restore it.
        e.Cancel = Not validationRules.ValidateText(Text, True, Nothing, Msg)
        If e.Cancel Then
            SetError(Msg)
        Else
            MyBase.OnValidating(e)
            ' A number that a Validating handler refuses is not kept.
            If e.Cancel Then validationRules.Number = oldNumber
        End If
    End Sub

    ''' <summary>
    ''' Throws when the number breaks the rules. On success the text is rebuilt from Number, so the
    ''' shown text always uses the current format.
    ''' </summary>
    Sub SetNumber(ByVal number As Double)
        Dim errMsg As String = ""
        If Not validationRules.ValidateNumber(number, True, Nothing, errMsg) Then _
            Throw New Exception("Invalid number '" & number.ToString & "': " & errMsg)
        Text = GetFormattedText()
    End Sub

    ''' <summary>
    ''' Stores the number and its formatted text directly, skipping the range and blank checks.
    ''' Maximum and Minimum use this to clamp.
    ''' </summary>
    Sub SetNumberWithoutValidation(ByVal number As Double)
        validationRules.Number = number
        MyBase.SetTextWithoutValidation(GetFormattedText(number))
    End Sub

    ''' <summary>
    ''' Clears only the text; Number is not changed here.
    ''' </summary>
    Sub SetTextToNull()
        MyBase.SetTextWithoutValidation("")
    End Sub

    ''' <summary>
    ''' Hides the base method with one that only forwards to it.
    ''' </summary>
    Shadows Sub SetTextWithoutValidation(ByVal text As String)
        MyBase.SetTextWithoutValidation(text)
    End Sub

    ''' <summary>
    ''' Non-throwing form of SetNumber: the error text comes back through errMsg, and the text is
    ''' left as it was when the number is rejected.
    ''' </summary>
    Function TrySetNumber(ByVal number As Double, ByRef errMsg As String) As Boolean
        If validationRules.ValidateNumber(number, True, Nothing, errMsg) Then
            Text = GetFormattedText()
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub New()
        MyBase.New()
    End Sub

End Class

''' <summary>
''' Numeric text box that takes keyboard input even while another control has focus, by redirecting
''' key messages to itself.
''' </summary>
Public Class NumericTextBoxPreProcess
    Inherits NumericTextBox

    Public Overrides Function PreProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean

        'This keeps track of (to act on) key events that occur when
        'another control has focus. These keys are the cursor keys, tab,
        'delete, return ("enter") and various alphanumeric hot keys.
        'The strategy is to re-dispatch these messages to this control,
        'so this control must have a
        'WndProc that can act on these messages.

        Select Case m.Msg
            ' Only key-down, key-up and character messages are redirected; every other message
            ' goes to the base PreProcessMessage unchanged.
            Case WM_MessageEnum.KeyDown, WM_MessageEnum.KeyUp, WM_MessageEnum.Char
                If m.HWnd = Handle Then
                    'message received by control with focus. Allow it to be
                    'processed by the base implementation.
                    Return MyBase.PreProcessMessage(m)
                Else
                    'message received by control without focus.
                    If Not Focused Then Focus()
                    'dispatch message to this control for processing by the
                    'overridden WndProc.
                    Dim M2 As New Message
                    ' The copy carries this control's own handle, so WndProc handles the key as if
                    ' it had been typed into this box.
                    M2.HWnd = Handle
                    M2.Msg = m.Msg
                    M2.LParam = m.LParam
                    M2.WParam = m.WParam
                    WndProc(M2)
                    ' Returning True marks the message as consumed, so the control that first
                    ' received it does not also act on the key.
                    Return True
                End If
        End Select

        'If message is not processed here, allow base
        'to pass it on to WndProc.
        Return MyBase.PreProcessMessage(m)

    End Function

End Class
