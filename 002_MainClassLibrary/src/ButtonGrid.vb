''' <summary>
''' A grid of equal cells, one of which can be selected with the mouse. Derived
''' classes set rowCount and columnCount, call UpdateGrid and draw each cell in DrawCell.
''' </summary>
Public Class ButtonGrid
    Inherits UserControl

#Region " Fields "

    Protected rowCount As Integer
    Protected columnCount As Integer
    Private lSelectedRowIndex As Integer = -1
    Private lSelectedColumnIndex As Integer = -1

#End Region ' Fields

#Region " Properties "

    ''' <summary>
    ''' -1 when no cell is selected.
    ''' </summary>
    Public ReadOnly Property SelectedRowIndex() As Integer
        Get
            Return lSelectedRowIndex
        End Get
    End Property

    Public ReadOnly Property SelectedColumnIndex() As Integer
        Get
            Return lSelectedColumnIndex
        End Get
    End Property

#End Region ' Properties

    Public Event SelectedIndexChanged As EventHandler

#Region " Methods "

    Public Sub New()
        MyBase.New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
    End Sub

    ''' <summary>
    ''' Overridable so a derived grid can draw its own cell content; the base leaves cells empty.
    ''' </summary>
    Protected Overridable Sub DrawCell(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal g As Graphics, ByVal bounds As Rectangle)
    End Sub

    ''' <summary>
    ''' Bounds of a cell: the client area divided evenly between rows and columns.
    ''' </summary>
    Protected Function GetCellBounds(ByVal rowIndex As Integer, ByVal columnIndex As Integer) As Rectangle
        Dim r As Rectangle = Me.ClientRectangle
        Dim x0 As Integer = r.Width * columnIndex \ columnCount
        Dim y0 As Integer = r.Height * rowIndex \ rowCount
        Return New Rectangle(x0, y0, r.Width * (columnIndex + 1) \ columnCount - x0, r.Height * (rowIndex + 1) \ rowCount - y0)
    End Function

    Protected Overridable Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        RaiseEvent SelectedIndexChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Selects the given cell and raises SelectedIndexChanged when it differs from the current one.
    ''' Indices outside the grid clear the selection (-1, -1).
    ''' </summary>
    Public Sub SetSelectedIndices(ByVal rowIndex As Integer, ByVal columnIndex As Integer)
        If rowIndex < 0 OrElse rowIndex >= rowCount OrElse columnIndex < 0 OrElse columnIndex >= columnCount Then
            rowIndex = -1
            columnIndex = -1
        End If
        If rowIndex = lSelectedRowIndex AndAlso columnIndex = lSelectedColumnIndex Then Return
        lSelectedRowIndex = rowIndex
        lSelectedColumnIndex = columnIndex
        Me.Invalidate()
        OnSelectedIndexChanged(New EventArgs)
    End Sub

    ''' <summary>
    ''' Called after rowCount or columnCount change: a selection that no longer fits is cleared and
    ''' the grid is redrawn.
    ''' </summary>
    Public Sub UpdateGrid()
        If lSelectedRowIndex >= rowCount OrElse lSelectedColumnIndex >= columnCount Then SetSelectedIndices(-1, -1)
        Me.Invalidate()
    End Sub

#End Region ' Methods

#Region " Overrides "

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Me.Focus()
        If rowCount = 0 OrElse columnCount = 0 OrElse Not Me.ClientRectangle.Contains(e.Location) Then Return
        SetSelectedIndices(e.Y * rowCount \ Me.ClientSize.Height, e.X * columnCount \ Me.ClientSize.Width)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If rowCount = 0 OrElse columnCount = 0 Then Return
        For i As Integer = 0 To rowCount - 1
            For j As Integer = 0 To columnCount - 1
                DrawCell(i, j, e.Graphics, GetCellBounds(i, j))
            Next
        Next
        If lSelectedRowIndex >= 0 Then
            ' The selected cell gets a black and white frame, visible on any cell colour.
            Dim r As Rectangle = GetCellBounds(lSelectedRowIndex, lSelectedColumnIndex)
            r.Width -= 1
            r.Height -= 1
            e.Graphics.DrawRectangle(Pens.Black, r)
            r.Inflate(-1, -1)
            e.Graphics.DrawRectangle(Pens.White, r)
        End If
    End Sub

#End Region ' Overrides

End Class
