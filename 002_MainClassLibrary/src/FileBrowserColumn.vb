' Adds a per-cell browse button to a text column. Clicking it opens a file dialog seeded from the
' cell's current path and writes the chosen file's full path back into the cell, while a read-only
' column shows a message instead. The constructor registers the click handler through the
' inherited SetButton.
Imports System.Windows.Forms

Public Class FileBrowserColumn
    Inherits TextBoxColumn

#Region "Properties"
    Private lFilter As String
    Public ReadOnly Property Filter As String
        Get
            Return lFilter
        End Get
    End Property
#End Region

#Region "EventHandlers"
    Private Sub Button_Click(sender As Object, e As DataGridViewCellEventArgs)
        If Me.ReadOnly Then
            MessageBox.Show(Me.DataGridView, "Sorry, this column is read-only.", "Read-Only", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim cell As TextBoxCell = Me.DataGridView(e.ColumnIndex, e.RowIndex)
        Using b As New System.Windows.Forms.OpenFileDialog
            ' An existing file opens the dialog in its folder with its name preselected; any other
            ' text starts the dialog on the desktop.
            If System.IO.File.Exists(cell.Value) Then
                b.InitialDirectory = System.IO.Path.GetDirectoryName(cell.Value)
                b.FileName = System.IO.Path.GetFileName(cell.Value)
            Else
                b.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.Desktop
            End If
            b.Title = "Browse for file for " & Me.DataPropertyName & ": "
            ' The filter is passed to the dialog in its description|pattern format; a bare
            ' pattern is used as its own description.
            If Not String.IsNullOrEmpty(lFilter) AndAlso Not lFilter.Contains("|") Then
                ' For the default "*.*" this gives "*.*|*.*", and "Text|*.txt" goes through
                ' unchanged.
                b.Filter = lFilter & "|" & lFilter
            Else
                b.Filter = lFilter
            End If
            If b.ShowDialog(Me.DataGridView) = DialogResult.OK Then
                cell.Value = b.FileName
            End If
        End Using
    End Sub
#End Region

#Region "Constructor"
    Public Sub New(name As String, propertyName As String, Optional toolTipText As String = "",
                   Optional [readOnly] As Boolean = False,
                   Optional buttonImage As Image = Nothing,
                   Optional filter As String = "*.*")
        MyBase.New(name, propertyName, toolTipText, [readOnly], buttonImage)
        ' The base constructor gets no callback and so creates no button. This call draws the
        ' button image and turns HasButton on.
        Call SetButton(AddressOf Button_Click, buttonImage)
        lFilter = filter
    End Sub
#End Region

End Class
