' A property-editor row that edits a VectorBase value through a MainClassLibrary.VectorTextBox.
' Init creates the text box and routes its Validated event to InputControl_ValueChanged. The
' constructor then sets the format and units on that box, so it relies on Init having run inside
' MyBase.New. Incoming values are converted from the property's units to the box's display units
' before they are shown.
Imports System.ComponentModel
Imports System.Drawing

Namespace PropertyEditor
''' <summary>
''' A text box input control conatiner specifically designed for entering one vectors. When the focus leaves the text box, the vector is formatted to standerdize the way it is displayed.
''' </summary>
<ToolboxItem(False)>
Public Class VectorTextBox
    Inherits PropertyEditor.Control

    ''' <summary>
    ''' These are the units the bound property's vector is stored in. They are compared with
    ''' textBox.DefaultUnits to decide whether an incoming value must be converted.
    ''' </summary>
    Protected propertyUnits As Units
    Protected textBox As MainClassLibrary.VectorTextBox
    ''' <summary>
    ''' Set only when the constructor receives a callback. The constructor parameter of the same
    ''' name hides this field, hence Me. at the assignment.
    ''' </summary>
    Dim validatingCallback As ValidatingEventHandler

    Public Overrides ReadOnly Property DataGridViewColumn As DataGridViewColumn
        Get
            Return New VectorColumn(LabelText, PropertyName, textBox.Format, ToolTipText, Me.ReadOnly, Nothing, Nothing)
        End Get

    End Property

    Public Overrides Property InputControlValue() As Object
        Get
            Return textBox.Vector

        End Get
        Set(value As Object)
            ' This setter calls SetVector, whereas SetInputControlValueInternal calls
            ' SetVectorWithoutValidation. A Nothing value blanks the box instead of being
            ' converted.
            Dim vector As VectorBase = DirectCast(value, VectorBase)
            If vector Is Nothing Then
                textBox.SetTextToNull()

            ElseIf propertyUnits = textBox.DefaultUnits Then
                textBox.SetVector(vector)

            Else
                ' Units.Convert is applied to the result of VectorBase.Clone, not to the value
                ' passed in, and the box then shows that converted result.
                Dim vectorClone As VectorBase = VectorBase.Clone(vector)
                Units.Convert(vectorClone, propertyUnits, textBox.DefaultUnits)
                textBox.SetVector(vectorClone)

            End If

        End Set

    End Property

    Public Overrides Property [ReadOnly]() As Boolean
        Get
            Return textBox.ReadOnly

        End Get
        Set(value As Boolean)
            textBox.ReadOnly = value

        End Set

    End Property

    Protected Overrides Sub Init(args As Object)
        MyBase.Init(args)
        'Set up the text box
        textBox = New MainClassLibrary.VectorTextBox
        InputControl = textBox
        ' Validated fires after focus leaves and validation succeeds, so InputControl_ValueChanged
        ' runs then rather than on every keystroke.
        AddHandler textBox.Validated, AddressOf InputControl_ValueChanged

    End Sub

    Public Sub New(ByVal parentEditor As Container,
                   ByVal labelText As String,
                   ByVal propertyName As String,
                   Optional ByVal toolTipText As String = "",
                   Optional ByVal [readOnly] As Boolean = False,
                   Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing,
                   Optional ByVal buttonImage As Image = Nothing,
                   Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing,
                   Optional ByVal format As String = "auto",
                   Optional ByVal displayUnits As Units = Nothing,
                   Optional ByVal validatingCallback As ValidatingEventHandler = Nothing)

        MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)

        textBox.Format = format
        ' Both unit fields start as displayUnits, and while they stay equal incoming vectors are
        ' shown unconverted.
        Me.propertyUnits = displayUnits
        textBox.DefaultUnits = displayUnits

        ' The Validating handler is attached only when a callback is given, so textBox_Validating
        ' never invokes a Nothing delegate.
        If validatingCallback IsNot Nothing Then
            Me.validatingCallback = validatingCallback
            AddHandler textBox.Validating, AddressOf textBox_Validating

        End If

    End Sub

    Protected Overrides Sub OnPropertyInfoSet(boundItem As Object)
        Dim pInfo As System.Reflection.PropertyInfo = propertyInfo
        ' Units found on the bound property replace the constructor's units for both fields,
        ' keeping them equal. If none are found, the constructor's units stay.
        Dim boundUnits As Units = Units.GetUnitsFromAttribute(boundItem, pInfo)
        If boundUnits IsNot Nothing Then
            Me.propertyUnits = boundUnits
            textBox.DefaultUnits = boundUnits
        End If

    End Sub

    Protected Overrides Sub SetInputControlForMultipleValuesInternal()
        textBox.SetTextToNull()

    End Sub

    Protected Overrides Sub SetInputControlValueInternal(value As Object)
        Dim vector As VectorBase = DirectCast(value, VectorBase)
        If vector Is Nothing Then
            textBox.SetTextToNull()

        ElseIf propertyUnits = textBox.DefaultUnits Then
            textBox.SetVectorWithoutValidation(vector)

        Else
            Dim vectorClone As VectorBase = VectorBase.Clone(vector)
            Units.Convert(vectorClone, propertyUnits, textBox.DefaultUnits)
            textBox.SetVectorWithoutValidation(vectorClone)

        End If

    End Sub

    Private Sub textBox_Validating(sender As Object, e As ValidatingEventArgs)
        validatingCallback(sender, e)

    End Sub

    Protected Overrides Function ValuesMatch(value1 As Object, value2 As Object) As Boolean
        Dim vector1 As VectorBase = DirectCast(value1, VectorBase)
        Dim vector2 As VectorBase = DirectCast(value2, VectorBase)
        ' The same reference matches, and that includes both being Nothing. If only one is Nothing
        ' they do not match; otherwise VectorBase's = operator decides.
        If vector1 Is vector2 Then
            Return True

        Else
            If vector1 Is Nothing OrElse vector2 Is Nothing Then
                Return False

            Else
                Return vector1 = vector2
            End If

        End If

    End Function
End Class
End Namespace
