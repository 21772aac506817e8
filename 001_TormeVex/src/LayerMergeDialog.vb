''' <summary>
''' Closes with an OK result when the OK button is clicked, or when the lbLayers list is
''' double-clicked while an item is selected; double-clicks with no selection leave the dialog open.
''' </summary>
Public Class LayerMergeDialog

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub lbLayers_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lbLayers.MouseDoubleClick
        If lbLayers.SelectedItem IsNot Nothing Then
            DialogResult = Windows.Forms.DialogResult.OK
            Close()
        End If
    End Sub
End Class
