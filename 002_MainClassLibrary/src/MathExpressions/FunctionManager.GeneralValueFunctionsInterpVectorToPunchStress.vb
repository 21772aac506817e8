' Implements built-in expression functions that take GeneralValue arguments, check their types and
' units, compute with plain Doubles and wrap the results back into GeneralValue numbers, booleans,
' text or two-dimensional arrays. Each function returns True on success with the result in the
' ByRef returnValue, or False with a reason in errorMessage. The vector, array and statistics
' functions shape array results as either one column or one row, usually following the shape of a
' key argument. MeanLN, MeanLNSingle and MeanLNArray call one another recursively and share
' running state (reset flag, sum and count) passed ByRef, so nested arrays add to a single total.
Option Strict On

Imports System.Text
Imports MainClassLibrary.Math1

Namespace MathExpressions
Partial Public Class FunctionManager

    Private Partial Class FunctionsGeneralValue

#Region "Functions"

#Region " InterpVector..."

        ''' <summary>
        ''' Linear interpolation between two vectors of equal size, component by component, as v0 +
        ''' (v1 - v0) * factor, with the result in the units of v0.
        ''' </summary>
        Public Shared Function InterpVector(ByVal v0 As GeneralValue, ByVal v1 As GeneralValue, _
                                       ByVal factor As GeneralValue, _
                                       ByRef returnValue As GeneralValue, _
                                       ByRef errorMessage As String) As Boolean

            ' v0Vec and v0Units are filled by ConvertToVector; on failure that call's message is
            ' kept and given a prefix naming the argument.
            Dim v0Vec As VectorBase = Nothing
            Dim v1Vec As VectorBase
            Dim v0Units As Units = Nothing
            Dim v1Units As Units
            If Not GeneralValue.ConvertToVector(v0, v0Vec, v0Units, errorMessage) Then
                errorMessage = "First vector argument invalid: " & errorMessage
                Return False
            Else
                v1Vec = Nothing
                v1Units = Nothing
                If Not GeneralValue.ConvertToVector(v1, v1Vec, v1Units, errorMessage) Then
                    errorMessage = "Second vector argument invalid: " & errorMessage
                    Return False
                ElseIf v0Vec.RowBound <> v1Vec.RowBound Then
                    errorMessage = "Requires two vector arguments of the same dimension."
                    Return False
                ElseIf Not Units.CanConvert(v0Units, v1Units) Then
                    errorMessage = "Requires two vectors of compatible units."
                    Return False
                Else
                    ' Compatible but different units: v1Vec goes through Units.Convert from
                    ' v1Units to v0Units so that both vectors are on one scale and the result can
                    ' be tagged with v0Units.
                    If v0Units <> v1Units Then
                        Units.Convert(v1Vec, v1Units, v0Units)
                    End If
                    ' The factor must be a plain number, because it scales a difference and must
                    ' not change the units of the result.
                    If factor.ValueType <> ValueTypeEnum.Number Then
                        errorMessage = "Requires a numeric factor argument without units."
                        Return False
                    ElseIf factor.Units IsNot Nothing Then
                        errorMessage = "Requires a numeric factor argument without units."
                        Return False
                    Else
                        ' Example: v0 = (0, 10), v1 = (10, 20), t = 0.25 gives (2.5, 12.5); t = 0
                        ' returns v0 and t = 1 returns v1, and values outside 0 to 1 extrapolate.
                        Dim t As Double = factor.Number
                        ' The result's shape follows v0: if v0 has more than one row, the result
                        ' is a column array, otherwise a single row.
                        Dim returnAnArray As Boolean = v0.ArrayRowBound > 0
                        If returnAnArray Then
                            Dim array(v0Vec.RowBound, 0) As GeneralValue
                            For i As Integer = 0 To v0Vec.RowBound
                                ' Each component is interpolated separately and wrapped with
                                ' v0Units.
                                array(i, 0) = GeneralValue.GetNew((v1Vec(i) - v0Vec(i)) * t + v0Vec(i), v0Units)
                            Next
                            returnValue.Array = array
                        Else
                            Dim array(0, v0Vec.RowBound) As GeneralValue
                            For i As Integer = 0 To v0Vec.RowBound
                                array(0, i) = GeneralValue.GetNew((v1Vec(i) - v0Vec(i)) * t + v0Vec(i), v0Units)
                            Next
                            returnValue.Array = array
                        End If
                    End If
                End If
            End If
            Return True

        End Function

#End Region

#Region " InterpArc..."
        ''' <summary>
        ''' Finds a point on a circular arc from a 2d center, radius, start angle, sweep angle and a
        ''' unitless factor, and returns it as a 2-element array in the center's length units.
        ''' </summary>
        Public Shared Function InterpArc(ByVal center As GeneralValue, ByVal radius As GeneralValue, _
                                                ByVal startAngle As GeneralValue, ByVal sweepAngle As GeneralValue, ByVal factor As GeneralValue, _
                                                ByRef returnValue As GeneralValue, _
                                                ByRef errorMessage As String) As Boolean
            Dim centerVec As Vector2d = Nothing
            Dim ctrUnits As Units = Nothing
            ' The center must convert to a 2d vector and carry length units, because the radius is
            ' converted into those units.
            If Not GeneralValue.ConvertToVector2d(center, centerVec, ctrUnits, errorMessage) Then
                errorMessage = "Center point argument invalid: " & errorMessage
                Return False
            ElseIf ctrUnits Is Nothing OrElse ctrUnits.CompoundType <> Units.CompoundTypeEnum.Length Then
                errorMessage = "Requires a 2d center point."
                Return False
            Else
                If radius.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Requires a numeric radius argument with length units."
                    Return False
                ElseIf radius.Units Is Nothing OrElse radius.Units.CompoundType <> Units.CompoundTypeEnum.Length Then
                    errorMessage = "(along an arc) requires a numeric radius argument with length units."
                    Return False
                End If
                ' t here holds the radius expressed in the center's units; for example a radius of
                ' 500 mm with a center in m becomes 0.5.
                Dim t As Double = Units.Convert(radius.Number, radius.Units, ctrUnits)
                Dim theta0 As Double
                ' An angle with units must be an angle and is converted to radians; a unitless
                ' angle is used as given, on the same scale as the converted radian values.
                If startAngle.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Requires a numeric startAngle argument with angle units."
                    Return False
                ElseIf startAngle.Units Is Nothing Then
                    theta0 = startAngle.Number
                ElseIf startAngle.Units.CompoundType <> Units.CompoundTypeEnum.Angle Then
                    errorMessage = "Requires a numeric startAngle argument with angle units."
                    Return False
                Else
                    theta0 = Units.Convert(startAngle.Number, startAngle.Units, Units.GetUnits("rad"))
                End If
                Dim dTheta As Double
                If sweepAngle.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Requires a numeric sweepAngle argument with angle units."
                    Return False
                ElseIf sweepAngle.Units Is Nothing Then
                    dTheta = sweepAngle.Number
                ElseIf sweepAngle.Units.CompoundType <> Units.CompoundTypeEnum.Angle Then
                    errorMessage = "Requires a numeric sweepAngle argument with angle units."
                    Return False
                Else
                    dTheta = Units.Convert(sweepAngle.Number, sweepAngle.Units, Units.GetUnits("rad"))
                End If
                If factor.ValueType <> ValueTypeEnum.Number Then
                    errorMessage = "Requires a numeric factor argument without units."
                    Return False
                ElseIf factor.Units IsNot Nothing Then
                    errorMessage = "Requires a numeric factor argument without units."
                    Return False
                End If
                ' As in InterpVector, a center given with more than one row yields a column
                ' result, otherwise a row.
                Dim returnAnArray As Boolean = center.ArrayRowBound > 0
                ' The point is computed by Vector2d.InterpolatedPoint from the center, radius,
                ' start angle, sweep angle (all radians) and the factor; its two components are
                ' then tagged with the center's units.
                Dim v As Vector2d = Vector2d.InterpolatedPoint(centerVec, t, theta0, dTheta, factor.Number)
                If returnAnArray Then
                    Dim array(1, 0) As GeneralValue
                    For i As Integer = 0 To 1
                        array(i, 0) = GeneralValue.GetNew(v(i), ctrUnits)
                    Next
                    returnValue.Array = array
                Else
                    Dim array(0, 1) As GeneralValue
                    For i As Integer = 0 To 1
                        array(0, i) = GeneralValue.GetNew(v(i), ctrUnits)
                    Next
                    returnValue.Array = array
                End If
            End If
            Return True
        End Function
#End Region

#Region " Left..."

        ''' <summary>
        ''' Returns the first length characters of a text value; a leading part that parses as a
        ''' number is returned as a unitless number rather than text.
        ''' </summary>
        Public Shared Function Left(ByVal txt As GeneralValue, ByVal length As GeneralValue, _
                                    ByRef returnValue As GeneralValue, _
                                    ByRef errorMessage As String) As Boolean
            If txt.ValueType <> ValueTypeEnum.Text Then
                errorMessage = "First argument must be text."
                Return False
            ElseIf length.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Second argument must be an integer."
                Return False
            Else
                ' CInt rounds the number to the nearest integer (halves to even), so 2.5 becomes 2
                ' and 3.5 becomes 4.
                Dim i As Integer = CInt(length.Number)
                If i <= 0 OrElse i > txt.Text.Length Then
                    errorMessage = "Second argument must be an integer greater than zero and less than the length of the text."
                    Return False
                Else
                    ' Valid lengths are 1 up to and including the text length, so Substring cannot
                    ' go out of range here.
                    Dim txtOut As String = txt.Text.Substring(0, i)
                    Dim d As Double
                    ' Double.TryParse uses the current culture; for example Left("12abc", 2)
                    ' yields the number 12, while Left("ab12", 2) yields the text "ab".
                    If Double.TryParse(txtOut, d) Then
                        GeneralValue.SetNumberAndUnits(returnValue, d, Nothing)
                    Else
                        returnValue.Text = txtOut
                    End If
                    Return True
                End If
            End If
        End Function


#End Region

#Region " Len..."

        ''' <summary>
        ''' Returns the character count of a text value as a unitless number; an empty text gives 0.
        ''' </summary>
        Public Shared Function Len(ByVal txt As GeneralValue, _
                                    ByRef returnValue As GeneralValue, _
                                    ByRef errorMessage As String) As Boolean
            If txt.ValueType <> ValueTypeEnum.Text Then
                errorMessage = "Argument must be text."
                Return False
            Else
                GeneralValue.SetNumberAndUnits(returnValue, txt.Text.Length, Nothing)
                Return True
            End If
        End Function


#End Region

#Region "LogNormCDF & LogNormPDF..."

        ''' <summary>
        ''' Evaluates the lognormal CDF or PDF (chosen by asPDF) for one or many x values, with
        ''' unitless lnMean and lnSigma parameters.
        ''' </summary>
        Public Shared Function LogNormCDForPDF(ByVal lnMean As GeneralValue, ByVal lnSigma As GeneralValue, ByVal xValues As GeneralValue, _
                                              ByVal asPDF As Boolean, _
                                              ByRef returnValue As GeneralValue, _
                                              ByRef errorMessage As String) As Boolean
            If lnMean.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Argument 'lnMean' is not numeric."
                Return False
            ElseIf lnSigma.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Argument 'lnSigma' is not numeric."
                Return False
            ElseIf lnMean.Units IsNot Nothing OrElse lnSigma.Units IsNot Nothing Then
                errorMessage = "Arguments 'lnMean' and 'lnSigma' must be unitless."
                Return False
            Else
                Dim xUnits As Units = Nothing
                Dim x As New List(Of Double)
                ' GetNumberValues collects all numbers from xValues, whether a single number or an
                ' array, into x and reports their units in xUnits.
                If Not GetNumberValues(xValues, xUnits, x, errorMessage) Then
                    Return False
                End If
                Dim d As Double() = Nothing
                Try
                    If asPDF Then
                        d = LogNormalPDFRange(lnMean.Number, lnSigma.Number, x.ToArray)
                    Else
                        d = LogNormalCDFRange(lnMean.Number, lnSigma.Number, x.ToArray)
                    End If
                Catch ex As Exception
                    errorMessage = "Failed to calculate lognormal values: " & ex.Message
                    Return False
                End Try
                ' A single x value returns a scalar; several return an array.
                If x.Count = 1 Then
                    GeneralValue.SetNumberAndUnits(returnValue, d(0), Nothing)
                Else
                    ' Orientation follows the input: an x array with more than one column yields a
                    ' row, any other shape yields a column.
                    Dim returnAnArray As Boolean = xValues.ValueType = ValueTypeEnum.Array AndAlso _
                                                    xValues.ArrayColumnBound > 0
                    If returnAnArray Then
                        Dim array(0, d.Length - 1) As GeneralValue
                        For i As Integer = 0 To d.Length - 1
                            array(0, i) = GeneralValue.GetNew(d(i))
                        Next
                        returnValue.Array = array
                    Else
                        Dim array(d.Length - 1, 0) As GeneralValue
                        For i As Integer = 0 To d.Length - 1
                            array(i, 0) = GeneralValue.GetNew(d(i))
                        Next
                        returnValue.Array = array
                    End If
                End If
            End If
            Return True

        End Function

#End Region

#Region " Magnitude..."
        ''' <summary>
        ''' Returns the Euclidean length of a vector, the square root of the sum of squared
        ''' components, in the vector's own units; for example (3, 4) m gives 5 m.
        ''' </summary>
        Public Shared Function Magnitude(ByVal v As GeneralValue, _
                                                ByRef returnValue As GeneralValue, _
                                                ByRef errorMessage As String) As Boolean

            Dim vec As VectorBase = Nothing
            Dim vUnits As Units = Nothing
            If Not GeneralValue.ConvertToVector(v, vec, vUnits, errorMessage) Then
                errorMessage = "Vector argument invalid: " & errorMessage
                Return False
            Else
                ' sum starts at zero for each call, since it is a local Double.
                Dim sum As Double
                For i As Integer = 0 To vec.RowBound
                    sum += vec(i) ^ 2
                Next
                ' The magnitude keeps vUnits because squaring and then taking the root returns to
                ' the original units.
                GeneralValue.SetNumberAndUnits(returnValue, Math.Sqrt(sum), vUnits)
                Return True
            End If

        End Function
#End Region

#Region " Median..."
        ''' <summary>
        ''' Returns the median of all numbers in the arguments, flattening arrays, in the units
        ''' collected for them.
        ''' </summary>
        Public Shared Function Median(ByVal values() As GeneralValue, _
                                               ByRef returnValue As GeneralValue, _
                                               ByRef errorMessage As String) As Boolean

            If values.Length = 0 Then
                errorMessage = "No values."
                Return False
            ElseIf values.Length = 1 AndAlso values(0).ValueType = ValueTypeEnum.Number Then
                GeneralValue.Assign(values(0), returnValue)
                Return True
            Else
                Dim valueUnits As Units = Nothing
                Dim numbers As List(Of Double) = New List(Of Double)
                ' The same valueUnits variable is passed to every GetNumberValues call, so all
                ' values are gathered under one units variable, which then tags the result.
                For Each v As GeneralValue In values
                    If Not GetNumberValues(v, valueUnits, numbers, errorMessage) Then
                        Return False
                    End If
                Next
                ' Sorting in ascending order puts the middle value or values at the centre of the
                ' list.
                numbers.Sort()
                ' Even count: the mean of the two middle items; for [1, 2, 3, 5], m = 2 and the
                ' median is 0.5 * (3 + 2) = 2.5.
                If numbers.Count Mod 2 = 0 Then
                    Dim m As Integer = CInt(numbers.Count * 0.5)
                    GeneralValue.SetNumberAndUnits(returnValue, 0.5 * (numbers(m) + numbers(m - 1)), valueUnits)
                Else
                    ' Odd count: the single middle item; for 3 numbers, Floor(1.5) = 1 picks the
                    ' second.
                    GeneralValue.SetNumberAndUnits(returnValue, numbers(CInt(Math.Floor(numbers.Count * 0.5))), valueUnits)
                End If
                Return True
            End If

        End Function
#End Region

#Region " NormCDF & NormPDF..."


        ''' <summary>
        ''' Evaluates the normal CDF or PDF (chosen by asPDF) for one or many x values with unitless
        ''' mean and sigma; its result shape follows the same rules as LogNormCDForPDF.
        ''' </summary>
        Public Shared Function NormCDForPDF(ByVal mean As GeneralValue, ByVal sigma As GeneralValue, ByVal xValues As GeneralValue, _
                                                           ByVal asPDF As Boolean, _
                                                           ByRef returnValue As GeneralValue, _
                                                           ByRef errorMessage As String) As Boolean

            If mean.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Argument 'mean' is not numeric."
                Return False
            ElseIf sigma.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Argument 'sigma' is not numeric."
                Return False
            ElseIf mean.Units IsNot Nothing OrElse sigma.Units IsNot Nothing Then
                errorMessage = "Arguments 'mean' and 'sigma' must be unitless."
                Return False
            Else
                Dim xUnits As Units = Nothing
                Dim x As New List(Of Double)
                If Not GetNumberValues(xValues, xUnits, x, errorMessage) Then
                    Return False
                End If
                Dim d As Double() = Nothing
                Try
                    If asPDF Then
                        d = NormalPDFRange(mean.Number, sigma.Number, x.ToArray)
                    Else
                        d = NormalCDFRange(mean.Number, sigma.Number, x.ToArray)
                    End If
                Catch ex As Exception
                    errorMessage = "Failed to calculate normal values: " & ex.Message
                    Return False
                End Try
                ' One x value gives a scalar; otherwise an x array with several columns gives a
                ' row, and anything else gives a column.
                If x.Count = 1 Then
                    GeneralValue.SetNumberAndUnits(returnValue, d(0), Nothing)
                Else
                    Dim returnAnArray As Boolean = xValues.ValueType = ValueTypeEnum.Array AndAlso _
                                                    xValues.ArrayColumnBound > 0
                    If returnAnArray Then
                        Dim array(0, d.Length - 1) As GeneralValue
                        For i As Integer = 0 To d.Length - 1
                            array(0, i) = GeneralValue.GetNew(d(i))
                        Next
                        returnValue.Array = array
                    Else
                        Dim array(d.Length - 1, 0) As GeneralValue
                        For i As Integer = 0 To d.Length - 1
                            array(i, 0) = GeneralValue.GetNew(d(i))
                        Next
                        returnValue.Array = array
                    End If
                End If
            End If
            Return True
        End Function

#End Region

#Region " NumRng..."

        ''' <summary>
        ''' Builds a column array of numbers from firstNumber to lastNumber in steps of spacing,
        ''' with spacing optional and defaulting to 1.
        ''' </summary>
        Public Shared Function NumRng(ByVal firstNumber As GeneralValue, ByVal lastNumber As GeneralValue, ByVal spacing As GeneralValue, _
                                                  ByRef returnValue As GeneralValue, _
                                                  ByRef errorMessage As String) As Boolean

            If firstNumber.ValueType <> ValueTypeEnum.Number OrElse _
               lastNumber.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "First and last number arguments must be numeric."
                Return False
            ElseIf spacing IsNot Nothing AndAlso spacing.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Spacing argument must be numeric."
                Return False
            Else
                Dim rangeUnits As Units = Nothing
                ' The range's units are taken from the first argument that has units, checked in
                ' the order firstNumber, lastNumber, spacing.
                If firstNumber.Units Is Nothing Then
                    If lastNumber.Units Is Nothing Then
                        If spacing IsNot Nothing AndAlso spacing.Units IsNot Nothing Then
                            rangeUnits = spacing.Units
                        End If
                    Else
                        rangeUnits = lastNumber.Units
                    End If
                Else
                    rangeUnits = firstNumber.Units
                End If
                Dim start As Double
                Dim last As Double
                Dim increment As Double
                ' With no units anywhere, the raw numbers are used unchanged.
                If rangeUnits Is Nothing Then
                    start = firstNumber.Number
                    last = lastNumber.Number
                    If spacing Is Nothing Then
                        increment = 1
                    Else
                        increment = spacing.Number
                    End If
                Else
                    ' Every value is converted into rangeUnits; for example first 0 m, last 100 cm
                    ' and no spacing give start 0, last 1 and increment 1 in m.
                    If Not Units.TryConvert(firstNumber.Number, firstNumber.Units, rangeUnits, start) Then
                        errorMessage = "First number has incompatible units."
                        Return False
                    ElseIf Not Units.TryConvert(lastNumber.Number, lastNumber.Units, rangeUnits, last) Then
                        errorMessage = "Last number has incompatible units."
                        Return False
                    ElseIf spacing Is Nothing Then
                        increment = 1
                    ElseIf Not Units.TryConvert(spacing.Number, spacing.Units, rangeUnits, increment) Then
                        errorMessage = "Spacing has incompatible units."
                        Return False
                    End If
                End If
                ' A zero step is rejected before GetNumberRange is called.
                If increment = 0 Then
                    errorMessage = "Spacing is zero."
                    Return False
                Else
                    ' GetNumberRange turns start, last and increment into the list of numbers, and
                    ' each is tagged with rangeUnits.
                    Dim range() As Double = GetNumberRange(start, last, increment)
                    ' The range is always returned as a single column, whatever the shapes of the
                    ' inputs.
                    Dim array(range.Length - 1, 0) As GeneralValue
                    For i As Integer = 0 To range.Length - 1
                        array(i, 0) = GeneralValue.GetNew(range(i), rangeUnits)
                    Next
                    returnValue.Array = array
                End If
            End If
            Return True

        End Function

#End Region

#Region " OnLine..."

        ''' <summary>
        ''' Tests whether a 2d point lies on the segment between two end points within the tolerance
        ''' fuzz, after putting every value into the point's units.
        ''' </summary>
        Public Shared Function OnLine(ByVal point As GeneralValue, ByVal endPoint0 As GeneralValue, ByVal endPoint1 As GeneralValue, ByVal fuzz As GeneralValue, _
                                               ByRef returnValue As GeneralValue, _
                                               ByRef errorMessage As String) As Boolean
            Dim pVec As Vector2d = Nothing
            Dim pUnits As Units = Nothing
            If Not GeneralValue.ConvertToVector2d(point, pVec, pUnits, errorMessage) Then
                errorMessage = "Point argument invalid: " & errorMessage
                Return False
            Else
                Dim pVec0 As Vector2d = Nothing
                Dim pUnits0 As Units = Nothing
                If Not GeneralValue.ConvertToVector2d(endPoint0, pVec0, pUnits0, errorMessage) Then
                    errorMessage = "EndPoint0 argument invalid: " & errorMessage
                    Return False
                Else
                    Dim pVec1 As Vector2d = Nothing
                    Dim pUnits1 As Units = Nothing
                    If Not GeneralValue.ConvertToVector2d(endPoint1, pVec1, pUnits1, errorMessage) Then
                        errorMessage = "EndPoint1 argument invalid: " & errorMessage
                        Return False
                    ElseIf fuzz.ValueType <> ValueTypeEnum.Number Then
                        errorMessage = "'Fuzz' argument is not numeric."
                        Return False
                    Else
                        Dim f As Double
                        ' fuzz and both end points are converted into pUnits, so the segment test
                        ' compares values on one scale.
                        If Not Units.TryConvert(fuzz.Number, fuzz.Units, pUnits, f) Then
                            errorMessage = "The 'fuzz' argument has incompatible units with those of the 'point' argument."
                            Return False
                        ElseIf Not Units.TryConvert(pVec0(0), pUnits0, pUnits, pVec0(0)) OrElse
                            Not Units.TryConvert(pVec0(1), pUnits0, pUnits, pVec0(1)) Then
                            errorMessage = "The 'endPoint0' argument has incompatible units with those of the 'point' argument."
                            Return False
                        ElseIf Not Units.TryConvert(pVec1(0), pUnits1, pUnits, pVec1(0)) OrElse
                            Not Units.TryConvert(pVec1(1), pUnits1, pUnits, pVec1(1)) Then
                            errorMessage = "The 'endPoint1' argument has incompatible units with those of the 'point' argument."
                            Return False
                        End If
                        ' Vector2d.OnSegment makes the actual test with the converted end points
                        ' and tolerance f, and the result is returned as a boolean.
                        returnValue.Boolean = Vector2d.OnSegment(pVec, pVec0, pVec1, f)
                    End If
                End If
            End If
            Return True

        End Function
#End Region

#Region "PolyVals..."

        ''' <summary>
        ''' Evaluates a polynomial, with coefficients listed from the constant term upward, at one
        ''' or more x values, checking that every term can be expressed in the units of the constant
        ''' term.
        ''' </summary>
        Public Shared Function PolyVals(ByVal coefficients As GeneralValue, ByVal xValues As GeneralValue, _
                                               ByRef returnValue As GeneralValue, _
                                               ByRef errorMessage As String) As Boolean

            Dim xUnits As Units = Nothing
            Dim xValList As New List(Of Double)
            ' All x values are gathered into xValList under the single units variable xUnits.
            If Not GetNumberValues(xValues, xUnits, xValList, errorMessage) Then
                Return False
            Else
                Dim coefficientUnits As New List(Of Units)
                Dim coefficientVals As New List(Of Double)
                ' This overload of GetNumberValues keeps one units entry per coefficient, so
                ' coefficientUnits lines up with coefficientVals by index.
                If Not GetNumberValues(coefficients, coefficientUnits, coefficientVals, errorMessage) Then
                    Return False
                Else
                    'Check and apply units as needed:
                    Dim c0Units As Units = coefficientUnits(0)
                    ' Unitless x values cannot give units to any term, so every coefficient must
                    ' be unitless too and no conversion is needed.
                    If xUnits Is Nothing Then
                        'Ensure that none of the coefficients has units:
                        For Each u As Units In coefficientUnits
                            If u IsNot Nothing Then
                                errorMessage = "If x-values are unitless, the coefficients must also be unitless."
                                Return False
                            End If
                        Next
                    Else
                        Dim pUnits As Units = Nothing
                        Dim cf As Double
                        ' Term i has the units of x^i combined with the units of coefficient i;
                        ' for x in m, c0 in N and c1 in N/m, term 1 combines m with N/m.
                        For i As Integer = 1 To coefficientVals.Count - 1
                            ' A zero coefficient carries no units and adds nothing to the values.
                            If coefficientVals(i) = 0 Then Continue For
                            Units.Combine(Units.GetUnitsRaisedToPower(xUnits, i), coefficientUnits(i), pUnits, cf)
                            ' A coefficient 0 without units (as a zero is) takes the units of the
                            ' first non-zero term.
                            If c0Units Is Nothing Then c0Units = pUnits
                            ' Each non-zero coefficient is converted from its term's units into
                            ' c0Units, so that summing terms inside PolyValueRange adds like
                            ' quantities.
                            If Not Units.TryConvert(coefficientVals(i), pUnits, c0Units, coefficientVals(i)) Then
                                errorMessage = "The units of the coefficients are inconsistent."
                                Return False
                            Else
                                ' cf, the factor returned by Units.Combine, is applied after
                                ' conversion to the coefficient that PolyValueRange will use.
                                coefficientVals(i) *= cf
                            End If
                        Next
                    End If
                    Dim values() As Double = Nothing
                    Try
                        values = PolyValueRange(coefficientVals.ToArray, xValList.ToArray)
                    Catch ex As Exception
                        errorMessage = "Failed to calculate polynomial values: " & ex.Message
                        Return False
                    End Try
                    ' The values are in the units of coefficient 0, into which every term was
                    ' converted.
                    If xValList.Count = 1 Then
                        ' A single x value returns a scalar; otherwise an x array with more than
                        ' one column gives a row, and any other shape gives a column.
                        GeneralValue.SetNumberAndUnits(returnValue, values(0), c0Units)
                    Else
                        Dim returnAnArray As Boolean = xValues.ValueType = ValueTypeEnum.Array AndAlso _
                                                       xValues.ArrayColumnBound > 0
                        If returnAnArray Then
                            'Return a row array
                            Dim array(0, values.Length - 1) As GeneralValue
                            For i As Integer = 0 To values.Length - 1
                                array(0, i) = GeneralValue.GetNew(values(i), c0Units)
                            Next
                            returnValue.Array = array
                        Else
                            'Return a column array
                            Dim array(values.Length - 1, 0) As GeneralValue
                            For i As Integer = 0 To values.Length - 1
                                array(i, 0) = GeneralValue.GetNew(values(i), c0Units)
                            Next
                            returnValue.Array = array
                        End If
                    End If
                End If
            End If
            Return True

        End Function




#End Region

#Region " PunchStress..."

        ''' <summary>
        ''' Combines an axial force and two bending moments into one stress over an area and a
        ''' section value computed from dia and d, for the named condition Interior, EdgeX, EdgeY or
        ''' Corner.
        ''' </summary>
        Public Shared Function PunchStress(ByVal dia As GeneralValue, ByVal d As GeneralValue, _
                                                    ByVal P As GeneralValue, ByVal Mx As GeneralValue, ByVal My As GeneralValue, _
                                                    ByVal condition As GeneralValue, _
                                                     ByRef returnValue As GeneralValue, _
                                                     ByRef errorMessage As String) As Boolean
            If dia.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "'b1' argument is not numeric."
                Return False
            ElseIf d.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "'d' argument is not numeric."
                Return False
            ElseIf P.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "'P' argument is not numeric."
                Return False
            ElseIf Mx.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "'Mx' argument is not numeric."
                Return False
            ElseIf My.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "'My' argument is not numeric."
                Return False
            ElseIf condition.ValueType <> ValueTypeEnum.Text Then
                errorMessage = "'condition' argument is not text."
                Return False
            ElseIf dia.Number = 0 Then
                errorMessage = "'dia' argument is zero."
                Return False
            ElseIf dia.Number <> 0 AndAlso dia.Units Is Nothing Then
                errorMessage = "'bx' argument is unitless."
                Return False
            ElseIf d.Number <> 0 AndAlso d.Units Is Nothing Then
                errorMessage = "'d' argument is unitless."
                Return False
            ElseIf P.Number <> 0 AndAlso P.Units Is Nothing Then
                errorMessage = "'P' argument is unitless."
                Return False
            ElseIf Mx.Number <> 0 AndAlso Mx.Units Is Nothing Then
                errorMessage = "'Mx' argument is unitless."
                Return False
            ElseIf My.Number <> 0 AndAlso My.Units Is Nothing Then
                errorMessage = "'My' argument is unitless."
                Return False
            Else
                '----A1, M, and A----
                Dim momentUnits As Units = Mx.Units
                ' momentUnits is the units of Mx, or of My when Mx carries no units.
                If momentUnits Is Nothing Then momentUnits = My.Units
                ' Only the sizes of the moments matter here; their signs are dropped before they
                ' are combined.
                Dim la As Double = Math.Abs(Mx.Number)
                Dim lb As Double
                ' My is converted into the units of Mx, so Mx sets the moment units of M and of
                ' the moment stress; a zero Mx has no units, and then My sets them.
                If Not Units.TryConvert(Math.Abs(My.Number), My.Units, momentUnits, lb) Then
                    errorMessage = "'My' argument has incompatible units."
                    Return False
                End If
                ' un is the resultant of the two moment sizes and gamma is its angle from the Mx
                ' axis; for Mx = 3, My = 4, un = 5 and gamma = Atan2(4, 3), about 0.927 rad.
                Dim un As Double = Math.Sqrt(la ^ 2 + lb ^ 2)
                Dim gamma As Double = Math.Atan2(lb, la)
                Dim M As New GeneralValue
                GeneralValue.SetNumberAndUnits(M, un, momentUnits)
                ' units1, the units of dia, is the length scale: d is converted into it, and A1
                ' and sigmaN are tagged with its square and cube.
                Dim units1 As Units = dia.Units
                Dim pi As Double = Math.PI
                Dim dWall As Double
                If Not Units.TryConvert(d.Number, d.Units, units1, dWall) Then
                    errorMessage = "'d' argument has incompatible units."
                    Return False
                End If
                ' rave is the mean of dia and dWall halved; for dia = 10 and d = 2 it is 6.
                Dim rave As Double = (dia.Number + dWall) / 2.0#
                Dim A1base, J As Double
                ' The text of condition must match one of the cases exactly, including capitals;
                ' any other text gives an error.
                Select Case condition.Text
                    Case "Corner"
                        'Corner punch
                        Dim sigma As Double = Math.Acos(1 - dWall / 2 / rave)
                        ' Corner: A1base is the full 2 * pi * rave * dWall scaled by (0.75 - sigma
                        ' / pi); with the numbers above, 0.5635 * 75.4 gives about 42.5.
                        A1base = (0.75 - sigma / pi) * 2 * pi * rave * dWall
                        Dim mpc As New PunchStressRoundColDelegate(dWall, rave)
                        ' J is found by trapezoidal integration of
                        ' PunchStressRoundColDelegate.CalcAtAngle from theta0 to theta1, a range
                        ' shifted by -gamma so that it follows the direction of the resultant
                        ' moment.
                        Dim theta0 As Double = -gamma - pi / 2 + sigma
                        Dim theta1 As Double = pi - sigma - gamma
                        ' The value passed to IntegrationArgs is the angle range divided by 10.
                        Dim numSteps As Double = (theta1 - theta0) / 10.0#
                        Dim integrationArgs1 As New Math1.IntegrationArgs(numSteps, Math1.IntegrationTypeEnum.Trapezoidal)
                        J = Math1.CalculateIntegral(New Math1.NumericalFunctionDelegate(AddressOf mpc.CalcAtAngle), theta0, theta1, Nothing, integrationArgs1)
                    Case "EdgeY", "EdgeX"
                        'Edge punch
                        Dim sigma As Double = Math.Acos(1 - dWall / 2 / rave)
                        ' EdgeX measures the moment angle from the other axis, using pi/2 - gamma,
                        ' and then follows the EdgeY formulas.
                        If condition.Text.EndsWith("X") Then
                            gamma = Math.PI / 2 - gamma
                        End If
                        ' Edge: the factor is (1 - sigma / pi) instead of 0.75 - sigma / pi, and
                        ' the integration range starts pi below the moment angle instead of pi/2.
                        A1base = (1 - sigma / pi) * 2 * pi * rave * dWall
                        Dim mpc As New PunchStressRoundColDelegate(dWall, rave)
                        Dim theta0 As Double = -gamma - pi + sigma
                        Dim theta1 As Double = pi - sigma - gamma
                        Dim numSteps As Double = (theta1 - theta0) / 10.0#
                        Dim integrationArgs1 As New Math1.IntegrationArgs(numSteps, Math1.IntegrationTypeEnum.Trapezoidal)
                        J = Math1.CalculateIntegral(New Math1.NumericalFunctionDelegate(AddressOf mpc.CalcAtAngle), theta0, theta1, Nothing, integrationArgs1)
                    Case "Interior"
                        'Interior punch
                        A1base = 2 * pi * rave * dWall
                        J = 4 * rave * dWall ^ 3 / 12 + rave ^ 3 * dWall * pi
                    Case Else
                        errorMessage = "Invalid 'condition' argument: '" & condition.Text & "'."
                        Return False
                End Select
                ' ymax is fixed at 0.4 and A = J / ymax / rave is the value the moment is divided
                ' by.
                Dim ymax As Double = 0.4
                Dim A As Double = J / ymax / rave

                Dim A1 As New GeneralValue
                Dim sigmaN As New GeneralValue
                ' A1 and sigmaN carry units1 squared and cubed, so the GeneralValue division below
                ' produces stress units from the force and moment units.
                GeneralValue.SetNumberAndUnits(A1, A1base, Units.GetUnitsRaisedToPower(units1, 2))
                GeneralValue.SetNumberAndUnits(sigmaN, A, Units.GetUnitsRaisedToPower(units1, 3))

                '----Stresses----
                Dim stressP As New GeneralValue
                Dim stressM As New GeneralValue
                ' The three Operate calls run in order through OrElse: P / A1, then M / sigmaN,
                ' then their sum into returnValue; the first failure stops the rest and returns
                ' False.
                If Not GeneralValue.Operate(P, OperatorTypeEnum.DividedBy, A1, stressP, "Error in stress due to axial force: " & errorMessage) OrElse _
                   Not GeneralValue.Operate(M, OperatorTypeEnum.DividedBy, sigmaN, stressM, "Error in stress due to Mx: " & errorMessage) OrElse _
                   Not GeneralValue.Operate(stressM, OperatorTypeEnum.Plus, stressP, returnValue, "Error in adding stresses: " & errorMessage) Then
                    Return False
                End If
            End If
            Return True
        End Function
#End Region

#End Region

#Region "Mean Functions"


#Region "Mean..."

        ''' <summary>
        ''' Returns the arithmetic mean of the natural logarithms of every number in the arguments,
        ''' flattening arrays; for the values 1 and e^2 it is (0 + 2) / 2 = 1, and the result is
        ''' unitless.
        ''' </summary>
        Public Shared Function MeanLN(ByVal values() As GeneralValue, _
                                       ByRef returnValue As GeneralValue, _
                                       ByRef errorMessage As String) As Boolean
            ' reset, sum and count are shared across all values through ByRef parameters, so every
            ' nested element adds to one total and one count.
            Dim reset As Boolean = True
            Dim sum As Double
            Dim count As Integer
            For Each v As GeneralValue In values
                If Not MeanLNSingle(v, reset, sum, count, errorMessage) Then
                    Return False
                End If
            Next
            ' The result is sum / count over all numbers that were counted.
            GeneralValue.SetNumberAndUnits(returnValue, sum / count, Nothing)
            Return True
        End Function

        ''' <summary>
        ''' Adds one value to the running log-sum: arrays go to MeanLNArray, and numbers must be
        ''' unitless and greater than zero.
        ''' </summary>
        Private Shared Function MeanLNSingle(ByVal val As GeneralValue, ByRef reset As Boolean, _
                                             ByRef sum As Double, ByRef cnt As Integer, _
                                                 ByRef errorMessage As String) As Boolean
            If val.ValueType = ValueTypeEnum.Array Then
                If Not MeanLNArray(val, reset, sum, cnt, errorMessage) Then
                    Return False
                End If
            ElseIf val.ValueType <> ValueTypeEnum.Number Then
                errorMessage = "Non-numeric value."
                Return False
            ElseIf val.Units IsNot Nothing Then
                errorMessage = "Values must be unitless because taking the natural logarithm of units is undefined."
                Return False
            Else
                Dim d As Double = val.Number
                ' On the first number, reset makes sum take its log instead of adding to it, then
                ' reset is cleared so later numbers accumulate.
                If reset Then
                    If d <= 0 Then
                        errorMessage = "Natural logarithm not defined for number (" & val.Number.ToString & ")."
                        Return False
                    Else
                        sum = Math.Log(d)
                        reset = False
                    End If
                Else
                    If d <= 0 Then
                        errorMessage = "Natural logarithm not defined for number (" & d.ToString & ")."
                        Return False
                    Else
                        sum += Math.Log(d)
                    End If
                End If
                ' Only numbers actually added raise the count; arrays raise it through the
                ' recursive calls for their elements.
                cnt += 1
            End If
            Return True
        End Function

        ''' <summary>
        ''' Walks every element of an array value in enumerator order, recursing into nested arrays
        ''' and passing numbers to MeanLNSingle with the same shared state.
        ''' </summary>
        Private Shared Function MeanLNArray(ByVal arrayVal As GeneralValue, ByRef reset As Boolean, ByRef sum As Double, ByRef cnt As Integer, ByRef errorMessage As String) As Boolean
            Dim rList As System.Collections.IEnumerator = GeneralValue.GetArrayEnumerator(arrayVal)
            Do While rList.MoveNext
                Dim v As GeneralValue = CType(rList.Current, GeneralValue)
                ' A nested array recurses directly, and the first failing element stops the walk
                ' with its error message.
                If v.ValueType = ValueTypeEnum.Array Then
                    If Not MeanLNArray(v, reset, sum, cnt, errorMessage) Then
                        Return False
                    End If
                ElseIf Not MeanLNSingle(v, reset, sum, cnt, errorMessage) Then
                    Return False
                End If
            Loop
            Return True
        End Function

#End Region

#End Region


    End Class

End Class

End Namespace
