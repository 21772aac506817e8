' Lets the user retype the text of selected text entities one after another in an annotation
' editor control. BeginTransaction removes locked and non-text entities from the current
' selection. If nothing is left, it runs the panel selector for a single entity, and either way it
' then asks how to sort. SortMode_TransactionEnded orders the selection, opens the entity list and
' shows the editor on the first entity. Each commit, from console Enter or Ctrl+Enter in the
' editor, writes the text and advances through SetEditorNext, which ends the command after the
' last entity. Escape or a left click cancels at any time.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports MainClassLibrary.TypeInterfacer

''' <summary>Represents an edit annotation transactor.</summary>
Public Class tEditAnnotation1
    Inherits tTransactorFree
    Implements ItCommand, ItEditor, ItEditorByDoubleClick

    ''' <summary>
    ''' Text entity being edited; it is also cast to IeAnnotation for the editor, so selected
    ''' entities must implement both.
    ''' </summary>
    Private currentEnt As IeText
    ''' <summary>
    ''' Position in CadPanel.SelectedEntities of the entity now in the editor; it starts at -1 so
    ''' the first SetEditorNext increments it to 0.
    ''' </summary>
    Private currentEntIndex As Integer
    Private editor As AnnotationEditorControl
    ''' <summary>
    ''' True only when the selection came from this command's own selector; EndTransaction then
    ''' deselects even on cancel or failure, while a selection made before the command survives a
    ''' cancel.
    ''' </summary>
    Protected hasPostSelected As Boolean
    Private lMouseDoubleClickArgs As MouseEventArgs

    ''' <summary>
    ''' Keyword prompt pairing "Vertically" and "Horizontally" with the AnnotationComparer sort
    ''' modes that decide the editing order.
    ''' </summary>
    Private tSortMode As tGetKeyWord

    Public WriteOnly Property MouseDoubleClickArgs As MouseEventArgs Implements ItEditorByDoubleClick.MouseDoubleClickArgs
        Set(ByVal vMouseDoubleClickArgs As MouseEventArgs)
            lMouseDoubleClickArgs = vMouseDoubleClickArgs
        End Set
    End Property

    Public Overrides ReadOnly Property SuppressGuidelines As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        hasPostSelected = False

        StatusMessage = "Edit annotation: "
        ' Locked and non-text entities are dropped from any preselection first, so the count check
        ' below sees only editable entities.
        CadPanel.DeselectByFilterCurrentSelection(New EntityFilter(AddressOf FilterEntities), False)
        ' The command stays suspended while a child transactor (selector or keyword prompt) runs;
        ' each callback resumes before acting.
        Suspend()

        ' With nothing usable selected, one entity is picked interactively; otherwise the existing
        ' selection goes straight to the sort prompt.
        If CadPanel.SelectedEntityCount = 0 Then
            With CadPanel.Selector
                .EntityFilter = New EntityFilter(AddressOf FilterEntities)
                .SelectionMode = tSelector.SelectionModeEnum.SingleEntity
                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
            End With
        Else
            tSortMode.BeginTransaction(New TransactionArgs(Me, AddressOf SortMode_TransactionEnded, Nothing))
        End If

    End Sub

    Protected Overrides Sub CadPanelConsole_CommandIssued(sender As Object, e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                ' Console Enter commits the editor text to the current entity and moves on, the
                ' same as Ctrl+Enter inside the editor.
                CommitCurrent()

            Case ConsoleControlEnum.Escape
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")

        End Select
    End Sub

    Protected Overrides Sub CadPanel_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End If
    End Sub

    ''' <summary>
    ''' Writes the editor text into the current entity inside an Open/Close pair, then advances;
    ''' Regen comes after SetEditorNext, so it also runs after the last commit has ended the
    ''' transaction.
    ''' </summary>
    Private Sub CommitCurrent()
        currentEnt.Open()
        currentEnt.Text = editor.TextBoxText
        currentEnt.Close("")
        SetEditorNext()
        CadPanel.Regen()
    End Sub

    ''' <summary>
    ''' Returns True when the key is consumed here; plain Enter without Ctrl leaves the Case block
    ''' and reaches the final Return False, so it does not commit.
    ''' </summary>
    Public Function EditorProcessKeyDown(m As Message) As Boolean Implements ItEditor.EditorProcessKeyDown
        Select Case CType(m.WParam.ToInt32(), Keys)
            Case Keys.Escape
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                Return True

            Case Keys.Enter

                If My.Computer.Keyboard.CtrlKeyDown Then
                    CommitCurrent()
                    Return True

                End If

            Case Else
                Return False

        End Select

        Return False

    End Function

    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        ' The editor exists only after the sort prompt succeeded; it is disposed and cleared so a
        ' later run creates a new one.
        If Not editor Is Nothing Then
            editor.Dispose()
            editor = Nothing
        End If

        ' Pairs with the Open done in SortMode_TransactionEnded, which keeps the list open across
        ' all the edits.
        CadPanel.CurrentEntityList.Close()
        If hasPostSelected OrElse result = TransactorResultEnum.Successful Then CadPanel.DeselectEntities(True)
        lMouseDoubleClickArgs = Nothing
        MyBase.EndTransaction(result, returnMessage)

    End Sub

    Private Function FilterEntities(e As eEntity) As Boolean
        ' Accepts only unlocked entities that CadPanel.FilterIeText passes; it is used both to
        ' prune the preselection and as the selector filter.
        If e.IsLocked OrElse Not CadPanel.FilterIeText(e) Then Return False
        Return True
    End Function

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "EditAnnotation1")
        tSortMode = New tGetKeyWord(cp)

        With tSortMode
            .ConsolePrompt = "Select how text entities are sorted: "
            .SetKeyWords({"Vertically", "Horizontally"}, {AnnotationComparer.SortModeEnum.Vertical, AnnotationComparer.SortModeEnum.Horizontal})
        End With

    End Sub

    Protected Overridable Sub Selector_TransactionEnded(e As TransactionArgs)
        Dim selector As tSelector = DirectCast(e.Transactor, tSelector)
        [Resume](False, False)

        ' If nothing was picked, the command fails; otherwise the selection is marked as its own
        ' and the sort prompt follows.
        If CadPanel.SelectedEntityCount = 0 Then
            hasPostSelected = False
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
        Else
            hasPostSelected = True
            Suspend()
            tSortMode.BeginTransaction(New TransactionArgs(Me, AddressOf SortMode_TransactionEnded, Nothing))
        End If

    End Sub

    Private Sub SetEditorNext()

        ' One editor control is reused for every entity, so it is hidden before being shown for
        ' the next one.
        If editor.IsShowing Then editor.Hide()

        currentEntIndex += 1
        ' Example: with three entities selected, three commits move the index to 0, 1 and 2 in
        ' turn; the third commit makes it 3, which ends the command as successful.
        If currentEntIndex >= CadPanel.SelectedEntityCount Then
            EndTransaction(TransactorResultEnum.Successful, "successful.")
            Exit Sub

        End If

        currentEnt = DirectCast(CadPanel.SelectedEntities(currentEntIndex), IeText)
        editor.Show(CadPanel, Me, DirectCast(currentEnt, IeAnnotation), True, Nothing)

    End Sub

    Private Sub SortMode_TransactionEnded(e As TransactionArgs)
        [Resume](False, False)

        Select Case e.Result
            Case TransactorResultEnum.Successful
                SetConsolePrompt("")
                ' ReturnValue is the enum value paired with the chosen keyword; after sorting, the
                ' edits walk SelectedEntities in that order.
                CadPanel.SortSelected(New AnnotationComparer(CType(tSortMode.ReturnValue, AnnotationComparer.SortModeEnum)))
                CadPanel.CurrentEntityList.Open()
                editor = New AnnotationEditorControl()

                With editor
                    .Name = "AnnotationEditor"
                End With

                currentEntIndex = -1
                SetEditorNext()

            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "")

            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "")

        End Select

    End Sub

#Region "ItCommand"

    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get

        Set(value As Boolean)
            lEnabled = value
            ' Raised on every set, even when the value is unchanged.
            RaiseEvent EnabledChanged(Me, New EventArgs())
        End Set
    End Property

    Private lCommands As String() = {"EditAnnotation1", "ed1"}
    Private lEnabled As Boolean = True

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_EditText1
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Edit annotation entities one by one."
        End Get
    End Property

#End Region   'ItCommand

End Class
