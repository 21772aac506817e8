''' <summary>
''' Assigns a block definition to the selected unlocked block references. If none is selected, it
''' runs the selector first and assigns the definition afterwards.
''' </summary>
Public Class tApplyBlockDefinition
    Inherits tTransactor

    Private blockDefinitionToApply As BlockDefinition
    ''' <summary>
    ''' True only when this command started the Selector itself; ApplyBlockDefinition then deselects
    ''' afterwards, while a selection made before the command is left as it was.
    ''' </summary>
    Private hasPostSelected As Boolean

    Public Sub New(ByVal cp As CadPanel, ByVal blockDefinitionToApply As BlockDefinition)
        MyBase.New(cp, "ApplyBlockDefinition")
        Me.blockDefinitionToApply = blockDefinitionToApply
        Me.lStatusMessage = "Apply block definition '" & blockDefinitionToApply.Name & "': "
    End Sub

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)

        ' Only block references pass, because ApplyBlockDefinition casts every selected entity.
        CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterBlockReferences, False)

        ' Zero here means either nothing was selected or nothing selected passed the filter above;
        ' both cases go to the Selector.
        If Me.CadPanel.SelectedEntityCount = 0 Then
            hasPostSelected = True
            ' The Selector runs while this command is suspended, and Selector_TransactionEnded
            ' resumes it.
            Suspend()
            With CadPanel.Selector
                .EntityFilter = AddressOf FilterBlockReferences
                ' The callback checks only the selection count, not the Selector's result, so an
                ' ended Selector with entities still selected goes on to apply.
                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
            End With
        Else
            hasPostSelected = False
            ApplyBlockDefinition()
        End If
    End Sub

    Private Function FilterBlockReferences(ByVal e As eEntity) As Boolean
        Return TypeOf e Is eBlockReference AndAlso Not e.IsLocked
    End Function

    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        Me.Resume(False, False)

        If Me.CadPanel.SelectedEntityCount <> 0 Then
            ApplyBlockDefinition()
        Else
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
        End If
    End Sub

    Private Sub ApplyBlockDefinition()
        ' Counted before the loop for the message; one reference gives "(1) entity.", three give
        ' "(3) entities.".
        Dim ic As Integer = CadPanel.SelectedEntityCount

        ' The entity list is opened once around all changes, while each reference is opened and
        ' closed around its own assignment.
        CadPanel.CurrentEntityList.Open()
        For Each eb As eBlockReference In CadPanel.SelectedEntities
            eb.Open()
            eb.BlockDefinition = blockDefinitionToApply
            eb.Close()
        Next
        CadPanel.CurrentEntityList.Close()

        Dim m As String = "block definition '" & blockDefinitionToApply.Name & "' applied to (" & ic.ToString & ")"
        If ic = 1 Then
            m &= " entity."
        Else
            m &= " entities."
        End If

        ' Only a selection this command picked itself is cleared.
        If hasPostSelected Then CadPanel.DeselectEntities(True)

        EndTransaction(TransactorResultEnum.Successful, m)
    End Sub

End Class
