' Implements a CleanShape command that runs each selected unlocked entity's own clean-up, for
' entities whose EntityClass implements IcCleanShape. BeginTransaction first drops unsuitable
' entities from the existing selection and cleans the rest at once if any remain. If none remain,
' it suspends and lets the panel's selector gather entities, then resumes in
' Selector_TransactionEnded before cleaning. CleanShape passes a tolerance derived from the
' annotation scale and reports how many entities returned True. EndTransaction clears the
' selection on every exit.
Option Explicit On
Option Strict On
Option Infer Off
'
Imports System.Drawing
Imports System.Windows.Forms
Imports TormeVex.My.Resources
Imports CommandLineLibrary
Imports MainClassLibrary

Public Class tCleanShape
    Inherits tTransactor
    Implements ItCommand
    '
#Region "ItCommand"
    '
    Dim lCommands() As String = {"CleanShape", "clpl"}
    Dim lEnabled As Boolean = True
    '
    Public Event EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements ItCommand.EnabledChanged
    '
#End Region
    '
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        '
        MyBase.BeginTransaction(e)
        '
        Me.CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterEntities, False)
        '
        If Me.CadPanel.SelectedEntityCount = 0 Then
            '
            Suspend()
            '
            With Me.CadPanel.Selector
                ' This is the same filter that was applied to the existing selection, so entities
                ' the selector adds also satisfy the IcCleanShape cast in CleanShape.
                .EntityFilter = AddressOf FilterEntities
                ' Control returns to Selector_TransactionEnded when the selector finishes.
                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
            End With
            '
        Else
            '
            For Each en As eEntity In Me.CadPanel.SelectedEntities
                ' Grips of the kept entities are hidden and the grip collection is emptied before
                ' the shapes are cleaned.
                en.GripsVisible = False
            Next
            Me.CadPanel.SelectedGrips.Clear()
            '
            CleanShape()
            '
        End If
        '
    End Sub
    '
    Private Function FilterEntities(ByVal e As eEntity) As Boolean
        '
        If e.IsLocked Then Return False
        If Not GetType(IcCleanShape).IsAssignableFrom(e.EntityClass.GetType) Then Return False
        '
        Return True
        '
    End Function
    '
    Private Sub CleanShape()
        '
        Dim mxCount As Integer = Me.CadPanel.SelectedEntityCount
        ' ct counts the entities whose CleanShape returned True, while mxCount is the selection
        ' size read before the loop, so the report reads as returned-True over selected.
        Dim ct As Integer
        Dim obj As IcCleanShape
        '
        Dim tol As Double = Me.CadPanel.CurrentEntityList.AnnotationScale / 1000
        '
        Me.CadPanel.CurrentEntityList.Open()
        '
        For Each ent As eEntity In Me.CadPanel.SelectedEntities
            obj = CType(ent.EntityClass, IcCleanShape)
            ' The tolerance is one thousandth of the annotation scale: a scale of 1 gives 0.001
            ' and a scale of 50 gives 0.05. Each True return is counted in ct.
            If obj.CleanShape(ent, tol) Then
                ct += 1
            End If
        Next
        '
        Me.CadPanel.CurrentEntityList.Close()
        ' The result is Successful even when ct is 0. For example, with 3 entities selected and 2
        ' returning True, the report reads "successful for 2/3 entities."
        EndTransaction(TransactorResultEnum.Successful, "successful for " & ct.ToString & "/" & mxCount.ToString & " entities. ")
        '
    End Sub
    '
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        '
        Me.CadPanel.DeselectEntities(False)
        ' Deselecting before the base call clears the selection whichever path ends the command.
        MyBase.EndTransaction(result, returnMessage)
        '
    End Sub
    '
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "CleanShape")
        '
        lStatusMessage = "Clean shapes and polylines: "
        '
    End Sub
    '
    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        '
        Dim t As tSelector = CType(e.Transactor, tSelector)
        '
        [Resume](False, False)
        '
        If Me.CadPanel.SelectedEntityCount = 0 Then
            ' This branch is reached whenever the selector returns with nothing selected,
            ' including after a cancel, because e.Result is not checked here.
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
            Exit Sub
        End If
        '
        CleanShape()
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
            RaiseEvent EnabledChanged(Me, New System.EventArgs)
        End Set
    End Property
    '
    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return Icon_CleanShape
        End Get
    End Property
    '
    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Clean shapes and polylines."
        End Get
    End Property
#End Region
    '
End Class
'
