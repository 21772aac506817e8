' Shows a 16 by 16 status icon that can blink and clears itself after a delay. PostMessage first
' clears any earlier message. It then sets the bright icon for the message type, plays a system
' sound for errors and exclamations unless SuppressSound is set, and starts the blink and hide
' timers. The blink tick swaps bright and dark icons, and the hide tick calls ClearMessage. The
' message text becomes the tooltip only when the mouse enters or clicks while a message is shown,
' and both Windows Forms timers tick on the UI thread.
Imports System.Drawing
Imports System.Windows.Forms

Public Class StatusProvider
    Inherits Panel
    Public Sub New()
        Width = 16
        Height = 16

        AddHandler lHideTimer.Tick, AddressOf HideTimer_Tick
        AddHandler lBlinkTimer.Tick, AddressOf BlinkTimer_Tick
    End Sub

    ''' <summary>
    ''' Milliseconds the bright icon stays up, with the dark icon shown half as long and 0 turning
    ''' blinking off; a change takes effect at the next tick or PostMessage.
    ''' </summary>
    Private lBlinkingInterval As Integer = 500
    Public Property BlinkingInterval() As Integer
        Get
            Return lBlinkingInterval
        End Get
        Set(ByVal value As Integer)
            lBlinkingInterval = value
        End Set
    End Property
    Private lBlinkTimer As New Timer()
    Private lHideTimer As New Timer()
    Private lImageBright As Boolean
    Private lMessageText As String
    Private lMessageType As StatusMessageTypeEnum = StatusMessageTypeEnum.None
    Private lSuppressSound As Boolean
    Private lToolTip As New ToolTip()

    Private Sub BlinkTimer_Tick(sender As Object, e As EventArgs)
        Dim image As Image = Nothing
        ' Toggles the phase, but an interval of 0 forces the bright icon, so turning blinking off
        ' mid-message leaves the bright icon showing.
        lImageBright = Not lImageBright OrElse lBlinkingInterval = 0
        Select Case lMessageType
            Case StatusMessageTypeEnum.Error
                If lImageBright Then
                    image = My.Resources.Icon16_Error
                Else
                    image = My.Resources.Icon16_Error_Dark
                End If
            Case StatusMessageTypeEnum.Exclamation
                If lImageBright Then
                    image = My.Resources.Icon16_Exclamation
                Else
                    image = My.Resources.Icon16_Exclamation_Dark
                End If
            Case StatusMessageTypeEnum.Information
                If lImageBright Then
                    image = My.Resources.Icon16_Information
                Else
                    image = My.Resources.Icon16_Information_Dark
                End If
            Case StatusMessageTypeEnum.None
                image = Nothing
        End Select
        BackgroundImage = image
        ' After the toggle, a bright icon waits the full interval and a dark one half of it: with
        ' 500, bright 500 ms, then dark 250 ms.
        If lBlinkingInterval = 0 Then
            lBlinkTimer.Stop()
        ElseIf lImageBright Then
            lBlinkTimer.Interval = lBlinkingInterval
        Else
            lBlinkTimer.Interval = Math.Round(lBlinkingInterval/2)
        End If
    End Sub

    Private Sub ClearMessage()
        lHideTimer.Stop()
        lBlinkTimer.Stop()
        lMessageType = StatusMessageTypeEnum.None
        BackgroundImage = Nothing
        lMessageText = ""
        ' An empty tip removes the tooltip, so a cleared icon shows no stale text.
        lToolTip.SetToolTip(Me, "")
    End Sub

    Public Overrides Function GetPreferredSize(ByVal proposedSize As Size) As Size
        Return New Size(16, 16)
    End Function

    Private Sub HideTimer_Tick(sender As Object, e As EventArgs)
        ClearMessage()
    End Sub

    ''' <summary>
    ''' The setter ignores the value, so layout cannot resize the control away from 16 by 16;
    ''' MinimumSize does the same.
    ''' </summary>
    Public Overrides Property MaximumSize() As Size
        Get
            Return New Size(16, 16)
        End Get
        Set(ByVal value As Size)
            Exit Property
        End Set
    End Property

    Public Overrides Property MinimumSize() As Size
        Get
            Return New Size(16, 16)
        End Get
        Set(ByVal value As Size)
            Exit Property
        End Set
    End Property

    Public Sub PostMessage(ByVal msg As String, Optional ByVal delay As Integer = 5000, Optional ByVal messageType As StatusMessageTypeEnum = StatusMessageTypeEnum.None)
        ClearMessage()
        ' Type None only clears, hiding any current message without showing a new one.
        If messageType = StatusMessageTypeEnum.None Then Exit Sub
        BackgroundImageLayout = ImageLayout.Stretch
        lMessageText = msg
        lMessageType = messageType
        lImageBright = True
        Select Case lMessageType
            Case StatusMessageTypeEnum.Error
                If Not lSuppressSound Then My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Hand)
                BackgroundImage = My.Resources.Icon16_Error
            Case StatusMessageTypeEnum.Exclamation
                If Not lSuppressSound Then My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Exclamation)
                BackgroundImage = My.Resources.Icon16_Exclamation
            Case StatusMessageTypeEnum.Information
                BackgroundImage = My.Resources.Icon16_Information
        End Select
        ' Blinking starts on the bright icon, and with the default 500 the first switch to dark
        ' comes after 500 ms.
        If lBlinkingInterval <> 0 Then
            lBlinkTimer.Interval = lBlinkingInterval
            lBlinkTimer.Start()
        End If
        ' A delay of 0 keeps the message until the next PostMessage, while the default shows it
        ' for 5000 ms.
        If delay <> 0 Then
            lHideTimer.Interval = delay
            lHideTimer.Start()
        End If
    End Sub

    Public Property SuppressSound() As Boolean
        Get
            Return lSuppressSound
        End Get
        Set(ByVal value As Boolean)
            lSuppressSound = value
        End Set
    End Property

    Protected Overrides Sub OnMouseClick(e As System.Windows.Forms.MouseEventArgs)
        If lMessageType <> StatusMessageTypeEnum.None Then
            ' The tooltip text is refreshed here rather than in PostMessage, so it matches the
            ' message current at hover time.
            lToolTip.SetToolTip(Me, lMessageText)
        End If
        MyBase.OnMouseClick(e)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As System.EventArgs)
        If lMessageType <> StatusMessageTypeEnum.None Then
            lToolTip.SetToolTip(Me, lMessageText)
        End If
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The timers and tooltip are created by this control, so it disposes them along with
            ' itself.
            lBlinkTimer.Dispose()
            lHideTimer.Dispose()
            lToolTip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
