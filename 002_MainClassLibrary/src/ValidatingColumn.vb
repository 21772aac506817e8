' Base for text columns that check typed text before the grid accepts it. While attached to a
' grid, the column listens to that grid's CellValidating and CellEndEdit events. Derived classes
' supply TextIsValid, and a failure cancels validation and shows the returned message as the
' cell's error text. Ending the edit clears that text again.
Imports System.Windows.Forms

Public MustInherit Class ValidatingColumn
    Inherits TextBoxColumn

#Region "Properties"
    Public Overloads ReadOnly Property DataGridView As DataGridView
        Get
            Return MyBase.DataGridView
        End Get
    End Property
#End Region

#Region "EventHandlers"
    Private Sub DataGridView_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        ' The grid raises this for every column, so only this column's cells are cleared.
        If e.ColumnIndex = Me.Index Then
            If Me.DataGridView Is Nothing Then Exit Sub
            Me.DataGridView(e.ColumnIndex, e.RowIndex).ErrorText = ""
        End If
    End Sub

    Private Sub DataGridView_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs)
        If Me.DataGridView Is Nothing Then Exit Sub
        If e.ColumnIndex <> Me.Index Then Exit Sub

        Dim c As TextBoxCell = Me.DataGridView(e.ColumnIndex, e.RowIndex)
        Dim errMsg As String = ""
        ' Cancelling keeps the current cell in edit mode, so the user cannot leave it until
        ' TextIsValid succeeds or the edit is abandoned.
        e.Cancel = Not Me.TextIsValid(c, errMsg)
        If e.Cancel Then
            c.ErrorText = errMsg
        Else
            c.ErrorText = ""
        End If
    End Sub
#End Region

#Region "Constructor"

    Public Sub New(name As String, propertyName As String, Optional toolTipText As String = "",
                               Optional [readOnly] As Boolean = False,
                               Optional buttonImage As Image = Nothing,
                               Optional callback As DataGridViewCellEventHandler = Nothing)
        MyBase.New(name, propertyName, toolTipText, [readOnly], buttonImage, callback)
    End Sub
#End Region

#Region "SubOverride"
    Private lHookedGrid As DataGridView

    ''' <summary>
    ''' Handlers come off the grid the column left and go on the one it now belongs to, so moving or
    ''' removing the column leaves no stale or doubled subscriptions. lHookedGrid remembers which
    ''' grid to unhook.
    ''' </summary>
    Protected Overrides Sub OnDataGridViewChanged()
        If lHookedGrid IsNot Nothing Then
            RemoveHandler lHookedGrid.CellValidating, AddressOf DataGridView_CellValidating
            RemoveHandler lHookedGrid.CellEndEdit, AddressOf DataGridView_CellEndEdit
        End If
        lHookedGrid = Me.DataGridView
        If Me.DataGridView IsNot Nothing Then
            AddHandler Me.DataGridView.CellValidating, AddressOf DataGridView_CellValidating
            AddHandler Me.DataGridView.CellEndEdit, AddressOf DataGridView_CellEndEdit
        End If
        MyBase.OnDataGridViewChanged()
    End Sub
#End Region

#Region "AbstractMethod"
    ''' <summary>
    ''' Returns True when the cell's edited text is acceptable. On False, errMsg becomes the cell's
    ''' error text.
    ''' </summary>
    Public MustOverride Function TextIsValid(c As TextBoxCell, ByRef errMsg As String) As Boolean
#End Region

End Class
