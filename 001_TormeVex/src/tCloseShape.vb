' Implements a CloseShape command that replaces each selected unlocked entity with a closed
' version produced by its own class, for entities whose EntityClass implements IcCloseShape. As
' with the clean command, an existing selection is filtered and processed at once. Otherwise the
' panel's selector is run, and CloseShape is called from Selector_TransactionEnded after Resume.
' CloseShape first collects the old and new entities, then swaps them in the current entity list
' in one Open/Close bracket. It reports counts only when some class returned a message.
Option Explicit On
Option Strict On
Option Infer Off
'
Imports System.Drawing
Imports System.Windows.Forms
Imports TormeVex.My.Resources
Imports CommandLineLibrary
Imports MainClassLibrary

Public Class tCloseShape
    Inherits tTransactor
    Implements ItCommand
    '
#Region "ItCommand"
    '
    Dim lCommands() As String = {"CloseShape", "cs"}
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
                ' The filter guarantees that every entity reaching CloseShape can be cast to
                ' IcCloseShape.
                .EntityFilter = AddressOf FilterEntities
                ' Control returns to Selector_TransactionEnded when the selector finishes.
                .BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
            End With
            '
        Else
            '
            CloseShape()
            '
        End If
        '
    End Sub
    '
    Private Function FilterEntities(ByVal e As eEntity) As Boolean
        '
        If e.IsLocked Then Return False
        If Not GetType(IcCloseShape).IsAssignableFrom(e.EntityClass.GetType) Then Return False
        '
        Return True
        '
    End Function
    '
    Private Sub CloseShape()
        '
        Dim mxCount, ct As Integer
        Dim obj As IcCloseShape
        '
        Dim msg As String = ""
        '
        Dim oldEntities As New List(Of eEntity)
        ' Originals and replacements are gathered in paired lists so the entity list is edited
        ' once, after every selected entity has been tried.
        Dim newEntities As New List(Of eEntity)
        '
        Dim newEntity As IeShape = Nothing
        '
        For Each oldEntity As eEntity In Me.CadPanel.SelectedEntities
            obj = CType(oldEntity.EntityClass, IcCloseShape)
            ' CloseShape hands back the new shape through newEntity and may write into msg; the
            ' same msg variable is passed to every call in the loop.
            If obj.CloseShape(oldEntity, newEntity, msg) Then
                ' Only entities that produced a replacement are listed for removal, so an entity
                ' whose call returned False stays in the drawing unchanged.
                newEntities.Add(CType(newEntity, eEntity), False)
                oldEntities.Add(oldEntity, False)
                ct += 1
            End If
            ' mxCount counts every entity tried, whatever the outcome. For example, 4 selected
            ' with 3 closed reports "3/4".
            mxCount += 1
        Next
        '
        Me.CadPanel.CurrentEntityList.Open()
        Me.CadPanel.CurrentEntityList.RemoveRange(oldEntities)
        Me.CadPanel.CurrentEntityList.AddRange(newEntities)
        Me.CadPanel.CurrentEntityList.Close()
        '
        If msg = "" Then
            ' When no class left a message, the report omits the counts. Both branches end as
            ' Successful.
            EndTransaction(TransactorResultEnum.Successful, "successful")
        Else
            EndTransaction(TransactorResultEnum.Successful, "successful for " & ct.ToString & "/" & mxCount.ToString & " entities: " & msg)
        End If
        '
    End Sub
    '
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "CloseShape")
        '
        lStatusMessage = "Close shapes: "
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
            ' An empty selection after the selector returns, whether from a cancel or an empty
            ' pick, ends as a failure.
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
            Exit Sub
        End If
        '
        CloseShape()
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
            Return Icon_CloseShape
        End Get
    End Property
    '
    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Close shapes."
        End Get
    End Property
#End Region
    '
End Class
'
