Imports System.Drawing
Namespace MathExpressions
''' <summary>
''' Wraps a single AtomOperator so that it can sit in the sub-expression tree. Measure copies the
''' atom's size and ascent, Layout records only the position, and Draw adds that position to the
''' outer anchor and hands off to the atom.
''' </summary>
Friend Class SubexpressionOperator
  Inherits Subexpression

#Region "Attributes"
  Private lAtom As AtomOperator
#End Region

#Region "Properties/Methods"

  Friend ReadOnly Property Atom() As AtomOperator
    Get
      Return lAtom
    End Get
  End Property

  Friend Overrides Property ExponentLevel() As Integer
    Get
      Return MyBase.ExponentLevel
    End Get
    Set(ByVal value As Integer)
      lExponentLevel = value
      ' The level is forwarded to the atom, so the atom is measured and drawn at the same exponent
      ' level as this wrapper.
      lAtom.ExponentLevel = value
    End Set
  End Property

  Public Overrides ReadOnly Property SubexpressionType() As SubexpressionTypeEnum
    Get
      Return SubexpressionTypeEnum.[Operator]
    End Get
  End Property

  Protected Friend Overrides Sub Clear()
    ' Do nothing.
  End Sub

  Public Overrides Function CloneForEval() As Subexpression
    ' The atom is cloned against the same parent expression, so the copy does not share the atom
    ' with the original.
    Return New SubexpressionOperator(lParentExpression, lAtom.Clone(lParentExpression))
  End Function

  Friend Overrides Sub Draw(ByVal g As Graphics, ByVal anchor As PointF, ByVal pen As Pen)
    Dim p As New PointF(anchor.X + Me.RelativeAnchor.X, anchor.Y + Me.RelativeAnchor.Y)
    lAtom.Draw(g, p, pen)
  End Sub

  Friend Overrides Sub Layout(ByVal g As Graphics, ByVal cursorPosition As PointF)
    ' An operator has no children, so laying it out only means storing where its baseline starts.
    lRelativeAnchor = cursorPosition
  End Sub

  Friend Overrides Sub Measure(ByVal g As Graphics)

    lAtom.Measure(g)
    lSize = lAtom.Size
    lAscent = lAtom.Ascent
  End Sub

  Friend Sub New(ByVal mx As MathExpression, ByVal atom As AtomOperator)
    MyBase.New(mx)

    lAtom = atom
  End Sub

  Public Overrides Function ToString() As String
    Return "sxOp(" + lAtom.ToString() + ")"
  End Function

#End Region

End Class
End Namespace
