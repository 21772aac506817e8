' Edits a string property through a ValidatingTextBox. Unlike TextBox, it always hooks the box's
' Validating event in Init and forwards it to an optional callback that the constructor stores.
' The box field and the forwarding method are protected, and the method is overridable, so
' subclasses can reach the box and replace the validation step. Values from the bound item skip
' validation, while user edits are reported on Validated.
Namespace PropertyEditor
<System.ComponentModel.ToolboxItem(False)>
Public Class ValidatingTextBox
        Inherits PropertyEditor.Control

        Protected textBox As MainClassLibrary.ValidatingTextBox

        Private validatingCallback As ValidatingEventHandler

        Public Overrides Property InputControlValue() As Object
            Get
                Return textBox.Text
            End Get
            Set(ByVal value As Object)
                textBox.Text = value
            End Set
        End Property

        Public Overrides Property [ReadOnly]() As Boolean
            Get
                Return textBox.ReadOnly
            End Get
            Set(ByVal value As Boolean)
                textBox.ReadOnly = value
            End Set
        End Property

        Protected Overrides Sub Init(ByVal args As Object)
            MyBase.Init(args)
            textBox = New MainClassLibrary.ValidatingTextBox
            AddHandler textBox.Validated, AddressOf MyBase.InputControl_ValueChanged
            ' Hooked even without a callback, which is why textBox_Validating checks for Nothing.
            AddHandler textBox.Validating, AddressOf textBox_Validating
            Me.InputControl = textBox
        End Sub


        Public Sub New(ByVal parentEditor As PropertyEditor.Container, ByVal labelText As String, ByVal propertyName As String, Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False, Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing, Optional ByVal buttonImage As System.Drawing.Image = Nothing, Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing, Optional ByVal validatingCallback As ValidatingEventHandler = Nothing)
            ' the validating callback is bounded to the textbox of the validating texbox control in this file.
            MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)

            If Not validatingCallback Is Nothing Then
                Me.validatingCallback = validatingCallback
                ' Init has already added this handler, so removing it first leaves one
                ' subscription instead of two.
                RemoveHandler textBox.Validating, AddressOf textBox_Validating
                AddHandler textBox.Validating, AddressOf textBox_Validating
            End If
        End Sub

        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' The placeholder is plain text, so InputControlValue returns it until a real value
            ' replaces it.
            textBox.Text = "< multiple >"
        End Sub

        Protected Overrides Sub SetInputControlValueInternal(ByVal value As Object)
            ' Uses the box's non-validating setter, so values from the bound item are not passed
            ' through the Validating callback.
            textBox.SetTextWithoutValidation(CStr(value))
        End Sub

        Protected Overridable Sub textBox_Validating(ByVal sender As Object, ByVal e As ValidatingEventArgs)
            If validatingCallback IsNot Nothing Then
                validatingCallback.Invoke(sender, e)
            End If
        End Sub

        Protected Overrides Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean
            ' Nothing stays Nothing under CStr and compares equal to "" in VB, so Nothing and an
            ' empty string match.
            Dim s1 As String = CStr(value1)
            Dim s2 As String = CStr(value2)
            Return s1 = s2
        End Function
    End Class
End Namespace
