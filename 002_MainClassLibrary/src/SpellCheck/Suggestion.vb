Namespace SpellCheck

  Public Class Suggestion
    Implements IComparable(Of Suggestion)

    Public ReadOnly Property Score As Double
      Get
        Return lScore
      End Get
    End Property
    Private lScore As Double

    Public ReadOnly Property Text As String
      Get
        Return lText
      End Get
    End Property
    Private lText As String

    ''' <summary>
    ''' Arguments are swapped so a sort puts the highest score first; other must not be Nothing.
    ''' </summary>
    Public Function CompareTo(other As Suggestion) As Integer Implements IComparable(Of Suggestion).CompareTo
      '' sort by descending score
      Return other.Score.CompareTo(Score)
    End Function

    Sub New(text As String, score As Double)
      lText = text
      lScore = score
    End Sub

    Public Overrides Function ToString() As String
      Return lText & " " & lScore.ToString("0.00")
    End Function

  End Class

  Public Class Word
    Implements IComparable(Of Word)

    Public ReadOnly Property CharRange As CharacterRange
      Get
        Return lCharRange
      End Get
    End Property
    Private lCharRange As CharacterRange

    Public ReadOnly Property IsMisspelled As Boolean
      Get
        Return lIsMisspelled
      End Get
    End Property
    Private lIsMisspelled As Boolean

    Public Property Suggestions As Suggestion()
      Get
        ' Returns a copy so callers cannot reorder the stored array; fails if no array was ever
        ' set.
        Return DirectCast(lSuggestions.Clone, Suggestion())
      End Get
      Set(value As Suggestion())
        ' Nothing means correctly spelled; any array, even an empty one, marks the word
        ' misspelled.
        lIsMisspelled = (value IsNot Nothing)
        lSuggestions = value
      End Set
    End Property
    Private lSuggestions As Suggestion()

    Public ReadOnly Property TextRaw As String
      '' exactly as it appears in the input stream
      Get
        Return lTextRaw
      End Get
    End Property
    Private lTextRaw As String

    Public ReadOnly Property TextsForSpellCheck As String()
      '' in order of decreasing relevance
      Get
        Return DirectCast(lTextsForSpellCheck.Clone(), String())
      End Get
    End Property
    Private lTextsForSpellCheck As String()

    Public ReadOnly Property TextsForSpellCheck(index As Integer) As String
      Get
        Return lTextsForSpellCheck(index)
      End Get
    End Property

    Public ReadOnly Property TextsForSpellCheckCount As Integer
      Get
        Return lTextsForSpellCheck.Length
      End Get
    End Property

    ''' <summary>
    ''' The most relevant text: the word without punctuation (and text flags).
    ''' </summary>
    Public ReadOnly Property Text0 As String
      Get
        Return lTextsForSpellCheck(0)
      End Get
    End Property

    ''' <summary>
    ''' Builds the word found at start in the text. Text flags ("\b", "\{bi}", ...) are removed
    ''' when filterTextFlags is set, then punctuation; the texts to check are that word and, if it
    ''' differs, its lowercase form. False for an empty or ignored word.
    ''' </summary>
    Friend Shared Function TryGetNew(options As SpellChecker.SpellCheckOptions, rawText As String, start As Integer, length As Integer,
                                     filterTextFlags As Boolean, ByRef wrd As Word) As Boolean
      Dim txt As String = rawText, i0 As Integer
      If filterTextFlags Then txt = Text.RegularExpressions.Regex.Replace(txt, "\\(\{[^}]*\}|.)", "")
      SpellChecker.TrimPunctuation(txt, i0, txt.Length)
      If txt = "" OrElse SpellChecker.SpellCheckOptions.IsIgnored(options, txt) Then Return False
      wrd = New Word
      wrd.lTextRaw = rawText
      SpellChecker.TrimPunctuation(rawText, start, length)
      wrd.lCharRange = New CharacterRange(start, length)
      wrd.lTextsForSpellCheck = If(txt.ToLower = txt, {txt}, {txt, txt.ToLower})
      Return True
    End Function

    ''' <summary>
    ''' Moves the word by offset chars after an edit before it.
    ''' </summary>
    Public Shared Sub Offset(w As Word, offset As Integer)
      w.lCharRange = New CharacterRange(w.lCharRange.StartIndex + offset, w.lCharRange.Length)
    End Sub

    Public Function CompareTo(other As Word) As Integer Implements IComparable(Of Word).CompareTo
      '' sort by start index, ascending
      Return CharRange.StartIndex.CompareTo(other.CharRange.StartIndex)
    End Function

    ''' <summary>
    ''' Best score of s against each text of w, from 0 to 1; identical strings of length n give 2n /
    ''' 2n = 1. Example: "teh" vs "the": 't' matches (+2), 'e' is found ahead (+2), 'h' is not, so
    ''' scanning stops; 4 / 6 = 0.67.
    ''' </summary>
    Public Shared Function GetSuggestionScore(w As Word, s As String) As Double
      Dim result As Double = 0
      Dim i, j As Integer
      Dim score As Double
      For Each ts As String In w.lTextsForSpellCheck
        score = 0.0
        For i = 0 To ts.Length - 1
          ' j restarts at i for each character, so a look-ahead match does not shift later
          ' comparisons.
          j = i
          If j < s.Length Then
            If ts(i) <> s(j) Then
              '' mismatch: look further ahead for the character
              While j < s.Length AndAlso ts(i) <> s(j)
                j = j + 1
              End While
              If j < s.Length AndAlso ts(i) = s(j) Then
                score = score + 2.0
              End If
            Else
              score = score + 2.0
            End If
          End If
          If j = s.Length Then Exit For
        Next
        score = score / (ts.Length + s.Length)
        If result = 0.0 OrElse score > result Then result = score
      Next
      Return result
    End Function

    Private Sub New()

    End Sub

    Public Overrides Function ToString() As String
      Return "Word '" & lTextRaw & "'"
    End Function


  End Class


End Namespace
