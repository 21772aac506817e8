' Property-editor row for a flags enum, shown with MainClassLibrary.FlagsControl under the label.
' A change to the whole selection goes through the base class edit path and writes the same
' combined value to every item. Toggling one flag sets or clears only that bit on each item,
' keeping bits in which the items differ. When the bound values differ, UpdateBinding shows their
' intersection instead of a multiple-value display.
Imports MainClassLibrary.PropertyEditor.Container

Namespace PropertyEditor
<System.ComponentModel.ToolboxItem(False)>
Public Class FlagsControl
    Inherits Control

    ''' <summary>
    ''' Created in Init, which the base constructor calls, so it already exists when the
    ''' constructors below call SetFlags.
    ''' </summary>
    Friend flagsControl As MainClassLibrary.FlagsControl

    ''' <summary>
    ''' Fills the flag list from the enum type once the base constructor has finished, then
    ''' recomputes the layout so the row height follows the filled control.
    ''' </summary>
    Public Sub New(ByVal parentEditor As Container,
                   ByVal labelText As String,
                   ByVal propertyName As String,
                   ByVal enumType As Type,
                   Optional ByVal toolTipText As String = "",
                   Optional ByVal [readOnly] As Boolean = False,
                   Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing,
                   Optional ByVal buttonImage As Image = Nothing,
                   Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing)
        MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText,
                   [readOnly],
                   buttonCallback, buttonImage, multipleValueCallback)
        Me.flagsControl.SetFlags(enumType)
        Me.UpdateInputControlGeometry()
    End Sub

    ''' <summary>
    ''' Same as above, but with explicit values and display names instead of an enum type.
    ''' </summary>
    Public Sub New(ByVal parentEditor As Container,
                   ByVal labelText As String,
                   ByVal propertyName As String,
                   ByVal enumValues As Object,
                   ByVal enumNames() As String,
                   Optional ByVal toolTipText As String = "",
                   Optional ByVal [readOnly] As Boolean = False,
                   Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing,
                   Optional ByVal buttonImage As Image = Nothing,
                   Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing)
        MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText,
                   [readOnly],
                   buttonCallback, buttonImage, multipleValueCallback)
        Me.flagsControl.SetFlags(enumValues, enumNames)
        Me.UpdateInputControlGeometry()
    End Sub

    ''' <summary>
    ''' The grid shows the flags as read-only text.
    ''' </summary>
    Public Overrides ReadOnly Property DataGridViewColumn() As System.Windows.Forms.DataGridViewColumn
        Get
            Return New TextBoxColumn(LabelText, PropertyName, ToolTipText, True, Nothing, Nothing)
        End Get
    End Property


    Public Overrides Property InputControlValue() As Object
        Get
            Return Me.flagsControl.SelectedFlags
        End Get
        Set(ByVal value As Object)
            Me.flagsControl.SelectedFlags = value
        End Set
    End Property

    Protected Overrides Sub Init(ByVal args As Object)
        MyBase.Init(args)
        Me.lControlUnderLabel = True
        Me.flagsControl = New MainClassLibrary.FlagsControl
        Me.InputControl = Me.flagsControl
        AddHandler Me.flagsControl.SelectedFlagsChanged, AddressOf Me.InputControl_ValueChanged
        AddHandler Me.flagsControl.SingleFlagChanged, _
                AddressOf Me.flagsControl_SingleFlagChanged
    End Sub

    ''' <summary>
    ''' Applies one toggled flag to each item's own current value, so the other bits stay per item.
    ''' For example, items holding 1 and 2 with flag 4 set become 5 and 6, rather than both taking
    ''' the control's combined value. Returns early while the row is filling itself or when nothing
    ''' is bound.
    ''' </summary>
    Private Sub flagsControl_SingleFlagChanged(ByVal sender As Object, ByVal e As MainClassLibrary.FlagsControl.SingleFlagChangedEventArgs)
        If Me.lIgnoreInputControlChange Then Return
        If Me.PropertyEditor.BoundItemCount = 0 Then Return
        Dim e1 As ItemsChangingEventArgs = Nothing
        ItemsChangeInit(e, e1)
        Dim v As Object
        For Each bi As Object In Me.PropertyEditor.BoundItems
            v = Reflection.GetPropertyValue(bi, Me.PropertyName, Nothing, Nothing, Nothing)
            If e.IsSet Then
                ' Set uses Or. Clear uses And Not, which removes the flag whether or not it is
                ' set, e.g. 6 And Not 4 = 2 and 2 And Not 4 = 2.
                v = v Or e.Flag
            Else
                v = v And Not e.Flag
            End If
            Reflection.SetPropertyValue(bi, Me.PropertyName, v)
        Next bi
        ItemsChangeFinalize(e, e1)
    End Sub

    ''' <summary>
    ''' Each value is compared with the previous item's value, and any mismatch marks the set as
    ''' mixed; for 3, 3, 1 the third value does. A mixed set goes to SetIntersection as an array;
    ''' otherwise the last value read, equal to all the others, is shown. With no items the array is
    ''' empty and Nothing is shown. This version checks neither AllowBinding nor the multiple-value
    ''' callback.
    ''' </summary>
    Public Overrides Sub UpdateBinding()
        If Me.lIgnoreInputControlChange Then Return
        Me.lIgnoreInputControlChange = True
        Try
            Dim bi As Object
            Dim i As Integer
            Dim ix As Object = Nothing
            Dim ixP As Object = Nothing
            Dim diff As Boolean = False
            Dim first As Boolean = True
            ' Sized from BoundItemCount, so the enumeration must yield exactly that many items.
            Dim valueArray(Me.PropertyEditor.BoundItemCount - 1) As Object
            For Each bi In Me.PropertyEditor.BoundItems
                ix = Reflection.GetPropertyValue(bi, Me.PropertyName, Nothing, Nothing, Nothing)

                If first Then
                    first = False
                Else
                    If Not ValuesMatch(ix, ixP) Then diff = True
                End If
                ixP = ix
                valueArray(i) = ix
                i += 1
            Next bi
            If diff Then
                Me.flagsControl.SetIntersection(valueArray)
            Else
                Me.SetInputControlValueInternal(ix)
            End If
        Finally
            Me.lIgnoreInputControlChange = False
        End Try
    End Sub

    ''' <summary>
    ''' Not reached by this class's UpdateBinding, which shows the intersection instead.
    ''' </summary>
    Protected Overrides Sub SetInputControlForMultipleValuesInternal()
        'do nothing
    End Sub

    ''' <summary>
    ''' Late-bound equality of the two flag values.
    ''' </summary>
    Protected Overrides Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean
        Return (value1 = value2)
    End Function
End Class
End Namespace
