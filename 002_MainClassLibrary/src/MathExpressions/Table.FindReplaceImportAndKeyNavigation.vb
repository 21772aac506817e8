Imports System.Windows.Forms

Namespace MathExpressions
Partial Public Class Table

#Region "Class Variables"

#End Region  'Class Variables

#Region "Find/Replace, FixCellValues"

    ''' <summary>
    ''' Replaces text in the selected cells, then the selected column headers, then the table name
    ''' when the name itself is active. It returns False only when nothing is active or a Replace
    ''' call fails.
    ''' </summary>
    Public Shared Function FindReplace(ByVal owner As System.Windows.Forms.IWin32Window, ByVal tbl As Table,
                                       ByRef errorMsg As String) As Boolean
        Dim replaceCount As Integer
        If tbl.lActiveItem Is Nothing Then
            errorMsg = "Nothing selected."
            Return False
        End If
        Using dlgFindReplace As New FindReplaceDialog
            dlgFindReplace.FindReplaceControl.SampleText = tbl.lActiveItem.Text
            If dlgFindReplace.ShowDialog(owner) = Windows.Forms.DialogResult.OK Then
                Dim replaceErrorMsg As String
                Dim newText As String
                Dim oldText As String
                ' Remembers the prior state so the table is closed only if it was opened here.
                Dim isOpen As Boolean = tbl.IsOpen
                If Not isOpen Then tbl.Open()
                replaceErrorMsg = ""
                newText = ""
                'replace text in selected cells
                If tbl.lSelectedCellRanges.Count > 0 Then
                    For Each cellRng As Table.CellRange In tbl.lSelectedCellRanges
                        For Each selRowColPair As RowColumnPair In cellRng
                            Dim thdCell As Table.Cell = tbl(selRowColPair)
                            oldText = thdCell.Text
                            ' Replace returns the result through newText. Comparing with oldText
                            ' means only items whose text actually changed are written and
                            ' counted.
                            If Not dlgFindReplace.FindReplaceControl.Replace(oldText, newText, replaceErrorMsg) Then
                                errorMsg = "Find/replace error: " & replaceErrorMsg
                                If Not isOpen Then tbl.Close()
                                Return False
                            End If
                            If newText <> oldText Then
                                thdCell.Text = newText
                                replaceCount += 1
                            End If
                        Next
                    Next
                End If
                'replace text in selected column headers
                If tbl.lSelectedColumnRanges.Count > 0 Then
                    For Each colRng As Table.ColumnRange In tbl.lSelectedColumnRanges
                        For Each thdColumn As Table.Column In colRng
                            oldText = thdColumn.Text
                            If Not dlgFindReplace.FindReplaceControl.Replace(oldText, newText, replaceErrorMsg) Then
                                errorMsg = "Find/replace error: " & replaceErrorMsg
                                If Not isOpen Then tbl.Close()
                                Return False
                            End If
                            If newText <> oldText Then
                                thdColumn.Text = newText
                                replaceCount += 1
                            End If
                        Next
                    Next
                End If
                'replace text in table name
                If tbl.lActiveItem.ItemType = Table.ItemTypeEnum.Name Then
                    oldText = tbl.InputStringTableName
                    If Not dlgFindReplace.FindReplaceControl.Replace(oldText, newText, replaceErrorMsg) Then
                        errorMsg = "Find/replace error: " & replaceErrorMsg
                        If Not isOpen Then tbl.Close()
                        Return False
                    End If
                    If newText <> oldText Then
                        tbl.InputStringTableName = newText
                        replaceCount += 1
                    End If
                End If
                If Not isOpen Then tbl.Close()
                ' The count sums cells, headers and the name. Example: 3 cells and 1 header
                ' changed reports "(4) item(s)".
                If replaceCount = 0 Then
                    MessageBox.Show(owner, "Search resulted in no replacements.", "Nothing Replaced", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(owner, "Text replaced in (" & replaceCount.ToString & ") item(s).", "Text Replaced", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Return True
            End If
        End Using
        ' Cancelling the dialog is not an error. It returns True and leaves errorMsg unchanged.
        Return True
    End Function

    ''' <summary>
    ''' Replaces each selected expression cell's text with its current value's string, so the cell
    ''' holds the value as text. Open and Close are called whatever the table's prior state.
    ''' </summary>
    Public Shared Function FixCellValues(ByVal owner As System.Windows.Forms.IWin32Window, ByVal tbl As Table,
                                         ByRef errorMsg As String) As Boolean
        If tbl.lSelectedCellRanges.Count = 0 Then
            errorMsg = "No cells selected."
            Return False
        End If
        tbl.Open()
        Dim thdCell As Table.Cell
        For Each cellRng As Table.CellRange In tbl.lSelectedCellRanges
            For Each selRowColPair As RowColumnPair In cellRng
                thdCell = tbl(selRowColPair)
                ' Cells with no value, and cells whose descriptor is not Expression, keep their
                ' text.
                If thdCell.Descriptor = Table.Cell.DescriptorEnum.Expression AndAlso
                    thdCell.Value.ValueType <> ValueTypeEnum.None Then
                    thdCell.Text = thdCell.Value.ToString
                End If
            Next
        Next
        tbl.Close()
        Return True
    End Function

#End Region  'Find/Replace, FixCellValues

#Region "Import Data"

    ''' <summary>
    ''' Maps a single enum member to its character. Any other value, including a combined value,
    ''' falls back to tab.
    ''' </summary>
    Public Shared Function GetDelimeter(ByVal delimeter As Table.TableDataDelimiterEnum) As Char
        Select Case delimeter
            Case TableDataDelimiterEnum.Bar
                Return CType("|", Char)
            Case TableDataDelimiterEnum.Comma
                Return CType(",", Char)
            Case TableDataDelimiterEnum.Semicolon
                Return CType(";", Char)
            Case TableDataDelimiterEnum.Space
                Return CType(" ", Char)
            Case TableDataDelimiterEnum.Tab
                Return CType(vbTab, Char)
            Case Else
                Return CType(vbTab, Char)
        End Select
    End Function

    ''' <summary>
    ''' The enum is treated as bit flags. Every member whose bits overlap the argument adds its
    ''' character, in Enum.GetValues order. Example: Comma Or Semicolon gives {",", ";"}. A member
    ''' with value zero never matches.
    ''' </summary>
    Public Shared Function GetDelimeters(ByVal delimeter As Table.TableDataDelimiterEnum) As Char()
        Dim s As String = ""
        For Each i As TableDataDelimiterEnum In [Enum].GetValues(GetType(TableDataDelimiterEnum))
            If CType(i And delimeter, Integer) > 0 Then
                s += GetDelimeter(i)
            End If
        Next
        Return s.ToCharArray
    End Function

    Public Shared Function ImportData(ByVal tbl As Table, ByVal textIn As String, ByVal delimeter As Table.TableDataDelimiterEnum,
                                      ByRef returnText As String) As Boolean
        ' Empty text is rejected before the importing flag is set, so nothing needs resetting.
        If textIn = "" Then
            returnText = "Text is blank."
            Return False
        End If

        ' Stays True while cells are written. Every Return below clears it again.
        tbl.isImportingData = True
        'get lines of text and split data elements
        Dim lines As String() = textIn.Split(CType(vbLf, Char))
        Dim delimeters As Char() = GetDelimeters(delimeter)
        Dim numInputRows As Integer = lines.Length
        ' The first line fixes the column count. Example: "a,b,c" with the comma delimiter gives
        ' 3.
        Dim numInputColumns As Integer = lines(0).Split(delimeters).Length
        Dim isOpen As Boolean = tbl.IsOpen
        If Not isOpen Then tbl.Open()
        ' lActiveItem must be set here. Both ImportDataUI overloads assign one when it is Nothing.
        Select Case tbl.lActiveItem.ItemType
            Case Table.ItemTypeEnum.Cell
                'get data range top left corner
                Dim thdCell_TopLeft As Cell = CType(tbl.lActiveItem, Cell)
                'ensure there are enough rows and columns to fill in data
                If thdCell_TopLeft.RowIndex + numInputRows > tbl.RowCount Then
                    Table.AddNewRows(tbl, thdCell_TopLeft.RowIndex + numInputRows - tbl.RowCount)
                End If
                If thdCell_TopLeft.ColumnIndex + numInputColumns > tbl.ColumnCount Then
                    Table.AddNewColumns(tbl, thdCell_TopLeft.ColumnIndex + numInputColumns - tbl.ColumnCount)
                End If
                'import data into cells of table
                Dim lineOfInputData As String()

                'Import the rest of the lines into the table.
                Dim inputRowIndex As Integer = 0
                Dim inputColumnIndex As Integer
                For rowIndex As Integer = thdCell_TopLeft.RowIndex To thdCell_TopLeft.RowIndex + numInputRows - 1
                    'split line of text into an array of text cell values
                    lineOfInputData = lines(inputRowIndex).Split(delimeters, System.StringSplitOptions.None)

                    'check for same column numbers and insert values into table
                    If lineOfInputData.Length <> numInputColumns Then
                        ' In cell mode every line must have exactly the first line's column count.
                        ' A mismatch aborts, but rows already written and rows or columns already
                        ' added stay in the table.
                        returnText = "Invalid data in clipboard. First row of data has (" &
                            numInputColumns.ToString & ") columns, but row (" & (inputRowIndex + 1).ToString & ") has (" &
                            lineOfInputData.Length.ToString & ")."
                        If Not isOpen Then tbl.Close()
                        tbl.isImportingData = False
                        Return False
                    End If
                    'insert line of data into row  (NOTE:  rowIndex & inputRowIndex increment may not be equal)
                    inputColumnIndex = 0
                    For colIndex As Integer = thdCell_TopLeft.ColumnIndex To thdCell_TopLeft.ColumnIndex + numInputColumns - 1
                        ' Trim removes surrounding whitespace. This includes a carriage return
                        ' left at the end of a line by CR/LF text.
                        tbl(rowIndex, colIndex).Text = lineOfInputData(inputColumnIndex).Trim
                        inputColumnIndex += 1
                    Next
                    'increment to next line of input text
                    inputRowIndex += 1
                Next

            ' In header mode the first line becomes the column header texts, starting at the
            ' active column. The remaining lines go into rows starting at row 0.
            Case Table.ItemTypeEnum.ColumnHeader
                'get current column
                Dim thdColumn As Column = CType(tbl.lActiveItem, Column)
                'get data range top left corner
                Dim thdCell_TopLeft As Cell = tbl(0, thdColumn.Index)
                'ensure there are enough rows and columns to fill in data (the first line holds the headers)
                If thdCell_TopLeft.RowIndex + numInputRows - 1 > tbl.RowCount Then
                    Table.AddNewRows(tbl, thdCell_TopLeft.RowIndex + numInputRows - 1 - tbl.RowCount)
                End If
                If thdCell_TopLeft.ColumnIndex + numInputColumns > tbl.ColumnCount Then
                    Table.AddNewColumns(tbl, thdCell_TopLeft.ColumnIndex + numInputColumns - tbl.ColumnCount)
                End If
                'import data into cells of table
                Dim lineOfInputData As String()

                'Import the rest of the lines into the table.
                Dim inputRowIndex As Integer = 0
                Dim splitRowIndex As Integer

                'read the first line of input text
                lineOfInputData = lines(inputRowIndex).Split(delimeters, System.StringSplitOptions.None)
                'assign the column header names
                splitRowIndex = 0
                For colIndex As Integer = thdCell_TopLeft.ColumnIndex To thdCell_TopLeft.ColumnIndex + numInputColumns - 1
                    tbl.Columns(colIndex).Text = lineOfInputData(splitRowIndex).Trim
                    splitRowIndex += 1
                Next
                inputRowIndex += 1

                'for each line of the text (after the first one with the column names)
                For rowIndex As Integer = thdCell_TopLeft.RowIndex To thdCell_TopLeft.RowIndex + numInputRows - 2
                    'read the line
                    lineOfInputData = lines(inputRowIndex).Split(delimeters, System.StringSplitOptions.None)
                    'check for same column numbers
                    If lineOfInputData.Length > numInputColumns Then
                        ' In header mode only longer lines abort. Shorter lines are accepted and
                        ' fill only the leftmost columns, because the loop below uses each line's
                        ' own length.
                        returnText = "Invalid data in clipboard. First row of data has (" &
                            numInputColumns.ToString & ") columns, but row (" & (inputRowIndex + 1).ToString & ") has (" &
                            lineOfInputData.Length.ToString & ")."
                        If Not isOpen Then tbl.Close()
                        tbl.isImportingData = False
                        Return False
                    End If
                    'insert line of data into row  (NOTE:  rowIndex & inputRowIndex increment may not be equal)
                    splitRowIndex = 0
                    For colIndex As Integer = thdCell_TopLeft.ColumnIndex To thdCell_TopLeft.ColumnIndex + lineOfInputData.Length - 1
                        tbl(rowIndex, colIndex).Text = lineOfInputData(splitRowIndex).Trim
                        splitRowIndex += 1
                    Next
                    'increment to next line of input text
                    inputRowIndex += 1
                Next

            ' Any other active item type, such as the table name, rejects the import. The message
            ' names the selection descriptor.
            Case Else
                returnText = "Data on clipboard is spreadsheet, but selected item is " & tbl.lSelectionDescriptor.ToString & "."
                If Not isOpen Then tbl.Close()
                tbl.isImportingData = False
                Return False
        End Select

        ' Order matters. The table is closed only if it was opened here, it is evaluated once
        ' after all text is written, and then the importing flag is cleared.
        If Not isOpen Then tbl.Close()
        tbl.Evaluate()
        tbl.isImportingData = False
        Return True
    End Function

    ''' <summary>
    ''' On cancel, or when the dialog has no text, it returns True with errorMsg set to "canceled".
    ''' Callers tell a cancel from a completed import only by errorMsg.
    ''' </summary>
    Public Shared Function ImportDataUI(owner As System.Windows.Forms.IWin32Window, tbl As Table, ByRef errorMsg As String) As Boolean
        'bring up data import form
        Using dlgImportData As New TableImportDataForm
            If dlgImportData.ShowDialog(owner) = Windows.Forms.DialogResult.OK AndAlso dlgImportData.HasText Then
                If tbl.lActiveItem Is Nothing Then
                    'if no active item, then set initial item, just in case it is needed
                    If dlgImportData.chkbFirstRowIsHeader.Checked Then
                        tbl.ActiveItem = tbl.Columns(0)
                    Else
                        tbl.ActiveItem = tbl(0, 0)
                    End If
                End If
                'import data to table
                Dim msg As String = ""
                If Not ImportData(tbl, dlgImportData.TextToImport, CType(dlgImportData.cobDelimiter.SelectedEnumValue, Table.TableDataDelimiterEnum), msg) Then
                    errorMsg = "Importing data failed: " & msg
                    Return False
                End If
                Return True
            End If
            errorMsg = "canceled"
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Blank text is rejected before the dialog is shown.
    ''' </summary>
    Public Shared Function ImportDataUI(owner As System.Windows.Forms.IWin32Window, tbl As Table, rawText As String, ByRef errorMsg As String) As Boolean
        If rawText = "" Then
            errorMsg = "Importing data failed: Blank text."
            Return False
        End If
        'bring up data import form
        Using frmImportData As New TableImportDataForm
            If frmImportData.ShowDialog(owner, rawText) = Windows.Forms.DialogResult.OK AndAlso frmImportData.HasText Then
                If tbl.lActiveItem Is Nothing Then
                    'if no active item, then set initial item, just in case it is needed
                    If frmImportData.chkbFirstRowIsHeader.Checked Then
                        tbl.ActiveItem = tbl.Columns(0)
                    Else
                        tbl.ActiveItem = tbl(0, 0)
                    End If
                End If
                'import data to table
                Dim msg As String = ""
                If Not ImportData(tbl, frmImportData.TextToImport, CType(frmImportData.cobDelimiter.SelectedEnumValue, Table.TableDataDelimiterEnum), msg) Then
                    errorMsg = "Importing data failed: " & msg
                    Return False
                End If
                Return True
            End If
            errorMsg = "canceled"
            Return True
        End Using
    End Function

#End Region  'ImportData Method


#Region "Find Next Item by Key"

    ''' <summary>
    ''' Without Ctrl, keys move one visible item. With Ctrl, they jump across blocks of blank or
    ''' filled items. Left and right skip hidden columns, and up and down stay in the same column.
    ''' Keys not handled return baseItem, and an unknown item type throws.
    ''' </summary>
    Public Shared Function FindNextItemByDirectionKey(ByVal tbl As Table, ByVal baseItem As ITableItem,
                                                      ByVal directionKey As System.Windows.Forms.Keys, ByVal ctrlKeyDown As Boolean) As Table.ITableItem
        If ctrlKeyDown Then
            Select Case baseItem.ItemType
                Case Table.ItemTypeEnum.Cell
                    'get cell and indicies
                    Dim thdCell As Cell = CType(baseItem, Cell)
                    Dim nextRowIndex As Integer = thdCell.RowIndex
                    Dim nextColIndex As Integer = thdCell.ColumnIndex
                    Dim thdNextCell As Cell
                    'find next cell based on key
                    Select Case directionKey
                        ' Ctrl+Down jumps to the edge of a block. The scan starts one row below.
                        ' If that cell is filled, it returns the last filled cell before a blank
                        ' one. If it is blank, it returns the first filled cell. Example: with the
                        ' current row at 2, rows 3-5 filled and 6-9 blank, it returns row 5. With
                        ' rows 3-4 blank and row 5 filled, it also returns row 5.
                        Case Keys.Down
                            'if in last row, then stop pounding on the down arrow key
                            If nextRowIndex = tbl.lRows.Count - 1 Then Return thdCell
                            nextRowIndex += 1
                            thdCell = tbl(nextRowIndex, nextColIndex)
                            For i As Integer = nextRowIndex To tbl.lRows.Count - 1
                                thdNextCell = tbl(i, nextColIndex)
                                If thdCell.IsBlank <> thdNextCell.IsBlank Then
                                    'get out of any blank cell areas
                                    If i > thdCell.RowIndex Then
                                        'fall out of block with current cell being end of block
                                        If thdCell.IsBlank Then Return thdNextCell
                                        Return tbl(i - 1, nextColIndex)
                                    End If
                                End If
                                'if at last row of table, then stop looking, this is the value (can happen when original identified cell is part of a block of cells with the last cell in the table
                                If i = tbl.lRows.Count - 1 Then Return thdNextCell
                            Next
                        ' Same block rule as Ctrl+Down, scanning leftward. Cells in hidden columns
                        ' are neither compared nor returned by the scan.
                        Case Keys.Left
                            'if in first column, then stop pounding on the left arrow key
                            If nextColIndex = 0 Then Return thdCell
                            nextColIndex -= 1
                            thdCell = tbl(nextRowIndex, nextColIndex)
                            For i As Integer = nextColIndex To 0 Step -1
                                thdNextCell = tbl(nextRowIndex, i)
                                If Not thdNextCell.Column.IsHidden Then 'hiddden columns are ignored
                                    If thdCell.IsBlank <> thdNextCell.IsBlank Then
                                        'get out of any blank cell areas
                                        If i < thdCell.ColumnIndex Then
                                            'fall out of block with current cell being end of block
                                            If thdCell.IsBlank Then Return thdNextCell
                                            Return tbl(nextRowIndex, i + 1)
                                        End If
                                    End If
                                    'if at first column of table, then stop looking, this is the value
                                    If i = 0 Then Return thdNextCell
                                End If
                            Next
                            'if get to this point, then start key used and there are no cells filled in from start to current cell
                            Return thdCell
                        ' Same block rule as Ctrl+Down, scanning rightward over visible columns
                        ' only.
                        Case Keys.Right
                            'if in last column, then stop pounding on the right arrow key
                            If nextColIndex = tbl.lColumns.Count - 1 Then Return thdCell
                            'otherwise, move to the next cell to the right
                            nextColIndex += 1
                            thdCell = tbl(nextRowIndex, nextColIndex)
                            'find next selected cell or last cell in row
                            For i As Integer = nextColIndex To tbl.lColumns.Count - 1
                                'don't consider hidden columns
                                thdNextCell = tbl(nextRowIndex, i)
                                If Not thdNextCell.Column.IsHidden Then 'hiddden columns are ignored
                                    If thdCell.IsBlank <> thdNextCell.IsBlank Then
                                        'get out of any blank cell areas
                                        If i > thdCell.ColumnIndex Then
                                            'fall out of block with current cell being end of block
                                            If thdCell.IsBlank Then Return thdNextCell
                                            Return tbl(nextRowIndex, i - 1)
                                        End If
                                    End If
                                    'if at last column of table, then stop looking, this is the value (can happen when original identified cell is part of a block of cells with the last cell in the table
                                    If i = tbl.lColumns.Count - 1 Then Return thdNextCell
                                End If
                            Next
                            'if get to this point, then start key used and there are no cells filled in from start to current cell
                            Return thdCell
                        ' From row 0 the move leaves the cells and lands on this column's header.
                        ' Otherwise the block rule applies scanning upward, ending at row 0.
                        Case Keys.Up
                            'if in first row, then include column names and stop pounding on the up arrow key
                            If nextRowIndex = 0 Then Return tbl.lColumns(nextColIndex)
                            'otherwise, move to the next cell up
                            nextRowIndex -= 1
                            thdCell = tbl(nextRowIndex, nextColIndex)
                            'find next selected cell or first cell in row
                            For i As Integer = nextRowIndex To 0 Step -1
                                thdNextCell = tbl(i, nextColIndex)
                                If thdCell.IsBlank <> thdNextCell.IsBlank Then
                                    'get out of any blank cell areas
                                    If i < thdCell.RowIndex Then
                                        'fall out of block with current cell being end of block
                                        If thdCell.IsBlank Then Return thdNextCell
                                        Return tbl(i + 1, nextColIndex)
                                    End If
                                End If
                                'if at first row of table, then stop looking, this is the value
                                If i = 0 Then Return thdNextCell
                            Next
                        Case Keys.Home
                            ' Ctrl+Home goes to the top-left cell from any cell.
                            Return tbl(0, 0)
                        ' Ctrl+End goes to the bottom row in the rightmost visible column.
                        Case Keys.End
                            'find next cell from bottom row scanning left from the end of the row
                            For nextColIndex = tbl.lColumns.Count - 1 To 0 Step -1
                                'skip any columns that are not visible
                                thdNextCell = tbl(tbl.lRows.Count - 1, nextColIndex)
                                If Not thdNextCell.Column.IsHidden Then Return thdNextCell
                            Next
                        Case Else
                            Return baseItem
                    End Select
                Case Table.ItemTypeEnum.ColumnHeader
                    'get cell and indicies
                    Dim thdColumn As Column = CType(baseItem, Column)
                    Dim NextCol As Integer = thdColumn.Index
                    Dim thdNextCell As Cell
                    'find next cell based on key
                    Select Case directionKey
                        ' Scans from row 0 downward and returns the first cell whose blankness
                        ' differs from the header's. The last row is checked before the
                        ' comparison, so it is returned when no difference occurs earlier.
                        Case Keys.Down
                            For r As Integer = 0 To tbl.lRows.Count - 1
                                thdNextCell = tbl(r, NextCol)
                                If r = tbl.lRows.Count - 1 Then Return thdNextCell
                                If thdColumn.IsBlank <> thdNextCell.IsBlank Then
                                    Return thdNextCell
                                End If
                            Next
                        ' Same block rule applied to column headers, scanning leftward over
                        ' visible headers.
                        Case Keys.Left
                            'if at column 0, then stop pounding on the left arrow key
                            If NextCol = 0 Then Return thdColumn
                            NextCol -= 1
                            thdColumn = tbl.lColumns(NextCol)
                            For c As Integer = NextCol To 0 Step -1
                                Dim thd2Column As Column = tbl.lColumns(c)
                                If Not thd2Column.IsHidden Then  'hiddden columns are ignored
                                    If thdColumn.IsBlank <> thd2Column.IsBlank Then
                                        'get out of any blank cell areas
                                        If c < thdColumn.Index Then
                                            'fall out of block with current cell being end of block
                                            If thdColumn.IsBlank Then Return thd2Column
                                            Return tbl.lColumns(c + 1)
                                        End If
                                    End If
                                    'if at first column of table, then stop looking, this is the value
                                    If c = 0 Then Return thd2Column
                                End If
                            Next
                            Return thdColumn
                        ' Same block rule applied to column headers, scanning rightward over
                        ' visible headers.
                        Case Keys.Right
                            'if in last column, then stop pounding on the right arrow key
                            If NextCol = tbl.lColumns.Count - 1 Then Return thdColumn
                            NextCol += 1
                            thdColumn = tbl.lColumns(NextCol)
                            'find next filled in cell (content or font)
                            For c As Integer = NextCol To tbl.lColumns.Count - 1
                                Dim thd2Column As Column = tbl.lColumns(c)
                                If Not thd2Column.IsHidden Then 'hiddden columns are ignored
                                    If thdColumn.IsBlank <> thd2Column.IsBlank Then
                                        'get out of any blank cell areas
                                        If c > thdColumn.Index Then
                                            'fall out of block with current cell being end of block
                                            If thdColumn.IsBlank Then Return thd2Column
                                            Return tbl.lColumns(c - 1)
                                        End If
                                    End If
                                    'if at last column of table, then stop looking, this is the value (can happen when original identified cell is part of a block of cells with the last cell in the table
                                    If c = tbl.lColumns.Count - 1 Then Return thd2Column
                                End If
                            Next
                            Return thdColumn
                        Case Keys.Up
                            ' Ctrl+Up from a header moves to the table name, which is the table
                            ' itself.
                            Return tbl
                        Case Keys.Home
                            Return tbl.lColumns(0)
                        Case Keys.End
                            'find next cell from bottom row scanning left from the end of the row (more to the right the better)
                            For NextCol = tbl.lColumns.Count - 1 To 0 Step -1
                                Dim thd2Column As Column = tbl.lColumns(NextCol)
                                If Not thd2Column.IsHidden Then 'hiddden columns are ignored
                                    Return thd2Column
                                End If
                            Next
                        Case Else
                            Return baseItem
                    End Select

                Case Table.ItemTypeEnum.Name
                    'find next cell based on key
                    Select Case directionKey
                        ' From the table name, Down goes to the first visible column header.
                        Case Keys.Down
                            For c As Integer = 0 To tbl.lColumns.Count - 1
                                If Not tbl.lColumns(c).IsHidden Then Return tbl.lColumns(c)
                            Next
                        Case Keys.Left, Keys.Up, Keys.Right
                            Return tbl
                        ' From the table name, Ctrl+End goes to the bottom row in the last visible
                        ' column.
                        Case Keys.End
                            'find last visible column and return its cell in the bottom row
                            For c As Integer = tbl.lColumns.Count - 1 To 0 Step -1
                                Dim thd As Column = tbl.lColumns(c)
                                If Not thd.IsHidden Then Return tbl(tbl.lRows.Count - 1, c)
                            Next
                        Case Else
                            Return baseItem
                    End Select
                Case Else
                    Throw New ArgumentException("Invalid baseItem.ItemType: " & baseItem.ItemType.ToString)
            End Select
        Else
            'ctrl key is not down
            Select Case baseItem.ItemType
                Case Table.ItemTypeEnum.Cell
                    'get cell and indicies
                    Dim thdCell As Cell = CType(baseItem, Cell)
                    Dim nextRowIndex As Integer = thdCell.RowIndex
                    Dim nextColIndex As Integer = thdCell.ColumnIndex
                    'find next cell based on key
                    Select Case directionKey
                        Case Keys.Down
                            nextRowIndex += 1
                            If nextRowIndex < tbl.lRows.Count Then Return tbl(nextRowIndex, nextColIndex)
                            Return baseItem
                        ' Left skips hidden columns and stays put at column 0.
                        Case Keys.Left
                            'if at column 0, then stop pounding on the left arrow key
                            If nextColIndex = 0 Then Return thdCell
                            nextColIndex -= 1
                            For c As Integer = nextColIndex To 0 Step -1
                                Dim thdNext As Cell = tbl(nextRowIndex, c)
                                If Not thdNext.Column.IsHidden Then Return thdNext
                            Next
                            'if get to this point, then start key used and there are no cells filled in from start to current cell
                            Return thdCell
                        ' Right skips hidden columns and stays put at the last column.
                        Case Keys.Right
                            'Can't have the active item be a hidden table item.  Therefore, if last item is a column header, it can not be hidden (thus identifying
                            'the last item in the table as a cell in the right-most column.
                            'if in last column, then stop pounding on the right arrow key
                            If nextColIndex = tbl.lColumns.Count - 1 Then Return thdCell
                            'otherwise, move to the next cell to the right
                            nextColIndex += 1
                            For c As Integer = nextColIndex To tbl.lColumns.Count - 1
                                Dim thdNext As Cell = tbl(nextRowIndex, c)
                                If Not thdNext.Column.IsHidden Then Return thdNext
                            Next
                            'if get to this point, then start key used and there are no cells filled in from start to current cell
                            Return thdCell
                        ' The move stays in the same column, so no hidden-column check is needed.
                        Case Keys.Up
                            'if in first row, then include column names and stop pounding on the up arrow key
                            If nextRowIndex = 0 Then Return tbl.lColumns(nextColIndex)
                            'otherwise, move to the next cell up
                            nextRowIndex -= 1
                            'NOTE:  hidden columns are ignored.  (They may be shown on the screen with a negative height, but no data is shown
                            '       in the column, so it is treated as hidden.)
                            Return tbl(nextRowIndex, nextColIndex)
                        Case Keys.Home
                            ' Home goes to column 0 of the current row.
                            Return tbl(nextRowIndex, 0)
                        Case Keys.End
                            'find next visible column whether or not there is data
                            For c As Integer = tbl.lColumns.Count - 1 To 0 Step -1
                                Dim thd As Column = tbl.lColumns(c)
                                If Not thd.IsHidden Then Return tbl(nextRowIndex, c)
                            Next
                            'NOTE:  hidden columns are ignored.  (They may be shown on the screen with a negative height, but no data is shown
                            '       in the column, so it is treated as hidden.)
                        Case Keys.Next
                            ' Page Down moves 10 rows and is clamped to the last row. Example: row
                            ' 95 of 100 goes to row 99.
                            Return tbl(Math.Min(tbl.lRows.Count - 1, nextRowIndex + 10), nextColIndex)
                        Case Keys.Prior
                            ' Page Up moves 10 rows, but goes to the column header when fewer than
                            ' 10 rows lie above. Example: row 7 goes to the header, and row 15
                            ' goes to row 5.
                            If nextRowIndex - 10 < 0 Then Return tbl.lColumns(nextColIndex)
                            Return tbl(nextRowIndex - 10, nextColIndex)
                        Case Else
                            Return baseItem
                    End Select
                Case Table.ItemTypeEnum.ColumnHeader
                    'get column and index
                    Dim thdColumn As Column = CType(baseItem, Column)
                    Dim nextColIndex As Integer = thdColumn.Index
                    'find next cell based on key
                    Select Case directionKey
                        ' From a header, Down enters row 0 of the same column.
                        Case Keys.Down
                            Return tbl(0, nextColIndex)
                        Case Keys.Left
                            'if at column 0, then stop pounding on the left arrow key
                            If nextColIndex = 0 Then Return thdColumn
                            nextColIndex -= 1
                            For c As Integer = nextColIndex To 0 Step -1
                                Dim thd As Column = tbl.lColumns(c)
                                If Not thd.IsHidden Then Return thd
                            Next
                            'if get to this point, then start key used and there are no columns
                            Return thdColumn
                        Case Keys.Right
                            'can't have the active item be a hidden table item.  Therefore, if last item is a column header, it can not be hidden (thus identifying
                            'the last item in the table as a cell in the right-most column.
                            'if in last column, then stop pounding on the right arrow key
                            If nextColIndex = tbl.lColumns.Count - 1 Then Return thdColumn
                            'otherwise, move to the next cell to the right
                            nextColIndex += 1
                            For c As Integer = nextColIndex To tbl.lColumns.Count - 1
                                Dim thd As Column = tbl.lColumns(c)
                                If Not thd.IsHidden Then Return thd
                            Next
                            'if get to this point, then start key used and there are no cells filled in from start to current cell
                            Return thdColumn
                        ' Up and Page Up from a header both go to the table name.
                        Case Keys.Up, Keys.Prior
                            Return tbl
                        Case Keys.Home
                            Return tbl.lColumns(0)
                        Case Keys.End
                            'find next visible column whether or not there is data
                            For c As Integer = tbl.lColumns.Count - 1 To 0 Step -1
                                Dim thd As Column = tbl.lColumns(c)
                                If Not thd.IsHidden Then Return thd
                            Next
                            'NOTE:  hidden columns are ignored.  (They may be shown on the screen with a negative height, but no data is shown
                            '       in the column, so it is treated as hidden.)
                        Case Keys.Next
                            ' From a header, Page Down goes to row 10 of the same column, or to
                            ' the last row if the table is shorter.
                            Return tbl(System.Math.Min(tbl.lRows.Count - 1, 10), nextColIndex)
                        Case Else
                            Return baseItem
                    End Select
                Case Table.ItemTypeEnum.Name
                    'find next cell based on key
                    Select Case directionKey
                        Case Keys.Down
                            For c As Integer = 0 To tbl.lColumns.Count - 1
                                Dim thd As Column = tbl.lColumns(c)
                                If Not thd.IsHidden Then Return tbl.lColumns(c)
                            Next
                        Case Keys.Next
                            ' From the table name, Page Down goes to row 10 of column 0, clamped
                            ' to the last row.
                            Return tbl(System.Math.Min(tbl.lRows.Count - 1, 10), 0)
                        Case Keys.Prior, Keys.End, Keys.Home, Keys.Left, Keys.Up, Keys.Right
                            Return tbl
                        Case Else
                            Return baseItem
                    End Select
                Case Else
                    Throw New ArgumentException("Invalid baseItem.ItemType: " & baseItem.ItemType.ToString)
            End Select
        End If
        ' Reached only when a branch ends its Select without returning. An example is End when
        ' every column is hidden.
        Throw New Exception("Method should have returned already")
    End Function
    ''' <summary>
    ''' Enter on a cell moves one row down and stays put at the bottom row. A column header or the
    ''' table name returns Nothing.
    ''' </summary>
    Public Shared Function FindNextItemByEnterKey(ByVal tbl As Table, ByVal baseItem As ITableItem,
                                                  ByVal shiftKeyDown As Boolean) As Table.ITableItem
        Select Case baseItem.ItemType
            Case Table.ItemTypeEnum.Cell
                'get cell and indicies
                Dim thdCell As Cell = CType(baseItem, Cell)
                Dim nextRowIndex As Integer = thdCell.RowIndex
                Dim nextColIndex As Integer = thdCell.ColumnIndex
                'move down to the next cell
                nextRowIndex += 1
                If nextRowIndex < tbl.lRows.Count Then Return tbl(nextRowIndex, nextColIndex)
                'if at bottom of table, then stay in the same cell
                Return baseItem

            Case Table.ItemTypeEnum.ColumnHeader
                'get cell and indicies
                Dim thdColumn As Column = CType(baseItem, Column)
                Dim nextColIndex As Integer = thdColumn.Index
                'NOTE:  Excel moves down to the row to the next row; however, the row names don't stop the Enter proces so move with the row name in the first column.
                'Excel moves to the first row of the column name.  Tine is more consistent and treat column headers like a cell and move to the next row when pressing Enter.


        End Select
        Return Nothing
    End Function
    Public Shared Function FindNextItemByTabKey(ByVal tbl As Table, ByVal baseItem As ITableItem,
                                                ByVal shiftKeyDown As Boolean) As Table.ITableItem
        Return Nothing
    End Function

#End Region

End Class
End Namespace
