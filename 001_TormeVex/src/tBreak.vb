' Implements a single-pick Break command. BeginTransaction clears the selection, suspends this
' transactor and hands control to the panel's selector in point mode, which only accepts unlocked
' entities whose EntityClass implements IcBreak. When the selector ends, Selector_TransactionEnded
' resumes this transactor and asks the picked entity's class to break it at the pick point. On
' success it swaps the original entity for the resulting pieces in the current entity list. Every
' path finishes through EndTransaction, which drops the stored subject entity.
Option Explicit On
Option Strict On
Option Infer Off

Imports CommandLineLibrary
Imports MainClassLibrary
Imports System.Drawing
Imports System.Windows.Forms
Imports TormeVex.My.Resources

Public Class tBreak
    Inherits tTransactor
    Implements ItCommand
    '
    Dim subjectEntity As eEntity
    '
#Region "ItCommand"
    ''' <summary>
    ''' Names accepted on the command line: the full command name first, then its short alias.
    ''' </summary>
    Dim lCommands() As String = {"Break", "br"}
    Dim lEnabled As Boolean = True
    '
    Public Event EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements ItCommand.EnabledChanged

#End Region
    '
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        '
        MyBase.BeginTransaction(e)
        '
        Me.CadPanel.DeselectEntities(False)
        ' The transactor stays suspended while the selector runs, and Selector_TransactionEnded
        ' calls Resume before doing anything else.
        Suspend()
        '
        With Me.CadPanel.Selector
            .SelectorType = SelectorTypeEnum.Point
            ' The filter keeps locked entities and entities without break support out of the pick,
            ' so the IcBreak cast in Selector_TransactionEnded succeeds for whatever is picked.
            .EntityFilter = AddressOf FilterEntities
            .SelectionMode = tSelector.SelectionModeEnum.SingleEntity
            ' Passing Me and Selector_TransactionEnded as the callback returns control here when
            ' the pick finishes, whether it succeeds, is canceled or fails.
            .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
        End With
        '
    End Sub
    '
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        '
        subjectEntity = Nothing
        '
        MyBase.EndTransaction(result, returnMessage)
        '
    End Sub
    '
    Private Function FilterEntities(ByVal e As eEntity) As Boolean
        '
        If e.IsLocked Then Return False
        ' Break support is decided by the runtime type of EntityClass, so any class implementing
        ' IcBreak qualifies.
        If Not GetType(IcBreak).IsAssignableFrom(e.EntityClass.GetType) Then Return False
        '
        Return True
        '
    End Function
    '
    Private Sub GetPoint_TransactionEnded(ByVal e As TransactionArgs)
        '
    End Sub
    '
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Break")
        '
        StatusMessage = "Break entities: "
        '
    End Sub
    '
    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        '
        Dim t As tSelector = CType(e.Transactor, tSelector)
        '
        Dim msg As String = ""
        '
        [Resume](False, False)
        '
        If Me.CadPanel.SelectedEntityCount = 0 Then
            '
            EndTransaction(TransactorResultEnum.Failed, "failed; nothing selected.")
            '
            Exit Sub
            '
        End If
        '
        If e.Result = TransactorResultEnum.Successful Then
            '
            subjectEntity = Me.CadPanel.SelectedEntities(0)
            ' The selector was set to SingleEntity mode, and only the entity at index 0 is read.
            Dim obj As IcBreak = CType(subjectEntity.EntityClass, IcBreak)
            '
            Dim ent As New List(Of eEntity)
            ' Break receives the entity, the pick point in world coordinates from the point
            ' selector and the cursor's pick radius as a tolerance, and it fills ent with the
            ' replacement entities. A False return leaves the entity list untouched.
            If obj.Break(subjectEntity, CType(CType(e.Transactor, tSelector).ActiveSelector, sPickPoint).PointWCS, Me.CadPanel.CursorCP.PickZoneRadiusWCS, ent) Then
                '
                Me.CadPanel.CurrentEntityList.Open()
                ' The original entity is removed and its pieces are added between Open and Close,
                ' so the replacement is made as one edit of the current entity list.
                Me.CadPanel.CurrentEntityList.RemoveRange(New eEntity() {subjectEntity})
                Me.CadPanel.CurrentEntityList.AddRange(ent)
                Me.CadPanel.CurrentEntityList.Close()
                EndTransaction(TransactorResultEnum.Successful, "successful.")
                Exit Sub
                '
            Else
                '
                EndTransaction(TransactorResultEnum.Failed, "failed. " & msg)
                '
            End If
            '
        ElseIf e.Result = TransactorResultEnum.Canceled Then
            EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        Else
            ' Any result other than Successful or Canceled is reported as a failure that carries
            ' the selector's own message.
            EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
        End If
        '
    End Sub
    '
#Region "ItCommand implementation"
    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property
    '
    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    '
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            lEnabled = value
            ' Listeners are notified on every assignment, even when the value does not change.
            RaiseEvent EnabledChanged(Me, New System.EventArgs)
        End Set
    End Property
    '
    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return Icon_Break
        End Get
    End Property
    '
    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Break entities."
        End Get
    End Property
#End Region
    '
End Class
'
