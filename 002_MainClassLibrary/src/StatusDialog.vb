' A progress dialog with a caption label, a progress bar and an optional button, which can run a
' piece of work while it is shown. The Show and ShowDialog overloads store the work delegate
' through ShowInit, and OnShown starts it with BeginInvoke. DelegateCallback then reports any
' exception and closes the form on the UI thread. StartProgress, SetProgressInternal and
' SetCaption re-dispatch through Invoke when called from another thread. A positive maximum is
' scaled onto a fixed 20-step bar, while zero or less gives a marquee bar.
Imports System.Windows.Forms

Public Class StatusDialog
    Implements IStatusMonitor

    Public Event ButtonClick As EventHandler Implements MainClassLibrary.IStatusMonitor.ButtonClick


    Dim lButtonClicked As Boolean
    ''' <summary>
    ''' This is the span of caller values per bar step, progressMaxValue / progressBarDivisions. The
    ''' bar moves only after the value has advanced at least this far.
    ''' </summary>
    Dim divisionIncrement As Double

    Dim lControlsDisabled As Boolean


    Dim [delegate] As StatusDialogDelegate

    Dim delegateArgs As Object

    ''' <summary>
    ''' Holds the controls that were already disabled before DisableParentControls ran, so
    ''' EnableParentControls leaves them disabled.
    ''' </summary>
    Dim lDisabledControls As List(Of Control)
    Dim ownerForm As Form
    ''' <summary>
    ''' The bar's Maximum is set to this, so the caller's own range is scaled onto 20 steps.
    ''' </summary>
    Const progressBarDivisions As Int32 = 20
    Dim progressMaxValue As Double
    Dim progressCurrentValue As Double
    Dim progressPreviousValue As Double

    Public ReadOnly Property ButtonClicked() As Boolean
        Get
            ButtonClicked = lButtonClicked

        End Get

    End Property

    ''' <summary>
    ''' The flag stays set until the next StartProgress, so the work can check ButtonClicked after
    ''' the event has fired.
    ''' </summary>
    Private Sub Button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        lButtonClicked = True
        RaiseEvent ButtonClick(sender, e)

    End Sub

    Public Sub DisableParentControls()
        ' A second call would record every control as already disabled, and EnableParentControls
        ' would then re-enable none, so repeated calls are ignored.
        If lControlsDisabled Then Exit Sub

        'evaluate all controls and disable those that are curently enabled.  Remember
        'those that were already disabled so we can reenable the correct controls.
        lDisabledControls = New List(Of Control)({})
        Dim ctl As Control
        ' Shown as a top-level form the dialog has no Parent, so its owner form's controls are
        ' taken. The dialog may itself be among Parent's controls and get disabled here, which is
        ' why it is re-enabled after the loop.
        For Each ctl In If(MyBase.Parent, ownerForm).Controls
            If Not ctl.Enabled Then
                lDisabledControls.Add(ctl)
            End If
            ctl.Enabled = False
        Next
        lControlsDisabled = True
        MyBase.Enabled = True

    End Sub

    Private Sub CleanUp()
        ' Reached from both EndProgress and DelegateCallback; removing a handler that is not
        ' attached does nothing.
        RemoveHandler button.Click, AddressOf Button_Click
    End Sub

    Private Sub DelegateCallback(ByVal ar As System.IAsyncResult)
        ' An exception the delegate raised comes out of EndInvoke and is reported on the UI thread
        ' before the dialog closes. This callback runs off the UI thread, so Close goes through Invoke.
        Dim err As Exception = Nothing
        Try
            [delegate].EndInvoke(ar)
        Catch ex As Exception
            err = ex
        End Try
        CleanUp()
        If err IsNot Nothing Then Invoke(New Action(Of Exception)(AddressOf Application.OnThreadException), err)
        Invoke(New IO1.GenericDelegate(AddressOf Close))

    End Sub

    ''' <summary>
    ''' Depends on DisableParentControls having run first, since lDisabledControls is created there.
    ''' It does not check lControlsDisabled.
    ''' </summary>
    Public Sub EnableParentControls()
        Dim ctl As Control
        For Each ctl In If(MyBase.Parent, ownerForm).Controls
            If Not lDisabledControls.Contains(ctl) Then
                ctl.Enabled = True
            End If
        Next
        lControlsDisabled = False

    End Sub

    Public Sub EndProgress() Implements IStatusMonitor.EndProgress
        CleanUp()

    End Sub

    ''' <summary>
    ''' For Increase and SetProgress, the overload is chosen by whether CaptionText is Nothing, so a
    ''' Nothing caption leaves the label unchanged.
    ''' </summary>
    Public Sub HandleStatusEvent(e As StatusEventArgs) Implements MainClassLibrary.IStatusMonitor.HandleStatusEvent
        Select Case e.EventType
            Case StatusEventType.ButtonClick
                Button_Click(button, New System.EventArgs)

            Case StatusEventType.EndProgress
                EndProgress()

            Case StatusEventType.Caption
                label.Text = e.CaptionText

            Case StatusEventType.Increase
                If e.CaptionText Is Nothing Then
                    Me.Increase(e.Increment)

                Else
                    Me.Increase(e.CaptionText, e.Increment)

                End If

            Case StatusEventType.SetProgress
                If e.CaptionText Is Nothing Then
                    Me.SetProgress(e.SetProgress)

                Else
                    Me.SetProgress(e.SetProgress, e.CaptionText)

                End If

            Case StatusEventType.StartProgress
                ' A MaxValue of 0 selects the overload without a maximum, which passes -1 and so
                ' gives a marquee bar.
                If e.MaxValue = 0 Then
                    StartProgress(e.CaptionText, e.ButtonText, e.ButtonImage)

                Else
                    StartProgress(e.CaptionText, e.MaxValue, e.ButtonText, e.ButtonImage)

                End If

        End Select

    End Sub

    ''' <summary>
    ''' Increase progress by one
    ''' </summary>
    Public Sub Increase(Optional increment As Double = 1) Implements MainClassLibrary.IStatusMonitor.Increase
        ' Passes setCaption as False, so the label keeps its text, and SetProgressInternal does
        ' the thread marshaling.
        SetProgressInternal(progressCurrentValue + increment, "", False)

    End Sub


    ''' <summary>
    ''' Increase progress by one
    ''' </summary>
    Public Sub Increase(ByVal captionText As String, Optional increment As Double = 1) Implements MainClassLibrary.IStatusMonitor.Increase
        SetProgressInternal(progressCurrentValue + increment, captionText, True)

    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent call.

    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)

        ' The work starts only once the form has been shown, so with ShowDialog it runs while the
        ' modal loop is active. Without a delegate, the dialog stays open until something else
        ' closes it.
        If [delegate] IsNot Nothing Then
            [delegate].BeginInvoke(Me, delegateArgs, AddressOf DelegateCallback, Nothing)

        End If

    End Sub

    Private Delegate Sub SetCaptionHandler(captionText As String)
    Public Sub SetCaption(captionText As String)
        ' When called off the UI thread, the call is repeated on it through Invoke and this
        ' invocation returns.
        If InvokeRequired Then
            Invoke(New SetCaptionHandler(AddressOf SetCaption), captionText)
            Exit Sub

        End If

        label.Text = captionText

    End Sub

    Private Delegate Sub SetProgressInternalHandler(val As Double, captionText As String, setCaption As Boolean)
    Private Sub SetProgressInternal(val As Double, captionText As String, setCaption As Boolean)
        If InvokeRequired Then
            Invoke(New SetProgressInternalHandler(AddressOf SetProgressInternal), val, captionText, setCaption)
            Exit Sub

        End If

        ' In marquee style, values are ignored and only the caption may change.
        If progressBar.Style <> ProgressBarStyle.Marquee Then
            progressCurrentValue = val

            ' For a maximum of 200, divisionIncrement is 10. SetProgress(25) passes, since 25 - 0
            ' >= 10, and sets the bar to CInt(0.125 * 20) = CInt(2.5) = 2, because CInt rounds
            ' halves to even. SetProgress(30) then changes nothing, since 5 < 10. Values past the
            ' maximum clamp at 20, and lower values never move the bar back.
            If val - progressPreviousValue >= divisionIncrement Then
                progressBar.Value = CInt(Math.Min(val / progressMaxValue, 1) * progressBarDivisions)
                progressPreviousValue = val

            End If

        End If

        If setCaption Then label.Text = captionText
        System.Threading.Thread.Sleep(0)

    End Sub

    Public Sub SetProgress(value As Double) Implements MainClassLibrary.IStatusMonitor.SetProgress
        SetProgressInternal(value, "", False)

    End Sub

    Public Sub SetProgress(value As Double, captionText As String) Implements MainClassLibrary.IStatusMonitor.SetProgress
        SetProgressInternal(value, captionText, True)

    End Sub

    Public Overloads Sub Show(ByVal [delegate] As StatusDialogDelegate, ByVal delegateArgs As Object)
        ShowInit(Nothing, [delegate], delegateArgs)

        MyBase.Show()

        System.Threading.Thread.Sleep(0)

    End Sub

    Public Overloads Sub Show(ByVal owner As IWin32Window, ByVal [delegate] As StatusDialogDelegate, ByVal delegateArgs As Object)
        ShowInit(owner, [delegate], delegateArgs)

        ' When the owner form belongs to another thread, the dialog is shown without an owner.
        If ownerForm Is Nothing Then
            MyBase.Show(owner)

        ElseIf ownerForm.InvokeRequired Then
            MyBase.Show()

        Else
            MyBase.Show(owner)

        End If
        System.Threading.Thread.Sleep(0)

    End Sub


    Public Overloads Function ShowDialog(ByVal [delegate] As StatusDialogDelegate, ByVal delegateArgs As Object) As DialogResult
        ShowInit(Nothing, [delegate], delegateArgs)

        Return MyBase.ShowDialog

    End Function

    Public Overloads Function ShowDialog(ByVal owner As IWin32Window, ByVal [delegate] As StatusDialogDelegate, ByVal delegateArgs As Object) As DialogResult
        ShowInit(owner, [delegate], delegateArgs)

        ' As in Show, no owner is passed when there is none or when it belongs to another thread.
        If ownerForm Is Nothing OrElse ownerForm.InvokeRequired Then
            Return MyBase.ShowDialog

        Else
            Return MyBase.ShowDialog(owner)

        End If

    End Function

    Private Sub ShowInit(ByVal owner As IWin32Window, ByVal [delegate] As StatusDialogDelegate, ByVal delegateArgs As Object)
        Me.[delegate] = [delegate]
        Me.delegateArgs = delegateArgs

        If MyBase.Text = "" Then MyBase.Text = Application.ProductName

        ' Only a Form has bounds to center on. For an owner with Left 100 and Right 900 and a
        ' dialog Width of 300, X is (100 + 900 - 300) / 2 = 350. Any other owner, or none, centers
        ' on the screen and clears ownerForm, which Disable/EnableParentControls fall back on when
        ' Parent is Nothing.
        If owner IsNot Nothing AndAlso GetType(Form).IsAssignableFrom(owner.GetType) Then
            ownerForm = CType(owner, Form)
            StartPosition = FormStartPosition.Manual
            Location = New System.Drawing.Point(CInt((ownerForm.Left + ownerForm.Right - Width) / 2), CInt((ownerForm.Top + ownerForm.Bottom - Height) / 2))

        Else
            ownerForm = Nothing
            StartPosition = FormStartPosition.CenterScreen

        End If

    End Sub


    Private Delegate Sub StartProgressHandler(ByVal captionText As String, progressBarMaxValue As Double, buttonText As String, buttonImage As Image)

    Public Sub StartProgress(ByVal captionText As String, progressBarMaxValue As Double, Optional ByVal buttonText As String = "", Optional ByVal buttonImage As Image = Nothing) Implements MainClassLibrary.IStatusMonitor.StartProgress
        If InvokeRequired Then
            Invoke(New StartProgressHandler(AddressOf StartProgress), captionText, progressBarMaxValue, buttonText, buttonImage)
            Exit Sub

        End If

        lButtonClicked = False
        ' Zero or negative means no known total, so the bar is zeroed and set to marquee. The
        ' progress fields keep their earlier values.
        If progressBarMaxValue <= 0 Then
            progressBar.Value = 0
            progressBar.Style = ProgressBarStyle.Marquee

        Else
            ' With a maximum of 200, each bar step spans 10 caller units.
            divisionIncrement = (progressBarMaxValue / progressBarDivisions)
            progressBar.Maximum = progressBarDivisions
            progressBar.Style = ProgressBarStyle.Continuous
            progressMaxValue = progressBarMaxValue
            progressCurrentValue = 0
            progressPreviousValue = 0
            progressBar.Value = 0

        End If

        If buttonText <> "" OrElse buttonImage IsNot Nothing Then
            ' Removing before adding keeps a single Click handler when StartProgress is called
            ' more than once.
            RemoveHandler button.Click, AddressOf Button_Click
            AddHandler button.Click, AddressOf Button_Click

            ' Text and image sit side by side, while an image alone or text alone is centered.
            If buttonText <> "" AndAlso buttonImage IsNot Nothing Then
                button.Text = buttonText
                button.Image = buttonImage
                button.ImageAlign = Drawing.ContentAlignment.MiddleRight
                button.TextAlign = Drawing.ContentAlignment.MiddleLeft

            ElseIf buttonText = "" Then
                button.Text = ""
                button.Image = buttonImage
                button.ImageAlign = Drawing.ContentAlignment.MiddleCenter

            Else
                button.Text = buttonText
                button.Image = Nothing
                button.TextAlign = Drawing.ContentAlignment.MiddleCenter

            End If

            ' The bar keeps the same gap before the button as from the left edge, so Left 12 and
            ' button.Left 300 give a width of 276. Without a button, the bar spans the client
            ' width minus that gap on both sides.
            progressBar.Width = button.Left - 2 * progressBar.Left
            button.Visible = True

        Else
            button.Visible = False
            progressBar.Width = Me.ClientRectangle.Width - 2 * progressBar.Left

        End If

        label.Text = captionText

    End Sub

    Public Sub StartProgress(captionText As String, Optional ByVal buttonText As String = "", Optional ByVal buttonImage As Image = Nothing) Implements MainClassLibrary.IStatusMonitor.StartProgress
        StartProgress(captionText, -1, buttonText, buttonImage)

    End Sub
End Class
