''' <summary>
''' This defines the <see cref="EditingControl"/> for a <see cref="CalendarCell"/>
''' </summary>
Friend Class CalendarEditingControl
    Inherits DateTimePicker
    Implements IDataGridViewEditingControl
    'Implements the IDataGridViewEditingControl in order to become a DataGridView editor.

    Private dataGridViewControl As DataGridView
    ''' <summary>
    ''' Set by OnValueChanged and read or reset by the grid through EditingControlValueChanged,
    ''' which is how the grid learns the edited date must be committed.
    ''' </summary>
    Private valueIsChanged As Boolean = False
    Private rowIndexNum As Integer


    Public Sub New()
        ' Short format makes the picker's own text match the ToShortDateString text returned by
        ' the formatted-value members, so what is shown and what is committed agree.
        Me.Format = DateTimePickerFormat.Short
    End Sub

    Public Property EditingControlFormattedValue() As Object Implements _
        IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            Return Me.Value.ToShortDateString()
        End Get
        Set(ByVal value As Object)
            ' Non-string values are ignored, and a string that DateTime.Parse cannot read throws
            ' FormatException.
            If TypeOf value Is [String] Then
                Me.Value = DateTime.Parse(CStr(value))
            End If
        End Set
    End Property


    Public Function GetEditingControlFormattedValue(ByVal context _
        As DataGridViewDataErrorContexts) As Object Implements _
            IDataGridViewEditingControl.GetEditingControlFormattedValue

        Return Me.Value.ToShortDateString()
    End Function

    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle _
        As DataGridViewCellStyle) Implements _
            IDataGridViewEditingControl.ApplyCellStyleToEditingControl

        Me.Font = dataGridViewCellStyle.Font
        Me.CalendarForeColor = dataGridViewCellStyle.ForeColor
        Me.CalendarMonthBackground = dataGridViewCellStyle.BackColor
    End Sub

    ''' <summary>
    ''' Row being edited; it is stored for the grid and not read by the control itself.
    ''' </summary>
    Public Property EditingControlRowIndex() As Integer Implements _
        IDataGridViewEditingControl.EditingControlRowIndex
        Get
            Return rowIndexNum
        End Get
        Set(ByVal value As Integer)
            rowIndexNum = value
        End Set
    End Property

    Public Function EditingControlWantsInputKey(ByVal key As Keys, _
        ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements _
            IDataGridViewEditingControl.EditingControlWantsInputKey

        ' Let the DateTimePicker handle the keys listed.
        Select Case key And Keys.KeyCode
            ' Masking with Keys.KeyCode drops modifier bits, so Shift+Left still counts as Left
            ' and stays with the picker. Any other key goes to the picker only when the grid does
            ' not want it itself.
            Case Keys.Left, Keys.Up, Keys.Down, Keys.Right, _
                    Keys.Home, Keys.End, Keys.PageDown, Keys.PageUp

                Return True
            Case Else
                Return Not dataGridViewWantsInputKey
        End Select
    End Function

    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) _
        Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
        ' No preparation needs to be done.
    End Sub

    Public ReadOnly Property RepositionEditingControlOnValueChange() As _
        Boolean Implements _
            IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            ' The editor keeps its size and position when the date changes, so the grid does not
            ' lay it out again.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Assigned by the grid when it hosts this control; OnValueChanged reads it to notify the grid.
    ''' </summary>
    Public Property EditingControlDataGridView() As System.Windows.Forms.DataGridView _
        Implements IDataGridViewEditingControl.EditingControlDataGridView
        Get
            Return dataGridViewControl
        End Get
        Set(ByVal value As System.Windows.Forms.DataGridView)
            dataGridViewControl = value
        End Set
    End Property

    Public Property EditingControlValueChanged() As Boolean Implements _
        IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return valueIsChanged
        End Get
        Set(ByVal value As Boolean)
            valueIsChanged = value
        End Set
    End Property

    Public ReadOnly Property EditingPanelCursor() As Cursor Implements _
        IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return MyBase.Cursor
        End Get
    End Property

    ''' <summary>
    ''' The flag is raised before NotifyCurrentCellDirty so the grid already sees the value as
    ''' changed when it marks the cell dirty. This needs EditingControlDataGridView to be set before
    ''' the date changes.
    ''' </summary>
    Protected Overrides Sub OnValueChanged(ByVal eventargs As EventArgs)
        ' Notify the DataGridView that the contents of the cell
        ' have changed.
        valueIsChanged = True
        Me.EditingControlDataGridView.NotifyCurrentCellDirty(True)
        MyBase.OnValueChanged(eventargs)
    End Sub
End Class
