''' <summary>
''' Holds one lowercased help search query and provides the matching, ranking and highlighting steps
''' for it. The constructor splits the query into words. TryMatch tests a topic, and NotifyMatch
''' passes a matching topic to the stored callback. Compare ranks matches by word hits in their
''' names, and FindHits then GetContentWithHighlights marks query occurrences in a topic's content.
''' TryMatch stops early once ProcessState reports cancellation.
''' </summary>
Public Class HelpSearchArgs
	Implements IComparer(Of HelpTopic)

	Private callback As HelpResultHandler
	Private lPattern As String
	Private lPatternWords As String()
	Private lProcessState As New ThreadState

	Public ReadOnly Property ProcessState() As ThreadState
		Get
			Return lProcessState
		End Get
	End Property

	Public ReadOnly Property Pattern() As String
		Get
			Return lPattern
		End Get
	End Property

	Public ReadOnly Property PatternWords() As String()
		Get
			Return lPatternWords.Clone
		End Get
	End Property

	''' <summary>
	''' Counts overlapping occurrences of each query word longer than one character in both
	''' lowercase names; the higher count sorts first, and ties fall back to lowercase name order.
	''' Example: for the query "file open", x "open file" scores 2 and y "file" scores 1, so
	''' 1.CompareTo(2) gives -1 and x comes first.
	''' </summary>
	Public Function Compare(ByVal x As HelpTopic, ByVal y As HelpTopic) As Integer Implements IComparer(Of HelpTopic).Compare
		Dim idx, xcnt, ycnt, comp As Integer
		Dim txt As string
		' Find out which one has more hits.
		For Each word As String In lPatternWords
			If (word.Length > 1) Then
				' Check in X.
				txt = x.NameLower
				idx = txt.IndexOf(word)
				While idx <> -1
					xcnt += 1
					If idx = txt.Length - 1 Then
						idx = -1
					Else
						' Restarting one character after the last hit also counts overlapping
						' occurrences.
						idx = txt.IndexOf(word, idx + 1)
					End If
				End While
				' Check in Y.
				txt = y.NameLower
				idx = txt.IndexOf(word)
				While idx <> -1
					ycnt += 1
					If idx = txt.Length - 1 Then
						idx = -1
					Else
						idx = txt.IndexOf(word, idx + 1)
					End If
				End While
			End If
		Next
		' Count comp now is either match in X at top or match in Y at top.
		comp = ycnt.CompareTo(xcnt)
		If comp <> 0 Then Return comp
		' If equal then return alphabetically.
		comp = x.NameLower.CompareTo(y.NameLower)
		Return comp
	End Function

	Public Function FindHits(ByVal topic As HelpTopic) As HelpSearchHit()
		Dim hit, last As HelpSearchHit
		Dim c As String = topic.ContentLower
		Dim hits As New List(Of HelpSearchHit)
		Dim idx As Integer
		Dim word As String
		' First look for exact phrase. Only if present.
		If c.Contains(lPattern) Then
			hits.Add(New HelpSearchHit(c.IndexOf(lPattern), lPattern.Length), False)
		End If
		' Now all other words - individually.
		word = lPattern
		idx = c.IndexOf(word)
		While idx <> -1
			hits.Add(New HelpSearchHit(idx, word.Length), False)
			If idx = c.Length - 1 Then
				idx = -1
			Else
				idx = c.IndexOf(word, idx + 1)
			End If
		End While
		For Each word In lPatternWords
			idx = c.IndexOf(word)
			While idx <> -1
				hits.Add(New HelpSearchHit(idx, word.Length), False)
				If idx = c.Length - 1 Then
					idx = -1
				Else
					idx = c.IndexOf(word, idx + 1)
				End If
			End While
		Next
		' Sort and combine overlapping hits.
		hits.SortStacked()
		Dim cnt As Integer = 0
		' Each following hit that starts at or before the current hit's end is folded into it, so
		' touching hits merge too. For example, (5,4) ending at 9 and (7,6) ending at 13 become
		' (5,8) ending at 13. This needs the hits ordered by start index.
		While cnt < hits.Count - 1
			hit = hits(cnt)
			last = hits(cnt + 1)
			While last.StartIndex <= hit.EndIndex
				hit.Length = Math.Max(last.EndIndex - hit.StartIndex, hit.Length)
				hits.RemoveAt(cnt + 1)
				If cnt + 1 >= hits.Count Then Exit While
				last = hits(cnt + 1)
			End While
			' hit is a copy of a structure taken from the list, so the widened value must be
			' written back.
			hits(cnt) = hit
			cnt += 1
		End While
		Return hits.ToArray
	End Function

	''' <summary>
	''' Expects hits sorted and non-overlapping, as FindHits returns them. Each hit adds two
	''' two-character "\h" markers, so each later start index shifts by 4 for every earlier hit.
	''' </summary>
	Public Function GetContentWithHighlights(ByVal contentIn As String, ByVal hits() As HelpSearchHit) As String
		Dim offset As Integer
		For Each hit In hits
			contentIn = String.Concat(contentIn.Substring(0, hit.StartIndex + offset), "\h",
									  contentIn.Substring(hit.StartIndex + offset, hit.Length), "\h",
									  contentIn.Substring(hit.StartIndex + offset + hit.Length))
			offset += 4
		Next
		Return contentIn
	End Function

	Public Sub New(ByVal searchPattern As String, ByVal callback As HelpResultHandler)
		lPattern = searchPattern.ToLower
		lPatternWords = lPattern.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
		Me.callback = callback
	End Sub

	Public Sub NotifyMatch(ByVal topic As HelpTopic)
		callback.Invoke(topic)
	End Sub

	Private Function TryMatch(ByVal txt As String) As Boolean
		txt = txt.ToLower
		' A one-character query only matches text that begins with it.
		If lPattern.Length = 1 Then
			Return txt.StartsWith(lPattern)
		Else
			If txt.Contains(lPattern) Then Return True
			' A single-word query is already fully covered by the phrase test above.
			If lPatternWords.Length > 1 Then
				For Each word As String In lPatternWords
					If txt.Contains(word) Then Return True
					If lProcessState.IsCanceled Then Return False
				Next
			End If
		End If
		Return False
	End Function

	''' <summary>
	''' The content is only searched when the name does not match.
	''' </summary>
	Public Function TryMatch(ByVal ht As HelpTopic) As Boolean
		' We just match either name or content. Proper order must be implemented by outside.
		Return (TryMatch(ht.Name) OrElse TryMatch(ht.Content))
	End Function

End Class
