' Builds .NET custom numeric format strings and formats Doubles with them. The choice follows the
' value's base-10 magnitude: a plain, grouped or scientific pattern per band, or, for two values,
' just enough digits that they print differently. NumberFormat(decimals) produces a signed
' scientific pattern, and ParseNumberFormat turns a sample numeric string into a digit pattern.
Partial Public Class Math1
	Public Shared Function Format(ByVal n As Double) As String
		Return n.ToString(Math1.NumberFormat(n))
	End Function
	Public Shared Function GetString(ByVal n As Double) As String
		Return n.ToString(Math1.NumberFormat(n))
	End Function
	Public Shared Function GetString(ByVal n As Double, ByVal format As String) As String
		' "auto" picks a pattern from the value's magnitude with fixed rather than optional
		' decimals.
		If format = "auto" Then
			format = Math1.NumberFormat(n, False)
		End If
		Return n.ToString(format)
	End Function
	Public Shared Function IsNumericString(s As String) As Boolean
		Dim d As Double
		Return Double.TryParse(s, d)
	End Function
	Public Shared Function NumberFormat(ByVal decimals As Integer) As String
		If decimals < 0 Then Throw New Exception("Number of decimals must be greater that or equal to zero.")

		Dim s As String
		' For 3 decimals, "0." padded to length 5 is "0.000", giving "+0.000e+00;-0.000e+00".
		s = "0.".PadRight(decimals + 2, "0")
		Return "+" & s & "e+00;-" & s & "e+00"
	End Function
	Public Shared Function NumberFormat(ByVal number As Double) As String
		Return NumberFormat(number, True)
	End Function
	''' <summary>
	''' Case bands are tested in order on log10 of |number|, with zero counting as 0. 1234.5 (log
	''' 3.09) gets "#,##0", and 0.005 (log -2.3) misses the earlier bands and gets "0.####". NaN
	''' matches no band and yields an empty string.
	''' </summary>
	Public Shared Function NumberFormat(ByVal number As Double, ByVal decimalsOptional As Boolean) As String
		Dim retVal As String = ""
		Dim log10 As Double
		If number = 0.0 Then
			log10 = 0
		Else
			log10 = System.Math.Log10(System.Math.Abs(number))
		End If
		If decimalsOptional Then
			Select Case log10
				Case Is > 9
					retVal = "0.###e+00"
				Case Is > 2
					retVal = "#,##0"
				Case Is > 1
					retVal = "0.#"
				Case -1 To 1
					retVal = "0.##"
				Case Is < -3
					retVal = "0.###e+00"
				Case Is < -2
					retVal = "0.####"
				Case Is < -1
					retVal = "0.###"
			End Select
		Else
			Select Case log10
				Case Is > 10
					retVal = "0.000e+00"
				Case Is > 2
					retVal = "#,##0"
				Case Is > 1
					retVal = "0.0"
				Case -1 To 1
					retVal = "0.00"
				Case Is < -3
					retVal = "0.000e+00"
				Case Is < -2
					retVal = "0.0000"
				Case Is < -1
					retVal = "0.000"
			End Select
		End If

		Return retVal
	End Function
	''' <summary>
	''' Outside 1e-3..1e10 this uses scientific notation with significantFigures + 1 decimals.
	''' Otherwise it adds decimals after a grouped integer for the figures beyond the rounded
	''' magnitude, or leading decimal zeros for small values. For 123 with 5 figures the power
	''' rounds to 2, adding ".000". Zero has log10 = -Infinity and goes scientific.
	''' </summary>
	Public Shared Function NumberFormat(ByVal number As Double, significantFigures As Integer) As String
		Dim power As Double
		power = System.Math.Log10(System.Math.Abs(number))
		If power > 10 Or power < -3 Then
			Return NumberFormat(significantFigures + 1)
		End If
		Dim retVal As String
		If power > 0 Then
			power = Math.Floor(power + 0.5)
			retVal = "#,##0"
			If significantFigures > power Then
				retVal &= ".0".PadRight(significantFigures - power + 1, "0")
			End If
		Else
			power = Math.Floor(Math.Abs(power) + 0.5)
			retVal = "0." & "0".PadRight(power, "0") & "0".PadRight(significantFigures, "0")
		End If
		Return retVal
	End Function
	''' <summary>
	''' Chooses enough digits that the two values print differently. Outside the plain band, digits
	''' are appended to a scientific mantissa; otherwise the count is ceil(-log10 of the
	''' difference). For 0.5 and 0.52 the difference 0.02 needs 2 digits, giving "0.###" with
	''' optional decimals.
	''' </summary>
	Public Shared Function NumberFormat(ByVal number0 As Double, number1 As Double, decimalsOptional As Boolean) As String
		'mantissa (commas and decimals positions)
		If number0 = number1 Then Return NumberFormat(number0, decimalsOptional)
		If IsInfiniteOrNaN(number0) OrElse IsInfiniteOrNaN(number1) Then Return ""

		Dim retVal As String
		Dim lastDigit As String
		Dim num As Double
		If decimalsOptional Then
			lastDigit = "#"
		Else
			lastDigit = "0"
		End If
		retVal = ""
		num = System.Math.Max(System.Math.Abs(number0), System.Math.Abs(number1))
		If num > 0 Then num = System.Math.Log10(num)
		Dim suffix As String
		If num > 10 OrElse num < -3 Then
			suffix = "e+00"
			retVal = "0.0"
			' Adds digits until the numbers print differently, stopping at the 17 significant
			' digits a Double can hold.
			While number0.ToString(retVal & suffix) = number1.ToString(retVal & suffix) AndAlso retVal.Length < 18
				retVal &= lastDigit
			End While
			Return retVal & suffix
		End If

		If num > 2 Then
			retVal = "#,##0"
			If number0.ToString(retVal) <> number1.ToString(retVal) Then Return retVal
			retVal &= "." & lastDigit
		Else
			retVal = "0." & lastDigit
		End If

		If number1 > number0 Then
			num = number1 - number0
		Else
			num = number0 - number1
		End If
		num = -System.Math.Log10(num)
		Dim i As Integer
		Dim padCount As Integer
		padCount = CType(System.Math.Ceiling(num), Integer)
		For i = 1 To padCount
			retVal &= lastDigit
		Next

		Return retVal
	End Function
	''' <summary>
	''' Maps a sample string to a pattern: '.' is kept and other characters become digit
	''' placeholders. Before the point only the first one is kept unless constWidthBeforeDecimal is
	''' set; after it, '#' is used when leanAfterDecimal is set. "123.45" gives "0.00", or "0.##"
	''' when lean, or "000.00" with constant width.
	''' </summary>
	Public Shared Function ParseNumberFormat(s As String, leanAfterDecimal As Boolean, constWidthBeforeDecimal As Boolean) As String
		Dim retVal As String = ""
		Dim afterDecimal As Boolean = False
		Dim c As Char
		Dim i As Integer
		Dim sArray As String = s
		For i = 0 To sArray.Length - 1
			c = sArray(i)
			If c = "." Then
				retVal &= c
				afterDecimal = True
				Continue For
			End If
			If afterDecimal AndAlso leanAfterDecimal Then
				retVal &= "#"
				Continue For
			End If
			If retVal <> "" Then
				If afterDecimal Then
					'do nothing
				ElseIf Not constWidthBeforeDecimal Then
					Continue For
				End If
			End If
			retVal &= "0"
		Next

		Return retVal
	End Function
End Class
