Partial Public Class ColorColumn

    ''' <summary>
    ''' Opens the color dialog for the clicked cell; a color chosen with OK is written to the cell.
    ''' </summary>
    Private Sub Button_Clicked(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        Dim cell As ColorCell = Me.DataGridView(e.ColumnIndex, e.RowIndex)
        Using dlg As New ColorPickerDialog
            Dim cp As ColorPickerControl = dlg.ColorPickerControl
            dlg.Text = "Choose: " & Me.HeaderText
            cp.DisableAlpha = disableAlpha
            cp.BarBackColor = colorBarBackColor
            cp.SelectedColor = cell.Value
            If dlg.ShowDialog(Me.DataGridView) = DialogResult.OK AndAlso Not cp.SelectedColorIsNull Then
                cell.Value = cp.SelectedColor
            End If
        End Using
    End Sub

End Class
