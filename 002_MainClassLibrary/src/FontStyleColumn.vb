''' <summary>
''' A text column whose per-cell button opens a FontStyleDialog and, when it is confirmed with OK,
''' writes the style selected in its FontStyleControl1 into the clicked cell. Cancelling leaves the
''' cell unchanged, and a read-only column shows a message instead of the dialog. The constructor
''' registers the click handler through the inherited SetButton.
''' </summary>
Public Class FontStyleColumn
    Inherits TextBoxColumn

#Region "EventHandlers"
    Private Sub Button_Click(sender As Object, e As DataGridViewCellEventArgs)
        If Me.ReadOnly Then
            MessageBox.Show(Me.DataGridView, "Sorry, this column is read-only.", "Read-Only", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Using FontStyleDialog As New FontStyleDialog
            If FontStyleDialog.ShowDialog(Me.DataGridView) = DialogResult.OK Then
                Dim cell As TextBoxCell = Me.DataGridView(e.ColumnIndex, e.RowIndex)
                cell.Value = FontStyleDialog.FontStyleControl1.SelectedFontStyle
            End If
        End Using
    End Sub
#End Region

#Region "Constructor"
    Public Sub New(name As String, propertyName As String, Optional toolTipText As String = "",
                   Optional [readOnly] As Boolean = False,
                   Optional buttonImage As Image = Nothing)
        MyBase.New(name, propertyName, toolTipText, [readOnly], buttonImage)
        Call SetButton(AddressOf Button_Click, buttonImage)
    End Sub
#End Region

End Class
