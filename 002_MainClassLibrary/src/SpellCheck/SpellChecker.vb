' Checks the spelling of text against an in-memory word list, and lets callers add or delete words
' and save the list. The list is loaded from a dictionary file, a per-user copy or an embedded
' resource. It lives in the shared dict, grouped into buckets by lowercase first letter. Beside it
' sits dictFound, a cache of words already matched. Both are guarded by lockingObject, and
' InitSpellCheckDict loads them lazily on the first call to any entry point. A caller builds
' SpellCheckOptions and SpellCheckArgs, then calls RunSpellCheck, which splits the text into
' words, looks each up, scores suggestions for misses and fills the args' lists, either inline or
' on a new thread that ends with the callback.
Imports System.IO

Namespace SpellCheck
Public Class SpellChecker

    ''' <summary>
    ''' When a file exists at this fixed path, it takes priority over the user and embedded
    ''' resources, both when the dictionary is loaded and when it is written back.
    ''' </summary>
    Friend Const DefaultSpellCheckDictPath As String = "G:\Resources\01-General\ALROLIO Custom Apps\MainClassLibrary\Resources\en_US.dic"

    Private Const dictResourceName As String = "en_US.dic"

    ''' <summary>
    ''' TrimPunctuation strips these characters from both ends of a word. A line feed is included,
    ''' so it counts as punctuation as well as a word break.
    ''' </summary>
    Public Const puncChars As String = "!@#$%^&*()_+-={}[]\|:;""'<,>.?/" & Chr(10)
    ''' <summary>
    ''' RunSpellCheckInternal splits text at these characters: space, hyphen, line feed and tab.
    ''' Each one ends a word, and runs of them produce zero-length spans that are skipped.
    ''' </summary>
    Private Const wordTerminationChars As String = " -" & Chr(10) & Chr(9)

    ''' <summary>
    ''' One state object is shared by every run, so starting a new check goes through the same
    ''' CancelAndRestart and can cancel a check still in progress on another thread.
    ''' </summary>
    Private Shared lProcessState As New ThreadState
    ''' <summary>
    ''' Guards both dict and dictFound. Every read or change of the word lists, including the whole
    ''' lookup phase of a check, happens while holding this lock.
    ''' </summary>
    Private Shared lockingObject As New Object()

    Public Shared ReadOnly Property ProcessState As ThreadState
        Get
            Return lProcessState
        End Get
    End Property

    ''' <summary>
    ''' The constructor is private, so the class is used only through its shared members and nested
    ''' types.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "GetEtc"

    ''' <summary>
    ''' Holds the flags that decide which words are skipped. The ignore flags are folded into the
    ''' character set that IsIgnored tests.
    ''' </summary>
    Public Class SpellCheckOptions
        Private lFilterTextFlags As Boolean = True
        ''' <summary>
        ''' Rebuilt by UpdateIgnoreWordChars. An empty string means no word is ignored.
        ''' </summary>
        Private ignoreWordChars As String = ""
        Private lIgnoreWordsWithNumbers As Boolean = True
        Private lIgnoreWordsWithCaret As Boolean = True
        Private lIgnoreWordsWithOperators As Boolean = True
        Private lIgnoreWordsWithTilde As Boolean = True
        Private lIgnoreWordsWithUnderscore As Boolean = True

        ''' <summary>
        ''' This setter does not rebuild ignoreWordChars. The flag is passed to Word.TryGetNew
        ''' separately by RunSpellCheckInternal.
        ''' </summary>
        Public Property FilterTextFlags As Boolean
            Get
                Return lFilterTextFlags
            End Get
            Set(value As Boolean)
                lFilterTextFlags = value
            End Set
        End Property

        Public Property IgnoreWordsWithNumbers As Boolean
            Get
                Return lIgnoreWordsWithNumbers
            End Get
            Set(value As Boolean)
                lIgnoreWordsWithNumbers = value
                UpdateIgnoreWordChars()
            End Set
        End Property

        Public Property IgnoreWordsWithCaret As Boolean
            Get
                Return lIgnoreWordsWithCaret
            End Get
            Set(value As Boolean)
                lIgnoreWordsWithCaret = value
                UpdateIgnoreWordChars()
            End Set
        End Property

        Public Property IgnoreWordsWithOperators As Boolean
            Get
                Return lIgnoreWordsWithOperators
            End Get
            Set(value As Boolean)
                lIgnoreWordsWithOperators = value
                UpdateIgnoreWordChars()
            End Set
        End Property

        Public Property IgnoreWordsWithTilde As Boolean
            Get
                Return lIgnoreWordsWithTilde
            End Get
            Set(value As Boolean)
                lIgnoreWordsWithTilde = value
                UpdateIgnoreWordChars()
            End Set
        End Property

        Public Property IgnoreWordsWithUnderscore As Boolean
            Get
                Return lIgnoreWordsWithUnderscore
            End Get
            Set(value As Boolean)
                lIgnoreWordsWithUnderscore = value
                UpdateIgnoreWordChars()
            End Set
        End Property

        ''' <summary>
        ''' Returns True as soon as the word contains any one character of the set. For example,
        ''' with numbers ignored, "abc1" is ignored because of "1". With every flag off, the set is
        ''' empty and nothing is ignored.
        ''' </summary>
        Public Shared Function IsIgnored(spc As SpellCheckOptions, word As String) As Boolean
            If spc.ignoreWordChars = "" Then Return False
            For i As Integer = 0 To spc.ignoreWordChars.Length - 1
                If word.Contains(spc.ignoreWordChars(i)) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Creating options also triggers the one-time dictionary load, so later checks do not pay
        ''' that cost. The ignore set is then built from the defaults, all of which are True.
        ''' </summary>
        Public Sub New()
            If dict Is Nothing Then InitSpellCheckDict()
            UpdateIgnoreWordChars()
        End Sub

        ''' <summary>
        ''' IsIgnored reads the set built here; it is rebuilt whenever an ignore flag is set.
        ''' </summary>
        Private Sub UpdateIgnoreWordChars()
            ignoreWordChars = ""
            If lIgnoreWordsWithNumbers Then ignoreWordChars += "1234567890"

            If lIgnoreWordsWithCaret Then ignoreWordChars += "^"
            If lIgnoreWordsWithOperators Then ignoreWordChars += "<>/*+=!@#$%^&" ' operators!
            If lIgnoreWordsWithTilde Then ignoreWordChars += "~"
            If lIgnoreWordsWithUnderscore Then ignoreWordChars += "_"
        End Sub

    End Class 'SpellCheckOptions

    ''' <summary>
    ''' Carries one check request and collects its results. RunSpellCheckInternal appends to
    ''' WordsToCheck and WordsMisspelled and never clears them, so running the same instance twice
    ''' appends a second set.
    ''' </summary>
    Public Class SpellCheckArgs

        Private lCallback As SpellCheckCallback
        Private lCheckCharRanges As CharacterRange()
        Private lText As String
        Private lOptions As SpellCheckOptions
        Private lWordsToCheck As New List(Of Word)
        Private lWordsMisspelled As New List(Of Word)

        Public ReadOnly Property Callback As SpellCheckCallback
            Get
                Return lCallback
            End Get
        End Property
        Public ReadOnly Property CheckCharRanges As CharacterRange()
            Get
                If lCheckCharRanges Is Nothing Then Return Nothing
                ' Returns a copy of the array, so callers cannot change the ranges held by this
                ' request.
                Return CType(lCheckCharRanges.Clone, CharacterRange())
            End Get
        End Property
        Public ReadOnly Property HasCharRanges As Boolean
            Get
                Return Not lCheckCharRanges Is Nothing
            End Get
        End Property
        Public ReadOnly Property Options As SpellCheckOptions
            Get
                Return lOptions
            End Get
        End Property
        Public ReadOnly Property Text As String
            Get
                Return lText
            End Get
        End Property

        Public ReadOnly Property WordsMisspelled As List(Of Word)
            Get
                Return lWordsMisspelled
            End Get
        End Property
        Public ReadOnly Property WordsToCheck As List(Of Word)
            Get
                Return lWordsToCheck
            End Get
        End Property

        ''' <summary>
        ''' Decides whether the span from startIndex to endIndex (both inclusive, as
        ''' RunSpellCheckInternal passes them) is checked. With no ranges, everything is checked.
        ''' Otherwise the span is checked only when some range's Contains accepts both indices.
        ''' </summary>
        Public Function ShouldCheckChars(startIndex As Integer, endIndex As Integer) As Boolean
            ' use the check char ranges...
            If Not HasCharRanges Then Return True

            For Each rng As CharacterRange In lCheckCharRanges
                If rng.Contains(startIndex, endIndex) Then Return True
            Next

            Return False
        End Function

        Public Sub New(options As SpellCheckOptions, text As String, checkCharRanges As CharacterRange(),
                       callback As SpellCheckCallback)
            lOptions = options
            lText = text
            lCheckCharRanges = checkCharRanges
            lCallback = callback
        End Sub

        ''' <summary>
        ''' Omitting the ranges leaves them Nothing, which makes ShouldCheckChars accept every span.
        ''' </summary>
        Public Sub New(options As SpellCheckOptions, text As String, callback As SpellCheckCallback)
            Me.New(options, text, Nothing, callback)
        End Sub

    End Class 'SpellCheckArgs

#End Region

#Region "Public Shared"

    ''' <summary>
    ''' Splices replaceWith into text over the span recorded in the word's CharRange. The word's
    ''' indices must therefore still match the text being edited.
    ''' </summary>
    Public Shared Function Replace(text As String, w As Word, replaceWith As String) As String
        Return TextRenderer.Replace(text, w.CharRange.StartIndex, w.CharRange.Length, replaceWith)
    End Function

    ''' <summary>
    ''' Assumes length equals rawText.Length on entry, because the final Substring uses the adjusted
    ''' length. For example, rawText "(word)." with start 10 and length 7 gives i=1 and n=2, so
    ''' start becomes 11, length becomes 4 and rawText becomes "word". If the text is all
    ''' punctuation or empty, rawText becomes "" and start and length stay unchanged.
    ''' </summary>
    Public Shared Sub TrimPunctuation(ByRef rawText As String, ByRef start As Integer, ByRef length As Integer)
        Dim i As Integer
        While i < rawText.Length AndAlso puncChars.Contains(rawText(i))
            i += 1
        End While
        If i = rawText.Length Then
            rawText = ""
            Return
        End If

        Dim n As Integer
        Dim j As Integer = rawText.Length - 1
        ' The trailing scan cannot pass the start of the string, because the leading scan has
        ' already found at least one non-punctuation character.
        While puncChars.Contains(rawText(j - n))
            n += 1
        End While

        start += i
        length -= (i + n)

        rawText = rawText.Substring(i, length)
    End Sub

    ''' <summary>
    ''' Saves every word, bucket by bucket in dict.Values order. It writes to the fixed-path file
    ''' when one exists, and to the writable user resource otherwise. FileMode.Create truncates the
    ''' existing file before writing. errorMsg is set only when opening the fixed-path file fails; a
    ''' failure to get the user resource returns False without a message.
    ''' </summary>
    Public Shared Function TryWriteUserDict(
        Optional ByRef errorMsg As String = "") As Boolean
        ' Inside InitSpellCheckDict, dict is already assigned before this is called, so this check
        ' does not start a second load.
        If dict Is Nothing Then InitSpellCheckDict()
        Dim trgtStrm As Stream = Nothing
        If File.Exists(DefaultSpellCheckDictPath) Then
            Try
                trgtStrm = New FileStream(DefaultSpellCheckDictPath, FileMode.Create, FileAccess.Write)
            Catch ex As Exception
                errorMsg = ex.Message
                Return False
            End Try
        Else
            If Not IO1.TryGetUserResource(dictResourceName, FileAccess.Write, trgtStrm) Then Return False
        End If
        Dim lst As List(Of String) = Nothing
        Dim currWrd As String = ""
        Dim dbg As Boolean = Debugger.IsAttached
        SyncLock lockingObject
            Using w As New StreamWriter(trgtStrm)
                For Each lst In dict.Values
                    For Each wrd As String In lst
                        ' Under a debugger, two identical consecutive words abort the write with
                        ' an exception. Only neighbours are compared, so this catches duplicates
                        ' that sit next to each other after sorting.
                        If dbg AndAlso wrd = currWrd Then
                            Throw New Exception("duplicate word")
                        End If
                        w.WriteLine(wrd)
                        currWrd = wrd
                    Next
                Next
                w.Close()
            End Using
        End SyncLock
        trgtStrm.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Rejects words already present, adds the word to its lowercase first-letter bucket, re-sorts
    ''' that bucket and saves the whole list. If saving fails, the word stays in memory for the rest
    ''' of the session and the method returns False. The word must be non-empty, because HasWord and
    ''' the bucket key index its first character.
    ''' </summary>
    Public Shared Function AddWordToDictionary(word As String,
                                               ByRef errMsg As String) As Boolean
        If dict Is Nothing Then
            InitSpellCheckDict()
        End If

        ' check if word exists...
        If HasWord(word) Then
            errMsg = "Word '" & word & "' is already in dictionary."
            Return False
        End If

        ' add word
        Dim c As Char
        SyncLock lockingObject
            Dim lst As List(Of String) = Nothing
            ' The key is lowercase, so "Apple" and "apple" share the same bucket while the stored
            ' word keeps its case.
            c = CType(word(0), String).ToLower
            If dict.ContainsKey(c) Then
                lst = dict(c)
            Else
                lst = New List(Of String)
                dict.Add(c, lst)
            End If
            lst.Add(word, False)
            lst.SortStacked()
        End SyncLock

        ' write dict to user-editable-resource
        Dim unused As String = ""
        If Not TryWriteUserDict(unused) Then
            errMsg = "Sorry, the word '" & word & "' could only be added to the dictionary temporarily. Trying again later might work."
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Removes the word from its bucket in memory, then saves. Returning False after the removal
    ''' means the change holds only until the list is reloaded.
    ''' </summary>
    Public Shared Function DeleteWordFromDictionary(word As String,
                                                    ByRef errMsg As String) As Boolean
        If dict Is Nothing Then InitSpellCheckDict()

        ' check if word exists...
        If Not HasWord(word) Then
            errMsg = "Word '" & word & "' is not in dictionary."
            Return False
        End If

        SyncLock lockingObject
            Dim c As Char = CType(word(0), String).ToLower
            Dim lst = dict(c)
            lst.Remove(word)
            ' The word must also leave the found-word cache. Otherwise later checks would keep
            ' accepting it from dictFound without scanning dict.
            If dictFound.ContainsKey(c) Then
                If dictFound(c).Contains(word) Then dictFound(c).Remove(word)
            End If
        End SyncLock

        ' write dict to user-editable-resource
        Dim unused As String = ""
        If Not TryWriteUserDict(unused) Then
            errMsg = "The word '" & word & "' was removed temporarily, but the user does not have rights to create an editable copy of the dictionary."
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns a flat copy of all words, taken under the lock, so later changes to the buckets do
    ''' not affect the array.
    ''' </summary>
    Public Shared Function GetWords() As String()
        If dict Is Nothing Then
            InitSpellCheckDict()
        End If

        Dim words As New List(Of String)
        Dim lst As List(Of String)
        SyncLock lockingObject
            For Each lst In dict.Values
                words.AddRange(lst)
            Next
        End SyncLock

        Return words.ToArray
    End Function

    ''' <summary>
    ''' Replaces dict and dictFound with new ones, then fills dict from the first source available.
    ''' That is the fixed-path file, else the user resource, else the embedded resource; if the
    ''' fixed-path file fails to open, the user-or-embedded resource is used instead. Afterwards,
    ''' unless the user copy was the source, the dictionary is copied to a user resource for later
    ''' edits.
    ''' </summary>
    Public Shared Sub InitSpellCheckDict()
        Dim containsDuplicates As Boolean
        Dim curr As String = ""
        Dim dbg As Boolean = Debugger.IsAttached

        ' Nothing converts to Chr(0), so the first non-empty line always starts a bucket.
        Dim lastChar As Char = Nothing
        Dim currCapChar As Char = Nothing
        Dim lst As List(Of String) = Nothing

        ' prepare dict
        dict = New Dictionary(Of Char, List(Of String))
        dictFound = New Dictionary(Of Char, List(Of String))

        ' get stream for source dict
        Dim s As Stream = Nothing
        Dim copied As Boolean = False
        If File.Exists(DefaultSpellCheckDictPath) Then
            Try
                s = New FileStream(DefaultSpellCheckDictPath, FileMode.Open, FileAccess.Read)
            Catch ex As Exception
                s = IO1.GetUserOrEmbeddedResource(dictResourceName)
            End Try
        ElseIf IO1.TryGetUserResource(dictResourceName, FileAccess.Read, s) Then
            ' The user copy holds the words added before; it is not overwritten below.
            copied = True
        Else
            s = IO1.GetEmbeddedResource(dictResourceName)
        End If

        ' parse & init dict
        SyncLock lockingObject
            Using r As New IO1.Rdr(s)
                Dim line As String
                While Not r.EndOfStream
                    line = r.ReadLine

                    If line <> "" Then
                        ' Consecutive lines whose first letter matches the current bucket in
                        ' either case join the current list. For example, "apple", "Apple",
                        ' "banana" gives "apple" and "Apple" under 'a', then a new bucket 'b'. A
                        ' letter seen earlier reuses its existing bucket through ContainsKey.
                        If line(0) <> lastChar AndAlso line(0) <> currCapChar Then
                            ' if not already contained -> add to dict
                            lastChar = CType(line(0), String).ToLower
                            currCapChar = CType(lastChar, String).ToUpper
                            If dict.ContainsKey(lastChar) Then
                                lst = dict(lastChar)
                                lst.Add(line, False)
                            Else
                                lst = New List(Of String)
                                lst.Add(line, False)
                                dict.Add(lastChar, lst)
                            End If
                        Else
                            If dbg AndAlso line = curr Then
                                containsDuplicates = True
                            End If
                            ' Only a line equal to the previous line is dropped. Duplicates that
                            ' are not adjacent are kept.
                            If line <> curr Then
                                lst.Add(line, False)
                            End If
                        End If
                    End If

                    curr = line
                End While
            End Using
            s.Close()
            s.Dispose()
        End SyncLock

        ' if duplicates found... try cleaning them!
        If containsDuplicates AndAlso Debugger.IsAttached Then
            Dim result As DialogResult = MessageBox.Show(
                "At least one duplicate word has been found in the dictionary, do you want to clean it?",
                "Duplicate Word Found in Dictionary",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Exclamation
            )
            If result = DialogResult.Yes Then
                SyncLock lockingObject
                    For Each lst In dict.Values
                        lst.SortStacked()
                        lst.ClearDuplicates()
                    Next
                End SyncLock
                Dim errMsg As String = ""
                If Not TryWriteUserDict(errMsg) Then
                    MessageBox.Show("Writing to dictionary failed: " & errMsg,
                                    "Could'n Write Dictionary",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Error)
                End If
            End If
        End If

        ' copy to user-editable-resource
        If Not copied Then IO1.TryCopyToUserResource(dictResourceName)
    End Sub

    ''' <summary>
    ''' Used by RunSpellCheckInternal to find where words start and end.
    ''' </summary>
    Public Shared Function IsWordTerminationChar(c As Char) As Boolean
        Return wordTerminationChars.Contains(c)
    End Function

    ''' <summary>
    ''' Copies the dictionary to the user resource again, replacing the words added or deleted
    ''' there. The list in memory is not reloaded.
    ''' </summary>
    Public Shared Function ResetUserDictionary() As Boolean
        Return IO1.TryCopyToUserResource(dictResourceName)
    End Function

    ''' <summary>
    ''' The dictionary is loaded on the caller's thread before any worker starts. With no callback,
    ''' the check runs inline and the results are in args when this returns. With a callback, a new
    ''' thread does the work and reports through the callback.
    ''' </summary>
    Public Shared Sub RunSpellCheck(args As SpellCheckArgs)
        If dict Is Nothing Then
            InitSpellCheckDict()
        End If

        If args.Callback Is Nothing Then
            RunSpellCheckInternal(args)
        Else
            Dim t As New Threading.Thread(AddressOf RunSpellCheckInternal)
            t.Start(args)
        End If
    End Sub

    ''' <summary>
    ''' Looks in the lowercase first-letter bucket, first through the found-word cache and then by a
    ''' linear scan. Matching is case-sensitive. Throws on an empty word, because it indexes the
    ''' first character.
    ''' </summary>
    Public Shared Function HasWord(word As String) As Boolean
        If dict Is Nothing Then
            InitSpellCheckDict()
        End If

        SyncLock lockingObject
            ' do a preliminary check if a word is contained in dictionary
            Dim c As Char = CType(word(0), String).ToLower
            If Not dict.ContainsKey(c) Then
                Return False
            End If

            ' check if found
            If dictFound.ContainsKey(c) Then
                If dictFound(c).Contains(word) Then Return True
            End If

            ' check full dictionary
            For Each Str As String In dict(c)
                If word = Str Then Return True
            Next
        End SyncLock
        Return False
    End Function

#End Region

#Region "GetEtc"

    ''' <summary>
    ''' Cache of words already confirmed as correct, keyed like dict. It lets a check skip the full
    ''' bucket scan and suggestion scoring, and it is emptied whenever InitSpellCheckDict runs.
    ''' </summary>
    Private Shared dictFound As Dictionary(Of Char, List(Of String))
    Private Shared dict As Dictionary(Of Char, List(Of String))

    ''' <summary>
    ''' Works in two phases. First it splits args.Text into Word objects; then, under the lock, it
    ''' checks each word and scores suggestions. If CancelAndRestart returns False, the run stops at
    ''' once, without calling FinishWorking or the callback.
    ''' </summary>
    Private Shared Sub RunSpellCheckInternal(args As SpellCheckArgs)
        If Not lProcessState.CancelAndRestart() Then Return

        Dim c As Integer

        ' build list of words to check...
        Dim end_ As Integer
        If args.Text <> "" Then
            Dim wrd As Word = Nothing
            Do While c < args.Text.Length AndAlso IsWordTerminationChar(args.Text(c))
                c += 1
            Loop
            ' Text made only of terminators ends the run here. The callback is not invoked in that
            ' case.
            If c = args.Text.Length Then lProcessState.FinishWorking() : Return
            ' Only the start of the first word is moved forward to a checked position. Later words
            ' are filtered by ShouldCheckChars over their whole span.
            Do While c < args.Text.Length AndAlso Not args.ShouldCheckChars(c, c)
                c += 1
            Loop
            If c = args.Text.Length Then lProcessState.FinishWorking() : Return
            end_ = c
            Do While end_ < args.Text.Length
                Do While end_ < args.Text.Length AndAlso Not IsWordTerminationChar(args.Text(end_))
                    end_ += 1
                Loop
                ' end_ now points at the word's last character rather than at the terminator.
                end_ -= 1

                If args.ShouldCheckChars(c, end_) Then
                    Dim len As Integer = end_ - c + 1
                    ' A terminator right after another one leaves end_ one below c. For example,
                    ' in "hi  there", after "hi" c=3 is a space, so end_=2 and len=0, and the span
                    ' is skipped.
                    If len > 0 Then
                        Dim rawData As String = args.Text.Substring(c, len)
                        If Word.TryGetNew(args.Options, rawData, c, len, args.Options.FilterTextFlags, wrd) Then
                            args.WordsToCheck.Add(wrd, False)
                        End If
                    End If
                End If

                ' Skips the single terminator after the word. Any further terminators produce the
                ' zero-length spans skipped above.
                c = end_ + 2
                end_ = c
            Loop

            Dim misspelled, successorFound As Boolean
            Dim firstChar As String
            Dim dictLine As String
            Dim sugscore, bestSugscore As Double

            Dim suggestions As New List(Of Suggestion)
            SyncLock lockingObject
                ' The suggestion list and best score are reset per word, not per variant, so
                ' suggestions from all of a word's TextsForSpellCheck are gathered together. A
                ' word is correct if any one variant is found.
                For Each wrd In args.WordsToCheck
                    misspelled = True
                    suggestions.Clear()
                    bestSugscore = 0
                    For Each checkstr As String In wrd.TextsForSpellCheck
                        ' firstChar is a one-character String, which is implicitly converted to
                        ' the Char key when it indexes dict and dictFound.
                        firstChar = CType(checkstr(0), String)

                        ' lowercase only!
                        firstChar = firstChar.ToLower

                        ' if already found?
                        If dictFound.ContainsKey(firstChar) AndAlso dictFound(firstChar).Contains(checkstr) Then
                            ' found & dictionary contains -> OK!
                            misspelled = False
                            Exit For
                        End If

                        ' if not already found -> look for it in dictionary...
                        If dict.ContainsKey(firstChar) AndAlso
                            (Not dictFound.ContainsKey(firstChar) OrElse Not DirectCast(dictFound(firstChar), List(Of String)).Contains(checkstr)) Then

                            ' search dictionary
                            successorFound = False
                            For Each dictLine In DirectCast(dict(firstChar), List(Of String))

                                ' check if equals
                                If checkstr = dictLine Then successorFound = True : Exit For

                                ' get distance of dictionary word from word to check
                                sugscore = Word.GetSuggestionScore(wrd, dictLine)

                                ' A dictionary word is kept if its score is above 0.75, or beats
                                ' every earlier score for this word. For example, scores 0.3, 0.5,
                                ' 0.4, 0.8 keep 0.3, 0.5 and 0.8 and drop 0.4. A first score of 0
                                ' is never kept.
                                If (sugscore > 0.75) OrElse (sugscore > bestSugscore) Then
                                    ' remember as suggestion if not all too wrong
                                    suggestions.Add(New Suggestion(dictLine, sugscore), False)
                                End If

                                ' remember best score
                                bestSugscore = Math.Max(sugscore, bestSugscore)
                            Next

                            If successorFound Then
                                ' word found -> remember found word
                                If Not dictFound.ContainsKey(firstChar) Then dictFound.Add(firstChar, New List(Of String))
                                ' Caching the match means the next check of the same string is
                                ' settled by the dictFound test, without a scan.
                                dictFound(firstChar).Add(checkstr, False)

                                ' set to OK & next string
                                misspelled = False
                                Exit For
                            End If
                        End If
                    Next

                    If misspelled Then

                        If suggestions.Count = 0 Then
                            ' no suggestions
                            wrd.Suggestions = New Suggestion() {}
                        Else
                            suggestions.SortStacked()
                            ' remove duplicates
                            c = 0
                            ' Only neighbours are compared, so this step relies on the sort
                            ' placing suggestions with equal text next to each other.
                            While c < suggestions.Count - 1
                                If suggestions(c).Text = suggestions(c + 1).Text Then
                                    suggestions.RemoveAt(c)
                                Else
                                    c += 1
                                End If
                            End While

                            ' Removes one entry per pass until at most ten suggestions remain.
                            Do While suggestions.Count > 10
                                suggestions.Pop()
                            Loop
                            wrd.Suggestions = suggestions.ToArray
                        End If

                        ' add to misspelled list
                        args.WordsMisspelled.Add(wrd, False)
                    End If
                Next
            End SyncLock
        End If

        ' execute callback
        If Not lProcessState.IsCanceled AndAlso Not args.Callback Is Nothing Then
            args.Callback.Invoke(args)
        End If

        lProcessState.FinishWorking()
    End Sub

#End Region

End Class 'SpellChecker
End Namespace
