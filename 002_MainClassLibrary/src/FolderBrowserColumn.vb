' Adds a per-cell browse button to a text column. Clicking it opens a folder dialog and writes the
' confirmed folder path into the cell, while a read-only column shows a message instead. The
' constructor registers the click handler through the inherited SetButton.
Imports System.IO
Imports System.Windows.Forms

Public Class FolderBrowserColumn
    Inherits TextBoxColumn

#Region "EventHandlers"
    Private Sub Button_Click(sender As Object, e As DataGridViewCellEventArgs)
        If Me.ReadOnly Then
            MessageBox.Show(Me.DataGridView, "Sorry, this column is read-only.", "Read-Only", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim cell As TextBoxCell = Me.DataGridView(e.ColumnIndex, e.RowIndex)
        Using b As New FolderBrowserDialog
            ' Only an existing folder becomes the starting selection; other text is ignored.
            If System.IO.Directory.Exists(cell.Value) Then
                b.SelectedPath = cell.Value
            End If
            b.Description = "Browse for folder for " & Me.DataPropertyName & ": "
            If b.ShowDialog(Me.DataGridView) = DialogResult.OK Then
                cell.Value = b.SelectedPath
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
