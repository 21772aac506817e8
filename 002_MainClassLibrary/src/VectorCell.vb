' Numeric cell for vectors that shows the bound VectorBase without its enclosing brackets. It
' parses typed text back using the column's display and property units. When the row already holds
' a vector, writes hand the new value and that vector to VectorBase.Assign.
Imports System.Windows.Forms

Public Class VectorCell
    Inherits NumericTextBoxCell

    Public Shadows ReadOnly Property OwningColumn As VectorColumn
        Get
            Return CType(MyBase.OwningColumn, VectorColumn)
        End Get
    End Property

    Protected Overrides Function GetFormattedValue(value As Object, rowIndex As Integer, ByRef cellStyle As System.Windows.Forms.DataGridViewCellStyle, valueTypeConverter As System.ComponentModel.TypeConverter, formattedValueTypeConverter As System.ComponentModel.TypeConverter, context As System.Windows.Forms.DataGridViewDataErrorContexts) As Object
        If value Is Nothing Then Return ""
        OwningColumn.DataGridView_RowsAdded(Nothing, New DataGridViewRowsAddedEventArgs(rowIndex, 1))
        Dim val As VectorBase = CType(value, VectorBase)
        ' Clipboard copies use the cell's own Style format without unit conversion, while display
        ' uses cellStyle with conversion. Brackets are trimmed only at the ends, so "(1, 2, 3)"
        ' becomes "1, 2, 3".
        If context = DataGridViewDataErrorContexts.ClipboardContent Then
            Return val.ToString(Style.Format).Trim("{}()[]".ToCharArray)
        Else
            Return val.ToString(cellStyle.Format, OwningColumn.PropertyUnits, OwningColumn.DisplayUnits).Trim("{}()[]".ToCharArray)
        End If
    End Function

    Public Overrides Function ParseFormattedValue(formattedValue As Object, cellStyle As System.Windows.Forms.DataGridViewCellStyle, formattedValueTypeConverter As System.ComponentModel.TypeConverter, valueTypeConverter As System.ComponentModel.TypeConverter) As Object
        Return VectorBase.ConvertFrom(CStr(formattedValue), OwningColumn.DisplayUnits, OwningColumn.PropertyUnits)
    End Function

    Protected Overrides Function SetValue(rowIndex As Integer, value As Object) As Boolean
        Dim val As VectorBase = GetValue(rowIndex)
        ' With no current vector, the write goes through the inherited TextBoxCell reflection
        ' path.
        If val Is Nothing Then Return MyBase.SetValue(rowIndex, value)
        ' CellValueChanged is raised only when Assign reports success.
        If VectorBase.Assign(value, val) Then
            Me.RaiseCellValueChanged(New System.Windows.Forms.DataGridViewCellEventArgs(ColumnIndex, rowIndex))
            Return True
        End If
        Return False
    End Function
End Class
