' Forms the abstract base for every sub-expression that can serve as an operand, and it can sit in
' one slot of a compound node. It tracks which compound owns it and which slot it fills. The
' compound's property setters keep that link updated through AssignToCompoundExpression.
Imports System.Drawing
Namespace MathExpressions
Public MustInherit Class SubexpressionOperand
  Inherits Subexpression

#Region "Enumerations"
  ' The component type, only relevant for SubexpressionCompound objects.
  Public Enum ComponentEnum
    None
    Compound
    ''' <summary>
    ''' Base, Denominator and Exponent name the slot this operand fills in its parent. Compound
    ''' marks a compound node itself, and None marks a detached operand.
    ''' </summary>
    [Base]
    Denominator
    Exponent
  End Enum
#End Region

#Region "Attributes"
  Protected lComponentType As ComponentEnum
  Private lParent As SubexpressionCompound
#End Region

#Region "Properties/Methods"
  Friend ReadOnly Property ComponentType() As ComponentEnum
    Get
      Return lComponentType
    End Get
  End Property

  Friend ReadOnly Property Parent() As SubexpressionCompound
    Get
      Return lParent
    End Get
  End Property

  Friend Sub AssignToCompoundExpression(ByVal csx As SubexpressionOperand, ByVal type As ComponentEnum)
    ' Passing Nothing detaches the operand. Any non-compound argument fails the CType conversion
    ' at runtime.
    lParent = CType(csx, SubexpressionCompound)
    lComponentType = type
  End Sub

  Protected Friend Overrides Sub Clear()
    ' Do nothing. Just overrides the base class.
  End Sub

  Friend Sub New(ByVal mx As MathExpression)
    MyBase.New(mx)
  End Sub

  Public MustOverride Overloads Function Evaluate(ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
#End Region
End Class
End Namespace
