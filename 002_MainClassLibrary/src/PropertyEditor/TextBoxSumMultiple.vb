' Edits a numeric property with units, like its base class. When the control is read-only and
' several bound items are shown at once, it displays the total of their values instead of a blank
' box. Editable controls keep the base behaviour.
Namespace PropertyEditor
Public Class TextBoxSumMultiple
        Inherits NumericTextBoxWithUnits

        Public Sub New(ByVal parentEditor As PropertyEditor.Container, ByVal labelText As String, ByVal propertyName As String, Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False, Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing, Optional ByVal buttonImage As System.Drawing.Image = Nothing, Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing, Optional ByVal format As String = "auto", Optional ByVal propertyUnits As Units = Nothing, Optional ByVal displayUnits As Units = Nothing, Optional ByVal validatingCallback As ValidatingEventHandler = Nothing)
            MyBase.New(parentEditor, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback, format, propertyUnits, displayUnits, validatingCallback)

        End Sub


        ''' <summary>
        ''' This textbox sums up values with multiple input. Takes into account the different units. 
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            If Me.ReadOnly Then
                Dim sum As New Double
                Dim convValue1 As Double

                ' Each value is converted to display units before it is added, and CDbl turns
                ' Nothing into 0; values 1, 2 and 3 with a factor of 1000 show 6000.
                For Each value In GetBoundValues()
                    convValue1 = CDbl(value)
                    If PropertyUnits = TextBox.DefaultUnits Then
                        sum += CDbl(convValue1)
                    Else
                        sum += Units.Convert(convValue1, PropertyUnits, TextBox.DefaultUnits)
                    End If
                Next
                ' The total is set without validation because it can exceed the range allowed for
                ' a single value.
                TextBox.SetNumberWithoutValidation(sum)
            Else
                MyBase.SetInputControlForMultipleValuesInternal()
            End If
        End Sub

    End Class
End Namespace
