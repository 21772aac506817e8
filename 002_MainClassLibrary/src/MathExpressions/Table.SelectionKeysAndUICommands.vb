' Handles keyboard commands and selection state for a table. ProcessKeyMessage reads the virtual
' key from a window message and dispatches it to deletion, navigation, clipboard paste, column
' property toggles, sorting, undo and dialog-driven commands, and reports the outcome through the
' ByRef returnMsg, returnText and handled arguments. The selected cell ranges, column ranges,
' selection descriptor, nub and active item are shared by all these handlers. The ActiveItem
' setter and ClearSelection keep that state consistent and raise SelectionChanged. Editing
' commands open the table only when it is closed, change texts, and close it only if they opened
' it.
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

        ''' <summary>
        ''' The item that keyboard commands act on. Setting a cell or column header outside the
        ''' current selection selects it alone; inside the selection only the active item moves.
        ''' Setting the table itself selects the name, and Nothing clears the selection.
        ''' </summary>
        Public Property ActiveItem As ITableItem
            Get
                ' Holds whatever the setter or ClearSelection last stored. While it is Nothing,
                ' ProcessKeyMessage ignores every key except Escape.
                Return lActiveItem
            End Get
            Set(ByVal value As ITableItem)
                ' Nothing is routed to ClearSelection, which resets the ranges, descriptor and
                ' active item and raises SelectionChanged itself, so the setter leaves before
                ' raising its own event.
                If value Is Nothing Then
                    ClearSelection()
                    Exit Property
                End If
                ' Only cells, column headers and the name change the ranges here. Any other item
                ' type skips this Select and becomes active without a range change.
                Select Case value.ItemType
                    Case ItemTypeEnum.Cell
                        ' A cell already inside a selected range keeps the whole multi-range
                        ' selection, so Return and Tab can walk through it. Otherwise the cell
                        ' selection is replaced by a one-cell range. Example: with B2:C3 selected,
                        ' setting C3 keeps B2:C3, while setting E5 leaves only E5 selected.
                        If Not lSelectedCellRanges.Contains(DirectCast(value, Cell)) Then lSelectedCellRanges.ReplaceWith(New CellRange(DirectCast(value, Cell)))
                    Case ItemTypeEnum.ColumnHeader
                        ' Follows the same rule as cells: a header inside a selected column range
                        ' keeps the ranges, and any other header replaces them with a one-column
                        ' range.
                        If Not lSelectedColumnRanges.Contains(DirectCast(value, Column)) Then lSelectedColumnRanges.ReplaceWith(New ColumnRange(DirectCast(value, Column)))
                    Case ItemTypeEnum.Name
                        ' Clears everything without raising the event, because one
                        ' SelectionChanged is raised below once the name is active.
                        ClearSelection(True)
                        lSelectionDescriptor = SelectionDescriptorEnum.Name
                End Select
                ' The ranges above have already changed by this point. With ignoreSelectionRequest
                ' set, only the active item and the event are skipped.
                If ignoreSelectionRequest Then Exit Property
                lActiveItem = value
                OnSelectionChanged(New EventArgs)
            End Set
        End Property

        ''' <summary>
        ''' The cell ranges that Delete, copy, duplicate, count and the Return/Tab walks read and
        ''' modify.
        ''' </summary>
        Public ReadOnly Property SelectedCellRanges As CellRangeSelection
            Get
                Return lSelectedCellRanges
            End Get
        End Property

        ''' <summary>
        ''' The column ranges used when column headers are selected. They are also consulted by
        ''' GetSelectedColumns and GetSelectedItems.
        ''' </summary>
        Public ReadOnly Property SelectedColumnRanges As ColumnRangeSelection
            Get
                Return lSelectedColumnRanges
            End Get
        End Property

        ''' <summary>
        ''' Tells which kind of item the selection holds. Delete, Return, Tab and the Shift-extend
        ''' branches of the direction keys each choose their behaviour from it.
        ''' </summary>
        Public ReadOnly Property SelectionDescriptor As SelectionDescriptorEnum
            Get
                Return lSelectionDescriptor
            End Get
        End Property

        ''' <summary>
        ''' ClearSelection unbinds this nub's BoundRange whenever the selection is dropped.
        ''' </summary>
        Public ReadOnly Property SelectionNub As Nub
            Get
                Return lSelectionNub
            End Get
        End Property

#End Region

#Region "Methods"

#Region "Shared methods"

        ''' <summary>
        ''' Modifiers are read from Control.ModifierKeys at call time. Exactly Ctrl removes the
        ''' touched columns, and exactly Ctrl+Shift removes the touched rows for cell selections.
        ''' Any other state blanks the texts. The function returns False with returnText when a
        ''' removal would leave the table empty. returnMsg changes only when rows or columns are
        ''' removed.
        ''' </summary>
        Private Shared Function ProcessDeleteKey(ByVal tbl As Table, ByRef returnText As String, ByRef returnMsg As TableMsgEnum) As Boolean

            ' Only cell and column header selections have Delete behaviour. A name or empty
            ' selection falls through to the final Return False.
            Select Case tbl.lSelectionDescriptor

                Case SelectionDescriptorEnum.Cell
                    ' ModifierKeys is compared for equality, so combinations such as Ctrl+Alt
                    ' match neither removal branch and end in the clearing branch.
                    If Control.ModifierKeys = Keys.Control Then
                        ' Every column touched by any selected cell is collected. For example, a
                        ' range spanning columns B and C marks both columns for removal.
                        Dim cols As New UniqueList(Of Column)
                        For Each rng As CellRange In tbl.lSelectedCellRanges
                            For Each icell As RowColumnPair In rng
                                cols.Add(tbl.lColumns(icell.ColumnIndex))
                            Next
                        Next

                        ' cols.Count is taken as the number of columns to remove. Example: a table
                        ' of 3 columns with cells selected in all 3 gives 3 - 3 = 0, so nothing is
                        ' removed and the message is returned.
                        If tbl.lColumns.Count - cols.Count < 1 Then
                            returnText = "Must have at least one column."
                            Return False
                        End If
                        RemoveColumnRange(tbl, cols.ToArray)
                        returnMsg = TableMsgEnum.DeleteRowsOrColumns
                        Return True

                    ElseIf Control.ModifierKeys = (Keys.Control Or Keys.Shift) Then
                        ' Same as the column case, but it collects the row of every selected cell.
                        Dim rws As New UniqueList(Of Row)
                        For Each rng As CellRange In tbl.lSelectedCellRanges
                            For Each icell As RowColumnPair In rng
                                rws.Add(tbl.lRows(icell.RowIndex))
                            Next
                        Next
                        ' The same guard applies to rows: at least one row must remain after
                        ' removal.
                        If tbl.lRows.Count - rws.Count < 1 Then
                            returnText = "Must have at least one row."
                            Return False
                        End If
                        RemoveRowRange(tbl, rws.ToArray)
                        returnMsg = TableMsgEnum.DeleteRowsOrColumns
                        Return True

                    Else
                        ' The table is opened only if it was closed, and closed only here if it
                        ' was opened here. A caller that already holds it open keeps it open after
                        ' the cells change.
                        Dim wasOpen As Boolean = tbl.IsOpen
                        If Not wasOpen Then tbl.Open()

                        For Each rng As CellRange In tbl.lSelectedCellRanges
                            For Each icell As RowColumnPair In rng
                                ' Every cell in every selected range gets empty text. The rows and
                                ' columns themselves stay in place.
                                tbl(icell).Text = ""
                            Next
                        Next

                        If Not wasOpen Then tbl.Close()
                        Return True

                    End If

                Case SelectionDescriptorEnum.ColumnHeader
                    ' For column header selections, exactly Ctrl removes the selected columns. Any
                    ' other modifier state blanks the header texts. There is no row removal in
                    ' this case.
                    If Control.ModifierKeys = Keys.Control Then
                        Dim cols As New UniqueList(Of Column)
                        For Each rng As ColumnRange In tbl.SelectedColumnRanges
                            For Each cols2 As Column In rng
                                cols.Add(cols2)
                            Next
                        Next

                        ' This is the same guard as for cells: the removal is refused when it
                        ' would take every column.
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
                                ' Only each column's own Text is cleared. The loop does not visit
                                ' the column's cells.
                                col.Text = ""
                            Next
                        Next

                        If Not wasOpen Then tbl.Close()
                        Return True

                    End If


            End Select

            ' Reached for selection kinds without Delete behaviour. ProcessKeyMessage then leaves
            ' handled False.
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

            Dim msg As WM_MessageEnum = CType(m.Msg, WM_MessageEnum)
            ' For key messages WParam carries the virtual key code, so it is cast straight to
            ' Keys. Modifier state is read separately, from Control.ModifierKeys and
            ' My.Computer.Keyboard, at the moment of handling.
            Dim keyCode As Keys = CType(CType(m.WParam, IntPtr), Keys)

            ' By default no table message is set and the key is not handled. Each branch
            ' overwrites only what it sets, so a key with no branch returns False.
            returnMsg = TableMsgEnum.None
            handled = False '*** default return

            '*************************************************
            '*** KeyDown - only messages for virtual keys
            '*** KeyUp - only messages for virtual keys
            '*** Character - messages for all character keys including control chars
            '*************************************************

            If keyCode = Keys.Escape Then
                '*** ESCAPE --> clear selection or clipboard
                returnMsg = TableMsgEnum.Escape
                ' Escape first drops pending clipboard data. Only when there is none does it clear
                ' the selection, so two presses clear both. returnMsg is Escape even when neither
                ' applies and handled stays False.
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
                    ' Shift with a cell selection extends the most recently added range by moving
                    ' its Corner. The search starts from that corner, not from the active item,
                    ' and the Ctrl state is passed along.
                    Dim rng As CellRange = tbl.lSelectedCellRanges.Last
                    Dim nextItem As ITableItem = FindNextItemByDirectionKey(tbl, rng.Corner, keyCode, My.Computer.Keyboard.CtrlKeyDown)
                    ' When the next item is not a cell, the move is dropped and the selection
                    ' stays as it was.
                    If nextItem.ItemType = ItemTypeEnum.Cell Then
                        rng.Corner = DirectCast(nextItem, Cell)
                        ' Corner is moved before ActiveItem is assigned, so the setter's Contains
                        ' check already sees the enlarged range.
                        tbl.OnSelectionChanged(New System.EventArgs())
                        tbl.ActiveItem = nextItem
                    End If

                ElseIf My.Computer.Keyboard.ShiftKeyDown AndAlso tbl.lSelectionDescriptor = SelectionDescriptorEnum.ColumnHeader Then
                    ' For column header selections, Shift works the same way: the last column
                    ' range's Corner moves, but only when the next item is another column header.
                    Dim colrng As ColumnRange = tbl.lSelectedColumnRanges.Last
                    Dim nextItem As ITableItem = FindNextItemByDirectionKey(tbl, colrng.Corner, keyCode, My.Computer.Keyboard.CtrlKeyDown)
                    If nextItem.ItemType = ItemTypeEnum.ColumnHeader Then
                        colrng.Corner = DirectCast(nextItem, Column)
                        tbl.OnSelectionChanged(New System.EventArgs())
                        tbl.ActiveItem = nextItem
                    End If

                Else
                    ' Without Shift, the next item is found from the active item. The selection is
                    ' then cleared silently, and the setter selects the new item alone and raises
                    ' a single SelectionChanged.
                    Dim nextItem As ITableItem = FindNextItemByDirectionKey(tbl, tbl.ActiveItem, keyCode, My.Computer.Keyboard.CtrlKeyDown)
                    tbl.ClearSelection(True)
                    tbl.ActiveItem = nextItem

                End If

                ' Direction keys return True directly while handled stays False. A caller that
                ' reads the return value sees them as consumed.
                returnMsg = TableMsgEnum.DirectionKey
                returnText = ""
                Return True

            ElseIf keyCode = Keys.Delete Then
                ' handled takes the result of ProcessDeleteKey. When it is False, returnText may
                ' hold the reason a row or column removal was refused.
                handled = ProcessDeleteKey(tbl, returnText, returnMsg)

            ElseIf keyCode = Keys.Insert Then
                ' Ctrl+Insert inserts columns and Ctrl+Shift+Insert inserts rows. Plain Insert, or
                ' any other modifier state, leaves handled False.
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
                ' F4 shows the selected and non-blank cell counts in a message box. The key is
                ' marked handled before the box opens.
                handled = True
                CountCelectedCells(owner, tbl)

            ElseIf keyCode = Keys.F5 OrElse
                    keyCode = Keys.F6 OrElse
                    keyCode = Keys.F7 OrElse
                    keyCode = Keys.F8 Then
                '*** shortcut for in-place command execution
                '*** absolute value, add, multiply, round
                Dim actn As InPlaceActionEnum
                ' F5 to F8 map to Abs, Add, Multiply and Round. actn is always assigned, since the
                ' enclosing branch admits only these four keys.
                Select Case keyCode
                    Case Keys.F5 : actn = InPlaceActionEnum.Abs
                    Case Keys.F6 : actn = InPlaceActionEnum.Add
                    Case Keys.F7 : actn = InPlaceActionEnum.Multiply
                    Case Keys.F8 : actn = InPlaceActionEnum.Round
                End Select

                Dim errs As String = ""
                handled = True

                ' A failure shows errs in a message box. handled is already True, so the key
                ' counts as consumed either way.
                If Not InPlaceAction(owner, tbl, actn, errs) Then
                    MessageBox.Show(owner, "Error with " & actn.ToString() & ": " & errs,
                                "Error with " & actn.ToString(),
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                End If

            ElseIf keyCode = Keys.F9 Then
                Dim err As String = ""
                handled = True

                ' F9 duplicates the selected block of cells. A refusal, such as several ranges
                ' being selected, shows err.
                If Not DuplicateCellsUI(owner, tbl, err) Then
                    MessageBox.Show(owner, err, "Error duplicating cells",
                                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                End If

            ElseIf keyCode = Keys.F10 Then
                Dim err As String = ""
                handled = True

                ' F10 removes repeated rows. The message box appears only when
                ' EliminateDuplicateRowsUI returns False.
                If Not EliminateDuplicateRowsUI(owner, tbl, err) Then
                    MessageBox.Show(owner, err, "Error eliminating duplicating rows",
                                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                End If

            ElseIf keyCode = Keys.F11 OrElse keyCode = Keys.F12 Then
                Dim err As String = ""
                handled = True

                ' The Boolean is True only for F12, so F11 adds a prefix and F12 adds a suffix to
                ' every selected item.
                If Not AddPreOrSuffixUI(owner, tbl, keyCode = Keys.F12, err) Then
                    MessageBox.Show(owner, err, "Error adding text",
                                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                End If

            ElseIf keyCode = Keys.Return OrElse keyCode = Keys.Enter Then
                ' Return and Tab move the active item through the selection. Shift reverses the
                ' direction, and both keys clear returnText.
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
                ' Ctrl shortcuts are tested last. Ctrl with Escape, a direction key, Delete,
                ' Insert, Return or Tab is therefore handled by the branches above.
                If keyCode = Keys.C Then
                    '*** copy selection to clipboard
                    returnMsg = TableMsgEnum.CopyClip
                    ' Ctrl+C sets returnMsg to CopyClip. ProcessCopyClip decides handled and fills
                    ' returnText.
                    handled = ProcessCopyClip(tbl, returnText)

                ElseIf keyCode = Keys.E Then
                    Dim exportMsg As String = ""
                    ' Ctrl+E always exports comma-delimited text. Errors are shown, and the key is
                    ' marked handled even after a failure.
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
                    ' Every selected column gets the opposite of the first column's ShowFormulas,
                    ' so mixed columns become uniform. Example: if the first shows formulas and
                    ' the second does not, both stop showing them. cols(0) exists whenever the
                    ' table has a column, because GetSelectedColumns falls back to all columns.
                    AssignColumnShowFormulas(tbl, cols.ToArray, Not cols(0).ShowFormulas)
                    handled = True

                ElseIf keyCode = Keys.G Then
                    '*** toggle ignore global default/system variables
                    Dim cols As List(Of Column) = GetSelectedColumns(tbl)
                    ' Toggles OverrideGlobalSymbol for the selected columns. As with Ctrl+M, the
                    ' new value is the opposite of the first selected column's value.
                    AssignColumnsOverrideGlobal(tbl, cols.ToArray, Not cols(0).OverrideGlobalSymbol)
                    handled = True

                ElseIf keyCode = Keys.H Then
                    '*** find and replace
                    handled = True
                    Dim errs As String = ""

                    ' Ctrl+H opens find and replace. Errors are shown in a message box.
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
                    ' Ctrl+L inserts columns to the left of the active span and Ctrl+Shift+L to
                    ' the right, one column per column the span covers.
                    handled = True

                ElseIf keyCode = Keys.R Then
                    '*** insert rows
                    AddRowsUI(tbl, Not My.Computer.Keyboard.ShiftKeyDown)
                    ' Ctrl+R inserts rows above the active span and Ctrl+Shift+R below it, one row
                    ' per row the span covers.
                    handled = True

                ElseIf keyCode = Keys.T Then
                    ' Ctrl+Shift+T pastes with the Names and Values flags. Plain Ctrl+T toggles
                    ' IsTextColumn from the first selected column's value, like Ctrl+M.
                    If My.Computer.Keyboard.ShiftKeyDown Then
                        '*** paste only names
                        returnMsg = TableMsgEnum.PasteClip
                        Dim flags As PasteFlags = PasteFlags.Names Or PasteFlags.Values
                        handled = ProcessPasteClip(tbl, flags, returnText)
                    Else
                        '*** toggle text column
                        Dim cols As List(Of Column) = GetSelectedColumns(tbl)
                        AssignColumnsIsText(tbl, cols.ToArray, Not cols(0).IsTextColumn)
                        handled = True
                    End If

                ElseIf keyCode = Keys.D OrElse keyCode = Keys.U Then
                    '*** sort
                    If My.Computer.Keyboard.ShiftKeyDown Then
                        ' Ctrl+U passes True and Ctrl+D passes False. Holding Shift limits the
                        ' sort to the selected rows.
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
                    ' Plain Ctrl+V passes no flag. Shift adds Values, which the comments above
                    ' describe as changing values only.
                    Dim flags As PasteFlags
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

            ' Every branch except the direction keys returns through here. For Ctrl+Y and Ctrl+Z,
            ' handled is False when undo tracking is off, because AndAlso then skips Redo and
            ' Undo.
            Return handled

        End Function

        ''' <summary>
        ''' Chooses where clipboard content goes from the active item's type: cells, column headers
        ''' or the table name. Plain text that is not in one of the table's own formats goes to
        ''' ImportDataUI. Returns False with returnText when nothing is selected or the clipboard is
        ''' empty.
        ''' </summary>
        Private Shared Function ProcessPasteClip(ByVal tbl As Table, ByVal flags As PasteFlags, ByRef returnText As String) As Boolean
            ' A selection is required before anything is read from the clipboard.
            If tbl.lSelectionDescriptor = SelectionDescriptorEnum.None Then
                returnText = "Nothing selected to paste data to."
                Return False
            End If

            '*** PASTE CLIPBOARD
            If HasClipboardData() Then
                '*** determine what kind of data is being copied
                Dim fmt As String = GetClipboardFormat()
                ' The clipboard's data object is passed to the cell paste. GetClipboardFormat
                ' names the table's own copy format, which is compared below as a string.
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

                    ' Cell targets are delegated entirely to PasteCellsFromClipboard, which uses
                    ' the flags and returns its own result.
                    Case ItemTypeEnum.Cell
                        '*** only paste Excel, Tables, Table Cells, RangeFunction cells
                        Return PasteCellsFromClipboard(tbl, dtaobj, flags, returnText)

                    Case ItemTypeEnum.ColumnHeader
                        '*** display the input column(s) 1-by-one starting at the active item
                        Dim cdta As String = dtaobj.GetText
                        Dim coltxts() As String = Nothing

                        ' A column-range copy is one tab-separated line of header texts, and each
                        ' field becomes one column's text.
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
                                ' With Transpose set, the first field of each line becomes a
                                ' header. Without it, the fields of the first line do. Example:
                                ' "a<tab>b" over "c<tab>d" gives a and c when transposed, and a
                                ' and b otherwise.
                                If (flags And PasteFlags.Transpose) <> 0 Then
                                    '*** paste as a column
                                    Dim rows As String() = DirectCast(rowtxts.Clone, String())
                                    ReDim coltxts(rows.Length - 1)
                                    For ic As Integer = 0 To coltxts.Length - 1
                                        ' Trimming each line removes a carriage return left over
                                        ' from splitting CR/LF text on line feeds alone.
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
                        ' Same open-if-closed pattern, so the header texts are set while the table
                        ' is open.
                        If Not wasOpen Then tbl.Open()

                        Dim currcol As Column = DirectCast(tbl.ActiveItem, Column)
                        ' Missing columns are appended first. Example: active column index 3, 4
                        ' texts, 5 columns gives 3 + 4 = 7 > 5, so 2 columns are added and the
                        ' texts land in columns 3 to 6.
                        If currcol.lIndex + coltxts.Length > tbl.ColumnCount Then
                            AddNewColumns(tbl, (currcol.lIndex + coltxts.Length) - tbl.ColumnCount)
                        End If

                        For i As Integer = 0 To coltxts.Length - 1
                            tbl.Columns(currcol.Index + i).Text = coltxts(i)
                        Next

                        If Not wasOpen Then tbl.Close()

                    ' With the table name active, the whole clipboard text becomes the table name.
                    Case ItemTypeEnum.Name
                        Dim wasOpen As Boolean = tbl.IsOpen
                        If Not wasOpen Then tbl.Open()
                        tbl.InputStringTableName = Clipboard.GetText
                        If Not wasOpen Then tbl.Close()

                End Select

            Else
                '*** TEXT interpreted as plain values data
                If Clipboard.ContainsText Then
                    Return ImportDataUI(Application.OpenForms(0),
                                        tbl, Clipboard.GetText,
                                        returnText)
                Else
                    returnText = "No data present on clipboard."
                    Return False
                End If
            End If

            ' The column header and name paths end here and report success.
            Return True
        End Function

        ''' <summary>
        ''' Processes the <c>Return</c> key.
        ''' </summary>
        ''' <param name="tbl">The table.</param>
        ''' <param name="shiftKeyDown">if set to <c>true</c> [shift key down].</param>
        Private Shared Sub ProcessReturnKey(ByVal tbl As Table, ByVal shiftKeyDown As Boolean)
            ' With a cell range selected, Return walks down each column and then to the next
            ' column, moving on to the next range when it reaches the end. Shift walks the
            ' opposite way. Column headers go to their first cell, and the name goes to the first
            ' column header.
            Dim item As ITableItem = tbl.ActiveItem

            Select Case tbl.SelectionDescriptor

                Case SelectionDescriptorEnum.Cell
                    Dim cll As Cell = DirectCast(item, Cell)
                    Dim indrow As Integer = cll.RowIndex
                    Dim indcol As Integer = cll.ColumnIndex
                    ' For a single cell, the selection is cleared first, so the setter selects the
                    ' destination cell alone.
                    If tbl.SelectedCellRanges.IsSingleCellSelected Then
                        tbl.ClearSelection()
                        ' Shift moves up. From the top row it goes to the bottom of the previous
                        ' column, and from the top-left cell it goes to the bottom-right cell.
                        If My.Computer.Keyboard.ShiftKeyDown Then
                            If indrow - 1 >= 0 Then
                                tbl.ActiveItem = tbl(indrow - 1, indcol)
                            ElseIf indcol - 1 >= 0 Then
                                tbl.ActiveItem = tbl(tbl.RowCount - 1, indcol - 1)
                            Else
                                tbl.ActiveItem = tbl(tbl.RowCount - 1, tbl.ColumnCount - 1)
                            End If
                        Else
                            ' Return on the last row appends a row, so the cell below always
                            ' exists. Example: RowCount 5 at row 4 adds row 5 and moves there.
                            If indrow + 1 = tbl.RowCount Then
                                AddNewRows(tbl, 1)
                            End If
                            tbl.ActiveItem = tbl(indrow + 1, indcol)
                        End If

                    Else
                        ' Within a multi-cell selection the walk stays inside the range holding
                        ' the active cell. Example: range rows 2 to 4, columns 1 to 2, with the
                        ' active cell at (4,1): the next cell is (2,2). From (4,2), CycleToNext
                        ' moves to the next range's upper-left cell.
                        Dim rng = tbl.SelectedCellRanges.GetContainingRange(cll)
                        If shiftKeyDown Then
                            ' Shift mirrors the walk. It moves up the column, then to the bottom
                            ' of the column on its left, and finally to the lower-right cell of
                            ' the previous range.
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

                ' Return on a column header moves into that column's first cell. Shift moves up to
                ' the table name.
                Case SelectionDescriptorEnum.ColumnHeader
                    Dim col As Column = DirectCast(item, Column)
                    Dim indcol As Integer = col.Index

                    If shiftKeyDown Then
                        tbl.ActiveItem = tbl

                    Else
                        tbl.ActiveItem = tbl(0, indcol)

                    End If

                ' On the name, Return goes to the first column header and Shift wraps to cell
                ' (0,0).
                Case SelectionDescriptorEnum.Name
                    If My.Computer.Keyboard.ShiftKeyDown Then
                        tbl.ActiveItem = tbl(0, 0)
                    Else
                        tbl.ActiveItem = tbl.Columns(0)
                    End If

            End Select
        End Sub

        ''' <summary>
        ''' Tab moves row by row instead of column by column. Cells move right and then to the next
        ''' row, header columns move to the next header, and the walk cycles between selected
        ''' ranges. Shift reverses every direction. On the name, Tab goes to the first column header
        ''' and Shift goes to cell (0,0).
        ''' </summary>
        Private Shared Sub ProcessTabKey(ByVal tbl As Table, ByVal shiftKeyDown As Boolean)
            Dim item As ITableItem = tbl.ActiveItem

            Select Case tbl.SelectionDescriptor

                Case SelectionDescriptorEnum.Cell
                    Dim cll As Cell = DirectCast(item, Cell)
                    Dim indrow As Integer = cll.RowIndex
                    Dim indcol As Integer = cll.ColumnIndex
                    ' For a single cell: move right, then to the start of the next row, and from
                    ' the last cell wrap to (0,0). Example: with 3 columns, (1,2) goes to (2,0).
                    If tbl.SelectedCellRanges.IsSingleCellSelected Then
                        tbl.ClearSelection()
                        ' Shift moves left, then to the end of the previous row, and from (0,0)
                        ' wraps to the bottom-right cell.
                        If My.Computer.Keyboard.ShiftKeyDown Then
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
                        ' Inside a range the walk is row by row. Example: range rows 2 to 3,
                        ' columns 1 to 3, with the active cell at (2,3): the next cell is (3,1).
                        ' After the last cell, the walk continues at the next range's upper-left
                        ' cell.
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

                ' A single selected header moves to the neighbouring header. Past the last column
                ' it goes to cell (0,0), and Shift before the first column goes to the
                ' bottom-right cell.
                Case SelectionDescriptorEnum.ColumnHeader
                    Dim col As Column = DirectCast(item, Column)
                    Dim indcol As Integer = col.lIndex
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
                        ' Within a column range the active header moves one column. Past either
                        ' end, the walk cycles to the adjacent range, entering at its left column
                        ' forward or its right column backward.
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

        ''' <summary>
        ''' Drops every selected range, the nub binding and the active item. SelectionChanged is
        ''' raised unless suppressSelectionChanged is set, as when a new item is selected next.
        ''' </summary>
        Public Sub ClearSelection(Optional ByVal suppressSelectionChanged As Boolean = False)
            ' Empties both range collections, unbinds the nub and resets the descriptor and active
            ' item.
            lSelectedCellRanges.Clear()
            lSelectedColumnRanges.Clear()
            lSelectionNub.BoundRange = Nothing
            lSelectionDescriptor = SelectionDescriptorEnum.None
            ' The field is cleared directly because the ActiveItem setter calls ClearSelection for
            ' Nothing, so going through the setter would loop back here.
            lActiveItem = Nothing
            If Not suppressSelectionChanged Then OnSelectionChanged(New EventArgs)
        End Sub

        ''' <summary>
        ''' Every SelectionChanged raised in this code passes through this method, so a derived
        ''' table can react to selection changes by overriding it.
        ''' </summary>
        Protected Overridable Sub OnSelectionChanged(ByVal e As EventArgs)
            RaiseEvent SelectionChanged(Me, e)
        End Sub

#Region "Cell, column, row methods"

        ''' <summary>
        ''' Inserts as many columns as the selection around the active item spans, to its left or
        ''' right. Without an active cell or column one column is appended.
        ''' </summary>
        Public Shared Sub AddColumnsUI(ByVal tbl As Table, ByVal toLeft As Boolean)
            ' The inserted count equals the span width. Example: an active cell in a range over
            ' columns 2 to 4 inserts 3 columns at index 2 to the left, or at index 5 to the right.
            Dim left, right As Integer
            If Not GetActiveSpan(tbl, False, left, right) Then
                AddNewColumns(tbl, 1)
            ElseIf toLeft Then
                InsertNewColumns(tbl, left, right - left + 1)
            Else
                InsertNewColumns(tbl, right + 1, right - left + 1)
            End If
        End Sub

        ''' <summary>
        ''' Inserts as many rows as the selection around the active cell spans, above or below it.
        ''' Without an active cell one row is appended.
        ''' </summary>
        Public Shared Sub AddRowsUI(ByVal tbl As Table, ByVal above As Boolean)
            Dim top, bottom As Integer
            ' With a column header active, GetActiveSpan returns False for rows, so a single row
            ' is appended at the end.
            If Not GetActiveSpan(tbl, True, top, bottom) Then
                AddNewRows(tbl, 1)
            ElseIf above Then
                InsertNewRows(tbl, top, bottom - top + 1)
            Else
                InsertNewRows(tbl, bottom + 1, bottom - top + 1)
            End If
        End Sub

        ''' <summary>
        ''' The first and last row (or column) index of the selected range holding the active item.
        ''' </summary>
        Private Shared Function GetActiveSpan(ByVal tbl As Table, ByVal rows As Boolean, ByRef first As Integer, ByRef last As Integer) As Boolean
            ' Works from the range containing the active item. With no active item, or with the
            ' name active, there is no span and the function returns False.
            If tbl.lActiveItem Is Nothing Then Return False
            Select Case tbl.lActiveItem.ItemType
                Case ItemTypeEnum.Cell
                    Dim c As Cell = DirectCast(tbl.lActiveItem, Cell)
                    Dim rng As CellRange = tbl.lSelectedCellRanges.GetContainingRange(c)
                    ' An active cell outside every selected range gives a span of that cell alone,
                    ' so first equals last.
                    If rng Is Nothing Then rng = New CellRange(c)
                    If rows Then
                        first = rng.IndicesUpperLeft.RowIndex : last = rng.IndicesLowerRight.RowIndex
                    Else
                        first = rng.IndicesUpperLeft.ColumnIndex : last = rng.IndicesLowerRight.ColumnIndex
                    End If
                    Return True
                Case ItemTypeEnum.ColumnHeader
                    ' Column headers have no row span, so asking for rows fails.
                    If rows Then Return False
                    Dim col As Column = DirectCast(tbl.lActiveItem, Column)
                    Dim rng As ColumnRange = tbl.lSelectedColumnRanges.GetContainingRange(col)
                    If rng Is Nothing Then rng = New ColumnRange(col)
                    first = rng.IndexLeft : last = rng.IndexRight
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Asks for a text and adds it before (or, with isSuffix, after) the text of every selected
        ''' cell and column header.
        ''' </summary>
        Public Shared Function AddPreOrSuffixUI(ByVal owner As IWin32Window, ByVal tbl As Table, ByVal isSuffix As Boolean, ByRef errorMsg As String) As Boolean
            If tbl.lSelectedCellRanges.Count = 0 AndAlso tbl.lSelectedColumnRanges.Count = 0 Then
                errorMsg = "No cells or columns selected."
                Return False
            End If
            Dim word As String = If(isSuffix, "suffix", "prefix")
            Dim inp As New InputBox
            ' Cancelling the dialog returns True, so the caller shows no error box.
            If inp.ShowDialog(owner, "Enter the " & word & " to add to the selected items:", "", "Add " & word) <> DialogResult.OK Then Return True
            Dim wasOpen As Boolean = tbl.IsOpen
            If Not wasOpen Then tbl.Open()
            ' Each selected cell and header text gets the response added. Example: the prefix "x"
            ' turns "5" into "x5".
            For Each item As ITableItem In GetSelectedItems(tbl)
                If isSuffix Then item.Text = item.Text & inp.Response Else item.Text = inp.Response & item.Text
            Next
            If Not wasOpen Then tbl.Close()
            Return True
        End Function

        ''' <summary>
        ''' Collects the cells of every selected range first and then the columns of every selected
        ''' column range, each group in range order.
        ''' </summary>
        Private Shared Function GetSelectedItems(ByVal tbl As Table) As List(Of ITableItem)
            Dim items As New List(Of ITableItem)
            For Each rng As CellRange In tbl.lSelectedCellRanges
                For Each rcp As RowColumnPair In rng
                    items.Add(tbl(rcp), True)
                Next
            Next
            For Each rng As ColumnRange In tbl.lSelectedColumnRanges
                For Each col As Column In rng
                    items.Add(col, True)
                Next
            Next
            Return items
        End Function

        ''' <summary>
        ''' Sets the property of each column, opening the table if needed and recording undo.
        ''' </summary>
        Private Shared Sub AssignColumnsProperty(ByVal tbl As Table, ByVal cols() As Column, ByVal propertyName As String, ByVal value As Boolean)
            Dim wasOpen As Boolean = tbl.IsOpen
            If Not wasOpen Then tbl.Open()
            For Each col As Column In cols
                ' The old value is recorded for undo before the new one is set. propertyName must
                ' name a Boolean property of Column, since it is read and written by reflection.
                If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordColSettingChanged(tbl, col.Index, propertyName, Reflection.GetPropertyValue(col, propertyName)))
                Reflection.SetPropertyValue(col, propertyName, value)
            Next
            If Not wasOpen Then tbl.Close()
            ' Layout is invalidated after the table is closed, because the changed flags can
            ' affect how columns are shown.
            tbl.InvalidateLayout()
        End Sub

        Public Shared Sub AssignColumnShowFormulas(ByVal tbl As Table, ByVal cols() As Column, ByVal value As Boolean)
            ' The three public assign methods differ only in the Column property name they pass to
            ' AssignColumnsProperty.
            AssignColumnsProperty(tbl, cols, "ShowFormulas", value)
        End Sub

        Public Shared Sub AssignColumnsIsText(ByVal tbl As Table, ByVal cols() As Column, ByVal value As Boolean)
            AssignColumnsProperty(tbl, cols, "IsTextColumn", value)
        End Sub

        Public Shared Sub AssignColumnsOverrideGlobal(ByVal tbl As Table, ByVal cols() As Column, ByVal value As Boolean)
            AssignColumnsProperty(tbl, cols, "OverrideGlobalSymbol", value)
        End Sub

        ''' <summary>
        ''' Shows how many cells are selected and how many of them are not blank.
        ''' </summary>
        Public Shared Sub CountCelectedCells(ByVal owner As IWin32Window, ByVal tbl As Table)
            ' Counts every position in every selected range and, among them, those whose cell is
            ' not blank, then shows both numbers.
            Dim count, filled As Integer
            For Each rng As CellRange In tbl.lSelectedCellRanges
                For Each rcp As RowColumnPair In rng
                    count += 1
                    If Not tbl(rcp).IsBlank Then filled += 1
                Next
            Next
            MessageBox.Show(owner, count.ToString & " cells selected, " & filled.ToString & " not blank.", "Selected Cells",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

        ''' <summary>
        ''' Asks for a number of copies and inserts that many copies of the selected block of cells
        ''' right below it.
        ''' </summary>
        Public Shared Function DuplicateCellsUI(ByVal owner As IWin32Window, ByVal tbl As Table, ByRef errorMsg As String) As Boolean
            ' Exactly one cell range must be selected. Cancelling the count dialog returns True.
            If tbl.lSelectedCellRanges.Count <> 1 Then
                errorMsg = "Select a single range of cells to duplicate."
                Return False
            End If
            Dim inp As New InputBox
            If inp.ShowDialog(owner, "How many copies?", "1", "Duplicate Cells", InputBox.ValidationEnum.IntegerMin, 1, 0, Nothing) <> DialogResult.OK Then Return True
            Dim rng As CellRange = tbl.lSelectedCellRanges(0)
            Dim top As Integer = rng.IndicesUpperLeft.RowIndex, left As Integer = rng.IndicesUpperLeft.ColumnIndex
            ' The block's texts are copied before rows are inserted, because the insertion shifts
            ' the rows below the block.
            Dim texts(rng.RowCount - 1, rng.ColumnCount - 1) As String
            For Each rcp As RowColumnPair In rng
                texts(rcp.RowIndex - top, rcp.ColumnIndex - left) = tbl(rcp).Text
            Next
            Dim wasOpen As Boolean = tbl.IsOpen
            If Not wasOpen Then tbl.Open()
            Dim copies As Integer = CInt(inp.Number)
            ' Example: a block on rows 2 and 3 (RowCount 2) with 3 copies inserts 6 rows at row 4.
            InsertNewRows(tbl, top + rng.RowCount, copies * rng.RowCount)
            ' i runs from RowCount to (copies + 1) * RowCount - 1, so the targets are rows 4 to 9
            ' in the example, each filled from source row i Mod RowCount.
            For i As Integer = rng.RowCount To (copies + 1) * rng.RowCount - 1
                For j As Integer = 0 To rng.ColumnCount - 1
                    tbl(top + i, left + j).Text = texts(i Mod rng.RowCount, j)
                Next
            Next
            If Not wasOpen Then tbl.Close()
            Return True
        End Function

        ''' <summary>
        ''' Removes, after confirmation, every row whose cell texts repeat an earlier row. Only the
        ''' selected rows are compared when cells are selected.
        ''' </summary>
        Public Shared Function EliminateDuplicateRowsUI(ByVal owner As IWin32Window, ByVal tbl As Table, ByRef errorMsg As String) As Boolean
            ' Only the rows of selected cells are compared. With no cells selected, every row is
            ' compared.
            Dim rows As New UniqueList(Of Row)
            For Each rng As CellRange In tbl.lSelectedCellRanges
                For Each rcp As RowColumnPair In rng
                    rows.Add(tbl.lRows(rcp.RowIndex))
                Next
            Next
            If rows.Count = 0 Then rows.AddRange(tbl.lRows)
            Dim seen As New List(Of String), duplicates As New List(Of Row)
            For Each rw As Row In rows
                ' A row's key is its cell texts joined with tabs, so two rows match only when
                ' every cell text matches.
                Dim key As String = String.Join(vbTab, rw.lCells.ConvertAll(Function(c) c.Text))
                ' The first occurrence is kept and later matches are marked. Example: rows "a,1",
                ' "b,2", "a,1" mark only the third.
                If seen.Contains(key) Then duplicates.Add(rw) Else seen.Add(key)
            Next
            If duplicates.Count = 0 Then
                MessageBox.Show(owner, "No duplicate rows found.", "Eliminate Duplicate Rows", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf MessageBox.Show(owner, "Remove " & duplicates.Count.ToString & " duplicate row(s)?", "Eliminate Duplicate Rows",
                                   MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
                ' Rows are removed only after the user confirms with OK.
                RemoveRowRange(tbl, duplicates.ToArray)
            End If
            Return True
        End Function

        ''' <summary>
        ''' The column header texts on the first line, then one line of cell values (unformatted) per
        ''' row, each separated by the delimiter: the layout ImportData reads with a column header
        ''' active.
        ''' </summary>
        Public Shared Function ExportData(ByVal tbl As Table, ByVal delimiter As TableDataDelimiterEnum) As String
            ' GetDelimeter turns the enum into the separator text placed between fields.
            Dim d As String = GetDelimeter(delimiter)
            Dim sb As New System.Text.StringBuilder
            sb.Append(String.Join(d, tbl.lColumns.ConvertAll(Function(col) col.Text)))
            For Each rw As Row In tbl.lRows
                ' Rows follow the header line, separated by line feeds. Blank cells give empty
                ' fields, and other cells give their GeneralValue's ToString. Example: headers x
                ' and y with a row of 1 and a blank cell gives "x,y", then "1,".
                sb.Append(vbLf).Append(String.Join(d, rw.lCells.ConvertAll(Function(c) If(c.IsBlank, "", CType(c.Value, GeneralValue).Clone.ToString))))
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Writes ExportData to a file chosen by the user. Cancelling returns True.
        ''' </summary>
        Public Shared Function ExportDataUI(ByVal owner As IWin32Window, ByVal tbl As Table, ByVal delimiter As TableDataDelimiterEnum, ByRef errorMsg As String) As Boolean
            Using dlg As New SaveFileDialog
                dlg.Filter = "Text files (*.csv;*.txt)|*.csv;*.txt|All files (*.*)|*.*"
                ' The suggested file name is the table name with .csv for commas and .txt for
                ' other delimiters.
                dlg.FileName = tbl.InputStringTableName & If(delimiter = TableDataDelimiterEnum.Comma, ".csv", ".txt")
                ' Cancelling the save dialog returns True, so no error is reported.
                If dlg.ShowDialog(owner) <> DialogResult.OK Then Return True
                Try
                    ' Exceptions from writing the file are caught, and their message is returned
                    ' in errorMsg with False.
                    System.IO.File.WriteAllText(dlg.FileName, ExportData(tbl, delimiter))
                Catch ex As Exception
                    errorMsg = ex.Message
                    Return False
                End Try
            End Using
            Return True
        End Function

        ''' <summary>
        ''' The columns of the selected column ranges or cell ranges, in table order; every column
        ''' when the name or nothing is selected.
        ''' </summary>
        Public Shared Function GetSelectedColumns(ByVal tbl As Table) As List(Of Column)
            ' Walks the table's columns in order, so the result is in table order whatever order
            ' the ranges were selected in.
            Dim cols As New List(Of Column)
            For Each col As Column In tbl.lColumns
                If tbl.lSelectedColumnRanges.Contains(col) Then
                    cols.Add(col)
                Else
                    For Each rng As CellRange In tbl.lSelectedCellRanges
                        ' A column counts as selected when it lies within the column span of any
                        ' selected cell range, even if no cell in that column belongs to another
                        ' range.
                        If rng.IndicesUpperLeft.ColumnIndex <= col.Index AndAlso col.Index <= rng.IndicesLowerRight.ColumnIndex Then
                            cols.Add(col)
                            Exit For
                        End If
                    Next
                End If
            Next
            ' With nothing or only the name selected, every column is returned. The toggle
            ' shortcuts rely on this when they read cols(0).
            If cols.Count = 0 Then cols.AddRange(tbl.lColumns)
            Return cols
        End Function

#End Region


#End Region

#End Region

#Region "Events"

        '*** raised when item is selected --> selected cell text in editor, columns and rows: colored
        Public Event SelectionChanged As System.EventHandler

#End Region
    End Class

End Namespace
