' Evaluates polynomials whose coefficients(i) multiplies x^i, the layout FitPolynomial returns
' without the origin constraint, at one point or over an array; {1, 2} at x = 3 gives 7.
Partial Public Class Math1
	'Polynomial
	Public Shared Function PolynomialValue(coefficients() As Double, x As Double) As Double
		Dim order As Integer = coefficients.Length - 1
		Dim retVal As Double
		For i As Integer = 0 To order
			retVal += (x ^ i) * coefficients(i)
		Next
		Return retVal
	End Function
	Public Shared Function PolyValueRange(coefficients() As Double, ParamArray xRange() As Double) As Double()
		Dim order As Integer = coefficients.Length - 1
		Dim x As Double
		Dim retVals(xRange.Length - 1) As Double
		For i As Integer = 0 To xRange.Length - 1
			x = xRange(i)
			For j As Integer = 0 To order
				retVals(i) += (x ^ j) * coefficients(j)
			Next
		Next
		Return retVals
	End Function
End Class
