' Lets the user pick one block reference from a set. The Blocks setter keeps the first reference
' seen for each block definition and lists only the definitions; a button click on an item records
' that definition and closes the form with OK.
Imports MainClassLibrary

Public Class NestedBlockForm

  Private dict As New Dictionary(Of BlockDefinition, eBlockReference)
  Private selectedBlockDef As BlockDefinition

  Public WriteOnly Property Blocks As eBlockReference()
    Set(ae As eBlockReference())
      For Each e As eBlockReference In ae
        If Not dict.ContainsKey(e.BlockDefinition) Then
          dict.Add(e.BlockDefinition, e)
          lb.Items.Add(e.BlockDefinition)
        End If
      Next
    End Set
  End Property

  Public ReadOnly Property SelectedBlock As eBlockReference
    Get
      ' Valid only after an OK close; before a click, selectedBlockDef is Nothing and the
      ' Dictionary lookup throws.
      Return dict.Item(selectedBlockDef)
    End Get
  End Property

  Private Sub lb_ButtonClicked(sender As Object, e As ListBoxButtons.ButtonClickedEventArgs) Handles lb.ButtonClicked
    selectedBlockDef = CType(e.ClickedItem, BlockDefinition)
    Me.DialogResult = Windows.Forms.DialogResult.OK
    Me.Close()
  End Sub

End Class
