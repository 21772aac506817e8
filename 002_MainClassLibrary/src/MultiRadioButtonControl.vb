''' <summary>
''' One radio button per item; SelectedItem is the item whose button is checked.
''' </summary>
Public Class MultiRadioButtonControl
    Inherits FlowLayoutPanel

    Public Event SelectedItemChanged As EventHandler

    ''' <summary>
    ''' The radio button of the given item, or Nothing.
    ''' </summary>
    Public ReadOnly Property Item(ByVal itm As Object) As RadioButton
        Get
            For Each rb As RadioButton In Me.Controls
                If Object.Equals(rb.Tag, itm) Then Return rb
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The checked item, or Nothing. Setting Nothing (or an item not shown) clears all buttons.
    ''' </summary>
    Public Property SelectedItem As Object
        Get
            For Each rb As RadioButton In Me.Controls
                If rb.Checked Then Return rb.Tag
            Next
            Return Nothing
        End Get
        Set(ByVal value As Object)
            For Each rb As RadioButton In Me.Controls
                rb.Checked = value IsNot Nothing AndAlso Object.Equals(rb.Tag, value)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Raised once per change, by the button that becomes checked.
    ''' </summary>
    Private Sub RadioButton_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If DirectCast(sender, RadioButton).Checked Then RaiseEvent SelectedItemChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Replaces the buttons by one unchecked button per value, labelled with the value's text.
    ''' </summary>
    Public Sub SetItems(ByVal values As IEnumerable)
        Do While Me.Controls.Count > 0
            Me.Controls(0).Dispose()
        Loop
        For Each value As Object In values
            Dim rb As New RadioButton
            rb.AutoSize = True
            rb.Tag = value
            rb.Text = value.ToString()
            AddHandler rb.CheckedChanged, AddressOf RadioButton_CheckedChanged
            Me.Controls.Add(rb)
        Next
    End Sub

End Class
