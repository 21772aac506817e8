' Text cell for numbers with units. It shows the bound value converted from the column's
' PropertyUnits to its DisplayUnits and turns typed text back into a value in PropertyUnits. Typed
' text may be a plain number, a number carrying its own unit, or an expression introduced by "=".
' Text that none of these paths can turn into a value yields Nothing.
Imports System.Windows.Forms

Public Class NumericTextBoxCell
    Inherits TextBoxCell

    Public Shadows ReadOnly Property OwningColumn As NumericTextBoxColumn
        Get
            Return CType(MyBase.OwningColumn, NumericTextBoxColumn)
        End Get
    End Property

    Protected Overrides Function GetFormattedValue(value As Object, rowIndex As Integer, ByRef cellStyle As System.Windows.Forms.DataGridViewCellStyle, valueTypeConverter As System.ComponentModel.TypeConverter, formattedValueTypeConverter As System.ComponentModel.TypeConverter, context As System.Windows.Forms.DataGridViewDataErrorContexts) As Object
        If value Is Nothing Then Return ""
        ' Mono raises no RowsAdded for data-bound rows, so the bound property's units are read here.
        OwningColumn.DataGridView_RowsAdded(Nothing, New DataGridViewRowsAddedEventArgs(rowIndex, 1))
        ' The cell style's Format is passed on, so the column's number pattern applies after the
        ' unit conversion.
        Return Units.GetFormattedString(value, OwningColumn.PropertyUnits, OwningColumn.DisplayUnits, cellStyle.Format)
    End Function

    Public Overrides Function ParseFormattedValue(formattedValue As Object, cellStyle As System.Windows.Forms.DataGridViewCellStyle, formattedValueTypeConverter As System.ComponentModel.TypeConverter, valueTypeConverter As System.ComponentModel.TypeConverter) As Object
        Dim outVal As Double
        Dim inString As String = formattedValue
        ' Text starting with "=" is evaluated as an expression without the sign; "=2*3" in a
        ' column without PropertyUnits returns 6.
        If (inString.StartsWith("=")) Then
            Dim expr As New MathExpressions.MathExpression
            expr.InputString = inString.Substring(1)
            If expr.Evaluate Then
                If OwningColumn.PropertyUnits Is Nothing Then
                    Return expr.Value.Number
                Else
                    ' With property units but no display units, the result is converted from the
                    ' expression's own units into PropertyUnits.
                    If OwningColumn.DisplayUnits Is Nothing Then
                        If Units.TryConvert(expr.Value.Number, expr.Value.Units, OwningColumn.PropertyUnits, outVal) Then
                            Return outVal
                        Else
                            Return Nothing
                        End If
                    Else
                        ' With display units set, a unitless result is read as being in
                        ' DisplayUnits, and a result with units is converted from those units;
                        ' either way the target is PropertyUnits.
                        If expr.Value.Units Is Nothing Then
                            If Units.TryConvert(expr.Value.Number, OwningColumn.DisplayUnits, OwningColumn.PropertyUnits, outVal) Then
                                Return outVal
                            Else
                                Return Nothing
                            End If
                        Else
                            If Units.TryConvert(expr.Value.Number, expr.Value.Units, OwningColumn.PropertyUnits, outVal) Then
                                Return outVal
                            Else
                                Return Nothing
                            End If
                        End If
                    End If
                End If
            Else
                Return Nothing
            End If
        End If

        ' A plain number is taken to be in display units and converted to property units.
        If Double.TryParse(formattedValue, outVal) Then
            Return Units.Convert(outVal, OwningColumn.DisplayUnits, OwningColumn.PropertyUnits)
        Else
            ' Without property units, the text is parsed together with its unit and converted to
            ' DisplayUnits instead.
            If OwningColumn.PropertyUnits Is Nothing Then
                Dim outUnit As Units = Nothing
                If Units.TryParse(formattedValue, outVal, outUnit) Then
                    If Units.TryConvert(outVal, outUnit, OwningColumn.DisplayUnits, outVal) Then
                        Return outVal
                    End If
                End If
            Else
                ' Units.TryParse gets both the display and the property units, and its result is
                ' returned unchanged.
                If Units.TryParse(formattedValue, OwningColumn.DisplayUnits, OwningColumn.PropertyUnits, outVal) Then
                    Return outVal
                End If
                Return Nothing
            End If
        End If

        Return Nothing
    End Function
End Class
