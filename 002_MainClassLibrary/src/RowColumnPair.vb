''' <summary>
''' Holds a row and column index as a value pair, with component-wise addition and subtraction,
''' equality over both fields and a row-first ordering. CompareTo returns the row difference, or the
''' column difference when the rows match, so {1,5} against {1,2} gives 3 and {0,9} against {2,0}
''' gives -2. Sorting uses only the sign of that result.
''' </summary>
Public Structure RowColumnPair
    Implements IComparable(Of RowColumnPair)
    Public RowIndex As Integer
    Public ColumnIndex As Integer
    Public Function CompareTo(other As RowColumnPair) As Integer Implements IComparable(Of RowColumnPair).CompareTo
        If RowIndex = other.RowIndex Then
            Return ColumnIndex - other.ColumnIndex
        Else
            Return RowIndex - other.RowIndex
        End If
    End Function

    Public Shared Operator +(ByVal x As RowColumnPair, ByVal y As RowColumnPair) As RowColumnPair
        Return New RowColumnPair(x.RowIndex + y.RowIndex,
                                 x.ColumnIndex + y.ColumnIndex)
    End Operator
    ''' <summary>
    ''' Subtraction gives the offset between two cells, e.g. {3,2} - {1,4} is {2,-2}.
    ''' </summary>
    Public Shared Operator -(ByVal x As RowColumnPair, ByVal y As RowColumnPair) As RowColumnPair
        Return New RowColumnPair(x.RowIndex - y.RowIndex,
                                 x.ColumnIndex - y.ColumnIndex)
    End Operator
    Public Shared Operator =(ByVal x As RowColumnPair, ByVal y As RowColumnPair) As Boolean
        If x.RowIndex <> y.RowIndex Then Return False
        If x.ColumnIndex <> y.ColumnIndex Then Return False
        Return True
    End Operator
    Public Shared Operator <>(ByVal x As RowColumnPair, ByVal y As RowColumnPair) As Boolean
        If x.RowIndex = y.RowIndex AndAlso
           x.ColumnIndex = y.ColumnIndex Then Return False
        Return True
    End Operator
    Public Sub New(row As Integer, column As Integer)
        RowIndex = row
        ColumnIndex = column
    End Sub
    ''' <summary>
    ''' Formats as {row, column}, e.g. {2, -2}.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "{" & RowIndex.ToString & ", " & ColumnIndex.ToString & "}"
    End Function
End Structure
