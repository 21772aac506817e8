Imports MainClassLibrary.MathExpressions

' The library's unit and font caches are shared and not thread-safe (the program uses them from
' one thread), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Math expressions: parsing and evaluating with operator precedence, parentheses, functions, units
''' and symbols of an expression system; syntax errors; drawing.
''' </summary>
Public Class ExpressionTests

    ''' <summary>
    ''' Adds a persistent expression with the given text to the system, which evaluates it.
    ''' </summary>
    Private Shared Function Add(xs As ExpressionSystem, text As String) As MathExpression
        Dim mx As New MathExpression
        mx.SetExpressionSystem(xs, ExpressionSystemMemberTypeEnum.Persistent)
        mx.InputString = text
        Return mx
    End Function

    Private Shared Function Evaluated(text As String) As GeneralValueReadOnly
        Dim mx As MathExpression = Add(New ExpressionSystem, text)
        Assert.True(mx.IsEvaluated, mx.ValidationLog)
        Return mx.ValueReadOnly
    End Function

    <Fact>
    Public Sub OperatorPrecedenceAndParentheses()
        Assert.Equal(14.0, Evaluated("2 + 3*4").Number)
        Assert.Equal(3.0, Evaluated("10 - 4 - 3").Number)
        Assert.Equal(18.0, Evaluated("2*3^2").Number)
        Assert.Equal(4.0, Evaluated("2^6/4^2").Number)
        Assert.Equal(20.0, Evaluated("(2 + 3)*4").Number)
        Assert.Equal(-5.0, Evaluated("-(2 + 3)").Number)
        Assert.Equal(-2.0, Evaluated("4*-0.5").Number)
        Assert.Equal(10.0, Evaluated("2(3 + 2)").Number)
        Assert.True(Evaluated("1 + 1 =? 2").Boolean)
        ' An "=" that cannot assign a symbol states an equation, compared like "=?".
        Assert.False(Evaluated("2^2 = 5").Boolean)
    End Sub

    <Fact>
    Public Sub FunctionsEvaluated()
        Assert.Equal(11.0, Evaluated("sqrt(16) + max(2, 7)").Number)
        Assert.Equal(1.0, Evaluated("sin(~p/2)").Number, 12)
    End Sub

    <Fact>
    Public Sub UnitsConverted()
        Dim v As GeneralValueReadOnly = Evaluated("2 m + 50 cm")
        Assert.Equal("m", v.Units.ToString)
        Assert.Equal(2.5, v.Number, 12)
        Assert.Equal(250.0, Evaluated("(2 m + 50 cm)/(1 cm)").Number, 9)
    End Sub

    <Fact>
    Public Sub SymbolsOfTheExpressionSystem()
        Dim xs As New ExpressionSystem
        Dim b As MathExpression = Add(xs, "b = 2a + 1")
        Assert.False(b.IsEvaluated)
        Dim a As MathExpression = Add(xs, "a = 3")
        Assert.Equal(7.0, b.ValueReadOnly.Number)
        a.InputString = "a = 10"
        Assert.Equal(21.0, b.ValueReadOnly.Number)
        Add(xs, "f(x, y) = x^2 + y")
        Assert.Equal(25.0, Add(xs, "f(a/2, 0)").ValueReadOnly.Number)
        Assert.Equal("Circular expression reference to assigned symbol.", Add(xs, "c = c + 1").ValidationLog)
    End Sub

    <Fact>
    Public Sub SyntaxErrorsReported()
        Dim cases As String() = {"2 + * 3", "(2 + 3", "2 + 3)", "2 +", "x = ", """a"" 3"}
        For Each text As String In cases
            Dim mx As MathExpression = Add(New ExpressionSystem, text)
            Assert.False(mx.IsValid, text)
            Assert.False(mx.Evaluate, text)
            Assert.NotEqual("", mx.ValidationLog)
        Next
        Assert.Equal("Missing right parenthesis.", Add(New ExpressionSystem, "(2 + 3").ValidationLog)
    End Sub

    <Fact>
    Public Sub BadFunctionArgumentsReported()
        ' Subscripts out of the array's bounds, vectors of four components, interpolation arrays of
        ' unequal length, a 1x1 array of distribution parameters and an arc's radius or center
        ' without units are each refused with a message.
        Dim cases As String() = {"subarray([1, 2; 3, 4], [-1, 0])", "subarray([1, 2; 3, 4], -1, 5)",
            "subarray([1, 2; 3, 4], 5, -1)", "subarray([1, 2; 3, 4], [0; 1], 5)", "subarray([1, 2; 3, 4], [-1; 1], 1)",
            "subarray([1, 2; 3, 4], [0; 1], [0, 5])", "cross([1, 2, 3, 4], [5, 6, 7, 8])",
            "interp(2.5, [1, 2, 3], [10, 20])", "normCDF([0], 1)", "interpArc([1 m, 1 m], 2, 0, 1, 0.5)",
            "interpArc([1, 1], 2 m, 0, 1, 0.5)"}
        For Each text As String In cases
            Dim mx As MathExpression = Add(New ExpressionSystem, text)
            Assert.False(mx.IsEvaluated, text)
            Assert.Contains("Function '", mx.ValidationLog)
        Next
    End Sub

    <Fact>
    Public Sub FunctionResultsAndTheirUnits()
        ' The spread of natural logs has no units; eigenvalues carry the matrix's units.
        Dim sd As GeneralValueReadOnly = Evaluated("stdDevLn(1 m, 2 m, 4 m)")
        Assert.Null(sd.Units)
        Assert.Equal(Math.Log(2), sd.Number, 12)
        Assert.Equal("kN", Evaluated("eigenValues([2, 0; 0, 3] kN)")(0, 0).Units.ToString)
        ' Polynomial values carry the units of the constant term, or, when it is zero and so
        ' without units, of the first non-zero term; zero coefficients need no units.
        Assert.Equal("kN", Evaluated("polyVals([1 kN, 2 kN/m], [1; 3] m)")(1, 0).Units.ToString)
        Assert.Equal(33.0, Evaluated("polyVals([0, 2 kN/m, 0, 1 kN/m3], 3 m)/(1 kN)").Number, 9)
        ' A zero moment has no units; the punching stress then takes the other moment's.
        Assert.Equal(Evaluated("punchStress(500 mm, 200 mm, 1000 kN, 50 kN*m, 0, ""Interior"")").Number,
                     Evaluated("punchStress(500 mm, 200 mm, 1000 kN, 0, 50 kN*m, ""Interior"")").Number, 9)
        ' Two x, P pairs are enough for a fit.
        Assert.Equal(1.5, Evaluated("fitNorm([1, 0.2; 2, 0.8])")(0, 0).Number, 9)
        ' Nested arrays are flattened to the width and height of their leaves.
        Dim xs As New ExpressionSystem
        Add(xs, "a = [1, 2; 3, 4]")
        Dim flat As MathExpression = Add(xs, "flattenArray([[a, a], [5; 6]])")
        Assert.True(flat.IsEvaluated, flat.ValidationLog)
        Assert.Equal("[1,2,1,2,5;3,4,3,4,6]", flat.ValueReadOnly.ToString)
        flat = Add(xs, "flattenArray([[a; a], [a; a]])")
        Assert.True(flat.IsEvaluated, flat.ValidationLog)
        Assert.Equal("[1,2,1,2;3,4,3,4;1,2,1,2;3,4,3,4]", flat.ValueReadOnly.ToString)
    End Sub

    ''' <summary>
    ''' A table named T in the given system, with the columns named and the cell texts set by row.
    ''' </summary>
    Private Shared Sub AddTable(xs As ExpressionSystem, columnNames As String(), ParamArray rows As String()())
        Dim tbl As New Table
        tbl.Open()
        tbl.InputStringTableName = "T"
        tbl.SetExpressionSystem(xs, ExpressionSystemMemberTypeEnum.Persistent)
        If columnNames.Length > tbl.ColumnCount Then Table.AddNewColumns(tbl, columnNames.Length - tbl.ColumnCount)
        If rows.Length > tbl.RowCount Then Table.AddNewRows(tbl, rows.Length - tbl.RowCount)
        For j As Integer = 0 To columnNames.Length - 1
            tbl.Columns(j).Text = columnNames(j)
        Next
        For i As Integer = 0 To rows.Length - 1
            For j As Integer = 0 To rows(i).Length - 1
                tbl(i, j).Text = rows(i)(j)
            Next
        Next
        tbl.Close()
        tbl.Evaluate()
    End Sub

    <Fact>
    Public Sub TableQueriesMatchTheRightRows()
        ' Arrays differing after their first element are not equal.
        Dim xs As New ExpressionSystem
        AddTable(xs, {"a", "b"}, {"[1, 2]", "1"}, {"[1, 3]", "2"})
        Assert.Equal(2.0, Add(xs, "querycol(T, a, [1, 3], b)").ValueReadOnly.Number)
        ' A cell without a value (row 1) is not tested with the row above's value.
        xs = New ExpressionSystem
        AddTable(xs, {"a"}, {"5"}, {"zz"}, {"1"}, {"7"}, {"1"}, {"1"}, {"1"}, {"1"}, {"1"}, {"1"})
        Assert.Equal(2.0, Add(xs, "matches(T, a > 2)").ValueReadOnly.Number)
        ' A fractional row subscript that rounds to the row count is refused.
        Dim mx As MathExpression = Add(xs, "subtable(T, 9.6)")
        Assert.False(mx.IsEvaluated)
        Assert.Contains("too large", mx.ValidationLog)
    End Sub

    <Fact>
    Public Sub ExpressionDrawn()
        Dim mx As MathExpression = Add(New ExpressionSystem, "Load: x_1 = [1, 2; 3, 4]*2 kN -> // note")
        Using bmp As New Bitmap(400, 100), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            mx.Draw(g, New PointF(5, 50), Color.Black)
            Assert.True(mx.Width > 0 AndAlso mx.Height > 0)
            Dim inked As Boolean = False
            For x As Integer = 0 To bmp.Width - 1 Step 2
                For y As Integer = 0 To bmp.Height - 1 Step 2
                    If bmp.GetPixel(x, y).R < 128 Then inked = True
                Next
            Next
            Assert.True(inked)
        End Using
    End Sub

    <Fact>
    Public Sub CompoundBaseAtomReadAndSetAsComponent()
        ' A compound's base is most often an atom; the component indexer reads and sets it.
        Const bf As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim mx As New MathExpression
        Dim newAtom = Function(n As Double) GetType(SubexpressionAtom).GetConstructors(bf)(0).Invoke(
            {mx, GetType(AtomNumber).GetMethod("GetNumberAtom", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {mx, n})})
        Dim two As Object = newAtom(2.0), three As Object = newAtom(3.0)
        Dim sxc As Object = GetType(SubexpressionCompound).GetConstructors(bf)(0).Invoke({mx, two})
        Dim component As Reflection.PropertyInfo = GetType(SubexpressionCompound).GetProperty("Component", bf)
        Assert.Same(two, component.GetValue(sxc, {SubexpressionOperand.ComponentEnum.Base}))
        component.SetValue(sxc, three, {SubexpressionOperand.ComponentEnum.Base})
        Assert.Same(three, component.GetValue(sxc, {SubexpressionOperand.ComponentEnum.Base}))
    End Sub

End Class
