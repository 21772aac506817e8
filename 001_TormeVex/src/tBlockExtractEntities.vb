' Copies chosen sub-entities of one block reference into the drawing and, if the user agrees,
' removes the originals from the definition. BeginTransaction uses the current selection or runs
' the selector for one unlocked block reference. SelectBlock_TransactionEnded dims that reference
' with a temporary UI state and starts the selector again and again through
' SelectSubEntities_TransactionEnded, which builds previews until Enter. The Yes/No answer in
' getRemoveEnts_TransactionEnded decides whether the definition is also changed. EndTransaction
' removes the temporary UI states and restores the reference's own state.
Imports MainClassLibrary

Public Class tBlockExtractEntities
    Inherits tTransactor
    Implements ItCommand

    ' command name: BlockExtractEntities.

    Private hasPostSelected As Boolean
    Private blockReference As eBlockReference
    Private blockDefinition As BlockDefinition
    ''' <summary>
    ''' Maps each picked definition entity to its clone in drawing space; the keys are what gets
    ''' removed from the definition, and the values are drawn as a preview and later added to the
    ''' drawing.
    ''' </summary>
    Private entities As New Dictionary(Of eEntity, eEntity)
    Private getRemoveEnts As tGetKeyWord
    ''' <summary>
    ''' uiState marks the preview clones, uiStateBlock dims the selected reference, and
    ''' uiStateBlockOrig keeps the reference's own state for EndTransaction.
    ''' </summary>
    Private uiState As EntityUIState
    Private uiStateBlock As EntityUIState
    Private uiStateBlockOrig As EntityUIState

#Region "Transactor Overrides"

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' remove any selection conflicts with this command.
        CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterBlockEntities, False)
        Suspend()
        ' With nothing left selected, the selector asks for a single block; otherwise the existing
        ' selection is used, and the callback runs at once with Nothing as its argument.
        If CadPanel.SelectedEntityCount = 0 Then
            hasPostSelected = True
            With CadPanel.Selector
                .EntityFilter = AddressOf FilterBlockEntities
                .SelectionMode = tSelector.SelectionModeEnum.SingleEntity
                SetConsolePrompt("Select block entity: ")
                .BeginTransaction(New TransactionArgs(Me, AddressOf SelectBlock_TransactionEnded, Nothing))
            End With
        Else
            hasPostSelected = False
            SelectBlock_TransactionEnded(Nothing)
        End If
    End Sub

    Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics)
        ' The clones are only drawn here as a preview; they enter the entity list only on success.
        If blockReference IsNot Nothing Then
            ' sub entities to remove
            eEntity.Draw(entities.Values, New DrawArgs(CadPanel.CurrentEntityList, g, CadPanel, CadPanel, DrawContextEnum.Normal, CadPanel.DisplayAlternateColors, CadPanel.BackColor))
        End If
        MyBase.DrawTemp(g)
    End Sub

    Protected Overrides Sub EndTransaction(ByVal result As TormeVex.TransactorResultEnum, ByVal returnMessage As String)
        ' Skipped when no block was ever taken, for example after a failed selection, because no
        ' UI states were created then.
        If blockReference IsNot Nothing Then
            blockReference.EntityUIState = uiStateBlockOrig
            ' thaw uistates.
            CadPanel.EntityUIStateDictionary.Open()
            CadPanel.EntityUIStateDictionary.ThawStates()
            CadPanel.EntityUIStateDictionary.Remove(uiState)
            CadPanel.EntityUIStateDictionary.Remove(uiStateBlock)
            CadPanel.EntityUIStateDictionary.Close()
            uiState = Nothing
            uiStateBlock = Nothing
            uiStateBlockOrig = Nothing
            blockReference = Nothing
            blockDefinition = Nothing
        End If
        entities.Clear()
        If hasPostSelected Then
            CadPanel.DeselectEntities(True)
        End If
        MyBase.EndTransaction(result, returnMessage)
    End Sub

#End Region

    ''' <summary>
    ''' Accepts an unlocked eBlockReference or subtype; it both cleans the initial selection and
    ''' serves as the selector's filter.
    ''' </summary>
    Private Function FilterBlockEntities(ByVal e As eEntity) As Boolean
        If e.IsLocked OrElse Not GetType(eBlockReference).IsAssignableFrom(e.GetType) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Handles the Yes/No answer after Enter: the clones are always added to the drawing with the
    ''' current UI state, and with Yes the originals are also removed from the definition.
    ''' </summary>
    Private Sub getRemoveEnts_TransactionEnded(ByVal e As TransactionArgs)
        ' after sub entities are selected.
        Me.Resume(False, False)
        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                Dim tList As New List(Of eEntity)
                With CadPanel.Selector
                    Dim alsoRemoveFromBlockDef As Boolean = getRemoveEnts.ReturnValue = Windows.Forms.DialogResult.Yes

                    ' Keys are distinct definition entities, so equal counts mean every entity was
                    ' picked; for example, 3 of 3 with Yes fails, while 3 of 3 with No just copies
                    ' them.
                    If entities.Count = blockDefinition.Count Then
                        ' all entities from block definition are selected.
                        If alsoRemoveFromBlockDef Then
                            ' block definition must be left with at least one entity.
                            EndTransaction(TransactorResultEnum.Failed, "failed; block definition must have at least one entity.")
                            Exit Sub
                        End If
                    End If
                    tList.AddRange(entities.Values)
                    For Each tEnt As eEntity In tList
                        tEnt.EntityUIState = CadPanel.CurrentEntityUIState
                    Next

                    CadPanel.CurrentEntityList.Open()
                    CadPanel.CurrentEntityList.AddRange(tList)
                    CadPanel.CurrentEntityList.Close()

                    If alsoRemoveFromBlockDef Then
                        tList.Clear()
                        tList.AddRange(entities.Keys)
                        ' The dictionary and the definition are opened around the removal in that
                        ' order and closed in reverse.
                        CadPanel.BlockDictionary.Open()
                        blockDefinition.Open()
                        blockDefinition.Remove(tList)
                        blockDefinition.Close()
                        CadPanel.BlockDictionary.Close()
                    End If

                    EndTransaction(TransactorResultEnum.Successful, "successful.")
                End With
        End Select
    End Sub

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "BlockExtractEntities")

        lStatusMessage = "Extract entities from block: "
        getRemoveEnts = New tGetKeyWord(cp)
        getRemoveEnts.SetKeyWords(tGetKeyWord.GetDialogResultArgs(MessageBoxButtons.YesNo))
        ' The Yes/No keywords of this prompt decide alsoRemoveFromBlockDef.
        getRemoveEnts.ConsolePrompt = "Remove entities from block definition? "
    End Sub

    ''' <summary>
    ''' Takes the first selected entity as the block reference, creates two temporary UI states,
    ''' freezes all other UI states and starts sub-entity selection.
    ''' </summary>
    Protected Overridable Sub SelectBlock_TransactionEnded(ByVal e As TransactionArgs)
        Me.Resume(False, False)
        If CadPanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; no block selected.")
        Else
            blockReference = CType(CadPanel.SelectedEntities(0), eBlockReference)
            uiState = New EntityUIState(CadPanel, "tBlockExtractEntities")
            uiStateBlock = New EntityUIState(CadPanel, "tBlockExtractEntitiesBlock")
            uiStateBlock.Open()
            ' While sub-entities are picked through it, the reference is shown at transparency 70
            ' and cannot change layer or geometry.
            uiStateBlock.Transparency = 70
            uiStateBlock.AllowChangeLayer = False
            uiStateBlock.AllowEditGeometry = False
            uiStateBlock.Close()
            CadPanel.EntityUIStateDictionary.Open()
            CadPanel.EntityUIStateDictionary.Add(uiState)
            CadPanel.EntityUIStateDictionary.Add(uiStateBlock)
            CadPanel.EntityUIStateDictionary.FreezeUIStatesExcept(uiState, uiStateBlock)
            CadPanel.EntityUIStateDictionary.Close()
            uiStateBlockOrig = blockReference.EntityUIState
            blockReference.EntityUIState = uiStateBlock
            blockDefinition = blockReference.BlockDefinition
            SetConsolePrompt("An instance of block definition '" & blockDefinition.Name & "' selected. Select sub-entities to extract: ")
            With CadPanel.Selector
                ' The callback resolves hits itself through blockDefinition.Selects, using the
                ' selector's ActiveSelector.
                .SelectionMode = tSelector.SelectionModeEnum.DrawOnly
                .MonitorSelected = False
                Suspend()
                .BeginTransaction(New TransactionArgs(Me, AddressOf SelectSubEntities_TransactionEnded, Nothing, True))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Called once per selector pass: Enter with picks moves on to the Yes/No prompt, Enter with
    ''' none fails, and any other finish toggles picks and restarts the selector.
    ''' </summary>
    Protected Overridable Sub SelectSubEntities_TransactionEnded(ByVal e As TransactionArgs)
        Me.Resume(False, False)
        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                With CadPanel.Selector
                    If .ExitedByEnterKey Then
                        ' user hit enter, time to end extraction commmand
                        If entities.Count > 0 Then
                            Suspend()
                            getRemoveEnts.BeginTransaction(New TransactionArgs(Me, AddressOf getRemoveEnts_TransactionEnded, Nothing, True))
                        Else
                            EndTransaction(TransactorResultEnum.Failed, "failed; nothing selected.")
                        End If
                    Else
                        ' doing selection
                        Dim tNewEnt As eEntity
                        Dim tList As New UniqueList(Of eEntity)
                        ' Shift only removes entities already picked; an unpicked entity under the
                        ' selector is added even with Shift held.
                        Dim tRemove As Boolean = My.Computer.Keyboard.ShiftKeyDown
                        If blockDefinition.Selects(blockReference, .ActiveSelector, tList) Then
                            For Each tEnt As eEntity In tList
                                If entities.ContainsKey(tEnt) Then
                                    ' alredy selected.
                                    If tRemove Then
                                        ' remove from selection.
                                        entities.Remove(tEnt)
                                    End If
                                Else
                                    ' A new pick is cloned into drawing space with the reference's
                                    ' transform and the annotation-scale ratio; for example, a
                                    ' definition scale of 1 over a drawing scale of 4 passes 0.25.
                                    tNewEnt = tEnt.Clone
                                    eEntity.SetEntityList(tNewEnt, Me.CadPanel.CurrentEntityList, 0)
                                    tNewEnt.Open()
                                    tNewEnt.EntityUIState = uiState
                                    tNewEnt.EntityClass.Transform(tNewEnt, blockReference.Transform, False, blockDefinition.AnnotationScale / Me.CadPanel.CurrentEntityList.AnnotationScale)
                                    tNewEnt.Close("")
                                    entities.Add(tEnt, tNewEnt)
                                End If
                            Next
                        End If
                        ' The running count is shown, then the selector restarts in the same mode
                        ' for another pass.
                        lStatusMessage = "Extract entities from block: (" & entities.Count.ToString & ") selected."
                        ResetStatus()
                        .SelectionMode = tSelector.SelectionModeEnum.DrawOnly
                        ' resume selection;
                        Suspend()
                        .MonitorSelected = False
                        .BeginTransaction(New TransactionArgs(Me, AddressOf SelectSubEntities_TransactionEnded, Nothing, True))
                    End If
                End With
        End Select
    End Sub

#Region "Property Implementations"

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' Console names that start this command.
    ''' </summary>
    Private lCommands As String() = {"BlockExtractEntities", "bre"}
    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Private lEnabled As Boolean = True
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return Me.lEnabled
        End Get
        Set(ByVal value As Boolean)
            ' EnabledChanged is raised on every assignment, whether or not the value changed.
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_BlockRemoveEnts
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Remove entities from block"
        End Get
    End Property

#End Region

End Class
