' Shared numeric helpers: trapezoidal area under sampled curves, clamping and rounding to a base,
' cubic and quadratic roots, summary statistics over arrays or IEnumerables, and counting and
' enumerating combinations. AreaBtwn clips both curves to their common x range with Min and Max,
' integrates each with IntegrateCurve, and subtracts the two areas. IntegrateCurve uses Linterp
' for its partial end segments. The two delegate types let callers pass a function plus an opaque
' args object to CalculateArray, CalculateSummation, CountIf and the integration routines, with
' IntegrationArgs choosing the step and rule. Combinations is its own enumerator, and its Count
' comes from Choose.
Partial Public Class Math1
	''' <summary>
	''' Default integration step for IntegrationArgs and default fuzz for SolveQuadratic, where it
	''' is square-rooted to a 0.001 tolerance; Math1Normal also uses it as the lognormal lower
	''' integration limit.
	''' </summary>
	Public Const EPS As Double = 0.000001
	''' <summary>
	''' These format strings have a positive;negative section pair, so the sign is printed
	''' explicitly and values appear in scientific notation with a fixed mantissa length, for
	''' writing numbers at full precision.
	''' </summary>
	Public Const DecimalFormatFullPrecision As String = "+0.0000000000000000000000000000E+000;-0.0000000000000000000000000000E+000"
	Public Const DoubleFormatFullPrecision As String = "+0.0000000000000000E+000;-0.0000000000000000E+000"
	Public Const SingleFormatFullPrecision As String = "+0.00000000E+00;-0.00000000E+00"


	'Util
	Public Shared Function AreaBtwn(xValues0() As Double,
							yValues0() As Double,
							xValues1() As Double,
							yValues1() As Double) As Double

		' Clips to the overlap of both curves' x ranges so neither curve is integrated outside its
		' own samples; e.g. curve 0 over 0..10 and curve 1 over 2..8 are both integrated over
		' 2..8.
		Dim xMin As Double = Math.Max(Math1.Min(xValues0), Math1.Min(xValues1))
		Dim xMax As Double = Math.Min(Math1.Max(xValues0), Math1.Max(xValues1))

		Dim area0 As Double = CType(Math1.IntegrateCurve(xValues0, yValues0, xMin, xMax), Double)
		Dim area1 As Double = CType(Math1.IntegrateCurve(xValues1, yValues1, xMin, xMax), Double)
		' Signed result: positive when curve 1 encloses more area than curve 0 over the shared
		' range.
		Return area1 - area0
	End Function
	Public Shared Function AreaBtwn(xValues0() As Double,
							yValues0() As Double,
							xValues1() As Double,
							yValues1() As Double,
							xmin As Double,
							xmax As Double) As Double

		' Caller limits can only narrow the range; they are intersected with both curves' x
		' ranges.
		xmin = Math1.Max(xmin, Math1.Min(xValues0), Math1.Min(xValues1))
		xmax = Math1.Min(xmax, Math1.Max(xValues0), Math1.Max(xValues1))
		Dim area0 As Double = CType(Math1.IntegrateCurve(xValues0, yValues0, xmin, xmax), Double)
		Dim area1 As Double = CType(Math1.IntegrateCurve(xValues1, yValues1, xmin, xmax), Double)
		Return area1 - area0
	End Function
	''' <summary>
	''' Trapezoidal integral of piecewise-linear data from xmin to xmax, with xValues ascending and
	''' xmin below the last sample. No return type is declared, so the result is an Object and
	''' AreaBtwn converts it with CType. Example: x = {0, 1, 2}, y = x, from 0.5 to 1.5 gives a
	''' leading piece 0.5 * (0.5 + 1) / 2 = 0.375 plus a closing piece 0.5 * (1 + 1.5) / 2 = 0.625,
	''' total 1.0.
	''' </summary>
	Public Shared Function IntegrateCurve(xValues As Double(), yValues As Double(), xmin As Double, xmax As Double)
		If Not xValues.Length = yValues.Length Then Throw New ArgumentException("xr.Length <> yr.Length")

		Dim retVal As Double
		Dim i0 As Integer = 0
		' Advances past every sample at or below xmin and then steps back one, leaving i0 on the
		' last sample not above xmin; e.g. xmin 0.5 in {0, 1, 2} leaves i0 = 0.
		While xmin >= xValues(i0)
			i0 += 1
		End While
		i0 -= 1

		Dim dx As Double
		Dim x0 As Double
		Dim x1 As Double
		Dim y0 As Double
		Dim y1 As Double

		' Leading partial trapezoid from xmin to the next sample, with its left height
		' interpolated.
		x0 = xmin
		x1 = xValues(i0 + 1)
		y0 = Linterp(x0, xValues, yValues)
		y1 = yValues(i0 + 1)
		dx = x1 - x0
		retVal = dx * (y0 + y1) / 2.0
		i0 += 1
		' Adds whole trapezoids while the next sample still lies strictly below xmax.
		While i0 < xValues.Length - 1 AndAlso xmax > xValues(i0 + 1)
			x0 = xValues(i0)
			x1 = xValues(i0 + 1)
			y0 = yValues(i0)
			y1 = yValues(i0 + 1)
			dx = x1 - x0
			retVal += dx * (y0 + y1) / 2.0
			i0 += 1
		End While
		' Closing partial trapezoid up to xmax; skipped when xmax falls exactly on the current
		' sample, since that piece would have zero width.
		If xmax <> xValues(i0) Then
			x0 = xValues(i0)
			x1 = xmax
			y0 = yValues(i0)
			y1 = Linterp(x1, xValues, yValues)
			dx = x1 - x0
			retVal += dx * (y0 + y1) / 2.0
		End If
		Return retVal
	End Function
	''' <summary>
	''' Clamps n between two bounds given in either order: when n1 &lt; n0 the roles swap, so
	''' Bounded(5, 3, 1) returns 3. FitLogNormal depends on this when a negative guess makes its
	''' lower bound the larger one.
	''' </summary>
	Public Shared Function Bounded(ByVal n As Double, ByVal n0 As Double, ByVal n1 As Double) As Double
		If n1 < n0 Then
			Return Math.Max(Math.Min(n, n0), n1)
		End If
		Return Math.Min(Math.Max(n, n0), n1)
	End Function
	''' <summary>
	''' Unlike the Double overload, reversed bounds throw instead of being swapped.
	''' </summary>
	Public Shared Function Bounded(ByVal n As Integer, ByVal min As Integer, ByVal max As Integer) As Integer
		If max < min Then
			Throw New ArgumentOutOfRangeException("Maximum value must be greater than or equal to minimum value.")
		End If
		Return Math.Min(Math.Max(n, min), max)
	End Function
	''' <summary>
	''' Evaluates the delegate at each x, passing the same args object through untouched, into a new
	''' array the length of xValues.
	''' </summary>
	Public Shared Function CalculateArray(function1 As NumericalFunctionDelegate, xValues As Double(), args As Object) As Double()
		Dim retVal(xValues.Length - 1) As Double
		For i As Integer = 0 To xValues.Length - 1
			retVal(i) = function1(xValues(i), args)
		Next
		Return retVal
	End Function
	Public Shared Function CalculateProduct(function1 As NumericalFunctionDelegate, xValues As Double(), args As Object) As Double
		' Starts at 1, so an empty xValues yields 1; CalculateSummation yields 0 for the same
		' case.
		Dim retVal As Double = 1.0
		For i As Integer = 0 To xValues.Length - 1
			retVal *= function1(xValues(i), args)
		Next
		Return retVal
	End Function
	Public Shared Function CalculateSummation(function1 As NumericalFunctionDelegate, xValues As Double(), args As Object) As Double
		Dim retVal As Double
		For i As Integer = 0 To xValues.Length - 1
			retVal += function1(xValues(i), args)
		Next
		Return retVal
	End Function
	Public Shared Function CubeRoot(ByVal d As Double) As Double
		' Math.Pow returns NaN for a negative base with a fractional exponent, so this is a real
		' cube root only for d >= 0; SolveCubic passes it non-negative values and restores signs
		' itself.
		Return Math.Pow(d, 1 / 3)
	End Function
	''' <summary>
	''' Writes into the caller's array instead of allocating, so retValues must be at least as long
	''' as xValues.
	''' </summary>
	Public Shared Sub EvaluateFunctionRange(function1 As NumericalFunctionDelegate, xValues As Double(), args As Object, ByRef retValues As Double())
		For i As Integer = 0 To xValues.Length - 1
			retValues(i) = function1(xValues(i), args)
		Next
	End Sub
	''' <summary>
	''' Returns the element nearest to number; the strict comparison keeps the earlier one on ties,
	''' so Closest(2.5, 1, 2, 3, 4) returns 2. An empty list fails at numbers(0).
	''' </summary>
	Public Shared Function Closest(number As Double, ParamArray numbers As Integer()) As Integer
		Dim minDist As Double
		Dim minIndex As Integer
		Dim dist As Double
		For i As Integer = 0 To numbers.Length - 1
			dist = Math.Abs(number - numbers(i))
			If i = 0 OrElse dist < minDist Then
				minIndex = i
				minDist = dist
			End If
		Next
		Return numbers(minIndex)
	End Function
	Public Shared Function Closest(number As Double, ParamArray numbers As Double()) As Double
		Dim minDist As Double
		Dim minIndex As Integer
		Dim dist As Double
		For i As Integer = 0 To numbers.Length - 1
			dist = Math.Abs(number - numbers(i))
			If i = 0 OrElse dist < minDist Then
				minIndex = i
				minDist = dist
			End If
		Next
		Return numbers(minIndex)
	End Function
	''' <summary>
	''' Steps from firstNumber toward lastNumber by |spacing|; the direction comes from the sign of
	''' lastNumber - firstNumber, not of spacing. The count conversion rounds to nearest rather than
	''' truncating. E.g. 0 to 1 by 0.25 gives count 5: 0, 0.25, 0.5, 0.75, 1. Going from 1 to 0
	''' gives the same values descending, and equal endpoints give a single element.
	''' </summary>
	Public Shared Function GetNumberRange(firstNumber As Double, lastNumber As Double, spacing As Double) As Double()
		Dim retVal() As Double
		Dim interval As Double = Math.Abs(spacing)
		Dim diff As Double = lastNumber - firstNumber
		Dim sign As Double = Math.Sign(diff)
		Dim count As Integer = CType((1.0 + Math.Abs(diff) / interval), Integer)
		ReDim retVal(count - 1)
		For i As Integer = 0 To count - 1
			retVal(i) = firstNumber + interval * i * sign
		Next
		Return retVal
	End Function
	''' <summary>
	''' Divides the span into arrayLength - 1 equal gaps so both endpoints are included: 0 to 1 with
	''' length 5 gives 0, 0.25, 0.5, 0.75, 1.
	''' </summary>
	Public Shared Function GetNumberRange(firstNumber As Double, lastNumber As Double, arrayLength As Integer) As Double()
		Dim diff As Double = lastNumber - firstNumber
		Dim interval As Double = diff / (arrayLength - 1)
		Dim retVal(arrayLength - 1) As Double
		For i As Integer = 0 To arrayLength - 1
			retVal(i) = firstNumber + interval * i
		Next
		Return retVal
	End Function
	Public Shared Function IsInfiniteOrNaN(ByVal n As Double) As Boolean
		If Double.IsNaN(n) OrElse Double.IsInfinity(n) Then
			Return True
		End If
		Return False
	End Function
	Public Shared Function Ln(ByVal n As Double) As Double
		Return Math.Log(n)
	End Function
	''' <summary>
	''' Negative decimals round at zero decimals to a multiple of 10 ^ |numberOfDecimals + 1|. So -2
	''' gives base 10 and 1234.4 becomes 1230, while -1 gives base 1, which is plain whole-number
	''' rounding.
	''' </summary>
	Public Shared Function Round(number As Double, numberOfDecimals As Integer) As Double
		If numberOfDecimals < 0 Then
			Return Math1.Round(number, 0, RoundOptionEnum.Closest, 10.0 ^ Math.Abs(numberOfDecimals + 1))
		End If
		Return Math1.Round(number, numberOfDecimals, RoundOptionEnum.Closest, 1)
	End Function
	Public Shared Function Round(number As Double, numberOfDecimals As Integer, roundOption As RoundOptionEnum) As Double
		Return Math1.Round(number, numberOfDecimals, roundOption, 1)
	End Function
	Public Shared Function Round(number As Double, numberOfDecimals As Integer, base As Double) As Double
		Return Math1.Round(number, numberOfDecimals, RoundOptionEnum.Closest, base)
	End Function
	''' <summary>
	''' Scales by 10 ^ numberOfDecimals, rounds to an integer per roundOption, snaps that integer to
	''' a multiple of base, then scales back. E.g. 3.14159 with 2 decimals, Closest, base 5: 314 has
	''' remainder 4, which is not below 2.5, so it rises to 315 and 3.15 is returned. Math.Round
	''' here rounds midpoints to even.
	''' </summary>
	Public Shared Function Round(number As Double, numberOfDecimals As Integer, roundOption As RoundOptionEnum, base As Double) As Double
		Dim nn As Double
		Dim lastBaseDigit As Integer

		Select Case roundOption
			Case RoundOptionEnum.Closest
				nn = Math.Round(number * 10.0 ^ numberOfDecimals, 0)
				' VB Mod keeps the dividend's sign, so adding base and taking Mod again gives a
				' remainder in 0..base - 1 for negatives too: -7 with base 5 gives 3, and Closest
				' then moves it to -5.
				lastBaseDigit = CType(((nn Mod base) + base) Mod base, Integer)
				If lastBaseDigit < base / 2 Then
					nn -= lastBaseDigit
				Else
					nn += base - lastBaseDigit
				End If
			Case RoundOptionEnum.Up
				' Up: ceiling first, then raise to the next multiple of base unless already on
				' one.
				nn = Math.Ceiling(number * 10.0 ^ numberOfDecimals)
				lastBaseDigit = CType(((nn Mod base) + base) Mod base, Integer)
				If lastBaseDigit <> 0 Then nn += base - lastBaseDigit
			Case RoundOptionEnum.Down
				' Down: floor first, then drop to the multiple of base at or below.
				nn = Math.Floor(number * 10.0 ^ numberOfDecimals)
				lastBaseDigit = CType(((nn Mod base) + base) Mod base, Integer)
				nn -= lastBaseDigit
		End Select

		Return nn / 10.0 ^ numberOfDecimals
	End Function
	''' <summary>
	''' Counts the integer part as one digit, then peels fractional digits off by repeated
	''' subtract-and-times-ten, stopping at the first zero digit. 3.25 gives 3 (3, 2, 5); 3.05 gives
	''' 1 because the next digit is 0; values below 1 give 0.
	''' </summary>
	Public Shared Function SigFigs(n As Double) As Integer
		Dim nn As Double = Math.Abs(n)
		Dim a As Integer = Math.Floor(nn)
		Dim i As Integer = 0
		Do Until a = 0
			i += 1
			nn -= a
			nn *= 10.0
			a = Math.Floor(nn)
		Loop
		Return i
	End Function
	''' <summary>
	''' Roots of a*x^3 + b*x^2 + c*x + d, shifted by p = -b / 3a. When s &lt; 0 there are three real
	''' roots, taken from the trigonometric form; otherwise one real root is returned plus two NaN.
	''' For (x-1)(x-2)(x-3): p = 2, q = 0, r = 11/3, s = -1/27, u = 1/sqrt(3) and v = pi/6, giving
	''' 3, 1, 2 in that order. With a = 0 the quadratic solver's shorter array is returned.
	''' </summary>
	Public Shared Function SolveCubic(a As Double, b As Double, c As Double, d As Double) As Double()
		If a = 0 Then Return SolveQuadratic(b, c, d)
		Dim p As Double = -b / 3 / a
		Dim q As Double = p ^ 3 + (b * c - 3.0 * a * d) / 6.0 / a ^ 2.0
		Dim r As Double = c / 3 / a
		Dim s As Double = q ^ 2.0 + (r - p ^ 2.0) ^ 3.0
		Dim retVal(2) As Double

		If s < 0 Then
			'Three real roots
			s = Math.Sqrt(Math.Abs(s))
			Dim u As Double = Math1.CubeRoot(Math.Sqrt(q ^ 2.0 + s ^ 2.0))
			Dim v As Double = Math.Atan2(s, q) / 3.0
			Dim ONE_13 As Double = 2 * Math.PI / 3
			retVal(0) = 2 * u * Math.Cos(v) + p
			retVal(1) = u * (Math.Cos(v + ONE_13) + Math.Cos(-v + 2 * ONE_13)) + p
			retVal(2) = u * (Math.Cos(v + 2 * ONE_13) + Math.Cos(-v + ONE_13)) + p
		Else
			s = Math.Sqrt(s)
			If q + s >= 0 AndAlso q - s >= 0 Then
				'One real root
				retVal(0) = p + Math1.CubeRoot(q + s) + Math1.CubeRoot(q - s)
				' NaN fills the slots of roots that are not real, so the array keeps three slots.
				retVal(1) = Double.NaN
				retVal(2) = Double.NaN
			ElseIf (q + s) < 0 AndAlso (q - s) > 0 Then
				' The coefficients are passed to IO1.TryWriteDumpMsg and NaN is returned for all
				' three roots.
				IO1.TryWriteDumpMsg("SolveCubic", "SolveCubic, unpredicted scenario: (q + s) < 0 AndAlso (q - s) > 0" & vbLf & _
									  "a=" & a.ToString & vbLf & _
									  "b=" & b.ToString & vbLf & _
									  "c=" & c.ToString & vbLf & _
									  "d=" & d.ToString)
				retVal(0) = Double.NaN
				retVal(1) = Double.NaN
				retVal(2) = Double.NaN
			ElseIf (q + s) > 0 AndAlso (q - s) < 0 Then
				'One real root
				Const ONE_13 As Double = Math.PI
				' Math.Cos(3 * pi) is -1, so this subtracts the cube root of |q - s|. That gives
				' the real cube root of the negative q - s without passing a negative value to
				' CubeRoot.
				retVal(0) = p + Math1.CubeRoot(q + s) + Math1.CubeRoot(Math.Abs(q - s)) * Math.Cos(ONE_13 * 3)
				retVal(1) = Double.NaN
				retVal(2) = Double.NaN
			ElseIf (q + s) <= 0 AndAlso (q - s) < 0 Then
				'One real root
				Const ONE_13 As Double = Math.PI
				' Both cube-root arguments are non-positive here, so both are taken on absolute
				' values and negated together by cos(3 pi) = -1.
				retVal(0) = p + (Math1.CubeRoot(Math.Abs(q + s)) + Math1.CubeRoot(Math.Abs(q - s))) * Math.Cos(ONE_13 * 3)
				retVal(1) = Double.NaN
				retVal(2) = Double.NaN
			End If
		End If
		Return retVal
	End Function
	Public Shared Function SolveQuadratic(a As Double, b As Double, c As Double) As Double()
		' The default fuzz EPS becomes a discriminant tolerance of 0.001 after the square root
		' below.
		Return SolveQuadratic(a, b, c, EPS)
	End Function
	''' <summary>
	''' Returns two NaN when the discriminant is below -sqrt(fuzz), one repeated root when it lies
	''' in [-sqrt(fuzz), 0], and otherwise two real roots, larger first when a &gt; 0. E.g. x^2 - 3x
	''' + 2 has disc = 1 and roots 2 and 1. The result length varies, so callers must check it.
	''' </summary>
	Public Shared Function SolveQuadratic(a As Double, b As Double, c As Double, fuzz As Double) As Double()
		Dim disc As Double = b ^ 2 - 4 * a * c
		fuzz = Math.Sqrt(fuzz)
		If disc < -fuzz Then
			Dim retVal(1) As Double
			retVal(0) = Double.NaN
			retVal(1) = Double.NaN
			Return retVal
		ElseIf disc <= 0 Then
			Dim retVal(0) As Double
			retVal(0) = -b / 2 / a
			Return retVal
		End If
		disc = Math.Sqrt(disc)
		Dim retVal2(1) As Double
		retVal2(0) = (-b + disc) / 2 / a
		retVal2(1) = (-b - disc) / 2 / a
		Return retVal2
	End Function
	''' <summary>
	''' Counts the xValues for which the predicate returns True; args is passed through unchanged.
	''' </summary>
	Public Shared Function CountIf(testFunction As BooleanFunctionDelegate, xValues As Double(), args As Object) As Integer
		Dim retVal As Integer
		For i As Integer = 0 To xValues.Length - 1
			If testFunction(xValues(i), args) Then
				retVal += 1
			End If
		Next
		Return retVal
	End Function
	''' <summary>
	''' Geometric mean as exp of the mean natural log: {1, 4, 16} gives exp((0 + 1.386 + 2.773) / 3)
	''' = 4. Values must be positive; an empty sequence gives 0 / 0 = NaN.
	''' </summary>
	Public Shared Function Geomean(values As IEnumerable) As Double
		Dim count As Integer
		Dim value As Double
		Dim lnSum As Double
		For Each value In values
			lnSum += Math.Log(value)
			count += 1
		Next

		Return Math.Exp(lnSum / count)
	End Function
	''' <summary>
	''' Finds both extremes in one pass; an empty sequence leaves retMax and retMin as the caller
	''' passed them.
	''' </summary>
	Public Shared Sub GetExtrema(values As IEnumerable, ByRef retMax As Double, ByRef retMin As Double)
		Dim first As Boolean = True
		Dim value As Double
		For Each value In values
			If first Then
				retMin = value
				retMax = value
				first = False
			Else
				retMin = Math.Min(retMin, value)
				retMax = Math.Max(retMax, value)
			End If
		Next
	End Sub
	''' <summary>
	''' Defaults to scanning from the last segment backward.
	''' </summary>
	Public Shared Function Linterp(x As Double, XData As Double(), YData As Double()) As Double
		Return Linterp(x, XData, YData, False)
	End Function
	''' <summary>
	''' Finds a segment whose ends bracket x using (x - xa) * (x - xb) &lt;= 0, which works for
	''' ascending or descending XData, then interpolates. The scan direction decides which segment
	''' wins when several bracket x. An exact hit on a sample returns its y unchanged, and x outside
	''' every segment returns 0. E.g. X = {0, 10, 20}, Y = {0, 100, 400}, x = 15 scanned from the
	''' end: 400 + (-5)(-300)/(-10) = 250.
	''' </summary>
	Public Shared Function Linterp(x As Double, XData As Double(), YData As Double(), startFromBeginning As Boolean) As Double
		Dim i As Integer
		Dim done As Boolean
		Dim xa As Double
		Dim xb As Double
		Dim ya As Double
		Dim yb As Double

		If startFromBeginning Then
			i = 0
			While (Not done) And i < XData.Length - 1
				xa = XData(i)
				xb = XData(i + 1)
				ya = YData(i)
				yb = YData(i + 1)
				If (x - xa) * (x - xb) <= 0 Then done = True
				i += 1
			End While
		Else
			i = XData.Length - 1
			While (Not done) And i > 0
				xa = XData(i)
				xb = XData(i - 1)
				ya = YData(i)
				yb = YData(i - 1)
				If (x - xa) * (x - xb) <= 0 Then done = True
				i -= 1
			End While
		End If
		If done Then
			If x = xa Then
				Return ya
			ElseIf x = xb Then
				Return yb
			Else
				Return ya + (x - xa) * (yb - ya) / (xb - xa)
			End If
		End If
		Return 0.0
	End Function
	''' <summary>
	''' Both wrappers pass -1 so the scan starts at an end of the array.
	''' </summary>
	Public Shared Function LinterpDate(x As Date, XData As Date(), YData As Double(), startFromBeginning As Boolean) As Double
		Dim index As Integer
		Return LinterpDate(x, XData, YData, startFromBeginning, -1, index)
	End Function
	Public Shared Function LinterpDate(x As Date, XData As Date(), YData As Double(), startFromBeginning As Boolean, ByRef retIndex As Integer) As Double
		Return LinterpDate(x, XData, YData, startFromBeginning, -1, retIndex)
	End Function
	''' <summary>
	''' Date version that can start from startAtIndex, such as the retIndex of an earlier call. The
	''' forward scan needs ascending dates, while the backward scan accepts either order. retIndex
	''' is set only on a match and is the segment end visited first. When nothing matches, 0 is
	''' returned.
	''' </summary>
	Public Shared Function LinterpDate(x As Date, XData As Date(), YData As Double(), stepPlusOne As Boolean, startAtIndex As Integer, ByRef retIndex As Integer) As Double
		Dim index As Integer = startAtIndex
		Dim done As Boolean
		Dim xa As Date
		Dim xb As Date
		Dim ya As Double
		Dim yb As Double

		If stepPlusOne Then
			If startAtIndex < 0 Then
				index = 0
			End If
			While (Not done) And index < XData.Length - 1
				xa = XData(index)
				xb = XData(index + 1)
				ya = YData(index)
				yb = YData(index + 1)
				If xa <= x AndAlso x <= xb Then
					done = True
					Exit While
				End If
				index += 1
			End While
		Else
			If startAtIndex < 0 Then
				index = XData.Length - 1
			End If
			While (Not done) And index > 0
				xa = XData(index)
				xb = XData(index - 1)
				ya = YData(index)
				yb = YData(index - 1)
				If (xa <= x AndAlso x <= xb) OrElse (xb <= x AndAlso x <= xa) Then
					done = True
					Exit While
				End If
				index -= 1
			End While
		End If


		If done Then
			retIndex = index
			If x = xa Then
				Return ya
			ElseIf x = xb Then
				Return yb
			Else
				' (x - xa) and (xb - xa) are TimeSpans, compared through their Ticks to get the
				' fraction of the interval.
				Return ya + ((x - xa).Ticks * (yb - ya)) / (xb - xa).Ticks
			End If
		End If
		Return 0.0
	End Function
	''' <summary>
	''' The ParamArray overloads read values(0) first, so an empty array throws; AreaBtwn passes
	''' whole x arrays through Max and Min.
	''' </summary>
	Public Shared Function Max(ParamArray values As Double()) As Double
		Dim retVal As Double = values(0)
		For i As Integer = 1 To values.Length - 1
			retVal = Math.Max(retVal, values(i))
		Next
		Return retVal
	End Function
	''' <summary>
	''' The IEnumerable overloads seed from the first element and return 0 for an empty sequence;
	''' elements are converted to Double as they are read.
	''' </summary>
	Public Shared Function Max(values As IEnumerable) As Double
		Dim first As Boolean = True
		Dim retVal As Double
		Dim value As Double
		For Each value In values
			If first Then
				retVal = value
				first = False
			Else
				retVal = Math.Max(retVal, value)
			End If
		Next
		Return retVal
	End Function
	''' <summary>
	''' Reports the position of the first maximum, because later equal values fail the strict
	''' comparison. Throws on an empty array.
	''' </summary>
	Public Shared Function Max(ByRef a As Double(), ByRef indexAtMax As Integer) As Double
		Dim retVal As Double = a(0)
		Dim i As Integer = 1
		indexAtMax = 0
		While i <= a.Length - 1
			If a(i) > retVal Then
				retVal = a(i)
				indexAtMax = i
			End If
			i += 1
		End While
		Return retVal
	End Function
	''' <summary>
	''' Largest magnitude, returned as a non-negative value: MaxAbs(-5, 3) is 5.
	''' </summary>
	Public Shared Function MaxAbs(ParamArray values As Double()) As Double
		Dim retVal As Double = Math.Abs(values(0))
		For i As Integer = 1 To values.Length - 1
			retVal = Math.Max(retVal, Math.Abs(values(i)))
		Next
		Return retVal
	End Function
	Public Shared Function MaxAbs(values As IEnumerable) As Double
		Dim first As Boolean = True
		Dim retVal As Double
		Dim value As Double
		For Each value In values
			If first Then
				retVal = Math.Abs(value)
				first = False
			Else
				retVal = Math.Max(retVal, Math.Abs(value))
			End If
		Next
		Return retVal
	End Function
	Public Shared Function MaxAbs(ByRef a As Double(), ByRef iMax As Integer) As Double
		Dim retVal As Double = Math.Abs(a(0))
		Dim i As Integer = 1
		iMax = 0
		While i <= a.Length - 1
			Dim d As Double = Math.Abs(a(i))
			If d > retVal Then
				retVal = d
				iMax = i
			End If
			i += 1
		End While
		Return retVal
	End Function
	''' <summary>
	''' Empty input gives 0 / 0 = NaN.
	''' </summary>
	Public Shared Function Mean(values As IEnumerable) As Double
		Dim count As Integer
		Dim value As Double
		Dim sum As Double
		For Each value In values
			sum += value
			count += 1
		Next

		Return sum / count
	End Function
	''' <summary>
	''' Mean of natural logs, equal to the log of Geomean; values must be positive.
	''' </summary>
	Public Shared Function MeanLn(values As IEnumerable) As Double
		Dim count As Integer
		Dim value As Double
		Dim sum As Double
		For Each value In values
			sum += Math.Log(value)
			count += 1
		Next

		Return sum / count
	End Function
	Public Shared Function Min(ParamArray values As Double()) As Double
		Dim retVal As Double = values(0)
		For i As Integer = 1 To values.Length - 1
			retVal = Math.Min(retVal, values(i))
		Next
		Return retVal
	End Function
	Public Shared Function Min(values As IEnumerable) As Double
		Dim first As Boolean = True
		Dim retVal As Double
		For Each value As Double In values
			If first Then
				retVal = value
				first = False
			Else
				retVal = Math.Min(retVal, value)
			End If
		Next
		Return retVal
	End Function
	''' <summary>
	''' On ties this reports the first minimum's position, as the Max overload does.
	''' </summary>
	Public Shared Function Min(ByRef a As Double(), ByRef iMin As Integer) As Double
		Dim retVal As Double = a(0)
		Dim i As Integer = 1
		iMin = 0
		While i <= a.Length - 1
			If a(i) < retVal Then
				retVal = a(i)
				iMin = i
			End If
			i += 1
		End While
		Return retVal
	End Function
	Public Shared Function MinAbs(ParamArray values As Double()) As Double
		Dim retVal As Double = Math.Abs(values(0))
		For i As Integer = 1 To values.Length - 1
			retVal = Math.Min(retVal, Math.Abs(values(i)))
		Next
		Return retVal
	End Function
	Public Shared Function MinAbs(values As IEnumerable) As Double
		Dim first As Boolean = True
		Dim retVal As Double
		Dim value As Double
		For Each value In values
			If first Then
				retVal = Math.Abs(value)
				first = False
			Else
				retVal = Math.Min(retVal, Math.Abs(value))
			End If
		Next
		Return retVal
	End Function
	Public Shared Function MinAbs(ByRef a As Double(), ByRef iMin As Integer) As Double
		Dim retVal As Double = Math.Abs(a(0))
		Dim i As Integer = 1
		iMin = 0
		While i <= a.Length - 1
			Dim d As Double = Math.Abs(a(i))
			If d < retVal Then
				retVal = d
				iMin = i
			End If
			i += 1
		End While
		Return retVal
	End Function
	''' <summary>
	''' Square root of the sum of squares: 3 and 4 give 5.
	''' </summary>
	Public Shared Function SRSS(ByVal ParamArray values As Double()) As Double
		Dim retVal As Double
		For Each value As Double In values
			retVal += value ^ 2
		Next
		Return Math.Sqrt(retVal)
	End Function
	''' <summary>
	''' Sample standard deviation (n - 1 divisor) in one pass from the sum and the sum of squares.
	''' {2, 4, 4, 4, 5, 5, 7, 9} gives sqrt((8 * 232 - 40 ^ 2) / 8 / 7) = sqrt(4.571), about 2.138.
	''' A single value gives 0 / 0 = NaN.
	''' </summary>
	Public Shared Function StdDev(values As IEnumerable) As Double
		Dim count As Integer
		Dim value As Double
		Dim sum As Double
		Dim sumSqr As Double
		For Each value In values
			sum += value
			sumSqr += value ^ 2
			count += 1
		Next

		Return Math.Sqrt((count * sumSqr - sum ^ 2) / count / (count - 1))
	End Function
	''' <summary>
	''' Same formula on natural logs, so values must be positive.
	''' </summary>
	Public Shared Function StdDevLn(values As IEnumerable) As Double
		Dim count As Integer
		Dim value As Double
		Dim sum1 As Double
		Dim sum2 As Double
		For Each value In values
			sum1 += Math.Log(value) ^ 2
			sum2 += Math.Log(value)
			count += 1
		Next

		Return Math.Sqrt((count * sum1 - sum2 ^ 2) / count / (count - 1))
	End Function
	Public Shared Function Sum(ByVal ParamArray values As Double()) As Double
		Dim retVal As Double
		For Each value As Double In values
			retVal += value
		Next
		Return retVal
	End Function
	Public Shared Function Sum(values As IEnumerable) As Double
		Dim retVal As Double
		Dim value As Double
		For Each value In values
			retVal += value
		Next
		Return retVal
	End Function
	''' <summary>
	''' 0 returns 1. Int64 holds results up to n = 20; larger n overflow the multiplication.
	''' </summary>
	Public Shared Function Factorial(n As Integer) As Int64
		If n < 0 Then Throw New Exception("number must be positive integer.")
		Dim retVal As Int64 = 1
		While n > 0
			retVal *= n
			n -= 1
		End While
		Return retVal
	End Function
	''' <summary>
	''' Binomial coefficient without full factorials. It multiplies by bin, bin - 1, ... down to
	''' scoop + 1 while dividing by bin - scoop, ..., 1 in step, and keeps the running value in a
	''' Double that is converted to Int64 on return. Choose(5, 2) = 5 / 3 * 4 / 2 * 3 / 1 = 10.
	''' Negative arguments throw, and scoop &gt; bin gives 0.
	''' </summary>
	Public Shared Function Choose(bin As Integer, scoop As Integer) As Int64
		If bin < 0 OrElse scoop < 0 Then Throw New Exception("bin and scoop and must be positive integers.")
		If bin < scoop Then Return 0

		Dim retVal As Double = 1, divisor As Integer = bin - scoop
		While bin > scoop OrElse divisor > 0
			If bin > scoop Then
				retVal *= bin
				bin -= 1
			End If
			If divisor > 0 Then
				retVal /= divisor
				divisor -= 1
			End If
		End While
		Return retVal
	End Function
	''' <summary>
	''' Ordered selections, bin * (bin - 1) * ... * (bin - scoop + 1): Permute(5, 2) = 5 * 4 = 20.
	''' </summary>
	Public Shared Function Permute(bin As Integer, scoop As Integer) As Int64
		If bin < 0 OrElse scoop < 0 Then Throw New Exception("bin and scoop and must be positive integers.")
		If bin < scoop Then Return 0

		Dim retVal As Int64 = 1, limit As Integer = bin - scoop
		While bin > limit
			If bin > limit Then
				retVal *= bin
				bin -= 1
			End If
		End While
		Return retVal
	End Function
	''' <summary>
	''' Enumerates scoop-sized ascending index sets drawn from 0..bin - 1 in lexicographic order.
	''' Bin 4, scoop 2 yields {0,1}, {0,2}, {0,3}, {1,2}, {1,3}, {2,3}, the six sets Count reports.
	''' The instance is its own enumerator, so two loops over it share one position. Current returns
	''' the same array that the next MoveNext overwrites, so copy it to keep a set.
	''' </summary>
	Public Class Combinations
		Implements IEnumerable(Of Integer()), IEnumerator(Of Integer())

#Region " Properties "
		Private lCurrentIndex As Integer
		Private lBinSize As Integer
		''' <summary>
		''' Changing either size restarts the enumeration through Initialize.
		''' </summary>
		Public Property BinSize() As Integer
			Get
				Return lBinSize
			End Get
			Set(ByVal value As Integer)
				lBinSize = value
				Initialize()
			End Set
		End Property
		Private lScoopSize As Integer
		Public Property ScoopSize() As Integer
			Get
				Return lScoopSize
			End Get
			Set(ByVal value As Integer)
				lScoopSize = value
				Initialize()
			End Set
		End Property
		''' <summary>
		''' Double wrapper over Choose for the same sizes.
		''' </summary>
		Public ReadOnly Property Count() As Double
			Get
				Return Math1.Choose(lBinSize, lScoopSize)
			End Get
		End Property
#End Region
#Region " Creart Destroy - Dispose "
		Public Sub New(ByVal binSize As Integer, ByVal scoopSize As Integer)
			lBinSize = binSize
			lScoopSize = scoopSize
			Initialize()
		End Sub

		Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Integer()) Implements System.Collections.Generic.IEnumerable(Of Integer()).GetEnumerator
			Return Me
		End Function
		Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
			Return Me
		End Function

		''' <summary>
		''' Puts i on the sentinel scoop + 1 so the next SetNext builds the first set rather than
		''' advancing.
		''' </summary>
		Public Sub Initialize()
			i = lScoopSize + 1
		End Sub
		' IDisposable
		Private disposedValue As Boolean = False        ' To detect redundant calls

		' IDisposable
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			If Not Me.disposedValue Then
			End If
			Me.disposedValue = True
		End Sub
#Region " IDisposable Support "
		' This code added by Visual Basic to correctly implement the disposable pattern.
		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
#End Region
#End Region

		''' <summary>
		''' Shared cursor: it is the restart sentinel, the loop counter that fills the first set,
		''' and the position being incremented in later calls.
		''' </summary>
		Private i As Integer
		Private j As Integer
		''' <summary>
		''' Current index set, reused in place between calls.
		''' </summary>
		Private i0() As Integer
		Private Function SetNext() As Boolean
			' The fill loop leaves i at lScoopSize, so later calls no longer match the sentinel.
			If i = lScoopSize + 1 Then
				ReDim i0(lScoopSize - 1)
				For i = 0 To lScoopSize - 1
					i0(i) = i
				Next
				Return True
			Else
				' Increments the last position and carries left while a position exceeds its
				' largest allowed value, bin - (scoop - i); running out of positions ends the
				' enumeration. From {0, 3} with bin 4, position 1 becomes 4 > 3, so position 0
				' becomes 1 and the tail resets to give {1, 2}.
				i = lScoopSize - 1
				i0(i) += 1
				While i >= 0 AndAlso i0(i) > lBinSize - (lScoopSize - i)
					i -= 1
					If i < 0 Then Return False 'eof
					i0(i) += 1
				End While
				' Refills the positions right of the carry with consecutive values so the set
				' stays strictly ascending.
				For j = i + 1 To lScoopSize - 1
					i0(j) = i0(j - 1) + 1
				Next
				Return True
			End If
		End Function
		Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
			Return SetNext()
		End Function
		''' <summary>
		''' Returns the live array, not a copy.
		''' </summary>
		Public ReadOnly Property Current() As Integer() Implements System.Collections.Generic.IEnumerator(Of Integer()).Current
			Get
				Return i0
			End Get
		End Property
		Private ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
			Get
				Return i0
			End Get
		End Property
		Public Sub Reset() Implements System.Collections.IEnumerator.Reset
			Initialize()
		End Sub
	End Class
	''' <summary>
	''' Rounding direction for Round's integer step and its base snapping.
	''' </summary>
	Public Enum RoundOptionEnum
		Closest = 0
		Up = 1
		Down = 2
	End Enum
	''' <summary>
	''' Rule that CalculateIntegral applies to each sub-interval.
	''' </summary>
	Public Enum IntegrationTypeEnum
		Trapezoidal = 0
		Midpoint = 1
		Left = 2
		Right = 3
	End Enum
	''' <summary>
	''' Step and rule for CalculateIntegral. DeltaX starts at EPS. The property setter rejects zero,
	''' while the two-argument constructor assigns the field directly without that check.
	''' </summary>
	Public Class IntegrationArgs
		Private lDeltaX As Double = EPS
		<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
		Public Property DeltaX As Double
			Get
				Return lDeltaX
			End Get
			Set(value As Double)
				If value = 0 Then Throw New Exception("Value must be greater than zero.")
				lDeltaX = value
			End Set
		End Property

		Private lIntegrationType As IntegrationTypeEnum = IntegrationTypeEnum.Trapezoidal
		Public Property IntegrationType As IntegrationTypeEnum
			Get
				Return lIntegrationType
			End Get
			Set(value As IntegrationTypeEnum)
				lIntegrationType = value
			End Set
		End Property

		Public Sub New()
		End Sub
		Public Sub New(deltaX As Double, integrationType As IntegrationTypeEnum)
			Me.lDeltaX = deltaX
			Me.lIntegrationType = integrationType
		End Sub
	End Class
	''' <summary>
	''' Signatures of the predicate and function callbacks; args is whatever the caller supplied and
	''' is handed back on each call.
	''' </summary>
	Public Delegate Function BooleanFunctionDelegate(x As Double, args As Object) As Boolean
	Public Delegate Function NumericalFunctionDelegate(x As Double, args As Object) As Double
End Class
