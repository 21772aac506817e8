' Dialog nested in BindingListView that lists column header names in a ListBox for choosing the
' visible columns. AddListItems selects every entry and then deselects the passed indices. After
' the user edits the selection and presses OK, GetUnselectedIndices refills the caller's list with
' the indices left unselected.
Partial Class BindingListView

Public Class VisibleColumnsForm

    Public Sub AddListItems(items() As String, unSelectedIndices As List(Of Integer))
        Me.ListBox1.Items.Clear()
        Dim i As Integer
        For Each s As String In items
            ' The counter i advances in step with the loop, so items(i) is the current string s.
            Me.ListBox1.Items.Add(items(i))
            Me.ListBox1.SelectedIndices.Add(i)
            i += 1
        Next
        For Each s As Integer In unSelectedIndices
            Me.ListBox1.SelectedIndices.Remove(s)
        Next
    End Sub

    Private Sub bClearSelected_Click(sender As Object, e As EventArgs) Handles bClearSelected.Click
        Me.ListBox1.SelectedIndices.Clear()
    End Sub

    Sub GetUnselectedIndices(ByRef unSelectedIndices As List(Of Integer))
        unSelectedIndices.Clear()
        For i As Integer = 0 To Me.ListBox1.Items.Count - 1
            If Me.ListBox1.SelectedIndices.Contains(i) = False Then
                unSelectedIndices.Add(i)
            End If
        Next
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class

End Class
