' Check box cell that reads and writes its value on the bound list item by reflection. It falls
' back to the base cell storage when there is no grid or data source. It can paint the column's
' true and false images instead of the standard box. A click on the content commits the edit at
' once, so the new state passes through SetValue without the user leaving the cell.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class CheckBoxCell
    Inherits DataGridViewCheckBoxCell

    Public Overloads ReadOnly Property OwningColumn As CheckBoxColumn
        Get
            Return CType(MyBase.OwningColumn, CheckBoxColumn)
        End Get
    End Property

    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return CType(MyBase.DataGridView, DataGridView)
        End Get
    End Property

    Protected Overrides Function GetValue(rowIndex As Integer) As Object
        ' Without a grid or a data source, and for the new-row placeholder past the end of the
        ' list, the base cell's own storage is used.
        If DataGridView Is Nothing OrElse DataGridView.DataSource Is Nothing OrElse DataGridView.DataSource.Count <= rowIndex Then Return MyBase.GetValue(rowIndex)

        Dim dataItem As Object
        Dim bindingList As IBindingList = DataGridView.DataSource
        dataItem = bindingList(rowIndex)

        Return Reflection.GetPropertyValue(dataItem, CType(OwningColumn, CheckBoxColumn).DataPropertyName, Nothing, Nothing, Nothing)
    End Function

    Protected Overrides Sub Paint(graphics As System.Drawing.Graphics, clipBounds As System.Drawing.Rectangle, cellBounds As System.Drawing.Rectangle, rowIndex As Integer, elementState As System.Windows.Forms.DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As System.Windows.Forms.DataGridViewCellStyle, advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, paintParts As System.Windows.Forms.DataGridViewPaintParts)
        ' With custom images the whole cell is painted here (background, centred image and
        ' border), and the base paint is skipped entirely.
        If OwningColumn.HasCustomImages Then
            Dim image As Image
            ' formattedValue is used as a Boolean: True picks the column's true image, anything
            ' else the false image.
            If formattedValue Then
                image = OwningColumn.TrueImage
            Else
                image = OwningColumn.FalseImage
            End If

            ' A 40x20 cell with a 16x16 image gives offsets 12 and 2. An odd difference such as
            ' 25/2 = 12.5 is rounded when the Double is converted to Integer.
            Dim ptImage As New Point(cellBounds.X + (cellBounds.Width - image.Width) / 2, cellBounds.Y + (cellBounds.Height - image.Height) / 2)

            Dim brush As SolidBrush
            ' The background follows the selection state, so the cell still looks selected even
            ' though the base paint does not run.
            If (elementState And DataGridViewElementStates.Selected) <> 0 Then
                brush = New SolidBrush(cellStyle.SelectionBackColor)
                graphics.FillRectangle(brush, cellBounds)
            Else
                brush = New SolidBrush(cellStyle.BackColor)
                graphics.FillRectangle(brush, cellBounds)
            End If
            brush.Dispose()
            graphics.DrawImage(image, ptImage)
            PaintBorder(graphics, clipBounds, cellBounds, cellStyle, advancedBorderStyle)
        Else
            MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, elementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
        End If
    End Sub

    Protected Overrides Sub OnContentClick(e As System.Windows.Forms.DataGridViewCellEventArgs)
        MyBase.OnContentClick(e)
        ' Committing right after the click pushes the toggled state through SetValue now rather
        ' than when the cell is left.
        DataGridView.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Protected Overrides Function SetValue(rowIndex As Integer, value As Object) As Boolean
        If DataGridView Is Nothing OrElse DataGridView.DataSource Is Nothing Then Return MyBase.SetValue(rowIndex, value)

        Dim dataItem As Object
        Dim bindingList As IBindingList = DataGridView.DataSource
        dataItem = bindingList(rowIndex)

        Dim propertyName As String = OwningColumn.DataPropertyName
        ' CellValueChanged is raised only after a successful write, because that write bypasses
        ' the grid's own storage.
        If Reflection.SetPropertyValue(dataItem, propertyName, value) Then
            Me.RaiseCellValueChanged(New System.Windows.Forms.DataGridViewCellEventArgs(ColumnIndex, rowIndex))
            Return True
        End If

        Return False
    End Function
End Class
