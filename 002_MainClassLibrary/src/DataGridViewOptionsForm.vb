''' <summary>
''' Lets the user edit a grid's per-column visibility, display units and number format, its
''' clipboard copy settings and its header and cell fonts. ShowDialog copies the grid's current
''' settings into an internal settings table and the form's controls, then shows the form modally.
''' OK writes everything back to the grid, and Cancel leaves the grid unchanged. The settings table
''' has one row per grid column, in the grid's column order, and the OK handler relies on that order
''' to pair row i with column i. Chosen fonts wait in fields until OK.
''' </summary>
Public Class DataGridViewOptionsForm

    ''' <summary>
    ''' Pending fonts are loaded from the grid in ShowDialog and applied to it only when OK is
    ''' clicked.
    ''' </summary>
    Private headerFont, cellFont As Font
    Private dataGridView As DataGridView

    ''' <summary>
    ''' The dialog opens on the pending cell font, and the button previews the chosen font on
    ''' itself.
    ''' </summary>
    Private Sub bCellFont_Click(sender As Object, e As EventArgs) Handles bCellFont.Click
        Dim f As New FontDialog
        f.Font = cellFont
        If f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            cellFont = f.Font
            bCellFont.Font = cellFont
        End If
    End Sub

    Private Sub bHeaderFont_Click(sender As Object, e As EventArgs) Handles bHeaderFont.Click
        Dim f As New FontDialog
        f.Font = headerFont
        If f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            headerFont = f.Font
            bHeaderFont.Font = headerFont
        End If
    End Sub

    Private Sub bOK_Click(sender As System.Object, e As System.EventArgs) Handles bOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK

        'Sätt egenskaperna för alla kolumner
        Dim i As Integer = 0
        For Each column As DataGridViewColumn In dataGridView.Columns
            ' Row i was filled from column i in ShowDialog, so this counter keeps rows and columns
            ' paired while the grid's columns stay unchanged.
            Dim row As DataGridViewRow = columnSettingsTable.Rows(i)
            column.Visible = row.Cells(1).Value
            ' Only numeric columns and their subclasses carry units and a format, so every other
            ' column gets only its visibility set.
            If column.GetType Is GetType(NumericTextBoxColumn) OrElse column.GetType.IsSubclassOf(GetType(NumericTextBoxColumn)) Then
                Dim c As NumericTextBoxColumn = column
                If c.DisplayUnits IsNot Nothing Then
                    'Units
                    Dim c2 As DataGridViewComboBoxCell = row.Cells(2)
                    ' The combo cell may hold the Units object that ShowDialog placed there, or a
                    ' string that Units.GetUnits converts.
                    If c2.Value.GetType Is GetType(Units) Then
                        c.DisplayUnits = c2.Value
                    ElseIf c2.Value.GetType Is GetType(String) Then
                        c.DisplayUnits = Units.GetUnits(c2.Value)
                    End If
                End If

                'Number format
                column.DefaultCellStyle.Format = row.Cells(3).Value
            End If
            i += 1
        Next

        'Kopieringseinställningar
        If chkbIncludeHeader.Checked Then
            ' Any other copy mode on the grid showed as unchecked, so after OK a mode such as
            ' Disable becomes EnableWithoutHeaderText.
            dataGridView.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
        Else
            dataGridView.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        End If
        dataGridView.CopyUnitsMode = cobUnits.SelectedEnumValue
        dataGridView.CopyVectorsSeparated = chkbVectorsSeparated.Checked
        dataGridView.CopyFormat = tbNumberFormat.Text

        'Fonts
        dataGridView.ColumnHeadersDefaultCellStyle.Font = headerFont
        dataGridView.DefaultCellStyle.Font = cellFont

        Me.Close()
    End Sub

    Private Sub bCancel_Click(sender As System.Object, e As System.EventArgs) Handles bCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Its columns are Column (read-only header text), Visible, Display Units and Number Format,
    ''' which the handlers use as cells 0 to 3.
    ''' </summary>
    Private columnSettingsTable As New DataGridView
    Public Function ShowDialog(dgv As DataGridView) As DialogResult
        dataGridView = dgv

        'Fyll tabell med columnsettings
        'Create columns with column types
        Dim cell As DataGridViewCell = New DataGridViewTextBoxCell
        Dim c2 As DataGridViewComboBoxCell
        Dim column2 As CheckBoxColumn
        Dim column As DataGridViewColumn = New DataGridViewColumn(cell)
        column.Name = "Column"
        column.ReadOnly = True
        columnSettingsTable.Columns.Add(column)

        cell = New CheckBoxCell
        column2 = New CheckBoxColumn
        column2.CellTemplate = cell
        column2.TrueImage = My.Resources.Icon16_LightOn
        column2.FalseImage = My.Resources.Icon16_LightOff
        column2.Name = "Visible"
        columnSettingsTable.Columns.Add(column2)

        cell = New DataGridViewComboBoxCell
        column = New DataGridViewColumn(cell)
        column.Name = "Display Units"
        columnSettingsTable.Columns.Add(column)
        cell = New DataGridViewTextBoxCell
        column = New DataGridViewColumn(cell)
        column.Name = "Number Format"
        columnSettingsTable.Columns.Add(column)


        'Add rows    
        columnSettingsTable.Rows.Add(dgv.Columns.Count)
        'Set values
        Dim i As Integer = 0
        For Each col As DataGridViewColumn In dgv.Columns
            Dim row As DataGridViewRow = columnSettingsTable.Rows(i)
            row.Cells(0).Value = col.HeaderText
            row.Cells(1).Value = col.Visible
            If col.GetType Is GetType(NumericTextBoxColumn) OrElse col.GetType.IsSubclassOf(GetType(NumericTextBoxColumn)) Then
                Dim c As NumericTextBoxColumn = col
                If c.DisplayUnits IsNot Nothing Then
                    c2 = row.Cells(2)
                    ' Only units of the current units' compound type are offered, so the user can
                    ' switch between compatible units only.
                    c2.DataSource = Units.GetUnitsList(c.DisplayUnits.CompoundType)
                    c2.Value = c.DisplayUnits
                End If
                ' Rows for non-numeric columns leave the units and format cells empty.
                row.Cells(3).Value = col.DefaultCellStyle.Format
            End If
            i += 1
        Next

        'Kopieringseinställningar
        chkbIncludeHeader.Checked = dataGridView.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
        cobUnits.SelectedEnumValue = dataGridView.CopyUnitsMode
        chkbVectorsSeparated.Checked = dataGridView.CopyVectorsSeparated
        tbNumberFormat.Text = dataGridView.CopyFormat

        'Fonts
        headerFont = dataGridView.ColumnHeadersDefaultCellStyle.Font
        cellFont = dataGridView.DefaultCellStyle.Font
        bHeaderFont.Font = headerFont
        bCellFont.Font = cellFont

        ' Returns the OK or Cancel result set by the button handlers, and after OK the grid
        ' already holds the new settings.
        Return MyBase.ShowDialog(Me.Owner)
    End Function

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.columnSettingsTable.Name = "DataGridView1"
        Me.columnSettingsTable.Dock = DockStyle.Fill
        ' The settings table is built in code rather than in the designer and fills the panel.
        dgvPanel.Controls.Add(Me.columnSettingsTable)

        ' Fills the copy-units combo with the names of the grid's copy-units enum, which
        ' ShowDialog and OK read and write through SelectedEnumValue.
        cobUnits.SetUINames(GetType(DataGridView.CopyUnitsModeEnum))
    End Sub

End Class
