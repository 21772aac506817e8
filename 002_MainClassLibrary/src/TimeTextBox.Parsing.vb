Partial Public Class TimeTextBox

    ''' <summary>
    ''' Reads s as a time, first in Format and then in any form DateTime accepts ("13:05", "1:05 PM").
    ''' The date part stays at its minimum. Blank text passes only when AllowBlank is set, leaving
    ''' time unchanged; a time outside the range given by UseRange, Minimum and Maximum fails.
    ''' </summary>
    Public Function TryParse(ByVal s As String, ByRef time As DateTime) As Boolean
        If s.Trim() = "" Then Return lAllowBlank
        Dim t As DateTime
        Dim culture = Globalization.CultureInfo.CurrentCulture
        If Not DateTime.TryParseExact(s.Trim(), lFormat, culture, Globalization.DateTimeStyles.NoCurrentDateDefault, t) AndAlso
           Not DateTime.TryParse(s, culture, Globalization.DateTimeStyles.NoCurrentDateDefault, t) Then Return False
        If (lUseRange And UseRangeEnum.Minimum) <> 0 AndAlso t < lMinimum Then Return False
        If (lUseRange And UseRangeEnum.Maximum) <> 0 AndAlso t > lMaximum Then Return False
        time = t
        Return True
    End Function

End Class
