''' <summary>
''' Sorts strings in natural order by caching an AlphaNumericComparable for each distinct string
''' passed to SetTexts or to the three-argument constructor, then comparing the cached objects.
''' Compare accepts only strings registered that way; any other string makes the dictionary lookup
''' throw KeyNotFoundException. Descending order comes from swapping the two operands.
''' </summary>
Public Class AlphaNumericComparer
    Implements System.Collections.Generic.IComparer(Of String)

    Private lDirection As ComponentModel.ListSortDirection
    Public Property Direction As ComponentModel.ListSortDirection
        Get
            Direction = lDirection
        End Get
        Set(value As ComponentModel.ListSortDirection)
            lDirection = value
        End Set
    End Property

    Private texts As New Dictionary(Of String, AlphaNumericComparable)
    Private lIsDashNumeric As Boolean
    ''' <summary>
    ''' Read only by SetTexts. Changing it leaves already cached strings as they were analysed until
    ''' SetTexts runs again.
    ''' </summary>
    Public Property IsDashNumeric As Boolean
        Get
            IsDashNumeric = lIsDashNumeric
        End Get
        Set(value As Boolean)
            lIsDashNumeric = value
        End Set
    End Property

    Public Function Compare(ByVal s1 As String, ByVal s2 As String) As Integer Implements System.Collections.Generic.IComparer(Of String).Compare
        Compare = If(lDirection = ComponentModel.ListSortDirection.Descending, texts(s2).CompareTo(texts(s1)), texts(s1).CompareTo(texts(s2)))
    End Function

    Public Sub New(ByVal direction As ComponentModel.ListSortDirection, ByVal isDashNumeric As Boolean)
        lDirection = direction
        lIsDashNumeric = isDashNumeric
    End Sub

    Public Sub New(ByVal texts As IEnumerable(Of String), ByVal direction As ComponentModel.ListSortDirection, ByVal isDashNumeric As Boolean)
        lDirection = direction
        lIsDashNumeric = isDashNumeric
        SetTexts(texts)
    End Sub

    Public Sub SetTexts(ByVal texts As IEnumerable(Of String))
        ' Earlier registrations are dropped, so only the latest set of strings can be compared.
        Me.texts.Clear()
        For Each text As String In texts
            ' Duplicate strings are analysed once.
            If Not Me.texts.ContainsKey(text) Then
                Me.texts.Add(text, New AlphaNumericComparable(text, lIsDashNumeric))
            End If
        Next
    End Sub

End Class
