' Copies the text of one source entity onto any number of target text entities. BeginTransaction
' removes locked and non-text entities from the current selection. It then takes the source either
' from what remains or from a single-entity pick. SelectSource_TransactionEnded stores the source,
' clears the selection and starts a second pick for targets, while DrawTemp highlights the source.
' SelectEntities_TransactionEnded writes the source text into each target with the entity list
' open. EndTransaction clears the source and the selection whatever the result.
Imports MainClassLibrary
Imports MainClassLibrary.TypeInterfacer

''' <summary>Represents a match-text transactor.</summary>
Public Class tMatchText
    Inherits tTransactor
    Implements ItCommand

    ''' <summary>
    ''' Entity whose text is copied; it is set after the first selection and cleared in
    ''' EndTransaction.
    ''' </summary>
    Private subjectEntity As IeText

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "MatchText")
        StatusMessage = "Match entity text: "
    End Sub

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' Locked and non-text entities are removed from any preselection before it is counted.
        CadPanel.DeselectByFilterCurrentSelection(New EntityFilter(AddressOf FilterEntities), False)

        If CadPanel.SelectedEntityCount = 0 Then
            SetConsolePrompt("Select source entity: ")
            Suspend()

            With CadPanel.Selector
                .SelectionMode = tSelector.SelectionModeEnum.SingleEntity
                .EntityFilter = New EntityFilter(AddressOf FilterEntities)
                .BeginTransaction(New TransactionArgs(Me, AddressOf SelectSource_TransactionEnded, Nothing))
            End With
        Else
            ' With a usable preselection, its first entity becomes the source directly; Nothing is
            ' passed because no child transactor ran and nothing was suspended.
            SelectSource_TransactionEnded(Nothing)
        End If

    End Sub

    Protected Friend Overrides Sub DrawTemp(g As Graphics)

        ' While targets are being picked, the source is drawn highlighted as a temporary
        ' selection.
        If Not subjectEntity Is Nothing Then eEntity.Draw(subjectEntity, New DrawArgs(subjectEntity.EntityList, g, DirectCast(CadPanel, ITransformPCS), DirectCast(CadPanel, ITransformPCS), DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp, CadPanel.DisplayAlternateColors, CadPanel.BackColor))
        MyBase.DrawTemp(g)
    End Sub

    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        subjectEntity = Nothing
        ' Clears the selection at the end of every run, whatever the result.
        CadPanel.DeselectEntities(False)
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    Private Function FilterEntities(e As eEntity) As Boolean
        If e.IsLocked OrElse Not GetType(IeText).IsAssignableFrom(e.GetType) Then
            Return False
        Else
            Return True
        End If
    End Function

    Protected Overridable Sub SelectSource_TransactionEnded(e As TransactionArgs)
        ' Resume is called only when a selector actually ran, matching the Suspend done before it.
        If Not e Is Nothing Then [Resume](False, False)

        If CadPanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; nothing selected.")
        Else
            ' Only the first selected entity becomes the source; any others are dropped by the
            ' deselect below.
            subjectEntity = DirectCast(CadPanel.SelectedEntities(0), IeText)
            CadPanel.DeselectEntities(False)
            SetConsolePrompt("Select entities to change text: ")

            With CadPanel.Selector
                .EntityFilter = New EntityFilter(AddressOf FilterEntities)
                Suspend()
                ' The second pick uses the same filter, so targets must also be unlocked IeText
                ' entities.
                .BeginTransaction(New TransactionArgs(Me, AddressOf SelectEntities_TransactionEnded, Nothing, True))
            End With
        End If

    End Sub

    Protected Overridable Sub SelectEntities_TransactionEnded(e As TransactionArgs)
        [Resume](False, False)

        If CadPanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; nothing selected.")

        Else
            CadPanel.CurrentEntityList.Open()

            For Each ent As eEntity In CadPanel.SelectedEntities
                Dim a As IeText = DirectCast(ent, IeText)
                a.Open()
                ' Each target gets the source's current text; if the source is picked again as a
                ' target, it is rewritten with its own text.
                a.Text = subjectEntity.Text
                a.Close("")
            Next

            CadPanel.CurrentEntityList.Close()
            EndTransaction(TransactorResultEnum.Successful, "successful.")

        End If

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
            RaiseEvent EnabledChanged(Me, New EventArgs())
        End Set
    End Property

    Private lCommands As String() = {"MatchText", "mt"}
    Private lEnabled As Boolean = True

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_MatchText
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Match entity text."
        End Get
    End Property

#End Region   'ItCommand

End Class
