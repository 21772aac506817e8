''' <summary>
''' Command that sets the termination or hook side at selected endpoint grips of unlocked rebars.
''' The flow is: select grips, pick a termination keyword, pick a side point only for hook types,
''' then apply.
''' </summary>
Public Class tRebarTermination
    Inherits tTransactor
    Implements ItCommand

    Private gk As tGetKeyWord
    Private gp As tGetPoint
    ''' <summary>
    ''' True when this command ran the selector. Only that selection is cleared at the end; a
    ''' selection the user already had is left alone.
    ''' </summary>
    Private hasPostSelected As Boolean
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        ' IF NO GRIPS SELECTED, INITIATE SELECTION.
        MyBase.BeginTransaction(e)
        ' An existing selection is trimmed to unlocked rebars and their endpoint grips before
        ' counting, so other grips never reach SetTermination.
        Me.CadPanel.DeselectByFilterCurrentSelection(AddressOf Me.FilterEntities, False)
        Me.CadPanel.SelectedGrips.FilterCurrentSelection(AddressOf Me.FilterEntities, AddressOf Me.FilterGrips, False)
        If Me.CadPanel.SelectedGrips.Count = 0 Then
            ' SET THIS FLAG FOR LATER REFERENCE.
            hasPostSelected = True
            ' DESELECT ANY EXISTING ENTITIES.
            If Me.CadPanel.SelectedEntityCount > 0 Then Me.CadPanel.DeselectEntities(False)
            ' SUSPEND CURRENT TRANSACTION TO START NEW.
            Suspend()
            ' BEGIN TRANSACTION: GET GRIPS.
            With Me.CadPanel.Selector
                .EntityFilter = AddressOf Me.FilterEntities
                .GripFilter = AddressOf Me.FilterGrips
                .SelectionMode = tSelector.SelectionModeEnum.GripsSyncEntities
                .BeginTransaction(New TransactionArgs(Me,
                                                      AddressOf Selector_TransactionEnded,
                                                      Nothing))
            End With
            ' EXIT.
            Exit Sub
        End If
        ' AT THIS POINT, SKIP SELECTION.
        hasPostSelected = False
        Selector_TransactionEnded(Nothing)
    End Sub
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        If hasPostSelected Then Me.CadPanel.DeselectEntities(True)
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    Private Function FilterEntities(ByVal e As eEntity) As Boolean
        ' FILTER FOR UNLOCKED ENTITIES THAT ARE REBARS.
        If e.IsLocked OrElse Not GetType(eRebar).IsAssignableFrom(e.GetType) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Only endpoints pass: index 0 or the last index. For a rebar with 5 grips, indexes 0 and 4
    ''' pass. With one grip, index 0 is both ends.
    ''' </summary>
    Private Function FilterGrips(ByVal g As Grip) As Boolean
        ' FILTER FOR ENDPOINTS.
        If g.Index <> 0 AndAlso g.Index <> g.Entity.Grips.Count - 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Reached only for hook types, after the side point was picked.
    ''' </summary>
    Private Sub GetPoint_TransactionEnded(ByVal e As TransactionArgs)
        ' RESUME TO THIS.
        Me.Resume(False, False)
        ' ACTIONS BASED ON SUCCESS, FAILURE OR CANCELATION OF SELECTION.
        Select Case e.Result
            ' A cancel is reported as Failed with the message "canceled.".
            Case TransactorResultEnum.Canceled
                ' CANCELED. END TRANSACTION.
                Me.EndTransaction(TransactorResultEnum.Failed, "canceled.")
            Case TransactorResultEnum.Failed
                ' FAILED. END TRANSACTION.
                Me.EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)

                ' MAKE TERMINATION
            Case TransactorResultEnum.Successful
                ' SUCCEEDED. SET TERMINATION VALUE.
                Me.SetTermination()
        End Select
    End Sub
    Private Sub GetTerminationType_TransactionEnded(ByVal e As TransactionArgs)
        ' RESUME TO THIS.
        Me.Resume(False, False)
        ' ACTIONS BASED ON SUCCESS, FAILURE OR CANCELATION OF SELECTION.
        Select Case e.Result
            Case TransactorResultEnum.Canceled
                ' CANCELED. END TRANSACTION.
                Me.EndTransaction(TransactorResultEnum.Failed, "canceled.")
            Case TransactorResultEnum.Failed
                ' FAILED. END TRANSACTION.
                Me.EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)

                ' MAKE TERMINATION
            Case TransactorResultEnum.Successful
                ' GET TERMINATION TYPE.
                Select Case CType(gk.ReturnValue, eRebar.TerminationTypeEnum)
                    ' These four types need no side. Any other value is treated as a hook and asks
                    ' for a point. This list must match the one in SetTermination.
                    Case eRebar.TerminationTypeEnum.None, eRebar.TerminationTypeEnum.Type1Head, eRebar.TerminationTypeEnum.Type2Head, eRebar.TerminationTypeEnum.Round
                        ' SET TERMINATION VALUE.
                        Me.SetTermination()
                    Case Else
                        ' SUSPEND THE SELECTION FROM THE PREVIOUS LEVEL TO GET SIDE.
                        Suspend()
                        ' GET POINT TO INDICATE SIDE OF THE HOOK.
                        Me.gp.BeginTransaction(New TransactionArgs(Me, AddressOf Me.GetPoint_TransactionEnded, Nothing, False, False))
                End Select
        End Select
    End Sub
    Public Sub New(ByVal cp As CadPanel)
        ' BASIC CONSTRUCTION.
        MyBase.New(cp, "RebarTermination")
        ' BEGIN STATEMENT.
        Me.StatusMessage = "Set rebar termination:"
        ' CREATE SUBORDINATE COMMANDS.
        ' GET KEY WORDS.
        Me.gk = New tGetKeyWord(cp)
        ' gk.ReturnValue is later cast to TerminationTypeEnum, so these keywords must carry values
        ' of that enum.
        gk.SetKeyWords(RebarTerminationDrawItemHandler.GetKeyWordCollection(Color.Gray))
        gk.StatusMessage = "Select termination type:"
        ' GET POINT.
        Me.gp = New tGetPoint(cp)
        gp.StatusMessage = "Select point to indicate which side the hook is on:"
    End Sub
    ''' <summary>
    ''' e is Nothing when called directly from BeginTransaction, where nothing was suspended.
    ''' </summary>
    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        ' IF NOT CALLER IS THIS, THEN RESUME TO THIS, AND IF FAILED, END TRANSACTION.
        If e IsNot Nothing Then Me.Resume(False, False)
        If e IsNot Nothing AndAlso e.Result = TransactorResultEnum.Canceled Then
            Me.EndTransaction(TransactorResultEnum.Failed, "canceled.")
            Exit Sub
        End If
        If e IsNot Nothing AndAlso e.Result = TransactorResultEnum.Failed Then
            Me.EndTransaction(TransactorResultEnum.Failed, e.ReturnMessage)
            Exit Sub
        End If
        ' IF NO VALID GRIPS SELECTED, END TRANSACTION.
        If CadPanel.SelectedGrips.Count = 0 Then
            Me.EndTransaction(TransactorResultEnum.Failed, "failed; no grips selected.")
            Exit Sub
        End If
        ' SUSPEND CURRENT TRANSACTION TO START NEW.
        Me.Suspend()
        ' BEGIN TRANSACTION: GET TERMINATION TYPE.
        gk.BeginTransaction(New TransactionArgs(Me, AddressOf GetTerminationType_TransactionEnded, Nothing, False, False))
    End Sub
    ''' <summary>
    ''' Every selected rebar is opened before any change and closed after all changes, inside one
    ''' Open/Close of the entity list.
    ''' </summary>
    Private Sub SetTermination()
        ' SET SOME VARIABLES.
        Dim termination As eRebar.TerminationTypeEnum
        termination = CType(gk.ReturnValue, eRebar.TerminationTypeEnum)
        ' OPEN CURRENT ENTITY LIST.
        Me.CadPanel.CurrentEntityList.Open()
        ' OPEN ALL ENTITIES.
        Dim ue As eRebar
        ' The loop variable casts each selected entity to eRebar. This relies on the selection
        ' being filtered to rebars.
        For Each ue In CadPanel.SelectedEntities
            ue.Open()
        Next
        ' ITERATE AND MAKE CHANGES TO EACH ENTITY.
        Select Case termination
            Case eRebar.TerminationTypeEnum.None, eRebar.TerminationTypeEnum.Type1Head, eRebar.TerminationTypeEnum.Type2Head, eRebar.TerminationTypeEnum.Round
                ' SET TERMINATION.
                Dim ug As Grip
                For Each ug In CadPanel.SelectedGrips
                    ' Any index other than 0 is taken as the last grip, which FilterGrips ensures.
                    If ug.Index = 0 Then
                        CType(ug.Entity, eRebar).Termination0 = termination
                    Else
                        CType(ug.Entity, eRebar).Termination1 = termination
                    End If
                Next
            Case Else
                ' SET HOOK DIRECTION.
                Dim ug As Grip
                For Each ug In CadPanel.SelectedGrips
                    ' The same side point is used for every selected end. ug.Index = 0 tells which
                    ' end of the rebar is set.
                    eRebar.SetHookDirection(CType(ug.Entity, eRebar), termination, ug.Index = 0, Me.gp.ReturnValue)
                Next

        End Select
        ' CLOSE ALL ENTITIES.
        Dim ue2 As eRebar
        For Each ue2 In CadPanel.SelectedEntities
            ue2.Close()
        Next
        ' CLOSE CURRENT ENTITY LIST.
        Me.CadPanel.CurrentEntityList.Close()
        ' SUCCESS. END TRANSACTION.
        Me.EndTransaction(TransactorResultEnum.Successful, "")
    End Sub
#Region "ItCommand"

    Public Shadows Event EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property
    Private lCommands() As String = {"RebarTermination", "rbt"}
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
            Return My.Resources.Icon_RebarTermination
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Set rebar termination."
        End Get
    End Property

#End Region

End Class
