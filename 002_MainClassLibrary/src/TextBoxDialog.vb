''' <summary>
''' Closes the dialog from its OK or Cancel button, setting DialogResult first so the caller's
''' ShowDialog returns OK or Cancel.
''' </summary>
Public Class TextBoxDialog

    Private Sub OnOK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub OnCancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

End Class
