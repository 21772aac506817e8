' Implements a command that starts in-place editing of a block definition. The user picks a block
' reference, or a current selection is reused; a TransformProvider is then built and control is
' handed to tBlockDefinitionEditMain. When the pick lands inside nested blocks, NestedBlockForm
' asks which level to edit, and the provider is built from the chain of references running from
' the picked one down to the chosen one. The command ends itself before the editor begins and
' reports that no undo mark is needed.
Imports MainClassLibrary

Public Class tBlockDefinitionEdit : Inherits tTransactor
  Implements ItCommand, ItEditorByDoubleClick

  Public Sub New(cp As CadPanel)
    MyBase.New(cp, "BlockDefinitionEdit")
  End Sub

#Region "Mark"

  Private lMouseDoubleClickArgs As MouseEventArgs
  Public WriteOnly Property MouseDoubleClickArgs As MouseEventArgs Implements ItEditorByDoubleClick.MouseDoubleClickArgs
    Set(ByVal Value As MouseEventArgs)
      ' Cleared again in EndTransaction, so a later run does not keep stale mouse arguments.
      lMouseDoubleClickArgs = Value
    End Set
  End Property

#End Region

#Region "Command"

  Public ReadOnly Property Category As Integer Implements ItCommand.Category
    Get
      Return 2
    End Get
  End Property

  Public ReadOnly Property Commands As String() Implements ItCommand.Commands
    Get
      Return lCommands
    End Get
  End Property
  Private Shadows lCommands() As String = New String() {"BlockDefinitionEdit", "bed"}

  Public Property Enabled As Boolean Implements ItCommand.Enabled
    Get
      Return lEnabled
    End Get
    Set(ByVal Value As Boolean)
      lEnabled = Value
      RaiseEvent EnabledChanged(Me, New EventArgs)
    End Set
  End Property
  Private lEnabled As Boolean = True
  Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

  Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
    Get
      Return My.Resources.Icon_EditBlockDefinition
    End Get
  End Property

  Public ReadOnly Property TipText As String Implements ItCommand.TipText
    Get
      Return "Edit a block definition in-place."
    End Get
  End Property

#End Region

#Region "Entry"

  Public Overrides Sub BeginTransaction(e As TransactionArgs)
    MyBase.BeginTransaction(e)

    ' Hide the block dictionary editor.
    If (CadPanel.IsEditorShowing(GetType(BlockDictionaryEditor))) Then
      CadPanel.HideEditor(CadPanel.BlockDictionaryEditor)
    End If

    ' Deselect object of unallowable type if any of these were added.
    CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterEntities, False)

    If CadPanel.SelectedEntityCount = 0 Then
      ' Suspend happens only on this path, which is why the callback resumes only when it receives
      ' args.
      Suspend()
      Dim sel As tSelector = CadPanel.Selector
      With sel
        .EntityFilter = AddressOf FilterEntities
        .SelectionMode = tSelector.SelectionModeEnum.SingleEntity
      End With
      sel.BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
      Return
    End If

    ' Called with Nothing so the callback knows no selector ran and skips Resume.
    Selector_TransactionEnded(Nothing)

  End Sub

  Private Function FilterEntities(e As eEntity) As Boolean
    If Not GetType(eBlockReference).IsAssignableFrom(e.GetType) Then Return False
    Return True
  End Function

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)

        lMouseDoubleClickArgs = Nothing

        MyBase.EndTransaction(result, returnMessage)

    End Sub

    Public Overrides ReadOnly Property SuppressUndoMark As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

    Protected Overridable Sub Selector_TransactionEnded(e As TransactionArgs)

        If e IsNot Nothing Then [Resume](False, False)

        If CadPanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; nothing selected.")
            Return
        End If

        Dim blockRef As eBlockReference = CType(CadPanel.SelectedEntities(0), eBlockReference)
        Dim tp As TransformProvider = Nothing

        ' With no selection context, the picked reference's own transform is used.
        If blockRef.SelectionContext Is Nothing Then

            ' Instantiate transform.
            tp = blockRef.Transform

            ' Get block references with nested levels down to the deepest nested block reference. These will be sorted.
        Else

            ' Get list of block references.
            Dim blockRefs As New List(Of eBlockReference)
            blockRefs.Add(blockRef, False)
            ' blockRefs starts with the picked reference and then receives the nested references
            ' found through its selection context; a count of 1 means none were found.
            blockRef.BlockDefinition.ExtractNestedBlockEnt(blockRef, blockRef.SelectionContext, blockRefs)

            ' No nested.
            If blockRefs.Count = 1 Then

                ' Simply instantiate transform.
                tp = blockRef.Transform

            Else

                ' Warn user and ask for entity to edit.
                Using m As New NestedBlockForm
                    ' The form keeps one reference per block definition, so nested references that
                    ' share a definition appear only once.
                    m.Blocks = blockRefs.ToArray
                    Select Case m.ShowDialog(CadPanel)
                        Case Windows.Forms.DialogResult.OK

                            ' Get block reference.
                            blockRef = m.SelectedBlock

                            ' Populate list of nested block references and instantiate transform.
                            Dim blockRefList As New List(Of IeBlockReference)
                            ' Keeps references from the first one down to and including the chosen
                            ' one; for example, with [outer, middle, inner] and middle chosen, the
                            ' chain is [outer, middle]. The comparison is by identity, so the loop
                            ' stops at the exact instance the form returned.
                            For Each o As eBlockReference In blockRefs
                                blockRefList.Add(o, False)
                                If Object.ReferenceEquals(o, blockRef) Then Exit For
                            Next
                            tp = New TransformProvider(blockRefList)

                        Case Else

                            ' Closing the form without clicking an item gives a non-OK result,
                            ' which cancels the command.
                            EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                            Return

                    End Select

                End Using

            End If

        End If

        ' The editor is created before EndTransaction resets this command; blockRef and tp are
        ' locals, so they stay usable afterward.
        Dim bea As New tBlockDefinitionEditMain(CadPanel, blockRef.BlockDefinition, tp)
        EndTransaction(TransactorResultEnum.Successful, "block edit mode initiated for block definition " & blockRef.BlockDefinition.Name & ".")

        ' Deselect then pass control to the block editor.
        CadPanel.DeselectEntities(True)
        ' The editor starts with no calling transactor or callback, so control does not return to
        ' this command.
        bea.BeginTransaction(New TransactionArgs(Nothing, Nothing, Nothing))

    End Sub

End Class
