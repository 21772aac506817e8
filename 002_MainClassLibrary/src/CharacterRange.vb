''' <summary>
''' Holds a span of character positions as a start index, a length and an inclusive end index, all
''' fixed once in the constructor. Contains and Intersect both treat the end index as part of the
''' span.
''' </summary>
Public Structure CharacterRange

#Region "Properties"

    Private lLength As Integer

    ''' <summary>
    ''' Inclusive: New(3, 4) covers positions 3 through 6, so EndIndex is 6.
    ''' </summary>
    Private lEndIndex As Integer
    Public ReadOnly Property EndIndex As Integer
        Get
            Return lEndIndex
        End Get
    End Property
    Public ReadOnly Property Length As Integer
        Get
            Return lLength
        End Get
    End Property
    Private lStartIndex As Integer
    Public ReadOnly Property StartIndex As Integer
        Get
            Return lStartIndex
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' True when startIndex..endIndex lies wholly inside this span, ends included. The two
    ''' arguments are not checked against each other.
    ''' </summary>
    Public Function Contains(ByVal startIndex As Integer, ByVal endIndex As Integer) As Boolean
        If lStartIndex > startIndex OrElse endIndex > lEndIndex Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' True when the two inclusive spans share at least one index. The checks cover rng1 starting
    ''' inside rng2, rng1 ending inside it, and rng2 starting inside rng1; the last also catches
    ''' rng1 enclosing rng2. Touching ends count, so 2..5 and 5..8 intersect.
    ''' </summary>
    Public Shared Function Intersect(ByVal rng1 As CharacterRange, ByVal rng2 As CharacterRange) As Boolean
        If rng2.lStartIndex <= rng1.lStartIndex AndAlso rng1.lStartIndex <= rng2.lEndIndex Then Return True
        If rng2.lStartIndex <= rng1.lEndIndex AndAlso rng1.lEndIndex <= rng2.lEndIndex Then Return True
        If rng1.lStartIndex <= rng2.lStartIndex AndAlso rng2.lStartIndex <= rng1.lEndIndex Then Return True
        Return False
    End Function

    Public Sub New(ByVal startIndex As Integer, ByVal length As Integer)
        If startIndex < 0 Then Throw New ArgumentException("Argument 'startIndex' must be greater than or equal to zero.")
        If length < 0 Then Throw New ArgumentException("Argument 'length' must be greater than or equal to zero.")
        lStartIndex = startIndex
        lLength = length
        ' A zero length still sets EndIndex equal to StartIndex, so Contains and Intersect treat
        ' an empty range like one covering its start index.
        If length = 0 Then lEndIndex = lStartIndex Else lEndIndex = startIndex + length - 1
    End Sub

    Public Overrides Function ToString() As String
        Return lStartIndex.ToString() & ":" & lEndIndex.ToString & " (" & lLength.ToString & ")"
    End Function

#End Region

End Structure
