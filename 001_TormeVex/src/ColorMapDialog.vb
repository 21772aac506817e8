' Shows a live preview of a bitmap with one color remapped to another within a tolerance, in HSL
' or RGB mode. Changes to either color button, the tolerance bar or the mode radio buttons call
' UpdatePicture, which restarts the shared ThreadState and queues the mapping on the thread pool.
' The worker passes the same ThreadState into the mapping call and hands the finished bitmap back
' to the UI thread through TryBeginInvoke. Bmp must be set before the dialog loads, or no preview
' is produced.
Imports MainClassLibrary

Public Class ColorMapDialog

#Region "Variables"
    ''' <summary>
    ''' Title as it was at load, so the ", working..." suffix can be appended and later removed.
    ''' </summary>
    Private baseText As String
    Private lBmp, lBmpNew As Bitmap
    ''' <summary>
    ''' Set in OnLoad; keeps the color and tolerance handlers from starting work while the form is
    ''' still being built.
    ''' </summary>
    Private isLoaded As Boolean
    Private ts As New MainClassLibrary.ThreadState
#End Region

#Region "Properties"
    Public Property Bmp() As Bitmap
        Get
            Return lBmp
        End Get
        Set(ByVal value As Bitmap)
            lBmp = value
        End Set
    End Property
#End Region

#Region "Private methods"
    Private Sub b_SelectedColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bToColor.SelectedColorChanged, bFromColor.SelectedColorChanged
        If isLoaded Then UpdatePicture()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' Must run before UpdatePicture, which appends to baseText.
        Me.baseText = Me.Text
        Me.isLoaded = True
        Me.UpdatePicture()
    End Sub

    Private Sub rbHSL_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbHSL.CheckedChanged, rbRGB.CheckedChanged
        ' CheckedChanged fires on both the button being cleared and the one being set, so only the
        ' newly checked one triggers a single update.
        If CType(sender, MainClassLibrary.RadioButton).Checked Then UpdatePicture()
    End Sub

    Private Sub tbTolerance_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbTolerance.ValueChanged
        If isLoaded Then UpdatePicture()
    End Sub

    Private Sub UpdatePicture()
        If lBmp Is Nothing Then Return
        ' Work is queued only when CancelAndRestart returns True.
        If ts.CancelAndRestart() Then
            Me.Text = Me.baseText & ", working..."
            Me.PictureBox1.SetMessage("Working; please wait...")
            Threading.ThreadPool.QueueUserWorkItem(AddressOf UpdatePictureInternal)
        End If
    End Sub

    Private Sub UpdatePictureInternal()
        Dim fromColor = Me.bFromColor.SelectedColor
        Dim toColor = Me.bToColor.SelectedColor

        ' CByte throws OverflowException unless the bar value is within 0 to 255.
        Dim tolerance = CByte(Me.tbTolerance.Value)

        Dim newBmp As Bitmap
        If rbHSL.Checked Then
            newBmp = MainClassLibrary.IO1.ImageInfo.GetColorMappedHSL(lBmp, fromColor, toColor, tolerance, ts)
        Else
            newBmp = MainClassLibrary.IO1.ImageInfo.GetColorMappedRGB(lBmp, fromColor, toColor, tolerance, ts)
        End If

        ' A Nothing result leaves the preview and the working title unchanged; otherwise the image
        ' swap runs on the UI thread.
        If newBmp IsNot Nothing Then Me.TryBeginInvoke(New IO1.GenericDelegate(Sub()
                                                                                   Me.lBmpNew = newBmp
                                                                                   UpdatePictureInternal1()
                                                                               End Sub))

        ' Called after the UI update is posted, whether or not a bitmap was produced.
        Me.ts.FinishWorking()
    End Sub

    Private Sub UpdatePictureInternal1()
        If Me.lBmpNew IsNot Nothing Then
            Me.PictureBox1.Image = Me.lBmpNew
            Me.Text = Me.baseText
        End If
    End Sub
#End Region

End Class
