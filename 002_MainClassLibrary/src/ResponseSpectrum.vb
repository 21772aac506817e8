''' <summary>
''' Represents a response spectrum of an earthquake record.
''' </summary>
Public Class ResponseSpectrum : Implements ICloneable

    ''' <summary>
    ''' Selects which quantity WriteToFile writes out.
    ''' </summary>
    Public Enum ResponseParameter
        Acceleration
        Velocity
        Displacement
    End Enum

    ''' <summary>
    ''' Set only by CalculateResponseSpectrum and Clone. Nothing for spectra built with the public
    ''' constructor or read from a file.
    ''' </summary>
    Private lAccelerationRecord As ResponseRecord

    Public ReadOnly Property AccelerationRecord() As ResponseRecord
        Get
            Return lAccelerationRecord
        End Get
    End Property

    Public Event Changed(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Two elements until a constructor, SetAccelerations or ReDim replaces it.
    ''' </summary>
    Private lAccelerations(1) As Double
    Private lDampingRatio As Double
    Private lName As String
    Private lPeriods() As Double

    Private lScaleFactor As Double = 1.0F


    ''' <summary>
    ''' Gets or sets the Name of the spectrum.
    ''' </summary>
    Public Property Name() As String
        Get
            Return lName
        End Get
        Set(ByVal value As String)
            lName = value
        End Set
    End Property


    ''' <summary>
    ''' Gets the damping ratio associated with the spectrum.
    ''' </summary>
    Public ReadOnly Property DampingRatio() As Double
        Get
            Return lDampingRatio
        End Get
    End Property

    ''' <summary>
    ''' Gets the periods associated with the spectrum.
    ''' </summary>
    ''' <value>The periods associated with the spectrum</value>
    <Units("sec")> _
    Public ReadOnly Property Periods() As Double()
        Get
            ' Returns a copy, so changes by the caller do not reach the stored periods.
            Return lPeriods.Clone()
        End Get
    End Property

    ''' <summary>
    ''' Gets a period associated with the spectrum.
    ''' </summary>
    ''' <param name="index">The index of the pair for which to retrieve the period.</param>
    ''' <value>The period of the indexed pair.</value>
    Public ReadOnly Property Periods(ByVal index As Integer) As Double
        Get
            Return lPeriods(index)
        End Get
    End Property

    ''' <summary>
    ''' Gets the absolute acceleration associated with the spectrum.
    ''' </summary>
    ''' <value>The accelerations associated with the spectrum</value>
    <Units("g")> _
    Public ReadOnly Property AccelerationsArray() As Double()
        Get
            Return lAccelerations.Clone()
        End Get
    End Property

    ''' <summary>
    ''' Gets the pseudo-velocity associated with the spectrum.
    ''' </summary>
    ''' <value>The pseudo-velocities associated with the spectrum.</value>
    <Units("G*s")> _
    Public ReadOnly Property Velocities() As Double()
        Get
            Dim v(lAccelerations.Length - 1) As Double
            For i As Integer = 0 To v.GetUpperBound(0)
                v(i) = Velocities(i)
            Next
            Return v
        End Get
    End Property

    ''' <summary>
    ''' Gets the pseudo-velocity associated with the spectrum.
    ''' </summary>
    ''' <param name="Index">The index of the pair at which to retrieve the value.</param>
    ''' <value>The pseudo-velocity of the indexed pair.</value>
    Public ReadOnly Property Velocities(ByVal Index As Integer) As Double
        Get
            ' Sv = Sa·T/(2π). For Sa = 0.5 g and T = 1 s this gives 0.0796 g·s.
            Return lAccelerations(Index) * (Periods(Index) / (2 * Math.PI))
        End Get
    End Property

    ''' <summary>
    ''' Gets the pseudo-displacement associated with the spectrum.
    ''' </summary>
    ''' <value>The pseudo-displacements associated with the spectrum.</value>
    ''' <remarks>Displacements have units of g*sec2, rather than G*sec like a standard Displacement Spectrum.</remarks>
    <Units("g*s2")> _
    Public ReadOnly Property Displacements() As Double()
        Get
            Dim v(lAccelerations.Length - 1) As Double
            For i As Integer = 0 To v.Length - 1
                v(i) = Displacements(i)
            Next
            Return v
        End Get
    End Property

    ''' <summary>
    ''' Gets the pseudo-displacement associated with the spectrum.
    ''' </summary>
    ''' <param name="index">The index of the pair for which to retrieve the value.</param>
    ''' <value>The pseudo-displacement of the indexed pair.</value>
    Public ReadOnly Property Displacements(ByVal index As Integer) As Double
        Get
            ' Sd = Sa·(T/2π)². For Sa = 0.5 g and T = 1 s this gives 0.01267 g·s².
            Return lAccelerations(index) * (Periods(index) / (2 * Math.PI)) ^ 2
        End Get
    End Property

    ''' <summary>
    ''' Sets a value in the spectrum.
    ''' </summary>
    ''' <param name="Index">The index of the pair at which to change the value.</param>
    ''' <value>The value to set the pair.</value>
    ''' <remarks>Does not raise the Changed event.</remarks>
    <Units("g")> _
    Default Public Property Accelerations(ByVal Index As Integer) As Double
        Get
            Return lAccelerations(Index)
        End Get
        Set(ByVal value As Double)
            ' Writes straight into the stored array.
            lAccelerations(Index) = value
        End Set
    End Property

    Public ReadOnly Property ScaleFactor() As Double
        Get
            Return lScaleFactor
        End Get
    End Property


    ''' <summary>
    ''' Creates a deep clone of the spectrum.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim rs As ResponseSpectrum

        ' The periods array is passed along, not copied, so the clone shares it with the original.
        ' Only the accelerations are copied.
        rs = New ResponseSpectrum(lAccelerationRecord, lDampingRatio, lScaleFactor, lPeriods, lName)
        ' Needed because the private constructor leaves lAccelerations at its two-element initial
        ' array.
        rs.SetAccelerations(lAccelerations)

        Return rs
    End Function

    <Units("g")> _
    Public Function GetAcceleration(ByVal Period As Double) As Double
        Return Math1.Linterp(Period, lPeriods, lAccelerations)
    End Function

    ''' <summary>
    ''' Gets the pseudo-velocity of an arbitrary period.
    ''' </summary>
    ''' <param name="Period">The period at which to calculate the pseudo-velocity</param>
    ''' <returns>The pseudo-velocity corresponding to Period.</returns>
    ''' <remarks>Interpolation is used in the calculation.</remarks>
    <Units("G*s")> _
    Public Function GetVelocity(ByVal Period As Double) As Double
        Return Math1.Linterp(Period, lPeriods, lAccelerations) * (Period / (2 * Math.PI))
    End Function

    ''' <summary>
    ''' Gets the pseudo-displacement of an arbitrary period.
    ''' </summary>
    ''' <param name="Period">The period at which to calculate the pseudo-displacement</param>
    ''' <returns>The pseudo-displacement at corresponding to a Period.</returns>
    ''' <remarks>Interpolation is used to calculate the value.</remarks>
    <Units("G*s2")> _
    Public Function GetDisplacement(ByVal Period As Double) As Double
        Return Math1.Linterp(Period, lPeriods, lAccelerations) * (Period / (2 * Math.PI)) ^ 2
    End Function

    ''' <summary>
    ''' Initializes a new ResponseSpectrum.
    ''' </summary>
    ''' <param name="periods">The periods to be associated with the spectrum</param>
    ''' <remarks>This overload of the constructor should be used calculate response spectra from response time histories.</remarks>
    Public Sub New(ByVal dampingRatio As Double, ByVal scaleFactor As Double, ByVal periods() As Double, ByVal name As String)
        ' Starts as all zeros. GetMean and SRSS add into it with +=, so they rely on this.
        ReDim lAccelerations(periods.Length - 1)

        ' The caller's array is stored without a copy, so later edits to it change this spectrum.
        lPeriods = periods
        lScaleFactor = scaleFactor
        lDampingRatio = dampingRatio
        lName = name
    End Sub

    Private Sub New(accelerationRecord As ResponseRecord, dampingRatio As Double, scaleFactor As Double, periods() As Double, name As String)
        lAccelerationRecord = accelerationRecord
        lPeriods = periods
        lScaleFactor = scaleFactor
        lDampingRatio = dampingRatio
        lName = name
    End Sub

    ''' <summary>
    ''' Sets the pseudo-accelerations of the spectrum.
    ''' </summary>
    ''' <param name="a">The pseudo-accelerations to be associated with the spectrum</param>
    ''' <remarks>Does not raise the Changed event.</remarks>
    Public Sub SetAccelerations(ByVal a() As Double)
        ' Copied so later changes to the caller's array do not reach this spectrum.
        lAccelerations = a.Clone()
    End Sub

    ''' <summary>
    ''' Steps a unit-mass oscillator through the record with Newmark's average-acceleration method
    ''' in incremental form, once per period. Each stored value is the peak of |u|·ω², the
    ''' pseudo-acceleration, so it already includes scaleFactor.
    ''' </summary>
    Public Shared Function CalculateResponseSpectrum(ByVal ar As ResponseRecord, _
                                                ByVal dampingRatio As Double, ByVal scaleFactor As Double, ByVal periods() As Double, _
                                                Optional ByVal pm As IStatusMonitor = Nothing) As ResponseSpectrum
        Dim A_ As Double
        Dim B_ As Double
        Dim C As Double
        Dim C1 As Double
        Dim C2 As Double
        Dim delP As Double
        Dim delPeff As Double
        Dim delUDDot As Double
        Dim delUDot As Double
        Dim delU As Double
        Dim deltaT As Double
        Dim i As Long
        Dim K As Double
        Dim K_ As Double
        Dim m As Double
        Dim r As Integer
        Dim u As Double
        Dim udDot As Double
        Dim uDot As Double
        Dim w As Double

        'Initialize the record
        Dim spectrum As New ResponseSpectrum(ar, dampingRatio, scaleFactor, periods, ar.Name)
        ' The private constructor does not size the array, so it is sized here before results are
        ' written by index.
        ReDim spectrum.lAccelerations(periods.Length - 1)

        If pm IsNot Nothing Then
            pm.StartProgress("Calculating Response Spectra for " & ar.Name & ", Damping Ratio = " & _
                                dampingRatio.ToString & ", Scale Factor = " & scaleFactor.ToString, _
                                spectrum.Periods.Length, "", Nothing)
        End If


        ' With unit mass, K equals ω², and the stored pseudo-acceleration does not depend on m.
        m = 1
        deltaT = ar.TimeStep

        'Average value for Newmark's method
        C1 = 1 / 2
        ' γ = 1/2 and β = 1/4 give the average-acceleration scheme, which is unconditionally
        ' stable for any Δt.
        C2 = 1 / 4
        r = 0

        For Each T As Double In spectrum.lPeriods
            Dim maxU, maxUDot, maxUDdot As Double

            maxUDdot = 0.0#
            maxUDot = 0.0#
            maxU = 0.0#
            'Initialize stiffness and damping
            K = (2 * Math.PI / T) ^ 2 * m
            ' For T = 0.5 s, ω = 12.566 rad/s and K = 157.9. A period of 0 divides by zero here,
            ' so every period must be positive.
            w = Math.Sqrt(K / m)
            ' Viscous damping C = 2ζωm.
            C = 2 * w * spectrum.DampingRatio * m
            'Compute effective stiffness
            K_ = K + C1 * C / C2 / deltaT + m / C2 / deltaT ^ 2
            ' With C1 = 1/2 and C2 = 1/4, A_ reduces to 4m/Δt + 2C. B_ reduces to 2m because the
            ' Δt·C term has a factor of zero.
            A_ = m / C2 / deltaT + C1 * C / C2
            B_ = m / 2 / C2 + deltaT * (C1 / 2 / C2 - 1) * C

            ' Apply Initial Conditions (zero initial u0)
            u = 0
            uDot = 0
            udDot = 0
            ' The state is reset for each period so the oscillators are independent.
            delUDDot = 0.0#

            ' A record of N samples gives N − 1 increments. With fewer than two samples every peak
            ' stays 0.
            For i = 0 To ar.TimeSteps - 2
                'delP is change in load between time steps
                delP = -m * (ar(i + 1) - ar(i)) * scaleFactor
                'delP is the change in effective load due to change in load plus loads from acceleration and velocity from previous step
                delPeff = delP + A_ * uDot + B_ * udDot

                ' Change in Displacement
                delU = delPeff / K_

                ' Change in velocity and acceleration
                delUDot = C1 * delU / C2 / deltaT - C1 * uDot / C2 + (1 - C1 / 2 / C2) * deltaT * udDot
                delUDDot = delU / C2 / deltaT ^ 2 - uDot / C2 / deltaT - udDot / 2 / C2

                ' Displacements, Velocities, Accelerations
                u += delU
                uDot += delUDot
                udDot += delUDDot

                ' Max Values
                If maxU < Math.Abs(u) Then
                    maxU = Math.Abs(u)
                End If
                ' Only ω·|u| and ω²·|u| are tracked here, not the computed uDot and udDot. Only
                ' the ω² peak is stored below.
                If maxUDot < Math.Abs(u * w) Then
                    maxUDot = Math.Abs(u * w)
                End If
                If maxUDdot < Math.Abs(u * w ^ 2) Then
                    maxUDdot = Math.Abs(u * w ^ 2)
                End If
            Next i

            ' Entries follow the order of the periods array.
            spectrum(r) = maxUDdot
            r += 1

            If pm IsNot Nothing Then
                pm.Increase(1)
            End If
        Next

        If pm IsNot Nothing Then
            pm.EndProgress()
        End If

        Return spectrum

    End Function

    ''' <summary>
    ''' Builds 0.01 followed by three evenly spaced runs ending exactly at period1, period2 and
    ''' period3. For period1 = 0.1 with nPoints0 = 2, the step is 0.09/3 = 0.03, giving 0.01, 0.04,
    ''' 0.07, 0.1.
    ''' </summary>
    Public Shared Function CalculateSpectralPeriods(period1 As Double, period2 As Double, period3 As Double, nPoints0 As Integer, nPoints1 As Integer, nPoints2 As Integer) As Double()
        Dim delT As Double
        Dim i, j As Integer
        Dim startPoint As Double
        ' The upper bound is n0+n1+n2+3, so the array holds n0+n1+n2+4 periods.
        Dim periods(nPoints0 + nPoints1 + nPoints2 + 3) As Double

        startPoint = 0.01
        periods(0) = startPoint
        periods(nPoints0 + 1) = period1
        periods(nPoints0 + nPoints1 + 2) = period2
        periods(nPoints0 + nPoints1 + nPoints2 + 3) = period3

        delT = (period1 - startPoint) / (nPoints0 + 1)
        For i = 1 To nPoints0
            periods(i) = startPoint + i * delT
        Next

        delT = (period2 - period1) / (nPoints1 + 1)
        j = 1
        For i = nPoints0 + 2 To nPoints0 + nPoints1 + 1
            periods(i) = period1 + j * delT
            j += 1
        Next

        delT = (period3 - period2) / (nPoints2 + 1)
        j = 1
        ' Stops one short of the last index, which already holds period3.
        For i = nPoints0 + nPoints1 + 3 To nPoints0 + nPoints1 + nPoints2 + 2
            periods(i) = period2 + j * delT
            j += 1
        Next i

        Return periods
    End Function

    ''' <summary>
    ''' Gets the error in spectral areas between the target spectrum and another response spectrum.
    ''' </summary>
    ''' <param name="targetSpectrum">The target spectrum.</param>
    ''' <param name="scaleTarget">The factor by which to scale the target spectrum.</param>
    ''' <param name="spectrum">The spectrum to compare with the target spectrum</param>
    ''' <param name="minPeriod">The minimum period to use in the comparison of the two spectra.</param>
    ''' <param name="maxPeriod">The maximum period to use in the comparison of the two spectra.</param>
    ''' <param name="pm">If provided, a dialog box is used to monitor progress.</param>
    Public Shared Function GetErrorIntegral(ByVal targetSpectrum As ResponseSpectrum, ByVal scaleTarget As Double, _
                                   ByVal spectrum As ResponseSpectrum, ByVal minPeriod As Double, _
                                   ByVal maxPeriod As Double, _
                                   Optional ByVal pm As IStatusMonitor = Nothing) As Double
        Dim area As Double = 0.0#
        Dim currentPeriod As Double
        Dim delPeriod As Double
        Dim i As Integer
        Dim numIntegralPoints As Integer = 100

        If minPeriod < 0 Then
            Throw New System.Exception("Invalid MinPeriod")
        End If

        ' Only the upper bound is checked against the target's last period. minPeriod is checked
        ' only for being negative.
        If maxPeriod > targetSpectrum.Periods(targetSpectrum.Periods.Length - 1) Then
            Throw New System.Exception("Invalid MaxPeriod")
        End If

        ' For minPeriod 0.1 and maxPeriod 2.0, delPeriod = 1.9 / 99 ≈ 0.01919.
        delPeriod = (maxPeriod - minPeriod) / (numIntegralPoints - 1)

        If pm IsNot Nothing Then
            pm.StartProgress("Calculating difference in spectral areas...", numIntegralPoints, "", Nothing)
        End If

        For i = 0 To numIntegralPoints - 1
            currentPeriod = minPeriod + delPeriod * i
            area += Math.Abs(spectrum.GetAcceleration(currentPeriod) - targetSpectrum.GetAcceleration(currentPeriod) * scaleTarget)

            If pm IsNot Nothing Then
                pm.Increase(1)
            End If
        Next
        area *= delPeriod

        If pm IsNot Nothing Then
            pm.EndProgress()
        End If

        Return area
    End Function

    ''' <summary>
    ''' The result uses the first spectrum's periods, and the others are interpolated there. Damping
    ''' ratio and scale factor are 0 in the result.
    ''' </summary>
    Public Shared Function GetMean(ByVal spectra As IList(Of ResponseSpectrum)) As ResponseSpectrum
        Dim accel As Double
        Dim mean As ResponseSpectrum

        If spectra Is Nothing OrElse spectra.Count = 0 Then Return Nothing

        mean = New ResponseSpectrum(0, 0, spectra(0).Periods, "Average")

        For i As Integer = 0 To mean.Periods.Length - 1
            ' Holds a period, not an acceleration.
            accel = mean.Periods(i)

            For Each rs As ResponseSpectrum In spectra
                ' Dividing each term by Count builds the mean in a single pass.
                mean(i) += rs.GetAcceleration(accel) / spectra.Count
            Next
        Next

        Return mean
    End Function

    ''' <summary>
    ''' With an even count, k picks the upper of the two middle values instead of their average.
    ''' Four spectra give index 2 after sorting.
    ''' </summary>
    Public Shared Function GetMedian(ByVal spectra As IList(Of ResponseSpectrum)) As ResponseSpectrum
        Dim accel As Double
        Dim values() As Double
        Dim i, j, k As Integer
        Dim median As ResponseSpectrum

        If spectra Is Nothing OrElse spectra.Count = 0 Then Return Nothing

        median = New ResponseSpectrum(0, 0, spectra(0).Periods, "Median")
        ReDim values(spectra.Count - 1)

        k = values.Length \ 2

        For i = 0 To median.Periods.Length - 1
            accel = median.Periods(i)

            For j = 0 To values.Length - 1
                values(j) = spectra(j).GetAcceleration(accel)
            Next

            Array.Sort(values)
            median.Accelerations(i) = values(k)
        Next

        Return median
    End Function

    ''' <summary>
    ''' The expected layout is any number of header lines, then one line holding only the damping
    ''' ratio, then one "period,acceleration" line per point. msg is set only on failure.
    ''' </summary>
    Public Shared Function ReadFromFile(ByVal path As String, ByRef msg As String) As ResponseSpectrum
        Dim period As Double
        Dim accel As Double
        Dim currentLine As String = ""
        Dim result As ResponseSpectrum
        Dim periods As New List(Of Double)(New Double() {})
        Dim accels As New List(Of Double)(New Double() {})
        Dim sr As IO1.Rdr
        Dim splitLine() As String
        Dim spectrumName As String = ""
        Dim dampingRatio As Double
        Dim headerFound As Boolean = False

        If Not System.IO.File.Exists(path) Then
            msg = "File not found: '" & path & "'"
            Return Nothing
        End If

        sr = New IO1.Rdr(path)

        While headerFound = False
            currentLine = sr.ReadLine()
            If currentLine Is Nothing Then
                msg = "First numeric entry must be damping ratio."
                sr.Close()
                Return Nothing
            End If
            splitLine = currentLine.Split(",")
            Try
                ' Text that is not numeric throws on conversion, so the line is treated as a
                ' header and skipped.
                period = splitLine(0)
                ' A numeric first field followed by more fields means the damping-ratio line is
                ' missing.
                If splitLine.GetUpperBound(0) > 0 Then
                    msg = "First numeric entry must be damping ratio."
                    sr.Close()
                    Return Nothing
                Else
                    headerFound = True
                End If
            Catch ex As Exception
                headerFound = False
            End Try
        End While

        spectrumName = System.IO.Path.GetFileName(path)
        dampingRatio = period

        Try
            Do Until sr.EndOfStream
                currentLine = sr.ReadLine()
                splitLine = currentLine.Split(",")
                ' A line with fewer than two fields or non-numeric text, including a blank last
                ' line, fails the whole read.
                period = splitLine(0)
                accel = splitLine(1)
                periods.Add(period, False)
                accels.Add(accel, False)
            Loop

            sr.Close()
            ' A spectrum read from file always gets scale factor 1 and no acceleration record.
            result = New ResponseSpectrum(dampingRatio, 1.0F, periods.ToArray(), spectrumName)
            ' The list gives a fresh array, so it is stored without copying.
            result.lAccelerations = accels.ToArray()

            Return result
        Catch ex As Exception
            sr.Close()
            msg = "Error reading response spectrum: text is invalid."
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ScaleFactor is replaced by sf, not multiplied by it. The accelerations are multiplied. For a
    ''' source with ScaleFactor 2 and sf = 3, the result reports 3 while its values are 3 times the
    ''' source values.
    ''' </summary>
    Public Shared Function ScaledClone(rs As ResponseSpectrum, sf As Double) As ResponseSpectrum
        Dim res As ResponseSpectrum
        Dim n As Integer

        ' Clone copies the accelerations, so scaling leaves rs unchanged.
        res = rs.Clone
        n = res.AccelerationsArray.Length

        res.lScaleFactor = sf
        For i As Integer = 0 To n - 1
            res(i) *= sf
        Next

        Return res
    End Function

    ''' <summary>
    ''' Computes the optimal spectrum factors and the indices of the spectra to be used.
    ''' </summary>
    ''' <param name="optimalIndices">When the method returns, stores the indices of the spectra the should be used.</param>
    ''' <param name="optimalFactors">When the method returns, stores the scaled factors corresponding to the optimal spectra.</param>
    ''' <param name="targetSpectrum">The target spectrum.</param>
    ''' <param name="scaleTarget">The scale factor to apply to the target spectrum.</param>
    ''' <param name="spectra">The list of response spectra to be considered to scale the target spectrum.</param>
    ''' <param name="minPeriod">The minimum period to be used in the calculations.</param>
    ''' <param name="maxPeriod">The maximum period to be used in the calculations.</param>
    ''' <param name="numberToSelect">The number of response time histories to select.</param>
    ''' <param name="singleFactor">If true, apply the same scale factor to each time history.</param>
    ''' <param name="pm">Optional status monitor to track progress of the algorithm.</param>
    Public Shared Sub ScaleToSpectrum(ByRef optimalIndices() As Integer, ByRef optimalFactors() As Double, _
                                      ByVal targetSpectrum As ResponseSpectrum, ByVal scaleTarget As Double, _
                                      ByVal spectra As IList(Of ResponseSpectrum), ByVal minPeriod As Double, _
                                      ByVal maxPeriod As Double, _
                                      ByVal numberToSelect As Integer, ByVal singleFactor As Boolean, _
                                      Optional pm As IStatusMonitor = Nothing)
        Dim accelerations() As Double
        ' These "areas" are plain sums of the 100 samples without the delPeriod factor. The factor
        ' cancels in the ratios taken below.
        Dim areas(spectra.Count - 1) As Double
        Dim areaSpectraAtPeriod(,) As Double
        Dim currentPeriod As Double
        Dim delPeriod As Double
        Dim currentFactor As Double
        Dim numIntegralPoints As Integer = 100
        Dim sumArea As Double
        Dim i, j As Integer
        Dim minErrorFactor As Double
        Dim minError As Double
        Dim currentError As Double
        Dim isFirstError As Boolean
        Dim currentIndices() As Integer
        Dim bb As Math1.Combinations
        Dim progressCount As Integer
        Dim sumAreaChosenSpectra As Double
        Dim tempVar() As Double
        Dim n, j_ As Integer

        'Compute the areas of the target and all considered spectra to be used in scaling
        accelerations = New Double(numIntegralPoints - 1) {}
        ReDim areaSpectraAtPeriod(numIntegralPoints - 1, spectra.Count - 1)

        If minPeriod < 0 Then
            Throw New System.Exception("Invalid MinPeriod")
        End If

        If maxPeriod > targetSpectrum.Periods(targetSpectrum.Periods.Length - 1) Then
            Throw New System.Exception("Invalid MaxPeriod")
        End If

        ' Throws when more spectra are requested than are available.
        If numberToSelect > spectra.Count Then
            Throw New System.Exception("NumberOfTimeHistories must be greater than Spectra.Count")
        End If

        ' ReDim fills both arrays with zeros. The ranking loop in the else branch depends on this.
        ReDim optimalFactors(numberToSelect - 1)
        ReDim optimalIndices(numberToSelect - 1)
        delPeriod = (maxPeriod - minPeriod) / (numIntegralPoints - 1)

        For i = 0 To numIntegralPoints - 1
            currentPeriod = minPeriod + delPeriod * i
            accelerations(i) = targetSpectrum.GetAcceleration(currentPeriod) * scaleTarget
            sumArea += accelerations(i)

            For j = 0 To spectra.Count - 1
                areaSpectraAtPeriod(i, j) = spectra(j).GetAcceleration(currentPeriod)
                areas(j) += areaSpectraAtPeriod(i, j)
            Next
        Next

        If singleFactor Then
            'Single factor

            'Find the factor and set of indices that minimizes the error with a single scale factor
            bb = New Math1.Combinations(spectra.Count, numberToSelect)
            isFirstError = True

            If pm IsNot Nothing Then
                pm.StartProgress("Scaling to Spectrum...", bb.Count, "", Nothing)
            End If

            ' Tries every combination of numberToSelect out of spectra.Count. For example, 20
            ' choose 7 is 77,520 sets, so the cost grows quickly.
            For Each currentIndices In bb
                'currentIndices gives the current set of spectra being examined

                'Compute the scale factor to be used for the current set of spectra

                'Compute the sum of the areas of the current time histories
                sumAreaChosenSpectra = 0.0#
                ' The factor scales the mean area of the chosen set to the target area. For a
                ' target sum of 50 and chosen sums of 30 and 20 with two selected, the factor is
                ' 2·50/50 = 2.
                For i = 0 To numberToSelect - 1
                    sumAreaChosenSpectra += areas(currentIndices(i))
                Next

                'The scale factor is the ratio of the total area of the spectra in the current time histories to the total area of the target
                currentFactor = numberToSelect * sumArea / sumAreaChosenSpectra

                'Compute the error of the current spectra and scale factor
                currentError = 0.0#
                For i = 0 To numIntegralPoints - 1
                    For j = 0 To numberToSelect - 1
                        ' The error is summed for each chosen spectrum separately, not for their
                        ' mean.
                        currentError += Math.Abs(accelerations(i) - currentFactor * areaSpectraAtPeriod(i, currentIndices(j)))
                    Next
                Next

                'Update the optimal factor if necessary
                If currentError < minError OrElse isFirstError Then

                    minError = currentError
                    minErrorFactor = currentFactor
                    ' A copy is kept so later changes to currentIndices cannot alter the chosen
                    ' set.
                    optimalIndices = currentIndices.Clone()
                    isFirstError = False
                End If

                If pm IsNot Nothing Then
                    progressCount += 1
                    ' Progress is reported in blocks of 1000. A final remainder below 1000 is
                    ' never reported.
                    If progressCount = 1000 Then
                        pm.Increase(progressCount)
                        progressCount = 0
                    End If
                End If
            Next

            For j = 0 To numberToSelect - 1
                optimalFactors(j) = minErrorFactor
            Next

        Else
            ' No single factor.
            ' Rank each time history based on error if scaled to the target spectrum
            ' Select the ones that have lowest error.
            ReDim tempVar(spectra.Count - 1)

            If pm IsNot Nothing Then
                pm.StartProgress("Scaling to Spectrum...", spectra.Count, "", Nothing)
            End If

            For j = 0 To spectra.Count - 1
                ' Each spectrum gets its own factor. A spectrum whose sampled sum is 0 gives an
                ' infinite factor.
                currentFactor = sumArea / areas(j)

                For i = 0 To numIntegralPoints - 1
                    tempVar(j) += Math.Abs(areaSpectraAtPeriod(i, j) * currentFactor - accelerations(i))
                Next
            Next

            ' Keeps the numberToSelect indices with the lowest tempVar, in no particular order. A
            ' slot counts as empty while its factor is 0, which ReDim above guarantees at the
            ' start.
            i = 0
            Do While i < spectra.Count
                n = i

                j = 0
                Do While j < numberToSelect
                    If optimalFactors(j) = 0.0# Then
                        optimalFactors(j) = sumArea / areas(n)
                        optimalIndices(j) = n
                        j = numberToSelect
                    ElseIf tempVar(optimalIndices(j)) > tempVar(n) Then
                        optimalFactors(j) = sumArea / areas(n)
                        j_ = optimalIndices(j)
                        optimalIndices(j) = n
                        n = j_
                        ' Restarts the scan so the displaced index can replace a worse entry in
                        ' another slot.
                        j = 0
                    Else
                        j += 1
                    End If
                Loop

                i += 1
                If pm IsNot Nothing Then
                    pm.SetProgress(i)
                End If
            Loop
        End If


        If pm IsNot Nothing Then
            pm.EndProgress()
        End If

    End Sub

    ''' <summary>
    ''' Returns one factor and one error integral for every spectrum, indexed like spectra, with no
    ''' selection.
    ''' </summary>
    Public Shared Sub ScaleToSpectrum(ByRef optimalFactors() As Double, ByRef errorIntegrals() As Double, _
                                       ByVal targetSpectrum As ResponseSpectrum, ByVal scaleTarget As Double, _
                                       ByVal spectra As IList(Of ResponseSpectrum), ByVal minPeriod As Double, _
                                       ByVal maxPeriod As Double, _
                                       Optional pm As IStatusMonitor = Nothing)
        Dim accelerations() As Double
        Dim areas(spectra.Count - 1) As Double
        Dim areaSpectraAtPeriod(,) As Double
        Dim currentPeriod As Double
        Dim delPeriod As Double
        Dim currentFactor As Double
        Dim numIntegralPoints As Integer = 100
        Dim sumArea As Double
        Dim i, j As Integer

        'Compute the areas of the target and all considered spectra to be used in scaling
        accelerations = New Double(numIntegralPoints - 1) {}
        ReDim areaSpectraAtPeriod(numIntegralPoints - 1, spectra.Count - 1)

        If minPeriod < 0 Then
            Throw New System.Exception("Invalid MinPeriod")
        End If

        If maxPeriod > targetSpectrum.Periods(targetSpectrum.Periods.Length - 1) Then
            Throw New System.Exception("Invalid MaxPeriod")
        End If

        ReDim optimalFactors(spectra.Count - 1)
        ReDim errorIntegrals(spectra.Count - 1)

        If pm IsNot Nothing Then
            pm.StartProgress("Calculating spectral areas...", numIntegralPoints, "", Nothing)
        End If

        delPeriod = (maxPeriod - minPeriod) / (numIntegralPoints - 1)
        For i = 0 To numIntegralPoints - 1
            currentPeriod = minPeriod + delPeriod * i
            accelerations(i) = targetSpectrum.GetAcceleration(currentPeriod) * scaleTarget
            sumArea += accelerations(i)

            For j = 0 To spectra.Count - 1
                areaSpectraAtPeriod(i, j) = spectra(j).GetAcceleration(currentPeriod)
                areas(j) += areaSpectraAtPeriod(i, j)
            Next

            If pm IsNot Nothing Then
                pm.Increase(1)
            End If
        Next

        If pm IsNot Nothing Then
            pm.StartProgress("Calculating scale factors...", spectra.Count, "", Nothing)
        End If

        'For each spectrum, calculate the scale factor
        'and the difference of the area of the target and the spectrum
        For j = 0 To spectra.Count - 1
            ' A target sum of 40 and a spectrum sum of 20 give a factor of 2.
            currentFactor = sumArea / areas(j)
            optimalFactors(j) = currentFactor

            For i = 0 To numIntegralPoints - 1
                errorIntegrals(j) += Math.Abs(areaSpectraAtPeriod(i, j) * currentFactor - accelerations(i))
            Next
            ' Multiplying by delPeriod makes this value comparable with GetErrorIntegral for the
            ' same factor.
            errorIntegrals(j) *= delPeriod

            If pm IsNot Nothing Then
                pm.Increase(1)
            End If
        Next

        If pm IsNot Nothing Then
            pm.EndProgress()
        End If
    End Sub


    ''' <summary>
    ''' Returns the square root of the sum of the squared accelerations from a set of response spectra.
    ''' </summary>
    ''' <param name="Spectra">The collection of spectra to combine.</param>
    ''' <remarks>All periods in the spectrum should be identical among all spectra in the collection.</remarks>
    Public Shared Function SRSS(ByVal ParamArray Spectra() As ResponseSpectrum) As ResponseSpectrum
        Dim period As Double
        Dim SS As ResponseSpectrum
        Dim result As ResponseSpectrum
        Dim i, j As Integer

        If Spectra Is Nothing OrElse Spectra.Length = 0 Then Return Nothing

        result = New ResponseSpectrum(Spectra(0).DampingRatio, Spectra(0).ScaleFactor, Spectra(0).Periods, "SRSS")

        For i = 0 To result.lPeriods.Length - 1
            period = result.Periods(i)
            For Each SS In Spectra
                ' Relies on the constructor's zero-filled array as the starting sum.
                result(i) += SS.GetAcceleration(period) ^ 2
            Next
        Next

        For j = 0 To result.lPeriods.Length - 1
            result(j) = Math.Sqrt(result(j))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Columns are indexed by the first spectrum's period positions without interpolation, so every
    ''' spectrum needs at least that many points. Fields are separated by '|', so ReadFromFile,
    ''' which splits on commas, does not read this output back.
    ''' </summary>
    Public Shared Sub WriteToFile(path As String, par As ResponseParameter, includeIndividual As Boolean, includeMean As Boolean, includeMedian As Boolean, ParamArray spectra() As ResponseSpectrum)
        Dim line As String = ""
        Dim periods() As Double
        Dim spectrum As ResponseSpectrum
        Dim numFactors As Integer
        Dim j, i, indexMedian As Integer
        Dim mean As Double
        Dim sw As System.IO.StreamWriter
        Dim fmt As String
        Dim accel As Double
        Dim accels() As Double

        If spectra Is Nothing Then Exit Sub
        If spectra.Length = 0 Then Exit Sub

        periods = spectra(0).Periods
        fmt = Math1.NumberFormat(5)
        accels = Nothing

        Select Case par
            Case ResponseParameter.Acceleration
                line = "Acceleration Spectra in units of g"

            Case ResponseParameter.Displacement
                line = "Displacement Spectra in units of g*sec2"

            Case ResponseParameter.Velocity
                line = "Velocity Spectra in units of g*sec"
        End Select

        ' Overwrites any existing file at path.
        sw = New System.IO.StreamWriter(path)
        Try
            sw.WriteLine(line)
            ' Only the first spectrum's damping ratio is written.
            sw.WriteLine("Damping Ratio = " & spectra(0).DampingRatio.ToString)

            numFactors = spectra.Length
            line = "Period".PadRight(16)

            If includeIndividual Then
                For Each spectrum In spectra
                    line &= "|" & spectrum.Name.PadRight(16)
                Next
            End If

            If includeMean Then
                line &= "|" & "Mean".PadRight(16)
            End If

            If includeMedian Then
                line &= "|" & "Median".PadRight(16)
                ReDim accels(numFactors - 1)
                ' As in GetMedian, an even count takes the upper middle value.
                indexMedian = numFactors \ 2
            End If

            sw.WriteLine(line)
            For i = 0 To periods.Length - 1
                line = periods(i).ToString(fmt).PadRight(16)
                mean = 0.0#
                j = 0

                For Each spectrum In spectra
                    Select Case par
                        Case ResponseParameter.Acceleration
                            accel = spectrum.Accelerations(i)

                        Case ResponseParameter.Displacement
                            accel = spectrum.Displacements(i)

                        Case ResponseParameter.Velocity
                            accel = spectrum.Velocities(i)
                    End Select

                    mean += accel / numFactors

                    If includeIndividual Then
                        line &= "|" & accel.ToString(fmt).PadRight(16)
                    End If

                    If includeMedian Then
                        accels(j) = accel
                    End If

                    j += 1
                Next

                If includeMean Then
                    line &= "|" & mean.ToString(fmt).PadRight(16)
                End If

                If includeMedian Then
                    ' Sorts in place. The array is refilled for every row, so earlier rows are not
                    ' affected.
                    Array.Sort(accels)
                    line &= "|" & accels(indexMedian).ToString(fmt).PadRight(16)
                End If

                sw.WriteLine(line)
            Next

        Finally
            sw.Close()
        End Try
    End Sub
End Class
