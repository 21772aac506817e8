' Edits a string property in a TeBo box with a fixed-pitch font. Its height, wrap and multiline
' settings come from the args array that the constructor passes to Init. Changes are reported on
' each TextChanged while the control is editable, and the ReadOnly setter adds or removes that
' handler so the subscription follows the read-only state.
Namespace PropertyEditor
<System.ComponentModel.ToolboxItem(False)>
Public Class RichTextBox
        Inherits PropertyEditor.Control

        Private textBox As TeBo


        Public Overrides ReadOnly Property DataGridViewColumn() As System.Windows.Forms.DataGridViewColumn
            Get
                Return New TextBoxColumn(LabelText, PropertyName _
                                        , ToolTipText, Me.ReadOnly)
            End Get
        End Property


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
                ' The early exit keeps a single subscription, because setting the same editable
                ' state again would otherwise add the TextChanged handler a second time.
                If value = textBox.ReadOnly Then Exit Property

                textBox.ReadOnly = value
                If Me.ReadOnly Then
                    RemoveHandler textBox.TextChanged, AddressOf MyBase.InputControl_ValueChanged
                Else
                    AddHandler textBox.TextChanged, AddressOf MyBase.InputControl_ValueChanged
                End If
            End Set
        End Property


        Protected Overrides Sub Init(ByVal args As Object)
            MyBase.Init(args)
            textBox = New TeBo
            textBox.Font = New System.Drawing.Font("Courier New", 8.25!)
            ' args is the array built by the constructor, holding the height, the wrap flag and
            ' the multiline flag in that order.
            textBox.Height = args(0)
            textBox.WrapText = args(1)
            textBox.Multiline = args(2)
            lControlUnderLabel = textBox.Multiline
            InputControl = textBox
            ' The handler is attached only while the box is editable, the same rule the ReadOnly
            ' setter keeps when the state changes.
            If Not Me.ReadOnly Then
                AddHandler textBox.TextChanged, AddressOf MyBase.InputControl_ValueChanged
            End If
        End Sub

        Public Sub New(ByVal parentEditor As PropertyEditor.Container, ByVal labelText As String, ByVal propertyName As String, Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False, Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing, Optional ByVal buttonImage As System.Drawing.Image = Nothing, Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing, Optional ByVal textBoxHeight As Integer = 50, Optional ByVal wrapText As Boolean = True, Optional ByVal multiline As Boolean = True)
            MyBase.New(parentEditor, New Object() {textBoxHeight, wrapText, multiline _
                            }, labelText, propertyName, toolTipText, [readOnly], buttonCallback _
                            , buttonImage, multipleValueCallback)
        End Sub

        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' The placeholder is ordinary text, so InputControlValue returns it until a real value
            ' replaces it.
            textBox.Text = "< multiple >"
        End Sub


        Protected Overrides Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean
            ' CStr leaves Nothing as Nothing, and VB string equality treats Nothing as an empty
            ' string, so Nothing matches "".
            Dim s1 As String = CStr(value1)
            Dim s2 As String = CStr(value2)
            Return s1 = s2
        End Function

    End Class
End Namespace
