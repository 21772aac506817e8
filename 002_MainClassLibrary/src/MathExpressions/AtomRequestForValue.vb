' Turns operator text into operator atoms and sizes and draws them inside a math expression.
' GetOperatorType maps a token to an operator kind, and TryParse builds the right atom subclass
' from that kind. GetSymbol, GetPrecedence and GetPadFactor supply each kind's text, binding
' strength and spacing. Measure must run before Draw, because it sets the ascent, size and padded
' width that Draw reads, and both pick their glyph and font through GetOperatorChar. The
' request-for-value atom also needs Update before Measure, since Update fills the value it shows
' and decides whether its extra subexpression is shown.
Imports MainClassLibrary.FontManager
Namespace MathExpressions
    ''' <summary>
    ''' An atom for one operator whose kind is fixed at construction; the display symbol is derived
    ''' from that kind by GetSymbol rather than taken from the parsed text.
    ''' </summary>
    Public Class AtomOperator
        Inherits Atom

        ''' <summary>
        ''' Every token that GetOperatorType recognizes is built only from these characters, for
        ''' example "&gt;=", "-&gt;", "^=" and "/&amp;".
        ''' </summary>
        Public Const chars As String = "+-*/^=?><,;:&"

        Private lOperatorType As OperatorTypeEnum

        Public Overrides ReadOnly Property AtomType As AtomTypeEnum
            Get
                Return AtomTypeEnum.Operator
            End Get
        End Property

        Public ReadOnly Property OperatorType As OperatorTypeEnum
            Get
                Return lOperatorType
            End Get
        End Property

        ''' <summary>
        ''' The clone is built for the new expression with the same operator kind, and Match then
        ''' carries over the remaining atom state from this atom.
        ''' </summary>
        Friend Overrides Function Clone(expr As IExpression) As Atom
            Dim newAtom As AtomOperator = New AtomOperator(expr, lOperatorType)
            Match(Me, newAtom)
            Return newAtom
        End Function

        ''' <summary>
        ''' Picks the glyph to draw and whether it is read in the Greek font context. useSymbolFont
        ''' is only ever set to True here, so each caller passes a fresh False local. Kinds not
        ''' listed fall through to a space.
        ''' </summary>
        Private Shared Sub GetOperatorChar(opType As OperatorTypeEnum, ByRef ch As Char, ByRef useSymbolFont As Boolean)
            Dim tempCh As Byte
            Select Case opType
                Case OperatorTypeEnum.Assign
                    useSymbolFont = True
                    tempCh = CByte(Asc("="))
                Case OperatorTypeEnum.Colon
                    tempCh = CByte(Asc(":"))
                Case OperatorTypeEnum.Comma
                    tempCh = CByte(Asc(","))
                Case OperatorTypeEnum.DividedBy
                    tempCh = CByte(Asc("/"))
                Case OperatorTypeEnum.Equals
                    useSymbolFont = True
                    tempCh = CByte(Asc("="))
                Case OperatorTypeEnum.GreaterThan
                    useSymbolFont = True
                    tempCh = CByte(Asc(">"))
                Case OperatorTypeEnum.GreaterThanOrEqual
                    useSymbolFont = True
                    tempCh = CByte(179)
                Case OperatorTypeEnum.LessThan
                    useSymbolFont = True
                    tempCh = CByte(Asc("<"))
                Case OperatorTypeEnum.LessThanOrEqual
                    useSymbolFont = True
                    tempCh = CByte(163)
                Case OperatorTypeEnum.Minus
                    useSymbolFont = True
                    tempCh = CByte(Asc("-"))
                Case OperatorTypeEnum.NotEqual
                    useSymbolFont = True
                    tempCh = CByte(185)
                Case OperatorTypeEnum.Plus
                    useSymbolFont = True
                    tempCh = CByte(Asc("+"))
                Case OperatorTypeEnum.PowerOf
                    tempCh = CByte(Asc("^"))
                Case OperatorTypeEnum.RequestForValue
                    tempCh = CByte(174)
                Case OperatorTypeEnum.Times
                    useSymbolFont = True
                    tempCh = CByte(215)
                ' Implied multiplication gets code 0, which the end of this method turns into the
                ' zero-width character that Measure and Draw test for.
                Case OperatorTypeEnum.TimesImplied
                    useSymbolFont = True
                    tempCh = CByte(0)
                Case OperatorTypeEnum.Semicolon
                    tempCh = CByte(Asc(";"))
                Case OperatorTypeEnum.And
                    useSymbolFont = True
                    tempCh = CByte(199)
                Case OperatorTypeEnum.Or
                    useSymbolFont = True
                    tempCh = CByte(200)
                Case OperatorTypeEnum.EqualsApprox
                    useSymbolFont = True
                    tempCh = CByte(187)
                Case OperatorTypeEnum.Angle
                    useSymbolFont = True
                    tempCh = CByte(208)
                Case OperatorTypeEnum.Cross
                    useSymbolFont = True
                    tempCh = CByte(180)
                Case OperatorTypeEnum.Dot
                    useSymbolFont = True
                    tempCh = CByte(183)
                Case OperatorTypeEnum.ElementOf
                    useSymbolFont = True
                    tempCh = CByte(206)
                Case Else
                    tempCh = CByte(Asc(" "))
            End Select
            ' Nothing for a Char is Chr(0), the exact marker that Measure and Draw compare
            ' against.
            If tempCh = 0 Then
                ch = Nothing ' This creates a "zero-width" character.
            Else
                ch = Convert.ToChar(tempCh)
            End If
        End Sub

        ''' <summary>
        ''' Matches the whole token exactly, so a run like "+-" is not matched here and is left to
        ''' TryParse's sign-run handling. "=" means Assign while "=?" means Equals. Any unlisted
        ''' token, including the empty string, gives None.
        ''' </summary>
        Public Shared Function GetOperatorType(s As String) As OperatorTypeEnum
            If s = "+" Then Return OperatorTypeEnum.Plus
            If s = "-" Then Return OperatorTypeEnum.Minus
            If s = "^" Then Return OperatorTypeEnum.PowerOf
            If s = "/" Then Return OperatorTypeEnum.DividedBy
            If s = "*" Then Return OperatorTypeEnum.Times
            If s = ">" Then Return OperatorTypeEnum.GreaterThan
            If s = ">=" Then Return OperatorTypeEnum.GreaterThanOrEqual
            If s = "<" Then Return OperatorTypeEnum.LessThan
            If s = "<=" Then Return OperatorTypeEnum.LessThanOrEqual
            If s = "=" Then Return OperatorTypeEnum.Assign
            If s = "=?" Then Return OperatorTypeEnum.Equals
            If s = "," Then Return OperatorTypeEnum.Comma
            If s = ";" Then Return OperatorTypeEnum.Semicolon
            If s = ":" Then Return OperatorTypeEnum.Colon
            If s = "->" Then Return OperatorTypeEnum.RequestForValue
            If s = "<>" Then Return OperatorTypeEnum.NotEqual
            If s = "^=" Then Return OperatorTypeEnum.EqualsApprox
            If s = "&" Then Return OperatorTypeEnum.And
            If s = "/&" Then Return OperatorTypeEnum.Or
            Return OperatorTypeEnum.None
        End Function

        ''' <summary>
        ''' Extra horizontal space as a fraction of the ascent. With an ascent of 10, a comma gets 6
        ''' extra units, And and Or get 4, and every other kind gets 2. Draw shifts the glyph right
        ''' by half of this, so the padding is split evenly before and after it.
        ''' </summary>
        Public Shared Function GetPadFactor(ot As OperatorTypeEnum) As Single
            Select Case ot
                Case OperatorTypeEnum.Comma
                    Return 0.6
                Case OperatorTypeEnum.Or, OperatorTypeEnum.And
                    Return 0.4
                Case Else
                    Return 0.2
            End Select
        End Function
        ''' <summary>
        ''' Gives the parser each kind's binding strength. Comma shares the Semicolon level, Times
        ''' and DividedBy share one level while Plus and Minus each keep their own, and all
        ''' comparisons share Compare. Assign, RequestForValue, Angle, Cross, Dot and ElementOf fall
        ''' to None.
        ''' </summary>
        Public Shared Function GetPrecedence(operatorType As OperatorTypeEnum) As OperatorPrecendenceEnum
            Select Case operatorType
                Case OperatorTypeEnum.Semicolon
                    Return OperatorPrecendenceEnum.Semicolon
                Case OperatorTypeEnum.Comma
                    Return OperatorPrecendenceEnum.Semicolon
                Case OperatorTypeEnum.Plus
                    Return OperatorPrecendenceEnum.Plus
                Case OperatorTypeEnum.Minus
                    Return OperatorPrecendenceEnum.Minus
                Case OperatorTypeEnum.Colon
                    Return OperatorPrecendenceEnum.Colon
                Case OperatorTypeEnum.DividedBy
                    Return OperatorPrecendenceEnum.TimesDivide
                Case OperatorTypeEnum.Times
                    Return OperatorPrecendenceEnum.TimesDivide
                Case OperatorTypeEnum.TimesImplied
                    Return OperatorPrecendenceEnum.TimesImplied
                Case OperatorTypeEnum.PowerOf
                    Return OperatorPrecendenceEnum.PowerOf
                Case OperatorTypeEnum.Equals, OperatorTypeEnum.GreaterThan,
                    OperatorTypeEnum.GreaterThanOrEqual, OperatorTypeEnum.LessThan,
                    OperatorTypeEnum.LessThanOrEqual, OperatorTypeEnum.NotEqual,
                    OperatorTypeEnum.EqualsApprox
                    Return OperatorPrecendenceEnum.Compare
                Case OperatorTypeEnum.And, OperatorTypeEnum.Or
                    Return OperatorPrecendenceEnum.Logical
                Case OperatorTypeEnum.Subscript
                    Return OperatorPrecendenceEnum.SubScript
                Case Else
                    Return OperatorPrecendenceEnum.None
            End Select
        End Function

        ''' <summary>
        ''' Text form that the constructor stores as the atom's symbol. For most kinds it is the
        ''' token GetOperatorType reads back. TimesImplied gives "*", which reads back as Times, and
        ''' Angle, Cross, Dot and ElementOf give words that GetOperatorType maps to None.
        ''' </summary>
        Public Shared Function GetSymbol(ot As OperatorTypeEnum) As String
            Select Case ot
                Case OperatorTypeEnum.Assign
                    Return "="
                Case OperatorTypeEnum.Colon
                    Return ":"
                Case OperatorTypeEnum.Comma
                    Return ","
                Case OperatorTypeEnum.DividedBy
                    Return "/"
                Case OperatorTypeEnum.Equals
                    Return "=?"
                Case OperatorTypeEnum.GreaterThan
                    Return ">"
                Case OperatorTypeEnum.GreaterThanOrEqual
                    Return ">="
                Case OperatorTypeEnum.LessThan
                    Return "<"
                Case OperatorTypeEnum.LessThanOrEqual
                    Return "<="
                Case OperatorTypeEnum.Minus
                    Return "-"
                Case OperatorTypeEnum.NotEqual
                    Return "<>"
                Case OperatorTypeEnum.Plus
                    Return "+"
                Case OperatorTypeEnum.PowerOf
                    Return "^"
                Case OperatorTypeEnum.Times
                    Return "*"
                Case OperatorTypeEnum.TimesImplied
                    Return "*"
                Case OperatorTypeEnum.RequestForValue
                    Return "->"
                Case OperatorTypeEnum.Semicolon
                    Return ";"
                Case OperatorTypeEnum.And
                    Return "&"
                Case OperatorTypeEnum.Or
                    Return "/&"
                Case OperatorTypeEnum.Angle
                    Return "Angle"
                Case OperatorTypeEnum.Cross
                    Return "Cross"
                Case OperatorTypeEnum.Dot
                    Return "Dot"
                Case OperatorTypeEnum.ElementOf
                    Return "ElementOf"
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' Sets the ascent from the chosen font's baseline offset and the size from the glyph, then
        ''' widens the atom by the pad factor.
        ''' </summary>
        Friend Overrides Sub Measure(g As Graphics)
            Dim oC As Char
            Dim f As Font
            Dim fcxt As FontContextEnum
            Dim useSymbolFont As Boolean
            GetOperatorChar(Me.OperatorType, oC, useSymbolFont)
            fcxt = FontContextEnum.Default
            If useSymbolFont Then
                fcxt = FontContextEnum.Greek
            End If
            ' The font is looked up for this atom's exponent level and the context chosen just
            ' above.
            f = Me.ParentExpression.GetFont(Me.ExponentLevel, fcxt)
            Me.lAscent = TextRenderer.GetBaselineOffset(f, g, TextRenderer.OffsetReferenceEnum.Top)
            ' Implied multiplication measures "M" only to get a line height. Its width is then
            ' replaced by a tiny gap of 0.2 × 0.2 × ascent, which is 0.4 for an ascent of 10.
            If oC = Chr(0) Then
                Me.lSize = g.MeasureString("M", f, 0, MathExpression.StringFormat)
                Width = CSng(GetPadFactor(Me.lOperatorType) * Me.lAscent * 0.2)
            Else
                Me.lSize = g.MeasureString(oC, f, 0, MathExpression.StringFormat)
                ' Padding is added to the current width rather than replacing it, so with an
                ' ascent of 10 a plus sign gains 2 units.
                Width += (GetPadFactor(Me.lOperatorType) * Me.lAscent)
            End If
            ' A new measurement makes any character layout saved earlier stale; Draw saves it
            ' again.
            isLayoutSaved = False
        End Sub

        ''' <summary>
        ''' Draws the operator character centred in the padded width Measure gave it. An implied
        ''' multiplication draws nothing.
        ''' </summary>
        Friend Overrides Sub Draw(g As Graphics, anchor As PointF, pen As Pen)
            Dim oC As Char
            Dim useSymbolFont As Boolean
            GetOperatorChar(Me.OperatorType, oC, useSymbolFont)
            ' The anchor is taken as the baseline, and subtracting the ascent moves it to the top
            ' edge that DrawString and the saved layout use.
            anchor.Y -= Me.lAscent
            If oC = Chr(0) Then Exit Sub
            ' The saved layout covers the unpadded glyph size at the unshifted left edge.
            SaveCharLayouts(New RectangleF(anchor, Me.lSize))
            ' Half the pad goes before the glyph, for example 1 unit for a plus with an ascent of
            ' 10, which leaves the other half after it.
            anchor.X += GetPadFactor(Me.lOperatorType) * Me.lAscent / 2
            g.DrawString(oC, Me.ParentExpression.GetFont(Me.ExponentLevel, If(useSymbolFont, FontContextEnum.Greek, FontContextEnum.Default)), pen.Brush, anchor, MathExpression.StringFormat)
        End Sub

        ''' <summary>
        ''' The base atom gets an empty symbol, and the real symbol is set from the operator kind
        ''' right after.
        ''' </summary>
        Friend Sub New(expr As IExpression, opType As OperatorTypeEnum)
            MyBase.New(expr, "")
            lOperatorType = opType
            Me.lSymbol = GetSymbol(opType)
        End Sub
        ''' <summary>
        ''' Order matters here: RequestForValue and Colon are tested before the general case so that
        ''' they become their own subclasses instead of a plain AtomOperator.
        ''' </summary>
        Friend Shared Function TryParse(expr As IExpression, s As String, ByRef returnAtom As AtomOperator) As Boolean
            Dim ot As OperatorTypeEnum = GetOperatorType(s)
            If ot = OperatorTypeEnum.RequestForValue Then
                ' CType fails at run time if expr is not a MathExpression, which the
                ' request-for-value atom needs for its value and subexpression.
                returnAtom = New AtomRequestForValue(CType(expr, MathExpression))
                Return True
            End If
            If ot = OperatorTypeEnum.Colon Then
                returnAtom = New AtomOperatorColon(expr)
                ' A colon keeps a link to the expression system only when that system is a Table;
                ' otherwise TableContext stays Nothing.
                If Not expr.ExpressionSystem Is Nothing Then
                    If GetType(Table).IsAssignableFrom(expr.ExpressionSystem.GetType()) Then
                        CType(returnAtom, AtomOperatorColon).TableContext = CType(expr.ExpressionSystem, Table)
                    End If
                End If
                Return True
            End If
            If Not (ot = OperatorTypeEnum.None) Then
                returnAtom = New AtomOperator(expr, ot)
                Return True
            End If
            If s.Length > 1 Then
                ' check to see for a sequence of + and - characters (such as ---- or + or
                ' -+-+--+-+ and so on). If ALL the signs are negative, then we have a minus,
                ' otherwise, we'll consider it a PLUS. Obviously we don't want to break
                ' multi-char operators up this way, but there aren't any so we don't care.
                Dim j As Integer = 1
                ' Each minus flips the sign of j, so an odd count of minus signs yields Minus. For
                ' example, "--+-" flips three times to -1, while "-+-" flips twice back to 1 and
                ' yields Plus. Any other character rejects the whole token.
                For Each ch As Char In s
                    If ch = "-" Then
                        j *= -1
                    ElseIf ch <> "+" Then
                        Return False
                    End If
                Next
                If j = 1 Then
                    returnAtom = New AtomOperator(expr, OperatorTypeEnum.Plus)
                Else
                    returnAtom = New AtomOperator(expr, OperatorTypeEnum.Minus)
                End If
                Return True
            End If
            ' Ends here for single characters that are not operators and for the empty string.
            Return False
        End Function
    End Class
    ''' <summary>
    ''' A colon operator that can carry the Table its expression belongs to; TryParse sets this
    ''' link.
    ''' </summary>
    Friend Class AtomOperatorColon
        Inherits AtomOperator
        Private lTableContext As Table
        ''' <summary>
        ''' Besides the base state copied by Match, the clone keeps the same TableContext.
        ''' </summary>
        Friend Overrides Function Clone(expr As IExpression) As Atom
            Dim newAtomOperatorColon As AtomOperatorColon = New AtomOperatorColon(expr)
            Match(Me, newAtomOperatorColon)
            newAtomOperatorColon.lTableContext = Me.lTableContext
            Return newAtomOperatorColon
        End Function
        Friend Property TableContext As Table
            Get
                Return lTableContext
            End Get
            Set(value As Table)
                lTableContext = value
            End Set
        End Property
        Friend Sub New(expr As IExpression)
            MyBase.New(expr, OperatorTypeEnum.Colon)
        End Sub
    End Class

    ''' <summary>
    ''' Shows the arrow symbol followed by the evaluated value. When the expression has a
    ''' request-for-value subexpression, it also shows that subexpression after a gap the width of
    ''' an implied multiplication.
    ''' </summary>
    Friend Class AtomRequestForValue
        Inherits AtomOperator
        ''' <summary>
        ''' The width of the arrow text alone, kept so that Draw knows where the value starts.
        ''' </summary>
        Private arrowWidth As Single
        ''' <summary>
        ''' This atom is never drawn; only its measured width is used, as the gap before the
        ''' subexpression.
        ''' </summary>
        Private atomTimesImplied As AtomOperator
        Private lMathExpression As MathExpression
        ''' <summary>
        ''' Update sets this flag from whether the expression has a request-for-value subexpression.
        ''' </summary>
        Private showRQVExpression As Boolean
        Friend value As GeneralValueGraphical

        ''' <summary>
        ''' The same code that GetOperatorChar uses for RequestForValue, read in the Greek font
        ''' context.
        ''' </summary>
        Private Shared rqvChar As Char = Convert.ToChar(174)

        Public Overrides ReadOnly Property AtomType As AtomTypeEnum
            Get
                Return AtomTypeEnum.RequestForValue
            End Get
        End Property

        ''' <summary>
        ''' Always uses exponent level 0 fonts. The ascent and descent are each the largest among
        ''' both fonts, the value and, when shown, the subexpression, so the atom's height covers
        ''' all of them.
        ''' </summary>
        Friend Overrides Sub Measure(g As Graphics)

            Dim maxAscent As Single
            Dim maxDescent As Single
            Dim f As Font
            Dim symb As Font
            Dim mySymb As String = " " & rqvChar & " "
            Dim fm As FontMetrics = Nothing
            ' This overload also returns the symbol font's metrics, which measure the padded arrow
            ' text below.
            symb = lMathExpression.GetFont(0, FontContextEnum.Greek, g, fm)
            f = lMathExpression.GetFont(0, FontContextEnum.Default)
            maxAscent = Math.Max(TextRenderer.GetBaselineOffset(symb, g, TextRenderer.OffsetReferenceEnum.Top), TextRenderer.GetBaselineOffset(f, g, TextRenderer.OffsetReferenceEnum.Top))
            maxDescent = Math.Max(TextRenderer.GetBaselineOffset(symb, g, TextRenderer.OffsetReferenceEnum.Bottom), TextRenderer.GetBaselineOffset(f, g, TextRenderer.OffsetReferenceEnum.Bottom))


            lSize = fm.MeasureString(mySymb)
            ' Read before the value and subexpression widths are added below.
            arrowWidth = Width
            value.Measure(g)
            Width += value.Width
            maxAscent = Math.Max(value.Ascent, maxAscent)
            maxDescent = Math.Max(value.Descent, maxDescent)

            If showRQVExpression Then
                lMathExpression.subexpressionRQV.Measure(g)
                ' The subexpression is laid out at the origin here only for measuring; Draw later
                ' draws it at its own anchor.
                lMathExpression.subexpressionRQV.Layout(g, New PointF(0, 0))
                atomTimesImplied.Measure(g)
                Width += (atomTimesImplied.Width + lMathExpression.subexpressionRQV.Width)
                maxAscent = Math.Max(lMathExpression.subexpressionRQV.Ascent, maxAscent)
                maxDescent = Math.Max(lMathExpression.subexpressionRQV.Descent, maxDescent)
            End If

            lAscent = maxAscent
            Height = maxAscent + maxDescent

            isLayoutSaved = False
        End Sub

        ''' <summary>
        ''' Draws the arrow, the value and, when shown, the request for value subexpression, in the
        ''' places Measure set out.
        ''' </summary>
        Friend Overrides Sub Draw(g As Graphics, anchor As PointF, pen As Pen)
            ' Uses the same level 0 symbol font as Measure, so the top of the arrow lines up with
            ' the measured ascent.
            Dim symb As Font = lMathExpression.GetFont(0, FontContextEnum.Greek)
            Dim topLeft As New PointF(anchor.X, anchor.Y - TextRenderer.GetBaselineOffset(symb, g, TextRenderer.OffsetReferenceEnum.Top))
            g.DrawString(" " & rqvChar & " ", symb, pen.Brush, topLeft, MathExpression.StringFormat)
            ' The saved layout covers only the arrow, but at the full atom height.
            SaveCharLayouts(New RectangleF(topLeft.X, topLeft.Y, arrowWidth, Height))
            anchor.X += arrowWidth
            value.Draw(g, anchor, pen)
            If showRQVExpression Then
                ' Steps past the value and a gap the width of an implied multiplication before
                ' drawing the subexpression.
                anchor.X += value.Width + atomTimesImplied.Width
                lMathExpression.subexpressionRQV.Draw(g, anchor, pen)
            End If
        End Sub

        ''' <summary>
        ''' The value holder and the spacing atom are both tied to the same expression that is
        ''' passed in.
        ''' </summary>
        Friend Sub New(mx As MathExpression)
            MyBase.New(mx, OperatorTypeEnum.RequestForValue)
            value = New GeneralValueGraphical(mx)
            lMathExpression = mx
            atomTimesImplied = New AtomOperator(mx, OperatorTypeEnum.TimesImplied)
        End Sub

        ''' <summary>
        ''' Call this before Measure, which reads showRQVExpression and value. When the expression
        ''' is evaluated and has a subexpression, the shown value is Value times ValueRQV, and if
        ''' that product fails the value's text becomes an error message with the reason. Without a
        ''' subexpression, the value is assigned as is. An unevaluated expression clears it.
        ''' </summary>
        Friend Sub Update()
            showRQVExpression = Not (lMathExpression.subexpressionRQV Is Nothing)
            If lMathExpression.IsEvaluated Then
                If showRQVExpression Then
                    Dim errStr As String = ""
                    If Not GeneralValue.Operate(lMathExpression.Value, OperatorTypeEnum.Times, lMathExpression.ValueRQV, value, errStr) Then
                        value.Text = "invalid expression (" & errStr & ")"
                    End If
                Else
                    GeneralValue.Assign(lMathExpression.Value, value)
                End If
            Else
                GeneralValue.Clear(value)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' A closing bracket atom; TryParse accepts only "]".
    ''' </summary>
    Friend Class AtomRightBracket
        Inherits Atom

        Public Overrides ReadOnly Property AtomType As AtomTypeEnum
            Get
                Return AtomTypeEnum.RightBracket
            End Get
        End Property


        ''' <summary>
        ''' The clone keeps the symbol text, and Match then copies the remaining atom state.
        ''' </summary>
        Friend Overrides Function Clone(expr As IExpression) As Atom
            Dim newAtom As AtomRightBracket = New AtomRightBracket(expr, Me.lSymbol)
            Match(Me, newAtom)
            Return newAtom
        End Function

        Private Sub New(expr As IExpression, symbol As String)
            MyBase.New(expr, symbol)
        End Sub
        Friend Shared Function TryParse(expr As IExpression, s As String, ByRef returnAtom As AtomRightBracket) As Boolean
            If s = "]" Then
                returnAtom = New AtomRightBracket(expr, s)
                Return True
            End If
            Return False
        End Function

    End Class
    ''' <summary>
    ''' A closing atom for both ")" and "}". The token is kept as the symbol, so a clone reproduces
    ''' the same character.
    ''' </summary>
    Friend Class AtomRightParen
        Inherits Atom

        Public Overrides ReadOnly Property AtomType As AtomTypeEnum
            Get
                Return AtomTypeEnum.RightParen
            End Get
        End Property

        Friend Overrides Function Clone(expr As IExpression) As Atom
            Dim newAtom As AtomRightParen = New AtomRightParen(expr, Me.lSymbol)
            Match(Me, newAtom)
            Return newAtom
        End Function
        Private Sub New(expr As IExpression)
            MyBase.New(expr, ")")
        End Sub
        Private Sub New(expr As IExpression, symbol As String)
            MyBase.New(expr, symbol)
        End Sub
        ''' <summary>
        ''' "]" is not accepted here; AtomRightBracket handles it.
        ''' </summary>
        Friend Shared Function TryParse(expr As IExpression, s As String, ByRef returnAtom As AtomRightParen) As Boolean
            If s = ")" OrElse s = "}" Then
                returnAtom = New AtomRightParen(expr, s)
                Return True
            End If
            Return False
        End Function

    End Class
End Namespace
