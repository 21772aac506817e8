' Holds one find/replace request (the text to find, its replacement and four matching switches)
' and applies it to strings. IsMatch and Replace turn the request into a regular expression when
' regex or whole-word matching is on, and IsMatch also does so for wildcards. Literal text is
' escaped first, and AppendWholeWordPattern wraps the first and last word characters in \b;
' otherwise both methods use plain string searches. Each property setter and MatchTo raise Changed
' so listeners can follow edits. Write and Read store a list of requests as tagged text blocks
' with a version number that Read checks.
Imports System.Text.RegularExpressions
Imports MainClassLibrary.IO1

Public Class FindReplaceCriteria
    Implements IRaisesObjectChangedEvent
    Private lAddWildCards As Boolean
    Private lFindWhat As String
    Private lMatchCase As Boolean
    Private lReplaceWith As String
    Private lUseRegex As Boolean
    Private lWholeWord As Boolean
    Public Event Changed As ObjectChangedEventHandler Implements IRaisesObjectChangedEvent.Changed
    ''' <summary>
    ''' Write puts this on the "Version" line. Read accepts only version 1, so raising this value
    ''' needs a matching case added in Read.
    ''' </summary>
    Private Const currentSettingsVersion As Integer = 1
    Public Enum SearchFlags
        None = 0&
        AddWildCards = 1&
        MatchCase = 2&
        WholeWord = 4&
        Regex = 8&
    End Enum

    Public Property AddWildCards() As Boolean
        Get
            Return lAddWildCards
        End Get
        Set(ByVal Value As Boolean)
            ' Changed is raised on every assignment, even when the value is unchanged, and the
            ' args carry the property name; the other setters follow the same pattern.
            lAddWildCards = Value
            Call OnChanged(New ObjectChangedEventArgs(Me, "AddWildCards"))
            Return
        End Set
    End Property

    Public Property FindWhat() As String
        Get
            Return lFindWhat
        End Get
        Set(ByVal Value As String)
            lFindWhat = Value
            Call OnChanged(New ObjectChangedEventArgs(Me, "FindWhat"))
            Return
        End Set
    End Property

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            ' The VB = operator on strings treats Nothing as "", so a Nothing text still counts as
            ' empty here.
            If Not lFindWhat = "" Then Return False
            If Not lReplaceWith = "" Then Return False
            If lMatchCase Then Return False
            If lUseRegex Then Return False
            If lWholeWord Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Maps a single SearchFlags value onto its Boolean property. None, or a combination such as
    ''' MatchCase Or Regex (10), matches no case, so the getter returns False and the setter does
    ''' nothing.
    ''' </summary>
    Default Public Property Item(ByVal flag As SearchFlags) As Boolean
        Get
            Select Case flag
                Case Is = SearchFlags.AddWildCards
                    Item = lAddWildCards
                Case Is = SearchFlags.MatchCase
                    Item = lMatchCase
                Case Is = SearchFlags.Regex
                    Item = lUseRegex
                Case Is = SearchFlags.WholeWord
                    Item = lWholeWord
            End Select
        End Get
        Set(ByVal Value As Boolean)
            ' Goes through the public properties rather than the fields so that Changed is raised.
            Select Case flag
                Case Is = SearchFlags.AddWildCards
                    AddWildCards = Value
                Case Is = SearchFlags.MatchCase
                    MatchCase = Value
                Case Is = SearchFlags.Regex
                    UseRegex = Value
                Case Is = SearchFlags.WholeWord
                    WholeWord = Value
            End Select
        End Set
    End Property

    Public Property MatchCase() As Boolean
        Get
            Return lMatchCase
        End Get
        Set(ByVal Value As Boolean)
            lMatchCase = Value
            Call OnChanged(New ObjectChangedEventArgs(Me, "MatchCase"))
            Return
        End Set
    End Property

    Public Property ReplaceWith() As String
        Get
            Return lReplaceWith
        End Get
        Set(ByVal Value As String)
            lReplaceWith = Value
            Call OnChanged(New ObjectChangedEventArgs(Me, "ReplaceWith"))
            Return
        End Set
    End Property

    Public Property UseRegex() As Boolean
        Get
            Return lUseRegex
        End Get
        Set(ByVal Value As Boolean)
            lUseRegex = Value
            Call OnChanged(New ObjectChangedEventArgs(Me, "UseRegex"))
            Return
        End Set
    End Property

    Public Property WholeWord() As Boolean
        Get
            Return lWholeWord
        End Get
        Set(ByVal Value As Boolean)
            lWholeWord = Value
            Call OnChanged(New ObjectChangedEventArgs(Me, "WholeWord"))
            Return
        End Set
    End Property

    Public Shared Operator =(ByVal c1 As FindReplaceCriteria, ByVal c2 As FindReplaceCriteria) As Boolean
        'PURPOSE: Check if c1 = c2
        If c1.lAddWildCards <> c2.lAddWildCards Then Return False
        If c1.lMatchCase <> c2.lMatchCase Then Return False
        If c1.lUseRegex <> c2.lUseRegex Then Return False
        If c1.lWholeWord <> c2.lWholeWord Then Return False
        ' VB string = treats Nothing and "" as equal, so a cleared criterion and one holding
        ' Nothing texts compare equal.
        If Not c1.lFindWhat = c2.lFindWhat Then Return False
        If Not c1.lReplaceWith = c2.lReplaceWith Then Return False
        Return True
    End Operator

    Public Shared Operator <>(ByVal c1 As FindReplaceCriteria, ByVal c2 As FindReplaceCriteria) As Boolean
        'PURPOSE: Check if c1 <> c2
        Return Not (c1 = c2)
    End Operator

    ''' <summary>
    ''' Rewrites ptrn in place so that \b sits just before its first ASCII letter or digit and just
    ''' after its last, leaving leading and trailing punctuation outside the boundaries; for example
    ''' "-ab-" becomes "-\bab\b-". A pattern with no word character is left unchanged.
    ''' </summary>
    Public Shared Sub AppendWholeWordPattern(ByRef ptrn As String)
        Dim k As Integer = FirstWordCharIndex(ptrn)
        If k < 0 Then Return
        Dim j As Integer = LastWordCharIndex(ptrn)
        Dim s As String = ptrn
        ptrn = ""
        Dim i As Integer
        For i = 0 To s.Length - 1
            If i = k Then
                ptrn &= "\b" & s(i)
                ' When the first and last word characters are the same character, both boundaries
                ' wrap that one character.
                If i = j Then ptrn &= "\b"
            ElseIf i = j Then
                ptrn &= s(i) & "\b"
            Else
                ptrn &= s(i)
            End If
        Next
        If j = s.Length - 1 Then
            ptrn &= "\b"
        End If
    End Sub

    ''' <summary>
    ''' Unlike MatchTo and the setters, this writes the fields directly and raises no Changed event.
    ''' </summary>
    Public Sub Clear()
        'PURPOSE: Set each field to an empty value
        lFindWhat = ""
        lReplaceWith = ""
        lAddWildCards = False
        lMatchCase = False
        lUseRegex = False
        lWholeWord = False
    End Sub

    ''' <summary>
    ''' The copy starts with no Changed handlers attached.
    ''' </summary>
    Public Function Clone() As FindReplaceCriteria
        'PURPOSE: Create a copy of this object
        Return New FindReplaceCriteria(lFindWhat, lReplaceWith, lMatchCase, lUseRegex, lWholeWord, lAddWildCards)
    End Function

    ''' <summary>
    ''' Returns the index of the first character IsWordChar accepts, or -1 for an empty string or
    ''' one with no such character.
    ''' </summary>
    Public Shared Function FirstWordCharIndex(ByVal s As String) As Integer
        If s = "" Then Return -1
        Dim i As Integer
        Do While i < s.Length
            If IsWordChar(s(i)) Then Return i
            i += 1
        Loop
        Return -1
    End Function

    ''' <summary>
    ''' Returns True when criteria finds something in txt; an empty FindWhat or txt never matches.
    ''' match is set only on the regex path. A pattern that throws, such as an invalid regex, is
    ''' reported through ex with a False result, so callers must check ex to tell an error from no
    ''' match.
    ''' </summary>
    Public Shared Function IsMatch(ByVal txt As String, ByVal criteria As FindReplaceCriteria, Optional ByRef match As Match = Nothing, Optional ByRef ex As Exception = Nothing) As Boolean
        If criteria.FindWhat = "" Then Return False
        If txt = "" Then Return False

        ' The pattern is built in a fixed order: escape, add word boundaries, then wrap in ".*".
        ' For FindWhat "a.b" with only AddWildCards set, this gives ".*a\.b.*", whose match
        ' stretches to the ends of the surrounding line.
        If criteria.UseRegex OrElse criteria.lWholeWord OrElse criteria.lAddWildCards Then
            Dim uFindWhat As String = criteria.lFindWhat
            Dim options As RegexOptions

            ' Escaping keeps characters such as "." literal, and AppendWholeWordPattern then works
            ' on the escaped text.
            If Not criteria.lUseRegex Then
                uFindWhat = Regex.Escape(uFindWhat)
            End If
            If criteria.lWholeWord Then
                AppendWholeWordPattern(uFindWhat)
            End If
            If criteria.lAddWildCards Then
                uFindWhat = ".*" & uFindWhat & ".*"
            End If
            If criteria.MatchCase Then
                options = RegexOptions.None
            Else
                options = RegexOptions.IgnoreCase
            End If
            Try
                match = Regex.Match(txt, uFindWhat, options)
                If match.Success Then Return True
                Return False
            Catch exc As Exception
                ex = exc
                Return False
            End Try
        Else
            ' The case-sensitive plain search is an ordinal Contains; the case-insensitive one
            ' uses current-culture rules.
            If criteria.MatchCase Then Return txt.Contains(criteria.FindWhat)
            If txt.IndexOf(criteria.FindWhat, StringComparison.CurrentCultureIgnoreCase) >= 0 Then Return True
            Return False
        End If
    End Function

    ''' <summary>
    ''' Accepts only ASCII digits and letters (48–57, 65–90, 97–122). Underscore counts as a
    ''' non-word character, and so does any non-ASCII character, which the ASCII encoder turns into
    ''' "?".
    ''' </summary>
    Public Shared Function IsWordChar(ByVal c As Char) As Boolean
        If c = "" Then Return False
        Dim i As Byte = System.Text.Encoding.ASCII.GetBytes(New Char() {c})(0)
        If 48& <= i AndAlso i <= 57& Then Return True
        If 65& <= i AndAlso i <= 90& Then Return True
        If 97& <= i AndAlso i <= 122& Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Mirror of FirstWordCharIndex, scanning from the end.
    ''' </summary>
    Public Shared Function LastWordCharIndex(ByVal s As String) As Integer
        If s = "" Then Return -1
        Dim i As Integer
        For i = s.Length - 1 To 0 Step -1
            If IsWordChar(s(i)) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Copies every field from c, then raises a single Changed event named "Reset" instead of one
    ''' per property.
    ''' </summary>
    Public Sub MatchTo(ByVal c As FindReplaceCriteria)
        'PURPOSE: Code equivalent to AddWildCards = c.AddWildCards, etc
        lAddWildCards = c.lAddWildCards
        lFindWhat = c.lFindWhat
        lReplaceWith = c.lReplaceWith
        lMatchCase = c.lMatchCase
        lUseRegex = c.lUseRegex
        lWholeWord = c.lWholeWord
        Call OnChanged(New ObjectChangedEventArgs(Me, "Reset"))
        Return
    End Sub

    ''' <summary>
    ''' Starts with empty strings and all flags False, the same state Clear produces.
    ''' </summary>
    Public Sub New()
        lFindWhat = ""
        lReplaceWith = ""
    End Sub

    Public Sub New(ByVal findWhat As String, ByVal replaceWith As String, ByVal matchCase As Boolean, ByVal useRegex As Boolean, ByVal wholeWord As Boolean, ByVal addWildCards As Boolean)
        lFindWhat = ""
        lReplaceWith = ""
        lAddWildCards = addWildCards
        lFindWhat = findWhat
        lReplaceWith = replaceWith
        lMatchCase = matchCase
        lUseRegex = useRegex
        lWholeWord = wholeWord
    End Sub

    ''' <summary>
    ''' Public, so code outside the class can also raise Changed for this instance.
    ''' </summary>
    Public Sub OnChanged(ByVal e As ObjectChangedEventArgs)
        RaiseEvent Changed(Me, e)
        Return
    End Sub

    ''' <summary>
    ''' Applies c to text and puts the output in retText. It returns False with the exception
    ''' message in errorMsg only when the regex path throws, and then retText is not assigned.
    ''' AddWildCards has no effect here, and an empty FindWhat returns text unchanged.
    ''' </summary>
    Public Shared Function Replace(ByVal text As String, ByVal c As FindReplaceCriteria, ByRef retText As String, ByRef errorMsg As String) As Boolean
        If c.lFindWhat = "" Then
            retText = text
            Return True
        End If

        ' The regex path runs only for UseRegex or WholeWord, with the same escaping and boundary
        ' steps as IsMatch. ReplaceWith is passed as a .NET substitution string, so sequences such
        ' as "$1" refer to groups even in whole-word mode.
        If c.UseRegex OrElse c.WholeWord Then
            Dim options As RegexOptions
            If c.MatchCase Then
                options = RegexOptions.None
            Else
                options = RegexOptions.IgnoreCase
            End If

            Dim lfw As String = c.FindWhat
            If Not c.UseRegex Then
                lfw = Regex.Escape(lfw)
            End If

            If c.WholeWord Then
                FindReplaceCriteria.AppendWholeWordPattern(lfw)
            End If

            Try
                retText = Regex.Replace(text, lfw, c.ReplaceWith, options)
                ' The two-character sequences \t and \n become a tab and a line feed across the
                ' whole result, including parts of the original text that were not replaced.
                retText = retText.Replace("\t", vbTab).Replace("\n", vbLf)
                Return True
            Catch ex As Exception
                errorMsg = ex.Message
                Return False
            End Try

        Else
            ' String.Replace does an ordinal, case-sensitive replacement of every occurrence.
            If c.MatchCase Then
                retText = text.Replace(c.FindWhat, c.ReplaceWith)
                Return True
            End If

            ' Manual loop that replaces each case-insensitive occurrence from left to right.
            Dim result As String = text
            Dim i As Integer = result.IndexOf(c.FindWhat, StringComparison.CurrentCultureIgnoreCase)
            Do While i >= 0
                If i = 0 Then
                    result = c.ReplaceWith & result.Substring(i + c.FindWhat.Length)
                Else
                    result = result.Substring(0, i) & c.ReplaceWith & result.Substring(i + c.FindWhat.Length)
                End If
                ' The next search starts just past the inserted text, so replacement text is never
                ' rescanned. For text "aXa", find "A", replace "bb": the first pass gives "bbXa",
                ' the search from 2 finds index 3 and gives "bbXbb", and the search from 5 returns
                ' -1.
                i = result.IndexOf(c.FindWhat, i + c.ReplaceWith.Length, StringComparison.CurrentCultureIgnoreCase)
            Loop
            retText = result
            Return True
        End If
    End Function

    ''' <summary>
    ''' Names Write emits for each criterion, in this order, through WritePropertyValue.
    ''' </summary>
    Private Shared IOPropertyNames() As String = {"AddWildCards", "FindWhat", _
        "ReplaceWith", "MatchCase", "UseRegex", "WholeWord"}
    ''' <summary>
    ''' The expected layout is what Write produces: the begin-list tag, a Version line, a Count
    ''' line, then Count blocks between "&lt;&lt;BeginCriteria" and "&gt;&gt;EndCriteria". Any
    ''' exception, such as a non-numeric value or running out of input, makes it return False.
    ''' </summary>
    Public Shared Function Read(ByVal sr As Rdr, ByRef criteria() As FindReplaceCriteria) As Boolean
        'PURPOSE: Overwrite criteria using data from 'sr'
        'ASSUMES: See Write()
        'RETURNS: True if at least 1 item was read

        Dim c As FindReplaceCriteria
        Dim i, count As Integer
        Dim line As String
        Try
            line = "<<BeginList: FindReplaceCriteria"
            sr.ReadUntilTag(line)

            'reject all versions except the versions listed in the case block below:
            i = Integer.Parse(ParseAssignmentString(sr.ReadLine))
            ' Only version 1 passes; any other version returns False before criteria is touched.
            Select Case i
                Case 1&

                Case Else
                    Return False
            End Select

            'get how many criteria are in the list:
            count = Integer.Parse(ParseAssignmentString(sr.ReadLine))
            ' An empty list also returns False and leaves criteria as it was.
            If count = 0 Then Return False

            'read all the criteria from the list:
            ReDim criteria(count - 1)
            ' ReDim has replaced the caller's array with count new slots, so an exception partway
            ' through leaves a partly filled array even though False is returned.
            For i = 0 To count - 1
                c = New FindReplaceCriteria
                criteria(i) = c

                'read a criterion:
                sr.ReadUntilTag("<<BeginCriteria")
                line = sr.ReadLine
                ' Each line up to the closing tag is handed to SetPropertyValue for the new
                ' criterion.
                Do Until line = ">>EndCriteria"
                    SetPropertyValue(c, line)
                    line = sr.ReadLine
                Loop
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For example, FindWhat "cat" with an empty ReplaceWith and MatchCase on gives "'cat' -&gt;
    ''' (blank); match case".
    ''' </summary>
    Public Overrides Function ToString() As String
        'PURPOSE: Summary of the search
        Dim searchString As String = ""
        If lReplaceWith = "" Then
            searchString &= "'" & lFindWhat & "' -> (blank)"
        Else
            searchString &= "'" & lFindWhat & "' -> '" & lReplaceWith & "'"
        End If
        If lAddWildCards Then searchString &= "; add wildcards"
        If lMatchCase Then searchString &= "; match case"
        If lUseRegex Then searchString &= "; regex"
        If lWholeWord Then searchString &= "; whole word"
        Return searchString
    End Function

    ''' <summary>
    ''' Writes a Count header from criteria.Count, then one block per item followed by a blank line,
    ''' and closes with the end-list tag, which is the layout Read parses.
    ''' </summary>
    Public Shared Sub Write(ByVal sw As System.IO.StreamWriter, ByRef criteria As IList(Of FindReplaceCriteria))
        'PURPOSE: Write all of the data in 'criteria' into 'sw' such that Read() can be used to restore it later

        sw.WriteLine("<<BeginList: FindReplaceCriteria")
        sw.WriteLine("Version = " & currentSettingsVersion.ToString)
        sw.WriteLine("Count = " & criteria.Count.ToString)
        sw.WriteLine()

        For Each c As FindReplaceCriteria In criteria
            sw.WriteLine("<<BeginCriteria")
            For Each s As String In IOPropertyNames
                WritePropertyValue(sw, c, s)
            Next
            sw.WriteLine(">>EndCriteria")
            sw.WriteLine()
        Next

        sw.WriteLine(">>EndList: FindReplaceCriteria")
        Return
    End Sub
End Class
