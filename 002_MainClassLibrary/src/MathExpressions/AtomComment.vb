' Text atom whose render mode is taken from the owning expression's RenderTextMode when
' constructed; its atom type is AtomText's.
Namespace MathExpressions
  Friend Class AtomComment : Inherits AtomText

    Public Overloads Overrides ReadOnly Property AtomType() As AtomTypeEnum
      Get
        Return MyBase.AtomType
      End Get
    End Property

    Friend Sub New(expr As IExpression, text As String)
      MyBase.New(expr, text)

      Me.RenderMode = CType(expr.RenderTextMode, TextRenderer.RenderModeEnum)
    End Sub
  End Class
End Namespace
