' Opening square bracket atom that can carry a leading minus; apart from Clone, TryParse is the
' only way to build one, since the constructor is private.
Namespace MathExpressions
  Friend Class AtomLeftBracket : Inherits Atom : Implements IImpliedNegative

    Public ReadOnly Property ImpliedNegative() As Boolean Implements IImpliedNegative.ImpliedNegative
      Get
        Return Me.lImpliedNegative
      End Get
    End Property

    Public Overrides ReadOnly Property AtomType() As AtomTypeEnum
      Get
        Return AtomTypeEnum.LeftBracket
      End Get
    End Property

    Friend Overrides Function Clone(expr As IExpression) As Atom
      Dim alp As New AtomLeftBracket(expr, Me.lSymbol, Me.lImpliedNegative)

      Match(Me, alp)

      Return alp
    End Function


    Private Sub New(expr As IExpression, symbol As String, impliedNegative As Boolean)
      MyBase.New(expr, symbol)

      Me.lImpliedNegative = impliedNegative
    End Sub

    ''' <summary>
    ''' The stored symbol is always "[", so the minus appears only here, e.g. "-[" when
    ''' ImpliedNegative is set.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
      If Me.lImpliedNegative Then
        Return "-" & Me.lSymbol
      Else
        Return Me.lSymbol
      End If
    End Function

    Friend Shared Function TryParse(expr As IExpression, s As String, ByRef returnAtom As AtomLeftBracket) As Boolean
      ' Only the exact strings "[" and "-[" match; anything else, including text with surrounding
      ' spaces, returns False and leaves returnAtom untouched.
      If s = "[" Then
        returnAtom = New AtomLeftBracket(expr, "[", False)
        Return True
      ElseIf s = "-[" Then
        returnAtom = New AtomLeftBracket(expr, "[", True)
        Return True
      Else
        Return False
      End If
    End Function

    Private lImpliedNegative As Boolean


  End Class
End Namespace
