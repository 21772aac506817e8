' Provides the back ends for a set of expression functions covering vectors, matrices, file sizes,
' distribution and curve fits, formatting, geometric mean and linear interpolation, all working on
' GeneralValue arguments. Each public function checks the kinds and units of its arguments, then
' either writes its result into the ByRef returnValue and returns True, or sets errorMessage and
' returns False. Several functions turn numbers and nested arrays into plain Double lists through
' the private GetNumberValues and GetNumberValuesFromArray pair. These two call each other
' recursively and fix a common unit from the first value that carries one. Geomean uses its own
' recursive pair in the same way to build a running sum of logarithms, count and unit shared
' across all its arguments.
Imports MainClassLibrary.File
Imports MainClassLibrary.String
Imports MainClassLibrary.Math1

Namespace MathExpressions
Partial Public Class FunctionManager

    Private Partial Class FunctionsGeneralValue

        ''' <summary>
        ''' Reduces both arguments to vectors with their units, requires equal row bounds and
        ''' convertible units, brings the second vector into the first vector's units and returns
        ''' VectorBase.Distance expressed in those units.
        ''' </summary>
        Public Shared Function Distance(ByVal v0 As GeneralValue, ByVal v1 As GeneralValue,
                                         ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim vectUnits(1) As Units
            Dim vect0 As VectorBase, vect1 As VectorBase

            vect0 = Nothing : vectUnits(0) = Nothing
            If Not GeneralValue.ConvertToVector(v0, vect0, vectUnits(0), errorMessage) Then
                ' The conversion's own message is kept and prefixed with which argument failed, so
                ' the caller sees both the position and the cause.
                errorMessage = "First vector argument invalid: " & errorMessage
                Return False
            End If

            vect1 = Nothing : vectUnits(1) = Nothing
            If Not GeneralValue.ConvertToVector(v1, vect1, vectUnits(1), errorMessage) Then
                errorMessage = "Second vector argument invalid: " & errorMessage
                Return False
            End If

            ' Only row bounds are compared, so the two vectors must have the same number of
            ' elements.
            If vect0.RowBound <> vect1.RowBound Then
                errorMessage = "Requires two vectors of the same dimension."
                Return False
            End If
            If Not Units.CanConvert(vectUnits(0), vectUnits(1)) Then
                errorMessage = "Requires two vectors of compatible units."
                Return False
            End If
            ' Conversion runs only when the two units differ; either way the distance below is
            ' labelled with the first vector's units.
            If vectUnits(0) <> vectUnits(1) Then Units.Convert(vect1, vectUnits(1), vectUnits(0))
            GeneralValue.SetNumberAndUnits(returnValue, VectorBase.Distance(vect0, vect1), vectUnits(0))
            Return True
        End Function

        ''' <summary>
        ''' Multiplies matching elements of two arrays and sums the products through
        ''' GeneralValue.Operate, so units and value kinds follow the operator rules rather than raw
        ''' Double arithmetic.
        ''' </summary>
        Public Shared Function Dot(ByVal a As GeneralValue, ByVal b As GeneralValue,
                                   ByRef returnValue As GeneralValue,
                                   ByRef errorMessage As String) As Boolean

            If a.ValueType <> ValueTypeEnum.Array Then
                errorMessage = "Requires two vector arguments."
                Return False
            ElseIf b.ValueType <> ValueTypeEnum.Array Then
                errorMessage = "Requires two vector arguments."
                Return False
            End If

            Dim bVal As GeneralValue
            Dim aRowBound As Integer
            Dim aColBound As Integer
            Dim i As Integer, j As Integer
            Dim aVectorIsRow As Boolean

            aRowBound = a.ArrayRowBound : aColBound = a.ArrayColumnBound
            ' Two shapes are accepted: identical bounds, where a(i, j) pairs with b(i, j), or
            ' transposed bounds, where a(i, j) pairs with b(j, i). A 1 x 3 row (bounds 0, 2) and a
            ' 3 x 1 column (bounds 2, 0) fail the first test, pass the second and set
            ' aVectorIsRow. Square arrays of equal size always take the first branch, so they are
            ' paired element by element.
            If aRowBound = b.ArrayRowBound Then
                If aColBound <> b.ArrayColumnBound Then
                    errorMessage = "Requires two array arguments of the same dimensions."
                    Return False
                Else
                    aVectorIsRow = False
                End If
            ElseIf aColBound = b.ArrayRowBound Then
                If aRowBound <> b.ArrayColumnBound Then
                    errorMessage = "Requires two array arguments of the same dimensions."
                    Return False
                Else : aVectorIsRow = True
                End If
            Else
                errorMessage = "Requires two array arguments of the same dimensions."
                Return False
            End If

            Dim dotProduct As GeneralValue, partialProduct As GeneralValue

            ' The running sum starts at zero and is passed as both the input and the output of the
            ' Plus operation on each step.
            dotProduct = GeneralValue.GetNew(0)
            For i = 0 To aRowBound
                For j = 0 To aColBound
                    If aVectorIsRow Then
                        bVal = b.ArrayItem(j, i)
                    Else
                        bVal = b.ArrayItem(i, j)
                    End If
                    partialProduct = GeneralValue.GetNew(0)
                    ' Any failing multiplication or addition ends the loop at once and returns
                    ' False with the operator's message.
                    If Not GeneralValue.Operate(a.ArrayItem(i, j), OperatorTypeEnum.Times, bVal,
                                                partialProduct, errorMessage) Then Return False
                    If Not GeneralValue.Operate(dotProduct, OperatorTypeEnum.Plus, partialProduct,
                                                dotProduct, errorMessage) Then Return False
                Next
            Next

            GeneralValue.Assign(dotProduct, returnValue)
            Return True

        End Function

        ''' <summary>
        ''' Converts a square array to a Matrix with one set of units and computes its eigenvalues
        ''' and eigenvectors. The result is a 2 x k array: row 0 holds each eigenvalue with the
        ''' matrix units, and row 1 holds the matching eigenvector as a column array.
        ''' </summary>
        Public Shared Function EigenValues(ByVal m As GeneralValue, ByRef returnValue As GeneralValue,
                                           ByRef errorMessage As String) As Boolean
            If m.ValueType <> ValueTypeEnum.Array Then
                errorMessage = "Requires a square array (matrix) argument."
                Return False
            End If
            If m.ArrayColumnBound <> m.ArrayRowBound Then
                errorMessage = "Requires a square array (matrix) argument."
                Return False
            End If

            Dim N As Integer
            Dim i As Integer, j As Integer
            Dim mat As Matrix
            Dim u As Units = Nothing

            ' N is the upper bound, not the size: a 3 x 3 matrix gives N = 2, so each eigenvector
            ' column has bounds (2, 0).
            N = m.ArrayColumnBound
            mat = Nothing
            If Not GeneralValue.ConvertToMatrix(m, mat, u, errorMessage) Then Return False

            Dim eigVals() As Double, eigenVectors() As Vector
            eigVals = Nothing : eigenVectors = Nothing
            If Not Matrix.EigenValues(mat, eigVals, eigenVectors, errorMessage) Then Return False

            Dim vectArray(,) As GeneralValue
            Dim svArray(,) As GeneralValue
            Dim eigenVector As Vector
            Dim eigenValueCount As Integer

            ' The column count of the result comes from the number of eigenvalues the solver
            ' returned, not from N.
            eigenValueCount = eigVals.Length - 1

            ReDim vectArray(1, eigenValueCount)
            For j = 0 To eigenValueCount
                ' A new column array is allocated for each eigenvector, so every result cell holds
                ' its own array.
                ReDim svArray(N, 0)

                eigenVector = eigenVectors(j)
                For i = 0 To N
                    svArray(i, 0) = GeneralValue.GetNew(eigenVector(i))
                Next

                ' Eigenvalues take the matrix's units, while the eigenvector components are
                ' created without units.
                vectArray(0, j) = GeneralValue.GetNew(eigVals(j), u)
                vectArray(1, j) = GeneralValue.GetNew(svArray)
            Next

            returnValue.Array = vectArray
            Return True

        End Function

        ''' <summary>
        ''' Returns the size of a file, or of a directory through IO1.DirectoryInfo.GetSize, for a
        ''' validated text path. A path that names neither a directory nor an existing file gives -1
        ''' instead of an error.
        ''' </summary>
        Public Shared Function FileSize(ByVal path As GeneralValue, ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            If path.ValueType <> ValueTypeEnum.Text Then
                errorMessage = "Path must be text."
                Return False
            End If
            Dim filePath As String
            filePath = path.Text
            ' Validation runs before any file system query, so an ill-formed path reports the
            ' validator's message with a prefix.
            If Not IO1.DirectoryInfo.PathIsValid(filePath, False, errorMessage) Then
                errorMessage = "Invalid path: " & errorMessage
                Return False
            End If
            If IO1.PathIsDirectory(filePath) Then
                ' Exceptions from the size lookups become the False-plus-message result instead of
                ' propagating to the expression evaluator.
                Try
                    returnValue.Number = IO1.DirectoryInfo.GetSize(filePath)
                Catch ex As Exception
                    errorMessage = "An error occurred while finding the directory size: " & ex.Message
                    Return False
                End Try
            Else
                ' A missing file is not an error; the -1 result lets the caller tell absence apart
                ' from a zero-length file.
                If Not System.IO.File.Exists(filePath) Then
                    returnValue.Number = -1
                Else
                    Try
                        returnValue.Number = IO1.FileInfo.GetSize(filePath)
                    Catch ex As Exception
                        errorMessage = "An error occurred while finding the file size: " & ex.Message
                        Return False
                    End Try
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Fits a log-normal distribution to x values and probabilities given as two separate
        ''' arguments, each a number or a nested array, and returns a 2 x 1 array holding mean and
        ''' beta.
        ''' </summary>
        Public Shared Function FitLogNorm(ByVal xValues As GeneralValue, ByVal probabilities As GeneralValue,
                                          ByVal guessMean As GeneralValue, ByVal guessBeta As GeneralValue,
                                          ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            ' Both start at zero when no guess is passed, because the Double locals keep their
            ' default value.
            Dim mean As Double, beta As Double

            ' Guesses are optional and may be Nothing; when given, each must be a plain number
            ' without units.
            If guessMean IsNot Nothing Then
                If guessMean.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Guess value for the mean must be numeric."
                    Return False
                ElseIf guessMean.Units IsNot Nothing Then
                    errorMessage = "Guess value for the mean must be unitless."
                    Return False
                Else
                    mean = guessMean.Number
                End If
            End If
            If guessBeta IsNot Nothing Then
                If guessBeta.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Guess value for beta must be numeric."
                    Return False
                ElseIf guessBeta.Units IsNot Nothing Then
                    errorMessage = "Guess value for beta must be unitless."
                    Return False
                Else
                    beta = guessBeta.Number
                End If
            End If

            Dim xVals As New List(Of Double)(New Double() {})
            Dim uX As Units = Nothing
            Dim pVals As New List(Of Double)(New Double() {})
            Dim uP As Units = Nothing

            ' Values are read in enumerator order, so the k-th x value pairs with the k-th
            ' probability whatever shape each argument has.
            If Not GetNumberValues(xValues, uX, xVals, errorMessage) Then Return False
            If Not GetNumberValues(probabilities, uP, pVals, errorMessage) Then Return False
            ' The unit each call reports is the first one found among its values, so a single
            ' value with units anywhere makes that set fail this test.
            If uX IsNot Nothing OrElse uP IsNot Nothing Then
                errorMessage = "Values must be unitless."
                Return False
            ElseIf xVals.Count <> pVals.Count Then
                errorMessage = "There must be an equal number of x values and probabilities."
                Return False
            End If

            ' Fewer than two points are rejected, for example a single x with a single P.
            If xVals.Count < 2 Then
                errorMessage = "There must be at least two sets of x, P values."
                Return False
            ElseIf xVals.Count <> pVals.Count Then
                errorMessage = "There must be an equal number of x values and probabilities."
                Return False
            End If

            If uP IsNot Nothing Then
                errorMessage = "The 'probabilities' is supposed to be unitless."
                Return False
            End If

            Dim X() As Double, P() As Double
            Dim fixedOffset As Double
            ' fixedOffset is always zero here. mean and beta carry the guesses into the fit, and
            ' their values after the call are what this function returns.
            X = xVals.ToArray : P = pVals.ToArray : fixedOffset = 0
            If Not Math1.FitLogNormal(X, P, mean, beta, fixedOffset, errorMessage) Then Return False

            Dim returnArray(,) As GeneralValue
            ' The result is a column of two cells, with mean at (0, 0) and beta at (1, 0), both
            ' without units.
            ReDim returnArray(1, 0)
            returnArray(0, 0) = GeneralValue.GetNew(mean)
            returnArray(1, 0) = GeneralValue.GetNew(beta)
            returnValue.Array = returnArray
            Return True

        End Function

        ''' <summary>
        ''' Takes an n x 2 array of x, P rows. ArrayRowBound is zero-based, so the check below
        ''' admits two or more rows.
        ''' </summary>
        Public Shared Function FitLogNorm(ByVal xPvalues As GeneralValue,
                                          ByVal guessMean As GeneralValue, ByVal guessBeta As GeneralValue,
                                          ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            ' As in the separate-list form, mean and beta stay at zero unless a guess is supplied.
            Dim mean As Double, beta As Double
            Dim xVals As New List(Of Double)(New Double() {})

            ' A column bound of 1 means exactly two columns: column 0 holds x and column 1 holds
            ' P.
            If xPvalues.ValueType <> ValueTypeEnum.Array OrElse xPvalues.ArrayColumnBound <> 1 Then
                errorMessage = "expects and array of x,P pairs."
                Return False
            End If
            If xPvalues.ArrayRowBound < 1 Then
                errorMessage = "There must be at least two sets of x, P values."
                Return False
            End If

            If guessMean IsNot Nothing Then
                If guessMean.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Guess value for the mean must be numeric."
                    Return False
                ElseIf guessMean.Units IsNot Nothing Then
                    errorMessage = "Guess value for the mean must be unitless."
                    Return False
                Else
                    mean = guessMean.Number
                End If
            End If
            If guessBeta IsNot Nothing Then
                If guessBeta.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Guess value for beta must be numeric."
                    Return False
                ElseIf guessBeta.Units IsNot Nothing Then
                    errorMessage = "Guess value for beta must be unitless."
                    Return False
                Else
                    beta = guessBeta.Number
                End If
            End If

            Dim X() As Double, P() As Double
            Dim fixedOffset As Double

            ' X and P get one slot per input row, so row j fills index j of both arrays.
            ReDim X(xPvalues.ArrayRowBound), P(xPvalues.ArrayRowBound)
            Dim j As Integer

            For j = 0 To xPvalues.ArrayRowBound
                ' Units are checked on each cell before its Number is read, so a single cell with
                ' units stops the whole call.
                If xPvalues.ArrayItem(j, 0).Units IsNot Nothing OrElse xPvalues.ArrayItem(j, 1).Units IsNot Nothing Then
                    errorMessage = "Values must be unitless."
                    Return False
                End If
                X(j) = xPvalues.ArrayItem(j, 0).Number
                P(j) = xPvalues.ArrayItem(j, 1).Number
            Next
            ' No offset is applied; the fitted mean and beta are read back from the same locals
            ' after the call.
            fixedOffset = 0
            If Not Math1.FitLogNormal(X, P, mean, beta, fixedOffset, errorMessage) Then Return False

            Dim returnArray(,) As GeneralValue
            ReDim returnArray(1, 0)
            returnArray(0, 0) = GeneralValue.GetNew(mean)
            returnArray(1, 0) = GeneralValue.GetNew(beta)
            returnValue.Array = returnArray
            Return True

        End Function

        ''' <summary>
        ''' Normal-distribution counterpart of the separate-list FitLogNorm, with the same guess,
        ''' unit and count checks. It calls Math1.FitNormal, which reports failure only through its
        ''' Boolean, and returns mean and sigma as a 2 x 1 array.
        ''' </summary>
        Public Shared Function FitNorm(ByVal xValues As GeneralValue, ByVal probabilities As GeneralValue,
                                       ByVal guessMean As GeneralValue, ByVal guessSigma As GeneralValue,
                                       ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            Dim mean As Double, sigma As Double

            If guessMean IsNot Nothing Then
                If guessMean.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Guess value for the mean must be numeric."
                    Return False
                ElseIf guessMean.Units IsNot Nothing Then
                    errorMessage = "Guess value for the mean must be unitless."
                    Return False
                Else
                    mean = guessMean.Number
                End If
            End If
            If guessSigma IsNot Nothing Then
                If guessSigma.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Guess value for sigma must be numeric."
                    Return False
                ElseIf guessSigma.Units IsNot Nothing Then
                    errorMessage = "Guess value for sigma must be unitless."
                    Return False
                Else
                    sigma = guessSigma.Number
                End If
            End If

            Dim xVals As New List(Of Double)(New Double() {})
            Dim uX As Units = Nothing
            Dim pVals As New List(Of Double)(New Double() {})
            Dim uP As Units = Nothing
            Dim fixedOffset As Double

            ' Each argument may be a single number or a nested array; both are read into lists in
            ' enumerator order so that indexes pair up.
            If Not GetNumberValues(xValues, uX, xVals, errorMessage) Then Return False
            If Not GetNumberValues(probabilities, uP, pVals, errorMessage) Then Return False
            If uX IsNot Nothing OrElse uP IsNot Nothing Then
                errorMessage = "Values must be unitless."
                Return False
            ElseIf xVals.Count <> pVals.Count Then
                errorMessage = "There must be an equal number of x values and probabilities."
                Return False
            End If

            ' At least two x, P pairs are required before the fit is attempted.
            If xVals.Count < 2 Then
                errorMessage = "There must be at least two sets of x, P values."
                Return False
            ElseIf xVals.Count <> pVals.Count Then
                errorMessage = "There must be an equal number of x values and probabilities."
                Return False
            End If

            If uP IsNot Nothing Then
                errorMessage = "The 'probabilities' is supposed to be unitless."
                Return False
            End If

            Dim X() As Double, P() As Double
            X = xVals.ToArray : P = pVals.ToArray : fixedOffset = 0
            ' FitNormal takes no message argument, so this fixed text is the only explanation the
            ' caller receives on failure.
            If Not Math1.FitNormal(X, P, mean, sigma, fixedOffset) Then
                errorMessage = "Failed to calculate normal fit."
                Return False
            End If

            Dim returnArray(,) As GeneralValue
            ReDim returnArray(1, 0)
            ' Row 0 holds the fitted mean and row 1 the fitted sigma, read from the locals the fit
            ' was given.
            returnArray(0, 0) = GeneralValue.GetNew(mean)
            returnArray(1, 0) = GeneralValue.GetNew(sigma)
            returnValue.Array = returnArray
            Return True

        End Function

        ''' <summary>
        ''' Pair form of FitNorm: an n x 2 array of x, P rows, with at least two rows because the
        ''' bound is zero-based.
        ''' </summary>
        Public Shared Function FitNorm(ByVal xPvalues As GeneralValue,
                                       ByVal guessMean As GeneralValue, ByVal guessSigma As GeneralValue,
                                       ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            ' mean and sigma stay at zero unless guesses are supplied.
            Dim mean As Double, sigma As Double
            Dim xVals As New List(Of Double)(New Double() {})

            ' The pairs must sit in exactly two columns, x in column 0 and P in column 1.
            If xPvalues.ValueType <> ValueTypeEnum.Array OrElse xPvalues.ArrayColumnBound <> 1 Then
                errorMessage = "expects and array of x,P pairs."
                Return False
            End If
            If xPvalues.ArrayRowBound < 1 Then
                errorMessage = "There must be at least two sets of x, P values."
                Return False
            End If

            If guessMean IsNot Nothing Then
                If guessMean.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Guess value for the mean must be numeric."
                    Return False
                ElseIf guessMean.Units IsNot Nothing Then
                    errorMessage = "Guess value for the mean must be unitless."
                    Return False
                Else
                    mean = guessMean.Number
                End If
            End If
            If guessSigma IsNot Nothing Then
                If guessSigma.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Guess value for sigma must be numeric."
                    Return False
                ElseIf guessSigma.Units IsNot Nothing Then
                    errorMessage = "Guess value for sigma must be unitless."
                    Return False
                Else
                    sigma = guessSigma.Number
                End If
            End If

            Dim X() As Double, P() As Double
            Dim fixedOffset As Double

            ReDim X(xPvalues.ArrayRowBound), P(xPvalues.ArrayRowBound)
            Dim j As Integer

            ' Row j supplies X(j) from column 0 and P(j) from column 1; a unit on either cell
            ' rejects the whole array.
            For j = 0 To xPvalues.ArrayRowBound
                If xPvalues.ArrayItem(j, 0).Units IsNot Nothing OrElse xPvalues.ArrayItem(j, 1).Units IsNot Nothing Then
                    errorMessage = "Values must be unitless."
                    Return False
                End If
                X(j) = xPvalues.ArrayItem(j, 0).Number
                P(j) = xPvalues.ArrayItem(j, 1).Number
            Next
            fixedOffset = 0
            ' Failure of the fit gives the same fixed message as the separate-list form.
            If Not Math1.FitNormal(X, P, mean, sigma, fixedOffset) Then
                errorMessage = "Failed to calculate normal fit."
                Return False
            End If

            Dim returnArray(,) As GeneralValue
            ReDim returnArray(1, 0)
            returnArray(0, 0) = GeneralValue.GetNew(mean)
            returnArray(1, 0) = GeneralValue.GetNew(sigma)
            returnValue.Array = returnArray
            Return True

        End Function

        ''' <summary>
        ''' Fits polynomial or sinusoidal coefficients to an n x 2 array of x, y rows, with an order
        ''' rounded by CInt and a Boolean that constrains the fit to the origin. The coefficients
        ''' are returned as a single-column array.
        ''' </summary>
        Public Shared Function FitX(ByVal fitType As FunctionsGeneralValue.FitTypeEnum,
                                    ByVal XYvalues As GeneralValue, ByVal order As GeneralValue,
                                    ByVal constrainToOrigin As GeneralValue,
                                    ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            If XYvalues.ArrayColumnBound <> 1 Then
                errorMessage = "The XYvalues argument is expected to be an array of ordered x,y pairs."
                Return False
            ElseIf XYvalues.ValueType <> ValueTypeEnum.Array Then
                errorMessage = "The XYvalues argument is expected to be an array of ordered x,y pairs."
                Return False
            ElseIf order.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "The 'order' argument must be an integer."
                Return False
            ElseIf constrainToOrigin.ValueType <> ValueTypeEnum.Boolean Then
                errorMessage = "The 'constrainToOrigin' argument must be a Boolean value."
                Return False
            End If

            Dim X() As Double, Y() As Double
            Dim coeffs() As Double
            Dim uX As Units, uY As Units

            ' The units of each column are fixed by the first row whose cell carries units. Every
            ' value in that column is converted to them, and a value that cannot be converted
            ' stops the call.
            ReDim X(XYvalues.ArrayRowBound), Y(XYvalues.ArrayRowBound)
            uX = Nothing : uY = Nothing
            For i As Integer = 0 To XYvalues.ArrayRowBound
                If uX Is Nothing AndAlso XYvalues.ArrayItem(i, 0).Units IsNot Nothing Then
                    uX = XYvalues.ArrayItem(i, 0).Units
                End If
                If uY Is Nothing AndAlso XYvalues.ArrayItem(i, 1).Units IsNot Nothing Then
                    uY = XYvalues.ArrayItem(i, 1).Units
                End If
                If Not Units.TryConvert(XYvalues.ArrayItem(i, 0).Number, XYvalues.ArrayItem(i, 0).Units, uX, X(i)) Then
                    errorMessage = "X-values have inconsistent units."
                    Return False
                End If
                If Not Units.TryConvert(XYvalues.ArrayItem(i, 1).Number, XYvalues.ArrayItem(i, 1).Units, uY, Y(i)) Then
                    errorMessage = "Y-values have inconsistent units."
                    Return False
                End If
            Next

            coeffs = Nothing
            Select Case fitType
                Case FunctionsGeneralValue.FitTypeEnum.Polynomial
                    ' CInt rounds the order to the nearest integer, with halves going to the even
                    ' value, so an order of 2.5 becomes 2.
                    If Not Math1.FitPolynomial(X, Y, CInt(order.Number), constrainToOrigin.Boolean, coeffs) Then
                        errorMessage = "Failed to calculate polynomial fit coefficients."
                        Return False
                    End If
                Case FunctionsGeneralValue.FitTypeEnum.Sinusoidal
                    If Not Math1.FitSinusoidal(X, Y, CInt(order.Number), constrainToOrigin.Boolean, coeffs) Then
                        errorMessage = "Failed to calculate polynomial fit coefficients."
                        Return False
                    End If
            End Select
            Dim k As Integer
            Dim coeffArray(,) As GeneralValue

            ' The result has one row per coefficient, in the order the fit produced them, each
            ' created without units.
            ReDim coeffArray(coeffs.Length - 1, 0)
            For k = 0 To coeffs.Length - 1
                coeffArray(k, 0) = GeneralValue.GetNew(coeffs(k))
            Next

            returnValue.Array = coeffArray
            Return True
        End Function

        ''' <summary>
        ''' Performs the same fits for x and y given as separate numbers or nested arrays, read in
        ''' order. The counts must match, and the order may not exceed the number of points.
        ''' </summary>
        Public Shared Function FitX(ByVal fitType As FunctionsGeneralValue.FitTypeEnum,
                                    ByVal xValues As GeneralValue, ByVal yValues As GeneralValue,
                                    ByVal order As GeneralValue,
                                    ByVal constrainToOrigin As GeneralValue,
                                    ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean

            If order.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "The 'order' argument must be an integer."
                Return False
            ElseIf constrainToOrigin.ValueType <> ValueTypeEnum.Boolean Then
                errorMessage = "The 'constrainToOrigin' argument must be a Boolean value."
                Return False
            End If

            Dim uX As Units = Nothing, X As New List(Of Double)(New Double() {})
            Dim uY As Units = Nothing, Y As New List(Of Double)(New Double() {})

            ' Each list is converted to the units of its first value that has units; those units
            ' are not attached to the returned coefficients.
            If Not GetNumberValues(xValues, uX, X, errorMessage) Then Return False
            If Not GetNumberValues(yValues, uY, Y, errorMessage) Then Return False

            If X.Count <> Y.Count Then
                errorMessage = "There must be an equal number of x and y values."
                Return False
            ElseIf order.Number > X.Count Then
                errorMessage = "The 'order' argument must be less than or equal to the number of x, y values."
                Return False
            End If

            Dim coeffs() As Double
            coeffs = Nothing
            Select Case fitType
                Case FunctionsGeneralValue.FitTypeEnum.Polynomial
                    If Not Math1.FitPolynomial(X.ToArray, Y.ToArray, CInt(order.Number),
                               constrainToOrigin.Boolean, coeffs) Then
                        errorMessage = "Failed to calculate polynomial fit coefficients."
                        Return False
                    End If
                Case FunctionsGeneralValue.FitTypeEnum.Sinusoidal
                    If Not Math1.FitSinusoidal(X.ToArray, Y.ToArray, CInt(order.Number),
                               constrainToOrigin.Boolean, coeffs) Then
                        errorMessage = "Failed to calculate polynomial fit coefficients."
                        Return False
                    End If
            End Select
            Dim i As Integer
            Dim coeffArray(,) As GeneralValue

            ' One result row is made per coefficient returned by the selected fit.
            ReDim coeffArray(coeffs.Length - 1, 0)
            For i = 0 To coeffs.Length - 1
                coeffArray(i, 0) = GeneralValue.GetNew(coeffs(i))
            Next

            returnValue.Array = coeffArray
            Return True
        End Function

        ''' <summary>
        ''' Formats a number (its units follow the text) or a date with a .NET format string, for
        ''' example 3.14159 with "0.00" gives "3.14".
        ''' </summary>
        Public Shared Function Format(ByVal value As GeneralValue, ByVal formatString As GeneralValue,
                                      ByRef returnValue As GeneralValue,
                                      ByRef errorMessage As String) As Boolean
            ' Only the kind of the format argument is checked first; the kind of the value then
            ' decides the branch below.
            If formatString.ValueType <> ValueTypeEnum.Text Then
                errorMessage = "Second argument must be a format string (text)."
                Return False
            End If
            ' Numbers and dates are formatted with the .NET ToString overloads, which use the
            ' current culture.
            Select Case value.ValueType
                Case ValueTypeEnum.Number
                    returnValue.Text = value.Number.ToString(formatString.Text)
                    ' The units text is appended after a single space, so the number part alone
                    ' follows the format string.
                    If value.Units IsNot Nothing Then returnValue.Text &= " " & value.Units.ToString
                Case ValueTypeEnum.Date
                    returnValue.Text = value.Date.ToString(formatString.Text)
                Case Else
                    errorMessage = "First argument must be a number or a date."
                    Return False
            End Select
            Return True
        End Function

        ''' <summary>
        ''' Computes the geometric mean of any mix of numbers and nested arrays as exp of the mean
        ''' natural logarithm. One running sum, count and unit are shared across GeomeanSingle and
        ''' GeomeanArray. For 2 and 8 the logarithms sum to ln 16; dividing by two gives ln 4, so
        ''' the result is 4.
        ''' </summary>
        Public Shared Function Geomean(ByVal values() As GeneralValue,
                                       ByRef returnValue As GeneralValue,
                                       ByRef errorMessage As String) As Boolean
            Dim sum As Double, cnt As Integer, reset As Boolean
            Dim u As Units = Nothing
            ' reset marks that no value has been seen yet, so the first logarithm replaces sum
            ' instead of being added to it.
            reset = True
            For Each val As GeneralValue In values
                If Not GeomeanSingle(val, reset, sum, cnt, u, errorMessage) Then Return False
            Next
            ' The result carries the unit of the first value that had one. A zero value gives a
            ' logarithm of minus infinity and therefore a result of 0, and a negative value gives
            ' NaN.
            GeneralValue.SetNumberAndUnits(returnValue, Math.Exp(sum / cnt), u)
            Return True
        End Function

        ''' <summary>
        ''' Handles one element: arrays go to GeomeanArray, other non-numbers fail, and numbers are
        ''' converted to the shared unit before their logarithm joins the running state.
        ''' </summary>
        Private Shared Function GeomeanSingle(ByVal val As GeneralValue,
                                              ByRef reset As Boolean, ByRef sum As Double, ByRef cnt As Integer,
                                              ByRef u As Units, ByRef errorMessage As String) As Boolean
            Dim valDouble As Double
            If val.ValueType = ValueTypeEnum.Array Then
                If Not GeomeanArray(val, reset, sum, cnt, u, errorMessage) Then Return False
            ElseIf val.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Non-numeric value."
                Return False
            Else
                ' The first number with units fixes u for every later value, including values in
                ' other arguments.
                If u Is Nothing AndAlso val.Units IsNot Nothing Then u = val.Units
                If Not Units.TryConvert(val.Number, val.Units, u, valDouble) Then
                    errorMessage = "Incompatible units."
                    Return False
                End If
                If reset Then
                    sum = Math.Log(valDouble) : reset = False
                Else
                    sum += Math.Log(valDouble)
                End If
                cnt += 1
            End If
            Return True
        End Function

        ''' <summary>
        ''' Walks the elements of an array with GeneralValue.GetArrayEnumerator and recurses into
        ''' nested arrays, so arrays of any depth reach GeomeanSingle one number at a time.
        ''' </summary>
        Private Shared Function GeomeanArray(ByVal arrayVal As GeneralValue,
                                              ByRef reset As Boolean, ByRef sum As Double, ByRef cnt As Integer,
                                              ByRef u As Units, ByRef errorMessage As String) As Boolean
            Dim val As GeneralValue
            Dim m As System.Collections.IEnumerator = GeneralValue.GetArrayEnumerator(arrayVal)
            While m.MoveNext
                val = DirectCast(m.Current, GeneralValue)
                If val.ValueType = ValueTypeEnum.Array Then
                    If Not GeomeanArray(val, reset, sum, cnt, u, errorMessage) Then Return False
                Else
                    If Not GeomeanSingle(val, reset, sum, cnt, u, errorMessage) Then Return False
                End If
            End While
            Return True
        End Function

        ''' <summary>
        ''' Appends one value, or every number in a nested array through GetNumberValuesFromArray,
        ''' to lst, converting each to the unit u shared across calls. u is set from the first value
        ''' that has units and stays Nothing if none do.
        ''' </summary>
        Private Shared Function GetNumberValues(ByVal v As GeneralValue,
                                                ByRef u As Units, ByRef lst As List(Of Double),
                                                ByRef errorMessage As String) As Boolean
            If v.ValueType = ValueTypeEnum.Array Then
                If Not GetNumberValuesFromArray(v, u, lst, errorMessage) Then Return False
                Return True
            End If
            Dim val As Double
            If v.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Non-numeric value."
                Return False
            End If
            If u Is Nothing AndAlso v.Units IsNot Nothing Then u = v.Units
            ' A value whose units cannot be converted to u ends the whole pass with False,
            ' although earlier values stay in lst.
            If Not Units.TryConvert(v.Number, v.Units, u, val) Then
                errorMessage = "Incompatible units."
                Return False
            End If
            lst.Add(val, False)
            Return True
        End Function

        ''' <summary>
        ''' Recursive partner of GetNumberValues: it enumerates the array, descends into nested
        ''' arrays and hands each other element back for checking and conversion.
        ''' </summary>
        Private Shared Function GetNumberValuesFromArray(ByVal arrayVal As GeneralValue,
                                                         ByRef u As Units, ByRef lst As List(Of Double),
                                                         ByRef errorMessage As String) As Boolean
            Dim val As GeneralValue
            Dim m As System.Collections.IEnumerator = GeneralValue.GetArrayEnumerator(arrayVal)
            While m.MoveNext
                val = DirectCast(m.Current, GeneralValue)
                If val.ValueType = ValueTypeEnum.Array Then
                    If Not GetNumberValuesFromArray(val, u, lst, errorMessage) Then Return False
                Else
                    If Not GetNumberValues(val, u, lst, errorMessage) Then Return False
                End If
            End While
            Return True
        End Function

        ''' <summary>
        ''' Overload that keeps each number in its own units. Numbers go to lst and their Units,
        ''' possibly Nothing, go to uLst at the same index, with no conversion.
        ''' </summary>
        Private Shared Function GetNumberValues(ByVal v As GeneralValue,
                                                ByRef uLst As List(Of Units), ByRef lst As List(Of Double),
                                                ByRef errorMessage As String) As Boolean
            If v.ValueType = ValueTypeEnum.Array Then
                If Not GetNumberValuesFromArray(v, uLst, lst, errorMessage) Then Return False
                Return True
            End If
            If v.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Non-numeric value."
                Return False
            End If
            uLst.Add(v.Units, False) : lst.Add(v.Number, False)
            Return True
        End Function

        ''' <summary>
        ''' Recursive partner of the unit-list GetNumberValues; it keeps lst and uLst in step while
        ''' it descends nested arrays.
        ''' </summary>
        Private Shared Function GetNumberValuesFromArray(ByVal arrayVal As GeneralValue,
                                                         ByRef uLst As List(Of Units), ByRef lst As List(Of Double),
                                                         ByRef errorMessage As String) As Boolean
            Dim val As GeneralValue
            Dim m As System.Collections.IEnumerator = GeneralValue.GetArrayEnumerator(arrayVal)
            While m.MoveNext
                val = DirectCast(m.Current, GeneralValue)
                If val.ValueType = ValueTypeEnum.Array Then
                    If Not GetNumberValuesFromArray(val, uLst, lst, errorMessage) Then Return False
                Else
                    If Not GetNumberValues(val, uLst, lst, errorMessage) Then Return False
                End If
            End While
            Return True
        End Function

        ''' <summary>
        ''' Builds an n x n array with 1 on the diagonal and 0 elsewhere, for a whole number n
        ''' without units.
        ''' </summary>
        Public Shared Function Identity(ByVal n As GeneralValue,
                                        ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim errMsg As String
            Dim dim1 As Integer
            Dim i As Integer, j As Integer
            Dim identityMatrix(,) As GeneralValue
            errMsg = "requires a positive integer argument."
            If n.ValueType <> ValueTypeEnum.Number Then
                errorMessage = errMsg
                Return False
            ElseIf n.Units IsNot Nothing Then
                errorMessage = errMsg
                Return False
            End If
            ' Convert.ToInt32 rounds to the nearest integer, and the comparison back to the
            ' original rejects fractions: 2.5 rounds to 2, which differs from 2.5, so it fails.
            dim1 = Convert.ToInt32(n.Number)
            If dim1 <> n.Number OrElse n.Number < 0 Then
                errorMessage = errMsg
                Return False
            End If
            ' Bounds are dim1 - 1 because VB array bounds are upper indexes; n = 3 gives indexes 0
            ' to 2 in each dimension.
            ReDim identityMatrix(dim1 - 1, dim1 - 1)
            For i = 0 To dim1 - 1
                For j = 0 To dim1 - 1
                    If i = j Then
                        identityMatrix(i, j) = GeneralValue.GetNew(1)
                    Else
                        identityMatrix(i, j) = GeneralValue.GetNew(0)
                    End If
                Next
            Next
            returnValue.Array = identityMatrix : Return True
        End Function

        ''' <summary>
        ''' Searches from the first element when no direction is given.
        ''' </summary>
        Public Shared Function Interp(ByVal x As GeneralValue, ByVal XValues As GeneralValue, ByVal YValues As GeneralValue,
                                      ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Return Interp(x, XValues, YValues, False, returnValue, errorMessage)
        End Function

        ''' <summary>
        ''' Accepts the direction as an expression value and requires it to be Boolean before
        ''' passing it on.
        ''' </summary>
        Public Shared Function Interp(ByVal x As GeneralValue, ByVal XValues As GeneralValue, ByVal YValues As GeneralValue,
                                      ByVal startFromEnd As GeneralValue,
                                      ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            If startFromEnd.ValueType <> ValueTypeEnum.Boolean Then
                errorMessage = "'startFromEnd' argument must be a Boolean." : Return False
            End If
            Return Interp(x, XValues, YValues, startFromEnd.Boolean, returnValue, errorMessage)
        End Function

        ''' <summary>
        ''' Linearly interpolates y at x from matching one-dimensional XValues and YValues arrays.
        ''' It scans adjacent x pairs from one end until a pair brackets x, then interpolates
        ''' between the y pair at the same indexes.
        ''' </summary>
        Public Shared Function Interp(ByVal x As GeneralValue, ByVal XValues As GeneralValue, ByVal YValues As GeneralValue,
                                      ByVal startFromEnd As Boolean,
                                      ByRef returnValue As GeneralValue, ByRef errorMessage As String) As Boolean
            Dim xValue, x1Value, y0Value, y1Value As GeneralValue
            Dim uY As Units
            If x.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "'x' argument must be a number." : Return False
            ElseIf XValues.ValueType <> ValueTypeEnum.Array Then
                errorMessage = "'XValues' argument must be an array." : Return False
            ElseIf YValues.ValueType <> ValueTypeEnum.Array Then
                errorMessage = "'YValues' argument must be an array." : Return False
            ElseIf XValues.ArrayRowBound <> YValues.ArrayRowBound OrElse XValues.ArrayColumnBound <> YValues.ArrayColumnBound Then
                errorMessage = "'XValues' and 'YValues' arguments must be arrays of the same length." : Return False
            ElseIf XValues.ArrayRowBound > 0 AndAlso XValues.ArrayColumnBound > 0 Then
                errorMessage = "'XValues' and 'YValues' arguments must be single-dimension arrays." : Return False
            End If
            Dim i As Integer, boundary As Integer
            Dim foundIt As Boolean, deltaI As Integer
            Dim targetUnits As Units, offset As Boolean
            Dim x0 As Double, y0 As Double, x1 As Double, y1 As Double
            ' Every XValues entry is converted into the units of x, so the bracketing test and the
            ' formula work in one scale.
            targetUnits = x.Units
            ' offset True means the values run down the rows (column bound 0); a single element
            ' also takes this branch.
            If XValues.ArrayColumnBound > 0 Then
                boundary = XValues.ArrayColumnBound : offset = False
            Else
                boundary = XValues.ArrayRowBound : offset = True
            End If
            ' A forward scan goes from index 0 toward the last pair. A reverse scan starts at the
            ' last index and steps down, comparing i with i - 1, so when several intervals contain
            ' x, the direction decides which one is used.
            If startFromEnd Then
                i = boundary : boundary = 0 : deltaI = -1
            Else
                i = 0 : boundary = boundary : deltaI = 1
            End If
            With x
                foundIt = False
                ' The loop stops one step short of boundary because each pass reads both i and i +
                ' deltaI. A single-element array never enters the loop and ends in the not-found
                ' error.
                While Not foundIt AndAlso i <> boundary
                    If offset Then
                        xValue = XValues(i, 0) : x1Value = XValues(i + deltaI, 0)
                    Else
                        xValue = XValues(0, i) : x1Value = XValues(0, i + deltaI)
                    End If
                    If xValue.ValueType <> ValueTypeEnum.Number OrElse x1Value.ValueType <> ValueTypeEnum.Number Then
                        errorMessage = "XValues argument must be a numeric array." : Return False
                    End If
                    If Not Units.TryConvert(xValue.Number, xValue.Units, targetUnits, x0) OrElse
                        Not Units.TryConvert(x1Value.Number, x1Value.Units, targetUnits, x1) Then
                        errorMessage = "The units of the 'x' value not compatible with a value in the 'XValues' argument."
                        Return False
                    ElseIf (.Number - x0) * (.Number - x1) <= 0 Then
                        foundIt = True
                    Else : i += deltaI
                    End If
                End While
            End With
            If foundIt Then
                If offset Then
                    y0Value = YValues(i, 0) : y1Value = YValues(i + deltaI, 0)
                Else
                    y0Value = YValues(0, i) : y1Value = YValues(0, i + deltaI)
                End If
                If y0Value.ValueType <> ValueTypeEnum.Number OrElse y1Value.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "YValues argument must be a numeric array." : Return False
                End If
                ' The y unit is taken from y0, or from y1 when y0 has none, and both y values are
                ' converted to it.
                If y0Value.Units Is Nothing Then
                    uY = y1Value.Units
                Else
                    uY = y0Value.Units
                End If
                If Not Units.TryConvert(y0Value.Number, y0Value.Units, uY, y0) OrElse
                    Not Units.TryConvert(y1Value.Number, y1Value.Units, uY, y1) Then
                    errorMessage = "The units of the 'YValues' arguments are not all compatible."
                    Return False
                End If
                ' Exact matches return the end value directly, which also avoids dividing by zero
                ' when x0 equals x1.
                If x.Number = x0 Then
                    GeneralValue.SetNumberAndUnits(returnValue, y0, uY)
                ElseIf x.Number = x1 Then
                    GeneralValue.SetNumberAndUnits(returnValue, y1, uY)
                Else
                    ' Straight-line formula; with x = 2.5 between (2, 10) and (3, 20), the result
                    ' is 10 + 0.5 x 10 / 1 = 15.
                    GeneralValue.SetNumberAndUnits(returnValue, y0 + (x.Number - x0) * (y1 - y0) / (x1 - x0), uY)
                End If
                Return True
            Else
                ' Reached when no adjacent pair brackets x, for example when x lies outside the
                ' range of XValues.
                errorMessage = "No interpolated value found for x = " & x.ToString
                Return False
            End If
        End Function

    End Class


End Class
End Namespace
