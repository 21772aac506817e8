' Implements expression-language functions: flattening nested arrays into one two-dimensional
' array, a lazily evaluated If, searching a range by value or by predicate, trapezoidal integrals,
' interpolation in a table, and iteration that maps, sums or multiplies an expression over a
' range. Each function takes unevaluated subexpression operands and evaluates them only when
' needed. On success it writes its result into the ByRef returnValue and returns True; otherwise
' it sets errorMessage and returns False. IndexOfX and the Iterate array paths get the bound
' variable's SymbolDefinition through its atom and set its value before each evaluation of the
' expression, so the symbol still holds the last value set when they return. The flatten helpers
' share row and column cursors that are passed ByRef.
Option Explicit On
Option Infer Off
Imports System.Collections.Generic
Imports MainClassLibrary.Math1
Imports MainClassLibrary.MathExpressions.FunctionManager
Imports MainClassLibrary.OnePointDelegates
Imports MainClassLibrary.Text.RegularExpressions
Namespace MathExpressions
Partial Public Class FunctionManager


  Partial Private Class FunctionsSubexpression
    ''' <summary>
    ''' Works in two passes. The first pass measures and validates the output shape: each source
    ''' row's height is the leaf row count of its first element, and every other element in that row
    ''' must match it. Each row's leaf width must equal the width of row 0. The second pass copies
    ''' leaves into the sized array. For example, a 1x2 source holding a 2x2 array and a 2x1 array
    ''' gives 3 columns and 2 rows, so the result is a 2x3 array.
    ''' </summary>
    Public Shared Function FlattenArray(
      sx As SubexpressionOperand,
      ByRef returnValue As GeneralValue,
      ByRef errorMessage As String) As Boolean

      Dim sx1 As String = ""
      Dim source As New GeneralValue
      Dim totalRows As Integer
      Dim totalCols As Integer
      Dim i As Integer
      Dim colIndex As Integer
      Dim rowIndex As Integer
      Dim j As Integer
      Dim retArray(,) As GeneralValue
      Dim rowSize As List(Of Integer)
      Dim newIndexSave As Integer
      If Not sx.Evaluate(source, sx1) Then
        errorMessage = "The argument representing the array could not be evaluated: " & sx1
        Return False
      End If
      If source.ValueType <> ValueTypeEnum.Array Then
        errorMessage = "The argument does not evaluate to an array."
        Return False
      End If
      rowSize = New List(Of Integer)({})   '   Indexed by row from 0 to TotalRows-1, and gives the number of columns in the source row.
      ' The target width is measured on source row 0 alone. A nested element there adds its leaf
      ' column count, measured along its own first row; a scalar adds 1.
      For i = 0 To source.ArrayColumnBound
        If source(0, i).ValueType = ValueTypeEnum.Array Then
          FlattenArrayGetArrayColCountRecursive(source(0, i), totalCols)
        Else
          totalCols += 1
        End If
      Next
      ' newIndexSave is reused here as the height of the current source row, taken from the leaf
      ' row count of its first element.
      For rowIndex = 0 To source.ArrayRowBound
        newIndexSave = 0
        If source(rowIndex, 0).ValueType = ValueTypeEnum.Array Then
          FlattenArrayGetArrayRowCountRecursive(source(rowIndex, 0), newIndexSave)
        Else
          newIndexSave = 1
        End If
        ' Records each row's height so the fill pass can advance the output row cursor by exactly
        ' that many rows.
        rowSize.Add(newIndexSave, False)
        totalRows += newIndexSave
        colIndex = 0
        ' colIndex is rebuilt for this row so that its total width can be compared with totalCols
        ' after the loop.
        For i = 0 To source.ArrayColumnBound
          j = 0
          If source(rowIndex, i).ValueType = ValueTypeEnum.Array Then
            FlattenArrayGetArrayRowCountRecursive(source(rowIndex, i), j)
          Else
            j = 1
          End If
          ' All elements in one source row must span the same number of output rows; otherwise the
          ' row would not tile into a rectangle.
          If newIndexSave <> j Then
            errorMessage = "At row, column (" & rowIndex.ToString & ", " & i.ToString &
              "), the number of rows in the nested array is incompatible with others in the same row."
            Return False
          End If
          If source(rowIndex, i).ValueType = ValueTypeEnum.Array Then
            FlattenArrayGetArrayColCountRecursive(source(rowIndex, i), colIndex)
          Else
            colIndex += 1
          End If
        Next
        ' The row's width is rejected unless it equals row 0's width, e.g. 3 leaves in row 0
        ' against 4 in this row.
        If totalCols <> colIndex Then
          errorMessage = "At row (" & rowIndex.ToString &
            "), the number of columns in the nested array is incompatible with other rows."
          Return False
        End If
      Next
      ' The shape is fixed here from the validated totals, so every write in the fill pass falls
      ' inside these bounds.
      ReDim retArray(totalRows - 1, totalCols - 1)
      i = 0
      ' i is the output row where the current source row starts. colIndex is the output column for
      ' the next element.
      For rowIndex = 0 To source.ArrayRowBound
        colIndex = 0
        For j = 0 To source.ArrayColumnBound
          If source(rowIndex, j).ValueType = ValueTypeEnum.Array Then
            ' The recursive fill moves i while it walks the block's rows. Restoring it makes the
            ' next element in the same source row start on the same output row.
            newIndexSave = i
            FlattenArraySetArrayValuesRecursive(source(rowIndex, j), retArray, i, colIndex)
            i = newIndexSave
          Else
            ' Scalars are cloned so that the result does not share value objects with the source
            ' array.
            retArray(i, colIndex) = source(rowIndex, j).Clone
          End If
          ' After a nested block, colIndex points at the block's last written column, so this
          ' single increment steps past the block. After a scalar, it steps one column.
          colIndex += 1
        Next
        ' Moves down by the height recorded for this source row in the first pass, e.g. 2 for a
        ' row whose elements are 2-row blocks.
        i += rowSize(rowIndex)
      Next
      ' Cross-checks the fill pass against the measured totals. colIndex here is the width reached
      ' on the last source row.
      If i <> totalRows Then
        errorMessage = "The last row index evaluated didn't match the row count: " & i.ToString & " <> " & totalRows.ToString
        Return False
      End If
      If colIndex <> totalCols Then
        errorMessage = "The last column index evaluated didn't match the column count: " & colIndex.ToString & " <> " & totalCols.ToString
        Return False
      End If
      returnValue.Array = retArray
      Return True
    End Function

    ''' <summary>
    ''' Adds the number of leaf columns reached by following the first row of val, expanding nested
    ''' arrays in that row recursively. A scalar adds 1. For a 2x3 array of scalars, colCount grows
    ''' by 3. The count accumulates into the caller's variable, so callers start it at 0 when they
    ''' want one element's width.
    ''' </summary>
    Public Shared Sub FlattenArrayGetArrayColCountRecursive(val As GeneralValue, ByRef colCount As Integer)

      If val.ValueType = ValueTypeEnum.Array Then
        For i As Integer = 0 To val.ArrayColumnBound
          FlattenArrayGetArrayColCountRecursive(val(0, i), colCount)
        Next
      Else
        colCount += 1
      End If

    End Sub
    ''' <summary>
    ''' Mirror of the column count: adds the leaf rows reached by following the first column of val,
    ''' recursively. A scalar adds 1, so a 2x3 array of scalars adds 2.
    ''' </summary>
    Public Shared Sub FlattenArrayGetArrayRowCountRecursive(val As GeneralValue, ByRef rowCount As Integer)

      If val.ValueType = ValueTypeEnum.Array Then
        For i As Integer = 0 To val.ArrayRowBound
          FlattenArrayGetArrayRowCountRecursive(val(i, 0), rowCount)
        Next
      Else
        rowCount += 1
      End If

    End Sub

    ''' <summary>
    ''' Writes every leaf of val into valArray, starting at the two cursors. On return the row
    ''' cursor is back at its starting value, and the column cursor sits on the last column written.
    ''' A scalar val writes nothing, so callers pass only arrays.
    ''' </summary>
    Public Shared Sub FlattenArraySetArrayValuesRecursive(ByRef val As GeneralValue,
                                                          ByRef valArray(,) As GeneralValue,
                                                          ByRef currentRowIndex As Integer,
                                                          ByRef currentColIndex As Integer)

      Dim tempI As Integer
      Dim colSaver As Integer
      Dim rowSaver As Integer
      Dim indexSaver As Integer

      If val.ValueType = ValueTypeEnum.Array Then
        rowSaver = currentRowIndex
        ' indexSaver keeps the block's starting column, which is used to compute the final column
        ' cursor.
        indexSaver = currentColIndex
        For i As Integer = 0 To val.ArrayRowBound
          ' Each inner row of the block restarts at the block's left edge.
          colSaver = currentColIndex
          For j As Integer = 0 To val.ArrayColumnBound
            If val(i, j).ValueType = ValueTypeEnum.Array Then
              ' The nested call restores the row cursor itself, and tempI guards it as well, so
              ' the following cells in this inner row stay on the same output row.
              tempI = currentRowIndex
              FlattenArraySetArrayValuesRecursive(val(i, j), valArray, currentRowIndex, currentColIndex)
              currentRowIndex = tempI
            Else
              valArray(currentRowIndex, currentColIndex) = val(i, j).Clone
            End If
            currentColIndex += 1
          Next
          ' Advances the row cursor by the leaf height of this inner row, measured from its first
          ' element, before the next inner row is placed.
          tempI = 0
          FlattenArrayGetArrayRowCountRecursive(val(i, 0), tempI)
          currentRowIndex += tempI
          ' Returns to the block's left edge for the next inner row.
          currentColIndex = colSaver
        Next
        ' The block occupies rows from rowSaver downward. The caller steps rows by its own height
        ' table, so the row cursor is handed back unchanged.
        currentRowIndex = rowSaver
        ' Leaves the column index on the last column written (start plus the leaf width, less one), not
        ' one past it; the caller's own increment then moves past the block. For a 2x3 block
        ' placed at column 4, this sets 6 and the caller's += 1 gives 7.
        tempI = 0
        FlattenArrayGetArrayColCountRecursive(val, tempI)
        currentColIndex = indexSaver + tempI - 1
      End If

    End Sub
    ''' <summary>
    ''' If function stuff
    ''' </summary>
    Public Shared Function [If](
            testExpression As SubexpressionOperand,
            sxIfTrue As SubexpressionOperand,
            sxIfFalse As SubexpressionOperand,
            ByRef returnValue As GeneralValue,
            ByRef errorMessage As String) As Boolean

      Dim s As String = ""
      Dim x As New GeneralValue
      ' Only the branch selected by the test is evaluated, so an expression in the unused slot is
      ' never run and cannot fail the call. x is reused to hold the test result and then the
      ' branch result.
      If testExpression.Evaluate(x, s) Then
        If x.ValueType = ValueTypeEnum.Boolean Then
          If x.Boolean Then
            If sxIfTrue.Evaluate(x, s) Then
              GeneralValue.Assign(x, returnValue)
            Else
              errorMessage = "Expression in 'True' slot not evaluable:" & s
              Return False
            End If
          Else
            If sxIfFalse.Evaluate(x, s) Then
              GeneralValue.Assign(x, returnValue)
            Else
              errorMessage = "Expression in 'False' slot not evaluable:" & s
              Return False
            End If
          End If
        Else
          errorMessage = "Test expression does not evaluate to a Boolean."
          Return False
        End If
      Else
        errorMessage = "Test expression not evaluable: " & s
        Return False
      End If
      Return True

    End Function
    ''' <summary>
    ''' Searches the flattened range for elements equal to the evaluated value and returns
    ''' zero-based positions. For ary = {5, 7, 5} and value 5: First gives 0, Last gives 2, and All
    ''' gives a 2x1 column holding 0 and 2. For value 9 the result is -1. A failed search still
    ''' returns True.
    ''' </summary>
    Public Shared Function IndexOf(
      sxVal As SubexpressionOperand,
      rangeVariable As SubexpressionOperand,
      disambiguator As SubexpressionOperand,
      ByRef returnValue As GeneralValue,
      ByRef errorMessage As String) As Boolean

      Dim ary() As GeneralValue = Nothing
      Dim dis As DisambiguatorEnum
      Dim gvr As New GeneralValue
      Dim startIndex As Integer
      Dim endIndex As Integer
      Dim newIndex As Integer
      Dim i As Integer
      Dim indexList As List(Of Integer)
      Dim ary2(,) As GeneralValue

      ' GetValueArray supplies the range as a one-dimensional array of values. The indices
      ' returned refer to positions in that array.
      If Not GetValueArray(rangeVariable, errorMessage, ary) Then
        Return False
      End If
      ' With no disambiguator, the search defaults to the first match. The keywords are matched as
      ' exact, case-sensitive text.
      If disambiguator Is Nothing Then
        dis = DisambiguatorEnum.First
      Else
        If Not disambiguator.Evaluate(gvr, errorMessage) Then
          errorMessage = "Failed to evaluate disambiguator: " & errorMessage
          Return False
        End If
        If gvr.ValueType <> ValueTypeEnum.Text Then
          errorMessage = "Disambiguator is supposed to be a key word (text)."
          Return False
        End If
        Select Case gvr.Text
          Case "All"
            dis = DisambiguatorEnum.All
          Case "First"
            dis = DisambiguatorEnum.First
          Case "Last"
            dis = DisambiguatorEnum.Last
        End Select
      End If
      ' Last is handled by walking backward from the end, so the first hit in loop order is the
      ' last match in the array.
      If dis = DisambiguatorEnum.Last Then
        endIndex = 0
        startIndex = ary.Length - 1
        newIndex = -1
      Else
        startIndex = 0
        endIndex = ary.Length - 1
        newIndex = 1
      End If

      ' The search value is evaluated after the range and the disambiguator, and it reuses gvr.
      If Not sxVal.Evaluate(gvr, errorMessage) Then
        errorMessage = "Failed to evaluate specified value: " & errorMessage
        Return False
      End If
      ' Equality is decided by GeneralValue's = operator, element by element.
      If dis = DisambiguatorEnum.All Then
        indexList = New List(Of Integer)({})
        For i = startIndex To endIndex Step newIndex
          If ary(i) = gvr Then
            indexList.Add(i, False)
          End If
        Next
        ' A single match is returned as a scalar index, not as a 1x1 array. Two or more matches
        ' are returned as an n x 1 column in ascending order.
        If indexList.Count = 1 Then
          GeneralValue.Assign(indexList.Item(0), returnValue)
          Return True
        ElseIf indexList.Count > 0 Then
          ReDim ary2(indexList.Count - 1, 0)
          For i = 0 To indexList.Count - 1
            ary2(i, 0) = New GeneralValue
            ary2(i, 0).Number = indexList(i)
          Next
          returnValue.Array = ary2
          Return True
        End If
      Else
        ' For First and Last, the search stops at the first element that compares equal in walk
        ' order.
        For i = startIndex To endIndex Step newIndex
          If ary(i) = gvr Then
            returnValue.Number = i
            Return True
          End If
        Next
      End If
      ' Reached when nothing matched, including All with zero matches. -1 signals "not found" and
      ' is not an error.
      returnValue.Number = -1
      Return True

    End Function

    ''' <summary>
    ''' Like IndexOf, but an element matches when the predicate expression, evaluated with var bound
    ''' to that element, yields Boolean True. Results that are False or not Boolean count as no
    ''' match and raise no error. The disambiguator and the return shapes are the same as in
    ''' IndexOf.
    ''' </summary>
    Public Shared Function IndexOfX(
            var As SubexpressionAtom,
            rangeVariable As SubexpressionOperand,
            expression As SubexpressionOperand,
            disambiguator As SubexpressionOperand, ByRef returnValue As GeneralValue,
            ByRef errorMessage As String) As Boolean

      Dim ary() As GeneralValue = Nothing
      Dim dis As DisambiguatorEnum
      Dim gvr As New GeneralValue
      Dim startIndex As Integer
      Dim endIndex As Integer
      Dim newIndex As Integer
      Dim i As Integer
      Dim indexList As List(Of Integer)
      Dim ary2(,) As GeneralValue
      Dim symAtom As AtomSymbol
      Dim symDef As SymbolDefinition

      If Not GetValueArray(rangeVariable, errorMessage, ary) Then
        Return False
      End If
      If disambiguator Is Nothing Then
        dis = DisambiguatorEnum.First
      Else
        If Not disambiguator.Evaluate(gvr, errorMessage) Then
          errorMessage = "Failed to evaluate disambiguator: " & errorMessage
          Return False
        End If
        If gvr.ValueType <> ValueTypeEnum.Text Then
          errorMessage = "Disambiguator is supposed to be a key word (text)."
          Return False
        End If
        Select Case gvr.Text
          Case "All"
            dis = DisambiguatorEnum.All
          Case "First"
            dis = DisambiguatorEnum.First
          Case "Last"
            dis = DisambiguatorEnum.Last
        End Select
      End If
      ' var must wrap a symbol atom; CType throws InvalidCastException for any other atom type.
      symAtom = CType(var.Atom, AtomSymbol)
      symDef = symAtom.SymbolDef

      If dis = DisambiguatorEnum.Last Then
        endIndex = 0
        startIndex = ary.Length - 1
        newIndex = -1
      Else
        startIndex = 0
        endIndex = ary.Length - 1
        newIndex = 1
      End If

      If dis = DisambiguatorEnum.All Then
        indexList = New List(Of Integer)({})
        For i = startIndex To endIndex Step newIndex
          ' Binds the bound variable to the current element before the predicate is evaluated.
          ' After the loop, the symbol keeps the last element tested.
          SymbolDefinition.SetConstant(symDef, ary(i))
          If Not expression.Evaluate(gvr, errorMessage) Then
            ' An evaluation failure at any element aborts the search and reports that element's
            ' index.
            errorMessage = "Failed to evaluate expression at index (" & i.ToString & "): " & errorMessage
            Return False
          End If
          If gvr.ValueType = ValueTypeEnum.Boolean AndAlso gvr.Boolean Then
            indexList.Add(i, False)
          End If
        Next
        If indexList.Count = 1 Then
          GeneralValue.Assign(indexList.Item(0), returnValue)
          Return True
        ElseIf indexList.Count > 0 Then
          ReDim ary2(indexList.Count - 1, 0)
          For i = 0 To indexList.Count - 1
            ary2(i, 0) = New GeneralValue
            ary2(i, 0).Number = indexList(i)
          Next
          returnValue.Array = ary2
          Return True
        End If
      Else
        For i = startIndex To endIndex Step newIndex
          SymbolDefinition.SetConstant(symDef, ary(i))
          If Not expression.Evaluate(gvr, errorMessage) Then
            errorMessage = "Failed to evaluate expression at index (" & i.ToString & "): " & errorMessage
            Return False
          End If
          ' Stops at the first element, in walk order, for which the predicate is True.
          If gvr.ValueType = ValueTypeEnum.Boolean AndAlso gvr.Boolean Then
            returnValue.Number = i
            Return True
          End If
        Next
      End If
      returnValue.Number = -1
      Return True

    End Function

    ''' <summary>
    ''' Returns the definite integral of an expression as calculated
    ''' using the Trapezoidal rule.
    ''' </summary>
    ''' <param name="independentVariable">Variable over which the
    ''' integral is to be calculated.</param>
    ''' <param name="sxFirstNumber">First value (inclusive) in the
    ''' range over which the integral is to be calculated.</param>
    ''' <param name="sxLastNumber">Last value (inclusive) in the
    ''' range over which the integral is to be calculated.</param>
    ''' <param name="expression">Equation representing the function
    ''' to be integrated.</param>
    Public Shared Function Integral(
            independentVariable As SubexpressionAtom,
            sxFirstNumber As SubexpressionOperand,
            sxLastNumber As SubexpressionOperand,
            expression As SubexpressionOperand, ByRef returnValue As GeneralValue,
            ByRef errorMessage As String) As Boolean

      ' Integrates with 100 equal trapezoid intervals. The bound variable's units set the units of
      ' the range. The result's units combine the integrand's units with the variable's units, as
      ' an area under a curve requires.
      Dim gvFirst As New GeneralValue
      Dim gvLast As New GeneralValue

      Dim symAtom As AtomSymbol = CType(independentVariable.Atom, AtomSymbol)
      Dim symDef As SymbolDefinition = symAtom.SymbolDef
      Dim rangeUnits As Units
      Dim deltaVal As New GeneralValue

      '   Evaluate the min/max values of the independent variable.
      If Not sxFirstNumber.Evaluate(gvFirst, errorMessage) Then
        errorMessage = "First value in range could not be evaluated: " & errorMessage
        Return False
      End If
      If gvFirst.ValueType <> ValueTypeEnum.Number Then
        errorMessage = "First value in range not a number."
        Return False
      End If
      If Not sxLastNumber.Evaluate(gvLast, errorMessage) Then
        errorMessage = "Last number in range could not be evaluated: " & errorMessage
        Return False
      End If
      If gvLast.ValueType <> ValueTypeEnum.Number Then
        errorMessage = "Last value in range not a number."
        Return False
      End If

      Dim first As Double
      Dim last As Double
      '   Convert the range values to the same units, if applicable.
      If gvFirst.Units Is Nothing Then
        ' The range takes its units from the first bound, or from the last bound when the first
        ' has none. Both bounds are then converted into those units.
        rangeUnits = gvLast.Units
      Else
        rangeUnits = gvFirst.Units
      End If
      ' Converting the bounds into common units lets mixed bounds, such as one in metres and one
      ' in millimetres, compare and subtract correctly.
      If Not Units.TryConvert(gvFirst.Number, gvFirst.Units, rangeUnits, first) Then
        errorMessage = "Range arguments must have compatible units ."
        Return False
      End If
      If Not Units.TryConvert(gvLast.Number, gvLast.Units, rangeUnits, last) Then
        errorMessage = "Range arguments must have compatible units ."
        Return False
      End If

      '   Ordering of range values from minimum value to maximum required.
      If last < first Then
        errorMessage = "Range must be defined from a smaller to a larger number."
        Return False
      End If

      '   If the range is a point, then the integral is zero.
      If first = last Then
        GeneralValue.SetNumberAndUnits(returnValue, 0, Nothing)
        Return True
      End If

      ' Gives the bound variable the range's units before integration. Its numeric value here is
      ' only a placeholder.
      SymbolDefinition.SetConstant(symDef, 0, rangeUnits)
      Dim [delegate] As New SummationDelegateWrapper(symDef, expression)
      Dim val As Double

      ' Fixes the step at one hundredth of the range. For bounds 0 and 2 the step is 0.02.
      Dim delta As Double = (last - first) / 100
      Dim args As New IntegrationArgs(delta, IntegrationTypeEnum.Trapezoidal)
      val = Math1.CalculateIntegral(AddressOf [delegate].NumericalFunctionDelegate,
                                    first, last, Nothing, args)
      ' Evaluation errors inside the integrand are recorded on the wrapper rather than thrown, so
      ' they are checked once after the whole integration.
      If [delegate].CalculationResultedInError Then
        errorMessage = [delegate].ErrorMessage
        Return False
      End If

      Dim mult As New Double
      mult = 1
      ' If no units were found in the integrand, the result carries only the variable's units.
      ' Otherwise Units.Combine forms the product unit and returns a scale factor in mult, which
      ' starts at 1 and is applied to the numeric result.
      If [delegate].GleanedUnits Is Nothing Then
        returnValue.Units = symDef.Value.Units
      Else
        Units.Combine([delegate].GleanedUnits, symDef.Value.Units, returnValue.Units, mult)
      End If
      returnValue.Number = val * mult
      Return True

    End Function

    ''' <summary>
    ''' Returns the definite integral of an expression as calculated
    ''' using the Trapezoidal rule.
    ''' </summary>
    ''' <param name="independentVariable">Variable over which the
    ''' integral is to be calculated.</param>
    ''' <param name="sxFirstNumber">First value (inclusive) in the
    ''' range over which the integral is to be calculated.</param>
    ''' <param name="sxLastNumber">Last value (inclusive) in the
    ''' range over which the integral is to be calculated.</param>
    ''' <param name="sxdX">Increment step size.</param>
    ''' <param name="expression">Equation representing the function
    ''' to be integrated.</param>
    Public Shared Function Integral(
      independentVariable As SubexpressionAtom,
      sxFirstNumber As SubexpressionOperand,
      sxLastNumber As SubexpressionOperand,
      sxdX As SubexpressionOperand,
      expression As SubexpressionOperand,
      ByRef returnValue As GeneralValue,
      ByRef errorMessage As String) As Boolean

      ' Same procedure as the overload without a step, but the trapezoid width comes from the
      ' caller and is converted into the range's units.
      Dim gvFirst As New GeneralValue
      Dim gvLast As New GeneralValue
      Dim gvDeltaNd As New GeneralValue

      Dim symAtom As AtomSymbol = CType(independentVariable.Atom, AtomSymbol)
      Dim symDef As SymbolDefinition = symAtom.SymbolDef
      Dim rangeUnits As Units

      '   Evaluate the min/max values of the independent variable.
      If Not sxFirstNumber.Evaluate(gvFirst, errorMessage) Then
        errorMessage = "First value in range could not be evaluated: " & errorMessage
        Return False
      End If
      If gvFirst.ValueType <> ValueTypeEnum.Number Then
        errorMessage = "First value in range not a number."
        Return False
      End If
      If Not sxLastNumber.Evaluate(gvLast, errorMessage) Then
        errorMessage = "Last number in range could not be evaluated: " & errorMessage
        Return False
      End If
      If gvLast.ValueType <> ValueTypeEnum.Number Then
        errorMessage = "Last value in range not a number."
        Return False
      End If

      '   Evaluate increment and convert to appropriate units, if applicable.
      If Not sxdX.Evaluate(gvDeltaNd, errorMessage) Then
        errorMessage = "Increment could not be evaluated: " & errorMessage
        Return False
      End If
      If gvDeltaNd.ValueType <> ValueTypeEnum.Number Then
        errorMessage = "Increment not a number."
        Return False
      End If

      Dim first As Double
      Dim last As Double
      '   Convert the range values to the same units, if applicable.
      If gvFirst.Units Is Nothing Then
        ' If neither bound carries units, the range takes the increment's units, so "0 to 5 step 1
        ' m" is treated as metres.
        If gvLast.Units Is Nothing Then
          rangeUnits = gvDeltaNd.Units
        Else
          rangeUnits = gvLast.Units
        End If
      Else
        rangeUnits = gvFirst.Units
      End If
      If Not Units.TryConvert(gvFirst.Number, gvFirst.Units, rangeUnits, first) Then
        errorMessage = "Range arguments must have compatible units."
        Return False
      End If
      If Not Units.TryConvert(gvLast.Number, gvLast.Units, rangeUnits, last) Then
        errorMessage = "Range arguments must have compatible units."
        Return False
      End If

      '   Ordering of range values from minimum value to maximum required.
      If last < first Then
        errorMessage = "Range must be defined from a smaller to a larger number."
        Return False
      End If

      '   If the range is a point, then the integral is zero.
      If first = last Then
        GeneralValue.SetNumberAndUnits(returnValue, 0, Nothing)
        Return True
      End If

      '   Evaluate the expression at each increment in the range.
      SymbolDefinition.SetConstant(symDef, 0, rangeUnits)
      Dim delta As Double
      ' The increment must convert into the range units, so an increment in seconds against a
      ' range in metres is rejected.
      If Not Units.TryConvert(gvDeltaNd.Number, gvDeltaNd.Units, rangeUnits, delta) Then
        errorMessage = "Delta argument must have units that are compatible with the range value units."
        Return False
      End If
      ' A zero step could never advance through the range, so it is rejected before integration
      ' starts.
      If delta = 0 Then
        errorMessage = "Delta argument is zero."
        Return False
      End If

      Dim [delegate] As New SummationDelegateWrapper(symDef, expression)
      Dim val As Double

      ' The converted step is passed straight to the trapezoidal integrator in place of the fixed
      ' hundredth used by the other overload.
      Dim args As New IntegrationArgs(delta, IntegrationTypeEnum.Trapezoidal)
      val = Math1.CalculateIntegral(AddressOf [delegate].NumericalFunctionDelegate,
            first, last, Nothing, args)
      If [delegate].CalculationResultedInError Then
        errorMessage = [delegate].ErrorMessage
        Return False
      End If

      Dim mult As New Double
      mult = 1
      ' Result units are built as in the other overload: the gleaned integrand units times the
      ' variable's units, scaled by mult.
      If [delegate].GleanedUnits Is Nothing Then
        returnValue.Units = symDef.Value.Units
      Else
        Units.Combine([delegate].GleanedUnits, symDef.Value.Units, returnValue.Units, mult)
      End If
      returnValue.Number = val * mult
      Return True

    End Function

    ''' <summary>
    ''' Returns values interpolated from the given
    ''' table.
    ''' </summary>
    ''' <param name="startFromBeginning">If True, then start from
    ''' beginning of table and move down; if False, start from the end and
    ''' move up.</param>
    Public Shared Function InterpTbl(sxf As SubexpressionFunction,
                                     startFromBeginning As Boolean,
                                     ByRef returnValue As GeneralValue,
                                     ByRef errorMessage As String) As Boolean

      '   The first parameter is a symbol identifier that indicates the table.
      Dim cell As Table.Cell
      ' Arguments: 0 names the table, 1 the search column, 2 the numeric search value, and the
      ' optional 3 the output column. The function scans adjacent row pairs of the search column
      ' for a pair that brackets the value, then interpolates linearly. With three arguments it
      ' returns a 1 x column-count array of every column interpolated at that point. With four
      ' arguments it returns a single number from the output column.
      Dim dependsList As Table.DependencyColumns
      Dim first As Integer
      Dim last As Integer
      Dim errorMsg As String
      Dim colIndex As Integer
      Dim val As GeneralValue
      Dim rowIndex As Integer
      Dim newindex As Integer
      Dim subexpressions As ReadOnlyList(Of SubexpressionOperand) = sxf.FunctionArgs
      Dim tbl As Table = Nothing
      Dim exTerms() As SubexpressionOperand = {
        subexpressions(0)}      '   Atom that indentifies the table.

      If Not Subexpression.TryResolveTableRef(
        exTerms(0),
        tbl,
        False,
        errorMessage
        ) Then
        errorMessage = "First argument must be a symbol identifying a table."
        Return False
      End If

      Dim colDesc As Table.Column = Nothing
      If Not Subexpression.TryResolveColumnRef(
            subexpressions(1),
            tbl,
            colDesc,
            False,
            errorMessage
            ) Then
        errorMessage = "Second argument must be a symbol identifying a column. " & errorMessage
        Return False
      End If
      colIndex = colDesc.Index
      val = New GeneralValue
      errorMsg = ""
      If Not subexpressions(2).Evaluate(val, errorMsg) Then
        errorMessage = "Could not evaluate expression to search for value."
        Return False
      End If
      If val.ValueType <> ValueTypeEnum.Number Then
        errorMessage = "Search value not numeric."
        Return False
      End If
      Dim val0 As Double = val.Number
      Dim um As Units = val.Units
      ' The bounds keep rowIndex + newindex inside the table. A forward scan stops at the
      ' second-to-last row, and a backward scan stops at row 1.
      If startFromBeginning Then
        first = 0
        last = tbl.Rows.Count - 2
        newindex = 1
      Else
        first = tbl.Rows.Count - 1
        last = 1
        newindex = -1
      End If

      ' Each column this call reads is added to the dependency list obtained for the parent
      ' expression and this table. The search column is added first.
      dependsList = Table.DependencyColumns.GetOrCreateNew(sxf.ParentExpression, tbl)
      dependsList.Add(colDesc)
      For rowIndex = first To last Step newindex

        cell = tbl(rowIndex, colIndex)
        ' A blank cell at either end of a pair skips that pair, so blanks break the bracketing
        ' without causing an error.
        If cell.IsBlank Then Continue For

        Dim lower As GeneralValue = cell.Value
        If lower.ValueType <> ValueTypeEnum.Number Then
          errorMessage = "Non-numeric cell value at " & cell.ToString & "."
          Return False
        End If

        cell = tbl(rowIndex + newindex, colIndex)
        If cell.IsBlank Then Continue For

        Dim upper As GeneralValue = cell.Value
        If upper.ValueType <> ValueTypeEnum.Number Then
          errorMessage = "Non-numeric cell value at " & cell.ToString & "."
          Return False
        End If

        Dim val1 As Double, val2 As Double
        ' Both ends are converted into the search value's units, so the bracket test compares like
        ' with like.
        If Not Units.TryConvert(lower.Number, lower.Units, um, val1) Then
          errorMessage = "Value in column has incompatible units."
          Return False
        End If
        If Not Units.TryConvert(upper.Number, upper.Units, um, val2) Then
          errorMessage = "Value in column has incompatible units."
          Return False
        End If

        ' The product is zero or negative exactly when val0 lies between val1 and val2 inclusive,
        ' in either order, so ascending and descending columns both work. For val0 = 5: the pair 4
        ' and 6 gives (1)(-1) = -1 and matches; the pair 6 and 8 gives (-1)(-3) = 3 and does not.
        If (val0 - val1) * (val0 - val2) <= 0.0# Then
          If subexpressions.Count = 3 Then
            ' A single row is filled with one interpolated value per table column. Each value is
            ' in the units of that column's lower cell.
            Dim ary(0, tbl.Columns.Count - 1) As GeneralValue
            Dim dependentVal As Double, retUnits As Units = Nothing, val4 As Double
            Dim interpVal As Double
            For colIndex = 0 To tbl.Columns.Count - 1
              dependsList.Add(tbl.Columns(colIndex))
              cell = tbl(rowIndex, colIndex)
              lower = cell.Value
              If lower.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Non-numeric cell value at " & cell.ToString & "."
                Return False
              End If
              cell = tbl(rowIndex + newindex, colIndex)
              upper = cell.Value
              If upper.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Non-numeric cell value at " & cell.ToString & "."
                Return False
              End If

              '   Obtain values in table and convert units to those of the reference
              '   unit as necessary.
              retUnits = lower.Units
              dependentVal = lower.Number
              ' The upper cell is converted into the lower cell's units, so both ends of a
              ' column's pair share units before interpolating.
              If Not Units.TryConvert(upper.Number, upper.Units, retUnits, val4) Then
                errorMessage = "Value in column has incompatible units."
                Return False
              End If
              ' Exact hits return the endpoint value directly. They also cover val1 = val2 = val0,
              ' the only bracketing case where the divisor below would be zero.
              If val0 = val1 Then
                interpVal = dependentVal
              ElseIf val0 = val2 Then
                interpVal = val4
              Else
                ' Linear interpolation: y = y1 + (x0 - x1)(y2 - y1)/(x2 - x1). For x1 = 4, x2 = 6,
                ' x0 = 5, y1 = 10 and y2 = 20 this gives 15.
                interpVal = dependentVal + (val0 - val1) * (val4 - dependentVal) / (val2 - val1)
              End If
              ary(0, colIndex) = GeneralValue.GetNew(interpVal, lower.Units)
            Next
            returnValue.Array = ary
          Else
            ' The output column is resolved only after a bracketing pair is found, so an invalid
            ' fourth argument goes unreported when nothing matches.
            Dim colDesc2 As Table.Column = Nothing
            If Not Subexpression.TryResolveColumnRef(
              subexpressions(3),
              tbl,
              colDesc2,
              False,
              errorMessage
              ) Then
              errorMessage = "Fourth argument must be a symbol identifying a column. " & errorMessage
              Return False
            End If
            dependsList.Add(colDesc2)
            colIndex = colDesc2.Index
            cell = tbl(rowIndex, colIndex)
            lower = cell.Value
            If lower.ValueType <> ValueTypeEnum.Number Then
              errorMessage = "Non-numeric cell value at " & cell.ToString & "."
              Return False
            End If
            cell = tbl(rowIndex + newindex, colIndex)
            upper = cell.Value
            If upper.ValueType <> ValueTypeEnum.Number Then
              errorMessage = "Non-numeric cell value at " & cell.ToString & "."
              Return False
            End If

            '   Obtain values in table and convert units to those of the reference
            '   unit as necessary.
            Dim val3 As Double
            Dim val4 As Double
            um = lower.Units
            val3 = lower.Number
            If Not Units.TryConvert(upper.Number, upper.Units, um, val4) Then
              errorMessage = "Value in column has incompatible units."
              Return False
            End If
            If val0 = val1 Then
              ' val2 is reused from here on to hold the interpolated result. The same exact-hit
              ' rule as in the three-argument branch avoids a zero divisor.
              val2 = val3
            ElseIf val0 = val2 Then
              val2 = val4
            Else
              val2 = val3 + (val0 - val1) * (val4 - val3) / (val2 - val1)
            End If
            GeneralValue.SetNumberAndUnits(returnValue, val2, lower.Units)
          End If

          Return True
        End If
      Next

      ' Having no bracketing pair is reported as a failure, unlike IndexOf, which returns -1.
      errorMessage = "(no match)"
      Return False
    End Function

    Public Shared Function Iterate(
      independentVariable As SubexpressionAtom,
      rangeVariable As SubexpressionOperand,
      expression As SubexpressionOperand,
      ByRef returnValue As GeneralValue,
      ByRef errorMessage As String,
      iteration As IterationTypeEnum) As Boolean

      ' In Array mode, each element of the range, of any value type, is bound to the variable and
      ' the expression is evaluated for it. Sum and Product first reduce the range to numbers with
      ' units and hand off to the private overload.
      If iteration = IterationTypeEnum.Array Then
        Dim ary() As GeneralValue = Nothing
        If Not GetValueArray(rangeVariable, errorMessage, ary) Then
          Return False
        End If
        Dim symAtom As AtomSymbol = CType(independentVariable.Atom, AtomSymbol)
        Dim symDef As SymbolDefinition = symAtom.SymbolDef
        Dim gvIn As GeneralValue, gvOut As New GeneralValue, gvAry(,) As GeneralValue, i As Integer
        ' A one-element range yields the bare result rather than a 1x1 array.
        If ary.Length = 1 Then
          gvIn = ary(0)
          SymbolDefinition.SetConstant(symDef, gvIn)
          If Not expression.Evaluate(gvOut, errorMessage) Then
            Return False
          End If
          GeneralValue.Assign(gvOut, returnValue)
        Else
          ReDim gvAry(ary.Length - 1, 0)
          For i = 0 To gvAry.Length - 1
            gvIn = ary(i)
            SymbolDefinition.SetConstant(symDef, gvIn)
            If Not expression.Evaluate(gvOut, errorMessage) Then
              Return False
            End If
            ' gvOut is reused on every pass, so each result is cloned before it is stored in the n
            ' x 1 column.
            gvAry(i, 0) = gvOut.Clone
          Next
          returnValue.Array = gvAry
        End If
        Return True
      Else
        Dim ary() As Double = Nothing, rangeUnits As Units = Nothing
        If Not GetNumberArray(rangeVariable, errorMessage, ary, rangeUnits) Then
          Return False
        End If
        Return Iterate(independentVariable, expression, ary, rangeUnits, returnValue, errorMessage, iteration)
      End If

    End Function
    Public Shared Function Iterate(
      independentVariable As SubexpressionAtom,
      sxFirstNumber As SubexpressionOperand,
      sxLastNumber As SubexpressionOperand,
      expression As SubexpressionOperand,
      ByRef returnValue As GeneralValue,
      ByRef errorMessage As String,
      iteration As IterationTypeEnum) As Boolean

      Dim ary() As Double = Nothing, rangeUnits As Units = Nothing
      ' No increment is passed, so GetNumberArray builds the range from the two bounds alone.
      If Not GetNumberArray(sxFirstNumber, sxLastNumber, Nothing, errorMessage, ary, rangeUnits) Then
        Return False
      End If
      Return Iterate(independentVariable, expression, ary, rangeUnits, returnValue, errorMessage, iteration)

    End Function
    Public Shared Function Iterate(
      independentVariable As SubexpressionAtom,
      sxFirstNumber As SubexpressionOperand,
      sxLastNumber As SubexpressionOperand,
      sxIncrement As SubexpressionOperand,
      expression As SubexpressionOperand,
      ByRef returnValue As GeneralValue,
      ByRef errorMessage As String,
      iteration As IterationTypeEnum) As Boolean

      Dim ary() As Double = Nothing, rangeUnits As Units = Nothing
      ' GetNumberArray expands first, last and increment into the numeric values to iterate over,
      ' along with their units.
      If Not GetNumberArray(sxFirstNumber, sxLastNumber, sxIncrement, errorMessage, ary, rangeUnits) Then
        Return False
      End If
      Return Iterate(independentVariable, expression, ary, rangeUnits, returnValue, errorMessage, iteration)

    End Function
    Private Shared Function Iterate(
      independentVariable As SubexpressionAtom,
      expression As SubexpressionOperand,
      rangeValues() As Double,
      u As Units,
      ByRef returnValue As GeneralValue,
      ByRef errorMessage As String,
      iteration As IterationTypeEnum) As Boolean

      ' The shared core for numeric ranges. The bound variable is given the range units once, and
      ' then only its number changes for each value. Array mode always returns an n x 1 column,
      ' even for a single value. Sum and Product evaluate the expression through a delegate
      ' wrapper and reduce the results with Math1.
      Dim symAtom As AtomSymbol = CType(independentVariable.Atom, AtomSymbol)
      Dim symDef As SymbolDefinition = symAtom.SymbolDef
      Dim gv As New GeneralValue
      ' The variable must hold a value in units u before the loop, because the loop writes only
      ' symDef.Value.Number and leaves the units as they are.
      SymbolDefinition.SetConstant(symDef, 0, u)
      If iteration = IterationTypeEnum.Array Then
        Dim gvAry(rangeValues.Length - 1, 0) As GeneralValue
        Dim strError As String = "", i As Integer
        For i = 0 To rangeValues.Length - 1
          '   The symbol's value is set to the range value being evaluated.
          symDef.Value.Number = rangeValues(i)
          If expression.Evaluate(gv, strError) Then
            ' gv is reused on every pass, so each result is cloned into the column.
            gvAry(i, 0) = gv.Clone
          Else
            errorMessage = "Expression could not be evaluated for array item (" & i.ToString & "): " & strError
            Return False
          End If
        Next
        returnValue.Array = gvAry
      Else
        ' The wrapper binds the variable and evaluates the expression for each range value that
        ' Math1 passes to it. It records any error and the units it finds instead of throwing.
        Dim delg As NumericDelegateWrapper = Nothing
        Dim retVal As Double = Nothing
        Select Case iteration
          Case IterationTypeEnum.Product
            delg = New ProductDelegateWrapper(symDef, expression)
            retVal = Math1.CalculateProduct(
              AddressOf delg.NumericalFunctionDelegate,
              rangeValues,
              Nothing
              )
          Case IterationTypeEnum.Sum
            delg = New SummationDelegateWrapper(symDef, expression)
            retVal = Math1.CalculateSummation(
              AddressOf delg.NumericalFunctionDelegate,
              rangeValues,
              Nothing
              )
        End Select
        ' Errors from any term show up only here, after the whole reduction has run.
        If delg.CalculationResultedInError Then
          errorMessage = delg.ErrorMessage
          Return False
        End If
        ' The result takes the units the wrapper found while evaluating the terms.
        GeneralValue.SetNumberAndUnits(returnValue, retVal, delg.GleanedUnits)
      End If
      Return True

    End Function

  End Class
End Class
End Namespace
