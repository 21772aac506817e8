' Text cell that reads and writes the bound list item's property by reflection and can show a
' clickable image button, supplied by the TextBoxColumn, at its right end. Paint works out and
' stores the button rectangle on every run. OnMouseClick and GetPreferredSize read those stored
' bounds, so the button only responds once the cell has been painted. A click on the button runs
' the column's callback in place of the normal click handling.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class TextBoxCell
    Inherits DataGridViewTextBoxCell

    Public Shadows ReadOnly Property OwningColumn As TextBoxColumn
        Get
            Return CType(MyBase.OwningColumn, TextBoxColumn)
        End Get
    End Property

    ''' <summary>
    ''' The button rectangle in grid coordinates; both fields are set by Paint and stay empty until
    ''' the first paint.
    ''' </summary>
    Private lButtonBounds As Rectangle
    ''' <summary>
    ''' The same rectangle relative to the cell's top-left corner, used for hit testing clicks.
    ''' </summary>
    Private lButtonRelativeBounds As Rectangle

    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return CType(MyBase.DataGridView, DataGridView)
        End Get
    End Property

    Protected Overrides Sub OnMouseClick(e As System.Windows.Forms.DataGridViewCellMouseEventArgs)
        ' The button takes the click only while the cell is not being edited and shows no error.
        ' e.Location is relative to the cell, which is why the relative bounds are tested.
        If OwningColumn.ButtonCallback IsNot Nothing AndAlso Not DataGridView.IsCurrentCellInEditMode AndAlso ErrorText = "" AndAlso lButtonRelativeBounds.Contains(e.Location) Then
            ' mouse clicked on button, so call the button callback
            OwningColumn.ButtonCallback.Invoke(Me, New System.Windows.Forms.DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))
        Else
            ' call the default OnMouseClick (which will enter into edit mode typically)
            MyBase.OnMouseClick(e)
        End If
    End Sub

    ''' <summary>
    ''' The column's button image is drawn at the right end of the cell, centred vertically; its
    ''' bounds are kept for OnMouseClick and GetPreferredSize.
    ''' </summary>
    Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, cellState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
        If Not OwningColumn.HasButton Then Return
        Dim img As Image = OwningColumn.ButtonImage
        ' A 100x22 cell with a 16x16 image gives relative bounds at (83, 3), one pixel in from the
        ' right; integer division keeps the top offset whole.
        lButtonRelativeBounds = New Rectangle(cellBounds.Width - img.Width - 1, (cellBounds.Height - img.Height) \ 2, img.Width, img.Height)
        lButtonBounds = New Rectangle(cellBounds.X + lButtonRelativeBounds.X, cellBounds.Y + lButtonRelativeBounds.Y, img.Width, img.Height)
        graphics.DrawImage(img, lButtonBounds)
    End Sub

    Public ReadOnly Property ClipboardContent As String
        Get
            ' While editing, the text being typed is returned instead of the committed formatted
            ' value.
            If IsInEditMode Then Return EditedFormattedValue Else Return FormattedValue
        End Get
    End Property

    Protected Overrides Function GetClipboardContent(rowIndex As Integer, firstCell As Boolean, lastCell As Boolean, inFirstRow As Boolean, inLastRow As Boolean, format As String) As Object
        Return MyBase.GetClipboardContent(rowIndex, firstCell, lastCell, inFirstRow, inLastRow, format)
    End Function

    Protected Overrides Function GetPreferredSize(graphics As System.Drawing.Graphics, cellStyle As System.Windows.Forms.DataGridViewCellStyle, rowIndex As Integer, constraintSize As System.Drawing.Size) As System.Drawing.Size
        GetPreferredSize = MyBase.GetPreferredSize(graphics, cellStyle, rowIndex, constraintSize)
        ' The button adds the width from the last paint, so it adds nothing before the first
        ' paint; read-only columns get 16 more pixels.
        If OwningColumn.HasButton Then GetPreferredSize.Width = GetPreferredSize.Width + lButtonBounds.Width
        If OwningColumn.ReadOnly Then GetPreferredSize.Width = GetPreferredSize.Width + 16
    End Function

    Protected Overrides Function GetValue(rowIndex As Integer) As Object
        ' Rows at or past the list count, such as the new-row line, use the base cell storage.
        If Me.DataGridView Is Nothing OrElse Me.DataGridView.DataSource Is Nothing OrElse Me.DataGridView.DataSource.Count <= rowIndex Then Return MyBase.GetValue(rowIndex)

        Dim dataItem As Object
        Dim bindingList As IBindingList = DataGridView.DataSource
        dataItem = bindingList(rowIndex)

        Return Reflection.GetPropertyValue(dataItem, CType(OwningColumn, TextBoxColumn).DataPropertyName, Nothing, Nothing, Nothing)
    End Function

    Protected Overrides Function SetValue(rowIndex As Integer, value As Object) As Boolean

        If DataGridView Is Nothing OrElse DataGridView.DataSource Is Nothing Then Return MyBase.SetValue(rowIndex, value)

        Dim dataItem As Object
        Dim bindingList As IBindingList = DataGridView.DataSource
        dataItem = bindingList(rowIndex)

        Dim propertyName As String = CType(OwningColumn, TextBoxColumn).DataPropertyName
        ' Nothing is written as an empty string, so the bound property receives text instead of
        ' Nothing.
        If value Is Nothing Then value = ""
        ' CellValueChanged is raised only after the reflection write succeeds.
        If Reflection.SetPropertyValue(dataItem, propertyName, value) Then
            Me.RaiseCellValueChanged(New System.Windows.Forms.DataGridViewCellEventArgs(ColumnIndex, rowIndex))
            Return True
        End If

        Return False

    End Function

End Class
