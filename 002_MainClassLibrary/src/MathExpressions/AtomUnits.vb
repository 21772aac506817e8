Imports System.Drawing

Namespace MathExpressions

	''' <summary>
	''' A units atom. Digits become superscript powers, '*' becomes a multiplication sign, and a
	''' leading "1/" is shown as a negative power.
	''' </summary>
	Friend Class AtomUnits
		Inherits Atom

#Region "Implementation"


		Private Enum CharModifierEnum
			None
			Greek
			SuperScript
		End Enum

		''' <summary>
		''' '.' is treated like a digit so that fractional powers also render in superscript.
		''' </summary>
		Private Const numberChars As String = ".0123456789" 'special chars

		'these lists contents parallel the contents of lSymbol, chars have one-to-one correspondences
		'  each char in lSymbol is represented by an entry in each of the following lists
		Private charFonts As New List(Of Font) 	'modified font used for each character
		''' <summary>
		''' -1 marks a shown char with no source char, such as the '-' added for an inverted unit.
		''' </summary>
		Private charLayoutMap As New List(Of Integer) 'each char maps to a charLayout (think of _ and ~ has non-displayed chars)
		'Note: this list will not necessarily equal the parallel list in the Atom parent class for all letters
		Private charModifiers As New List(Of CharModifierEnum)
		Private charWidths As New List(Of Single)
		'graphicSymbol is new symbol with special characters replaced
		Private graphicSymbol As String

		Private hasItalicsPadding As Boolean

		'set at parse in TryParse
		Private lImpliedNegative As Boolean
		Public ReadOnly Property ImpliedNegative As Boolean
			Get
				Return lImpliedNegative
			End Get
		End Property

		'set at parse from text indicator
		Private isInverted As Boolean
		'symbol suitable for parsing, removes any inverse character
		'doesn't support negative symbol
		Private lParseSymbol As String
		''' <summary>
		''' Without the "1/" prefix when inverted; otherwise lSymbol.
		''' </summary>
		Public ReadOnly Property ParseSymbol() As String
			Get
				If lParseSymbol Is Nothing Then Return lSymbol
				Return lParseSymbol
			End Get
		End Property

		'set at parse from the symbol text, may change if Expression.UnitsSystem changes
		Private lUnits As Units
		Public ReadOnly Property Units() As Units
			Get
				Return lUnits
			End Get
		End Property


#End Region 'Implementation


#Region "Properties"


		Public Overrides ReadOnly Property AtomType() As AtomTypeEnum
			Get
				Return AtomTypeEnum.Units
			End Get
		End Property

#End Region 'Properties


#Region "Methods"


		Friend Overrides Function Clone(expr As IExpression) As Atom
			' This constructor skips TryParse and parsing, so every parsed field is copied below.
			Dim n As New AtomUnits(expr, lSymbol)
			Atom.Match(Me, n)
			n.graphicSymbol = graphicSymbol
			n.hasItalicsPadding = hasItalicsPadding
			n.lImpliedNegative = lImpliedNegative
			n.isInverted = isInverted
			n.lParseSymbol = lParseSymbol
			n.lUnits = lUnits

			For i As Integer = 0 To charFonts.Count - 1
				n.charFonts.Add(charFonts(i), OnlyIfUnique:=False) 'they are immutable
			Next
			n.charLayoutMap = charLayoutMap.Clone
			n.charModifiers = charModifiers.Clone
			n.charWidths = charWidths.Clone

			Return n
		End Function

		Private Sub New(expr As IExpression, symbol As String)
			MyBase.New(expr, symbol)
		End Sub

		''' <summary>
		''' Example: lSymbol "1/m2" gives ParseSymbol "m2", which becomes graphicSymbol "m-2" with
		''' modifiers None, SuperScript, SuperScript and map 0, -1, 1.
		''' </summary>
		Private Sub ParseSpecialChars()
			Dim c As Char
			Dim charLayout As Integer
			'set up intial characteristics
			charModifiers.Clear()
			charLayoutMap.Clear()
			If lImpliedNegative Then
				graphicSymbol = "-"
				charModifiers.Add(CharModifierEnum.None)
				charLayoutMap.Add(charLayout)
				charLayout += 1
			Else
				graphicSymbol = ""
			End If
			'now collect the characteristics
			Dim tmpImplyNeg As Boolean = Me.isInverted
			For Each c In Me.ParseSymbol
				If numberChars.Contains(c) Then
					'number chars: normal char, space char
					If tmpImplyNeg Then
						charModifiers.Add(CharModifierEnum.SuperScript)
						charLayoutMap.Add(-1)
						graphicSymbol &= "-"
						tmpImplyNeg = False
					End If
					'for number add a superscript char
					charModifiers.Add(CharModifierEnum.SuperScript)
					charLayoutMap.Add(charLayout)
					charLayout += 1
					graphicSymbol &= c
				ElseIf c = "*" Then
					'add a multiplication sign
					charModifiers.Add(CharModifierEnum.Greek)
					charLayoutMap.Add(charLayout)
					charLayout += 1
					graphicSymbol &= Convert.ToChar(215)
				Else
					'normal char, space char
					charModifiers.Add(CharModifierEnum.None)
					charLayoutMap.Add(charLayout)
					charLayout += 1
					graphicSymbol &= c
				End If
			Next
			' No power was found, so "1/s" shows as "s-1"; both added chars have no source slot.
			If tmpImplyNeg Then
				'special units that reverse sign (like Celsius and Fahrenheit) when they are inverted need to add an explict -1 at the end of the units
				charModifiers.Add(CharModifierEnum.SuperScript)
				charModifiers.Add(CharModifierEnum.SuperScript)
				charLayoutMap.Add(-1)
				charLayoutMap.Add(-1)
				graphicSymbol &= "-1"
			End If
		End Sub

		''' <summary>
		''' Measures graphicSymbol character by character: upright letters, the multiplication sign
		''' from the symbol font, and powers one level smaller and raised.
		''' </summary>
		Friend Overrides Sub Measure(g As Graphics)
			Dim fm As FontManager.FontMetrics = Nothing
			Dim f As Font = ParentExpression.GetFont(ExponentLevel, FontContextEnum.Default, g, fm)
			Dim baseAscent As Single = TextRenderer.GetBaselineOffset(f, g, TextRenderer.OffsetReferenceEnum.Top)
			lAscent = baseAscent
			lSize = New SizeF(0, fm.MeasureString(graphicSymbol).Height)
			charFonts.Clear()
			charWidths.Clear()
			For i As Integer = 0 To graphicSymbol.Length - 1
				Select Case charModifiers(i)
					Case CharModifierEnum.SuperScript
						f = ParentExpression.GetFont(ExponentLevel + 1, FontContextEnum.Default, g, fm)
						lAscent = Math.Max(lAscent, superscriptFactor * baseAscent + TextRenderer.GetBaselineOffset(f, g, TextRenderer.OffsetReferenceEnum.Top))
					Case CharModifierEnum.Greek : f = ParentExpression.GetFont(ExponentLevel, FontContextEnum.Greek, g, fm)
					Case Else : f = ParentExpression.GetFont(ExponentLevel, FontContextEnum.Default, g, fm)
				End Select
				charFonts.Add(f)
				charWidths.Add(fm.MeasureChar(graphicSymbol.Chars(i)).Width)
				Width += charWidths(i)
			Next
			Height += lAscent - baseAscent
			isLayoutSaved = False
		End Sub

		Friend Overrides Sub Draw(g As Graphics, anchor As PointF, pen As Pen)
			Dim x As Single = anchor.X
			Dim raise As Single = superscriptFactor * TextRenderer.GetBaselineOffset(ParentExpression.GetFont(ExponentLevel, FontContextEnum.Default), g, TextRenderer.OffsetReferenceEnum.Top)
			For i As Integer = 0 To graphicSymbol.Length - 1
				Dim y As Single = anchor.Y - TextRenderer.GetBaselineOffset(charFonts(i), g, TextRenderer.OffsetReferenceEnum.Top)
				If charModifiers(i) = CharModifierEnum.SuperScript Then y -= raise
				g.DrawString(graphicSymbol.Chars(i), charFonts(i), pen.Brush, x, y, MathExpression.StringFormat)
				' Shown characters without a source character, such as the "-1" of an inverted unit, record nothing.
				If charLayoutMap(i) >= 0 Then SaveCharLayout(charRng.StartIndex + charLayoutMap(i) + If(isInverted, 2, 0), New RectangleF(x, anchor.Y - lAscent, charWidths(i), Height))
				x += charWidths(i)
			Next
		End Sub

		Private Const superscriptFactor As Single = 0.4

		Public Overrides Function ToString() As String
			If lImpliedNegative Then Return "-" & lSymbol
			Return lSymbol
		End Function

		Friend Shared Function TryParse(expr As IExpression, symbol As String, ByRef returnAtom As AtomUnits) As Boolean
			Dim n As New AtomUnits(expr, symbol)
			' symbol must be non-empty.
			If symbol.Chars(0) = "-" Then
				n.lSymbol = symbol.Substring(1)
				n.lImpliedNegative = True
			End If
			MainClassLibrary.Units.SubstituteSpecialString(n.lSymbol)
			' Must be set before ParseSpecialChars, which reads isInverted and ParseSymbol.
			n.isInverted = n.lSymbol.StartsWith("1/")
			If n.isInverted Then
				n.lParseSymbol = n.lSymbol.Substring(2)
			End If
			' The lookup uses lSymbol with any "1/" kept; only the display uses ParseSymbol.
			n.lUnits = MainClassLibrary.Units.GetUnits(n.lSymbol)
			' On failure returnAtom is left unchanged.
			If n.lUnits Is Nothing Then Return False
			n.ParseSpecialChars()
			returnAtom = n
			Return True
		End Function

#End Region 'Methods

	End Class

End Namespace
