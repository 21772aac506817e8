' Represents a sub-expression of up to three operands: a base, plus an optional exponent and an
' optional denominator, shown as a superscript and as a stacked fraction. The three property
' setters keep each child's parent link, slot and exponent level in step with this node. Measure
' must run before Layout, because Layout centres the children inside the Width that Measure
' computed and uses the fractionOffset it stored. Draw then only renders the positions Layout
' recorded. Evaluate raises the base to the exponent first, then divides by the denominator.
' Polish collapses a node that has only a base into that base.
Imports System.Drawing
Namespace MathExpressions
Public Class SubexpressionCompound
  Inherits SubexpressionOperand

#Region "Attributes"
  Private lBaseExpression As SubexpressionOperand
  Private lDenominatorExpression As SubexpressionOperand
  Private lExponentExpression As SubexpressionOperand
  ''' <summary>
  ''' Vertical distance from the baseline up to the fraction bar; it is set in Measure from the font
  ''' height and read later by Layout and Draw.
  ''' </summary>
  Protected fractionOffset As Single
#End Region

#Region "Constants"
  Protected Const exponentFactor As Single = 0.3           ' Exponent offset is .3 times the base's ascent.
  Protected Const exponentFactor1 As Single = 1.2          ' Extra space to carve out from top of base for top of exponent.
  Protected Const fractionFactor As Single = 0.3           ' Offset between the two components of the fraction as multiple of the font height.
#End Region

#Region "Properties/Methods"

  ' Base expression.
  Friend Property BaseExpression() As SubexpressionOperand
    Get
      Return lBaseExpression
    End Get
    Set(ByVal Value As SubexpressionOperand)
      ' Invalidate previous.
      If Not lBaseExpression Is Nothing Then
        ' Detach the outgoing child so it no longer reports this node as its parent or Base as its
        ' slot.
        lBaseExpression.AssignToCompoundExpression(Nothing, ComponentEnum.None)
      End If

      ' Assign new. 
      lBaseExpression = Value

      If Not lBaseExpression Is Nothing Then
        Value.AssignToCompoundExpression(Me, ComponentEnum.Base)
        ' A base sits on the same exponent level as the compound itself.
        Value.ExponentLevel = Me.ExponentLevel
      End If
    End Set
  End Property

  ' Access to components of compound expression.
  Default Friend Property Component(ByVal type As ComponentEnum) As SubexpressionOperand
    Get
      Select Case type
        Case ComponentEnum.Base : Return lBaseExpression
        Case ComponentEnum.Denominator : Return DenominatorExpression
        Case ComponentEnum.Exponent : Return ExponentExpression
        Case Else : Return Nothing
      End Select
    End Get
    Set(ByVal Value As SubexpressionOperand)
      Select Case type
        Case ComponentEnum.Base : BaseExpression = Value
        Case ComponentEnum.Denominator : DenominatorExpression = Value
        Case ComponentEnum.Exponent : ExponentExpression = Value
        ' Only the three operand slots can be assigned; None and Compound reach this branch and
        ' throw.
        Case Else : Throw New Exception("Not allowed")
      End Select
    End Set
  End Property

  ' Expression in denominator (only for '/' operator).
  Friend Property DenominatorExpression() As SubexpressionOperand
    Get
      Return lDenominatorExpression
    End Get
    Set(ByVal Value As SubexpressionOperand)
      ' Invalidate previous.
      If Not lDenominatorExpression Is Nothing Then
        lDenominatorExpression.AssignToCompoundExpression(Nothing, ComponentEnum.None)
      End If

      ' Assign new. 
      lDenominatorExpression = Value

      If Not lDenominatorExpression Is Nothing Then
        lDenominatorExpression.AssignToCompoundExpression(Me, ComponentEnum.Denominator)
        lDenominatorExpression.ExponentLevel = Me.ExponentLevel
      End If
    End Set
  End Property

  ' Expression after '^' operator (exponent).
  Friend Property ExponentExpression() As SubexpressionOperand
    Get
      Return lExponentExpression
    End Get
    Set(ByVal Value As SubexpressionOperand)
      ' Invalidate previous.
      If Not lExponentExpression Is Nothing Then
        lExponentExpression.AssignToCompoundExpression(Nothing, ComponentEnum.None)
      End If

      ' Assign new. 
      lExponentExpression = Value

      If Not lExponentExpression Is Nothing Then
        lExponentExpression.AssignToCompoundExpression(Me, ComponentEnum.Exponent)
        ' The exponent is one level deeper than this node, so a^b^c places c at this level plus
        ' two.
        lExponentExpression.ExponentLevel = Me.ExponentLevel + 1
      End If
    End Set
  End Property

  ' Exponent level. The exponent level is increased by one from just the Nth. level to the N+1th.
  Friend Overloads Overrides Property ExponentLevel() As Integer
    Get
      Return lExponentLevel
    End Get
    Set(ByVal value As Integer)
      lExponentLevel = value
      ' The new level cascades down the tree, since each child's own setter passes it on to its
      ' children.
      lBaseExpression.ExponentLevel = Me.ExponentLevel

      If Not lDenominatorExpression Is Nothing Then
        lDenominatorExpression.ExponentLevel = Me.ExponentLevel
      End If

      If Not lExponentExpression Is Nothing Then
        lExponentExpression.ExponentLevel = Me.ExponentLevel + 1
      End If
    End Set
  End Property

  Public Overrides ReadOnly Property SubexpressionType() As SubexpressionTypeEnum
    Get
      Return SubexpressionTypeEnum.Compound
    End Get
  End Property

  Public Overrides Function CloneForEval() As Subexpression
    ' The clone gets the parent expression and a cloned base through the constructor, which
    ' attaches the base via the BaseExpression setter.
    Dim cs As New SubexpressionCompound(lParentExpression, lBaseExpression.CloneForEval())

    ' These two fields are assigned directly rather than through the property setters.
    If (Not lDenominatorExpression Is Nothing) Then cs.lDenominatorExpression = lDenominatorExpression.CloneForEval()
    If (Not lExponentExpression Is Nothing) Then cs.lExponentExpression = lExponentExpression.CloneForEval()

    Return cs
  End Function

  Friend Overrides Sub Draw(ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
    ' Each child is drawn at the same outer anchor because its RelativeAnchor, set in Layout,
    ' already holds its offset.
    lBaseExpression.Draw(g, anchor, pen)

    If Not DenominatorExpression Is Nothing Then
      DenominatorExpression.Draw(g, anchor, pen)

      ' The bar is drawn fractionOffset above this node's baseline, the same height Layout used
      ' for fractionAnchor, and spans the full measured Width.
      Dim p1 As PointF = New PointF(anchor.X + lRelativeAnchor.X, anchor.Y + lRelativeAnchor.Y - fractionOffset)
      Dim p2 As PointF = New PointF(p1.X + Width, p1.Y)

      g.DrawLine(pen, p1, p2)
    End If

    If Not ExponentExpression Is Nothing Then
      ExponentExpression.Draw(g, anchor, pen)
    End If
  End Sub

  Public Overrides Function Evaluate(ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
    If Not lBaseExpression Is Nothing Then
      If Not lBaseExpression.Evaluate(returnValue, errorMessage) Then Return False
    Else
      ' With no base the function returns the Boolean default False and leaves errorMessage as it
      ' was.
      Exit Function
    End If

    If Not ExponentExpression Is Nothing Then
      Dim exponent As New GeneralValue

      If Not ExponentExpression.Evaluate(exponent, errorMessage) Then Return False

      ' The power is applied before the division, so base 2, exponent 3 and denominator 4 give 2^3
      ' / 4 = 2.
      If Not GeneralValue.Operate(returnValue, OperatorTypeEnum.PowerOf, exponent, returnValue, errorMessage) Then Return False
    End If

    If Not DenominatorExpression Is Nothing Then
      Dim denominator As New GeneralValue

      If Not DenominatorExpression.Evaluate(denominator, errorMessage) Then Return False

      If Not GeneralValue.Operate(returnValue, OperatorTypeEnum.DividedBy, denominator, returnValue, errorMessage) Then Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Returns how far the exponent's baseline is raised above the base's baseline. For base ascent
  ''' 10, exponent height 6 and descent 2: 3 + 6 = 9 is not above 12, so the result is 12 - (3 + 2)
  ''' = 7. With exponent height 12 and descent 3, 3 + 12 = 15 exceeds 12, so the result is 3 + 3 =
  ''' 6.
  ''' </summary>
  Public Shared Function GetExponentOffsetY(ByVal baseExpression As SubexpressionOperand, ByVal exponentExpression As SubexpressionOperand) As Single
    If exponentFactor * baseExpression.Ascent + exponentExpression.Height > exponentFactor1 * baseExpression.Ascent Then
      Return exponentFactor * baseExpression.Ascent + exponentExpression.Descent
    Else
      Return exponentFactor1 * baseExpression.Ascent - (exponentFactor * baseExpression.Ascent + exponentExpression.Descent)
    End If
  End Function

  Friend Overrides Sub Layout(ByVal g As Graphics, ByVal cursorPosition As PointF)
    ' Stores this node's baseline-left position; Draw adds it to the outer anchor when it places
    ' the fraction bar.
    lRelativeAnchor = cursorPosition

    ' Street names to make code more readable.
    Dim baseExpr As SubexpressionOperand = BaseExpression
    Dim exponentExpr As SubexpressionOperand = ExponentExpression
    Dim denominatorExpr As SubexpressionOperand = DenominatorExpression

    Dim fractionAnchor As PointF
    Dim baseAnchor, offsetVector As PointF

    ' We assume there will always be a base expression.

    If (exponentExpr Is Nothing AndAlso denominatorExpr Is Nothing) Then
      ' baseExpr but no exponent or denominator Expr.
      baseExpr.Layout(g, cursorPosition)

    ElseIf (exponentExpr Is Nothing AndAlso denominatorExpr IsNot Nothing) Then
      ' baseExpr and denominatorExpr, but NO exponentExpr.
      fractionAnchor = New PointF(cursorPosition.X, cursorPosition.Y - fractionOffset)

      ' The numerator is centred in Width, and its baseline is lifted by its descent so that its
      ' lowest point rests on the bar.
      baseExpr.Layout(g, New PointF(fractionAnchor.X + (Width - baseExpr.Width) / 2, fractionAnchor.Y - baseExpr.Descent))
      ' The denominator's baseline is dropped by its ascent so that its top hangs just below the
      ' bar.
      denominatorExpr.Layout(g, New PointF(fractionAnchor.X + (Width - denominatorExpr.Width) / 2, fractionAnchor.Y + denominatorExpr.Ascent))

    ElseIf (denominatorExpr Is Nothing AndAlso exponentExpr IsNot Nothing) Then
      ' baseExpr and exponentExpr, but NO denominatorExpr.
      baseExpr.Layout(g, cursorPosition)
      exponentExpr.Layout(g, New PointF(cursorPosition.X + baseExpr.Width, cursorPosition.Y - GetExponentOffsetY(baseExpr, exponentExpr)))

    ElseIf (exponentExpr IsNot Nothing AndAlso denominatorExpr IsNot Nothing) Then
      fractionAnchor = New PointF(cursorPosition.X, cursorPosition.Y - fractionOffset)
      baseAnchor = fractionAnchor
      offsetVector = New PointF(0, GetExponentOffsetY(baseExpr, exponentExpr))

      ' The base and the exponent are centred together as one block. The base starts at half the
      ' leftover width, and the exponent starts right after the base.
      baseExpr.Layout(g, New PointF(baseAnchor.X + (Width - baseExpr.Width - exponentExpr.Width) / 2, baseAnchor.Y - baseExpr.Descent))
      ' The exponent is raised by the GetExponentOffsetY distance above the base's baseline. That
      ' baseline sits above the bar here, not on the cursor line.
      exponentExpr.Layout(g, New PointF(baseAnchor.X + (Width + baseExpr.Width - exponentExpr.Width) / 2, baseAnchor.Y - baseExpr.Descent - offsetVector.Y))
      denominatorExpr.Layout(g, New PointF(fractionAnchor.X + (Width - denominatorExpr.Width) / 2, fractionAnchor.Y + denominatorExpr.Ascent))

    End If
  End Sub

  Friend Overrides Sub Measure(ByVal g As Graphics)
    lBaseExpression.Measure(g)
    ' Size starts as the base's size, and then each optional part widens or heightens it.
    lSize = lBaseExpression.Size

    Dim ascent As Single = lBaseExpression.Ascent
    Dim descent As Single = lBaseExpression.Descent

    If Not ExponentExpression Is Nothing Then
      ExponentExpression.Measure(g)
      Width += ExponentExpression.Width
      ' Ascent becomes the greater of the base's own ascent and the exponent's raised top edge.
      ascent = Math.Max(lBaseExpression.Ascent, GetExponentOffsetY(lBaseExpression, lExponentExpression) + lExponentExpression.Ascent)
    End If

    If Not DenominatorExpression Is Nothing Then
      DenominatorExpression.Measure(g)
      ' With a fraction the width is the wider of the numerator block and the denominator, and the
      ' narrower one is centred by Layout.
      Width = Math.Max(DenominatorExpression.Width, Me.Width)
      Dim font As Font = lParentExpression.GetFont(lExponentLevel, FontContextEnum.Greek)
      ' The gap is 0.3 of the font height at this exponent level; a font height of 20 gives an
      ' offset of 6.
      fractionOffset = TextRenderer.GetMeasuredHeight(font) * fractionFactor

      ' Worked example: with an offset of 6, a numerator with ascent 10 and descent 4, and a
      ' denominator with height 14, ascent is 10 + 4 + 6 = 20. Descent is 14 - 6 = 8, so the
      ' height is 28.
      ascent += lBaseExpression.Descent + fractionOffset
      descent = DenominatorExpression.Height - fractionOffset
    End If

    lAscent = ascent
    Height = ascent + descent
  End Sub

  Friend Sub New(ByVal expr As IExpression, ByVal baseSubexpression As SubexpressionOperand)
    MyBase.New(expr)

    BaseExpression = baseSubexpression
    ' The child's slot is set by the setter above, while this node marks itself as Compound until
    ' a parent compound reassigns it.
    lComponentType = ComponentEnum.Compound
  End Sub

  Protected Friend Overrides Function Polish(ByRef transformedSubexpression As Subexpression) As Boolean
    Dim polishedSubexpression As SubexpressionOperand = Nothing

    ' The base is polished a single time. The denominator and the exponent below are polished
    ' repeatedly, until their Polish calls return False.
    If (BaseExpression.Polish(polishedSubexpression)) Then BaseExpression = polishedSubexpression

    ' For convenience, this expression may go from being composite to being simple.
    If (DenominatorExpression Is Nothing AndAlso ExponentExpression Is Nothing) Then
      ' When only a base remains, the base is handed back as the replacement and True tells the
      ' caller to swap this node out.
      transformedSubexpression = lBaseExpression
      Return True
    End If

    If Not DenominatorExpression Is Nothing Then
      While (DenominatorExpression.Polish(polishedSubexpression))
        DenominatorExpression = polishedSubexpression
      End While
    End If

    If Not ExponentExpression Is Nothing Then
      While (ExponentExpression.Polish(polishedSubexpression))
        ExponentExpression = polishedSubexpression
      End While
    End If

    ' False means this node stays in place, though its children may have been replaced.
    Return False
  End Function

  Public Overrides Function ToString() As String
    Dim s As String = "sxCm(" + lBaseExpression.ToString()
    ' The exponent is printed before the denominator, which matches the order used in Evaluate.
    If (Not lExponentExpression Is Nothing) Then s &= " ^" & lExponentExpression.ToString()
    If (Not lDenominatorExpression Is Nothing) Then s &= " /" & lDenominatorExpression.ToString()
    s &= ")"
    Return s

  End Function

#End Region

End Class
End Namespace
