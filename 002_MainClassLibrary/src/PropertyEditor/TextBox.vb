' Edits a string property through a ValidatingTextBox and reports a new value to the base control
' only when the box raises Validated. The constructor stores an optional validating callback and
' hooks it to the box's Validating event. By then the base constructor has run Init and created
' the box, and Dispose later unhooks both handlers.
Namespace PropertyEditor
<System.ComponentModel.ToolboxItem(False)>
Public Class TextBox
        Inherits PropertyEditor.Control

        Private innerTextBox As MainClassLibrary.ValidatingTextBox

        Private validatingCallback As ValidatingEventHandler


        Public Overrides ReadOnly Property DataGridViewColumn() As System.Windows.Forms.DataGridViewColumn
            Get
                Return New TextBoxColumn(LabelText, PropertyName _
                                        , ToolTipText, Me.ReadOnly)
            End Get
        End Property


        Public Overrides Property InputControlValue() As object
            Get
                Return innerTextBox.Text
            End Get
            Set(ByVal value As object)
                innerTextBox.Text = value
            End Set
        End Property


        Public Overrides Property [ReadOnly]() As Boolean
            Get
                Return innerTextBox.ReadOnly
            End Get
            Set(ByVal value As Boolean)
                innerTextBox.ReadOnly = value
            End Set
        End Property

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Validating was hooked only when a callback was supplied, so it is unhooked only in
            ' that case.
            If Not validatingCallback Is Nothing Then RemoveHandler innerTextBox.Validating, AddressOf textBox_Validating
            RemoveHandler innerTextBox.Validated, AddressOf MyBase.InputControl_ValueChanged
            MyBase.Dispose(disposing)
        End Sub

        Protected Overrides Sub Init(ByVal args As Object)
            MyBase.Init(args)
            innerTextBox = New MainClassLibrary.ValidatingTextBox
            InputControl = innerTextBox
            ' Validated follows a successful validation, so a value change is reported once per
            ' finished edit.
            AddHandler innerTextBox.Validated, AddressOf MyBase.InputControl_ValueChanged
        End Sub

        Public Sub New(ByVal parentEditor As PropertyEditor.Container, ByVal labelText As String, ByVal propertyName As String, Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False, Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing, Optional ByVal buttonImage As System.Drawing.Image = Nothing, Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing, Optional ByVal validatingCallback As ValidatingEventHandler = Nothing)
            ' the validating callback is boune to the textbox of the validating texbox control in this file.
            MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)
            If Not validatingCallback Is Nothing Then
                Me.validatingCallback = validatingCallback
                AddHandler innerTextBox.Validating, AddressOf textBox_Validating
            End If
        End Sub

        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' The placeholder is set directly on Text, so InputControlValue returns it until a
            ' real value replaces it.
            innerTextBox.Text = "< multiple >"
        End Sub

        Private Sub textBox_Validating(ByVal sender As Object, ByVal e As ValidatingEventArgs)
            ' This handler is hooked only when validatingCallback is set, so no null check is
            ' needed here.
            validatingCallback.Invoke(sender, e)
        End Sub


        Protected Overrides Function ValuesMatch(ByVal value1 As object, ByVal value2 As object) As Boolean
            ' Nothing stays Nothing under CStr and compares equal to "" in VB, so Nothing and an
            ' empty string match.
            Dim s1 As String = CStr(value1)
            Dim s2 As String = CStr(value2)
            Return s1 = s2
        End Function

    End Class
End Namespace
