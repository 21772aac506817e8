''' <summary>
''' Applies one layer to a set of entities as a transaction. BeginTransaction first drops selected
''' entities that cannot change layer. If none remain, it suspends itself and starts the panel's
''' selector with the same filter, continuing in Selector_TransactionEnded. Otherwise it applies the
''' layer at once. hasPostSelected records which path was taken, and ApplyLayer reads it.
''' </summary>
Public Class tApplyLayer

    Inherits tTransactor

    ''' <summary>
    ''' True when entities were picked through the selector, in which case ApplyLayer keeps them
    ''' selected even if the layer is off or frozen.
    ''' </summary>
    Private hasPostSelected As Boolean

    'must set status message
    Private layerToApply As Layer


    'constructor

    Public Sub New(cp As CadPanel, layerToApply As Layer)
        MyBase.New(cp, "ApplyLayer")

        Me.layerToApply = layerToApply
        lStatusMessage = "Apply layer '" & layerToApply.Name & "': "
    End Sub

    'overrides

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        'WARNING : start by deselecting redundant entities

        CadPanel.DeselectByFilterCurrentSelection(AddressOf TormeVex.CadPanel.FilterEntityAllowChangeLayer, False)

        If CadPanel.SelectedEntityCount = 0 Then
            'must ask for entity to be selected
            hasPostSelected = True
            Suspend()

            With CadPanel.Selector
                .EntityFilter = AddressOf TormeVex.CadPanel.FilterEntityAllowChangeLayer

                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
            End With

        Else
            hasPostSelected = False
            ApplyLayer()
        End If
    End Sub

    'transactor callbacks
    Protected Overridable Sub Selector_TransactionEnded(e As TransactionArgs)

        Dim selector As tSelector = e.Transactor

        ' Resumes first because BeginTransaction suspended this transactor before starting the
        ' selector.
        Me.Resume(False, False)

        If CadPanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
        Else
            ApplyLayer()

        End If
    End Sub

    Private Sub ApplyLayer()
        Dim statMessage As String

        Dim selectedCount = CadPanel.SelectedEntityCount


        ' The copy is taken before any deselection, so cleared entities still get the layer.
        Dim entityList = New List(Of eEntity)(CadPanel.SelectedEntities)

        ' For example, three pre-selected entities and a frozen layer: all three are deselected
        ' but still reassigned, and the message reports (3).
        If hasPostSelected = False Then
            'deselect entities because it is frozen or off
            If layerToApply.IsOff OrElse layerToApply.IsFrozen Then CadPanel.DeselectEntities(True)
        End If

        CadPanel.CurrentEntityList.Open()

        For Each ent As eEntity In entityList
            ent.Open()
            ent.Layer = layerToApply
            ent.Close("")
        Next

        CadPanel.CurrentEntityList.Close()

        statMessage = "layer '" & layerToApply.Name & "' applied to (" & selectedCount.ToString & ")"

        If selectedCount = 1 Then
            statMessage &= " entity."
        Else
            statMessage &= " enitites."
        End If

        EndTransaction(TransactorResultEnum.Successful, statMessage)
    End Sub
End Class
