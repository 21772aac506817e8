' Shows a preview of the Bmp bitmap mapped to two colors, recomputed whenever the tolerance slider
' or either color picker changes after the form has loaded. UpdatePicture asks the shared
' ThreadState to cancel and restart, then queues UpdatePictureInternal on the thread pool. The
' worker builds the mapped bitmap and posts UpdatePictureInternal1 back to the form, which shows
' the image and restores the title.
Imports MainClassLibrary.IO1

Public Class BitonalMapDialog

    Public Property Bmp As Bitmap
        Get
            Return lBmp
        End Get
        Set(value As Bitmap)
            lBmp = value
        End Set
    End Property

    Private baseText As String
    Private lBmp As Bitmap
    ''' <summary>
    ''' Written by the pool thread and read back by UpdatePictureInternal1 on the form's thread.
    ''' </summary>
    Private lBmpNew As Bitmap

    ''' <summary>
    ''' Stays False until OnLoad, so changes made while the form is being set up start no work.
    ''' </summary>
    Private isLoaded As Boolean
    Private ts As New MainClassLibrary.ThreadState

    Private Sub b_SelectedColorChanged(sender As Object, e As EventArgs) Handles bBackColor.SelectedColorChanged, bForeColor.SelectedColorChanged
        If Me.isLoaded Then
            Me.UpdatePicture()
        End If
    End Sub


    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    Protected Overrides Sub OnLoad(e As System.EventArgs)

        MyBase.OnLoad(e)

        ' Kept so the ", working..." suffix can be removed once a result arrives.
        Me.baseText = Me.Text
        Me.isLoaded = True

        Me.UpdatePicture()
    End Sub

    Private Sub rbHSL_CheckedChanged(sender As Object, e As EventArgs)
        If DirectCast(sender, MainClassLibrary.RadioButton).Checked Then
            Me.UpdatePicture()
        End If
    End Sub

    Private Sub tbTolerance_ValueChanged(sender As Object, e As EventArgs) Handles tbTolerance.ValueChanged
        If Me.isLoaded Then
            Me.UpdatePicture()
        End If
    End Sub

    Private Sub UpdatePicture()
        ' With no source bitmap nothing is queued, and the picture is left as it is.
        If Me.lBmp Is Nothing Then Return

        ' Work is queued only when CancelAndRestart returns True.
        If Me.ts.CancelAndRestart() Then
            Me.Text = Me.baseText & ", working..."
            Me.PictureBox1.SetMessage("Working; please wait...")
            System.Threading.ThreadPool.QueueUserWorkItem(Sub() UpdatePictureInternal())

        End If
    End Sub

    Private Sub UpdatePictureInternal()

        Dim lTolerance As Integer

        ' CByte throws OverflowException unless the slider value lies between 0 and 255.
        lTolerance = CByte(Me.tbTolerance.Value)

        lBmpNew = ImageInfo.GetBitonalMapped(lBmp, lTolerance, bBackColor.SelectedColor, bForeColor.SelectedColor, Me.ts)

        ' A Nothing result posts nothing, so the picture and title stay unchanged.
        If lBmpNew IsNot Nothing Then
            MainClassLibrary.ControlExtensions.TryBeginInvoke(Me, New GenericDelegate(AddressOf UpdatePictureInternal1))

        End If

        ' Called after any posting, whether or not a bitmap was produced.
        Me.ts.FinishWorking()
    End Sub

    Private Sub UpdatePictureInternal1()

        If Me.lBmpNew IsNot Nothing Then
            Me.PictureBox1.Image = Me.lBmpNew
            Me.Text = Me.baseText
        End If

    End Sub
End Class
