' Combo box cell for enumeration values that reads and writes the bound item's property by
' reflection through the column's DataPropertyName. The EnumComboBoxColumn converts between stored
' values and displayed names. The base storage is used when there is no grid or data source, and
' also for reads of rows at or past the end of the list. Formatting and parsing both go through
' the column, so the name shown for a value must map back to that same value.
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class EnumComboBoxCell
    Inherits DataGridViewComboBoxCell

    Public Overloads ReadOnly Property OwningColumn As EnumComboBoxColumn
        Get
            Return CType(MyBase.OwningColumn, EnumComboBoxColumn)
        End Get
    End Property

    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return CType(MyBase.DataGridView, DataGridView)
        End Get
    End Property

    Protected Overrides Function GetFormattedValue(value As Object, rowIndex As Integer, ByRef cellStyle As System.Windows.Forms.DataGridViewCellStyle, valueTypeConverter As System.ComponentModel.TypeConverter, formattedValueTypeConverter As System.ComponentModel.TypeConverter, context As System.Windows.Forms.DataGridViewDataErrorContexts) As Object
        ' The displayed name depends only on the value and the column's mapping, not on the row or
        ' the cell style.
        Return OwningColumn.GetFormattedValue(value)
    End Function

    Protected Overrides Function GetValue(rowIndex As Integer) As Object
        ' Rows at or beyond the list count use base storage: with five items, row 5 (the new-row
        ' line) is read from the cell itself.
        If Me.DataGridView Is Nothing OrElse Me.DataGridView.DataSource Is Nothing OrElse Me.DataGridView.DataSource.Count <= rowIndex Then Return MyBase.GetValue(rowIndex)

        Dim dataItem As Object
        Dim bindingList As IBindingList = DataGridView.DataSource
        dataItem = bindingList(rowIndex)

        Return Reflection.GetPropertyValue(dataItem, CType(OwningColumn, EnumComboBoxColumn).DataPropertyName, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Mono's editing combo box shows its first entry after the base call; the cell's own name is
    ''' selected again, or leaving the cell would write the first value.
    ''' </summary>
    Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As System.Windows.Forms.DataGridViewCellStyle)
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        CType(MyBase.DataGridView.EditingControl, System.Windows.Forms.ComboBox).SelectedItem = initialFormattedValue
    End Sub

    Public Overrides Function ParseFormattedValue(formattedValue As Object, cellStyle As System.Windows.Forms.DataGridViewCellStyle, formattedValueTypeConverter As System.ComponentModel.TypeConverter, valueTypeConverter As System.ComponentModel.TypeConverter) As Object
        ' The chosen name is mapped back to the stored value through the column, the reverse of
        ' GetFormattedValue.
        Return OwningColumn.GetValue(CStr(formattedValue))
    End Function

    Protected Overrides Function SetValue(rowIndex As Integer, value As Object) As Boolean
        ' Without a grid or a data source, the write goes to the base cell storage.
        If DataGridView Is Nothing OrElse DataGridView.DataSource Is Nothing Then Return MyBase.SetValue(rowIndex, value)

        Dim dataItem As Object
        Dim bindingList As IBindingList = DataGridView.DataSource
        dataItem = bindingList(rowIndex)

        Dim propertyName As String = OwningColumn.DataPropertyName
        ' A successful reflection write raises CellValueChanged; a failed one returns False, and
        ' the grid keeps the old value.
        If Reflection.SetPropertyValue(dataItem, propertyName, value) Then
            Me.RaiseCellValueChanged(New System.Windows.Forms.DataGridViewCellEventArgs(ColumnIndex, rowIndex))
            Return True
        End If

        Return False
    End Function
End Class
