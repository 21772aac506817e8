''' <summary>
''' One check box per item; SelectedItems holds the items whose boxes are checked.
''' </summary>
Public Class MultiCheckBoxControl
    Inherits FlowLayoutPanel

    Public Event SelectedItemsChanged As EventHandler

    ''' <summary>
    ''' The check box of the given item, or Nothing.
    ''' </summary>
    Public ReadOnly Property Item(ByVal itm As Object) As CheckBox
        Get
            For Each chkb As CheckBox In Me.Controls
                If Object.Equals(chkb.Tag, itm) Then Return chkb
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The checked items in the order of SetItems. Setting checks exactly the given items; Nothing
    ''' clears all boxes.
    ''' </summary>
    Public Property SelectedItems As Object()
        Get
            Dim result As New List(Of Object)
            For Each chkb As CheckBox In Me.Controls
                If chkb.Checked Then result.Add(chkb.Tag, False)
            Next
            Return result.ToArray()
        End Get
        Set(ByVal value As Object())
            For Each chkb As CheckBox In Me.Controls
                chkb.Checked = value IsNot Nothing AndAlso Array.IndexOf(value, chkb.Tag) >= 0
            Next
        End Set
    End Property

    Private Sub CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent SelectedItemsChanged(Me, e)
    End Sub

    Public Sub SetItems(ByVal values As IEnumerable)
        SetItems(values, Nothing)
    End Sub

    ''' <summary>
    ''' Replaces the boxes by one unchecked box per value, labelled with names (in the same order) or
    ''' else with the value's text.
    ''' </summary>
    Public Sub SetItems(ByVal values As IEnumerable, ByVal names As IEnumerable(Of String))
        Do While Me.Controls.Count > 0
            Me.Controls(0).Dispose()
        Loop
        Dim nameList As List(Of String) = If(names Is Nothing, Nothing, New List(Of String)(names))
        Dim i As Integer
        For Each value As Object In values
            Dim chkb As New CheckBox
            chkb.AutoSize = True
            chkb.Tag = value
            chkb.Text = If(nameList Is Nothing, value.ToString(), nameList(i))
            AddHandler chkb.CheckedChanged, AddressOf CheckBox_CheckedChanged
            Me.Controls.Add(chkb)
            i += 1
        Next
    End Sub

End Class
