Imports System.Drawing
Imports System.Text.RegularExpressions

Namespace MathExpressions
	''' <summary>
	''' A plain text atom. Outer quotes and doubled quotes in the source are collapsed for lSymbol;
	''' whether the renderer shows them depends on the editing state.
	''' </summary>
	Friend Class AtomText
		Inherits Atom


#Region "Implementation"


		Private hideQuotesInRenderer As Boolean
		''' <summary>
		''' Indices, in the collapsed text, of quotes that stood for a doubled pair. Filled only
		''' when quotes are hidden.
		''' </summary>
		Private hiddenQuotes As New List(Of Integer)

		'note: the quotes in the text are always hidden, the issue is whether or not they appear in the renderer
		Private renderer As New TextRenderer

#End Region 'Implementation


#Region "Properties"


		Public Overrides ReadOnly Property AtomType() As AtomTypeEnum
			Get
				Return AtomTypeEnum.Text
			End Get
		End Property


		'Sets renderer mode which determines how the contents should be layed out to support symbol expressions, etc.		
		Public Property RenderMode As TextRenderer.RenderModeEnum
			Get
				Return renderer.RenderMode
			End Get
			Set(value As TextRenderer.RenderModeEnum)
				renderer.RenderMode = value
			End Set
		End Property


#End Region 'Properties


#Region "Methods"


		Friend Overrides Function Clone(expr As IExpression) As Atom
			Dim n As New AtomText(expr)
			Atom.Match(Me, n)
			' The list is shared, not copied; the shown code fills it only in the constructor.
			n.hiddenQuotes = hiddenQuotes
			n.hideQuotesInRenderer = hideQuotesInRenderer
			TextRenderer.Match(Me.renderer, n.renderer)
			Return n
		End Function

		Friend Overrides Sub Draw(g As Graphics, anchor As PointF, pen As Pen)
			' anchor comes in on the baseline; the renderer draws from the top-left.
			anchor.Y -= lAscent

			Dim textFont As Font = ParentExpression.GetFont(ExponentLevel, FontContextEnum.Default)
			renderer.SaveLayout = saveLayout
			TextRenderer.Draw(renderer, g, anchor, pen.Color, textFont, Alignment.TopLeft, False, False)
			If saveLayout Then
				'saveLayout here to "un-hide" quotes in the renderer
				'  add back in charLayouts for any quotes and determine if quotes have any layout for undo purposes
				If Me.charRng.Length > 0 AndAlso Not Me.isLayoutSaved Then
					' Example: quoted source "a""b" collapses to a"b with hiddenQuotes {1}. From
					' the opening quote's slot s, 'a' goes to s+1 and the quote to s+2. Slot s+3
					' is skipped for the removed quote, and 'b' goes to s+4, matching the source
					' positions.
					Dim c As Integer = Me.charRng.StartIndex 'next charLayout index
					'let i be the current hiddenQuotes index
					Dim i As Integer
					If Me.hiddenQuotes.Count = 0 Then
						' -1 means no hidden quote is left to match.
						i = -1
					Else
						i = 0
					End If

					Dim expr As MathExpression = CType(Me.ParentExpression, MathExpression)
					Dim rect As RectangleF()	'allocate it in case we need it below
					rect = TextRenderer.GetAllCharLayouts(renderer)

					If hideQuotesInRenderer Then c += 1 'skip the first character in renderer['"']

					Dim k As Integer
					For k = 0 To rect.Length - 1
						' Hidden renderer chars keep their existing layout but still use a slot.
						If Not TextRenderer.IsHiddenChar(Me.renderer, k) Then
							'get the charLayout for this char (if the charLayout already exists set it with the existing rectangle)
							expr.charLayouts(c) = rect(k)
						End If
						'If there is a hidden quote that matches charLayout index k, then add it
						If i >= 0 AndAlso hiddenQuotes(i) = k Then
							i += 1
							If i = hiddenQuotes.Count Then i = -1
							c += 1
						End If
						c += 1 'next charLayout index
					Next
					Me.isLayoutSaved = True
				End If

			End If

		End Sub

		Public Shared Function LooksLikeExpression(txt As String) As Boolean

			' Empty text, or text made only of quotes, never counts as an expression.
			If txt.Replace("""", "") = "" Then Return False

			'if txt contains any formatting or symbol expression characters, then assume it is a literal text
			Return Not TextRenderer.ContainsAny(txt, " " & vbLf & vbTab & "+-*/^=?><,;:" & "&")
		End Function

		Friend Overloads Sub Measure(g As Graphics, layoutWidth As Single)
			' Zero width or empty text falls back to the base, unwrapped measure.
			If layoutWidth = 0 OrElse Me.renderer.Text = "" Then
				Me.Measure(g)
				Exit Sub
			End If
			Dim textFont As Font = ParentExpression.GetFont(ExponentLevel, FontContextEnum.Default)
			Me.lSize = TextRenderer.Layout(renderer, g, textFont, layoutWidth)
			Me.lAscent = renderer(0)
			' A new layout makes the saved char layouts stale, so the next Draw writes them again.
			isLayoutSaved = False
		End Sub

		Private Sub New(expr As IExpression)
			MyBase.New(expr, "")
		End Sub

		Friend Sub New(expr As IExpression, text As String)
			MyBase.New(expr, text)

			' A length of at least 2 stops a single '"' from counting as both the opening and the
			' closing quote.
			Dim hasExtraQuotes As Boolean = (text.Length >= 2 AndAlso text.StartsWith("""") AndAlso text.EndsWith(""""))
			hideQuotesInRenderer = Not expr.IsUserEditing AndAlso hasExtraQuotes

			'determine render mode if the expression didn't determine the mode already (if it's not Auto)
			'   if Auto then we have to select a mode
			'   we want quoted symbol literals to show text theirs quotes when user is editing in an expression (not in a math block)
			'   displayed text should never show the quotes
			If expr.RenderTextMode = RenderTextModeEnum.Auto Then
				If LooksLikeExpression(text) AndAlso Not expr.IsUserEditing Then
					renderer.RenderMode = TextRenderer.RenderModeEnum.AsMathExpression
				Else
					If hideQuotesInRenderer Then
						renderer.RenderMode = TextRenderer.RenderModeEnum.Default
					Else
						renderer.RenderMode = TextRenderer.RenderModeEnum.IgnoreSpecialChars
					End If
				End If
			Else
				'we have direction from the expression for all text atoms to be the same; use it (e.g., user updating)
				renderer.RenderMode = CType(expr.RenderTextMode, TextRenderer.RenderModeEnum)
			End If
			renderer.SaveLayout = saveLayout

			'get the plain text version that has hidden quotes that don't de intended to be displayed 
			'  template: "text" << if quoted, then quotes wont be displayed when inactive, but is still displayed with " chars when active

			Dim displayedText As String = Nothing 'text with quotes that are to be displayed
			' Captured before the outer quotes are stripped, so it still holds every quote.
			If Not hideQuotesInRenderer Then displayedText = text

			If hasExtraQuotes Then text = text.Substring(1, text.Length - 2)

			Dim i As Integer
			' The bound is read on each pass because Remove shortens text. The kept quote at i is
			' then skipped, so four quotes become two.
			While i < text.Length - 1
				If text.Chars(i) = """"c AndAlso text.Chars(i + 1) = """"c Then
					If hideQuotesInRenderer Then hiddenQuotes.Add(i)
					text = text.Remove(i, 1)
				End If
				i += 1
			End While

			lSymbol = text 'hidden quotes has quotes that are to be hidden
			If hideQuotesInRenderer Then
				renderer.Text = text 'pure text
			Else
				renderer.Text = displayedText 'text with any quotes
			End If

		End Sub

		''' <summary>
		''' Text is used as given: no quote stripping or collapsing, and hiddenQuotes stays empty.
		''' </summary>
		Friend Sub New(expr As IExpression, text As String, renderOption As TextRenderer.RenderModeEnum)
			MyBase.New(expr, text)
			renderer.RenderMode = renderOption
			renderer.Text = text
		End Sub

		Friend Shared Sub SetSize(a As AtomText, ascent As Single, size As SizeF)
			a.lAscent = ascent
			a.lSize = size
		End Sub

#End Region 'Methods

	End Class
End Namespace
