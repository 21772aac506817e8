' Lets the user look up one word in the spell-check dictionary and add, delete or reset dictionary
' words. Each text change and each dictionary edit ends in UpdateWordsList, which clears the list
' box and either reports the word as ignored or starts a spell check whose callback fills the
' list. The isLoaded flag, set in OnLoad, keeps refreshes from running before the form loads.
Imports MainClassLibrary.SpellCheck

Public Class SpellCheckManagerForm

  Private Sub bClose_Click(sender As Object, e As EventArgs) Handles bClose.Click
    Me.Close()
  End Sub

  Private Sub bDelete_Click(sender As Object, e As EventArgs) Handles bDelete.Click
    ' A selected list item takes priority over the text box; with neither, there is nothing to
    ' delete.
    If lb.SelectedIndex < 0 AndAlso tb.Text = "" Then Exit Sub
    Dim s As String
    If lb.SelectedIndex >= 0 Then
      s = CStr(lb.SelectedItem)
    Else
      s = tb.Text
    End If
    If MessageBox.Show(Me, "Are you sure you want to delete he word '" & s & "'?", "Confirm Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
    Dim msg As String = ""
    If SpellChecker.DeleteWordFromDictionary(s, msg) Then
      UpdateWordsList()
    Else
      MessageBox.Show(Me, "Sorry, the word '" & s & "' could not be deleted: " & msg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End If
  End Sub

  Private Sub bNew_Click(sender As Object, e As EventArgs) Handles bNew.Click
    If tb.Text = "" Then Exit Sub
    Dim msg As String = ""
    If SpellChecker.AddWordToDictionary(tb.Text, msg) Then
      UpdateWordsList()
    Else
      MessageBox.Show(Me, "Sorry, the word '" & tb.Text & "' could not be added: " & msg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End If
  End Sub

  Private Sub bReset_Click(sender As Object, e As EventArgs) Handles bReset.Click
    If MessageBox.Show(Me, "This will overwrite any changes made to the default dictionary." & vbLf & vbLf & "Continue?", "Confirm Overwrite", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) <> DialogResult.Yes Then Return
    If Not SpellChecker.ResetUserDictionary() Then MessageBox.Show(Me, "The dictionary could not be reset; this probably means that the user does not have rights to create an editable copy of the dictionary.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    ' Refreshes even when the reset failed, so the list is rebuilt from whatever dictionary is now
    ' in effect.
    UpdateWordsList()
  End Sub

#Region "Construction and Loading, Dispose"

  ''' <summary>
  ''' One options instance is shared by the ignore test and every spell check started from this
  ''' form.
  ''' </summary>
  Private checkOptions As New SpellChecker.SpellCheckOptions

  Sub New()
    '' This call is required by the designer.
    InitializeComponent()
    '' Add any initialization after the InitializeComponent() call.
  End Sub

  Protected Overrides Sub OnLoad(e As System.EventArgs)
    MyBase.OnLoad(e)
    ' Set before the first refresh; TextChanged events raised earlier are ignored by
    ' UpdateWordsList.
    isLoaded = True
    UpdateWordsList()
  End Sub

#End Region

#Region "Spellcheck and Words Lookup"

  Private Sub lb_KeyDown(sender As Object, e As KeyEventArgs) Handles lb.KeyDown
    If e.KeyCode = Keys.Delete Then bDelete_Click(Nothing, Nothing)
  End Sub

  Private Sub SpellCheckCallback(ByVal args As MainClassLibrary.SpellCheck.SpellChecker.SpellCheckArgs)
    If Me.InvokeRequired Then
      ' The callback can arrive off the UI thread, so it re-enters itself on the form's thread
      ' before touching lb.
      Me.TryInvoke(New IO1.GenericDelegate1(AddressOf SpellCheckCallback), New Object() {args})
      Exit Sub
    End If
    If args.WordsMisspelled.Count = 0 Then
      lb.Items.Add("The word '" & tb.Text & "' is in the dictionary.")
    Else
      ' Only the first misspelled word is used, since a single token is checked.
      If args.WordsMisspelled(0).Suggestions.Length = 0 Then
        lb.Items.Add("The word '" & tb.Text & "' is not in the dictionary, and there are no suggestions.")
      Else
        For Each s As Suggestion In args.WordsMisspelled(0).Suggestions
          lb.Items.Add(s.Text)
        Next
      End If
    End If
  End Sub

  Private isLoaded As Boolean

  Private Sub tb_TextChanged(sender As Object, e As EventArgs) Handles tb.TextChanged
    UpdateWordsList()
  End Sub

  Private Sub UpdateWordsList()
    If Not isLoaded Then Exit Sub
    lb.Items.Clear()
    Dim s As String = tb.Text.Trim()
    If s = "" Then Exit Sub
    ' Only the text before the first space is checked; after Trim, i is never 0, so '  red car'
    ' becomes 'red car', i = 3, s = 'red'.
    Dim i As Integer = s.IndexOf(" ")
    If i > 0 Then
      s = s.Substring(0, i)
    End If
    If SpellChecker.SpellCheckOptions.IsIgnored(checkOptions, s) Then
      lb.Items.Add("The word '" & tb.Text & "' is ignored.")
    Else
      SpellChecker.RunSpellCheck(New SpellChecker.SpellCheckArgs(checkOptions, s, Nothing, AddressOf SpellCheckCallback))
    End If
  End Sub


#End Region

End Class
