' Implements the table's fill handle (nub) and its copy and paste. NubMouseDoubleClick fills the
' selected columns down to the last table row. NubMouseUp fills the cells that a drag added to the
' selection. Both either copy a single row, column or cell, or continue a Pattern found from the
' two edge rows or columns of the original selection. ProcessCopyClip puts the current cell,
' column-header or name selection on the Clipboard as a DataObject with custom formats, and
' PasteCellsFromClipboard reads the cell-values or cell-expressions format back (falling back to
' plain text), splits it into a grid and writes it into the selection. The fill and paste routines
' open the table if it was closed and close it again only in that case.
Imports System.Text
Imports System.Windows.Forms

Namespace MathExpressions

    Partial Public Class Table
        Implements IExpressionSystem
        Implements IAssigningExpression
        Implements Table.ITableItem

        ''' <summary>
        ''' Fills downward from the original selection to the last row of the table, column by
        ''' column; nothing above the selection or outside its columns is touched.
        ''' </summary>
        Public Shared Sub NubMouseDoubleClick(tbl As Table, originalSelection As CellRange)

            Dim tblCell As Cell
            Dim i, j As Integer
            Dim wasOpen As Boolean
            Dim fillPattern As Pattern
            Dim txt As String

            ' Remembers whether the table was already open, so that only an Open done here is
            ' matched by a Close at the end; a caller that had it open keeps it open.
            wasOpen = tbl.lIsOpen

            If Not wasOpen Then
                Call tbl.Open()
            End If

            ' Single-cell case: the anchor's text is copied down its column, and the cell just
            ' below decides how far. If it is blank, filling stops at the first non-blank cell, so
            ' existing data further down survives; if it is not blank, every cell below is
            ' overwritten.
            If originalSelection.Descriptor = Table.CellRange.DescriptorEnum.SingleCell Then
                txt = originalSelection.Anchor.Text
                j = originalSelection.Anchor.ColumnIndex
                i = originalSelection.Anchor.RowIndex + 1
                ' Guards the case where the anchor sits in the last row, so there is nothing below
                ' to fill.
                If i < tbl.lRows.Count Then
                    tblCell = tbl.Cells(i, j)
                    If tblCell.IsBlank Then
                        ' Example: anchor in row 2, rows 3 and 4 blank and row 5 filled writes
                        ' rows 3 and 4 only; the blank check comes before the write, so the
                        ' non-blank cell itself is kept.
                        For i = originalSelection.Anchor.RowIndex + 1 To tbl.lRows.Count - 1
                            tblCell = tbl.Cells(i, j)
                            If Not tblCell.IsBlank Then Exit For
                            tblCell.Text = txt
                        Next
                    Else
                        For i = originalSelection.Anchor.RowIndex + 1 To tbl.lRows.Count - 1
                            tblCell = tbl.Cells(i, j)
                            tblCell.Text = txt
                        Next
                    End If
                End If
            ElseIf originalSelection.RowCount = 1 Then
                ' A one-row selection of several cells: each column's text in that row is repeated
                ' to the bottom of the table, since no pattern can be found from a single row.
                For j = originalSelection.IndicesUpperLeft.ColumnIndex To originalSelection.IndicesLowerRight.ColumnIndex
                    txt = tbl.Cells(originalSelection.IndicesLowerRight.RowIndex, j).Text
                    For i = originalSelection.IndicesLowerRight.RowIndex + 1 To tbl.lRows.Count - 1
                        tbl.Cells(i, j).Text = txt
                    Next
                Next
            Else
                ' Several rows selected: for each column a Pattern is sought from the last two
                ' selected rows (second-to-last, then last). With no pattern the last row's text
                ' is repeated, otherwise successive GetNext results fill the rows below. One
                ' Pattern object is reused, with FindPattern called afresh for each column.
                fillPattern = New Pattern
                For j = originalSelection.IndicesUpperLeft.ColumnIndex To originalSelection.IndicesLowerRight.ColumnIndex
                    fillPattern.FindPattern(tbl.Cells(originalSelection.IndicesLowerRight.RowIndex - 1, j),
                                            tbl.Cells(originalSelection.IndicesLowerRight.RowIndex, j))
                    If fillPattern.PatternType = Pattern.PatternTypeEnum.None Then
                        txt = tbl.Cells(originalSelection.IndicesLowerRight.RowIndex, j).Text
                        For i = originalSelection.IndicesLowerRight.RowIndex + 1 To tbl.lRows.Count - 1
                            tbl.Cells(i, j).Text = txt
                        Next i
                    Else
                        For i = originalSelection.IndicesLowerRight.RowIndex + 1 To tbl.lRows.Count - 1
                            tbl.Cells(i, j).Text = fillPattern.GetNext
                        Next
                    End If
                Next
            End If

            ' Close only if this method did the Open, matching the check at the start.
            If Not wasOpen Then
                Call tbl.Close()
            End If

        End Sub

        ''' <summary>
        ''' Handles the end of a nub drag. In the multi-cell cases only cells outside
        ''' originalSelection are written, filled outward from its edge. Rows are checked before
        ''' columns, so a drag that grew both dimensions fills only along rows, and a selection that
        ''' grew in neither dimension changes nothing.
        ''' </summary>
        Public Shared Sub NubMouseUp(tbl As Table,
                                     originalSelection As CellRange,
                                     newSelection As CellRange)

            Dim tblCell As Cell
            Dim indxPair As RowColumnPair
            Dim i, j As Integer
            Dim wasOpen As Boolean
            Dim originalTxt As String
            Dim fillPattern As Pattern

            wasOpen = tbl.lIsOpen

            If Not wasOpen Then
                Call tbl.Open()
            End If

            ' A single original cell: its text is written to every cell of newSelection, the
            ' anchor included, whichever direction the drag went.
            If originalSelection.Descriptor = Table.CellRange.DescriptorEnum.SingleCell Then
                originalTxt = originalSelection.Anchor.Text
                For Each indxPair In newSelection
                    tblCell = tbl(indxPair)
                    tblCell.Text = originalTxt
                Next

            ElseIf newSelection.RowCount > originalSelection.RowCount Then
                ' Row growth from one original row: there is nothing to derive a pattern from, so
                ' each column's text is copied. Downward growth copies from the bottom original
                ' row, upward growth from the top one.
                If originalSelection.RowCount = 1 Then
                    ' Selection originally spanned one row
                    If newSelection.IndicesLowerRight.RowIndex > originalSelection.IndicesLowerRight.RowIndex Then
                        ' selection has been extended downwards, copy single row down to rows
                        For j = newSelection.IndicesUpperLeft.ColumnIndex To newSelection.IndicesLowerRight.ColumnIndex
                            originalTxt = tbl.Cells(originalSelection.IndicesLowerRight.RowIndex, j).Text
                            For i = originalSelection.IndicesLowerRight.RowIndex + 1 To newSelection.IndicesLowerRight.RowIndex
                                tbl.Cells(i, j).Text = originalTxt
                            Next
                        Next
                    ElseIf newSelection.IndicesUpperLeft.RowIndex < originalSelection.IndicesUpperLeft.RowIndex Then
                        ' selection has been extended upwards, copy single row up 
                        For j = newSelection.IndicesUpperLeft.ColumnIndex To newSelection.IndicesLowerRight.ColumnIndex
                            originalTxt = tbl.Cells(originalSelection.IndicesUpperLeft.RowIndex, j).Text
                            ' Step -1 walks upward from the row just above the original top to the
                            ' new top row; e.g. original top row 5 and new top row 2 writes rows
                            ' 4, 3 and 2.
                            For i = originalSelection.IndicesUpperLeft.RowIndex - 1 To newSelection.IndicesUpperLeft.RowIndex Step -1
                                tbl.Cells(i, j).Text = originalTxt
                            Next i
                        Next
                    End If
                Else
                    ' Selection originally spanned multiple rows, a pattern is expected
                    fillPattern = New Pattern
                    ' Downward: FindPattern gets the second-to-last and last original rows in that
                    ' order, so GetNext continues the sequence past the bottom edge.
                    If newSelection.IndicesLowerRight.RowIndex > originalSelection.IndicesLowerRight.RowIndex Then
                        ' selection has been extended downwards; extend the pattern
                        For j = newSelection.IndicesUpperLeft.ColumnIndex To newSelection.IndicesLowerRight.ColumnIndex
                            fillPattern.FindPattern(tbl.Cells(originalSelection.IndicesLowerRight.RowIndex - 1, j),
                                                    tbl.Cells(originalSelection.IndicesLowerRight.RowIndex, j))
                            If fillPattern.PatternType = Pattern.PatternTypeEnum.None Then
                                originalTxt = tbl.Cells(originalSelection.IndicesLowerRight.RowIndex, j).Text
                                For i = originalSelection.IndicesLowerRight.RowIndex + 1 To newSelection.IndicesLowerRight.RowIndex
                                    tbl.Cells(i, j).Text = originalTxt
                                Next
                            Else
                                For i = originalSelection.IndicesLowerRight.RowIndex + 1 To newSelection.IndicesLowerRight.RowIndex
                                    tbl.Cells(i, j).Text = fillPattern.GetNext
                                Next
                            End If
                        Next
                    ElseIf newSelection.IndicesUpperLeft.RowIndex < originalSelection.IndicesUpperLeft.RowIndex Then
                        ' selection has been extended upwards; extend the pattern
                        For j = newSelection.IndicesUpperLeft.ColumnIndex To newSelection.IndicesLowerRight.ColumnIndex
                            ' Upward: the arguments are reversed, the row below the top edge first
                            ' and the top row second, so the pattern is followed toward smaller
                            ' row indices and GetNext supplies the rows above, nearest first.
                            fillPattern.FindPattern(tbl.Cells(originalSelection.IndicesUpperLeft.RowIndex + 1, j),
                                                    tbl.Cells(originalSelection.IndicesUpperLeft.RowIndex, j))
                            If fillPattern.PatternType = Pattern.PatternTypeEnum.None Then
                                originalTxt = tbl.Cells(originalSelection.IndicesUpperLeft.RowIndex, j).Text
                                For i = originalSelection.IndicesUpperLeft.RowIndex - 1 To newSelection.IndicesUpperLeft.RowIndex Step -1
                                    tbl.Cells(i, j).Text = originalTxt
                                Next
                            Else
                                For i = originalSelection.IndicesUpperLeft.RowIndex - 1 To newSelection.IndicesUpperLeft.RowIndex Step -1
                                    tbl.Cells(i, j).Text = fillPattern.GetNext
                                Next i
                            End If
                        Next
                    End If
                End If
            ElseIf newSelection.ColumnCount > originalSelection.ColumnCount Then
                ' Column growth, reached only when the row count did not grow. It mirrors the row
                ' logic with rows and columns swapped: for a one-column selection each row's edge
                ' cell is copied outward.
                If originalSelection.ColumnCount = 1 Then
                    ' Selection originally spanned one column
                    If newSelection.IndicesLowerRight.ColumnIndex > originalSelection.IndicesLowerRight.ColumnIndex Then
                        For i = newSelection.IndicesUpperLeft.RowIndex To newSelection.IndicesLowerRight.RowIndex
                            originalTxt = tbl.Cells(i, originalSelection.IndicesLowerRight.ColumnIndex).Text
                            For j = originalSelection.IndicesLowerRight.ColumnIndex + 1 To newSelection.IndicesLowerRight.ColumnIndex
                                tbl.Cells(i, j).Text = originalTxt
                            Next
                        Next
                    ElseIf newSelection.IndicesUpperLeft.ColumnIndex < originalSelection.IndicesUpperLeft.ColumnIndex Then
                        For i = newSelection.IndicesUpperLeft.RowIndex To newSelection.IndicesLowerRight.RowIndex
                            originalTxt = tbl.Cells(i, originalSelection.IndicesUpperLeft.ColumnIndex).Text
                            For j = originalSelection.IndicesUpperLeft.ColumnIndex - 1 To newSelection.IndicesUpperLeft.ColumnIndex Step -1
                                tbl.Cells(i, j).Text = originalTxt
                            Next
                        Next
                    End If
                Else
                    ' Selection originally spanned multiple columns; a pattern is expected
                    fillPattern = New Pattern
                    ' Rightward: the pattern comes from the two rightmost original columns of each
                    ' row and is continued with GetNext into the new columns.
                    If newSelection.IndicesLowerRight.ColumnIndex > originalSelection.IndicesLowerRight.ColumnIndex Then
                        ' selection has been extended to the right; extend the pattern
                        For i = newSelection.IndicesUpperLeft.RowIndex To newSelection.IndicesLowerRight.RowIndex
                            fillPattern.FindPattern(tbl.Cells(i, originalSelection.IndicesLowerRight.ColumnIndex - 1),
                                                    tbl.Cells(i, originalSelection.IndicesLowerRight.ColumnIndex))
                            If fillPattern.PatternType = Pattern.PatternTypeEnum.None Then
                                originalTxt = tbl.Cells(i, originalSelection.IndicesLowerRight.ColumnIndex).Text
                                For j = originalSelection.IndicesLowerRight.ColumnIndex + 1 To newSelection.IndicesLowerRight.ColumnIndex
                                    tbl.Cells(i, j).Text = originalTxt
                                Next
                            Else
                                For j = originalSelection.IndicesLowerRight.ColumnIndex + 1 To newSelection.IndicesLowerRight.ColumnIndex
                                    tbl.Cells(i, j).Text = fillPattern.GetNext
                                Next
                            End If
                        Next i

                    ElseIf newSelection.IndicesUpperLeft.ColumnIndex < originalSelection.IndicesUpperLeft.ColumnIndex Then
                        ' selection has been extended to the left; extend the pattern
                        For i = newSelection.IndicesUpperLeft.RowIndex To newSelection.IndicesLowerRight.RowIndex
                            ' Leftward: the arguments are reversed (the column right of the left
                            ' edge, then the left edge) so the pattern continues toward smaller
                            ' column indices.
                            fillPattern.FindPattern(tbl.Cells(i, originalSelection.IndicesUpperLeft.ColumnIndex + 1),
                                                    tbl.Cells(i, originalSelection.IndicesUpperLeft.ColumnIndex))
                            If fillPattern.PatternType = Pattern.PatternTypeEnum.None Then
                                originalTxt = tbl.Cells(i, originalSelection.IndicesUpperLeft.ColumnIndex).Text
                                For j = originalSelection.IndicesUpperLeft.ColumnIndex - 1 To newSelection.IndicesUpperLeft.ColumnIndex Step -1
                                    tbl.Cells(i, j).Text = originalTxt
                                Next
                            Else
                                For j = originalSelection.IndicesUpperLeft.ColumnIndex - 1 To newSelection.IndicesUpperLeft.ColumnIndex Step -1
                                    tbl.Cells(i, j).Text = fillPattern.GetNext
                                Next
                            End If
                        Next
                    End If
                End If
            End If

            If Not wasOpen Then
                Call tbl.Close()
            End If

        End Sub

        ''' <summary>
        ''' Pastes clipboard data into the table at the current selection and returns True on
        ''' success; on failure it returns False with a message in returnText. The Values flag picks
        ''' the values format over the expressions format, both written by ProcessCopyClip, and the
        ''' Transpose flag swaps rows and columns while parsing.
        ''' </summary>
        Private Shared Function PasteCellsFromClipboard(tbl As Table,
                                                        d As DataObject,
                                                        flags As Table.PasteFlags,
                                                        ByRef returnText As String) As Boolean
            Dim tblCell As Cell
            Dim colCount As Integer
            Dim i, j, k, l, cellNum As Integer
            Dim lines() As String
            ' parts(row, column) holds the trimmed pasted strings in target orientation; it stays
            ' Nothing until the first line sizes it.
            Dim parts(,) As String
            Dim numRows As Integer
            Dim clipFormat As String = ""
            Dim txt As String
            Dim values() As String

            ' Flags is tested with a bitwise And, and any nonzero result counts as True.
            If flags And Table.PasteFlags.Values Then
                clipFormat = "Table.CellValues"
            Else
                clipFormat = "Table.CellExpressions"
            End If
            ' Data from other applications lacks the custom format, so plain text is used instead;
            ' it is parsed the same way, as tab-separated cells in line-feed-separated rows.
            If d.GetDataPresent(clipFormat) Then
                txt = CType(d.GetData(clipFormat), String)
            Else
                txt = d.GetText
            End If

            ' Parse the data
            Dim wasOpen As Boolean = tbl.IsOpen
            If Not wasOpen Then
                Call tbl.Open()
            End If

            ' Break the text into cells (i.e. tab) and rows (i.e. line feed)
            lines = txt.Split(New Char() {CChar(vbLf)})
            ' Each line-feed-separated line is one source row. A trailing line feed yields one
            ' more, empty line with a single value, which fails the column-count check below when
            ' the first row has more than one cell.
            numRows = lines.Length
            ' -1 marks that the first row has not been seen yet; that row's cell count fixes the
            ' width every later row must match.
            colCount = -1
            parts = Nothing

            For Each line In lines
                values = line.Split(New Char() {CChar(vbTab)})
                If colCount = -1 Then
                    ' This is the first row
                    If flags And Table.PasteFlags.Transpose Then
                        ' When transposing, source lines become target columns and source cells
                        ' become target rows, so the counts are swapped before the array is sized.
                        ' Example: lines a<tab>b<tab>c and d<tab>e<tab>f give colCount 2 and
                        ' numRows 3, with a in parts(0,0), b in parts(1,0) and d in parts(0,1).
                        colCount = numRows
                        numRows = values.Length
                    Else
                        colCount = values.Length
                    End If
                    ReDim parts(numRows - 1, colCount - 1)
                Else
                    If flags And Table.PasteFlags.Transpose Then
                        ' In the transposed layout numRows holds the first line's cell count, so
                        ' that is what every later line is compared with.
                        If values.Length <> numRows Then
                            returnText = "An error occurred while trying to paste; the " &
                                "number of columns on row (" & (i + 1).ToString & ") is " &
                                "different from that of the first row (" & numRows.ToString & ")."
                            ' These returns happen before the Try block, whose Finally would
                            ' otherwise close the table, so the Close is done here.
                            If Not wasOpen Then Call tbl.Close()
                            Return False
                        End If
                    Else
                        If values.Length <> colCount Then
                            returnText = "An error occurred while trying to paste; the " &
                                "number of columns on row (" & (i + 1).ToString & ") is " &
                                "different from that of the first row (" & colCount.ToString & ")."
                            If Not wasOpen Then Call tbl.Close()
                            Return False
                        End If
                    End If
                End If
                For Each value In values
                    If flags And Table.PasteFlags.Transpose Then
                        ' i counts source lines and j counts cells within a line; both start at
                        ' zero as unassigned Integer locals. Trim also drops a carriage return
                        ' left at the end of a line by CRLF text, since only line feeds are split
                        ' on.
                        parts(j, i) = value.Trim
                    Else
                        parts(i, j) = value.Trim
                    End If
                    j += 1
                Next
                i += 1
                j = 0
            Next

            Dim cells As New List(Of RowColumnPair)(New RowColumnPair() {})
            ' The paste target is the selected range that contains the active cell, and that
            ' range's shape decides which branch below runs.
            Dim selRange As CellRange = tbl.SelectedCellRanges.GetContainingRange(CType(tbl.lActiveItem, Cell))
            Dim indx As RowColumnPair

            Try
                ' Single-cell target: the anchor is the upper-left corner and the pasted block
                ' sets the size. The table is grown first so the whole block fits, and the bounds
                ' checks in the loop stop the copy at the table edge should it still be too small.
                If selRange.Descriptor = CellRange.DescriptorEnum.SingleCell Then

                    ' The selection defines the anchor cell; the size of the table to be pasted
                    ' defines the range

                    tblCell = selRange.Anchor
                    ' rows and cols are read from parts itself, so they already reflect any
                    ' transpose.
                    Dim rows As Integer = parts.GetUpperBound(0) + 1
                    Dim cols As Integer = parts.GetUpperBound(1) + 1

                    ' If necessary, add additional rows
                    If tblCell.RowIndex + rows > tbl.RowCount Then
                        ' Example: an anchor in row 8 of a 10-row table with 4 pasted rows needs
                        ' rows up to 11, so 8 + 4 - 10 = 2 rows are added.
                        Call AddNewRows(tbl, tblCell.RowIndex + rows - tbl.RowCount)
                    End If
                    ' If necessary, add additional columns
                    If tblCell.ColumnIndex + cols > tbl.ColumnCount Then
                        Call AddNewColumns(tbl, tblCell.ColumnIndex + cols - tbl.ColumnCount)
                    End If

                    For i = 0 To numRows - 1
                        If tblCell.RowIndex + i = tbl.lRows.Count Then
                            ' end of the table has been exceeded
                            Exit For
                        End If
                        For j = 0 To colCount - 1
                            If tblCell.ColumnIndex + j = tbl.lColumns.Count Then
                                ' end of the table has been exceeded
                                Exit For
                            End If
                            indx = New RowColumnPair(tblCell.RowIndex + i, tblCell.ColumnIndex + j)
                            tbl.Cells(indx).Text = parts(i, j)
                            Call cells.Add(indx, False)
                        Next
                    Next

                ElseIf numRows = 1 AndAlso colCount = 1 Then
                    ' A single cell is being pasted; replicate this across all cells in the
                    ' selection range

                    Dim singleTxt As String = parts(0, 0)
                    ' One pasted value into a multi-cell range: the same text goes into every cell
                    ' of the range.
                    For Each indx In selRange
                        tbl.Cells(indx).Text = singleTxt
                        Call cells.Add(indx, False)
                    Next

                ElseIf selRange.Descriptor = CellRange.DescriptorEnum.SingleColumn Then
                    ' One pasted column into a selected column: the pasted rows are cycled,
                    ' restarting at the first when exhausted, until the selection ends. Example: 3
                    ' pasted values into 7 selected cells use source rows 0, 1, 2, 0, 1, 2, 0.
                    If numRows > 1 AndAlso colCount = 1 Then
                        ' Selection is a single column, one column only is being pasted;
                        ' repeat or truncate column pattern so that it fills cell range
                        j = 0
                        For i = 0 To selRange.RowCount - 1
                            indx = selRange.Item(i)
                            tbl.Cells(indx).Text = parts(j, 0)
                            cells.Add(indx, False)
                            If j = numRows - 1 Then j = 0 Else j += 1
                        Next
                    ElseIf numRows >= 1 AndAlso colCount > 1 Then
                        ' Selection is a single column, several columns are being pasted
                        ' Each cell of the selection anchors a row; repeat or truncate rows
                        j = selRange.IndicesUpperLeft.ColumnIndex
                        ' If necessary, add additional columns
                        If j + colCount > tbl.ColumnCount Then
                            Call AddNewColumns(tbl, j + colCount - tbl.ColumnCount)
                        End If
                        ' Several pasted columns into a selected column: each selected cell starts
                        ' a row of colCount cells to its right, and k cycles through the pasted
                        ' rows, starting at zero since nothing earlier assigns it. Columns were
                        ' added so the rightmost pasted column fits; no rows are added, because
                        ' the selection height governs.
                        For i = 0 To selRange.RowCount - 1
                            tblCell = tbl.Cells(selRange.Item(i))
                            For j = 0 To colCount - 1
                                indx = New RowColumnPair(tblCell.RowIndex,
                                                         j + tblCell.ColumnIndex)
                                tbl.Cells(indx).Text = parts(k, j)
                                cells.Add(indx, False)
                            Next
                            If k = numRows - 1 Then
                                k = 0
                            Else
                                k += 1
                            End If
                        Next
                    End If

                ElseIf selRange.Descriptor = CellRange.DescriptorEnum.SingleRow Then
                    ' Selected row with a single pasted column: the whole pasted column is written
                    ' down from each selected cell, and k cycles through the pasted columns,
                    ' staying 0 when colCount is 1. Rows are added first so numRows cells fit from
                    ' the selected row down.
                    If numRows >= 1 AndAlso colCount = 1 Then
                        ' Selection is a single row, a single column is being pasted
                        ' below each cell of the row
                        i = selRange.IndicesUpperLeft.RowIndex
                        ' If necessary, add additional rows
                        If i + numRows > tbl.RowCount Then
                            Call AddNewRows(tbl, i + numRows - tbl.RowCount)
                        End If
                        For j = 0 To selRange.ColumnCount - 1
                            tblCell = tbl.Cells(selRange.Item(j))
                            For i = 0 To numRows - 1
                                indx = New RowColumnPair(tblCell.RowIndex + i,
                                                         tblCell.ColumnIndex)
                                tbl.Cells(indx).Text = parts(i, k)
                                cells.Add(indx, False)
                            Next
                            If k = colCount - 1 Then
                                k = 0
                            Else
                                k += 1
                            End If
                        Next
                    ElseIf numRows = 1 AndAlso colCount > 1 Then
                        ' Selection is a single row only, one row is being pasted
                        ' regardless of pattern, copy across
                        i = 0
                        ' One pasted row into a selected row: there is no cycling here, and the
                        ' copy stops at whichever is shorter. Example: 5 pasted values into 3
                        ' selected cells write the first 3.
                        For j = 0 To Math.Min(selRange.ColumnCount, colCount) - 1
                            indx = selRange.Item(j)
                            tbl.Cells(indx).Text = parts(i, j)
                            cells.Add(indx, False)
                        Next
                    End If

                Else
                    ' Here, k locates the row, l the column of the pasted data
                    ' Both the row and column pattern are repeated or truncated so that
                    ' they better fit the cell range

                    ' First, if necessary, add additional rows
                    i = selRange.IndicesUpperLeft.RowIndex
                    ' Rectangular target: the table is first grown to hold the pasted block from
                    ' the range's upper-left corner. The range is then filled by tiling the block,
                    ' with k cycling rows and l cycling columns. Example: a 2x2 block into a 3x3
                    ' range uses source rows 0, 1, 0 and columns 0, 1, 0.
                    If i + numRows > tbl.RowCount Then
                        Call AddNewRows(tbl, i + numRows - tbl.RowCount)
                    End If
                    ' If necessary, add additional columns
                    j = selRange.IndicesUpperLeft.ColumnIndex
                    If j + colCount > tbl.ColumnCount Then
                        Call AddNewColumns(tbl, j + colCount - tbl.ColumnCount)
                    End If
                    ' Next, step through the cell range
                    For i = 0 To selRange.RowCount - 1
                        l = 0
                        For j = 0 To selRange.ColumnCount - 1
                            ' cellNum counts every cell visited and indexes selRange.Item
                            ' directly, so the range's items are taken in the order the loops
                            ' visit them rather than being located from i and j.
                            indx = selRange.Item(cellNum)
                            tbl.Cells(indx).Text = parts(k, l)
                            cells.Add(indx, False)
                            If l = colCount - 1 Then
                                l = 0
                            Else
                                l += 1
                            End If
                            cellNum += 1
                        Next
                        If k = numRows - 1 Then
                            k = 0
                        Else
                            k += 1
                        End If
                    Next
                End If

            Catch ex As Exception
                ' Any exception while writing cells becomes the returned message; the Finally
                ' block still closes the table if this method opened it.
                returnText = "An error occurred while trying to paste; exception message: " &
                        vbLf & vbLf & ex.Message
                Return False

            Finally
                If Not wasOpen Then
                    Call tbl.Close()
                End If
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Copies the current selection to the Clipboard, choosing what to copy from the table's
        ''' selection descriptor: a cell range, a column-header range or the table name. Each
        ''' DataObject carries the table's clipID under the Table.TableID format next to the
        ''' selection-specific data. Returns False with a message in errMsg for a non-contiguous
        ''' selection or empty text.
        ''' </summary>
        Private Shared Function ProcessCopyClip(tbl As Table, ByRef errMsg As String) As Boolean
            Dim tblCell As Cell
            Dim inPatternStr As String
            Dim inPatternStrBuilder, outputStrBuilder As StringBuilder
            Dim pasteStr As String
            Dim d As DataObject
            Dim selRange As CellRange
            Dim val As GeneralValue
            Dim rowIndx, colIndx As Integer
            Dim tblColumn As Column
            Dim colHeaderStr As String
            Dim colHeaderObj As DataObject
            Dim lastColumn As Integer
            Dim colRange As ColumnRange
            Dim tblName As String
            Dim tblObj As DataObject

            Select Case tbl.lSelectionDescriptor
                Case Table.SelectionDescriptorEnum.Cell
                    ' Only one rectangular range can be represented, so a selection of several
                    ' ranges is refused.
                    If tbl.lSelectedCellRanges.Count > 1 Then
                        errMsg = "Only a contiguous cell selection can be copied"
                        Return False
                    End If
                    selRange = tbl.SelectedCellRanges.Last

                    ' Two texts are built in parallel with the same tab and line-feed layout:
                    ' outputStrBuilder keeps expressions as typed, while inPatternStrBuilder keeps
                    ' computed values. They are stored under the two formats
                    ' PasteCellsFromClipboard chooses between.
                    outputStrBuilder = New StringBuilder
                    inPatternStrBuilder = New StringBuilder

                    lastColumn = selRange.IndicesLowerRight.ColumnIndex
                    For rowIndx = selRange.IndicesUpperLeft.RowIndex To selRange.IndicesLowerRight.RowIndex
                        For colIndx = selRange.IndicesUpperLeft.ColumnIndex To selRange.IndicesLowerRight.ColumnIndex
                            tblCell = tbl.Cells(rowIndx, colIndx)
                            ' A cell's display value, when it has one, takes precedence over its
                            ' plain value.
                            If tblCell.DisplayValue Is Nothing Then
                                val = tblCell.Value
                            Else
                                val = tblCell.DisplayValue.Value
                            End If
                            ' Number cells add their number to both texts, and overridden cells
                            ' add their displayed value. Expression cells add their text to the
                            ' expressions output but their value to the values output. Any other
                            ' cell adds its text to both.
                            Select Case tblCell.Descriptor
                                Case MathExpressions.Table.Cell.DescriptorEnum.Number
                                    outputStrBuilder.Append(val.Number.ToString)
                                    inPatternStrBuilder.Append(val.Number.ToString)
                                Case MathExpressions.Table.Cell.DescriptorEnum.Overridden
                                    ' here, we take the displayed value of the cell
                                    Select Case val.ValueType
                                        ' None, Boolean and Array values are rendered with
                                        ' ToString, numbers through Number.ToString, and any other
                                        ' type through Text.
                                        Case ValueTypeEnum.None, ValueTypeEnum.Boolean, ValueTypeEnum.Array
                                            outputStrBuilder.Append(val.ToString)
                                            inPatternStrBuilder.Append(val.ToString)
                                        Case ValueTypeEnum.Number
                                            outputStrBuilder.Append(val.Number.ToString)
                                            inPatternStrBuilder.Append(val.Number.ToString)
                                        Case Else
                                            outputStrBuilder.Append(val.Text)
                                            inPatternStrBuilder.Append(val.Text)
                                    End Select
                                Case MathExpressions.Table.Cell.DescriptorEnum.Expression
                                    outputStrBuilder.Append(tblCell.Text)
                                    ' here, we take the value of the cell
                                    Select Case val.ValueType
                                        Case ValueTypeEnum.None, ValueTypeEnum.Boolean, ValueTypeEnum.Array
                                            inPatternStrBuilder.Append(val.ToString)
                                        Case ValueTypeEnum.Number
                                            inPatternStrBuilder.Append(val.Number.ToString)
                                        Case Else
                                            inPatternStrBuilder.Append(val.Text)
                                    End Select
                                Case Else
                                    outputStrBuilder.Append(tblCell.Text)
                                    inPatternStrBuilder.Append(tblCell.Text)
                            End Select
                            ' Separators go only between cells and between rows, so there is no
                            ' trailing tab or line feed; e.g. a 2x2 range gives a<tab>b, a line
                            ' feed, then c<tab>d.
                            If colIndx < lastColumn Then
                                outputStrBuilder.Append(vbTab)
                                inPatternStrBuilder.Append(vbTab)
                            End If
                        Next
                        If rowIndx < selRange.IndicesLowerRight.RowIndex Then
                            outputStrBuilder.Append(vbLf)
                            inPatternStrBuilder.Append(vbLf)
                        End If
                    Next
                    ' Both texts are empty only when no separators and no content were added,
                    ' which means a single cell whose rendering is empty.
                    If inPatternStrBuilder.Length = 0 AndAlso outputStrBuilder.Length = 0 Then
                        errMsg = "Empty text selected."
                        Return False
                    End If

                    pasteStr = "Table.CellRangeIndices"
                    ' The range is recorded as top, left, bottom, right; e.g. 2, 0, 4, 1 for rows
                    ' 2 to 4 and columns 0 to 1.
                    inPatternStr = selRange.IndicesUpperLeft.RowIndex.ToString & ", " &
                            selRange.IndicesUpperLeft.ColumnIndex.ToString & ", " &
                            selRange.IndicesLowerRight.RowIndex.ToString & ", " &
                            selRange.IndicesLowerRight.ColumnIndex.ToString
                    d = New DataObject(pasteStr, inPatternStr)
                    d.SetData("Table.TableID", tbl.clipID)
                    ' The values text also becomes the plain-text format, so other applications
                    ' receive values rather than expressions.
                    If inPatternStrBuilder.Length > 0 Then
                        d.SetData("Table.CellValues", inPatternStrBuilder.ToString)
                        d.SetText(inPatternStrBuilder.ToString)
                    End If
                    If outputStrBuilder.Length > 0 Then
                        d.SetData("Table.CellExpressions", outputStrBuilder.ToString)
                    End If
                    Clipboard.SetDataObject(d)


                Case Table.SelectionDescriptorEnum.ColumnHeader
                    If tbl.lSelectedColumnRanges.Count > 1 Then
                        errMsg = "Only a contiguous column selection can be copied"
                        Return False
                    End If
                    colRange = tbl.SelectedColumnRanges.Last

                    ' Column headers are joined with tabs into one line; only this text and the
                    ' column index range are stored, not cell data.
                    colHeaderStr = ""
                    lastColumn = colRange.IndexRight
                    For colIndx = colRange.IndexLeft To colRange.IndexRight
                        tblColumn = tbl.Columns(colIndx)
                        colHeaderStr &= tblColumn.Text
                        If colIndx < lastColumn Then
                            colHeaderStr &= vbTab
                        End If
                    Next
                    If colHeaderStr = "" Then
                        errMsg = "Empty text selected."
                        Return False
                    End If

                    pasteStr = "Table.ColumnRangeIndices"
                    ' The format data is left, right, e.g. 1, 3 for columns 1 to 3.
                    colHeaderObj = New DataObject(pasteStr,
                                                  colRange.IndexLeft.ToString & ", " & colRange.IndexRight.ToString)
                    colHeaderObj.SetData("Table.TableID", tbl.clipID)
                    colHeaderObj.SetText(colHeaderStr)
                    Clipboard.SetDataObject(colHeaderObj)

                Case Table.SelectionDescriptorEnum.Name
                    ' The name case copies the table's name both as plain text and under the
                    ' Table.Name format.
                    tblName = tbl.lInputStringTableName
                    If tblName = "" Then
                        errMsg = "Empty text selected."
                        Return False
                    End If
                    tblObj = New DataObject("Table.Name", tblName)
                    tblObj.SetData("Table.TableID", tbl.clipID)
                    tblObj.SetText(tblName)
                    Clipboard.SetDataObject(tblObj)

            End Select

            ' Reached after any of the three copies succeeds, and also when the descriptor matches
            ' none of the cases, in which case nothing is placed on the clipboard but True is
            ' still returned.
            tbl.isLayoutUpdated = False

            Return True
        End Function

    End Class

End Namespace
