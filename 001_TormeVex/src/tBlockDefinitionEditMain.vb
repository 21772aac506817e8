' Runs an in-place editing session for a block definition: the definition's entities are cloned
' into the drawing, edited there, and then written back or discarded. BeginTransaction saves the
' undo stack, the entity UI state and a copy of the definition. It then disables commands that
' cannot add to a block and empties the definition. While editing, the ListChanging handler
' filters additions and replacements, and ListChanged mirrors the accepted changes into entities.
' The session ends through the block edit command with a Yes/No save prompt, Ctrl+S or a flush,
' and each of these reaches EndTransaction, which puts the saved state back.
Imports System.Windows.Forms
Imports MainClassLibrary

Friend Class tBlockDefinitionEditMain
    Inherits tMain

    ' command name: BlockDefinitionEditMain

    Private blockDefinition As BlockDefinition
    ''' <summary>
    ''' The block edit command: issuing it again, or having it as the default command, is taken as
    ''' the request to finish, and a double-click refuses to start it.
    ''' </summary>
    Private blockEditInitiator As tBlockDefinitionEdit
    ''' <summary>
    ''' Commands switched off for the session; EndTransaction sets each one back to Enabled and then
    ''' clears the list.
    ''' </summary>
    Private disabledTransactors As New List(Of ItCommand)
    ''' <summary>
    ''' Working clones of the definition's entities that currently sit in the drawing; the
    ''' ListChanged handler keeps it in step with the entity list, and a successful end writes it
    ''' back.
    ''' </summary>
    Private entities As New List(Of eEntity)
    ''' <summary>
    ''' State captured in BeginTransaction and restored in EndTransaction: a clone of the
    ''' definition's original contents for a cancel, the UI state that was current, and the
    ''' drawing's own undo stack while a fresh stack serves the session.
    ''' </summary>
    Private frozenDefinition As BlockDefinition
    Private frozenUIState As EntityUIState
    Private frozenUndoStack As UndoStack
    ''' <summary>
    ''' Passed to Transform with False when entities enter the drawing, and with True when they
    ''' return to the definition.
    ''' </summary>
    Private transform As TransformProvider
    Private tSaveChanges As tGetKeyWord

#Region "Transactor Overrides"

    ''' <summary>
    ''' Undo marking is left to EndTransaction, which places a mark named after this command on the
    ''' drawing's stack only when the edit succeeds.
    ''' </summary>
    Public Overrides ReadOnly Property SuppressUndoMark() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TormeVex.TransactionArgs)
        MyBase.BeginTransaction(e)

        ' CadPanelConsole_CommandIssued replaces empty console input with LastCommand, so this is
        ' what a bare Enter re-issues during the session.
        LastCommand = "bed"

        ' The main transactor stays suspended and frozen for the whole session; EndTransaction
        ' thaws and resumes it as its last steps.
        CadPanel.MainTransactor.Suspend()
        CadPanel.FreezeMainTransactor(Me)
        ' Records the dictionary change on the drawing's undo set before that stack is swapped
        ' out; a successful end places a mark on it, and a failed one calls RemoveLast on it.
        CadPanel.UndoStack.CurrentUndoSet.AddModified(CadPanel.BlockDictionary, blockDefinition)
        frozenUndoStack = CadPanel.UndoStack
        ' A fresh stack serves the session. Undo stays suppressed while the clones are loaded, and
        ' the stack is cleared before undo is re-enabled, so the setup itself cannot be undone.
        CadPanel.UndoStack = New UndoStack(CadPanel)
        CadPanel.SuppressUndo = True
        ' change entity UI state
        CadPanel.EntityUIStateDictionary.FreezeUIStatesExcept(CadPanel.EntityUIStateDictionary.BlockEditUIState)
        frozenUIState = CadPanel.CurrentEntityUIState
        CadPanel.CurrentEntityUIState = CadPanel.EntityUIStateDictionary.BlockEditUIState

        ' disable commands that cannot add entity to Block Definition.
        Dim tName As String
        Dim transactor As ItCommand
        Dim tCreator As ItCreator
        ' Only the dictionary editor is disabled by name; a transactor is recorded only if it was
        ' enabled, so EndTransaction re-enables nothing that was already off.
        For Each tName In New String() {"BlockDictionaryEditor"}
            transactor = CadPanel.GetCommandTransactor(tName)
            If transactor IsNot Nothing AndAlso transactor.Enabled Then
                disabledTransactors.Add(transactor, False)
                transactor.Enabled = False
            End If
        Next
        ' An enabled creator is disabled if any entity class it creates has AllowAddToBlock False,
        ' so no tool can draw something the block may not hold.
        For Each transactor In CadPanel.CommandRegistry.Values
            If transactor.Enabled AndAlso GetType(ItCreator).IsAssignableFrom(transactor.GetType) Then
                tCreator = CType(transactor, ItCreator)
                For Each cList As eEntity.cEntity In tCreator.EntityClassesCreated
                    If Not cList.AllowAddToBlock Then
                        disabledTransactors.Add(tCreator, False)
                        tCreator.Enabled = False
                    End If
                Next
            End If
        Next

        ' open all entities in block definition.
        Dim newEnt As eEntity
        ' Each sub-entity is cloned, given the block edit UI state, and moved into drawing space
        ' using the ratio of annotation scales; for example, a definition scale of 2 over a
        ' drawing scale of 0.5 passes 4.
        For Each tEnt As eEntity In blockDefinition
            newEnt = tEnt.Clone
            eEntity.SetEntityList(newEnt, CadPanel.CurrentEntityList, 0)
            newEnt.Open()
            newEnt.EntityUIState = CadPanel.CurrentEntityUIState
            newEnt.EntityClass.Transform(newEnt, transform, False, blockDefinition.AnnotationScale / CadPanel.CurrentEntityList.AnnotationScale)
            newEnt.Close("")
            entities.Add(newEnt, False)
        Next

        ' The clones are added before the list handlers are attached, so this load is neither
        ' filtered nor mirrored into entities a second time.
        CadPanel.CurrentEntityList.Open()
        CadPanel.CurrentEntityList.AddRange(entities)
        CadPanel.CurrentEntityList.Close()

        ' set up editing environment. blockDefinition is closed
        frozenDefinition = blockDefinition.Clone
        CadPanel.BlockDictionary.Open()
        blockDefinition.Open()
        blockDefinition.RemoveAll()
        CadPanel.BlockDictionary.Close()

        ' enable list constraint.
        AddHandler CadPanel.CurrentEntityList.ListChanged, AddressOf CadPanel_EntityList_ListChanged
        AddHandler CadPanel.CurrentEntityList.ListChanging, AddressOf CadPanel_EntityList_ListChanging
        CadPanel.UndoStack.Clear()
        CadPanel.SuppressUndo = False
        CadPanel.EnableEditors()

    End Sub

    ''' <summary>
    ''' Mirrors added, removed and replaced items into entities, so entities matches what the
    ''' drawing holds for this block.
    ''' </summary>
    Private Sub CadPanel_EntityList_ListChanged(ByVal sender As Object, ByVal e As MainClassLibrary.ListChangedEventArgs)
        ' there is no need for comlicated block validation procedure here, because entities never interact with each other.
        ' it is always possible to roll back in case of failure.

        Select Case e.ListChangedType
            Case ListChangedType.AddItems
                entities.AddRange(CType(e.ItemsAddedOrRemoved, IEnumerable(Of eEntity)))
            Case ListChangedType.RemoveItems
                entities.RemoveRange(e.ItemsAddedOrRemoved)
            Case ListChangedType.ReplaceItem
                entities.Replace(CType(e.OldReplacedItem, eEntity), CType(e.NewReplacingItem, eEntity), False)
        End Select

    End Sub

    ''' <summary>
    ''' Runs before the entity list applies a change. In an addition, disallowed or circular items
    ''' are dropped one by one. An unacceptable replacement instead cancels the whole change and
    ''' sets a message.
    ''' </summary>
    Private Sub CadPanel_EntityList_ListChanging(ByVal sender As Object, ByVal e As MainClassLibrary.ListChangedEventArgs)
        ' only entity classes that are not disabled is allowed to pass thru.

        StatusMessage = "Editing block " & Me.blockDefinition.Name & ": "
        Dim tBlockRef As eBlockReference
        Dim entity As eEntity
        Select Case e.ListChangedType
            Case ListChangedType.AddItems
                ' The index advances only when an item is kept, because RemoveAt shifts later
                ' items down; with [line, bad, circle], bad is removed at index 1 and circle, now
                ' at index 1, is checked next.
                Dim i As Integer
                While i < e.ItemsAddedOrRemoved.Count
                    entity = CType(e.ItemsAddedOrRemoved(i), eEntity)
                    If entity.EntityClass.AllowAddToBlock Then
                        If GetType(eBlockReference).IsAssignableFrom(entity.GetType) Then
                            tBlockRef = CType(entity, eBlockReference)
                            ' References for which CheckForCircularReference on the edited
                            ' definition returns True are dropped from the addition and reported
                            ' in the status line.
                            If blockDefinition.CheckForCircularReference(tBlockRef.BlockDefinition.Name) Then
                                StatusMessage = StatusMessage & _
                                                "Circular reference to block '" & tBlockRef.BlockDefinition.Name & "' detected."
                                e.ItemsAddedOrRemoved.RemoveAt(i)
                            Else
                                i += 1
                            End If
                        Else
                            i += 1
                        End If
                    Else
                        e.ItemsAddedOrRemoved.RemoveAt(i)
                    End If
                End While
            Case ListChangedType.ReplaceItem
                Dim tNewEntity As eEntity
                Dim tNewBlockRef As eBlockReference
                tNewEntity = CType(e.NewReplacingItem, eEntity)
                If tNewEntity.EntityClass.AllowAddToBlock Then
                    If GetType(eBlockReference).IsAssignableFrom(tNewEntity.GetType) Then
                        tNewBlockRef = CType(tNewEntity, eBlockReference)
                        If blockDefinition.CheckForCircularReference(tNewBlockRef.BlockDefinition.Name) Then
                            e.Cancel = True
                            e.Message = "Circular reference"
                        End If
                    End If
                Else
                    e.Cancel = True
                    e.Message = "Not allowed."
                End If
        End Select
    End Sub

    ''' <summary>
    ''' A flush always cancels, so the definition is refilled from its frozen copy.
    ''' </summary>
    Protected Overrides Sub CadPanel_FlushAllTransactors(ByVal sender As Object, ByVal e As System.EventArgs)
        EndTransaction(TransactorResultEnum.Canceled, "canceled.")
    End Sub

    Protected Overrides Sub CadPanelConsole_CommandIssued(ByVal sender As Object, ByVal e As ConsoleEventArgs)
        Dim tStr As String

        ' Input is upper-cased before lookup, and an empty response becomes LastCommand.
        tStr = e.Response.ToUpper
        If tStr = "" Then
            tStr = LastCommand
        End If

        Dim tSender As Boolean
        ' Finishing is requested either by Enter on the command that started block editing or by
        ' that command being the default command; any other input goes to the base handler.
        If e.Control = ConsoleControlEnum.Enter AndAlso _
           CadPanel.CommandIsRegistered(tStr) AndAlso _
           CadPanel.GetCommandTransactor(tStr) Is blockEditInitiator Then
            tSender = True
            ' terminate current editing.
        ElseIf commandControl.DefaultCommand IsNot Nothing AndAlso commandControl.DefaultCommand Is blockEditInitiator Then
            ' terminating by default command.
            tSender = True
            ' terminate current editing.
        End If
        If tSender Then
            ' Editing is suspended while the save prompt runs; SaveChanges_TransactionEnded then
            ' either resumes editing or ends the session.
            Suspend()
            If lIsTracking Then lIsTracking = False
            highlightedGrip = Nothing
            If entities.Count = 0 Then
                ' nothing is there in block. ask to abort block edit
                EndTransaction(TransactorResultEnum.Canceled, "canceled; no entities in block definition.")
            Else
                ' ask to save changes.
                SetConsolePrompt("Save changes to block? ")
                tSaveChanges.BeginTransaction(New TransactionArgs(Me, New TransactorCallBack(AddressOf SaveChanges_TransactionEnded), Nothing))
            End If
        Else
            MyBase.CadPanelConsole_CommandIssued(sender, e)
        End If
    End Sub

    Protected Overrides Sub CadPanelConsole_ProcessingMessage(ByVal sender As Object, ByVal e As TormeVex.ConsoleMessageEventArgs)
        Dim tMsg As WM_MessageEnum
        Dim tKey As Keys
        tMsg = CType(e.Message.Msg, WM_MessageEnum)
        Select Case tMsg
            Case WM_MessageEnum.KeyDown
                tKey = CType(e.Message.WParam.ToInt32, Keys)
                ' Ctrl+S commits at once without the save prompt, and the message is still passed
                ' to the base handler afterwards; the test requires Control alone, so Ctrl+Shift+S
                ' does not match.
                If System.Windows.Forms.Control.ModifierKeys = Keys.Control And tKey = Keys.S Then
                    EndTransaction(TransactorResultEnum.Successful, "successful.")
                End If
        End Select
        MyBase.CadPanelConsole_ProcessingMessage(sender, e)
    End Sub

    ''' <summary>
    ''' A double-click opens the hit sub-entity's own double-click editor, so its geometry can be
    ''' changed in place.
    ''' </summary>
    Protected Overrides Sub CadPanel_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If Not IsActive Then Exit Sub
        lIsTracking = False
        pickPointSelector.SyncronizeWithCursor()
        Dim tList As List(Of eEntity) = Nothing
        Dim tDefinedEnt As eEntity
        ' The first previewed entity becomes the only selection before its editor starts.
        If CadPanel.GetSelectionPreview(pickPointSelector, True, Nothing, tList, False) Then
            tDefinedEnt = tList(0)
            CadPanel.DeselectEntities(False)
            CadPanel.SelectEntities(New eEntity() {tDefinedEnt}, True, SelectionContext.GetNewSelectionContext(pickPointSelector), False, Nothing)
            Dim tEditor As ItEditorByDoubleClick
            tEditor = tDefinedEnt.EntityClass.DoubleClickTransactor
            ' The block edit command is refused, so a second block edit cannot start from inside
            ' this session; a disabled editor is refused too.
            If tEditor.Enabled AndAlso Not tEditor Is blockEditInitiator Then
                ' double-click to change geometry of sub-entity.
                highlightedGrip = Nothing
                tEditor.MouseDoubleClickArgs = e
                CadPanel.BeginTransaction(tEditor)
            Else
                AppendStatusMessage(" Command '" & tEditor.Name & "' is not available right now.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handlers come off before the clones are removed; otherwise the removal would feed
    ''' RemoveItems back into entities while entities is still needed below.
    ''' </summary>
    Protected Overrides Sub EndTransaction(ByVal result As TormeVex.TransactorResultEnum, ByVal returnMessage As String)
        ' undo everything since BeginTransaction.

        RemoveHandler CadPanel.CurrentEntityList.ListChanged, AddressOf CadPanel_EntityList_ListChanged
        RemoveHandler CadPanel.CurrentEntityList.ListChanging, AddressOf CadPanel_EntityList_ListChanging

        ' The original UI state is restored first, because the clones written back below take
        ' CadPanel.CurrentEntityUIState.
        CadPanel.CurrentEntityUIState = frozenUIState
        frozenUIState = Nothing
        ' Sorted with DrawOrderComparer before writing back, so the definition receives the
        ' entities in that order.
        entities.SortStacked(eEntity.DrawOrderComparer)

        ' remove all entities from editing enviornment.
        CadPanel.CurrentEntityList.Open()
        CadPanel.CurrentEntityList.RemoveRange(entities)
        CadPanel.CurrentEntityList.Close()

        Dim tCommand As ItCommand
        CadPanel.BlockDictionary.Open()
        ' On success, each clone is transformed back with the third argument True and the same
        ' annotation-scale ratio. The clones are then added to the emptied definition, and an undo
        ' mark goes on the drawing's stack.
        If result = TransactorResultEnum.Successful Then
            ' add all entities to block definition.
            For Each tEntity As eEntity In entities
                eEntity.SetEntityList(tEntity, blockDefinition.entityList, 0)
                tEntity.Open()
                tEntity.EntityUIState = CadPanel.CurrentEntityUIState
                tEntity.EntityClass.Transform(tEntity, transform, True, blockDefinition.AnnotationScale / Me.CadPanel.CurrentEntityList.AnnotationScale)
                tEntity.Close("")
            Next
            blockDefinition.AddEntities(entities, Nothing, "")
            frozenUndoStack.PlaceUndoMark(Me.Name)
        Else    ' fail
            ' On failure or cancel, RemoveLast on the drawing's stack pairs with the AddModified
            ' made at the start, and MatchTo refills the emptied definition from the frozen clone.
            frozenUndoStack.RemoveLast()
            blockDefinition.MatchTo(frozenDefinition)
        End If
        ' Closes the definition that BeginTransaction opened, inside the dictionary's own
        ' Open/Close.
        blockDefinition.Close()
        CadPanel.BlockDictionary.Close()

        ' restore undostack.
        CadPanel.UndoStack = frozenUndoStack
        ' restore mainTransactor.
        CadPanel.EntityUIStateDictionary.ThawStates()
        ' re-enable disabled command transactors
        For Each tCommand In disabledTransactors
            tCommand.Enabled = True
        Next

        ' Fields are cleared before the base EndTransaction, and the main transactor is thawed and
        ' resumed only after it.
        blockDefinition = Nothing
        blockEditInitiator = Nothing
        disabledTransactors.Clear()
        entities.Clear()
        frozenDefinition = Nothing
        frozenUndoStack = Nothing
        MyBase.EndTransaction(result, returnMessage)
        CadPanel.ThawMainTransactor()
        CadPanel.MainTransactor.Resume(False, True)
        CadPanel.StatusMessage = lStatusMessage & returnMessage

    End Sub

#End Region

    ''' <summary>
    ''' Holds the definition and transform provider for one session and looks up the block edit
    ''' command used to recognise the finish request.
    ''' </summary>
    Public Sub New(ByVal cp As CadPanel, ByVal bd As BlockDefinition, ByVal tp As TransformProvider)
        MyBase.New(cp, "BlockDefinitionEditMain")

        blockEditInitiator = CType(cp.GetCommandTransactor("BlockDefinitionEdit"), tBlockDefinitionEdit)
        transform = tp
        blockDefinition = bd
        lStatusMessage = "Editing block " & blockDefinition.Name & ": "
        tSaveChanges = New tGetKeyWord(cp)
        tSaveChanges.SetKeyWords(tGetKeyWord.GetDialogResultArgs(MessageBoxButtons.YesNo))
    End Sub


    ''' <summary>
    ''' Handles the Yes/No prompt: cancelling it resumes editing with the prompt cleared, No
    ''' discards the edits as a cancel, and any other successful answer saves.
    ''' </summary>
    Private Sub SaveChanges_TransactionEnded(ByVal e As TransactionArgs)

        Select Case e.Result
            Case TransactorResultEnum.Canceled
                Me.Resume(False, False)
                SetConsolePrompt("")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                If tSaveChanges.ReturnValue = DialogResult.No Then
                    EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                Else
                    EndTransaction(TransactorResultEnum.Successful, "successful.")
                End If
        End Select
    End Sub

End Class
