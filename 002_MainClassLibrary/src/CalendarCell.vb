' Text cell for DateTime values, edited through CalendarEditingControl. It reads and writes each
' value directly on the items of the grid's bound IBindingList by reflection, using the column's
' DataPropertyName. GetValue and SetValue bypass the base cell storage, and SetValue raises the
' cell-changed notification itself after a write succeeds. The editing control is filled from
' Value, so it opens on whatever GetValue reads from the bound item.
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class CalendarCell
    Inherits DataGridViewTextBoxCell

    Public Overloads ReadOnly Property OwningColumn As CalendarColumn
        Get
            Return CType(MyBase.OwningColumn, CalendarColumn)
        End Get
    End Property

    Public Shadows ReadOnly Property DataGridView As DataGridView
        Get
            Return CType(MyBase.DataGridView, DataGridView)
        End Get
    End Property

    ''' <summary>
    ''' The grid creates this control type when editing starts, and InitializeEditingControl relies
    ''' on that when it converts EditingControl.
    ''' </summary>
    Public Overrides ReadOnly Property EditType As Type
        Get
            Return GetType(CalendarEditingControl)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType As Type
        Get
            Return GetType(DateTime)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultNewRowValue As Object
        Get
            ' The new-row line shows the current moment, read again each time this property is
            ' asked for.
            Return DateTime.Now
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Function GetFormattedValue(value As Object, rowIndex As Integer, ByRef cellStyle As System.Windows.Forms.DataGridViewCellStyle, valueTypeConverter As System.ComponentModel.TypeConverter, formattedValueTypeConverter As System.ComponentModel.TypeConverter, context As System.Windows.Forms.DataGridViewDataErrorContexts) As Object
        Return MyBase.GetFormattedValue(value, rowIndex, cellStyle, valueTypeConverter, formattedValueTypeConverter, context)
    End Function

    Protected Overrides Function GetValue(rowIndex As Integer) As Object
        Dim dataItem As Object
        ' The grid's data source must be an IBindingList, or Nothing, for this conversion to
        ' succeed.
        Dim bindingList As IBindingList = DataGridView.DataSource
        ' With no data source the cell has no value. The new-row placeholder gets the default
        ' new-row value. Otherwise the row index addresses the bound list directly.
        If bindingList Is Nothing Then Return Nothing
        ' With a list of three items, rows 0 to 2 read their item's property and row 3, the
        ' new-row line, gets DateTime.Now.
        If rowIndex = bindingList.Count Then Return DefaultNewRowValue
        dataItem = bindingList(rowIndex)

        Return Reflection.GetPropertyValue(dataItem, CType(OwningColumn, CalendarColumn).DataPropertyName, Nothing, Nothing, Nothing)
    End Function

    Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As System.Windows.Forms.DataGridViewCellStyle)
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        Dim iCalCtrl As CalendarEditingControl = DataGridView.EditingControl
        ' Value goes through GetValue, so the control starts on the bound property's date.
        iCalCtrl.Value = Value
    End Sub

    Protected Overrides Function SetValue(rowIndex As Integer, value As Object) As Boolean
        Dim dataItem As Object
        Dim bindingList As IBindingList = DataGridView.DataSource
        If bindingList Is Nothing Then Return False
        dataItem = bindingList(rowIndex)

        Dim propertyName As String = OwningColumn.DataPropertyName
        ' CellValueChanged is raised only when the reflection write reports success; returning
        ' False tells the grid the value was not stored.
        If Reflection.SetPropertyValue(dataItem, propertyName, value) Then
            Me.RaiseCellValueChanged(New System.Windows.Forms.DataGridViewCellEventArgs(ColumnIndex, rowIndex))
            Return True
        End If

        Return False
    End Function

End Class
