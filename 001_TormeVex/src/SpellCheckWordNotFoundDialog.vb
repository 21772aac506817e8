' Shows one misspelled word in its surrounding text, lists suggested replacements and reports the
' user's choice through DialogResult: OK means apply the text in tbReplaceWith, Ignore means skip
' the word and Cancel means stop. The overloaded ShowDialog refills the labels, the list and the
' replacement box on every call. It also switches the owning SpellCheckDialog's CadPanel to the
' entity's layout and zooms to the word before opening modally over that owner. The list handlers
' and the TextChanged handler keep the replacement box and the Apply button in step.
Imports MainClassLibrary

Public Class SpellCheckWordNotFoundDialog

  Private Sub bApply_Click(sender As Object, e As EventArgs) Handles bApply.Click
    DialogResult = Windows.Forms.DialogResult.OK
    Close()
  End Sub

  Private Sub bCancel_Click(sender As Object, e As EventArgs) Handles bCancel.Click
    DialogResult = Windows.Forms.DialogResult.Cancel
    Close()
  End Sub

  Private Sub bSkip_Click(sender As Object, e As EventArgs) Handles bSkip.Click
    DialogResult = Windows.Forms.DialogResult.Ignore
    Close()
  End Sub

  Private Sub lbSuggestions_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lbSuggestions.MouseDoubleClick
    If lbSuggestions.SelectedIndex < 0 Then Exit Sub
    ' The placeholder entry added when there are no suggestions is never copied into the
    ' replacement box.
    If lbSuggestions.SelectedItem = "(No suggestions)" Then Exit Sub
    tbReplaceWith.Text = lbSuggestions.SelectedItem
    ' A double-click both fills the box and applies it, just as pressing Apply would.
    bApply_Click(Nothing, Nothing)
  End Sub

  Private Sub lbSuggestions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbSuggestions.SelectedIndexChanged
    If lbSuggestions.SelectedIndex < 0 Then Exit Sub
    If lbSuggestions.SelectedItem = "(No suggestions)" Then Exit Sub
    tbReplaceWith.Text = lbSuggestions.SelectedItem
  End Sub

  Public Sub New()
    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  ''' <summary>
  ''' ShowDialog reads scd.CadPanel, so the dialog has to be built through this constructor and not
  ''' the parameterless one.
  ''' </summary>
  Public Sub New(scd As SpellCheckDialog)
    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    Me.scd = scd

  End Sub

  Private scd As SpellCheckDialog

  Public Overloads Function ShowDialog(currentWord As SpellCheck.Word, args As SpellCheckArgs) As System.Windows.Forms.DialogResult
    Dim info$ = currentWord.TextsForSpellCheck(0) & Chr(10)
    info &= "Entity: " & args.Entity.ToString & Chr(10)
    If args.SubItem IsNot Nothing Then info &= args.SubItem.ToString
    lblWordNotFound.Text = info
    ' The label shows the entity's text with this word's occurrence wrapped in \h markers.
    lblText.Text = SpellCheck.SpellChecker.Replace(args.Text, currentWord, "\h" & currentWord.TextRaw & "\h")
    tbReplaceWith.Text = ""
    lbSuggestions.Items.Clear()
    If currentWord.Suggestions.Length = 0 Then
      lbSuggestions.Items.Add("(No suggestions)")
      ' Apply stays off because there is nothing to apply; typing text turns it back on through
      ' TextChanged.
      bApply.Enabled = False
    Else
      For Each w In currentWord.Suggestions
        lbSuggestions.Items.Add(w.Text)
      Next
      ' Preselects the first suggestion, and setting Text raises TextChanged, which enables Apply.
      tbReplaceWith.Text = lbSuggestions.Items(0)
    End If
    Dim cpanel = scd.CadPanel
    If cpanel.CurrentLayout IsNot args.Entity.Layout Then cpanel.CurrentLayout = args.Entity.Layout
    ' The zoom factor is AnnotationScale divided by the bounds' diagonal, floored at 0.01; for
    ' example, a scale of 1 and a diagonal of 200 give 0.005, which is raised to 0.01.
    cpanel.ZoomBox(args.Bounds, True, Math.Max(0.01, args.Entity.EntityList.AnnotationScale / args.Bounds.Diagonal))
    Return MyBase.ShowDialog(scd)
  End Function

  Private Sub tbReplaceWith_TextChanged(sender As Object, e As EventArgs) Handles tbReplaceWith.TextChanged
    ' An empty replacement disables Apply, so OK cannot be returned with a blank word from the
    ' button.
    bApply.Enabled = tbReplaceWith.Text <> ""
  End Sub

End Class
