''' <summary>
''' Where text or a point sits in a box: V picks the row (top, center, bottom) and H the column
''' (left, center, right). ToString gives the name of the combination, e.g. "BottomRight", which
''' Parse reads back.
''' </summary>
Public Structure Alignment
    Public H As HorizontalAlignmentEnum
    Public V As VerticalAlignmentEnum

    Public Shared ReadOnly TopLeft As New Alignment(VerticalAlignmentEnum.Top, HorizontalAlignmentEnum.Left)
    Public Shared ReadOnly TopCenter As New Alignment(VerticalAlignmentEnum.Top, HorizontalAlignmentEnum.Center)
    Public Shared ReadOnly TopRight As New Alignment(VerticalAlignmentEnum.Top, HorizontalAlignmentEnum.Right)
    Public Shared ReadOnly CenterLeft As New Alignment(VerticalAlignmentEnum.Center, HorizontalAlignmentEnum.Left)
    Public Shared ReadOnly CenterCenter As New Alignment(VerticalAlignmentEnum.Center, HorizontalAlignmentEnum.Center)
    Public Shared ReadOnly CenterRight As New Alignment(VerticalAlignmentEnum.Center, HorizontalAlignmentEnum.Right)
    Public Shared ReadOnly BottomLeft As New Alignment(VerticalAlignmentEnum.Bottom, HorizontalAlignmentEnum.Left)
    Public Shared ReadOnly BottomCenter As New Alignment(VerticalAlignmentEnum.Bottom, HorizontalAlignmentEnum.Center)
    Public Shared ReadOnly BottomRight As New Alignment(VerticalAlignmentEnum.Bottom, HorizontalAlignmentEnum.Right)

    ''' <summary>
    ''' The nine values row by row, top left to bottom right, so the index is 3 * V + H.
    ''' </summary>
    Public Shared ReadOnly Combinations() As Alignment = {TopLeft, TopCenter, TopRight, CenterLeft, _
            CenterCenter, CenterRight, BottomLeft, BottomCenter, BottomRight}

    Public Sub New(ByVal v As VerticalAlignmentEnum, ByVal h As HorizontalAlignmentEnum)
        Me.V = v
        Me.H = h
    End Sub

    ''' <summary>
    ''' Reads a name written by ToString, ignoring case; any other text throws.
    ''' </summary>
    Public Shared Function Parse(ByVal s As String) As Alignment
        For Each a As Alignment In Combinations
            If String.Equals(a.ToString, s.Trim, StringComparison.OrdinalIgnoreCase) Then Return a
        Next a
        Throw New FormatException("'" & s & "' is not an alignment.")
    End Function

    Public Overrides Function ToString() As String
        Return V.ToString & H.ToString
    End Function

    Public Shared Operator =(ByVal a1 As Alignment, ByVal a2 As Alignment) As Boolean
        Return a1.H = a2.H AndAlso a1.V = a2.V
    End Operator

    Public Shared Operator <>(ByVal a1 As Alignment, ByVal a2 As Alignment) As Boolean
        Return Not a1 = a2
    End Operator
End Structure
