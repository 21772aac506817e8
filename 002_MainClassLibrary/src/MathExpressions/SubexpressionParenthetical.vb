' Represents a bracketed group of subexpressions and handles its evaluation, its on-screen
' rendering and its simplification. Evaluation reads the child list as alternating operands and
' operators. EvaluatePropagating recurses whenever the next operator binds tighter, so precedence
' is honoured left to right without building a separate tree. Rendering runs Measure, then Layout,
' then Draw: Measure fixes width, ascent and height, Layout gives each child its cursor position,
' and Draw paints the brackets from font glyphs stacked to the group height before drawing the
' children. Polish flattens redundant nested parentheses and may mark the group implied, so that
' no brackets are drawn, or replace it with its single child.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace MathExpressions
    Public Class SubexpressionParenthetical
        Inherits SubexpressionOperand
        Implements IEnumerable(Of Subexpression), IImpliedNegative

#Region "Members"
        ''' <summary>
        ''' The opening and closing bracket atoms. Draw hands them the rectangles where the brackets
        ''' were painted, and CloneForEval assigns them to the clone directly rather than cloning
        ''' them.
        ''' </summary>
        Friend lAtomLeft As Atom
        Friend lAtomRight As Atom
        ''' <summary>
        ''' When set, a minus sign is measured and drawn before the opening bracket, and Evaluate
        ''' negates a number or array result or inverts a Boolean one.
        ''' </summary>
        Private lImpliedNegative As Boolean
        ''' <summary>
        ''' When True the brackets take no width and are not drawn. It is set by the constructor,
        ''' MakeImplicit, MakeExplicit and TryMakeImplied.
        ''' </summary>
        Private lIsImplied As Boolean
        ''' <summary>
        ''' Shared glyph table filled once by GetParenChars. Column 0 holds left-bracket glyphs and
        ''' column 1 right-bracket glyphs. Row 0 is the single glyph used for short groups, and rows
        ''' 1 to 3 are the top, middle and bottom pieces used for taller groups.
        ''' </summary>
        Private Shared parenCharDict As Dictionary(Of ParenTypeEnum, Char(,))
        Private lParenType As ParenTypeEnum = ParenTypeEnum.Parenthesis
        ''' <summary>
        ''' Ordered children. Evaluation expects an operand at index 0, followed by alternating
        ''' operator and operand entries.
        ''' </summary>
        Protected lSubexpressions As New List(Of Subexpression)
#End Region

#Region "Properties:Public"
        Public ReadOnly Property AtomLeft As Atom
            Get
                AtomLeft = lAtomLeft
            End Get
        End Property
        Public ReadOnly Property AtomRight As Atom
            Get
                AtomRight = lAtomRight
            End Get
        End Property

        ''' <summary>
        ''' Reading returns the base value. Setting also pushes the level to every current child, so
        ''' nested content is measured with the same font level.
        ''' </summary>
        Friend Overrides Property ExponentLevel() As Integer
            Get
                Return MyBase.ExponentLevel
            End Get
            Set(ByVal value As Integer)
                lExponentLevel = value
                Dim sx As Subexpression
                For Each sx In Me
                    sx.ExponentLevel = value
                Next
            End Set
        End Property
        Public ReadOnly Property ImpliedNegative() As Boolean Implements IImpliedNegative.ImpliedNegative
            Get
                Return lImpliedNegative
            End Get
        End Property
        Friend ReadOnly Property IsImplied As Boolean
            Get
                Return lIsImplied
            End Get
        End Property
        Protected Friend Overridable Property ParenType() As ParenTypeEnum
            Get
                Return lParenType
            End Get
            Set(ByVal value As ParenTypeEnum)
                lParenType = value
            End Set
        End Property
        ''' <summary>
        ''' Lets callers write sx(i). Evaluation and TryMakeImplied rely on it, and an index outside
        ''' the list fails as a List index does.
        ''' </summary>
        Default Friend Property Subexpressions(ByVal index As Integer) As Subexpression
            Get
                Return lSubexpressions(index)
            End Get
            Set(ByVal value As Subexpression)
                lSubexpressions(index) = value
            End Set
        End Property
        Friend ReadOnly Property SubexpressionCount As Integer
            Get
                Return lSubexpressions.Count
            End Get
        End Property
        Public Overrides ReadOnly Property SubexpressionType() As SubexpressionTypeEnum
            Get
                Return SubexpressionTypeEnum.Parenthetical
            End Get
        End Property
#End Region

#Region "Methods:Public"
        ''' <summary>
        ''' The child adopts this group's exponent level before it is appended, so a child added
        ''' later still matches the font level set earlier.
        ''' </summary>
        Friend Overloads Sub AddSubexpression(ByVal sx As Subexpression)
            sx.ExponentLevel = Me.ExponentLevel
            lSubexpressions.Add(sx)
        End Sub
        ''' <summary>
        ''' Each child is cleared recursively before the list itself is emptied.
        ''' </summary>
        Protected Friend Overrides Sub Clear()
            Dim sx As Subexpression
            For Each sx In lSubexpressions
                sx.Clear()
            Next

            lSubexpressions.Clear()
        End Sub

        ''' <summary>
        ''' Builds an evaluation copy with the same parent expression and flags. Children are cloned
        ''' recursively through their own CloneForEval rather than shared.
        ''' </summary>
        Public Overrides Function CloneForEval() As Subexpression
            Dim retVal As New SubexpressionParenthetical(Me.lParentExpression, lIsImplied, Me.lImpliedNegative)

            retVal.lAtomLeft = Me.lAtomLeft
            retVal.lAtomRight = Me.lAtomRight
            retVal.lParenType = Me.lParenType

            Dim sx As Subexpression
            For Each sx In Me.lSubexpressions
                retVal.lSubexpressions.Add(sx.CloneForEval)
            Next

            Return retVal
        End Function
        ''' <summary>
        ''' Unlike Clear, this empties the list without clearing the children, so those children
        ''' stay intact if they are still referenced elsewhere.
        ''' </summary>
        Protected Friend Sub ClearSubexpressions()
            lSubexpressions.Clear()
        End Sub
#End Region

#Region "Methods:Friend"
        ''' <summary>
        ''' Draws a curly bracket as two cubic Béziers inside a box whose top is anchor.Y - ascent,
        ''' since the anchor sits on the baseline. Each curve runs from a top or bottom corner to
        ''' the midpoint of the opposite side.
        ''' </summary>
        Friend Shared Sub DrawCurlyBracket(ByVal width As Single, _
                                           ByVal height As Single, _
                                           ByVal ascent As Single, _
                                           ByVal g As Graphics, _
                                           ByVal anchor As PointF, _
                                           ByVal pen As Pen, _
                                           ByVal drawRightBracket As Boolean)
            Dim rect As New RectangleF(anchor.X, _
                                       anchor.Y - ascent, _
                                       width, _
                                       height)

            If drawRightBracket Then
                ' The control points lie half a width outside the box on each side to create the
                ' bulge. For example, with Left 0 and width 10, the controls sit at x 15 and x -5
                ' and the curve ends at x 10.
                g.DrawBezier(pen, rect.Left, rect.Top, rect.Right + 0.5 * rect.Width, rect.Top, rect.Left - 0.5 * rect.Width, rect.Top + (rect.Height / 2), rect.Right, rect.Top + (rect.Height / 2))
                g.DrawBezier(pen, rect.Left, rect.Bottom, rect.Right + 0.5 * rect.Width, rect.Bottom, rect.Left - 0.5 * rect.Width, rect.Top + (rect.Height / 2), rect.Right, rect.Top + (rect.Height / 2))
            Else
                g.DrawBezier(pen, rect.Right, rect.Top, rect.Left - 0.5 * rect.Width, rect.Top, rect.Right + 0.5 * rect.Width, rect.Top + (rect.Height / 2), rect.Left, rect.Top + (rect.Height / 2))
                g.DrawBezier(pen, rect.Right, rect.Bottom, rect.Left - 0.5 * rect.Width, rect.Bottom, rect.Right + 0.5 * rect.Width, rect.Top + (rect.Height / 2), rect.Left, rect.Top + (rect.Height / 2))
            End If
        End Sub
        ''' <summary>
        ''' Builds a bracket from font glyphs sized to the group. The number of repeated middle
        ''' pieces is ceil(height / step) - 2. For example, with step 10: height 8 gives -1 and the
        ''' single row-0 glyphs; height 15 gives 0 and the clipped two-piece form; height 35 gives 2
        ''' middle pieces between the top and bottom pieces.
        ''' </summary>
        Friend Shared Sub DrawParens(ByVal fontProvider As IExpression, _
                                     ByVal exponentLevel As Integer, _
                                     ByVal width As Single, _
                                     ByVal height As Single, _
                                     ByVal ascent As Single, _
                                     ByVal g As Graphics, _
                                     ByVal anchor As PointF, _
                                     ByVal pen As Pen, _
                                     ByVal impliedNegative As Boolean, _
                                     ByVal parenType As ParenTypeEnum)

            Dim strFormat As StringFormat = MathExpression.StringFormat
            Dim fnt As Font = fontProvider.GetFont(exponentLevel, FontContextEnum.Greek)

            ' This vertical step between stacked pieces is 1% shorter than the measured baseline
            ' offset, so consecutive pieces overlap slightly.
            Dim fontBaselineDistance As Single = TextRenderer.GetBaselineOffset(fnt, g, TextRenderer.OffsetReferenceEnum.Top) * 0.99
            Dim bracketVerticalOffset As Single = 0.0
            Dim fontHeight As Single = TextRenderer.GetMeasuredHeight(fnt)

            Dim nMiddleGlyphs As Integer
            ' Both branches compute the same count. Square brackets additionally shift their top
            ' pieces down by a third of a step and, further below, their bottom pieces up by half
            ' a step.
            If parenType = ParenTypeEnum.Bracket Then

                nMiddleGlyphs = Math.Ceiling(height / fontBaselineDistance) - 2

                bracketVerticalOffset = (fontBaselineDistance / 3)
            Else
                nMiddleGlyphs = Math.Ceiling(height / fontBaselineDistance) - 2
            End If

            Dim brsh As Brush = pen.Brush

            Dim parenChars(,) As Char = GetParenChars(parenType)
            ' Bottom pieces are placed from baseline plus descent, so the bracket spans the whole
            ' box below the anchor.
            Dim descent As Single = height - ascent

            Dim pnt As PointF
            pnt.X = anchor.X

            'If we are dealing with Implied Negative:
            If impliedNegative Then
                ' The minus sign's top sits one step above the baseline. The pen then moves right
                ' by the minus width, so the left bracket follows it.
                pnt.Y = anchor.Y - fontBaselineDistance
                g.DrawString("-", fnt, brsh, pnt, strFormat)
                pnt.X += g.MeasureString("-", fnt, 0, strFormat).Width
            End If


            Dim rect As RectangleF
            Dim gs As GraphicsState

            ' The group is shorter than one step, so the plain row-0 glyphs are used. The right
            ' glyph is right-aligned to end exactly at anchor.X + width.
            If nMiddleGlyphs < 0 Then
                pnt.Y = anchor.Y - ascent
                g.DrawString(parenChars(0, 0), fnt, brsh, pnt, strFormat)
                pnt.X = anchor.X + width - g.MeasureString(parenChars(0, 1), fnt, 0, strFormat).Width
                g.DrawString(parenChars(0, 1), fnt, brsh, pnt, strFormat)
                Exit Sub
            ElseIf nMiddleGlyphs = 0 Then
                ' For a group between one and two steps tall, the top and bottom pieces are drawn
                ' at 80% size in pixel units, each clipped away from the other half of the box so
                ' they meet in the middle. The Using block disposes the temporary font.
                Using fntNew As New Font(fnt.FontFamily, 0.8 * fnt.Size, fnt.Style, GraphicsUnit.Pixel)
                    fontHeight = TextRenderer.GetMeasuredHeight(fntNew)


                    ' The step variable is reused here to hold the width of a reference glyph in
                    ' the smaller font. It serves as a horizontal nudge (0.1 of it on the left,
                    ' 0.9 from the right edge).
                    fontBaselineDistance = g.MeasureString(Convert.ToChar(248), fntNew, 0, strFormat).Width
                    Dim rectClip As New RectangleF()
                    rectClip.Width = width
                    rectClip.Height = height / 2

                    'Upper Left
                    pnt.X += fontBaselineDistance * 0.1
                    pnt.Y = anchor.Y - ascent - fontHeight * 0.055
                    If parenType = ParenTypeEnum.Bracket Then pnt.Y += bracketVerticalOffset
                    rectClip.X = pnt.X
                    rectClip.Y = anchor.Y - ascent + height / 2 + fontHeight * 0.035
                    gs = g.Save
                    ' Exclude mode paints the top piece everywhere except the strip that starts
                    ' just below the box's midpoint. This keeps it out of the lower half.
                    g.SetClip(rectClip, CombineMode.Exclude)
                    g.DrawString(parenChars(1, 0), fntNew, brsh, pnt, strFormat)
                    ' Restoring the saved state drops the clip before the next piece sets its own.
                    g.Restore(gs)


                    'Lower Left
                    pnt.Y = anchor.Y - ascent + height / 2 - fontHeight * 0.24
                    If parenType = ParenTypeEnum.Bracket Then pnt.Y -= fontBaselineDistance / 2
                    ' The excluded strip now starts just below the box top and is half the height,
                    ' so the bottom piece stays out of the upper half.
                    rectClip.Y = anchor.Y - ascent + fontHeight * 0.035
                    gs = g.Save
                    g.SetClip(rectClip, CombineMode.Exclude)
                    g.DrawString(parenChars(3, 0), fntNew, brsh, pnt, strFormat)
                    g.Restore(gs)


                    'Upper Right
                    pnt.X = anchor.X + width - fontBaselineDistance * 0.9
                    pnt.Y = anchor.Y - ascent - fontHeight * 0.055
                    If parenType = ParenTypeEnum.Bracket Then pnt.Y += bracketVerticalOffset
                    rectClip.X = pnt.X
                    rectClip.Y = anchor.Y - ascent + height / 2 + fontHeight * 0.035
                    gs = g.Save
                    g.SetClip(rectClip, CombineMode.Exclude)
                    g.DrawString(parenChars(1, 1), fntNew, brsh, pnt, strFormat)
                    g.Restore(gs)


                    'Lower Right
                    pnt.Y = anchor.Y - ascent + height / 2 - fontHeight * 0.24
                    If parenType = ParenTypeEnum.Bracket Then pnt.Y -= fontBaselineDistance / 2
                    rectClip.Y = anchor.Y - ascent + fontHeight * 0.035
                    gs = g.Save
                    g.SetClip(rectClip, CombineMode.Exclude)
                    g.DrawString(parenChars(3, 1), fntNew, brsh, pnt, strFormat)
                    g.Restore(gs)
                End Using

                Exit Sub
            End If

            ' In the general case, middle pieces are clipped to a strip that starts one step below
            ' the top and is height minus two steps tall. Example: height 35 and step 10 give a
            ' strip from top+10 to top+25. Glyphs drawn at +10 and +20 are then trimmed at +25,
            ' just above the bottom piece.
            rect.Width = width
            rect.Height = height - 2 * fontBaselineDistance

            'Draw the top:
            pnt.Y = anchor.Y - ascent
            If parenType = ParenTypeEnum.Bracket Then pnt.Y += bracketVerticalOffset
            g.DrawString(parenChars(1, 0), fnt, brsh, pnt, strFormat)

            'Draw the Middle for the left paren:
            rect.X = pnt.X - rect.Width / 2
            rect.Y = pnt.Y + fontBaselineDistance

            gs = g.Save
            g.SetClip(rect, CombineMode.Intersect)
            ' Each iteration advances one step before drawing, so the first middle piece begins
            ' directly under the top piece.
            For i As Integer = 0 To nMiddleGlyphs - 1
                pnt.Y += fontBaselineDistance
                g.DrawString(parenChars(2, 0), fnt, brsh, pnt, strFormat)
            Next
            g.Restore(gs)

            'Draw the bottom:
            pnt.Y = anchor.Y + descent - fontHeight
            If parenType = ParenTypeEnum.Bracket Then pnt.Y -= fontBaselineDistance / 2
            g.DrawString(parenChars(3, 0), fnt, brsh, pnt, strFormat)


            'Draw the top:
            pnt.X = anchor.X + width - g.MeasureString(Convert.ToChar(248), fnt, 0, strFormat).Width
            pnt.Y = anchor.Y - ascent
            If parenType = ParenTypeEnum.Bracket Then pnt.Y += bracketVerticalOffset
            ' The right column starts at the box's right edge minus the reference glyph width. It
            ' therefore ends at anchor.X + width even when a minus sign widened the box.
            g.DrawString(parenChars(1, 1), fnt, brsh, pnt, strFormat)

            'Draw the Middle for the right paren:
            rect.X = pnt.X - rect.Width / 2
            rect.Y = pnt.Y + fontBaselineDistance

            gs = g.Save
            g.SetClip(rect, CombineMode.Intersect)
            For i = 0 To nMiddleGlyphs - 1
                pnt.Y += fontBaselineDistance
                g.DrawString(parenChars(2, 1), fnt, brsh, pnt, strFormat)
            Next
            g.Restore(gs)

            'Draw the bottom:
            pnt.Y = anchor.Y + descent - fontHeight
            If parenType = ParenTypeEnum.Bracket Then pnt.Y -= fontBaselineDistance / 2
            g.DrawString(parenChars(3, 1), fnt, brsh, pnt, strFormat)
        End Sub
        ''' <summary>
        ''' Convenience overload that reads the font source, exponent level and box metrics from the
        ''' measured element itself.
        ''' </summary>
        Friend Shared Sub DrawParens(ByVal sx As IGraphical, _
                                     ByVal g As Graphics, _
                                     ByVal anchor As PointF, _
                                     ByVal pen As Pen, _
                                     ByVal impliedNegative As Boolean, _
                                     ByVal parenType As ParenTypeEnum)

            DrawParens(sx.ParentExpression, _
                       sx.ExponentLevel, _
                       sx.Width, _
                       sx.Height, _
                       sx.Ascent, _
                       g, _
                       anchor, _
                       pen, _
                       impliedNegative, _
                       parenType)
        End Sub
        ''' <summary>
        ''' Draws one line down the horizontal centre of the box, from anchor.Y - ascent to the
        ''' bottom edge.
        ''' </summary>
        Friend Shared Sub DrawVerticalBar(ByVal width As Single, _
                                          ByVal height As Single, _
                                          ByVal ascent As Single, _
                                          ByVal g As Graphics, _
                                          ByVal anchor As PointF, _
                                          ByVal pen As Pen)
            Dim rect As New RectangleF(anchor.X, _
                                       anchor.Y - ascent, _
                                       width, _
                                       height)

            g.DrawLine(pen, rect.Left + (rect.Width / 2), rect.Top, rect.Left + (rect.Width / 2), rect.Bottom)
        End Sub

        ''' <summary>
        ''' Evaluates all children from index 0 with no argument list, so a top-level comma fails.
        ''' It then applies the implied negative according to the result type: 3 becomes -3, arrays
        ''' are multiplied by -1 through Operate, and Booleans are inverted. Any other type fails
        ''' only when an implied negative is present.
        ''' </summary>
        Public Overrides Function Evaluate(ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            If Not EvaluateParentheticalBase(Me, 0, returnValue, Nothing, errorMessage) Then Return False

            Select Case returnValue.ValueType
                Case ValueTypeEnum.Array
                    If Me.ImpliedNegative Then
                        Dim valNegOne As GeneralValue = GeneralValue.GetNew(-1.0)
                        If Not GeneralValue.Operate(valNegOne, OperatorTypeEnum.Times, returnValue, returnValue, errorMessage) _
                        Then Return False
                    End If
                Case ValueTypeEnum.Number
                    If Me.ImpliedNegative Then
                        returnValue.Number = returnValue.Number * (-1)
                    End If

                    'Simplify the resultant Units object (e.g. convert (2*J/Hz)->(2*J/s)):
                    If returnValue.Units IsNot Nothing Then
                        Dim dblMultiplier As Double
                        Dim simplifiedUnits As Units = Nothing
                        ' The simplified units come with a multiplier, and the number is scaled by
                        ' it so the value stays the same in the new units. For example, a
                        ' multiplier of 1000 turns 2 into 2000.
                        Units.GetSimplifiedUnits(returnValue.Units, simplifiedUnits, dblMultiplier)
                        returnValue.Units = simplifiedUnits
                        returnValue.Number *= dblMultiplier
                    End If
                Case ValueTypeEnum.Boolean
                    If Me.ImpliedNegative Then
                        returnValue.Boolean = Not returnValue.Boolean
                    End If
                Case Else
                    If Me.ImpliedNegative Then
                        errorMessage = "Negative sign can only apply to a number or a Boolean."
                        Return False
                    End If
            End Select


            Return True
        End Function
        ''' <summary>
        ''' Drives EvaluatePropagating until the index passes the last child. The first call only
        ''' evaluates the operand at startingIndex, and each later call consumes an operator with
        ''' its right side, or more if tighter operators follow. With an empty list it returns True
        ''' and leaves returnValue untouched. A non-null funcArgs collects comma-separated values,
        ''' and the last value stays in returnValue.
        ''' </summary>
        Friend Shared Function EvaluateParentheticalBase(ByRef sx As SubexpressionParenthetical, _
                                                ByVal startingIndex As Integer, _
                                                ByRef returnValue As GeneralValue, _
                                                ByRef funcArgs As List(Of GeneralValue), _
                                                ByRef errorMessage As String) As Boolean

            Dim currentIndex As Integer = startingIndex
            Dim currentPrec As OperatorPrecendenceEnum = OperatorPrecendenceEnum.None
            Dim valueInit As Boolean

            While currentIndex < sx.SubexpressionCount
                If Not EvaluatePropagating(sx, currentIndex, returnValue, currentPrec, funcArgs, valueInit, errorMessage) _
                Then Return False
            End While

            Return True
        End Function
        ''' <summary>
        ''' Precedence climbing over the flat child list. Trace for 2+3*4^2-1: + sees the tighter *,
        ''' so it recurses; * sees the tighter ^, so it recurses; 4^2 gives 16; 3*16 gives 48; the
        ''' recursion stops at -, which is not tighter than +; 2+48 gives 50; finally 50-1 gives 49.
        ''' </summary>
        Private Overloads Shared Function EvaluatePropagating(ByRef sx As SubexpressionParenthetical, _
                                                ByRef currentIndex As Integer, _
                                                ByRef currentValue As GeneralValue, _
                                                ByRef currentPrecedence As OperatorPrecendenceEnum, _
                                                ByRef funcArgs As List(Of GeneralValue), _
                                                ByRef valueInit As Boolean, _
                                                ByRef errorMessage As String) As Boolean

            If Not valueInit Then
                ' The first call of a run only evaluates the leading operand and moves the index
                ' past it.
                Dim sxo As SubexpressionOperand = sx(currentIndex)
                If Not sxo.Evaluate(currentValue, errorMessage) Then Return False
                currentIndex += 1
                valueInit = True
                Return True
            End If

            'Try to get the operand on the left:
            Dim sxoCurrent As SubexpressionOperand = Nothing
            ' The unevaluated left operand is needed only by the colon case, which passes raw
            ' operands to Table.
            If currentIndex > 0 Then sxoCurrent = sx(currentIndex - 1)


            'Get the current operator:
            Dim sxCurrentOperator As SubexpressionOperator = sx(currentIndex)

            'Get the operand on the right:
            Dim sxoNext As SubexpressionOperand = sx(currentIndex + 1)

            'Get the precedence level of the operator under evaluation:
            Dim currentOperatorPrecedence As OperatorPrecendenceEnum = _
                AtomOperator.GetPrecedence(sxCurrentOperator.Atom.OperatorType)

            'Initialize a GeneralValue object to store the evaluation of the operand to the right of the current
            'operator.
            Dim nextValue As New GeneralValue

            'Get the high precedence level of the operator to the right of the current operator, if it exists:
            Dim nextOperatorPrecedence As OperatorPrecendenceEnum = OperatorPrecendenceEnum.None
            ' When the right operand is the last child, the next precedence stays None.
            If currentIndex + 2 < sx.SubexpressionCount Then
                Dim sxoNextOperator As SubexpressionOperator = sx(currentIndex + 2)
                nextOperatorPrecedence = AtomOperator.GetPrecedence(sxoNextOperator.Atom.OperatorType)
            End If

            'Initialize the Boolean variable valueInit, which will indicate if the next value has been initialized 
            'in the call to EvaluatePropagating. This will occur only if the base operand to the right of the current
            'operator has an exponent that is to be evaluated recursively.
            Dim valueInitialized As Boolean

            'If nextOperatorPrecedence is greater than currentOperatorPrecedence, the following algorithm applies:
            'perform a recursive call to this function, EvaluatePropagating, using a higher currentPrecedence level
            'and allowing currnetIndex to increase with recursive calls to this function. This will allow the next
            'operator with the next higher precedence level to the right of the current operator to be evaluated
            'in an order first-to-last, followed by the current operator. When finished, the variables nextValue and currentIndex
            'will be set to the return values of the recursive call.
            '
            'If nextOperatorPrecedence is less than or equal to currentOperatorPrecedence, the operand to the right of the
            'current operator will simply be evaluated, and currentIndex will be iterated by 2.
            If currentOperatorPrecedence < nextOperatorPrecedence Then
                ' The loop keeps absorbing operators while they bind tighter than the current one.
                ' Each recursive call reports the following operator's precedence through
                ' temporalPrecedence, which ends the loop once it drops to the current level or
                ' below. valueInitialized starts False, so the first recursive call evaluates the
                ' operand at nextIndex.
                Dim temporalPrecedence As OperatorPrecendenceEnum = nextOperatorPrecedence
                Dim nextIndex As Integer = currentIndex + 1
                While currentOperatorPrecedence < temporalPrecedence AndAlso nextIndex < sx.SubexpressionCount
                    If Not EvaluatePropagating(sx, nextIndex, nextValue, temporalPrecedence, funcArgs, valueInitialized, errorMessage) _
                    Then Return False
                End While
                currentIndex = nextIndex
            Else
                If Not sxoNext.Evaluate(nextValue, errorMessage) Then Return False
                currentIndex += 2
            End If

            ' A comma pushes the value accumulated so far into funcArgs and restarts accumulation
            ' with the right-hand value. For f(1,2,3), funcArgs ends with 1 and 2, and 3 is left
            ' in currentValue.
            If sxCurrentOperator.Atom.OperatorType = OperatorTypeEnum.Comma Then
                If funcArgs Is Nothing Then
                    errorMessage = "Comma detected without function call."
                    Return False
                End If
                funcArgs.Add(currentValue)
                currentValue = nextValue
            Else
                ' A colon with a left operand first tries Table.EvaluateColonOperation on the raw
                ' operands. Only if that returns False does the colon go through
                ' GeneralValue.Operate like any other operator.
                If Not (sxCurrentOperator.Atom.OperatorType = OperatorTypeEnum.Colon AndAlso Not sxoCurrent Is Nothing AndAlso _
                        Table.EvaluateColonOperation(sxoCurrent, _
                                                     sxCurrentOperator.Atom, _
                                                     sxoNext, _
                                                     currentValue)) Then
                    If Not GeneralValue.Operate(currentValue, _
                                              sxCurrentOperator.Atom.OperatorType, _
                                              nextValue, _
                                              currentValue, _
                                              errorMessage) Then Return False
                End If
            End If


            ' The caller's loop compares this value against its own operator to decide whether to
            ' keep absorbing.
            currentPrecedence = nextOperatorPrecedence

            Return True
        End Function

        ''' <summary>
        ''' Enumerates the live child list, so the list must not be changed while it is being
        ''' enumerated. Polish's AddRange and the ExponentLevel setter use this enumerator.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator(Of Subexpression) Implements IEnumerable(Of Subexpression).GetEnumerator
            Return lSubexpressions.GetEnumerator
        End Function
        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return lSubexpressions.GetEnumerator
        End Function

        ''' <summary>
        ''' Builds the shared table on the first call and returns the same array instance on every
        ''' later call. A paren type without an entry fails the dictionary lookup. Each byte becomes
        ''' the char with that code.
        ''' </summary>
        Private Shared Function GetParenChars(ByVal parenType As ParenTypeEnum) As Char(,)
            If parenCharDict Is Nothing Then
                parenCharDict = New Dictionary(Of ParenTypeEnum, Char(,))

                'Add regular parentheses to the parenCharDict:
                Dim bytParenChars(,) As Byte = New Byte(,) {{40, 41}, _
                                                            {230, 246}, _
                                                            {231, 247}, _
                                                            {232, 248}}
                Dim cArray(,) As Char = CType(Array.CreateInstance(GetType(Char), {4, 2}), Char(,))
                For i = 0 To 3
                    For j = 0 To 1
                        cArray(i, j) = Convert.ToChar(bytParenChars(i, j))
                    Next
                Next

                parenCharDict.Add(ParenTypeEnum.Parenthesis, cArray)

                'Add Brackets:
                bytParenChars = New Byte(,) {{91, 93}, _
                                            {233, 249}, _
                                            {234, 250}, _
                                            {235, 251}}
                cArray = CType(Array.CreateInstance(GetType(Char), {4, 2}), Char(,))
                For i = 0 To 3
                    For j = 0 To 1
                        cArray(i, j) = Convert.ToChar(bytParenChars(i, j))
                    Next
                Next
                parenCharDict.Add(ParenTypeEnum.Bracket, cArray)

                'Add Vertical Bars:
                bytParenChars = New Byte(,) {{124, 124}, _
                                            {234, 250}, _
                                            {234, 250}, _
                                            {234, 250}}

                cArray = CType(Array.CreateInstance(GetType(Char), {4, 2}), Char(,))
                For i = 0 To 3
                    For j = 0 To 1
                        cArray(i, j) = Convert.ToChar(bytParenChars(i, j))
                    Next
                Next
                parenCharDict.Add(ParenTypeEnum.Bar, cArray)

                'Add Curly Brackets:
                bytParenChars = New Byte(,) {{123, 125}, _
                                            {236, 252}, _
                                            {237, 253}, _
                                            {238, 254}, _
                                            {239, 239}}
                cArray = CType(Array.CreateInstance(GetType(Char), {5, 2}), Char(,))
                For i = 0 To 3
                    For j = 0 To 1
                        cArray(i, j) = Convert.ToChar(bytParenChars(i, j))
                    Next
                Next
                parenCharDict.Add(ParenTypeEnum.Curly, cArray)

            End If
            Return parenCharDict(parenType)
        End Function
        ''' <summary>
        ''' Produces an indented dump of leaf subexpressions, one per line ending in LF. Nested
        ''' parentheticals are not printed themselves; they only add two more levels of indent to
        ''' their own children.
        ''' </summary>
        Friend Function GetSubexpressionsListString(ByVal tab As Integer) As String
            Dim retVal As String = ""

            Dim sx As Subexpression
            For Each sx In Me
                If sx.SubexpressionType = SubexpressionTypeEnum.Parenthetical Then
                    Dim sxP As SubexpressionParenthetical = sx
                    retVal &= sxP.GetSubexpressionsListString(tab + 2)
                Else
                    retVal &= sx.ToString(tab + 2) & ControlChars.Lf
                End If
            Next

            Return retVal
        End Function
        ''' <summary>
        ''' Draws the brackets (none when implied) around the children, each at the place Layout gave it.
        ''' </summary>
        Friend Overrides Sub Draw(ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            ' Layout stored the group's offset in lRelativeAnchor, so brackets are drawn at the
            ' caller's anchor plus that offset.
            If Not Me.IsImplied Then
                Dim p As New PointF(anchor.X + lRelativeAnchor.X, anchor.Y + lRelativeAnchor.Y)
                DrawParens(Me, g, p, pen, Me.ImpliedNegative, Me.ParenType)
                ' The left rectangle's width includes any minus sign. The right width is the total
                ' bracket width minus that value. For example, a total of 20 with a left of 8 puts
                ' a 12-wide rectangle flush with the group's right edge.
                Dim w As Single = MeasureLeftParenWidth(Me, g, Me.ImpliedNegative, Me.ParenType)
                If lAtomLeft IsNot Nothing Then lAtomLeft.SaveCharLayouts(New RectangleF(p.X, p.Y - lAscent, w, Height))
                w = MeasureTotalParenWidth(Me, g, Me.ImpliedNegative, Me.ParenType) - w
                If lAtomRight IsNot Nothing Then lAtomRight.SaveCharLayouts(New RectangleF(p.X + Width - w, p.Y - lAscent, w, Height))
            End If
            ' Children get the caller's anchor, not p, because Layout stored their offsets in the
            ' same frame as this group's offset.
            For Each sx As Subexpression In lSubexpressions
                sx.Draw(g, anchor, pen)
            Next
        End Sub
        ''' <summary>
        ''' Needs Measure to have run first, because the cursor advances by each child's Width.
        ''' Children are placed one after another to the right of the left bracket and any minus
        ''' sign.
        ''' </summary>
        Friend Overrides Sub Layout(ByVal g As System.Drawing.Graphics, _
                                    ByVal cursorPosition As PointF)

            lRelativeAnchor = cursorPosition

            'If this subexpression (sxp) is implied (i.e. it is in the denominator of a compound subexpression,
            'all the parentheses in this sxp are suppressed):
            If Not Me.IsImplied Then
                cursorPosition.X += MeasureLeftParenWidth(Me, _
                                                          g, _
                                                          Me.ImpliedNegative, _
                                                          Me.ParenType)
            End If

            Dim sx As Subexpression
            For Each sx In lSubexpressions
                sx.Layout(g, cursorPosition)
                cursorPosition.X += sx.Width
            Next
        End Sub
        ''' <summary>
        ''' Width is the bracket width (0 when implied) plus the width of every child. Ascent starts
        ''' at the font's baseline offset, so even an empty group gets a text-height ascent.
        ''' Example: a font offset of 12 with child ascents 10 and 14 and descents 4 and 6 gives
        ''' ascent 14 and height 20.
        ''' </summary>
        Friend Overrides Sub Measure(ByVal g As Graphics)
            If Me.IsImplied Then
                Width = 0
            Else
                Width = MeasureTotalParenWidth(Me, g, ImpliedNegative, ParenType)
            End If
            Dim maxAscent As Single = TextRenderer.GetBaselineOffset(lParentExpression.GetFont(lExponentLevel, FontContextEnum.Greek), g, TextRenderer.OffsetReferenceEnum.Top)
            Dim maxDecent As Single

            Dim sx As Subexpression
            For Each sx In lSubexpressions
                sx.Measure(g)
                Width += sx.Width
                maxAscent = Math.Max(sx.Ascent, maxAscent)
                maxDecent = Math.Max(sx.Descent, maxDecent)

            Next
            lAscent = maxAscent
            Height = maxAscent + maxDecent
        End Sub
        ''' <summary>
        ''' Measures the minus sign, if any, plus the row-1 top piece. This is not the row-0 glyph
        ''' used for very short groups.
        ''' </summary>
        Friend Shared Function MeasureLeftParenWidth(ByVal sx As IGraphical, _
                                             ByVal g As Graphics, _
                                             ByVal impliedNegative As Boolean, _
                                             ByVal parenType As ParenTypeEnum) As Single

            Dim fnt As Font = sx.ParentExpression.GetFont(sx.ExponentLevel, FontContextEnum.Greek)
            Dim strFormat As StringFormat = MathExpression.StringFormat

            Dim szTotal As SizeF

            'If we are dealing with Implied Negative:
            If impliedNegative Then
                szTotal = g.MeasureString("-", fnt, 0, strFormat)
            End If


            Dim parenChars(,) As Char = GetParenChars(parenType)
            szTotal.Width += g.MeasureString(parenChars(1, 0), fnt, 0, strFormat).Width
            Return szTotal.Width
        End Function
        ''' <summary>
        ''' Returns the three widths separately. When there is no implied negative, imp is left with
        ''' whatever value the caller passed in.
        ''' </summary>
        Friend Shared Sub MeasureParenWidths(ByVal sx As SubexpressionParenthetical, _
                                             ByVal g As Graphics, _
                                             ByRef imp As Single, _
                                             ByRef left As Single, _
                                             ByRef right As Single)

            Dim fnt As Font = sx.ParentExpression.GetFont(sx.ExponentLevel, FontContextEnum.Greek)
            Dim strFormat As StringFormat = MathExpression.StringFormat

            'If we are dealing with Implied Negative:
            If sx.ImpliedNegative Then
                imp = g.MeasureString("-", fnt, 0, strFormat).Width
            End If


            Dim parenChars(,) As Char = GetParenChars(sx.ParenType)
            left = g.MeasureString(parenChars(1, 0), fnt, 0, strFormat).Width
            right = g.MeasureString(parenChars(1, 1), fnt, 0, strFormat).Width
        End Sub
        ''' <summary>
        ''' Measures the minus sign, if any, plus the left and right row-1 glyphs. Draw subtracts
        ''' MeasureLeftParenWidth from this to get the right bracket's width.
        ''' </summary>
        Friend Shared Function MeasureTotalParenWidth(ByVal sx As IGraphical, _
                                             ByVal g As Graphics, _
                                             ByVal impliedNegative As Boolean, _
                                             ByVal parenType As ParenTypeEnum) As Single

            Dim fnt As Font = sx.ParentExpression.GetFont(sx.ExponentLevel, FontContextEnum.Greek)
            Dim strFormat As StringFormat = MathExpression.StringFormat

            Dim szTotal As SizeF

            'If we are dealing with Implied Negative:
            If impliedNegative Then
                szTotal = g.MeasureString("-", fnt, 0, strFormat)
            End If


            Dim parenChars(,) As Char = GetParenChars(parenType)
            szTotal.Width += g.MeasureString(parenChars(1, 0), fnt, 0, strFormat).Width
            szTotal.Width += g.MeasureString(parenChars(1, 1), fnt, 0, strFormat).Width
            Return szTotal.Width
        End Function
        Friend Shared Sub MakeExplicit(ByVal sxp As SubexpressionParenthetical)
            sxp.lIsImplied = False
        End Sub
        Friend Shared Sub MakeImplicit(ByVal sxp As SubexpressionParenthetical)
            sxp.lIsImplied = True
        End Sub

        Friend Sub New(ByVal expr As IExpression, ByVal isImplied As Boolean, ByVal impliedNegative As Boolean)
            MyBase.New(expr)
            lIsImplied = isImplied
            lImpliedNegative = impliedNegative
        End Sub

        ''' <summary>
        ''' Children are polished first. A lone child parenthetical without an implied negative is
        ''' then spliced in, so ((a+b)) becomes (a+b) and keeps this group's paren type. Returns
        ''' True only when the group ends up implied with one child, handing that child back as the
        ''' replacement.
        ''' </summary>
        Protected Friend Overrides Function Polish(ByRef transformedSubexpression As Subexpression) As Boolean
            PolishSubexpressions()

            'Make sure that the parentheses of this subexpression are truly unnecessary:
            If lSubexpressions.Count = 1 AndAlso _
            lSubexpressions(0).SubexpressionType = SubexpressionTypeEnum.Parenthetical Then
                Dim sxpInnerParen As SubexpressionParenthetical = lSubexpressions(0)

                If Not sxpInnerParen.ImpliedNegative Then
                    lSubexpressions.RemoveAt(0)
                    lSubexpressions.AddRange(sxpInnerParen)
                End If
            End If

            TryMakeImplied(Me)


            If lIsImplied AndAlso lSubexpressions.Count = 1 Then
                transformedSubexpression = lSubexpressions(0)
                Return True
            End If

            Return False
        End Function
        ''' <summary>
        ''' A child is replaced only when its Polish returns True. The index then moves on, so the
        ''' replacement itself is not polished again in this pass.
        ''' </summary>
        Protected Sub PolishSubexpressions()
            Dim i As Integer
            Dim tsx As Subexpression = Nothing
            Do While i < lSubexpressions.Count
                Dim sx As Subexpression = lSubexpressions(i)
                If sx.Polish(tsx) Then lSubexpressions(i) = tsx
                i += 1
            Loop
        End Sub
        ''' <summary>
        ''' A compact debug form such as sxP(imp neg ...), with children concatenated without
        ''' separators.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim retVal As String = "sxP("
            If lIsImplied Then retVal &= "imp "
            If Me.ImpliedNegative Then retVal &= "neg "
            Dim sx As Subexpression
            For Each sx In lSubexpressions
                retVal &= sx.ToString
            Next
            retVal &= ")"

            Return retVal
        End Function
#End Region

#Region "Methods:Private"
        ''' <summary>
        ''' Nothing changes for an already implied group or one with an implied negative. In an
        ''' exponent, the group becomes implied only when it has exactly one child that is not a
        ''' compound with a denominator; the type check is exact, so subclasses of
        ''' SubexpressionCompound are not tested. In a base, the parent compound must have a
        ''' denominator and no exponent. Any other component type falls through and is marked
        ''' implied.
        ''' </summary>
        Private Shared Sub TryMakeImplied(ByVal sxp As SubexpressionParenthetical)
            If sxp.IsImplied Then Exit Sub
            If sxp.ImpliedNegative Then Exit Sub

            Select Case sxp.ComponentType
                Case SubexpressionOperand.ComponentEnum.Exponent
                    If sxp.lSubexpressions.Count <> 1 Then Exit Sub
                    If sxp.lSubexpressions(0).GetType Is GetType(SubexpressionCompound) Then
                        Dim sxC As SubexpressionCompound = sxp(0)
                        If sxC.DenominatorExpression IsNot Nothing Then Exit Sub
                    End If

                Case SubexpressionOperand.ComponentEnum.Base
                    Dim sxC As SubexpressionCompound = sxp.Parent
                    If sxC.ExponentExpression IsNot Nothing Then Exit Sub
                    If sxC.DenominatorExpression Is Nothing Then Exit Sub
                Case Else
            End Select

            sxp.lIsImplied = True

        End Sub
#End Region

    End Class

End Namespace
