' Atom for a true/false literal; TryParse builds it from text and Clone copies it for another
' expression.
Namespace MathExpressions
  Friend Class AtomBoolean : Inherits Atom

    Friend ReadOnly Property Value() As Boolean
      Get
        Return lValue
      End Get
    End Property

    Public Overrides ReadOnly Property AtomType() As AtomTypeEnum
      Get
        Return AtomTypeEnum.Boolean
      End Get
    End Property

    Friend Overrides Function Clone(expr As IExpression) As Atom
      Dim ab As New AtomBoolean(expr, Me.lValue)

      Match(Me, ab)

      Return ab
    End Function


    Friend Sub New(expr As IExpression, value As Boolean)
      MyBase.New(expr, value.ToString)

      Me.lValue = value
    End Sub

    Friend Shared Function TryParse(expr As IExpression, s As String, ByRef returnAtom As AtomBoolean) As Boolean
      Dim b As Boolean

      ' Accepts "true" or "false" in any letter case; the symbol becomes Boolean.ToString, e.g.
      ' "TRUE" gives symbol "True". On failure returnAtom is left unchanged.
      If Boolean.TryParse(s.ToUpper, b) Then
        returnAtom = New AtomBoolean(expr, b)
        Return True
      End If

      Return False
    End Function


    Private lValue As Boolean

  End Class
End Namespace
