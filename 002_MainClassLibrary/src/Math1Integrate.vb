Partial Public Class Math1
	Public Shared Function CalculateIntegral(function1 As Math1.NumericalFunctionDelegate, fromX As Double, toX As Double, args As Object, ia As IntegrationArgs) As Double
		Dim deltaX As Double = toX - fromX
		If deltaX = 0 Then
			Return 0.0
		ElseIf deltaX < 0 Then
			' Reversed limits throw instead of returning a negative area.
			Throw New ArgumentException("fromX must be less than or equal to toX.")
		End If

		'Select the smallest interval ('t) between fromX and toX.  
		'As the integration type changes the best method to define 't remains constant
		'integration =  't * (f(x) + f(x + t)) / 2 when the integration type is Trapezoudal and x = 't * i where 'i = Int (integers)
		'integration =  't * f(x + t/2) when the integration type is midpoint
		'integration =  't * f(x) when the integration type is left
		'integration =  't * f(x + t) when the integration type is right
		Dim iMax As Integer
		Dim t As Double
		' iMax = floor(deltaX / t) + 1 equal steps exactly span the range, no wider than DeltaX.
		' For 0 to 1 with DeltaX 0.3 this gives 4 steps of 0.25.
		t = Math.Min(ia.DeltaX, deltaX)
		iMax = CType(Math.Floor(deltaX / t) + 1, Integer)
		t = deltaX / iMax

		Dim area As Double = 0
		Select Case ia.IntegrationType
			Case IntegrationTypeEnum.Left
				For i As Integer = 0 To iMax - 1
					area += t * function1(fromX + i * t, args)
				Next
			Case IntegrationTypeEnum.Midpoint
				fromX += 0.5 * t
				For i As Integer = 0 To iMax - 1
					area += t * function1(fromX + i * t, args)
				Next
			Case IntegrationTypeEnum.Right
				For i As Integer = 1 To iMax
					area += t * function1(fromX + i * t, args)
				Next
			Case IntegrationTypeEnum.Trapezoidal
				Dim n1 As Double = function1(fromX, args)
				Dim t05 As Double = t / 2.0
				Dim n2 As Double
				For i As Integer = 1 To iMax
					Dim testX As Double = fromX + i * t
					n2 = function1(testX, args)
					area += t05 * (n1 + n2)
					n1 = n2
				Next
		End Select
		Return area
	End Function
	''' <summary>
	''' Walks from the last start point back toward toX, so retValues(i) holds the integral from
	''' fromXRange(i) to toX. The range must be ascending and below toX, and retValues must already
	''' be allocated.
	''' </summary>
	Public Shared Sub CalculateIntegral(function1 As Math1.NumericalFunctionDelegate, fromXRange() As Double, toX As Double, args As Object, e As IntegrationArgs, ByRef retValues As Double())
		Dim area As Double = 0
		For i As Integer = fromXRange.Length - 1 To 0 Step -1
			Dim fromX As Double = fromXRange(i)
			area += CalculateIntegral(function1, fromX, toX, args, e)
			toX = fromX
			retValues(i) = area
		Next
	End Sub
	''' <summary>
	''' retValues(i) is the running integral from fromX to toXRange(i). Points must be ascending, or
	''' CalculateIntegral throws.
	''' </summary>
	Public Shared Sub CalculateIntegral(function1 As Math1.NumericalFunctionDelegate, fromX As Double, toXRange() As Double, args As Object, ia As IntegrationArgs, ByRef retValues As Double())
		Dim area As Double = 0
		For i As Integer = 0 To toXRange.Length - 1
			Dim toX As Double = toXRange(i)
			area += CalculateIntegral(function1, fromX, toX, args, ia)
			fromX = toX
			retValues(i) = area
		Next
	End Sub
End Class
