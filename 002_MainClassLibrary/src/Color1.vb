' Static helpers for System.Drawing.Color. They convert between RGB and a
' hue-saturation-luminescence model, with hue in degrees 0-360 and saturation and luminescence
' from 0 to 100. Most transforms (grayscale, hue shift, inversion, interpolation, flattening
' transparency) split a color with GetHSL, change one value and rebuild it with FromHSL, so the
' values are rounded to integers on the way out and again on the way back. A palette of hue
' schemes by luminescence level is built into the shared hues dictionary on the first
' GetColorSchemeColor call and reused after that. TryParse reads the packed integer form, Color's
' ToString forms, comma lists and known color names.
Imports System.Drawing

Public Class Color1
	''' <summary>
	''' Number of luminescence levels per scheme; it must match the length of the indices array in
	''' GetColorSchemeColor.
	''' </summary>
	Public Const ColorIndexCount As Integer = 11
	Public Const ColorSchemeCount As Integer = 12
	''' <summary>
	''' Cache of scheme arrays keyed by hue, each ColorIndexCount long; it stays Nothing until
	''' GetColorSchemeColor first runs.
	''' </summary>
	Private Shared hues As Dictionary(Of HueEnum, Color())
	Public Shared Function AverageByte(ByVal c As Color) As Byte
		' Convert.ToByte rounds the mean, so (10, 20, 31) gives 61 / 3 = 20.33, which becomes 20.
		Return Convert.ToByte((Convert.ToInt16(c.R) + Convert.ToInt16(c.G) + Convert.ToInt16(c.B)) / 3.0)
	End Function
	Public Shared Function Contrast(ByVal c As Color, Optional ByVal shift As Integer = 128, Optional alpha As Integer = -1) As Color
		Dim brightness As Integer = c.R
		brightness += c.G
		brightness += c.B
		' Assigning the Double quotient to an Integer rounds it, so brightness is the rounded
		' channel mean.
		brightness = brightness / 3
		' Light colors are shifted down and dark ones up. For (200, 200, 200) the shift becomes
		' -128, and each channel becomes (200 - 128 + 256) Mod 256 = 72.
		If brightness > 128 Then shift = shift * -1
		If alpha = -1 Or alpha > 255 Then alpha = c.A
		Return Color.FromArgb(alpha, (c.R + shift + 256) Mod 256, (c.G + shift + 256) Mod 256, (c.B + shift + 256) Mod 256)
	End Function
	Public Shared Function Equal(ByVal c0 As Color, ByVal c1 As Color) As Boolean
		' Compares only the four ARGB bytes, so a named color and an unnamed FromArgb color with
		' the same bytes count as equal here, unlike Color.Equals.
		Return If(c0.A <> c1.A OrElse c0.R <> c1.R OrElse c0.G <> c1.G OrElse c0.B <> c1.B, False, True)
	End Function
	Public Shared Function Factored(ByVal c As Color, ByVal factor As Double, ByVal ignoreAlpha As Boolean) As Color
		If Math.Abs(factor) > 1 Then Throw New Exception("'factor' argument must be between -1 and 1.")
		Dim a, r, g, b As Byte
		' A negative factor scales toward black: -0.25 turns R = 200 into 150. A positive factor
		' blends toward 255: 0.5 turns R = 100 into 127.5 + 50 = 177.5, which the Byte conversion
		' rounds to 178.
		If factor < 0 Then
			If ignoreAlpha Then a = c.A Else a = ((1.0 + factor) * c.A)
			r = ((1.0 + factor) * c.R)
			g = ((1.0 + factor) * c.G)
			b = ((1.0 + factor) * c.B)
		Else
			If ignoreAlpha Then a = c.A Else a = ((factor * 255) + (c.A * (1.0 - factor)))
			r = ((factor * 255) + (c.R * (1.0 - factor)))
			g = ((factor * 255) + (c.G * (1.0 - factor)))
			b = ((factor * 255) + (c.B * (1.0 - factor)))
		End If
		Return Color.FromArgb(a, r, g, b)
	End Function
	Public Shared Function FromHSL(ByVal hue As Integer, ByVal saturation As Integer, ByVal luminescence As Integer, Optional alpha As Byte = 255) As Color
		'Hue varies 0-360
		'Saturation and luminescence varies 0-100
		Dim h, s, l As Single
		h = hue
		s = saturation / 100.0
		l = luminescence / 100.0
		If s = 0 Then
			' With zero saturation the result is a gray whose three channels all come from
			' luminescence alone.
			Dim value As Byte = Convert.ToByte(Math1.Bounded(l * 255, 0, 255))
			Return Color.FromArgb(alpha, value, value, value)
		End If
		Dim q As Single
		' q and p are the upper and lower channel levels. Each channel is p, q, or a linear ramp
		' between them, chosen by its position tc on the hue circle.
		If l < 0.5 Then q = l * (1 + s) Else q = l + s - (l * s)
		Dim p As Single = 2.0 * l - q
		h /= 360
		Dim t(0 To 2) As Byte
		For i As Integer = 0 To 2
			Dim tc As Single
			Select Case i
				' Red is read a third of a turn ahead of the hue and blue a third behind. For hue
				' 0, saturation 100 and luminescence 50, q = 1 and p = 0; red (tc = 1/3) lands on
				' q for 255, and green and blue come out 0.
				Case 0 : tc = h + (1.0 / 3)
				Case 1 : tc = h
				Case 2 : tc = h - (1.0 / 3)
			End Select
			If tc < 0 Then tc += 1 'tc is h + 1.0/3 for red and h - 1.0/3 for blue
			If tc > 1 Then tc -= 1
			If 6.0 * tc < 1 Then
				t(i) = Convert.ToByte(255 * (p + ((q - p) * 6.0 * tc)))
			ElseIf 2.0 * tc < 1 Then
				t(i) = Convert.ToByte(255 * q)
			ElseIf 3.0 * tc < 2 Then
				t(i) = Convert.ToByte(255 * (p + ((q - p) * ((2.0 / 3) - tc) * 6)))
			Else
				t(i) = Convert.ToByte(255 * p)
			End If
		Next
		Return Color.FromArgb(alpha, t(0), t(1), t(2))
	End Function
	Public Shared Function InvertLuminescence(c As Color) As Color
		Dim hue As Single, luminescence As Single, saturation As Single
		GetHSL(c, hue, saturation, luminescence)
		' Mirrors luminescence around 50, so 30 becomes 70, while hue, saturation and alpha stay
		' the same.
		luminescence = 100 - luminescence
		Return FromHSL(hue, saturation, luminescence, c.A)
	End Function
	Public Shared Function GetComponent(ByVal c As Color, ByVal cmp As ColorComponentEnum) As Integer
		' Any component value not listed here falls out of the Select, and the function returns 0.
		Select Case cmp
			Case ColorComponentEnum.Alpha : Return c.A
			Case ColorComponentEnum.Blue : Return c.B
			Case ColorComponentEnum.Green : Return c.G
			Case ColorComponentEnum.Hue : Return GetHue(c)
			Case ColorComponentEnum.Luminescence : Return GetLuminescence(c)
			Case ColorComponentEnum.Red : Return c.R
			Case ColorComponentEnum.Saturation : Return GetSaturation(c)
		End Select
	End Function
	Public Shared Sub GetClosestColorScheme(ByVal c As Color, ByRef hE As HueEnum, ByRef lE As LuminescenceEnum)
		Dim hue As Single, luminescence As Single, saturation As Single
		GetHSL(c, hue, saturation, luminescence)
		If saturation = 0 Then ' should be gray
			hE = HueEnum.Gray
		Else ' not gray
			' Scheme k has hue k * 30, as built in GetColorSchemeColor: hue 95 gives 95 / 30 = 3.17,
			' which rounds to 3 (Lime). Math.Round rounds midpoints to even, so 11.5 gives 12, and
			' 12 (hue 345 and up) wraps to the red scheme.
			hue /= 30
			hE = Math.Round(hue, 0)
			If hE >= ColorSchemeCount Then hE = HueEnum.Red
		End If
		' Level k matches luminescence 10 * k, except that the palette uses 5 for k = 0 and 95 for
		' k = 10. Luminescence 47 gives 4.7, which rounds to 5. Rounding to even sends 25 to level
		' 2.
		luminescence /= 10
		lE = Math.Round(luminescence, 0)
	End Sub
	Public Shared Function GetColorSchemeColor(ByVal scheme As HueEnum, ByVal index As LuminescenceEnum, Optional ByVal alpha As Byte = 255) As Color
		' Builds the whole palette once; later calls only index into it.
		If hues Is Nothing Then
			Dim indices() As Integer = {5, 10, 20, 30, 40, 50, 60, 70, 80, 90, 95}
			Dim values() As HueEnum = [Enum].GetValues(GetType(HueEnum))
			hues = New Dictionary(Of HueEnum, Color())
			For Each h As HueEnum In values
				' Every HueEnum value gets an empty array of ColorIndexCount colors before any
				' array is filled.
				Dim colors() As Color = Array.CreateInstance(GetType(Color), ColorIndexCount)
				hues.Add(h, colors)
			Next
			Dim inc As Integer, grayScheme() As Color = hues(HueEnum.Gray)
			For i As Integer = 0 To ColorIndexCount - 1
				grayScheme(i) = Color1.FromHSL(0, 0, indices(i))
			Next
			' This loop runs ColorIndexCount + 1 = 12 times, one for each scheme. The i-th HueEnum
			' value gets hue i * 30 at full saturation for each luminescence in indices.
			For i As Integer = 0 To ColorIndexCount
				inc = i * 30
				Dim scheme1() As Color = hues(values(i))
				For level As Integer = 0 To ColorIndexCount - 1
					scheme1(level) = Color1.FromHSL(inc, 100, indices(level))
				Next
			Next
		End If
		' At full alpha the cached color is returned as it is; any other alpha gives a copy with
		' that alpha.
		Return If(alpha = 255, hues(scheme)(index), Color.FromArgb(alpha, hues(scheme)(index)))
	End Function
	Public Shared Sub GetHSL(ByVal c As Color, ByRef hue As Integer, ByRef saturation As Integer, ByRef luminescence As Integer)
		Dim h, s, l As Single
		Dim r As Single = c.R / 255.0
		Dim g As Single = c.G / 255.0
		Dim b As Single = c.B / 255.0
		Dim max As Single = Math1.Max({r, g, b})
		Dim min As Single = Math1.Min({r, g, b})
		l = (max + min) / 2
		Dim t = max - min
		' When max equals min the color is a gray, and hue and saturation stay 0.
		If t = 0 Then
		Else
			' t > 0 means l lies strictly between 0 and 1, so neither divisor can be zero.
			If l < 0.5 Then s = (t / 2) / l Else s = (t / 2) / (1 - l)
			' Hue sector from the dominant channel. For (255, 128, 0), l = 0.5 and s = 1, and h =
			' (0.502 - 0) / 1 * 60, which rounds to 30.
			If r = max Then
				h = ((g - b) / t)
			ElseIf g = max Then
				h = (2 + ((b - r) / t))
			ElseIf b = max Then
				h = (4 + ((r - g) / t))
			End If
			h *= 60
			If h < 0 Then h += 360
		End If
		hue = CInt(h)
		saturation = CInt(s * 100)
		luminescence = CInt(l * 100)
	End Sub
	Public Shared Function GetHue(ByVal he As HueEnum) As Integer
		' Enum value 3 gives (3 - 1) * 30 = 60 degrees.
		Return (he - 1) * 30
	End Function
	Public Shared Function GetHue(c As Color) As Integer
		Dim h As Single
		Dim r As Single = c.R / 255.0
		Dim g As Single = c.G / 255.0
		Dim b As Single = c.B / 255.0
		Dim max As Single = Math1.Max({r, g, b})
		Dim min As Single = Math1.Min({r, g, b})
		If min <> max Then
			' These are separate Ifs, so when channels tie for the maximum a later test overwrites
			' an earlier one. Ties give the same hue either way: (255, 0, 255) gives -60 + 360 =
			' 300 by both the red and the blue formula.
			If r = max Then h = ((g - b) / (max - min)) 'hue
			If g = max Then h = (2 + ((b - r) / (max - min)))
			If b = max Then h = (4 + ((r - g) / (max - min)))
			h *= 60
			If h < 0 Then h += 360
		End If
		Return CInt(h)
	End Function
	Public Shared Function GetInterpolatedColor(ByVal c0 As Color, ByVal c1 As Color, ByVal factor As Double) As Color
		If factor <= 0 Then Return c0
		If factor >= 1 Then Return c1
		' Alpha is interpolated in RGB terms. From 255 to 0 at factor 0.5 this is 127.5, which
		' rounds to 128.
		Dim a0, a1 As Double : a0 = c0.A : a1 = c1.A
		Dim h0, s0, l0 As Double : GetHSL(c0, h0, s0, l0)
		Dim h1, s1, l1 As Double : GetHSL(c1, h1, s1, l1)
		Dim a As Integer = a0 + (a1 - a0) * factor
		Dim h, s, l As Integer
		' Black, white and gray endpoints have no meaningful hue. When one endpoint is one of
		' these, hue is taken from the other endpoint instead of blended, and so is saturation if
		' the plain endpoint is black or white.
		If (l0 = 0 OrElse l0 = 100) Then
			If (l1 = 0 OrElse l1 = 100) Then
				h = 0
				s = 0
			Else
				h = CInt(h1)
				s = CInt(s1)
			End If
		ElseIf (l1 = 0 OrElse l1 = 100) Then
			If (l0 = 0 OrElse l0 = 100) Then
				h = 0
				s = 0
			Else
				h = CInt(h0)
				s = CInt(s0)
			End If
		Else
			If (s0 = 0) Then
				If (s1 = 0) Then
					h = 0
					s = 0
				Else
					h = CInt(h1)
					s = CInt(s0 + (s1 - s0) * factor)
				End If
			ElseIf (s1 = 0) Then
				If (s0 = 0) Then
					h = 0
					s = 0
				Else
					h = CInt(h0)
					s = CInt(s0 + (s1 - s0) * factor)
				End If
			Else
				' Both endpoints have color, so hue is blended linearly: 0 to 120 at factor 0.25
				' gives 30.
				h = CInt(h0 + (h1 - h0) * factor)
				s = CInt(s0 + (s1 - s0) * factor)
			End If
		End If
		' Luminescence is always blended, so black to white at factor 0.5 gives luminescence 50.
		l = CInt(l0 + (l1 - l0) * factor)
		Return FromHSL(h, s, l, CByte(a))
	End Function
	Public Shared Function GetLuminescence(ByVal c As Color) As Integer
		Dim l As Single
		Dim r As Single = c.R / 255.0
		Dim g As Single = c.G / 255.0
		Dim b As Single = c.B / 255.0
		Dim max As Single = Math1.Max({r, g, b})
		Dim min As Single = Math1.Min({r, g, b})
		' For pure red, max = 1 and min = 0, which gives 50.
		l = 100 * (max + min) / 2
		Return CInt(l)
	End Function
	Public Shared Function GetSaturation(ByVal c As Color) As Integer
		Dim s As Single
		Dim r As Single = c.R / 255.0
		Dim g As Single = c.G / 255.0
		Dim b As Single = c.B / 255.0
		Dim max As Single = Math1.Max({r, g, b})
		Dim min As Single = Math1.Min({r, g, b})
		Dim l As Single = (max + min) / 2
		If min <> max Then
			' This is the same saturation as GetHSL computes, written with max and min. For (255,
			' 128, 0), l = 0.5, which gives (1 - 0) / (2 - 1) = 1, so the result is 100.
			If l < 0.5 Then s = (max - min) / (max + min) Else s = (max - min) / (2.0 - max - min)
		End If
		Return CInt(s * 100) 'saturation
	End Function
	Public Shared Function Grayscale(ByVal c As Color) As Color
		Dim hue As Single, luminescence As Single, saturation As Single
		GetHSL(c, hue, saturation, luminescence)
		' Zero saturation sends FromHSL down its gray branch, so only the luminescence is kept.
		Return FromHSL(hue, 0, luminescence, c.A)
	End Function
	Public Shared Function IncrementHue(ByVal c As Color, Optional ByVal increment As Integer = 50) As Color
		Dim h, s, l As Integer
		GetHSL(c, h, s, l)
		' A negative increment is moved into the positive range first: -30 becomes 330.
		While increment < 0 : increment += 360 : End While
		' Hue 340 plus 50 is 390, which wraps to 30.
		h += increment : While h > 360 : h -= 360 : End While
		Return FromHSL(h, s, l, c.A)
	End Function
	Public Shared Function Negative(ByVal c As Color, Optional ByVal alpha As Integer = -1) As Color
		If alpha = -1 Or alpha > 255 Then alpha = c.A
		' Inverts each channel; alpha follows the same default rule as in Contrast.
		Return color.FromArgb(alpha, 255 - c.R, 255 - c.G, 255- c.B)
	End Function
	Public Shared Function Parse(ByVal s As String) As Color
		Dim c As Color
		' When parsing fails the result is the default Color value, with all channels 0 and no
		' name.
		Return If(TryParse(s, c), c, Nothing)
	End Function
	Public Shared Function RemoveTransparency(ByVal c As Color, ByVal backColor As Color) As Color
		' The color's alpha becomes the weight given to the color against the background.
		Dim a As Single = c.A / 255.0
		Dim hueB, satB, lumB As Single
		GetHSL(backColor, hueB, satB, lumB)
		Dim hue, sat, lum As Single
		GetHSL(c, hue, sat, lum)
		' Black, white and gray colors get hue and saturation 0. A background like that takes the
		' color's hue and saturation, so only luminescence is blended.
		If ((sat = 0) OrElse ((lum = 0) OrElse (lum = 100))) Then hue = 0 : sat = 0
		If (((satB = 0) OrElse ((lumB = 0) OrElse (lumB = 100)))) Then hueB = hue : satB = sat
		hue = hue * a + hueB * (1 - a)
		sat = sat * a + satB * (1 - a)
		' Luminescence 80 at alpha 128 over a background of 20 gives about 80 * 0.502 + 20 * 0.498
		' = 50.1.
		lum = lum * a + lumB * (1 - a)
		' FromHSL is called with its default alpha 255, so the result is opaque.
		Return Color1.FromHSL(hue, sat, lum)
	End Function
	Public Shared Function SetComponent(ByVal c As Color, ByVal cmp As ColorComponentEnum, ByVal value As Integer) As Color
		Select Case cmp
			Case ColorComponentEnum.Alpha, ColorComponentEnum.Red, ColorComponentEnum.Green, ColorComponentEnum.Blue
				' An out-of-range channel value returns the color unchanged instead of raising an
				' error.
				If value < 0 OrElse value > 255 Then Return c
				Select Case cmp
					Case ColorComponentEnum.Alpha : Return Color.FromArgb(value, c.R, c.G, c.B)
					Case ColorComponentEnum.Red : Return Color.FromArgb(c.A, value, c.G, c.B)
					Case ColorComponentEnum.Green : Return Color.FromArgb(c.A, c.R, value, c.B)
					Case ColorComponentEnum.Blue : Return Color.FromArgb(c.A, c.R, c.G, value)
				End Select
			Case ColorComponentEnum.Hue, ColorComponentEnum.Saturation, ColorComponentEnum.Luminescence
				Dim h, s, l As Integer
				GetHSL(c, h, s, l)
				Select Case cmp
					Case ColorComponentEnum.Hue
						' Hue is wrapped by at most one turn, so -30 becomes 330 and 400 becomes
						' 40.
						If value < 0 Then value += 360
						If value > 360 Then value -= 360
						Return FromHSL(value, s, l, c.A)
					Case ColorComponentEnum.Saturation
						' Saturation and luminescence are clamped to 0-100 instead of wrapped.
						If value < 0 Then value = 0 Else If value > 100 Then value = 100
						Return FromHSL(h, value, l, c.A)
					Case ColorComponentEnum.Luminescence
						If value < 0 Then value = 0 Else If value > 100 Then value = 100
						Return FromHSL(h, s, value, c.A)
				End Select
		End Select
	End Function
	Public Shared Function ShiftLuminescence(ByVal c As Color, Optional ByVal shift As Integer = 10, Optional ByVal alpha As Integer = -1) As Color
		Dim h, s, l As Integer
		GetHSL(c, h, s, l)
		Dim a As Integer
		' The new luminescence is clamped at 100 going up and at 0 going down.
		If shift > 0 Then
			l = Math.Min(100, l + shift)
		Else
			l = Math.Max(0, l + shift)
		End If
		a = alpha
		If alpha = -1 Then a = c.A
		Return FromHSL(h, s, l, CByte(a))
	End Function
	Public Shared Function TryParse(ByVal s As String, ByRef c As Color) As Boolean
		Dim i As Integer
		' A plain integer is read as packed ARGB, so "255" gives alpha 0 and blue 255.
		If Integer.TryParse(s, i) Then
			c = Color.FromArgb(i)
			Return True
		ElseIf s Like "*A=*,*R=*,*G=*,*B=*" Then
			' Splitting Color's ToString text "Color [A=255, R=1, G=2, B=3]" on brackets, equals
			' signs and commas leaves the four numbers at indices 2, 4, 6 and 8. Byte.TryParse
			' accepts the spaces around them.
			Dim split() As String = s.Split("[]=,".ToCharArray)
			Dim a, r, g, b As Byte
			If split.Length < 9 OrElse Not (Byte.TryParse(split(2), a) AndAlso Byte.TryParse(split(4), r) AndAlso Byte.TryParse(split(6), g) AndAlso Byte.TryParse(split(8), b)) Then Return False
			c = Color.FromArgb(a, r, g, b)
			Return True
		ElseIf s Like "Color [[]*[]]" Then
			Dim name As String = s.Substring("Color [".Length, s.Length - "Color [".Length - 1)
			' Reads the "Color [Name]" form. This returns True even if the name is not a known
			' color.
			c = Color.FromName(name)
			Return True
		ElseIf s Like "*,*,*" Then
			Dim b As Byte, split() As String = s.Split(",".ToCharArray)
			For Each str As String In split
				' Every part must be a byte before the count decides between the R,G,B and A,R,G,B
				' orders.
				If Not Byte.TryParse(str, b) Then Return False
			Next
			If split.Length = 3 Then
				c = Color.FromArgb(split(0), split(1), split(2))
				Return True
			ElseIf split.Length = 4 Then
				c = Color.FromArgb(split(0), split(1), split(2), split(3))
				Return True
			Else
				Return False
			End If
		Else
			' A bare name is accepted only if it is a known color; an unknown name falls through
			' to False.
			c = Color.FromName(s.Trim)
			If c.IsKnownColor Then Return True
		End If
		Return False
	End Function
End Class
