''' <summary>
''' Joins the entities selected on the panel that pass CadPanel.FilterEntityUnlocked.
''' BeginTransaction first drops the other entities from the selection. If nothing is left, it
''' suspends itself and runs the panel's selector with the same filter, and
''' Selector_TransactionEnded picks up once the user has chosen. Both paths meet in Join, which asks
''' eEntity.Joiner for entities to remove and entities to add, then swaps them in the current entity
''' list. The ItCommand region supplies the command strings "Join" and "j", the enabled flag, the
''' icon and the tip text.
''' </summary>
Public Class tJoin
    Inherits tTransactor
    Implements ItCommand

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        ' Deselect any entity that is locked or open.
        MyBase.BeginTransaction(e)
        ' Entities that fail the filter are dropped before the count below, so a selection made
        ' only of filtered-out entities is treated as empty and starts the selector.
        CadPanel.DeselectByFilterCurrentSelection(AddressOf CadPanel.FilterEntityUnlocked, False)
        ' Call selector if no entities are selected.
        If CadPanel.SelectedEntityCount = 0 Then
            ' Suspending lets the selector run. Control comes back only through
            ' Selector_TransactionEnded, so Join must not also run here.
            Me.Suspend()
            With (CadPanel.Selector)
                .EntityFilter = AddressOf CadPanel.FilterEntityUnlocked
                .BeginTransaction(New TransactionArgs(Me,
                                                      AddressOf Selector_TransactionEnded,
                                                      Nothing))
            End With
            Exit Sub
        End If
        ' Join
        Me.Join()
    End Sub
    Private Sub Join()
        Dim au As System.Collections.Generic.List(Of eEntity) = Nothing
        Dim ae As System.Collections.Generic.List(Of eEntity) = Nothing
        Dim description As String = ""
        ' AnnotationScale is passed divided by 100, so a scale of 250 reaches the joiner as 2.5.
        ' The au, ae and description values are read only after this call.
        If Not eEntity.Joiner.Join(CadPanel.SelectedEntities, CadPanel.CurrentEntityList.AnnotationScale / 100, au, ae, description) Then ' SELECTION CANNOT BE JOINED.
            ' An empty description gives the plain message. Otherwise the reason is appended after
            ' a colon.
            If description = "" Then ' BECAUSE OF GENERAL REASON.
                Me.EndTransaction(TransactorResultEnum.Failed, "no entities joined")
            Else ' BECAUSE OF SPECIFIC REASON.
                Me.EndTransaction(TransactorResultEnum.Failed, "no entities joined: " & description)
            End If
        Else ' JOIN SUCCESSFUL.
            ' The removal and the addition are bracketed by one Open and Close of the list, and
            ' they happen only when Joiner.Join returned True.
            CadPanel.CurrentEntityList.Open()
            CadPanel.CurrentEntityList.RemoveRange(au)
            CadPanel.CurrentEntityList.AddRange(ae)
            CadPanel.CurrentEntityList.Close()
            Me.EndTransaction(TransactorResultEnum.Successful, "successful")
        End If
    End Sub
    Public Sub New(ByVal cp As CadPanel)
        ' BASIC CONSTRUCTION.
        MyBase.New(cp, "Join")
        ' STATUS MESSAGE.
        Me.lStatusMessage = "Join entities: "
    End Sub
    ''' <summary>
    ''' Resume has to come before EndTransaction or Join so this transactor is active again. The
    ''' count check covers a selector that finishes with nothing picked.
    ''' </summary>
    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        ' MAKE SELECTION.
        Dim sel As tSelector = CType(e.Transactor, tSelector)
        ' RESUME TO THIS.
        Me.Resume(False, False)
        ' MAKE SURE ANY ENTITIES ARE SELECTED. IF NOT, END TRANSACTION.
        If CadPanel.SelectedEntityCount = 0 Then
            Me.EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
            Exit Sub
        End If
        Me.Join()
    End Sub
#Region "ItCommand"

    Public Shadows Event EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property
    ''' <summary>
    ''' Commands returns this same array instance, so a caller that changes an element changes this
    ''' field.
    ''' </summary>
    Private lCommands() As String = {"Join", "j"}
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
            ' The event is raised on every assignment, even when the value does not change.
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon() As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Join
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Join entities"
        End Get
    End Property

#End Region

End Class
