' Edits a numeric property with a TrackBarWithTextBox. Its range starts from the constructor's
' minimum, maximum and exclusive flags, and validation attributes on the bound property can
' replace it. The constructor packs those settings and the text box width into Init's args array.
' Init creates the control, applies the range and hooks ValueChanged. Values pushed from the bound
' item are clamped to the control's allowed range before they are shown.
Imports System.Reflection
Namespace PropertyEditor
<System.ComponentModel.ToolboxItem(False)>
Public Class TrackBar
        Inherits PropertyEditor.Control

        Private trackBarControl As TrackBarWithTextBox


        Public Overrides ReadOnly Property DataGridViewColumn() As System.Windows.Forms.DataGridViewColumn
            Get
                ' The grid column gets an empty format and no units, as this control has no unit
                ' handling.
                Return New NumericTextBoxColumn(LabelText, PropertyName, "" _
                                                , ToolTipText, Me.ReadOnly, Nothing, Nothing, Nothing, Nothing)
            End Get
        End Property


        Public Overrides Property InputControlValue() As object
            Get
                Return trackBarControl.Value
            End Get
            Set(ByVal value As object)
                trackBarControl.Value = value
            End Set
        End Property


        Protected Overrides Sub Init(ByVal args As Object)
            MyBase.Init(args)
            trackBarControl = New TrackBarWithTextBox
            ' Always True here, unlike RichTextBox, where the multiline flag decides it.
            lControlUnderLabel = True
            InputControl = trackBarControl

            ' The args order is fixed by the constructor: min, max, exclusiveMin, exclusiveMax,
            ' then the text box width.
            Me.UpdateTrackbarExtrema(args(0), args(1), args(2), args(3))
            trackBarControl.TextBoxWidth = args(4)

            AddHandler trackBarControl.ValueChanged, AddressOf MyBase.InputControl_ValueChanged
        End Sub

        Public Sub New(ByVal parentEditor As PropertyEditor.Container, ByVal labelText As String, ByVal propertyName As String, Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False, Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing, _
                                    Optional ByVal buttonImage As System.Drawing.Image = Nothing, Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing, _
                                    Optional ByVal minValue As Double = 0, Optional ByVal maxValue As Double = 1, Optional ByVal exclusiveMin As Boolean = False, Optional ByVal exclusiveMax As Boolean = False, Optional ByVal textBoxWidth As Integer = 50)
            MyBase.New(parentEditor, New Object() {minValue, maxValue, exclusiveMin, _
                            exclusiveMax, textBoxWidth _
                            }, labelText, propertyName, toolTipText, [readOnly], buttonCallback _
                            , buttonImage, multipleValueCallback)
        End Sub

        Protected Overrides Sub OnPropertyInfoSet(ByVal boundItem As Object)
            Dim pInfo As PropertyInfo = Me.propertyInfo
            Dim vRules As NumericValidationRules

            vRules = New NumericValidationRules
            ' The attribute range replaces the constructor range only when
            ' SetValidationRulesFromAttribute returns True; otherwise the constructor values stay.
            If NumericValidationRules.SetValidationRulesFromAttribute(vRules, pInfo) Then
                Me.UpdateTrackbarExtrema(vRules.Minimum, vRules.Maximum _
                                         , vRules.ExclusiveMin, vRules.ExclusiveMax)
            End If
        End Sub

        Protected Overrides Sub SetInputControlValueInternal(ByVal value As Object)
            ' Out-of-range values are clamped instead of rejected; with an allowed range of 0 to
            ' 1, a value of 1.5 shows 1 and -0.2 shows 0.
            If (value < trackBarControl.AllowedMinimum) Then
                Me.InputControlValue = trackBarControl.AllowedMinimum
            ElseIf (value > trackBarControl.AllowedMaximum) Then
                Me.InputControlValue = trackBarControl.AllowedMaximum
            Else
                Me.InputControlValue = value
            End If
        End Sub

        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' When bound values differ, the control shows the allowed minimum.
            trackBarControl.Value = trackBarControl.AllowedMinimum
        End Sub

        Private Sub UpdateTrackbarExtrema(ByVal minValue As Double, ByVal maxValue As Double _
                                           , ByVal exclusiveMin As Boolean, ByVal exclusiveMax As Boolean)
            trackBarControl.SetParams(minValue, maxValue, exclusiveMin, exclusiveMax)
        End Sub


        ''' <summary>
        ''' Both sides are converted with CDbl. Nothing matches only Nothing.
        ''' </summary>
        Protected Overrides Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean
            If value1 Is Nothing OrElse value2 Is Nothing Then Return value1 Is value2
            ' Numbers of different types compare by value, so an Integer 1 and a Double 1.0 match.
            Dim d As Double = CDbl(value1)
            Dim e As Double = CDbl(value2)
            Return d = e
        End Function

    End Class
End Namespace
