' SubexpressionAtom wraps a single atom as a leaf of the tree, passing measurement and drawing to
' the atom and evaluating it by atom type into a GeneralValue. Measure copies the atom's size and
' ascent into this node, Layout only records the anchor, and Draw converts that anchor to absolute
' coordinates for the atom.
Imports System.Drawing
Namespace MathExpressions
Public Class SubexpressionAtom
    Inherits SubexpressionOperand

    Private lAtom As Atom

    Public Property Atom As Atom
        Get
            Return Me.lAtom
        End Get
        Set(value As Atom)
            Me.lAtom = value
        End Set
    End Property

    ''' <summary>
    ''' Also sets the level on the atom, so the atom, to which Measure and Draw delegate, works at
    ''' the same level as this node.
    ''' </summary>
    Friend Overrides Property ExponentLevel As Integer
        Get
            Return MyBase.ExponentLevel
        End Get
        Set(value As Integer)
            Me.lExponentLevel = value
            Me.lAtom.ExponentLevel = value
        End Set
    End Property

    Public Overrides ReadOnly Property SubexpressionType As SubexpressionTypeEnum
        Get
            Return SubexpressionTypeEnum.Atom
        End Get
    End Property

    Public Overrides Function CloneForEval() As Subexpression
        ' The atom is cloned with the owning expression passed in, and the new node wraps that
        ' clone.
        Dim cln As New SubexpressionAtom(Me.lParentExpression, lAtom.Clone(lParentExpression))
        Return cln
    End Function
    Friend Overrides Sub Draw(g As Graphics, anchor As PointF, pen As Pen)
        Dim atomAnchor As New PointF(anchor.X + Me.RelativeAnchor.X,
                            anchor.Y + Me.RelativeAnchor.Y)
        lAtom.Draw(g, atomAnchor, pen)
    End Sub

    Public Overrides Function Evaluate(ByRef returnValue As GeneralValue,
                                       ByRef errorMessage As String) As Boolean
        Dim n As AtomNumber
        Dim s As AtomSymbol
        Dim b As AtomBoolean
        Dim d As AtomDate
        Dim t As AtomText
        Dim u As AtomUnits
        Dim unitFactor As Double

        Select Case Me.lAtom.AtomType
            Case AtomTypeEnum.Number
                n = DirectCast(lAtom, AtomNumber)
                ' A number atom yields its number with no units.
                GeneralValue.SetNumberAndUnits(returnValue, n.Number, Nothing)
            Case AtomTypeEnum.Symbol
                s = DirectCast(lAtom, AtomSymbol)
                ' Symbol lookup and any error text are left to the atom.
                If Not s.AssignValueFromSymbolDefinition(returnValue, errorMessage) Then
                    Return False
                End If
            Case AtomTypeEnum.Boolean
                b = DirectCast(lAtom, AtomBoolean)
                returnValue.Boolean = b.Value
            Case AtomTypeEnum.Date
                d = DirectCast(lAtom, AtomDate)
                returnValue.Date = d.Value
            Case AtomTypeEnum.Text
                t = DirectCast(lAtom, AtomText)
                returnValue.Text = t.Symbol
            Case AtomTypeEnum.Units
                u = DirectCast(lAtom, AtomUnits)
                ' A units atom evaluates to magnitude 1 in its units, or -1 when a minus was
                ' implied before it.
                If u.ImpliedNegative Then
                    unitFactor = -1
                Else
                    unitFactor = 1
                End If
                GeneralValue.SetNumberAndUnits(returnValue, unitFactor, u.Units)
            Case Else
                ' Any other atom type fails instead of producing a value.
                errorMessage = "Atom type '" & Me.lAtom.AtomType.ToString & "' does not evaluate."
                Return False
        End Select

        Return True
    End Function
    Friend Overrides Sub Layout(g As Graphics, cursorPosition As PointF)
        'relativeAnchor: coordinate within the parent object.
        lRelativeAnchor = cursorPosition
    End Sub
    Friend Overrides Sub Measure(g As Graphics)
        lAtom.Measure(g)
        Me.lSize = lAtom.Size
        Me.lAscent = lAtom.Ascent
    End Sub
#Region "New and Initialize"
    Friend Sub New(expr As IExpression, atom As Atom)
        ' DirectCast throws InvalidCastException if expr is not a MathExpression.
        MyBase.New(DirectCast(expr, MathExpression))
        Me.lAtom = atom
    End Sub
#End Region

#Region "ToString"
    Public Overrides Function ToString() As String
        Return "sxAt(" & lAtom.ToString & ")"
    End Function
#End Region
End Class
End Namespace
