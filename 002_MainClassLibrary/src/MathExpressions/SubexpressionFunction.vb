' Represents a function call inside a parsed math expression: a base atom naming the function, a
' parenthetical holding the raw argument text, optional exponent and denominator slots, and the
' argument list split out of that text. ParseArguments must run before evaluation or rendering: it
' splits the parenthetical at commas into lFunctionArgs, looks up FunctionMetadata by symbol and
' argument count, picks an optional DrawSpecialHandler, and for subexpression or custom functions
' attaches an ExpressionSystemCapsule whose Invalidated event marks the parent expression stale.
' Rendering runs Measure, then Layout, then Draw; each does the generic name-then-parentheses form
' or hands the work to the handler. A handler can fall back to the generic form by setting
' IgnoreOverride around a call back into the node. Measure stores the numerator extent and
' fractionOffset that Layout and Draw read later, so the three calls must come in that order.
Imports System.Drawing

Namespace MathExpressions
''' <summary>
''' Function-call node. The inherited BaseExpression holds the function atom, and the inherited
''' ExponentExpression and DenominatorExpression hold any power or fraction attached to the whole
''' call.
''' </summary>
Public Class SubexpressionFunction
    Inherits SubexpressionCompound

    ''' <summary>
    ''' Set to False while ParseArguments splits a non-empty argument list and to True when it
    ''' finishes. It stays False if metadata lookup or validation fails after that. An empty
    ''' argument list sets it True before the metadata lookup runs. Several draw handlers fall back
    ''' to generic rendering when it is False.
    ''' </summary>
    Private lArgsValid As Boolean
    ''' <summary>
    ''' Chosen in ParseArguments from the resolved metadata. When it is Nothing, or its
    ''' IgnoreOverride flag is set, Measure, Layout and Draw use the generic code in this class.
    ''' </summary>
    Private drawSpecial As SubexpressionFunction.DrawSpecialHandler
    ''' <summary>
    ''' One operand per comma-separated argument, rebuilt from scratch on every ParseArguments call.
    ''' Handlers index into it directly, so its count decides which special layout applies.
    ''' </summary>
    Private lFunctionArgs As New List(Of SubexpressionOperand)
    ''' <summary>
    ''' Resolved in ParseArguments, either from a defining expression or by symbol-and-count lookup.
    ''' CloneForEval assigns the same object to the clone.
    ''' </summary>
    Private lFunctionMetadata As FunctionMetadata
    ''' <summary>
    ''' A leading minus folded into the function call. It is taken from the atom in the public
    ''' constructor. Handlers draw a "-" in front and widen the base by negWidth when the atom's own
    ''' flag is set.
    ''' </summary>
    Private lImpliedNegative As Boolean
    ''' <summary>
    ''' Present only after ParseArguments resolves a Subexpression or Custom function. Its
    ''' Invalidated event is routed to ExpressionSystemCapsule_Invalidated, so it must be detached
    ''' before being dropped.
    ''' </summary>
    Friend expressionSystemCapsule As ExpressionSystemCapsule
    ''' <summary>
    ''' Distance from the node's baseline to the top of everything above the fraction bar, including
    ''' any exponent. Measure writes it; numeratorDescent and the fraction layouts read it.
    ''' </summary>
    Private numeratorAscent As Single
    ''' <summary>
    ''' Width and height of the numerator part (base, arguments and exponent) as it was before a
    ''' denominator widened or deepened the node. Layout centres the numerator with it.
    ''' </summary>
    Private numeratorSize As SizeF
    ''' <summary>
    ''' The argument text as parsed, commas included. This is what the generic Draw shows between
    ''' the parentheses. CloneForEval and some handlers replace its contents.
    ''' </summary>
    Private lParentheticalExpression As SubexpressionParenthetical

    Public ReadOnly Property ArgsValid() As Boolean
        Get
            ArgsValid = lArgsValid
        End Get
    End Property

    ''' <summary>
    ''' Narrows the inherited base expression to SubexpressionAtom. DirectCast throws
    ''' InvalidCastException if the base slot ever holds another subexpression type.
    ''' </summary>
    Friend Shadows Property BaseExpression() As SubexpressionAtom
        Get
            BaseExpression = DirectCast(MyBase.BaseExpression, SubexpressionAtom)
        End Get
        Set(ByVal value As SubexpressionAtom)
            MyBase.BaseExpression = value
        End Set
    End Property

    ''' <summary>
    ''' Gives access to the inherited denominator and exponent slots by enum value. The getter
    ''' returns Nothing for any other component kind.
    ''' </summary>
    Friend Shadows Property Component(ByVal type As ComponentEnum) As SubexpressionCompound
        Get
            Dim result As SubexpressionCompound = Nothing

            Select Case type
                Case ComponentEnum.Denominator
                    result = DenominatorExpression
                Case ComponentEnum.Exponent
                    result = ExponentExpression
            End Select

            Component = result
        End Get
        Set(ByVal value As SubexpressionCompound)
            ' Only the denominator and exponent slots can be assigned this way.
            Select Case type
                Case ComponentEnum.Denominator
                    DenominatorExpression = value
                Case ComponentEnum.Exponent
                    ExponentExpression = value
                Case Else
                    ' Any other component kind raises here, unlike the getter, which returns
                    ' Nothing for the same input.
                    Throw New Exception("Not allowed")
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Keeps the argument parenthetical at the function's own exponent level, so the arguments are
    ''' measured with the same font as the name.
    ''' </summary>
    Friend Overrides Property ExponentLevel() As Integer
        Get
            ExponentLevel = MyBase.ExponentLevel
        End Get
        Set(ByVal value As Integer)
            ' The parenthetical is updated before the base value, so lParentheticalExpression must
            ' already be assigned when this setter runs.
            lParentheticalExpression.ExponentLevel = value
            MyBase.ExponentLevel = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only view of the split arguments. It is empty until ParseArguments has run.
    ''' </summary>
    Public ReadOnly Property FunctionArgs() As ReadOnlyList(Of SubexpressionOperand)
        Get
            FunctionArgs = lFunctionArgs.ReadOnlyList
        End Get
    End Property

    Public Property FunctionMetadata() As FunctionMetadata
        Get
            FunctionMetadata = lFunctionMetadata
        End Get
        Set(ByVal value As FunctionMetadata)
            lFunctionMetadata = value
        End Set
    End Property

    ''' <summary>
    ''' Copied from the atom at construction. The draw handlers read the atom's own flag rather than
    ''' this property.
    ''' </summary>
    Public ReadOnly Property ImpliedNegative() As Boolean
        Get
            Return lImpliedNegative
        End Get
    End Property

    ''' <summary>
    ''' Part of the numerator below the baseline. For example, numeratorSize.Height 20 and
    ''' numeratorAscent 14 give 6. The fraction layouts raise the numerator by this amount so its
    ''' lowest point meets the bar.
    ''' </summary>
    Private ReadOnly Property numeratorDescent() As Single
        Get
            Return numeratorSize.Height - numeratorAscent
        End Get
    End Property

    ''' <summary>
    ''' Private accessors over numeratorSize, so Measure and the handlers can set height and width
    ''' separately.
    ''' </summary>
    Private Property numeratorHeight() As Single
        Get
            Return numeratorSize.Height
        End Get
        Set(ByVal value As Single)
            numeratorSize.Height = value
        End Set
    End Property

    Private Property numeratorWidth() As Single
        Get
            Return numeratorSize.Width
        End Get
        Set(ByVal value As Single)
            numeratorSize.Width = value
        End Set
    End Property

    ''' <summary>
    ''' The raw argument parenthetical. It is Friend so the parser and the nested handlers can reach
    ''' it.
    ''' </summary>
    Friend ReadOnly Property ParentheticalExpression() As SubexpressionParenthetical
        Get
            Return lParentheticalExpression
        End Get
    End Property

    Public Overrides ReadOnly Property SubexpressionType() As SubexpressionTypeEnum
        Get
            Return SubexpressionTypeEnum.Function
        End Get
    End Property

    ''' <summary>
    ''' Clears the argument text and drops any capsule. The event handler is removed first, so a
    ''' capsule that is later invalidated no longer calls back into this node.
    ''' </summary>
    Protected Friend Overrides Sub Clear()
        lParentheticalExpression.Clear()

        If expressionSystemCapsule IsNot Nothing Then
            RemoveHandler expressionSystemCapsule.Invalidated, AddressOf ExpressionSystemCapsule_Invalidated
            expressionSystemCapsule.Clear()
            expressionSystemCapsule = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds an evaluation copy that shares the parent expression. The base atom, each argument,
    ''' the exponent and the denominator are cloned through their own CloneForEval. The clone gets
    ''' no draw handler and no capsule, and its metadata is the same object as this node's.
    ''' </summary>
    Public Overrides Function CloneForEval() As Subexpression
        Dim i As Integer
        Dim sx As Subexpression
        Dim sxNew As SubexpressionFunction

        ' The private constructor does not assign a parenthetical, so the clone receives one just
        ' below.
        sxNew = New SubexpressionFunction(lParentExpression, BaseExpression.CloneForEval, lImpliedNegative)

        sxNew.lArgsValid = lArgsValid
        ' A fresh parenthetical is built instead of cloning the original one. The clone's argument
        ' text is rebuilt only from the cloned arguments.
        sxNew.lParentheticalExpression = New SubexpressionParenthetical(lParentExpression, False, lImpliedNegative)
        i = 0

        ' Rebuilds the text as arg, comma, arg. For three arguments a, b and c, this gives a , b ,
        ' c: three operands and two comma operators, because a comma is added only while another
        ' argument follows.
        While i < lFunctionArgs.Count
            sx = lFunctionArgs(i).CloneForEval

            ' The same cloned operand goes into both the argument list and the parenthetical, so
            ' the two share nodes in the copy.
            sxNew.lFunctionArgs.Add(sx, False)
            sxNew.lParentheticalExpression.AddSubexpression(sx)
            i += 1

            If i < lFunctionArgs.Count Then
                sxNew.lParentheticalExpression.AddSubexpression(New SubexpressionOperator(lParentExpression, New AtomOperator(lParentExpression, OperatorTypeEnum.Comma)))
            End If
        End While

        ' The exponent and denominator are cloned only when present. The clone's slots otherwise
        ' stay at whatever the base constructor left them.
        If ExponentExpression IsNot Nothing Then
            sxNew.ExponentExpression = ExponentExpression.CloneForEval
        End If
        If DenominatorExpression IsNot Nothing Then
            sxNew.DenominatorExpression = DenominatorExpression.CloneForEval
        End If

        ' Metadata is carried over, so the clone can be evaluated without running ParseArguments
        ' again.
        sxNew.lFunctionMetadata = lFunctionMetadata

        Return sxNew
    End Function

    ''' <summary>
    ''' Paints at positions fixed by the last Layout. anchor is the origin that every child adds to
    ''' its own relative anchor. A handler paints instead unless it has set IgnoreOverride to ask
    ''' for this generic path, which prevents the handler and the node from calling each other
    ''' forever.
    ''' </summary>
    Friend Overrides Sub Draw(ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
        If (drawSpecial IsNot Nothing) AndAlso Not drawSpecial.IgnoreOverride Then
            drawSpecial.Draw(Me, g, anchor, pen)
        Else
            ' Generic form: name, then the parenthesised arguments. Any exponent has already been
            ' placed between them by Layout.
            BaseExpression.Draw(g, anchor, pen)
            lParentheticalExpression.Draw(g, anchor, pen)
            If DenominatorExpression IsNot Nothing Then
                DenominatorExpression.Draw(g, anchor, pen)

                ' The fraction bar lies fractionOffset above the node's baseline. It spans the
                ' full Width, which Measure set to the wider of numerator and denominator.
                Dim pt1 As New PointF(anchor.X + lRelativeAnchor.X, anchor.Y + lRelativeAnchor.Y - fractionOffset)
                Dim pt2 As New PointF(pt1.X + Width, pt1.Y)

                g.DrawLine(pen, pt1, pt2)
            End If
            If ExponentExpression IsNot Nothing Then
                ExponentExpression.Draw(g, anchor, pen)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Computes f(args), then raises the result to the exponent, then divides by the denominator.
    ''' For example, f = 3, exponent 2 and denominator 4 give 9 / 4 = 2.25. The first failing step
    ''' leaves its message in errorMessage and returns False.
    ''' </summary>
    Public Overrides Function Evaluate(ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
        Dim argIndex As Integer = 0
        Dim fInt As AtomFunction = BaseExpression.Atom

        ' FunctionManager does the actual function work, using the metadata and arguments that
        ' ParseArguments stored.
        If FunctionManager.Evaluate(Me, returnValue, errorMessage) Then
            If ExponentExpression IsNot Nothing Then
                Dim returnValueExponent As New GeneralValue

                If ExponentExpression.Evaluate(returnValueExponent, errorMessage) Then
                    ' returnValue is both the left operand and the result slot, so it is
                    ' overwritten in place with the power.
                    If Not GeneralValue.Operate(returnValue, OperatorTypeEnum.PowerOf, returnValueExponent, returnValue, errorMessage) Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
            ' The denominator is applied after the exponent, so an exponent never covers the
            ' denominator.
            If DenominatorExpression IsNot Nothing Then
                Dim returnValueDenominator As New GeneralValue

                If DenominatorExpression.Evaluate(returnValueDenominator, errorMessage) Then
                    ' The same in-place overwrite as for the power, now with division by the
                    ' denominator's value.
                    If Not GeneralValue.Operate(returnValue, OperatorTypeEnum.DividedBy, returnValueDenominator, returnValue, errorMessage) Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End If

        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Runs when the capsule reports a change. It marks the parent expression's evaluation as
    ''' stale.
    ''' </summary>
    Private Sub ExpressionSystemCapsule_Invalidated(ByVal sender As Object, ByVal e As EventArgs)
        MathExpression.InvalidateEvaluation(ParentExpression)

        ' The expression system is told that the evaluation is outdated only when this expression
        ' is a Persistent member. Other members are just invalidated locally.
        If ParentExpression.ExpressionSystem IsNot Nothing Then
            If ParentExpression.ExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent Then
                ParentExpression.ExpressionSystem.NotifyEvaluationOutdated(ParentExpression)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records cursorPosition as this node's anchor and places the children relative to it.
    ''' cursorPosition is the node's baseline point. The four cases cover each combination of
    ''' denominator and exponent.
    ''' </summary>
    Friend Overrides Sub Layout(ByVal g As Graphics, ByVal cursorPosition As PointF)
        If (drawSpecial IsNot Nothing) AndAlso Not drawSpecial.IgnoreOverride Then
            drawSpecial.Layout(Me, g, cursorPosition)
        Else
            Dim pt As PointF
            Dim sxBase As SubexpressionAtom = BaseExpression
            Dim sxDenom, sxExp As SubexpressionOperand
            Dim sxParen As SubexpressionParenthetical = lParentheticalExpression

            ' Draw and the fraction bar use this stored anchor, so it must be set even when a
            ' handler does the rest.
            lRelativeAnchor = cursorPosition

            sxExp = ExponentExpression
            sxDenom = DenominatorExpression

            Select Case True
                ' Plain f(x): the parenthetical starts right where the name ends, on the same
                ' baseline.
                Case (sxDenom Is Nothing) AndAlso (sxExp Is Nothing)
                    sxBase.Layout(g, cursorPosition)
                    sxParen.Layout(g, New PointF(cursorPosition.X + sxBase.Width, cursorPosition.Y))
                Case (sxDenom IsNot Nothing) AndAlso (sxExp Is Nothing)
                    ' pt is the height of the fraction bar: the baseline raised by fractionOffset.
                    pt = New PointF(cursorPosition.X, cursorPosition.Y - fractionOffset)

                    ' The numerator is centred in the full Width. For example, Width 40 and
                    ' numeratorWidth 30 shift it right by 5. Its baseline is raised by
                    ' numeratorDescent, so its lowest point rests on the bar.
                    sxBase.Layout(g, New PointF(pt.X + (Width - numeratorWidth) / 2, pt.Y - numeratorDescent))
                    sxParen.Layout(g, New PointF(pt.X + (Width - numeratorWidth) / 2 + sxBase.Width, pt.Y - numeratorDescent))
                    ' The denominator is centred on its own width. Its baseline sits one ascent
                    ' below the bar, so its top touches the bar.
                    sxDenom.Layout(g, New PointF(pt.X + (Width - sxDenom.Width) / 2, pt.Y + sxDenom.Ascent))
                Case (sxDenom Is Nothing) AndAlso (sxExp IsNot Nothing)
                    ' The exponent goes after the name and before the parentheses, giving the
                    ' f²(x) form. Handlers that use the base class layout put it after the
                    ' parentheses instead.
                    sxBase.Layout(g, cursorPosition)
                    ' GetExponentOffsetY gives how far the exponent's baseline is raised above the
                    ' base atom's baseline.
                    sxExp.Layout(g, New PointF(cursorPosition.X + sxBase.Width, cursorPosition.Y - SubexpressionCompound.GetExponentOffsetY(sxBase, sxExp)))
                    ' The parentheses start after both the name and the exponent, which matches
                    ' the widths that Measure added up.
                    sxParen.Layout(g, New PointF(cursorPosition.X + sxBase.Width + sxExp.Width, cursorPosition.Y))
                Case (sxDenom IsNot Nothing) AndAlso (sxExp IsNot Nothing)
                    ' Same raised bar line as the fraction-only case, with the exponent inserted
                    ' into the centred numerator.
                    pt = New PointF(cursorPosition.X, cursorPosition.Y - fractionOffset)

                    sxBase.Layout(g, New PointF(pt.X + (Width - numeratorWidth) / 2, pt.Y - numeratorDescent))
                    ' The exponent is raised by numeratorDescent plus its own offset, so it stays
                    ' attached to the name inside the lifted numerator.
                    sxExp.Layout(g, New PointF(pt.X + (Width - numeratorWidth) / 2 + sxBase.Width, pt.Y - numeratorDescent - SubexpressionCompound.GetExponentOffsetY(sxBase, sxExp)))
                    sxParen.Layout(g, New PointF(pt.X + (Width - numeratorWidth) / 2 + sxBase.Width + sxExp.Width, pt.Y - numeratorDescent))
                    sxDenom.Layout(g, New PointF(pt.X + (Width - sxDenom.Width) / 2, pt.Y + sxDenom.Ascent))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Sizes the node from its children. Measure must run before Layout and Draw, which read Width,
    ''' the numerator fields and fractionOffset from it.
    ''' </summary>
    Friend Overrides Sub Measure(ByVal g As Graphics)
        If (drawSpecial IsNot Nothing) AndAlso Not drawSpecial.IgnoreOverride Then
            drawSpecial.Measure(Me, g)
        Else
            Dim ascent As Single
            Dim fInt As AtomFunction = BaseExpression.Atom
            Dim fontBaseDescent As Single
            ' The Greek-context font at the current exponent level is used only to size
            ' fractionOffset.
            Dim fontSymbol As Font = lParentExpression.GetFont(lExponentLevel, FontContextEnum.Greek)

            BaseExpression.Measure(g)
            ' Size is reset from the base atom. Width is rebuilt from scratch on each call, so
            ' repeated measuring does not pile up width.
            lSize = BaseExpression.Size
            ascent = BaseExpression.Ascent
            fontBaseDescent = BaseExpression.Descent

            lParentheticalExpression.Measure(g)

            ' The width now covers name plus arguments. Ascent and descent take the larger of the
            ' two just below.
            Width += lParentheticalExpression.Width

            ' Tallest and deepest parts across name and arguments. A tall matrix argument
            ' therefore raises the whole node.
            ascent = Math.Max(ascent, lParentheticalExpression.Ascent)
            fontBaseDescent = Math.Max(fontBaseDescent, lParentheticalExpression.Descent)

            If ExponentExpression IsNot Nothing Then
                ExponentExpression.Measure(g)

                Width += ExponentExpression.Width

                ' The exponent's top is its raised baseline plus its own ascent. For example,
                ' offset 6 and exponent ascent 8 give 14, which wins over a base ascent of 12.
                ascent = Math.Max(ascent, SubexpressionCompound.GetExponentOffsetY(BaseExpression, ExponentExpression) + ExponentExpression.Ascent)
            End If

            ' Snapshot of the numerator taken before the denominator changes ascent and descent.
            ' Layout and Draw centre with these values.
            numeratorWidth = Width
            numeratorAscent = ascent
            numeratorHeight = ascent + fontBaseDescent

            ' With a denominator, the node becomes a stacked fraction whose baseline sits
            ' fractionOffset below the bar.
            If DenominatorExpression IsNot Nothing Then
                DenominatorExpression.Measure(g)
                ' The node is as wide as the wider of numerator and denominator. The bar spans
                ' this width.
                Width = Math.Max(DenominatorExpression.Width, Width)
                ' Bar offset is 30% of the symbol font's measured height. A height of 20 gives 6,
                ' so the bar sits 6 units above the baseline.
                fractionOffset = (TextRenderer.GetMeasuredHeight(fontSymbol)) * 0.3F
                ' New ascent is numeratorHeight plus the bar offset, measured from the baseline.
                ' For example, ascent 14, descent 5 and offset 6 give 25.
                ascent += numeratorDescent + fractionOffset
                ' The part of the denominator hanging below the baseline. Height 18 with offset 6
                ' gives 12, so the total height is 25 + 12 = 37 = 19 + 18.
                fontBaseDescent = DenominatorExpression.Height - fractionOffset
            End If

            ' Final ascent and height for the parent's layout. In the plain case these are just
            ' the numerator values.
            lAscent = ascent
            Height = ascent + fontBaseDescent
        End If
    End Sub

    ' * * *

    Private Sub New(ByVal expr As IExpression, ByVal baseExpression As SubexpressionAtom, ByVal impliedNegative As Boolean)
        ' Used only by CloneForEval. The parenthetical is left unassigned here, and the caller
        ' supplies it.
        MyBase.New(expr, baseExpression)
        lImpliedNegative = impliedNegative
    End Sub

    ''' <summary>
    ''' Wraps the parsed function atom and takes the parenthetical as given. The arguments stay
    ''' unsplit until ParseArguments runs.
    ''' </summary>
    Friend Sub New(ByVal expr As IExpression, ByVal atom As AtomFunction, ByVal sx As SubexpressionParenthetical)
        MyBase.New(expr, New SubexpressionAtom(expr, atom))

        lParentheticalExpression = sx
        ' The implied minus comes from the atom, so the negation flag of the text "-f(x)" moves
        ' onto this node.
        lImpliedNegative = atom.ImpliedNegative
    End Sub

    ' * * *

    Friend Shared Function ParseArguments(ByVal sxf As SubexpressionFunction, _
                                          ByRef reparseOnEval As Boolean, _
                                          ByVal localAtoms As List(Of Atom), _
                                          ByRef errorMessage As String) As Boolean
        ' Splits the node's argument text at comma operators into lFunctionArgs, resolves metadata
        ' and the draw handler, and sets up or removes the capsule. For example, "f(a+b, c)" holds
        ' a, +, b, comma, c and yields two arguments: one built from a + b and one from c. The
        ' argument count is always commas plus one, except that empty parentheses give zero.
        Dim fInt As AtomFunction
        Dim fMetadata As FunctionMetadata
        Dim op As AtomOperator
        Dim sxOp As SubexpressionOperator
        Dim sx As Subexpression
        Dim sxTransformed As Subexpression = Nothing
        Dim sxBuilding As SubexpressionParenthetical

        ' Cleared first, so parsing the same node again replaces the arguments instead of
        ' appending to them.
        sxf.lFunctionArgs.Clear()
        ' Empty parentheses give zero arguments and count as valid. Metadata is then looked up for
        ' a count of 0.
        If sxf.lParentheticalExpression.SubexpressionCount = 0 Then
            sxf.lArgsValid = True
        Else
            ' Collects the pieces of the argument currently being read until the next comma.
            sxBuilding = New SubexpressionParenthetical(sxf.ParentExpression, True, False)
            ' Stays False if the metadata lookup or argument validation below fails.
            sxf.lArgsValid = False

            ' Walks the raw items in order. Only top-level commas split arguments, because
            ' anything nested is a single item here.
            For Each sx In sxf.lParentheticalExpression
                ' Operators are checked for commas only and are added unpolished. Operands are
                ' polished one by one in the Else branch.
                If sx.SubexpressionType = SubexpressionTypeEnum.Operator Then
                    sxOp = DirectCast(sx, SubexpressionOperator)
                    op = sxOp.Atom

                    ' A comma closes the current argument. An empty slot, as in "f(,x)", still
                    ' yields an argument built from an empty parenthetical.
                    If op.OperatorType = OperatorTypeEnum.Comma Then
                        If sxBuilding.Polish(sxTransformed) Then
                            ' When polishing the collected pieces produces a replacement, that
                            ' replacement becomes the argument. DirectCast assumes it is an
                            ' operand and throws otherwise.
                            sxf.lFunctionArgs.Add(DirectCast(sxTransformed, SubexpressionOperand), False)
                        Else
                            sxf.lFunctionArgs.Add(sxBuilding, False)
                        End If

                        ' A fresh parenthetical starts the next argument, so the arguments share
                        ' no pieces.
                        sxBuilding = New SubexpressionParenthetical(sxf.ParentExpression, True, False)
                    Else
                        sxBuilding.AddSubexpression(sx)
                    End If
                Else
                    ' A transformed operand replaces the original inside the argument being built.
                    ' The untouched item is used when Polish reports no change.
                    If sx.Polish(sxTransformed) Then
                        sxBuilding.AddSubexpression(sxTransformed)
                    Else
                        sxBuilding.AddSubexpression(sx)
                    End If
                End If
            Next

            ' The text after the last comma, or the whole text when there is no comma, becomes the
            ' final argument.
            If sxBuilding.Polish(sxTransformed) Then
                sxf.lFunctionArgs.Add(DirectCast(sxTransformed, SubexpressionOperand), False)
            Else
                sxf.lFunctionArgs.Add(sxBuilding, False)
            End If
        End If

        ' The base atom names the function for the lookup below.
        fInt = sxf.BaseExpression.Atom

        ' A function defined by an expression gets its metadata from that expression, so no
        ' symbol-and-count check is made.
        If fInt.IsDefinedByExpression Then
            fMetadata = New FunctionMetadata(fInt.DefiningExpression)
        Else
            ' Lookup is by name and argument count, so the same symbol with a different number of
            ' arguments can resolve to a different entry or to none.
            fMetadata = FunctionManager.FunctionCollection.GetFunctionMetadata(fInt.Symbol, sxf.lFunctionArgs.Count)

            ' When no entry matches, the message names the symbol and the count. For two arguments
            ' it reads "... not found for (2) arguments."
            If fMetadata Is Nothing Then
                errorMessage = "Function '" + fInt.Symbol + "' not found for (" + sxf.lFunctionArgs.Count.ToString + ") arguments."
                Return False
            End If
        End If

        ' Metadata is stored before validation, so a node that fails ValidateArgs still keeps it.
        sxf.lFunctionMetadata = fMetadata

        ' The handler may be Nothing, in which case generic rendering is used.
        sxf.drawSpecial = FunctionMetadata.GetDrawSpecialHandler(sxf.lFunctionMetadata)

        ' Only Subexpression and Custom functions depend on other definitions, and only they get a
        ' capsule that can report invalidation.
        If (fMetadata.FunctionType = FunctionTypeEnum.Subexpression) OrElse (fMetadata.FunctionType = FunctionTypeEnum.Custom) Then
            ' The event is attached only when the capsule is created, so parsing again never
            ' attaches the handler a second time.
            If sxf.expressionSystemCapsule Is Nothing Then
                sxf.expressionSystemCapsule = New ExpressionSystemCapsule(sxf.ParentExpression)
                AddHandler sxf.expressionSystemCapsule.Invalidated, AddressOf sxf.ExpressionSystemCapsule_Invalidated
            Else
                ' An existing capsule is reused and emptied before validation refills it.
                sxf.expressionSystemCapsule.Clear()
            End If

            ' ValidateArgs may set reparseOnEval and may use localAtoms. Its error message is
            ' returned unchanged.
            If Not FunctionManager.ValidateArgs(fMetadata, sxf, reparseOnEval, localAtoms, errorMessage) Then
                Return False
            End If

        Else
            ' Other function types drop a capsule left from an earlier parse, detaching the
            ' handler before the reference is released.
            If sxf.expressionSystemCapsule IsNot Nothing Then
                RemoveHandler sxf.expressionSystemCapsule.Invalidated, AddressOf sxf.ExpressionSystemCapsule_Invalidated
                sxf.expressionSystemCapsule.Clear()
                sxf.expressionSystemCapsule = Nothing
            End If
        End If

        ' Reached only after every check has passed.
        sxf.lArgsValid = True

        Return True
    End Function

    ' * * *

    Protected Friend Overrides Function Polish(ByRef transformedSubexpression As Subexpression) As Boolean
        ' Polishes the argument items, denominator and exponent in place. It always returns False,
        ' so the function node itself is never replaced by its parent.
        Dim sxTemp As Subexpression

        ' The transformed results of the argument items are thrown away. Only changes that Polish
        ' makes inside each item take effect here.
        For Each sx As Subexpression In lParentheticalExpression
            sxTemp = Nothing
            sx.Polish(sxTemp)
        Next

        Dim sxOperand As SubexpressionOperand

        sxOperand = Nothing

        ' The denominator is replaced repeatedly while Polish keeps reporting a transformation,
        ' until it settles.
        If DenominatorExpression IsNot Nothing Then
            While DenominatorExpression.Polish(sxOperand)
                DenominatorExpression = sxOperand
            End While
        End If

        ' Same repeated replacement for the exponent.
        If ExponentExpression IsNot Nothing Then
            While ExponentExpression.Polish(sxOperand)
                ExponentExpression = sxOperand
            End While
        End If

        Return False
    End Function
    ''' <summary>
    ''' Diagnostic text of the form "sxF(" + atom + optional "neg" + " " + parenthetical + ")".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim fInt As AtomFunction = BaseExpression.Atom
        Dim result As String

        result = "sxF(" + fInt.ToString

        If lImpliedNegative Then result += "neg"
        result += " " + lParentheticalExpression.ToString + ")"

        Return result
    End Function

    ' * * *

    Friend MustInherit Class DrawSpecialHandler

        ''' <summary>
        ''' True only while a handler calls back into the node's own Measure, Layout or Draw. That
        ''' makes the node take its generic path instead of entering the handler again.
        ''' </summary>
        Protected lIgnoreOverride As Boolean
        ''' <summary>
        ''' Width of a leading "-", set by a subclass's Measure and read by its Layout and Draw.
        ''' Some subclasses set it to 0 when there is no implied minus, and others always store the
        ''' measured width.
        ''' </summary>
        Protected negWidth As Single

        ''' <summary>
        ''' Paints the node at positions set by the last Layout. Subclass fields filled in Measure
        ''' are read here, so Measure must come first.
        ''' </summary>
        Protected Friend MustOverride Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)

        ''' <summary>
        ''' Must set the node's Width, ascent, height and numerator fields the same way the generic
        ''' Measure does, because Layout and the fraction code read them.
        ''' </summary>
        Protected Friend MustOverride Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)

        ''' <summary>
        ''' Checked by the node before it delegates. While it is True, the node does its generic
        ''' work.
        ''' </summary>
        Public ReadOnly Property IgnoreOverride() As Boolean
            Get
                Return lIgnoreOverride
            End Get
        End Property

        ''' <summary>
        ''' Default layout puts any exponent after the closing parenthesis, giving f(x)².
        ''' </summary>
        Protected Friend Overridable Sub Layout(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal cursorPosition As PointF)
            Layout(sxf, g, cursorPosition, True)
        End Sub

        ''' <summary>
        ''' With an exponent and exponentAfterParen set, lays out name, parentheses and exponent in
        ''' that order. In every other case it falls back to the node's generic layout, which puts
        ''' the exponent before the parentheses.
        ''' </summary>
        Protected Sub Layout(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal cursorPosition As PointF, ByVal exponentAfterParen As Boolean)
            ' Without an exponent, the generic layout already gives the right positions, so the
            ' Else branch handles it.
            If (sxf.ExponentExpression IsNot Nothing) AndAlso exponentAfterParen Then
                sxf.lRelativeAnchor = cursorPosition

                Dim sxBase As SubexpressionAtom = sxf.BaseExpression
                Dim sxDenom, sxExp As SubexpressionOperand
                Dim sxParen As SubexpressionParenthetical = sxf.lParentheticalExpression
                Dim pt As PointF

                sxExp = sxf.ExponentExpression
                sxDenom = sxf.DenominatorExpression

                Select Case True
                    ' No fraction: the exponent goes to the right of the parentheses, raised by
                    ' the usual offset from the base atom.
                    Case sxDenom Is Nothing
                        sxBase.Layout(g, cursorPosition)
                        sxParen.Layout(g, New PointF(cursorPosition.X + sxBase.Width, cursorPosition.Y))
                        ' X is base width plus parenthetical width, so the exponent starts where
                        ' the arguments end.
                        sxExp.Layout(g, New PointF(cursorPosition.X + sxBase.Width + sxParen.Width, cursorPosition.Y - SubexpressionCompound.GetExponentOffsetY(sxBase, sxExp)))
                    Case sxDenom IsNot Nothing
                        ' Fraction case: the numerator row is centred over Width and lifted to
                        ' rest on the bar, as in the generic layout.
                        pt = New PointF(cursorPosition.X, cursorPosition.Y - sxf.fractionOffset)

                        ' Shift (Width - numeratorWidth) / 2 centres the numerator. Lifting by
                        ' numeratorDescent puts its lowest point on the bar.
                        sxBase.Layout(g, New PointF(pt.X + (sxf.Width - sxf.numeratorWidth) / 2, pt.Y - sxf.numeratorDescent))
                        sxParen.Layout(g, New PointF(pt.X + (sxf.Width - sxf.numeratorWidth) / 2 + sxBase.Width, pt.Y - sxf.numeratorDescent))
                        ' The exponent is lifted by numeratorDescent plus its offset, so it stays
                        ' level with the name inside the numerator.
                        sxExp.Layout(g, New PointF(pt.X + (sxf.Width - sxf.numeratorWidth) / 2 + sxBase.Width + sxParen.Width, pt.Y - sxf.numeratorDescent - SubexpressionCompound.GetExponentOffsetY(sxBase, sxExp)))
                        ' The denominator's top meets the bar and it is centred on its own width.
                        sxDenom.Layout(g, New PointF(pt.X + (sxf.Width - sxDenom.Width) / 2, pt.Y + sxDenom.Ascent))
                End Select
            Else
                ' The flag is held only for the duration of the call back into the node.
                lIgnoreOverride = True
                sxf.Layout(g, cursorPosition)
                lIgnoreOverride = False
            End If
        End Sub
    End Class

    ' * * *

    Friend Class Draw_abs
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Absolute value is drawn as bars around the arguments. Measure turned the parentheses
        ''' into bars and shrank the name to the width of an optional minus, so no function name
        ''' appears.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            Dim fInt As AtomFunction = sxf.BaseExpression.Atom
            Dim fontSymbol As Font
            Dim pt As PointF

            ' The minus sits at the base anchor. The point is moved up by the font's top baseline
            ' offset, so the "-" lines up with the arguments' baseline.
            If fInt.ImpliedNegative Then
                fontSymbol = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X
                pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Top)

                g.DrawString("-", fontSymbol, pen.Brush, pt, MathExpression.StringFormat)

                pt.X += negWidth
            End If

            ' The parenthetical was positioned by the base class Layout, with any exponent after
            ' the bars.
            sxf.lParentheticalExpression.Draw(g, anchor, pen)

            ' Fraction bar and exponent are drawn the same way as in the generic Draw.
            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Draw(g, anchor, pen)

                Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                g.DrawLine(pen, pt1, pt2)
            End If
            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Draw(g, anchor, pen)
            End If
        End Sub

        ''' <summary>
        ''' Sizes the bars form: the base atom keeps its measured height and ascent but is given
        ''' only the minus width. The arguments start at the base anchor when there is no minus.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            sxf.BaseExpression.Measure(g)

            Dim ascent As Single
            Dim fInt As AtomFunction
            Dim fontBaseDescent As Single
            ' Greek-context font at the node's exponent level. It is used for the minus and the
            ' bar offset.
            Dim fontSymbol As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
            Dim size0 As Single

            fInt = sxf.BaseExpression.Atom

            ' Measured every time, so Draw always has the minus width even though it uses it only
            ' for negated calls.
            negWidth = g.MeasureString("-", fontSymbol, 0, MathExpression.StringFormat).Width

            ' size0 stays 0 without an implied minus, so the name takes no horizontal space.
            If fInt.ImpliedNegative Then
                size0 += negWidth
            End If

            ' The base atom's width is overwritten, so the name's text is no longer accounted for
            ' by its layout.
            sxf.BaseExpression.Width = size0
            ' Node size starts from the reduced base size. Width then grows by the parenthetical
            ' and exponent.
            sxf.lSize = sxf.BaseExpression.Size
            ascent = sxf.BaseExpression.Ascent
            fontBaseDescent = sxf.BaseExpression.Descent

            ' The shared parenthetical is switched to bars on every Measure. This change stays on
            ' the node for later rendering.
            sxf.lParentheticalExpression.ParenType = ParenTypeEnum.Bar
            sxf.lParentheticalExpression.Measure(g)

            ' After this, Width is the minus width plus the barred arguments.
            sxf.Width += sxf.lParentheticalExpression.Width

            ascent = Math.Max(ascent, sxf.lParentheticalExpression.Ascent)
            fontBaseDescent = Math.Max(fontBaseDescent, sxf.lParentheticalExpression.Descent)

            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Measure(g)

                sxf.Width += sxf.ExponentExpression.Width

                ascent = Math.Max(ascent, SubexpressionCompound.GetExponentOffsetY(sxf.BaseExpression, sxf.ExponentExpression) + sxf.ExponentExpression.Ascent)
            End If

            ' The numerator snapshot works as in the generic Measure, so fractions and exponents
            ' behave the same for abs.
            sxf.numeratorWidth = sxf.Width
            sxf.numeratorAscent = ascent
            sxf.numeratorHeight = ascent + fontBaseDescent

            ' A denominator stacks under the bars with the same 30% bar offset.
            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Measure(g)
                sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontSymbol)) * 0.3F
                ascent += sxf.numeratorDescent + sxf.fractionOffset
                fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
            End If

            sxf.lAscent = ascent
            sxf.Height = ascent + fontBaseDescent
        End Sub
    End Class

    ' * * *

    Friend Class Draw_angle
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Glyph drawn in the Greek-context font in place of the function name. Measure and Draw
        ''' both use it, so the measured width and the painted text agree.
        ''' </summary>
        Friend Shared angleChar As Char = Convert.ToChar(208)

        ''' <summary>
        ''' Draws the angle glyph, optionally preceded by "-", followed by the arguments, fraction
        ''' bar and exponent. Positions come from the base class Layout.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            Dim fInt As AtomFunction = sxf.BaseExpression.Atom
            Dim fontGreek As Font
            Dim pt As PointF
            Dim s As String

            ' Same string as in Measure, so the painted width matches the measured base width.
            s = angleChar

            If fInt.ImpliedNegative Then
                s = "-" + angleChar
            End If

            fontGreek = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
            ' Starts at the base anchor and moves to the top of the base atom by subtracting its
            ' measured ascent.
            pt = anchor

            pt.X += sxf.BaseExpression.RelativeAnchor.X
            ' Moving up by the base ascent converts the baseline position to the top of the name
            ' area for DrawString.
            pt.Y += (sxf.BaseExpression.RelativeAnchor.Y - sxf.BaseExpression.Ascent)

            g.DrawString(s, fontGreek, pen.Brush, pt, MathExpression.StringFormat)

            ' The arguments keep their normal parentheses. Only the name is replaced.
            sxf.lParentheticalExpression.Draw(g, anchor, pen)

            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Draw(g, anchor, pen)

                Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                g.DrawLine(pen, pt1, pt2)
            End If
            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Draw(g, anchor, pen)
            End If
        End Sub

        ''' <summary>
        ''' Replaces the name's width with the glyph string's width and then follows the generic
        ''' sizing.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            sxf.BaseExpression.Measure(g)

            Dim ascent As Single
            Dim fInt As AtomFunction
            Dim fontBaseDescent As Single
            ' The glyph is measured in this font. The fraction offset also uses it.
            Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
            Dim s As String

            fInt = sxf.BaseExpression.Atom

            ' A negated call measures "-" and the glyph together, matching the string drawn in
            ' Draw.
            s = angleChar
            If fInt.ImpliedNegative Then
                s = "-" + angleChar
            End If

            ' Only the width is replaced. Height and ascent stay those of the measured base atom.
            sxf.BaseExpression.Width = (g.MeasureString(s, fontGreek, 0, MathExpression.StringFormat)).Width

            ' Width is reset to the glyph width. The parentheses and exponent are added on top of
            ' it.
            sxf.lSize = sxf.BaseExpression.Size
            ascent = sxf.BaseExpression.Ascent
            fontBaseDescent = sxf.BaseExpression.Descent

            ' The parenthetical keeps its own type. This handler does not change it.
            sxf.lParentheticalExpression.Measure(g)

            sxf.Width += sxf.lParentheticalExpression.Width

            ascent = Math.Max(ascent, sxf.lParentheticalExpression.Ascent)
            fontBaseDescent = Math.Max(fontBaseDescent, sxf.lParentheticalExpression.Descent)

            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Measure(g)

                sxf.Width += sxf.ExponentExpression.Width

                ascent = Math.Max(ascent, SubexpressionCompound.GetExponentOffsetY(sxf.BaseExpression, sxf.ExponentExpression) + sxf.ExponentExpression.Ascent)
            End If

            sxf.numeratorWidth = sxf.Width
            sxf.numeratorAscent = ascent
            sxf.numeratorHeight = ascent + fontBaseDescent

            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Measure(g)
                sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontGreek)) * 0.3F
                ascent += sxf.numeratorDescent + sxf.fractionOffset
                fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
            End If

            sxf.lAscent = ascent
            sxf.Height = ascent + fontBaseDescent
        End Sub
    End Class

    ' * * *

    Friend Class Draw_choose_permute
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Letter drawn between the two arguments, set by the constructor to "P" or "C".
        ''' </summary>
        Private bigChar As Char
        ''' <summary>
        ''' Width of bigChar in the italic default font. It is used both to size the node and to
        ''' space the right argument.
        ''' </summary>
        Private charWidth As Single
        ''' <summary>
        ''' Width of one parenthesis. It is set only when an exponent is present, because only then
        ''' is the whole form wrapped in parentheses.
        ''' </summary>
        Private paren_Width As Single
        ''' <summary>
        ''' First argument shown before the letter. It is assigned in Measure, so Layout and Draw
        ''' depend on the last Measure.
        ''' </summary>
        Private sxLeft As Subexpression
        ''' <summary>
        ''' Second argument shown after the letter.
        ''' </summary>
        Private sxRight As Subexpression

        ''' <summary>
        ''' With exactly two arguments, draws left argument, letter, right argument, wrapping them
        ''' in parentheses when an exponent is attached. Any other count falls back to the generic
        ''' form.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            ' The same count test appears in Measure and Layout, so all three agree on which form
            ' is used.
            If sxf.lFunctionArgs.Count = 2 Then
                Dim fInt As AtomFunction = sxf.BaseExpression.Atom
                Dim fontSymbol As Font
                Dim offset As Single
                Dim pt As PointF

                ' The start point is the base anchor on the baseline. The letter position is built
                ' from here.
                pt = New PointF(anchor.X + sxf.BaseExpression.RelativeAnchor.X, anchor.Y + sxf.BaseExpression.RelativeAnchor.Y)

                ' With an exponent, the form is wrapped in parentheses, so everything inside moves
                ' right by one parenthesis.
                If sxf.ExponentExpression IsNot Nothing Then
                    pt.X += paren_Width
                End If

                ' The minus is drawn raised to the top of the font, then the point steps past it
                ' and returns to the baseline.
                If fInt.ImpliedNegative Then
                    fontSymbol = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                    offset = TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Top)
                    pt.Y -= offset

                    g.DrawString("-", fontSymbol, pen.Brush, pt, MathExpression.StringFormat)

                    pt.X += negWidth
                    pt.Y += offset
                End If

                ' The letter uses the italic default font, not the Greek one used for the minus.
                fontSymbol = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Default Or FontContextEnum.Italic)
                offset = TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Top)
                ' The letter sits just after the left argument, whose width was measured at the
                ' raised exponent level.
                pt.X += sxLeft.Width
                pt.Y -= offset

                ' pt.Y was moved up by this font's top offset, so the letter's baseline lands on
                ' the node's baseline.
                g.DrawString(bigChar, fontSymbol, pen.Brush, pt, MathExpression.StringFormat)

                ' Both arguments paint at the positions that Layout gave them.
                sxLeft.Draw(g, anchor, pen)
                sxRight.Draw(g, anchor, pen)

                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Draw(g, anchor, pen)

                    Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                    Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                    g.DrawLine(pen, pt1, pt2)
                End If
                ' With an exponent, parentheses are drawn around the base area, whose width
                ' Measure had widened by two parentheses.
                If sxf.ExponentExpression IsNot Nothing Then
                    sxf.ExponentExpression.Draw(g, anchor, pen)

                    pt = New PointF(anchor.X + sxf.BaseExpression.RelativeAnchor.X, anchor.Y + sxf.BaseExpression.RelativeAnchor.Y)
                    ' The parentheses enclose the base atom's width, height and ascent, which
                    ' Measure set to cover the letter and both arguments.
                    SubexpressionParenthetical.DrawParens(sxf.lParentExpression, sxf.lExponentLevel, sxf.BaseExpression.Width, sxf.BaseExpression.Height, sxf.BaseExpression.Ascent, g, pt, pen, False, ParenTypeEnum.Parenthesis)
                End If
            Else
                ' Generic fallback for argument counts other than two.
                lIgnoreOverride = True
                sxf.Draw(g, anchor, pen)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Lays out the frame through the base class (exponent after the parentheses), then places
        ''' the two small arguments around the letter.
        ''' </summary>
        Protected Friend Overrides Sub Layout(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal cursorPosition As PointF)
            If sxf.lFunctionArgs.Count = 2 Then
                ' This fixes the node anchor, base, parenthetical and exponent positions before
                ' the arguments are placed.
                Layout(sxf, g, cursorPosition, True)

                Dim fontSymbol As Font

                fontSymbol = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Default Or FontContextEnum.Italic)

                ' The left argument starts after the opening parenthesis and the minus.
                ' paren_Width keeps its last measured value.
                cursorPosition.X += paren_Width + negWidth
                ' Arguments drop below the baseline by the italic font's bottom offset, so they
                ' sit low beside the letter.
                cursorPosition.Y += TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Bottom)
                sxLeft.Layout(g, cursorPosition)
                ' The right argument starts after the left argument and the letter. For example,
                ' left width 6 and letter 10 give X + 16.
                cursorPosition.X += (sxLeft.Width + charWidth)
                sxRight.Layout(g, cursorPosition)
            Else
                ' Generic layout for other argument counts.
                lIgnoreOverride = True
                sxf.Layout(g, cursorPosition)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' With two arguments, sizes the letter form. Base width is left + letter + right + minus.
        ''' For example, 6 + 10 + 6 + 0 = 22.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            If sxf.lFunctionArgs.Count = 2 Then
                Dim ascent As Single
                Dim fInt As AtomFunction
                Dim fontBaseDescent As Single
                Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                Dim fontSymbol As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Default Or FontContextEnum.Italic)
                Dim size0 As Single

                fInt = sxf.BaseExpression.Atom

                ' The argument nodes are stored so Layout and Draw can reach them without indexing
                ' again.
                sxLeft = sxf.lFunctionArgs(0)
                ' Both arguments move two exponent levels up. The change persists on the argument
                ' nodes themselves.
                sxLeft.ExponentLevel = sxf.lExponentLevel + 2

                sxRight = sxf.lFunctionArgs(1)
                sxRight.ExponentLevel = sxf.lExponentLevel + 2

                ' Both arguments are measured at their new level before their widths are summed.
                sxLeft.Measure(g)
                sxRight.Measure(g)

                ' size0 accumulates the horizontal run: left argument, then letter, then right
                ' argument.
                size0 += sxLeft.Width

                ' Measured in the italic default font, the same font Draw uses for the letter.
                charWidth = g.MeasureString(bigChar, fontSymbol, 0, MathExpression.StringFormat).Width
                size0 += charWidth

                size0 += sxRight.Width

                ' negWidth is set to 0 without a minus, because Layout adds it unconditionally.
                If fInt.ImpliedNegative Then
                    negWidth = (g.MeasureString("-", fontGreek, 0, MathExpression.StringFormat)).Width
                Else
                    negWidth = 0
                End If

                size0 += negWidth

                ' The baseline for the "expandable" text element is the same as the
                ' top of the expression.
                ascent = TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Top)
                ' Descent covers the font's own descent plus the deeper of the two lowered
                ' arguments.
                fontBaseDescent = TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Bottom) + Math.Max(sxLeft.Descent, sxRight.Descent)

                ' The base atom stands in for the whole letter form. Its ascent, width and height
                ' are set by hand rather than taken from the name.
                sxf.BaseExpression.Ascent = ascent
                sxf.BaseExpression.Width = size0
                sxf.BaseExpression.Height = ascent + fontBaseDescent
                sxf.lSize = sxf.BaseExpression.Size

                ' The parenthetical gets zero width but full height. The generic parts then add no
                ' width for it, and the exponent offset sees the right height.
                sxf.lParentheticalExpression.Ascent = ascent
                sxf.lParentheticalExpression.Width = 0
                sxf.lParentheticalExpression.Height = ascent + fontBaseDescent

                ' An exponent forces parentheses around the letter form.
                If sxf.ExponentExpression IsNot Nothing Then
                    ' Measured once, then doubled for the opening and closing parentheses.
                    paren_Width = SubexpressionParenthetical.MeasureLeftParenWidth(sxf, g, False, ParenTypeEnum.Parenthesis)

                    ' Both the base area and the node width include the parentheses. Draw uses the
                    ' base width to size them.
                    sxf.BaseExpression.Width += (paren_Width * 2)

                    sxf.Width += (paren_Width * 2)

                    sxf.ExponentExpression.Measure(g)

                    ' The exponent offset is computed against the widened base.
                    ascent = Math.Max(ascent, SubexpressionCompound.GetExponentOffsetY(sxf.BaseExpression, sxf.ExponentExpression) + sxf.ExponentExpression.Ascent)

                    sxf.Width += sxf.ExponentExpression.Width
                End If

                ' The numerator snapshot is taken after the exponent, as in the generic Measure.
                sxf.numeratorWidth = sxf.Width
                sxf.numeratorAscent = ascent
                sxf.numeratorHeight = ascent + fontBaseDescent

                ' Fraction stacking uses the Greek font's height for the 30% bar offset.
                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Measure(g)
                    sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                    sxf.fractionOffset = TextRenderer.GetMeasuredHeight(fontGreek) * 0.3F
                    ascent += sxf.numeratorDescent + sxf.fractionOffset
                    fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
                End If

                sxf.lAscent = ascent
                sxf.Height = ascent + fontBaseDescent
            Else
                lIgnoreOverride = True
                sxf.Measure(g)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' asPermute True gives "P"; False gives "C".
        ''' </summary>
        Public Sub New(ByVal asPermute As Boolean)
            If asPermute Then
                bigChar = "P"c
            Else
                bigChar = "C"c
            End If
        End Sub
    End Class

    ' * * *

    Friend Class Draw_cross_dot
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' True draws a dot operator between the arguments; False draws a cross.
        ''' </summary>
        Private asDot As Boolean

        ''' <summary>
        ''' With two arguments, draws the rebuilt parenthetical "a op b" plus any minus, fraction
        ''' bar and exponent. Other counts use the generic form.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            ' Same two-argument test as in Measure, which rebuilt the parenthetical.
            If sxf.lFunctionArgs.Count = 2 Then
                Dim fInt As AtomFunction = sxf.BaseExpression.Atom
                Dim pt As PointF
                Dim fontGreek As Font

                ' The minus is drawn at the base anchor.
                If fInt.ImpliedNegative Then
                    fontGreek = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                    pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X
                    pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - TextRenderer.GetBaselineOffset(fontGreek, g, TextRenderer.OffsetReferenceEnum.Top)

                    g.DrawString("-", fontGreek, pen.Brush, pt, MathExpression.StringFormat)

                    pt.X += negWidth
                End If

                ' The parenthetical now holds arg0, operator, arg1, as Measure rebuilt it. The
                ' original comma text is no longer in it.
                sxf.lParentheticalExpression.Draw(g, anchor, pen)

                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Draw(g, anchor, pen)

                    Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                    Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                    g.DrawLine(pen, pt1, pt2)
                End If
                If sxf.ExponentExpression IsNot Nothing Then
                    sxf.ExponentExpression.Draw(g, anchor, pen)
                End If
            Else
                ' Generic fallback when the count is not two.
                lIgnoreOverride = True
                sxf.Draw(g, anchor, pen)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Rewrites the node's parenthetical into the infix form "a · b" or "a × b" and hides the
        ''' name by giving the base zero width.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            If sxf.lFunctionArgs.Count = 2 Then
                ' The base is measured for height and ascent, then its width is zeroed, so only
                ' the operator form is visible.
                sxf.BaseExpression.Measure(g)
                sxf.BaseExpression.Width = 0

                Dim ascent As Single
                Dim fInt As AtomFunction = sxf.BaseExpression.Atom
                Dim fontBaseDescent As Single
                Dim opType As OperatorTypeEnum

                ' The operator type comes from the constructor flag.
                If asDot Then
                    opType = OperatorTypeEnum.Dot
                Else
                    opType = OperatorTypeEnum.Cross
                End If

                ' The parenthetical is emptied on every Measure, so measuring again rebuilds it
                ' instead of appending. This replaces the original argument text for good.
                sxf.lParentheticalExpression.ClearSubexpressions()

                ' Parentheses are shown only when an exponent needs them; otherwise the product
                ' stands bare.
                If sxf.ExponentExpression Is Nothing Then
                    SubexpressionParenthetical.MakeImplicit(sxf.lParentheticalExpression)
                Else
                    SubexpressionParenthetical.MakeExplicit(sxf.lParentheticalExpression)
                End If

                ' The argument nodes themselves are reinserted, so the argument list and the
                ' parenthetical share them.
                sxf.lParentheticalExpression.AddSubexpression(sxf.lFunctionArgs(0))
                ' The operator is wrapped as an atom, not an operator subexpression.
                sxf.lParentheticalExpression.AddSubexpression(New SubexpressionAtom(sxf.lParentExpression, New AtomOperator(sxf.lParentExpression, opType)))
                sxf.lParentheticalExpression.AddSubexpression(sxf.lFunctionArgs(1))

                ' Measured after rebuilding, so the width reflects the infix form.
                sxf.lParentheticalExpression.Measure(g)

                ' Width is assigned rather than added. It is the parenthetical alone, because the
                ' base width is zero.
                sxf.Width = sxf.lParentheticalExpression.Width

                ascent = sxf.lParentheticalExpression.Ascent
                fontBaseDescent = sxf.lParentheticalExpression.Descent

                If sxf.ExponentExpression IsNot Nothing Then
                    sxf.ExponentExpression.Measure(g)

                    sxf.Width += sxf.ExponentExpression.Width

                    ' The exponent's baseline is raised by 30% of the current ascent. Ascent 20
                    ' and exponent ascent 8 give max(20, 6 + 8) = 20.
                    ascent = Math.Max(ascent, 0.3F * ascent + sxf.ExponentExpression.Ascent)
                End If

                ' Numerator snapshot for fraction centring, as in the other handlers.
                sxf.numeratorWidth = sxf.Width
                sxf.numeratorAscent = ascent
                sxf.numeratorHeight = ascent + fontBaseDescent

                ' The denominator uses the Greek font for its bar offset, fetched only when
                ' needed.
                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Measure(g)

                    sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)

                    Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)

                    sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontGreek)) * 0.3F
                    ascent += sxf.numeratorDescent + sxf.fractionOffset
                    fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
                End If

                sxf.lAscent = ascent
                sxf.Height = ascent + fontBaseDescent
            Else
                lIgnoreOverride = True
                sxf.Measure(g)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Stores the operator choice for Measure.
        ''' </summary>
        Public Sub New(ByVal asDot As Boolean)
            Me.asDot = asDot
        End Sub
    End Class

    ' * * *

    Friend Class Draw_cuberoot
        Inherits Draw_sqrt

        ''' <summary>
        ''' Draws the square-root sign through Draw_sqrt, then writes a small "3" in the notch of
        ''' the radical.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            ' The radical and arguments are painted first, so the index is painted over them.
            MyBase.Draw(sxf, g, anchor, pen)

            Dim fInt As AtomFunction = sxf.BaseExpression.Atom
            ' The index uses the default font two exponent levels up.
            Dim fontSymbol As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel + 2, FontContextEnum.Default)
            Dim pt As PointF

            pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X
            ' The index sits at the numerator's top, lifted by half of the small font's bottom
            ' offset so it clears the radical stroke.
            pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - sxf.numeratorAscent - (0.5 * TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Bottom))

            ' With an implied minus, the index moves right past the minus that Draw_sqrt painted.
            If fInt.ImpliedNegative Then
                Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)

                pt.X += negWidth
            End If

            ' Only the digit is added. Measure is inherited unchanged from Draw_sqrt.
            g.DrawString("3", fontSymbol, pen.Brush, pt, MathExpression.StringFormat)
        End Sub
    End Class

    ' * * *

    Friend Class Draw_determinant_magnitude
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Draws determinant or magnitude bars. Depending on Measure's choice, the bars belong
        ''' either to an array argument or to the node's own parenthetical.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            Dim fInt As AtomFunction = sxf.BaseExpression.Atom
            Dim fontGreek As Font
            Dim pt As PointF

            If fInt.ImpliedNegative Then
                fontGreek = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X
                pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - TextRenderer.GetBaselineOffset(fontGreek, g, TextRenderer.OffsetReferenceEnum.Top)

                g.DrawString("-", fontGreek, pen.Brush, pt, MathExpression.StringFormat)

                pt.X += negWidth
            End If

            ' The parenthetical draws either its own bars or, when implicit, the array inside it
            ' with that array's bars.
            sxf.lParentheticalExpression.Draw(g, anchor, pen)

            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Draw(g, anchor, pen)

                Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                g.DrawLine(pen, pt1, pt2)
            End If
            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Draw(g, anchor, pen)
            End If
        End Sub

        ''' <summary>
        ''' Hides the name and chooses where the bars go. The first argument must exist, because it
        ''' is indexed directly.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            sxf.BaseExpression.Measure(g)

            Dim ascent As Single
            Dim fInt As AtomFunction
            Dim fontBaseDescent As Single
            Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
            Dim size0 As Single

            fInt = sxf.BaseExpression.Atom

            ' The minus width is always measured, and base width includes it only for negated
            ' calls.
            negWidth = (g.MeasureString("-", fontGreek, 0, MathExpression.StringFormat)).Width
            If fInt.ImpliedNegative Then
                size0 += negWidth
            End If
            ' The base keeps its measured height but takes only the minus width, so no name is
            ' shown.
            sxf.BaseExpression.Width = size0
            sxf.lSize = sxf.BaseExpression.Size
            ascent = sxf.BaseExpression.Ascent
            fontBaseDescent = sxf.BaseExpression.Descent

            ' An array argument takes the bars itself, so the node's own parentheses are dropped
            ' to avoid a second pair.
            If sxf.lFunctionArgs(0).SubexpressionType = SubexpressionTypeEnum.Array Then
                ' The array is handled through its SubexpressionParenthetical form here, then as
                ' SubexpressionArray for the paren type.
                SubexpressionParenthetical.MakeExplicit(DirectCast(sxf.lFunctionArgs(0), SubexpressionParenthetical))
                SubexpressionParenthetical.MakeImplicit(sxf.lParentheticalExpression)
                ' Bar type set on the array makes it render as |matrix|.
                DirectCast(sxf.lFunctionArgs(0), SubexpressionArray).ParenType = ParenTypeEnum.Bar
            Else
                ' A non-array argument is wrapped by the node's parenthetical, shown explicitly
                ' with bars, giving |v|.
                SubexpressionParenthetical.MakeExplicit(sxf.lParentheticalExpression)
                sxf.lParentheticalExpression.ParenType = ParenTypeEnum.Bar
            End If

            ' Measured after the paren choice, so the width includes whichever bars are shown.
            sxf.lParentheticalExpression.Measure(g)

            sxf.Width += sxf.lParentheticalExpression.Width

            ascent = Math.Max(ascent, sxf.lParentheticalExpression.Ascent)
            fontBaseDescent = Math.Max(fontBaseDescent, sxf.lParentheticalExpression.Descent)

            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Measure(g)

                sxf.Width += sxf.ExponentExpression.Width

                ' The exponent is raised by 30% of the ascent, as in the cross/dot form, instead
                ' of using GetExponentOffsetY.
                ascent = Math.Max(ascent, 0.3F * ascent + sxf.ExponentExpression.Ascent)
            End If

            sxf.numeratorWidth = sxf.Width
            sxf.numeratorAscent = ascent
            sxf.numeratorHeight = ascent + fontBaseDescent

            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Measure(g)
                sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontGreek)) * 0.3F
                ascent += sxf.numeratorDescent + sxf.fractionOffset
                fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
            End If

            sxf.lAscent = ascent
            sxf.Height = ascent + fontBaseDescent
        End Sub
    End Class

    ' * * *

    Friend Class Draw_factorial
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' With one argument, draws minus, argument and "!", with any fraction bar and exponent.
        ''' Other counts use the generic form.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            ' The same single-argument test as Measure.
            If sxf.lFunctionArgs.Count = 1 Then
                Dim fInt As AtomFunction = sxf.BaseExpression.Atom
                Dim fontSymbol As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                Dim pt As PointF

                ' Start point on the base anchor, converted to the text position by the font's top
                ' offset.
                pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X
                pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Top)

                ' The minus comes first; the argument's position already accounts for it through
                ' the base width.
                If fInt.ImpliedNegative Then
                    g.DrawString("-", fontSymbol, pen.Brush, pt, MathExpression.StringFormat)
                    pt.X += negWidth
                End If

                ' The argument is drawn where Layout put it: just after the minus-only base.
                sxf.lParentheticalExpression.Draw(g, anchor, pen)

                ' The "!" follows the argument's full width.
                pt.X += sxf.lParentheticalExpression.Width
                ' Drawn in the same font as the minus, at the same raised text position.
                g.DrawString("!", fontSymbol, pen.Brush, pt, MathExpression.StringFormat)

                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Draw(g, anchor, pen)

                    Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                    Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                    g.DrawLine(pen, pt1, pt2)
                End If
                ' Layout placed the exponent after the parenthetical without knowing about the
                ' "!".
                If sxf.ExponentExpression IsNot Nothing Then
                    ' Shifting the anchor by the "!" width moves the exponent past it, so the
                    ' exponent follows the "!".
                    anchor.X += g.MeasureString("!", fontSymbol, 0, MathExpression.StringFormat).Width
                    sxf.ExponentExpression.Draw(g, anchor, pen)
                End If
            Else
                ' Generic fallback for other argument counts.
                lIgnoreOverride = True
                sxf.Draw(g, anchor, pen)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Hides the name and sizes minus, argument and "!". Atom arguments go without parentheses.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            ' Same count test as in Draw.
            If sxf.lFunctionArgs.Count = 1 Then
                Dim ascent As Single
                Dim fInt As AtomFunction
                Dim fontBaseDescent As Single
                Dim fontSymbol As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                Dim size0 As Single

                fInt = sxf.BaseExpression.Atom

                ' The minus is measured only for negated calls. size0 then includes it.
                If fInt.ImpliedNegative Then
                    negWidth = (g.MeasureString("-", fontSymbol, 0, MathExpression.StringFormat)).Width
                    size0 += negWidth
                End If

                ' Base height comes from the font's own offsets, not from the name text.
                ascent = TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Top)
                fontBaseDescent = TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Bottom)

                ' The base atom is set to the minus width and the font's height.
                sxf.BaseExpression.Ascent = ascent
                sxf.BaseExpression.Width = size0
                sxf.BaseExpression.Height = ascent + fontBaseDescent

                ' Width starts as minus plus "!". The argument is added next.
                sxf.Width = size0 + (g.MeasureString("!", fontSymbol, 0, MathExpression.StringFormat)).Width

                ' A single atom such as n is shown as n!. Anything else is shown with parentheses,
                ' as in (n+1)!.
                If sxf.lFunctionArgs(0).SubexpressionType = SubexpressionTypeEnum.Atom Then
                    SubexpressionParenthetical.MakeImplicit(sxf.lParentheticalExpression)
                Else
                    SubexpressionParenthetical.MakeExplicit(sxf.lParentheticalExpression)
                End If

                sxf.lParentheticalExpression.Measure(g)

                ' Width is now minus + argument + "!".
                sxf.Width += sxf.lParentheticalExpression.Width

                ascent = Math.Max(ascent, sxf.lParentheticalExpression.Ascent)
                fontBaseDescent = Math.Max(fontBaseDescent, sxf.lParentheticalExpression.Descent)

                If sxf.ExponentExpression IsNot Nothing Then
                    sxf.ExponentExpression.Measure(g)

                    sxf.Width += sxf.ExponentExpression.Width

                    ' The exponent offset is computed against the reduced base.
                    ascent = Math.Max(ascent, SubexpressionCompound.GetExponentOffsetY(sxf.BaseExpression, sxf.ExponentExpression) + sxf.ExponentExpression.Ascent)
                End If

                sxf.numeratorWidth = sxf.Width
                sxf.numeratorAscent = ascent
                sxf.numeratorHeight = ascent + fontBaseDescent

                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Measure(g)
                    sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                    sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontSymbol)) * 0.3F
                    ascent += sxf.numeratorDescent + sxf.fractionOffset
                    fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
                End If

                sxf.lAscent = ascent
                sxf.Height = ascent + fontBaseDescent
            Else
                lIgnoreOverride = True
                sxf.Measure(g)
                lIgnoreOverride = False
            End If
        End Sub
    End Class

    ' * * *

    Friend Class Draw_if
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Width of the bar drawn on the right when no parentheses are needed. It is 0 when
        ''' parentheses are used.
        ''' </summary>
        Private curlyWidth As Single
        ''' <summary>
        ''' Gap after "if" and the spacing unit for the branch lines: 30% of the Greek font's
        ''' measured height.
        ''' </summary>
        Private offset As Single
        ''' <summary>
        ''' Width of one parenthesis when the form is wrapped. It is 0 otherwise.
        ''' </summary>
        Private parenWidth As Single
        ''' <summary>
        ''' Third argument, shown on the bottom row.
        ''' </summary>
        Private sxFalse As SubexpressionOperand
        ''' <summary>
        ''' Text atom "if", created anew on each Measure.
        ''' </summary>
        Private sxIf As SubexpressionAtom
        ''' <summary>
        ''' First argument, shown on the top row after "if". Draw may evaluate it to fill a marker.
        ''' </summary>
        Private sxTest As SubexpressionOperand
        ''' <summary>
        ''' Second argument, shown on the middle row.
        ''' </summary>
        Private sxTrue As SubexpressionOperand

        ''' <summary>
        ''' Draws "if", the test and both branches, then a spine under "if" with a branch line to
        ''' each value. A circle marks the true row and a square marks the false row; one of them is
        ''' filled when the test evaluates to a Boolean.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            ' The Greek font sets the line width, marker size and minus.
            Dim fInt As AtomFunction = sxf.BaseExpression.Atom
            Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
            Dim gstate As Drawing2D.GraphicsState
            Dim s As String
            Dim pt, pt1, pt2 As PointF
            Dim pen1 As Pen
            Dim recBool, recFalse As RectangleF
            Dim ellipseRadius As Single
            Dim testValue As GeneralValue
            Dim pt3, pt4 As PointF

            ' The minus is drawn at the node's own anchor, not the base's.
            If fInt.ImpliedNegative Then
                pt.X = anchor.X + sxf.RelativeAnchor.X
                pt.Y = anchor.Y + sxf.RelativeAnchor.Y - TextRenderer.GetBaselineOffset(fontGreek, g, TextRenderer.OffsetReferenceEnum.Top)

                g.DrawString("-", fontGreek, pen.Brush, pt, MathExpression.StringFormat)
            End If

            ' All four parts paint at positions set by Layout.
            sxIf.Draw(g, anchor, pen)
            sxTest.Draw(g, anchor, pen)
            sxTrue.Draw(g, anchor, pen)
            sxFalse.Draw(g, anchor, pen)

            ' A thinner copy of the pen is used for lines and markers and is disposed at the end.
            ' A font height of 30 gives width 0.5.
            pen1 = DirectCast(pen.Clone, Pen)
            pen1.Width = fontGreek.Height / 60
            ' Measure chose parentheses when parenWidth is above 0. Otherwise a bar is drawn.
            If parenWidth > 0 Then
                pt = anchor
                pt.X += sxf.RelativeAnchor.X + negWidth
                pt.Y += sxf.RelativeAnchor.Y
                If sxf.DenominatorExpression IsNot Nothing Then
                    pt.Y -= sxf.fractionOffset
                End If

                ' The parentheses enclose the base area. When there is a denominator they are
                ' raised with the numerator by fractionOffset.
                SubexpressionParenthetical.DrawParens(sxf.ParentExpression, sxf.lExponentLevel, sxf.BaseExpression.Width, sxf.BaseExpression.Height, sxf.BaseExpression.Ascent, g, pt, pen, False, ParenTypeEnum.Parenthesis)
            Else
                pt = anchor
                ' The bar stands at the right edge of the base area, curlyWidth in from its end.
                pt.X += sxf.RelativeAnchor.X + sxf.BaseExpression.Width - curlyWidth
                pt.Y += sxf.RelativeAnchor.Y

                ' The bar uses the thin pen.
                SubexpressionParenthetical.DrawVerticalBar(curlyWidth, sxf.BaseExpression.Height, sxf.BaseExpression.Ascent, g, pt, pen1)
            End If

            ' The graphics state is saved so the clip changes below can be undone.
            gstate = g.Save

            ' The spine starts at the top of the true row. The true row begins offset plus the
            ' "if" width past the "if", so backing off by offset plus half that width centres the
            ' spine under "if".
            pt = New PointF(anchor.X + sxTrue.RelativeAnchor.X - offset - sxIf.Width / 2, anchor.Y + sxTrue.RelativeAnchor.Y - sxTrue.Ascent)
            ' The true branch leaves the spine at 20% of the true row's ascent above its baseline.
            pt1 = New PointF(pt.X, anchor.Y + sxTrue.RelativeAnchor.Y - sxTrue.Ascent * 0.2)
            ' The branch runs right by half the "if" width plus 0.4 offset, stopping 0.6 offset
            ' short of the value.
            pt2 = New PointF(pt.X + sxIf.Width / 2 + offset * 0.4, pt1.Y)
            ' Marker radius is 5% of the font height. The markers sit where the branches leave the
            ' spine.
            ellipseRadius = fontGreek.Height * 0.05
            recBool = New RectangleF(pt1.X - ellipseRadius, pt1.Y - ellipseRadius, 2 * ellipseRadius, 2 * ellipseRadius)
            ' The clip excludes the circle, so the branch line stops at its outline.
            g.SetClip(recBool, Drawing2D.CombineMode.Exclude)
            g.DrawLine(pen1, pt1, pt2)

            ' Same branch height rule for the false row.
            pt1 = New PointF(pt.X, anchor.Y + sxFalse.RelativeAnchor.Y - sxFalse.Ascent * 0.2)
            pt2 = New PointF(pt.X + sxIf.Width / 2 + offset * 0.4, pt1.Y)
            recFalse = New RectangleF(pt1.X - ellipseRadius, pt1.Y - ellipseRadius, 2 * ellipseRadius, 2 * ellipseRadius)
            ' SetClip with Exclude combines with the existing clip, so both marker areas are now
            ' excluded.
            g.SetClip(recFalse, Drawing2D.CombineMode.Exclude)
            ' One polyline draws the spine from the top down to the false row and then the false
            ' branch.
            g.DrawLines(pen1, New PointF() {pt, pt1, pt2})

            ' Clipping is restored before the markers are drawn, so they are not cut away.
            g.Restore(gstate)

            testValue = New GeneralValue
            s = ""

            ' Markers are filled only when the parent has been evaluated and the test yields a
            ' Boolean. Any failure or other value type leaves both markers as outlines.
            If sxf.ParentExpression.IsEvaluated Then
                If sxTest.Evaluate(testValue, s) Then
                    ' True fills the circle; False fills the square.
                    If testValue.ValueType = ValueTypeEnum.Boolean Then
                        If testValue.Boolean Then
                            g.FillEllipse(pen1.Brush, recBool.X, recBool.Y, recBool.Width, recBool.Height)
                        Else
                            g.FillRectangle(pen1.Brush, recFalse.X, recFalse.Y, recFalse.Width, recFalse.Height)
                        End If
                    End If
                End If
            End If

            ' Outlines are drawn in every case, over any fill.
            g.DrawEllipse(pen1, recBool)
            g.DrawRectangle(pen1, recFalse.X, recFalse.Y, recFalse.Width, recFalse.Height)
            pen1.Dispose()

            ' Here the numerator's baseline is the node's baseline raised by fractionOffset, and
            ' the bar sits at the bottom of the numerator.
            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Draw(g, anchor, pen)

                ' The bar's Y is baseline + numeratorDescent − fractionOffset, matching Measure,
                ' which adds only fractionOffset to the ascent.
                pt3 = New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y + sxf.numeratorDescent - sxf.fractionOffset)
                pt4 = New PointF(pt3.X + sxf.Width, pt3.Y)

                g.DrawLine(pen, pt3, pt4)
            End If

            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Draw(g, anchor, pen)
            End If
        End Sub

        ''' <summary>
        ''' With valid arguments, stacks the three rows after "if". The four cases differ in where
        ''' the numerator starts and where the exponent and denominator go.
        ''' </summary>
        Protected Friend Overrides Sub Layout(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal cursorPosition As PointF)
            ' Validity is the node's ArgsValid. Measure uses the same test.
            If sxf.ArgsValid Then
                sxf.lRelativeAnchor = cursorPosition

                Dim sxDenom, sxExp As SubexpressionOperand

                sxExp = sxf.ExponentExpression
                sxDenom = sxf.DenominatorExpression

                Select Case True
                    ' No fraction and no exponent: the rows start at the cursor.
                    Case (sxDenom Is Nothing) AndAlso (sxExp Is Nothing)
                        Dim pt As PointF

                        pt = cursorPosition
                        ' Start past the minus and any opening parenthesis.
                        pt.X += (parenWidth + negWidth)

                        sxIf.Layout(g, pt)
                        ' The test starts offset past the end of "if". The true and false rows
                        ' reuse this X.
                        pt.X += (sxIf.Width + offset)

                        sxTest.Layout(g, pt)
                        ' The next baseline is the test's descent plus the true value's ascent
                        ' lower, so the rows touch without overlapping.
                        pt.Y += (sxTest.Descent + sxTrue.Ascent)

                        sxTrue.Layout(g, pt)
                        ' Same step from the true row to the false row.
                        pt.Y += (sxTrue.Descent + sxFalse.Ascent)

                        sxFalse.Layout(g, pt)

                    ' Fraction only: the three rows are centred over Width and lifted by
                    ' fractionOffset.
                    Case (sxDenom IsNot Nothing) AndAlso (sxExp Is Nothing)
                        ' For example, Width 50 and numeratorWidth 40 start the row 5 in, then
                        ' past the minus and parenthesis.
                        Dim pt As New PointF(cursorPosition.X + (sxf.Width - sxf.numeratorWidth) / 2 + negWidth + parenWidth, cursorPosition.Y - sxf.fractionOffset)

                        sxIf.Layout(g, pt)
                        pt.X += (sxIf.Width + offset)

                        sxTest.Layout(g, pt)
                        pt.Y += (sxTest.Descent + sxTrue.Ascent)

                        sxTrue.Layout(g, pt)
                        pt.Y += (sxTrue.Descent + sxFalse.Ascent)

                        sxFalse.Layout(g, pt)

                        ' The denominator's top sits at the bar, numeratorDescent below the raised
                        ' numerator baseline.
                        sxDenom.Layout(g, New PointF(cursorPosition.X + (sxf.Width - sxDenom.Width) / 2, cursorPosition.Y + sxf.numeratorDescent + sxDenom.Ascent - sxf.fractionOffset))

                    ' Exponent only: rows as in the plain case, with the exponent at the end.
                    Case (sxDenom Is Nothing) AndAlso (sxExp IsNot Nothing)
                        Dim pt As PointF

                        pt = cursorPosition
                        pt.X += (parenWidth + negWidth)

                        sxIf.Layout(g, pt)
                        pt.X += (sxIf.Width + offset)

                        sxTest.Layout(g, pt)
                        pt.Y += (sxTest.Descent + sxTrue.Ascent)

                        sxTrue.Layout(g, pt)
                        pt.Y += (sxTrue.Descent + sxFalse.Ascent)

                        sxFalse.Layout(g, pt)

                        ' The exponent is right-aligned to the numerator's end and raised by 30%
                        ' of the base ascent.
                        sxExp.Layout(g, New PointF(cursorPosition.X + sxf.numeratorWidth - sxExp.Width, cursorPosition.Y - 0.3F * sxf.BaseExpression.Ascent))

                    ' Fraction with exponent: centred rows plus a right-aligned exponent.
                    Case (sxDenom IsNot Nothing) AndAlso (sxExp IsNot Nothing)
                        Dim pt As New PointF(cursorPosition.X + (sxf.Width - sxf.numeratorWidth) / 2 + negWidth + parenWidth, cursorPosition.Y - sxf.fractionOffset)

                        sxIf.Layout(g, pt)
                        pt.X += (sxIf.Width + offset)

                        sxTest.Layout(g, pt)
                        pt.Y += (sxTest.Descent + sxTrue.Ascent)

                        sxTrue.Layout(g, pt)
                        pt.Y += (sxTrue.Descent + sxFalse.Ascent)

                        sxFalse.Layout(g, pt)

                        ' (Width + numeratorWidth) / 2 is the right edge of the centred numerator.
                        ' For example, 50 and 40 give 45, so the exponent ends there.
                        sxExp.Layout(g, New PointF(cursorPosition.X + (sxf.Width + sxf.numeratorWidth) / 2 - sxExp.Width, cursorPosition.Y - sxf.fractionOffset - 0.3F * sxf.BaseExpression.Ascent))

                        ' Denominator placed as in the fraction-only case.
                        sxDenom.Layout(g, New PointF(cursorPosition.X + (sxf.Width - sxDenom.Width) / 2, cursorPosition.Y + sxf.numeratorDescent + sxDenom.Ascent - sxf.fractionOffset))
                End Select
            Else
                ' Generic layout when the arguments are invalid.
                lIgnoreOverride = True
                sxf.Layout(g, cursorPosition)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Sizes the three-row form when the arguments are valid. At least three arguments must be
        ''' present, because indices 0 to 2 are read.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            If sxf.ArgsValid Then
                Dim ascent As Single
                Dim fInt As AtomFunction
                Dim fontBaseDescent As Single
                Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)

                ' A new "if" atom is created on every Measure. Layout and Draw use the one from
                ' the latest call.
                sxIf = New SubexpressionAtom(sxf.lParentExpression, New AtomText(sxf.lParentExpression, "if"))
                ' Arguments map in order to test, true value and false value.
                sxTest = sxf.lFunctionArgs(0)
                sxTrue = sxf.lFunctionArgs(1)
                sxFalse = sxf.lFunctionArgs(2)

                sxIf.Measure(g)
                sxTest.Measure(g)
                sxTrue.Measure(g)
                sxFalse.Measure(g)

                ' Gap and line unit: 30% of the Greek font's measured height.
                offset = TextRenderer.GetMeasuredHeight(fontGreek) * 0.3

                fInt = sxf.BaseExpression.Atom

                negWidth = (g.MeasureString("-", fontGreek, 0, MathExpression.StringFormat)).Width
                If fInt.ImpliedNegative Then
                    negWidth = (g.MeasureString("-", fontGreek, 0, MathExpression.StringFormat)).Width
                Else
                    negWidth = 0
                End If

                ' Width starts with the minus, or with 0.
                sxf.Width = negWidth

                ' Ascent covers only the top row. The other rows hang below the baseline.
                ascent = Math.Max(sxIf.Ascent, sxTest.Ascent)

                ' Descent is the top row's descent plus the full heights of the true and false
                ' rows.
                fontBaseDescent = Math.Max(sxIf.Descent, sxTest.Descent) + sxTrue.Height + sxFalse.Height
                sxf.BaseExpression.Ascent = ascent
                ' Base width is "if", the gap and the widest of the three values.
                sxf.BaseExpression.Width = sxIf.Width + offset + Math1.Max(sxTest.Width, sxTrue.Width, sxFalse.Width)
                sxf.BaseExpression.Height = ascent + fontBaseDescent

                ' Parentheses are needed when a minus, exponent or denominator attaches to the
                ' form. Otherwise a single bar closes it.
                If fInt.ImpliedNegative OrElse (sxf.ExponentExpression IsNot Nothing) OrElse (sxf.DenominatorExpression IsNot Nothing) Then
                    parenWidth = SubexpressionParenthetical.MeasureLeftParenWidth(sxf, g, False, ParenTypeEnum.Parenthesis)
                    curlyWidth = 0
                Else
                    parenWidth = 0
                    ' The bar width reuses the parenthesis measurement.
                    curlyWidth = SubexpressionParenthetical.MeasureLeftParenWidth(sxf, g, False, ParenTypeEnum.Parenthesis)
                End If

                ' Adds two parentheses, or one bar. One of the two widths is always 0.
                sxf.BaseExpression.Width += (parenWidth * 2 + curlyWidth)

                ' Width is now minus plus the base area.
                sxf.Width += sxf.BaseExpression.Width

                ' The exponent is added after the base, raised by the usual offset.
                If sxf.ExponentExpression IsNot Nothing Then
                    sxf.ExponentExpression.Measure(g)
                    sxf.Width += sxf.ExponentExpression.Width

                    ascent = Math.Max(ascent, SubexpressionCompound.GetExponentOffsetY(sxf.BaseExpression, sxf.ExponentExpression) + sxf.ExponentExpression.Ascent)
                End If

                sxf.numeratorWidth = sxf.Width
                sxf.numeratorAscent = ascent
                sxf.numeratorHeight = ascent + fontBaseDescent

                ' The fraction stacks the numerator above the baseline instead of taking it into
                ' the ascent, unlike the generic form.
                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Measure(g)
                    sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                    sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontGreek)) * 0.3F
                    ' Ascent grows only by the bar offset. Layout lifts the rows by the same
                    ' amount.
                    ascent += sxf.fractionOffset
                    ' Descent covers the numerator's lower part plus the denominator, less the
                    ' offset already above the baseline.
                    fontBaseDescent = sxf.numeratorDescent + sxf.DenominatorExpression.Height - sxf.fractionOffset
                End If

                sxf.lAscent = ascent
                sxf.Height = ascent + fontBaseDescent
            Else
                lIgnoreOverride = True
                sxf.Measure(g)
                lIgnoreOverride = False
            End If
        End Sub
    End Class

    ' * * *

    Friend Class Draw_integral
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Ascent of the region wrapped in parentheses when an exponent is present. It is captured
        ''' in Measure before the exponent is added.
        ''' </summary>
        Private exponentBaseAscent As Single
        Private exponentBaseHeight As Single
        Private exponentBaseWidth As Single
        ''' <summary>
        ''' Tight height of the Greek font, stored by Measure.
        ''' </summary>
        Private fontHeight As Single
        ''' <summary>
        ''' Width of the integral's top glyph, used to offset the limits.
        ''' </summary>
        Private i_Width As Single
        Private n_intChars As Integer
        Private paren_Width As Single
        ''' <summary>
        ''' Lower limit (second argument), placed by Layout near the bottom of the sign.
        ''' </summary>
        Private sxBot As SubexpressionOperand
        ''' <summary>
        ''' Integrand, taken from the last argument.
        ''' </summary>
        Private sxEval As SubexpressionOperand
        ''' <summary>
        ''' Atom showing "d" plus the variable's symbol. It is created anew on each Measure.
        ''' </summary>
        Private sxDx As SubexpressionAtom
        ''' <summary>
        ''' Upper limit (third argument), placed near the top of the sign.
        ''' </summary>
        Private sxTop As SubexpressionOperand

        ''' <summary>
        ''' With valid arguments, draws the stretched integral sign, limits, integrand and
        ''' differential. An exponent wraps the form in parentheses.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            If sxf.ArgsValid Then
                Dim fInt As AtomFunction = sxf.BaseExpression.Atom
                Dim pt As PointF

                ' The sign starts at the base anchor, past the opening parenthesis when an
                ' exponent is present.
                pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X

                ' paren_Width is meaningful only when an exponent exists, because only then does
                ' Measure set it.
                If sxf.ExponentExpression IsNot Nothing Then
                    pt.X += paren_Width
                End If

                pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y

                ' The sign spans the base area's height and ascent, which Measure set to include
                ' both limits.
                DrawIntagralSign(sxf.lParentExpression, sxf.lExponentLevel, sxf.BaseExpression.Height, sxf.BaseExpression.Ascent, g, pt, pen, fInt.ImpliedNegative)

                ' The limits, integrand and differential paint where Layout put them.
                sxBot.Draw(g, anchor, pen)
                sxTop.Draw(g, anchor, pen)
                sxEval.Draw(g, anchor, pen)
                sxDx.Draw(g, anchor, pen)

                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Draw(g, anchor, pen)

                    Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                    Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                    g.DrawLine(pen, pt1, pt2)
                End If
                ' With an exponent, parentheses wrap the area captured in exponentBase* and the
                ' exponent sits outside.
                If sxf.ExponentExpression IsNot Nothing Then
                    sxf.ExponentExpression.Draw(g, anchor, pen)

                    pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X
                    pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y
                    ' The parentheses enclose the width, height and ascent recorded just before
                    ' the exponent was added.
                    SubexpressionParenthetical.DrawParens(sxf.lParentExpression, sxf.lExponentLevel, exponentBaseWidth, exponentBaseHeight, exponentBaseAscent, g, pt, pen, False, ParenTypeEnum.Parenthesis)
                End If
            Else
                lIgnoreOverride = True
                sxf.Draw(g, anchor, pen)
                lIgnoreOverride = False
            End If
        End Sub
        ''' <summary>
        ''' Builds a tall integral sign from three glyphs: a top piece, a middle piece repeated down
        ''' a clipped strip, and a bottom piece. height and ascent are the span to cover around the
        ''' baseline at anchor.
        ''' </summary>
        Private Shared Sub DrawIntagralSign(ByVal fontProvider As IExpression, ByVal exponentLevel As Integer, ByVal height As Single, ByVal ascent As Single, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen, ByVal impliedNegative As Boolean)
            Dim sf As StringFormat = MathExpression.StringFormat
            Dim fontSymbol As Font
            Dim fontHeight As Single
            Dim brushDraw As Brush
            Dim descent As Single
            Dim gstate As Drawing2D.GraphicsState
            Dim i As Integer
            Dim iHeight As Single
            Dim nIChars As Integer
            Dim pt As PointF
            Dim rect As RectangleF

            fontSymbol = fontProvider.GetFont(exponentLevel, FontContextEnum.Greek)

            ' Step between middle pieces is 99% of the font's top offset, slightly less than a
            ' full glyph step.
            iHeight = TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Top) * 0.99
            ' Full measured height, used to place the bottom glyph.
            fontHeight = TextRenderer.GetMeasuredHeight(fontSymbol)
            ' The count fills the height between the two end pieces, at least one. For example,
            ' height 60 and step 14 give ceil(4.29) − 2 = 3.
            nIChars = Math.Max(1, Math.Ceiling(height / iHeight) - 2)
            brushDraw = pen.Brush
            ' Distance from the baseline down to the bottom of the span.
            descent = height - ascent
            pt.X = anchor.X

            ' The minus is drawn before the sign, and the sign moves right past it.
            If impliedNegative Then
                pt.Y = anchor.Y - iHeight
                g.DrawString("-", fontSymbol, brushDraw, pt, sf)
                pt.X += g.MeasureString("-", fontSymbol, 0, sf).Width
            End If

            ' The clip strip is as wide as one glyph.
            rect.Width = g.MeasureString(Convert.ToChar(243), fontSymbol, 0, sf).Width
            ' The strip's height leaves out the top and bottom pieces: total height minus two
            ' steps.
            rect.Height = height - 2 * iHeight

            ' The top piece starts at the top of the span.
            pt.Y = anchor.Y - ascent
            g.DrawString(Convert.ToChar(243), fontSymbol, brushDraw, pt, sf)
            ' The strip starts one step below the top piece.
            rect.X = pt.X
            rect.Y = pt.Y + iHeight

            ' The state is saved so the clip is removed after the middle pieces.
            gstate = g.Save
            ' Replace clips the middle pieces to the strip, so the last one cannot run into the
            ' bottom piece.
            g.SetClip(rect, Drawing2D.CombineMode.Replace)

            ' Each middle piece sits one step lower than the one before.
            For i = 0 To nIChars - 1
                pt.Y += iHeight
                g.DrawString(Convert.ToChar(244), fontSymbol, brushDraw, pt, sf)
            Next

            ' The original clip is restored before the bottom piece.
            g.Restore(gstate)

            ' The bottom piece is placed so its full height ends at the bottom of the span.
            pt.Y = anchor.Y + descent - fontHeight
            g.DrawString(Convert.ToChar(245), fontSymbol, brushDraw, pt, sf)
        End Sub

        ''' <summary>
        ''' With valid arguments, uses the base class layout, then places integrand, differential
        ''' and limits around the sign.
        ''' </summary>
        Protected Friend Overrides Sub Layout(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal cursorPosition As PointF)
            If sxf.ArgsValid Then
                ' This places the node anchor, base and exponent, with the exponent after the
                ' parenthetical. Measure sized the parenthetical as integrand plus differential.
                Layout(sxf, g, cursorPosition, True)

                Dim bottomOffset As Single
                Dim fInt As AtomFunction = sxf.BaseExpression.Atom

                Dim fontSymbol As Font
                Dim offset As Single
                Dim pt As PointF

                fontSymbol = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                offset = TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Top)
                bottomOffset = TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Bottom)

                ' Inside parentheses, everything moves right by one parenthesis.
                If sxf.ExponentExpression IsNot Nothing Then
                    cursorPosition.X += paren_Width
                End If
                ' The integrand starts right after the sign area on the baseline.
                pt.X = cursorPosition.X + sxf.BaseExpression.Width
                pt.Y = cursorPosition.Y
                sxEval.Layout(g, pt)

                ' The differential follows the integrand.
                pt.X = cursorPosition.X + sxf.BaseExpression.Width + sxEval.Width
                pt.Y = cursorPosition.Y
                sxDx.Layout(g, pt)

                ' The limits are placed relative to the sign, which itself sits after the minus.
                If fInt.ImpliedNegative Then
                    cursorPosition.X += negWidth
                End If

                ' The lower limit starts at 70% of the sign's width, tucked under its curve.
                pt.X = cursorPosition.X + i_Width - 0.3 * i_Width
                ' The lower limit's bottom lines up with the bottom of the base area.
                pt.Y = cursorPosition.Y + sxf.BaseExpression.Descent - sxBot.Descent
                sxBot.Layout(g, pt)

                pt.X = cursorPosition.X + i_Width - 0 * i_Width
                ' The upper limit's top lines up with the top of the base area, starting at the
                ' sign's right edge.
                pt.Y = cursorPosition.Y - sxf.BaseExpression.Ascent + sxTop.Ascent
                sxTop.Layout(g, pt)

            Else
                lIgnoreOverride = True
                sxf.Layout(g, cursorPosition)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Sizes the sign area to hold both limits. Argument 0 must be an atom naming the variable,
        ''' and arguments 1 and 2 are the limits.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            Dim fInt As AtomFunction = sxf.BaseExpression.Atom

            If sxf.ArgsValid Then
                Dim fontBaseAscent As Single
                Dim fontBaseDescent As Single
                Dim fontSymbol As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)

                ' The sign's own ascent and descent come from the font's baseline offsets.
                fontBaseAscent = TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Top)
                fontBaseDescent = TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Bottom)
                fontHeight = TextRenderer.GetTightHeight(fontSymbol, g)

                ' The differential reads "d" plus the variable's symbol. DirectCast throws if the
                ' first argument is not an atom.
                sxDx = New SubexpressionAtom(sxf.lParentExpression, New AtomSymbol(sxf.lParentExpression, "d" + DirectCast(sxf.lFunctionArgs(0), SubexpressionAtom).Atom.Symbol))
                sxBot = sxf.lFunctionArgs(1)
                ' Limits move one exponent level up.
                sxBot.ExponentLevel = sxf.lExponentLevel + 1
                sxTop = sxf.lFunctionArgs(2)
                sxTop.ExponentLevel = sxf.lExponentLevel + 1
                ' The integrand is the last argument.
                sxEval = sxf.lFunctionArgs.Last

                sxBot.Measure(g)
                sxTop.Measure(g)

                ' The sign grows up by the upper limit's height and down by the lower limit's
                ' height.
                fontBaseAscent += sxTop.Height
                fontBaseDescent += sxBot.Height
                i_Width = g.MeasureString(Convert.ToChar(243), fontSymbol, 0, MathExpression.StringFormat).Width
                negWidth = g.MeasureString("-", fontSymbol, 0, MathExpression.StringFormat).Width

                Dim size0 As Single

                size0 = i_Width
                If fInt.ImpliedNegative Then
                    size0 += negWidth
                End If
                ' Extra width for the limits: the lower limit reaches 0.2 sign-widths back under
                ' the sign, and the upper limit starts 0.2 further out. For example, sign 10,
                ' lower 16 and upper 8 give max(14, 10) = 14.
                size0 += Math.Max(sxBot.Width - 0.2 * i_Width, sxTop.Width + 0.2 * i_Width)

                ' Base width is sign + minus + limit overhang.
                sxf.BaseExpression.Width = size0

                sxf.BaseExpression.Ascent = fontBaseAscent
                sxf.BaseExpression.Height = fontBaseAscent + fontBaseDescent

                ' Node size starts from the sign area. The integrand and differential are added
                ' after it.
                sxf.lSize = sxf.BaseExpression.Size

                ' The integrand can be taller than the sign, so ascent and descent take the
                ' maximum.
                sxEval.Measure(g)
                sxf.Width += sxEval.Width
                fontBaseAscent = Math.Max(fontBaseAscent, sxEval.Ascent)
                fontBaseDescent = Math.Max(fontBaseDescent, sxEval.Descent)

                sxDx.Measure(g)
                sxf.Width += sxDx.Width
                fontBaseAscent = Math.Max(fontBaseAscent, sxDx.Ascent)
                fontBaseDescent = Math.Max(fontBaseDescent, sxDx.Descent)

                ' The parenthetical itself is not drawn. Its width is set to integrand +
                ' differential, so the base class Layout puts any exponent after them.
                sxf.lParentheticalExpression.Width = sxEval.Width + sxDx.Width

                ' An exponent adds parentheses on both sides.
                If sxf.ExponentExpression IsNot Nothing Then
                    paren_Width = SubexpressionParenthetical.MeasureLeftParenWidth(sxf, g, False, ParenTypeEnum.Parenthesis)

                    sxf.lParentheticalExpression.Width += (paren_Width * 2)

                    sxf.Width += (paren_Width * 2)

                    sxf.ExponentExpression.Measure(g)

                    fontBaseAscent = Math.Max(fontBaseAscent, SubexpressionCompound.GetExponentOffsetY(sxf.BaseExpression, sxf.ExponentExpression) + sxf.ExponentExpression.Ascent)
                    ' The wrapped region's size is recorded before the exponent width is added.
                    exponentBaseWidth = sxf.Width
                    exponentBaseAscent = fontBaseAscent
                    exponentBaseHeight = fontBaseAscent + fontBaseDescent

                    sxf.Width += sxf.ExponentExpression.Width
                End If

                sxf.numeratorWidth = sxf.Width
                sxf.numeratorAscent = fontBaseAscent
                sxf.numeratorHeight = fontBaseAscent + fontBaseDescent

                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Measure(g)
                    sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                    sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontSymbol)) * 0.3F
                    fontBaseAscent += sxf.numeratorDescent + sxf.fractionOffset
                    fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
                End If

                sxf.lAscent = fontBaseAscent
                sxf.Height = fontBaseAscent + fontBaseDescent
            Else
                lIgnoreOverride = True
                sxf.Measure(g)
                lIgnoreOverride = False
            End If
        End Sub
    End Class

    ' * * *

    Friend Class Draw_iteration
        Inherits SubexpressionFunction.DrawSpecialHandler

        Private bigChar As Char
        Private bsxOffset As Single
        Private exponentBaseAscent As Single
        Private exponentBaseHeight As Single
        Private exponentBaseWidth As Single
        Private paren_Width As Single
        Private s_Width As Single
        Private sxBot As SubexpressionParenthetical
        Private sxEval As SubexpressionOperand
        Private sxTop As SubexpressionOperand

        ''' <summary>
        ''' With valid arguments, draws the big letter centred over its limits, followed by the
        ''' summand. An exponent wraps the form in parentheses. Invalid arguments use the generic
        ''' form.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            If sxf.ArgsValid Then
                Dim fInt As AtomFunction = sxf.BaseExpression.Atom
                Dim fontSigma As Font
                Dim fontSymbol As Font
                Dim pt As PointF

                fontSymbol = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                ' The letter uses the Greek font two exponent levels below the node's.
                fontSigma = sxf.lParentExpression.GetFont(sxf.lExponentLevel - 2, FontContextEnum.Greek)

                ' bsxOffset is the centre line shared by the letter and both limits. The letter
                ' starts half its width left of it.
                pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X + bsxOffset - 0.5 * s_Width
                If sxf.ExponentExpression IsNot Nothing Then
                    pt.X += paren_Width
                End If

                ' The minus is drawn just left of the letter, then the point returns to the
                ' letter.
                If fInt.ImpliedNegative Then
                    pt.X -= negWidth
                    pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Top)
                    g.DrawString("-", fontSymbol, pen.Brush, pt, MathExpression.StringFormat)

                    pt.X += negWidth
                End If

                ' The letter's baseline sits on the node's baseline.
                pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - TextRenderer.GetBaselineOffset(fontSigma, g, TextRenderer.OffsetReferenceEnum.Top)
                g.DrawString(bigChar, fontSigma, pen.Brush, pt, MathExpression.StringFormat)

                ' The limits and the summand paint where Layout put them. A top limit exists only
                ' in the four-or-more-argument form.
                sxBot.Draw(g, anchor, pen)
                If sxTop IsNot Nothing Then
                    sxTop.Draw(g, anchor, pen)
                End If
                sxEval.Draw(g, anchor, pen)

                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Draw(g, anchor, pen)

                    Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                    Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                    g.DrawLine(pen, pt1, pt2)
                End If
                ' The parentheses wrap the region measured before the exponent was added.
                If sxf.ExponentExpression IsNot Nothing Then
                    sxf.ExponentExpression.Draw(g, anchor, pen)

                    pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X
                    pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y
                    SubexpressionParenthetical.DrawParens(sxf.lParentExpression, sxf.lExponentLevel, exponentBaseWidth, exponentBaseHeight, exponentBaseAscent, g, pt, pen, False, ParenTypeEnum.Parenthesis)
                End If
            Else
                lIgnoreOverride = True
                sxf.Draw(g, anchor, pen)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Uses the base class layout, then centres the limits under and over the letter and puts
        ''' the summand after the base area.
        ''' </summary>
        Protected Friend Overrides Sub Layout(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal cursorPosition As PointF)
            If sxf.ArgsValid Then
                Layout(sxf, g, cursorPosition, True)

                Dim fontSigma As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel - 2, FontContextEnum.Greek)
                Dim offset As Single = TextRenderer.GetBaselineOffset(fontSigma, g, TextRenderer.OffsetReferenceEnum.Bottom)
                ' Positions are taken from the base anchor, which the base class layout just set.
                Dim parenAnchor As PointF = sxf.BaseExpression.RelativeAnchor
                Dim pt As PointF

                If sxf.ExponentExpression IsNot Nothing Then
                    parenAnchor.X += paren_Width
                End If

                ' The lower limit is centred on bsxOffset, just below the baseline by 5% of the
                ' letter font's bottom offset.
                pt.X = parenAnchor.X + bsxOffset - 0.5 * sxBot.Width
                ' Its baseline sits its ascent below that line, so its top starts there.
                pt.Y = parenAnchor.Y + sxBot.Ascent + 0.05 * offset
                sxBot.Layout(g, pt)

                If sxTop IsNot Nothing Then
                    pt.X = parenAnchor.X + bsxOffset - 0.5 * sxTop.Width
                    ' The upper limit's baseline is above the letter's top by its own descent,
                    ' then lowered by 35% of the bottom offset so it sits close to the letter.
                    pt.Y = parenAnchor.Y - TextRenderer.GetBaselineOffset(fontSigma, g, TextRenderer.OffsetReferenceEnum.Top) - sxTop.Descent + 0.35 * offset
                    sxTop.Layout(g, pt)
                End If


                ' The summand starts after the base area on the baseline.
                pt.X = parenAnchor.X + sxf.BaseExpression.Width
                pt.Y = parenAnchor.Y
                sxEval.Layout(g, pt)
            Else
                lIgnoreOverride = True
                sxf.Layout(g, cursorPosition)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Builds the limits from the arguments and sizes the letter form. The last argument is
        ''' always the summand.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            Dim fInt As AtomFunction = sxf.BaseExpression.Atom

            If sxf.ArgsValid Then
                Dim ascent As Single, fontBaseDescent As Single
                Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                Dim fontSigma As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel - 2, FontContextEnum.Greek)

                ' The lower limit is a new implicit parenthetical on every Measure.
                sxBot = New SubexpressionParenthetical(sxf.lParentExpression, True, False)
                sxBot.AddSubexpression(sxf.lFunctionArgs(0))

                Dim halfWidth, size0 As Single

                ' More than three arguments: the lower limit reads "arg0 = arg1" and there is an
                ' upper limit. For example, four arguments give "i = 1" below and arg2 above.
                If sxf.FunctionArgs.Count > 3 Then
                    sxBot.AddSubexpression(New SubexpressionAtom(sxf.lParentExpression, New AtomOperator(sxf.lParentExpression, OperatorTypeEnum.Equals)))
                    sxBot.AddSubexpression(sxf.lFunctionArgs(1))
                    sxBot.ExponentLevel = sxf.ExponentLevel + 2

                    ' With exactly four arguments, the upper limit is arg2 alone.
                    If sxf.lFunctionArgs.Count = 4 Then
                        sxTop = sxf.lFunctionArgs(2)
                    Else
                        ' With five or more, the upper limit reads "arg2, arg3".
                        Dim sxParen As New SubexpressionParenthetical(sxf.lParentExpression, True, False)

                        sxParen.AddSubexpression(sxf.lFunctionArgs(2))
                        sxParen.AddSubexpression(New SubexpressionAtom(sxf.lParentExpression, New AtomText(sxf.lParentExpression, ", ")))
                        sxParen.AddSubexpression(sxf.lFunctionArgs(3))

                        sxTop = sxParen
                    End If

                    sxTop.ExponentLevel = sxf.ExponentLevel + 2
                Else
                    ' Three or fewer arguments: the lower limit reads "arg0 ∈ arg1" and there is
                    ' no upper limit.
                    sxBot.AddSubexpression(New SubexpressionAtom(sxf.lParentExpression, New AtomOperator(sxf.lParentExpression, OperatorTypeEnum.ElementOf)))
                    ' An array set is shown as the text "[.]" rather than drawn in full under the
                    ' letter.
                    If sxf.lFunctionArgs(1).SubexpressionType = SubexpressionTypeEnum.Array Then
                        sxBot.AddSubexpression(New SubexpressionAtom(sxf.lParentExpression, New AtomText(sxf.lParentExpression, "[.]")))
                    Else
                        sxBot.AddSubexpression(sxf.lFunctionArgs(1))
                    End If
                    sxBot.ExponentLevel = sxf.ExponentLevel + 2

                    sxTop = Nothing
                End If

                ' The summand is the last argument in every form.
                sxEval = sxf.lFunctionArgs.Last

                sxBot.Measure(g)
                If sxTop IsNot Nothing Then sxTop.Measure(g)

                ' The letter's own bottom offset, reused below as the unit for the limit gaps.
                fontBaseDescent = TextRenderer.GetBaselineOffset(fontSigma, g, TextRenderer.OffsetReferenceEnum.Bottom)
                ascent = TextRenderer.GetBaselineOffset(fontSigma, g, TextRenderer.OffsetReferenceEnum.Top)
                ' The upper limit adds its height above the letter, less the 35% overlap that
                ' Layout uses.
                If sxTop IsNot Nothing Then
                    ascent += (sxTop.Height - 0.35 * fontBaseDescent)
                End If
                ' Descent becomes the lower limit's height plus the 5% gap.
                fontBaseDescent = sxBot.Height + 0.05 * fontBaseDescent

                ' The letter is measured in the same font Draw uses.
                s_Width = g.MeasureString(bigChar, fontSigma, 0, MathExpression.StringFormat).Width
                halfWidth = s_Width / 2

                ' The minus width is always measured. The letter's left half includes it only for
                ' negated calls.
                negWidth = (g.MeasureString("-", fontGreek, 0, MathExpression.StringFormat)).Width
                If fInt.ImpliedNegative Then
                    halfWidth += negWidth
                End If

                ' size0 is the distance from the left edge to the centre line: the larger of half
                ' of each limit and half the letter plus the minus. halfWidth becomes the extent
                ' right of the centre line, without the minus. For example, letter 12 and lower
                ' limit 30 give 15 and 15.
                If sxTop Is Nothing Then
                    size0 = Math1.Max(sxBot.Width / 2, halfWidth)
                    If fInt.ImpliedNegative Then
                        halfWidth -= negWidth
                    End If
                    halfWidth = Math1.Max(sxBot.Width / 2, halfWidth)
                Else
                    size0 = Math1.Max(sxBot.Width / 2, sxTop.Width / 2, halfWidth)
                    If fInt.ImpliedNegative Then
                        halfWidth -= negWidth
                    End If
                    halfWidth = Math1.Max(sxBot.Width / 2, sxTop.Width / 2, halfWidth)
                End If

                ' The centre line used by Draw and Layout.
                bsxOffset = size0
                sxf.BaseExpression.Width = size0 + halfWidth

                ' A parenthetical summand gets visible parentheses. Any other summand gets a 15%
                ' letter-width gap instead.
                If sxEval.SubexpressionType = SubexpressionTypeEnum.Parenthetical Then
                    SubexpressionParenthetical.MakeExplicit(DirectCast(sxEval, SubexpressionParenthetical))
                Else
                    ' The gap separates a bare summand from the letter.
                    sxf.BaseExpression.Width += s_Width * 0.15
                End If

                sxf.BaseExpression.Ascent = ascent
                sxf.BaseExpression.Height = ascent + fontBaseDescent

                sxf.lSize = sxf.BaseExpression.Size

                sxEval.Measure(g)
                sxf.Width += sxEval.Width
                ascent = Math.Max(ascent, sxEval.Ascent)
                fontBaseDescent = Math.Max(fontBaseDescent, sxEval.Descent)
                ' The parenthetical is not drawn. Its width is set to the summand's, so the base
                ' class Layout puts an exponent after the summand.
                sxf.lParentheticalExpression.Width = sxEval.Width

                If sxf.ExponentExpression IsNot Nothing Then
                    paren_Width = SubexpressionParenthetical.MeasureLeftParenWidth(sxf, g, False, ParenTypeEnum.Parenthesis)
                    sxf.lParentheticalExpression.Width += (paren_Width * 2)

                    sxf.ExponentExpression.Measure(g)

                    sxf.Width += (paren_Width * 2)

                    ascent = Math.Max(ascent, SubexpressionCompound.GetExponentOffsetY(sxf.BaseExpression, sxf.ExponentExpression) + sxf.ExponentExpression.Ascent)
                    exponentBaseWidth = sxf.Width
                    exponentBaseAscent = ascent
                    exponentBaseHeight = ascent + fontBaseDescent

                    sxf.Width += sxf.ExponentExpression.Width
                End If

                sxf.numeratorWidth = sxf.Width
                sxf.numeratorAscent = ascent
                sxf.numeratorHeight = ascent + fontBaseDescent

                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Measure(g)
                    sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                    sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontGreek)) * 0.3F
                    ascent += sxf.numeratorDescent + sxf.fractionOffset
                    fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
                End If

                sxf.lAscent = ascent
                sxf.Height = ascent + fontBaseDescent
            Else
                lIgnoreOverride = True
                sxf.Measure(g)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Selects the letter for each iteration kind. A value not listed leaves bigChar unset.
        ''' </summary>
        Public Sub New(ByVal iteration As IterationTypeEnum)
            Select Case iteration
                Case IterationTypeEnum.Array : bigChar = "A"c
                Case IterationTypeEnum.Product : bigChar = "P"c
                Case IterationTypeEnum.Sum : bigChar = "S"c
                Case IterationTypeEnum.Index : bigChar = "I"c
            End Select
        End Sub
    End Class

    ' * * *

    Friend Class Draw_matrix
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Letter drawn in the Greek font at two exponent levels below the node's.
        ''' </summary>
        Private bigChar As Char = "M"c
        ''' <summary>
        ''' Centre line shared by the letter and the two labels.
        ''' </summary>
        Private bsxOffset As Single
        Private exponentBaseAscent As Single
        Private exponentBaseHeight As Single
        Private exponentBaseWidth As Single
        Private paren_Width As Single
        Private s_Width As Single
        Private sxBot As SubexpressionParenthetical
        Private sxEval As SubexpressionOperand
        Private sxTop As SubexpressionParenthetical

        ''' <summary>
        ''' With valid arguments, draws the letter, a label below, a label above and the element
        ''' expression, plus any fraction bar and parenthesised exponent.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            If sxf.ArgsValid Then
                Dim fInt As AtomFunction = sxf.BaseExpression.Atom
                Dim fontSigma As Font
                Dim fontSymbol As Font
                Dim pt As PointF

                fontSymbol = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                fontSigma = sxf.lParentExpression.GetFont(sxf.lExponentLevel - 2, FontContextEnum.Greek)

                ' As in the iteration form, the letter is centred on bsxOffset.
                pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X + bsxOffset - 0.5 * s_Width
                If sxf.ExponentExpression IsNot Nothing Then
                    pt.X += paren_Width
                End If

                If fInt.ImpliedNegative Then
                    pt.X -= negWidth
                    pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Top)
                    g.DrawString("-", fontSymbol, pen.Brush, pt, MathExpression.StringFormat)

                    pt.X += negWidth
                End If

                pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - TextRenderer.GetBaselineOffset(fontSigma, g, TextRenderer.OffsetReferenceEnum.Top)
                g.DrawString(bigChar, fontSigma, pen.Brush, pt, MathExpression.StringFormat)

                sxBot.Draw(g, anchor, pen)
                sxTop.Draw(g, anchor, pen)
                sxEval.Draw(g, anchor, pen)

                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Draw(g, anchor, pen)

                    Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                    Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                    g.DrawLine(pen, pt1, pt2)
                End If
                If sxf.ExponentExpression IsNot Nothing Then
                    sxf.ExponentExpression.Draw(g, anchor, pen)

                    pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X
                    pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y
                    SubexpressionParenthetical.DrawParens(sxf.lParentExpression, sxf.lExponentLevel, exponentBaseWidth, exponentBaseHeight, exponentBaseAscent, g, pt, pen, False, ParenTypeEnum.Parenthesis)
                End If
            Else
                lIgnoreOverride = True
                sxf.Draw(g, anchor, pen)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Lays out like the iteration form. The upper label always exists here.
        ''' </summary>
        Protected Friend Overrides Sub Layout(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal cursorPosition As PointF)
            If sxf.ArgsValid Then

                Layout(sxf, g, cursorPosition, True)

                Dim fontSigma As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel - 2, FontContextEnum.Greek)
                Dim offset As Single = TextRenderer.GetBaselineOffset(fontSigma, g, TextRenderer.OffsetReferenceEnum.Bottom)
                Dim parenAnchor As PointF = sxf.BaseExpression.RelativeAnchor
                Dim pt As PointF

                If sxf.ExponentExpression IsNot Nothing Then
                    parenAnchor.X += paren_Width
                End If

                ' The lower label "arg0, arg1" is centred under the letter.
                pt.X = parenAnchor.X + bsxOffset - 0.5 * sxBot.Width
                pt.Y = parenAnchor.Y + sxBot.Ascent + 0.05 * offset
                sxBot.Layout(g, pt)

                pt.X = parenAnchor.X + bsxOffset - 0.5 * sxTop.Width
                ' The upper label "arg2 x arg3" sits above the letter with the same 35% overlap.
                pt.Y = parenAnchor.Y - TextRenderer.GetBaselineOffset(fontSigma, g, TextRenderer.OffsetReferenceEnum.Top) - sxTop.Descent + 0.35 * offset
                sxTop.Layout(g, pt)

                pt.X = parenAnchor.X + sxf.BaseExpression.Width
                pt.Y = parenAnchor.Y
                sxEval.Layout(g, pt)
            Else
                lIgnoreOverride = True
                sxf.Layout(g, cursorPosition)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Needs at least four arguments plus the element expression, which is the last argument.
        ''' The labels are rebuilt on every Measure.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            Dim fInt As AtomFunction = sxf.BaseExpression.Atom

            If sxf.ArgsValid Then
                Dim ascent As Single, fontBaseDescent As Single
                Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                Dim fontSigma As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel - 2, FontContextEnum.Greek)

                ' The lower label joins the first two arguments with ", ".
                sxBot = New SubexpressionParenthetical(sxf.lParentExpression, True, False)
                sxBot.AddSubexpression(sxf.lFunctionArgs(0))
                sxBot.AddSubexpression(New SubexpressionAtom(sxf.lParentExpression, New AtomText(sxf.lParentExpression, ", ")))
                sxBot.AddSubexpression(sxf.lFunctionArgs(1))
                sxBot.ExponentLevel = sxf.ExponentLevel + 2

                ' The upper label joins the third and fourth arguments with the text "x".
                sxTop = New SubexpressionParenthetical(sxf.lParentExpression, True, False)
                sxTop.AddSubexpression(sxf.lFunctionArgs(2))
                sxTop.AddSubexpression(New SubexpressionAtom(sxf.lParentExpression, New AtomText(sxf.lParentExpression, "x")))
                sxTop.AddSubexpression(sxf.lFunctionArgs(3))
                ' Both labels move two exponent levels up.
                sxTop.ExponentLevel = sxf.ExponentLevel + 2

                ' The last argument is the element expression drawn after the letter.
                sxEval = sxf.lFunctionArgs.Last

                sxBot.Measure(g)
                If sxTop IsNot Nothing Then sxTop.Measure(g)

                fontBaseDescent = TextRenderer.GetBaselineOffset(fontSigma, g, TextRenderer.OffsetReferenceEnum.Bottom)
                ascent = TextRenderer.GetBaselineOffset(fontSigma, g, TextRenderer.OffsetReferenceEnum.Top)
                If sxTop IsNot Nothing Then
                    ascent += (sxTop.Height - 0.35 * fontBaseDescent)
                End If
                fontBaseDescent = sxBot.Height + 0.05 * fontBaseDescent

                Dim halfWidth, size0 As Single

                s_Width = g.MeasureString(bigChar, fontSigma, 0, MathExpression.StringFormat).Width
                halfWidth = s_Width / 2
                negWidth = (g.MeasureString("-", fontGreek, 0, MathExpression.StringFormat)).Width
                If fInt.ImpliedNegative Then
                    halfWidth += negWidth
                End If

                If sxTop Is Nothing Then
                    size0 = Math1.Max(sxBot.Width / 2, halfWidth)
                    If fInt.ImpliedNegative Then
                        halfWidth -= negWidth
                    End If
                    halfWidth = Math1.Max(sxBot.Width / 2, halfWidth)
                Else
                    size0 = Math1.Max(sxBot.Width / 2, sxTop.Width / 2, halfWidth)
                    If fInt.ImpliedNegative Then
                        halfWidth -= negWidth
                    End If
                    halfWidth = Math1.Max(sxBot.Width / 2, sxTop.Width / 2, halfWidth)
                End If

                ' Centring works as in the iteration form: the letter and labels share bsxOffset.
                bsxOffset = size0
                sxf.BaseExpression.Width = size0 + halfWidth

                If sxEval.SubexpressionType = SubexpressionTypeEnum.Parenthetical Then
                    SubexpressionParenthetical.MakeExplicit(DirectCast(sxEval, SubexpressionParenthetical))
                Else
                    sxf.BaseExpression.Width += s_Width * 0.15
                End If

                sxf.BaseExpression.Ascent = ascent
                sxf.BaseExpression.Height = ascent + fontBaseDescent

                sxf.lSize = sxf.BaseExpression.Size

                sxEval.Measure(g)
                sxf.Width += sxEval.Width
                ascent = Math.Max(ascent, sxEval.Ascent)
                fontBaseDescent = Math.Max(fontBaseDescent, sxEval.Descent)
                sxf.lParentheticalExpression.Width = sxEval.Width

                If sxf.ExponentExpression IsNot Nothing Then
                    paren_Width = SubexpressionParenthetical.MeasureLeftParenWidth(sxf, g, False, ParenTypeEnum.Parenthesis)
                    sxf.lParentheticalExpression.Width += (paren_Width * 2)

                    sxf.ExponentExpression.Measure(g)

                    sxf.Width += (paren_Width * 2)

                    ascent = Math.Max(ascent, SubexpressionCompound.GetExponentOffsetY(sxf.BaseExpression, sxf.ExponentExpression) + sxf.ExponentExpression.Ascent)
                    exponentBaseWidth = sxf.Width
                    exponentBaseAscent = ascent
                    exponentBaseHeight = ascent + fontBaseDescent

                    sxf.Width += sxf.ExponentExpression.Width
                End If

                sxf.numeratorWidth = sxf.Width
                sxf.numeratorAscent = ascent
                sxf.numeratorHeight = ascent + fontBaseDescent

                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Measure(g)
                    sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                    sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontGreek)) * 0.3F
                    ascent += sxf.numeratorDescent + sxf.fractionOffset
                    fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
                End If

                sxf.lAscent = ascent
                sxf.Height = ascent + fontBaseDescent

            Else
                lIgnoreOverride = True
                sxf.Measure(g)
                lIgnoreOverride = False
            End If
        End Sub
    End Class

    ' * * *

    Friend Class Draw_select
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Ascent of each case row: the larger of its value's and its test's ascent.
        ''' </summary>
        Private ascents As Single()
        ''' <summary>
        ''' Width of the curly bracket on the left.
        ''' </summary>
        Private curlyWidth As Single
        Private descents As Single()
        Private colonWidth As Single
        ''' <summary>
        ''' Gap unit: 30% of the Greek font's measured height. It pads the colon and the bracket.
        ''' </summary>
        Private offset As Single
        ''' <summary>
        ''' Width of the widest value, so every test starts in one column.
        ''' </summary>
        Private retColumnWidth As Single
        ''' <summary>
        ''' Array of tests for the cases form. Nothing means Layout and Draw use the plain form.
        ''' </summary>
        Private sxTest As SubexpressionArray
        Private sxRet As SubexpressionArray

        ''' <summary>
        ''' select(tests, values) with two arrays of the same size is drawn as cases: a curly
        ''' bracket and one row "value : test" per case. Any other call is drawn in the plain form.
        ''' </summary>
        Private Function IsCases(ByVal sxf As SubexpressionFunction) As Boolean
            ' The fields are reset first, so a failed check never leaves arrays from an earlier
            ' Measure.
            sxTest = Nothing
            sxRet = Nothing
            ' An exponent, a denominator, invalid arguments or a count other than two all rule out
            ' the cases form.
            If Not sxf.ArgsValid OrElse sxf.lFunctionArgs.Count <> 2 OrElse sxf.ExponentExpression IsNot Nothing OrElse sxf.DenominatorExpression IsNot Nothing Then Return False
            ' TryCast yields Nothing for non-array arguments, which also rules out the form.
            sxTest = TryCast(sxf.lFunctionArgs(0), SubexpressionArray)
            sxRet = TryCast(sxf.lFunctionArgs(1), SubexpressionArray)
            ' Rows pair up by index, so both arrays must hold the same number of items.
            If sxTest IsNot Nothing AndAlso sxRet IsNot Nothing AndAlso sxTest.SubexpressionCount = sxRet.SubexpressionCount Then Return True
            ' sxTest is cleared because Layout and Draw test it, not sxRet, to pick the form.
            sxTest = Nothing
            Return False
        End Function

        ''' <summary>
        ''' Sizes the cases form: one row per value/test pair, a bracket on the left and a colon
        ''' between the columns. IsCases also stores the arrays that Layout and Draw use.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            If Not IsCases(sxf) Then
                lIgnoreOverride = True
                sxf.Measure(g)
                lIgnoreOverride = False
                Exit Sub
            End If
            ' The Greek font sets the gap, colon, minus and bracket measurements.
            Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
            Dim tests() As Subexpression = sxTest.ToArray
            Dim rets() As Subexpression = sxRet.ToArray
            Dim retWidth, testWidth, height As Single
            ' Per-row extents are kept for Layout, which steps down row by row.
            ReDim ascents(tests.Length - 1)
            ReDim descents(tests.Length - 1)
            ' Each row's height is its deeper ascent plus deeper descent. Rows of 10 + 4 and 12 +
            ' 5 give a total of 31.
            For i As Integer = 0 To tests.Length - 1
                rets(i).Measure(g)
                tests(i).Measure(g)
                ascents(i) = Math.Max(rets(i).Ascent, tests(i).Ascent)
                descents(i) = Math.Max(rets(i).Descent, tests(i).Descent)
                retWidth = Math.Max(retWidth, rets(i).Width)
                testWidth = Math.Max(testWidth, tests(i).Width)
                height += ascents(i) + descents(i)
            Next
            ' The gap is 30% of the font height. It appears after the bracket and in the colon
            ' spacing.
            offset = TextRenderer.GetMeasuredHeight(fontGreek) * 0.3F
            ' The colon's width includes one gap, split evenly on both sides by Draw.
            colonWidth = g.MeasureString(":", fontGreek, 0, MathExpression.StringFormat).Width + offset
            ' The minus width is counted only for negated calls.
            negWidth = If(sxf.ImpliedNegative, g.MeasureString("-", fontGreek, 0, MathExpression.StringFormat).Width, 0)
            ' The curly bracket's width uses the same measurement routine as the parentheses.
            curlyWidth = SubexpressionParenthetical.MeasureLeftParenWidth(sxf, g, False, ParenTypeEnum.Curly)
            ' The value column ends where the colons start.
            retColumnWidth = retWidth
            ' The total is minus, bracket, gap, value column, colon and test column.
            sxf.Width = negWidth + curlyWidth + offset + retWidth + colonWidth + testWidth
            ' The rows are centred a little above the baseline, where a minus sign sits.
            sxf.lAscent = height / 2 + TextRenderer.GetBaselineOffset(fontGreek, g, TextRenderer.OffsetReferenceEnum.Top) * 0.3F
            ' The height is the sum of the rows.
            sxf.Height = height
        End Sub

        ''' <summary>
        ''' Uses the cases form only if the last Measure stored the arrays.
        ''' </summary>
        Protected Friend Overrides Sub Layout(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal cursorPosition As PointF)
            If sxTest Is Nothing Then
                lIgnoreOverride = True
                sxf.Layout(g, cursorPosition)
                lIgnoreOverride = False
                Exit Sub
            End If
            ' The anchor is set so Draw can place the minus and bracket.
            sxf.lRelativeAnchor = cursorPosition
            Dim tests() As Subexpression = sxTest.ToArray
            Dim rets() As Subexpression = sxRet.ToArray
            ' Rows start at the top of the node: the baseline minus the node's ascent, after the
            ' minus, bracket and gap.
            Dim pt As New PointF(cursorPosition.X + negWidth + curlyWidth + offset, cursorPosition.Y - sxf.lAscent)
            For i As Integer = 0 To tests.Length - 1
                ' Each row's baseline is its ascent below the previous row's bottom.
                pt.Y += ascents(i)
                rets(i).Layout(g, pt)
                ' Tests start after the widest value plus the colon width, so they line up in one
                ' column.
                tests(i).Layout(g, New PointF(pt.X + retColumnWidth + colonWidth, pt.Y))
                pt.Y += descents(i)
            Next
        End Sub

        ''' <summary>
        ''' Draws the minus, the curly bracket over the full height, each row, and a colon before
        ''' each test.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            If sxTest Is Nothing Then
                lIgnoreOverride = True
                sxf.Draw(g, anchor, pen)
                lIgnoreOverride = False
                Exit Sub
            End If
            Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
            ' The top offset converts baseline positions into text positions for "-" and ":".
            Dim top As Single = TextRenderer.GetBaselineOffset(fontGreek, g, TextRenderer.OffsetReferenceEnum.Top)
            Dim pt As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y)
            ' The minus is drawn only for negated calls. The bracket then moves right by negWidth,
            ' which is 0 otherwise.
            If sxf.ImpliedNegative Then g.DrawString("-", fontGreek, pen.Brush, pt.X, pt.Y - top, MathExpression.StringFormat)
            pt.X += negWidth
            ' The bracket spans the node's full height and ascent.
            SubexpressionParenthetical.DrawCurlyBracket(curlyWidth, sxf.Height, sxf.Ascent, g, pt, pen, False)
            Dim tests() As Subexpression = sxTest.ToArray
            Dim rets() As Subexpression = sxRet.ToArray
            ' Rows paint at positions from Layout, so Layout must run after Measure.
            For i As Integer = 0 To tests.Length - 1
                rets(i).Draw(g, anchor, pen)
                tests(i).Draw(g, anchor, pen)
                ' The colon starts offset/2 after the value column ends. Since colonWidth is the
                ' colon plus one offset, equal gaps remain on both sides.
                g.DrawString(":", fontGreek, pen.Brush, anchor.X + tests(i).RelativeAnchor.X - colonWidth + offset / 2, anchor.Y + tests(i).RelativeAnchor.Y - top, MathExpression.StringFormat)
            Next
        End Sub
    End Class

    ' * * *

    Friend Class Draw_sqrt
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Width of "M" in the Greek font. It is the unit for the radical's margins and is shared
        ''' with Draw_cuberoot.
        ''' </summary>
        Protected M_Width As Single

        ''' <summary>
        ''' Draws the radical as a six-point polyline over the arguments, then the arguments shifted
        ''' right, then any fraction bar and exponent.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            Dim pt As PointF
            Dim range(5) As PointF

            ' The radical spans the full numerator height measured in Measure.
            Dim nHeight As Single = sxf.numeratorHeight
            ' The hook of the radical fills the base width, which Measure set to at most one "M".
            Dim nWidth As Single = sxf.BaseExpression.Width
            Dim fInt As AtomFunction = sxf.BaseExpression.Atom

            pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X
            pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y

            If fInt.ImpliedNegative Then
                Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)

                pt.Y -= TextRenderer.GetBaselineOffset(fontGreek, g, TextRenderer.OffsetReferenceEnum.Top)
                g.DrawString("-", fontGreek, pen.Brush, pt, MathExpression.StringFormat)

                ' With a minus, the hook uses only the width after it.
                nWidth -= negWidth

                pt.X += negWidth
                pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y
            End If

            ' The point walks the outline. For width 12 and height 24, measured from the
            ' numerator's top-left, it visits (0,12), (1,10), (7,22), (12,1), then the overbar
            ' end, then a short drop of 2.
            For i As Integer = 0 To 5
                Select Case i
                    ' Start halfway down the numerator.
                    Case 0
                        pt.Y += (-sxf.numeratorAscent + nHeight / 2)
                    Case 1
                        pt.X += nWidth / 12
                        ' Small tick up and to the right.
                        pt.Y += -nHeight / 12
                    Case 2
                        ' Long stroke down to the bottom at half width.
                        pt.X += nWidth / 2
                        pt.Y += nHeight / 2
                    Case 3
                        pt.X += (nWidth / 2 - nWidth / 12)
                        ' Long stroke up to near the top, ending at the full hook width.
                        pt.Y -= 21 * nHeight / 24
                    Case 4
                        ' Overbar across the argument area, stopping 5% of an "M" short.
                        pt.X += (sxf.lParentheticalExpression.Width - 0.05 * M_Width)
                    Case 5
                        ' Short drop at the end of the overbar.
                        pt.Y += nHeight / 12
                End Select
                range(i) = pt
            Next

            ' The six points are joined in order with the node's pen.
            g.DrawLines(pen, range)

            pt = anchor
            ' The arguments move right by 0.15 "M" to clear the hook.
            pt.X += 0.15 * M_Width

            sxf.lParentheticalExpression.Draw(g, pt, pen)

            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Draw(g, anchor, pen)

                Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                g.DrawLine(pen, pt1, pt2)
            End If
            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Draw(g, anchor, pen)
            End If

        End Sub

        ''' <summary>
        ''' Sizes the hook, then pads the arguments so the radical has room above and to the right.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            sxf.BaseExpression.Measure(g)

            Dim ascent As Single
            Dim fInt As AtomFunction
            Dim fontBaseDescent As Single
            Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
            Dim size0 As Single

            fInt = sxf.BaseExpression.Atom

            ' "M" width is the margin unit for the radical.
            M_Width = (g.MeasureString("M", fontGreek, 0, MathExpression.StringFormat)).Width
            ' The hook is one "M" wide, or a third of the base height if that is smaller.
            size0 = Math.Min(M_Width, sxf.BaseExpression.Height / 3)
            negWidth = (g.MeasureString("-", fontGreek, 0, MathExpression.StringFormat)).Width
            If fInt.ImpliedNegative Then
                size0 += negWidth
            End If
            sxf.BaseExpression.Width = size0
            sxf.lSize = sxf.BaseExpression.Size
            ascent = sxf.BaseExpression.Ascent
            fontBaseDescent = sxf.BaseExpression.Descent

            ' The radical replaces the parentheses, so they are hidden.
            SubexpressionParenthetical.MakeImplicit(sxf.lParentheticalExpression)
            sxf.lParentheticalExpression.Measure(g)
            ' Extra room above for the overbar, below for balance, and to the right for the end
            ' drop.
            sxf.lParentheticalExpression.Ascent += 0.25 * M_Width
            sxf.lParentheticalExpression.Height += 0.5 * M_Width
            sxf.lParentheticalExpression.Width += 0.4 * M_Width

            ' The node's width covers the hook plus the padded arguments.
            sxf.Width += sxf.lParentheticalExpression.Width

            ascent = Math.Max(ascent, sxf.lParentheticalExpression.Ascent)
            fontBaseDescent = Math.Max(fontBaseDescent, sxf.lParentheticalExpression.Descent)

            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Measure(g)

                sxf.Width += sxf.ExponentExpression.Width

                ascent = Math.Max(ascent, SubexpressionCompound.GetExponentOffsetY(sxf.BaseExpression, sxf.ExponentExpression) + sxf.ExponentExpression.Ascent)
            End If

            sxf.numeratorWidth = sxf.Width
            sxf.numeratorAscent = ascent
            sxf.numeratorHeight = ascent + fontBaseDescent

            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Measure(g)
                sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontGreek)) * 0.3F
                ascent += sxf.numeratorDescent + sxf.fractionOffset
                fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
            End If

            ' Extra ascent so the overbar clears the content, including in the fraction case.
            ascent += (0.2 * M_Width)

            sxf.lAscent = ascent
            sxf.Height = ascent + fontBaseDescent
        End Sub
    End Class

    ' * * *

    Friend Class Draw_subarray_subtable
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Whether the call has two or three arguments, computed in Measure and read by Layout and
        ''' Draw.
        ''' </summary>
        Private argsValid As Boolean
        ''' <summary>
        ''' The array or table argument, drawn in place of the name.
        ''' </summary>
        Private sxArray As Subexpression
        ''' <summary>
        ''' Subscript built from the index arguments, drawn at the lower right of the array.
        ''' </summary>
        Private sxBot As SubexpressionParenthetical

        ''' <summary>
        ''' With two or three arguments, draws the array with its index subscript, plus any minus,
        ''' fraction bar and exponent.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            ' Uses the flag from the last Measure.
            If argsValid Then
                Dim fInt As AtomFunction = sxf.BaseExpression.Atom

                If fInt.ImpliedNegative Then
                    Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                    Dim pt As PointF

                    pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X
                    pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - TextRenderer.GetBaselineOffset(fontGreek, g, TextRenderer.OffsetReferenceEnum.Top)

                    g.DrawString("-", fontGreek, pen.Brush, pt, MathExpression.StringFormat)
                End If

                sxArray.Draw(g, anchor, pen)
                sxBot.Draw(g, anchor, pen)

                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Draw(g, anchor, pen)

                    Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                    Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                    g.DrawLine(pen, pt1, pt2)
                End If
                If sxf.ExponentExpression IsNot Nothing Then
                    sxf.ExponentExpression.Draw(g, anchor, pen)
                End If
            Else
                lIgnoreOverride = True
                sxf.Draw(g, anchor, pen)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Uses the generic node layout for the frame, then places the array over the base area and
        ''' the subscript at its lower right.
        ''' </summary>
        Protected Friend Overrides Sub Layout(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal cursorPosition As PointF)
            If argsValid Then
                ' Passing False makes the base class run the node's generic layout, so any
                ' exponent goes right after the base.
                Layout(sxf, g, cursorPosition, False)

                Dim fInt As AtomFunction = sxf.BaseExpression.Atom
                Dim pt As PointF

                pt = cursorPosition
                ' The array starts past the minus, at the base's anchor.
                pt.X = sxf.BaseExpression.RelativeAnchor.X + negWidth
                pt.Y = sxf.BaseExpression.RelativeAnchor.Y
                sxArray.Layout(g, pt)

                ' The subscript starts at the base's right edge.
                pt.X = sxf.BaseExpression.RelativeAnchor.X + sxf.BaseExpression.Width
                ' Its baseline is the base's descent below the base baseline.
                pt.Y = sxf.BaseExpression.RelativeAnchor.Y + sxf.BaseExpression.Descent
                sxBot.Layout(g, pt)
            Else
                lIgnoreOverride = True
                sxf.Layout(g, cursorPosition)
                lIgnoreOverride = False
            End If
        End Sub

        ''' <summary>
        ''' Accepts two arguments (array, index) or three (array, row, column).
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            ' Other counts fall back to the generic form and mark Layout and Draw to do the same.
            argsValid = (sxf.lFunctionArgs.Count = 2) OrElse (sxf.lFunctionArgs.Count = 3)

            If argsValid Then
                Dim ascent As Single
                Dim fInt As AtomFunction = sxf.BaseExpression.Atom
                Dim fontBaseDescent As Single
                Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)

                ' The array is measured first, because the base atom takes its size.
                sxArray = sxf.lFunctionArgs(0)
                sxArray.Measure(g)

                If fInt.ImpliedNegative Then
                    negWidth = (g.MeasureString("-", fontGreek, 0, MathExpression.StringFormat)).Width
                Else
                    negWidth = 0
                End If
                ' The array's own width grows by the minus width, so the minus fits before it.
                sxArray.Width += negWidth

                sxf.BaseExpression.Measure(g)
                ' The base atom takes the array's size and ascent, so the generic layout reserves
                ' room for it.
                sxf.BaseExpression.Size = sxArray.Size
                sxf.BaseExpression.Ascent = sxArray.Ascent

                ascent = sxf.BaseExpression.Ascent
                fontBaseDescent = sxf.BaseExpression.Descent

                ' Width starts as the widened array.
                sxf.Width = sxf.BaseExpression.Width

                ' The subscript is rebuilt each time: "arg1", or "arg1, arg2".
                sxBot = New SubexpressionParenthetical(sxf.lParentExpression, True, False)
                sxBot.AddSubexpression(sxf.lFunctionArgs(1))
                If sxf.FunctionArgs.Count > 2 Then
                    sxBot.AddSubexpression(New SubexpressionAtom(sxf.lParentExpression, New AtomText(sxf.lParentExpression, ", ")))
                    sxBot.AddSubexpression(sxf.lFunctionArgs(2))
                End If

                ' The subscript moves one exponent level up.
                sxBot.ExponentLevel = sxf.ExponentLevel + 1
                sxBot.Measure(g)
                ' Descent grows by the subscript's descent, since it hangs below the array.
                fontBaseDescent += sxBot.Descent

                ' Parentheses are hidden and given zero size, because the array takes their place.
                SubexpressionParenthetical.MakeImplicit(sxf.lParentheticalExpression)

                sxf.lParentheticalExpression.Width = 0
                sxf.lParentheticalExpression.Height = 0
                sxf.lParentheticalExpression.Ascent = 0

                ' Without an exponent, the subscript's width is added after the array.
                If sxf.ExponentExpression Is Nothing Then
                    sxf.Width += sxBot.Width
                Else
                    sxf.ExponentExpression.Measure(g)

                    ascent = Math.Max(ascent, SubexpressionCompound.GetExponentOffsetY(sxf.BaseExpression, sxf.ExponentExpression) + sxf.ExponentExpression.Ascent)

                    ' With an exponent, it stacks above the subscript, so only the wider of the
                    ' two counts.
                    sxf.Width += Math.Max(sxBot.Width, sxf.ExponentExpression.Width)
                End If

                sxf.numeratorWidth = sxf.Width
                sxf.numeratorAscent = ascent
                sxf.numeratorHeight = ascent + fontBaseDescent

                If sxf.DenominatorExpression IsNot Nothing Then
                    sxf.DenominatorExpression.Measure(g)
                    sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                    sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontGreek)) * 0.3F
                    ascent += sxf.numeratorDescent + sxf.fractionOffset
                    fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
                End If

                sxf.lAscent = ascent
                sxf.Height = ascent + fontBaseDescent
            Else
                lIgnoreOverride = True
                sxf.Measure(g)
                lIgnoreOverride = False
            End If
        End Sub
    End Class

    ' * * *

    Friend Class Draw_sum
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Draws the text "S", or "-S", in the Greek font in place of the name, then the arguments,
        ''' fraction bar and exponent.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            Dim fInt As AtomFunction = sxf.BaseExpression.Atom
            Dim fontGreek As Font
            Dim pt As PointF
            Dim s As String

            ' The same string as in Measure, so the painted width matches the measured base width.
            s = "S"

            If fInt.ImpliedNegative Then
                s = "-S"
            End If

            fontGreek = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
            pt = anchor

            pt.X += sxf.BaseExpression.RelativeAnchor.X
            pt.Y += (sxf.BaseExpression.RelativeAnchor.Y - sxf.BaseExpression.Ascent)

            ' The point is the base's top, computed as baseline minus base ascent.
            g.DrawString(s, fontGreek, pen.Brush, pt, MathExpression.StringFormat)

            sxf.lParentheticalExpression.Draw(g, anchor, pen)

            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Draw(g, anchor, pen)

                Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                g.DrawLine(pen, pt1, pt2)
            End If
            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Draw(g, anchor, pen)
            End If
        End Sub

        ''' <summary>
        ''' Replaces the name's width with the width of the "S" string and then follows the generic
        ''' sizing.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            sxf.BaseExpression.Measure(g)

            Dim ascent As Single
            Dim fInt As AtomFunction
            Dim fontBaseDescent As Single
            Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
            Dim size0 As Single

            fInt = sxf.BaseExpression.Atom

            Dim s As String

            s = "S"

            If fInt.ImpliedNegative Then
                s = "-S"
            End If

            ' The minus is inside the measured string, so no separate negWidth is needed.
            size0 = (g.MeasureString(s, fontGreek, 0, MathExpression.StringFormat)).Width

            sxf.BaseExpression.Width = size0
            sxf.lSize = sxf.BaseExpression.Size
            ascent = sxf.BaseExpression.Ascent
            fontBaseDescent = sxf.BaseExpression.Descent

            sxf.lParentheticalExpression.Measure(g)

            sxf.Width += sxf.lParentheticalExpression.Width

            ascent = Math.Max(ascent, sxf.lParentheticalExpression.Ascent)
            fontBaseDescent = Math.Max(fontBaseDescent, sxf.lParentheticalExpression.Descent)

            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Measure(g)

                sxf.Width += sxf.ExponentExpression.Width

                ascent = Math.Max(ascent, SubexpressionCompound.GetExponentOffsetY(sxf.BaseExpression, sxf.ExponentExpression) + sxf.ExponentExpression.Ascent)
            End If

            sxf.numeratorWidth = sxf.Width
            sxf.numeratorAscent = ascent
            sxf.numeratorHeight = ascent + fontBaseDescent

            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Measure(g)
                sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontGreek)) * 0.3F
                ascent += sxf.numeratorDescent + sxf.fractionOffset
                fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
            End If

            sxf.lAscent = ascent
            sxf.Height = ascent + fontBaseDescent
        End Sub
    End Class

    ' * * *

    Friend Class Draw_transpose
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Draws the argument followed by a raised "T" at its right end, plus any minus, fraction
        ''' bar and exponent.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            Dim offset As Single
            Dim fInt As AtomFunction = sxf.BaseExpression.Atom
            Dim fontSymbol As Font
            Dim fontT As Font
            Dim pt As PointF

            ' The minus is drawn in the Greek font at the base anchor.
            fontSymbol = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)

            pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X
            pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - TextRenderer.GetBaselineOffset(fontSymbol, g, TextRenderer.OffsetReferenceEnum.Top)
            If fInt.ImpliedNegative Then
                g.DrawString("-", fontSymbol, pen.Brush, pt, MathExpression.StringFormat)
                pt.X += negWidth
            End If
            sxf.lParentheticalExpression.Draw(g, anchor, pen)

            ' "T" uses the default font one exponent level up.
            fontT = sxf.lParentExpression.GetFont(sxf.lExponentLevel + 1, FontContextEnum.Default)
            offset = TextRenderer.GetBaselineOffset(fontT, g, TextRenderer.OffsetReferenceEnum.Top)
            ' The "T" ends at the parenthetical's right edge. Measure had widened the
            ' parenthetical by the width of the "T".
            pt.X += sxf.lParentheticalExpression.Width - (g.MeasureString("T", fontT, 0, MathExpression.StringFormat)).Width
            ' It is raised by 30% of the argument's ascent, then moved up by the font's top offset
            ' to get the text position.
            pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - 0.3F * sxf.lParentheticalExpression.Ascent - offset
            g.DrawString("T", fontT, pen.Brush, pt, MathExpression.StringFormat)

            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Draw(g, anchor, pen)

                Dim pt1 As New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                Dim pt2 As New PointF(pt1.X + sxf.Width, pt1.Y)

                g.DrawLine(pen, pt1, pt2)
            End If
            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Draw(g, anchor, pen)
            End If
        End Sub

        ''' <summary>
        ''' Hides the name, adds the "T" width to the argument area, and makes sure the ascent
        ''' covers the raised "T".
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            sxf.BaseExpression.Measure(g)

            Dim ascent, offset As Single
            Dim fInt As AtomFunction
            Dim fontBaseDescent As Single
            Dim fontSymbol As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
            Dim fontT As Font
            Dim size0 As Single

            fInt = sxf.BaseExpression.Atom

            ' The minus width is always measured, and base width includes it only for negated
            ' calls.
            negWidth = (g.MeasureString("-", fontSymbol, 0, MathExpression.StringFormat)).Width
            If fInt.ImpliedNegative Then
                size0 += negWidth
            End If
            sxf.BaseExpression.Width = size0
            sxf.lSize = sxf.BaseExpression.Size
            ascent = sxf.BaseExpression.Ascent
            fontBaseDescent = sxf.BaseExpression.Descent

            ' The parentheses are hidden, so only the argument and the "T" show.
            SubexpressionParenthetical.MakeImplicit(sxf.lParentheticalExpression)

            sxf.lParentheticalExpression.Measure(g)

            fontT = sxf.lParentExpression.GetFont(sxf.lExponentLevel + 1, FontContextEnum.Default)
            offset = TextRenderer.GetBaselineOffset(fontT, g, TextRenderer.OffsetReferenceEnum.Top)
            ' Widening the parenthetical reserves the "T" inside the area that the base class
            ' layout gives to the arguments.
            sxf.lParentheticalExpression.Width += (g.MeasureString("T", fontT, 0, MathExpression.StringFormat)).Width

            sxf.Width += sxf.lParentheticalExpression.Width
            ascent = Math.Max(ascent, sxf.lParentheticalExpression.Ascent)
            fontBaseDescent = Math.Max(fontBaseDescent, sxf.lParentheticalExpression.Descent)

            ' Ascent must reach the top of the raised "T". Ascent 20 and offset 8 give max(20, 14)
            ' = 20.
            ascent = Math.Max(ascent, 0.3F * ascent + offset)

            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Measure(g)

                sxf.Width += sxf.ExponentExpression.Width

                ' The exponent uses the same 30% raise.
                ascent = Math.Max(ascent, 0.3F * ascent + sxf.ExponentExpression.Ascent)
            End If

            sxf.numeratorWidth = sxf.Width
            sxf.numeratorAscent = ascent
            sxf.numeratorHeight = ascent + fontBaseDescent

            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Measure(g)
                sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontSymbol)) * 0.3F
                ascent += sxf.numeratorDescent + sxf.fractionOffset
                fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
            End If

            sxf.lAscent = ascent
            sxf.Height = ascent + fontBaseDescent
        End Sub
    End Class

    ' * * *

    Friend Class Draw_unitvector
        Inherits SubexpressionFunction.DrawSpecialHandler

        ''' <summary>
        ''' Draws the argument with a horizontal line over it, plus any minus, fraction bar and
        ''' exponent.
        ''' </summary>
        Protected Friend Overrides Sub Draw(ByVal sxf As SubexpressionFunction, ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
            Dim fInt As AtomFunction = sxf.BaseExpression.Atom
            Dim fontGreek As Font
            Dim pt1, pt2, pt As PointF

            If fInt.ImpliedNegative Then
                fontGreek = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
                pt.X = anchor.X + sxf.BaseExpression.RelativeAnchor.X
                pt.Y = anchor.Y + sxf.BaseExpression.RelativeAnchor.Y - TextRenderer.GetBaselineOffset(fontGreek, g, TextRenderer.OffsetReferenceEnum.Top)

                g.DrawString("-", fontGreek, pen.Brush, pt, MathExpression.StringFormat)

                pt.X += negWidth
            End If

            sxf.lParentheticalExpression.Draw(g, anchor, pen)

            ' The line sits at 80% of the argument's ascent above its baseline.
            pt1 = New PointF(anchor.X + sxf.lParentheticalExpression.RelativeAnchor.X, anchor.Y + sxf.lParentheticalExpression.RelativeAnchor.Y - 0.8 * sxf.lParentheticalExpression.Ascent)
            ' It spans the argument's full width.
            pt2 = New PointF(pt1.X + sxf.lParentheticalExpression.Width, pt1.Y)
            g.DrawLine(pen, pt1, pt2)

            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Draw(g, anchor, pen)

                pt1 = New PointF(anchor.X + sxf.lRelativeAnchor.X, anchor.Y + sxf.lRelativeAnchor.Y - sxf.fractionOffset)
                pt2 = New PointF(pt1.X + sxf.Width, pt1.Y)

                g.DrawLine(pen, pt1, pt2)
            End If
            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Draw(g, anchor, pen)
            End If
        End Sub

        ''' <summary>
        ''' Hides the name and shows the argument without parentheses. The overline adds no size.
        ''' </summary>
        Protected Friend Overrides Sub Measure(ByVal sxf As SubexpressionFunction, ByVal g As Graphics)
            sxf.BaseExpression.Measure(g)

            Dim ascent As Single
            Dim fInt As AtomFunction
            Dim fontBaseDescent As Single
            Dim fontGreek As Font = sxf.lParentExpression.GetFont(sxf.lExponentLevel, FontContextEnum.Greek)
            Dim size0 As Single

            fInt = sxf.BaseExpression.Atom

            negWidth = g.MeasureString("-", fontGreek, 0, MathExpression.StringFormat).Width

            If fInt.ImpliedNegative Then
                size0 += negWidth
            End If

            ' The base keeps its measured height but takes only the minus width, or 0.
            sxf.BaseExpression.Width = size0
            sxf.lSize = sxf.BaseExpression.Size
            ascent = sxf.BaseExpression.Ascent
            fontBaseDescent = sxf.BaseExpression.Descent

            ' The parentheses are hidden so the overline covers only the argument.
            SubexpressionParenthetical.MakeImplicit(sxf.lParentheticalExpression)

            sxf.lParentheticalExpression.Measure(g)

            sxf.Width += sxf.lParentheticalExpression.Width

            ascent = Math.Max(ascent, sxf.lParentheticalExpression.Ascent)
            fontBaseDescent = Math.Max(fontBaseDescent, sxf.lParentheticalExpression.Descent)

            If sxf.ExponentExpression IsNot Nothing Then
                sxf.ExponentExpression.Measure(g)

                sxf.Width += sxf.ExponentExpression.Width

                ascent = Math.Max(ascent, SubexpressionCompound.GetExponentOffsetY(sxf.BaseExpression, sxf.ExponentExpression) + sxf.ExponentExpression.Ascent)
            End If

            sxf.numeratorWidth = sxf.Width
            sxf.numeratorAscent = ascent
            sxf.numeratorHeight = ascent + fontBaseDescent

            If sxf.DenominatorExpression IsNot Nothing Then
                sxf.DenominatorExpression.Measure(g)
                sxf.Width = Math.Max(sxf.DenominatorExpression.Width, sxf.Width)
                sxf.fractionOffset = (TextRenderer.GetMeasuredHeight(fontGreek)) * 0.3F
                ascent += sxf.numeratorDescent + sxf.fractionOffset
                fontBaseDescent = sxf.DenominatorExpression.Height - sxf.fractionOffset
            End If

            sxf.lAscent = ascent
            sxf.Height = ascent + fontBaseDescent
        End Sub
    End Class

End Class
End Namespace
