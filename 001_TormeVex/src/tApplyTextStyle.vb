''' <summary>
''' Sets one text style on the selected unlocked entities that implement IeTextStyle, as a CadPanel
''' transactor. With nothing selected, it suspends itself and runs the selector with the same
''' filter, then resumes in Selector_TransactionEnded. With an existing selection, it narrows that
''' selection and applies at once. hasPostSelected remembers which path ran, so only a selection
''' made by this transactor is cleared afterwards. The transaction ends with a message that counts
''' the entities changed, or fails if the selector returned none.
''' </summary>
Public Class tApplyTextStyle
    Inherits tTransactor

    Private hasPostSelected As Boolean
    Private textStyleToApply As TextStyle

    Public Sub New(ByVal cp As CadPanel, ByVal textStyleToApply As TextStyle)
        MyBase.New(cp, "ApplyTextStyle")
        Me.textStyleToApply = textStyleToApply
        Me.lStatusMessage = "Apply text style '" & textStyleToApply.Name & "': "
    End Sub

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)

        If Me.CadPanel.SelectedEntityCount = 0 Then
            hasPostSelected = True
            Suspend()
            With CadPanel.Selector
                .EntityFilter = AddressOf FilterAnnotationEntities
                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
            End With
        Else
            CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterAnnotationEntities, False)

            hasPostSelected = False
            ApplyTextStyle()
        End If
    End Sub

    ''' <summary>
    ''' Rejects locked entities and any type that cannot take a text style. ApplyTextStyle's loop
    ''' casts every selected entity to IeTextStyle, so that loop relies on this filter.
    ''' </summary>
    Friend Function FilterAnnotationEntities(ByVal e As eEntity) As Boolean
        If e.IsLocked OrElse Not GetType(IeTextStyle).IsAssignableFrom(e.GetType) Then Return False
        Return True
    End Function

    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        Dim tSel As tSelector = CType(e.Transactor, tSelector)

        ' Resumes this transactor before applying, so EndTransaction runs on an active
        ' transaction.
        Me.Resume(False, False)

        If Me.CadPanel.SelectedEntityCount <> 0 Then
            ApplyTextStyle()
        Else
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
        End If
    End Sub

    Private Sub ApplyTextStyle()
        ' The count is read before the loop. For 1 entity the message ends "applied to (1)
        ' entity."; for 3 it reads "applied to (3)" followed by the plural suffix.
        Dim ic As Integer = CadPanel.SelectedEntityCount

        ' The entity list is opened around the loop so that each entity's Open, assignment and
        ' Close happen inside it.
        CadPanel.CurrentEntityList.Open()
        For Each e As IeTextStyle In CadPanel.SelectedEntities
            e.Open()
            e.TextStyle = textStyleToApply
            e.Close()
        Next
        CadPanel.CurrentEntityList.Close()

        Dim m As String = "text style '" & textStyleToApply.Name & "' applied to (" & ic.ToString & ")"
        If ic = 1 Then
            m &= " entity."
        Else
            m &= " enitites."
        End If


        ' Clears only a selection this transactor made through the selector; a selection the user
        ' had beforehand stays selected.
        If hasPostSelected Then CadPanel.DeselectEntities(True)

        EndTransaction(TransactorResultEnum.Successful, m)
    End Sub

End Class
