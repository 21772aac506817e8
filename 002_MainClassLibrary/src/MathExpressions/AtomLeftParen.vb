' Opening parenthesis atom with an optional implied negative, built by TryParse from "(" or "-("
' or directly through the Friend constructor.
Namespace MathExpressions

  Friend Class AtomLeftParen : Inherits Atom : Implements IImpliedNegative

    Public ReadOnly Property ImpliedNegative() As Boolean Implements IImpliedNegative.ImpliedNegative
      Get
        Return Me.lImpliedNegative
      End Get
    End Property

    Public Overrides ReadOnly Property AtomType() As AtomTypeEnum
      Get
        Return AtomTypeEnum.LeftParen
      End Get
    End Property

    Friend Overrides Function Clone(expr As IExpression) As Atom
      Dim alp As New AtomLeftParen(expr, Me.lImpliedNegative)

      Match(Me, alp)

      Return alp
    End Function


    Friend Sub New(expr As IExpression, impliedNegative As Boolean)
      ' The symbol is fixed as "(" whatever the sign; the minus lives only in lImpliedNegative.
      MyBase.New(expr, "(")

      Me.lImpliedNegative = impliedNegative
    End Sub

    ''' <summary>
    ''' Rebuilds the typed form, so a negated paren prints as "-(" while Symbol stays "(".
    ''' </summary>
    Public Overrides Overloads Function ToString() As String
      If Me.lImpliedNegative Then
        Return "-" & Me.lSymbol
      Else
        Return Me.lSymbol
      End If
    End Function

    ''' <summary>
    ''' Exact match only; on failure returnAtom is not assigned.
    ''' </summary>
    Friend Shared Function TryParse(expr As IExpression, s As String, ByRef returnAtom As AtomLeftParen) As Boolean
      If s = "(" Then
        returnAtom = New AtomLeftParen(expr, False)
        Return True

      ElseIf s = "-(" Then
        returnAtom = New AtomLeftParen(expr, True)
        Return True

      Else
        Return False
      End If
    End Function

    Private lImpliedNegative As Boolean


  End Class
End Namespace
