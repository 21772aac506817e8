' Checks the arguments of special built-in expression functions before evaluation, and supplies
' the evaluation routines for and, array bounds and countIf. ValidateArgs dispatches on the
' function name and enforces argument counts and argument kinds. For functions that introduce
' their own variables, it creates local symbols through the call's expression system capsule and
' hands them to PropagateLocalSymbol so the right argument subtrees are bound to them. Table-based
' functions resolve their table and column references first; when a lookup fails, the method's
' result follows the reparseOnEval flag the resolver set. The evaluation routines assume their
' operands are already bound: the private CountIf reads the symbol definition attached to its
' range-variable atom and fails on an atom of any other kind.
Imports MainClassLibrary.MathExpressions

Namespace MathExpressions
    Partial Public Class FunctionManager


        Private Partial Class FunctionsSubexpression

#Region "Subexpression Function Argument Validation"

            ''' <summary>
            ''' Returns True when the arguments are acceptable, or when a table or column lookup
            ''' failed but the resolver set reparseOnEval. Otherwise it returns False, with
            ''' errorMessage describing the problem. Function names matched by no case pass without
            ''' checks. localAtoms is not changed directly here. It is handed on to
            ''' PropagateLocalSymbol, OffsetCheckForColRef and ProcessArgsSubTable, which receive
            ''' the argument subtrees to bind.
            ''' </summary>
            Friend Shared Function ValidateArgs(sxf As SubexpressionFunction, ByRef reparseOnEval As Boolean, ByRef localAtoms As List(Of Atom), ByRef errorMessage As String) As Boolean

                ' args is read-only, so the argument list cannot change during validation. That is
                ' why n, taken once, stays equal to args.Count in every branch.
                Dim args As ReadOnlyList(Of SubexpressionOperand) = sxf.FunctionArgs
                Dim functionName As String = sxf.FunctionMetadata.FunctionName
                Dim n As Integer = args.Count
                Dim i As Integer

                ' Each case checks its own argument count first, because later steps index args
                ' directly and would go out of range on a short list.
                Select Case functionName

                    Case "and", "or"

                        ' Fewer than two arguments rejects the call without assigning
                        ' errorMessage, so the caller sees whatever text errorMessage already
                        ' held.
                        If args.Count <= 1 Then
                            Return False
                        End If

                        Exit Select

                    Case "colb", "rowb"

                        If args.Count <> 1 Then
                            errorMessage = "The function '" & functionName & "' expects a single argument."
                            Return False
                        End If

                        ' The test uses the argument's runtime type, so an instance of any class
                        ' derived from SubexpressionOperand passes.
                        If Not GetType(SubexpressionOperand).IsAssignableFrom(args(0).GetType) Then
                            errorMessage = "The argument must be a symbol identifying an array or table."
                            Return False
                        End If

                        Exit Select

                    ' Every function in this group takes a range variable as its first argument.
                    ' The remaining arguments describe the range and end with the expression that
                    ' uses the variable. The last argument is treated as that expression, except
                    ' for indexOfX with four arguments.
                    Case "array", "countIf", "indexOfX", "int", "prod", "sumIf", "summ"

                        ' This check comes before the atom test below, because that test reads
                        ' args(0) and needs at least one argument to exist.
                        If n = 0 Then
                            errorMessage = "No arguments passed to function '" & functionName & "'."
                            Return False
                        End If

                        'Validate the first argument described by the SubexpressionAtom independentVariableAtom. This is the defined range variable.
                        If args(0).SubexpressionType <> SubexpressionTypeEnum.Atom Then
                            errorMessage = "First argument must be a symbol identifying the range variable."
                            Return False
                        End If

                        'Validate remaining arguments:
                        Dim independentVariableAtom As SubexpressionAtom
                        Dim independentSymbolDef As SymbolDefinition

                        If functionName = "int" Then

                            ' int accepts four or five arguments. Arguments 1 to 3 are always
                            ' type-checked, and the fifth only when present. The first argument
                            ' has already been checked as an atom.
                            If n < 4 OrElse n > 5 Then
                                errorMessage = "The function '" & functionName & "' expects four or five arguments."
                                Return False
                            End If

                            'Second argument can be any evaluable expression describing the lower bound:
                            If Not GetType(SubexpressionOperand).IsAssignableFrom(args(1).GetType) Then
                                errorMessage = "Second argument must be an evaluable expression."
                                Return False
                            End If

                            'Third argument can be any evaluable expression describing the lower bound:
                            If Not GetType(SubexpressionOperand).IsAssignableFrom(args(2).GetType) Then
                                errorMessage = "Third argument must be an evaluable expression."
                                Return False
                            End If

                            'Fourth argument can be any evaluable expression describing the upper bound:
                            If Not GetType(SubexpressionOperand).IsAssignableFrom(args(3).GetType) Then
                                errorMessage = "Fourth argument must be an evaluable expression."
                                Return False
                            End If

                            'Fifth argument can be any evaluable expression describing the summand expression:
                            If (n > 4) AndAlso (Not GetType(SubexpressionOperand).IsAssignableFrom(args(4).GetType)) Then
                                errorMessage = "Fifth argument must be an evaluable expression."
                                Return False
                            End If

                        Else

                            ' Allowed counts are 4 to 6 for sumIf, 3 to 4 for indexOfX, and 3 to 5
                            ' for array, countIf, prod and summ. For example, countIf with four
                            ' arguments passes this check; arguments 1 to 3 are then type-checked,
                            ' and the fifth and sixth argument checks are skipped.
                            If functionName = "sumIf" Then
                                If n < 4 OrElse n > 6 Then
                                    errorMessage = "The function '" & functionName & "' expects four to six arguments."
                                    Return False
                                End If
                            ElseIf functionName = "indexOfX" Then
                                If n < 3 OrElse n > 4 Then
                                    errorMessage = "The function '" & functionName & "' expects three or four arguments."
                                    Return False
                                End If
                            Else
                                If n < 3 OrElse n > 5 Then
                                    errorMessage = "The function '" & functionName & "' expects three to five arguments."
                                    Return False
                                End If
                            End If

                            'Second argument can any expression evaluates to an array:
                            If Not GetType(SubexpressionOperand).IsAssignableFrom(args(1).GetType) Then
                                errorMessage = "Second argument must be an evaluable expression."
                                Return False
                            End If

                            'Third argument can be any expression that doesn't simplify to an array if the first argument does simplify to an array:
                            If Not GetType(SubexpressionOperand).IsAssignableFrom(args(2).GetType) Then
                                errorMessage = "Third argument must be an evaluable expression."
                                Return False
                            End If

                            'Fourth argument, for sumIF, is either an array of test expressions that simplify to Boolean values or can be
                            'any expression that doesn't simplify to an array if the third argument does simplify to an array:
                            If (n > 3) AndAlso (Not GetType(SubexpressionOperand).IsAssignableFrom(args(3).GetType)) Then
                                errorMessage = "Fourth argument must be an evaluable expression."
                                Return False
                            End If

                            ' Each optional-argument check is guarded by n through AndAlso, so
                            ' args is never indexed past its count. With n = 5, the sixth-argument
                            ' check is skipped entirely.
                            If (n > 4) AndAlso (Not GetType(SubexpressionOperand).IsAssignableFrom(args(4).GetType)) Then
                                errorMessage = "Fifth argument must be an evaluable expression."
                                Return False
                            End If

                            If (n > 5) AndAlso (Not GetType(SubexpressionOperand).IsAssignableFrom(args(5).GetType)) Then
                                errorMessage = "Sixth argument must be an evaluable expression."
                                Return False
                            End If

                        End If

                        ' The summand is the subtree that will receive the range variable's local
                        ' symbol. indexOfX with four arguments takes it from the two-parameter
                        ' indexer args(1, True). Every other function takes args.Last, for example
                        ' args(4) for summ called with five arguments.
                        Dim summand As SubexpressionOperand
                        If functionName = "indexOfX" AndAlso n = 4 Then
                            summand = args(1, True)
                        Else
                            summand = CType(args.Last, SubexpressionOperand)
                        End If

                        ' The cast relies on the atom-type check on args(0) above.
                        ' CreateLocalSymbol obtains a definition for the atom's symbol from the
                        ' capsule belonging to this function call. The atom itself is bound to
                        ' that definition before any other argument.
                        independentVariableAtom = CType(args(0), SubexpressionAtom)
                        independentSymbolDef = sxf.expressionSystemCapsule.CreateLocalSymbol(independentVariableAtom.Atom.Symbol)
                        PropagateLocalSymbol(independentSymbolDef, independentVariableAtom, localAtoms)

                        Dim sumIf_IfExpression As SubexpressionOperand

                        ' sumIf additionally binds the range variable inside args(1, True), the
                        ' same indexer form used for indexOfX. This happens before the summand is
                        ' bound, so both subtrees share one definition.
                        If functionName = "sumIf" Then
                            sumIf_IfExpression = args(1, True)
                            PropagateLocalSymbol(independentSymbolDef, sumIf_IfExpression, localAtoms)
                        End If

                        ' The summand is bound in every case of this group, and this is the step
                        ' that lets the per-value expression see the range variable.
                        PropagateLocalSymbol(independentSymbolDef, summand, localAtoms)

                    ' flattenArray requires exactly one argument whose runtime type derives from
                    ' SubexpressionOperand. No symbol is bound.
                    Case "flattenArray"

                        If args.Count <> 1 Then
                            errorMessage = "The function '" & functionName & "' expects a single argument."
                            Return False
                        End If

                        If Not GetType(SubexpressionOperand).IsAssignableFrom(args(0).GetType) Then
                            errorMessage = "The argument must be a symbol identifying an array."
                            Return False
                        End If

                    ' if requires exactly three arguments; their content is not inspected here.
                    Case "if"

                        If args.Count <> 3 Then
                            errorMessage = "The function '" & functionName & "' expects three arguments."
                            Return False
                        End If

                    ' indexOf requires two or three arguments and otherwise passes unchecked.
                    Case "indexOf"

                        If args.Count < 2 OrElse args.Count > 3 Then
                            errorMessage = "The function '" & functionName & "' expects two or three arguments."
                            Return False
                        End If

                    ' interptbl and interptblup take a table symbol, a column reference, a third
                    ' argument and an optional fourth column reference. The table must resolve
                    ' first, because both column arguments are looked up against it.
                    Case "interptbl", "interptblup"

                        If args.Count < 3 OrElse args.Count > 4 Then
                            errorMessage = "The function '" & functionName & "' expects three or four arguments."
                            Return False
                        End If

                        If args(0).SubexpressionType <> SubexpressionTypeEnum.Atom Then
                            errorMessage = "First argument must be a symbol identifying a table."
                            Return False
                        End If

                        Dim tbl As Table = Nothing
                        ' When the table cannot be resolved, the result is whatever reparseOnEval
                        ' the resolver left. True defers the problem to evaluation; False reports
                        ' the resolver's errorMessage.
                        If Not Subexpression.TryResolveTableRef(CType(args(0), Subexpression), tbl, reparseOnEval, errorMessage) Then
                            Return reparseOnEval
                        End If

                        Dim sxCol As SubexpressionOperand
                        Dim colDef As Table.Column = Nothing
                        Dim symDefCol As SymbolDefinition

                        sxCol = args(1)
                        ' A resolved column gets a new SymbolDefinition named by the column's
                        ' RegistryName rather than a capsule-local symbol, and that definition is
                        ' propagated into the column argument. On failure, the resolver's message
                        ' is prefixed with the position of the bad argument.
                        If Subexpression.TryResolveColumnRef(sxCol, tbl, colDef, reparseOnEval, errorMessage) Then
                            symDefCol = New SymbolDefinition(colDef.RegistryName)
                            PropagateLocalSymbol(symDefCol, sxCol, localAtoms)
                        Else
                            errorMessage = "Second argument must be a symbol identifying a column. " & errorMessage
                            Return reparseOnEval
                        End If

                        ' The third argument is neither checked nor bound. Only the optional
                        ' fourth argument is resolved, as a second column of the same table,
                        ' reusing sxCol, colDef and symDefCol.
                        If args.Count = 4 Then
                            sxCol = args(3)
                            If Subexpression.TryResolveColumnRef(sxCol, tbl, colDef, reparseOnEval, errorMessage) Then
                                symDefCol = New SymbolDefinition(colDef.RegistryName)
                                PropagateLocalSymbol(symDefCol, sxCol, localAtoms)
                            Else
                                errorMessage = "Fourth argument must be a symbol identifying a column. " & errorMessage
                                Return reparseOnEval
                            End If
                        End If

                    ' matrix requires exactly five arguments: row variable, column variable, row
                    ' count, column count, and a fifth expression that is not type-checked.
                    Case "matrix"

                        If args.Count <> 5 Then
                            errorMessage = "The function '" & functionName & "' expects five arguments."
                            Return False
                        End If

                        'Validate the first argument described by the SubexpressionAtom independentVariableAtom. This is the defined range variable.
                        If args(0).SubexpressionType <> SubexpressionTypeEnum.Atom Then
                            errorMessage = "First argument must be a symbol identifying the row range variable."
                            Return False
                        End If

                        'Validate the second argument described by the SubexpressionAtom independentVariableAtom. This is the defined range variable.
                        If args(1).SubexpressionType <> SubexpressionTypeEnum.Atom Then
                            errorMessage = "Second argument must be a symbol identifying the column range variable."
                            Return False
                        End If

                        'Third argument can be any evaluable expression describing the number of rows to be generated:
                        If Not GetType(SubexpressionOperand).IsAssignableFrom(args(2).GetType) Then
                            errorMessage = "Third argument must be an evaluable expression."
                            Return False
                        End If

                        'Fourth argument can be any evaluable expression describes the number of columns to generate:
                        If Not GetType(SubexpressionOperand).IsAssignableFrom(args(3).GetType) Then
                            errorMessage = "Fourth argument must be an evaluable expression."
                            Return False
                        End If

                        ' Each range variable gets its own capsule-local symbol. Each symbol is
                        ' bound in its atom and in args.Last, the fifth argument, so that
                        ' expression can refer to both the row and the column variable. The count
                        ' arguments 2 and 3 receive neither symbol.
                        Dim rowAtom As SubexpressionAtom = CType(args(0), SubexpressionAtom)
                        Dim rowSymbolDef As SymbolDefinition = sxf.expressionSystemCapsule.CreateLocalSymbol(rowAtom.Atom.Symbol)
                        PropagateLocalSymbol(rowSymbolDef, rowAtom, localAtoms)
                        PropagateLocalSymbol(rowSymbolDef, args.Last, localAtoms)

                        Dim colAtom As SubexpressionAtom = CType(args(1), SubexpressionAtom)
                        Dim colSymbolDef As SymbolDefinition = sxf.expressionSystemCapsule.CreateLocalSymbol(colAtom.Atom.Symbol)
                        PropagateLocalSymbol(colSymbolDef, colAtom, localAtoms)
                        PropagateLocalSymbol(colSymbolDef, args.Last, localAtoms)

                    ' objProp has no checks; it falls through to the final Return True.
                    Case "objProp"

                    ' offset requires two or three arguments. The second argument is then passed,
                    ' with localAtoms, to OffsetCheckForColRef.
                    Case "offset"

                        If args.Count < 2 OrElse args.Count > 3 Then
                            errorMessage = "The function '" & functionName & "' expects two or three arguments."
                            Return False
                        End If

                        OffsetCheckForColRef(args(1), localAtoms)

                    ' All four functions take a table as the first argument. columnIndices lists
                    ' the arguments whose symbols may name columns of that table; those symbols
                    ' are turned into local symbols below.
                    Case "match", "matches", "query", "querycol"

                        ' Index 1 is always included. query adds 2 when it has more than two
                        ' arguments and 4 when it has five. querycol adds 3 and 5 on the same
                        ' pattern. For example, query with five arguments yields {1, 2, 4}, and
                        ' querycol with four yields {1, 3}.
                        Dim columnIndices As New List(Of Integer)({1})
                        Select Case functionName

                            Case "match", "matches"
                                If args.Count < 2 OrElse args.Count > 3 Then
                                    errorMessage = "The function '" & functionName & "' expects either two or three arguments."
                                    Return False
                                End If

                            Case "query"
                                If args.Count < 2 OrElse args.Count > 5 Then
                                    errorMessage = "The function '" & functionName & "' expects between two and five arguments."
                                    Return False
                                End If

                                If args.Count > 2 Then
                                    columnIndices.Add(2, False)
                                End If
                                If args.Count > 4 Then
                                    columnIndices.Add(4, False)
                                End If

                            Case "querycol"
                                If args.Count < 3 OrElse args.Count > 6 Then
                                    errorMessage = "The function '" & functionName & "' expects between three and six arguments."
                                    Return False
                                End If

                                If args.Count > 3 Then
                                    columnIndices.Add(3, False)
                                End If
                                If args.Count > 5 Then
                                    columnIndices.Add(5, False)
                                End If

                            Case Else
                                'Unhandled exception.
                        End Select

                        ' No atom check comes before the cast and table lookup here. A failed
                        ' lookup again returns reparseOnEval.
                        Dim tbl As Table = Nothing
                        If Not Subexpression.TryResolveTableRef(CType(args(0), Subexpression), tbl, reparseOnEval, errorMessage) Then
                            Return reparseOnEval
                        End If

                        ' Symbols invoked in all the column-capable arguments are gathered into
                        ' one list before any of them is classified. The reused Integer i walks
                        ' the index list.
                        Dim colReferencedSymbols As New UniqueList(Of String)
                        For Each i In columnIndices
                            Subexpression.FindSymbolsInvoked(args(i), colReferencedSymbols, Nothing)
                        Next

                        Dim colDeps As Table.DependencyColumns = Nothing
                        For Each s As String In colReferencedSymbols
                            ' A symbol is taken as a column reference only if all three hold: it
                            ' does not end in '!', the capsule does not already hold it, and the
                            ' resolved table reports it as a column symbol. A name the capsule
                            ' already knows therefore shadows a column of the same name.
                            If Not s.EndsWith("!"c) AndAlso Not sxf.expressionSystemCapsule.HasSymbol(s) AndAlso tbl.IsColumnSymbol(s) Then
                                ' The dependency-column object for this parent expression and
                                ' table is fetched or created only on the first matching symbol. A
                                ' query that names no columns registers no column dependency.
                                If colDeps Is Nothing Then colDeps = Table.DependencyColumns.GetOrCreateNew(sxf.ParentExpression, tbl)
                                colDeps.Add(tbl.Columns(s))

                                ' The column's local symbol is bound into every column-capable
                                ' argument, not only the one where the symbol was found.
                                Dim colSym As SymbolDefinition = sxf.expressionSystemCapsule.CreateLocalSymbol(s)
                                For Each i In columnIndices
                                    PropagateLocalSymbol(colSym, args(i), localAtoms)
                                Next
                            End If
                        Next

                    ' With two arguments, select reads them as conditions and return values; with
                    ' three, an evaluable expression comes first. All arguments are only
                    ' type-checked. The case returns directly instead of reaching the end of the
                    ' method.
                    Case "select"
                        If args.Count <> 2 AndAlso args.Count <> 3 Then
                            errorMessage = "The function '" & functionName & "' two or three arguments."
                            Return False
                        End If

                        If args.Count = 2 Then
                            If Not GetType(SubexpressionOperand).IsAssignableFrom(args(0).GetType) Then
                                errorMessage = "The first argument must be an array of statements that evaluate to Booleans (True or False)."
                                Return False
                            End If

                            If Not GetType(SubexpressionOperand).IsAssignableFrom(args(1).GetType) Then
                                errorMessage = "The second argument must be an array of return values."
                                Return False
                            End If
                        Else
                            If Not GetType(SubexpressionOperand).IsAssignableFrom(args(0).GetType) Then
                                errorMessage = "The first argument must be an evaluable expression."
                                Return False
                            End If

                            If Not GetType(SubexpressionOperand).IsAssignableFrom(args(1).GetType) Then
                                errorMessage = "The second argument must be an array of statements that evaluate to Booleans (True or False)."
                                Return False
                            End If

                            If Not GetType(SubexpressionOperand).IsAssignableFrom(args(2).GetType) Then
                                errorMessage = "The third argument must be an array of return values."
                                Return False
                            End If
                        End If

                        Return True

                    ' solve and solveA take the variables, the equations and an optional third
                    ' argument, either all as arrays or all as scalars. The shape of the first
                    ' argument decides which form is enforced.
                    Case "solve", "solveA"

                        If args.Count <> 2 AndAlso args.Count <> 3 Then
                            errorMessage = "The function '" & functionName & "' two or three arguments."
                            Return False
                        End If

                        Dim capsule As ExpressionSystemCapsule = sxf.expressionSystemCapsule

                        'Number of args:
                        '1 arg:  either not applicable or (array entity, array equations)
                        '2 args: either (array entity, array equations, array independent variables) or (scalar entity, scalar equation, scalar independent variable)
                        If args(0).SubexpressionType = SubexpressionTypeEnum.Array Then
                            'The case of (array entity, array equations, array independent variables):
                            Dim sxpArray0 As SubexpressionParenthetical = CType(args(0), SubexpressionParenthetical)
                            ' nEquations is the number of entries in the variable array, and every
                            ' other argument must be an array of that length. For example,
                            ' variables {x, y} with a two-entry equation array pass, while a
                            ' three-entry equation array fails.
                            Dim nEquations As Integer = sxpArray0.SubexpressionCount
                            ' The loop starts at 1 because args(0) is the reference array that
                            ' sets nEquations. sxpArray0 is temporarily reused for each argument
                            ' and restored below.
                            For i = 1 To args.Count - 1
                                If args(i).SubexpressionType <> SubexpressionTypeEnum.Array Then
                                    errorMessage = "If the first argument is an array, all arguments must be arrays with the same number of entries."
                                    Return False
                                Else
                                    sxpArray0 = CType(args(i), SubexpressionParenthetical)
                                    If sxpArray0.SubexpressionCount <> nEquations Then
                                        errorMessage = "If the first argument is an array, all arguments must be arrays with the same number of entries."
                                        Return False
                                    End If
                                End If
                            Next

                            ' Each entry of the second argument must be a parenthetical, the form
                            ' an equation takes here.
                            sxpArray0 = CType(args(1), SubexpressionParenthetical)
                            For i = 0 To nEquations - 1
                                If sxpArray0(i).SubexpressionType <> SubexpressionTypeEnum.Parenthetical Then
                                    errorMessage = "If the first argument is an array, the second argument must be an array of equations."
                                    Return False
                                End If
                            Next

                            ' Each entry of the first array must be a symbol atom. Each gets its
                            ' own capsule-local symbol, bound in that atom and in the whole
                            ' equation array args(1), so every equation can use every variable.
                            sxpArray0 = CType(args(0), SubexpressionParenthetical)
                            For i = 0 To sxpArray0.SubexpressionCount - 1
                                If sxpArray0(i).SubexpressionType <> SubexpressionTypeEnum.Atom Then
                                    errorMessage = "If the first argument is an array, it must be an array of symbols defining the independent variables."
                                    Return False
                                Else
                                    Dim independentVariableAtom As SubexpressionAtom = CType(sxpArray0(i), SubexpressionAtom)
                                    Dim independentSymbol As SymbolDefinition = capsule.CreateLocalSymbol(independentVariableAtom.Atom.Symbol)
                                    PropagateLocalSymbol(independentSymbol, independentVariableAtom, localAtoms)
                                    PropagateLocalSymbol(independentSymbol, args(1), localAtoms)
                                End If
                            Next
                        Else
                            ' Scalar form: no argument after the first may be an array, the first
                            ' must be an atom, and the second must be a parenthetical equation.
                            For i = 1 To args.Count - 1
                                If args(i).SubexpressionType = SubexpressionTypeEnum.Array Then
                                    errorMessage = "If the first argument is not an array, none of the arguments should be arrays."
                                    Return False
                                End If
                            Next
                            If args(0).SubexpressionType <> SubexpressionTypeEnum.Atom Then
                                errorMessage = "If the first argument is not an array, it must be a symbol defining the independent variable."
                                Return False
                            End If
                            If args(1).SubexpressionType <> SubexpressionTypeEnum.Parenthetical Then
                                errorMessage = "If the first argument is not an array, the second argument must be an equation."
                                Return False
                            End If
                            'Else:  Both args(0) and args(1) are scalars.

                            Dim independentVariableAtom As SubexpressionAtom = CType(args(0), SubexpressionAtom)
                            ' A single capsule-local symbol is created for the variable and bound
                            ' in its atom and in the equation.
                            Dim independentSymbol As SymbolDefinition = capsule.CreateLocalSymbol(independentVariableAtom.Atom.Symbol)
                            PropagateLocalSymbol(independentSymbol, independentVariableAtom, localAtoms)
                            PropagateLocalSymbol(independentSymbol, args(1), localAtoms)
                        End If

                        ' When the enclosing expression belongs to an expression system, the
                        ' capsule is linked to that system. The symbols invoked by the equations
                        ' are then registered as globals, and every symbol the capsule then hosts
                        ' is bound into the equations too. Outside a system, only the independent
                        ' variables are local.
                        If sxf.ParentExpression.ExpressionSystemMemberType <> ExpressionSystemMemberTypeEnum.None Then
                            capsule.ExpressionSystem = sxf.ParentExpression.ExpressionSystem

                            Dim exprSymbols As New UniqueList(Of String)
                            Subexpression.FindSymbolsInvoked(args(1), exprSymbols, Nothing)
                            capsule.AddGlobalSymbols(exprSymbols)

                            If capsule.HasHostedSymbols Then
                                For Each symDef As SymbolDefinition In capsule.HostedSymbols
                                    PropagateLocalSymbol(symDef, args(1), localAtoms)
                                Next
                            End If
                        End If

                    ' sub requires two or three arguments. args(0) goes to table resolution
                    ' without an atom check, and ProcessArgsSubTable then handles the remaining
                    ' arguments against the resolved table.
                    Case "sub"

                        If args.Count < 2 OrElse args.Count > 3 Then
                            errorMessage = "The function '" & functionName & "' expects two or three arguments."
                            Return False
                        End If

                        Dim tbl As Table = Nothing
                        If Not Subexpression.TryResolveTableRef(CType(args(0), Subexpression), tbl, reparseOnEval, errorMessage) Then
                            Return reparseOnEval
                        End If
                        ProcessArgsSubTable(sxf, args, tbl, localAtoms)

                    ' subtable works like sub, except that its first argument must be an atom
                    ' before the table is resolved.
                    Case "subtable"

                        If args.Count < 2 OrElse args.Count > 3 Then
                            errorMessage = "The function '" & functionName & "' expects two or three arguments."
                            Return False
                        End If

                        If args(0).SubexpressionType <> SubexpressionTypeEnum.Atom Then
                            errorMessage = "First argument must be a symbol identifying a table."
                            Return False
                        End If

                        Dim tbl As Table = Nothing
                        If Not Subexpression.TryResolveTableRef(CType(args(0), Subexpression), tbl, reparseOnEval, errorMessage) Then
                            Return reparseOnEval
                        End If
                        ProcessArgsSubTable(sxf, args, tbl, localAtoms)

                    ' tableGen requires exactly six arguments: a table symbol, row and column
                    ' index variables, row and column counts, and a sixth expression. A static
                    ' table is rejected once it has resolved.
                    Case "tableGen"

                        If args.Count <> 6 Then
                            errorMessage = "The function '" & functionName & "' expects six arguments."
                            Return False
                        End If

                        If args(0).SubexpressionType <> SubexpressionTypeEnum.Atom Then
                            errorMessage = "First argument must be a symbol identifying a table."
                            Return False
                        End If

                        Dim tbl As Table = Nothing
                        If Not Subexpression.TryResolveTableRef(CType(args(0), Subexpression), tbl, reparseOnEval, errorMessage) Then
                            Return reparseOnEval
                        End If

                        If tbl.IsStatic Then
                            errorMessage = "The table '" & tbl.InputStringTableName & "' is static and cannot be edited."
                            Return False
                        End If

                        If args(1).SubexpressionType <> SubexpressionTypeEnum.Atom Then
                            errorMessage = "Second argument must be a symbol identifying the row index variable."
                            Return False
                        End If

                        If args(2).SubexpressionType <> SubexpressionTypeEnum.Atom Then
                            errorMessage = "Third argument must be a symbol identifying the column index variable."
                            Return False
                        End If

                        If Not GetType(SubexpressionOperand).IsAssignableFrom(args(3).GetType) Then
                            errorMessage = "Fourth argument must be an expression that evaluates to the number of rows to iterate."
                            Return False
                        End If

                        If Not GetType(SubexpressionOperand).IsAssignableFrom(args(4).GetType) Then
                            errorMessage = "Fifth argument must be an expression that evaluates to the number of columns to iterate."
                            Return False
                        End If

                        If Not GetType(SubexpressionOperand).IsAssignableFrom(args(5).GetType) Then
                            errorMessage = "Sixth argument must be an evaluable expression."
                            Return False
                        End If

                        ' As with matrix, the row and column index variables are bound in their
                        ' own atoms and in args.Last, here the sixth argument. The count arguments
                        ' receive neither symbol.
                        Dim rowAtom As SubexpressionAtom = CType(args(1), SubexpressionAtom)
                        Dim rowSymbolDef As SymbolDefinition = sxf.expressionSystemCapsule.CreateLocalSymbol(rowAtom.Atom.Symbol)
                        PropagateLocalSymbol(rowSymbolDef, rowAtom, localAtoms)
                        PropagateLocalSymbol(rowSymbolDef, args.Last, localAtoms)
                        Dim colAtom As SubexpressionAtom = CType(args(2), SubexpressionAtom)
                        Dim colSymbolDef As SymbolDefinition = sxf.expressionSystemCapsule.CreateLocalSymbol(colAtom.Atom.Symbol)
                        PropagateLocalSymbol(colSymbolDef, colAtom, localAtoms)
                        PropagateLocalSymbol(colSymbolDef, args.Last, localAtoms)

                End Select

                ' Reached by every case that did not return earlier, including names matched by no
                ' case.
                Return True

            End Function

#End Region

#Region "Functions of Special Function Functions"

            ''' <summary>
            ''' Evaluates the test operands in order and stops at the first one that yields False,
            ''' so later operands are not evaluated. It returns True when the result is known, with
            ''' the Boolean placed in returnValue. It returns False, with errorMessage set, when an
            ''' operand cannot be evaluated or yields a non-Boolean value. An empty list yields
            ''' True.
            ''' </summary>
            Public Shared Function [And](testVals As List(Of SubexpressionOperand),
                                         ByRef returnValue As GeneralValue,
                                         ByRef errorMessage As String) As Boolean

                Dim log As String = ""
                Dim functionValue As New GeneralValue

                Dim i As Integer
                For Each t As SubexpressionOperand In testVals
                    ' functionValue and log are reused on every iteration; log is read only when
                    ' an evaluation fails.
                    If t.Evaluate(functionValue, log) Then
                        If functionValue.ValueType = ValueTypeEnum.Boolean Then
                            If functionValue.Boolean = False Then
                                returnValue.Boolean = False
                                Return True
                            End If
                        Else
                            ' i is a zero-based position advanced at the bottom of the loop, so
                            ' the third operand is reported as (2).
                            errorMessage = "Test expression (" & i.ToString & ") does not evaluate to a Boolean."
                            Return False
                        End If
                    Else
                        errorMessage = "Test expression not evaluable: " & log
                        Return False
                    End If
                    i += 1
                Next

                ' Reached only when every operand evaluated to True, or when testVals is empty.
                returnValue.Boolean = True

                Return True

            End Function

            ''' <summary>
            ''' Returns, as a number, the highest row or column index of an array or table, chosen
            ''' by returnRows. A symbol atom is resolved through its definition; any other operand
            ''' is evaluated directly.
            ''' </summary>
            Public Shared Function ArrayBounds(sx As SubexpressionOperand,
                                               returnRows As Boolean,
                                               ByRef returnValue As GeneralValue,
                                               ByRef errorMessage As String) As Boolean

                ' Symbol route: the atom must be a symbol already bound to a definition, and that
                ' definition must evaluate successfully before its assignment type is inspected.
                If sx.SubexpressionType = SubexpressionTypeEnum.Atom Then

                    Dim sxa As SubexpressionAtom = CType(sx, SubexpressionAtom)
                    If sxa.Atom.AtomType <> AtomTypeEnum.Symbol Then
                        errorMessage = "The argument must be a symbol identifying an array or table."
                        Return False
                    End If
                    Dim atomSym As AtomSymbol = CType(sxa.Atom, AtomSymbol)
                    If atomSym.SymbolDef Is Nothing Then
                        errorMessage = "The argument must be a symbol identifying an array or table."
                        Return False
                    End If
                    Dim symDef As SymbolDefinition = atomSym.SymbolDef

                    If symDef.Evaluate = False Then
                        errorMessage = "The argument '" & symDef.Symbol & "' could not be evaluated: " & symDef.ValidationLog
                        Return False
                    End If

                    ' A table symbol registers a DependencyTableSize tying the parent expression
                    ' to that table and the chosen dimension. The returned value is the count
                    ' minus one, so a table with 10 rows gives 9.
                    If symDef.AssignmentType = SymbolAssignmentTypeEnum.Table Then
                        Dim tbl As Table = CType(symDef.AssigningExpression, Table)
                        Table.DependencyTableSize.CreateNew(sxa.ParentExpression, tbl, returnRows)
                        If returnRows Then
                            GeneralValue.SetNumberAndUnits(returnValue, tbl.RowCount - 1)
                        Else
                            GeneralValue.SetNumberAndUnits(returnValue, tbl.ColumnCount - 1)
                        End If
                    Else
                        ' A non-table symbol must hold an array value; a scalar symbol is an error
                        ' on this route.
                        If symDef.Value.ValueType = ValueTypeEnum.Array Then
                            If returnRows Then
                                GeneralValue.SetNumberAndUnits(returnValue, symDef.Value.ArrayRowBound)
                            Else
                                GeneralValue.SetNumberAndUnits(returnValue, symDef.Value.ArrayColumnBound)
                            End If
                        Else
                            errorMessage = "The argument does not evaluate to an array or table."
                            Return False
                        End If
                    End If

                Else

                    Dim log As String = ""
                    Dim gv As New GeneralValue
                    If sx.Evaluate(gv, log) = False Then
                        errorMessage = "The argument representing the array could not be evaluated: " & log
                        Return False
                    Else

                        If gv.ValueType = ValueTypeEnum.Array Then
                            If returnRows Then
                                GeneralValue.SetNumberAndUnits(returnValue, gv.ArrayRowBound)
                            Else
                                GeneralValue.SetNumberAndUnits(returnValue, gv.ArrayColumnBound)
                            End If
                        Else
                            ' A non-array value is not an error on the direct-evaluation route. It
                            ' yields -1, unlike a scalar symbol, which fails above.
                            GeneralValue.SetNumberAndUnits(returnValue, -1)
                        End If

                    End If

                End If

                Return True

            End Function

            ''' <summary>
            ''' Builds the range from a single operand through GetNumberArray, then hands the
            ''' numbers and their units to the private CountIf. A conversion failure returns False
            ''' with the message from GetNumberArray.
            ''' </summary>
            Public Shared Function CountIf(independentVariable As SubexpressionAtom,
                                           rangeVariable As SubexpressionOperand,
                                           testExpression As SubexpressionOperand,
                                           ByRef returnValue As GeneralValue,
                                           ByRef errorMessage As String) As Boolean

                Dim rangeValues As Double() = Nothing
                Dim rangeUnits As Units = Nothing

                If FunctionManager.GetNumberArray(rangeVariable, errorMessage, rangeValues, rangeUnits) = False Then
                    Return False
                Else
                    Return CountIf(independentVariable, testExpression, rangeValues, rangeUnits, returnValue, errorMessage)
                End If

            End Function

            ''' <summary>
            ''' Builds the range from a first and a last value, passing Nothing in place of an
            ''' increment operand, then continues as the other overloads do.
            ''' </summary>
            Public Shared Function CountIf(independentVariable As SubexpressionAtom,
                                   sxFirstNumber As SubexpressionOperand,
                                   sxLastNumber As SubexpressionOperand,
                                   testExpression As SubexpressionOperand,
                                   ByRef returnValue As GeneralValue,
                                   ByRef errorMessage As String) As Boolean

                Dim rangeValues As Double() = Nothing
                Dim rangeUnits As Units = Nothing

                If FunctionManager.GetNumberArray(sxFirstNumber, sxLastNumber, Nothing, errorMessage, rangeValues, rangeUnits) = False Then
                    Return False
                Else
                    Return CountIf(independentVariable, testExpression, rangeValues, rangeUnits, returnValue, errorMessage)
                End If

            End Function

            ''' <summary>
            ''' Like the overload above, but passes an explicit increment operand to GetNumberArray.
            ''' </summary>
            Public Shared Function CountIf(independentVariable As SubexpressionAtom,
                                           sxFirstNumber As SubexpressionOperand,
                                           sxLastNumber As SubexpressionOperand,
                                           sxIncrement As SubexpressionOperand,
                                           testExpression As SubexpressionOperand,
                                           ByRef returnValue As GeneralValue,
                                           ByRef errorMessage As String) As Boolean

                Dim rangeValues As Double() = Nothing
                Dim rangeUnits As Units = Nothing

                If FunctionManager.GetNumberArray(sxFirstNumber, sxLastNumber, sxIncrement, errorMessage, rangeValues, rangeUnits) = False Then
                    Return False
                Else
                    Return CountIf(independentVariable, testExpression, rangeValues, rangeUnits, returnValue, errorMessage)
                End If

            End Function

            ''' <summary>
            ''' Shared core of the public overloads. The independent variable's definition is first
            ''' set to the constant 0 carrying the range's units. A BooleanFunctionDelegateWrapper
            ''' over that definition and the test expression is then handed, with the range values,
            ''' to Math1.CountIf.
            ''' </summary>
            Private Shared Function CountIf(independentVariable As SubexpressionAtom,
                                   testExpression As SubexpressionOperand,
                                   rangeValues As Double(),
                                   u As Units,
                                   ByRef returnValue As GeneralValue,
                                   ByRef errorMessage As String) As Boolean

                ' Requires the atom to be an AtomSymbol with a definition attached; DirectCast
                ' throws InvalidCastException for any other atom type.
                Dim symDef As SymbolDefinition = DirectCast(independentVariable.Atom, AtomSymbol).SymbolDef

                SymbolDefinition.SetConstant(symDef, 0, u)
                Dim btfDel As New BooleanFunctionDelegateWrapper(symDef, testExpression)
                Dim result As Integer = Math1.CountIf(AddressOf btfDel.BooleanFunctionDelegate, rangeValues, Nothing)
                ' The wrapper's error flag is read only after Math1.CountIf has returned. When the
                ' flag is set, the count is discarded and the wrapper's message is reported
                ' instead.
                If btfDel.CalculationResultedInError Then
                    errorMessage = btfDel.ErrorMessage
                    Return False
                Else
                    ' On success, the integer from Math1.CountIf becomes the numeric result
                    ' through SetNumberAndUnits.
                    GeneralValue.SetNumberAndUnits(returnValue, result)
                    Return True
                End If

            End Function

#End Region

#Region "Functions of Array Functions"

#End Region

        End Class

    End Class
End Namespace
