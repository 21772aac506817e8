Imports System.Drawing

Namespace MathExpressions
    ''' <summary>
    ''' Represents the smallest unit in a math expression, much like a morpheme in spoken language.
    ''' </summary>
    Partial Public MustInherit Class Atom
        Implements IGraphical

        ''' <summary>
        ''' Length of the atom above the baseline.
        ''' </summary>
        Protected lAscent As Single


        ''' <summary>
        ''' Copied unchanged by Match, so a clone keeps the same character range as its source.
        ''' </summary>
        Friend charRng As CharacterRange

        ''' <summary>
        ''' Length of the atom above the baseline.
        ''' </summary>
        Friend Property Ascent() As Single Implements IGraphical.Ascent
            Get
                Return lAscent
            End Get
            Set(value As Single)
                lAscent = value
            End Set
        End Property

        ''' <summary>
        ''' The atom's descent.
        ''' </summary>
        Friend ReadOnly Property Descent() As Single Implements IGraphical.Descent
            Get
                ' Derived on each read rather than stored. For example, Height 20 and Ascent 15
                ' give Descent 5, so changing either Height or Ascent changes Descent.
                Return Height - lAscent
            End Get
        End Property

        ''' <summary>
        ''' For atoms that can represent exponents, the level of exponentiation for this atom.
        ''' </summary>
        Private lExponentLevel As Integer

        ''' <summary>
        ''' For atoms that can represent exponents, the level of exponentiation for this atom.
        ''' </summary>
        Friend Property ExponentLevel() As Integer Implements IGraphical.ExponentLevel
            Get
                Return lExponentLevel
            End Get
            Set(value As Integer)
                lExponentLevel = value
            End Set
        End Property

        ''' <summary>
        ''' This indicates if the layout metrics of the atom are saved in the cache.
        ''' </summary>
        Protected isLayoutSaved As Boolean

        ''' <summary>
        '''  The size of the atom.
        ''' </summary>
        Protected lSize As System.Drawing.SizeF

        ''' <summary>
        ''' Height of the atom.
        ''' </summary>
        Friend Property Height() As Single Implements IGraphical.Height
            Get
                Return lSize.Height
            End Get
            Set(value As Single)
                lSize.Height = value
            End Set
        End Property


        Private lParentExpression As IExpression

        ''' <summary>
        ''' The parent math expression.
        ''' </summary>
        Friend ReadOnly Property ParentExpression() As IExpression Implements IGraphical.ParentExpression
            Get
                Return lParentExpression
            End Get
        End Property

        ''' <summary>
        ''' The size of the atom.
        ''' </summary>
        Friend Property Size() As SizeF Implements IGraphical.Size
            Get
                Return lSize
            End Get
            Set(value As SizeF)
                lSize = value
            End Set
        End Property

        ''' <summary>
        ''' This indicates if the layout metrics for the atom should be saved in the cache.
        ''' </summary>
        Protected saveLayout As Boolean

        ''' <summary>
        ''' The mathematical symbol represented by the atomic entitiy.
        ''' </summary>
        Protected lSymbol As String

        ''' <summary>
        ''' The mathematical symbol represented by the atomic entitiy.
        ''' </summary>
        Public ReadOnly Property Symbol() As String
            Get
                Return lSymbol
            End Get
        End Property

        ''' <summary>
        ''' Width of the atom.
        ''' </summary>
        Friend Property Width() As Single Implements IGraphical.Width
            Get
                Return lSize.Width
            End Get
            Set(value As Single)
                lSize.Width = value
            End Set
        End Property

        Public MustOverride ReadOnly Property AtomType() As AtomTypeEnum

        ''' <summary>
        ''' Returns a copy bound to the given expression. Subclasses call Match and then copy their
        ''' own fields.
        ''' </summary>
        Friend MustOverride Function Clone(expr As IExpression) As Atom

        ''' <summary>
        ''' The anchor sits on the baseline, so it is moved up by the ascent to reach the top of the
        ''' atom. PointF is passed by value, so the caller's point is unchanged.
        ''' </summary>
        Protected Shared Sub DrawBoundingBox(a As Atom, g As Graphics, anchor As PointF, pen As Pen)
            anchor.Y -= a.Ascent

            g.DrawRectangle(pen, New Rectangle(anchor.X, anchor.Y, a.Width, a.Height))
        End Sub

        ''' <summary>
        ''' Classifies one typed character. The single-character cases are checked first, then the
        ''' operator set, then the number set. Anything else, such as a letter, becomes Symbol.
        ''' </summary>
        Public Shared Function GetAtomType(c As Char) As AtomTypeEnum
            Select Case c
                Case vbNullChar
                    Return AtomTypeEnum.None
                Case "#"
                    Return AtomTypeEnum.Date
                Case "("
                    Return AtomTypeEnum.LeftParen
                Case ")"
                    Return AtomTypeEnum.RightParen
                Case "["
                    Return AtomTypeEnum.LeftBracket
                Case "]"
                    Return AtomTypeEnum.RightBracket
                Case "{"
                    Return AtomTypeEnum.LeftBracketCurly
                Case "}"
                    ' "{" after a symbol opens a "sub(" call, which "}" closes as a right parenthesis.
                    Return AtomTypeEnum.RightParen
                Case """"
                    Return AtomTypeEnum.Text
                Case Else
                    Exit Select
            End Select

            If "+-*/^=?><,;:&".Contains(c) Then
                Return AtomTypeEnum.Operator
            End If

            ' A leading "." counts as a number, so ".5" starts a number atom.
            If ".0123456789".Contains(c) Then
                Return AtomTypeEnum.Number
            End If

            Return AtomTypeEnum.Symbol
        End Function

        ''' <summary>
        ''' Tells whether an atom of this type may sit beside an operator. onLeft True means the
        ''' atom is on the operator's left. Opening brackets and functions are valid only on the
        ''' right, and closing ones only on the left.
        ''' </summary>
        Public Shared Function IsOperable(at As AtomTypeEnum, Optional onLeft As Boolean = True) As Boolean
            Select Case at
                Case AtomTypeEnum.None
                    Return False
                Case AtomTypeEnum.Operator
                    Return False
                Case AtomTypeEnum.LeftParen, AtomTypeEnum.LeftBracket, AtomTypeEnum.LeftBracketCurly
                    Return Not onLeft
                Case AtomTypeEnum.RightParen, AtomTypeEnum.RightBracket
                    Return onLeft
                Case AtomTypeEnum.Number
                    Return True
                Case AtomTypeEnum.Boolean
                    Return True
                Case AtomTypeEnum.Date
                    Return True
                Case AtomTypeEnum.Text
                    Return True
                Case AtomTypeEnum.Function
                    Return Not onLeft
                Case AtomTypeEnum.Symbol
                    Return True
                Case AtomTypeEnum.Units
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' Copies the base fields only. The parent expression is not copied, so dest keeps the
        ''' expression it was constructed with.
        ''' </summary>
        Protected Shared Sub Match(source As Atom, dest As Atom)
            dest.lAscent = source.lAscent
            dest.charRng = source.charRng
            dest.lExponentLevel = source.lExponentLevel
            dest.isLayoutSaved = source.isLayoutSaved
            dest.lSize = source.lSize
            dest.saveLayout = source.saveLayout
            dest.lSymbol = source.lSymbol
        End Sub

        ''' <summary>
        ''' Measures the text from ToString, so subclasses that change ToString also change the
        ''' measured width. The ascent is the font's baseline offset.
        ''' </summary>
        Friend Overridable Sub Measure(g As Graphics)
            Dim f As System.Drawing.Font
            Dim fm As FontManager.FontMetrics = Nothing

            ' fm is Nothing before this call and is used afterwards, so GetFont must fill it in.
            f = Me.lParentExpression.GetFont(Me.lExponentLevel, FontContextEnum.Default, g, fm)

            Me.lSize = fm.MeasureString(Me.ToString)

            Me.lAscent = TextRenderer.GetBaselineOffset(f, g)

            ' A fresh measurement is not yet in the layout cache.
            Me.isLayoutSaved = False
        End Sub

        Private Sub IGraphical_Measure(g As Graphics) Implements IGraphical.Measure
            Me.Measure(g)
        End Sub

        Protected Sub New(expr As IExpression, symbol As String)
            Me.lParentExpression = expr
            Me.lSymbol = symbol
            ' Layout saving is on only when expr is a MathExpression with SaveLayout set. expr
            ' must not be Nothing, because GetType is called on it.
            Me.saveLayout = GetType(MathExpression).IsAssignableFrom(expr.GetType) AndAlso DirectCast(expr, MathExpression).SaveLayout
        End Sub

        Public Overloads Overrides Function ToString() As String
            Return Symbol()
        End Function

    End Class


End Namespace
