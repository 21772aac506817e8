' Least-squares fitting. FitLogNormal and FitNormal fit a CDF to (x, cumulative probability)
' points by minimizing the sum of squared residuals with finite-difference Newton steps. They step
' the location parameter alone first, then location and spread jointly with a 2 x 2 Hessian solved
' through Matrix.Inverse, sharing one iteration counter and remembering the lowest-error pair
' seen. CDF values come from LogNormalCDFRange and NormalCDFRange, so xValues must ascend.
' FitPolynomial and FitSinusoidal solve the normal equations of a linear least-squares fit in
' powers of x or of sin(x), returning results through ByRef parameters with a Boolean success
' flag.
Partial Public Class Math1
	'FIT
	Public Shared Function FitLogNormal(xValues() As Double,
									probabilities() As Double,
									ByRef lnMedian As Double,
									ByRef lnSigma As Double,
									ByRef errorIntegral As Double,
									ByRef errorMsg As String) As Boolean
		' Any exception ends the fit with False, leaving errorMsg unset.
		Try

			Dim i As Integer
			Dim length As Integer
			' A zero lnMedian means no starting guess, so the guess is the mean log of x over
			' points whose probability is strictly between 0 and 1. With x = {1, e, e^2} and
			' probabilities {0, 0.5, 1}, only the middle point counts and the guess is 1.
			If lnMedian = 0.0 Then
				For i = 0 To xValues.Length - 1
					If probabilities(i) <> 0 AndAlso probabilities(i) <> 1 Then
						lnMedian += Math.Log(xValues(i))
						length += 1
					End If
				Next
				' With no usable points this is 0 / 0, but the next line returns False before the
				' NaN is used.
				lnMedian /= length
				If length = 0 Then Return False
			End If
			If lnSigma = 0.0 Then
				' Default spread guess when the caller passes 0.
				lnSigma = 0.2
			End If

			' The starting guess anchors the step clamp below and the failure message.
			Dim lnMedianGuess As Double = lnMedian
			Dim iMax As Integer = xValues.Length - 1
			Dim cdfValues(iMax) As Double
			' Finite-difference steps for sigma and the median; the same values serve as
			' convergence thresholds.
			Dim gkEPS As Double = 0.001
			Dim gmEPS As Double = 0.001
			' Iteration cap shared by both phases: i is not reset, so the joint phase only gets
			' the iterations the first phase leaves.
			Dim imax2 As Integer = 20
			Dim A As New Matrix(1, 1)
			Dim A_1 As Matrix = Nothing
			Dim B As New Vector(1)
			Dim sumsq0 As Double
			Dim sumsqp As Double
			Dim sumsqd As Double
			Dim grad As Double
			Dim curv As Double
			i = 1
			Dim xdeltk As Double = 1.0
			Dim lnMedianBest As Double
			Dim lnSigmaBest As Double
			Dim xBestError = 0.0

			' Phase 1 moves the median only. Costs at m, m + h and m + 2h give the
			' forward-difference slope (S1 - S0) / h and curvature (S2 - 2 S1 + S0) / h^2, and the
			' Newton step is -slope / curvature. The loop stops once the step is within gmEPS.
			While (i < imax2) AndAlso Math.Abs(xdeltk) > gmEPS
				sumsq0 = 0.0
				cdfValues = Math1.LogNormalCDFRange(lnMedian, lnSigma, xValues)
				For k As Integer = 0 To iMax
					sumsq0 += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next
				sumsqd = 0.0
				cdfValues = Math1.LogNormalCDFRange(lnMedian + gmEPS, lnSigma, xValues)
				For k As Integer = 0 To iMax
					sumsqd += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next
				sumsqp = 0.0
				cdfValues = Math1.LogNormalCDFRange(lnMedian + 2 * gmEPS, lnSigma, xValues)
				For k As Integer = 0 To iMax
					sumsqp += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next
				grad = (sumsqd - sumsq0) / gmEPS
				curv = (sumsqp - 2 * sumsqd + sumsq0) / (gmEPS ^ 2)

				' Residual sums are non-negative, so while xBestError is 0 the lnMedianBest = 0
				' test is what seeds the record on the first pass.
				If sumsq0 < xBestError OrElse lnMedianBest = 0.0 Then
					xBestError = sumsq0
					lnMedianBest = lnMedian
					lnSigmaBest = lnSigma
				End If
				xdeltk = -grad / curv
				lnMedian += xdeltk

				' A step that moves more than 100% of the guess is clamped to 0.6-1.8 times the
				' guess, and xdeltk = 10 forces another iteration. A guess of 2 jumping to 5
				' (relative change 1.5) becomes 3.6.
				If (Math.Abs(lnMedian - lnMedianGuess) / Math.Abs(lnMedianGuess) > 1.0) Then
					xdeltk = 10
					lnMedian = Math1.Bounded(lnMedian, 0.6 * lnMedianGuess, 1.8 * lnMedianGuess)
				End If
				i += 1
			End While
			' Reaching the cap fails here; otherwise the joint phase starts from the best point
			' seen.
			If (i = imax2) Then
				errorMsg = "Partial fit on meanLN failed to converge (guess = " & lnMedianGuess.ToString & ")."
				Return False
			Else
				lnMedian = lnMedianBest
				lnSigma = lnSigmaBest
				errorIntegral = xBestError
			End If

			Dim sumsqu As Double
			Dim sumsqx As Double
			Dim sumsqs As Double
			Dim mdelt2 As Double
			Dim grads As Double
			Dim curvs As Double
			Dim curvx As Double

			mdelt2 = 1.0
			xdeltk = 1.0
			' Phase 2 is Newton on both parameters, continuing while either step exceeds its
			' threshold.
			While (i < imax2) AndAlso (Math.Abs(mdelt2) > gkEPS OrElse Math.Abs(xdeltk) > gmEPS)
				sumsq0 = 0.0
				cdfValues = Math1.LogNormalCDFRange(lnMedian, lnSigma, xValues)
				For k As Integer = 0 To iMax
					sumsq0 += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next

				sumsqd = 0.0
				cdfValues = Math1.LogNormalCDFRange(lnMedian + gmEPS, lnSigma, xValues)
				For k As Integer = 0 To iMax
					sumsqd += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next

				sumsqu = 0.0
				cdfValues = Math1.LogNormalCDFRange(lnMedian, lnSigma + gkEPS, xValues)
				For k As Integer = 0 To iMax
					sumsqu += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next

				sumsqx = 0.0
				cdfValues = Math1.LogNormalCDFRange(lnMedian + gmEPS, lnSigma + gkEPS, xValues)
				For k As Integer = 0 To iMax
					sumsqx += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next

				sumsqp = 0.0
				cdfValues = Math1.LogNormalCDFRange(lnMedian + 2 * gmEPS, lnSigma, xValues)
				For k As Integer = 0 To iMax
					sumsqp += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next

				sumsqs = 0.0
				cdfValues = Math1.LogNormalCDFRange(lnMedian, lnSigma + 2 * gkEPS, xValues)
				For k As Integer = 0 To iMax
					sumsqs += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next

				' Gradient and Hessian come from forward differences; the mixed term uses the four
				' corners (S(m+h, s+k) - S(m+h, s) - S(m, s+k) + S(m, s)) / (h k).
				grad = (sumsqd - sumsq0) / gmEPS
				grads = (sumsqu - sumsq0) / gkEPS
				curv = (sumsqp - 2 * sumsqd + sumsq0) / gmEPS ^ 2.0
				curvs = (sumsqs - 2 * sumsqu + sumsq0) / gkEPS ^ 2.0
				curvx = (sumsqx - sumsqd - sumsqu + sumsq0) / gmEPS / gkEPS

				' Solves H * step = -gradient by inverting the symmetric Hessian; B then holds the
				' median and sigma steps.
				Matrix.SetValues(A, curv, curvx, curvx, curvs)
				B(0) = -grad
				B(1) = -grads
				' A Hessian that Matrix.Inverse cannot invert fails the fit.
				If Not Matrix.Inverse(A, A_1, "") Then
					Return False
				Else
					B = A_1 * B
					If sumsq0 < xBestError OrElse lnMedianBest = 0.0 Then
						xBestError = sumsq0
						lnMedianBest = lnMedian
						lnSigmaBest = lnSigma
					End If

					' The sigma step is applied first. Leaving 0.1-0.9 clamps sigma and sets
					' mdelt2 = 10 without moving the median, and a second out-of-range step in a
					' row exits the loop.
					lnSigma += B(1)
					If (lnSigma < 0.1 OrElse lnSigma > 0.9) Then
						If (mdelt2 = 10.0) Then Exit While
						mdelt2 = 10.0
						lnSigma = Math1.Bounded(lnSigma, 0.1, 0.9)
					Else
						xdeltk = B(0)
						mdelt2 = B(1)
						lnMedian += xdeltk
					End If
				End If
				i += 1
			End While

			' The Exit While path leaves i below the cap, so it reaches the success path with the
			' best point.
			If (i = imax2) Then
				errorMsg = "Fit on meanLN, sigmaLN failed to converge (guess meanLN = " & lnMedianGuess.ToString & ")."
				Return False
			End If

			' Returns the lowest-error point recorded, not the last iterate.
			lnMedian = lnMedianBest
			lnSigma = lnSigmaBest
			errorIntegral = xBestError
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Same two-phase search as FitLogNormal, run on NormalCDFRange with an arithmetic-mean
	''' starting guess and no error message. Neither iteration cap here yields False: the best point
	''' found is returned with True unless an exception or a failed inversion occurs. Sigma is held
	''' to 0.1-0.9 in x units during the joint phase.
	''' </summary>
	Public Shared Function FitNormal(xValues() As Double,
									probabilities() As Double,
									ByRef mean As Double,
									ByRef sigma As Double,
									ByRef errorIntegral As Double) As Boolean

		Try

			Dim i As Integer
			Dim length As Integer
			If mean = 0.0 Then
				For i = 0 To xValues.Length - 1
					If probabilities(i) <> 0 AndAlso probabilities(i) <> 1 Then
						mean += xValues(i)
						length += 1
					End If
				Next
				mean /= length
				If length = 0 Then Return False
			End If
			If sigma = 0.0 Then
				sigma = 0.2
			End If

			Dim lnMedianGuess As Double = mean
			Dim iMax As Integer = xValues.Length - 1
			Dim cdfValues(iMax) As Double
			Dim gkEPS As Double = 0.001
			Dim gmEPS As Double = 0.001
			Dim imax2 As Integer = 20
			Dim A As New Matrix(1, 1)
			Dim A_1 As Matrix = Nothing
			Dim B As New Vector(1)
			Dim sumsq0 As Double
			Dim sumsqp As Double
			Dim sumsqd As Double
			Dim grad As Double
			Dim curv As Double
			i = 1
			Dim xdeltk As Double = 1.0
			Dim lnMedianBest As Double
			Dim lnSigmaBest As Double
			Dim xBestError = 0.0

			While (i < imax2) AndAlso Math.Abs(xdeltk) > gmEPS
				sumsq0 = 0.0
				cdfValues = Math1.NormalCDFRange(mean, sigma, xValues)
				For k As Integer = 0 To iMax
					sumsq0 += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next
				sumsqd = 0.0
				cdfValues = Math1.NormalCDFRange(mean + gmEPS, sigma, xValues)
				For k As Integer = 0 To iMax
					sumsqd += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next
				sumsqp = 0.0
				cdfValues = Math1.NormalCDFRange(mean + 2 * gmEPS, sigma, xValues)
				For k As Integer = 0 To iMax
					sumsqp += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next
				grad = (sumsqd - sumsq0) / gmEPS
				curv = (sumsqp - 2 * sumsqd + sumsq0) / (gmEPS ^ 2)

				If sumsq0 < xBestError OrElse lnMedianBest = 0.0 Then
					xBestError = sumsq0
					lnMedianBest = mean
					lnSigmaBest = sigma
				End If
				xdeltk = -grad / curv
				mean += xdeltk

				If (Math.Abs(mean - lnMedianGuess) / Math.Abs(lnMedianGuess) > 1.0) Then
					xdeltk = 10
					mean = Math1.Bounded(mean, 0.6 * lnMedianGuess, 1.8 * lnMedianGuess)
				End If
				i += 1
			End While

			' The best point of phase 1 seeds phase 2 whether or not phase 1 converged.
			mean = lnMedianBest
			sigma = lnSigmaBest
			errorIntegral = xBestError

			Dim sumsqu As Double
			Dim sumsqx As Double
			Dim sumsqs As Double
			Dim mdelt2 As Double
			Dim grads As Double
			Dim curvs As Double
			Dim curvx As Double

			mdelt2 = 1.0
			xdeltk = 1.0
			While (i < imax2) AndAlso (Math.Abs(mdelt2) > gkEPS OrElse Math.Abs(xdeltk) > gmEPS)
				sumsq0 = 0.0
				cdfValues = Math1.NormalCDFRange(mean, sigma, xValues)
				For k As Integer = 0 To iMax
					sumsq0 += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next

				sumsqd = 0.0
				cdfValues = Math1.NormalCDFRange(mean + gmEPS, sigma, xValues)
				For k As Integer = 0 To iMax
					sumsqd += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next

				sumsqu = 0.0
				cdfValues = Math1.NormalCDFRange(mean, sigma + gkEPS, xValues)
				For k As Integer = 0 To iMax
					sumsqu += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next

				sumsqx = 0.0
				cdfValues = Math1.NormalCDFRange(mean + gmEPS, sigma + gkEPS, xValues)
				For k As Integer = 0 To iMax
					sumsqx += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next

				sumsqp = 0.0
				cdfValues = Math1.NormalCDFRange(mean + 2 * gmEPS, sigma, xValues)
				For k As Integer = 0 To iMax
					sumsqp += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next

				sumsqs = 0.0
				cdfValues = Math1.NormalCDFRange(mean, sigma + 2 * gkEPS, xValues)
				For k As Integer = 0 To iMax
					sumsqs += (probabilities(k) - cdfValues(k)) ^ 2.0
				Next

				grad = (sumsqd - sumsq0) / gmEPS
				grads = (sumsqu - sumsq0) / gkEPS
				curv = (sumsqp - 2 * sumsqd + sumsq0) / gmEPS ^ 2.0
				curvs = (sumsqs - 2 * sumsqu + sumsq0) / gkEPS ^ 2.0
				curvx = (sumsqx - sumsqd - sumsqu + sumsq0) / gmEPS / gkEPS

				Matrix.SetValues(A, curv, curvx, curvx, curvs)
				B(0) = -grad
				B(1) = -grads
				If Not Matrix.Inverse(A, A_1, "") Then
					Return False
				Else
					B = A_1 * B
					If sumsq0 < xBestError OrElse lnMedianBest = 0.0 Then
						xBestError = sumsq0
						lnMedianBest = mean
						lnSigmaBest = sigma
					End If

					sigma += B(1)
					If (sigma < 0.1 OrElse sigma > 0.9) Then
						If (mdelt2 = 10.0) Then Exit While
						mdelt2 = 10.0
						sigma = Math1.Bounded(sigma, 0.1, 0.9)
					Else
						xdeltk = B(0)
						mdelt2 = B(1)
						mean += xdeltk
					End If
				End If
				i += 1
			End While

			mean = lnMedianBest
			sigma = lnSigmaBest
			errorIntegral = xBestError
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Least squares via the normal equations A(i, j) = sum of x^(i+j) and b(i) = sum of y * x^i,
	''' solved as A^-1 * b. order is the number of coefficients, returned by ascending power as
	''' PolynomialValue expects. Points (0,1), (1,3), (2,5) with order 2 give A = [[3, 3], [3, 5]]
	''' and b = [9, 13], so the coefficients are {1, 2}.
	''' </summary>
	Public Shared Function FitPolynomial(ByVal x() As Double, ByVal y() As Double, ByVal order As Integer, ByVal constrainToOrigin As Boolean, ByRef coefficients() As Double) As Boolean
		'Chapter 15.4
		Dim polyOrder As Integer = order - 1
		Dim len As Integer = x.Length - 1
		Dim i As Integer
		Dim j As Integer
		Dim k As Integer
		Dim A As Matrix
		Dim A_1 As Matrix = Nothing
		Dim b As Vector
		Dim c As Vector
		' Without a constant term the powers start at 1, leaving order - 1 coefficients, where
		' coefficients(0) multiplies x rather than x^0.
		If constrainToOrigin Then
			A = New Matrix(polyOrder - 1, polyOrder - 1)
			b = New Vector(polyOrder - 1)
			For i = 0 To polyOrder - 1
				For j = 0 To polyOrder - 1
					A(i, j) = 0
					If j = 0 Then b(i) = 0.0
					For k = 0 To len
						A(i, j) += x(k) ^ (i + 1 + j + 1)
						If j = 0 Then b(i) = b(i) + y(k) * x(k) ^ (i + 1)
					Next
				Next
			Next
		Else
			A = New Matrix(polyOrder, polyOrder)
			b = New Vector(polyOrder)
			For i = 0 To polyOrder
				For j = 0 To polyOrder
					A(i, j) = 0
					If j = 0 Then b(i) = 0.0
					For k = 0 To len
						A(i, j) += x(k) ^ (i + j)
						If j = 0 Then b(i) = b(i) + y(k) * x(k) ^ i
					Next
				Next
			Next
		End If

		' When Matrix.Inverse reports failure, for example with fewer distinct x values than
		' coefficients, False is returned and coefficients is left unchanged.
		If Not Matrix.Inverse(A, A_1, "") Then
			Return False
		Else
			c = A_1 * b
			coefficients = VectorBase.GetArray(c)
			Return True
		End If
	End Function
	''' <summary>
	''' Same normal-equation fit with sin(x) in place of x, so y is modelled as a sum of c_k *
	''' sin(x)^k; the origin constraint drops the sin(x)^0 term in the same way.
	''' </summary>
	Public Shared Function FitSinusoidal(ByVal x() As Double, ByVal y() As Double, ByVal order As Integer, ByVal constrainToOrigin As Boolean, ByRef coefficients() As Double) As Boolean
		'Chapter 15.4
		Dim polyOrder As Integer = order - 1
		Dim len As Integer = x.Length - 1
		Dim i As Integer
		Dim j As Integer
		Dim k As Integer
		Dim A As Matrix
		Dim A_1 As Matrix = Nothing
		Dim b As Vector
		Dim c As Vector
		If constrainToOrigin Then
			A = New Matrix(polyOrder - 1, polyOrder - 1)
			b = New Vector(polyOrder - 1)
			For i = 0 To polyOrder - 1
				For j = 0 To polyOrder - 1
					A(i, j) = 0
					If j = 0 Then b(i) = 0.0
					For k = 0 To len
						A(i, j) += Math.Sin(x(k)) ^ (i + 1 + j + 1)
						If j = 0 Then b(i) = b(i) + y(k) * Math.Sin(x(k)) ^ (i + 1)
					Next
				Next
			Next
		Else
			A = New Matrix(polyOrder, polyOrder)
			b = New Vector(polyOrder)
			For i = 0 To polyOrder
				For j = 0 To polyOrder
					A(i, j) = 0
					If j = 0 Then b(i) = 0.0
					For k = 0 To len
						A(i, j) += Math.Sin(x(k)) ^ (i + j)
						If j = 0 Then b(i) = b(i) + y(k) * Math.Sin(x(k)) ^ i
					Next
				Next
			Next
		End If

		If Not Matrix.Inverse(A, A_1, "") Then
			Return False
		Else
			c = A_1 * b
			coefficients = VectorBase.GetArray(c)
			Return True
		End If
	End Function
End Class
