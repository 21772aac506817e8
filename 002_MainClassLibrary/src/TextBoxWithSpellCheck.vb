''' <summary>
''' A text box that spell checks its text in the background and draws wavy red underlines under the
''' words reported as misspelled. Each edit rechecks only the whole words around the change, and the
''' highlights already present are shifted or dropped so their ranges stay aligned with the text. A
''' reset clears everything and rechecks the full text. Results arrive in SpellCheckCallback, which
''' drops results for text that has since changed, marshals to the UI thread, stores the words and
''' redraws. Right-clicking an underlined word rebuilds the context menu with suggestions,
''' add-to-dictionary items and a manage item, and checking runs only while the control has a
''' parent.
''' </summary>
Public Class TextBoxWithSpellCheck
    Inherits TeBo

    Private buttonMangageDict As ToolStripMenuItem
    Private buttonsAddToDict As New List(Of ToolStripMenuItem)(New ToolStripMenuItem() {})
    Private highlightedWords As New List(Of SpellCheck.Word)(New SpellCheck.Word() {})
    Private penUnderline As New Pen(Brushes.Red)
    Private spellCheckActive As Boolean
    Private spellCheckOptions As SpellCheck.SpellChecker.SpellCheckOptions
    ''' <summary>
    ''' While True, SetTextInternal neither starts checks nor shifts or clears existing highlights.
    ''' </summary>
    Protected lSuppressSpellCheck As Boolean

    Public Event SpellCheckDone As EventHandler

    Public Property SuppressSpellCheck As Boolean
        Get
            Return lSuppressSpellCheck
        End Get
        Set(value As Boolean)
            lSuppressSpellCheck = value
        End Set
    End Property


    ''' <summary>
    ''' Walks the highlights in list order. Words ending before the affected range are kept. Words
    ''' touching the affected or deleted range are removed, because the new check will report them
    ''' again if still wrong. Words lying after the range are shifted by offset. For example, offset
    ''' +3 moves a word at 20–25 to 23–28. idx advances only when a word is kept, because RemoveAt
    ''' moves the next word into the same index.
    ''' </summary>
    Private Sub AdjustAffectedWords(rngAffected As CharacterRange, rngDeleted As CharacterRange, offset As Integer)
        Dim idx As Integer
        Do While idx < highlightedWords.Count
            Dim w As SpellCheck.Word
            w = highlightedWords(idx)
            If w.CharRange.EndIndex < rngAffected.StartIndex Then
                idx += 1
            ElseIf CharacterRange.Intersect(rngAffected, w.CharRange) _
            OrElse CharacterRange.Intersect(rngDeleted, w.CharRange) Then
                highlightedWords.RemoveAt(idx)
            ElseIf rngAffected.EndIndex < w.CharRange.StartIndex Then
                'affected before word, offset current word
                SpellCheck.Word.Offset(w, offset)
                idx += 1
            End If
        Loop
    End Sub

    Private Sub ContextMenuStrip_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs)
        If GetType(ToolStripMenuItem).IsAssignableFrom(e.ClickedItem.GetType) Then
            'the spell checking context menu is being clicked

            Dim tag As Object = e.ClickedItem.Tag

            ' Add items are recognised by their caption. Their Tag is the two-element array {word,
            ' text to add} built in OnMouseDown.
            If e.ClickedItem.Text Like "Add '*' to dictionary*" Then
                'an add to dictionary button was clicked
                Dim w As SpellCheck.Word = CType(tag, Object())(0)
                Dim err As String = ""
                Dim word As String = CType(tag, Object())(1)
                ' On success only this word's underline is removed, with no recheck. On failure
                ' err holds the reason that is shown.
                If SpellCheck.SpellChecker.AddWordToDictionary(word, err) Then
                    'worked
                    highlightedWords.Remove(w)
                    DrawInternal()
                Else
                    MessageBox.Show(Me, "Sorry, the word '" & word & "' could not be added: " & err, "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

            ElseIf e.ClickedItem.Text = "Manage dictionary" Then
                ' Tag holds the right-clicked word, or Nothing when the click missed every
                ' highlight, in which case the dialog opens without a prefilled word. Afterwards
                ' all highlights are cleared and the whole text is rechecked, since the dictionary
                ' may have changed.
                Using f As New SpellCheckManagerForm
                    If tag IsNot Nothing Then
                        f.tb.Text = CType(tag, SpellCheck.Word).Text0
                    End If
                    f.ShowDialog(Me)
                    highlightedWords.Clear()
                    SpellCheck.SpellChecker.RunSpellCheck(New SpellCheck.SpellChecker.SpellCheckArgs(spellCheckOptions, Me.Text, New SpellCheck.SpellCheckCallback(AddressOf SpellCheckCallback)))
                End Using
            ElseIf tag IsNot Nothing Then
                'one of the replacement word buttons was clicked
                Dim [sub] As SpellCheck.Word = tag
                ' OnMouseDown selected the word's range, so this replaces the word with the
                ' suggestion's caption. The "(No Suggestions)" item has no Tag and never reaches
                ' this branch.
                uiAddOrReplaceText(e.ClickedItem.Text)
                highlightedWords.Remove([sub])
                DrawInternal()
            End If
        End If
    End Sub

    Protected Overrides Sub DrawInternal(Optional suppressRefresh As Boolean = False)
        If Not Me.IsHandleCreated Then Exit Sub
        ' The base draws the text with refresh suppressed, the underlines are painted on the same
        ' Graphics, and only then is one refresh done, so the text and underlines appear together.
        MyBase.DrawInternal(True)

        Dim gr As Graphics = Me.Graphics
        Dim idx As Integer
        Dim rects() As RectangleF 'layout areas
        Dim rect As RectangleF
        If highlightedWords.Count > 0 Then
            For Each w As SpellCheck.Word In highlightedWords
                'draw results for each line
                idx = w.CharRange.StartIndex
                ' A word wrapping over lines yields one layout rectangle per line, and each one
                ' gets its own underline.
                rects = Me.GetLayoutAreas(w.CharRange)
                If rects IsNot Nothing Then
                    For Each rect In rects
                        GraphicalStyles.DrawWavyUnderline(gr, rect, penUnderline)
                    Next
                End If
            Next
        End If
        If Not suppressRefresh Then Me.Refresh()

    End Sub

    Private Function IsHighlightedWordClick(e As MouseEventArgs, ByRef retWord As SpellCheck.Word) As Boolean
        ' Only a right click can hit a highlight. The first highlighted word whose range contains
        ' the character under the pointer is returned. A negative index means no character lies at
        ' that point.
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso highlightedWords.Count > 0 Then
            Dim rightClickIndex As Integer = Me.GetCharIndexAtPoint(e.Location)
            If rightClickIndex < 0 Then Return False
            For Each w As SpellCheck.Word In highlightedWords
                If w.CharRange.Contains(rightClickIndex, rightClickIndex) Then
                    retWord = w
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    Public Sub New()
        Me.ContextMenuStrip = New ContextMenuStrip

        Dim manageDictButton As New ToolStripMenuItem("Manage dictionary")
        ' Kept in a field because OnMouseDown clears the menu on every right click and has to add
        ' this item back.
        Me.buttonMangageDict = manageDictButton

        AddHandler Me.ContextMenuStrip.ItemClicked, AddressOf ContextMenuStrip_ItemClicked

        Me.Font = New Font("Courier New", 10)
    End Sub

    ''' <summary>
    ''' Rebuilds the menu on each right click, before the base handler runs. On a highlighted word
    ''' it selects the word and puts the cursor at its start. It then lists the suggestions, one add
    ''' item per text in TextsForSpellCheck, and the manage item tagged with the word. Elsewhere
    ''' only the manage item is shown, with a Nothing tag.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Right Then
            'right click filters here

            Dim nuItem As ToolStripMenuItem
            Dim curWord As SpellCheck.Word = Nothing
            Me.ContextMenuStrip.Items.Clear()
            If Me.IsHighlightedWordClick(e, curWord) Then

                'show suggestions
                Me.SetSelectionInternal(curWord.CharRange.StartIndex, curWord.CharRange.Length)
                Me.SetCursorIndexInternal(curWord.CharRange.StartIndex)
                If curWord.Suggestions.Length = 0 Then
                    nuItem = New ToolStripMenuItem("(No Suggestions)")
                    nuItem.Tag = Nothing
                    Me.ContextMenuStrip.Items.Add(nuItem)
                Else
                    For Each s As SpellCheck.Suggestion In curWord.Suggestions
                        nuItem = New ToolStripMenuItem(s.Text)
                        nuItem.Tag = curWord
                        Me.ContextMenuStrip.Items.Add(nuItem)
                    Next
                End If
                Me.ContextMenuStrip.Items.Add(New ToolStripSeparator)
                For Each txt As String In curWord.TextsForSpellCheck
                    nuItem = New ToolStripMenuItem("Add '" & txt & "' to dictionary")
                    nuItem.Tag = New Object() {curWord, txt}
                    Me.ContextMenuStrip.Items.Add(nuItem)
                Next
                Me.ContextMenuStrip.Items.Add(New ToolStripSeparator)
                buttonMangageDict.Tag = curWord
                Me.ContextMenuStrip.Items.Add(buttonMangageDict)
            Else
                buttonMangageDict.Tag = curWord
                Me.ContextMenuStrip.Items.Add(buttonMangageDict)
            End If
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnParentChanged(e As EventArgs)
        ' Checking is active only while the control is parented. Attaching it creates fresh
        ' options and checks any existing text with no ranges, like a reset.
        If Me.Parent Is Nothing Then
            spellCheckActive = False
            spellCheckOptions = Nothing
        Else
            spellCheckOptions = New SpellCheck.SpellChecker.SpellCheckOptions
            spellCheckActive = True
            If Me.Text <> "" Then
                SpellCheck.SpellChecker.RunSpellCheck(New SpellCheck.SpellChecker.SpellCheckArgs(spellCheckOptions, Me.Text, Nothing, New SpellCheck.SpellCheckCallback(AddressOf SpellCheckCallback)))
            End If
        End If
        MyBase.OnParentChanged(e)
    End Sub

    Protected Overrides Sub SetTextInternal(e As TextChangeEventArgs, selStart As Integer, selLength As Integer)
        ' The base applies the change first, so Me.Text is already the new text when it is handed
        ' to the checker.
        MyBase.SetTextInternal(e, selStart, selLength)
        If spellCheckActive AndAlso Not Me.lSuppressSpellCheck Then
            Dim rng As CharacterRange

            Select Case e.ChangeType
                Case TextChangeEventArgs.ChangeTypeEnum.Added, TextChangeEventArgs.ChangeTypeEnum.Replaced
                    ' Widens the added characters to the whole words around them, so a letter
                    ' typed inside a word rechecks the entire word.
                    rng = TextRenderer.GetWholeWords(Me.textRenderer, e.CharsAdded.StartIndex, e.CharsAdded.EndIndex)
                Case TextChangeEventArgs.ChangeTypeEnum.Deleted
                    ' A deletion leaves no characters, so the whole words around a one-character
                    ' span at the deletion point are rechecked.
                    rng = TextRenderer.GetWholeWords(Me.textRenderer, e.CharsDeleted.StartIndex, e.CharsDeleted.StartIndex + 1)
                Case TextChangeEventArgs.ChangeTypeEnum.Reset
                    highlightedWords.Clear()
            End Select
            Dim offset As Integer
            If e.ChangeType <> TextChangeEventArgs.ChangeTypeEnum.Reset Then
                ' Net length change. Replacing 2 characters with 5 gives +3, which
                ' AdjustAffectedWords adds to every highlight after the edit.
                offset = e.CharsAdded.Length - e.CharsDeleted.Length
                Me.AdjustAffectedWords(rng, e.CharsDeleted, offset)
            End If

            Select Case e.ChangeType
                Case TextChangeEventArgs.ChangeTypeEnum.Added, TextChangeEventArgs.ChangeTypeEnum.Replaced
                    SpellCheck.SpellChecker.RunSpellCheck(New SpellCheck.SpellChecker.SpellCheckArgs(spellCheckOptions, Me.Text, {rng}, New SpellCheck.SpellCheckCallback(AddressOf SpellCheckCallback)))
                Case TextChangeEventArgs.ChangeTypeEnum.Deleted
                    SpellCheck.SpellChecker.RunSpellCheck(New SpellCheck.SpellChecker.SpellCheckArgs(spellCheckOptions, Me.Text, {rng}, New SpellCheck.SpellCheckCallback(AddressOf SpellCheckCallback)))
                Case TextChangeEventArgs.ChangeTypeEnum.Reset
                    SpellCheck.SpellChecker.RunSpellCheck(New SpellCheck.SpellChecker.SpellCheckArgs(spellCheckOptions, Me.Text, Nothing, New SpellCheck.SpellCheckCallback(AddressOf SpellCheckCallback)))
            End Select

        End If
    End Sub

    Private Sub SpellCheckCallback(args As SpellCheck.SpellChecker.SpellCheckArgs)
        ' Results for older text are dropped because their ranges may no longer match. The check
        ' started by the newer edit supplies current results.
        If Me.Text <> args.Text Then
            'text has changed since the spell check was started
            Exit Sub
        End If

        If Me.InvokeRequired Then
            ' Re-invokes itself on the UI thread and returns; the marshalled call stores the
            ' results.
            Me.TryInvoke(New IO1.GenericDelegate1(AddressOf SpellCheckCallback), New Object() {args})
            Exit Sub
        Else
            ' Appends rather than replaces. Partial checks report only the rechecked ranges, whose
            ' old highlights AdjustAffectedWords has already removed.
            highlightedWords.AddRange(args.WordsMisspelled)
        End If

        RaiseEvent SpellCheckDone(Me, New EventArgs)
        Me.DrawInternal(False)
    End Sub
End Class
