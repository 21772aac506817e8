' Combo box cell whose value lives on the bound list item and is read and written by reflection
' through the column's DataPropertyName. The ComboBoxColumn translates between stored values and
' the text shown. GetFormattedValue and ParseFormattedValue use the column's mapping in opposite
' directions, so the column must keep those two mappings matching each other.
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class ComboBoxCell
    Inherits DataGridViewComboBoxCell

    Public Overloads ReadOnly Property OwningColumn As ComboBoxColumn
        Get
            Return CType(MyBase.OwningColumn, ComboBoxColumn)
        End Get
    End Property

    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return CType(MyBase.DataGridView, DataGridView)
        End Get
    End Property

    Protected Overrides Function GetFormattedValue(value As Object, rowIndex As Integer, ByRef cellStyle As System.Windows.Forms.DataGridViewCellStyle, valueTypeConverter As System.ComponentModel.TypeConverter, formattedValueTypeConverter As System.ComponentModel.TypeConverter, context As System.Windows.Forms.DataGridViewDataErrorContexts) As Object
        ' The text comes from the column alone; row, style and converters are ignored, so equal
        ' values show the same text on every row.
        Return OwningColumn.GetFormattedValue(value)
    End Function

    Protected Overrides Function GetValue(rowIndex As Integer) As Object
        ' Without a grid or a data source, and for the new-row placeholder past the end of the
        ' list, the base cell's own storage is used.
        If DataGridView Is Nothing OrElse DataGridView.DataSource Is Nothing OrElse DataGridView.DataSource.Count <= rowIndex Then Return MyBase.GetValue(rowIndex)

        Dim dataItem As Object
        Dim bindingList As IBindingList = DataGridView.DataSource
        dataItem = bindingList(rowIndex)

        Return Reflection.GetPropertyValue(dataItem, CType(OwningColumn, ComboBoxColumn).DataPropertyName, Nothing, Nothing, Nothing)
    End Function

    Public Overrides Function ParseFormattedValue(formattedValue As Object, cellStyle As System.Windows.Forms.DataGridViewCellStyle, formattedValueTypeConverter As System.ComponentModel.TypeConverter, valueTypeConverter As System.ComponentModel.TypeConverter) As Object
        ' The edited text is handed back to the column to recover the stored value; the cast to
        ' String expects the editor to supply text.
        Return OwningColumn.GetValue(CStr(formattedValue))
    End Function

    Protected Overrides Function SetValue(rowIndex As Integer, value As Object) As Boolean
        ' Without a grid or a data source, the base cell keeps the value itself.
        If DataGridView Is Nothing OrElse DataGridView.DataSource Is Nothing Then Return MyBase.SetValue(rowIndex, value)

        Dim dataItem As Object
        Dim bindingList As IBindingList = DataGridView.DataSource
        dataItem = bindingList(rowIndex)

        Dim propertyName As String = OwningColumn.DataPropertyName
        ' CellValueChanged is raised here only after a successful write, since the write bypasses
        ' the grid's own storage.
        If Reflection.SetPropertyValue(dataItem, propertyName, value) Then
            Me.RaiseCellValueChanged(New System.Windows.Forms.DataGridViewCellEventArgs(ColumnIndex, rowIndex))
            Return True
        End If

        Return False
    End Function
End Class
