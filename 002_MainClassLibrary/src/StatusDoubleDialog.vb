' Hosts two stacked progress bars with captions while a worker delegate runs in the background,
' then closes itself when that delegate returns. A Show or ShowDialog overload stores the delegate
' and its argument through ShowInit. OnShown then starts the delegate asynchronously, passing this
' dialog as its status monitor, and DelegateCallback ends it and closes the form on the UI thread.
' Progress calls name a bar by a 1-based index that maps to slot index - 1 of the labels,
' progressBars and per-bar value arrays, and the IStatusMonitor members drive bar 2. Updates from
' other threads are marshalled to the UI thread, and bar redraws are throttled.
Imports System.Drawing
Imports System.Windows.Forms

Public Class StatusDoubleDialog
    Implements IStatusMonitor

    Public Event Canceled As EventHandler
    ''' <summary>
    ''' Private, yet raised through the interface as IStatusMonitor.ButtonClick; it fires from the
    ''' skip button and from a ButtonClick status event.
    ''' </summary>
    Private Event Skipped As EventHandler Implements IStatusMonitor.ButtonClick

    Public Property CancelButtonVisible() As Boolean
        Get
            Return bCancel.Visible
        End Get
        Set(ByVal value As Boolean)
            bCancel.Visible = value
        End Set
    End Property

    Public Property Parent() As Form
        Get
            Return lParent
        End Get
        Set(ByVal value As Form)
            lParent = value
        End Set
    End Property

    Public Property SkipButtonVisible() As Boolean
        Get
            Return bSkip.Visible
        End Get
        Set(ByVal value As Boolean)
            bSkip.Visible = value
        End Set
    End Property

    Private Sub bCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RaiseEvent Canceled(sender, e)
    End Sub

    Private Sub bSkip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RaiseEvent Skipped(sender, e)
    End Sub

    ''' <summary>
    ''' Runs on a pool thread once the task returns, so Close is marshalled to the UI thread. An
    ''' exception the task raised is reported on the UI thread before the dialog closes.
    ''' </summary>
    Private Sub DelegateCallback(ByVal ar As IAsyncResult)
        Try
            ' EndInvoke completes the asynchronous call and rethrows whatever the delegate threw,
            ' so the catch receives the task's own exception.
            [delegate].EndInvoke(ar)
        Catch ex As Exception
            Invoke(New Action(Of Exception)(AddressOf Application.OnThreadException), ex)
        End Try
        ' Runs whether or not the task failed, so the dialog closes after any error has been
        ' reported.
        Invoke(New IO1.GenericDelegate(AddressOf Me.Close))
    End Sub

    Private [delegate] As StatusDialogDoubleDelegate
    Private delegateArgs As Object
    ''' <summary>
    ''' How far a bar must advance, in caller units, before SetProgressInternal redraws it early:
    ''' maximum / 20, e.g. 10 for a maximum of 200.
    ''' </summary>
    Private divisionIncrement(1) As Double
    Private labels(1) As Label
    ''' <summary>
    ''' Shared by both bars, so a redraw of one bar also restarts the 500 ms window of the other.
    ''' </summary>
    Private lastUpdate As DateTime
    ''' <summary>
    ''' Set by ShowInit only when the owner is a Form; the ownership checks in Show and ShowDialog
    ''' go by it.
    ''' </summary>
    Private ownerForm As Form
    Private lParent As Form
    Private progressBars(1) As ProgressBar
    ''' <summary>
    ''' A bar with a positive maximum is scaled to this many steps, so it moves in twentieths.
    ''' </summary>
    Private Const progressBarDivisions As Integer = 20
    ''' <summary>
    ''' Per-bar values in caller units: the maximum, the latest value reported and the value at the
    ''' last redraw.
    ''' </summary>
    Private progressMaxValue(1) As Double
    Private progressCurrentValue(1) As Double
    Private progressPreviousValue(1) As Double

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Label1.Text = ""
        Label2.Text = ""

        AddHandler bCancel.Click, AddressOf bCancel_Click
        AddHandler bSkip.Click, AddressOf bSkip_Click

        ' The arrays let 1-based index n address Label n and ProgressBar n as slot n - 1.
        labels(0) = Label1
        labels(1) = Label2
        progressBars(0) = ProgressBar1
        progressBars(1) = ProgressBar2

    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        If [delegate] IsNot Nothing Then
            ' The delegate receives this dialog so it can report progress through it; BeginInvoke
            ' runs it on a pool thread, and it starts only once the form is visible.
            [delegate].BeginInvoke(Me, delegateArgs, New AsyncCallback(AddressOf DelegateCallback), Nothing)
        End If
        MyBase.OnShown(e)
    End Sub

    Private Sub ShowInit(ByVal owner As IWin32Window, ByVal [delegate] As StatusDialogDoubleDelegate, ByVal delegateArgs As Object)
        Me.[delegate] = [delegate]
        Me.delegateArgs = delegateArgs
        ' An empty title falls back to the application's product name.
        If Me.Text = "" Then Me.Text = Application.ProductName
        ' Only a Form owner gives bounds to center on; any other window, or Nothing, centers the
        ' dialog on the screen.
        If owner IsNot Nothing AndAlso GetType(Form).IsAssignableFrom(owner.GetType) Then
            ownerForm = owner
            StartPosition = FormStartPosition.Manual
            ' Centers on the owner: with owner Left 100, Right 700 and dialog Width 200, X = (800
            ' - 200) / 2 = 300.
            Location = New Point((ownerForm.Left + ownerForm.Right - Width()) / 2, (ownerForm.Top + ownerForm.Bottom - Height()) / 2)
        Else
            ownerForm = Nothing
            StartPosition = FormStartPosition.CenterScreen
        End If
    End Sub

    Public Sub EndProgress() Implements IStatusMonitor.EndProgress
        EndProgress(2)
    End Sub

    Public Sub Increase(Optional ByVal increment As Double = 1.0) Implements IStatusMonitor.Increase
        Increase(2, increment)
    End Sub

    Public Sub Increase1(ByVal captionText As String, Optional ByVal increment As Double = 1) Implements IStatusMonitor.Increase
        Increase(2, captionText, increment)
    End Sub

    ''' <summary>
    ''' Maps a status event onto the bar-2 members, and event types not listed are ignored. A
    ''' StartProgress event with MaxValue 0 goes to the marquee form and any other value to the
    ''' bounded form, which still picks marquee for a negative value.
    ''' </summary>
    Sub HandleStatusEvent(e As StatusEventArgs) Implements IStatusMonitor.HandleStatusEvent
        Select Case e.EventType
            Case StatusEventType.ButtonClick
                RaiseEvent Skipped(bSkip, New EventArgs)
            Case StatusEventType.EndProgress
                EndProgress()
            Case StatusEventType.Caption
                ' Sets the caption directly without marshalling, so this event has to arrive on
                ' the UI thread.
                labels(1).Text = e.CaptionText
            Case StatusEventType.Increase
                If e.CaptionText Is Nothing Then
                    Increase(e.Increment)
                Else
                    Increase1(e.CaptionText, e.Increment)
                End If
            Case StatusEventType.SetProgress
                If e.CaptionText Is Nothing Then
                    SetProgress(e.SetProgress)
                Else
                    SetProgress1(e.SetProgress, e.CaptionText)
                End If
            Case StatusEventType.StartProgress
                If e.MaxValue = 0 Then
                    StartProgress1(e.CaptionText, e.ButtonText, e.ButtonImage)
                Else
                    StartProgress(e.CaptionText, e.MaxValue, e.ButtonText, e.ButtonImage)
                End If
        End Select
    End Sub


    Public Sub SetProgress(ByVal value As Double) Implements IStatusMonitor.SetProgress
        SetProgress(2, value)
    End Sub

    Public Sub SetProgress1(ByVal value As Double, ByVal captionText As String) Implements IStatusMonitor.SetProgress
        SetProgress(2, value, captionText)
    End Sub

    Public Sub StartProgress(ByVal captionText As String, ByVal initialProgressBarTotalValue As Double, Optional ByVal buttonText As String = "", Optional ByVal buttonImage As Image = Nothing) Implements IStatusMonitor.StartProgress
        StartProgress(2, captionText, initialProgressBarTotalValue)
    End Sub

    Public Sub StartProgress1(ByVal captionText As String, Optional ByVal buttonText As String = "", Optional ByVal buttonImage As Image = Nothing) Implements IStatusMonitor.StartProgress
        StartProgress(2, captionText)
    End Sub

    Public Sub EndProgress(ByVal index As Integer)
        If InvokeRequired Then
            ' Re-enters on the UI thread through Invoke, which waits for the reset to finish.
            Invoke(New EndProgressHandler(AddressOf Me.EndProgress), index)
        Else
            ' Looks the controls up by name rather than through the arrays, so it relies on the
            ' names ProgressBar1/2 and Label1/2; index 2 gives ProgressBar2.
            Dim pBar As ProgressBar = Controls("ProgressBar" & index.ToString)
            Dim lb As Label = Controls("Label" & index.ToString)
            pBar.Minimum = 0
            ' Maximum 1 with Value 0 shows an empty bar until StartProgress sets 20 steps again.
            pBar.Maximum = 1
            pBar.Value = pBar.Minimum
            pBar.Style = ProgressBarStyle.Continuous
            lb.Text = ""
        End If
    End Sub

    Private Delegate Sub EndProgressHandler(ByVal index As Integer)

    Public Sub Increase(ByVal index As Integer, Optional ByVal increment As Double = 1.0)
        ' The new total is computed from progressCurrentValue on the caller's thread, before
        ' SetProgressInternal marshals.
        SetProgressInternal(index, progressCurrentValue(index - 1) + increment, "", False)
    End Sub

    Public Sub Increase(ByVal index As Integer, ByVal captionText As String, Optional ByVal increment As Double = 1.0)
        SetProgressInternal(index, progressCurrentValue(index - 1) + increment, captionText, True)
    End Sub

    Private Sub SetProgressInternal(ByVal index As Integer, ByVal val As Double, ByVal captionText As String, ByVal setCaption As Boolean)
        If InvokeRequired Then
            Invoke(New SetProgressInternalHandler(AddressOf SetProgressInternal), index, val, captionText, setCaption)
            Exit Sub
        End If
        Dim i As Integer = index - 1
        Dim pBar As ProgressBar = progressBars(i)
        Dim lb As Label = labels(i)
        ' In marquee mode values are neither stored nor drawn, and the caption is left unchanged.
        If pBar.Style <> ProgressBarStyle.Marquee Then
            progressCurrentValue(i) = val
            Dim currentTime As DateTime = Date.Now
            ' Redraws when over 500 ms have passed since the last redraw of either bar, or when
            ' the value has moved one division since this bar's last redraw; otherwise the value
            ' is stored but the bar and caption keep their old state.
            If (currentTime - lastUpdate).TotalMilliseconds > 500 OrElse val - progressPreviousValue(i) >= divisionIncrement(i) Then
                ' Scales to 0..20 steps and caps at full: with maximum 200 and value 30, 30 / 200
                ' * 20 = 3, and a value of 250 still gives 20.
                pBar.Value = Math.Min(val / progressMaxValue(i), 1) * progressBarDivisions
                progressPreviousValue(i) = val
                If setCaption Then lb.Text = captionText
                lastUpdate = currentTime
            End If
        End If
        ' Yields the rest of the time slice to other threads.
        System.Threading.Thread.Sleep(0)
    End Sub

    Private Delegate Sub SetProgressInternalHandler(ByVal index As Integer, ByVal val As Double, ByVal captionText As String, ByVal setCaption As Boolean)

    Public Sub SetProgress(ByVal index As Integer, ByVal value As Double)
        SetProgressInternal(index, value, "", False)
    End Sub

    Public Sub SetProgress(ByVal index As Integer, ByVal value As Double, ByVal captionText As String)
        SetProgressInternal(index, value, captionText, True)
    End Sub

    Public Sub StartProgress(ByVal index As Integer, ByVal captionText As String, ByVal progressBarMaxValue As Double)
        If InvokeRequired Then
            Me.TryInvoke(New StartProgressHandler(AddressOf Me.StartProgress), New Object() {index, captionText, progressBarMaxValue})
        Else
            Dim i As Integer = index - 1
            Dim pBar As ProgressBar = progressBars(i)
            Dim lb As Label = labels(i)
            ' Zero or a negative maximum gives an indeterminate marquee bar; StartProgress(index,
            ' caption) passes -1 for this.
            If progressBarMaxValue <= 0 Then
                pBar.Style = ProgressBarStyle.Marquee
            Else
                pBar.Style = ProgressBarStyle.Continuous
                ' E.g. a maximum of 200 gives a division of 10.
                divisionIncrement(i) = progressBarMaxValue / progressBarDivisions
                pBar.Maximum = progressBarDivisions
                pBar.Style = ProgressBarStyle.Continuous
                progressMaxValue(i) = progressBarMaxValue
                progressCurrentValue(i) = 0
                progressPreviousValue(i) = 0
                pBar.Value = 0
            End If
            ' The caption is set in both modes.
            lb.Text = captionText
        End If
    End Sub

    Private Delegate Sub StartProgressHandler(ByVal index As Integer, ByVal captionText As String, ByVal progressBarMaxValue As Double)

    Public Sub StartProgress(ByVal index As Integer, ByVal captionText As String)
        StartProgress(index, captionText, -1)
    End Sub

    Public Sub Show([delegate] As StatusDialogDoubleDelegate, delegateArgs As Object)
        ShowInit(Nothing, [delegate], delegateArgs)
        MyBase.Show()
        System.Threading.Thread.Sleep(0)
    End Sub

    Public Sub Show(ByVal owner As IWin32Window, ByVal [delegate] As StatusDialogDoubleDelegate, ByVal delegateArgs As Object)
        ShowInit(owner, [delegate], delegateArgs)
        ' An owner on another thread cannot own this form, so the dialog is then shown without
        ' one.
        If ownerForm Is Nothing OrElse Not ownerForm.InvokeRequired Then
            MyBase.Show(owner)
        Else
            MyBase.Show()
        End If
        System.Threading.Thread.Sleep(0)
    End Sub

    Public Overloads Function ShowDialog([delegate] As StatusDialogDoubleDelegate, delegateArgs As Object) As DialogResult
        ShowInit(Nothing, [delegate], delegateArgs)
        Return MyBase.ShowDialog()
    End Function

    Public Overloads Function ShowDialog(ByVal owner As IWin32Window, [delegate] As StatusDialogDoubleDelegate, delegateArgs As Object) As DialogResult
        ShowInit(owner, [delegate], delegateArgs)
        ' Unlike Show, a non-Form owner is dropped here as well, since ownerForm is Nothing for
        ' it.
        If ownerForm Is Nothing OrElse ownerForm.InvokeRequired Then
            Return MyBase.ShowDialog()
        Else
            Return MyBase.ShowDialog(owner)
        End If
    End Function

End Class
