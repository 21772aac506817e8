' Lays out, draws and hit-tests marked-up text. Escape sequences, one-off script prefixes,
' fractions, list markers and nested math expressions become per-character modifier flags, and
' those flags drive font choice, line splitting and placement. Layout runs ParseSpecialChars to
' fill charModifiers, lays out any nested MathExpression objects, then calls SplitIntoLines, which
' measures each character into charSizes and builds Line records whose height, ascent and script
' offsets FinishLine sets. Draw calls Layout itself whenever the state is not Complete. When
' SaveLayout is on, the first draw after an invalidation records one rectangle per character, and
' the caret, selection and hit-test methods read those rectangles; before that they throw, return
' -1 or fall back to an empty-text caret. Every text or setting change passes through
' InvalidateLayout, and in AsMathExpression mode the whole text goes to one MathExpression whose
' own character layouts most methods defer to.
Imports System.Text
Imports MainClassLibrary.MathExpressions

Partial Public Class TextRenderer
Implements IDisposable

#Region "Types"
	''' <summary>
	''' Flags combined per character in charModifiers, so one character can carry several, for
	''' example SuperScript Or Bold. NoPrint marks markup characters that are not drawn. SingleChar
	''' marks a character scripted by a one-off '_', '^' or '~' prefix. Unknown serves as the "not
	''' an escape letter" result of GetCharModifier and StripSpecialChars.
	''' </summary>
	<Flags()> Public Enum CharModifierEnum
		Unknown = -1
		None = 0
		NoPrint = 1
		Greek = 2
		SubScript = 4
		SuperScript = 8
		Italic = 16
		Bold = 32
		Underline = 64
		Strikeout = 128
		Highlight = 256
		ExpressionNested = 512
		FractionMark = 1024
		Numerator = 2048
		Denominator = 4096
		MultiplicationMark = 8192
		Arrow = 16384
		LineBreak = 32768
		List = 65536
		SingleChar = 131072
		InBrackets = 524288
		''' <summary>
		''' These flags belong to a single character rather than to the running parse state. A
		''' partial parse clears them from the state it inherits from the preceding character so
		''' they do not spread onto re-parsed text.
		''' </summary>
		RemoveForParsePartial = NoPrint Or FractionMark Or Numerator Or MultiplicationMark _
				Or Arrow Or LineBreak Or List
	End Enum

	''' <summary>
	''' Layout does its work again unless the state is Complete. InvalidateLayout returns the state
	''' to None, and Match copies Partial along with a pending change queue.
	''' </summary>
	Private Enum LayoutStateEnum
		None
		[Partial]
		Complete
	End Enum

	''' <summary>
	''' Chosen by the marker character of a list line in the ListNumbering constructor: '*' bullet,
	''' '@' letter, '#' number, '!' indent only.
	''' </summary>
	Private Enum ListNumberingTypeEnum
		Bullet
		Number
		Letter
		Indent
	End Enum

	Public Enum OffsetReferenceEnum
		Top
		Center
		Bottom
	End Enum

	Public Enum RenderModeEnum
		''' <summary>
		''' Render text with all special characters processed, i.e. "normal" rendering.
		''' </summary>
		[Default]
		''' <summary>
		''' Render text with no special character processing, i.e. as printable characters.
		''' </summary>
		IgnoreSpecialChars
		''' <summary>
		''' Render text as a mathexpression.
		''' </summary>
		AsMathExpression
		''' <summary>
		''' Render text as a mathexpression (in plain view, without scripts).
		''' </summary>
		AsMathExpressionPlain
	End Enum

	Public Enum WordBoundaryOptionEnum
		''' <summary>Seeks starting point of current word.</summary>
		BeginningOfWord
		''' <summary>Seeks terminal point (i.e. last character position of word) of current word.</summary>
		EndOfWord
		''' <summary>Seeks starting point of next word (or end-of-text, if no next word).</summary>
		BeginningOfNextWord
	End Enum

	''' <summary>
	''' One laid-out line. It holds an inclusive character range Index0..Index1 into the text,
	''' metrics set by FinishLine and, after a saving draw, its on-screen area plus one rectangle
	''' per character in LayoutAreaChars, where entry k belongs to text index Index0 + k.
	''' </summary>
	Private Class Line
		Public Ascent As Single
		''' <summary>
		''' The four offsets below are the largest top or bottom baseline distances among the line's
		''' numerators, denominators, superscripts and subscripts. DrawLine places scripted runs
		''' from them.
		''' </summary>
		Public DenominatorOffset As Single
		''' <summary>
		''' Horizontal start of text within the line. It is nonzero for the continuation of a list
		''' item, so wrapped text lines up with the item text rather than with its marker.
		''' </summary>
		Public dx0 As Single
		Public Index0 As Integer
		''' <summary>
		''' Stays below Index0 until SplitIntoLines fixes the end of the line.
		''' </summary>
		Public Index1 As Integer = -1
		''' <summary>
		''' True only for the extra empty line SplitIntoLines appends when the text ends with a line
		''' feed. A partial re-split reuses or removes that line.
		''' </summary>
		Public isLF As Boolean
		Public Height As Single
		Public LayoutArea As RectangleF
		Public LayoutAreaChars() As RectangleF
		Public ListNumbering As ListNumbering
		''' <summary>
		''' Set on lines that continue a list item started on an earlier line. GetListNumberingHint
		''' reads it so a line feed typed there still continues the list.
		''' </summary>
		Public ListNumberingCont As ListNumbering
		Public NumeratorOffset As Single
		Public SubscriptOffset As Single
		Public SuperscriptOffset As Single
		Public Width As Single

		''' <summary>
		''' Copies the metrics, the area and a separate copy of the per-character rectangles. dx0,
		''' isLF and both list numbering references keep their defaults in the copy.
		''' </summary>
		Public Function Clone() As Line
			Dim retLine As New Line(Me.Index0)

			retLine.Ascent = Me.Ascent
			retLine.DenominatorOffset = Me.DenominatorOffset
			retLine.Index1 = Me.Index1
			retLine.Height = Me.Height
			retLine.NumeratorOffset = Me.NumeratorOffset
			retLine.SubscriptOffset = Me.SubscriptOffset
			retLine.SuperscriptOffset = Me.SuperscriptOffset
			retLine.Width = Me.Width
			retLine.LayoutArea = Me.LayoutArea

			If Not Me.LayoutAreaChars Is Nothing Then
				retLine.LayoutAreaChars = CType(Me.LayoutAreaChars.Clone(), RectangleF())
			End If

			Return retLine
		End Function

		Public Sub New(ByVal index0 As Integer)
			Me.Index0 = index0
		End Sub

		Public Overrides Function ToString() As String
			Return Index0.ToString + ":" + Index1.ToString
		End Function

		''' <summary>
		''' Makes a reused Line object look new, starting at index0 with Index1 equal to index0.
		''' Assigning Nothing to a Single field stores 0.
		''' </summary>
		Public Shared Sub Reset(ByVal ln As Line, ByVal index0 As Integer)
			ln.Index0 = index0
			ln.Ascent = Nothing
			ln.DenominatorOffset = Nothing
			ln.dx0 = 0
			ln.Index1 = index0
			ln.isLF = False
			ln.Height = Nothing
			ln.LayoutArea = Nothing
			ln.LayoutAreaChars = Nothing
			ln.ListNumbering = Nothing
			ln.ListNumberingCont = Nothing
			ln.NumeratorOffset = Nothing
			ln.SubscriptOffset = Nothing
			ln.SuperscriptOffset = Nothing
			ln.Width = Nothing
		End Sub
	End Class
	''' <summary>
	''' State of one list item: its kind, its nesting level taken from the count of repeated
	''' markers, its zero-based value and the display string built from that value. SplitIntoLines
	''' creates one per list line and keeps them on a stack so CheckSubsequence can continue or
	''' restart the numbering.
	''' </summary>
	Private Class ListNumbering
		Public dx0 As Single   'Advance horz for next item before add'l indentation, or text following a number
		Public numberingType As ListNumberingTypeEnum
		''' <summary>
		''' True when the marker run is followed by '.' or ')'. That character is then drawn right
		''' after the number.
		''' </summary>
		Public hasSuffix As Boolean
		''' <summary>
		''' Number of marker characters after the first, so '##' gives 1.
		''' </summary>
		Public indentLevel As Integer
		Private lLine As Line
		Private lListNumber As String
		Private lValue As Integer

		''' <summary>
		''' Bullets draw with the symbol font through the Greek modifier; the other kinds use the
		''' base font.
		''' </summary>
		Public ReadOnly Property FontModifier() As CharModifierEnum
			Get
				Select Case numberingType
					Case ListNumberingTypeEnum.Bullet : Return CharModifierEnum.Greek
					Case Else : Return CharModifierEnum.None
				End Select
			End Get
		End Property

		Public ReadOnly Property Line() As Line
			Get
				Return lLine
			End Get
		End Property

		Public ReadOnly Property ListNumber() As String
			Get
				Return lListNumber
			End Get
		End Property

		Public Property Value() As Integer
			Get 
				Return lValue
			End Get
			Private Set(ByVal value As Integer)
				' Setting the value also rebuilds ListNumber, so the display string always matches
				' the value.
				lValue = value
				Select Case numberingType
					Case ListNumberingTypeEnum.Bullet
						' Bullets show one fixed symbol-font character, whatever the value.
						lListNumber = Convert.ToChar(183)
					Case ListNumberingTypeEnum.Letter
						' Values 0 to 25 map to a single letter, 0 giving 'A' and 25 giving 'Z'.
						If lValue < 26 Then
							Dim c As Integer = lValue + 65
							Dim b() As Byte = {CByte(c)}
							Me.lListNumber = Encoding.ASCII.GetString(b)
						Else
							Dim bl As New List(Of Byte)

							Dim FirstChar As Integer = 65
							Dim BaseNo As Integer = 26
							' Past 'Z' the value minus 26 is written in base 26, with
							' floor(log26(value)) + 1 digits. Worked: 26 gives num = 1, so two
							' digits from dividend 0, 'A' and 'A', which reads "AA". 27 gives
							' dividend 1, low digit 'B' then 'A', which is reversed to "AB".
							Dim num As Double = Math.Log10(lValue) / Math.Log10(BaseNo)
							Dim max_power As Integer = CInt(Math.Floor(num))
							Dim dividend As Double = CDbl(lValue) - BaseNo

							Do While max_power >= 0
								dividend /= BaseNo
								' The fractional part times 26 recovers the remainder of the
								' division. CByte rounds to the nearest integer, which absorbs
								' floating-point results such as 0.99999 for a remainder of 1.
								bl.Add(CByte(FirstChar + BaseNo * (dividend - Math.Floor(dividend))), False)
								dividend = Math.Floor(dividend)
								max_power -= 1
							Loop
							' Digits were added least significant first, so they are reversed
							' before they are turned into text.
							bl.Reverse()
							Dim b() As Byte = bl.ToArray
							Me.lListNumber = Encoding.ASCII.GetString(b)
						End If
					Case ListNumberingTypeEnum.Number
						' Numbers are shown one-based, so value 0 displays as "1".
						Me.lListNumber = (lValue + 1).ToString
					Case ListNumberingTypeEnum.Indent
						' Indent-only items show no number; they only shift the text.
						Me.lListNumber = ""
					Case Else
						Throw New Exception()
				End Select
			End Set
		End Property

		''' <summary>
		''' Sets charSize.Width to the distance from x to the item's text column. That column lies
		''' (indentLevel + 1 + half the length of the number string) tab widths from the left.
		''' tabSize is measured once, from "W" widened by 1.4, and is then reused through the ByRef
		''' argument. Example: tab width 20, indent 0, number "1" and x = 12 give newX = 1.5 × 20 =
		''' 30 and a width of 18.
		''' </summary>
		Public Shared Sub AddIndent(ByVal g As Graphics, ByVal f As Font, ByVal x As Single, _
				ByVal lstNum As ListNumbering, ByRef tabSize As SizeF, ByRef charSize As SizeF)

			If tabSize.Width = 0 Then
				tabSize = g.MeasureString("W", f, 0, stringFormat)
				tabSize.Width *= 1.4
			End If
			Dim newX As Single = CSng(((lstNum.indentLevel + 1) + (lstNum.ListNumber.Length * 0.5)) * tabSize.Width)
			charSize.Width = newX - x
			charSize.Height = tabSize.Height
		End Sub

		''' <summary>
		''' Gives n2 its value by scanning earlier items, newest first. The nearest item of the same
		''' kind at the same indent is continued with its value plus one; a same-kind item at a
		''' smaller indent met first restarts the count at 0. Other kinds and deeper same-kind items
		''' are skipped, and bullets or items with no match get 0. Example: after '#', '##', '##' a
		''' new '#' skips both '##' items and reaches the first '#', so it gets value 1 and shows
		''' "2".
		''' </summary>
		Public Shared Sub CheckSubsequence(ByVal stack As List(Of ListNumbering), _
				ByRef n2 As ListNumbering)

			If n2.numberingType <> ListNumberingTypeEnum.Bullet Then
				For i As Integer = stack.Count - 1 To 0 Step -1
					Dim n1 As ListNumbering = stack(i)
					If n1.numberingType = n2.numberingType Then
						If n1.indentLevel = n2.indentLevel Then
							n2.Value = n1.lValue + 1
							Exit Sub
						ElseIf n1.indentLevel < n2.indentLevel Then
							n2.Value = 0
							Exit Sub
						End If
					End If
				Next i
			End If 
			n2.Value = 0
		End Sub

		''' <summary>
		''' The marker character picks the kind. Any other character leaves the default kind,
		''' Bullet.
		''' </summary>
		Public Sub New(ByVal ln As Line, ByVal ch As Char, ByVal indentLevel As Integer)
			lLine = ln
			Select Case ch
				Case "*"c : numberingType = ListNumberingTypeEnum.Bullet
				Case "@"c : numberingType = ListNumberingTypeEnum.Letter
				Case "#"c : numberingType = ListNumberingTypeEnum.Number
				Case "!"c : numberingType = ListNumberingTypeEnum.Indent
			End Select
			Me.indentLevel = indentLevel
		End Sub

	End Class
#End Region

#Region "Constants and static fields"
	''' <summary>
	''' Public marker that makes the next character print literally; see the '`' case in
	''' ParseSpecialChars.
	''' </summary>
	Public Const escapeChar As String = "`"   'grave accent
#End Region

#Region "Constants and static fields (private)"
	''' <summary>
	''' Scales the width given to a fraction slash: width = character height × factor × 0.25.
	''' </summary>
	Private Const fractionMarkFactor As Single = 1
	''' <summary>
	''' A margin (HalfPad) is this share of the font height.
	''' </summary>
	Private Const marginFactor As Single = 0.25F
	Private Const numberChars As String = ".0123456789" 'Characters other than '.' recognized as possibly
			'being part of a double (so as not to break between a point and a digit)
	Private Const subscriptOffsetFactor As Single = 0.2F
	''' <summary>
	''' Sub- and superscripts, numerators and denominators use 0.7 of the base font size; when a
	''' script sits inside a fraction part, 0.85 of that applies (see GetFont).
	''' </summary>
	Private Const subscriptSizeFactor As Single = 0.7F
	''' <summary>
	''' IsWordBoundary tests membership in this string. '.' is treated separately there, depending
	''' on whether the word is numeric.
	''' </summary>
	Private Const wholeWordBoundaries As String = "{}[](),?<>! :;/\|-+=*&%$#@^""" + ControlChars.Lf + ControlChars.Tab 'Any of these
			'characters can end a word. Number chars (see above) can be part of word or not, depending on context.
			'Remaining characters (e.g. letters, etc.) can be part of word if contiguous.
	''' <summary>Fonts used by this instance, indexed by modifier</summary>
	Private fonts As New Dictionary(Of CharModifierEnum, Font)
	''' <summary>Indexed on lText </summary>
	Private charModifiers() As CharModifierEnum
	''' <summary>
	''' Only Match creates and fills this queue, when it copies a renderer in the Partial state.
	''' InvalidateLayout drops it.
	''' </summary>
	Private changeQueue As Queue(Of TextChangeEventArgs)
	''' <summary>
	''' Measured size of each character, indexed like the text and filled by SplitIntoLines. A list
	''' marker or suffix holds its extra indent width, and the entries of nested expression
	''' characters are overwritten while a layout is being saved.
	''' </summary>
	Private charSizes() As SizeF
	''' <summary>
	''' True when the text ends with a line feed. In that case an extra empty Line follows the last
	''' text line, and several index methods treat that line specially.
	''' </summary>
	Private endsWithLf As Boolean
	''' <summary>
	''' Shared by all nested expressions of this renderer. It is created together with the first one
	''' and cleared together with them.
	''' </summary>
	Private expressionSystem As ExpressionSystem
	Private graphicsProps As GraphicsProperties
	''' <summary>
	''' True only during the Draw call that records per-character rectangles. DrawLine reads it to
	''' decide whether to fill LayoutAreaChars.
	''' </summary>
	Private isSavingLayout As Boolean
	''' <summary>
	''' Set to the final entry of lines at the end of SplitIntoLines. It is Nothing after a split of
	''' empty text.
	''' </summary>
	Private lastLine As Line
	''' <summary>
	''' color used for highlighting "highlight" text attribute
	''' </summary>
	Private highlighter As New SolidBrush(Color.Orange)
	Private layoutState As LayoutStateEnum
	Private lines As New List(Of Line)
	''' <summary>
	''' Extra space between lines, LineSpacingFactor × measured font height, set by Layout.
	''' </summary>
	Private lineSpacing As Single
	Private lText As String = ""
	Private lRenderMode As RenderModeEnum = RenderModeEnum.Default
	''' <summary>
	''' Nested expressions keyed by the text index of their first content character, just after the
	''' opening '\m'. The field is Nothing when the text has none.
	''' </summary>
	Private mathExpressionsNested As Dictionary(Of Integer, MathExpression)
	Private pen As New Pen(Brushes.Black)
	''' <summary>
	''' Set by Layout to half the font height wide and one height tall. It serves as the caret box
	''' for empty text.
	''' </summary>
	Private s0 As SizeF   'Size of 'no char' (i.e. after all lText is deleted)
	Private s1 As SizeF   'Extra advance horz.

	''' <summary>
	''' Shared by all instances and by ListNumbering. The first constructor call creates it.
	''' </summary>
	Friend Shared stringFormat As Drawing.StringFormat
#End Region

#Region "Public properties"
	''' <summary>
	''' Each layout-affecting setter invalidates only when the value changes, so the repeated
	''' assignments made by Draw and Layout keep a complete layout.
	''' </summary>
	Public Property AddMarginX() As Boolean
		Get
			Return Me.lAddMarginX
		End Get
		Set(ByVal Value As Boolean)
			If Me.lAddMarginX = Value Then Exit Property
			Me.lAddMarginX = Value
			InvalidateLayout(Me)
		End Set
	End Property
	Private lAddMarginX As Boolean
	Private lAddMarginY As Boolean

	''' <summary>
	''' Sets both margins and invalidates every time, even when neither value changes.
	''' </summary>
	Public WriteOnly Property AddMarginXY() As Boolean
		Set(ByVal Value As Boolean)
			Me.lAddMarginX = Value
			Me.lAddMarginY = Value
			InvalidateLayout(Me)
		End Set
	End Property

	''' <summary>
	''' If True, layout area margins are added only to the Top and Bottom edges of the text area.
	''' </summary>
	Public Property AddMarginY() As Boolean
		Get
			Return Me.lAddMarginY
		End Get
		Set(ByVal Value As Boolean)
			If Me.lAddMarginY = Value Then Exit Property
			Me.lAddMarginY = Value
			InvalidateLayout(Me)
		End Set
	End Property

	''' <summary>
	''' Determines how a rendered text will be aligned within the layout area
	''' </summary>
	Public Property Alignment() As Alignment
		Get
			Return Me.lAlignment
		End Get
		Set(ByVal Value As Alignment)
			If Me.lAlignment = Value Then Exit Property
			Me.lAlignment = Value
			InvalidateLayout(Me)
		End Set
	End Property
	Private lAlignment As Alignment = Alignment.TopLeft

	Public Property BaseFont() As Font
		Get
			Return Me.lBaseFont
		End Get
		Set(ByVal Value As Font)
			' Compared with Equals, so assigning an equal font object keeps the layout.
			If Not Me.lBaseFont Is Nothing AndAlso Me.lBaseFont.Equals(Value) Then Exit Property
			Me.lBaseFont = Value
			InvalidateLayout(Me)
		End Set
	End Property
	Private lBaseFont As Font

	''' <summary>The font family used for symbol (Greek) characters.</summary>
	Public Shared ReadOnly Property FontFamilySymbol() As FontFamily
		Get
			' Resolved once per process. The installed family is used when constructing it
			' succeeds; otherwise the embedded font file is written to the temp folder and loaded
			' privately from there.
			If lFontFamilySymbol Is Nothing Then
				Dim fntName1 As String = "TM Math Symbols"
				Try
					lFontFamilySymbol = New FontFamily(fntName1)
				Catch ex As Exception
					Dim symName As String = "TM Math Symbols Normal"
					' Any earlier copy is deleted first, because the FileStream below uses
					' CreateNew, which fails on an existing file.
					Dim fnti As String = My.Computer.FileSystem.SpecialDirectories.Temp + "\" + symName + ".ttf"
					If System.IO.File.Exists(fnti) Then
						System.IO.File.Delete(fnti)
					End If
					Dim stm As IO.Stream = IO1.GetEmbeddedResource(symName + ".ttf")
					Dim fs As New IO.FileStream(fnti, IO.FileMode.CreateNew, IO.FileAccess.ReadWrite)
					' Copies the resource one byte at a time until the stream position reaches its
					' length.
					Do While stm.Position < stm.Length
						fs.WriteByte(CByte(stm.ReadByte))
					Loop
					fs.Close()
					stm.Close()

					Dim errorMessage As String = ""
					' The install offer appears only when the application has an open form to own
					' the message box. Without one, the font is still loaded privately below.
					If Application.OpenForms.Count > 0 Then 'Offer to temporarily install the font
						Dim f As Form = Application.OpenForms(0)
						If MessageBox.Show(f, "The font '" + fntName1 + "' is needed for printing " + _
								"post-script files (e.g. pdf) but is not installed on this machine." + _
								ControlChars.Lf + ControlChars.Lf + "Would you like to try having it " + _
								"installed?", Application.ProductName, MessageBoxButtons.YesNo, _
								MessageBoxIcon.Exclamation) = DialogResult.Yes Then
							If FontInstaller.InstallFont(fnti, errorMessage) Then
								MessageBox.Show(f, "The font '" + fntName1 + "' was successfully " + _
										"installed.", Application.ProductName, MessageBoxButtons.OK, _
										MessageBoxIcon.Information)
							Else
								MessageBox.Show(f, "The font '" + fntName1 + "' could not be " + _
										"installed." + ControlChars.Lf + "Error message: " + _
										ControlChars.Lf + errorMessage + ControlChars.Lf + _
										ControlChars.Lf + "A copy of the font file is placed " + _
										"on the Desktop.", Application.ProductName, MessageBoxButtons.OK, _
										MessageBoxIcon.Exclamation)
								' After a failed install a copy goes to the desktop, unless a file
								' of that name is already there.
								Dim tmpFontPath As String = My.Computer.FileSystem.SpecialDirectories.Desktop + "\" + System.IO.Path.GetFileName(fnti)
								If Not System.IO.File.Exists(tmpFontPath) Then
									System.IO.File.Copy(fnti, tmpFontPath, False)
								End If
							End If
						End If
					End If

					' The collection is kept in a shared field next to the family taken from it,
					' so it is not collected while the family is in use.
					Dim fnt As New Drawing.Text.PrivateFontCollection()
					lFontCollectionSymbol = fnt
					fnt.AddFontFile(fnti)
					lFontFamilySymbol = fnt.Families(0)
				End Try
			End If
			Return lFontFamilySymbol
		End Get
	End Property
	Private Shared lFontFamilySymbol As System.Drawing.FontFamily
	Private Shared lFontCollectionSymbol As Drawing.Text.PrivateFontCollection

	''' <summary>Location of anchor point relative to origin point (depending on alignment)</summary>
	Public ReadOnly Property HalfPad() As Drawing.PointF
		Get
			Return lHalfPad
		End Get
	End Property
	Private lHalfPad As PointF

	Public ReadOnly Property HasMathExpression As Boolean
		Get
			' True for both math modes. In other modes the getter ends without Return and so
			' yields False.
			If Me.lRenderMode = RenderModeEnum.AsMathExpression OrElse _
					Me.lRenderMode = RenderModeEnum.AsMathExpressionPlain Then
				Return True
			End If
		End Get
	End Property

	''' <summary>
	''' Modifiers that a character typed at the end of the text would receive, that is, the parse
	''' state left after the last character.
	''' </summary>
	Public ReadOnly Property HintNextChar() As CharModifierEnum
		Get
			Return lHintNextChar
		End Get
	End Property
	Private lHintNextChar As CharModifierEnum

	''' <summary>
	''' True after a Draw with SaveLayout on has recorded per-character rectangles. Any invalidation
	''' clears it.
	''' </summary>
	Public ReadOnly Property IsLayoutSaved() As Boolean
		Get
			Return Me.lIsLayoutSaved
		End Get
	End Property
	Private lIsLayoutSaved As Boolean

	Public ReadOnly Property IsLayoutUpdated() As Boolean
		Get
			Return layoutState = LayoutStateEnum.Complete
		End Get
	End Property

	''' <summary>
	''' Rectangle given to the saving Draw. When that rectangle has zero width or height, the
	''' laid-out size is used at its location.
	''' </summary>
	Public ReadOnly Property LayoutArea() As RectangleF
		Get
			Return Me.lLayoutArea
		End Get
	End Property
	Private lLayoutArea As RectangleF

	Public ReadOnly Property LayoutSize() As SizeF
		Get
			Return Me.lLayoutSize
		End Get
	End Property
	Private lLayoutSize As SizeF
	Public ReadOnly Property LayoutSizeWithMargin() As SizeF
		Get
			Return Me.lLayoutSizeWithMargin
		End Get
	End Property
	Private lLayoutSizeWithMargin As SizeF

	''' <summary>If set to zero, layout has no max width</summary>
	Public Property LayoutWidth As Single
		Get
			Return Me.lLayoutWidth
		End Get
		Set(value As Single)
			If Me.lLayoutWidth = value Then Exit Property
			Me.lLayoutWidth = value
			InvalidateLayout(Me)
		End Set
	End Property
	Private lLayoutWidth As Single

	Default Public ReadOnly Property LineAscent(ByVal lineIndex As Integer) As Single
		Get
			If Me.hasMathExpression OrElse Me.lines.Count > 0 Then
				If Me.hasMathExpression Then
					If lineIndex > 0 Then 
					throw New IndexOutOfRangeException("Only zero is valid for lineIndex argument " + _
							"if RenderMode = RenderModeEnum.AsMathExpression.")
					Else 
						Return Me.lMathExpression.Ascent
					End If
				Else
					Return lines.Item(lineIndex).Ascent
				End If
			Else
				Return 0 
			End If
		End Get
	End Property

	''' <summary>
	''' Descent is line height minus ascent. In math modes only index 0 is accepted.
	''' </summary>
	Public ReadOnly Property LineDescent(ByVal lineIndex As Integer) As Single
		Get
			If Me.hasMathExpression Then
				If lineIndex > 0 Then 
				throw New IndexOutOfRangeException("Only zero is validfor lineIndex argument " + _
						"if RenderMode = RenderModeEnum.AsMathExpression.")
				Else 
					Return Me.lMathExpression.Descent
				End If
			Else
				Dim ln As Line = lines.Item(lineIndex)
				Return ln.Height - ln.Ascent
			End If
		End Get
	End Property

	''' <summary>
	''' Math modes count as one line whatever the text. Text mode counts the empty line after a
	''' trailing line feed as well.
	''' </summary>
	Public ReadOnly Property LineCount() As Integer
		Get
			If Me.hasMathExpression Then
				Return 1
			Else
				Return lines.Count
			End If
		End Get
	End Property

	Public ReadOnly Property LineHeight(ByVal lineIndex As Integer) As Single
		Get
			If Me.hasMathExpression Then
				If lineIndex > 0 Then 
				throw New IndexOutOfRangeException("Only zero is validfor lineIndex argument " + _
						"if RenderMode = RenderModeEnum.AsMathExpression.")
				Else
					Return Me.lMathExpression.Height
				End If
			Else
				Return lines.Item(lineIndex).Height
			End If
		End Get
	End Property

	Public Property LineSpacingFactor() As Single
		Get
			Return Me.lLineSpacingFactor
		End Get
		Set(ByVal Value As Single)
			If Me.lLineSpacingFactor = Value Then Exit Property
			Me.lLineSpacingFactor = Value
			InvalidateLayout(Me)
		End Set
	End Property
	Private lLineSpacingFactor As Single = 0

	Public Property MathExpression() As MathExpression
		Get
			Return Me.lMathExpression
		End Get
		Set(value As MathExpression)
			' A new expression receives the current text and is evaluated when it requests a value
			' and either has no expression system or has one that auto-evaluates. The same steps
			' follow every text change in math modes.
			If value Is Nothing Then Throw New Exception("Null reference not allowed; set " + _
					"RenderMode to something other than AsMathExpression instead.")
			Me.lMathExpression = value
			If Me.lSaveLayout Then Me.lMathExpression.SaveLayout = True
			Me.lMathExpression.InputString = Me.lText
			If lMathExpression.ExpressionDescriptor And MathExpressionDescriptorEnum.RequestForValue Then
				If lMathExpression.ExpressionSystem Is Nothing OrElse _
						lMathExpression.ExpressionSystem.AutoEvaluate Then _
						lMathExpression.Evaluate()
			End If
			InvalidateLayout(Me)
		End Set
	End Property
	Private lMathExpression As MathExpression

	''' <summary>If True, spaces before the first nonspace character are ignored for layout purposes</summary>
	Public Property RemoveLeadingSpaces As Boolean
		Get
			Return Me.lRemoveLeadingSpaces
		End Get
		Set(value As Boolean)
			Me.lRemoveLeadingSpaces = value
			InvalidateLayout(Me)
		End Set
	End Property
	Private lRemoveLeadingSpaces As Boolean

	''' <summary>If True, spaces after the last nonspace character are ignored for layout purposes</summary>
	Public Property RemoveTrailingSpaces As Boolean
		Get
			Return Me.lRemoveTrailingSpaces
		End Get
		Set(value As Boolean)
			Me.lRemoveTrailingSpaces = value
			InvalidateLayout(Me)
		End Set
	End Property
	Private lRemoveTrailingSpaces As Boolean

	Public Property RenderMode As RenderModeEnum
		Get
			Return lRenderMode
		End Get
		Set(ByVal Value As RenderModeEnum)
			' Entering either math mode creates an expression if there is none and feeds it the
			' text (skipped for empty text); leaving them empties and drops the expression.
			' AsMathExpressionPlain keeps an expression, but Layout uses it only in
			' AsMathExpression; the plain mode is laid out as text with all markup ignored.
			If Me.lRenderMode = Value Then Exit Property
			Me.lRenderMode = Value
			If Me.hasMathExpression Then
				If Me.lMathExpression Is Nothing Then
					Me.lMathExpression = New MathExpression
					If Me.lSaveLayout Then Me.lMathExpression.SaveLayout = True
					If Not Me.lText = "" Then
						lMathExpression.InputString = Me.lText
						If lMathExpression.ExpressionDescriptor And MathExpressionDescriptorEnum.RequestForValue Then
							If lMathExpression.ExpressionSystem Is Nothing OrElse _
									lMathExpression.ExpressionSystem.AutoEvaluate Then _
									lMathExpression.Evaluate()
						End If
					End If
				End If
			Else
				If Not lMathExpression Is Nothing Then
					lMathExpression.InputString = ""
					lMathExpression = Nothing
				End If
			End If
			InvalidateLayout(Me)
		End Set
	End Property

	Public Property SaveLayout() As Boolean
		Get
			Return lSaveLayout
		End Get
		Set(value As Boolean)
			' Pushed to the top-level expression. Nested expressions take the setting when
			' ParseSpecialChars creates them.
			Me.lSaveLayout = value
			If Not Me.lMathExpression Is Nothing Then
				Me.lMathExpression.SaveLayout = Me.lSaveLayout
			End If
		End Set
	End Property
	Private lSaveLayout As Boolean

	Public Property Text As String
		Get
			Return Me.lText
		End Get
		Set(ByVal Value As String)
			' Assigning equal text does nothing. Otherwise the length, the expression input and
			' endsWithLf are refreshed and the layout is invalidated.
			If Me.lText = Value Then Exit Property
			Me.lText = Value
			Me.lTextLength = Value.Length
			If Me.hasMathExpression Then 
				Me.lMathExpression.InputString = Me.lText
				If lMathExpression.ExpressionDescriptor And MathExpressionDescriptorEnum.RequestForValue Then
					If lMathExpression.ExpressionSystem Is Nothing OrElse _
							lMathExpression.ExpressionSystem.AutoEvaluate Then _
							lMathExpression.Evaluate()
				End If
			End If
			If Not Me.lText = "" Then endsWithLf = Me.lText.EndsWith(ControlChars.Lf)
			InvalidateLayout(Me)
		End Set
	End Property

	Public ReadOnly Property TextLength() As Integer
		Get
			Return Me.lTextLength
		End Get
	End Property
	Private lTextLength As Integer

#End Region

#Region "Public methods"
	Private Shared Sub AddTab(ByVal g As Graphics, ByVal f As Font, ByVal x As Single, _
			ByRef tabSize As SizeF, ByRef charSize As SizeF)

		If tabSize.Width = 0 Then
			tabSize = g.MeasureString("W", f, 0, stringFormat)
			tabSize.Width *= 1.4
		End If
		'Round the tab stop to the nearest multiple of the tab width
		Dim newX As Single
		newX = CSng(Math.Round((x + tabSize.Width) / tabSize.Width) * tabSize.Width)
		charSize.Width = newX - x
		charSize.Height = tabSize.Height
	End Sub

	Public Shared Function ContainsAny(ByVal text As String, ByVal chars As String) As Boolean
		For Each ch As Char In chars
			If text.Contains(ch) Then Return True
		Next ch
	End Function

#Region "Draw methods"
	''' <summary>
	''' Draws with the renderer's own font, alignment and margins.
	''' </summary>
	Public Shared Sub Draw(ByVal t As TextRenderer, ByVal g As Graphics, ByVal layoutRectangle As RectangleF, ByVal color As Color)
		Draw(t, g, layoutRectangle, color, t.BaseFont, t.lAlignment, t.lAddMarginX, t.lAddMarginY)
	End Sub

	''' <summary>
	''' Stores baseFont and alignment on the renderer before drawing, so later layouts keep using
	''' them.
	''' </summary>
	Public Shared Sub Draw(ByVal t As TextRenderer, ByVal g As Graphics, ByVal layoutRectangle As RectangleF, _
			ByVal color As Color, ByVal baseFont As Font, ByVal alignment As Alignment)
		t.BaseFont = baseFont
		t.Alignment = alignment
		Draw(t, g, layoutRectangle, color, baseFont, alignment, t.lAddMarginX, t.lAddMarginY)
	End Sub

	''' <summary>
	''' Draws into a zero-size rectangle at point, so alignment measures from the point itself:
	''' Center centres the text on it and Right ends the text at it.
	''' </summary>
	Public Shared Sub Draw(ByVal t As TextRenderer, ByVal g As Graphics, ByVal point As PointF, _
			ByVal color As Color, ByVal baseFont As Font, ByVal alignment As Alignment, _
			ByVal addMarginX As Boolean, ByVal addMarginY As Boolean)
		Draw(t, g, New RectangleF(point.X, point.Y, 0, 0), color, baseFont, alignment, _
				addMarginX, addMarginY)
	End Sub

	Public Shared Sub Draw(ByVal t As TextRenderer, ByVal g As Graphics, ByVal layoutRectangle As RectangleF, _
			ByVal color As Color, ByVal baseFont As Font, ByVal alignment As Alignment, _
			ByVal addMarginX As Boolean, ByVal addMarginY As Boolean)

		' Going through the properties invalidates the layout only when one of these four values
		' differs from the current one.
		t.BaseFont = baseFont
		t.Alignment = alignment
		t.AddMarginX = addMarginX
		t.AddMarginY = addMarginY

		' The Graphics state is saved here and restored at the end, so changes made while drawing
		' do not leak to the caller.
		Dim gstate As Drawing2D.GraphicsState = g.Save()

		' Lays out on demand, so a caller can draw without calling Layout first.
		If t.layoutState <> LayoutStateEnum.Complete Then Layout(t, g)
		GraphicsProperties.Assign(t.graphicsProps, g)

		' The first draw after an invalidation records rectangles when SaveLayout is on. Later
		' draws skip the recording until the next invalidation.
		If t.lSaveLayout AndAlso Not t.lIsLayoutSaved Then
			t.isSavingLayout = True
			t.lLayoutArea = layoutRectangle
			If layoutRectangle.Width = 0 OrElse layoutRectangle.Height = 0 Then
				t.lLayoutArea.Size = t.lLayoutSize
			End If
		End If

		Dim basePoint As PointF = layoutRectangle.Location

		' Only AsMathExpression draws through the expression; AsMathExpressionPlain falls through
		' to line drawing.
		If t.lRenderMode = RenderModeEnum.AsMathExpression Then
			Dim mx As MathExpression = t.lMathExpression
			Select Case t.lAlignment.V
				Case VerticalAlignmentEnum.Top : basePoint.Y += t.lHalfPad.Y
				' Vertical centring ignores HalfPad. Example: a rectangle from 100 to 200 with
				' text height 40 puts the top at (200 + 100 − 40) / 2 = 130.
				Case VerticalAlignmentEnum.Center : basePoint.Y = (layoutRectangle.Bottom + layoutRectangle.Top - t.lLayoutSize.Height) / 2
				Case VerticalAlignmentEnum.Bottom : basePoint.Y = layoutRectangle.Bottom - t.lLayoutSize.Height - t.lHalfPad.Y
			End Select
			' The expression draws from its baseline, so its ascent is added to the top position.
			basePoint.Y += mx.Ascent
			Select Case t.lAlignment.H
				Case HorizontalAlignmentEnum.Left : basePoint.X = layoutRectangle.Left + t.lHalfPad.X
				Case HorizontalAlignmentEnum.Center : basePoint.X = layoutRectangle.Left + _
						(layoutRectangle.Width - mx.Width) / 2
				Case HorizontalAlignmentEnum.Right : basePoint.X = layoutRectangle.Right - mx.Width - t.lHalfPad.X
			End Select
			With t.lMathExpression
				.Draw(g, basePoint, color)
			End With
		Else
			t.pen.Color = color
			Select Case t.lAlignment.V
				Case VerticalAlignmentEnum.Top : basePoint.Y += t.lHalfPad.Y
				Case VerticalAlignmentEnum.Center : basePoint.Y = (layoutRectangle.Bottom + layoutRectangle.Top - t.lLayoutSize.Height) / 2
				Case VerticalAlignmentEnum.Bottom : basePoint.Y = layoutRectangle.Bottom - t.lLayoutSize.Height - t.lHalfPad.Y
			End Select
			' Each line is aligned horizontally by its own width, and lines advance by their
			' height plus lineSpacing.
			For Each ln As Line In t.lines
				Select Case t.lAlignment.H
					Case HorizontalAlignmentEnum.Left : basePoint.X = layoutRectangle.Left + t.lHalfPad.X
					Case HorizontalAlignmentEnum.Center : basePoint.X = layoutRectangle.Left + (layoutRectangle.Width - ln.Width) / 2
					Case HorizontalAlignmentEnum.Right : basePoint.X = layoutRectangle.Right - ln.Width - t.lHalfPad.X
				End Select
				DrawLine(ln, t, g, t.lBaseFont, t.pen, basePoint)
				basePoint.Y += ln.Height + t.lineSpacing
			Next ln
		End If

		' The layout is marked saved only after every line has recorded its rectangles.
		If t.isSavingLayout Then
			t.lIsLayoutSaved = True
			t.isSavingLayout = False
		End If

		g.Restore(gstate)
	End Sub
#End Region

	''' <summary>
	''' Fills the merged rectangles of a character range as GetCharLayoutAreas returns them. It
	''' throws unless the layout is complete and saved.
	''' </summary>
	Public Shared Sub DrawHighlight(ByVal t As TextRenderer, ByVal g As Graphics, ByVal brush As Drawing.Brush, _
			ByVal chars As CharacterRange)
		If Not t.lIsLayoutSaved Then Throw New Exception("This method is only valid if the " + _
				"IsLayoutSaved property is True.")
		If t.layoutState <> LayoutStateEnum.Complete Then Throw New Exception("This method is only " + _
				"valid after the TextRenderer object has been laid out.")

		Dim rects() As RectangleF = TextRenderer.GetCharLayoutAreas(t, chars)
		For Each rect As RectangleF In rects
			g.FillRectangle(brush, rect.X, rect.Y, rect.Width, rect.Height)
		Next rect
	End Sub

	''' <summary>
	''' Draws one line, grouping consecutive characters with identical modifiers into single
	''' DrawString calls; a saving draw also records one rectangle for every index from Index0 to
	''' Index1 in order. point0.X tracks the drawing position. point0.Y is set per run to the top of
	''' that run's font cell: the line's ascent or script offset minus the font's own baseline
	''' distance.
	''' </summary>
	Private Shared Sub DrawLine(ByVal ln As Line, ByVal t As TextRenderer, ByVal g As Graphics, _
			ByVal baseFont As Font, ByVal pen As Pen, ByVal basePoint As PointF)
		Dim atEnd As Boolean
		Dim singleChars As Boolean
		Dim ch As Char
		Dim f As Font = Nothing
		Dim firstChar As Boolean
		Dim n1 As Integer
		Dim lineCharLayoutIndex As Integer
		Dim state1 As CharModifierEnum
		Dim mx As MathExpression
		Dim offs As Single
		Dim point0 As PointF = basePoint

		' Highlighted runs use orange on black or white text and otherwise the pen colour with
		' inverted luminance.
		If Color1.Equal(pen.Color, Color.Black) OrElse Color1.Equal(pen.Color, Color.White) Then 'arbitrary choice of sec highlight color
			t.highlighter.Color = Color.Orange
		Else
			t.highlighter.Color = Color1.InvertLuminescence(t.pen.Color)
		End If
		point0.X += ln.dx0

		Dim s As SizeF
		Dim str As String
		Dim runWidth, layoutX As Single

		If t.isSavingLayout Then
			ln.LayoutArea.Location = basePoint
			ln.LayoutArea.Width = ln.Width
			ln.LayoutArea.Height = ln.Height
			' One rectangle per character, markup included, so LayoutAreaChars(k) belongs to text
			' index Index0 + k.
			ReDim ln.LayoutAreaChars(ln.Index1 - ln.Index0)
			layoutX = point0.X
		End If

		' With ClearType grid fitting and SaveLayout both on, every character becomes a run of its
		' own; otherwise runs are grouped.
		If Not g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit OrElse _
				Not t.lSaveLayout Then
			singleChars = False
		Else
			singleChars = True
		End If
		Dim i As Integer = ln.Index0
		' A list line begins with its marker run. The number string is drawn once, using the first
		' marker's stored size, which SplitIntoLines set to the number width plus the indent.
		If Not ln.ListNumbering Is Nothing Then
			n1 = ln.Index0
			f = GetFont(t, ln.ListNumbering.FontModifier, baseFont)

			s = t.charSizes(n1)
			str = ln.ListNumbering.ListNumber

			point0.Y = basePoint.Y + ln.Ascent - GetBaselineOffset(baseFont, g, _
					OffsetReferenceEnum.Top)
			runWidth += s.Width
			If t.isSavingLayout Then
				ln.LayoutAreaChars(lineCharLayoutIndex).X = layoutX
				ln.LayoutAreaChars(lineCharLayoutIndex).Y = point0.Y
				ln.LayoutAreaChars(lineCharLayoutIndex).Size = s
				layoutX += s.Width
				lineCharLayoutIndex += 1
				' Repeated marker characters, one per indent level, get zero-width rectangles so
				' every text index still has an entry.
				For j As Integer = 0 To ln.ListNumbering.indentLevel - 1
					ln.LayoutAreaChars(lineCharLayoutIndex).X = layoutX
					ln.LayoutAreaChars(lineCharLayoutIndex).Y = point0.Y
					ln.LayoutAreaChars(lineCharLayoutIndex).Width = 0
					ln.LayoutAreaChars(lineCharLayoutIndex).Height = ln.Height
					lineCharLayoutIndex += 1
					n1 += 1
				Next j
			Else
				n1 += ln.ListNumbering.indentLevel
			End If
			' A '.' or ')' suffix is appended to the number and drawn in the same call.
			If ln.ListNumbering.hasSuffix Then
				n1 += 1
				str &= t.lText.Chars(n1)
				s = t.charSizes(n1)
				runWidth += s.Width
				If t.isSavingLayout Then
					ln.LayoutAreaChars(lineCharLayoutIndex).X = layoutX
					ln.LayoutAreaChars(lineCharLayoutIndex).Y = point0.Y
					ln.LayoutAreaChars(lineCharLayoutIndex).Size = s
					layoutX += s.Width
					lineCharLayoutIndex += 1
				End If
			End If
			g.DrawString(str, f, pen.Brush, point0, stringFormat)
			point0.X += runWidth
			layoutX = point0.X
			' The main loop resumes after the marker run and its suffix.
			i = n1 + 1
		End If

		For n1 = i To ln.Index1
			state1 = t.charModifiers(n1)

			' A nested expression draws itself from the baseline and supplies the rectangles for
			' all of its input characters, which also replace their entries in charSizes. n1 then
			' jumps to the expression's last character.
			If state1 And CharModifierEnum.ExpressionNested Then
				mx = t.mathExpressionsNested(n1)
				s = mx.Size()
				point0.Y = basePoint.Y + ln.Ascent
				mx.Draw(g, point0, pen.Color)
				runWidth = s.Width
				layoutX += runWidth
				If t.isSavingLayout Then
					For k As Integer = 0 To mx.InputString.Length - 1
						ln.LayoutAreaChars(lineCharLayoutIndex) = mx.charLayouts(k)
						t.charSizes(n1 + k) = mx.charLayouts(k).Size
						lineCharLayoutIndex += 1
					Next k
				End If
				n1 += mx.InputString.Length - 1
			ElseIf state1 And CharModifierEnum.NoPrint Then
				If t.isSavingLayout Then
					point0.Y = basePoint.Y + ln.Ascent - GetBaselineOffset(baseFont, g, _
							OffsetReferenceEnum.Top)
					s = t.charSizes(n1)
					ln.LayoutAreaChars(lineCharLayoutIndex).X = layoutX
					ln.LayoutAreaChars(lineCharLayoutIndex).Y = point0.Y
					ln.LayoutAreaChars(lineCharLayoutIndex).Width = s.Width
					ln.LayoutAreaChars(lineCharLayoutIndex).Height = ln.Height
					lineCharLayoutIndex += 1
				End If
				Continue For
			Else
				' Collects a run until the modifiers change, the line ends, a tab is met or
				' singleChars is on.
				atEnd = False
				firstChar = True
				str = ""
				runWidth = 0
				Do Until atEnd
					ch = t.lText.Chars(n1)
					' Multiplication marks and arrows are replaced by symbol-font characters.
					' Adding Greek to state1 also ends the run before the next character, because
					' that character's stored modifiers lack the flag.
					If state1 And CharModifierEnum.MultiplicationMark Then
						ch = Convert.ToChar(215)
						state1 = state1 Or CharModifierEnum.Greek
					ElseIf state1 And CharModifierEnum.Arrow Then
						ch = Convert.ToChar(174)
						state1 = state1 Or CharModifierEnum.Greek
					End If
					' A fraction mark is drawn as a slanted stroke from about 90% of the line
					' height near the left to 10% near the right, with width height × 0.25. Its
					' character is never drawn as text.
					If state1 And CharModifierEnum.FractionMark Then
						s = t.charSizes(n1)
						s.Width = CSng(s.Height * fractionMarkFactor * 0.5 * 0.5)
						point0.Y = basePoint.Y
						g.DrawLine(pen, point0.X - 1 * s.Height / 4 * 0.8F, point0.Y + ln.Height * 0.9F, _
								point0.X + s.Height / 2, point0.Y + ln.Height * 0.1F)
					ElseIf ch = ControlChars.Tab Then
						s = t.charSizes(n1)
						atEnd = True
					Else
						' The first character of a run fixes the font and the vertical position
						' for the whole run.
						If firstChar Then f = GetFont(t, state1, baseFont)
						s = t.charSizes(n1)
						str &= ch
						If firstChar Then
							' Denominators are placed up from the line bottom by DenominatorOffset
							' and numerators down from the top by NumeratorOffset. A script inside
							' them shifts by the font's descent.
							If state1 And CharModifierEnum.Denominator Then
								offs = GetBaselineOffset(f, g, OffsetReferenceEnum.Bottom)
								point0.Y = basePoint.Y + ln.Height - s.Height - (ln.DenominatorOffset - offs)
								If state1 And CharModifierEnum.SubScript Then
									point0.Y += offs
								ElseIf state1 And CharModifierEnum.SuperScript Then
									point0.Y -= offs
								End If
							ElseIf state1 And CharModifierEnum.Numerator Then
								offs = GetBaselineOffset(f, g, OffsetReferenceEnum.Top)
								point0.Y = basePoint.Y + ln.NumeratorOffset - offs
								If state1 And CharModifierEnum.SubScript Then
									point0.Y += GetBaselineOffset(f, g, OffsetReferenceEnum.Bottom)
								ElseIf state1 And CharModifierEnum.SuperScript Then
									point0.Y -= GetBaselineOffset(f, g, OffsetReferenceEnum.Bottom)
								End If
							ElseIf state1 And CharModifierEnum.SubScript Then
								offs = GetBaselineOffset(f, g, OffsetReferenceEnum.Bottom)
								point0.Y = basePoint.Y + ln.Height - s.Height - (ln.SubscriptOffset - offs)
							ElseIf state1 And CharModifierEnum.SuperScript Then
								offs = GetBaselineOffset(f, g, OffsetReferenceEnum.Top)
								point0.Y = basePoint.Y + ln.SuperscriptOffset - offs
							Else
								offs = GetBaselineOffset(f, g, OffsetReferenceEnum.Top)
								point0.Y = basePoint.Y + ln.Ascent - offs
							End If
							firstChar = False
						End If
					End If

					runWidth += s.Width

					If t.isSavingLayout Then
						ln.LayoutAreaChars(lineCharLayoutIndex).X = layoutX
						ln.LayoutAreaChars(lineCharLayoutIndex).Y = point0.Y
						ln.LayoutAreaChars(lineCharLayoutIndex).Size = s
						layoutX += s.Width
						lineCharLayoutIndex += 1
					End If

					' The run grows only while the next character on this line has exactly the
					' same modifiers.
					If Not atEnd AndAlso Not singleChars AndAlso n1 < ln.Index1 AndAlso _
							state1 = t.charModifiers(n1 + 1) Then
						n1 += 1
					Else
						atEnd = True
					End If
				Loop
				If (state1 And CharModifierEnum.FractionMark) = 0 Then
					' Highlighting is painted behind the run before its text is drawn.
					If (state1 And CharModifierEnum.Highlight) Then g.FillRectangle(t.highlighter, point0.X, basePoint.Y, runWidth, ln.Height)
					g.DrawString(str, f, pen.Brush, point0, stringFormat)
				End If
			End If
			point0.X += runWidth
		Next n1

	End Sub

	''' <summary>
	''' Writes each atom of the top-level expression with its index and character range through
	''' TempWriter. It needs a math expression to be set.
	''' </summary>
	Public Shared Sub DumpChars(ByVal t As TextRenderer)
		Dim i As Integer
		For Each chr As Atom In t.lMathExpression.atoms
			TempWriter.WriteLine(i.ToString + " " + chr.ToString + " " + chr.charRng.ToString, True, 0)
			i += 1
		Next chr
	End Sub

	''' <summary>
	''' Applies an add, delete or replace directly to the text, bypassing the Text setter's equality
	''' check; Reset replaces the whole text through the setter instead. The length, the expression
	''' input and endsWithLf are refreshed, and any existing layout is invalidated, so the next
	''' Layout or Draw rebuilds everything.
	''' </summary>
	Public Shared Sub EditText(ByVal t As TextRenderer, ByVal args As TextChangeEventArgs)
		Dim wasEmpty As Boolean = t.lTextLength = 0
		Select Case args.ChangeType
			Case TextChangeEventArgs.ChangeTypeEnum.Added : t.lText = t.lText.Insert(args.CharsAdded. _
				StartIndex, args.TextAdded)
			Case TextChangeEventArgs.ChangeTypeEnum.Deleted : t.lText = t.lText.Remove(args. _
				CharsDeleted.StartIndex, args.CharsDeleted.Length)
			Case TextChangeEventArgs.ChangeTypeEnum.Replaced : t.lText = t.lText.Remove(args. _
				CharsDeleted.StartIndex, args.CharsDeleted.Length).Insert(args.CharsAdded. _
				StartIndex, args.TextAdded)
			' Reset goes through Text, which does its own refresh and invalidation, hence the
			' early exit.
			Case TextChangeEventArgs.ChangeTypeEnum.Reset : t.Text = args.TextAdded : Exit Sub
		End Select
		t.lTextLength = t.lText.Length
		If t.HasMathExpression Then
			t.lMathExpression.InputString = t.lText
			If t.lMathExpression.ExpressionDescriptor And MathExpressionDescriptorEnum.RequestForValue Then
				If t.lMathExpression.ExpressionSystem Is Nothing OrElse _
						t.lMathExpression.ExpressionSystem.AutoEvaluate Then _
						t.lMathExpression.Evaluate()
			End If
		End If
		If Not t.lText = "" Then t.endsWithLf = t.lText.EndsWith(ControlChars.Lf)
		' With no layout yet there is nothing to invalidate.
		If t.layoutState = LayoutStateEnum.None Then Exit Sub
		If t.HasMathExpression Then
			InvalidateLayout(t)
			Exit Sub
		End If
		If wasEmpty OrElse t.lTextLength = 0 Then
			InvalidateLayout(t)
		Else
			InvalidateLayout(t)
		End If
	End Sub

	''' <summary>
	''' Fixes a line's final range and metrics after SplitIntoLines has chosen its end. It trims
	''' spaces when asked, then scans the characters for width, height, ascent and the four script
	''' offsets. Superscripts add headroom hs above the normal text, which moves the ascent and
	''' numerator offset down; subscripts extend the height below.
	''' </summary>
	Private Shared Sub FinishLine(ByVal t As TextRenderer, ByVal g As Graphics, ByVal baseFont As Font, _
			ByVal ln As Line, ByVal removeLeadingSpaces As Boolean, ByVal removeTrailingSpaces As Boolean)
		Dim ch As Char
		Dim f As Font
		Dim hBase As Single
		Dim i As Integer
		Dim subscriptDetected As Boolean

		' Trailing spaces are trimmed first. A line of nothing but spaces ends with Index1 below
		' Index0.
		i = ln.Index1
		Do
			If i < ln.Index0 Then Exit Do
			ch = t.lText.Chars(i)
			If Not removeTrailingSpaces Then Exit Do
			If Not CStr(ch) = " " Then Exit Do
			i -= 1
			ln.Index1 = i
		Loop

		i = ln.Index0
		Do
			If i > ln.Index1 Then Exit Do
			ch = t.lText.Chars(i)
			If Not removeLeadingSpaces Then Exit Do
			If Not CStr(ch) = " " Then Exit Do
			i += 1
			ln.Index0 = i
		Loop

		Dim h As Single
		Dim hs As Single 'BaseLine to bottom
		Dim rts As CharModifierEnum
		Dim sz As SizeF

		' h starts at the base font's height, so a line is never shorter than the base font, even
		' when it holds only markup or smaller text.
		hBase = GetMeasuredHeight(baseFont)
		hs = 0
		h = hBase

		ln.Ascent = GetBaselineOffset(baseFont, g, OffsetReferenceEnum.Top)
		ln.Width = ln.dx0
		For i = ln.Index0 To ln.Index1
			ch = t.lText.Chars(i)
			rts = t.charModifiers(i)
			' A nested expression counts as one block: its size and ascent enter the maxima, and i
			' skips to its last character.
			If rts And CharModifierEnum.ExpressionNested Then
				Dim mx As MathExpression = t.mathExpressionsNested(i)
				sz = mx.Size()
				h = Math.Max(sz.Height, h)
				ln.Ascent = Math.Max(mx.Ascent, ln.Ascent)
				ln.Width += sz.Width
				i += mx.InputString.Length - 1
				Continue For
			End If
			' Markup and line feeds add no width or height.
			If rts And CharModifierEnum.NoPrint Then Continue For
			If rts And CharModifierEnum.LineBreak Then Continue For
			' Multiplication marks are measured in the symbol font, the font DrawLine draws them
			' in.
			If (rts And CharModifierEnum.MultiplicationMark) <> 0 AndAlso _
					(rts And CharModifierEnum.Greek) = 0 Then rts += CharModifierEnum.Greek
			f = GetFont(t, rts, baseFont)
			sz = t.charSizes(i)
			' A fraction mark adds height × 0.25 here. The test further below excludes exactly
			' FractionMark, so its measured width is not added as well.
			If rts And CharModifierEnum.FractionMark Then
				ln.Width += sz.Height * 0.5 * 0.5
			ElseIf rts And CharModifierEnum.SubScript Then
				subscriptDetected = True
				' A subscript extends the line below by 0.2 of its own height. Example: base
				' height 20 and subscript height 14 give h = 20 + 2.8 = 22.8.
				h = Math.Max(hBase + subscriptOffsetFactor * sz.Height, h)
				ln.SubscriptOffset = Math.Max(GetBaselineOffset(f, g, OffsetReferenceEnum.Bottom), _
						ln.SubscriptOffset)
			ElseIf rts And CharModifierEnum.SuperScript Then
				' A superscript reserves 0.2 of its height above the text. Example: a superscript
				' of height 14 gives hs = 2.8, which is added to Height, Ascent and
				' NumeratorOffset at the end.
				hs = Math.Max(subscriptOffsetFactor * sz.Height, hs)
				ln.SuperscriptOffset = Math.Max(GetBaselineOffset(f, g, OffsetReferenceEnum.Top), _
						ln.SuperscriptOffset)
			ElseIf rts And CharModifierEnum.Denominator Then
				ln.DenominatorOffset = Math.Max(GetBaselineOffset(f, g, OffsetReferenceEnum.Bottom), _
						ln.DenominatorOffset)
			ElseIf rts And CharModifierEnum.Numerator Then
				ln.NumeratorOffset = Math.Max(GetBaselineOffset(f, g, OffsetReferenceEnum.Top), _
						ln.NumeratorOffset)
			Else
				h = Math.Max(sz.Height, h)
				ln.Ascent = Math.Max(GetBaselineOffset(f, g, OffsetReferenceEnum.Top), ln.Ascent)
			End If
			If rts <> CharModifierEnum.FractionMark Then ln.Width += sz.Width
		Next i

		' A list line shorter than its own marker run, after trimming, loses its numbering.
		If Not ln.ListNumbering Is Nothing Then
			If ln.Index1 - ln.Index0 < ln.ListNumbering.indentLevel Then ln.ListNumbering = Nothing
		End If

		ln.Height = hs + h
		ln.Ascent += hs
		ln.NumeratorOffset += hs
		' When a subscript is present, denominators drop by a further 0.2 of the base height.
		If subscriptDetected Then
			ln.DenominatorOffset += subscriptOffsetFactor * hBase
		End If
	End Sub

	''' <summary>
	''' Maps the letter after '\' to the modifier it toggles. 'n' clears all modifiers and 'm' opens
	''' or closes a nested expression; any other letter gives Unknown and prints as text.
	''' </summary>
	Private Shared Function GetCharModifier(ByVal ch As Char) As CharModifierEnum
		Select Case ch
			Case "_"c : Return CharModifierEnum.SubScript
			Case "^"c : Return CharModifierEnum.SuperScript
			Case "b"c : Return CharModifierEnum.Bold
			Case "g"c : Return CharModifierEnum.Greek
			Case "h"c : Return CharModifierEnum.Highlight
			Case "i"c : Return CharModifierEnum.Italic
			Case "n"c : Return CharModifierEnum.None
			Case "s"c : Return CharModifierEnum.Strikeout
			Case "u"c : Return CharModifierEnum.Underline
			Case "m"c : Return CharModifierEnum.ExpressionNested
			Case Else : Return CharModifierEnum.Unknown
		End Select
	End Function

	''' <summary>
	''' Returns one rectangle per text character in order, or Nothing before a saved layout or when
	''' there are no lines. The trailing line-feed line is left out, because its single index is the
	''' line feed that already ends the line before it.
	''' </summary>
	Public Shared Function GetAllCharLayouts(ByVal t As TextRenderer) As RectangleF()
		If Not t.lIsLayoutSaved Then Return Nothing
		If t.lRenderMode = RenderModeEnum.AsMathExpression Then
			Return CType(t.lMathExpression.charLayouts.Clone, RectangleF())
		Else
			If t.lines.Count = 0 Then Return Nothing
			Dim n, i As Integer
			Dim rectList As New List(Of RectangleF)(New RectangleF() {})
			For Each ln As Line In t.lines
				If t.endsWithLf AndAlso ln Is t.lastLine Then Exit For
				n = ln.Index0
				For i = 0 To ln.LayoutAreaChars.Length - 1
					rectList.Add(ln.LayoutAreaChars(i), False)
					n += 1
				Next i
			Next ln
			Return rectList.ToArray()
		End If
	End Function

	''' <summary>
	''' Converts the family's design-unit ascent or descent into the font's size. Top is the cell
	''' ascent (top to baseline), Bottom the cell descent, and Center the baseline's distance above
	''' the cell's middle, (ascent − descent) / 2.
	''' </summary>
	Public Shared Function GetBaselineOffset(ByVal f As Font, ByVal g As Graphics, _
			ByVal reference As OffsetReferenceEnum) As Single
		Dim ff As FontFamily = f.FontFamily
		Dim hcf As Single = GetHeightConversion(f)
		Select Case reference
			Case OffsetReferenceEnum.Bottom : Return hcf * ff.GetCellDescent(f.Style)
			Case OffsetReferenceEnum.Center : Return CSng((ff.GetCellAscent(f.Style) - _
					0.5 * (ff.GetCellAscent(f.Style) + ff.GetCellDescent(f.Style))) * hcf)
			Case OffsetReferenceEnum.Top : Return hcf * ff.GetCellAscent(f.Style)
		End Select
	End Function

	''' <summary>
	''' Distance from the top of the cell down to the baseline.
	''' </summary>
	Public Shared Function GetBaselineOffset(ByVal f As Font, ByVal g As Graphics) As Single
		Return GetBaselineOffset(f, g, OffsetReferenceEnum.Top)
	End Function

	''' <summary>
	''' Maps a (typically mouse) location within the layout area to the index of the nearest 
	''' (to the right) character in the text. Index may be between characters or at end-of-text.
	''' Only valid if IsLayoutSaved = True.
	''' </summary>
	''' <param name="t">The TextRenderer object</param>
	''' <param name="p">The target screen location</param>
	''' <param name="outOfBoundsClosestChar">If True, returns a value with location outside 
	''' of the layout area. Can be used to implement a vertical move outside the layout area.</param>
	''' <param name="isOutOfBounds">True if location is outside the bounded layout area</param>
	Public Shared Function GetCharIndexAtPoint(ByVal t As TextRenderer, ByVal p As PointF, _
			ByVal outOfBoundsClosestChar As Boolean, ByRef isOutOfBounds As Boolean) As Single
		' The result is a fractional index: the whole part names the character and the fraction
		' tells how far across it p lies. Example: the fourth character of a line starting at
		' index 20, with left edge 10 and width 8, hit at x = 14 gives 23.5. Empty text counts as
		' out of bounds and gives 0.
		If t.lTextLength = 0 Then
			isOutOfBounds = True
			Return 0
		End If
		If Not t.lIsLayoutSaved Then Return -1
		' Math mode defers to the expression's own rectangles.
		If t.lRenderMode = RenderModeEnum.AsMathExpression Then
			Return GetCharIndexAtPointMX(t, t.lMathExpression, p, outOfBoundsClosestChar, isOutOfBounds)
		End If

		isOutOfBounds = False
		' A point belongs to a line from that line's top down to the next line's top, so the
		' spacing gap goes to the upper line.
		If t.lines.Item(0).LayoutArea.Top <= p.Y AndAlso p.Y <= t.lastLine.LayoutArea.Bottom Then 
			Dim lyrBottom As Single
			For i As Integer = 0 To t.lines.Count - 1
				Dim ln As Line = t.lines.Item(i)
				Dim lyrTop As Single = ln.LayoutArea.Top
				If i < t.lines.Count - 1 Then
					lyrBottom = t.lines.Item(i + 1).LayoutArea.Top
				Else
					lyrBottom = ln.LayoutArea.Bottom
				End If
				If lyrTop <= p.Y AndAlso p.Y <= lyrBottom Then Return GetCharIndexAtX(t, ln, p, outOfBoundsClosestChar)
			Next i
		End If
		isOutOfBounds = True
		' Above or below the text, the first or last line is searched instead when a closest
		' character is wanted.
		If outOfBoundsClosestChar Then
			If p.Y < t.lines.Item(0).LayoutArea.Top Then
				Return GetCharIndexAtX(t, t.lines.Item(0), p, outOfBoundsClosestChar)
			Else
				Return GetCharIndexAtX(t, t.lastLine, p, outOfBoundsClosestChar)
			End If
		End If
		Return -1
	End Function

	''' <summary>
	''' Left of the line gives its first index. Right of it gives its last index, or one past it on
	''' a final line without a trailing line feed so the caret can reach the end of the text.
	''' </summary>
	Private Shared Function GetCharIndexAtX(ByVal t As TextRenderer, ByVal ln As Line, _
			ByVal p As PointF, ByVal outOfBoundsClosestChar As Boolean) As Single

		Dim lastLineFlg As Boolean = ln Is t.lastLine
		Dim px As Single = p.X
		If px < ln.LayoutArea.Left Then
			If outOfBoundsClosestChar Then Return ln.Index0
			Return -1
		ElseIf px > ln.LayoutArea.Right Then
			If outOfBoundsClosestChar Then
				If lastLineFlg AndAlso Not t.endsWithLf Then
					Return ln.Index1 + 1
				Else
					Return ln.Index1
				End If
			End If
			Return -1
		End If

		' n1 walks the text indices alongside i over the line's rectangles.
		Dim n1 As Integer = ln.Index0
		For i As Integer = 0 To ln.LayoutAreaChars.Length - 1
			If t.charModifiers(n1) And CharModifierEnum.ExpressionNested Then
				Dim mx As MathExpression = t.mathExpressionsNested.Item(n1)
				Dim px0 As Double
				If i > 0 Then 
					px0 = ln.LayoutAreaChars(i - 1).Right
				Else
					px0 = 0
				End If
				If px0 <= px AndAlso px <= mx.Width + px0 Then
					Dim fafl As Boolean
					Dim mxIndex As Single = GetCharIndexAtPointMX(t, mx, p, outOfBoundsClosestChar, fafl)
					If mxIndex < 0 Then Return -1
					Return n1 + mxIndex
				Else
					n1 += mx.InputString.Length + 1
					i += mx.InputString.Length + 1
				End If
			ElseIf Not t.charModifiers(n1) And CharModifierEnum.NoPrint Then
				Dim r As RectangleF = ln.LayoutAreaChars(i)
				If i < ln.LayoutAreaChars.Length - 1 Then
					Dim nextRect As RectangleF = ln.LayoutAreaChars(i + 1)
					If r.Left <= px AndAlso px < nextRect.Left Then
						Return ln.Index0 + i + ((px - r.Left) / r.Width)
					End If
				Else
					If r.Left <= px AndAlso px <= r.Right Then
						Return ln.Index0 + i + ((px - r.Left) / r.Width)
					End If
				End If
			End If
			n1 += 1
		Next i
		Return -1
	End Function

	''' <summary>
	''' Returns a fractional index when p lies inside a character's rectangle. Otherwise it tracks
	''' the character whose centre is nearest by squared distance; when a closest character is
	''' wanted, it returns that index, or the next one when p lies right of it.
	''' </summary>
	Private Shared Function GetCharIndexAtPointMX(ByVal t As TextRenderer, ByVal mx As MathExpression, _
			ByVal p As PointF, ByVal outOfBoundsClosestChar As Boolean, ByRef isOutOfBounds As Boolean _
			) As Single

		Dim dist As Single
		Dim minDist As Single
		Dim minDistIndex As Integer = -1
		Dim i As Integer
		Dim r As RectangleF
		Dim rl As RectangleF() = mx.charLayouts
		Dim rng As Integer

		isOutOfBounds = False
		For i = 0 To rl.Length - 1
			r = rl(i)
			If r.Contains(p) Then Return i + ((p.X - r.X) / r.Width)
			dist = CSng(Math.Pow(p.X - r.X - (r.Width / 2), 2) + _
					Math.Pow(p.Y - r.Y - (r.Height / 2), 2))
			If minDistIndex = -1 OrElse dist < minDist Then
				minDist = dist
				minDistIndex = i
			End If
		Next i

		isOutOfBounds = True
		If outOfBoundsClosestChar Then
			rng = minDistIndex
			r = rl(rng)
			If p.X > r.Right Then Return rng + 1
			Return rng
		End If
		Return -1
	End Function

	''' <summary>
	''' Finds the index offsetLines lines up that best matches the current character's left edge:
	''' the first character whose midpoint lies right of that x, or else the end of the target line.
	''' Indices on the first line match nothing and give -1, except index 0, which returns 0.
	''' </summary>
	Public Shared Function GetCharIndexAbove(ByVal t As TextRenderer, ByVal refPoint As PointF, _
			ByVal index As Integer, ByVal offsetLines As Integer) As Integer
		Dim ci1 As Integer
		If Not t.lIsLayoutSaved Then Return -1
		If t.lTextLength = 0 Then Return -1
		If index = 0 Then Return 0
		If t.lRenderMode = RenderModeEnum.AsMathExpression Then
			GetCharIndexAboveMX(t, t.lMathExpression, refPoint, index, offsetLines, ci1)
			Return ci1
		End If
		' At the end of text with a trailing line feed, the result is that line feed's index.
		' Otherwise it is the end of the second-to-last line, or -1 for single-line text.
		If index >= t.lTextLength Then
			If t.endsWithLf Then Return t.lastLine.Index0
			If t.LineCount > 1 Then Return t.lines.Item(t.LineCount - 2).Index1
			Return -1
		End If

		Dim i, n1, n2 As Integer
		Dim ln As Line
		Dim r1, r2 As RectangleF
		Dim xTarget As Single

		' Inside a nested expression, the search walks back to the expression's first character to
		' find its key and tries the expression's own upward search first. Only when nothing lies
		' above inside it does the line search follow.
		If t.charModifiers(index) And CharModifierEnum.ExpressionNested Then
			i = index
			Do While t.charModifiers(i) And CharModifierEnum.ExpressionNested
				i -= 1
			Loop
			i += 1
			Dim mx As MathExpression = t.mathExpressionsNested.Item(i)
			n2 = index - i
			If GetCharIndexAboveMX(t, mx, refPoint, n2, offsetLines, ci1) Then
				Return ci1 + i
			End If
		End If

		For i = 1 To t.lines.Count - 1
			ln = t.lines.Item(i)
			If index >= ln.Index0 AndAlso index <= ln.Index1 Then
				n2 = index - ln.Index0
				r1 = ln.LayoutAreaChars(n2)
				xTarget = r1.Left
				ln = t.lines.Item(Math.Max(i - offsetLines, 0))
				For n1 = 0 To ln.LayoutAreaChars.Length - 1
					r1 = ln.LayoutAreaChars(n1)
					If n1 = 0 Then
						' Example: target x = 33 against characters centred at 25 and 35 in the
						' line above picks the second of them.
						If xTarget < r1.Left + (r1.Width / 2) Then
							Return ln.Index0 + n1
						End If
					Else
						r2 = ln.LayoutAreaChars(n1 - 1)
						If r2.Left + (r2.Width / 2) < xTarget AndAlso xTarget < r1.Left + (r1.Width / 2) Then 
							Return ln.Index0 + n1
						End If
					End If
				Next n1
				Return ln.Index1
			End If
		Next i
		Return -1
	End Function

	''' <summary>
	''' Among visible characters other than index whose bottom lies above refPoint, picks the
	''' nearest one, measured to its left edge and bottom. The result is that index, or the next one
	''' when refPoint lies right of its centre. It returns False, with retIndex -1, when nothing
	''' lies above.
	''' </summary>
	Private Shared Function GetCharIndexAboveMX(ByVal t As TextRenderer, ByVal mx As MathExpression, _
			ByVal refPoint As PointF, ByVal index As Integer, ByVal offsetLines As Integer, _
			ByRef retIndex As Integer) As Boolean

		Dim i As Integer
		Dim lnMinDist As Double
		Dim r As RectangleF
		Dim r1() As RectangleF = mx.charLayouts
		Dim xDist, yDist, minDist As Double
		Dim vFlg() As Boolean
		Dim vertical As Boolean

		vFlg = mx.charHidden
		i = -1
		For n As Integer = 0 To r1.Length - 1
			If n = index OrElse vFlg(n) Then Continue For
			r = r1(n)
			xDist = refPoint.X - r.X
			yDist = refPoint.Y - r.Bottom
			If yDist <= 0 Then Continue For
			minDist = xDist ^ 2 + yDist ^ 2
			If i = -1 OrElse minDist < lnMinDist Then
				lnMinDist = minDist
				vertical = True
				If refPoint.X > (r.X + (r.Width / 2)) Then
					i = n + 1
				Else
					i = n
				End If
			End If
		Next n
		retIndex = i
		Return vertical
	End Function

	''' <summary>
	''' Mirror of GetCharIndexAbove. From the last line it returns one past its end only with a
	''' trailing line feed, and otherwise -1. A move into the final line that finds no later
	''' midpoint lands after its last character.
	''' </summary>
	Public Shared Function GetCharIndexBelow(ByVal t As TextRenderer, ByVal refPoint As PointF, _
			ByVal index As Integer, ByVal offsetLines As Integer) As Integer
		Dim i0 As Integer
		If Not t.lIsLayoutSaved Then Return -1
		If t.lTextLength = 0 Then Return -1
		If index = t.lTextLength Then Return index
		If t.lRenderMode = RenderModeEnum.AsMathExpression Then
			GetCharIndexBelowMX(t, t.lMathExpression, refPoint, index, offsetLines, i0)
			Return i0
		End If

		Dim i, n1, n2 As Integer
		Dim ln As Line
		Dim r1, r2 As RectangleF
		Dim xTarget As Single

		If t.charModifiers(index) And CharModifierEnum.ExpressionNested Then
			i = index
			Do While t.charModifiers(i) And CharModifierEnum.ExpressionNested
				i -= 1
			Loop
			i += 1
			Dim mx As MathExpression = t.mathExpressionsNested.Item(i)
			n2 = index - i
			If GetCharIndexBelowMX(t, mx, refPoint, n2, offsetLines, i0) Then Return i0 + i
		End If

		For i = 0 To t.lines.Count - 1
			ln = t.lines.Item(i)
			If index >= ln.Index0 AndAlso index <= ln.Index1 Then
				If ln Is t.lastLine Then
					If t.endsWithLf Then Return ln.Index1 + 1
				Else
					n2 = index - ln.Index0
					r1 = ln.LayoutAreaChars(n2)
					xTarget = r1.Left

					ln = t.lines.Item(Math.Min(i + offsetLines, t.lines.Count - 1))
					For n1 = 0 To ln.LayoutAreaChars.Length - 1
						r1 = ln.LayoutAreaChars(n1)
						If n1 = 0 Then
							If xTarget < r1.Left + (r1.Width / 2) Then Return ln.Index0 + n1
						Else
							r2 = ln.LayoutAreaChars(n1 - 1)
							If r2.Left + (r2.Width / 2) < xTarget AndAlso xTarget < r1.Left + _
									(r1.Width / 2) Then Return ln.Index0 + n1
						End If
					Next n1
					If ln Is t.lastLine Then Return ln.Index1 + 1
					Return ln.Index1
				End If
			End If
		Next i
		Return -1
	End Function

	''' <summary>
	''' Same as GetCharIndexAboveMX, but for characters whose top lies below refPoint.
	''' </summary>
	Private Shared Function GetCharIndexBelowMX(ByVal t As TextRenderer, ByVal mx As MathExpression, _
			ByVal refPoint As PointF, ByVal index As Integer, ByVal offsetLines As Integer, _
			ByRef retIndex As Integer) As Boolean

		Dim i As Integer
		Dim lnMinDist As Double
		Dim r As RectangleF
		Dim r1() As RectangleF = mx.charLayouts
		Dim xDist, yDist, minDist As Double
		Dim vFlg() As Boolean
		Dim vertical As Boolean

		vFlg = mx.charHidden
		i = -1
		For n As Integer = 0 To r1.Length - 1
			If n = index OrElse vFlg(n) Then Continue For
			r = r1(n)
			xDist = refPoint.X - r.X
			yDist = refPoint.Y - r.Top
			If yDist >= 0 Then Continue For
			minDist = xDist ^ 2 + yDist ^ 2
			If i = -1 OrElse minDist < lnMinDist Then
				lnMinDist = minDist
				vertical = True
				If refPoint.X > (r.X + (r.Width / 2)) Then
					i = n + 1
				Else
					i = n
				End If
			End If
		Next n
		retIndex = i
		Return vertical
	End Function

	''' <summary>
	''' Returns the last index of the line containing index. On a final text line without a trailing
	''' line feed it returns one past the last character, so the caret can reach the end of the
	''' text. Math mode gives the expression's character count.
	''' </summary>
	Public Shared Function GetCharIndexLineEnd(ByVal t As TextRenderer, ByVal index As Integer) As Integer
		Dim i As Integer
		If Not t.lIsLayoutSaved Then Return -1
		If t.lRenderMode = RenderModeEnum.AsMathExpression Then Return t.lMathExpression.charLayouts.Length
		For Each ln As Line In t.lines
			If ln Is t.lastLine Then
				If ln.Index0 > index OrElse index > ln.Index1 + 1 Then Continue For
				If t.endsWithLf Then
					i = ln.Index1
				Else
					i = ln.Index1 + 1
				End If
			Else
				If Not ln.Index0 <= index OrElse index > ln.Index1 Then Continue For
				i = ln.Index1
			End If
			Return i
		Next ln
		Return -1
	End Function

	''' <summary>
	''' Returns the first index of the line containing index. The end of the text maps to the last
	''' line, and math mode always gives 0.
	''' </summary>
	Public Shared Function GetCharIndexLineStart(ByVal t As TextRenderer, ByVal index As Integer) As Integer
		Dim i As Integer
		If Not t.lIsLayoutSaved Then Return -1
		If t.lRenderMode = RenderModeEnum.AsMathExpression Then Return 0
		If t.lText = "" Then Return 0
		If index = t.lTextLength Then Return t.lastLine.Index0
		For Each ln As Line In t.lines
			If Not (ln.Index0 <= index AndAlso index <= ln.Index1) Then Continue For
			i = ln.Index0
			Return i
		Next ln
		Return -1
	End Function

	''' <summary>
	''' Merges the saved rectangles of a character range into one rectangle per line, or per stretch
	''' between nested expressions, tall enough for its tallest character; nested expression
	''' characters add their own rectangles one by one. Markup adds no width. Empty text gives the
	''' empty-text caret box, and a start at or past the end gives a box just right of the last
	''' character.
	''' </summary>
	Public Shared Function GetCharLayoutAreas(ByVal t As TextRenderer, ByVal chars As CharacterRange) _
			As RectangleF()
		If Not t.lIsLayoutSaved Then Throw New Exception("This method is only valid if the " + _
				"IsLayoutSaved property is True.")
		If chars.Length = 0 Then Throw New ArgumentException("Argument 'chars.Length' must be greater " + _
				"than zero.")

		Dim index As Integer = chars.StartIndex
		If t.lText = "" Then
			Return New RectangleF() {New RectangleF(t.lLayoutArea.X + t.HalfPad.X, _
					t.lLayoutArea.Y + t.s0.Height + t.HalfPad.Y, t.s0.Width, t.s0.Height)}
		End If
		If t.lRenderMode = RenderModeEnum.AsMathExpression Then
			Return GetCharLayoutAreasMX(t, t.lMathExpression, chars)
		End If

		If index >= t.lTextLength Then
			Dim lastLn As Line = t.lastLine
			Dim lastRect As RectangleF = lastLn.LayoutAreaChars(lastLn.LayoutAreaChars.Length - 1)
			lastRect.X += lastRect.Width
			Return New RectangleF() {lastRect}
		End If

		Dim endIndex As Integer
		Dim mx As MathExpression
		Dim r As RectangleF
		Dim rectList As New List(Of RectangleF)(New RectangleF() {})
		Dim runRect As RectangleF
		Dim subRange As CharacterRange
		Dim y0 As Single

		For Each ln As Line In t.lines
			Do While ln.Index0 <= index AndAlso index <= ln.Index1
				runRect.Width = 0

				' First loop: skips markup up to the first printable character, whose rectangle
				' seeds runRect.
				While index <= ln.Index1 AndAlso index <= chars.EndIndex
					If t.charModifiers(index) And CharModifierEnum.ExpressionNested Then
						endIndex = index
						Do Until Not t.charModifiers(endIndex) And CharModifierEnum.ExpressionNested
							endIndex -= 1
						Loop
						endIndex += 1
						mx = t.mathExpressionsNested(endIndex)
						subRange = New CharacterRange(index - endIndex, _
								Math.Min(chars.EndIndex - index + 1, mx.InputString.Length))
						rectList.AddRange(GetCharLayoutAreasMX(t, mx, subRange))
						index = endIndex + mx.InputString.Length + 1
					ElseIf Not t.charModifiers(index) And CharModifierEnum.NoPrint Then
						runRect = ln.LayoutAreaChars(index - ln.Index0)
						index += 1
						Exit While
					Else
						index += 1
					End If
				End While
				If runRect.Width > 0 Then
					' Second loop: widens runRect by each printable character and stretches it
					' over both vertical extents. A nested expression closes the current run and
					' restarts the outer loop after it.
					While index <= ln.Index1 AndAlso index <= chars.EndIndex
						If t.charModifiers(index) And CharModifierEnum.ExpressionNested Then
							rectList.Add(runRect)
							endIndex = index
							Do Until Not t.charModifiers(endIndex) And CharModifierEnum.ExpressionNested
								endIndex -= 1
							Loop
							endIndex += 1
							mx = t.mathExpressionsNested(endIndex)
							subRange = New CharacterRange(index - endIndex, _
									Math.Min(chars.EndIndex - index + 1, mx.InputString.Length))
							rectList.AddRange(GetCharLayoutAreasMX(t, mx, subRange))
							index = endIndex + mx.InputString.Length + 1
							Continue Do
						End If
						If Not t.charModifiers(index) And CharModifierEnum.NoPrint Then
							r = ln.LayoutAreaChars(index - ln.Index0)
							' Example: a run at y 10 with height 20 and a next character at y 5
							' with height 12 give y0 = 5 and height max(30 − 5, 17 − 5) = 25.
							y0 = Math.Min(runRect.Y, r.Y)
							runRect.Height = Math.Max(runRect.Bottom - y0, r.Bottom - y0)
							runRect.Width += r.Width
							runRect.Y = y0
						End If
						index += 1
					End While
					If runRect.Width > 0 Then rectList.Add(runRect, False)
				End If
				If index > chars.EndIndex Then Exit For
				Exit Do
			Loop
		Next ln
		Return rectList.ToArray
	End Function

	''' <summary>
	''' Visible characters in the range, in order. Indices past the expression's end are skipped.
	''' </summary>
	Private Shared Function GetCharLayoutAreasMX(ByVal t As TextRenderer, ByVal mx As MathExpression, _
			ByVal chars As CharacterRange) As RectangleF()
		Dim i As Integer
		Dim rectList As New List(Of RectangleF)(New RectangleF() {})
		Dim r1 As RectangleF() = mx.charLayouts
		Dim hiddenFlg As Boolean() = mx.charHidden
		For i = chars.StartIndex To chars.EndIndex
			If i >= hiddenFlg.Length Then Continue For
			If Not hiddenFlg(i) Then rectList.Add(r1(i), False)
		Next i
		Return rectList.ToArray
	End Function

	''' <summary>
	''' Gives the caret as a bottom and top point in absolute coordinates, at the left edge of the
	''' saved rectangle of the character at index. Empty text or an unsaved layout yields a caret of
	''' the empty-text height at the layout area's top-left inside the margins.
	''' </summary>
	Public Shared Sub GetCursorLine(ByVal t As TextRenderer, ByVal index As Integer, ByRef pBot As PointF, ByRef pTop As PointF)  'Note pts are absolute
		If t.lText = "" OrElse Not t.lIsLayoutSaved OrElse (t.lRenderMode = RenderModeEnum.AsMathExpression AndAlso _
				Not t.lMathExpression.IsLayoutSaved) Then
			pBot.X = t.lLayoutArea.X + t.HalfPad.X
			pBot.Y = t.lLayoutArea.Y + t.s0.Height + t.HalfPad.Y
			pTop.X = t.lLayoutArea.X + t.HalfPad.X
			pTop.Y = t.lLayoutArea.Y + t.HalfPad.Y
			Exit Sub
		End If

		If t.lRenderMode = RenderModeEnum.AsMathExpression Then
			GetCursorLineMX(t, t.lMathExpression, index, pBot, pTop)
			Exit Sub
		End If

		If index >= t.lTextLength Then
			GetCursorLineLastChar(t, pBot, pTop)
			Exit Sub
		End If

		Dim i As Integer = index
		Dim r As RectangleF
		For Each ln As Line In t.lines
			If i < ln.Index0 OrElse i > ln.Index1 Then Continue For
			If t.charModifiers(i) And CharModifierEnum.ExpressionNested Then
				Do Until Not t.charModifiers(i) And CharModifierEnum.ExpressionNested
					i -= 1
				Loop
				i += 1
				GetCursorLineMX(t, t.mathExpressionsNested(i), index - i, pBot, pTop)
			Else
				r = ln.LayoutAreaChars(i - ln.Index0)
				pBot.X = r.Left
				pBot.Y = r.Bottom
				pTop.X = r.Left
				pTop.Y = r.Top
				' On italic characters the caret leans: the top moves right and the bottom left by
				' 8% of the height, 2 units each for a height of 25.
				If t.charModifiers(i) And CharModifierEnum.Italic Then
					pTop.X += CSng(r.Height * 0.08)
					pBot.X -= CSng(r.Height * 0.08)
				End If
			End If
			Exit Sub
		Next

		' Reached when no line holds index; the caret is put after the last character.
		Dim lastLn As Line = t.lastLine
		r = lastLn.LayoutAreaChars(lastLn.LayoutAreaChars.Length - 1)
		pBot.X = r.Right
		pBot.Y = r.Bottom
		pTop.X = r.Right
		pTop.Y = r.Top
	End Sub

	''' <summary>
	''' Positions the caret in an expression whose hidden characters have no place of their own. A
	''' caret on a hidden character, operator, parenthesis or bracket moves to the right edge of the
	''' nearest visible character before it. It falls back to index when none is found or an earlier
	''' operator or bracket is crossed first, and a '/' met before the previous position sends it
	''' forward to the next visible character after index.
	''' </summary>
	Private Shared Sub GetCursorLineMX(ByVal t As TextRenderer, ByVal mx As MathExpression, _
			ByVal index As Integer, ByRef pBot As PointF, ByRef pTop As PointF)
		Dim postAtom As Boolean

		Dim i As Integer
		Dim r As RectangleF
		Dim rList() As RectangleF = mx.charLayouts
		Dim s As String = mx.InputString
		Dim len As Integer = s.Length

		i = index
		' At or past the end the caret goes after the last character, or after the last visible
		' one when the end is hidden.
		If i >= len Then
			i = len - 1
			postAtom = True
			If mx.charHidden(i) AndAlso i > 0 Then
				Do While i >= 0
					If Not mx.charHidden(i) Then Exit Do
					i -= 1
				Loop
				If i < 0 Then i = index
			End If
		ElseIf mx.charHidden(i) AndAlso i > 0 Then
			i -= 1
			Do
				If s.Chars(i) = "/"c AndAlso i < index - 1 Then
					i = index + 1
					Do Until i >= len OrElse Not mx.charHidden(i)
						i += 1
					Loop
					Exit Do
				ElseIf Not mx.charHidden(i) Then
					postAtom = True
					Exit Do
				End If
				i -= 1
			Loop While i >= 0
			If i = -1 OrElse i = len Then i = index
		ElseIf i > 0 Then
			Select Case Atom.GetAtomType(s.Chars(i))
				Case AtomTypeEnum.Operator, AtomTypeEnum.LeftParen, AtomTypeEnum.RightParen, _
						AtomTypeEnum.LeftBracket, AtomTypeEnum.RightBracket, AtomTypeEnum.LeftBracketCurly
					i -= 1
					Do
						Select Case Atom.GetAtomType(s.Chars(i))
							Case AtomTypeEnum.Operator, AtomTypeEnum.LeftParen, AtomTypeEnum.RightParen, _
									AtomTypeEnum.LeftBracket, AtomTypeEnum.RightBracket, AtomTypeEnum.LeftBracketCurly
								i = index
								Exit Do
							Case Else
								If Not mx.charHidden(i) Then
									postAtom = True
									Exit Do
								End If
						End Select
						i -= 1
					Loop While i >= 0
					If i < 0 Then i = index
			End Select
		End If

		r = rList(i)
		If postAtom Then
			pBot.X = r.Right
			pTop.X = r.Right
		Else
			pBot.X = r.Left
			pTop.X = r.Left
		End If
		pBot.Y = r.Bottom
		pTop.Y = r.Top
	End Sub

	''' <summary>
	''' Sizes the end-of-text caret from HintNextChar, the modifiers the next typed character would
	''' receive.
	''' </summary>
	Private Shared Sub GetCursorLineLastChar(ByVal t As TextRenderer, _
			ByRef pBot As PointF, ByRef pTop As PointF)
		Dim ht As Single
		Dim rts As CharModifierEnum = t.lHintNextChar

		Dim ln As Line = t.lastLine
		Dim r As RectangleF = ln.LayoutAreaChars(ln.LayoutAreaChars.Length - 1)
		pBot.X = r.Right
		pTop.X = r.Right
		' When the next character would have the same sub- and superscript state as the last one,
		' the caret takes the last character's box. Otherwise it takes the upper half of the line
		' for a superscript, the lower half for a subscript, or the full line.
		If (rts And CharModifierEnum.SuperScript) = (t.charModifiers(t.lTextLength - 1) And _
				CharModifierEnum.SuperScript) AndAlso (rts And CharModifierEnum.SubScript) = _
				(t.charModifiers(t.lTextLength - 1) And CharModifierEnum.SubScript) Then
			pTop.Y = r.Top
			pBot.Y = r.Bottom
			ht = r.Height
		ElseIf rts And CharModifierEnum.SuperScript Then
			ht = CSng(0.5 * ln.LayoutArea.Height)
			pBot.Y = ln.LayoutArea.Top + ht
			pTop.Y = ln.LayoutArea.Top
		ElseIf rts And CharModifierEnum.SubScript Then
			ht = CSng(0.5 * ln.LayoutArea.Height)
			pBot.Y = ln.LayoutArea.Bottom
			pTop.Y = ln.LayoutArea.Bottom - ht
		Else
			ht = ln.LayoutArea.Height
			pTop.Y = ln.LayoutArea.Top
			pBot.Y = ln.LayoutArea.Bottom
		End If
		If rts And CharModifierEnum.Italic Then
			pTop.X += CSng(ht * 0.08)
			pBot.X -= CSng(ht * 0.08)
		End If
	End Sub

	''' <summary>
	''' Only steps one position left or right and clamps the result to 0..length.
	''' </summary>
	Public Shared Function GetFirstPrintableChar(ByVal t As TextRenderer, _
			ByVal seedIndex As Integer, ByVal onLeft As Boolean) As Integer
		If seedIndex > t.lTextLength Then Throw New Exception("seedIndex must be less than or equal to " + _
				"text length.")
		Dim i As Integer
		If onLeft Then
			i = seedIndex - 1
			Return Math.Max(i, 0)
		End If
		i = seedIndex + 1
		Return Math.Min(i, t.lTextLength)
	End Function

	''' <summary>
	''' Builds the style from the modifiers combined with the base font's own style, and switches
	''' Greek text to the symbol family without italic. Size is scaled by 0.7 for scripts,
	''' numerators and denominators, and by 0.7 × 0.85 = 0.595 for a script inside a fraction part,
	''' so base 10 gives 7 or 5.95. FontManager supplies the font.
	''' </summary>
	Private Shared Function GetFont(ByVal t As TextRenderer, ByRef m As CharModifierEnum, _
			ByRef baseFont As Font) As Font

		Dim fam As FontFamily
		Dim OK As Boolean
		Dim style As FontStyle = FontStyle.Regular
		Dim unt As GraphicsUnit = baseFont.Unit

		If m And CharModifierEnum.Bold OrElse baseFont.Style And FontStyle.Bold Then
			style += FontStyle.Bold
		End If
		If m And CharModifierEnum.Italic OrElse baseFont.Style And FontStyle.Italic Then
			style += FontStyle.Italic
		End If
		If m And CharModifierEnum.Strikeout OrElse baseFont.Style And FontStyle.Strikeout Then
			style += FontStyle.Strikeout
		End If
		If m And CharModifierEnum.Underline OrElse baseFont.Style And FontStyle.Underline Then
			style += FontStyle.Underline
		End If

		If m And CharModifierEnum.Greek Then
			fam = FontFamilySymbol
			If style And FontStyle.Italic Then style = style Xor FontStyle.Italic
		Else
			fam = baseFont.FontFamily
		End If

		Dim fs As Single = baseFont.Size

		If m And CharModifierEnum.Numerator OrElse _
				m And CharModifierEnum.Denominator Then
			If m And CharModifierEnum.SuperScript OrElse m And CharModifierEnum.SubScript Then
				fs = CSng(fs * (0.85 * subscriptSizeFactor))
			Else
				fs *= subscriptSizeFactor
			End If
		ElseIf m And CharModifierEnum.SuperScript OrElse m And CharModifierEnum.SubScript Then
			fs *= subscriptSizeFactor
		End If

		Return FontManager.GetFont(fam, fs, style, unt, CType(1, Byte), OK)
	End Function

	''' <summary>
	''' Picks the same font as the overload above and also passes g, so FontManager fills fm with
	''' that font's metrics, which SplitIntoLines measures with.
	''' </summary>
	Private Shared Function GetFont(ByVal t As TextRenderer, ByRef m As CharModifierEnum, _
			ByRef baseFont As Font, ByVal g As Graphics, ByRef fm As FontManager.FontMetrics) As Font

		Dim fam As FontFamily
		Dim OK As Boolean
		Dim style As FontStyle = FontStyle.Regular
		Dim unt As GraphicsUnit = baseFont.Unit

		If m And CharModifierEnum.Bold OrElse baseFont.Style And FontStyle.Bold Then
			style += FontStyle.Bold
		End If
		If m And CharModifierEnum.Italic OrElse baseFont.Style And FontStyle.Italic Then
			style += FontStyle.Italic
		End If
		If m And CharModifierEnum.Strikeout OrElse baseFont.Style And FontStyle.Strikeout Then
			style += FontStyle.Strikeout
		End If
		If m And CharModifierEnum.Underline OrElse baseFont.Style And FontStyle.Underline Then
			style += FontStyle.Underline
		End If

		If m And CharModifierEnum.Greek Then
			fam = FontFamilySymbol
			If style And FontStyle.Italic Then style = style Xor FontStyle.Italic
		Else
			fam = baseFont.FontFamily
		End If

		Dim fs As Single = baseFont.Size

		If m And CharModifierEnum.Numerator OrElse _
				m And CharModifierEnum.Denominator Then
			If m And CharModifierEnum.SuperScript OrElse m And CharModifierEnum.SubScript Then
				fs = CSng(fs * (0.85 * subscriptSizeFactor))
			Else
				fs *= subscriptSizeFactor
			End If
		ElseIf m And CharModifierEnum.SuperScript OrElse m And CharModifierEnum.SubScript Then
			fs *= subscriptSizeFactor
		End If

		Return FontManager.GetFont(fam, fs, style, unt, g, fm, CType(1, Byte), OK)
	End Function

	''' <summary>
	''' Scale from design units to the font's size: size in points × 4/3 (points to pixels at 96 per
	''' inch), divided by the em height. Only pixel and point fonts are accepted; other units throw.
	''' </summary>
	Private Shared Function GetHeightConversion(ByVal f As Font) As Single
		If f.Unit = GraphicsUnit.Pixel Then
			Return CSng(f.SizeInPoints * (4 / 3) / f.FontFamily.GetEmHeight(f.Style))
		ElseIf f.Unit = GraphicsUnit.Point Then '1 pt = 1 point = 1/72 inch
			Return CSng(f.SizeInPoints * (4 / 3) / f.FontFamily.GetEmHeight(f.Style))
		Else
			Throw New Exception()
		End If
	End Function

	Public Shared Function GetHiddenChars(ByVal t As TextRenderer, ByVal seedIndex As Integer, _
			ByVal anchor As PointF, ByRef retText As String, ByRef layoutBox As RectangleF) As Boolean

		Dim i, n1 As Integer
		Dim c As Char
		Dim h, x As Single
		Dim r As RectangleF
		Dim rightwardFlg As Boolean

		' Collects the run of hidden characters around seedIndex, or around the character just
		' before it when the caret sits right after hidden text. It returns their text and a box
		' anchored at anchor that spans them, and gives False when neither position is hidden.
		If Not IsHiddenChar(t, seedIndex) Then
			If seedIndex = 0 Then Return False
			If IsHiddenChar(t, seedIndex - 1) Then
				seedIndex -= 1
				rightwardFlg = True
			Else
				Return False
			End If
		End If
		n1 = seedIndex
		retText = t.lText.Chars(n1)
		layoutBox = GetLayoutAreaAtCharIndex(t, n1)
		' When seeded from the character before the caret, the box grows leftward from anchor;
		' otherwise it starts at anchor.
		If rightwardFlg Then
			layoutBox.Location = anchor
			layoutBox.X -= layoutBox.Width
		Else
			layoutBox.Location = anchor
		End If
		' Extends left over adjacent hidden characters, stopping at a line feed or at a '/' not
		' next to the seed, and prepends them to retText. The next loop does the same to the
		' right.
		For i = n1 - 1 To 0 Step -1
			If Not IsHiddenChar(t, i) Then Exit For
			c = t.lText.Chars(i)
			If CStr(c) = ControlChars.Lf OrElse (c = "/"c AndAlso i < n1 - 1) Then Exit For
			r = GetLayoutAreaAtCharIndex(t, i)
			layoutBox.X -= r.Width
			x = Math.Min(r.Y, layoutBox.Y)
			h = Math.Max(r.Bottom, layoutBox.Bottom) - x
			layoutBox.Y = x
			layoutBox.Width += r.Width
			layoutBox.Height = h
			retText = c + retText
		Next i
		For i = n1 + 1 To t.lTextLength - 1
			If Not IsHiddenChar(t, i) Then Exit For
			c = t.lText.Chars(i)
			If CStr(c) = ControlChars.Lf OrElse (c = "/"c AndAlso i > n1 + 1) Then Exit For
			r = GetLayoutAreaAtCharIndex(t, i)
			x = Math.Min(r.Y, layoutBox.Y)
			h = Math.Max(r.Bottom, layoutBox.Bottom) - x
			layoutBox.Y = x
			layoutBox.Width += r.Width
			layoutBox.Height = h
			retText &= c
		Next i
		Return True
	End Function

	Public Shared Function GetLayoutAreaAtCharIndex(ByVal t As TextRenderer, ByVal index As Integer) _
			As RectangleF
		Dim rt As CharModifierEnum

		' Rectangle for one index from the saved layout. A negative index gives an empty
		' rectangle, and indices past the text give a box after the last character.
		If Not t.lIsLayoutSaved Then Throw New Exception("This method is only valid if the IsLayoutSaved " + _
				"property is True.")
		If index < 0 Then Return Nothing
		If t.lText = "" Then
			Return New RectangleF(t.lLayoutArea.X + t.HalfPad.X, _
					t.lLayoutArea.Y + t.s0.Height + t.HalfPad.Y, t.s0.Width, t.s0.Height)
		End If
		If t.lRenderMode = RenderModeEnum.AsMathExpression Then
			Dim r As RectangleF() = t.lMathExpression.charLayouts
			If index >= r.Length Then Return r(r.Length - 1)
			Return r(index)
		End If
		If index >= t.lTextLength Then
			'end-of-text, newline
			Dim h As Single
			' After a trailing line feed the box starts the next line at the left, just below the
			' last text line, and is half as wide as it is tall. A pending superscript or
			' subscript makes it a half-height box in the upper or lower half.
			If t.endsWithLf Then
				Dim ln1 As Line
				If t.lines.Count = 1 Then
					ln1 = t.lines.Item(0)
				Else
					ln1 = t.lines.Item(t.lines.Count - 2)
				End If
				rt = t.lHintNextChar
				GetLayoutAreaAtCharIndex.X = ln1.LayoutArea.X
				If rt And CharModifierEnum.SuperScript Then
					h = 0.5 * t.s0.Height
					GetLayoutAreaAtCharIndex.Height = h
					GetLayoutAreaAtCharIndex.Y = ln1.LayoutArea.Bottom
				ElseIf rt And CharModifierEnum.SubScript Then
					h = 0.5 * t.s0.Height
					GetLayoutAreaAtCharIndex.Height = h
					GetLayoutAreaAtCharIndex.Y = ln1.LayoutArea.Bottom + t.s0.Height - h
				Else
					h = t.s0.Height
					GetLayoutAreaAtCharIndex.Height = h
					GetLayoutAreaAtCharIndex.Y = ln1.LayoutArea.Bottom
				End If
				GetLayoutAreaAtCharIndex.Width = h / 2
			Else
				Dim ln As Line = t.lastLine
				GetLayoutAreaAtCharIndex = ln.LayoutAreaChars(ln.LayoutAreaChars.Length - 1)
				GetLayoutAreaAtCharIndex.X += GetLayoutAreaAtCharIndex.Width
			End If
			Return GetLayoutAreaAtCharIndex
		End If
		For Each ln As Line In t.lines
			If Not (ln.Index0 <= index AndAlso index <= ln.Index1) Then Continue For
			Return ln.LayoutAreaChars(index - ln.Index0)
		Next ln
	End Function

	Public Shared Function GetListNumberingHint(ByVal t As TextRenderer, ByVal index As Integer, _
			ByVal ch As Char) As String
		Dim s0 As String
		Dim i As Integer
		Dim ln As Line = Nothing
		Dim lstNum As ListNumbering

		' Suggests what to insert for a typed line feed or tab so list items continue. Anything
		' else, math modes and empty text return the character itself.
		If t.lText = "" OrElse t.lRenderMode = RenderModeEnum.AsMathExpression OrElse _
				t.lRenderMode = RenderModeEnum.AsMathExpressionPlain OrElse _
				index > t.lTextLength Then Return ch
		Select Case ch
			Case ControlChars.Lf 
				' A line feed typed on a list line, or on the wrapped continuation of one, returns
				' the line feed, the marker repeated indentLevel + 1 times and the item's '.' or
				' ')' suffix. Example: on "##. text" it returns a line feed followed by "##.".
				If index = t.lTextLength Then
					ln = t.lastLine
				Else
					For Each ln In t.lines
						If (ln.Index0 <= index AndAlso index <= ln.Index1) Then Exit For
					Next ln
				End If
				If Not ln.ListNumbering Is Nothing Then
					lstNum = ln.ListNumbering
				ElseIf Not ln.ListNumberingCont Is Nothing Then
					lstNum = ln.ListNumberingCont
				Else
					Return ch
				End If
				ln = lstNum.Line
				Dim lsNum As String = ch
				Select Case lstNum.numberingType
					Case ListNumberingTypeEnum.Bullet : s0 = "*"
					Case ListNumberingTypeEnum.Letter : s0 = "@"
					Case ListNumberingTypeEnum.Number : s0 = "#"
					Case Else : Return ch
				End Select
				' PadLeft with the marker character turns one marker into indentLevel + 1 of them.
				lsNum += s0.PadLeft(lstNum.indentLevel + 1, CChar(s0))
				i = ln.Index0 + lstNum.indentLevel + 1
				If i <= ln.Index1 Then
					Select Case t.lText.Chars(i)
						Case "."c, ")"c : lsNum += t.lText.Chars(i)
					End Select
				End If
				Return lsNum

			' A tab typed right after an item's markers becomes one more marker, which deepens the
			' item's indent.
			Case ControlChars.Tab
				If index = t.lTextLength Then
					ln = t.lastLine
				Else
					For Each ln In t.lines
						If (ln.Index0 <= index AndAlso index <= ln.Index1) Then Exit For
					Next ln
				End If
				If ln.ListNumbering Is Nothing Then Return ch
				If index - ln.Index0 - 1 <> ln.ListNumbering.indentLevel Then Return ch
				Select Case ln.ListNumbering.numberingType
					Case ListNumberingTypeEnum.Bullet : Return "*"
					Case ListNumberingTypeEnum.Letter : Return "@"
					Case ListNumberingTypeEnum.Number : Return "#"
					Case Else : Return ch
				End Select
			Case Else : Return ch
		End Select
	End Function

	''' <summary>
	''' Returns the word around seedIndex as a range; a boundary character is a one-character word
	''' of its own. A seed on a digit or '.' keeps '.' inside the word, so "3.14" is taken whole.
	''' </summary>
	Public Shared Function GetWholeWord(ByVal t As TextRenderer, ByVal seedIndex As Integer) As CharacterRange
		Dim startIndx, stopIndx As Integer
		Dim i As Integer
		Dim hintNumber As Boolean

		If seedIndex > t.lTextLength Then Throw New Exception("seedIndex must be less than text length.")
		If t.lText = "" Then Return New CharacterRange(0, 0)
		' A seed at the end of the text selects the word of the last character.
		If seedIndex = t.lTextLength Then seedIndex -= 1

		hintNumber = numberChars.Contains(t.lText.Chars(seedIndex))

		If IsWordBoundary(t, seedIndex, hintNumber) Then Return New CharacterRange(seedIndex, 1)

		If seedIndex = 0 Then
			startIndx = 0
		Else
			i = seedIndex - 1
			Do Until i < 0
				If IsWordBoundary(t, i, hintNumber) Then
					i += 1
					Exit Do
				End If
				i -= 1
			Loop
			startIndx = Math.Max(i, 0)
		End If

		i = seedIndex + 1
		Do Until i >= t.lTextLength
			If IsWordBoundary(t, i, hintNumber) Then
				i -= 1
				Exit Do
			End If
			i += 1
		Loop
		stopIndx = i
		Return New CharacterRange(startIndx, stopIndx - startIndx + 1)
	End Function

	''' <summary>
	''' Widens the range seedIndex0..seedIndex1 out to word boundaries on both sides. Here '.'
	''' always counts as a boundary.
	''' </summary>
	Public Shared Function GetWholeWords(t As TextRenderer, seedIndex0 As Integer, seedIndex1 As Integer) As CharacterRange
		Dim i As Integer
		Dim startIndx, stopIndx As Integer

		If t.lText = "" Then Return New CharacterRange(0, 0)
		If seedIndex1 = t.lTextLength Then seedIndex1 -= 1

		If seedIndex0 = 0 Then
			startIndx = 0
		Else
			i = seedIndex0 - 1
			Do Until i < 0
				If IsWordBoundary(t, i, False) Then
					i += 1
					Exit Do
				End If
				i -= 1
			Loop
			startIndx = Math.Max(i, 0)
		End If

		i = seedIndex1 + 1
		Do Until i >= t.lTextLength
			If IsWordBoundary(t, i, False) Then
				i -= 1
				Exit Do
			End If
			i += 1
		Loop
		stopIndx = i
		Return New CharacterRange(startIndx, stopIndx - startIndx + 1)

	End Function

	Public Shared Function GetWordStart(ByVal t As TextRenderer, ByVal seedIndex As Integer, _
			ByVal onLeft As Boolean) As Integer
		Dim i As Integer
		Dim resultHasTransitioned As Boolean
		Dim hintNumber As Boolean

		If seedIndex < 0 Then
			If t.lTextLength > 0 Then
				hintNumber = numberChars.Contains(t.lText.Chars(0))
			End If
		ElseIf seedIndex >= t.lTextLength Then
			If t.lTextLength > 0 Then
				hintNumber = numberChars.Contains(t.lText.Chars(t.lTextLength - 1))
			End If
		Else
			hintNumber = numberChars.Contains(t.lText.Chars(seedIndex))
		End If

		' In math mode a word stops at a boundary, just after one, or after "//".
		If t.lRenderMode = RenderModeEnum.AsMathExpression Then
			If onLeft Then
				If seedIndex = 0 Then Return 0
				' When the loop runs out, i is left one below its lower bound, at 0, which is
				' returned.
				For i = seedIndex - 1 To 1 Step -1
					If IsWordBoundary(t, i, hintNumber) Then Exit For
					If IsWordBoundary(t, i - 1, hintNumber) Then Exit For
					If i >= 2 AndAlso t.lText.Substring(i - 2, 2) = "//" Then Exit For
				Next i
				Return i
			Else
				If seedIndex >= t.lTextLength Then Return t.lTextLength
				For i = seedIndex + 1 To t.lTextLength - 1
					If IsWordBoundary(t, i, hintNumber) Then Exit For
					If IsWordBoundary(t, i - 1, hintNumber) Then Exit For
					If i >= 2 AndAlso t.lText.Substring(i - 2, 2) = "//" Then Exit For
				Next i
				Return i
			End If
		Else
			Dim senseFlg As Boolean
			' Leftward scan: starting as if on a boundary, the first change of class enters a word
			' and the second passes its start, so i + 1 is returned. Example: "ab cd" from 4
			' changes at 'c' (3) and at the space (2), giving 3. Running out leaves i at 0.
			If onLeft Then
				If seedIndex = 0 Then Return 0
				senseFlg = True
				For i = seedIndex - 1 To 1 Step -1 
					If senseFlg <> IsWordBoundary(t, i, hintNumber) Then
						If resultHasTransitioned Then
							i += 1
							Exit For
						Else
							senseFlg = Not senseFlg
							resultHasTransitioned = True
						End If
					End If
				Next i
			Else
				If seedIndex >= t.lTextLength Then Return t.lTextLength
				' Rightward scan: the first change of class ends the current word or gap, and the
				' second marks the next word's start. Example: "ab cd" from 0 changes at the space
				' (2) and again at 'c', giving 3. Running out leaves i at the text length.
				senseFlg = IsWordBoundary(t, seedIndex, hintNumber)
				For i = seedIndex + 1 To t.lTextLength - 1
					If senseFlg <> IsWordBoundary(t, i, hintNumber) Then
						If resultHasTransitioned Then Exit For
						senseFlg = Not senseFlg
						resultHasTransitioned = True
					End If
				Next i
			End If
		End If
		Return i
	End Function

	''' <summary>
	''' Cell ascent plus descent at the font's size, the base line height used throughout layout.
	''' </summary>
	Public Shared Function GetMeasuredHeight(ByVal f As Font) As Single
		Dim ff As FontFamily = f.FontFamily
		Return (ff.GetCellAscent(f.Style) + ff.GetCellDescent(f.Style)) * _
				GetHeightConversion(f)
	End Function

	''' <summary>
	''' Measured height of characters without the font's default interline spacing (for 
	''' a single line). Only cap letters plus descenders are taken into account.
	''' </summary>
	Public Shared Function GetTightHeight(ByVal f As Font, ByVal g As Graphics) As Single
		Dim ff As FontFamily = f.FontFamily
		' Example: a measured height of 20 gives 15.
		Return TextRenderer.GetMeasuredHeight(f) * 3 / 4
	End Function

	''' <summary>
	''' Puts the renderer back in the None state, so the layout must be redone and the rectangles
	''' recorded again. Calling it while already None does nothing.
	''' </summary>
	Public Shared Sub InvalidateLayout(ByVal t As TextRenderer)
		If t.layoutState = LayoutStateEnum.None Then Exit Sub
		t.layoutState = LayoutStateEnum.None
		t.lIsLayoutSaved = False
		If t.lRenderMode = RenderModeEnum.AsMathExpression OrElse _
				t.lRenderMode = RenderModeEnum.AsMathExpressionPlain Then _
				MathExpression.InvalidateLayout(t.MathExpression)
		If Not t.changeQueue Is Nothing Then t.changeQueue = Nothing
	End Sub

	Public Shared Function IsBackTab(ByVal t As TextRenderer, ByVal index As Integer) As Boolean
		' True when index lies right after the markers of a bullet, letter or number item. The
		' markers fill Index0 to Index0 + indentLevel, so that position is Index0 + indentLevel +
		' 1.
		If t.lText = "" OrElse t.lRenderMode = RenderModeEnum.AsMathExpression OrElse _
				t.lRenderMode = RenderModeEnum.AsMathExpressionPlain OrElse _
				index > t.lTextLength Then Return False
		Dim ln As Line = Nothing
		If index = t.lTextLength Then
			ln = t.lastLine
		Else
			For Each ln In t.lines
				If ln.Index0 <= index AndAlso index <= ln.Index1 Then Exit For
			Next ln
		End If
		If ln.ListNumbering Is Nothing Then Return False
		If index - ln.Index0 - 1 <> ln.ListNumbering.indentLevel Then Return False
		Select Case ln.ListNumbering.numberingType
			Case ListNumberingTypeEnum.Bullet : Return True
			Case ListNumberingTypeEnum.Letter : Return True
			Case ListNumberingTypeEnum.Number : Return True
			Case Else : Return False
		End Select
	End Function

	Public Shared Function IsHiddenChar(ByVal t As TextRenderer, ByVal index As Integer) As Boolean
		' Outside math mode, only characters whose modifiers are exactly NoPrint count as hidden.
		' Markup written while a style is active carries that style as well and does not count.
		If t.lRenderMode = RenderModeEnum.AsMathExpression Then
			If index >= t.lMathExpression.charHidden.Length OrElse Not t.lMathExpression.charHidden(index) Then 
				Return False
			Else
				Return True
			End If
		Else
			If index >= t.charModifiers.Length OrElse t.charModifiers(index) <> CharModifierEnum.NoPrint Then
				Return False
			Else
				Return True
			End If
		End If
	end Function

	Public Shared Function IsWordBoundary(ByVal t As TextRenderer, ByVal i As Integer, _
			ByVal hintNumber As Boolean) As Boolean
		' Hidden characters are never boundaries outside math mode, and '.' is a boundary unless
		' the word is numeric.
		If t.RenderMode <> RenderModeEnum.AsMathExpression AndAlso _
				IsHiddenChar(t, i) Then Return False
		If Not hintNumber AndAlso  t.lText.Chars(i) = "."c Then Return True
		Return wholeWordBoundaries.Contains(t.lText.Chars(i))
	End Function

#Region "Layout methods"
	Public Shared Function Layout(ByVal t As TextRenderer, ByVal g As Graphics) As SizeF
		' The shorter overloads fill the missing arguments from the renderer's current settings.
		Return Layout(t, g, t.BaseFont, t.LayoutWidth, t.Alignment, t.AddMarginX, t.AddMarginY)
	End Function

	Public Shared Function Layout(ByVal t As TextRenderer, ByVal g As Graphics, ByVal baseFont As Font) As SizeF
		Return Layout(t, g, baseFont, t.LayoutWidth, t.Alignment, t.AddMarginX, t.AddMarginY)
	End Function

	Public Shared Function Layout(ByVal t As TextRenderer, ByVal g As Graphics, ByVal baseFont As Font, _
			ByVal layoutWidth As Single) As SizeF
		Return Layout(t, g, baseFont, layoutWidth, t.Alignment, t.AddMarginX, t.AddMarginY)
	End Function

	Public Shared Function Layout(ByVal t As TextRenderer, ByVal g As Graphics, ByVal baseFont As Font, _
			ByVal layoutWidth As Single, ByVal alignment As Alignment) As SizeF
		Return Layout(t, g, baseFont, layoutWidth, alignment, t.AddMarginX, t.AddMarginY)
	End Function

	''' <summary>
	''' Sets the arguments (each invalidates only on a change) and, unless the layout is still
	''' complete, lays the text out: markup is parsed, nested expressions are laid out, and the
	''' text is split into lines no wider than layoutWidth less the margins (0: no limit). A math
	''' expression is laid out as a whole. The margin on each side asked for is marginFactor times
	''' the font height. Returns the size of the text without the margins; LayoutSizeWithMargin
	''' adds them.
	''' </summary>
	Public Shared Function Layout(ByVal t As TextRenderer, ByVal g As Graphics, ByVal baseFont As Font, _
			ByVal layoutWidth As Single, ByVal alignment As Alignment, ByVal addMarginX As Boolean, _
			ByVal addMarginY As Boolean) As SizeF
		' Setting these through the properties invalidates only on a change, so a repeated call
		' with the same arguments returns the stored size at once.
		t.BaseFont = baseFont
		t.LayoutWidth = layoutWidth
		t.Alignment = alignment
		t.AddMarginX = addMarginX
		t.AddMarginY = addMarginY
		If t.layoutState = LayoutStateEnum.Complete Then Return t.lLayoutSize

		t.graphicsProps = New GraphicsProperties(g)
		Dim h As Single = GetMeasuredHeight(baseFont)
		' Example: measured height 20 gives s0 of 10 × 20, a margin of 5 on each padded side and,
		' with LineSpacingFactor 0.5, 10 between lines.
		t.s0 = New SizeF(h / 2, h)
		t.lineSpacing = t.lLineSpacingFactor * h
		t.lHalfPad = New PointF(If(addMarginX, marginFactor * h, 0), If(addMarginY, marginFactor * h, 0))

		If t.lRenderMode = RenderModeEnum.AsMathExpression Then
			t.lMathExpression.SetFont(baseFont.FontFamily, baseFont.Size)
			t.lMathExpression.Layout(g)
			t.lLayoutSize = t.lMathExpression.Size
		Else
			Dim i0, i1 As Integer
			' A full parse discards any previous nested expressions and builds fresh ones from the
			' text.
			ParseSpecialChars(t, Nothing, i0, i1)
			If Not t.mathExpressionsNested Is Nothing Then
				For Each mx As MathExpression In t.mathExpressionsNested.Values
					' Nested expressions are evaluated when they request a value, then laid out in
					' the base font so SplitIntoLines can read their widths.
					If mx.ExpressionDescriptor And MathExpressionDescriptorEnum.RequestForValue Then mx.Evaluate()
					mx.SetFont(baseFont.FontFamily, baseFont.Size)
					mx.Layout(g)
				Next mx
			End If
			SplitIntoLines(t, g, Nothing, i0, i1)
			t.lLayoutSize = SizeF.Empty
			For Each ln As Line In t.lines
				t.lLayoutSize.Width = Math.Max(t.lLayoutSize.Width, ln.Width)
				t.lLayoutSize.Height += ln.Height
			Next ln
			' Total height is the sum of the line heights plus lineSpacing between each pair of
			' lines.
			If t.lines.Count > 1 Then t.lLayoutSize.Height += (t.lines.Count - 1) * t.lineSpacing
		End If

		t.lLayoutSizeWithMargin = New SizeF(t.lLayoutSize.Width + 2 * t.lHalfPad.X, _
				t.lLayoutSize.Height + 2 * t.lHalfPad.Y)
		t.layoutState = LayoutStateEnum.Complete
		Return t.lLayoutSize
	End Function

	''' <summary>
	''' The area of each line inside layoutRectangle, placed by the alignment as Draw places it.
	''' </summary>
	Public Shared Function GetLineAreas(ByVal t As TextRenderer, ByVal g As Graphics, _
			ByVal layoutRectangle As RectangleF) As RectangleF()
		' Lays out first if needed. Math mode yields a single area of the whole expression size.
		If t.layoutState <> LayoutStateEnum.Complete Then Layout(t, g)
		Dim sizes As New List(Of SizeF)
		If t.lRenderMode = RenderModeEnum.AsMathExpression Then
			sizes.Add(t.lLayoutSize, False)
		Else
			For Each ln As Line In t.lines
				sizes.Add(New SizeF(ln.Width, ln.Height), False)
			Next ln
		End If
		Dim areas(sizes.Count - 1) As RectangleF
		Dim y As Single = layoutRectangle.Top + t.lHalfPad.Y
		Select Case t.lAlignment.V
			Case VerticalAlignmentEnum.Center : y = (layoutRectangle.Bottom + layoutRectangle.Top - t.lLayoutSize.Height) / 2
			Case VerticalAlignmentEnum.Bottom : y = layoutRectangle.Bottom - t.lLayoutSize.Height - t.lHalfPad.Y
		End Select
		For i As Integer = 0 To sizes.Count - 1
			Dim x As Single = layoutRectangle.Left + t.lHalfPad.X
			Select Case t.lAlignment.H
				Case HorizontalAlignmentEnum.Center : x = layoutRectangle.Left + (layoutRectangle.Width - sizes(i).Width) / 2
				Case HorizontalAlignmentEnum.Right : x = layoutRectangle.Right - sizes(i).Width - t.lHalfPad.X
			End Select
			areas(i) = New RectangleF(New PointF(x, y), sizes(i))
			y += sizes(i).Height + t.lineSpacing
		Next i
		Return areas
	End Function

	''' <summary>
	''' Incremental relayout for one change. Only the affected range is re-parsed, only nested
	''' expressions keyed inside it are laid out again, and SplitIntoLines reuses the lines around
	''' it. It relies on charModifiers, charSizes and lines left by the previous layout.
	''' </summary>
	Private Shared Sub LayoutPartial(ByVal t As TextRenderer, ByVal g As Graphics, _
			ByVal args As TextChangeEventArgs)
		Dim i0, i1 As Integer
		ParseSpecialChars(t, args, i0, i1)
		If Not t.mathExpressionsNested Is Nothing Then
			Dim mx As MathExpression
			For n As Integer = i0 To i1
				If t.mathExpressionsNested.ContainsKey(n) Then
					mx = t.mathExpressionsNested(n)
					If mx.ExpressionDescriptor And MathExpressionDescriptorEnum.RequestForValue Then mx.Evaluate()
					mx.SetFont(t.BaseFont.FontFamily, t.BaseFont.Size)
					mx.Layout(g)
				End If
			Next n
		End If
		SplitIntoLines(t, g, args, i0, i1)
	End Sub
#End Region

	''' <summary>
	''' Copies text, settings, modifiers and line records from source into dest. dest gets its own
	''' nested expressions (same input strings, its own expression system) and its own top-level
	''' expression fed with the text. dest ends invalidated, so its next layout is a full one.
	''' </summary>
	Public Shared Sub Match(ByVal source As TextRenderer, ByVal dest As TextRenderer)
		If source.charModifiers Is Nothing Then
			dest.charModifiers = Nothing
		Else
			dest.charModifiers = CType(source.charModifiers.Clone(), CharModifierEnum())
		End If

		dest.lines.Clear()
		dest.lAddMarginX = source.lAddMarginX
		dest.lAddMarginY = source.lAddMarginY
		dest.lAlignment = source.lAlignment
		dest.lBaseFont = source.lBaseFont
		dest.endsWithLf = source.endsWithLf
		dest.fonts = source.fonts.Clone()
		dest.graphicsProps = source.graphicsProps
		dest.lHalfPad = source.lHalfPad
		dest.layoutState = source.layoutState

		If dest.layoutState = LayoutStateEnum.Partial Then
			If dest.changeQueue Is Nothing Then
				dest.changeQueue = New Queue(Of TextChangeEventArgs)
			Else
				dest.changeQueue.Clear()
			End If
			' Queued changes are cloned so the two renderers do not share change objects.
			For Each args As TextChangeEventArgs In source.changeQueue
				dest.changeQueue.Enqueue(args.Clone())
			Next args
		Else
			dest.changeQueue = Nothing
		End If

		dest.lLayoutWidth = source.lLayoutWidth
		dest.lLayoutSize = source.lLayoutSize

		For Each ln As Line In source.lines
			dest.lines.Add(ln.Clone(), False)
		Next ln

		dest.lineSpacing = source.lineSpacing
		dest.lLineSpacingFactor = source.lLineSpacingFactor

		dest.s0 = source.s0
		dest.s1 = source.s1

		dest.lText = source.lText
		dest.lTextLength = source.lTextLength
		dest.pen.Width = source.pen.Width
		dest.highlighter.Color = source.highlighter.Color
		dest.lRenderMode = source.lRenderMode
		dest.lSaveLayout = source.lSaveLayout

		If source.mathExpressionsNested Is Nothing Then
			If Not dest.mathExpressionsNested Is Nothing Then
				dest.mathExpressionsNested.Clear()
				dest.mathExpressionsNested = Nothing
				dest.expressionSystem.Clear()
				dest.expressionSystem = Nothing
			End If
		Else
			Dim mx As MathExpression
			If dest.mathExpressionsNested Is Nothing Then
				dest.mathExpressionsNested = new Dictionary(OF Integer, MathExpression)
				dest.expressionSystem = New ExpressionSystem
			Else
				dest.expressionSystem.Clear()
				dest.mathExpressionsNested.Clear()
			End If
			For Each kvp As KeyValuePair(Of Integer, MathExpression) In source.mathExpressionsNested
				mx = New MathExpression
				MathExpression.SetExpressionSystem(mx, dest.expressionSystem, ExpressionSystemMemberTypeEnum.Persistent)
				mx.InputString = kvp.Value.InputString
				dest.mathExpressionsNested.Add(kvp.Key, mx)
			Next kvp
		End If

		If dest.HasMathExpression Then
			Dim isNew As Boolean = dest.lMathExpression Is Nothing
			If isNew Then
				dest.lMathExpression = New MathExpression
				If dest.lSaveLayout Then dest.lMathExpression.SaveLayout = True
			End If
			' A new expression is left empty for empty text; an existing one always takes the text.
			If Not (isNew AndAlso dest.lText = "") Then
				dest.lMathExpression.InputString = dest.lText
				If dest.lMathExpression.ExpressionDescriptor And MathExpressionDescriptorEnum.RequestForValue Then
					If dest.lMathExpression.ExpressionSystem Is Nothing OrElse _
							dest.lMathExpression.ExpressionSystem.AutoEvaluate Then _
							dest.lMathExpression.Evaluate()
				End If
			End If
		Else
			If Not dest.lMathExpression Is Nothing Then
				dest.lMathExpression.InputString = ""
				dest.lMathExpression = Nothing
			End If
		End If
		TextRenderer.InvalidateLayout(dest)
	End Sub

	Public Sub New()
		' The shared format is made once: a typographic format that also measures trailing spaces,
		' so a space at the end of a measured string has width.
		If stringFormat Is Nothing Then
			stringFormat = CType(Drawing.StringFormat.GenericTypographic.Clone, Drawing.StringFormat)
			stringFormat.FormatFlags = stringFormat.FormatFlags Or _
					Drawing.StringFormatFlags.MeasureTrailingSpaces
		End If
	End Sub

	Private Shared Sub ParseSpecialChars(ByVal t As TextRenderer, _
			ByVal args As TextChangeEventArgs, ByRef i0 As Integer, ByRef i1 As Integer)
		'assign modifiers to chars (and lText) based on escape sequence, specials chars
		Dim ch, preChr As Char
		' Reads the markup and assigns modifiers: '\' plus a letter or a '\{...}' group toggles
		' styles, '\m' ... '\m' encloses a nested expression, '_', '^' and '~' script one
		' character, '`' escapes the next one, a marker at line start begins a list, '->' is an
		' arrow and '/' between digits makes a fraction. With args it re-parses only from the
		' change until results match the old ones, returning the touched range in i0..i1.
		Dim rts, preState, subState As CharModifierEnum
		Dim i As Integer
		Dim inFractionMark, inMX, pendEscChar, postEscape, isPartial As Boolean
		Dim mx As MathExpression

		' With markup ignored every character keeps modifier None. The array only needs its new
		' length, and for a change i0..i1 still names the touched range.
		If t.lRenderMode = RenderModeEnum.IgnoreSpecialChars OrElse _
				t.lRenderMode = RenderModeEnum.AsMathExpressionPlain Then
			If args Is Nothing Then
				t.charModifiers = New CharModifierEnum(t.lTextLength - 1) {}
			Else
				ResizeCharModArray(t, args)
				Select Case args.ChangeType
					Case TextChangeEventArgs.ChangeTypeEnum.Added
						i0 = args.CharsAdded.StartIndex
						i1 = args.CharsAdded.EndIndex
					Case TextChangeEventArgs.ChangeTypeEnum.Deleted
						i0 = args.CharsDeleted.StartIndex
						i1 = i0
					Case TextChangeEventArgs.ChangeTypeEnum.Replaced
						i0 = args.CharsAdded.StartIndex
						i1 = args.CharsAdded.EndIndex
				End Select
			End If
			t.lHintNextChar = CharModifierEnum.None
			Exit Sub
		End If

		Dim i2, mxEnd0, parenStart0 As Integer
		mxEnd0 = -1
		parenStart0 = -1

		' A full parse starts at 0 with a fresh array and drops all nested expressions.
		If args Is Nothing Then
			i0 = 0
			i1 = t.lTextLength - 1
			t.charModifiers = New CharModifierEnum(i1) {}
			If Not t.mathExpressionsNested Is Nothing Then 
				t.mathExpressionsNested.Clear()
				t.mathExpressionsNested = Nothing
				t.expressionSystem.Clear()
				t.expressionSystem = Nothing
			End If
		Else
			' A partial parse resizes the array in place and restarts from the state of the
			' character before the change.
			isPartial = True
			ResizeCharModArray(t, args)
			Select Case args.ChangeType
				Case TextChangeEventArgs.ChangeTypeEnum.Added
					i0 = args.CharsAdded.StartIndex
					i1 = args.CharsAdded.EndIndex
				Case TextChangeEventArgs.ChangeTypeEnum.Deleted
					i0 = args.CharsDeleted.StartIndex
					If i0 = t.lTextLength Then i0 -= 1
					i1 = i0
				Case TextChangeEventArgs.ChangeTypeEnum.Replaced
					i0 = args.CharsAdded.StartIndex
					i1 = args.CharsAdded.EndIndex
			End Select
			If i0 > 0 Then
				i2 = i0 - 1
				preState = t.charModifiers(i2)
				' A character scripted by a one-off prefix carries that script only for itself, so
				' the script is removed from the inherited state.
				If preState And CharModifierEnum.SingleChar Then
					i2 -= 1
					Select Case t.lText.Chars(i2)
						Case "~"c : subState = CharModifierEnum.Greek
						Case "_"c : subState = CharModifierEnum.SubScript
						Case "^"c : subState = CharModifierEnum.SuperScript
					End Select
					preState = preState - subState
				ElseIf t.lText.Chars(i2) = "\"c Then
				   	postEscape = True
				End If
				' A change inside a nested expression or a bracket group restarts the parse at its
				' start, so the whole construct is read again.
				If preState And CharModifierEnum.ExpressionNested Then
					i0 -= 1
					Do Until Not t.charModifiers(i0) And CharModifierEnum.ExpressionNested
						i0 -= 1
					Loop
					i0 += 1
					mxEnd0 = i0
				ElseIf preState And CharModifierEnum.InBrackets Then
					i0 -= 1
					Do Until i0 < 0 OrElse Not t.charModifiers(i0) And CharModifierEnum.InBrackets
						i0 -= 1
					Loop
					i0 += 1
					parenStart0 = i0
				ElseIf preState And CharModifierEnum.Denominator Then
					inFractionMark = True
				End If
				' (x Or R) Xor R clears the flags of R from x.
				preState = (preState Or CharModifierEnum.RemoveForParsePartial) Xor _
						CharModifierEnum.RemoveForParsePartial
			End If
			If i0 > 0 Then preChr = t.lText.Chars(i0 - 1)
		End If

		'Main character loop
		For i = i0 To t.lTextLength - 1
			ch = t.lText.Chars(i)
			' rts keeps each character's old modifier so the partial parse can stop once results
			' repeat.
			If isPartial AndAlso i < t.charModifiers.Length Then rts = t.charModifiers(i)

			If inMX Then
				' Inside a nested expression characters are only collected until '\m'. They then
				' all receive the running state, which includes ExpressionNested, and that flag is
				' dropped for the text that follows.
				If i < (t.lTextLength - 1) AndAlso ch = "\"c AndAlso  t.lText.Chars(i + 1) = "m"c _
						Then
					For i2 = mxEnd0 To i - 1
						t.charModifiers(i2) = preState
					Next i2
					preState = preState - CharModifierEnum.ExpressionNested
					t.charModifiers(i) = preState Or CharModifierEnum.NoPrint
					t.charModifiers(i + 1) = preState Or CharModifierEnum.NoPrint
					If t.mathExpressionsNested Is Nothing Then
						t.mathExpressionsNested = New Dictionary(Of Integer, MathExpression)
						t.expressionSystem = New ExpressionSystem
					End If
					' An expression already keyed at this start is kept. Otherwise a new one joins
					' the shared expression system, with the text between the markers as its
					' input.
					If Not t.mathExpressionsNested.ContainsKey(mxEnd0) Then
						mx = New MathExpression
						MathExpression.SetExpressionSystem(mx, t.expressionSystem, _
								ExpressionSystemMemberTypeEnum.Persistent)
						If t.lSaveLayout Then
							mx.SaveLayout = True
							mx.IsUserEditing = True
						End If
						mx.InputString = t.lText.Substring(mxEnd0, i - mxEnd0)
						t.mathExpressionsNested.Add(mxEnd0, mx)
					End If
					i += 1
					inMX = False
				End If
			ElseIf postEscape Then
				Select Case ch
					' '\{' opens a group of escape letters that '}' ends.
					Case "{"c
						parenStart0 = i
					Case "}"c
						' "\{}" with nothing inside prints as typed. Otherwise '\', '{' and the
						' letters are hidden and each known letter toggles its modifier in order,
						' while unknown letters print marked InBrackets.
						If parenStart0 < i - 1 Then
							t.charModifiers(parenStart0 - 1) = preState Or CharModifierEnum.NoPrint
							t.charModifiers(parenStart0) = preState Or CharModifierEnum.NoPrint
							For i2 = parenStart0 + 1 To i - 1
								ch = t.lText.Chars(i2)
								subState = GetCharModifier(ch)
								If subState = CharModifierEnum.Unknown Then
									t.charModifiers(i2) = preState Or CharModifierEnum.InBrackets
								Else
									t.charModifiers(i2) = preState Or CharModifierEnum.InBrackets Or CharModifierEnum.NoPrint
									If subState = CharModifierEnum.None Then
										preState = CharModifierEnum.None
									ElseIf preState And subState Then
										preState = preState - subState
									Else
										preState = preState + subState
									End If
								End If
							Next i2
							t.charModifiers(i) = preState Or CharModifierEnum.NoPrint
						Else
							t.charModifiers(i - 2) = preState
							t.charModifiers(i - 1) = preState
							t.charModifiers(i) = preState
						End If
						parenStart0 = -1
						postEscape = False
					Case Else
						' '\' plus one letter: a known letter hides both characters and toggles
						' the modifier ('n' clears all); an unknown one prints both. '\m' also
						' opens a nested expression whose text starts at the next character.
						If parenStart0 = -1 Then
							subState = GetCharModifier(ch)
						   	If subState = CharModifierEnum.Unknown Then
								t.charModifiers(i - 1) = preState
								t.charModifiers(i) = preState
							Else
								t.charModifiers(i - 1) = preState Or CharModifierEnum.NoPrint
								t.charModifiers(i) = preState Or CharModifierEnum.NoPrint
                                If subState = CharModifierEnum.None Then
                                    preState = CharModifierEnum.None
                                ElseIf preState And subState Then
                                    preState = preState - subState
                                Else
                                    preState = preState + subState
                                End If
							End If
							postEscape = False
							If subState = CharModifierEnum.ExpressionNested Then
								inMX = Not inMX
								If inMX Then mxEnd0 = i + 1
							End If
						End If
				End Select
			ElseIf pendEscChar Then
				' The character after an unescaped '`' prints as it is, with the running state.
				t.charModifiers(i) = preState
				pendEscChar = False
			Else
				Select Case ch
					' '_', '^' and '~' hide themselves and script only the next character, which
					' is marked SingleChar. If that script is already on, the character just keeps
					' the state, and at the end of the text the prefix prints.
					Case "_"c, "~"c, "^"c
						If  i < t.lTextLength - 1 Then
							Select Case ch
								Case "~"c : subState = CharModifierEnum.Greek
								Case "_"c : subState = CharModifierEnum.SubScript
								Case "^"c : subState = CharModifierEnum.SuperScript
							End Select
							t.charModifiers(i) = preState Or CharModifierEnum.NoPrint
							i += 1
							ch = t.lText.Chars(i)
							If preState And subState Then
								t.charModifiers(i) = preState
							Else
								t.charModifiers(i) = preState Or subState Or CharModifierEnum.SingleChar
							End If
						Else
							t.charModifiers(i) = preState
						End If

					'   ESCAPE SEQ START
					Case "\"c
						If i < t.lTextLength - 1 Then
							postEscape = True
						Else
							t.charModifiers(i) = preState
						End If

					Case "`"c    '`
						' Inside a denominator, '`' ends the fraction and is hidden. Otherwise
						' each '`' directly followed by another prints, and the last of the row
						' escapes the next character, so "``x" prints "`x".
						If inFractionMark Then
							preState = preState - CharModifierEnum.Denominator
							inFractionMark = False
							t.charModifiers(i) = preState Or CharModifierEnum.NoPrint
						Else
							If i < t.lTextLength - 1 AndAlso t.lText.Chars(i + 1) = "`"c Then 'Escaped '`'
								Do Until i >= t.lTextLength - 1 OrElse Not t.lText.Chars(i + 1) = "`"c
									t.charModifiers(i) = preState
									i += 1
								Loop
							End If
							If i < t.lTextLength - 1 Then
								t.charModifiers(i) = preState Or CharModifierEnum.NoPrint
								pendEscChar = True
							Else
								t.charModifiers(i) = preState
							End If
						End If
					Case "*"c   'Bullet or lone multiplication char
						' A '*' at the start of the text or of a line is a list marker, and
						' elsewhere a multiplication mark. Both replace the running state rather
						' than combine with it.
						If i = 0 OrElse preChr = ControlChars.Lf Then
							t.charModifiers(i) = CharModifierEnum.List
						Else
							t.charModifiers(i) = CharModifierEnum.MultiplicationMark
						End If
					Case "#"c, "@"c, "!"c 'Numbering
						' The other list markers count only at the start of a line; elsewhere they
						' are plain text.
						If i = 0 OrElse preChr = ControlChars.Lf Then
							t.charModifiers(i) = CharModifierEnum.List
						Else
							t.charModifiers(i) = preState
						End If

					'   SPECIAL CHARS
					Case "-"c 'Arrow
						' "->" becomes one arrow with the '>' hidden. A lone '-' is ordinary text
						' and, not being a digit, ends a denominator.
						If i < (t.lTextLength - 1) AndAlso t.lText.Chars(i + 1) = ">"c Then
							t.charModifiers(i) = CharModifierEnum.Arrow
							i += 1
							t.charModifiers(i) = preState Or CharModifierEnum.NoPrint
						Else
							t.charModifiers(i) = preState
					 		If inFractionMark AndAlso Not numberChars.Contains(ch) Then 
					 			preState = preState - CharModifierEnum.Denominator
								inFractionMark = False
							End If
						End If
					Case "/"c    'May (or not) be used for fraction number
						' A '/' between two number characters starts a fraction: the run of number
						' characters before it becomes the numerator, and following number
						' characters form the denominator until another character ends it.
						' Example: in "12/34 x", '1' and '2' are numerators, '3' and '4'
						' denominators, and the space ends the fraction.
						If Not inFractionMark AndAlso i <> 0 AndAlso i <> t.lTextLength - 1 AndAlso _
								numberChars.Contains(t.lText.Chars(i - 1)) AndAlso _
								numberChars.Contains(t.lText.Chars(i + 1)) Then
							t.charModifiers(i) = CharModifierEnum.FractionMark
							Dim j As Integer = i - 1
					   		Do While j >= 0
						   		subState = t.charModifiers(j)
						   		ch = t.lText.Chars(j)
						   		Select Case subState
									Case CharModifierEnum.FractionMark, CharModifierEnum.List
							   		Case Else
										If (subState And CharModifierEnum.Denominator) = 0 AndAlso numberChars.Contains(ch) Then
											t.charModifiers(j) += CharModifierEnum.Numerator
										End If
								End Select
								If Not numberChars.Contains(ch) Then Exit Do
								j -= 1
					   		Loop

							inFractionMark = True
							preState = preState + CharModifierEnum.Denominator
						Else
						  	t.charModifiers(i) = preState
						End If
					Case Else
						If inFractionMark AndAlso Not numberChars.Contains(ch) Then
							preState = preState - CharModifierEnum.Denominator
							inFractionMark = False
						End If
						t.charModifiers(i) = preState
				End Select
			End If

			preChr = ch

			' A partial parse stops once it is past the changed range, no construct is open and a
			' character's new modifiers equal its old ones; everything after is left as it was.
			If isPartial Then
				If i > i1 AndAlso Not postEscape AndAlso Not inMX AndAlso parenStart0 = -1 AndAlso _
						t.charModifiers(i) = rts Then Exit For
			End If

		Next i

		' An unclosed '\m' leaves both marker characters visible and marks the rest of the text
		' ExpressionNested.
		If inMX Then
			t.charModifiers(mxEnd0 - 2) = preState
			t.charModifiers(mxEnd0 - 1) = preState
			For i2 = mxEnd0 To t.lTextLength - 1
				t.charModifiers(i2) = CharModifierEnum.ExpressionNested
			Next i2
		End If

		' An unclosed '\{' leaves the rest of the text, from the '\' on, marked InBrackets and
		' printed.
		If parenStart0 >= 0 Then
			For i2 = (parenStart0 - 1) To (t.lTextLength - 1)
				t.charModifiers(i2) = CharModifierEnum.InBrackets
			Next i2
		End If

		t.lHintNextChar = preState
	End Sub

	''' <summary>
	''' Replaces the characters in chrRange with replaceWith, removing and then inserting at the
	''' same start.
	''' </summary>
	Public Shared Function Replace(ByVal text As String, ByVal chrRange As CharacterRange, ByVal replaceWith As String) As String
		Return text.Remove(chrRange.StartIndex, chrRange.Length).Insert(chrRange.StartIndex, replaceWith)
	End Function

	Public Shared Function Replace(ByVal text As String, ByVal start As Integer, ByVal length As Integer, ByVal replaceWith As String) As String
		Return text.Remove(start, length).Insert(start, replaceWith)
	End Function

	Private Shared Sub ResizeCharModArray(ByVal t As TextRenderer, ByVal args As TextChangeEventArgs)
		' Rebuilds the modifier array at the new length: the prefix before the change is kept and
		' the suffix after it is copied to its shifted place. Example: 3 characters added at 5..7
		' in text now 20 long copies old entries 5..16 to 8..19; deleting 5..7 from 20 copies old
		' 8..19 to 5..16.
		Dim s1() As CharModifierEnum = CType(t.charModifiers.Clone(), CharModifierEnum())
		ReDim t.charModifiers(t.lTextLength - 1)
		Dim i1, i2 As Integer
		If args.ChangeType = TextChangeEventArgs.ChangeTypeEnum.Deleted Then
			i1 = args.CharsDeleted.StartIndex
		Else
			i1 = args.CharsAdded.StartIndex
		End If
		If i1 > 0 Then Array.Copy(s1, t.charModifiers, i1)
		Dim i31, i3, i4 As Integer
		Select Case args.ChangeType
			Case TextChangeEventArgs.ChangeTypeEnum.Added
				i31 = args.CharsAdded.StartIndex
				i3 = args.CharsAdded.EndIndex + 1
				i1 = t.lTextLength - args.CharsAdded.EndIndex - 1
			Case TextChangeEventArgs.ChangeTypeEnum.Deleted
				i31 = args.CharsDeleted.EndIndex + 1
				i3 = args.CharsDeleted.StartIndex
				i1 = t.lTextLength - args.CharsDeleted.StartIndex
				' Nested expressions keyed inside the deleted span are detached from the
				' expression system and removed.
				If Not t.mathExpressionsNested Is Nothing Then
					Dim mx As MathExpression
					For i As Integer = args.CharsDeleted.StartIndex To args.CharsDeleted.EndIndex
						If t.mathExpressionsNested.ContainsKey(i) Then
							mx = t.mathExpressionsNested(i)
							mx.InputString = ""
							mx.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
							t.mathExpressionsNested.Remove(i)
						End If
					Next i
				End If
			Case TextChangeEventArgs.ChangeTypeEnum.Replaced
				i31 = args.CharsDeleted.EndIndex + 1
				i3 = args.CharsAdded.EndIndex + 1
				i1 = t.lTextLength - args.CharsAdded.EndIndex - 1
		End Select
		If i1 > 0 AndAlso i31 < s1.Length AndAlso i3 + i1 <= t.lTextLength Then
			Array.Copy(s1, i31, t.charModifiers, i3, i1)
		End If
		' Expressions keyed after the changed span shift by the net length change, so adding 3
		' characters at 5..7 moves a key of 12 to 15. Keys are collected first because a
		' dictionary cannot change while its keys are being enumerated.
		If Not t.mathExpressionsNested Is Nothing Then
			Select Case args.ChangeType
				Case TextChangeEventArgs.ChangeTypeEnum.Added
					i4 += args.CharsAdded.Length
					i2 = args.CharsAdded.EndIndex
				Case TextChangeEventArgs.ChangeTypeEnum.Deleted
					i4 += -args.CharsDeleted.Length
					i2 = args.CharsDeleted.EndIndex
				Case TextChangeEventArgs.ChangeTypeEnum.Replaced
					i4 += -args.CharsDeleted.Length
					i4 += args.CharsAdded.Length
					i2 = args.CharsAdded.EndIndex
			End Select
			Dim mxKeys As New Dictionary(Of Integer, MathExpression)

			For Each pos As Integer In t.mathExpressionsNested.Keys
				If pos > i2 Then mxKeys.Add(pos, t.mathExpressionsNested(pos))
			Next pos
			For Each key As Integer In mxKeys.Keys
				t.mathExpressionsNested.Rekey(key, key + i4)
			Next key
		End If
	End Sub

	''' <summary>
	''' Applies the same prefix and shifted-suffix copy as ResizeCharModArray to the size array.
	''' </summary>
	Private Shared Sub ResizeCharSizeArray(ByVal t As TextRenderer, ByVal args As TextChangeEventArgs)
		Dim s1() As SizeF = CType(t.charSizes.Clone(), SizeF())
		ReDim t.charSizes(t.lTextLength - 1)
		Dim i1, i2, i3 As Integer
		If args.ChangeType = TextChangeEventArgs.ChangeTypeEnum.Deleted Then
			i1 = args.CharsDeleted.StartIndex
		Else
			i1 = args.CharsAdded.StartIndex
		End If
		If i1 > 0 Then Array.Copy(s1, t.charSizes, i1)
		Select Case args.ChangeType
			Case TextChangeEventArgs.ChangeTypeEnum.Added
				i3 = args.CharsAdded.StartIndex
				i2 = args.CharsAdded.EndIndex + 1
				i1 = t.lTextLength - args.CharsAdded.EndIndex - 1
			Case TextChangeEventArgs.ChangeTypeEnum.Deleted
				i3 = args.CharsDeleted.EndIndex + 1
				i2 = args.CharsDeleted.StartIndex
				i1 = t.lTextLength - args.CharsDeleted.StartIndex
			Case TextChangeEventArgs.ChangeTypeEnum.Replaced
				i3 = args.CharsDeleted.EndIndex + 1
				i2 = args.CharsAdded.EndIndex + 1
				i1 = t.lTextLength - args.CharsAdded.EndIndex - 1
		End Select
		If i1 > 0 AndAlso i3 < s1.Length AndAlso i2 + i1 <= t.lTextLength Then
			Array.Copy(s1, i3, t.charSizes, i2, i1)
		End If
	End Sub

	''' <summary>
	''' Breaks the text into Line records, measuring every character into charSizes on the way. A
	''' full split rebuilds all lines. A partial one shifts the existing lines by the change,
	''' resumes at the first affected line and reuses Line objects until it meets an old line that
	''' starts where it stands. List items are numbered from a stack of the items above them.
	''' </summary>
	Private Shared Sub SplitIntoLines(ByVal t As TextRenderer, ByVal g As Graphics, _
			ByVal args As TextChangeEventArgs, ByRef affectedIndex0 As Integer, _
			ByRef affectedIndex1 As Integer)
		Dim i, n As Integer
		Dim rts As CharModifierEnum
		Dim f As Font
		Dim ch As Char
		Dim s, s1, tabSize As SizeF

		Dim lstNum As ListNumbering = Nothing
		Dim lstNumStack As List(Of ListNumbering) = Nothing
		Dim contFlg As Boolean
		Dim findex1 As Boolean
		Dim changeIndx As Integer
		Dim fm As FontManager.FontMetrics
		Dim ln As Line

		' Full split: existing lines are dropped, and empty text ends with no lines and no sizes.
		If args Is Nothing OrElse t.charSizes Is Nothing Then
			t.lines.Clear()
			t.lastLine = Nothing
			If t.lText = "" Then
				t.charSizes = Nothing
				Exit Sub
			Else
				ReDim t.charSizes(t.lText.Length - 1)
			End If
		Else
			ResizeCharSizeArray(t, args)
			findex1 = True
			' A change after the end of the last line, as when typing at the end, resumes at the
			' last line with the list stack rebuilt from every line.
			If affectedIndex0 > t.lastLine.Index1 Then
				For i = 0 To t.lines.Count - 1   'Sets lstNumStack to all line numbering in lines up to affectedIndex0
					ln = t.lines.Item(i)
					If ln.ListNumbering Is Nothing Then Continue For
					If lstNumStack Is Nothing Then lstNumStack = _
							New List(Of ListNumbering) (New ListNumbering() {})
					lstNumStack.Add(ln.ListNumbering, False)
				Next i
				changeIndx = t.lines.Count - 1

				If t.lastLine.isLF Then
					t.lastLine.Index0 = affectedIndex0
					t.lastLine.isLF = False
				End If
				i = t.lines.Item(changeIndx).Index0
			Else
				' Otherwise the trailing line-feed line is removed, n becomes the net length
				' change, the line holding affectedIndex0 is found, and lines lying wholly inside
				' a deletion are removed.
				If t.lastLine.isLF Then t.lines.RemoveAt(t.lines.Count - 1)
				If args.ChangeType = TextChangeEventArgs.ChangeTypeEnum.Deleted OrElse _
						args.ChangeType = TextChangeEventArgs.ChangeTypeEnum.Replaced Then
					n = -args.CharsDeleted.Length
				End If
				If args.ChangeType = TextChangeEventArgs.ChangeTypeEnum.Added OrElse _
						args.ChangeType = TextChangeEventArgs.ChangeTypeEnum.Replaced Then
					n += args.CharsAdded.Length
				End If
				changeIndx = -1

				For i = 0 To t.lines.Count - 1
					ln = t.lines.Item(i)
					If ln.Index0 <= affectedIndex0 AndAlso affectedIndex0 <= ln.Index1 Then
						changeIndx = i
						Exit For
					End If
				Next i
				If changeIndx = -1 Then Throw New Exception
				If args.ChangeType = TextChangeEventArgs.ChangeTypeEnum.Deleted OrElse _
						args.ChangeType = TextChangeEventArgs.ChangeTypeEnum.Replaced Then

					With args.CharsDeleted
						If changeIndx > 0 Then
							'remove current line if no chars left after deletion
							ln = t.lines.Item(changeIndx)
							If .StartIndex <= ln.Index0 AndAlso ln.Index1 <= .EndIndex _
									 Then
								t.lines.RemoveAt(changeIndx)
								changeIndx -= 1
							End If
						End If
						i = changeIndx + 1
						Do While i < t.lines.Count
							'remove later lines deleted without affecting first line
							ln = t.lines.Item(i)
							If .StartIndex <= ln.Index0 AndAlso ln.Index1 <= .EndIndex _
									Then
								t.lines.RemoveAt(i)
							Else
								i += 1
							End If
						Loop
					End With

				End If
				' Later lines shift by the net change so they keep pointing at the same
				' characters.
				For i = changeIndx + 1 To t.lines.Count - 1
					ln = t.lines.Item(i)
					If Not i = changeIndx OrElse ln.Index0 = ln.Index1 Then
						ln.Index0 += n
					End If
					ln.Index1 += n
				Next i

				' After a deletion the split restarts one line earlier, so the previous line,
				' whose end may move, is split again.
				If changeIndx > 0 Then
					If args.ChangeType = TextChangeEventArgs.ChangeTypeEnum.Deleted OrElse _
							args.ChangeType = TextChangeEventArgs.ChangeTypeEnum.Replaced _
							 Then changeIndx -= 1
				End If
				For n = 0 To changeIndx - 1 
					ln = t.lines.Item(n)
					If Not ln.ListNumbering Is Nothing Then 
						If lstNumStack Is Nothing Then lstNumStack = _
								New List(Of ListNumbering)(New ListNumbering() {})
						lstNumStack.Add(ln.ListNumbering, False)
						lstNum = ln.ListNumbering
					End If
				Next n
				' Continuation holds when the line before the restart line belongs to a list item
				' and does not end in a line break.
				If changeIndx > 0 Then
					With t.lines.Item(changeIndx - 1)
						contFlg = Not (.ListNumbering Is Nothing AndAlso .ListNumberingCont Is Nothing) _
								AndAlso t.charModifiers(.Index1) <> CharModifierEnum.LineBreak
					End With
				End If
				i = t.lines.Item(changeIndx).Index0
			End If
		End If

		Dim n0 As Integer = -1
		Dim stubFnt As Font = t.lBaseFont

	   	Dim xLimit As Single
		Dim dx As Single
		Dim index0 As Integer
		Dim containsExpression As MathExpression = Nothing
		fm = Nothing

		' Zero width means no wrapping; otherwise the margins come off, so LayoutWidth 200 with
		' HalfPad.X 5 gives 190.
		If t.lLayoutWidth = 0 Then
			xLimit = Single.MaxValue
		Else
			xLimit = t.lLayoutWidth - (2 * t.HalfPad.X)
		End If

		Do While i < t.lText.Length
			' In a partial split existing Line objects are reused in order. Past the affected
			' range the split stops at an old line that already starts at the current index,
			' leaving later lines as they were.
			If findex1 AndAlso changeIndx < t.lines.Count Then
				ln = t.lines.Item(changeIndx)
				If i > affectedIndex1 AndAlso ln.Index0 = i Then Exit Do
				Line.Reset(ln, i)
				changeIndx += 1
			Else
				ln = New Line(i)
				t.lines.Add(ln, False)
			End If
			' A continued list item starts at the item's text column.
			If contFlg Then 	
				dx = lstNumStack.Last.dx0
				ln.ListNumberingCont = lstNum
			Else
				dx = 0
			End If
			ln.dx0 = dx

			n0 = -1
			' n0 records how the line may break: -1 no break point, -2 a line feed, -3 a nested
			' expression, otherwise the index of the last space or tab seen while still within the
			' width.
			Do While dx < xLimit AndAlso i < t.lText.Length
				ch = t.lText.Chars(i)
				rts = t.charModifiers(i)

				' A nested expression is measured as one block, by its laid-out width.
				If rts And CharModifierEnum.ExpressionNested Then  
					n0 = -3 
					index0 = i
					containsExpression = t.mathExpressionsNested(i)

					i += containsExpression.InputString.Length - 1
					dx += containsExpression.Width
				ElseIf ch = ControlChars.Lf Then
					If i < t.charModifiers.Length Then t.charModifiers(i) = CharModifierEnum.LineBreak
					n0 = -2 
					contFlg = False 
					f = GetFont(t, CharModifierEnum.None, stubFnt, g, fm)
					t.charSizes(i) = New Size(0, CInt(GetMeasuredHeight(f)))
					Exit Do
				ElseIf rts And CharModifierEnum.NoPrint Then
				Else
					If rts And CharModifierEnum.MultiplicationMark Then
						ch = Convert.ToChar(215)
						rts = rts Or CharModifierEnum.Greek
					ElseIf rts And CharModifierEnum.Arrow Then
						ch = Convert.ToChar(174)
						rts = rts Or CharModifierEnum.Greek
					End If

					' List marker: repeated markers are counted into the indent level and hidden,
					' and the item is numbered against the stack. The number's width plus its
					' indent is stored in the first marker's size, or split with the suffix's size
					' when there is one.
					If rts And CharModifierEnum.List Then
						If lstNumStack Is Nothing Then lstNumStack = _
								New List(Of ListNumbering)(New ListNumbering() {})
						n = 0
						Do Until i + 1 >= t.lText.Length OrElse t.lText.Chars(i + 1) <> ch
							n += 1
							i += 1
							t.charModifiers(i) = CharModifierEnum.NoPrint
						Loop
						lstNum = New ListNumbering(ln, ch, n)
						f = GetFont(t, lstNum.FontModifier, stubFnt, g, fm)
						ListNumbering.CheckSubsequence(lstNumStack, lstNum)
						lstNumStack.Add(lstNum, False)
						ln.ListNumbering = lstNum

						If n > 0 Then
							ListNumbering.AddIndent(g, f, 0, lstNum, tabSize, s)
						Else
							s = Nothing
						End If
						dx = s.Width
						ln.dx0 = dx
						' The number string is measured here, not the marker character.
						s = fm.MeasureString(lstNum.ListNumber)
						If i + 1 < t.lText.Length AndAlso (t.lText.Chars(i + 1) = "."c OrElse _
								t.lText.Chars(i + 1) = ")"c) Then
							lstNum.hasSuffix = True
							t.charSizes(i - n) = s
							dx += s.Width
							i += 1
							ch = t.lText.Chars(i)
							s = fm.MeasureChar(ch)
							ListNumbering.AddIndent(g, f, dx, lstNum, tabSize, s1)
							s.Width = s1.Width
							t.charSizes(i) = s
							dx += s.Width
						Else
							lstNum.hasSuffix = False
							ListNumbering.AddIndent(g, f, dx + s.Width, lstNum, tabSize, s1)
							s.Width += s1.Width
							t.charSizes(i - n) = s
							dx += s.Width
						End If

						lstNum.dx0 = dx
						contFlg = True
					Else
						f = GetFont(t, rts, stubFnt, g, fm)
						If ch = ControlChars.Tab Then
							AddTab(g, f, dx, tabSize, s)
						Else
							s = fm.MeasureChar(ch)
							If rts And CharModifierEnum.FractionMark Then
								s = fm.MeasureChar(ch)
								s.Width = CSng(s.Height * fractionMarkFactor * 0.5 * 0.5)
							End If
						End If
						t.charSizes(i) = s
						dx += s.Width
					End If
				End If

				' A space counts as a break point only while it still fits.
				If (ch = " "c AndAlso dx < xLimit) OrElse CStr(ch) = ControlChars.Tab Then
					n0 = i
				End If

				i += 1
			Loop

			' The line end follows n0. It falls on the line feed; before the '\m' of a nested
			' expression that overflowed, unless the expression starts within two characters of
			' the line start; one character back when an overflowing line has no break point (at
			' least one character stays); otherwise after the last space or tab.
			If n0 = -2 Then
				ln.Index1 = i
				i += 1
			ElseIf n0 = -3 Then
				If dx >= xLimit Then
					If index0 > ln.Index0 + 2 Then
						i = index0
						ln.Index1 = i - 3
					Else
						ln.Index1 = i - 1
					End If
				Else
					ln.Index1 = i - 1
				End If
				i = ln.Index1 + 1
			ElseIf dx >= xLimit Then
				If n0 = -1 Then
					If i >= 1 Then
						i -= 2
					End If
					i = Math.Max(ln.Index0, i)
					ln.Index1 = i
					i += 1
				Else
					ln.Index1 = n0
					i = n0 + 1
				End If
			Else
				ln.Index1 = i - 1
			End If

			FinishLine(t, g, stubFnt, ln, t.lRemoveLeadingSpaces, t.lRemoveTrailingSpaces)
		Loop

		' A trailing line feed gets its own empty line covering just that index, giving the caret
		' a place after it.
		If t.endsWithLf Then

			ln = New Line(t.lTextLength - 1)
			ln.isLF = True
			ln.Index1 = t.lTextLength - 1

			FinishLine(t, g, stubFnt, ln, t.lRemoveLeadingSpaces, t.lRemoveTrailingSpaces)
			t.lines.Add(ln, False)
		End If
		t.lastLine = t.lines.Last
	End Sub

	''' <summary>
	''' Returns the text with markup removed, without laying it out. A script prefix is dropped and
	''' its character kept, '`' drops itself and keeps the next character, "``" keeps one '`', and
	''' '\' drops itself along with the following character or a whole "{...}" group. The modifier
	''' state is tracked but does not change the result.
	''' </summary>
	Public Shared Function StripSpecialChars(ByVal rawText As String) As String
		Dim ch As Char
		Dim parenFlg, parenStrtFlg, pendEscChar As Boolean
		Dim preState, rts As CharModifierEnum
		Dim i As Integer

		StripSpecialChars = ""
		For i = 0 To rawText.Length - 1
			ch = rawText.Chars(i)
			If parenStrtFlg Then
				Select Case ch
					Case "_"c : rts = CharModifierEnum.SubScript
					Case "^"c : rts = CharModifierEnum.SuperScript
					Case "{"c : parenFlg = True : rts = CharModifierEnum.Unknown
					Case "}"c : parenFlg = False : rts = CharModifierEnum.Unknown
					Case "b"c : rts = CharModifierEnum.Bold
					Case "g"c : rts = CharModifierEnum.Greek
					Case "h"c : rts = CharModifierEnum.Highlight
					Case "i"c : rts = CharModifierEnum.Italic
					Case "n"c : rts = CharModifierEnum.None
					Case "s"c : rts = CharModifierEnum.Strikeout
					Case "u"c : rts = CharModifierEnum.Underline
                    Case Else : rts = CharModifierEnum.Unknown
				End Select
				If Not rts = CharModifierEnum.Unknown Then
					If rts = CharModifierEnum.None Then
						preState = CharModifierEnum.None
					ElseIf preState And rts Then
						preState = CType(preState - rts, CharModifierEnum)
					Else
						preState = CType(preState + rts, CharModifierEnum)
					End If
				End If
				If Not parenFlg Then parenStrtFlg = False
			ElseIf pendEscChar Then
				StripSpecialChars &= CStr(ch)
				pendEscChar = False
			Else
				Select Case ch
					Case "_"c, "~"c, "^"c
						If i < rawText.Length - 1 Then
							Select Case ch
								Case "~"c : rts = CharModifierEnum.Greek
								Case "_"c : rts = CharModifierEnum.SubScript
								Case "^"c : rts = CharModifierEnum.SuperScript
								Case Else : rts = CharModifierEnum.Unknown
							End Select
							i += 1
							ch = rawText.Chars(i)
							StripSpecialChars &= CStr(ch)
						Else
							StripSpecialChars &= CStr(ch)
						End If
						Continue For 

					Case "\"c
						parenStrtFlg = True
					Case "`"c    '`
						If i < rawText.Length - 1 AndAlso rawText.Chars(i + 1) = "`"c Then
							i += 1
							StripSpecialChars &= CStr(ch)
						Else
							pendEscChar = True
						End If
					Case "*"c   'bullet or lone multiplication char
						If i = 0 Then 
							StripSpecialChars &= CStr(ch)
						Else
							StripSpecialChars &= CStr(ch)
						End If
					Case "/"c
						StripSpecialChars &= CStr(ch)
					Case Else
						StripSpecialChars &= CStr(ch)
				End Select
			End If
		Next i
	End Function

	Public Shared Function Substring(ByVal t As TextRenderer, ByVal start As Integer) As String
		Return t.lText.Substring(start)
	End Function

	Public Shared Function Substring(ByVal t As TextRenderer, ByVal start As Integer, _
			length As Integer) As String
		Return t.lText.Substring(start, length)
	End Function

	Public Shared Sub Translate(ByVal t As TextRenderer, ByVal v As PointF)
		' Shifts every saved rectangle (layout area, line areas, character boxes and those of the
		' top-level and nested expressions) by v, so moved text stays hit-testable without another
		' draw.
		If Not t.IsLayoutSaved Then Exit Sub
		Dim i As Integer
		Dim r As RectangleF

		t.lLayoutArea.X += v.X
		t.lLayoutArea.Y += v.Y
		For Each ln As Line In t.lines
			ln.LayoutArea.X += v.X
			ln.LayoutArea.Y += v.Y
			For i = 0 To ln.LayoutAreaChars.Length - 1
				r = ln.LayoutAreaChars(i)
				r.X += v.X
				r.Y += v.Y
				ln.LayoutAreaChars(i) = r
			Next i
		Next ln

		If Not t.lMathExpression Is Nothing Then
			MathExpression.TranslateCharLayouts(t.lMathExpression, v)
		End If
		If Not t.mathExpressionsNested Is Nothing Then
			For Each mx As MathExpression In t.mathExpressionsNested.Values
				MathExpression.TranslateCharLayouts(mx, v)
			Next mx
		End If
	End Sub

	Public Overrides Function ToString() As String
		Return lText
	End Function
#End Region

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Detaches the top-level expression from its expression system and disposes the pen and
		' highlight brush. Later calls do nothing.
		If Not Me.disposedValue Then
			If disposing Then
				If Not lMathExpression Is Nothing Then lMathExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
				pen.Dispose()
				highlighter.Dispose()
			End If
		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region


End Class
