''' <summary>
''' Gathers the entities whose class implements IcSpellCheck from the scope the user picks (all
''' layouts, the current selection or the current layout) and runs each of their text arguments
''' through the library spell checker. Each misspelled word is shown in
''' SpellCheckWordNotFoundDialog. Accepting a replacement rewrites the argument text and checks it
''' again from the start. Ignored words are remembered per entity. Changed entities and their entity
''' lists are opened before ReplaceText, and at the end only those opened here are closed. The
''' CadPanel comes from the second constructor, and bStart_Click depends on it.
''' </summary>
Public Class SpellCheckDialog
    Private lCadPanel As CadPanel
    ''' <summary>
    ''' Reused across runs of bStart_Click; its flags are refilled from the checkboxes each time
    ''' checking starts.
    ''' </summary>
    Private lSpellCheckOptions As New MainClassLibrary.SpellCheck.SpellChecker.SpellCheckOptions

    Public ReadOnly Property CadPanel As CadPanel
        Get
            Return lCadPanel
        End Get
    End Property

    Public ReadOnly Property SpellCheckOptions As MainClassLibrary.SpellCheck.SpellChecker.SpellCheckOptions
        Get
            Return lSpellCheckOptions
        End Get
    End Property

    Private Sub bStart_Click(sender As Object, e As EventArgs) Handles bStart.Click
        Dim lblCancel As Boolean
        ' The view limits and the layout on the next line are captured before checking so both can
        ' be restored when checking ends.
        Dim box1 As MainClassLibrary.BoxAligned = lCadPanel.CurrentLayout.ViewLimit.Clone
        Dim lCurrentLayout As Layout = lCadPanel.CurrentLayout

        ' Moves this dialog to the panel's top-left corner on screen, the same place the word
        ' dialog is put below.
        Location = lCadPanel.Parent.PointToScreen(lCadPanel.Location)

        lSpellCheckOptions.FilterTextFlags = chbFilterTextFlags.Checked
        lSpellCheckOptions.IgnoreWordsWithCaret = chkbIgnoreWordsWithCaret.Checked
        lSpellCheckOptions.IgnoreWordsWithNumbers = chkbIgnoreWordsWithNumbers.Checked
        lSpellCheckOptions.IgnoreWordsWithOperators = chkbIgnoreWordsWithOperators.Checked
        lSpellCheckOptions.IgnoreWordsWithTilde = chkbIgnoreWordsWithTilde.Checked
        lSpellCheckOptions.IgnoreWordsWithUnderscore = chkbIgnoreWordsWithUnderscore.Checked

        Dim lcIcSpellCheckTypeName As Type = GetType(IcSpellCheck)
        Dim lclsSpellCheckArgs() As SpellCheckArgs = Nothing
        Dim lelSpellCheck As New MainClassLibrary.List(Of eEntity)(New eEntity() {})
        Dim lelEntities As New MainClassLibrary.List(Of eEntity)(New eEntity() {})
        Dim lstWordsPassed As New MainClassLibrary.List(Of String)(New String() {})
        Dim lstOpenEntityList As New MainClassLibrary.List(Of EntityList)(New EntityList() {})

        Dim lblChange As Boolean
        Dim lintWnt As Integer

        'cerca prima tutti i testi da controllare

        Using lfrmMisspelledWord As New SpellCheckWordNotFoundDialog(Me)
            lfrmMisspelledWord.StartPosition = FormStartPosition.Manual
            lfrmMisspelledWord.Location = lCadPanel.Parent.PointToScreen(lCadPanel.Location)
            If rbAll.Checked = True Then
                For Each lcrrLayout As Layout In lCadPanel.LayoutDictionary
                    For Each lelEntity As eEntity In lcrrLayout.EntityList
                        ' The "all" and "current layout" scopes filter by IcSpellCheck here, while
                        ' the "selected" scope does not, because the constructor has already
                        ' deselected every entity that lacks it.
                        If lcIcSpellCheckTypeName.IsAssignableFrom(lelEntity.EntityClass.GetType) Then lelSpellCheck.Add(lelEntity, False)
                    Next
                Next
            ElseIf rbSelected.Checked = True Then
                For Each lelEntity As eEntity In lCadPanel.SelectedEntities
                    lelSpellCheck.Add(lelEntity, False)
                Next
            ElseIf rbCurrentLayout.Checked = True Then
                For Each lelEntity As eEntity In lCadPanel.CurrentLayout.EntityList
                    If lcIcSpellCheckTypeName.IsAssignableFrom(lelEntity.EntityClass.GetType) Then lelSpellCheck.Add(lelEntity, False)
                Next
            End If

            For Each lelEntity As eEntity In lelSpellCheck
                Dim lcEntityClass As eEntity.cEntity = lelEntity.EntityClass
                Dim licIcSpellCheck As IcSpellCheck = CType(lcEntityClass, IcSpellCheck)

                ' RequestSpellCheck fills lclsSpellCheckArgs through its ByRef argument, and
                ' returning False skips the entity.
                If licIcSpellCheck.RequestSpellCheck(lelEntity, lclsSpellCheckArgs) Then
                    ' Ignored words and the change flag are reset per entity, so a word ignored in
                    ' one entity is asked about again in the next.
                    lstWordsPassed.Clear()
                    lblChange = False

                    For Each lclsSpellCheckArg As SpellCheckArgs In lclsSpellCheckArgs
                        Dim lcls As New MainClassLibrary.SpellCheck.SpellChecker.SpellCheckArgs(lSpellCheckOptions, lclsSpellCheckArg.Text, lclsSpellCheckArg.CheckCharRanges, Nothing)

                        MainClassLibrary.SpellCheck.SpellChecker.RunSpellCheck(lcls)

                        lintWnt = 0
                        ' The loop is driven by an index rather than For Each because
                        ' WordsMisspelled is rebuilt after every replacement.
                        While lintWnt < lcls.WordsMisspelled.Count
                            Dim lWordNotFound As MainClassLibrary.SpellCheck.Word = lcls.WordsMisspelled(lintWnt)

                            ' Words are matched against the ignore list by their first
                            ' TextsForSpellCheck entry only.
                            If lstWordsPassed.Contains(lWordNotFound.TextsForSpellCheck(0)) Then
                                lintWnt += 1
                            Else
                                ' OK falls through to the replacement below. Any other result
                                ' except Cancel and Ignore continues without moving lintWnt, so
                                ' the same word is shown again.
                                Select Case lfrmMisspelledWord.ShowDialog(lWordNotFound, lclsSpellCheckArg)
                                    Case DialogResult.Cancel
                                        lblCancel = True
                                        GoTo lblFine
                                    Case DialogResult.Ignore
                                        lstWordsPassed.Add(lWordNotFound.TextsForSpellCheck(0), False)
                                        lintWnt += 1
                                        Continue While
                                    Case DialogResult.OK
                                    Case Else
                                        Continue While
                                End Select

                                ' After a replacement the text is checked again and the scan
                                ' restarts at 0, because positions may have shifted. For example,
                                ' if the second of three words is replaced, the first word
                                ' (already ignored) is passed over by the Contains check and the
                                ' dialog resumes at the next unresolved word.
                                lblChange = True
                                lclsSpellCheckArg.Replace(lWordNotFound, lfrmMisspelledWord.tbReplaceWith.Text)
                                lcls = New MainClassLibrary.SpellCheck.SpellChecker.SpellCheckArgs(lSpellCheckOptions, lclsSpellCheckArg.Text, lclsSpellCheckArg.CheckCharRanges, Nothing)

                                MainClassLibrary.SpellCheck.SpellChecker.RunSpellCheck(lcls)
                                lintWnt = 0
                            End If
                        End While

                        If lblChange Then
                            ' Only lists and entities opened here are recorded, so the cleanup at
                            ' lblFine leaves already-open ones open.
                            If Not lelEntity.EntityList.IsOpen Then
                                lstOpenEntityList.Add(lelEntity.EntityList, False)
                                lelEntity.EntityList.Open()
                            End If

                            If Not lelEntity.IsOpen Then
                                lelEntities.Add(lelEntity, False)
                                lelEntity.Open()
                            End If

                            ' The optional IcNotifyReplaceText callbacks bracket ReplaceText,
                            ' before and after, when the entity class implements them.
                            If GetType(IcNotifyReplaceText).IsAssignableFrom(lcEntityClass.GetType) Then CType(lcEntityClass, IcNotifyReplaceText).NotifyReplacingText(lelEntity)
                            licIcSpellCheck.ReplaceText(lclsSpellCheckArg)
                            If GetType(IcNotifyReplaceText).IsAssignableFrom(lcEntityClass.GetType) Then CType(lcEntityClass, IcNotifyReplaceText).NotifyReplacedText(lelEntity)
                        End If
                    Next

                End If

            Next
        End Using

        ' Shown only on normal completion, because Cancel jumps straight to lblFine.
        MessageBox.Show(Me, "Spell check complete.", "Spell Check", MessageBoxButtons.OK, MessageBoxIcon.Information)

' Reached both on completion and on cancel. Entities are closed before the entity lists that were
' opened before them.
lblFine:
        For Each lelEntity As eEntity In lelEntities
            lelEntity.Close("")
        Next

        For Each lelList As EntityList In lstOpenEntityList
            lelList.Close()
        Next

        ' Returns to the layout that was current when checking began, then restores the saved view
        ' box.
        If lCadPanel.CurrentLayout IsNot lCurrentLayout Then
            lCadPanel.CurrentLayout = lCurrentLayout
        End If

        lCadPanel.ZoomBox(box1, False)

        DialogResult = DialogResult.Cancel

        ' Cancel reports DialogResult.Cancel and a finished run reports OK, which overrides the
        ' Cancel set just above.
        If lblCancel Then
            DialogResult = DialogResult.Cancel
        Else
            DialogResult = DialogResult.OK
        End If

        Close()
    End Sub

    Private Sub bCancel_Click(sender As Object, e As EventArgs) Handles bCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' Returns True for entities that do not implement IcSpellCheck, so when used as the
    ''' deselection filter it drops them from the selection.
    ''' </summary>
    Private Function FilterIcSpellCheck(e As eEntity) As Boolean
        Return Not GetType(IcSpellCheck).IsAssignableFrom(e.EntityClass.GetType)
    End Function

    ''' <summary>
    ''' This constructor leaves lCadPanel as Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal cp As CadPanel)
        InitializeComponent()

        lCadPanel = cp

        ' Non-spell-checkable entities are deselected first, so the count below reflects only
        ' checkable ones. With none left, the "selected" scope is disabled and "all" becomes the
        ' default.
        lCadPanel.DeselectEntities(New EntityFilter(AddressOf FilterIcSpellCheck), False)

        If lCadPanel.SelectedEntityCount = 0 Then
            rbSelected.Enabled = False
            rbAll.Checked = True
        Else
            rbSelected.Enabled = True
            rbSelected.Checked = True
        End If
    End Sub

End Class
