' Symbol atom typed as a function, optionally tied to the MathExpression that defines it;
' IsDefinedByExpression becomes True only through the three-argument constructor or by copying in
' Clone.
Namespace MathExpressions
  Friend Class AtomFunction : Inherits AtomSymbol

    Public Overrides ReadOnly Property AtomType() As AtomTypeEnum
      Get
        Return AtomTypeEnum.Function
      End Get
    End Property

    ''' <summary>
    ''' The setter changes the expression but leaves IsDefinedByExpression as it was.
    ''' </summary>
    Friend Property DefiningExpression() As MathExpression
      Get
        Return Me.lDefiningExpression
      End Get
      Set(value As MathExpression)
        Me.lDefiningExpression = value
      End Set
    End Property

    Friend ReadOnly Property IsDefinedByExpression() As Boolean
      Get
        Return Me.lIsDefinedByExpression
      End Get
    End Property

    Friend Overrides Function Clone(expr As IExpression) As Atom
      Dim af As New AtomFunction(expr, Me.lSymbol)

      Match(Me, af)

      ' The defining expression is shared by reference, not cloned, so the copy and the original
      ' point to the same MathExpression.
      af.lDefiningExpression = Me.lDefiningExpression
      af.lIsDefinedByExpression = Me.lIsDefinedByExpression

      Return af
    End Function


    Friend Sub New(expr As IExpression, symbol As String)
      MyBase.New(expr, symbol)
    End Sub

    Friend Sub New(expr As IExpression, symbol As String, definingExpression As MathExpression)
      MyBase.New(expr, symbol)

      Me.lDefiningExpression = definingExpression
      Me.lIsDefinedByExpression = True
    End Sub

    Private lDefiningExpression As MathExpression

    Private lIsDefinedByExpression As Boolean

    Private Const padFactor As Single = 0.1


  End Class
End Namespace
