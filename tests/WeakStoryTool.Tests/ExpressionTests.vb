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

End Class
