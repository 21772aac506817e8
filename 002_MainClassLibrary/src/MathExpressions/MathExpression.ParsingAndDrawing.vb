Namespace MathExpressions

	Partial Public Class MathExpression

		Partial Friend Class AtomList

			''' <summary>Adds an atom covering the characters prevCharIndex to currentCharIndex (inclusive)
			''' and keeps track of the unclosed parentheses and brackets.</summary>
			''' <returns>False with validationLog set for a closing parenthesis or bracket without an opener.</returns>
			Friend Function TryAdd(newAtom As Atom, prevCharIndex As Integer, currentCharIndex As Integer, ByRef validationLog As String) As Boolean
				' Opening parentheses and brackets are tracked on two separate stacks of list
				' positions, and each closer pops only its own kind. After the last character,
				' whatever is left on a stack is an unclosed opener.
				Select Case newAtom.AtomType
					Case AtomTypeEnum.LeftParen
						' Count before the Add is the index this atom is about to take in list.
						' For example, "(" read as the fourth atom records 3.
						Me.lOpenParens.Add(Me.list.Count)
					Case AtomTypeEnum.LeftBracket
						Me.lOpenBrackets.Add(Me.list.Count)
					Case AtomTypeEnum.RightParen
						If Me.lOpenParens.Count = 0 Then
							validationLog = "Right parenthesis at character " & currentCharIndex.ToString & " has no matching left parenthesis."
							Return False
						End If
						' Removing the most recent opener matches closers last-in first-out, so in
						' "((a)b)" the first ")" closes the inner "(".
						Me.lOpenParens.RemoveAt(Me.lOpenParens.Count - 1)
					Case AtomTypeEnum.RightBracket
						If Me.lOpenBrackets.Count = 0 Then
							validationLog = "Right bracket at character " & currentCharIndex.ToString & " has no matching left bracket."
							Return False
						End If
						Me.lOpenBrackets.RemoveAt(Me.lOpenBrackets.Count - 1)
				End Select
				' The length counts both ends. For prevCharIndex 3 and currentCharIndex 5, the
				' range is start 3, length 3. Math.Max keeps the length from going negative. On
				' the failure returns above, the atom is neither stored nor given a range.
				newAtom.charRng = New CharacterRange(prevCharIndex, Math.Max(0, currentCharIndex - prevCharIndex + 1))
				Me.list.Add(newAtom)
				Return True
			End Function

		End Class

		''' <summary>Closes an operator atom. A plus or minus with no operand on its left is a sign and is
		''' kept in currentSymbol for the next operand ("-x", "2*-3"). "=" moves the atoms read so far into
		''' the assignment subexpression, and "->" starts the request for value.</summary>
		Private Shared Function CloseOperatorAtom(ByRef mx As MathExpression, ByRef prevCharIndex As Integer, ByRef currentCharIndex As Integer,
		 ByRef currentSymbol As String, ByRef prevAtomType As AtomTypeEnum, ByRef currentAtomType As AtomTypeEnum) As Boolean
			Dim ao As AtomOperator = Nothing
			' currentSymbol holds the operator text collected by ParseAtoms so far.
			If Not AtomOperator.TryParse(mx, currentSymbol, ao) Then
				mx.lValidationLog = "Could not parse '" & currentSymbol & "' to an operator."
				Return False
			End If
			' With no operand to the left, only "+" and "-" can continue, and they do so as a sign
			' on the next operand.
			If Not Atom.IsOperable(prevAtomType, True) Then
				If ao.OperatorType = OperatorTypeEnum.Minus OrElse ao.OperatorType = OperatorTypeEnum.Plus Then
					' A leading "-" stays in currentSymbol, while a "+" is dropped. Keeping
					' prevAtomType as currentAtomType leaves the caller's previous type unchanged.
					' In "2*-3", the "-" after "*" is carried, then "3" is appended, giving "-3".
					' No atom is added for the sign.
					currentSymbol = If(ao.OperatorType = OperatorTypeEnum.Minus, "-", "")
					currentAtomType = prevAtomType
					Return True
				End If
				mx.lValidationLog = "Operator '" & currentSymbol & "' at character " & currentCharIndex.ToString & " has no operand on its left."
				Return False
			End If
			' The operator is consumed here. ParseAtoms treats an empty currentSymbol as a closed
			' atom and only then updates prevAtomType.
			currentSymbol = ""
			Select Case ao.OperatorType
				Case OperatorTypeEnum.Assign
					Dim descriptor As MathExpressionDescriptorEnum = DiscernAssignmentType(mx)
					' An "=" that cannot assign, as in solve(x, x^2 = 9), states an equation between its sides.
					If descriptor = MathExpressionDescriptorEnum.None Then Return mx.atoms.TryAdd(New AtomOperator(mx, OperatorTypeEnum.Equals), prevCharIndex, currentCharIndex, mx.lValidationLog)
					' This operator goes into the assignment subexpression rather than through
					' TryAdd, so its character range is set here.
					ao.charRng = New CharacterRange(prevCharIndex, currentCharIndex - prevCharIndex + 1)
					' The first atom is the assigned name. If it was read as another atom type, it
					' is replaced by an AtomSymbol with the same text and character range.
					Dim first As Atom = mx.atoms(0)
					If first.AtomType <> AtomTypeEnum.Symbol Then
						first = New AtomSymbol(mx, first.Symbol)
						first.charRng = mx.atoms(0).charRng
					End If
					mx.lAtomSymbolAssigned = DirectCast(first, AtomSymbol)
					mx.subexpressionAssignment = New SubexpressionParenthetical(mx, True, False)
					mx.subexpressionAssignment.AddSubexpression(New SubexpressionAtom(mx, first))
					' The loop starts at 1 because atom 0 was added just above.
					For i = 1 To mx.atoms.Count - 1
						Dim a As Atom = mx.atoms(i)
						If a.AtomType = AtomTypeEnum.Operator Then
							mx.subexpressionAssignment.AddSubexpression(New SubexpressionOperator(mx, DirectCast(a, AtomOperator)))
						Else
							mx.subexpressionAssignment.AddSubexpression(New SubexpressionAtom(mx, a))
							' The names between the parentheses of "f(x, y) =" become local symbols.
							If descriptor = MathExpressionDescriptorEnum.Function AndAlso a.AtomType <> AtomTypeEnum.LeftParen AndAlso a.AtomType <> AtomTypeEnum.RightParen Then
								' A repeated argument name, as in "f(x, x) =", fails the parse.
								If mx.functionArgSymbolDefinitions.ContainsKey(a.Symbol) Then
									mx.lValidationLog = "Function argument '" & a.Symbol & "' is given more than once."
									Return False
								End If
								mx.functionArgSymbols.Add(a.Symbol)
								mx.functionArgSymbolDefinitions.Add(a.Symbol, New SymbolDefinition(a.Symbol))
								mx.localSymbols.Add(a)
							End If
						End If
					Next
					mx.subexpressionAssignment.AddSubexpression(New SubexpressionOperator(mx, ao))
					' Clearing atoms makes what follows "=" a fresh list for the main expression.
					' That is why "x =" with nothing after it reaches the "Nothing is assigned"
					' message in ParseAtoms.
					mx.atoms.Clear()
					' A function definition is also flagged as an assignment, so Draw renders its
					' left side through subexpressionAssignment.
					If descriptor = MathExpressionDescriptorEnum.Function Then descriptor = descriptor Or MathExpressionDescriptorEnum.Assignment
					mx.lExpressionDescriptor = mx.lExpressionDescriptor Or descriptor
					' Only persistent members assign the symbol in their expression system.
					If mx.lExpressionSystemMemberType = ExpressionSystemMemberTypeEnum.Persistent Then
						Dim sd As SymbolDefinition = mx.lExpressionSystem.GetSymbolDefinition(first.Symbol)
						mx.lAtomSymbolAssigned.SymbolDef = sd
						' The expression is registered as assigning sd unless sd(mx) is already
						' true. This keeps a reparse from adding it twice.
						If Not sd(mx) Then SymbolDefinition.AddAssigningExpression(sd, mx)
					End If
					Return True
				Case OperatorTypeEnum.RequestForValue
					If mx.atomRQV IsNot Nothing Then
						mx.lValidationLog = "Only one request for value '->' is allowed."
						Return False
					End If
					mx.atomRQV = DirectCast(ao, AtomRequestForValue)
					' TryAdd appends at Count, so this is the index the request-for-value atom
					' will occupy.
					mx.indexRQVAtom = mx.atoms.Count
					mx.lExpressionDescriptor = mx.lExpressionDescriptor Or MathExpressionDescriptorEnum.RequestForValue
			End Select
			Return mx.atoms.TryAdd(ao, prevCharIndex, currentCharIndex, mx.lValidationLog)
		End Function

		''' <summary>Parses the input string: comments, atoms, the subexpression trees and the symbols
		''' assigned and invoked. Symbols invoked before and not any more are released at the end.</summary>
		Friend Sub Parse()
			' These are copied before ClearParsedData runs. They are passed to FindSymbolsInvoked
			' and then compared at the end, so symbols no longer invoked release this expression.
			Dim oldSymbols As New List(Of SymbolDefinition)(Me.atoms.SymbolsInvoked)
			Dim oldAssigned As SymbolDefinition = Me.SymbolDefAssigned
			' FindSymbolsInvoked sets this when the parse must be repeated, and the whole loop
			' runs again from cleared data.
			Dim reparseReqd As Boolean
			Dim isParsed As Boolean
			Me.reparseOnEval = False
			Do
				Me.ClearParsedData(ClearParsedDataFlags.KeepSymbolDependencies)
				Me.lValidationLog = ""
				Me.isParsing = True
				isParsed = ParseAtoms(Me)
				' ParseAtoms sets isValidForDepList once a character has propagated.
				' Subexpressions and invoked symbols are then built even from a partial atom list.
				If Me.isValidForDepList Then
					' The atom-level error is saved because ParseSubexpressions may overwrite the
					' log. When atom parsing failed, the saved message is restored below so it
					' wins.
					Dim log As String = Me.lValidationLog
					If ParseSubexpressions(Me) Then
						Me.isValidForEval = isParsed
						' On a partial parse, the last valid character is taken from the last
						' atom. Draw then prints everything after it as plain text.
						If Not isParsed Then SetLastValidCharIndex(Me, Me.atoms.Count - 1)
					ElseIf Me.lValidationLog = "" Then
						' These messages apply only when ParseSubexpressions failed without giving
						' a reason. Open parentheses are checked before brackets.
						If Me.atoms.OpenParenCount > 0 Then
							Me.lValidationLog = "Missing right parenthesis."
						ElseIf Me.atoms.OpenBracketCount > 0 Then
							Me.lValidationLog = "Missing right bracket."
						Else
							Me.lValidationLog = "Incomplete expression."
						End If
					End If
					If Not isParsed Then Me.lValidationLog = log
					Me.atoms.FindSymbolsInvoked(Me.localSymbols, oldSymbols, reparseReqd)
				End If
				Me.isParsing = False
			Loop While reparseReqd
			' A symbol that was invoked before but not now drops this expression from its
			' dependents.
			For Each sd As SymbolDefinition In oldSymbols
				If Not Me.atoms.SymbolsInvoked.Contains(sd) AndAlso sd.DependentExpressions.Contains(Me) Then SymbolDefinition.RemoveDependentExpression(sd, Me)
			Next
			' If the assignment moved to another symbol or disappeared, the old symbol stops
			' counting this expression as its assigner.
			If oldAssigned IsNot Nothing AndAlso oldAssigned IsNot Me.SymbolDefAssigned AndAlso oldAssigned(Me) Then SymbolDefinition.RemoveAssigningExpression(oldAssigned, Me)
			If Me.isValidForEval Then
				Me.lIsValid = True
				Me.lValidationLog = "OK"
				' A function definition has nothing to compute and counts as evaluated once parsed.
				If (Me.lExpressionDescriptor And MathExpressionDescriptorEnum.Function) <> 0 Then
					UpdateEvaluationState(True)
				ElseIf Me.lExpressionSystem IsNot Nothing AndAlso Not Me.suppressEvaluationChangedEvent Then
					' Other expressions are told the result is stale, unless the caller suppressed
					' the notification.
					Me.lExpressionSystem.NotifyEvaluationOutdated(Me)
				End If
			End If
			InvalidateLayout(Me)
			' Hidden flags are reset to the current input length. Draw fills them again when it
			' saves the layout. An empty input gives an empty array.
			ReDim Me.charHidden(Me.lInputString.Length - 1)
			If Not Me.suppressParsedEvent Then RaiseEvent Parsed(Me, New EventArgs)
		End Sub

		''' <summary>Splits off the prefix comment ("text: ") and the suffix comment ("// text") and reads
		''' the rest of the input string into the atoms list.</summary>
		''' <returns>True when every character was read into atoms and at least one atom was found.</returns>
		Private Shared Function ParseAtoms(mx As MathExpression) As Boolean
			Dim s As String = mx.lInputString
			Dim exprStart As Integer = 0
			' Only the first "//" counts. Everything after it is the suffix comment, including any
			' later "//".
			Dim commentStart As Integer = s.IndexOf("//")
			Dim colonPos As Integer = s.IndexOf(": ")
			' A prefix needs ": " before any "//" and no double quote before the colon, so a colon
			' inside a quoted string starts no comment. For "Area: a = 2", the prefix is "Area: "
			' with range (0, 6), parsing starts at 6, and spell checking covers (0, 4).
			If colonPos >= 0 AndAlso (commentStart < 0 OrElse colonPos < commentStart) AndAlso Not s.Substring(0, colonPos).Contains("""") Then
				mx.atomPrefixComment = New AtomComment(mx, s.Substring(0, colonPos + 2))
				mx.atomPrefixComment.charRng = New CharacterRange(0, colonPos + 2)
				mx.lExpressionDescriptor = mx.lExpressionDescriptor Or MathExpressionDescriptorEnum.PrefixComment
				exprStart = colonPos + 2
				mx.lSpellCheckCharRanges = {New CharacterRange(0, colonPos)}
			Else
				' The value -1 tells the suffix branch below that there is no prefix range to
				' keep.
				colonPos = -1
			End If
			If commentStart >= 0 Then
				mx.atomSuffixComment = New AtomComment(mx, s.Substring(commentStart + 2))
				' The range starts after the two slashes, so it covers only the comment text.
				mx.atomSuffixComment.charRng = New CharacterRange(commentStart + 2, s.Length - commentStart - 2)
				mx.lExpressionDescriptor = mx.lExpressionDescriptor Or MathExpressionDescriptorEnum.SuffixComment
				If colonPos >= 0 Then
					mx.lSpellCheckCharRanges = {New CharacterRange(0, colonPos), mx.atomSuffixComment.charRng}
				Else
					mx.lSpellCheckCharRanges = {mx.atomSuffixComment.charRng}
				End If
				' Only the tail is cut off. The prefix is skipped through exprStart instead, so
				' character indices stay aligned with lInputString.
				s = s.Substring(0, commentStart)
			End If

			Dim prevAtomType As AtomTypeEnum = AtomTypeEnum.None
			Dim currentAtomType As AtomTypeEnum
			Dim currentSymbol As String = ""
			Dim prevCharIndex As Integer
			Dim currentCharIndex As Integer = exprStart
			' These stacks track nested function calls and their argument positions. They are used
			' only while the user is editing.
			Dim leftParenIsFunction As New List(Of Boolean)
			Dim funcInfos As New List(Of FuncInfo)
			Dim funcArgIndices As New List(Of Integer)
			Dim currentFunc As FuncInfo = Nothing
			Dim currentFuncArgIndex As Integer = -1
			Do While currentCharIndex < s.Length
				Dim c As Char = s.Chars(currentCharIndex)
				If Char.IsWhiteSpace(c) Then
					currentCharIndex += 1
					Continue Do
				End If
				' A carried sign keeps its own position as the start of the next atom.
				If currentSymbol = "" Then prevCharIndex = currentCharIndex
				currentSymbol &= c
				currentAtomType = Atom.GetAtomType(c)
				If mx.lIsUserEditing Then SetFunctionInfo(mx, currentSymbol, currentAtomType, prevAtomType, leftParenIsFunction, funcInfos, funcArgIndices, currentFunc, currentFuncArgIndex)
				' These are taken before PropagateAtom so that changes it makes can be detected
				' below.
				Dim wasFunction As Boolean = prevAtomType = AtomTypeEnum.Function
				Dim lastAtom As Atom = If(mx.atoms.Count > 0, mx.atoms.Last, Nothing)
				If Not PropagateAtom(mx, s, prevCharIndex, currentCharIndex, currentSymbol, prevAtomType, currentAtomType,
				 leftParenIsFunction, funcInfos, funcArgIndices, currentFunc, currentFuncArgIndex) Then Return False
				mx.isValidForDepList = True
				If mx.lIsUserEditing Then
					' A function name that was demoted to a symbol gives the enclosing function back.
					If wasFunction AndAlso currentAtomType <> AtomTypeEnum.LeftParen Then
						If funcInfos.Count > 0 Then
							currentFunc = funcInfos.Pop
							currentFuncArgIndex = funcArgIndices.Pop
						Else
							currentFunc = Nothing
							currentFuncArgIndex = -1
						End If
					End If
					' The context is captured before a function name's own SetFunctionInfo call
					' below, so the name's range records the enclosing function, not itself.
					Dim rangeFunc As FuncInfo = currentFunc
					Dim rangeArgIndex As Integer = currentFuncArgIndex
					If currentAtomType = AtomTypeEnum.Function Then SetFunctionInfo(mx, currentSymbol, currentAtomType, prevAtomType, leftParenIsFunction, funcInfos, funcArgIndices, currentFunc, currentFuncArgIndex)
					' A new atom is detected by reference against the last atom before this
					' character. Its word range stores the preceding atom and the captured
					' function context.
					If mx.atoms.Count > 0 AndAlso mx.atoms.Last IsNot lastAtom Then
						Dim a As Atom = mx.atoms.Last
						mx.atomWordCharRanges.Add(New AtomWordCharRange(a, If(mx.atoms.Count > 1, mx.atoms(mx.atoms.Count - 2), Nothing),
						 a.charRng.StartIndex, a.charRng.Length, rangeFunc, rangeArgIndex))
					End If
				End If
				' prevAtomType advances only when an atom was closed. A carried sign or partial
				' symbol leaves it alone.
				If currentSymbol = "" Then prevAtomType = currentAtomType
				currentCharIndex += 1
			Loop
			' Text still pending after the last character means a sign with nothing after it, as
			' in "2*-".
			If currentSymbol <> "" Then
				mx.lValidationLog = "Sign '" & currentSymbol & "' not followed by an operand."
				Return False
			ElseIf mx.atoms.Count = 0 Then
				' After "=", the atoms list was emptied, so an empty list here means nothing
				' followed the "=".
				If (mx.lExpressionDescriptor And MathExpressionDescriptorEnum.Assignment) <> 0 Then
					mx.lValidationLog = "Nothing is assigned after '='."
				Else
					mx.lValidationLog = "Blank entry."
				End If
				Return False
			End If
			Return True
		End Function

		''' <summary>Draws the laid-out expression with its baseline at anchor: prefix comment, assignment,
		''' main expression, request for value, suffix comment and flag, then any text that could not be
		''' parsed. With SaveLayout, the place of every input character is recorded in charLayouts.</summary>
		Public Sub Draw(g As Graphics, anchor As PointF, color As Color) Implements IMathExpression.Draw
			' Layout runs first so every width used to advance anchor.X is current.
			Me.Layout(g)
			Me.pen.Color = color
			Dim x0 As Single = anchor.X
			' The character layout is saved only once. lIsLayoutSaved is set at the end of this
			' method.
			Dim isSaving As Boolean = Me.lSaveLayout AndAlso Not Me.lIsLayoutSaved
			If isSaving Then
				ReDim Me.charLayouts(Me.lInputString.Length - 1)
				ReDim Me.charHidden(Me.lInputString.Length - 1)
			End If
			Dim f As Font = Me.GetFont(0, FontContextEnum.Default)
			Dim rest As String = Nothing
			' Parsed parts are drawn for a valid expression or for one with a valid prefix. The
			' request for value, suffix comment and flag are drawn only when it is fully valid.
			If Me.IsValid OrElse Me.indexLastValidChar >= 0 Then
				If (Me.lExpressionDescriptor And MathExpressionDescriptorEnum.PrefixComment) <> 0 Then
					Me.atomPrefixComment.Draw(g, anchor, Me.pen)
					anchor.X += Me.atomPrefixComment.Width
				End If
				If (Me.lExpressionDescriptor And MathExpressionDescriptorEnum.Assignment) <> 0 Then
					Me.subexpressionAssignment.Draw(g, anchor, Me.pen)
					anchor.X += Me.subexpressionAssignment.Width
				End If
				Me.subexpressionMain.Draw(g, anchor, Me.pen)
				anchor.X += Me.subexpressionMain.Width
				If Me.lIsValid Then
					If (Me.lExpressionDescriptor And MathExpressionDescriptorEnum.RequestForValue) <> 0 Then
						Me.atomRQV.Draw(g, anchor, Me.pen)
						anchor.X += Me.atomRQV.Width
					End If
					If (Me.lExpressionDescriptor And MathExpressionDescriptorEnum.SuffixComment) <> 0 Then
						' Half the font height separates the expression from its comment, and
						' again from the flag.
						anchor.X += f.Height * 0.5F
						Me.atomSuffixComment.Draw(g, anchor, Me.pen)
						anchor.X += Me.atomSuffixComment.Width
					End If
					If Me.lHasFlag AndAlso Me.lIsEvaluated AndAlso Me.atomFlag IsNot Nothing Then
						anchor.X += f.Height * 0.5F
						Me.atomFlag.Draw(g, anchor, Me.pen)
					End If
				End If
				' rest is the unparsed tail. For a 10-character input with indexLastValidChar 6,
				' rest holds characters 7 to 9.
				If 0 <= Me.indexLastValidChar AndAlso Me.indexLastValidChar < Me.lInputString.Length Then rest = Me.lInputString.Substring(Me.indexLastValidChar + 1)
			ElseIf (Me.lExpressionDescriptor And MathExpressionDescriptorEnum.SuffixComment) <> 0 AndAlso Me.atomSuffixComment.charRng.StartIndex = 2 Then
				Me.atomSuffixComment.Draw(g, anchor, Me.pen)
			Else
				rest = Me.lInputString
			End If
			If rest IsNot Nothing Then
				' DrawString positions by top-left, so the baseline offset is subtracted from
				' anchor.Y.
				Dim topLeft As New PointF(anchor.X, anchor.Y - TextRenderer.GetBaselineOffset(f, g, TextRenderer.OffsetReferenceEnum.Top))
				g.DrawString(rest, f, Me.pen.Brush, topLeft, MathExpression.StringFormat)
				If isSaving Then
					' Each character of rest gets the average width. Math.Max avoids dividing by
					' zero for an empty rest. Positions are counted from the end of the input, so
					' rest of length 3 in 10 characters fills indices 7, 8 and 9.
					Dim w As Single = g.MeasureString(rest, f, 0, MathExpression.StringFormat).Width / Math.Max(1, rest.Length)
					For i = 0 To rest.Length - 1
						Me.charLayouts(Me.lInputString.Length - rest.Length + i) = New RectangleF(topLeft.X + i * w, topLeft.Y, w, f.Height)
					Next
				End If
			End If
			If isSaving Then
				' Characters no atom drew get an empty rectangle where the previous one ends, and all
				' but spaces (markup such as "~" and "_", or a plus sign) count as hidden.
				Dim r As New RectangleF(x0, anchor.Y - Me.lAscent, 0, Me.Height)
				For i = 0 To Me.charLayouts.Length - 1
					If Me.charLayouts(i).IsEmpty Then
						Me.charLayouts(i) = New RectangleF(r.Right, r.Y, 0, r.Height)
						Me.charHidden(i) = Not Char.IsWhiteSpace(Me.lInputString(i))
					End If
					' Carrying the previous rectangle forward places a run of undrawn characters
					' at one point.
					r = Me.charLayouts(i)
				Next
				Me.lIsLayoutSaved = True
			End If
		End Sub

	End Class

End Namespace
