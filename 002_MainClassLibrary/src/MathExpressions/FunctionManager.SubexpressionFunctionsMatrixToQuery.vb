' Evaluates built-in functions of the expression language: a matrix built by sweeping two index
' symbols, a property read from an object reference, an offset read of a table cell relative to
' the cell being evaluated, a short-circuit Boolean OR, and the table lookups match, matches,
' query and querycol. Each function reports success as a Boolean, writes its result into the ByRef
' returnValue and puts failure text in errorMessage. Several functions pass values to other
' subexpressions by setting constants on shared SymbolDefinition objects and then re-evaluating,
' so each symbol must be set before the dependent expression is evaluated. The offset and query
' functions also register dependency records against the parent expression while they resolve
' tables, columns and cells. A separate worker routine scans one index range of a column for a
' criteria value and records the matching rows for thread-pool use.
Option Explicit On
Option Infer On
Imports System.Math

Namespace MathExpressions
Partial Public Class FunctionManager
    Partial Private Class FunctionsSubexpression

#Region "Multi-dimensional access functions"
        ''' <summary>
        ''' Bounds are inclusive, because the VB array declaration takes upper bounds: Ni = 2 and Nj
        ''' = 1 give a 3 x 2 array indexed 0..2 by 0..1, and the expression is evaluated once per
        ''' cell. varI and varJ must hold AtomSymbol atoms, or the DirectCasts below throw.
        ''' </summary>
        Public Shared Function Matrix(varI As SubexpressionAtom, varJ As SubexpressionAtom, Ni As SubexpressionOperand, Nj As SubexpressionOperand, expression As SubexpressionOperand, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim sym1 As SymbolDefinition = DirectCast(varI.Atom, AtomSymbol).SymbolDef
            Dim sym2 As SymbolDefinition = DirectCast(varJ.Atom, AtomSymbol).SymbolDef
            Dim unitsI, unitsJ As Units
            Dim ni_bound As Integer
            Dim nj_bound As Integer

            ' gvVal is reused for both bounds and for every element, so each element is cloned
            ' before it is stored.
            Dim gvVal As New GeneralValue
            If Ni.Evaluate(gvVal, errorMessage) = False Then
                errorMessage = "Row bound could not be evaluated: " & errorMessage
                Return False
            Else
                If gvVal.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Row bound not a number."
                    Return False
                End If
                ' The row bound's units become the units of the row index symbol, so the
                ' expression sees i with the same units as Ni.
                unitsI = gvVal.Units
                ' CInt rounds halves to even, so a bound of 2.5 becomes 2 and 3.5 becomes 4.
                ni_bound = CInt(gvVal.Number)
            End If

            If Nj.Evaluate(gvVal, errorMessage) = False Then
                errorMessage = "Column bound could not be evaluated: " & errorMessage
                Return False
            Else
                If gvVal.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Column bound not a number."
                    Return False
                End If
                unitsJ = gvVal.Units
                nj_bound = CInt(gvVal.Number)
            End If

            Dim outputArray As GeneralValue(,) = New GeneralValue(ni_bound, nj_bound) {}
            Dim i, j As Integer
            For i = 0 To ni_bound
                For j = 0 To nj_bound
                    ' Both index symbols are rebound as constants before every evaluation. They
                    ' are not restored afterwards, so they keep the last (i, j) pair once the loop
                    ' ends.
                    SymbolDefinition.SetConstant(sym1, CDbl(i), unitsI)
                    SymbolDefinition.SetConstant(sym2, CDbl(j), unitsJ)
                    If Not expression.Evaluate(gvVal, errorMessage) Then
                        errorMessage = "Failed to evaluate matrix (" & i.ToString & "," & j.ToString & "): " & errorMessage
                        Return False
                    End If
                    ' Clone is needed because the next Evaluate overwrites gvVal, which every
                    ' element would otherwise share.
                    outputArray(i, j) = gvVal.Clone()
                Next j
            Next i

            ' Reached only when every element evaluated; any failure returns earlier and leaves
            ' returnValue untouched.
            returnValue.Array = outputArray
            Return True

        End Function


        ''' <summary>
        ''' Resolves a property name from the second argument and hands it to the object reference
        ''' from the first argument. The name may be a text literal, a symbol whose value is
        ''' non-blank text, or a compound, function or parenthetical expression that evaluates to
        ''' non-blank text.
        ''' </summary>
        Public Shared Function ObjProp(sxf As SubexpressionFunction, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim args As ReadOnlyList(Of SubexpressionOperand) = sxf.FunctionArgs
            Dim objRef As ObjRefExpression = Nothing
            If Not Subexpression.TryResolveObjRef(args(0), objRef, errorMessage) Then
                Return False
            End If
            Dim propName As String
            Dim propSymbol As SymbolDefinition = Nothing
            ' The dependency on the object reference is recorded before the name is resolved, so
            ' it is registered even when the name later fails.
            MathExpression.DependencyFunctionObjProp.AddOrCreateNew(sxf.ParentExpression, objRef)
            Select Case args(1).SubexpressionType
                Case SubexpressionTypeEnum.Atom
                    Dim sxa As SubexpressionAtom = DirectCast(args(1), SubexpressionAtom)
                    Select Case sxa.Atom.AtomType
                        Case AtomTypeEnum.Symbol
                            propSymbol = DirectCast(sxa.Atom, AtomSymbol).SymbolDef
                            ' The symbol's own evaluation must succeed, and its ValidationLog
                            ' explains why when it does not.
                            If propSymbol.Evaluate Then
                                If propSymbol.ValueReadOnly.ValueType = ValueTypeEnum.Text AndAlso propSymbol.ValueReadOnly.Text <> "" Then
                                    propName = propSymbol.ValueReadOnly.Text
                                Else
                                    errorMessage = "Symbol '" & propSymbol.Symbol & "' refers to a non-text value."
                                    Return False
                                End If
                            Else
                                errorMessage = "Symbol '" & propSymbol.Symbol & "' could not be evaluated: " & propSymbol.ValidationLog
                                Return False
                            End If
                        ' A text literal's Symbol is used directly as the name, with no blank
                        ' check, unlike the other two routes.
                        Case AtomTypeEnum.Text
                            propName = sxa.Atom.Symbol
                        Case Else
                            errorMessage = "Invalid property name '" & sxa.Atom.Symbol & "'."
                            Return False
                    End Select
                Case SubexpressionTypeEnum.Compound, SubexpressionTypeEnum.Function, SubexpressionTypeEnum.Parenthetical
                    Dim sxo As SubexpressionOperand = DirectCast(args(1), SubexpressionOperand)
                    Const errorStart As String = "Could not resolve layout reference: "
                    ' A local message variable lets the nested error be prefixed with errorStart
                    ' instead of being passed on bare.
                    Dim gv As New GeneralValue, em As String = ""

                    If Not sxo.Evaluate(gv, em) Then
                        errorMessage = errorStart & em
                        Return False
                    Else
                        If gv.ValueType <> ValueTypeEnum.Text Then
                            errorMessage = errorStart & "expression evaluates to a non-text value."
                            Return False
                        ElseIf gv.Text = "" Then
                            errorMessage = errorStart & "expression evaluates to blank text."
                            Return False
                        End If
                    End If
                    propName = gv.Text
                Case Else
                    errorMessage = "Expression could not be resolved to an property name."
                    Return False
            End Select

            ' The final result, and any failure message, come from the object reference's own
            ' evaluation of the named property.
            Return objRef.Evaluate(propName, returnValue, errorMessage)
        End Function
#End Region

#Region "offset"

        ''' <summary>
        ''' Reads the cell at a row and column offset from the evaluating cell. Arguments are a
        ''' numeric row offset, a column given as a numeric offset or a column name, and an optional
        ''' fallback. With two arguments an out-of-range target is an error; with three, the
        ''' fallback is evaluated instead. Only table expressions are accepted.
        ''' </summary>
        Public Shared Function Offset(sxf As SubexpressionFunction, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            Dim funcArgs As ReadOnlyList(Of SubexpressionOperand) = sxf.FunctionArgs
            If Not GetType(Table.tblMathExpression).IsAssignableFrom(sxf.ParentExpression.GetType) Then
                errorMessage = "The 'offset' function is only appropriate in the context formula of a table cell."
                Return False
            End If
            Dim cite As Table.tblMathExpression = DirectCast(sxf.ParentExpression, Table.tblMathExpression)
            ' The flag is set before the remaining checks, so it stays set even when this call
            ' later fails.
            cite.hasOffsetFunction = True
            Dim startCell As Table.Cell = Nothing
            ' The start cell is the table's EvaluatingCell when the expression belongs to the
            ' table name or to a column header, and the cell itself when it belongs to a cell.
            If cite.TableItem.ItemType = Table.ItemTypeEnum.Name Then
                startCell = DirectCast(cite.TableItem, Table).EvaluatingCell
            ElseIf cite.TableItem.ItemType = Table.ItemTypeEnum.Cell Then
                startCell = DirectCast(cite.TableItem, Table.Cell)
            ElseIf cite.TableItem.ItemType = Table.ItemTypeEnum.ColumnHeader Then
                startCell = DirectCast(cite.TableItem, Table.Column).Table.EvaluatingCell
            Else
                errorMessage = "The offset function is only appropriate in the context of an expression in a table cell or colum header."
                Return False
            End If

            Dim tbl As Table = startCell.Table

            Dim rowOffset, colOffset As Integer, gvRowOffset, gvColOffset As GeneralValue
            Dim colOffsetCol As Table.Column = Nothing

            gvRowOffset = New GeneralValue
            gvColOffset = New GeneralValue
            Dim em As String = ""
            If Not funcArgs(0).Evaluate(gvRowOffset, em) Then
                errorMessage = "Could not evaluate row offset expression: " & em
                Return False
            Else
                If gvRowOffset.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Row offset expression evaluates to a non-numeric value."
                    Return False
                End If
            End If

            ' A bare symbol that names a column is taken as an absolute column, not evaluated.
            ' From row 3, offset(1, B) reads row 4 of column B, whatever column the start cell is
            ' in.
            If funcArgs(1).SubexpressionType = SubexpressionTypeEnum.Atom AndAlso DirectCast(funcArgs(1), SubexpressionAtom).Atom.AtomType = AtomTypeEnum.Symbol Then
                Dim sxa As SubexpressionAtom = DirectCast(funcArgs(1), SubexpressionAtom)
                Dim cAtom As AtomSymbol = DirectCast(sxa.Atom, AtomSymbol)
                Dim sym As String = cAtom.Symbol
                If tbl.IsColumnSymbol(sym) Then
                    colOffsetCol = tbl.Columns(sym)
                    ' Math.Round rounds halves to even by default, so a row offset of 0.5 becomes
                    ' 0 and 1.5 becomes 2. The same rounding is used below for the actual index.
                    Table.DependencyCellInternal.CreateNew(cite, tbl, startCell, CInt(Round(gvRowOffset.Number)), sym, True)
                End If
            End If

            ' The column argument is evaluated only when it was not already taken as a column
            ' symbol. A symbol atom that is not a column name falls through to this step.
            If colOffsetCol Is Nothing Then
                If Not funcArgs(1).Evaluate(gvColOffset, em) Then
                    errorMessage = "Could not evaluate column offset expression: " & em
                    Return False
                Else
                    ' A text result is looked up as a column name and must exist. Any other
                    ' non-numeric result is rejected.
                    If gvColOffset.ValueType = ValueTypeEnum.Text Then
                        Dim sym As String = gvColOffset.Text
                        If tbl.IsColumnSymbol(sym) Then
                            colOffsetCol = tbl.Columns(sym)
                            Table.DependencyCellInternal.CreateNew(cite, tbl, startCell, CInt(Round(gvRowOffset.Number)), sym, True)
                        Else
                            errorMessage = "Column name not found: '" & sym & "'."
                            Return False
                        End If
                    ElseIf gvColOffset.ValueType <> ValueTypeEnum.Number Then
                        errorMessage = "Column offset expression evaluates to a non-numeric value."
                        Return False
                    Else
                        ' Only a numeric column offset creates a dependency with a relative column
                        ' index rather than a column name.
                        Table.DependencyCellInternal.CreateNew(cite, tbl, startCell, CInt(Round(gvRowOffset.Number)), CInt(Round(gvColOffset.Number)), True)
                    End If
                End If
            End If

            ' Example: start cell at row 2, column 1, row offset -1.4 and column offset 2 give
            ' target row 2 + (-1) = 1 and column 1 + 2 = 3. With a named column, the column's own
            ' index replaces the relative sum.
            rowOffset = startCell.RowIndex + CInt(Round(gvRowOffset.Number))
            If colOffsetCol Is Nothing Then
                colOffset = startCell.ColumnIndex + CInt(Round(gvColOffset.Number))
            Else
                colOffset = colOffsetCol.Index
            End If
            Dim returnVal As New GeneralValue
            ' The strict two-argument form checks each bound separately so the message names the
            ' failing side.
            If funcArgs.Count = 2 Then
                If rowOffset < 0 Then
                    errorMessage = "Row offset expression results in a negative number."
                    Return False
                End If
                If rowOffset >= tbl.RowCount Then
                    errorMessage = "Row offset expression results in a value larger than the number of rows in the table."
                    Return False
                End If
                If colOffset < 0 Then
                    errorMessage = "Column offset expression results in a negative number."
                    Return False
                End If
                If colOffset >= tbl.ColumnCount Then
                    errorMessage = "Column offset expression results in a value larger than the number of columns in the table."
                    Return False
                End If
                ' A zero offset in both directions would read the cell currently being evaluated,
                ' so it is rejected.
                If tbl(rowOffset, colOffset) Is startCell Then
                    errorMessage = "Circular offset expression."
                    Return False
                End If
                'Return the value of the specified cell
                returnVal = tbl(rowOffset, colOffset).Value
            Else
                ' With a fallback, any out-of-range side switches to the third argument, so no
                ' range error is raised.
                If rowOffset < 0 OrElse rowOffset >= tbl.RowCount OrElse colOffset < 0 OrElse colOffset >= tbl.ColumnCount Then
                    If Not funcArgs(2).Evaluate(returnVal, em) Then
                        errorMessage = "The expression to return in the case of an invalid row or column index could not be evaluated: " & em
                        Return False
                    End If
                Else
                    If tbl(rowOffset, colOffset) Is startCell Then
                        errorMessage = "Circular offset expression."
                        Return False
                    End If
                    returnVal = tbl(rowOffset, colOffset).Value
                End If
            End If
            ' Both paths reach this point with returnVal holding either the target cell's value or
            ' the fallback's result.
            GeneralValue.Assign(returnVal, returnValue)
            Return True

        End Function

        ''' <summary>
        ''' Adds sx's atom to localAtoms when sx is a symbol atom that names a column of the
        ''' expression's table. Other subexpression kinds are ignored. The parent expression must be
        ''' a tblMathExpression, or the DirectCast throws.
        ''' </summary>
        Public Shared Sub OffsetCheckForColRef(sx As Subexpression, localAtoms As List(Of Atom))
            If sx.SubexpressionType = SubexpressionTypeEnum.Atom AndAlso DirectCast(sx, SubexpressionAtom).Atom.AtomType = AtomTypeEnum.Symbol Then
                Dim cite As Table.tblMathExpression = DirectCast(sx.ParentExpression, Table.tblMathExpression)
                Dim tbl As Table = cite.TableItem.Table
                Dim sxa As SubexpressionAtom = DirectCast(sx, SubexpressionAtom)
                Dim sym As String = sxa.Atom.Symbol
                ' A column header's expression does not collect its own assigned symbol, even
                ' though that symbol is a column name.
                If cite.TableItem.ItemType = Table.ItemTypeEnum.ColumnHeader AndAlso cite.AssignedSymbol = sym Then
                    Return
                ElseIf Not tbl.IsColumnSymbol(sym) Then
                    Return
                End If
                localAtoms.Add(sxa.Atom)
            End If
        End Sub
#End Region


#Region "Collection functions"
        ''' <summary>
        ''' Evaluates the tests in order and returns True at the first True, without evaluating the
        ''' rest. A failing or non-Boolean test before any True stops with an error. An empty list
        ''' yields False.
        ''' </summary>
        Public Shared Function [Or](testVals As List(Of SubexpressionOperand), ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim gvVal As New GeneralValue, ptr As Integer

            Dim em As String = ""
            For Each subx As SubexpressionOperand In testVals
                If subx.Evaluate(gvVal, em) Then
                    If gvVal.ValueType = ValueTypeEnum.Boolean Then
                        If gvVal.Boolean = True Then
                            returnValue.Boolean = True
                            Return True
                        End If
                    Else
                        errorMessage = "Test expression (" & ptr.ToString & ") does not evaluate to a Boolean."
                        Return False
                    End If
                Else
                    errorMessage = "Test expression not evaluable: " & em
                    Return False
                End If
                ' ptr advances only after a False test, so it holds the zero-based position of the
                ' offending test: the third test reports (2).
                ptr += 1
            Next

            returnValue.Boolean = False
            Return True
        End Function
#End Region


#Region "Table Query Functions"
        ''' <summary>
        ''' Shared body of match, matches, query and querycol, chosen by the function's metadata
        ''' name. It finds the rows of the first argument's table that meet a criterion, then
        ''' returns the first row index, the match count, or cell values from the matched rows,
        ''' optionally reduced by a disambiguator key word.
        ''' </summary>
        Public Shared Function Query(sxf As SubexpressionFunction, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim funcArgs As ReadOnlyList(Of SubexpressionOperand) = sxf.FunctionArgs

            Dim tblSymbol As String

            'Get the table on which the query/match is to be made.
            Dim tbl As Table = Nothing
            Dim cLayoutSub As SubexpressionOperand = funcArgs(0)
            Dim staticRef As Boolean = False
            ' Any message from the resolver is replaced by a fixed one.
            If Not Subexpression.TryResolveTableRef(cLayoutSub, tbl, staticRef, errorMessage) Then
                errorMessage = "First argument must be a symbol identifying a table."
                Return False
            End If
            Dim argCount As Integer = funcArgs.Count
            Dim funcName As String = sxf.FunctionMetadata.FunctionName
            Dim typeStartIndex As Integer = -1
            Dim colIndex As Integer = -1
            Dim rtnValSub As SubexpressionOperand = Nothing
            Dim defaultDisambiguator As DisambiguatorEnum = DisambiguatorEnum.First
            Dim singleCol As Boolean
            Dim indexQueryReturn As Boolean
            Dim matchesQueryReturn As Boolean

            ' singleCol marks the criteria-expression mode. match and matches use it with two
            ' arguments and otherwise take a criteria column and a value. query is (table,
            ' criteria, [columns], [key word], [no-match value]); querycol is (table, criteria
            ' column, value, [columns], [key word], [no-match value]). An unrecognized name leaves
            ' every option unset.
            Select Case funcName
                Case "match"
                    indexQueryReturn = True
                    singleCol = argCount = 2
                Case "matches"
                    matchesQueryReturn = True
                    singleCol = argCount = 2
                    ' matches collects every matching row so it can count them.
                    defaultDisambiguator = DisambiguatorEnum.All
                Case "query"
                    singleCol = True
                    If argCount > 2 Then
                        colIndex = 2
                    End If
                    If argCount > 3 Then
                        typeStartIndex = 3
                    End If
                    If argCount > 4 Then
                        rtnValSub = funcArgs(4)
                    End If
                Case "querycol"
                    singleCol = False
                    If argCount > 3 Then
                        colIndex = 3
                    End If
                    If argCount > 4 Then
                        typeStartIndex = 4
                    End If
                    If argCount > 5 Then
                        rtnValSub = funcArgs(5)
                    End If
            End Select

            ' The key word comes either from a text literal or from a symbol whose value is text.
            If typeStartIndex >= 0 Then
                If funcArgs(typeStartIndex).SubexpressionType <> SubexpressionTypeEnum.Atom Then
                    errorMessage = "Fourth argument must be a symbol identifying a key word to deal with multiple matches."
                    Return False
                End If
                Dim atom As Atom = DirectCast(funcArgs(typeStartIndex), SubexpressionAtom).Atom
                If atom.AtomType = AtomTypeEnum.Text Then
                    tblSymbol = DirectCast(funcArgs(typeStartIndex), SubexpressionAtom).Atom.Symbol
                ElseIf atom.AtomType = AtomTypeEnum.Symbol Then
                    Dim unzSym As SymbolDefinition = DirectCast(atom, AtomSymbol).SymbolDef
                    If unzSym IsNot Nothing AndAlso unzSym.Evaluate AndAlso unzSym.Value.ValueType = ValueTypeEnum.Text Then

                        tblSymbol = unzSym.Value.Text
                    Else
                        errorMessage = "Fourth argument must be a symbol identifying a key word to deal with multiple matches."
                        Return False
                    End If
                Else
                    errorMessage = "Fourth argument must be a symbol identifying a key word to deal with multiple matches."
                    Return False
                End If
                ' Surrounding double quotes are trimmed, so a quoted and an unquoted key word
                ' parse alike. This TryParse overload is case-sensitive.
                If Not [Enum].TryParse(tblSymbol.Trim(""""c), defaultDisambiguator) Then
                    errorMessage = "Disambiuator key word '" & tblSymbol & "' not recognized."
                    Return False
                End If
            End If

            Dim expressionCapsule As ExpressionSystemCapsule = sxf.expressionSystemCapsule

            ' Maps a column index to the symbol definition that receives that column's value on
            ' each row. Every local symbol already in the capsule must name a column.
            Dim allSymValues As New Dictionary(Of Integer, SymbolDefinition)
            For Each sym As String In expressionCapsule.LocalSymbols
                If Not tbl.IsColumnSymbol(sym) Then
                    Dim dependency1 As Table.DependencyTableEvaluation = New Table.DependencyTableEvaluation(sxf.ParentExpression, tbl)

                    errorMessage = "Column '" & sym & "' not found."
                    Return False
                End If
                allSymValues.Add(tbl.Columns(sym).Index, DirectCast(expressionCapsule, IMathExpressionSystem).GetSymbolDefinition(sym))
            Next

            Dim columns As New List(Of Table.Column)
            ' Dependencies are kept on every returned column, and are added later on the criteria
            ' columns too.
            Dim dependencyCols As Table.DependencyColumns = Table.DependencyColumns.GetOrCreateNew(sxf.ParentExpression, tbl)
            ' With no columns argument, the whole row is returned.
            If colIndex = -1 Then
                columns.AddRange(tbl.Columns)
            ElseIf Not SubTableGetColumns(tbl, expressionCapsule, funcArgs(colIndex), columns) Then
                errorMessage = "Third argument must identify a column or range of columns."
                Return False
            End If

            For Each col As Table.Column In columns
                dependencyCols.Add(col)
            Next

            Dim unzMatches As New List(Of Integer)
            Dim em As String = ""
            Dim gvWork As New GeneralValue
            Dim k As Integer, kBound As Integer
            Dim kIncrement As Integer
            Dim unzDirectionAbsolute As DisambiguatorEnum = defaultDisambiguator

            ' Last scans bottom-up and every other key word top-down. For 5 rows, Last runs k = 4
            ' down to 0 and the rest run 0 up to 4.
            Select Case unzDirectionAbsolute
                Case DisambiguatorEnum.Last
                    k = tbl.RowCount - 1
                    kBound = 0
                    kIncrement = -1
                Case Else
                    k = 0
                    kBound = tbl.RowCount - 1
                    kIncrement = 1
            End Select

            If singleCol Then
                Dim cSub As SubexpressionOperand = funcArgs(1)
                Dim cMExpr As MathExpression = Nothing
                ' A criteria argument that evaluates to text is parsed as a new expression, and
                ' column names in it that are unknown to the capsule become local symbols.
                ' Otherwise the argument itself is the criterion and uses the capsule's existing
                ' locals.
                If cSub.Evaluate(gvWork, em) AndAlso gvWork.ValueType = ValueTypeEnum.Text Then
                    cMExpr = New MathExpression
                    cMExpr.InputString = gvWork.Text
                    If (cMExpr.ExpressionDescriptor And MathExpressionDescriptorEnum.Assignment) <> 0 Then
                        errorMessage = "Criteria expression string cannot be an assignment."
                        Return False
                    End If
                    If (cMExpr.ExpressionDescriptor And MathExpressionDescriptorEnum.Function) <> 0 Then
                        errorMessage = "Criteria expression string cannot be a function."
                        Return False
                    End If
                    cSub = cMExpr.subexpressionMain
                    'Scan the expression for symbols that are table columns
                    Dim syms As New UniqueList(Of String)
                    Dim localSyms As New List(Of Atom)
                    Subexpression.FindSymbolsInvoked(cSub, syms, Nothing)
                    For Each columnSymbol As String In syms
                        If Not expressionCapsule.HasSymbol(columnSymbol) AndAlso tbl.IsColumnSymbol(columnSymbol) Then
                            Dim localSym As SymbolDefinition = sxf.expressionSystemCapsule.CreateLocalSymbol(columnSymbol)
                            PropagateLocalSymbol(localSym, cSub, localSyms)
                            allSymValues.Add(tbl.Columns(columnSymbol).Index, localSym)
                        End If
                    Next

                    ' The parsed criteria expression is attached read-only to the capsule, and
                    ' staticRef records that it must be detached on every exit from the scan.
                    MathExpression.SetExpressionSystem(cMExpr, expressionCapsule, ExpressionSystemMemberTypeEnum.ReadOnly)
                    staticRef = True
                Else
                    cSub = funcArgs(1)
                    staticRef = False
                End If
                ' Every column bound to a symbol becomes a dependency, because its cells feed the
                ' criterion.
                For Each keyVal As Integer In allSymValues.Keys
                    dependencyCols.Add(tbl.Columns(keyVal))
                Next

                Dim nerrors As Integer
                ' The scan tolerates failed rows up to 10% of the row count after CInt's
                ' half-to-even rounding. 25 rows give 2.5, which rounds to 2, so the third failure
                ' aborts. With 5 rows or fewer the limit is 0, so the first failure aborts.
                Dim maxerrors As Integer = CInt(0.1 * tbl.RowCount)
                Dim lastEMessage As String = Nothing
                ' For each row, every bound symbol is set to that row's cell before the criterion
                ' is evaluated. Rows whose result is False or non-Boolean are skipped without
                ' error.
                For j = k To kBound Step kIncrement
                    For Each i As Integer In allSymValues.Keys
                        Dim cite As Table.Cell = tbl(j, i)

                        ' An empty cell sets its symbol to an empty value, so no earlier row's
                        ' value is carried over.
                        If cite.Value.ValueType = ValueTypeEnum.None Then
                            SymbolDefinition.SetConstant(allSymValues(i), New GeneralValue)
                        Else
                            SymbolDefinition.SetConstant(allSymValues(i), cite.Value)
                        End If
                    Next

                    If cSub.Evaluate(gvWork, em) Then
                        If gvWork.ValueType = ValueTypeEnum.Boolean AndAlso gvWork.Boolean Then
                            unzMatches.Add(j)
                            ' First and Last stop at the first hit in their scan direction, and
                            ' match stops likewise. All, Max, Min, MaxAbs and Avg keep scanning to
                            ' collect every match.
                            If unzDirectionAbsolute = DisambiguatorEnum.First OrElse unzDirectionAbsolute = DisambiguatorEnum.Last Then
                                Exit For
                            ElseIf indexQueryReturn Then
                                Exit For
                            End If
                        End If
                    Else
                        nerrors += 1
                        If lastEMessage Is Nothing Then
                            lastEMessage = em
                        End If
                        If nerrors > maxerrors Then
                            errorMessage = "Critera expression could not be evaluated for (" & nerrors.ToString & ") rows: " & lastEMessage
                            ' The temporary criteria expression is cleared and detached from the
                            ' capsule before the error return, as it is after a normal scan.
                            If staticRef Then
                                cMExpr.InputString = ""
                                cMExpr.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                            End If
                            Return False
                        End If
                    End If
                Next
                If staticRef Then
                    cMExpr.InputString = ""
                    cMExpr.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
                End If
            Else
                Dim criteriaCol As Table.Column = Nothing
                staticRef = False
                ' Column-and-value mode matches by equality: a row matches when
                ' GeneralValue.Compare of the criteria column cell with the value returns 0.
                If Not Subexpression.TryResolveColumnRef(funcArgs(1), tbl, criteriaCol, staticRef, errorMessage) Then
                    errorMessage = "Second argument must be a symbol identifying a column. " & errorMessage
                    Return False
                End If

                dependencyCols.Add(criteriaCol)
                ' The value is evaluated once, before the scan, and compared against every row.
                If Not funcArgs(2).Evaluate(gvWork, em) Then
                    errorMessage = "Query value expression could not be evaluated: " & em
                    Return False
                End If
                Dim cite As Table.Cell
                For i = k To kBound Step kIncrement
                    cite = criteriaCol(i)
                    If GeneralValue.Compare(cite.Value, gvWork) = 0 Then
                        unzMatches.Add(i)
                        If unzDirectionAbsolute = DisambiguatorEnum.First OrElse unzDirectionAbsolute = DisambiguatorEnum.Last Then
                            Exit For
                        ElseIf indexQueryReturn Then
                            'This would only be true if dealing with a "match" function.
                            Exit For
                        End If
                    End If
                Next
            End If


            ' match returns the zero-based row of the first hit in scan order, as a number without
            ' units.
            If indexQueryReturn Then  'match synonym
                'Return the first row index, or -1 if no match
                If unzMatches.Count = 0 Then
                    GeneralValue.SetNumberAndUnits(returnValue, -1, Nothing)
                Else
                    GeneralValue.SetNumberAndUnits(returnValue, unzMatches(0), Nothing)
                End If
                Return True
            ElseIf matchesQueryReturn Then  'matches synonym
                'Return the number of matching rows
                If unzMatches.Count = 0 Then
                    GeneralValue.SetNumberAndUnits(returnValue, 0, Nothing)
                Else
                    GeneralValue.SetNumberAndUnits(returnValue, unzMatches.Count, Nothing)
                End If
                Return True
            Else
                'assume "query" usage
                'Match values
                If unzMatches.Count = 0 Then
                    'No matching values
                    If rtnValSub Is Nothing Then
                        errorMessage = "No match."
                        Return False
                    End If

                    If rtnValSub.Evaluate(returnValue, em) Then
                        Return True
                    Else
                        errorMessage = "No match, and return value argument for no-match condtion no evaluable."
                        Return False
                    End If
                End If

                ' Without a columns argument, whole rows are returned: a scalar for one match in a
                ' one-column table, otherwise an array with one row per match and one column per
                ' table column.
                If colIndex = -1 Then
                    'A match was found, retrieve matching row
                    If unzMatches.Count = 1 AndAlso tbl.Columns.Count = 1 Then
                        'Single value case
                        Dim matchingCell As Table.Cell = tbl(unzMatches(0), 0)
                        GeneralValue.Assign(matchingCell.Value, returnValue)
                    Else
                        'Matrix case
                        Dim matchingValues(unzMatches.Count - 1, columns.Count - 1) As GeneralValue
                        Dim cIndx As Integer
                        For Each j As Integer In unzMatches
                            For i = 0 To columns.Count - 1
                                matchingValues(cIndx, i) = New GeneralValue
                                Dim cite As Table.Cell = tbl(j, i)
                                GeneralValue.Assign(cite.Value, matchingValues(cIndx, i))
                            Next
                            cIndx += 1
                        Next
                        returnValue.Array = matchingValues
                    End If
                Else
                    ' One match in one column gives a scalar. Aggregate key words need a number
                    ' there, and MaxAbs returns its absolute value with the same units.
                    If unzMatches.Count = 1 AndAlso columns.Count = 1 Then
                        Dim disambCompVal As GeneralValue
                        Dim cite As Table.Cell = tbl(unzMatches.Item(0), columns(0).lIndex)
                        disambCompVal = cite.Value
                        Select Case defaultDisambiguator
                            Case DisambiguatorEnum.Max, DisambiguatorEnum.Min, DisambiguatorEnum.MaxAbs, DisambiguatorEnum.Avg
                                If disambCompVal.ValueType <> ValueTypeEnum.Number Then
                                    errorMessage = "Non-numeric cell value not compatible with disambiuator key word '" & defaultDisambiguator.ToString & "."
                                    Return False
                                End If
                                If defaultDisambiguator = DisambiguatorEnum.MaxAbs Then
                                    GeneralValue.SetNumberAndUnits(returnValue, Math.Abs(disambCompVal.Number), disambCompVal.Units)
                                Else
                                    GeneralValue.Assign(disambCompVal, returnValue)
                                End If
                            Case Else
                                GeneralValue.Assign(disambCompVal, returnValue)
                        End Select
                    Else
                        ' Each selected column is reduced over the matched rows to one value,
                        ' giving a 1 x n array, or a scalar when one column is selected.
                        If defaultDisambiguator <> DisambiguatorEnum.All Then
                            'Matrix case
                            Dim matchingValues(0, columns.Count - 1) As GeneralValue
                            Dim cIndx As Integer
                            For Each col As Table.Column In columns

                                Dim j = col.Index
                                Dim summVal As GeneralValue = Nothing
                                Dim count As Integer = 0
                                Dim cite As Table.Cell
                                For Each i As Integer In unzMatches
                                    cite = tbl(i, j)

                                    ' Any matched cell with no value aborts the whole query,
                                    ' whatever the key word.
                                    If cite.Value.ValueType = ValueTypeEnum.None Then
                                        errorMessage = cite.ToString & " not evaluable (return value): " & cite.ValidationLog
                                        Return False
                                    End If

                                    Select Case defaultDisambiguator
                                        Case DisambiguatorEnum.Max, DisambiguatorEnum.Min, DisambiguatorEnum.MaxAbs, DisambiguatorEnum.Avg
                                            If cite.Value.ValueType <> ValueTypeEnum.Number Then
                                                errorMessage = "Non-numeric cell value not compatible with disambiuator key word '" & defaultDisambiguator.ToString & "."
                                                Return False
                                            ElseIf Not cite.IsBlank Then

                                                If summVal Is Nothing Then
                                                    summVal = CType(cite.Value, GeneralValue).Clone
                                                    If defaultDisambiguator = DisambiguatorEnum.Avg Then
                                                        count += 1
                                                    End If
                                                    If defaultDisambiguator = DisambiguatorEnum.MaxAbs Then
                                                        summVal.Number = Abs(summVal.Number)
                                                    End If
                                                Else
                                                    Dim dnum As Double
                                                    ' A value whose units cannot convert to the running
                                                    ' units aborts. For example, 1 km joins a running
                                                    ' value in metres as 1000.
                                                    If Not Units.TryConvert(cite.Value.Number, cite.Value.Units, summVal.Units, dnum) Then
                                                        errorMessage = "Cell value units incompatible; disambiuator key word is '" & defaultDisambiguator.ToString & "."
                                                        Return False
                                                    Else
                                                        Select Case defaultDisambiguator
                                                            Case DisambiguatorEnum.Avg
                                                                summVal.Number += dnum
                                                                count += 1
                                                            Case DisambiguatorEnum.Max
                                                                summVal.Number = Max(summVal.Number, dnum)
                                                            Case DisambiguatorEnum.MaxAbs
                                                                summVal.Number = Max(summVal.Number, Abs(dnum))
                                                            Case DisambiguatorEnum.Min
                                                                summVal.Number = Min(summVal.Number, dnum)
                                                        End Select
                                                    End If
                                                End If
                                            End If
                                        ' First keeps the first matched row's value. Last
                                        ' overwrites on each row and ends with the final entry of
                                        ' unzMatches.
                                        Case DisambiguatorEnum.First, DisambiguatorEnum.Last
                                            summVal = CType(cite.Value, GeneralValue).Clone
                                            If defaultDisambiguator = DisambiguatorEnum.First Then
                                                Exit For
                                            End If
                                    End Select
                                Next
                                ' An aggregate over only blank cells leaves summVal unset, which
                                ' is reported as an error.
                                If summVal Is Nothing Then
                                    errorMessage = "Return value not defined."
                                    Return False
                                End If
                                If defaultDisambiguator = DisambiguatorEnum.Avg Then
                                    ' Avg divides by the count of non-blank values: 3 m and 5 m
                                    ' sum to 8 m over 2 values, giving 4 m.
                                    summVal.Number /= count
                                End If
                                matchingValues(0, cIndx) = summVal
                                cIndx += 1
                            Next
                            If columns.Count = 1 Then
                                GeneralValue.Assign(matchingValues(0, 0), returnValue)
                            Else
                                returnValue.Array = matchingValues
                            End If
                        Else
                            'Matrix case
                            Dim matchingValues(unzMatches.Count - 1, columns.Count - 1) As GeneralValue
                            Dim cIndx As Integer
                            For Each col As Table.Column In columns

                                Dim j = col.Index
                                Dim count As Integer = -1
                                For Each i As Integer In unzMatches
                                    count += 1
                                    matchingValues(count, cIndx) = New GeneralValue
                                    Dim cite As Table.Cell = tbl(i, j)
                                    GeneralValue.Assign(cite.Value, matchingValues(count, cIndx))
                                Next
                                cIndx += 1
                            Next
                            returnValue.Array = matchingValues
                        End If
                    End If
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Scans rows Index0 through Index1 inclusive of the search column and records each row
        ''' whose evaluated, non-empty value compares equal to the criteria value. When a QuerySync
        ''' is supplied, the first hit sets its canceled flag under a lock and ends this range;
        ''' without one the whole range is scanned.
        ''' </summary>
        Private Shared Sub QueryMultiThreadStaticCriteria(ByVal args As ThreadPool.TaskArgs)
            Dim taskArgs As ThreadPool.TaskArgsIndexRange = DirectCast(args, ThreadPool.TaskArgsIndexRange)
            Dim qArgs As QueryTaskArgsStaticCriteria = DirectCast(taskArgs.Args, QueryTaskArgsStaticCriteria)

            Dim qSync As QuerySync = qArgs.qSync
            Dim tblQue As Table = qArgs.tbl
            Dim cSymbol As String = ""
            Dim critVal As GeneralValue = qArgs.criteriaVal
            Dim cCol As Table.Column = qArgs.searchCol
            Dim m As Integer
            For m = taskArgs.Index0 To taskArgs.Index1
                Dim probe As Table.Cell = cCol(m)
                ' Cells not yet evaluated are skipped rather than evaluated, so they never count
                ' as matches.
                If probe.IsEvaluated() Then
                    If probe.Value.ValueType <> ValueTypeEnum.None AndAlso GeneralValue.Compare(probe.Value, critVal) = 0 Then
                        qArgs.matches.Add(m, False)
                        If qSync IsNot Nothing Then
                            SyncLock qSync
                                qSync.canceled = True
                            End SyncLock
                            Exit For
                        End If
                    End If
                End If
            Next
        End Sub

#End Region

    End Class
End Class
End Namespace
