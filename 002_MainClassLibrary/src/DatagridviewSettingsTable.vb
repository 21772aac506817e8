' Turns another DataGridView's columns into editable rows: row n describes column n of the
' associated grid, with its header text, a visibility checkbox, a display-units combo and a
' number-format text cell. Assigning DataGridView rebuilds the rows through SetupRows and
' subscribes to the grid's ColumnAdded and ColumnRemoved so the rows are rebuilt whenever the
' grid's columns change. Edits come back through OnCellValueChanged and are written onto the
' matching target column. Numeric columns without units get a one-shot UnitsChanged handler that
' fills their combo once units appear. While rows are being filled, ignoreCellValueChanged keeps
' those writes from reaching the target grid.
Imports System.ComponentModel

Public Class DataGridViewSettingsTable
    Inherits DataGridView


    Private Class EnumCell
        Inherits DataGridViewComboBoxCell

        Private lEnumType As Type
        Sub New()

        End Sub

        Public Property EnumType As Type
            Get
                Return lEnumType
            End Get
            Set(value As Type)
                lEnumType = value
                ' Setting the enum type makes the combo offer every value of that enum.
                DataSource = [Enum].GetValues(lEnumType)
            End Set
        End Property

        Public Overrides Function ParseFormattedValue(formattedValue As Object, cellStyle As DataGridViewCellStyle, formattedValueTypeConverter As TypeConverter, valueTypeConverter As TypeConverter) As Object
            If lEnumType Is Nothing Then Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
            ' Turns the displayed text back into the enum member of that name. With no EnumType
            ' set, the base parsing is used.
            Return [Enum].Parse(lEnumType, CStr(formattedValue))
        End Function
    End Class


    ''' <summary>
    ''' Flag to indicate, if CellValueChanged should be ignored.
    ''' </summary>
    Private ignoreCellValueChanged As Boolean

    Private lDataGridView As DataGridView

    ''' <summary>
    ''' Gets or sets the associated datagridview control
    ''' </summary>
    Public Property DataGridView As DataGridView
        Get
            Return lDataGridView
        End Get
        Set(value As DataGridView)
            ' The old grid is unsubscribed first, so a replaced grid no longer triggers rebuilds
            ' of this table.
            If lDataGridView IsNot Nothing Then
                RemoveHandler lDataGridView.ColumnAdded, AddressOf DataGridView_ColumnsChanged
                RemoveHandler lDataGridView.ColumnRemoved, AddressOf DataGridView_ColumnsChanged
            End If
            lDataGridView = value
            SetupRows()
            If lDataGridView IsNot Nothing Then
                AddHandler lDataGridView.ColumnAdded, AddressOf DataGridView_ColumnsChanged
                AddHandler lDataGridView.ColumnRemoved, AddressOf DataGridView_ColumnsChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the numeric columns currently subscribed to UnitsChanged, so SetupRows can unsubscribe
    ''' them before it rebuilds the rows.
    ''' </summary>
    Private columnsWithEventsHandled As List(Of NumericTextBoxColumn) = New List(Of NumericTextBoxColumn)({})

    Private Sub NumericTextBoxColumn_UnitsChanged(sender As Object, e As EventArgs)
        Dim col = CType(sender, NumericTextBoxColumn)
        If col.DisplayUnits IsNot Nothing Then
            ' Column 2 is the units combo, and the row index equals the column's index in the
            ' target grid, because SetupRows adds one row per target column in order.
            Dim comboBoxCell As DataGridViewComboBoxCell = CType(Me(2, col.Index), DataGridViewComboBoxCell)
            comboBoxCell.DataSource = Units.GetUnitsList(col.DisplayUnits.CompoundType)
            comboBoxCell.Value = col.DisplayUnits.ToString()

            ' The handler removes itself once the combo is filled. Later unit changes come from
            ' the combo through OnCellValueChanged.
            RemoveHandler col.UnitsChanged, AddressOf NumericTextBoxColumn_UnitsChanged
            columnsWithEventsHandled.Remove(col)
        End If
    End Sub

    Private Sub DataGridView_ColumnsChanged(sender As Object, e As EventArgs)
        SetupRows()
    End Sub

    Public Sub New()
        SetupColumns()
    End Sub

    Protected Overrides Sub OnCellValueChanged(e As DataGridViewCellEventArgs)

        MyBase.OnCellValueChanged(e)

        If ignoreCellValueChanged Then Return

        Dim row As Integer = e.RowIndex
        Dim col As Integer = e.ColumnIndex

        ' This table's row index is used as a column index of the target grid, which relies on
        ' SetupRows' one-to-one row order.
        Dim column As DataGridViewColumn = lDataGridView.Columns(row)
        Dim cell As DataGridViewCell = Me(col, row)

        If col = 1 Then ' Visible checkbox
            column.Visible = CBool(cell.Value)

        ElseIf col > 1 AndAlso GetType(NumericTextBoxColumn).IsAssignableFrom(column.GetType) Then
            Dim ncolumn As NumericTextBoxColumn = CType(column, NumericTextBoxColumn)
            ' The units combo is applied only to columns that already have units, because only
            ' their combo was given a list in SetupRows. Refresh redraws the target grid.
            If col = 2 AndAlso ncolumn.DisplayUnits IsNot Nothing Then   ' display unit combo
                ncolumn.DisplayUnits = CType(Units.GetUnits(cell.Value), Units)
                lDataGridView.Refresh()
            ElseIf col = 3 Then ' number format Edit
                ' The typed string becomes the column's default format, for example "0.00".
                ncolumn.DefaultCellStyle.Format = CStr(cell.Value)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds the four columns in a fixed order. OnCellValueChanged and SetupRows address them by
    ''' the indices 0 to 3.
    ''' </summary>
    Private Sub SetupColumns()
        Dim baseCell As DataGridViewCell = New DataGridViewTextBoxCell()
        Dim column As DataGridViewColumn = New DataGridViewColumn(baseCell)
        column.Name = "Column"
        column.ReadOnly = True
        Me.Columns.Add(column)

        baseCell = New CheckBoxCell()
        Dim ccolumn As CheckBoxColumn = New CheckBoxColumn()
        ccolumn.CellTemplate = CType(baseCell, CheckBoxCell)
        ccolumn.TrueImage = My.Resources.Icon16_LightOn
        ccolumn.FalseImage = My.Resources.Icon16_LightOff
        ccolumn.Name = "Visible"
        Me.Columns.Add(ccolumn)

        baseCell = New DataGridViewComboBoxCell()
        column = New DataGridViewColumn(baseCell)
        column.Name = "Display Units"
        Me.Columns.Add(column)

        baseCell = New DataGridViewTextBoxCell()
        column = New DataGridViewColumn(baseCell)
        column.Name = "Number Format"
        Me.Columns.Add(column)


    End Sub

    ''' <summary>
    ''' Setup Row and Column headers
    ''' </summary>
    Private Sub SetupRows()

        ' Rows are cleared before the loop below, so rebuilding never appends to stale rows.
        Me.Rows.Clear()

        For Each col As NumericTextBoxColumn In columnsWithEventsHandled
            RemoveHandler col.UnitsChanged, AddressOf NumericTextBoxColumn_UnitsChanged
        Next
        columnsWithEventsHandled.Clear()

        ' With no grid, or an empty one, no rows are added.
        If lDataGridView Is Nothing OrElse lDataGridView.ColumnCount = 0 Then Return 'do stuff only if datagridview is ready

        Me.ignoreCellValueChanged = True ' avoid event gen. while filling.
        ' Adds one empty row per target column in a single call. Three target columns give rows 0
        ' to 2.
        Me.Rows.Add(lDataGridView.Columns.Count)
        Dim row As DataGridViewRow
        Dim n As Integer
        For Each item As DataGridViewColumn In lDataGridView.Columns
            row = Me.Rows(n)
            row.Cells(0).Value = item.HeaderText
            row.Cells(1).Value = item.Visible
            If GetType(NumericTextBoxColumn).IsAssignableFrom(item.GetType) Then
                Dim col As NumericTextBoxColumn = CType(item, NumericTextBoxColumn)
                ' A column without units yet gets a handler and an empty combo, which is filled
                ' when its units are set.
                If col.DisplayUnits Is Nothing Then
                    AddHandler col.UnitsChanged, AddressOf NumericTextBoxColumn_UnitsChanged
                    columnsWithEventsHandled.Add(col, False)
                Else
                    Dim comboBoxCell As DataGridViewComboBoxCell = CType(row.Cells(2), DataGridViewComboBoxCell)
                    comboBoxCell.DataSource = Units.GetUnitsList(col.DisplayUnits.CompoundType)
                    comboBoxCell.Value = col.DisplayUnits.ToString()
                End If
                ' Only numeric columns show a format. Other columns leave cells 2 and 3 empty.
                row.Cells(3).Value = item.DefaultCellStyle.Format
            End If
            n += 1
        Next

        Me.ignoreCellValueChanged = False
    End Sub

End Class
