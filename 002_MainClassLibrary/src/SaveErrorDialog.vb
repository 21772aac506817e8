' Modal dialog offering three outcomes after a failed save: Save As, Retry or no save. The shared
' Show overloads create an instance, dispose it afterwards and return the user's choice.
' ShowDialog fills in the prompt, caption and system icon, and sizes the form to the label. It
' centers the dialog on the owner's form when one can be found. Each button handler records its
' choice before closing, and OnShown plays the sound for the chosen icon.
Option Strict On
Option Explicit On 

Public Class SaveErrorDialog

    Public Enum AnswerEnum
        SaveAs
        Retry
        NoSave
    End Enum

    ''' <summary>
    ''' Defaults to SaveAs, so closing the window without pressing a button reports SaveAs.
    ''' </summary>
    Dim lAnswer As AnswerEnum = AnswerEnum.SaveAs
    ''' <summary>
    ''' Kept from ShowDialog until OnShown, so the sound plays once the form is visible.
    ''' </summary>
    Dim icn As MessageBoxIcon
    Public ReadOnly Property Answer() As AnswerEnum
        Get
            Return lAnswer
        End Get
    End Property

    Private Sub bRetry_Click(sender As Object, e As EventArgs) Handles bRetry.Click
        lAnswer = AnswerEnum.Retry
        Close()
    End Sub

    Private Sub bSaveAs_Click(sender As Object, e As EventArgs) Handles bSaveAs.Click
        lAnswer = AnswerEnum.SaveAs
        Close()
    End Sub

    Private Sub bNoSave_Click(sender As Object, e As EventArgs) Handles bNoSave.Click
        lAnswer = AnswerEnum.NoSave
        Close()
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        PlaySystemSound(icn)
        MyBase.OnShown(e)
    End Sub

    Public Shared Function Show(ByVal owner As IWin32Window, _
            ByVal prompt As String, _
            ByVal caption As String, _
            ByVal icon As MessageBoxIcon) _
            As AnswerEnum

        Using box As New SaveErrorDialog()
            Return box.ShowDialog(owner, prompt, caption, icon)
        End Using
    End Function

    Public Shared Function Show(ByVal prompt As String, _
            ByVal caption As String, ByVal icon As MessageBoxIcon) As AnswerEnum

        Using box As New SaveErrorDialog()
            Return box.ShowDialog(Nothing, prompt, caption, icon)
        End Using
    End Function


    Public Function ShowDialog(ByVal owner As IWin32Window, _
            ByVal prompt As String, ByVal caption As String, _
            ByVal icon As MessageBoxIcon) As AnswerEnum

        icn = icon
        Label1.Text = prompt
        Text = caption
        ' Width follows the label's right edge plus 20 pixels, so a label ending at 300 gives a
        ' width of 320.
        Width = Label1.Right + 20
        PictureBox1.Image = ImageInfo.GetSystemIcon(icon).ToBitmap()

        If owner Is Nothing Then
            StartPosition = FormStartPosition.CenterScreen
            MyBase.ShowDialog()
        Else
            Dim parentForm As Form = Nothing
            ' A Control owner that is not a Form maps to its containing form. Other owner types
            ' fall back to screen centering.
            If (GetType(Form).IsAssignableFrom(owner.GetType())) Then
                parentForm = CType(owner, Form)
            ElseIf (GetType(Control).IsAssignableFrom(owner.GetType())) Then
                Dim ctrl As Control = CType(owner, Control)
                parentForm = ctrl.FindForm()
            End If

            If parentForm Is Nothing Then
                StartPosition = FormStartPosition.CenterScreen
                MyBase.ShowDialog()
            Else
                StartPosition = FormStartPosition.CenterParent

                If parentForm.ShowIcon AndAlso Not parentForm.Icon Is Nothing Then
                    Me.Icon = parentForm.Icon
                End If

                ' When called off the owner's UI thread, the modal show is marshalled through
                ' Invoke with the form as owner.
                If parentForm.InvokeRequired Then
                    parentForm.Invoke(New ShowHandler(AddressOf MyBase.ShowDialog), _
                                        New Object() {parentForm})
                Else
                    MyBase.ShowDialog(parentForm)
                End If
            End If
        End If
        Return lAnswer

    End Function

    Private Delegate Sub ShowHandler(ByVal owner As IWin32Window)
End Class
