Namespace PropertyEditor
''' <summary>
''' Date editor. A mixed selection shows the picker's MinDate.
''' </summary>
<System.ComponentModel.ToolboxItem(False)>
Public Class DatePicker
    Inherits Control

    ''' <summary>
    ''' The picker is created in Init, not in the constructor, and every member below uses it, so it
    ''' is Nothing until Init has run.
    ''' </summary>
    Private datePicker As Windows.Forms.DateTimePicker

#Region "Get"
    ''' <summary>
    ''' The new column gets the same label, property name, tooltip and read-only flag that this
    ''' editor holds.
    ''' </summary>
    Public Overrides ReadOnly Property DataGridViewColumn() As System.Windows.Forms.DataGridViewColumn
        Get
            ' The picker's Format enum name is passed as a string.
            Return New CalendarColumn(LabelText, PropertyName, Me.datePicker.Format.ToString, ToolTipText, [ReadOnly])
        End Get
    End Property
#End Region

#Region "Set"
    Public Overrides Property InputControlValue() As Object
        Get
            Return Me.datePicker.Value
        End Get
        Set(ByVal value As Object)
            ' The value must convert to Date or this throws.
            Dim d As Date = CType(value, Date)
            ' Only the lower bound is clamped. For example, with a MinDate of 1/1/1753, a value of
            ' 1/1/1700 is stored as 1/1/1753, because a date below MinDate cannot be assigned to
            ' Value.
            If d < Me.datePicker.MinDate Then d = Me.datePicker.MinDate
            Me.datePicker.Value = d
        End Set
    End Property
#End Region

    Protected Overrides Sub Init(ByVal args As Object)
        MyBase.Init(args)
        Me.datePicker = New Windows.Forms.DateTimePicker
        Me.InputControl = Me.datePicker
        ' Programmatic changes to the picker here, in InputControlValue or in the mixed-selection
        ' reset, also reach this handler whenever they change the value.
        AddHandler Me.datePicker.ValueChanged, AddressOf Me.InputControl_ValueChanged
    End Sub

    Public Sub New(ByVal parentEditor As Container, _
                    ByVal labelText As String, _
                    ByVal propertyName As String, _
                    Optional ByVal toolTipText As String = "", _
                    Optional ByVal [readOnly] As Boolean = False, _
                    Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing, _
                    Optional ByVal buttonImage As Image = Nothing, _
                    Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing)
        ' Passes Nothing as the second base argument and forwards every other parameter unchanged.
        MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], _
                   buttonCallback, buttonImage, multipleValueCallback)
    End Sub

    Protected Overrides Sub SetInputControlForMultipleValuesInternal()
        ' MinDate is also the floor that InputControlValue clamps to, so a clamped early date
        ' looks the same as a mixed selection.
        Me.datePicker.Value = Me.datePicker.MinDate
    End Sub

    ''' <summary>
    ''' Each value must convert to Date or this throws.
    ''' </summary>
    Protected Overrides Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean
        Dim d1 As Date = CType(value1, Date)
        Dim d2 As Date = CType(value2, Date)
        Return value1 = value2
    End Function
End Class
End Namespace
