Imports System.Drawing

Namespace MathExpressions
	''' <summary>
	''' A named symbol atom. A leading '-' becomes ImpliedNegative. Inside the name, '~', '_' and
	''' '.' are markup that ParseSpecialChars turns into per-character Greek and subscript
	''' modifiers.
	''' </summary>
	Public Class AtomSymbol
		Inherits Atom
		Implements IImpliedNegative


#Region "Implementation"

		Private Enum CharModifierEnum
			None
			Greek
			SubScript
			GreekSubscript
		End Enum


		Private Const padFactor As Single = 0.1
		''' <summary>
		''' '.' is handled exactly like '_': both start a subscript. A doubled special char is shown
		''' literally instead.
		''' </summary>
		Private Const specialChars As String = "_~."

		'special characters in lSymbol are:
		' -implied negative sign (first char), set in code
		' -Greek underscore, represented by '_' in lSymbol
		' -Greek expression, represented by '~' in lSymbol


		'these lists contents parallel the contents of lSymbol, chars have one-to-one correspondences
		'  each char in lSymbol is represented by an entry in each of the following lists
		Private charFonts As New List(Of Font) 	'modified font used for each character
		''' <summary>
		''' Each entry is the index of the character within the source text, counting the markup
		''' chars, so "~a_1" maps its two shown chars to 1 and 3.
		''' </summary>
		Private charLayoutMap As New List(Of Integer) 'each char maps to a charLayout (think of _ and ~ has non-displeyed chars)
		'Note: this list will not necessarily equal the parallel list in the Atom parent class for all letters
		'   for example: underscore will be replaced by a comma ','
		Private charModifiers As New List(Of CharModifierEnum)
		Private charWidths As New List(Of Single)
		'graphicSymbol is new symbol with special characters replaced
		Private graphicSymbol As String

		'lStr looks like: -ab~c_d, where - is the implied negative sign, all other characters represent a character
		'   within a special string, '~' means next letter is Greek, '_' means next letter is a sub-script
		'graphicSymbol looks like: AB~C,D

		'set in Parse from the text indicator
		Private lImpliedNegative As Boolean
		Public ReadOnly Property ImpliedNegative As Boolean Implements IImpliedNegative.ImpliedNegative
			Get
				Return lImpliedNegative
			End Get
		End Property


#End Region 'Implementation


#Region "Properties"


		Public Overrides ReadOnly Property AtomType() As AtomTypeEnum
			Get
				Return AtomTypeEnum.Symbol
			End Get
		End Property

		Private lSymbolDef As SymbolDefinition
		''' <summary>Gets/sets the symbol definition object for this symbol. Set internally by the hosting expression when adding and updating symbol definitions. From Expression.GetAtoms(AtomTypeEnum).</summary>
		''' <remarks>If the expression is validated, the symbol definition will be evaluated if necessary. If it cannot be evaluated, the 
		''' expression will be invalidated.</remarks>	
		Public Property SymbolDef As SymbolDefinition
			Get
				Return lSymbolDef
			End Get
			Friend Set(ByVal value As SymbolDefinition)
				lSymbolDef = value
			End Set
		End Property


#End Region 'Properties


#Region "Methods"


		''' <summary>Tries to get the value of the symbol def associated with this symbol atom. If it can be evaluated, the 
		'''   destination is given the value and the function returns True. If not, it returns False, 
		'''   with errorMessage describing the problem.</summary>
		Friend Function AssignValueFromSymbolDefinition(ByRef destination As GeneralValue, ByRef errorMessage As String) As Boolean
			If lSymbolDef Is Nothing Then
				errorMessage = "Symbol definition '" & lSymbol & "' is not linked to an expression system."
				Return False
			End If

			' These checks come before Evaluate, so only value-type definitions are ever evaluated
			' here.
			If lSymbolDef.AssignmentType = SymbolAssignmentTypeEnum.ObjectReference Then
				errorMessage = "Symbol definition '" & lSymbol & "' is an object reference and cannot be assigned to a value."
				Return False
			End If

			If lSymbolDef.AssignmentType = SymbolAssignmentTypeEnum.Table Then
				errorMessage = "Symbol definition '" & lSymbol & "' is a table and cannot be assigned to a value."
				Return False
			End If

			If lSymbolDef.AssignmentType = SymbolAssignmentTypeEnum.NotEvaluable Then
				errorMessage = "Symbol definition '" & lSymbol & "' is not evaluable: " & lSymbolDef.ValidationLog
				Return False
			End If

			If Not lSymbolDef.Evaluate Then
				errorMessage = lSymbolDef.ValidationLog
				Return False
			End If

			If lSymbolDef.Value.ValueType = ValueTypeEnum.None Then
				errorMessage = "Symbol definition '" & lSymbol & "' evaluates to null value."
				Return False
			End If

			GeneralValue.Assign(lSymbolDef.Value, destination)

			' The sign is applied to destination after the copy. A Boolean is inverted rather than
			' negated, and any other type fails.
			If lImpliedNegative Then
				Select Case destination.ValueType
					Case ValueTypeEnum.Array
						Dim minusOne As GeneralValue = GeneralValue.GetNew(-1.0)
						' On failure errorMessage is the one Operate set.
						If Not GeneralValue.Operate(minusOne, OperatorTypeEnum.Times, destination, destination, errorMessage) Then _
						 Return False 'errorMessage is set
					Case ValueTypeEnum.Number
						destination.Number *= -1.0
					Case ValueTypeEnum.Boolean
						destination.Boolean = Not destination.Boolean
					Case Else
						errorMessage = "Negative sign can only apply to a number or a Boolean."
						Return False
				End Select
			End If

			Return True
		End Function

		''' <summary>
		''' The protected constructor leaves the symbol empty and skips parsing, so every parsed
		''' field is copied over instead of rebuilt.
		''' </summary>
		Friend Overrides Function Clone(expr As IExpression) As Atom
			Dim n As New AtomSymbol(expr)
			Atom.Match(Me, n)

			n.graphicSymbol = graphicSymbol
			n.lImpliedNegative = lImpliedNegative
			n.lSymbolDef = lSymbolDef

			For i As Integer = 0 To charFonts.Count - 1
				' The Font objects are shared between both atoms, not duplicated.
				n.charFonts.Add(charFonts(i), OnlyIfUnique:=False) 'they are immutable
			Next

			n.charLayoutMap = charLayoutMap.Clone
			n.charModifiers = charModifiers.Clone
			n.charWidths = charWidths.Clone


			Return n
		End Function

		''' <summary>
		''' Rebuilds graphicSymbol, charModifiers and charLayoutMap from lSymbol. Example: "x_1_2"
		''' gives graphicSymbol "x1,2", modifiers None, SubScript, SubScript, SubScript and map 0,
		''' 2, 3, 4. The second '_' shows as a comma in its own slot.
		''' </summary>
		Private Sub ParseSpecialChars()
			Dim c As Char
			Dim charLayout As Integer
			'set up intial characteristics
			charModifiers.Clear()
			charLayoutMap.Clear()
			' The '-' takes layout slot 0, so every later slot is shifted by one.
			If lImpliedNegative Then
				graphicSymbol = "-"
				charModifiers.Add(CharModifierEnum.None)
				charLayoutMap.Add(charLayout)
				charLayout += 1
			Else
				graphicSymbol = ""
			End If
			'now collect the characteristics
			Dim curModifier As CharModifierEnum, i As Integer
			Dim imax As Integer = lSymbol.Length - 1
			For i = 0 To imax
				'get next char
				c = lSymbol.Chars(i)
				' The last char is always taken as plain text, even if it is special, which also
				' keeps the look-ahead below within the string.
				If i = imax OrElse Not specialChars.Contains(c) Then
					'all non-special chars: normal char, space char
					charModifiers.Add(curModifier)
					charLayoutMap.Add(charLayout)
					charLayout += 1
					graphicSymbol &= c 'append to symbol string
					'reset curModifiers, as needed
					Select Case curModifier
						Case CharModifierEnum.Greek
							curModifier = CharModifierEnum.None
						Case CharModifierEnum.GreekSubscript
							curModifier = CharModifierEnum.SubScript
					End Select
				ElseIf lSymbol.Chars(i + 1) = c Then
					'doesn't matter how many repeated special chars, show them all
					'char repeate, copy it to output normal char, space char
					charModifiers.Add(CharModifierEnum.None)
					charLayoutMap.Add(charLayout)
					charLayout += 1
					graphicSymbol &= c 'append to symbol string
					i += 1
					Do While i <= imax AndAlso lSymbol.Chars(i) = c
						charModifiers.Add(CharModifierEnum.None)
						charLayoutMap.Add(charLayout)
						charLayout += 1
						graphicSymbol &= c 'append to symbol string
						i += 1
					Loop
					' The run reached the end of the string, so all lists are complete.
					If i > imax Then Exit Sub
					' Step back onto the run's last char because Next advances i.
					i -= 1
				Else
					'process special chars
					If c = "~" Then
						If curModifier = CharModifierEnum.SubScript Then
							curModifier = CharModifierEnum.GreekSubscript
						Else
							curModifier = CharModifierEnum.Greek
						End If
						'increment charLayout so next char layouts have same layout point as this char
						charLayout += 1
					ElseIf c = "_" OrElse c = "." Then
						'When subscript follows a Greek symbol - as xi_1 - treat it is a subscripted text with both a Greek and normal text,
						'  so change an existing GreekSubscript to a SubScript. The graphicSymbol member deals with it by inserting a comma to help
						'  separate the symbol character from the subscript characters. This way the graphicSymbol (text) and lSymbol (Atom) members
						'  remain parallel.
						If curModifier = CharModifierEnum.SubScript OrElse curModifier = CharModifierEnum.GreekSubscript Then
							'append a comma to make the modifier for this comma SubScript
							charModifiers.Add(CharModifierEnum.SubScript)
							' The comma reuses this marker's source slot; the increment below
							' moves past it.
							charLayoutMap.Add(charLayout)
							graphicSymbol &= ","
						End If
						If curModifier = CharModifierEnum.Greek Then
							curModifier = CharModifierEnum.GreekSubscript
						Else
							curModifier = CharModifierEnum.SubScript
						End If
						'increment charLayout so next char layouts have same layout point as this char
						charLayout += 1
					Else
						' Only '~', '_' and '.' can reach here.
						Throw New Exception("not expected")
					End If
				End If
			Next
		End Sub


		Protected Sub New(expr As IExpression)
			MyBase.New(expr, "")
		End Sub

		Friend Sub New(expr As IExpression, symbol As String)
			MyBase.New(expr, symbol)
			' symbol must be non-empty. Only one leading '-' is stripped, so "--a" keeps one '-'
			' in lSymbol.
			If symbol.Chars(0) = "-" Then
				lSymbol = symbol.Substring(1)
				lImpliedNegative = True
			End If
			' Must run after the '-' is stripped so it is counted once, through lImpliedNegative.
			ParseSpecialChars()
		End Sub

		''' <summary>
		''' Measures graphicSymbol character by character: italic letters (upright for function
		''' names), Greek letters from the symbol font, and subscripts one level smaller and lowered.
		''' </summary>
		Friend Overrides Sub Measure(g As Graphics)
			Dim fm As FontManager.FontMetrics = Nothing
			Dim ctx As FontContextEnum = FontContextEnum.Default
			If AtomType <> AtomTypeEnum.Function Then ctx = ctx Or FontContextEnum.Italic
			Dim f As Font = ParentExpression.GetFont(ExponentLevel, ctx, g, fm)
			lAscent = TextRenderer.GetBaselineOffset(f, g, TextRenderer.OffsetReferenceEnum.Top)
			lSize = New SizeF(0, fm.MeasureString(graphicSymbol).Height)
			charFonts.Clear()
			charWidths.Clear()
			For i As Integer = 0 To graphicSymbol.Length - 1
				Dim m As CharModifierEnum = charModifiers(i)
				Dim isSub As Boolean = m = CharModifierEnum.SubScript OrElse m = CharModifierEnum.GreekSubscript
				f = ParentExpression.GetFont(ExponentLevel + If(isSub, 1, 0), If(m = CharModifierEnum.Greek OrElse m = CharModifierEnum.GreekSubscript, FontContextEnum.Greek, ctx), g, fm)
				charFonts.Add(f)
				charWidths.Add(fm.MeasureChar(graphicSymbol.Chars(i)).Width)
				Width += charWidths(i)
			Next
			' Room for the slant of a final italic letter, and below the baseline for subscripts.
			If (ctx And FontContextEnum.Italic) <> 0 Then Width += padFactor * lAscent
			If charModifiers.Contains(CharModifierEnum.SubScript) OrElse charModifiers.Contains(CharModifierEnum.GreekSubscript) Then Height += subscriptFactor * lAscent
			isLayoutSaved = False
		End Sub

		Friend Overrides Sub Draw(g As Graphics, anchor As PointF, pen As Pen)
			Dim x As Single = anchor.X
			For i As Integer = 0 To graphicSymbol.Length - 1
				Dim m As CharModifierEnum = charModifiers(i)
				Dim y As Single = anchor.Y - TextRenderer.GetBaselineOffset(charFonts(i), g, TextRenderer.OffsetReferenceEnum.Top)
				If m = CharModifierEnum.SubScript OrElse m = CharModifierEnum.GreekSubscript Then y += subscriptFactor * lAscent
				g.DrawString(graphicSymbol.Chars(i), charFonts(i), pen.Brush, x, y, MathExpression.StringFormat)
				SaveCharLayout(charRng.StartIndex + charLayoutMap(i), New RectangleF(x, anchor.Y - lAscent, charWidths(i), Height))
				x += charWidths(i)
			Next
		End Sub

		Private Const subscriptFactor As Single = 0.25

		Public Overrides Function ToString() As String
			Dim s As String
			If lImpliedNegative Then
				s = "-"
			Else
				s = ""
			End If
			If lSymbolDef Is Nothing Then
				s &= lSymbol
			Else
				' With a definition linked, the definition and its current value are shown instead
				' of the raw name.
				s &= lSymbolDef.ToString() & ", value: " & lSymbolDef.Value.ToString
			End If
			Return s
		End Function

#End Region 'Methods


	End Class

End Namespace
