' Supports expression functions that walk a range of values, query or slice a table, or fill one,
' and defines the base class for custom function sets. The wrapper classes write a value into an
' independent variable's SymbolDefinition, evaluate a subexpression that reads that symbol, and
' report failures through properties rather than exceptions. SumIf builds a Boolean wrapper and a
' value wrapper on the same definition and adds up the values that pass the test. SubTable relies
' on SubTableGetColumns and SubTableGetIndices to turn its arguments into column and row lists,
' then records dependencies and copies the cell values out. TableGen binds row and column index
' symbols and writes one result per cell, and QueryMultiThreadVariableCriteria scans a row range
' using cloned criteria held in its task arguments.
Namespace MathExpressions
    Partial Public Class FunctionManager


        Partial Private Class FunctionsSubexpression


            ''' <summary>
            ''' Evaluates the expression for one value of the independent variable and returns a
            ''' plain number in the units of the first result that had units, so the terms of a sum
            ''' share one unit. Every failure returns 0, so the error flag is the only way to tell a
            ''' failed term from a real zero.
            ''' </summary>
            Private Class SummationDelegateWrapper
                Inherits NumericDelegateWrapper

                Public Overrides Function NumericalFunctionDelegate(x As Double, args As Object) As Double
                    ' Only the number on the shared definition changes, so any units already set
                    ' on the variable stay in place for this evaluation.
                    independentVariable.Value.Number = x
                    Dim sxRetVal As New GeneralValue
                    Dim val As Double
                    If evaluableExpression.Evaluate(sxRetVal, lErrorMessage) Then
                        If sxRetVal.ValueType <> ValueTypeEnum.Number Then
                            lCalculationResultedInError = True
                            lErrorMessage = "Non-numeric value."
                            Return 0
                        Else
                            ' The first result with units fixes lGleanedUnits for every later call
                            ' on this instance. A unitless result before that leaves it Nothing,
                            ' so the next result with units becomes the reference instead.
                            If lGleanedUnits Is Nothing Then
                                If sxRetVal.Units IsNot Nothing Then lGleanedUnits = sxRetVal.Units
                                Return sxRetVal.Number
                            Else
                                ' Each later result is converted into the reference units. For
                                ' example, if the first term was 2 m and this one is 50 cm, the
                                ' converted 0.5 is returned.
                                If Units.TryConvert(sxRetVal.Number, sxRetVal.Units, lGleanedUnits, val) Then
                                    Return val
                                Else
                                    ' Units that cannot be converted set the flag and message, and
                                    ' the 0 returned is not a real term.
                                    lCalculationResultedInError = True
                                    lErrorMessage = "Incompatible units."
                                    Return 0
                                End If
                            End If
                        End If
                    Else
                        ' Evaluate has already written its own message into lErrorMessage through
                        ' the ByRef argument, so only the flag is set here.
                        lCalculationResultedInError = True
                        Return 0
                    End If
                End Function

                Public Sub New(independentVariable As SymbolDefinition, evaluableExpression As SubexpressionOperand)
                    MyBase.New(independentVariable, evaluableExpression)
                End Sub

            End Class

            ''' <summary>
            ''' Handles the factors of a product. It does not convert each result to one unit.
            ''' Instead it merges the units of every factor into a running unit in lGleanedUnits and
            ''' returns the number scaled by the factor that the merge reports.
            ''' </summary>
            Private Class ProductDelegateWrapper
                Inherits NumericDelegateWrapper

                Public Overrides Function NumericalFunctionDelegate(x As Double, args As Object) As Double
                    independentVariable.Value.Number = x
                    Dim sxRetVal As New GeneralValue
                    Dim val As Double
                    If evaluableExpression.Evaluate(sxRetVal, lErrorMessage) Then
                        If sxRetVal.ValueType <> ValueTypeEnum.Number Then
                            lCalculationResultedInError = True
                            lErrorMessage = "Non-numeric value."
                            Return 0
                        Else
                            If lGleanedUnits Is Nothing Then
                                If sxRetVal.Units IsNot Nothing Then lGleanedUnits = sxRetVal.Units
                                Return sxRetVal.Number
                            Else
                                ' Units.Combine takes the accumulated units and this factor's
                                ' units and gives back new accumulated units plus a numeric factor
                                ' in val for the raw number. Because lGleanedUnits is replaced on
                                ' each call, it always holds the units of the product so far.
                                Dim combineableUnits As Units = Nothing
                                Units.Combine(lGleanedUnits, sxRetVal.Units, combineableUnits, val)
                                lGleanedUnits = combineableUnits
                                Dim retVal As Double
                                ' A factor of exactly 1 means no scaling, so the number is
                                ' returned as evaluated.
                                If val = 1 Then
                                    retVal = sxRetVal.Number
                                Else
                                    retVal = sxRetVal.Number * val
                                End If
                                Return retVal
                            End If
                        End If
                    Else
                        lCalculationResultedInError = True
                        Return 0
                    End If
                End Function

                Public Sub New(independentVariable As SymbolDefinition, evaluableExpression As SubexpressionOperand)
                    MyBase.New(independentVariable, evaluableExpression)
                End Sub

            End Class


            ''' <summary>
            ''' Evaluates a test expression for one value of the independent variable and returns
            ''' its Boolean result. Unlike the numeric wrappers, it clears the error flag on each
            ''' success, so the flag reflects only the latest call, and a failed evaluation reads as
            ''' False.
            ''' </summary>
            Private Class BooleanFunctionDelegateWrapper
                Private lCalculationResultedInError As Boolean
                Private lErrorMessage As String

                Private evaluableExpression As SubexpressionOperand
                Private independentVariable As SymbolDefinition

                Public ReadOnly Property CalculationResultedInError As Boolean
                    Get
                        Return lCalculationResultedInError
                    End Get
                End Property

                Public ReadOnly Property ErrorMessage As String
                    Get
                        Return lErrorMessage
                    End Get
                End Property

                Public Function BooleanFunctionDelegate(x As Double, args As Object) As Boolean
                    independentVariable.Value.Number = x
                    Dim sxRetVal As New GeneralValue
                    If evaluableExpression.Evaluate(sxRetVal, lErrorMessage) Then
                        lCalculationResultedInError = False
                        Return sxRetVal.Boolean
                    Else
                        lCalculationResultedInError = True
                        Return False
                    End If
                End Function

                Public Sub New(independentVariable As SymbolDefinition, evaluableExpression As SubexpressionOperand)
                    Me.independentVariable = independentVariable
                    Me.evaluableExpression = evaluableExpression
                End Sub
            End Class

            ''' <summary>
            ''' Returns the full GeneralValue for one value of the independent variable, so
            ''' non-numeric results pass through. Numeric results are brought into the units of the
            ''' first result that had units, as in the summation wrapper, and the converted number
            ''' is wrapped in a new GeneralValue carrying those units.
            ''' </summary>
            Private Class GeneralValueDelegateWrapper
                Private lCalculationResultedInError As Boolean
                Private lErrorMessage As String

                Private evaluableExpression As SubexpressionOperand
                Private lGleanedUnits As Units
                Private independentVariable As SymbolDefinition
                Private lRequireCompatibleUnits As Boolean

                Public ReadOnly Property CalculationResultedInError As Boolean
                    Get
                        Return lCalculationResultedInError
                    End Get
                End Property

                Public ReadOnly Property ErrorMessage As String
                    Get
                        Return lErrorMessage
                    End Get
                End Property

                Public ReadOnly Property GleanedUnits As Units
                    Get
                        Return lGleanedUnits
                    End Get
                End Property

                Public ReadOnly Property RequireCompatibleUnits As Boolean
                    Get
                        Return lRequireCompatibleUnits
                    End Get
                End Property

                Public Function GeneralValueFunctionDelegate(x As Double, args As Object) As GeneralValue
                    independentVariable.Value.Number = x
                    Dim sxRetVal As New GeneralValue
                    Dim val As Double
                    If evaluableExpression.Evaluate(sxRetVal, lErrorMessage) Then
                        ' Only numbers get unit handling; text, Boolean and array results are
                        ' returned exactly as evaluated.
                        If sxRetVal.ValueType = ValueTypeEnum.Number Then
                            If lGleanedUnits Is Nothing Then
                                If sxRetVal.Units IsNot Nothing Then lGleanedUnits = sxRetVal.Units
                                Return sxRetVal
                            Else
                                If Units.TryConvert(sxRetVal.Number, sxRetVal.Units, lGleanedUnits, val) Then
                                    Return GeneralValue.GetNew(val, lGleanedUnits)
                                Else
                                    lCalculationResultedInError = True
                                    lErrorMessage = "Incompatible units."
                                    ' Nothing marks failure to the caller; SumIf tests for Nothing
                                    ' and then reads ErrorMessage.
                                    Return Nothing
                                End If
                            End If
                        Else
                            Return sxRetVal
                        End If
                    Else
                        lCalculationResultedInError = True
                        Return Nothing
                    End If
                End Function

                Public Sub New(independentVariable As SymbolDefinition, evaluableExpression As SubexpressionOperand)
                    Me.independentVariable = independentVariable
                    Me.evaluableExpression = evaluableExpression
                End Sub
            End Class

            ''' <summary>
            ''' Holds the shared state and read-only accessors for wrappers that map a Double to a
            ''' Double. No shown code ever clears the error flag, so once a call fails the flag
            ''' stays True for the rest of the instance's life. lGleanedUnits also builds up across
            ''' calls, so one instance carries the unit state of one whole run of evaluations.
            ''' </summary>
            Private MustInherit Class NumericDelegateWrapper
                Protected lCalculationResultedInError As Boolean
                Protected lErrorMessage As String
                Protected evaluableExpression As SubexpressionOperand
                Protected lGleanedUnits As Units = Nothing
                Protected independentVariable As SymbolDefinition

                Public ReadOnly Property CalculationResultedInError As Boolean
                    Get
                        Return lCalculationResultedInError
                    End Get
                End Property

                Public ReadOnly Property ErrorMessage As String
                    Get
                        Return lErrorMessage
                    End Get
                End Property

                Public ReadOnly Property GleanedUnits As Units
                    Get
                        Return lGleanedUnits
                    End Get
                End Property

                ''' <summary>
                ''' x is the value to bind to the independent variable; args only matches the
                ''' delegate shape, and neither override here reads it.
                ''' </summary>
                Public MustOverride Function NumericalFunctionDelegate(x As Double, args As Object) As Double

                Public Sub New(independentVariable As SymbolDefinition, evaluableExpression As SubexpressionOperand)
                    Me.independentVariable = independentVariable
                    Me.evaluableExpression = evaluableExpression
                End Sub
            End Class


            ''' <summary>
            ''' Serves as both the lock target and the flag shared by query tasks: a task that finds
            ''' a match sets canceled while holding a lock on this object.
            ''' </summary>
            Private Class QuerySync
                Public canceled As Boolean
            End Class

            ''' <summary>
            ''' Carries the input and output of one task in a row query whose criteria refer to
            ''' column symbols. Matching row indices collect in matches, and colsAndSymbols maps
            ''' each column index to the symbol the criteria read for that column.
            ''' </summary>
            Private Class QueryTaskArgsVariableCriteria
                Public colsAndSymbols As New Dictionary(Of Integer, SymbolDefinition)
                Public criteria As SubexpressionOperand
                Public matches As New List(Of Integer)({})
                Public qSync As QuerySync
                Public tbl As Table

                Public Sub New(colsAndSyms As Dictionary(Of Integer, SymbolDefinition), qSync As QuerySync, tbl As Table, criteria As SubexpressionOperand)
                    ' CloneForEval gives this instance its own copy of the criteria tree. The new
                    ' symbol definitions below are propagated into that copy, so binding cell
                    ' values later changes only this instance's definitions and not the originals.
                    Me.criteria = CType(criteria.CloneForEval, SubexpressionOperand)
                    Dim localAtoms As New List(Of Atom)({})
                    Dim newSymDef As SymbolDefinition, origSymDef As SymbolDefinition
                    Dim colIndex As Integer
                    For Each colIndex In colsAndSyms.Keys
                        origSymDef = colsAndSyms(colIndex)
                        ' Each fresh definition keeps the original's symbol but none of its value,
                        ' and the dictionary then maps the column index to the new definition.
                        newSymDef = New SymbolDefinition(origSymDef.Symbol)
                        PropagateLocalSymbol(newSymDef, Me.criteria, localAtoms)
                        colsAndSymbols.Add(colIndex, newSymDef)
                    Next
                    Me.qSync = qSync
                    Me.tbl = tbl
                End Sub
            End Class

            ''' <summary>
            ''' Carries the input and output of one task in a query on a single column with a fixed
            ''' criteria value. Unlike the variable-criteria form it holds no expression or symbols,
            ''' and matching row indices collect in matches.
            ''' </summary>
            Private Class QueryTaskArgsStaticCriteria
                Public criteriaVal As GeneralValue
                Public matches As New List(Of Integer)({})
                Public qSync As QuerySync
                Public searchCol As Table.Column
                Public tbl As Table

                Public Sub New(qSync As QuerySync, tbl As Table, searchCol As Table.Column, criteriaStaticVal As GeneralValue)
                    criteriaVal = criteriaStaticVal
                    Me.searchCol = searchCol
                    Me.qSync = qSync
                    Me.tbl = tbl
                End Sub
            End Class


            ''' <summary>
            ''' GeneralValueDelegateWrapper.GeneralValueFunctionDelegate has this same shape: a
            ''' Double in, an untyped args object, and a GeneralValue out.
            ''' </summary>
            Public Delegate Function GeneralValueFunctionDelegate(x As Double, args As Object) As GeneralValue


            ''' <summary>
            ''' Scans the inclusive row range Index0 through Index1 given to this task. For each row
            ''' it binds each listed column's cell value to that column's symbol and then evaluates
            ''' the criteria. A row matches only when the result is a Boolean True, so a failed
            ''' evaluation or a non-Boolean result is simply not a match.
            ''' </summary>
            Private Shared Sub QueryMultiThreadVariableCriteria(args As ThreadPool.TaskArgs)
                Dim argsLimit As ThreadPool.TaskArgsIndexRange = CType(args, ThreadPool.TaskArgsIndexRange)
                Dim taskArgs As QueryTaskArgsVariableCriteria = CType(argsLimit.Args, QueryTaskArgsVariableCriteria)
                Dim qSync As QuerySync = taskArgs.qSync
                Dim tbl As Table = taskArgs.tbl

                Dim criteria As SubexpressionOperand
                Dim cell As Table.Cell
                Dim dictColsAndSyms As Dictionary(Of Integer, SymbolDefinition)
                Dim gv As New GeneralValue
                Dim rowIndex As Integer
                Dim colIndex As Integer
                Dim rs = ""

                criteria = taskArgs.criteria
                dictColsAndSyms = taskArgs.colsAndSymbols

                For rowIndex = argsLimit.Index0 To argsLimit.Index1
                    For Each colIndex In dictColsAndSyms.Keys
                        cell = tbl(rowIndex, colIndex)
                        ' A row with any unevaluated or empty cell in a referenced column is
                        ' skipped without evaluating the criteria, since otherwise some symbols
                        ' would still hold values from an earlier row.
                        If cell.IsEvaluated = True AndAlso cell.Value.ValueType <> ValueTypeEnum.None Then
                            SymbolDefinition.SetConstant(dictColsAndSyms(colIndex), cell.Value)
                        Else
                            GoTo nextRow
                        End If
                    Next

                    ' gv and rs are reused from row to row, and each evaluation writes fresh
                    ' results into them.
                    If criteria.Evaluate(gv, rs) AndAlso gv.ValueType = ValueTypeEnum.Boolean AndAlso gv.Boolean Then
                        taskArgs.matches.Add(rowIndex, False)
                        ' With a sync object, the first match sets canceled and Exit For leaves
                        ' the row loop, so the task reports at most one row. Without one, every
                        ' matching row in the range is collected.
                        If qSync IsNot Nothing Then
                            SyncLock qSync
                                qSync.canceled = True
                            End SyncLock

                            Exit For
                        End If
                    End If
' Target of the skip above; control passes straight to the next row index.
nextRow:
                Next
            End Sub


            ''' <summary>
            ''' Extracts cells from tbl as a single value or a 2-D array and records what the
            ''' calling expression depends on. The arguments become a list of row indices and a list
            ''' of columns, and then each selected cell's value is copied out. It returns False with
            ''' errorMessage set for a bad subscript, an empty selection, or any selected cell that
            ''' has no value.
            ''' </summary>
            Public Shared Function SubTable(sxf As SubexpressionFunction, sxfArgs As ReadOnlyList(Of SubexpressionOperand), tbl As Table, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
                Dim cols As New List(Of Table.Column)({})
                Dim i As Integer
                Dim rowIndices As New List(Of Integer)({})
                Dim cell2 As Table.Cell, col As Table.Column

                If sxfArgs.Count = 2 Then
                    'The second argument may be (a) a column or range of columns
                    '                           specified by name, in which case
                    '                           all rows are taken, or
                    '                        (b) row indices, in which case
                    '                           all columns are taken
                    If SubTableGetColumns(tbl, sxf.expressionSystemCapsule, sxfArgs(1), cols) = True Then
                        ' Column form: every row is taken. For example, in a three-row table with
                        ' one column name as the second argument, rowIndices becomes {0, 1, 2} and
                        ' the result is a 3 by 1 array.
                        For i = 0 To tbl.RowCount - 1
                            rowIndices.Add(i, False)
                        Next
                    Else
                        ' Index form: any subscript error message comes from SubTableGetIndices,
                        ' and then every column is taken in table order.
                        If SubTableGetIndices(tbl, sxfArgs(1), True, rowIndices, errorMessage) = False Then Return False
                        For Each col In tbl.Columns
                            cols.Add(col, False)
                        Next
                    End If
                Else
                    'The second argument may be (a) a range of row indices
                    '                           specified by the first index,
                    '                           the last index, and (optionally)
                    '                           the increment, or
                    '                        (b) an array of row indices
                    If SubTableGetIndices(tbl, sxfArgs(1), True, rowIndices, errorMessage) = False Then Return False
                    'The third argument may be (a) a range of column indices
                    '                              specified by the first index,
                    '                              the last index, and (optionally)
                    '                              the increment, or
                    '                           (b) an array of column indices, or
                    '                           (c) a range of column names, or
                    '                           (d) an array of range names.
                    If SubTableGetColumns(tbl, sxf.expressionSystemCapsule, sxfArgs(2), cols) = False Then
                        'Or the third argument may be indices rather than names...
                        Dim colIndices As New List(Of Integer)({})
                        ' The argument is read as column indices only after name parsing fails,
                        ' and any message from the index parser is replaced with this general one.
                        If SubTableGetIndices(tbl, sxfArgs(2), False, colIndices, errorMessage) = False Then
                            errorMessage = "Third argument must identify a column or range of columns."
                            Return False
                        End If
                        For Each i In colIndices
                            cols.Add(tbl.Columns(i), False)
                        Next
                    End If
                End If

                ' An empty array subscript produces no indices but no parser error, so empty
                ' selections are caught here.
                If rowIndices.Count = 0 Then
                    errorMessage = "Row subscript indicates zero rows."
                    Return False
                End If

                If cols.Count = 0 Then
                    errorMessage = "Column subscript indicates zero columns."
                    Return False
                End If

                Dim firstCell As Table.Cell
                firstCell = Nothing
                Dim tblx As Table.tblMathExpression
                ' When the calling expression belongs to this same table, firstCell is the cell
                ' being evaluated: the table's evaluating cell for a name or column header
                ' expression, or the cell itself for a cell expression. Dependencies are then
                ' created per cell against firstCell. An expression from elsewhere leaves
                ' firstCell Nothing and uses expression-level dependency sets instead.
                If sxf.ParentExpression.ExpressionSystem Is tbl Then
                    tblx = CType(sxf.ParentExpression, Table.tblMathExpression)
                    If tblx.TableItem.ItemType = Table.ItemTypeEnum.Name Then
                        firstCell = CType(tblx.TableItem, Table).EvaluatingCell
                    ElseIf tblx.TableItem.ItemType = Table.ItemTypeEnum.Cell Then
                        firstCell = CType(tblx.TableItem, Table.Cell)
                    ElseIf tblx.TableItem.ItemType = Table.ItemTypeEnum.ColumnHeader Then
                        firstCell = CType(tblx.TableItem, Table.Column).Table.EvaluatingCell
                    Else
                        errorMessage = "The offset function is only appropriate in the context of an expression in a table cell or colum header."
                        Return False
                    End If
                End If

                ' A 1 by 1 selection returns the cell's own value rather than a one-element array.
                If rowIndices.Count = 1 AndAlso cols.Count = 1 Then
                    cell2 = tbl(rowIndices(0), cols(0).Index)

                    If firstCell Is Nothing Then
                        Dim d As Table.DependencyCells = Table.DependencyCells.GetOrCreateNew(sxf.ParentExpression, tbl)
                        d.Add(cell2)
                    Else
                        Table.DependencyCellInternal.CreateNew(sxf.ParentExpression, tbl, firstCell, cell2.RowIndex, cell2.ColumnIndex, False)
                    End If
                    If cell2.Value.ValueType = ValueTypeEnum.None Then
                        errorMessage = cell2.ToString + " not evaluable: " + cell2.ValidationLog
                        Return False
                    Else
                        GeneralValue.Assign(cell2.Value, returnValue)
                    End If
                Else
                    Dim gvArr(rowIndices.Count - 1, cols.Count - 1) As GeneralValue
                    Dim dc As Table.DependencyCells = Nothing
                    Dim dColsr As Table.DependencyColumns
                    ' When the row list is as long as the table, the dependency is recorded on
                    ' whole columns. This test compares counts only. Otherwise, for an expression
                    ' outside the table, cell dependencies are collected in dc.
                    If rowIndices.Count = tbl.Rows.Count Then
                        dColsr = Table.DependencyColumns.GetOrCreateNew(sxf.ParentExpression, tbl)
                        For colIndex As Integer = 0 To cols.Count - 1
                            dColsr.Add(cols(colIndex))
                        Next
                    Else
                        If firstCell Is Nothing Then dc = Table.DependencyCells.GetOrCreateNew(sxf.ParentExpression, tbl)
                    End If

                    Dim col1 As Table.Column
                    For colIndex As Integer = 0 To cols.Count - 1
                        col1 = cols(colIndex)
                        For rowIndex As Integer = 0 To rowIndices.Count - 1
                            gvArr(rowIndex, colIndex) = New GeneralValue()
                            cell2 = tbl(rowIndices(rowIndex), col1.Index)
                            ' The first empty cell stops the whole extraction. gvArr is dropped
                            ' and returnValue stays as it was, since it is assigned only after the
                            ' loops finish.
                            If cell2.Value.ValueType = ValueTypeEnum.None Then
                                errorMessage = cell2.ToString + " not evaluable: " + cell2.ValidationLog
                                Return False
                            Else
                                ' With whole-column tracking and no firstCell, dc stays Nothing,
                                ' so no per-cell dependencies are added on top of the column ones.
                                If firstCell Is Nothing Then
                                    If dc IsNot Nothing Then dc.Add(cell2)
                                Else
                                    Table.DependencyCellInternal.CreateNew(sxf.ParentExpression, tbl, firstCell, cell2.RowIndex, cell2.ColumnIndex, False)
                                End If
                                GeneralValue.Assign(cell2.Value, gvArr(rowIndex, colIndex))
                            End If
                        Next
                    Next

                    ' The array is indexed by position within the selection, not by table index.
                    ' For example, rows {4, 7} with column {2} give a 2 by 1 array whose (1, 0)
                    ' element is the value of cell (7, 2).
                    returnValue.Array = gvArr
                End If

                Return True
            End Function

            ''' <summary>
            ''' Tries to read a subexpression as one or more column names and appends the matching
            ''' columns to retCols. It tries, in order: a known symbol atom, an array of items
            ''' handled recursively, a parenthesized colon range of names, and finally evaluating
            ''' the operand to text or an array of texts. It returns False at the first item that is
            ''' not a column name, and columns appended before that stay in retCols.
            ''' </summary>
            Private Shared Function SubTableGetColumns(tbl As Table, xc As ExpressionSystemCapsule, sx As Subexpression, ByRef retCols As List(Of Table.Column)) As Boolean
                Dim sxa As SubexpressionAtom
                ' An atom whose symbol the expression system knows is decided here. Either it
                ' names a column, or the missing name is recorded through
                ' DependencyColumnNameNotFound and the attempt fails, with no fallback to
                ' evaluation.
                If sx.SubexpressionType = SubexpressionTypeEnum.Atom AndAlso xc.HasSymbol(CType(sx, SubexpressionAtom).Atom.Symbol) Then
                    'Is the atom referring to a column name?
                    sxa = CType(sx, SubexpressionAtom)
                    Dim colName As String = sxa.Atom.Symbol
                    If tbl.IsColumnSymbol(colName) Then
                        retCols.Add(tbl.Columns(colName), False)
                        Return True
                    Else
                        Table.DependencyColumnNameNotFound.CreateNew(sx.ParentExpression, tbl, colName)
                        Return False
                    End If
                ElseIf xc.LocalSymbolsCount > 0 AndAlso sx.SubexpressionType = SubexpressionTypeEnum.Array Then
                    'Could be an array of column names?
                    Dim sxary As SubexpressionArray
                    ' Arrays and ranges are tried only when the expression system has local
                    ' symbols. Each element must itself resolve to columns, and the first failure
                    ' stops the loop.
                    sxary = CType(sx, SubexpressionArray)
                    For Each sx In sxary
                        If SubTableGetColumns(tbl, xc, sx, retCols) = False Then Return False
                    Next
                    Return True
                ElseIf xc.LocalSymbolsCount > 0 AndAlso sx.SubexpressionType = SubexpressionTypeEnum.Parenthetical AndAlso CType(sx, SubexpressionParenthetical).SubexpressionCount = 3 Then
                    'Is it a range of column names?
                    Dim psx As SubexpressionParenthetical
                    psx = CType(sx, SubexpressionParenthetical)
                    ' Accepts exactly a first name, a colon operator and a last name, and lets
                    ' GetColonOperatorColumns add the columns in that range. Any other three-part
                    ' shape falls through to evaluation below.
                    If psx(0).SubexpressionType = SubexpressionTypeEnum.Atom AndAlso psx(1).SubexpressionType = SubexpressionTypeEnum.Operator AndAlso psx(2).SubexpressionType = SubexpressionTypeEnum.Atom AndAlso
                       CType(psx(1), SubexpressionOperator).Atom.OperatorType = OperatorTypeEnum.Colon _
                       AndAlso Table.GetColonOperatorColumns(tbl, CType(psx(0), SubexpressionAtom).Atom, CType(psx(2), SubexpressionAtom).Atom, retCols) Then
                        Return True
                    End If
                End If
                ' Fallback for any operand: evaluate it and treat a text result as one column
                ' name, or an array result as a list of names. An empty string or a non-text
                ' element fails, and an unknown name records the not-found dependency before
                ' failing.
                If GetType(SubexpressionOperand).IsAssignableFrom(sx.GetType) Then
                    'Could be a variable (local or global) that refers to column names?
                    Dim sxo As SubexpressionOperand = CType(sx, SubexpressionOperand)
                    Dim val As New GeneralValue
                    Dim colName As String
                    Dim rs As String = ""
                    If sxo.Evaluate(val, rs) = False Then
                        Return False
                    ElseIf val.ValueType = ValueTypeEnum.Text Then
                        If val.Text = "" Then Return False
                        colName = val.Text
                        If tbl.IsColumnSymbol(colName) Then
                            retCols.Add(tbl.Columns(colName), False)
                            Return True
                        Else
                            Table.DependencyColumnNameNotFound.CreateNew(sx.ParentExpression, tbl, colName)
                            Return False
                        End If
                    ElseIf val.ValueType = ValueTypeEnum.Array Then
                        Dim arrEnum As IEnumerator = GeneralValue.GetArrayEnumerator(val)
                        Dim valClm As GeneralValue
                        While arrEnum.MoveNext
                            valClm = CType(arrEnum.Current, GeneralValue)
                            If valClm.ValueType <> ValueTypeEnum.Text Then
                                Return False
                            ElseIf valClm.Text = "" Then
                                Return False
                            Else
                                colName = valClm.Text
                                If tbl.IsColumnSymbol(colName) Then
                                    retCols.Add(tbl.Columns(colName), False)
                                Else
                                    Table.DependencyColumnNameNotFound.CreateNew(sx.ParentExpression, tbl, colName)
                                    Return False
                                End If
                            End If
                        End While
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End Function

            ''' <summary>
            ''' Evaluates a subscript to one number or an array of numbers and appends each as an
            ''' index. It checks against RowCount when limitIsRows is True and against ColumnCount
            ''' otherwise. Fractions are accepted: the upper check uses Math.Round and the stored
            ''' index uses CInt, and both round halves to even, so they agree. With RowCount 3, 2.4
            ''' becomes index 2, while 2.6 rounds to 3 and is rejected.
            ''' </summary>
            Private Shared Function SubTableGetIndices(tbl As Table, sx As SubexpressionOperand, limitIsRows As Boolean, ByRef retIndices As List(Of Integer), ByRef errMsg As String) As Boolean
                Dim val As New GeneralValue
                If sx.Evaluate(val, errMsg) Then
                    If val.ValueType = ValueTypeEnum.Number Then
                        If limitIsRows Then
                            ' The lower bound tests the raw value, so -0.4 is rejected even though
                            ' it would round to 0.
                            If val.Number < 0 Then
                                errMsg = "Row subscript (" + val.Number.ToString + ") is negative."
                                Return False
                            ElseIf Math.Round(val.Number) >= tbl.RowCount Then
                                errMsg = "Row subscript (" + val.Number.ToString + ") too large; itmust be less than " + tbl.RowCount.ToString
                                Return False
                            End If
                        Else
                            If val.Number < 0 Then
                                errMsg = "Column subscript (" + val.Number.ToString + ") is negative."
                                Return False
                            ElseIf Math.Round(val.Number) >= tbl.ColumnCount Then
                                errMsg = "Column subscript (" + val.Number.ToString + ") too large; it must be less than " + tbl.ColumnCount.ToString
                                Return False
                            End If
                        End If
                        ' A single number is not checked for units, unlike array elements below.
                        retIndices.Add(CInt(val.Number), False)
                    ElseIf val.ValueType = ValueTypeEnum.Array Then
                        Dim arrEnum As IEnumerator = GeneralValue.GetArrayEnumerator(val)
                        Dim gvi As GeneralValue
                        ' An empty array adds nothing and still returns True; SubTable then
                        ' reports zero rows or zero columns.
                        While arrEnum.MoveNext
                            gvi = CType(arrEnum.Current, GeneralValue)
                            If gvi.ValueType <> ValueTypeEnum.Number Then
                                errMsg = "Non-numeric subscript"
                                Return False
                            ElseIf gvi.Units IsNot Nothing Then
                                errMsg = "Subscript argument must be unitless."
                                Return False
                            Else
                                If limitIsRows Then
                                    If gvi.Number < 0 Then
                                        errMsg = "Row subscript (" + gvi.Number.ToString + ") is negative."
                                        Return False
                                    ElseIf Math.Round(gvi.Number) >= tbl.RowCount Then
                                        errMsg = "Row subscript (" + gvi.Number.ToString + ") too large; itmust be less than " + tbl.RowCount.ToString
                                        Return False
                                    End If
                                Else
                                    If gvi.Number < 0 Then
                                        errMsg = "Column subscript (" + gvi.Number.ToString + ") is negative."
                                        Return False
                                    ElseIf Math.Round(gvi.Number) >= tbl.ColumnCount Then
                                        errMsg = "Column subscript (" + gvi.Number.ToString + ") too large; it must be less than " + tbl.ColumnCount.ToString
                                        Return False
                                    End If
                                End If
                                retIndices.Add(CInt(gvi.Number), False)
                            End If
                        End While
                    Else
                        errMsg = "Non-numeric and non-array subscript."
                        Return False
                    End If
                Else
                    ' The evaluator's own message is kept, with this prefix added.
                    errMsg = "Could not evaluate subscript(s): " + errMsg
                    Return False
                End If

                Return True
            End Function

            ''' <summary>
            ''' Sums valExpression over those values of a range variable for which testExpression is
            ''' True. This overload takes the values from an array operand, and the next two build
            ''' them from a first and last number with an optional increment. All three pass the
            ''' numbers and their units to the private overload.
            ''' </summary>
            Public Shared Function SumIf(independentVariable As SubexpressionAtom, rangeVariable As SubexpressionOperand, testExpression As SubexpressionOperand, valExpression As SubexpressionOperand, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
                Dim xValues() As Double = Nothing
                Dim rangeVariableUnits As Units = Nothing
                If GetNumberArray(rangeVariable, errorMessage, xValues, rangeVariableUnits) = False Then Return False
                Return SumIf(independentVariable, testExpression, valExpression, xValues, rangeVariableUnits, returnValue, errorMessage)
            End Function

            ''' <summary>
            ''' First-to-last form; Nothing is passed as the increment, so GetNumberArray decides
            ''' the step.
            ''' </summary>
            Public Shared Function SumIf(independentVariable As SubexpressionAtom, sxFirstNumber As SubexpressionOperand, sxLastNumber As SubexpressionOperand, testExpression As SubexpressionOperand, valExpression As SubexpressionOperand, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
                Dim xValues() As Double = Nothing
                Dim rangeVariableUnits As Units = Nothing
                If GetNumberArray(sxFirstNumber, sxLastNumber, Nothing, errorMessage, xValues, rangeVariableUnits) = False Then Return False
                Return SumIf(independentVariable, testExpression, valExpression, xValues, rangeVariableUnits, returnValue, errorMessage)
            End Function

            Public Shared Function SumIf(independentVariable As SubexpressionAtom, sxFirstNumber As SubexpressionOperand, sxLastNumber As SubexpressionOperand, sxIncrement As SubexpressionOperand, testExpression As SubexpressionOperand, valExpression As SubexpressionOperand, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
                Dim xValues() As Double = Nothing
                Dim rangeVariableUnits As Units = Nothing
                If GetNumberArray(sxFirstNumber, sxLastNumber, sxIncrement, errorMessage, xValues, rangeVariableUnits) = False Then Return False
                Return SumIf(independentVariable, testExpression, valExpression, xValues, rangeVariableUnits, returnValue, errorMessage)
            End Function

            ''' <summary>
            ''' Prepares the independent variable once and builds both wrappers on the same
            ''' SymbolDefinition, so the test and the value expression always see the same x. The
            ''' constant is set to 0 with the range units, and later calls overwrite only its
            ''' number, so those units stay on the variable throughout.
            ''' </summary>
            Private Shared Function SumIf(independentVariable As SubexpressionAtom, testExpression As SubexpressionOperand, valExpression As SubexpressionOperand, rangeValues() As Double, u As Units, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
                Dim sxa As AtomSymbol
                Dim sd As SymbolDefinition
                sxa = independentVariable.Atom
                sd = sxa.SymbolDef
                SymbolDefinition.SetConstant(sd, 0, u)
                Dim boolDel As New BooleanFunctionDelegateWrapper(sd, testExpression)
                Dim gvalDel As New GeneralValueDelegateWrapper(sd, valExpression)
                ' args is passed as Nothing; neither wrapper reads it.
                If SumIf(boolDel, gvalDel, rangeValues, Nothing, returnValue, errorMessage) Then
                    Return True
                Else
                    Return False
                End If
            End Function

            ''' <summary>
            ''' Walks the values in order. For each value that passes the test, it evaluates the
            ''' value expression and adds the result with GeneralValue.Operate, so units and
            ''' non-numeric addition follow Operate's rules. For example, values {1, 2, 3, 4} with
            ''' test x &gt; 2 and value x * x give 9 + 16 = 25. A test that fails to evaluate
            ''' returns False and counts as no match, while a failed value aborts with the wrapper's
            ''' message.
            ''' </summary>
            Private Shared Function SumIf(testDel As BooleanFunctionDelegateWrapper, valueDel As GeneralValueDelegateWrapper, xValues() As Double, args As Object, ByRef returnValue As GeneralValue, ByRef errorMsg As String) As Boolean
                Dim totalVal As GeneralValue = Nothing
                For i As Integer = 0 To xValues.Length - 1
                    If testDel.BooleanFunctionDelegate(xValues(i), args) Then
                        Dim currVal As GeneralValue = valueDel.GeneralValueFunctionDelegate(xValues(i), args)
                        If currVal Is Nothing Then
                            errorMsg = valueDel.ErrorMessage
                            Return False
                        ElseIf totalVal Is Nothing Then
                            ' The first match is cloned to start the total, because Operate then
                            ' writes each running sum back into totalVal.
                            totalVal = currVal.Clone
                        Else
                            If Not GeneralValue.Operate(totalVal, OperatorTypeEnum.Plus, currVal, totalVal, errorMsg) Then Return False
                        End If
                    End If
                Next
                ' An empty range, or one where nothing passed the test, is reported as an error
                ' rather than as a zero sum.
                If totalVal Is Nothing Then
                    errorMsg = "No matches."
                    Return False
                Else
                    GeneralValue.Assign(totalVal, returnValue)
                    Return True
                End If
            End Function

            ''' <summary>
            ''' Fills a block of tbl by evaluating expression once per cell, with rowIndex and
            ''' colIndex bound to the zero-based row and column numbers. Both counts must evaluate
            ''' to unitless whole numbers, and a problem there returns False. Once filling starts
            ''' the function returns True, and problems are reported as text in returnValue.
            ''' </summary>
            Private Shared Function TableGen(tbl As Table, rowIndex As SubexpressionAtom, colIndex As SubexpressionAtom, sxRowCount As SubexpressionOperand, sxColCount As SubexpressionOperand, expression As SubexpressionOperand, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
                Dim numberOfRows As Integer
                Dim numberOfCols As Integer
                Dim gv As New GeneralValue
                Dim rs As String
                rs = ""
                If sxRowCount.Evaluate(gv, rs) = False Then
                    errorMessage = "Expression for the row count could not be evaluated: " + rs
                    Return False
                ElseIf gv.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Expression for the row count does not evaluate to a number."
                    Return False
                ElseIf gv.Units IsNot Nothing Then
                    errorMessage = "Expression for the row count must evaluate to a unitless integer."
                    Return False
                ElseIf gv.Number <> CInt(gv.Number) Then
                    errorMessage = "Expression for the row count must bevaluate to an integer."
                    Return False
                Else
                    numberOfRows = CInt(gv.Number)
                End If

                If sxColCount.Evaluate(gv, rs) = False Then
                    errorMessage = "Expression for the column count could not be evaluated: " + rs
                    Return False
                ElseIf gv.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Expression for the column count does not evaluate to a number."
                    Return False
                ElseIf gv.Units IsNot Nothing Then
                    errorMessage = "Expression for the column count must evaluate to a unitless integer."
                    Return False
                ElseIf gv.Number <> CInt(gv.Number) Then
                    errorMessage = "Expression for the column count must bevaluate to an integer."
                    Return False
                Else
                    numberOfCols = CInt(gv.Number)
                End If

                Dim rowSymDef As SymbolDefinition
                Dim colSymDef As SymbolDefinition
                Dim atomSym As AtomSymbol
                atomSym = rowIndex.Atom
                rowSymDef = atomSym.SymbolDef
                ' Both index symbols start as unitless 0, and the loops change only their numbers,
                ' so the expression reads plain integers.
                SymbolDefinition.SetConstant(rowSymDef, 0, Nothing)
                atomSym = colIndex.Atom
                colSymDef = atomSym.SymbolDef
                SymbolDefinition.SetConstant(colSymDef, 0, Nothing)

                Dim sb As New System.Text.StringBuilder
                Dim col As Table.Column
                Dim headerResultedInError As Boolean = False

                ' Open and Close bracket the batch of edits below. The table grows to fit but
                ' never shrinks, and cells outside the first numberOfRows by numberOfCols block
                ' are left untouched.
                tbl.Open()

                If tbl.RowCount < numberOfRows Then Table.AddNewRows(tbl, numberOfRows - tbl.RowCount)
                If tbl.ColumnCount < numberOfCols Then Table.AddNewColumns(tbl, numberOfCols - tbl.ColumnCount)

                Dim colIsOk As Boolean = True
                For rowIter As Integer = 0 To numberOfRows - 1
                    rowSymDef.Value.Number = rowIter
                    For colIter As Integer = 0 To numberOfCols - 1
                        col = tbl.Columns(colIter)
                        ' Columns whose values come from a global symbol or a header expression
                        ' are not written and are skipped on every row. colIsOk is True only
                        ' during the first row, so each such column is reported once, while the
                        ' error flag is set every time.
                        Select Case col.Descriptor
                            Case Table.Column.DescriptorEnum.SymbolGlobalDefined
                                If colIsOk Then
                                    If col.SymbolDef Is Nothing Then
                                        sb.AppendLine("Column (" + colIter.ToString + ") is overridden by a global symbol definition.")
                                    Else
                                        sb.AppendLine("Column (" + colIter.ToString + ") is overridden by a global symbol definition '" + CType(col.SymbolDef, SymbolDefinition).ToString + "'.")
                                    End If
                                End If
                                headerResultedInError = True
                                Continue For
                            Case Table.Column.DescriptorEnum.SymbolExpressionDefined
                                If colIsOk Then sb.AppendLine("Column (" + colIter.ToString + ") is overridden by a header expression '" + col.Text + "'.")
                                headerResultedInError = True
                                Continue For
                        End Select

                        ' colSymDef gets the column number only for columns that passed the skip
                        ' check above.
                        colSymDef.Value.Number = colIter


                        If expression.Evaluate(gv, rs) Then
                            ' The cell receives the result's string form through its Text
                            ' property, not the GeneralValue itself.
                            tbl(rowIter, colIter).Text = gv.ToString
                        Else
                            ' A failure is logged for this cell and filling continues with the
                            ' next one.
                            sb.AppendLine("Expression could not be evaluated for row, column indices (" + rowIter.ToString + ", " + colIter.ToString + "): " + rs)
                            headerResultedInError = True
                        End If
                    Next
                    colIsOk = False
                Next

                tbl.Close()

                ' The returned value is always text: either the collected messages or a fixed
                ' success line.
                If headerResultedInError Then
                    returnValue.Text = sb.ToString
                Else
                    returnValue.Text = "No errors occurred."
                End If

                Return True
            End Function

        End Class


    End Class


    ''' <summary>
    ''' Base for a separately supplied set of functions. A subclass evaluates and validates its own
    ''' function calls, and can read and write its function definitions through
    ''' FunctionManager.FunctionCollection, which is passed this instance.
    ''' </summary>
    Public MustInherit Class FunctionManagerCustom


        ''' <summary>
        ''' Follows the result convention used throughout this file: True with retValue filled on
        ''' success, False with errorMessage set on failure.
        ''' </summary>
        Public MustOverride Function Evaluate(sxf As SubexpressionFunction, ByRef retValue As GeneralValue, ByRef errorMessage As String) As Boolean

        ''' <summary>
        ''' localAtoms is ByRef, so an override may replace the list as well as add to it.
        ''' </summary>
        Public MustOverride Function ValidateArgs(sxf As SubexpressionFunction, ByRef localAtoms As List(Of Atom), ByRef errorMessage As String) As Boolean


        ''' <summary>
        ''' Reading uses the IO1.Rdr type while writing takes a plain StreamWriter; both hand the
        ''' work to FunctionCollection.
        ''' </summary>
        Protected Sub ReadFunctions(sr As IO1.Rdr)
            FunctionManager.FunctionCollection.Read(sr, Me)
        End Sub

        Protected Sub WriteFunctions(sw As IO.StreamWriter)
            FunctionManager.FunctionCollection.Write(sw, Me)
        End Sub


    End Class


End Namespace
