' Measures and positions a table's name line, header, cells, grid lines, clipboard outline and
' selection ranges, and changes the table's shape by adding, inserting, moving and removing rows
' and columns. Layout runs the measuring steps in a fixed order, because each step reads the
' bounds the one before it set. Every structural change is wrapped in IOPreOp and IOPostOp, which
' share an IOArgs value: the first opens the table if needed and, for removals, saves the active
' position and blocks selection. The second resets evaluation state, raises the rows or columns
' event, closes the table if it was closed before, and restores the active item. Structural
' changes keep each row's lCells list parallel to lColumns and renumber lIndex after a shift.
Imports MainClassLibrary.MathExpressions.MathExpression

Namespace MathExpressions

    Partial Public Class Table
        Implements IAssigningExpression
        Implements IDependentOnSymbol


        ''' <summary>
        ''' The size shrinks by 30% of the base size per nesting level, with 30% as the floor; for a
        ''' base size of 20, level 1 gives 14, level 2 gives 8, and level 3 or deeper also gives 6.
        ''' Default context uses the table's own family, and any other context uses the expression
        ''' system's symbol family.
        ''' </summary>
        Friend Function GetFont(ByVal level As Integer, ByVal context As FontContextEnum, ByVal g As Graphics, ByRef fm As FontManager.FontMetrics) As Font Implements IExpression.GetFont

            Dim family As FontFamily
            Dim size As Single
            Dim style As FontStyle

            size = CSng(lFontSize * Math.Max(0.3, 1 - 0.3 * level))
            style = FontStyle.Regular
            If (context And FontContextEnum.Italic) <> 0 Then style = FontStyle.Italic
            If (context And FontContextEnum.Default) <> 0 Then
                family = lFontFamily
            Else
                family = MathExpressions.ExpressionSystem.FontFamilySymbol
            End If

            Return FontManager.GetFont(family, size, style, GraphicsUnit.Pixel, g, fm, 1, False)

        End Function

        ''' <summary>
        ''' Three flags guard this method: one makes the table ignore layout requests, one skips
        ''' work when the layout is current, and one blocks re-entry while layout or drawing is in
        ''' progress. Order matters: the name line resets Width and Height, headers and cells then
        ''' grow them, and the grid needs the row heights and column widths. Clipboard and range
        ''' outlines read bounds that only exist after the cells are placed.
        ''' </summary>
        Public Sub Layout(ByVal g As Graphics)

            If ignoreLayoutRequest Then Exit Sub
            If isLayoutUpdated Then Exit Sub
            If isLayingOutOrDrawing Then Exit Sub

            isLayingOutOrDrawing = True
            LayoutInputString(g)
            LayoutHeaderAndCells(g)
            LayoutGrid()
            LayoutClipboardBounds()
            LayoutRanges()
            isLayoutUpdated = True
            isLayingOutOrDrawing = False

        End Sub

        ''' <summary>
        ''' The outline is cleared first, so it stays empty unless the clipboard holds data copied
        ''' from this table that still maps to a valid range.
        ''' </summary>
        Private Sub LayoutClipboardBounds()

            clipBounds = RectangleF.Empty

            If Not HasClipboardData(Me) Then Exit Sub

            Dim clpf As String
            Dim clpfObj As DataObject
            clpf = GetClipboardFormat()
            clpfObj = Clipboard.GetDataObject

            ' The clipboard stores the indices as a comma-separated string; a cell range uses four
            ' integers and a column range uses two. If the range can no longer be resolved, for
            ' example because the table has shrunk, the Get call returns False and the outline
            ' stays empty.
            Select Case clpf

                Case "CellRangeIndices"
                    Dim indices() As Integer
                    Dim inds() As String
                    Dim i As Integer
                    Dim rng As CellRange
                    Dim err As String

                    inds = CStr(clpfObj.GetData("Table.CellRangeIndices")).Split(",")
                    ReDim indices(3)
                    For i = 0 To inds.Length - 1
                        indices(i) = CInt(inds(i))
                    Next
                    rng = Nothing
                    err = ""
                    If CellRange.GetFromClippedIndices(Me, indices, rng, err) Then clipBounds = rng.Bounds

                Case "ColumnRangeIndices"
                    Dim indices() As Integer
                    Dim inds() As String
                    Dim i As Integer
                    Dim rng As ColumnRange
                    Dim err As String

                    inds = CStr(clpfObj.GetData("Table.ColumnRangeIndices")).Split(",")
                    ReDim indices(1)
                    For i = 0 To inds.Length - 1
                        indices(i) = CInt(inds(i))
                    Next
                    rng = Nothing
                    err = ""
                    If ColumnRange.GetFromClippedIndices(Me, indices, rng, err) Then clipBounds = rng.Bounds

                ' A copied name is outlined over the name line laid out above the table.
                Case "Name"
                    clipBounds = lInputStringBounds

            End Select

        End Sub

        ''' <summary>
        ''' Horizontal lines start at the top of the first row, below the header and its separator
        ''' band. Each row except the last adds one line at its lower edge. For example, rows 10 and
        ''' 12 high give lines at 10 and 22 below that start.
        ''' </summary>
        Private Sub LayoutGrid()

            Dim rwHeight As Single
            Dim p1, p2 As PointF

            gridlinesRows.Clear()
            p1.X = lTableBounds.X
            p1.Y = lTableBounds.Y + lHeaderBounds.Height + lHeaderSeparatorBounds.Height
            p2 = p1
            p2.X += lTableBounds.Width

            For i As Integer = 0 To RowCount - 2
                rwHeight = Rows(i).Height
                p1.Y += rwHeight
                p2.Y += rwHeight
                gridlinesRows.Add(New LineF(p1, p2))
            Next

            ' Vertical lines span the full table height, header included. One line is drawn at the
            ' right edge of each column except the last, and it carries that column's hidden flag.
            gridlinesCol.Clear()

            p1.X = lTableBounds.X
            p1.Y = lTableBounds.Y
            p2 = p1
            p2.Y += lTableBounds.Height

            For j As Integer = 0 To ColumnCount - 2
                p1.X += Columns(j).Width
                p2.X += Columns(j).Width
                gridlinesCol.Add(New LineF(p1, p2, Columns(j).IsHidden))
            Next

        End Sub

        ''' <summary>
        ''' Measures the headers and cells, then sets column widths (widest entry plus padding, or
        ''' the UI width), row heights and ascents, and the bounds of headers, cells, rows and the
        ''' table below the name. The table size grows to cover name and grid.
        ''' </summary>
        Private Sub LayoutHeaderAndCells(ByVal g As Graphics)

            ' The font's bottom baseline offset gives the descent, and the remaining height gives
            ' the ascent. These serve as the minimum header and row ascent and descent, so an
            ' empty header or row still has one line of text height.
            Dim refFont As Font = GetFont(0, FontContextEnum.Default)
            Dim fontDescent As Single = TextRenderer.GetBaselineOffset(refFont, g, TextRenderer.OffsetReferenceEnum.Bottom)
            Dim ascent, descent, w As Single
            Dim headerAscent As Single = refFont.Height - fontDescent, headerDescent As Single = fontDescent

            For Each col As Column In lColumns
                ' Widths from a previous layout are cleared, so each column's width starts from
                ' its header and then widens to fit its cells below.
                col.lWidth = 0
                Select Case col.HeaderDisplayOption
                    Case Column.HeaderDisplayOptionEnum.Expression
                        col.HeaderExpression.Layout(g)
                        ascent = col.HeaderExpression.Ascent : descent = col.HeaderExpression.Descent : w = col.HeaderExpression.Width
                    Case Column.HeaderDisplayOptionEnum.Symbol
                        col.HeaderExpression.AtomSymbolAssigned.Measure(g)
                        With col.HeaderExpression.AtomSymbolAssigned
                            ascent = .Ascent : descent = .Descent : w = .Width
                        End With
                    Case Column.HeaderDisplayOptionEnum.TextRenderer
                        Dim sz As SizeF = TextRenderer.Layout(col.textRenderer, g, refFont, 0)
                        ascent = sz.Height - fontDescent : descent = fontDescent : w = sz.Width
                    Case Else
                        ascent = 0 : descent = 0 : w = 0
                End Select
                headerAscent = Math.Max(headerAscent, ascent)
                headerDescent = Math.Max(headerDescent, descent)
                col.lWidth = w
            Next

            For Each rw As Row In lRows
                Dim rowAscent, rowDescent As Single
                rowAscent = refFont.Height - fontDescent : rowDescent = fontDescent
                For Each c As Cell In rw.lCells
                    ' For an expression cell in a column showing formulas, the formula is laid out
                    ' instead of its value. A display value takes precedence over the raw value.
                    ' Blank cells are skipped and add nothing to the width or height.
                    If c.Column.ShowFormulas AndAlso c.Descriptor = Cell.DescriptorEnum.Expression Then
                        c.Expression.Layout(g)
                        ascent = c.Expression.Ascent : descent = c.Expression.Descent : w = c.Expression.Width
                    ElseIf c.IsBlank Then
                        Continue For
                    ElseIf c.DisplayValue IsNot Nothing Then
                        c.DisplayValue.Measure(g)
                        ascent = c.DisplayValue.Ascent : descent = c.DisplayValue.Descent : w = c.DisplayValue.Width
                    Else
                        c.Value.Measure(g)
                        ascent = c.Value.Ascent : descent = c.Value.Descent : w = c.Value.Width
                    End If
                    rowAscent = Math.Max(rowAscent, ascent)
                    rowDescent = Math.Max(rowDescent, descent)
                    c.Column.lWidth = Math.Max(c.Column.lWidth, w)
                Next
                ' The top padding is folded into the row ascent, so the baseline sits paddingV
                ' below the row top. For example, with padding 3, ascent 12 and descent 4, the
                ' ascent becomes 15 and the height 22.
                rw.lAscent = paddingV + rowAscent
                rw.lBounds.Height = rw.lAscent + rowDescent + paddingV
            Next

            ' Column positions, left to right from the table origin.
            Dim x As Single
            ' A width set through the UI replaces the measured width, and a hidden column shrinks
            ' to one horizontal padding. Any other column gets padding on both sides, so a
            ' measured width of 40 with padding 6 becomes 52. The x value starts at 0 and ends as
            ' the total table width.
            For Each col As Column In lColumns
                If col.IsWidthUI Then
                    col.lWidth = col.WidthUI
                ElseIf col.IsHidden Then
                    col.lWidth = paddingH
                Else
                    col.lWidth += 2 * paddingH
                End If
                col.lHeaderBounds = New RectangleF(x, 0, col.lWidth, paddingV + headerAscent + headerDescent + paddingV)
                x += col.lWidth
            Next
            lHeaderAscent = paddingV + headerAscent
            lHeaderBounds = New RectangleF(0, 0, x, paddingV + headerAscent + headerDescent + paddingV)
            lHeaderSeparatorBounds = New RectangleF(0, lHeaderBounds.Bottom, x, paddingV)

            ' Rows below the header separator, with one cell per column.
            Dim y As Single = lHeaderSeparatorBounds.Bottom
            ' Each cell takes its X from its column's header bounds, so the cells line up under
            ' the headers. Each cell also takes the full height of its row.
            For Each rw As Row In lRows
                rw.lBounds.X = 0 : rw.lBounds.Y = y : rw.lBounds.Width = x
                For Each c As Cell In rw.lCells
                    c.lBounds = New RectangleF(c.Column.lHeaderBounds.X, y, c.Column.lWidth, rw.lBounds.Height)
                Next
                y += rw.lBounds.Height
            Next
            ' The table sits at Y 0 and the name line at a negative Y, so the name is drawn above
            ' the table origin. Height is added to the name height that LayoutInputString has just
            ' set, so that method must run first.
            lTableBounds = New RectangleF(0, 0, x, y)
            Me.Width = Math.Max(Me.Width, x)
            Me.Height += y

        End Sub

        ''' <summary>
        ''' Each part is placed from left to right, and the tallest part sets the ascent and
        ''' descent. The values start at 0 by default.
        ''' </summary>
        Private Sub LayoutInputString(ByVal g As Graphics)

            Dim ascent, descent, w As Single

            If ignoreLayoutRequest Then Exit Sub
            If isLayoutUpdated Then Exit Sub

            If lIsTableNameValid Then

                If atomPrefixComment IsNot Nothing Then
                    atomPrefixComment.Measure(g)
                    ascent = Math.Max(ascent, atomPrefixComment.Ascent)
                    descent = Math.Max(descent, atomPrefixComment.Descent)
                    w += atomPrefixComment.Width
                End If

                If lAtomSymbol IsNot Nothing Then
                    lAtomSymbol.Measure(g)
                    ascent = Math.Max(ascent, lAtomSymbol.Ascent)
                    descent = Math.Max(descent, lAtomSymbol.Descent)
                    w += lAtomSymbol.Width
                End If

                ' A half font-height gap is added after the suffix comment, but only when a valid
                ' name precedes it.
                If atomSuffixComment IsNot Nothing Then
                    Dim f As Font
                    f = GetFont(0, FontContextEnum.Default)
                    atomSuffixComment.Measure(g)
                    ascent = Math.Max(ascent, atomSuffixComment.Ascent)
                    descent = Math.Max(descent, atomSuffixComment.Descent)
                    w += atomSuffixComment.Width + f.Height * 0.5
                End If

            Else

                If atomSuffixComment IsNot Nothing Then
                    atomSuffixComment.Measure(g)
                    ascent = Math.Max(ascent, atomSuffixComment.Ascent)
                    descent = Math.Max(descent, atomSuffixComment.Descent)
                    w += atomSuffixComment.Width
                Else
                    ' With no valid name and no comment, the raw input text is measured directly,
                    ' using the default font's baseline offsets as its ascent and descent.
                    Dim f As Font
                    f = GetFont(0, FontContextEnum.Default)
                    ascent = TextRenderer.GetBaselineOffset(f, g, TextRenderer.OffsetReferenceEnum.Top)
                    descent = TextRenderer.GetBaselineOffset(f, g, TextRenderer.OffsetReferenceEnum.Bottom)
                    w = g.MeasureString(lInputStringTableName, f, 0, MathExpression.StringFormat).Width
                End If

            End If

            ' The name line ends at Y 0 and extends upward by its own height. Width and Height are
            ' overwritten here, and LayoutHeaderAndCells then adds to them.
            lInputStringAscent = ascent
            lInputStringBounds.Height = ascent + descent
            lInputStringBounds.Width = w
            lInputStringBounds.X = 0
            lInputStringBounds.Y = -lInputStringBounds.Height
            Me.Height = ascent + descent
            Me.Width = w

        End Sub

        ''' <summary>
        ''' Committed selections are laid out first, then the temporary ones still being dragged, if
        ''' any.
        ''' </summary>
        Private Sub LayoutRanges()

            Dim i As Integer

            While i < lSelectedCellRanges.Count
                CellRange.Layout(lSelectedCellRanges(i))
                i += 1
            End While

            i = 0
            While i < lSelectedColumnRanges.Count
                ColumnRange.Layout(lSelectedColumnRanges(i))
                i += 1
            End While

            If lTempSelectedCellRange IsNot Nothing Then CellRange.Layout(lTempSelectedCellRange)
            If lTempSelectedColumnRange IsNot Nothing Then ColumnRange.Layout(lTempSelectedColumnRange)

        End Sub

        Public Sub SetFont(family As FontFamily, size As Single) Implements IExpression.SetFont

            Dim col As Column
            Dim rw As Row
            Dim cell As Cell

            ' The family check compares object references, so an equal family held in a different
            ' instance still triggers a full refresh.
            If size = lFontSize AndAlso family Is lFontFamily Then Exit Sub

            lFontFamily = family
            lFontSize = size

            ' The pen width and the padding scale with the font size. For size 30, the pen is 1
            ' wide and each padding is 9.
            pen.Width = lFontSize / 30.0F

            paddingH = size * 0.3F
            paddingV = size * 0.3F

            ' A valid name is parsed again with the flag cleared, so the name line is rebuilt
            ' after the size change.
            If lIsTableNameValid Then
                lIsTableNameValid = False
                Parse()
            End If

            For Each col In lColumns
                Column.SetFont(col)
            Next

            ' Only expression cells get the new font directly, but every cell's cached size is
            ' invalidated so the next layout measures it again.
            For Each rw In lRows
                For Each cell In rw.lCells
                    If cell.Descriptor = Cell.DescriptorEnum.Expression Then cell.Expression.SetFont(family, size)
                    Cell.InvalidateSize(cell)
                Next
            Next

            isLayoutUpdated = False     'Relayout required

        End Sub

        ''' <summary>
        ''' New columns go at the end, numbered after the current last column. Each existing row
        ''' gets one new cell, which keeps lCells parallel to lColumns. If count is zero or less,
        ''' nothing is added, but the pre and post steps still run and reset the evaluation state.
        ''' </summary>
        Public Shared Sub AddNewColumns(ByVal tbl As Table, ByVal count As Integer)

            Dim args As IOArgs
            Dim index As Integer

            IOPreOp(tbl, False, args)

            index = tbl.lColumns.Count
            For i As Integer = 0 To count - 1

                Dim col As New Column(tbl, index + i)
                If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordColAdded(tbl, col.lIndex))
                tbl.lColumns.Add(col)
                For Each rw In tbl.lRows
                    rw.lCells.Add(New Cell(tbl, rw, col))
                Next

            Next

            IOPostOp(tbl, False, args, False)

        End Sub

        ''' <summary>
        ''' Each new row is filled with one cell per column in column order, then appended. The post
        ''' step raises the rows event rather than the columns event.
        ''' </summary>
        Public Shared Sub AddNewRows(ByVal tbl As Table, ByVal count As Integer)

            Dim args As IOArgs
            Dim index As Integer

            IOPreOp(tbl, False, args)

            index = tbl.lRows.Count
            For i As Integer = 0 To count - 1

                Dim rw As New Row(tbl, index + i)
                If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordRowAdded(tbl, rw.lIndex))
                tbl.lRows.Add(rw)
                For Each col In tbl.lColumns
                    rw.lCells.Add(New Cell(tbl, rw, col))
                Next

            Next

            IOPostOp(tbl, False, args, True)

        End Sub

        ''' <summary>
        ''' A cell is inserted at the same position in every row, so a cell's list position keeps
        ''' matching its column's index. Only the columns after the new one need their index
        ''' renumbered.
        ''' </summary>
        Private Shared Function InsertNewColumn(ByVal tbl As Table, ByVal index As Integer) As Column

            Dim col As Column
            Dim colIndex As Integer
            Dim args As IOArgs

            IOPreOp(tbl, False, args)

            colIndex = index
            col = New Column(tbl, colIndex)
            If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordColAdded(tbl, col.lIndex))
            tbl.lColumns.Insert(colIndex, col)
            For Each rw In tbl.lRows
                rw.lCells.Insert(colIndex, New Cell(tbl, rw, col))
            Next

            For i As Integer = index + 1 To tbl.lColumns.Count - 1
                tbl.lColumns(i).lIndex = i
            Next

            IOPostOp(tbl, False, args, False)

            Return col

        End Function

        ''' <summary>
        ''' Each pass inserts at index plus i, so the new columns keep their order as a block. For
        ''' index 2 and count 3, the new columns take 2 to 4, and the columns that were shifted are
        ''' renumbered from 5.
        ''' </summary>
        Public Shared Sub InsertNewColumns(ByVal tbl As Table, ByVal index As Integer, ByVal count As Integer)

            Dim colIndex As Integer
            Dim args As IOArgs

            IOPreOp(tbl, False, args)

            For i As Integer = 0 To count - 1
                colIndex = index + i
                Dim col As New Column(tbl, colIndex)
                If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordColAdded(tbl, col.lIndex))
                tbl.lColumns.Insert(colIndex, col)
                For Each rw In tbl.lRows
                    rw.lCells.Insert(colIndex, New Cell(tbl, rw, col))
                Next

            Next

            For i As Integer = index + count To tbl.lColumns.Count - 1
                tbl.lColumns(i).lIndex = i
            Next

            IOPostOp(tbl, False, args, False)

        End Sub

        ''' <summary>
        ''' The new row starts empty, so its cells are appended in column order rather than
        ''' inserted. Later rows shift down one place and are renumbered.
        ''' </summary>
        Public Shared Function InsertNewRow(ByVal tbl As Table, ByVal index As Integer) As Row

            Dim rw As Row
            Dim rwindex As Integer
            Dim args As IOArgs

            IOPreOp(tbl, False, args)

            rwindex = index
            rw = New Row(tbl, rwindex)
            If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordRowAdded(tbl, rw.lIndex))
            tbl.lRows.Insert(rwindex, rw)
            For Each col In tbl.lColumns
                rw.lCells.Add(New Cell(tbl, rw, col))
            Next

            For i As Integer = index + 1 To tbl.lRows.Count - 1
                tbl.lRows(i).lIndex = i
            Next

            IOPostOp(tbl, False, args, True)

            Return rw

        End Function

        ''' <summary>
        ''' Rows are inserted one after another from index, and renumbering starts after the whole
        ''' inserted block.
        ''' </summary>
        Public Shared Sub InsertNewRows(ByVal tbl As Table, ByVal index As Integer, ByVal count As Integer)

            Dim rwindex As Integer
            Dim args As IOArgs

            IOPreOp(tbl, False, args)

            For i As Integer = 0 To count - 1
                rwindex = index + i
                Dim rw As New Row(tbl, rwindex)
                If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordRowAdded(tbl, rw.lIndex))
                tbl.lRows.Insert(rwindex, rw)
                For Each col In tbl.lColumns
                    rw.lCells.Add(New Cell(tbl, rw, col))
                Next

            Next

            For i As Integer = index + count To tbl.lRows.Count - 1
                tbl.lRows(i).lIndex = i
            Next

            IOPostOp(tbl, False, args, True)

        End Sub

        ''' <summary>
        ''' All rows are marked unevaluated after any structural change. For a removal, selection
        ''' requests are allowed again before the saved active position is restored; without that,
        ''' the ActiveItem assignment would run while selection is still blocked.
        ''' </summary>
        Private Shared Sub IOPostOp(ByVal tbl As Table, ByVal asRemove As Boolean, ByRef args As IOArgs, ByVal rowsAddedOrRemoved As Boolean)

            tbl.SetEvaluationState(RowEvaluationStateEnum.NoneEvaluated)

            If rowsAddedOrRemoved Then
                tbl.OnRowsAddedOrRemoved(New EventArgs)
            Else
                tbl.OnColumnsAddedOrRemoved(New EventArgs)
            End If

            If Not args.WasOpen Then tbl.Close()
            If asRemove Then
                tbl.ignoreSelectionRequest = False
                IOUpdateSelection(tbl, args)
            End If

        End Sub

        ''' <summary>
        ''' The table is opened for the change if it was closed, and WasOpen lets IOPostOp close it
        ''' again. For a removal, this table's clipboard data is cleared, because its stored indices
        ''' could point at moved or deleted items. The active item is saved as indices, since the
        ''' object itself may be disposed, and selection stays blocked until IOPostOp.
        ''' </summary>
        Private Shared Sub IOPreOp(ByVal tbl As Table, ByVal asRemove As Boolean, ByRef args As IOArgs)

            args.WasOpen = tbl.IsOpen
            If Not args.WasOpen Then tbl.Open()

            If asRemove Then
                If HasClipboardData(tbl) Then Clipboard.Clear()
                Dim itm As ITableItem
                itm = tbl.lActiveItem
                If itm Is Nothing Then
                    args.ActiveColIndex = -1
                    args.ActiveRowIndex = -1
                Else
                    Select Case itm.ItemType
                        Case ItemTypeEnum.Cell
                            With DirectCast(itm, Cell)
                                args.ActiveColIndex = .ColumnIndex
                                args.ActiveRowIndex = .RowIndex
                            End With

                        Case ItemTypeEnum.ColumnHeader
                            With DirectCast(itm, Column)
                                args.ActiveColIndex = .Index
                                args.ActiveRowIndex = -1
                            End With

                        Case Else
                            args.ActiveColIndex = -1
                            args.ActiveRowIndex = -1
                    End Select
                End If
                tbl.ClearSelection()
                tbl.lTempSelectedCellRange = Nothing
                tbl.ignoreSelectionRequest = True
            End If

        End Sub

        ''' <summary>
        ''' The saved indices are clamped to the last remaining row and column. For example, an
        ''' active cell in row 5 of a table now four rows long becomes row 3. A column header is
        ''' restored when only the column index was set; with neither index set, nothing is made
        ''' active.
        ''' </summary>
        Private Shared Sub IOUpdateSelection(tbl As Table, ByRef args As IOArgs)

            If args.ActiveColIndex >= 0 AndAlso args.ActiveRowIndex >= 0 Then
                tbl.ActiveItem = tbl(Math.Min(tbl.lRows.Count - 1, args.ActiveRowIndex), Math.Min(tbl.lColumns.Count - 1, args.ActiveColIndex))
            ElseIf args.ActiveColIndex >= 0 Then
                tbl.ActiveItem = tbl.lColumns(Math.Min(tbl.lColumns.Count - 1, args.ActiveColIndex))
            End If

        End Sub

        ''' <summary>
        ''' newIndex is the position the column should land before, counted before removal. Moving
        ''' from 1 to 4 removes the column at 1 and inserts it at 3, just before the column that was
        ''' at 4. The undo record gets the adjusted index, and each row moves its cell the same way.
        ''' </summary>
        Public Shared Sub MoveColumn(ByVal tbl As Table, ByVal currentIndex As Integer, ByVal newIndex As Integer)

            Dim col As Column
            Dim cell As Cell
            Dim a As IOArgs

            If currentIndex = newIndex Then Exit Sub

            IOPreOp(tbl, False, a)
            If currentIndex < newIndex Then newIndex -= 1

            col = tbl.lColumns(currentIndex)
            If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordColIndexChanged(tbl, currentIndex, newIndex))
            tbl.lColumns.RemoveAt(currentIndex)
            tbl.lColumns.Insert(newIndex, col)

            For Each rw In tbl.lRows
                cell = rw.lCells(currentIndex)
                rw.lCells.RemoveAt(currentIndex)
                rw.lCells.Insert(newIndex, cell)
            Next

            ' Only the columns between the lower of the two positions and the end can change
            ' index, so renumbering starts there.
            For i As Integer = Math.Min(currentIndex, newIndex) To tbl.lColumns.Count - 1
                tbl.lColumns(i).lIndex = i
            Next

            IOPostOp(tbl, False, a, False)

        End Sub

        ''' <summary>
        ''' The table must keep at least one column. The undo record is taken before anything is
        ''' disposed.
        ''' </summary>
        Public Shared Sub RemoveColumn(ByVal tbl As Table, ByVal col As Column)

            Dim index As Integer
            Dim args As IOArgs

            If tbl.lColumns.Count = 1 Then
                Throw New Exception("Must have at least one column.")
            End If

            If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordColRemoved(col))

            IOPreOp(tbl, True, args)

            index = tbl.lColumns.IndexOf(col)
            col.Dispose()
            ' Each row's cell is taken out of the row's outdated set before it is disposed and
            ' removed, so no pending update refers to it.
            For Each rw In tbl.lRows
                rw.outdatedCells.Remove(rw.lCells(index))
                rw.lCells(index).Dispose()
                rw.lCells.RemoveAt(index)
            Next
            tbl.lColumns.RemoveAt(index)

            For i As Integer = index To tbl.lColumns.Count - 1   'reindex
                tbl.lColumns(i).lIndex = i
            Next

            IOPostOp(tbl, True, args, False)

        End Sub

        ''' <summary>
        ''' Removes the last count columns; with 5 columns and a count of 2, this removes indices 3
        ''' and 4.
        ''' </summary>
        Public Shared Sub RemoveColumnRange(ByVal tbl As Table, ByVal count As Integer)
            RemoveColumnRange(tbl, tbl.lColumns.Count - count, count)
        End Sub

        ''' <summary>
        ''' The Column objects are gathered before anything is removed, so later removals cannot
        ''' shift the indices still to be read.
        ''' </summary>
        Public Shared Sub RemoveColumnRange(ByVal tbl As Table, ByVal index As Integer, ByVal count As Integer)
            If tbl.lColumns.Count - count < 1 Then Throw New Exception("Must have at least one column.")
            Dim cols(0 To count - 1) As Column
            For i As Integer = 0 To count - 1
                cols(i) = tbl.lColumns(index + i)
            Next
            RemoveColumnRange(tbl, cols)
        End Sub

        ''' <summary>
        ''' The columns are sorted with ColumnSorter before processing. The first pass records undo
        ''' data and disposes with every column still in place, so the indices are stable. The
        ''' second pass removes them, looking up each index again because each removal shifts the
        ''' columns after it. All columns are then renumbered.
        ''' </summary>
        Public Shared Sub RemoveColumnRange(ByVal tbl As Table, ByVal cols() As Column)

            Dim args As IOArgs

            If tbl.lColumns.Count - cols.Length < 1 Then Throw New Exception("Must have at least one column.")

            IOPreOp(tbl, True, args)

            Array.Sort(cols, New ColumnSorter)

            For Each col In cols
                If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordColRemoved(col))
                col.Dispose()
                Dim index = tbl.lColumns.IndexOf(col)
                For Each rw In tbl.lRows
                    rw.outdatedCells.Remove(rw.lCells(index))
                    rw.lCells(index).Dispose()
                Next
            Next

            For Each col In cols
                Dim index As Integer
                index = tbl.lColumns.IndexOf(col)
                For Each rw In tbl.lRows
                    rw.lCells.RemoveAt(index)
                Next
                tbl.lColumns.RemoveAt(index)
            Next

            For i As Integer = 0 To tbl.lColumns.Count - 1   'reindex
                tbl.lColumns(i).lIndex = i
            Next

            IOPostOp(tbl, True, args, False)

        End Sub

        ''' <summary>
        ''' The table must keep at least one row. The row's cells are disposed and the row is
        ''' dropped from the outdated set before it is removed, and only the rows after it are
        ''' renumbered.
        ''' </summary>
        Public Shared Sub RemoveRow(ByVal tbl As Table, ByVal rw As Row)

            If tbl.lRows.Count = 1 Then
                Throw New Exception("Must have at least one row.")
            End If

            If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordRowRemoved(rw))

            Dim args As IOArgs
            IOPreOp(tbl, True, args)

            For Each cell In rw.lCells
                cell.Dispose()
            Next
            If tbl.outdatedRows.Contains(rw) Then tbl.outdatedRows.Remove(rw)

            Dim index As Integer = tbl.lRows.IndexOf(rw)
            tbl.lRows.RemoveAt(index)
            For i As Integer = index To tbl.lRows.Count - 1   'reindex
                tbl.lRows(i).lIndex = i
            Next

            IOPostOp(tbl, True, args, True)

        End Sub

        ''' <summary>
        ''' The rows are taken with lRows.Pop. A count equal to or larger than the row count throws
        ''' before the table is opened.
        ''' </summary>
        Public Shared Sub RemoveRowRange(ByVal tbl As Table, ByVal count As Integer)

            If count >= tbl.lRows.Count Then
                Throw New Exception("Must have at least one row.")
            End If

            Dim rw As Row
            Dim args As IOArgs

            IOPreOp(tbl, True, args)

            For i As Integer = 1 To count
                rw = tbl.lRows.Pop
                If tbl.outdatedRows.Contains(rw) Then tbl.outdatedRows.Remove(rw)
                If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordRowRemoved(rw))
                For Each cell In rw.lCells
                    cell.Dispose()
                Next
            Next

            IOPostOp(tbl, True, args, True)

        End Sub

        ''' <summary>
        ''' The Row objects are gathered first, so the removal works on objects and not on indices
        ''' that shift.
        ''' </summary>
        Public Shared Sub RemoveRowRange(ByVal tbl As Table, ByVal index As Integer, ByVal count As Integer)
            If tbl.lRows.Count - count < 1 Then Throw New Exception("Must have at least one row.")
            Dim rows((count - 1)) As Row
            For i As Integer = 0 To count - 1
                rows(i) = tbl.lRows(index + i)
            Next
            RemoveRowRange(tbl, rows)
        End Sub

        ''' <summary>
        ''' The rows are sorted with RowSorter, then each is recorded for undo, its cells are
        ''' disposed, and it is removed by reference. All remaining rows are then renumbered from 0.
        ''' </summary>
        Public Shared Sub RemoveRowRange(ByVal tbl As Table, ByVal rows() As Row)

            Dim args As IOArgs

            If tbl.lRows.Count - rows.Length < 1 Then Throw New Exception("Must have at least one row.")

            IOPreOp(tbl, True, args)

            Array.Sort(rows, New RowSorter)

            For Each rw In rows
                If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordRowRemoved(rw))
                For Each cell In rw.lCells
                    cell.Dispose()
                Next
                If tbl.outdatedRows.Contains(rw) Then tbl.outdatedRows.Remove(rw)
                tbl.lRows.Remove(rw)
            Next

            For i As Integer = 0 To tbl.lRows.Count - 1   'reindex
                tbl.lRows(i).lIndex = i
            Next

            IOPostOp(tbl, True, args, True)

        End Sub

        ''' <summary>
        ''' The formats are checked in a fixed order and the first match is returned without its
        ''' "Table." prefix; the return is empty when none matches. LayoutClipboardBounds branches
        ''' on these returned names.
        ''' </summary>
        Public Shared Function GetClipboardFormat() As String

            For Each s In {"CellRangeIndices", "ColumnRangeIndices", "Name"}
                If Clipboard.ContainsData("Table." & s) Then Return s
            Next
            Return ""

        End Function

        ''' <summary>
        ''' Reports whether any table has placed data on the clipboard, whichever table it is.
        ''' </summary>
        Public Shared Function HasClipboardData() As Boolean

            Return IO1.ClipboardWinAPI.IsClipboardFormatAvailable("Table.TableID")

        End Function

        ''' <summary>
        ''' Returns True only when the stored table ID equals this table's clipID, so data copied
        ''' from another table is ignored.
        ''' </summary>
        Public Shared Function HasClipboardData(ByVal tbl As Table) As Boolean

            Dim id As Integer
            If Not IO1.ClipboardWinAPI.IsClipboardFormatAvailable("Table.TableID") Then Return False
            id = CInt(Clipboard.GetData("Table.TableID"))
            Return (id = tbl.clipID)

        End Function


#Region "Class IOArgs"
        ''' <summary>
        ''' Carries state from IOPreOp to IOPostOp within one structural change. An index of -1
        ''' means there was no active cell or column to restore.
        ''' </summary>
        Private Structure IOArgs
            Public WasOpen As Boolean
            Public ActiveColIndex As Integer    'active column index
            Public ActiveRowIndex As Integer 'active row index
        End Structure
#End Region

        ''' <summary>
        ''' Does a linear search of directionKeys for an exact match.
        ''' </summary>
        Private Shared Function IsDirectionKey(ByVal key As Keys) As Boolean
            For Each k As Keys In directionKeys
                If k = key Then Return True
            Next
            Return False
        End Function

    End Class

End Namespace
