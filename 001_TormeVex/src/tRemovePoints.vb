Imports System.Drawing
Imports System.Math
Imports MainClassLibrary

''' <summary>
''' Command that deletes the selected vertices from unlocked point-list entities. Each entity is
''' edited through a clone, so an entity whose result is invalid keeps its original points.
''' </summary>
Public Class tRemovePoints
    Inherits tTransactor
    Implements ItCommand

    Private hasPostSelected As Boolean
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        ' IF NO GRIPS SELECTED, INITIATE SELECTION.
        MyBase.BeginTransaction(e)
        ' No grip filter is set, so any vertex grip of a passing entity may be removed.
        Me.CadPanel.DeselectByFilterCurrentSelection(AddressOf Me.FilterEntities, False)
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
        RemovePoints()
    End Sub
    Private Function FilterEntities(ByVal e As eEntity) As Boolean
        ' FILTER FOR UNLOCKED ENTITIES THAT ARE POINT LISTS.
        If e.IsLocked OrElse Not GetType(IePointList).IsAssignableFrom(e.GetType) Then Return False
        Return True
    End Function
    Public Sub New(ByVal cp As CadPanel)
        ' BASIC CONSTRUCTION.
        MyBase.New(cp, "RemovePoints")
        ' STATUS MESSAGE.
        Me.StatusMessage = "Remove points: "
    End Sub
    ''' <summary>
    ''' Only the selector calls this, so e is never Nothing here.
    ''' </summary>
    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        ' GET CALLER.
        Dim sel As tSelector = CType(e.Transactor, tSelector)
        ' RESUME TO THIS.
        Me.Resume(False, False)
        ' IF NO VALID GRIPS SELECTED, END TRANSACTION.
        If sel.CadPanel.SelectedGrips.Count = 0 Then
            Me.EndTransaction(TransactorResultEnum.Failed, "failed; no grips selected.")
            Exit Sub
        End If
        ' REMOVE POINTS.
        RemovePoints()
    End Sub
    ''' <summary>
    ''' Two passes. The first groups selected grips by entity; the second removes points from each
    ''' clone and copies valid results back.
    ''' </summary>
    Private Sub RemovePoints()
        ' DECLARE VARIABLES.
        Dim processedCount As Integer
        Dim failedCount As Integer
        Dim gss As GripSelection = Me.CadPanel.SelectedGrips
        Dim p As Vector2d
        Dim g As Grip
        Dim up2 As IePointList ' Point list to delete point.
        Dim up3 As IePointList ' Actual point list.
        ' upa holds each entity once, in first-seen order. ud5 maps entity to clone, and ud6 maps
        ' clone to the vertices to remove.
        Dim upa As New MainClassLibrary.List(Of IePointList)(New IePointList() {})
        Dim ud5 As New MainClassLibrary.Dictionary(Of IePointList, IePointList)
        Dim ud6 As New MainClassLibrary.Dictionary(Of IePointList, MainClassLibrary.List(Of Vector2d))
        ' OPEN CURRENT ENTITY LIST.
        Me.CadPanel.CurrentEntityList.Open()
        ' ITERATE THROUGH SELECTED GRIPS AND CREATE DICTIONARY OF VERTICES TO BE DELETED.
        Dim up5 As MainClassLibrary.List(Of Vector2d)
        ' Points are read from the clone's grip at the same index, before any removal, so indexes
        ' still line up with the original.
        For Each g In gss
            up3 = CType(g.Entity, IePointList)
            ' IsOpen marks an entity already seen in this pass, because its first grip opens it.
            ' This requires entities to be closed on entry.
            If up3.IsOpen Then ' Entity is open, so add grip to existing point list to be deleted.
                ' Get point list to be deleted for this entity.
                up2 = ud5.Item(up3)
                ' Get list of points to be deleted from this point list.
                up5 = ud6.Item(up2)
            Else ' Entity is closed.  Open it and prepare lists to store points.
                ' Open entity to be modified.
                up3.Open()
                ' Add entity to list from which points are to be deleted.
                upa.Add(up3, False)
                ' Create copy of entity from which to remove points.
                up2 = CType(up3.Clone, IePointList)
                ' Open point list.
                up2.Open()
                ' Add point list to the dictionary which acts a list of point lists to be modified.
                ud5.Add(up3, up2)
                ' Create list of vertices to be deleted from that point list.
                up5 = New MainClassLibrary.List(Of Vector2d)(New Vector2d() {})
                ' Add list of vertices to be deleted to the list of vertices to be deleted for this point list.
                ud6.Add(up2, up5)
            End If
            ' Add current vertex to be deleted to list to be deleted.
            up5.Add(up2.Grips(g.Index).GrippedPoint, False)
        Next
        ' ITERATE THROUGH EACH VERTEX TO BE DELETED THAT IS RELATED TO A POINT LIST AND DELETE PT.
        For Each up3 In upa
            ' Get copy of current point list from which to delete points.
            up2 = ud5.Item(up3)
            ' Get list of vertices to be deleted for this point list.
            up5 = ud6.Item(up2)
            ' Remove each point.
            For Each p In up5
                ' Points are removed by value, so earlier removals do not shift later ones. When
                ' Close returns False the original is not assigned and stays unchanged.
                up2.RemovePoint(p)
            Next
            ' Close point list from which to delete points.
            If up2.Close() Then
                ' Assign current entity from copy of point list.
                eEntity.Assign(CType(up2, eEntity), CType(up3, eEntity))
            Else
                ' Point list became invalid oper operation.
                failedCount += 1
            End If
            ' Close current entity to be modified.
            up3.Close()
            ' Increment counter of point lists deleted.
            processedCount += 1
        Next
        ' CLOSE CURRENT ENTITY LIST.
        Me.CadPanel.CurrentEntityList.Close()
        ' HAVE TO DESELECT ENTITIES TO TRIGGER GRIP UPDATES.
        If hasPostSelected Then Me.CadPanel.DeselectEntities(True)
        ' END TRANSACTION.
        If failedCount = processedCount Then ' All operations resulted in invalid entities.
            ' Also reached when nothing was processed, since 0 = 0. Example: with 4 entities and 2
            ' failures the message reads "succeeded except with (2) entities.".
            Me.EndTransaction(TransactorResultEnum.Failed, "failed; no valid grips.")
        ElseIf failedCount = 1 Then ' Some operations resulted in valid deleted points and an invalid operation.
            Me.EndTransaction(TransactorResultEnum.Successful, "succeeded except with (1) entity.")
        ElseIf failedCount > 1 Then ' Some operactions resulted in valid deleted points and an invalid operation.
            Me.EndTransaction(TransactorResultEnum.Successful, "succeeded except with (" & failedCount.ToString & ") entities.")
        Else ' All operations resulted in valid deleted points.
            Me.EndTransaction(TransactorResultEnum.Successful, "succeeded.")
        End If
    End Sub
#Region "ItCommand"

    Public Shadows Event EnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property
    Private lCommands() As String = {"RemovePoints", "rp"}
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
            Return My.Resources.Icon_RemovePoint
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Remove points."
        End Get
    End Property

#End Region

End Class
