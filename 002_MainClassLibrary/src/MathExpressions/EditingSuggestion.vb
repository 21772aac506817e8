' Represents one editing suggestion (its kind, display text and icon) and defines the order in
' which a list of suggestions is sorted. Keyword suggestions are wrapped in double quotes on
' construction, and their search text gets a leading quote so prefix tests still match. CompareTo
' applies layered tie-breakers: prefix match against the search text, then keyword kind, then an
' invariant-culture prefix match, then length and case-insensitive name.
Imports System.Drawing

Namespace MathExpressions
Public Class EditingSuggestion
    Implements IComparable(Of EditingSuggestion)

    Private lIcon As Image
    Public ReadOnly Property Icon As Image
        Get
            Return lIcon
        End Get
    End Property

    Private lSuggestionType As SuggestionTypeEnum
    Public ReadOnly Property SuggestionType As SuggestionTypeEnum
        Get
            Return lSuggestionType
        End Get
    End Property

    Private lText As String = ""
    Public ReadOnly Property Text As String
        Get
            Return lText
        End Get
    End Property

    ''' <summary>
    ''' The text typed when the suggestion was made; CompareTo tests each side's text against its
    ''' own search text.
    ''' </summary>
    Private textSearch As String


    Public Function CompareTo(other As EditingSuggestion) As Integer _
        Implements IComparable(Of EditingSuggestion).CompareTo
        If Me Is other Then Return 0
        Dim startsCase As Boolean = lText.StartsWith(textSearch)
        Dim otherStartsCase As Boolean = other.lText.StartsWith(other.textSearch)

        ' The case-sensitive prefix test comes first, and the case-insensitive one is tried only
        ' when neither side matched, so an exact-case match beats a mismatched-case one.
        If Not startsCase AndAlso Not otherStartsCase Then
            startsCase = lText.StartsWith(textSearch, StringComparison.CurrentCultureIgnoreCase)
            otherStartsCase = other.lText.StartsWith(other.textSearch, StringComparison.CurrentCultureIgnoreCase)
        End If

        If startsCase AndAlso Not otherStartsCase Then
            Return -1
        ElseIf Not startsCase AndAlso otherStartsCase Then
            Return 1
        ElseIf startsCase AndAlso otherStartsCase Then
            ' Among prefix matches, shorter text sorts first: for search "si", "sin" (3) comes
            ' before "sinh" (4); equal lengths fall back to alphabetical order ignoring case.
            Dim compr As Integer = lText.Length.CompareTo(other.lText.Length)
            If compr = 0 Then
                Return String.Compare(lText, other.lText, True)
            Else
                Return compr
            End If
        End If

        ' Reached only when neither text starts with its search text; keywords then sort ahead of
        ' every other kind.
        If lSuggestionType = SuggestionTypeEnum.KeyWords AndAlso other.lSuggestionType = SuggestionTypeEnum.KeyWords Then
            Return String.Compare(lText, other.lText, True)
        ElseIf lSuggestionType = SuggestionTypeEnum.KeyWords AndAlso other.lSuggestionType <> SuggestionTypeEnum.KeyWords Then
            Return -1
        ElseIf lSuggestionType <> SuggestionTypeEnum.KeyWords AndAlso other.lSuggestionType = SuggestionTypeEnum.KeyWords Then
            Return 1
        End If

        ' The invariant culture can still match where the current culture's casing rules did not.
        startsCase = lText.StartsWith(textSearch, StringComparison.InvariantCultureIgnoreCase)
        otherStartsCase = other.lText.StartsWith(other.textSearch, StringComparison.InvariantCultureIgnoreCase)

        If startsCase AndAlso Not otherStartsCase Then
            Return -1
        ElseIf Not startsCase AndAlso otherStartsCase Then
            Return 1
        ElseIf startsCase AndAlso otherStartsCase Then
            Dim compr As Integer = lText.Length.CompareTo(other.lText.Length)
            If compr = 0 Then
                Return String.Compare(lText, other.lText, True)
            Else
                Return compr
            End If
        Else
            Return String.Compare(lText, other.lText, True)
        End If

    End Function


    Public Sub New(type As SuggestionTypeEnum, srchText As String, text As String, icon As Image)
        lSuggestionType = type
        If type = SuggestionTypeEnum.KeyWords Then
            ' For example, text abs with search ab becomes "abs" in quotes and search "ab with a
            ' leading quote, so the prefix test still holds.
            lText = """" & text & """"
            If Not srchText.StartsWith("""") Then srchText = """" & srchText
        Else
            lText = text
        End If
        textSearch = srchText
        lIcon = icon
    End Sub

    Public Overrides Function ToString() As String
        Return "Suggestion type: " & lSuggestionType.ToString & ", Text: " & lText
    End Function

End Class
End Namespace
