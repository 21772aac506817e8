' Edits a numeric property through a TextBoxWithUnits. The bound value stays in the property's
' units, while the box shows and checks numbers in its DefaultUnits, the display units. The base
' constructor runs Init, which creates the box, before this constructor sets the format, the units
' and the optional validating callback. OnPropertyInfoSet can then let a units attribute and
' numeric validation attributes replace those settings. InputControlValue,
' SetInputControlValueInternal and TrySetInputControlValue each convert only when lPropertyUnits
' differs from DefaultUnits, so that comparison decides every transfer between the box and the
' property.
Imports System.Reflection
Namespace PropertyEditor
<System.ComponentModel.ToolboxItem(False)>
Public Class NumericTextBoxWithUnits
        Inherits PropertyEditor.Control

        ''' <summary>
        ''' Units of the bound property's value; OnPropertyInfoSet replaces it when the property
        ''' carries a units attribute.
        ''' </summary>
        Private lPropertyUnits As Units


        Private lTextBox As MainClassLibrary.TextBoxWithUnits

        ''' <summary>
        ''' Stored and hooked to Validating only when the constructor receives a callback, so
        ''' textBox_Validating can invoke it without a null check.
        ''' </summary>
        Private validatingCallback As ValidatingEventHandler


        Public Overrides ReadOnly Property DataGridViewColumn() As System.Windows.Forms.DataGridViewColumn
            Get
                ' The grid column gets the same format, property units and display units as this
                ' control, so table cells match the single-item editor.
                Return New NumericTextBoxColumn(LabelText, PropertyName _
                                                , lTextBox.Format, ToolTipText _
                                                , Me.ReadOnly, Nothing, Nothing, PropertyUnits, lTextBox.DefaultUnits)
            End Get
        End Property


        Public Overrides Property InputControlValue() As Object
            Get
                ' Number is in display units and is converted back to property units; for example,
                ' if one property unit equals 1000 display units, a box showing 2500 returns 2.5.
                Dim cbTextValue As Double = lTextBox.Number
                If lPropertyUnits = lTextBox.DefaultUnits Then
                    Return cbTextValue
                Else
                    Return Units.Convert(cbTextValue, lTextBox.DefaultUnits, lPropertyUnits)
                End If
            End Get
            Set(ByVal value As Object)
                ' This is the reverse of the getter: property units come in and display units go
                ' into the box, through SetNumber rather than the non-validating setter.
                If lPropertyUnits = lTextBox.DefaultUnits Then
                    lTextBox.SetNumber(value)
                Else
                    lTextBox.SetNumber(Units.Convert(value, lPropertyUnits _
                                    , lTextBox.DefaultUnits))
                End If
            End Set
        End Property


        Public Overrides Property [ReadOnly]() As Boolean
            Get
                Return lTextBox.ReadOnly
            End Get
            Set(ByVal value As Boolean)
                lTextBox.ReadOnly = value
            End Set
        End Property


        ''' <summary>
        '''     Gets or sets the propertu's units.
        ''' </summary>
        Public Property PropertyUnits() As Units
            Get
                Return lPropertyUnits
            End Get
            Set(ByVal value As Units)
                lPropertyUnits = value
            End Set
        End Property


        ''' <summary>
        '''     Gets the numeric textbox control with units.
        ''' </summary>
        Public ReadOnly Property TextBox() As MainClassLibrary.TextBoxWithUnits
            Get
                Return lTextBox
            End Get
        End Property


        Protected Overrides Sub Init(ByVal args As Object)
            MyBase.Init(args)

            ' The box is created here, not in the constructor, because the base constructor calls
            ' Init and the constructor below already uses lTextBox.
            lTextBox = New MainClassLibrary.TextBoxWithUnits
            InputControl = lTextBox

            ' Changes are reported on Validated, so an edit reaches the editor only after the box
            ' has accepted it, not on each keystroke.
            AddHandler lTextBox.Validated, AddressOf MyBase.InputControl_ValueChanged

        End Sub

        Public Sub New(ByVal parentEditor As PropertyEditor.Container, ByVal labelText As String, ByVal propertyName As String, Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False, Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing, Optional ByVal buttonImage As System.Drawing.Image = Nothing, Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing, Optional ByVal format As String = "auto", Optional ByVal propertyUnits As Units = Nothing, Optional ByVal displayUnits As Units = Nothing, Optional ByVal validatingCallback As ValidatingEventHandler = Nothing)
            MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)

            ' Format and units are applied after MyBase.New, so Init ran without them; a Nothing
            ' displayUnits can later be filled from the property's units attribute.
            lTextBox.Format = format
            lPropertyUnits = propertyUnits
            lTextBox.DefaultUnits = displayUnits
            If Not validatingCallback Is Nothing Then
                Me.validatingCallback = validatingCallback
                AddHandler lTextBox.Validating, AddressOf textBox_Validating
            End If
        End Sub

        Protected Overrides Sub OnPropertyInfoSet(ByVal boundItem As Object)
            'Get the units (if any), the range information, etc.
            Dim pInfo As PropertyInfo = Me.propertyInfo
            Dim vRules As NumericValidationRules

            ' A units attribute overrides the constructor's propertyUnits, but display units given
            ' explicitly are kept; with no display units, the box shows the property's own units.
            Dim unitsAttribValue As Units = Units.GetUnitsFromAttribute(boundItem, pInfo)
            If Not unitsAttribValue Is Nothing Then
                lPropertyUnits = unitsAttribValue
                If lTextBox.DefaultUnits Is Nothing Then lTextBox.DefaultUnits = unitsAttribValue
            End If

            vRules = New NumericValidationRules
            NumericValidationRules.SetValidationRulesFromAttribute(vRules, pInfo)

            lTextBox.AllowBlank = vRules.AllowBlank
            lTextBox.UseRange = vRules.UseRange

            ' Range limits are stated in property units, so they are scaled into display units; a
            ' factor of 1000 turns a Maximum of 2 into 2000, and equal units keep the factor at 1.
            Dim unitsFactor As Double = 1
            If lPropertyUnits <> lTextBox.DefaultUnits Then
                unitsFactor = Units.Convert(1, lPropertyUnits, lTextBox.DefaultUnits)
            End If
            lTextBox.Maximum = vRules.Maximum * unitsFactor
            lTextBox.Minimum = vRules.Minimum * unitsFactor
            lTextBox.ExclusiveMax = vRules.ExclusiveMax
            lTextBox.ExclusiveMin = vRules.ExclusiveMin
        End Sub


        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' When bound items disagree, the box is left blank instead of showing any one of their
            ' values.
            lTextBox.SetTextToNull()
        End Sub


        Protected Overrides Sub SetInputControlValueInternal(ByVal value As Object)
            ' Values pushed from the bound item skip range checks; in the converting branch,
            ' Nothing clears the box because there is no number to convert.
            If lPropertyUnits = lTextBox.DefaultUnits Then
                lTextBox.SetNumberWithoutValidation(value)
            Else
                If value Is Nothing Then
                    lTextBox.SetTextToNull()
                Else
                    lTextBox.SetNumberWithoutValidation(Units.Convert(value, lPropertyUnits _
                                                  , lTextBox.DefaultUnits))
                End If
            End If

        End Sub


        Private Sub textBox_Validating(ByVal sender As Object, ByVal e As ValidatingEventArgs)
            validatingCallback.Invoke(sender, e)
        End Sub


        ''' <summary>
        ''' Returns False with "Incompatible units." when the value cannot be converted between the
        ''' two units; otherwise the box's TrySetNumber decides and fills errMsg.
        ''' </summary>
        Public Overrides Function TrySetInputControlValue(ByVal obj As Object, ByRef errMsg As String) As Boolean
            If lPropertyUnits = lTextBox.DefaultUnits Then
                Return lTextBox.TrySetNumber(obj, errMsg)
            Else
                Dim convertedValue As Double
                If Units.TryConvert(obj, lPropertyUnits, lTextBox.DefaultUnits, convertedValue) Then
                    Return TextBox.TrySetNumber(convertedValue, errMsg)
                Else
                    errMsg = "Incompatible units."
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' Both sides are converted with CDbl. Nothing matches only Nothing.
        ''' </summary>
        Protected Overrides Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean
            If value1 Is Nothing OrElse value2 Is Nothing Then Return value1 Is value2
            ' Numbers of different types compare by value, so an Integer 3 and a Double 3.0 match.
            Dim d As Double = CDbl(value1)
            Dim e As Double = CDbl(value2)
            Return d = e
        End Function

    End Class
End Namespace
