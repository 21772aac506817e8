' Implements the table's user-invoked bulk edits (in-place abs, round, add or multiply over
' selected cells; inserting rows or columns; sorting the whole table, a selected range or the
' selected rows) together with the Cell type's evaluation and invalidation logic. The bulk edits
' open the table when it is closed, change cells through Cell.Text, raise the sorted event where
' relevant and restore the closed state. Cell values are computed lazily: Value calls Evaluate,
' which fills lValue from the cell's own expression, the column's header expression or symbol, or
' the parsed number plus column units. InvalidateEvaluation clears values and marks the cell for
' the next pass.
Option Strict On

Imports MainClassLibrary.MathExpressions.Table.tblMathFunction
Imports System.Drawing
Imports System.Windows.Forms

Namespace MathExpressions
  Partial Public Class Table

#Region "Fields and Properties"

#End Region ' PROPERTIES

#Region "User-invocation method"

    ''' <summary>
    ''' Applies one arithmetic action to every Number or Expression cell in all selected ranges. It
    ''' returns True when the user cancels a dialog, False with a message when the operand cannot be
    ''' evaluated, and otherwise True only if no cell failed. Each failing cell appends its own
    ''' message plus a line feed to errorMsg.
    ''' </summary>
    Public Shared Function InPlaceAction(owner As System.Windows.Forms.IWin32Window, tbl As Table, action As InPlaceActionEnum, ByRef errorMsg As String) As Boolean

      If tbl.lSelectedCellRanges.Count = 0 Then
        errorMsg = "No cells selected."
        Return False
      End If

      Dim c As Cell, s As String
      Dim operatingValue As GeneralValue = Nothing, operatorType As OperatorTypeEnum
      Dim rcp As RowColumnPair, v As GeneralValue
      Dim roundingPrecision As Integer, roundOption As Boolean
      Dim cellValue As GeneralValue

      ' Round takes a precision rather than an operand. For example, "2" gives roundingPrecision 2
      ' with roundOption False, and "3n" gives 3 with roundOption True, which the prompt describes
      ' as whole-number rounding.
      If action = InPlaceActionEnum.Round Then

        Dim inp As New InputBox

        If inp.ShowDialog(owner, _
                          "Enter the number to round to: " & _
                          vbLf & _
                          "0 to 15 implies number of digits after decimal;" & _
                          vbLf & _
                          "a number followed by 'n' implies whole number rounding:", _
                          "1", _
                          "In-place Round", _
                          InputBox.ValidationEnum.ValidationCallback, _
                          0, _
                          0, _
                          AddressOf InPlaceRoundArgValidating) <> Windows.Forms.DialogResult.OK Then
          ' Cancelling is not an error, so True is returned and no cell is touched.
          Return True
        End If

        ' The validator has already accepted this text, so the Integer.Parse calls here do not see
        ' malformed input.
        If inp.Response.EndsWith("n") Then
          roundOption = True
          roundingPrecision = Integer.Parse(inp.Response.Substring(0, inp.Response.Length - 1))
        Else
          roundingPrecision = Integer.Parse(inp.Response)
        End If

      ElseIf action <> InPlaceActionEnum.Abs Then

        Dim inp As New InputBox()
        Dim defaultText As String
        Dim responseText As String

        If action = InPlaceActionEnum.Multiply Then
          defaultText = "1"
          responseText = "multiply by"
        Else
          defaultText = "0"
          responseText = "add"
        End If

        If inp.ShowDialog(owner, _
                          "Enter number to " & responseText & ": ", _
                          defaultText, _
                          "In-place " & action.ToString) <> Windows.Forms.DialogResult.OK Then
          Return True
        End If

        ' The operand is evaluated as an expression attached read-only to the table's expression
        ' system, so it may refer to that system's symbols rather than being only a literal
        ' number.
        Dim me_ As New MathExpression

        me_.SetExpressionSystem(DirectCast(tbl.ExpressionSystem, ExpressionSystem), ExpressionSystemMemberTypeEnum.ReadOnly)
        me_.InputString = inp.Response
        If me_.Evaluate() Then
          operatingValue = New GeneralValue
          GeneralValue.Assign(me_.Value, operatingValue)
        Else
          errorMsg = "Could not evaluate operand expression: " & me_.ValidationLog
          ' The temporary expression is detached from the system on both the failure path and the
          ' success path.
          me_.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
          Return False
        End If

        me_.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)

      End If

      ' Cell.Text throws unless the table is open, so the table is opened here and closed again at
      ' the end only if it was closed on entry.
      Dim opened As Boolean = tbl.IsOpen
      If Not opened Then tbl.Open()

      v = New GeneralValue
      s = ""

      ' The operator is chosen once, outside the loop; Abs and Round never read operatorType.
      Select Case action
        Case InPlaceActionEnum.Abs
        Case InPlaceActionEnum.Add
          operatorType = OperatorTypeEnum.Plus
        Case InPlaceActionEnum.Multiply
          operatorType = OperatorTypeEnum.Times
      End Select

      For Each r As CellRange In tbl.lSelectedCellRanges
        For Each rcp In r
          c = tbl(rcp)
          ' Reading Value can trigger evaluation of a cell that has not been evaluated yet.
          cellValue = c.Value
          ' Text and Overridden cells are skipped silently and add nothing to errorMsg.
          If c.Descriptor = Cell.DescriptorEnum.Number OrElse _
             c.Descriptor = Cell.DescriptorEnum.Expression Then
            GeneralValue.Clear(v)

            If action = InPlaceActionEnum.Abs Then
              If GeneralValue.Abs(cellValue, v, s) Then
                ' The result's string form replaces the cell's text, so an expression cell is
                ' rewritten as its computed result.
                c.Text = v.ToString
              Else
                errorMsg &= s & vbLf
              End If

            ElseIf action = InPlaceActionEnum.Round Then
              If GeneralValue.Round(cellValue, roundingPrecision, roundOption, GeneralValue.RoundingTypeEnum.Standard, v, s) Then
                c.Text = v.ToString
              Else
                errorMsg &= s & vbLf
              End If

            Else
              If GeneralValue.Operate(cellValue, operatorType, operatingValue, v, s) Then
                c.Text = v.ToString
              Else
                errorMsg &= s & vbLf
              End If

            End If

          End If
        Next
      Next

      If Not opened Then tbl.Close()

      ' Succeeds only when no cell added a message.
      Return errorMsg = ""

    End Function

    ''' <summary>
    ''' Validates the Round dialog entry. A plain integer must lie between 0 and 15 inclusive.
    ''' Otherwise the entry must end in "n" with an integer before it, e.g. "3n"; that suffixed form
    ''' gets no range check here.
    ''' </summary>
    Private Shared Sub InPlaceRoundArgValidating(sender As Object, e As ValidatingEventArgs)
      Dim val As Integer
      Const msg As String = "Entry must be numeric between 0 and 15, inclusive."
      If Integer.TryParse(CStr(e.NewValue), val) Then
        If val < 0 OrElse 15 < val Then
          e.Cancel = True
          e.Message = msg
        End If
      Else
        Dim s As String = CStr(e.NewValue)
        If Not s.EndsWith("n") Then
          e.Cancel = True
          e.Message = "Entry must be numeric (indicating digits after decimal) or end with 'n' (indicating whole number rounding)."
        Else
          If Not Integer.TryParse(s.Substring(0, s.Length - 1), val) Then
            e.Cancel = True
            e.Message = "Entry must be numeric (indicating digits after decimal) or end with 'n' (indicating whole number rounding)."
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Asks how many columns to insert and where. The suggested count comes from the single
    ''' selected range's column count. Failing that, unless a column header is active, it comes from
    ''' an integer on the clipboard. For example, clipboard text "4" suggests 4; anything
    ''' non-integer leaves "1".
    ''' </summary>
    Public Shared Sub InsertColumns(tbl As Table)

      Dim defaultValue As String = "1"

      If tbl.lSelectedCellRanges.Count = 1 Then
        defaultValue = tbl.lSelectedCellRanges(0).ColumnCount.ToString
      ElseIf tbl.lActiveItem Is Nothing OrElse _
             tbl.lActiveItem.ItemType <> Table.ItemTypeEnum.ColumnHeader Then
        If Clipboard.ContainsText Then
          Dim s As String = CStr(Clipboard.GetText)
          Dim clipVal As Integer
          If Integer.TryParse(s, clipVal) Then defaultValue = clipVal.ToString
        End If
      End If

      Dim inp As New InputBox

      If inp.ShowDialog(Form.ActiveForm, "How many columns?", defaultValue, "Number of columns to insert", InputBox.ValidationEnum.IntegerMin, 1, 0, Nothing) = Windows.Forms.DialogResult.OK Then
        Dim startColumn As Integer
        ' Insertion starts at the active column header's index or the active cell's column. With
        ' nothing active, or any other item type, columns are appended after the last one.
        If tbl.lActiveItem Is Nothing Then
          startColumn = tbl.lColumns.Count
        ElseIf tbl.ActiveItem.ItemType = Table.ItemTypeEnum.ColumnHeader Then
          startColumn = DirectCast(tbl.ActiveItem, Table.Column).Index
        ElseIf tbl.ActiveItem.ItemType = Table.ItemTypeEnum.Cell Then
          startColumn = DirectCast(tbl.ActiveItem, Table.Cell).ColumnIndex
        Else
          startColumn = tbl.lColumns.Count
        End If

        InsertNewColumns(tbl, startColumn, CInt(inp.Number))
      End If

    End Sub

    ''' <summary>
    ''' Same flow as InsertColumns for rows. The clipboard fallback here applies whatever the active
    ''' item is, and only an active cell sets the start row; otherwise rows are appended at the end.
    ''' </summary>
    Public Shared Sub InsertRows(tbl As Table)

      Dim defaultValue As String = "1"

      If tbl.lSelectedCellRanges.Count = 1 Then
        defaultValue = tbl.lSelectedCellRanges(0).RowCount.ToString
      Else
        If Clipboard.ContainsText Then
          Dim s As String = CStr(Clipboard.GetText)
          Dim clipVal As Integer
          If Integer.TryParse(s, clipVal) Then defaultValue = clipVal.ToString
        End If
      End If

      Dim inp As New InputBox

      If inp.ShowDialog(Form.ActiveForm, "How many rows?", defaultValue, "Number of rows to insert", InputBox.ValidationEnum.IntegerMin, 1, 0, Nothing) = Windows.Forms.DialogResult.OK Then
        Dim startRow As Integer
        If tbl.lActiveItem Is Nothing OrElse _
           tbl.ActiveItem.ItemType <> Table.ItemTypeEnum.Cell Then
          startRow = tbl.lRows.Count
        Else
          startRow = DirectCast(tbl.ActiveItem, Table.Cell).RowIndex
        End If

        InsertNewRows(tbl, startRow, CInt(inp.Number))
      End If

    End Sub

    ''' <summary>
    ''' Sorts all rows on the active column, which comes from an active column header or an active
    ''' cell. Any other active item, or none, leaves the table unchanged.
    ''' </summary>
    Public Shared Sub Sort(tbl As Table, ascending As Boolean)

      Dim activeColumnIndex As Integer, undoIndices As List(Of Integer), i As Integer
      Dim activeRowIndex As Integer

      If tbl.lActiveItem Is Nothing Then Return
      If tbl.lActiveItem.ItemType = Table.ItemTypeEnum.ColumnHeader Then
        activeColumnIndex = DirectCast(tbl.lActiveItem, Table.Column).Index
        activeRowIndex = -1
      ElseIf tbl.lActiveItem.ItemType = Table.ItemTypeEnum.Cell Then
        activeColumnIndex = DirectCast(tbl.lActiveItem, Table.Cell).ColumnIndex
        activeRowIndex = DirectCast(tbl.lActiveItem, Table.Cell).RowIndex
      Else
        Return
      End If

      undoIndices = Nothing
      ' When undo tracking is on, the list collects each row's original index in the new order, so
      ' the sort can be reversed.
      If tbl.lTrackUndo Then undoIndices = New List(Of Integer)

      Dim alreadyOpen As Boolean = tbl.IsOpen
      If Not alreadyOpen Then tbl.Open()

      tbl.lRows.SortStacked(New Table.RowComparer(tbl, activeColumnIndex, ascending))

      ' After sorting, each row's lIndex still holds its old position. The loop records it and
      ' renumbers the rows 0..n-1. For example, rows at 0,1,2 sorted to the order 2,0,1 give
      ' undoIndices [2,0,1].
      For i = 0 To tbl.lRows.Count - 1
        If tbl.lTrackUndo Then undoIndices.Add(tbl.lRows(i).lIndex, False)
        tbl.lRows(i).lIndex = i
      Next

      If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordSorted(tbl, undoIndices))

      tbl.OnSorted(New EventArgs)

      If Not alreadyOpen Then tbl.Close()

      ' The active cell is restored to the same row and column position, not to the row that
      ' moved. It is skipped when a header was active (activeRowIndex -1).
      If activeRowIndex >= 0 Then tbl.ActiveItem = tbl(activeRowIndex, activeColumnIndex)

    End Sub

    ''' <summary>
    ''' Reorders the text of the single selected range by the values in the active cell's column,
    ''' without moving row objects. The active item is cast to Cell, so it must be a cell here.
    ''' </summary>
    Public Shared Sub SortRange(tbl As Table, ascending As Boolean)

      If tbl.lSelectedCellRanges.Count <> 1 Then Exit Sub

      Dim r As CellRange = tbl.lSelectedCellRanges(0)
      Dim c As Cell
      Dim items As New List(Of GeneralValue)
      Dim perm As New List(Of Integer)
      Dim i As Integer
      Dim activeColumnIndex As Integer = DirectCast(tbl.lActiveItem, Table.Cell).ColumnIndex
      ' Key column offset relative to the range's upper-left corner; r(i, j) takes range-relative
      ' offsets.
      Dim activeColumn As Integer = activeColumnIndex - r.IndicesUpperLeft.ColumnIndex

      ' perm starts as the identity 0..n-1 and is reordered together with items, so perm(i)
      ' becomes the original row offset of the i-th sorted value. For example, key values [5,2,9]
      ' ascending give perm [1,0,2].
      For i = 0 To r.RowCount - 1
        items.Add(tbl(r(i, activeColumn)).Value, False)
        perm.Add(i, False)
      Next

      items.SortStacked(New GeneralValue.GeneralValueComparer(ascending), perm)

      Dim alreadyOpen As Boolean = tbl.IsOpen
      If Not alreadyOpen Then tbl.Open()

      ' Each column's texts are first copied into a buffer and then written back. Writing in place
      ' would overwrite texts that later rows still need to read.
      Dim s() As String = New String(r.RowCount - 1) {}

      ' activeColumn is reused here as the loop counter over every column of the range, so all
      ' columns follow the key column's permutation.
      For activeColumn = 0 To r.ColumnCount - 1
        For i = 0 To r.RowCount - 1
          s(i) = tbl(r(perm(i), activeColumn)).Text
        Next

        For i = 0 To r.RowCount - 1
          c = tbl(r(i, activeColumn))
          ' Any undo for this sort comes only from the per-cell records the Text setter adds; no
          ' sort-level undo record is written.
          c.Text = s(i)
        Next
      Next

      tbl.OnSorted(New EventArgs)

      If Not alreadyOpen Then tbl.Close()

    End Sub

    ''' <summary>
    ''' Sorts only the rows spanned by the single selected range, on the active column, and puts
    ''' them back in the same block. Rows outside the block keep their positions and indices.
    ''' </summary>
    Public Shared Sub SortSelectedRows(tbl As Table, ascending As Boolean)

      If tbl.lSelectedCellRanges.Count <> 1 Then Exit Sub

      Dim activeColumnIndex As Integer, undoIndices As List(Of Integer)
      Dim i As Integer, undoIndicesIn As List(Of Integer)
      Dim activeRowIndex As Integer

      If tbl.lActiveItem.ItemType = Table.ItemTypeEnum.ColumnHeader Then
        activeColumnIndex = DirectCast(tbl.lActiveItem, Table.Column).Index
        activeRowIndex = -1
      ElseIf tbl.lActiveItem.ItemType = Table.ItemTypeEnum.Cell Then
        activeColumnIndex = DirectCast(tbl.lActiveItem, Table.Cell).ColumnIndex
        activeRowIndex = DirectCast(tbl.lActiveItem, Table.Cell).RowIndex
      Else
        Return
      End If

      Dim selectedRange As CellRange = tbl.lSelectedCellRanges(0)
      Dim selectedRows As New List(Of Table.Row)
      Dim initialRowIndex As Integer = selectedRange.IndicesUpperLeft.RowIndex

      undoIndices = Nothing
      undoIndicesIn = Nothing
      If tbl.lTrackUndo Then
        undoIndices = New List(Of Integer)
        undoIndicesIn = New List(Of Integer)
      End If

      ' RemoveAt at the same index each time works because every removal shifts the next selected
      ' row into that slot. undoIndicesIn keeps the block's original indices in their original
      ' order.
      For i = 0 To selectedRange.RowCount - 1
        If tbl.lTrackUndo Then undoIndicesIn.Add(tbl.lRows(initialRowIndex).lIndex, False)
        selectedRows.Add(tbl.lRows(initialRowIndex), False)
        tbl.lRows.RemoveAt(initialRowIndex)
      Next

      Dim alreadyOpen As Boolean = tbl.IsOpen
      If Not alreadyOpen Then tbl.Open()

      selectedRows.SortStacked(New Table.RowComparer(tbl, activeColumnIndex, ascending))

      ' undoIndices records the old indices in sorted order. Each row is renumbered to its new
      ' absolute position, offset by the block's first row.
      For i = 0 To selectedRows.Count - 1
        If tbl.lTrackUndo Then undoIndices.Add(selectedRows(i).lIndex, False)
        selectedRows(i).lIndex = i + initialRowIndex
      Next

      ' The sorted block goes back where it was removed, so rows after it regain their former
      ' positions.
      tbl.lRows.InsertRange(False, initialRowIndex, selectedRows)

      If tbl.lTrackUndo Then tbl.lUndoArgs.AddRecord(New UndoChangeRecordSorted(tbl, undoIndicesIn, undoIndices))
      tbl.OnSorted(New EventArgs)

      If Not alreadyOpen Then tbl.Close()

      If activeRowIndex >= 0 Then tbl.ActiveItem = tbl(activeRowIndex, activeColumnIndex)

    End Sub

#End Region ' USER- / PROGRAMMATIC-INVOCABLE METHODS

    Partial Public Class Cell
      Implements ITableItem
      Implements IComparable(Of Cell)
      Implements IDisposable

#Region "Fields and Properties"

      ''' <summary>
      ''' Layout rectangle of the cell, written by table layout code and exposed through Bounds.
      ''' </summary>
      Friend lBounds As RectangleF
      Private lColumn As Column
      Private lContourColor As Color
      Friend dependencies As List(Of tblMathExpression) = New List(Of tblMathExpression)
      Private lDescriptor As DescriptorEnum
      Private lDisplayValue As CellDisplayValue
      ''' <summary>
      ''' Matches Table.evaluationStamp when the cell was evaluated in the current pass.
      ''' InvalidateEvaluation stores the negated stamp, and the constructor starts one below the
      ''' table's stamp so a new cell never matches.
      ''' </summary>
      Friend lEvaluationStamp As Int64 ' stamp - Table.evaluationStamp at time of last evaluation
      Private lExpression As tblMathExpression
      Friend funcOffsetIsIndependent As Boolean
      Friend funcOffsetIsIListed As Boolean
      Private lHasContourColor As Boolean
      Private lIsEvaluated As Boolean
      Friend isEvaluating As Boolean
      Private lIsExpressionValid As Boolean
      Private isZeroByDefault As Boolean
      Private lRow As Row
      Private lTable As Table
      Private lText As String = ""
      Private lValidationLog As String
      ''' <summary>
      ''' Created in the constructor and never replaced; updates go through Assign, Clear or
      ''' SetError on this same object.
      ''' </summary>
      Private lValue As GeneralValueGraphical
      Private lIsDisposed As Boolean

      ReadOnly Property Bounds As RectangleF Implements ITableItem.Bounds
        Get
          Return lBounds
        End Get
      End Property

      ReadOnly Property Column As Column
        Get
          Return lColumn
        End Get
      End Property

      ReadOnly Property ColumnIndex As Integer
        Get
          Return lColumn.Index
        End Get
      End Property

      ReadOnly Property ContourColor As Color
        Get
          Return lContourColor
        End Get
      End Property

      ReadOnly Property Descriptor As DescriptorEnum
        Get
          Return lDescriptor
        End Get
      End Property

      ReadOnly Property DisplayValue As CellDisplayValue
        Get
          Return lDisplayValue
        End Get
      End Property

      ReadOnly Property EvaluationStamp As Int64
        Get
          Return lEvaluationStamp
        End Get
      End Property

      ReadOnly Property Expression As tblMathExpression
        Get
          Return lExpression
        End Get
      End Property

      ReadOnly Property HasContourColor As Boolean
        Get
          Return lHasContourColor
        End Get
      End Property

      ReadOnly Property Indices As RowColumnPair
        Get
          Dim rcp As New RowColumnPair(RowIndex, ColumnIndex)
          Return rcp
        End Get
      End Property

      ''' <summary>
      ''' An Overridden cell counts as blank only when it is already evaluated and its value is an
      ''' empty text. Value is read only after IsEvaluated is confirmed, so this check never
      ''' triggers evaluation. Other cells are blank when their raw text is empty.
      ''' </summary>
      Public ReadOnly Property IsBlank() As Boolean Implements ITableItem.IsBlank
        Get
          If lDescriptor = DescriptorEnum.Overridden Then
            If Not IsEvaluated OrElse lValue.ValueType <> ValueTypeEnum.Text OrElse Me.Value.Text <> "" Then Return False
          Else
            If lText <> "" Then Return False
          End If
          Return True
        End Get
      End Property

      ReadOnly Property IsEvaluated As Boolean
        Get
          Return lIsEvaluated
        End Get
      End Property

      ReadOnly Property IsExpressionValid As Boolean
        Get
          Return lIsExpressionValid
        End Get
      End Property

      Public ReadOnly Property ItemType As ItemTypeEnum Implements ITableItem.ItemType
        Get
          Return ItemTypeEnum.Cell
        End Get
      End Property

      ReadOnly Property Row As Row
        Get
          Return lRow
        End Get
      End Property

      ReadOnly Property RowIndex As Integer
        Get
          Return lRow.Index
        End Get
      End Property

      ReadOnly Property Table As Table Implements ITableItem.Table
        Get
          Return lTable
        End Get
      End Property

      ''' <summary>
      ''' A static table stores the text and assigns it straight to the value, with no parse, undo
      ''' or open check. Otherwise the table must be open; identical text and any edit to an
      ''' Overridden cell are ignored. An undo record holding the old text is added before the
      ''' change, then the new text is parsed.
      ''' </summary>
      Property Text As String Implements ITableItem.Text
        Get
          Return lText
        End Get
        Set(ByVal value As String)
          If lTable.IsStatic Then
            lText = value
            GeneralValue.Assign(value, lValue)
          Else
            If Not lTable.lIsOpen Then Throw New Exception("Table not open for editing.")
            If lText <> value Then
              If lDescriptor = Cell.DescriptorEnum.Overridden Then Exit Property
              If lTable.lTrackUndo Then lTable.lUndoArgs.AddRecord(New UndoChangeRecordText(UndoChangeType.CellText, lTable, lText, RowIndex, ColumnIndex))
              lText = value
              Parse(False, False)
            End If
          End If
        End Set
      End Property

      ReadOnly Property ValidationLog As String
        Get
          Return lValidationLog
        End Get
      End Property

      ''' <summary>
      ''' Lazy evaluation: an unevaluated cell is evaluated on read. During layout or drawing only
      ''' Number cells are evaluated, so other cells return their current, possibly cleared, value.
      ''' </summary>
      ReadOnly Property Value As GeneralValueGraphical
        Get
          If Not Me.lIsEvaluated Then
            If lDescriptor = DescriptorEnum.Number OrElse Not Me.lTable.isLayingOutOrDrawing Then Evaluate()
          End If
          Return lValue
        End Get
      End Property

#End Region ' PROPERTIES

#Region "Implemented or Overridden Methods"

      ''' <summary>
      ''' Compares the stored values directly and does not trigger evaluation of either cell.
      ''' </summary>
      Public Function CompareTo(ByVal other As Cell) As Integer Implements IComparable(Of Cell).CompareTo
        Return lValue.CompareTo(other.lValue)
      End Function

#End Region ' IMPLEMENTED or OVERRIDDEN METHODS

#Region "Methods"

      ''' <summary>
      ''' Returns at once if already evaluated. A table outside any expression system, and not
      ''' importing, only gets a log message; the cell stays unevaluated and False is returned. The
      ''' statistics block at the end still runs in that case.
      ''' </summary>
      Friend Function Evaluate() As Boolean
        If lIsEvaluated Then Return True
        If lTable.ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.None AndAlso _
           Not lTable.isImportingData Then
          lValidationLog = "Table not added to expression system."
        Else
          ' The cell is marked as evaluating and pushed on the table's stack; both are undone at
          ' the end of the branch.
          isEvaluating = True
          lTable.evaluatingCells.Push(Me)
          Dim prevEvaluatingRowIndex As Integer = lTable.EvaluatingRowIndex
          ' The table's and column's evaluating row is switched to this cell's row only when it
          ' differs. It is put back afterwards, so a nested evaluation of a cell in another row
          ' restores the caller's row.
          If prevEvaluatingRowIndex <> RowIndex Then
            lTable.EvaluatingRowIndex = RowIndex
            lColumn.EvaluatingRowIndex = RowIndex
          End If
          Select Case lDescriptor
            Case Cell.DescriptorEnum.Expression, Cell.DescriptorEnum.Overridden
              If lDescriptor = Cell.DescriptorEnum.Expression Then
                ' A blank expression cell evaluates to 0 with no units rather than to an error.
                If IsBlank Then
                  lValidationLog = "OK (cell expression blank)."
                  GeneralValue.SetNumberAndUnits(lValue, 0, Nothing)
                ElseIf lExpression.Evaluate Then
                  lValidationLog = "OK (cell expression evaluated)."
                  GeneralValue.Assign(lExpression.Value, lValue)
                Else
                  lValidationLog = "Cell expression not evaluated: " & lExpression.ValidationLog
                  lValue.SetError("(?)")
                End If
              Else
                Select Case lColumn.Descriptor
                  Case Column.DescriptorEnum.Expression
                    If DirectCast(lColumn.HeaderExpression, tblMathExpression).Evaluate Then
                      lValidationLog = "OK (column expression evaluated)."
                      GeneralValue.Assign(lColumn.HeaderExpression.Value, lValue)
                    Else
                      lValidationLog = "Column expression not evaluated: " & lColumn.HeaderExpression.ValidationLog
                      lValue.SetError("(?)")
                    End If
                  Case Column.DescriptorEnum.SymbolExpressionDefined, Column.DescriptorEnum.SymbolGlobalDefined
                    If DirectCast(lColumn.HeaderExpression, tblMathExpression).Evaluate Then
                      If lColumn.SymbolDef.Evaluate Then
                        lValidationLog = "OK (column symbol evaluated)."
                        GeneralValue.Assign(lColumn.SymbolDef.Value, lValue)
                      Else
                        lValidationLog = "Column symbol not evaluated: " & lColumn.SymbolDef.ValidationLog
                        lValue.SetError("(?)")
                      End If
                    Else
                      lValidationLog = "Column symbol not evaluated: " & lColumn.HeaderExpression.ValidationLog
                      lValue.SetError("(?)")
                    End If
                End Select

              End If
            ' A Number cell's value is left as parsed; only its units come from the column's RQV
            ' expression. That expression must evaluate to the number 1 carrying units; a value
            ' such as 2 is rejected and the units are cleared with a log message.
            Case Cell.DescriptorEnum.Number
              If lColumn.RQVExpression Is Nothing Then
                lValue.Units = Nothing
              Else
                Dim ex As tblMathExpression = lColumn.RQVExpression
                If Not ex.Evaluate OrElse _
                   ex.Value.ValueType <> ValueTypeEnum.Number OrElse _
                   ex.Value.Number <> 1 Then
                  lValidationLog = "Units not applied: if cell value is a number, column request for value must only be units."
                  lValue.Units = Nothing
                Else
                  lValue.Units = ex.Value.Units
                End If
              End If
          End Select

          ' A display value is kept only for non-Number, non-Text cells that have a value and
          ' whose column has both a header and an RQV expression. Otherwise any existing one is
          ' dropped.
          If lValue.ValueType <> ValueTypeEnum.None AndAlso _
             lDescriptor <> Cell.DescriptorEnum.Number AndAlso _
             lDescriptor <> Cell.DescriptorEnum.Text AndAlso _
             Me.Column.HeaderExpression IsNot Nothing AndAlso _
             Me.Column.RQVExpression IsNot Nothing Then
            If lDisplayValue Is Nothing Then lDisplayValue = New CellDisplayValue(Me)
            lDisplayValue.Update()
          Else
            lDisplayValue = Nothing
          End If

          ' Every non-Overridden cell's value is copied into the column's constEx value.
          If lDescriptor <> Cell.DescriptorEnum.Overridden Then GeneralValue.Assign(lValue, Me.Column.constEx.Value)

          If prevEvaluatingRowIndex <> RowIndex Then
            lTable.EvaluatingRowIndex = prevEvaluatingRowIndex
            lColumn.EvaluatingRowIndex = prevEvaluatingRowIndex
            ' The column's isEveryCellInvalidated flag is reset only on the path where the row
            ' index was switched.
            lColumn.isEveryCellInvalidated = False
          End If

          If lValue.ValueType = ValueTypeEnum.None AndAlso Not lValue.HasError Then
            lValidationLog = "Evaluated to a null value."
          End If

          ' Stamping with the current pass marks the cell as done for this pass, which
          ' InvalidateEvaluation checks during a table evaluation.
          lEvaluationStamp = lTable.evaluationStamp

          lIsEvaluated = True

          lTable.evaluatedCells.Add(Me, False)

          UpdateTextRendering(Me)

          ' update contour color info
          UpdateContourColor(Me)

          ' Marks the table layout as outdated, since the new value may change the rendered text.
          lTable.isLayoutUpdated = False

          lTable.evaluatingCells.Pop()
          isEvaluating = False
        End If

        ' Updates table-wide statistics. Any cell that is not a unitless Number clears its row's
        ' and column's AllCellsNumbers, and Text cells may raise the longest-text record. Nonzero
        ' numbers widen the log10 range, e.g. 250 gives about 2.398. Zero is skipped because
        ' Log10(0) is negative infinity.
        If lDescriptor <> Cell.DescriptorEnum.Number OrElse _
           lValue.ValueType <> ValueTypeEnum.Number OrElse _
           lValue.Units IsNot Nothing Then
          If Descriptor = DescriptorEnum.Text Then
            If lText.Length > lTable.maxTextLength Then
              lTable.maxLengthText = lText
              lTable.maxTextLength = lText.Length
            End If
          End If
          lColumn.AllCellsNumbers = False
          lRow.AllCellsNumbers = False
        ElseIf lValue.Number <> 0 Then
          Dim d As Double = Math.Log10(Math.Abs(lValue.Number))
          lTable.maxLogNumber = Math.Max(lTable.maxLogNumber, d)
          lTable.minLogNumber = Math.Min(lTable.minLogNumber, d)
        End If

        Return lIsEvaluated
      End Function

      Friend Shared Sub InvalidateEvaluation(ByVal c As Cell)
        InvalidateEvaluation(c, False)
      End Sub

      ''' <summary>
      ''' Does nothing for an unevaluated cell. It also does nothing during a table evaluation pass
      ''' (unless internal dependencies are being evaluated) when the cell was already evaluated in
      ''' that pass. Only Expression and Overridden cells lose their value; Number and Text cells
      ''' keep it and are merely flagged.
      ''' </summary>
      Friend Shared Sub InvalidateEvaluation(ByVal c As Cell, ByVal suppressNotifyEvent As Boolean)
        If Not c.lIsEvaluated Then Exit Sub
        Dim t As Table = c.lTable
        If t.lIsEvaluating AndAlso _
           Not t.lIsEvaluatingInternalDependencies AndAlso _
           c.lEvaluationStamp = t.evaluationStamp Then Exit Sub
        ' The negated stamp differs from the current one, so the cell is no longer treated as
        ' evaluated in this pass.
        c.lEvaluationStamp = -t.evaluationStamp
        c.lIsEvaluated = False
        If c.lDescriptor = Cell.DescriptorEnum.Overridden Then
          GeneralValue.Clear(c.lValue)
        ElseIf c.lDescriptor = Cell.DescriptorEnum.Expression Then
          GeneralValue.Clear(c.lValue)
          MathExpression.InvalidateEvaluation(c.lExpression)
        End If
        If c.lDisplayValue IsNot Nothing Then CellDisplayValue.Invalidate(c.lDisplayValue)
        c.lValidationLog = "Value cleared; needs evaluation."
        If Not suppressNotifyEvent Then t.NotifyEvaluationOutdated(c)
      End Sub

      ''' <summary>
      ''' Invalidates only cached sizes, of the value and of any display value; the evaluated value
      ''' is kept.
      ''' </summary>
      Friend Shared Sub InvalidateSize(ByVal c As Cell)
        c.lValue.InvalidateSize()
        If c.lDisplayValue IsNot Nothing Then CellDisplayValue.Invalidate(c.lDisplayValue)
      End Sub

      ''' <summary>
      ''' Copies a cell's state into another cell of a table. An expression is created or removed on
      ''' dest to match source, and only its input string is copied, not its evaluation. The same
      ''' statistics as at the end of Evaluate are updated for dest.
      ''' </summary>
      Public Shared Sub Match(ByVal source As Cell, ByVal dest As Cell)
        dest.lContourColor = source.lContourColor
        dest.lDescriptor = source.lDescriptor
        dest.lHasContourColor = source.lHasContourColor
        dest.lIsExpressionValid = source.lIsExpressionValid
        dest.lIsEvaluated = source.lIsEvaluated
        dest.lValidationLog = source.lValidationLog
        dest.lText = source.lText
        If source.lExpression Is Nothing Then
          If dest.lExpression IsNot Nothing Then ModifyExpression(dest, False)
        Else
          If dest.lExpression Is Nothing Then ModifyExpression(dest, True)
          dest.lExpression.InputString = source.lExpression.InputString
        End If
        GeneralValueGraphical.Assign(source.lValue, dest.lValue)
        If dest.lDescriptor <> Cell.DescriptorEnum.Number OrElse _
           dest.lValue.ValueType <> ValueTypeEnum.Number OrElse _
           dest.lValue.Units IsNot Nothing Then
          If dest.Descriptor = DescriptorEnum.Text Then
            If dest.lText.Length > dest.lTable.maxTextLength Then
              dest.lTable.maxLengthText = dest.lText
              dest.lTable.maxTextLength = dest.lText.Length
            End If
          End If
          dest.Column.AllCellsNumbers = False
          dest.Row.AllCellsNumbers = False
        ElseIf dest.lValue.Number <> 0 Then
          Dim d As Double = Math.Log10(Math.Abs(dest.lValue.Number))
          dest.lTable.maxLogNumber = Math.Max(dest.lTable.maxLogNumber, d)
          dest.lTable.minLogNumber = Math.Min(dest.lTable.minLogNumber, d)
        End If
        ' The display value is removed when source has none. It is cloned only when dest has none,
        ' so an existing dest display value is kept.
        If source.lDisplayValue Is Nothing Then
          If dest.lDisplayValue IsNot Nothing Then dest.lDisplayValue = Nothing
        Else
          If dest.lDisplayValue Is Nothing Then dest.lDisplayValue = DirectCast(source.lDisplayValue.Clone(dest), CellDisplayValue)
        End If
      End Sub

      ''' <summary>
      ''' Creating attaches a new expression as a persistent member of the table's expression
      ''' system, using the table's font. Removing detaches the expression from the system before
      ''' dropping it.
      ''' </summary>
      Private Shared Sub ModifyExpression(ByVal c As Cell, ByVal create As Boolean)
        If create Then
          c.lExpression = New tblMathExpression(c)
          c.lExpression.SetFont(c.lTable.lFontFamily, c.lTable.lFontSize)
          MathExpression.SetExpressionSystem(c.lExpression, c.lTable, ExpressionSystemMemberTypeEnum.Persistent)
        Else
          c.lExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
          c.lExpression = Nothing
        End If
      End Sub

      ''' <summary>
      ''' Every new cell is registered in its row's outdatedCells. UpdateForColumnType runs last,
      ''' once row, column and value exist, and only for tables that are not static.
      ''' </summary>
      Friend Sub New(ByVal table As Table, ByVal row As Row, ByVal col As Column)
        lTable = table
        lEvaluationStamp = table.evaluationStamp - 1
        lValue = New GeneralValueGraphical(table)
        lRow = row
        lRow.outdatedCells.Add(Me, False)
        lColumn = col
        If Not lTable.IsStatic Then UpdateForColumnType(Me)
      End Sub

#End Region ' METHODS

    End Class

  End Class

End Namespace
