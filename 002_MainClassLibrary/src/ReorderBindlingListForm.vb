''' <summary>
''' Lets the user reorder an IBindingList shown in a list box, applying each move to the box and
''' then passing it to the list's Move. ShowDialog must be called with the list first, since every
''' handler reads it. The box and the list stay in the same order, so box indexes serve as list
''' indexes. The buttons move the selected item one step, or to the top or bottom on a quick second
''' click, and sorting refills the box from the list.
''' </summary>
Public Class ReorderBindlingListForm
    Private list As IBindingList
    Private lastDownClick As DateTime = DateTime.MinValue
    Private lastUpClick As DateTime = DateTime.MinValue

    Private Sub bClose_Click(sender As System.Object, e As System.EventArgs) Handles bClose.Click
        ListBox.Items.Clear()
        ' The list reference is dropped here, so the form must be shown through this ShowDialog
        ' again before it is reused.
        list = Nothing
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Buttons do not raise double-click events by default, so a second click within
    ''' SystemInformation.DoubleClickTime counts as a double click. For example, with 500 ms, two
    ''' clicks 300 ms apart first move the item down one place, then to the end. Resetting to
    ''' MinValue makes a third click start a new pair.
    ''' </summary>
    Private Sub bDown_Click(sender As System.Object, e As System.EventArgs) Handles bDown.Click
        ' A second click within the system double-click time sends the item to the end.
        If (DateTime.UtcNow - lastDownClick).TotalMilliseconds <= System.Windows.Forms.SystemInformation.DoubleClickTime Then
            lastDownClick = DateTime.MinValue
            bDown_DoubleClick(sender, e)
            Return
        End If
        lastDownClick = DateTime.UtcNow
        ' The upper bound uses list.Count, so the last item cannot move down.
        If ListBox.SelectedIndex >= 0 AndAlso ListBox.SelectedIndex < list.Count - 1 Then
            Dim i As Integer = ListBox.SelectedIndex
            Dim diag = ListBox.SelectedItem
            ListBox.Items.RemoveAt(i)
            ListBox.Items.Insert(i + 1, diag)
            ListBox.SelectedIndex = i + 1
            list.Move(diag, i + 1)
        End If
    End Sub

    Private Sub bDown_DoubleClick(sender As System.Object, e As System.EventArgs) Handles bDown.DoubleClick
        If ListBox.SelectedIndex >= 0 AndAlso ListBox.SelectedIndex < list.Count - 1 Then
            Dim i As Integer = ListBox.SelectedIndex
            Dim diag = ListBox.SelectedItem
            ListBox.Items.RemoveAt(i)
            ListBox.Items.Add(diag)
            ListBox.SelectedIndex = ListBox.Items.Count - 1
            list.Move(diag, list.Count - 1)
        End If
    End Sub

    Private Sub bSortAscending_Click(sender As System.Object, e As System.EventArgs) Handles bSortAscending.Click
        ' The box is rebuilt from the list's enumeration, so it shows whatever order Sort left.
        list.Sort()
        ListBox.Items.Clear()
        Dim obj
        For Each obj In list
            ListBox.Items.Add(obj)
        Next
    End Sub

    Private Sub bUp_Click(sender As System.Object, e As System.EventArgs) Handles bUp.Click
        ' A second click within the system double-click time sends the item to the top.
        If (DateTime.UtcNow - lastUpClick).TotalMilliseconds <= System.Windows.Forms.SystemInformation.DoubleClickTime Then
            lastUpClick = DateTime.MinValue
            ' e is Nothing here; the double-click handler does not use it.
            bUp_MouseDoubleClick(sender, Nothing)
            Return
        End If
        lastUpClick = DateTime.UtcNow
        If ListBox.SelectedIndex > 0 Then
            Dim i As Integer = ListBox.SelectedIndex
            Dim diag = ListBox.SelectedItem
            ListBox.Items.RemoveAt(i)
            ListBox.Items.Insert(i - 1, diag)
            ListBox.SelectedIndex = i - 1
            list.Move(diag, i - 1)
        End If
    End Sub

    Private Sub bUp_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles bUp.MouseDoubleClick
        If ListBox.SelectedIndex > 0 Then
            Dim i As Integer = ListBox.SelectedIndex
            Dim diag = ListBox.SelectedItem
            ListBox.Items.RemoveAt(i)
            ListBox.Items.Insert(0, diag)
            ListBox.SelectedIndex = 0
            list.Move(diag, CInt(0))
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        ListBox.DrawMode = Windows.Forms.DrawMode.Normal
    End Sub

    Public Overloads Function ShowDialog(ByVal owner As System.Windows.Forms.IWin32Window, ByVal caption As String, ByVal list As IBindingList) As System.Windows.Forms.DialogResult
        Me.list = list
        ListBox.Items.Clear()
        Dim obj
        For Each obj In list
            ListBox.Items.Add(obj)
        Next
        ' An empty caption keeps the form's own title.
        If caption <> "" Then
            Me.Text = caption
        End If
        Return MyBase.ShowDialog(owner)
    End Function
    
End Class
