' Button cell that shows a colour swatch taken from the bound item's property, read by reflection
' through the column's DataPropertyName. Painting reuses ButtonCell's button without text, then
' fills an inset rectangle with the colour. Read-only cells also get a lock icon. Reads and writes
' fall back to the base cell storage when the grid has no data source.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class ColorCell
    Inherits ButtonCell

    Public Shadows ReadOnly Property OwningColumn As ColorColumn
        Get
            Return CType(MyBase.OwningColumn, ColorColumn)
        End Get
    End Property

    Public Overloads ReadOnly Property DataGridView As DataGridView
        Get
            Return MyBase.DataGridView
        End Get
    End Property

    ''' <summary>
    ''' One brush is shared by every ColorCell. Its colour is set from the cell's value just before
    ''' each fill, so no cell relies on the colour another cell left behind.
    ''' </summary>
    Private Shared fillBrush As New SolidBrush(Color.Black)

    Protected Overrides Function GetPreferredSize(graphics As System.Drawing.Graphics, cellStyle As System.Windows.Forms.DataGridViewCellStyle, rowIndex As Integer, constraintSize As System.Drawing.Size) As System.Drawing.Size
        GetPreferredSize = MyBase.GetPreferredSize(graphics, cellStyle, rowIndex, constraintSize)
        ' The base preferred width is widened by a fixed 24 pixels, so 60 becomes 84.
        GetPreferredSize.Width = GetPreferredSize.Width + 24
    End Function

    Protected Overrides Function GetValue(rowIndex As Integer) As Object
        If DataGridView Is Nothing OrElse DataGridView.DataSource Is Nothing OrElse DataGridView.DataSource.Count <= rowIndex Then Return MyBase.GetValue(rowIndex)

        Dim dataItem As Object
        Dim bindingList As IBindingList = DataGridView.DataSource
        dataItem = bindingList(rowIndex)

        Return Reflection.GetPropertyValue(dataItem, CType(OwningColumn, ColorColumn).DataPropertyName, Nothing, Nothing, Nothing)
    End Function

    Protected Overrides Sub Paint(graphics As System.Drawing.Graphics, clipBounds As System.Drawing.Rectangle, cellBounds As System.Drawing.Rectangle, rowIndex As Integer, cellState As System.Windows.Forms.DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As System.Windows.Forms.DataGridViewCellStyle, advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, paintParts As System.Windows.Forms.DataGridViewPaintParts)
        ' Passing an empty formatted value keeps the button free of text, so only the swatch
        ' shows.
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, "", errorText, cellStyle, advancedBorderStyle, paintParts)
        ' The swatch is always drawn on read-only cells; on editable cells it is drawn only while
        ' they carry no error text.
        If (cellState And DataGridViewElementStates.ReadOnly) > 0 OrElse String.IsNullOrEmpty(errorText) Then

            ' Inflating by -10 and -6 shrinks every side, so a 100x22 cell gives an 80x10 swatch
            ' placed 10 pixels in and 6 down.
            Dim bounds As Rectangle = Rectangle.Inflate(cellBounds, -10, -6)
            ' GetValue is called again rather than using value, so the swatch shows what the bound
            ' property holds now; that value must convert to a Color.
            fillBrush.Color = GetValue(rowIndex)
            graphics.FillRectangle(fillBrush, bounds)

            If (cellState And DataGridViewElementStates.ReadOnly) > 0 Then
                ' The lock icon sits 15 pixels in from the right edge and 5 pixels down from the
                ' top.
                Dim lockPosition As New Point(cellBounds.Right - 15, cellBounds.Top + 5)
                graphics.DrawImage(My.Resources.Icon10_Lock, lockPosition)
            End If
        End If
    End Sub

    Protected Overrides Function SetValue(rowIndex As Integer, value As Object) As Boolean
        If DataGridView Is Nothing OrElse DataGridView.DataSource Is Nothing Then Return MyBase.SetValue(rowIndex, value)

        Dim dataItem As Object
        Dim bindingList As IBindingList = DataGridView.DataSource
        dataItem = bindingList(rowIndex)

        Dim propertyName As String = OwningColumn.DataPropertyName
        ' A value equal to Nothing is stored as an empty string.
        If value = Nothing Then value = ""
        If Reflection.SetPropertyValue(dataItem, propertyName, value) Then
            Me.RaiseCellValueChanged(New System.Windows.Forms.DataGridViewCellEventArgs(ColumnIndex, rowIndex))
            Return True
        End If

        Return False
    End Function

End Class
