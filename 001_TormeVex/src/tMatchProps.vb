''' <summary>
''' Copies properties from one source entity onto target entities picked in repeated rounds.
''' BeginTransaction either takes an existing selection or suspends itself and runs the selector in
''' single-entity mode; both routes end in SelectSource_TransactionEnded. That method stores the
''' first selected entity in subjectEntity, clears the selection and calls SetSelector. Each
''' finished round lands in SelectEntities_TransactionEnded, which applies eEntity.AssignPartial
''' from the source to every previewed entity and starts another round. An empty round ends the
''' command. subjectEntity and oneEdited carry over between rounds and are reset in EndTransaction.
''' </summary>
Public Class tMatchProps
    Inherits tTransactor
    Implements ItCommand

    ''' <summary>
    ''' Becomes True after the first round that had targets. It decides whether a later empty round
    ''' ends as Successful or Canceled.
    ''' </summary>
    Private oneEdited As Boolean
    ''' <summary>
    ''' Holds the source after the panel selection is cleared. DrawTemp draws it while it is not
    ''' Nothing.
    ''' </summary>
    Private subjectEntity As eEntity
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        ' IF NO ENTITIES SELECTED, INITIATE SELECTION.
        MyBase.BeginTransaction(e)
        ' With a pre-selection, SelectSource_TransactionEnded is called directly with Nothing.
        ' That method reads Nothing as a sign that nothing was suspended, so it skips Resume.
        If Me.CadPanel.SelectedEntityCount = 0 Then
            ' SET PROMPT.
            SetConsolePrompt("Select source entity: ")
            ' SUSPEND CURRENT TRANSACTION TO START NEW.
            Suspend()
            ' BEGIN TRANSACTION: GET SOURCE ENTITY.
            With CadPanel.Selector
                .SelectionMode = tSelector.SelectionModeEnum.SingleEntity
                .BeginTransaction(New TransactionArgs(Me,
                                                      AddressOf SelectSource_TransactionEnded,
                                                      Nothing))
            End With
            ' EXIT.
            Exit Sub
        End If
        ' AT THIS POINT, SKIP PICKING SOURCE ENTITY.
        SelectSource_TransactionEnded(Nothing)
    End Sub
    ''' <summary>
    ''' The source is drawn with the Highlight and SelectedTemp flags before the base drawing, so it
    ''' stays visible while it is no longer selected.
    ''' </summary>
    Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics)
        ' DRAW SUBJECT ENTITY WITH GREEN HIGHLIGHT.
        If subjectEntity IsNot Nothing Then eEntity.Draw(subjectEntity, New DrawArgs(subjectEntity.EntityList, g, CadPanel, CadPanel, DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp, CadPanel.DisplayAlternateColors, Me.CadPanel.BackColor))
        MyBase.DrawTemp(g)
    End Sub
    ''' <summary>
    ''' State is cleared before the base call so the next run starts with no source and with
    ''' oneEdited False.
    ''' </summary>
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        subjectEntity = Nothing
        oneEdited = False
        CadPanel.DeselectEntities(False)
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    ''' <summary>
    ''' Used only as the target filter in SetSelector. The source pick in BeginTransaction does not
    ''' set it.
    ''' </summary>
    Private Function FilterEntities(ByVal e As eEntity) As Boolean
        ' ONLY FILTER FOR UNLOCKED ENTITIES.
        Return Not e.IsLocked
    End Function
    Public Sub New(ByVal cp As CadPanel)
        ' BASIC CONSTRUCTION.
        MyBase.New(cp, "MatchProps")
        ' STATUS MESSAGE.
        Me.StatusMessage = "Match entity properties: "
    End Sub
    ''' <summary>
    ''' Only the first selected entity becomes the source. With three entities selected, the other
    ''' two are deselected just after and receive nothing.
    ''' </summary>
    Protected Overridable Sub SelectSource_TransactionEnded(ByVal e As TransactionArgs)
        ' IF NOT CALLER IS THIS, THEN RESUME TO THIS, AND IF FAILED, END TRANSACTION.
        If e IsNot Nothing Then
            Me.Resume(False, False)
        End If
        ' IF NO SOURCE SELECTED, END TRANSACTION.
        If CadPanel.SelectedEntityCount = 0 Then
            Me.EndTransaction(TransactorResultEnum.Failed, "failed; nothing selected.")
            Exit Sub
        End If
        ' SUSPEND CURRENT TRANSACTION TO START NEW.
        Suspend()
        ' GET SOURCE ENTITY.
        subjectEntity = CadPanel.SelectedEntities(0)
        ' From here on the source exists only in subjectEntity, and the panel selection is empty
        ' when target picking starts.
        CadPanel.DeselectEntities(False)
        ' SET PROMPT.
        SetConsolePrompt("Select entities to receive properties: ")
        ' BEGIN TRANSACTION TO SELECT TARGET(S).
        SetSelector()
    End Sub
    ''' <summary>
    ''' Targets come from the selector's SelectionPreview, not from the panel selection. If a first
    ''' round with targets is followed by an empty round, the command ends Successful. If the very
    ''' first round is empty, it ends Canceled.
    ''' </summary>
    Protected Overridable Sub SelectEntities_TransactionEnded(ByVal e As TransactionArgs)
        ' RESUME TO THIS.
        Me.Resume(False, False)
        With CadPanel.Selector
            ' IF NO ENTITIES SELECTED, END TRANSACTION.
            If .SelectionPreview.Count = 0 Then
                If oneEdited Then
                    Me.EndTransaction(TransactorResultEnum.Successful, "successful.")
                Else
                    Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                End If
                Return
            End If
            ' Set before the edits so that the empty round that ends the loop reports success.
            oneEdited = True
            ' SUSPEND CURRENT TRANSACTION LESS THIS.
            Suspend()
            ' Each round's assignments are bracketed by one Open and Close of the current entity
            ' list.
            CadPanel.CurrentEntityList.Open()
            Dim ae As eEntity
            For Each ae In .SelectionPreview
                ' The source is the first argument and the target the second. The source itself is
                ' never changed.
                eEntity.AssignPartial(subjectEntity, ae)
            Next
            CadPanel.CurrentEntityList.Close()
            ' SELECT MORE TARGETS.
            SetSelector()
        End With
    End Sub
    ''' <summary>
    ''' CadPanel.Selector is shared, and the source pick leaves it in SingleEntity mode, so the
    ''' filter and the mode are set again before every round.
    ''' </summary>
    Private Sub SetSelector()
        With CadPanel.Selector
            .EntityFilter = AddressOf Me.FilterEntities
            .SelectionMode = tSelector.SelectionModeEnum.DrawAndPreview
            .BeginTransaction(New TransactionArgs(Me,
                                                  AddressOf SelectEntities_TransactionEnded,
                                                  Nothing,
                                                  True))
        End With
    End Sub
#Region "ItCommand"

    Public Shadows Event EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property
    Private lCommands() As String = {"MatchProps", "mp"}
    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Private lEnabled As Boolean = True
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon() As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_MatchProps
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Match entity properties."
        End Get
    End Property

#End Region

End Class
