' Holds a constant value for the expression system and re-raises the held value's Changed
' notification as EvaluationChanged, with this expression as the sender, while always reporting
' itself as a persistent constant assignment.
Namespace MathExpressions
Friend Class ConstantExpression
    Implements IConstantAssignment

    Private lValue As New GeneralValue

    Public ReadOnly Property Value As GeneralValue Implements IConstantAssignment.Value
        Get
            Return lValue
        End Get
    End Property

    Public Event EvaluationChanged As EventHandler Implements IConstantAssignment.EvaluationChanged

    Public ReadOnly Property ExpressionSystemMemberType As ExpressionSystemMemberTypeEnum Implements IConstantAssignment.ExpressionSystemMemberType
        Get
            Return ExpressionSystemMemberTypeEnum.Persistent
        End Get
    End Property

    Public ReadOnly Property ExpressionType As ExpressionTypeEnum Implements IConstantAssignment.ExpressionType
        Get
            Return ExpressionTypeEnum.ConstantAssignment
        End Get
    End Property

    Public Sub New(value As GeneralValue)
        ' Loads the argument into the expression's own lValue instance, and that instance's
        ' Changed event is what gets subscribed next.
        GeneralValue.Assign(value, lValue)
        AddHandler lValue.Changed, AddressOf Value_Changed
    End Sub

    Private Sub Value_Changed(sender As Object, e As EventArgs)
        ' The sender is this expression rather than the value, so listeners see the expression
        ' that changed.
        RaiseEvent EvaluationChanged(Me, New EventArgs)
    End Sub

End Class
End Namespace
