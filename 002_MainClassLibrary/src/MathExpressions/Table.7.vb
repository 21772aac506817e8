Imports System.Windows.Forms
Imports MainClassLibrary.MathCommand
Imports MainClassLibrary.TokenVariants
Imports MainClassLibrary.My.Resources

Namespace MathExpressions

    Partial Public Class Table
        Implements IExpressionSystem
        Implements IExpression
        Implements IAssigningExpression
        Implements IDependentOnSymbol
        Implements ITableItem

#Region "Member variables"

#End Region

#Region "Properties"

#End Region

#Region "Methods"

#Region "Shared methods"

        ''' <summary>
        ''' Delete key handling by selection kind. Returns False with returnText set when a removal
        ''' would leave the table without columns or rows.
        ''' </summary>
        Private Shared Function ProcessDeleteKey(ByVal tbl As Table, ByRef returnText As String, ByRef returnMsg As TableMsgEnum) As Boolean

            Select Case tbl.lSelectionDescriptor

                Case SelectionDescriptorEnum.Cell
                    ' ModifierKeys is compared for equality, so only exactly Ctrl deletes columns
                    ' here. Any other combination, such as Shift or Ctrl+Alt, falls through and
                    ' only clears cell text.
                    If Control.ModifierKeys = Keys.Control Then
                        Dim cols As New UniqueList(Of Column)
                        For Each rng As CellRange In tbl.lSelectedCellRanges
                            For Each icell As RowColumnPair In rng
                                cols.Add(tbl.lColumns(icell.ColumnIndex))
                            Next
                        Next

                        ' Duplicates were already collapsed, so this counts whole columns.
                        ' Example: 4 columns with all of them selected gives 4 - 4 = 0 and the
                        ' delete is refused with a message, so at least one column always stays.
                        If tbl.lColumns.Count - cols.Count < 1 Then
                            returnText = "Must have at least one column."
                            Return False
                        End If
                        RemoveColumnRange(tbl, cols.ToArray)
                        returnMsg = TableMsgEnum.DeleteRowsOrColumns
                        Return True

                    ElseIf Control.ModifierKeys = (Keys.Control Or Keys.Shift) Then
                        Dim rws As New UniqueList(Of Row)
                        For Each rng As CellRange In tbl.lSelectedCellRanges
                            For Each icell As RowColumnPair In rng
                                rws.Add(tbl.lRows(icell.RowIndex))
                            Next
                        Next
                        ' Same rule for rows. The UniqueList makes a row touched by several
                        ' selected cells count once, so 3 rows fully selected gives 3 - 3 = 0 and
                        ' nothing is removed.
                        If tbl.lRows.Count - rws.Count < 1 Then
                            returnText = "Must have at least one row."
                            Return False
                        End If
                        RemoveRowRange(tbl, rws.ToArray)
                        returnMsg = TableMsgEnum.DeleteRowsOrColumns
                        Return True

                    Else
                        ' The table is closed again only if this call opened it, so a caller that
                        ' already holds it open keeps it open. The paste branches below use the
                        ' same rule.
                        Dim wasOpen As Boolean = tbl.IsOpen
                        If Not wasOpen Then tbl.Open()

                        For Each rng As CellRange In tbl.lSelectedCellRanges
                            For Each icell As RowColumnPair In rng
                                tbl(icell).Text = ""
                            Next
                        Next

                        If Not wasOpen Then tbl.Close()
                        Return True

                    End If

                ' With headers selected, Ctrl removes the selected columns. Every other
                ' combination, including Ctrl+Shift, clears only the header text. Rows cannot be
                ' deleted from here.
                Case SelectionDescriptorEnum.ColumnHeader
                    If Control.ModifierKeys = Keys.Control Then
                        Dim cols As New UniqueList(Of Column)
                        For Each rng As ColumnRange In tbl.SelectedColumnRanges
                            For Each cols2 As Column In rng
                                cols.Add(cols2)
                            Next
                        Next

                        If tbl.lColumns.Count - cols.Count < 1 Then
                            returnText = "Must have at least one column."
                            Return False
                        End If
                        RemoveColumnRange(tbl, cols.ToArray)
                        returnMsg = TableMsgEnum.DeleteRowsOrColumns
                        Return True

                    Else
                        Dim wasOpen As Boolean = tbl.IsOpen
                        If Not wasOpen Then tbl.Open()

                        For Each rng As ColumnRange In tbl.lSelectedColumnRanges
                            For Each col As Column In rng
                                col.Text = ""
                            Next
                        Next

                        If Not wasOpen Then tbl.Close()
                        Return True

                    End If


            End Select

            ' With no selection or a name selection, Delete is reported as unhandled.
            Return False

        End Function


        ''' <summary>
        ''' Processes the key message.
        ''' </summary>
        ''' <param name="owner">The owner.</param>
        ''' <param name="tbl">The TBL.</param>
        ''' <param name="m">The message.</param>
        ''' <param name="returnMsg">The return MSG.</param>
        ''' <param name="returnText">The return text.</param>
        ''' <param name="handled">if set to <c>true</c> [handled].</param>
        ''' <returns>Boolean.</returns>
        Public Shared Function ProcessKeyMessage(ByVal owner As IWin32Window,
                                                 ByVal tbl As Table,
                                                 ByVal m As System.Windows.Forms.Message,
                                                 ByRef returnMsg As TableMsgEnum,
                                                 ByRef returnText As String,
                                                 ByRef handled As Boolean) As Boolean

            ' For key messages WParam carries the virtual key code, which maps straight onto Keys.
            Dim msg As WM_MessageEnum = CType(m.Msg, WM_MessageEnum)
            Dim keyCode As Keys = CType(CType(m.WParam, IntPtr), Keys)

            returnMsg = TableMsgEnum.None
            ' Branches that do nothing leave the message unhandled for the caller.
            handled = False '*** default return

            '*************************************************
            '*** KeyDown - only messages for virtual keys
            '*** KeyUp - only messages for virtual keys
            '*** Character - messages for all character keys including control chars
            '*************************************************

            If keyCode = Keys.Escape Then
                '*** ESCAPE --> clear selection or clipboard
                returnMsg = TableMsgEnum.Escape
                ' Escape is tested before the active-item check, so it works with nothing active.
                ' The clipboard is cleared before the selection, so it takes two presses to drop
                ' both. Every later key needs an active item.
                If HasClipboardData(tbl) Then
                    Clipboard.Clear()
                    tbl.isLayoutUpdated = False
                    handled = True
                ElseIf tbl.lSelectionDescriptor <> SelectionDescriptorEnum.None Then
                    tbl.ClearSelection()
                    tbl.isLayoutUpdated = False
                    handled = True
                End If

            ElseIf tbl.ActiveItem Is Nothing Then
                '*** do nothing

            ElseIf IsDirectionKey(keyCode) Then
                '*** direction keys - arrow, home, end, page up, page down
                '*** home = simply return index 0
                '*** end = simply return index Count - 1
                If My.Computer.Keyboard.ShiftKeyDown AndAlso tbl.lSelectionDescriptor = SelectionDescriptorEnum.Cell Then
                    ' Shift+direction extends only the last range, by moving its corner while its
                    ' anchor stays. If the next item is not a cell, the selection is left as it
                    ' is.
                    Dim rng As CellRange = tbl.lSelectedCellRanges.Last
                    Dim nextItem As ITableItem = FindNextItemByDirectionKey(tbl, rng.Corner, keyCode, My.Computer.Keyboard.CtrlKeyDown)
                    If nextItem.ItemType = ItemTypeEnum.Cell Then
                        rng.Corner = DirectCast(nextItem, Cell)
                        tbl.OnSelectionChanged(New System.EventArgs())
                        tbl.ActiveItem = nextItem
                    End If

                ElseIf My.Computer.Keyboard.ShiftKeyDown AndAlso tbl.lSelectionDescriptor = SelectionDescriptorEnum.ColumnHeader Then
                    ' The same applies to a column range. A move that leaves the header row
                    ' changes nothing.
                    Dim colrng As ColumnRange = tbl.lSelectedColumnRanges.Last
                    Dim nextItem As ITableItem = FindNextItemByDirectionKey(tbl, colrng.Corner, keyCode, My.Computer.Keyboard.CtrlKeyDown)
                    If nextItem.ItemType = ItemTypeEnum.ColumnHeader Then
                        colrng.Corner = DirectCast(nextItem, Column)
                        tbl.OnSelectionChanged(New System.EventArgs())
                        tbl.ActiveItem = nextItem
                    End If

                Else
                    ' A direction key without Shift drops the selection and just moves the active
                    ' item.
                    Dim nextItem As ITableItem = FindNextItemByDirectionKey(tbl, tbl.ActiveItem, keyCode, My.Computer.Keyboard.CtrlKeyDown)
                    tbl.ClearSelection(True)
                    tbl.ActiveItem = nextItem

                End If

                returnMsg = TableMsgEnum.DirectionKey
                returnText = ""
                ' This branch returns True directly, while handled stays at the False default set
                ' above.
                Return True

            ElseIf keyCode = Keys.Delete Then
                handled = ProcessDeleteKey(tbl, returnText, returnMsg)

            ElseIf keyCode = Keys.Insert Then
                ' Insert needs exactly Ctrl for columns or Ctrl+Shift for rows. Other combinations
                ' are ignored and left unhandled.
                If Control.ModifierKeys = Keys.Control Then
                    '*** insert columns
                    InsertColumns(tbl)
                    handled = True

                ElseIf Control.ModifierKeys = (Keys.Control Or Keys.Shift) Then
                    '*** insert rows
                    InsertRows(tbl)
                    handled = True

                Else
                    '*** do nothing

                End If

            ElseIf keyCode = Keys.F4 Then
                ' handled is set first, so F4 counts as handled whatever the count does.
                handled = True
                CountCelectedCells(owner, tbl)

            ElseIf keyCode = Keys.F5 OrElse
                    keyCode = Keys.F6 OrElse
                    keyCode = Keys.F7 OrElse
                    keyCode = Keys.F8 Then
                '*** shortcut for in-place command execution
                '*** absolute value, add, multiply, round
                Dim actn As InPlaceActionEnum
                ' The outer condition admits only F5 to F8, so actn is always assigned here.
                Select Case keyCode
                    Case Keys.F5 : actn = InPlaceActionEnum.Abs
                    Case Keys.F6 : actn = InPlaceActionEnum.Add
                    Case Keys.F7 : actn = InPlaceActionEnum.Multiply
                    Case Keys.F8 : actn = InPlaceActionEnum.Round
                End Select

                Dim errs As String = ""
                handled = True

                ' handled stays True even when the action fails. The error is shown here instead
                ' of the key being passed on.
                If Not InPlaceAction(owner, tbl, actn, errs) Then
                    MessageBox.Show(owner, "Error with " & actn.ToString() & ": " & errs,
                                "Error with " & actn.ToString(),
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                End If

            ElseIf keyCode = Keys.F9 Then
                Dim err As String = ""
                handled = True

                If Not DuplicateCellsUI(owner, tbl, err) Then
                    MessageBox.Show(owner, err, "Error duplicating cells",
                                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                End If

            ElseIf keyCode = Keys.F10 Then
                Dim err As String = ""
                handled = True

                If Not EliminateDuplicateRowsUI(owner, tbl, err) Then
                    MessageBox.Show(owner, err, "Error eliminating duplicating rows",
                                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                End If

            ElseIf keyCode = Keys.F11 OrElse keyCode = Keys.F12 Then
                Dim err As String = ""
                handled = True

                ' F11 and F12 share one call, and only F12 passes True.
                If Not AddPreOrSuffixUI(owner, tbl, keyCode = Keys.F12, err) Then
                    MessageBox.Show(owner, err, "Error adding text",
                                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                End If

            ElseIf keyCode = Keys.Return OrElse keyCode = Keys.Enter Then
                ProcessReturnKey(tbl, My.Computer.Keyboard.ShiftKeyDown)
                returnMsg = TableMsgEnum.Return
                returnText = ""
                handled = True

            ElseIf keyCode = Keys.Tab Then
                ProcessTabKey(tbl, My.Computer.Keyboard.ShiftKeyDown)
                returnMsg = TableMsgEnum.Tab
                returnText = ""
                handled = True

            ElseIf My.Computer.Keyboard.CtrlKeyDown Then
                ' CtrlKeyDown is also true with Shift or Alt held, unlike the exact ModifierKeys
                ' tests for Delete and Insert. That is why Ctrl+Shift variants below reach these
                ' branches.
                If keyCode = Keys.C Then
                    '*** copy selection to clipboard
                    returnMsg = TableMsgEnum.CopyClip
                    handled = ProcessCopyClip(tbl, returnText)

                ElseIf keyCode = Keys.E Then
                    Dim exportMsg As String = ""
                    ' Ctrl+E always exports with commas as the delimiter.
                    If Not ExportDataUI(owner, tbl, TableDataDelimiterEnum.Comma, exportMsg) Then
                        MessageBox.Show(owner, "Error exporting data: " & exportMsg,
                                        "Error Exporting Data",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Exclamation)

                    End If
                    handled = True

                ElseIf keyCode = Keys.M Then
                    '*** toggle show formulas
                    Dim cols As List(Of Column) = GetSelectedColumns(tbl)
                    ' All selected columns get the opposite of the first column's setting, so
                    ' mixed columns end up uniform. cols(0) must exist.
                    AssignColumnShowFormulas(tbl, cols.ToArray, Not cols(0).ShowFormulas)
                    handled = True

                ElseIf keyCode = Keys.G Then
                    '*** toggle ignore global default/system variables
                    Dim cols As List(Of Column) = GetSelectedColumns(tbl)
                    ' This toggles the same way, based on the first selected column.
                    AssignColumnsOverrideGlobal(tbl, cols.ToArray, Not cols(0).OverrideGlobalSymbol)
                    handled = True

                ElseIf keyCode = Keys.H Then
                    '*** find and replace
                    handled = True
                    Dim errs As String = ""

                    If Not FindReplace(owner, tbl, errs) Then
                        MessageBox.Show(owner, "Find/replace error: " & errs,
                                        "Find/Replace Error",
                                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If

                ElseIf keyCode = Keys.I Then
                    '*** import data
                    handled = True
                    Dim importMsg As String = ""

                    If Not ImportDataUI(owner, tbl, importMsg) Then
                        MessageBox.Show(owner, "Error importing data: " & importMsg,
                                        "Error Importing Data",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Exclamation)

                    End If

                ElseIf keyCode = Keys.L Then
                    '*** insert columns to left ("L" = left)
                    AddColumnsUI(tbl, Not My.Computer.Keyboard.ShiftKeyDown)
                    handled = True

                ElseIf keyCode = Keys.R Then
                    '*** insert rows
                    AddRowsUI(tbl, Not My.Computer.Keyboard.ShiftKeyDown)
                    handled = True

                ElseIf keyCode = Keys.T Then
                    If My.Computer.Keyboard.ShiftKeyDown Then
                        '*** paste only names
                        returnMsg = TableMsgEnum.PasteClip
                        ' Ctrl+Shift+T pastes with both Names and Values set.
                        Dim flags As PasteFlags = PasteFlags.Names Or PasteFlags.Values
                        handled = ProcessPasteClip(tbl, flags, returnText)
                    Else
                        '*** toggle text column
                        Dim cols As List(Of Column) = GetSelectedColumns(tbl)
                        ' This toggles the same way, based on the first selected column.
                        AssignColumnsIsText(tbl, cols.ToArray, Not cols(0).IsTextColumn)
                        handled = True
                    End If

                ElseIf keyCode = Keys.D OrElse keyCode = Keys.U Then
                    '*** sort
                    If My.Computer.Keyboard.ShiftKeyDown Then
                        ' U passes True and D passes False. Shift limits the sort to the selected
                        ' rows.
                        SortSelectedRows(tbl, keyCode = Keys.U)
                    Else
                        Sort(tbl, keyCode = Keys.U)
                    End If
                    handled = True

                ElseIf keyCode = Keys.V Then
                    '*** paste clipboards
                    '*** normal paste = change everything
                    '*** shift-paste = change values only
                    returnMsg = TableMsgEnum.PasteClip
                    Dim flags As PasteFlags
                    ' Plain Ctrl+V passes the zero flag value. Shift adds Values.
                    If My.Computer.Keyboard.ShiftKeyDown Then flags = flags Or PasteFlags.Values
                    handled = ProcessPasteClip(tbl, flags, returnText)

                ElseIf keyCode = Keys.Y Then
                    '*** redo
                    handled = tbl.lTrackUndo AndAlso tbl.UndoArgs.Redo()

                ElseIf keyCode = Keys.Z Then
                    '*** undo
                    handled = tbl.lTrackUndo AndAlso tbl.UndoArgs.Undo()

                End If

            End If

            Return handled

        End Function

        Private Shared Function ProcessPasteClip(ByVal tbl As Table, ByVal flags As PasteFlags, ByRef returnText As String) As Boolean
            ' A paste needs a selection. Without one, the message is returned and nothing changes.
            If tbl.lSelectionDescriptor = SelectionDescriptorEnum.None Then
                returnText = "Nothing selected to paste data to."
                Return False
            End If

            '*** PASTE CLIPBOARD
            If HasClipboardData() Then
                '*** determine what kind of data is being copied
                Dim fmt As String = GetClipboardFormat()
                ' The cast assumes the clipboard object is a DataObject.
                Dim dtaobj As DataObject = DirectCast(Clipboard.GetDataObject, DataObject)

                '*** paste based on a selection
                '*** cell selection and pasting from another cell click -> paste/replace everything
                '*** column pasting/replacing everything
                '*** column clicked to paste a value (text) -> paste to the column (will preserve column...)
                '*** column show formula - paste (preserve formulas)

                '*** column header selection or cell click -> paste/replace everything
                '*** cell selection -> paste into the cell
                '*** table name or table name selection -> paste into table name

                Select Case tbl.ActiveItem.ItemType

                    Case ItemTypeEnum.Cell
                        '*** only paste Excel, Tables, Table Cells, RangeFunction cells
                        Return PasteCellsFromClipboard(tbl, dtaobj, flags, returnText)

                    Case ItemTypeEnum.ColumnHeader
                        '*** display the input column(s) 1-by-one starting at the active item
                        Dim cdta As String = dtaobj.GetText
                        Dim coltxts() As String = Nothing

                        ' Copied column headers arrive as one tab-separated line.
                        If fmt = "ColumnRangeIndices" Then
                            coltxts = cdta.Split(vbTab)

                        ElseIf fmt = "CellRangeIndices" Then
                            '*** treat as a block of text -- just show the first row of text
                            Dim rowtxts() As String = cdta.Trim(vbCrLf).Split(vbLf)
                            If rowtxts.Length = 0 Then
                                '*** import 1 column name at a time
                                Return ImportDataUI(Application.OpenForms(0),
                                                    tbl, Clipboard.GetText,
                                                    returnText)
                            Else
                                If (flags And PasteFlags.Transpose) <> 0 Then
                                    '*** paste as a column
                                    Dim rows As String() = DirectCast(rowtxts.Clone, String())
                                    ReDim coltxts(rows.Length - 1)
                                    ' In transposed mode, header i takes the first tab field of
                                    ' row i, so a block pastes down as one header per row.
                                    For ic As Integer = 0 To coltxts.Length - 1
                                        Dim cols As String() = rows(ic).Trim(vbCrLf).Split(vbTab)
                                        coltxts(ic) = cols(0)
                                    Next

                                Else
                                    '*** paste as a row, strip trailing carriage return first
                                    Dim cols As String() = rowtxts(0).Trim(vbCrLf).Split(vbTab)
                                    coltxts = cols

                                End If

                            End If

                        End If

                        '*** copy cell text to columns (starting with first active column)
                        Dim wasOpen As Boolean = tbl.IsOpen
                        If Not wasOpen Then tbl.Open()

                        ' Headers are written left to right starting at the active column.
                        Dim currcol As Column = DirectCast(tbl.ActiveItem, Column)
                        ' The table grows so every pasted header has a column. Example: active
                        ' column index 3, 4 texts and 5 columns give 3 + 4 - 5 = 2 new columns, so
                        ' indices 3 to 6 exist.
                        If currcol.lIndex + coltxts.Length > tbl.ColumnCount Then
                            AddNewColumns(tbl, (currcol.lIndex + coltxts.Length) - tbl.ColumnCount)
                        End If

                        For i As Integer = 0 To coltxts.Length - 1
                            tbl.Columns(currcol.Index + i).Text = coltxts(i)
                        Next

                        If Not wasOpen Then tbl.Close()

                    Case ItemTypeEnum.Name
                        Dim wasOpen As Boolean = tbl.IsOpen
                        If Not wasOpen Then tbl.Open()
                        ' The whole clipboard text becomes the table name, line breaks included.
                        tbl.InputStringTableName = Clipboard.GetText
                        If Not wasOpen Then tbl.Close()

                End Select

            Else
                '*** TEXT interpreted as plain values data
                If Clipboard.ContainsText Then
                    ' Text from another source goes through the import dialog.
                    ' Application.OpenForms(0) requires at least one open form.
                    Return ImportDataUI(Application.OpenForms(0),
                                        tbl, Clipboard.GetText,
                                        returnText)
                Else
                    returnText = "No data present on clipboard."
                    Return False
                End If
            End If

            ' Header and name pastes always report success.
            Return True
        End Function

        ''' <summary>
        ''' Processes the <c>Return</c> key.
        ''' </summary>
        ''' <param name="tbl">The table.</param>
        ''' <param name="shiftKeyDown">if set to <c>true</c> [shift key down].</param>
        Private Shared Sub ProcessReturnKey(ByVal tbl As Table, ByVal shiftKeyDown As Boolean)
            Dim item As ITableItem = tbl.ActiveItem

            Select Case tbl.SelectionDescriptor

                Case SelectionDescriptorEnum.Cell
                    Dim cll As Cell = DirectCast(item, Cell)
                    Dim indrow As Integer = cll.RowIndex
                    Dim indcol As Integer = cll.ColumnIndex
                    ' A single selected cell is dropped and the move is table-wide. A multi-cell
                    ' selection is kept and the move stays inside it.
                    If tbl.SelectedCellRanges.IsSingleCellSelected Then
                        tbl.ClearSelection()
                        If My.Computer.Keyboard.ShiftKeyDown Then
                            ' Shift+Enter walks upward, then wraps to the bottom of the previous
                            ' column. From cell (0,0) it goes to the last cell.
                            If indrow - 1 >= 0 Then
                                tbl.ActiveItem = tbl(indrow - 1, indcol)
                            ElseIf indcol - 1 >= 0 Then
                                tbl.ActiveItem = tbl(tbl.RowCount - 1, indcol - 1)
                            Else
                                tbl.ActiveItem = tbl(tbl.RowCount - 1, tbl.ColumnCount - 1)
                            End If
                        Else
                            ' Enter on the bottom row adds a row first, so plain Enter never
                            ' stops. Example: 5 rows with the active cell on row 4 adds row 5,
                            ' then moves there.
                            If indrow + 1 = tbl.RowCount Then
                                AddNewRows(tbl, 1)
                            End If
                            tbl.ActiveItem = tbl(indrow + 1, indcol)
                        End If

                    Else
                        ' Inside a range, Enter moves down each column and then to the top of the
                        ' next column. Past the last cell it jumps to the next range, and Shift
                        ' reverses this.
                        Dim rng = tbl.SelectedCellRanges.GetContainingRange(cll)
                        If shiftKeyDown Then
                            If indrow - 1 >= rng.IndicesUpperLeft.RowIndex Then
                                tbl.ActiveItem = tbl(indrow - 1, indcol)

                            ElseIf indcol - 1 >= rng.IndicesUpperLeft.ColumnIndex Then
                                tbl.ActiveItem = tbl(rng.IndicesLowerRight.RowIndex, indcol - 1)

                            Else
                                rng = tbl.SelectedCellRanges.CycleToPrevious(rng)
                                tbl.ActiveItem = tbl(rng.IndicesLowerRight)

                            End If

                        Else
                            If indrow + 1 <= rng.IndicesLowerRight.RowIndex Then
                                tbl.ActiveItem = tbl(indrow + 1, indcol)

                            ElseIf indcol + 1 <= rng.IndicesLowerRight.ColumnIndex Then
                                tbl.ActiveItem = tbl(rng.IndicesUpperLeft.RowIndex, indcol + 1)

                            Else
                                rng = tbl.SelectedCellRanges.CycleToNext(rng)
                                tbl.ActiveItem = tbl(rng.IndicesUpperLeft)

                            End If

                        End If
                    End If

                Case SelectionDescriptorEnum.ColumnHeader
                    Dim col As Column = DirectCast(item, Column)
                    Dim indcol As Integer = col.Index

                    If shiftKeyDown Then
                        ' Shift+Enter on a header moves to the table itself, and Enter moves to
                        ' row 0 of that column.
                        tbl.ActiveItem = tbl

                    Else
                        tbl.ActiveItem = tbl(0, indcol)

                    End If

                ' From the name, Enter goes to the first header and Shift+Enter to cell (0,0).
                Case SelectionDescriptorEnum.Name
                    If My.Computer.Keyboard.ShiftKeyDown Then
                        tbl.ActiveItem = tbl(0, 0)
                    Else
                        tbl.ActiveItem = tbl.Columns(0)
                    End If

            End Select
        End Sub

        Private Shared Sub ProcessTabKey(ByVal tbl As Table, ByVal shiftKeyDown As Boolean)
            Dim item As ITableItem = tbl.ActiveItem

            Select Case tbl.SelectionDescriptor

                Case SelectionDescriptorEnum.Cell
                    Dim cll As Cell = DirectCast(item, Cell)
                    Dim indrow As Integer = cll.RowIndex
                    Dim indcol As Integer = cll.ColumnIndex
                    ' Tab moves along rows, unlike Enter's columns. Past the last cell it wraps to
                    ' (0,0) and adds no row.
                    If tbl.SelectedCellRanges.IsSingleCellSelected Then
                        tbl.ClearSelection()
                        If My.Computer.Keyboard.ShiftKeyDown Then
                            ' Shift+Tab goes left, then to the end of the previous row. From (0,0)
                            ' it goes to the last cell.
                            If indcol - 1 >= 0 Then
                                tbl.ActiveItem = tbl(indrow, indcol - 1)
                            ElseIf indrow - 1 >= 0 Then
                                tbl.ActiveItem = tbl(indrow - 1, tbl.ColumnCount - 1)
                            Else
                                tbl.ActiveItem = tbl(tbl.RowCount - 1, tbl.ColumnCount - 1)
                            End If

                        Else
                            If indcol + 1 < tbl.ColumnCount Then
                                tbl.ActiveItem = tbl(indrow, indcol + 1)
                            ElseIf indrow + 1 < tbl.RowCount Then
                                tbl.ActiveItem = tbl(indrow + 1, 0)
                            Else
                                tbl.ActiveItem = tbl(0, 0)
                            End If
                        End If

                    Else
                        ' Inside a range, Tab moves across each row and then to the start of the
                        ' next row. At the end it jumps to the next range, and Shift reverses
                        ' this.
                        Dim rng = tbl.SelectedCellRanges.GetContainingRange(cll)
                        If shiftKeyDown Then
                            If indcol - 1 >= rng.IndicesUpperLeft.ColumnIndex Then
                                tbl.ActiveItem = tbl(indrow, indcol - 1)
                            ElseIf indrow - 1 >= rng.IndicesUpperLeft.RowIndex Then
                                tbl.ActiveItem = tbl(indrow - 1, rng.IndicesLowerRight.ColumnIndex)
                            Else '*** first column --> cycle
                                rng = tbl.SelectedCellRanges.CycleToPrevious(rng)
                                tbl.ActiveItem = tbl(rng.IndicesLowerRight)
                            End If
                        Else
                            If indcol + 1 <= rng.IndicesLowerRight.ColumnIndex Then
                                tbl.ActiveItem = tbl(indrow, indcol + 1)
                            ElseIf indrow + 1 <= rng.IndicesLowerRight.RowIndex Then
                                tbl.ActiveItem = tbl(indrow + 1, rng.IndicesUpperLeft.ColumnIndex)
                            Else '*** last column --> cycle
                                rng = tbl.SelectedCellRanges.CycleToNext(rng)
                                tbl.ActiveItem = tbl(rng.IndicesUpperLeft)
                            End If

                        End If
                    End If

                Case SelectionDescriptorEnum.ColumnHeader
                    Dim col As Column = DirectCast(item, Column)
                    Dim indcol As Integer = col.lIndex
                    ' With one header selected, Tab steps across headers. Past the last it goes to
                    ' cell (0,0), and Shift+Tab before the first goes to the last cell.
                    If tbl.SelectedColumnRanges.IsSingleColumnSelected Then
                        tbl.ClearSelection()
                        If My.Computer.Keyboard.ShiftKeyDown Then
                            If indcol - 1 >= 0 Then
                                tbl.ActiveItem = tbl.lColumns(indcol - 1)
                            Else
                                tbl.ActiveItem = tbl(tbl.RowCount - 1, tbl.ColumnCount - 1)
                            End If
                        Else
                            If indcol + 1 < tbl.ColumnCount Then
                                tbl.ActiveItem = tbl.lColumns(indcol + 1)
                            Else
                                tbl.ActiveItem = tbl(0, 0)
                            End If
                        End If

                    Else
                        ' With several header ranges, Tab stays within the current range and then
                        ' cycles to the next or previous range.
                        Dim rng = tbl.SelectedColumnRanges.GetContainingRange(col)
                        If shiftKeyDown Then
                            If indcol - 1 >= rng.IndexLeft Then
                                tbl.ActiveItem = tbl.lColumns(indcol - 1)
                            Else
                                rng = tbl.SelectedColumnRanges.CycleToPrevious(rng)
                                tbl.ActiveItem = tbl.lColumns(rng.IndexRight)
                            End If

                        Else
                            If indcol + 1 <= rng.IndexRight Then
                                tbl.ActiveItem = tbl.lColumns(indcol + 1)
                            Else
                                rng = tbl.SelectedColumnRanges.CycleToNext(rng)
                                tbl.ActiveItem = tbl.lColumns(rng.IndexLeft)
                            End If

                        End If
                    End If

                Case SelectionDescriptorEnum.Name
                    If shiftKeyDown Then
                        tbl.ActiveItem = tbl(0, 0)
                    Else
                        tbl.ActiveItem = tbl.Columns(0)
                    End If

            End Select
        End Sub

#End Region

#Region "Public methods"

#Region "Cell, column, row methods"


#End Region


#End Region

#End Region

#Region "Events"

        '*** raised when item is selected --> selected cell text in editor, columns and rows: colored
        Public Event SelectionChanged As System.EventHandler

#End Region
    End Class

End Namespace
