' Grid button cell that draws an image over the standard button and passes clicks to a callback
' held by its ButtonColumn. The image is the cell's own image if one is set, otherwise the
' column's default, so one column-wide image serves every cell without its own. The button is
' always painted without the selected look. The callback runs before the base click handling.
Imports System.Drawing
Imports System.Windows.Forms

Public Class ButtonCell
    Inherits DataGridViewButtonCell

    Private lButtonImage As Image
    Public Property ButtonImage As Image
        Get
            ' While no image of its own is set, the cell shows the column default, so assigning
            ' Nothing brings the column image back. This needs the cell to belong to a
            ' ButtonColumn.
            If lButtonImage Is Nothing Then
                Return OwningColumn.DefaultButtonImage
            Else
                Return lButtonImage
            End If
        End Get
        Set(ByVal value As Image)
            lButtonImage = value
        End Set
    End Property

    Public Shadows ReadOnly Property OwningColumn As ButtonColumn
        Get
            Return CType(MyBase.OwningColumn, ButtonColumn)
        End Get
    End Property

    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return CType(MyBase.DataGridView, DataGridView)
        End Get
    End Property

    Protected Overrides Sub Paint(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal cellBounds As System.Drawing.Rectangle, ByVal rowIndex As Integer, ByVal elementState As System.Windows.Forms.DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As System.Windows.Forms.DataGridViewCellStyle, ByVal advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, ByVal paintParts As System.Windows.Forms.DataGridViewPaintParts)
        ' The Selected flag is removed before the base paints, so a selected row never recolours
        ' the button.
        If elementState And DataGridViewElementStates.Selected Then elementState = elementState - DataGridViewElementStates.Selected
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, elementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
        ' The image is drawn at its own size, 2 pixels in from the cell's top-left corner, on top
        ' of the button the base just painted.
        If Me.ButtonImage IsNot Nothing Then graphics.DrawImage(Me.ButtonImage, cellBounds.X + 2, cellBounds.Y + 2)
    End Sub

    Protected Overrides Sub OnClick(ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        If OwningColumn.ButtonCallback IsNot Nothing Then
            OwningColumn.ButtonCallback.Invoke(Me, e)
        End If
        MyBase.OnClick(e)
    End Sub
End Class
