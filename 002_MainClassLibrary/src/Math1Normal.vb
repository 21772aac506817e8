' Normal and lognormal densities and CDFs. A CDF is the numerical integral of its density from
' CalculateIntegral, reached through the PDF delegate wrappers that unpack the args array
' {location, spread}. The Range versions integrate only from one x to the next and keep a running
' sum, so each value reuses the previous integral; FitNormal and FitLogNormal call them on every
' iteration.
Partial Public Class Math1
	Private Shared Sqrt2Pi As Double = Math.Sqrt(2 * Math.PI)

	'Normal
	Public Shared Function NormalCDF(x As Double, mean As Double, sigma As Double) As Double
		Dim args() As Object = {mean, sigma}
		' Integrates the density from at least 5 sigma below the mean up to x.
		Return Math1.CalculateIntegral(AddressOf NormalPDFDelegate, Math.Min(mean - 5 * sigma, x - sigma), x, args, New IntegrationArgs(0.0001, Math1.IntegrationTypeEnum.Trapezoidal))
	End Function
	Public Shared Function NormalCDF(x As Double, mean As Double, sigma As Double, args As IntegrationArgs) As Double
		Dim pdfArgs() As Object = {mean, sigma}
		Return Math1.CalculateIntegral(AddressOf NormalPDFDelegate, Math.Min(mean - 5 * sigma, x - sigma), x, pdfArgs, args)
	End Function
	Public Shared Function NormalCDFRange(mean As Double, sigma As Double, ParamArray xValues() As Double) As Double()
		' The lower limit sits at or below both 5 sigma under the mean and one sigma under the
		' smallest x. xValues must ascend, since CalculateIntegral throws when a segment runs
		' backward. With mean 0, sigma 1 and x = {-1, 0, 1}, the running sums are about 0.159, 0.5
		' and 0.841.
		Dim offset As Double = Math.Min(mean - 5 * sigma, Math1.Min(xValues) - sigma)
		Dim args() As Object = {mean, sigma}
		' The step is a tenth of sigma, coarser than the 0.0001 used by NormalCDF.
		Dim ia As New IntegrationArgs(0.1 * sigma, IntegrationTypeEnum.Trapezoidal)

		Dim retVals(xValues.Length - 1) As Double
		Dim sum As Double = 0.0
		Dim xMax As Double
		For i As Integer = 0 To xValues.Length - 1
			xMax = xValues(i)
			sum += Math1.CalculateIntegral(AddressOf NormalPDFDelegate, offset, xMax, args, ia)
			offset = xMax
			retVals(i) = sum
		Next
		Return retVals
	End Function
	Private Shared Sub NormalCDFRange(xValues() As Double, mean As Double, sigma As Double, ia As IntegrationArgs, ByRef retVals() As Double)
		Dim args() As Object = {mean, sigma}
		CalculateIntegral(AddressOf NormalPDFDelegate, Math1.EPS, xValues, args, ia, retVals)
	End Sub
	Public Shared Function NormalPDF(ByVal x As Double, ByVal mean As Double, ByVal sigma As Double) As Double
		Return 1 / sigma / Sqrt2Pi * Math.Exp(-((x - mean) ^ 2) / 2 / sigma ^ 2)
	End Function
	''' <summary>
	''' args must be an array {mean, sigma}, indexed late-bound from Object; the result is also an
	''' untyped Object.
	''' </summary>
	Public Shared Function NormalPDFDelegate(x As Double, args As Object)
		Return Math1.NormalPDF(x, CType(args(0), Double), CType(args(1), Double))
	End Function
	Public Shared Function NormalPDFRange(mean As Double, sigma As Double, ParamArray xValues() As Double) As Double()
		' Constants are hoisted out of the loop; the density is the same as NormalPDF.
		Dim c As Double = sigma * Sqrt2Pi
		Dim c2 As Double = 2 * sigma ^ 2.0
		Dim retVals(xValues.Length - 1) As Double
		For i As Integer = 0 To xValues.Length - 1
			retVals(i) = 1 / c * Math.Exp(-((xValues(i) - mean) ^ 2) / c2)
		Next
		Return retVals
	End Function

	'LogNormal
	Public Shared Function LogNormalCDF(x As Double, lnMedian As Double, lnSigma As Double) As Double
		Dim args() As Object = {lnMedian, lnSigma}
		' Starts at EPS because the density contains Log(x) and 1 / x, which are undefined at 0.
		Return Math1.CalculateIntegral(AddressOf LogNormalPDFDelegate, Math1.EPS, x, args, New IntegrationArgs(0.0001, Math1.IntegrationTypeEnum.Trapezoidal))
	End Function
	Public Shared Function LogNormalCDF(x As Double, lnMedian As Double, lnSigma As Double, args As IntegrationArgs) As Double
		Dim pdfArgs() As Object = {lnMedian, lnSigma}
		Return Math1.CalculateIntegral(AddressOf LogNormalPDFDelegate, Math1.EPS, x, pdfArgs, args)
	End Function
	Public Shared Function LogNormalCDFRange(lnMedian As Double, lnSigma As Double, ParamArray xValues() As Double) As Double()
		Dim offset As Double = Math1.EPS
		Dim args() As Object = {lnMedian, lnSigma}
		' The step is a tenth of the median exp(lnMedian): lnMedian = ln 10 gives a step of 1.0.
		Dim ia As New IntegrationArgs(0.1 * Math.Exp(lnMedian), IntegrationTypeEnum.Trapezoidal)

		Dim retVals(xValues.Length - 1) As Double
		Dim sum As Double = 0.0
		Dim xMax As Double
		For i As Integer = 0 To xValues.Length - 1
			xMax = xValues(i)
			sum += Math1.CalculateIntegral(AddressOf LogNormalPDFDelegate, offset, xMax, args, ia)
			offset = xMax
			retVals(i) = sum
		Next
		Return retVals
	End Function
	Private Shared Sub LogNormalCDFRange(xValues() As Double, lnMedian As Double, lnSigma As Double, ia As IntegrationArgs, ByRef retVals() As Double)
		Dim args() As Object = {lnMedian, lnSigma}
		CalculateIntegral(AddressOf LogNormalPDFDelegate, Math1.EPS, xValues, args, ia, retVals)
	End Sub
	Public Shared Function LogNormalPDF(ByVal x As Double, ByVal lnMedian As Double, ByVal lnSigma As Double) As Double
		' lnMedian and lnSigma are the mean and standard deviation of ln x, and x must be
		' positive.
		Return 1 / x / lnSigma / Sqrt2Pi * Math.Exp(-((Math.Log(x) - lnMedian) ^ 2) / 2 / lnSigma ^ 2)
	End Function
	''' <summary>
	''' args must be {lnMedian, lnSigma}.
	''' </summary>
	Public Shared Function LogNormalPDFDelegate(x As Double, args As Object)
		Return Math1.LogNormalPDF(x, CType(args(0), Double), CType(args(1), Double))
	End Function
	Public Shared Function LogNormalPDFRange(lnMedian As Double, lnSigma As Double, ParamArray xValues() As Double) As Double()
		Dim c As Double = lnSigma * Sqrt2Pi
		Dim c2 As Double = 2 * lnSigma ^ 2.0
		Dim retVals(xValues.Length - 1) As Double
		For i As Integer = 0 To xValues.Length - 1
			retVals(i) = 1 / xValues(i) / c * Math.Exp(-((Math.Log(xValues(i)) - lnMedian) ^ 2) / c2)
		Next
		Return retVals
	End Function
End Class
