' Evaluates the built-in functions that need their arguments as unevaluated subexpressions rather
' than as values. Evaluate picks a handler by function name and argument count, and it passes
' either the raw operands or the whole function subexpression, so each handler decides when, and
' how often, to evaluate them. Select and SelectX share SelectCase, which pairs the entries of a
' switch array with the entries of a case array by position. Solve rewrites each equation as LHS −
' (RHS) and runs Newton iterations. During those iterations it writes trial values straight into
' the unknowns' SymbolDefinition objects, which the equations read when they are evaluated.
' ProcessArgsSubTable and PropagateLocalSymbol find table column names inside a subtable argument,
' create a local symbol for each one, and rebind the atoms that use that name to it.
Option Strict On
Option Explicit On

Imports MainClassLibrary.MathExpressions.FunctionManager.Function_GeneralValue
Imports MainClassLibrary.Utility
Imports MainClassLibrary.Utility.NumericMethods

Namespace MathExpressions
    Partial Public Class FunctionManager

        '***********************************************************************************************
        Partial Private Class FunctionsSubexpression
            '***********************************************************************************************

            Friend Shared Function Evaluate(ByVal sxf As SubexpressionFunction, _
                                            ByRef returnValue As GeneralValue, _
                                            ByRef errorMessage As String) As Boolean

                Dim fmd As FunctionMetadata
                ' The arguments are still unevaluated SubexpressionOperand objects, which lets
                ' iterators, Select and Solve evaluate an operand many times, once, or not at all.
                Dim sxfArgs As ReadOnlyList(Of SubexpressionOperand) = sxf.FunctionArgs
                ' fmd is read again only in the "sub" branch, where it is replaced with the
                ' metadata of "subarray".
                fmd = sxf.FunctionMetadata

                ' For efficiency, to prevent repeated run-time calls to CallByName, a separate 
                ' method is invoked for most functions. These methods return the evaluated 
                ' result of the function in the parameter 'returnValue', rather than pushing 
                ' the result  on the execution stack.

                ' Moreover, for compactness of code, the standard approach to laying out 
                ' declarations, as described in Guidelines.vb, is violated here. To make
                ' it as easy as possible to determine type, declarations within each Case
                ' branch are on the same line in which they are first used, if possible.
                ' So remember to check the branch to determine the declared type of a 
                ' variable first encountered within a branch.

                ' The general pattern in all Case branches is as follows:
                '   1. Pass the arguments of the function to its processing method.
                '   2. Call the function's static processing method.
                '   3. Return from function with the processing method's return value.

                Select Case sxf.FunctionMetadata.FunctionName

                    ' A name that no Case matches, or a matched name whose argument count fits
                    ' none of its branches, leaves the Select and reaches the Return False at the
                    ' end.
                    Case "and"
                        ' And(arg) as List of Subexpression
                        Dim temp As New List(Of SubexpressionOperand)
                        ' allArgs is just another reference to temp. GetSubExpressionArray fills
                        ' it from sxfArgs, so And receives a mutable List instead of the
                        ' ReadOnlyList.
                        Dim allArgs As List(Of SubexpressionOperand) = temp
                        Subexpression.GetSubExpressionArray(sxfArgs, allArgs)
                        Return FunctionsSubexpression.And(allArgs, returnValue, errorMessage)

                    Case "array"
                        ' The argument count picks the Iterate overload, and counts other than 3,
                        ' 4 or 5 fall through to the final Return False. The first argument is
                        ' DirectCast to SubexpressionAtom, so an operand that is not an atom
                        ' raises InvalidCastException instead of returning an error message.
                        If sxfArgs.Count = 3 Then ' Array(expr, start, stop)
                            Return FunctionsSubexpression.Iterate(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2),
                                            returnValue, errorMessage, IterationTypeEnum.Array)
                        ElseIf sxfArgs.Count = 4 Then ' Array(expr, start, stop, step)
                            Return FunctionsSubexpression.Iterate(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2), sxfArgs(3),
                                            returnValue, errorMessage, IterationTypeEnum.Array)
                        ElseIf sxfArgs.Count = 5 Then ' Array(expr, smbl, start, stop, step)
                            Return FunctionsSubexpression.Iterate(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2), sxfArgs(3), sxfArgs(4),
                                            returnValue, errorMessage, IterationTypeEnum.Array)
                        End If

                    ' Both names use one handler. The Boolean is True only for "rowb": rowb(A)
                    ' passes True and colb(A) passes False.
                    Case "colb", "rowb"
                        ' ArrayBounds(arrayOperand, isRowBounds)
                        Return FunctionsSubexpression.ArrayBounds(
                                        sxfArgs(0), sxf.FunctionMetadata.FunctionName = "rowb",
                                        returnValue, errorMessage)

                    ' The first three, four or five operands are forwarded positionally to the
                    ' matching CountIf overload, and the first is DirectCast to an atom as in
                    ' "array".
                    Case "countIf"
                        ' CountIf(tableOperand, conditionColExpr, countColExpr, testExpr, combinatorExpr)
                        If sxfArgs.Count = 3 Then
                            Return FunctionsSubexpression.CountIf(
                                        DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2),
                                        returnValue, errorMessage)
                        ElseIf sxfArgs.Count = 4 Then
                            Return FunctionsSubexpression.CountIf(
                                        DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2), sxfArgs(3),
                                        returnValue, errorMessage)
                        ElseIf sxfArgs.Count = 5 Then
                            Return FunctionsSubexpression.CountIf(
                                        DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2), sxfArgs(3), sxfArgs(4),
                                        returnValue, errorMessage)
                        End If

                    ' Only the first operand is forwarded, so any extra arguments are ignored
                    ' here.
                    Case "flattenArray"
                        ' FlattenArray(arrayOperand)
                        Return FunctionsSubexpression.FlattenArray(sxfArgs(0), returnValue, errorMessage)

                    ' "if_L" shares this handler. All three operands are passed unevaluated, which
                    ' leaves If to decide which of them gets evaluated.
                    Case "if", "if_L"
                        ' If(logicalExpr, expr1, expr2)
                        Return FunctionsSubexpression.If(sxfArgs(0), sxfArgs(1), sxfArgs(2), returnValue, errorMessage)

                    ' With two arguments the column reference is passed as Nothing, so IndexOf has
                    ' to treat Nothing as "no column given".
                    Case "indexOf"
                        ' IndexOf(arrayOrTableOperand, testValue [, colRef])
                        ' IndexOf(arrayOperand, testValue)
                        '    as List of Subexpression; subY is Subexpression or Nothing
                        If sxfArgs.Count = 2 Then
                            Return FunctionsSubexpression.IndexOf(sxfArgs(0), sxfArgs(1), Nothing,
                                                                  returnValue, errorMessage)
                        ElseIf sxfArgs.Count = 3 Then
                            Return FunctionsSubexpression.IndexOf(sxfArgs(0), sxfArgs(1), sxfArgs(2),
                                                                  returnValue, errorMessage)
                        End If

                    ' As with IndexOf, a three-argument call passes Nothing for the missing
                    ' return-value expression.
                    Case "indexOfX"
                        ' IndexOfX(tableOperand, searchValExpression, colRef, rtnValExpression)
                        If sxfArgs.Count = 3 Then
                            Return FunctionsSubexpression.IndexOfX(DirectCast(sxfArgs(0), SubexpressionAtom),
                                                                   sxfArgs(1), sxfArgs(2), Nothing,
                                                                   returnValue, errorMessage)
                        ElseIf sxfArgs.Count = 4 Then
                            Return FunctionsSubexpression.IndexOfX(DirectCast(sxfArgs(0), SubexpressionAtom),
                                                                   sxfArgs(1), sxfArgs(2), sxfArgs(3),
                                                                   returnValue, errorMessage)
                        End If

                    ' "int" is dispatched to Integral with four or five operands; any other count
                    ' falls through to Return False.
                    Case "int"
                        If sxfArgs.Count = 4 Then
                            Return FunctionsSubexpression.Integral(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), _
                                            sxfArgs(1), sxfArgs(2), sxfArgs(3),
                                            returnValue, errorMessage)
                        ElseIf sxfArgs.Count = 5 Then ' int(expr, smbl, start, stop, step)
                            Return FunctionsSubexpression.Integral(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), _
                                            sxfArgs(1), sxfArgs(2), sxfArgs(3), sxfArgs(4),
                                            returnValue, errorMessage)
                        End If

                    ' "interptbl" and "interptblup" differ only in this Boolean: True here and
                    ' False in the next case. InterpTbl receives the whole sxf, so it reads the
                    ' argument count itself and handles the two-argument and four-argument forms.
                    Case "interptbl"
                        ' InterpTbl(table, bFillDown) or
                        ' InterpTbl(table, bFillDown, bUseXExt, bUseYExt)
                        Return FunctionsSubexpression.InterpTbl(sxf, True,
                                                                returnValue, errorMessage)

                    Case "interptblup"
                        ' InterpTbl(table, bFillDown) or
                        ' InterpTbl(table, bFillDown, bUseXExt, bUseYExt)
                        Return FunctionsSubexpression.InterpTbl(sxf, False,
                                                                returnValue, errorMessage)

                    ' Matrix is handed exactly the five operands indexed here, and the first two
                    ' must be atoms because they are DirectCast.
                    Case "matrix"
                        ' Matrix(tableOperand, rowOperand, colOperand, valOperandExpr, valOperandExpr)
                        Return FunctionsSubexpression.Matrix(DirectCast(sxfArgs(0), SubexpressionAtom),
                                                             DirectCast(sxfArgs(1), SubexpressionAtom),
                                                             sxfArgs(2), sxfArgs(3), sxfArgs(4),
                                                             returnValue, errorMessage)
                    ' ObjProp, and Offset below, receive the whole function subexpression and
                    ' extract their own arguments.
                    Case "objProp"
                        ' ObjProp(destGlobalVarOrFn, srcGlobalVarOrFn, functionNameExpr)
                        Return FunctionsSubexpression.ObjProp(sxf, returnValue, errorMessage)

                    Case "offset"
                        ' Offset(reference, rowOffset, colOffset, height, width)
                        Return FunctionsSubexpression.Offset(sxf, returnValue, errorMessage)

                    ' Mirrors the "and" branch: the operands are copied into a List before Or is
                    ' called.
                    Case "or"
                        ' Or(arg) as List of Subexpression
                        Dim temp As New List(Of SubexpressionOperand)
                        Dim allArgs As List(Of SubexpressionOperand) = temp
                        Subexpression.GetSubExpressionArray(sxfArgs, allArgs)
                        Return FunctionsSubexpression.Or(allArgs, returnValue, errorMessage)

                    ' Query receives only sxf, so any difference in behaviour between these four
                    ' names has to come from data carried by sxf.
                    Case "match", "matches", "query", "querycol"
                        ' Query(tableOrArrayOperand, { logicalExpr | tblRef }, 
                        '      [, outputExpr] [, {SortAsc|SortDesc, sortByExpr}
                        '      [, numRowsToSkip] [, numRowsToReturn]])
                        Return FunctionsSubexpression.Query(sxf, returnValue, errorMessage)

                    ' This is the same Iterate dispatch as "array", with Product as the iteration
                    ' type.
                    Case "prod"
                        ' Prod(expr, smbl, start, stop, step)
                        If sxfArgs.Count = 3 Then
                            Return FunctionsSubexpression.Iterate(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2),
                                            returnValue, errorMessage, IterationTypeEnum.Product)
                        ElseIf sxfArgs.Count = 4 Then
                            Return FunctionsSubexpression.Iterate(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2), sxfArgs(3),
                                            returnValue, errorMessage, IterationTypeEnum.Product)
                        ElseIf sxfArgs.Count = 5 Then ' prod(expr, smbl, start, stop, step)
                            Return FunctionsSubexpression.Iterate(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2), sxfArgs(3), sxfArgs(4),
                                            returnValue, errorMessage, IterationTypeEnum.Product)
                        End If

                    ' With two operands the first one is passed to SelectX as the switch array,
                    ' even though the comment calls it controlExpr. Every other count, including
                    ' too few, goes to the three-argument Select.
                    Case "select", "select_L"
                        If sxfArgs.Count = 2 Then ' SelectX(controlExpr, cases)
                            Return FunctionsSubexpression.SelectX(sxfArgs(0), sxfArgs(1),
                                                                 returnValue, errorMessage)
                        Else 'Select(controlExpr, switch, cases)
                            Return FunctionsSubexpression.Select(sxfArgs(0), sxfArgs(1), sxfArgs(2),
                                                                returnValue, errorMessage)
                        End If

                    ' "solve" and "solveA" differ only in the allSolutions flag: False here, True
                    ' for "solveA".
                    Case "solve"
                        ' Solve(equation_expr, x_expr, xlo_expr, xhi_expr,
                        '      symbol_expr, nsoln_expr, nguess_expr, error_expr)
                        Return FunctionsSubexpression.Solve(sxf, False, returnValue, errorMessage)

                    Case "solveA"
                        ' Solve(equation_expr, x_expr, xlo_expr, xhi_expr,
                        '      symbol_expr, nsoln_expr, nguess_expr, error_expr)
                        Return FunctionsSubexpression.Solve(sxf, True, returnValue, errorMessage)

                    ' "sub" accepts either a table reference or an array value. The table route is
                    ' tried first, and the array route is used only when the first operand does
                    ' not resolve to a table.
                    Case "sub"
                        ' sub(arrayExpr, subscript [, subscript2])
                        Dim tbl As Table = Nothing
                        Dim args As New List(Of GeneralValue)
                        Dim tableFlag As Boolean = False
                        ' For a table, all of the subscripting is delegated to SubTable with the
                        ' operands still unevaluated.
                        If Subexpression.TryResolveTableRef(sxfArgs(0), tbl, tableFlag, errorMessage) Then
                            Return FunctionsSubexpression.SubTable(sxf, sxfArgs, tbl, returnValue, errorMessage)
                        Else
                            ' Otherwise every operand is evaluated in order, including the array
                            ' itself. The first failure exits with the default False and with the
                            ' message set by that operand's Evaluate.
                            For Each sxop As SubexpressionOperand In sxfArgs
                                Dim arg As New GeneralValue
                                If Not sxop.Evaluate(arg, errorMessage) Then Exit Function
                                args.Add(arg, False)
                            Next

                            ' The evaluated values are re-dispatched to the general-value function
                            ' "subarray", looked up by argument count. This way sub(a, 2) and
                            ' sub(a, 2, 3) each resolve to a matching entry, and any count with no
                            ' entry gets the message below.
                            fmd = FunctionCollection.GetFunctionMetadata("subarray", sxfArgs.Count)
                            If fmd Is Nothing Then
                                errorMessage = "Function '" & "sub" & "' expects a table or array plus one or two subscript arguments."
                                Return False
                            Else
                                Return FunctionsGeneralValue.Evaluate(fmd, args, returnValue, errorMessage)
                            End If
                        End If

                    Case "subtable"
                        ' subtable(tableExpr, rowStart [, rowEnd [, colStart [, colEnd ]]])
                        Dim tbl As Table = Nothing
                        Dim tableFlag As Boolean = False
                        ' Unlike "sub", "subtable" has no array fallback, and the message from
                        ' TryResolveTableRef is replaced by a fixed one.
                        If Not Subexpression.TryResolveTableRef(sxfArgs(0), tbl, tableFlag, errorMessage) Then
                            errorMessage = "First argument must be a symbol identifying a table."
                            Return False
                        End If
                        Return FunctionsSubexpression.SubTable(sxf, sxfArgs, tbl, returnValue, errorMessage)

                    Case "sumIf"
                        ' SumIf(conditionColRefExpr, sumColExpr, testExpr, combinatorExpr)
                        ' SumIf(conditionColExpr, sumColExpr, testExpr, combinatorExpr, returnVal|returnRowCol)
                        ' SumIf(conditionColExpr, sumColExpr, testExpr, combinatorExpr, returnVal, returnRowCol)                    
                        If sxfArgs.Count = 4 Then
                            Return FunctionsSubexpression.SumIf(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2), sxfArgs(3),
                                            returnValue, errorMessage)
                        ElseIf sxfArgs.Count = 5 Then
                            Return FunctionsSubexpression.SumIf(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), _
                                            sxfArgs(1), sxfArgs(2), sxfArgs(3), sxfArgs(4),
                                            returnValue, errorMessage)
                        ElseIf sxfArgs.Count = 6 Then
                            Return FunctionsSubexpression.SumIf(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), _
                                            sxfArgs(1), sxfArgs(2), sxfArgs(3), sxfArgs(4), sxfArgs(5),
                                            returnValue, errorMessage)
                        End If

                    Case "summ"
                        ' Sum(expr, smbl, start, stop, step)
                        If sxfArgs.Count = 3 Then
                            Return FunctionsSubexpression.Iterate(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2),
                                            returnValue, errorMessage, IterationTypeEnum.Sum)
                        ElseIf sxfArgs.Count = 4 Then
                            Return FunctionsSubexpression.Iterate(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2), sxfArgs(3),
                                            returnValue, errorMessage, IterationTypeEnum.Sum)
                        ElseIf sxfArgs.Count = 5 Then ' sum(expr, smbl, start, stop, step)
                            Return FunctionsSubexpression.Iterate(
                                            DirectCast(sxfArgs(0), SubexpressionAtom), sxfArgs(1), sxfArgs(2), sxfArgs(3), sxfArgs(4),
                                            returnValue, errorMessage, IterationTypeEnum.Sum)
                        End If

                    Case "tableGen"
                        Dim tbl As Table = Nothing
                        Dim tableFlag As Boolean = False
                        ' tableGen writes into the table, so it also refuses a table marked
                        ' static. It then reads six operands, indexes 0 to 5.
                        If Not Subexpression.TryResolveTableRef(sxfArgs(0), tbl, tableFlag, errorMessage) Then
                            errorMessage = "First argument must be a symbol identifying a table."
                            Return False
                        ElseIf tbl.IsStatic Then
                            errorMessage = "The table '" & tbl.InputStringTableName & "' is static and cannot be edited."
                            Return False
                        End If
                        ' The second and third operands are DirectCast to atoms; the last three
                        ' are passed as operands.
                        Return FunctionsSubexpression.TableGen(tbl,
                                                   DirectCast(sxfArgs(1), SubexpressionAtom),
                                                   DirectCast(sxfArgs(2), SubexpressionAtom),
                                                   sxfArgs(3), sxfArgs(4), sxfArgs(5),
                                                   returnValue, errorMessage)
                End Select

                ' Reached only when no branch above returned; errorMessage is not assigned here.
                Return False

            End Function

            '-----------------------------------------------------------------------------------------------
            ''' <summary>
            ''' Returns the case whose switch entry equals the control value; only that case is
            ''' evaluated. For example, select(2, {1, 2, 3}, {"a", "b", "c"}) gives "b".
            ''' </summary>
            Public Shared Function [Select](ByVal controlExpr As SubexpressionOperand, ByVal switch As SubexpressionOperand,
                                            ByVal cases As SubexpressionOperand,
                                            ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
                ' The control expression is evaluated exactly once, into its own message variable
                ' so that its error can be prefixed.
                Dim controlValue As New GeneralValue
                Dim s As String = ""
                ' If evaluation fails, the evaluator's text is kept after the prefix, e.g.
                ' "Control expression not evaluable: " followed by the reason.
                If Not controlExpr.Evaluate(controlValue, s) Then
                    errorMessage = "Control expression not evaluable: " & s
                    Return False
                End If
                Return SelectCase(controlValue, switch, cases, returnValue, errorMessage)
            End Function

            ''' <summary>
            ''' Returns the case of the first switch entry that is True, e.g. select({x &lt; 0, x &gt;= 0}, {-1, 1}).
            ''' </summary>
            Public Shared Function SelectX(ByVal switch As SubexpressionOperand, ByVal cases As SubexpressionOperand,
                                           ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
                ' SelectX uses True as the control value, so the first switch entry equal to True
                ' wins. With x = 5 in the summary's example, entry 1 (x < 0) is False and entry 2
                ' is True, so the result is 1.
                Return SelectCase(GeneralValue.GetNew(True), switch, cases, returnValue, errorMessage)
            End Function

            ''' <summary>
            ''' SelectCase evaluates the switch operand completely and compares its entries to
            ''' controlValue in order; the first one that compares equal decides the case. The
            ''' switch and case counts are compared only after a match is found, so arrays of
            ''' different sizes with no matching entry give "No case selected." rather than a size
            ''' error.
            ''' </summary>
            Private Shared Function SelectCase(ByVal controlValue As GeneralValue, ByVal switch As SubexpressionOperand,
                                               ByVal cases As SubexpressionOperand,
                                               ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
                Dim switchValue As New GeneralValue, caseValue As New GeneralValue, match As New GeneralValue
                Dim s As String = ""
                If Not switch.Evaluate(switchValue, s) Then
                    errorMessage = "Switch array not evaluable: " & s
                    Return False
                End If
                ' A switch that is not an array becomes a one-entry list, so select(3, 3, "x")
                ' makes one comparison and returns "x".
                Dim tests As List(Of GeneralValue) = GetElements(switchValue)
                For k As Integer = 0 To tests.Count - 1
                    ' The Equals operator writes a Boolean into match. An entry that cannot be
                    ' compared aborts the whole select, even if a later entry would have matched.
                    If Not GeneralValue.Operate(tests(k), OperatorTypeEnum.Equals, controlValue, match, s) Then
                        errorMessage = "Switch entry " & (k + 1).ToString & " not comparable: " & s
                        Return False
                    End If
                    If match.Boolean Then
                        ' A literal array of cases has only the selected entry evaluated.
                        If cases.SubexpressionType = SubexpressionTypeEnum.Array Then
                            Dim caseItems As New List(Of Subexpression)
                            caseItems.AddRange(DirectCast(cases, SubexpressionParenthetical))
                            If caseItems.Count <> tests.Count Then
                                errorMessage = "The switch and case arrays must have the same number of entries."
                                Return False
                            End If
                            If Not DirectCast(caseItems(k), SubexpressionOperand).Evaluate(caseValue, s) Then
                                errorMessage = "Case " & (k + 1).ToString & " not evaluable: " & s
                                Return False
                            End If
                            GeneralValue.Assign(caseValue, returnValue)
                        Else
                            ' Any other cases operand, such as a symbol or a function result, is
                            ' evaluated whole, flattened by GetElements, and indexed by the same
                            ' position k.
                            If Not cases.Evaluate(caseValue, s) Then
                                errorMessage = "Case array not evaluable: " & s
                                Return False
                            End If
                            Dim caseList As List(Of GeneralValue) = GetElements(caseValue)
                            If caseList.Count <> tests.Count Then
                                errorMessage = "The switch and case arrays must have the same number of entries."
                                Return False
                            End If
                            GeneralValue.Assign(caseList(k), returnValue)
                        End If
                        ' Returns on the first match, so later switch entries are neither compared
                        ' nor checked.
                        Return True
                    End If
                Next
                errorMessage = "No case selected."
                Return False
            End Function

            ''' <summary>
            ''' The elements of an array in row order, or the value itself when it is not an array.
            ''' </summary>
            Private Shared Function GetElements(ByVal gv As GeneralValue) As List(Of GeneralValue)
                Dim items As New List(Of GeneralValue)
                If gv.ValueType <> ValueTypeEnum.Array Then
                    items.Add(gv, False)
                Else
                    ' The elements come out in the enumerator's order, and only the element counts
                    ' of switch and cases are compared. A 2×2 switch and a 4×1 case array
                    ' therefore still pair up entry by entry.
                    Dim enumerator As IEnumerator = GeneralValue.GetArrayEnumerator(gv)
                    While enumerator.MoveNext()
                        items.Add(DirectCast(enumerator.Current, GeneralValue), False)
                    End While
                End If
                Return items
            End Function

            ''' <summary>
            ''' Solves solve(x, equation [, guess]) or, for a system, solve({x, y}, {eq1, eq2} [, {gx, gy}])
            ''' by Newton's method with numerical derivatives, starting from the guess (default 1,
            ''' whose units the unknown takes). With allSolutions (solveA) a single equation is
            ''' solved from starts spread around the guess and the distinct roots are returned as a
            ''' sorted column.
            ''' </summary>
            Public Shared Function Solve(ByVal sxf As SubexpressionFunction, ByVal allSolutions As Boolean,
                                         ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
                Dim args As ReadOnlyList(Of SubexpressionOperand) = sxf.FunctionArgs
                ' A system is recognised only when the first argument is a literal array. The
                ' equations, and any guesses, then go through the same GetSolveItems cast to
                ' SubexpressionParenthetical, so they must be literal arrays too.
                Dim isSystem As Boolean = args(0).SubexpressionType = SubexpressionTypeEnum.Array
                Dim vars As List(Of Subexpression) = GetSolveItems(args(0), isSystem)
                Dim eqns As List(Of Subexpression) = GetSolveItems(args(1), isSystem)
                ' n is the number of unknowns. The number of equations is not compared with it;
                ' eqns(k) and guesses(k) are simply indexed for k below n.
                Dim n As Integer = vars.Count
                Dim syms(n - 1) As SymbolDefinition, f(n - 1) As SubexpressionParenthetical
                Dim x(n - 1) As Double, u(n - 1) As Units
                Dim gv As New GeneralValue
                Dim s As String = ""

                For k As Integer = 0 To n - 1
                    ' Each unknown must be a plain symbol atom. Its SymbolDefinition is kept so
                    ' that the solver can write trial values straight into it.
                    syms(k) = DirectCast(DirectCast(vars(k), SubexpressionAtom).Atom, AtomSymbol).SymbolDef
                    ' Each equation becomes a one-sided expression f = LHS − (RHS), which turns
                    ' solving into finding where every f is zero.
                    If Not MakeEquationOneSided(DirectCast(eqns(k), SubexpressionParenthetical), f(k), s) Then
                        errorMessage = "Equation " & (k + 1).ToString & ": " & s
                        Return False
                    End If
                    ' The default start is 1 with no units. It stays that way unless a third
                    ' argument supplies guesses.
                    x(k) = 1
                Next
                ' Guesses are read only when there are exactly three arguments. Each guess's units
                ' become its unknown's units and later the result's units; without a guess u(k)
                ' stays Nothing.
                If args.Count = 3 Then
                    Dim guesses As List(Of Subexpression) = GetSolveItems(args(2), isSystem)
                    For k As Integer = 0 To n - 1
                        If Not DirectCast(guesses(k), SubexpressionOperand).Evaluate(gv, s) OrElse gv.ValueType <> ValueTypeEnum.Number Then
                            errorMessage = "Guess " & (k + 1).ToString & " does not evaluate to a number. " & s
                            Return False
                        End If
                        x(k) = gv.Number
                        u(k) = gv.Units
                    Next
                End If
                For k As Integer = 0 To n - 1
                    ' Each unknown is fixed at its start value and units before any equation is
                    ' evaluated. SolveEvaluate later changes only Number, so the units set here
                    ' persist through every iteration.
                    SymbolDefinition.SetConstant(syms(k), x(k), u(k))
                Next

                ' All-solutions mode applies only to a single unknown; solveA on a system falls
                ' through to the ordinary single Newton run below.
                If allSolutions AndAlso n = 1 Then
                    Dim roots As New List(Of Double)
                    ' A zero guess is replaced by 1 because scaling zero by every factor would
                    ' give the same start eleven times.
                    Dim start As Double = If(x(0) = 0, 1, x(0))
                    ' There are eleven starts, spread by sign and by powers of ten. For a guess of
                    ' 2 they are 2, −2, 0.2, −0.2, 20, −20, 0.02, −0.02, 200, −200 and 0.
                    For Each factor As Double In New Double() {1, -1, 0.1, -0.1, 10, -10, 0.01, -0.01, 100, -100, 0}
                        Dim xr() As Double = {start * factor}
                        ' Each start gets its own one-element array, which SolveNewton overwrites
                        ' with the root it finds. A root is kept only if Newton converged and the
                        ' root is not within 1e-6·max(1,|r|) of a root already kept: near 1000 the
                        ' tolerance is 0.001, near 0.5 it is 1e-6. s keeps the last failure's
                        ' message, which is reported only if no start succeeds.
                        If SolveNewton(syms, f, xr, s) AndAlso Not roots.Exists(Function(r) Math.Abs(r - xr(0)) <= 0.000001 * Math.Max(1, Math.Abs(r))) Then roots.Add(xr(0), False)
                    Next
                    If roots.Count = 0 Then
                        errorMessage = "No solution found: " & s
                        Return False
                    End If
                    ' The roots are sorted ascending and returned as an n×1 column of
                    ' GeneralValue, all in the units of the guess.
                    roots.Sort()
                    Dim rootArray(roots.Count - 1, 0) As GeneralValue
                    For k As Integer = 0 To roots.Count - 1
                        rootArray(k, 0) = GeneralValue.GetNew(roots(k), u(0))
                    Next
                    returnValue.Array = rootArray
                    Return True
                End If

                ' A single run starts from x. SolveNewton updates x in place, so afterwards x
                ' holds the solution.
                If Not SolveNewton(syms, f, x, s) Then
                    errorMessage = "No solution found: " & s
                    Return False
                End If
                ' A system returns a column with one row per unknown, in the order the unknowns
                ' were given; a single unknown returns a plain number with units.
                If isSystem Then
                    Dim xArray(n - 1, 0) As GeneralValue
                    For k As Integer = 0 To n - 1
                        xArray(k, 0) = GeneralValue.GetNew(x(k), u(k))
                    Next
                    returnValue.Array = xArray
                Else
                    GeneralValue.SetNumberAndUnits(returnValue, x(0), u(0))
                End If
                Return True
            End Function

            ''' <summary>
            ''' For a system the literal array's items become the list; otherwise the operand itself
            ''' is the only item. Either way, index k lines up unknowns, equations and guesses.
            ''' </summary>
            Private Shared Function GetSolveItems(ByVal arg As SubexpressionOperand, ByVal isSystem As Boolean) As List(Of Subexpression)
                Dim items As New List(Of Subexpression)
                If isSystem Then items.AddRange(DirectCast(arg, SubexpressionParenthetical)) Else items.Add(arg, False)
                Return items
            End Function

            ''' <summary>
            ''' Newton iterations on the one-sided equations f from the start x, which holds the
            ''' solution on success. Fails after 100 steps or on a singular Jacobian.
            ''' </summary>
            Private Shared Function SolveNewton(ByVal syms() As SymbolDefinition, ByVal f() As SubexpressionParenthetical,
                                                ByVal x() As Double, ByRef errorMessage As String) As Boolean
                ' Each iteration evaluates f(x), builds the Jacobian by forward differences one
                ' column at a time, inverts it and applies the Newton step.
                Dim n As Integer = x.Length
                Dim fx(n - 1) As Double, fh(n - 1) As Double
                Dim jacobian As New MainClassLibrary.Matrix(n - 1, n - 1), jInverse As MainClassLibrary.Matrix = Nothing
                For iteration As Integer = 1 To 100
                    If Not SolveEvaluate(syms, f, x, fx, errorMessage) Then Return False
                    For j As Integer = 0 To n - 1
                        ' The step size is relative to the coordinate: x = 50 gives h = 5e-6,
                        ' while any |x| ≤ 1 gives 1e-7. Only x(j) is moved, so column j holds
                        ' ∂f_i/∂x_j for every equation i.
                        Dim h As Double = 0.0000001 * Math.Max(1, Math.Abs(x(j)))
                        x(j) += h
                        If Not SolveEvaluate(syms, f, x, fh, errorMessage) Then Return False
                        ' x(j) is restored before the next column so that each column differs from
                        ' the base point in exactly one coordinate. SolveEvaluate rewrites every
                        ' symbol on each call, so no symbol keeps the shifted value.
                        x(j) -= h
                        For i As Integer = 0 To n - 1
                            jacobian(i, j) = (fh(i) - fx(i)) / h
                        Next
                    Next
                    ' A singular Jacobian, for instance one where an equation does not change with
                    ' any unknown, makes Inverse fail, and its message is returned.
                    If Not MainClassLibrary.Matrix.Inverse(jacobian, jInverse, errorMessage) Then Return False
                    Dim converged As Boolean = True
                    ' The Newton step is dx = J⁻¹·f(x). For f(x) = x² − 4 from x = 1: f = −3, J ≈
                    ' 2, dx ≈ −1.5, x = 2.5. The next step has f = 2.25, J ≈ 5, dx = 0.45, x =
                    ' 2.05, and the iterations approach 2.
                    For i As Integer = 0 To n - 1
                        Dim dx As Double = 0
                        For j As Integer = 0 To n - 1
                            dx += jInverse(i, j) * fx(j)
                        Next
                        If Double.IsNaN(dx) OrElse Double.IsInfinity(dx) Then
                            errorMessage = "The iteration diverged."
                            Return False
                        End If
                        x(i) -= dx
                        ' Convergence needs every component's step to be within 1e-10·max(1,|x|);
                        ' a single large component keeps the loop going.
                        If Math.Abs(dx) > 0.0000000001 * Math.Max(1, Math.Abs(x(i))) Then converged = False
                    Next
                    ' A final evaluation leaves the symbols and fx at the converged x, and an
                    ' evaluation error there still fails the solve. Only the step size is tested;
                    ' the size of f is not.
                    If converged Then Return SolveEvaluate(syms, f, x, fx, errorMessage)
                Next
                ' After 100 iterations, x holds the last iterate but the call reports failure.
                errorMessage = "No convergence after 100 iterations."
                Return False
            End Function

            Private Shared Function SolveEvaluate(ByVal syms() As SymbolDefinition, ByVal f() As SubexpressionParenthetical,
                                                  ByVal x() As Double, ByVal fx() As Double, ByRef errorMessage As String) As Boolean
                ' All unknowns are written before any equation is evaluated, because each equation
                ' may depend on every unknown.
                Dim gv As New GeneralValue
                For k As Integer = 0 To x.Length - 1
                    syms(k).Value.Number = x(k)
                Next
                For k As Integer = 0 To x.Length - 1
                    If Not f(k).Evaluate(gv, errorMessage) Then Return False
                    ' An equation that evaluates to text, an array or any other non-number fails
                    ' the current Newton run, and its number is given counting from 1.
                    If gv.ValueType <> ValueTypeEnum.Number Then
                        errorMessage = "Equation " & (k + 1).ToString & " does not evaluate to a number."
                        Return False
                    End If
                    fx(k) = gv.Number
                Next
                Return True
            End Function

            '-----------------------------------------------------------------------------------------------
            Private Shared Function MakeEquationOneSided(ByVal sxpEqn As SubexpressionParenthetical,
                                                         ByRef returnExpression As SubexpressionParenthetical,
                                                         ByRef errorMessage As String) As Boolean
                '-----------------------------------------------------------------------------------------------
                ' Input:    sxpEqn - Expression assumed to be of the form LHS = RHS and 
                '              containing no other equal signs. LHS and RHS can be 
                '              single-term expressions or compound expressions. 
                ' Output:   returnExpression - Function result; contains sxpEqn transformed into 
                '              one sided form of (LHS - RHS), without the equal sign.
                '           errorMessage - Function result is False if method fails; in this 
                '              case, errorMessage contains an explanation of the problem.
                ' Example: sxpEqn = "a + b/c = d + e^f" becomes returnExpression = "a + b/c - (d + e^f)".
                '-----------------------------------------------------------------------------------------------
                Dim bEqualSignFound As Boolean = False
                ' The new parentheticals use the equation's own parent expression, so the moved
                ' subexpressions stay in the same MathExpression.
                Dim parentExpression As MathExpression = sxpEqn.ParentExpression
                returnExpression = New SubexpressionParenthetical(parentExpression, True, False)
                Dim rhsExpression As New SubexpressionParenthetical(parentExpression, True, False)

                ' Only the top-level items of sxpEqn are scanned. An equal sign nested inside
                ' parentheses or a function argument is copied as an ordinary item and is not
                ' treated as the divider.
                For Each sx As Subexpression In sxpEqn

                    ' Determine whether the next iteration is before reaching the equal
                    ' sign, is at the equal sign, or is after the equal sign. If after,
                    ' add the iteration to the RHS expression.

                    If sx.SubexpressionType = SubexpressionTypeEnum.Operator _
                    AndAlso DirectCast(sx, SubexpressionOperator).Atom.OperatorType = OperatorTypeEnum.Equals Then
                        ' A second top-level equal sign is rejected rather than splitting the
                        ' equation again.
                        If bEqualSignFound Then
                            errorMessage = "More than one equal sign."
                            Return False
                        Else
                            bEqualSignFound = True
                        End If
                    ElseIf Not bEqualSignFound Then
                        ' Items before the sign build the LHS directly in returnExpression. The
                        ' sign itself is never copied.
                        returnExpression.AddSubexpression(sx)
                    Else
                        rhsExpression.AddSubexpression(sx)
                    End If
                Next

                If Not bEqualSignFound Then
                    errorMessage = "No equal sign."
                    Return False
                End If

                ' The RHS stays a separate parenthetical appended after the minus, so the whole
                ' right side is subtracted: a = b + c becomes a − (b + c), not a − b + c.
                returnExpression.AddSubexpression(New SubexpressionOperator(parentExpression,
                                                                            New AtomOperator(parentExpression,
                                                                                             OperatorTypeEnum.Minus)))
                returnExpression.AddSubexpression(rhsExpression)
                Return True

            End Function

            '-----------------------------------------------------------------------------------------------
            Friend Shared Sub ProcessArgsSubTable(ByVal sxf As SubexpressionFunction,
                                                  ByVal sxfArgs As ReadOnlyList(Of SubexpressionOperand),
                                                  ByVal tbl As Table,
                                                  ByRef localAtoms As List(Of Atom))
                '-----------------------------------------------------------------------------------------------
                ' See internal notes in Tables.vb, function SubTable, for additional information.
                Dim symbolsInvokedInColumnRange As New UniqueList(Of String)
                ' DependencyColumns is created lazily and is obtained only when at least one
                ' column symbol is found.
                Dim columns As Table.DependencyColumns = Nothing

                ' The column-range argument is operand 1 for two arguments and operand 2 for
                ' three; other counts change nothing and leave localAtoms untouched.
                If sxfArgs.Count = 2 Then
                    Subexpression.FindSymbolsInvoked(sxfArgs(1), symbolsInvokedInColumnRange, Nothing)
                    For Each s As String In symbolsInvokedInColumnRange
                        ' A name becomes local only if the capsule does not already define it and
                        ' the table has a column of that name, so an existing symbol takes
                        ' precedence over a column name.
                        If Not sxf.expressionSystemCapsule.HasSymbol(s) _
                        AndAlso tbl.IsColumnSymbol(s) Then
                            If columns Is Nothing Then columns = Table.DependencyColumns.GetOrCreateNew(sxf.ParentExpression, tbl)
                            columns.Add(tbl.Columns(s))
                            ' The new local symbol is then bound to every occurrence of the name
                            ' inside that same argument, and each bound atom is recorded in
                            ' localAtoms.
                            Dim sd As SymbolDefinition = sxf.expressionSystemCapsule.CreateLocalSymbol(s)
                            PropagateLocalSymbol(sd, sxfArgs(1), localAtoms)
                        End If
                    Next
                ElseIf sxfArgs.Count = 3 Then
                    symbolsInvokedInColumnRange.Clear()
                    Subexpression.FindSymbolsInvoked(sxfArgs(2), symbolsInvokedInColumnRange, Nothing)
                    For Each s As String In symbolsInvokedInColumnRange
                        If Not sxf.expressionSystemCapsule.HasSymbol(s) _
                        AndAlso tbl.IsColumnSymbol(s) Then
                            If columns Is Nothing Then columns = Table.DependencyColumns.GetOrCreateNew(sxf.ParentExpression, tbl)
                            columns.Add(tbl.Columns(s))
                            Dim sd As SymbolDefinition = sxf.expressionSystemCapsule.CreateLocalSymbol(s)
                            PropagateLocalSymbol(sd, sxfArgs(2), localAtoms)
                        End If
                    Next
                End If
            End Sub

            '-----------------------------------------------------------------------------------------------
            Private Shared Sub PropagateLocalSymbol(ByVal sd As SymbolDefinition, ByVal sx As Subexpression,
                                                    ByRef localAtoms As List(Of Atom))
                '-----------------------------------------------------------------------------------------------
                ' See internal notes in Tables.vb, function SubTable, for additional information.
                Select Case sx.SubexpressionType
                    ' Arrays and parentheticals are walked item by item, recursing into each one.
                    Case SubexpressionTypeEnum.Array, SubexpressionTypeEnum.Parenthetical
                        Dim sxp As SubexpressionParenthetical = DirectCast(sx, SubexpressionParenthetical)
                        For Each sxpArg As Subexpression In sxp
                            PropagateLocalSymbol(sd, sxpArg, localAtoms)
                        Next

                    Case SubexpressionTypeEnum.Atom
                        Dim sxa As SubexpressionAtom = DirectCast(sx, SubexpressionAtom)
                        Dim atm As Atom = sxa.Atom
                        ' Text atoms are skipped, so a column name that appears inside text is not
                        ' bound.
                        If atm.Symbol = sd.Symbol AndAlso atm.AtomType <> AtomTypeEnum.Text Then ' Need to check for text here because local symbol may not be used in text.
                            ' The atom is recorded as it was found, before a non-symbol atom is
                            ' replaced by a new AtomSymbol with the same symbol so that SymbolDef
                            ' can be set on it.
                            localAtoms.Add(atm, False)
                            If atm.AtomType <> AtomTypeEnum.Symbol Then sxa.Atom = New AtomSymbol(sx.ParentExpression, sxa.Atom.Symbol)
                            Dim atmSymbol As AtomSymbol = DirectCast(sxa.Atom, AtomSymbol)
                            atmSymbol.SymbolDef = sd
                        End If
                    ' A compound is walked through its base and, when present, its exponent and
                    ' denominator.
                    Case SubexpressionTypeEnum.Compound
                        Dim sxc As SubexpressionCompound = DirectCast(sx, SubexpressionCompound)
                        PropagateLocalSymbol(sd, sxc.BaseExpression, localAtoms)
                        If sxc.ExponentExpression IsNot Nothing _
                        Then PropagateLocalSymbol(sd, sxc.ExponentExpression, localAtoms)
                        If sxc.DenominatorExpression IsNot Nothing _
                        Then PropagateLocalSymbol(sd, sxc.DenominatorExpression, localAtoms)

                    Case SubexpressionTypeEnum.Function
                        Dim sxf As SubexpressionFunction = DirectCast(sx, SubexpressionFunction)
                        Dim atmFn As AtomFunction = DirectCast(sxf.BaseExpression.Atom, AtomFunction)
                        ' Rebinding happens only when the function's name is the local symbol, the
                        ' function is defined by an expression, and the local symbol holds a
                        ' functional assignment. The metadata and the defining expression then
                        ' both point to the symbol's assigning expression.
                        If atmFn.IsDefinedByExpression _
                        AndAlso sd.AssignmentType = SymbolAssignmentTypeEnum.FunctionalExpression _
                        AndAlso atmFn.Symbol = sd.Symbol Then
                            ' A local symbol was assigned a functional substitution. We will change the atom to a MathFunction atom with its defining 
                            ' expression set to the symbol definition's expression. (atmFn remains the same symbol and argument list.)
                            localAtoms.Add(atmFn, False)
                            sxf.FunctionMetadata = New FunctionMetadata(DirectCast(sd.AssigningExpression, MathExpression))
                            atmFn.DefiningExpression = DirectCast(sd.AssigningExpression, MathExpression)
                        End If
                        ' The walk continues into the arguments, exponent and denominator whether
                        ' or not rebinding took place. The function's own name atom is not visited
                        ' as an atom.
                        PropagateLocalSymbol(sd, sxf.ParentheticalExpression, localAtoms)
                        If sxf.ExponentExpression IsNot Nothing _
                        Then PropagateLocalSymbol(sd, sxf.ExponentExpression, localAtoms)
                        If sxf.DenominatorExpression IsNot Nothing _
                        Then PropagateLocalSymbol(sd, sxf.DenominatorExpression, localAtoms)
                End Select
            End Sub

        End Class

    End Class

End Namespace
