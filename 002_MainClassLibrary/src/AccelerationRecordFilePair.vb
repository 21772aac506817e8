' Bundles one or two component acceleration records (H1, and an optional H2) so that analyses run
' on both components together and return either per-component arrays or a single combined result.
' Most shared functions take the pair as their first argument and branch on whether H2 is present,
' passing each component to the matching AccelerationRecordFile function. Combined results come
' from SRSS of the two components or from a maximum-direction spectrum integrated here.
' Maximum-direction spectra, SRSS spectra, SRSS records and the SRSS ground record are looked up
' in per-instance lists or a field before being recomputed, and ClearSpectra empties the spectrum
' caches.
Imports System.Windows.Forms
Imports System.IO
Imports System.Collections.Generic

Public Class AccelerationRecordFilePair
	Implements IDisposable
	Implements IEnumerable(Of AccelerationRecordFile)

    ''' <summary>
    ''' Earthquake duration (seconds)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Duration As Double
        Get
            ' Duration, like TimeStep, is read from H1 alone; the constructors require H2 to share
            ' H1's time step.
            Return lH1TimeHistory.GroundResponse.Duration
        End Get
    End Property

	''' <summary>
	''' SRSS of the two ground records, filled on the first GetSRSSGroundRecord call.
	''' </summary>
	Private lGroundRecordSRSS As ResponseRecord
	Private lH1TimeHistory As AccelerationRecordFile
	Private lH2TimeHistory As AccelerationRecordFile
	''' <summary>
	''' Holds H1 and then H2 when present, in that order; enumerating the pair walks this list.
	''' </summary>
	Private lList As New List(Of AccelerationRecordFile)

    ''' <summary>
    ''' Clears each component's spectra and the pair's maximum-direction and SRSS spectrum caches,
    ''' so the next GetMaxDirResponseSpectrum or GetSRSSSpectrum call recomputes.
    ''' </summary>
    Public Sub ClearSpectra()
        If (lH1TimeHistory IsNot Nothing) Then
            lH1TimeHistory.ClearSpectra()
        End If
        If (lH2TimeHistory IsNot Nothing) Then
            lH2TimeHistory.ClearSpectra()
        End If
        lSpectraMax.Clear()
        lSpectraSRSS.Clear()
    End Sub


	Public ReadOnly Property H1TimeHistory As AccelerationRecordFile
		Get
			Return lH1TimeHistory
		End Get
	End Property

	Public ReadOnly Property H2TimeHistory As AccelerationRecordFile
		Get
			Return lH2TimeHistory
		End Get
	End Property

	Public ReadOnly Property H1PGA As Double
		Get
			Return lH1TimeHistory.PGA
		End Get
	End Property

	Public ReadOnly Property H2PGA As Double
		Get
			' A pair without H2 reports 0 here.
			If (lH2TimeHistory IsNot Nothing) Then
				Return lH2TimeHistory.PGA
			End If
			Return 0.0#
		End Get
	End Property

	Private lName As String
	Public ReadOnly Property Name As String
		Get
			Return lName
		End Get
	End Property

	''' <summary>
	''' Caches for SRSS response records, maximum-direction spectra and SRSS spectra; entries are
	''' matched by damping ratio and scale factor, plus period for records.
	''' </summary>
	Private lRecordsSRSS As New List(Of SDOFResponseRecord)
	Private lSpectraMax As New List(Of ResponseSpectrum)
	Private lSpectraSRSS As New List(Of ResponseSpectrum)
	''' <summary>
	''' Usable length shared by both components: the shorter record's step count when H2 exists.
	''' </summary>
	Private lTimeSteps As Integer

    ''' <summary>
    ''' Time step of the earthquake record (seconds)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TimeStep As Double
        Get
            Return lH1TimeHistory.GroundResponse.TimeStep
        End Get
    End Property

    ''' <summary>
    ''' Number of time-steps in the ground acceleration record
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TimeSteps As Integer
		Get
			Return lTimeSteps
		End Get
	End Property

	''' <summary>
	''' files must hold at least one entry, and only the first two are used. Throws when both
	''' components exist with different time steps. Example: H1 with 4000 steps and H2 with 3990 at
	''' the same step give TimeSteps = 3990.
	''' </summary>
	Public Sub New(name As String, files As IList(Of AccelerationRecordFile))
		lName = name
        lList.Add(files(0))
        lH1TimeHistory = files(0)
		If (files.Count > 1) Then
			lH2TimeHistory = files(1)
            lList.Add(Me.H2TimeHistory)
            If (lH1TimeHistory.GroundResponse.TimeStep <> lH2TimeHistory.GroundResponse.TimeStep) Then
                Throw New Exception("Files must have equal time-step")
            End If
            lTimeSteps = Math.Min(lH1TimeHistory.GroundResponse.TimeSteps, lH2TimeHistory.GroundResponse.TimeSteps)
        Else
            lTimeSteps = lH1TimeHistory.GroundResponse.TimeSteps
		End If
	End Sub

	''' <summary>
	''' Same rules as the list constructor, with H2 passed as Nothing for a single-component pair;
	''' GetSumOfRecords relies on that.
	''' </summary>
	Public Sub New(Name As String, H1TimeHistory As AccelerationRecordFile, H2TimeHistory As AccelerationRecordFile)
		lName = Name
        lList.Add(H1TimeHistory)
		lH1TimeHistory = H1TimeHistory
		If (H2TimeHistory Is Nothing) Then
            lTimeSteps = lH1TimeHistory.GroundResponse.TimeSteps
        Else
            lH2TimeHistory = H2TimeHistory
            lList.Add(H2TimeHistory)
            If (lH1TimeHistory.GroundResponse.TimeStep <> lH2TimeHistory.GroundResponse.TimeStep) Then
                Throw New Exception("Files must have equal time-step")
            End If
            lTimeSteps = Math.Min(lH1TimeHistory.GroundResponse.TimeSteps, lH2TimeHistory.GroundResponse.TimeSteps)
        End If
	End Sub

	''' <summary>
	''' Leaves everything unset except the empty lists, so members that read H1 need one of the
	''' other constructors.
	''' </summary>
	Public Sub New()
	End Sub

	Public Overrides Function ToString() As String
		Return Name
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposes the component records only on an explicit Dispose call; the flag is set either
        ' way, so repeated calls do nothing further.
        If Not Me.disposedValue Then
            If disposing Then
                If (lH1TimeHistory IsNot Nothing) Then
                    lH1TimeHistory.Dispose()
                End If
                If (lH2TimeHistory IsNot Nothing) Then
                    lH2TimeHistory.Dispose()
                End If
                Finalize()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#Region "Shared Methods"
    ''' <summary>
    ''' Uses And rather than AndAlso, so H2's spectrum is deleted even when deleting H1's returns
    ''' False; the result is True only if both deletions succeed.
    ''' </summary>
    Public Shared Function DeleteResponseSpectrum(arp As AccelerationRecordFilePair, dampingRatio As Double, scaleFactor As Double) As Boolean
        If (arp.lH2TimeHistory IsNot Nothing) Then
            Return AccelerationRecordFile.DeleteResponseSpectrum(arp.lH1TimeHistory, dampingRatio, scaleFactor) And AccelerationRecordFile.DeleteResponseSpectrum(arp.lH2TimeHistory, dampingRatio, scaleFactor)
        End If
        Return AccelerationRecordFile.DeleteResponseSpectrum(arp.lH1TimeHistory, dampingRatio, scaleFactor)
    End Function

    ''' <summary>
    ''' Same non-short-circuit And as DeleteResponseSpectrum, with period also identifying the
    ''' record to delete.
    ''' </summary>
    Public Shared Function DeleteResponseRecord(arp As AccelerationRecordFilePair, dampingRatio As Double, scaleFactor As Double, period As Double) As Boolean
        If (arp.lH2TimeHistory IsNot Nothing) Then
            Return AccelerationRecordFile.DeleteResponseRecord(arp.lH1TimeHistory, dampingRatio, scaleFactor, period) And AccelerationRecordFile.DeleteResponseRecord(arp.lH2TimeHistory, dampingRatio, scaleFactor, period)
        End If
        Return AccelerationRecordFile.DeleteResponseRecord(arp.lH1TimeHistory, dampingRatio, scaleFactor, period)
    End Function

	''' <summary>
	''' Takes the union of the two components' clip windows: the earlier start and the later end.
	''' Example: an H1 window of 2.1–30.4 s and an H2 window of 1.8–28.9 s give 1.8–30.4 s.
	''' </summary>
	Public Shared Sub GetClip(arp As AccelerationRecordFilePair, accelerationRatio As Double, ByRef StartTime As Double, ByRef EndTime As Double, Optional clipStart As Boolean = True, Optional clipEnd As Boolean = True)
        If (arp.lH2TimeHistory IsNot Nothing) Then
            Dim StartTimeH1 As Double, EndTimeH1 As Double, StartTimeH2 As Double, EndTimeH2 As Double
            AccelerationRecordFile.GetClip(arp.lH1TimeHistory, accelerationRatio, StartTimeH1, EndTimeH1, clipStart, clipEnd)
            AccelerationRecordFile.GetClip(arp.lH2TimeHistory, accelerationRatio, StartTimeH2, EndTimeH2, clipStart, clipEnd)
            StartTime = Math.Min(StartTimeH1, StartTimeH2)
            EndTime = Math.Max(EndTimeH1, EndTimeH2)
            Return
        End If
        AccelerationRecordFile.GetClip(arp.lH1TimeHistory, accelerationRatio, StartTime, EndTime, clipStart, clipEnd)
    End Sub

	''' <summary>
	''' Returns the components' ground responses, one element per component; pm is not used.
	''' </summary>
	Public Shared Function GetGroundRecord(arp As AccelerationRecordFilePair, Optional pm As IStatusMonitor = Nothing) As ResponseRecord()
		Dim recordGround() As ResponseRecord
		If (arp.lH2TimeHistory IsNot Nothing) Then
			ReDim recordGround(1)
			recordGround(0) = arp.lH1TimeHistory.GroundResponse
            recordGround(1) = arp.lH2TimeHistory.GroundResponse
		Else
			ReDim recordGround(0)
            recordGround(0) = arp.lH1TimeHistory.GroundResponse
        End If
        Return recordGround
    End Function

	''' <summary>
	''' Sums component by component. The result has an H2 only when both pairs have one, and its
	''' name joins both names with " + ".
	''' </summary>
	Public Shared Function GetSumOfRecords(th0 As AccelerationRecordFilePair, th1 As AccelerationRecordFilePair) As AccelerationRecordFilePair
		Dim H10 As AccelerationRecordFile = AccelerationRecordFile.GetSumOfRecords(th0.H1TimeHistory, th1.H1TimeHistory)
		Dim H20 As AccelerationRecordFile = Nothing
		If (th0.H2TimeHistory IsNot Nothing AndAlso th1.H2TimeHistory IsNot Nothing) Then
			H20 = AccelerationRecordFile.GetSumOfRecords(th0.H2TimeHistory, th1.H2TimeHistory)
		End If
		Return New AccelerationRecordFilePair(th0.Name + " + " + th1.Name, H10, H20)
	End Function

	''' <summary>
	''' Element 0 is always H1's SDOF response and element 1, when present, is H2's; the same status
	''' monitor is passed to both computations.
	''' </summary>
	Public Shared Function GetResponseRecord(arp As AccelerationRecordFilePair, dampingRatio As Double, scaleFactor As Double, period As Double, Optional sm As IStatusMonitor = Nothing) As SDOFResponseRecord()
		Dim recordResponse() As SDOFResponseRecord
		If (arp.lH2TimeHistory IsNot Nothing) Then
			ReDim recordResponse(1)
			recordResponse(0) = AccelerationRecordFile.GetSDOFResponseRecord(arp.lH1TimeHistory, dampingRatio, scaleFactor, period, sm)
            recordResponse(1) = AccelerationRecordFile.GetSDOFResponseRecord(arp.lH2TimeHistory, dampingRatio, scaleFactor, period, sm)
		Else
			ReDim recordResponse(0)
            recordResponse(0) = AccelerationRecordFile.GetSDOFResponseRecord(arp.lH1TimeHistory, dampingRatio, scaleFactor, period, sm)
        End If
        Return recordResponse
    End Function

	''' <summary>
	''' Returns one spectrum per component, in H1, H2 order, each computed with the same damping,
	''' scale and periods.
	''' </summary>
	Public Shared Function GetResponseSpectrum(arp As AccelerationRecordFilePair, dampingRatio As Double, scaleFactor As Double, periods() As Double, Optional sm As IStatusMonitor = Nothing) As ResponseSpectrum()
		Dim spectra() As ResponseSpectrum
		If (arp.lH2TimeHistory IsNot Nothing) Then
			ReDim spectra(1)
			spectra(0) = AccelerationRecordFile.GetResponseSpectrum(arp.lH1TimeHistory, dampingRatio, scaleFactor, periods, sm)
            spectra(1) = AccelerationRecordFile.GetResponseSpectrum(arp.lH2TimeHistory, dampingRatio, scaleFactor, periods, sm)
		Else
			ReDim spectra(0)
            spectra(0) = AccelerationRecordFile.GetResponseSpectrum(arp.lH1TimeHistory, dampingRatio, scaleFactor, periods, sm)
        End If
        Return spectra
    End Function

	''' <summary>
	''' For each period, both components drive identical SDOF oscillators independently, and at each
	''' step the vector length of the two relative displacements is taken, so the peak covers every
	''' horizontal direction rather than just the two recorded axes. A cached spectrum is reused
	''' when damping ratio and scale factor match; periods are not compared.
	''' </summary>
	Public Shared Function GetMaxDirResponseSpectrum(arp As AccelerationRecordFilePair, dampingRatio As Double, scaleFactor As Double, periods() As Double, Optional pm As IStatusMonitor = Nothing) As ResponseSpectrum
		Dim existingSpectrum As ResponseSpectrum = Nothing
		For Each spectrum As ResponseSpectrum In arp.lSpectraMax
			If (spectrum.DampingRatio = dampingRatio AndAlso spectrum.ScaleFactor = scaleFactor) Then
                existingSpectrum = spectrum
                Return existingSpectrum
            End If
        Next

		' Single component: H1's spectrum, renamed with "_Max", is cached and returned as the
		' maximum-direction spectrum.
		If (arp.lH2TimeHistory Is Nothing) Then
            Dim spectrumH1 As ResponseSpectrum = AccelerationRecordFile.GetResponseSpectrum(arp.lH1TimeHistory, dampingRatio, scaleFactor, periods).Clone()
            spectrumH1.Name = arp.Name + "_Max"
            arp.lSpectraMax.Add(spectrumH1)
            Return spectrumH1
        End If

        Dim Name As String = arp.Name
        Dim Direction1ResponseSpectrumH1 As New ResponseSpectrum(dampingRatio, scaleFactor, periods, Name)
        ' Get strong ground motion records for earthquake
        Dim groundResponseH1 As ResponseRecord = arp.H1TimeHistory.GroundResponse
        Dim groundResponseH2 As ResponseRecord = arp.H2TimeHistory.GroundResponse


        Dim alResponseH1X(0 To Direction1ResponseSpectrumH1.Periods.Length - 1) As Double

        ' Relative displacement response of a unit-mass SDOF system to both records,
        ' integrated with the Newmark constant average acceleration method (gamma = 0.5, beta = 0.25)
        If (pm IsNot Nothing) Then : pm.StartProgress("Calculating Response Spectra for " & groundResponseH1.Name & ", Damping Ratio = " & dampingRatio.ToString & ", Scale Factor = " & scaleFactor.ToString, Direction1ResponseSpectrumH1.Periods.Length, "", Nothing) : End If
        Dim h As Integer
        Dim AA1, deltar, gamma, beta As Double
        Dim fs, Xg, X1, X2, a11, a12 As Double
        Dim k11, k12, w1, xw1 As Double
        Dim df, dxa, dxp As Double
        Dim V, A, Vw, Aw, alDispH1, alVelH1, alAccH1 As Double
        Dim alSD As Double

        ' Unit mass
        AA1 = 1.0
        deltar = groundResponseH1.TimeStep
        gamma = 0.5
        beta = 0.25
        ' h is the 1-based index of the current period in the output spectrum.
        h = 1
        For Each period As Double In periods
            alDispH1 = 0.0
            alVelH1 = 0.0
            alAccH1 = 0.0
            ' Stiffness k = (2π/T)²·m, circular frequency ω, and damping coefficient c = 2ζωm.
            ' Example: T = 1 s gives k ≈ 39.48 and ω ≈ 6.283; with ζ = 0.05, c ≈ 0.628.
            k11 = (6.283185307179586 / period) ^ 2 * AA1
            w1 = Math.Sqrt(k11 / AA1)
            xw1 = 2.0 * w1 * dampingRatio * AA1
            ' Effective stiffness and the velocity and acceleration coefficients of the
            ' incremental Newmark scheme. Example with the values above and Δt = 0.01 s: k12 ≈
            ' 39.48 + 125.66 + 40000 ≈ 40165.1.
            k12 = k11 + gamma * xw1 / beta / deltar + AA1 / beta / deltar ^ 2
            a11 = AA1 / beta / deltar + gamma * xw1 / beta
            a12 = AA1 / 2 / beta + deltar * (gamma / 2 / beta - 1) * xw1
            ' State restarts at rest for each period. X1 and X2 are the H1 velocity and
            ' acceleration, and V is the H1 displacement; Vw and Aw are the H2 velocity and
            ' acceleration, and A is the H2 displacement.
            X1 = 0
            X2 = 0
            V = 0
            A = 0
            Vw = 0
            Aw = 0
            ' Stops one step short of the shorter record so that k + 1 stays in range.
            For k As Long = 0 To Math.Min(groundResponseH1.TimeSteps, groundResponseH2.TimeSteps) - 2
                ' Direction H1
                Xg = -1.0 * AA1 * (groundResponseH1(k + 1) - groundResponseH1(k)) * scaleFactor
                fs = Xg + a11 * X1 + a12 * X2
                df = fs / k12
                dxp = gamma * df / beta / deltar - gamma * X1 / beta + (1.0 - gamma / 2 / beta) * deltar * X2
                dxa = df / beta / deltar ^ 2 - X1 / beta / deltar - X2 / 2 / beta
                V = V + df
                X1 = X1 + dxp
                X2 = X2 + dxa

                ' Direction H2
                Xg = -1.0 * AA1 * (groundResponseH2(k + 1) - groundResponseH2(k)) * scaleFactor
                fs = Xg + a11 * Vw + a12 * Aw
                df = fs / k12
                dxp = gamma * df / beta / deltar - gamma * Vw / beta + (1.0 - gamma / 2 / beta) * deltar * Aw
                dxa = df / beta / deltar ^ 2 - Vw / beta / deltar - Aw / 2 / beta
                A = A + df
                Vw = Vw + dxp
                Aw = Aw + dxa

                ' Resultant displacement of the two orthogonal responses; its peak, multiplied by
                ' ω and ω², gives the pseudo-velocity and pseudo-acceleration peaks.
                alSD = Math.Sqrt(V ^ 2 + A ^ 2)
                If (alDispH1 < Math.Abs(alSD)) Then
                    alDispH1 = alSD
                End If
                If (alVelH1 < Math.Abs(alSD * w1)) Then
                    alVelH1 = alSD * w1
                End If
                If (alAccH1 < Math.Abs(alSD * w1 ^ 2)) Then
                    alAccH1 = alSD * w1 ^ 2
                End If

            Next k
            ' The spectrum stores the pseudo-acceleration peak at this period.
            Direction1ResponseSpectrumH1(h - 1) = alAccH1
            h = h + 1

            'update progress bar
            If (pm IsNot Nothing) Then : pm.Increase(1.0) : End If
        Next period

        'update progress bar
        If (pm IsNot Nothing) Then : pm.EndProgress() : End If

        ' Cached so later calls with the same damping ratio and scale factor return this instance.
        arp.lSpectraMax.Add(Direction1ResponseSpectrumH1)

        Return Direction1ResponseSpectrumH1
    End Function


	Public Shared Function GetSRSSGroundRecord(arp As AccelerationRecordFilePair, Optional pm As IStatusMonitor = Nothing) As ResponseRecord
		' A stored Nothing counts as not cached, so an empty result is computed again on the next
		' call.
		If (arp.lGroundRecordSRSS IsNot Nothing) Then
            Return arp.lGroundRecordSRSS
        End If

        Dim recordGround As ResponseRecord
        If (arp.lH2TimeHistory IsNot Nothing) Then
            Dim baseMotionRecords(1) As ResponseRecord
			baseMotionRecords(0) = arp.lH1TimeHistory.GroundResponse
			baseMotionRecords(1) = arp.lH2TimeHistory.GroundResponse
			' If either component has no ground response, the result is Nothing.
			If (baseMotionRecords(0) IsNot Nothing AndAlso baseMotionRecords(1) IsNot Nothing) Then
				recordGround = ResponseRecord.SRSS(baseMotionRecords(0), baseMotionRecords(1), arp.Name + "_SRSS")
			Else
				recordGround = Nothing
			End If
		Else
			' Single component: the SRSS of one record is that record, so H1's ground response is
			' returned via Clone.
			recordGround = arp.lH1TimeHistory.GroundResponse.Clone()
		End If
		arp.lGroundRecordSRSS = recordGround
        Return recordGround
    End Function


    ''' <summary>
    ''' Cached by damping ratio and scale factor only, without comparing periods. Each component
    ''' spectrum is obtained without a status monitor.
    ''' </summary>
    Public Shared Function GetSRSSSpectrum(arp As AccelerationRecordFilePair, dampingRatio As Double, scaleFactor As Double, periods() As Double) As ResponseSpectrum
        For Each spectrum As ResponseSpectrum In arp.lSpectraSRSS
            If (spectrum.DampingRatio = dampingRatio AndAlso spectrum.ScaleFactor = scaleFactor) Then
                Return spectrum
            End If
        Next

        Dim responseSpectrum As ResponseSpectrum
        If (arp.lH2TimeHistory IsNot Nothing) Then
            Dim spectra(1) As ResponseSpectrum
            spectra(0) = AccelerationRecordFile.GetResponseSpectrum(arp.lH1TimeHistory, dampingRatio, scaleFactor, periods, Nothing)
            spectra(1) = AccelerationRecordFile.GetResponseSpectrum(arp.lH2TimeHistory, dampingRatio, scaleFactor, periods, Nothing)
            If (spectra(0) IsNot Nothing AndAlso spectra(1) IsNot Nothing) Then
                ' Combines the two component spectra with ResponseSpectrum.SRSS and names the
                ' result after the pair.
                responseSpectrum = ResponseSpectrum.SRSS(spectra)
                responseSpectrum.Name = arp.Name & "_SRSS"
            Else
                responseSpectrum = Nothing
            End If
        Else
            responseSpectrum = AccelerationRecordFile.GetResponseSpectrum(arp.lH1TimeHistory, dampingRatio, scaleFactor, periods, Nothing).Clone()
            responseSpectrum.Name = arp.Name & "_SRSS"
        End If

        ' Only a non-Nothing result is cached.
        If (responseSpectrum IsNot Nothing) Then
            arp.lSpectraSRSS.Add(responseSpectrum)
        End If
        Return responseSpectrum
    End Function

    ''' <summary>
    ''' Looks for a matching record in lRecordsSRSS before computing; a match needs damping ratio,
    ''' scale factor and period all to be equal.
    ''' </summary>
    Public Shared Function GetSRSSRecord(arp As AccelerationRecordFilePair, dampingRatio As Double, scaleFactor As Double, period As Double) As SDOFResponseRecord
        For Each record As SDOFResponseRecord In arp.lRecordsSRSS
            If (record.DampingRatio = dampingRatio AndAlso record.ScaleFactor = scaleFactor AndAlso record.Period = period) Then
                Return record
            End If
        Next

        Dim responseSRSS As SDOFResponseRecord
        If (arp.lH2TimeHistory IsNot Nothing) Then
            Dim records(1) As SDOFResponseRecord
            records(0) = AccelerationRecordFile.GetSDOFResponseRecord(arp.lH1TimeHistory, dampingRatio, scaleFactor, period)
            records(1) = AccelerationRecordFile.GetSDOFResponseRecord(arp.lH2TimeHistory, dampingRatio, scaleFactor, period)
            ' Nothing if either component response could not be produced.
            If (records(0) IsNot Nothing AndAlso records(1) IsNot Nothing) Then
                responseSRSS = SDOFResponseRecord.SRSS(records, arp.Name + "_SRSS")
            Else
                responseSRSS = Nothing
            End If
        Else
            responseSRSS = AccelerationRecordFile.GetSDOFResponseRecord(arp.lH1TimeHistory, dampingRatio, scaleFactor, period).Clone()
        End If
        Return responseSRSS
    End Function

    ''' <summary>
    ''' Write the acceleration record files of the record set.
    ''' </summary>
    ''' <param name="arp">
    ''' The record set.
    ''' </param>
    ''' <param name="scaleFactor">
    ''' The scale factor.
    ''' </param>
    ''' <param name="path">
    ''' The full path name of the file to write.
    ''' </param>
    ''' <param name="startTime">
    ''' Optional. The time at which to start the output. If not specified, the full time history of the earthquake is output.
    ''' </param>
    ''' <param name="endTime">
    ''' Optional. The time at which to end the output. If not specified, the full time history of the earthquake is output.
    ''' </param>
    ''' <param name="timeStep">
    ''' Optional. The time step to use when writing the acceleration record (seconds).
    ''' </param>
    ''' <param name="pm">
    ''' Optional. A <see cref="StatusStrip">StatusStrip</see> instance that provides the user with feedback on the operation.
    ''' </param>
    ''' <returns>
    ''' A string array containing all file names that were written, or Nothing if writing failed.
    ''' </returns>
    ''' <remarks>
    ''' If the record set holds both an H1 and an H2 record, both are written, to files whose names end in "_H1.txt" and "_H2.txt".
    ''' Otherwise only the H1 record is written, to the given path (with the extension ".txt" if the path has none).
    ''' </remarks>
    Public Shared Function WriteFiles(arp As AccelerationRecordFilePair, scaleFactor As Double, ByVal path As String, Optional startTime As Double = -1, Optional endTime As Double = -1, Optional timeStep As Double = -1, Optional pm As StatusStrip = Nothing) As String()
        ' Two components go to sibling files built from the path's folder and base name. Trailing
        ' underscores and spaces are trimmed before the suffix is added, so "out\EQ1_.dat" yields
        ' "out\EQ1_H1.txt" and "out\EQ1_H2.txt".
        If (arp.lH2TimeHistory IsNot Nothing) Then
            ' Output H1 and H2
            Dim files(1) As String
            Dim directoryName As String = System.IO.Path.GetDirectoryName(path)
            Dim name As String = System.IO.Path.GetFileNameWithoutExtension(path)
            files(0) = directoryName + "\" + name.TrimEnd("_ ".ToCharArray) + "_H1.txt"
            files(1) = directoryName + "\" + name.TrimEnd("_ ".ToCharArray) + "_H2.txt"

            ' And is not short-circuited, so H2 is written even if H1's write fails; the names are
            ' returned only when both writes succeed.
            If (AccelerationRecordFile.WriteFile(arp.lH1TimeHistory, scaleFactor, files(0), startTime, endTime, timeStep, pm) And AccelerationRecordFile.WriteFile(arp.lH2TimeHistory, scaleFactor, files(1), startTime, endTime, timeStep, pm)) Then
                Return files
            End If
            Return Nothing

        Else ' Output H1 only
            ' A path without an extension gets ".txt"; an existing extension is kept.
            Dim file As String = If(System.IO.Path.GetExtension(path) = "", path & ".txt", path)
            If (AccelerationRecordFile.WriteFile(arp.lH1TimeHistory, scaleFactor, file, startTime, endTime, timeStep, pm)) Then
                Dim files(0) As String
                files(0) = file

                Return files
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes an aligned table of time and ground displacement for each component, thinned to the
    ''' requested time step. Returns True once the loop finishes; StreamWriter errors surface as
    ''' exceptions.
    ''' </summary>
    Public Shared Function WriteGroundRecord(arp As AccelerationRecordFilePair, path As String, timeStep As Double) As Boolean
        Dim sw As New StreamWriter(path)

        Dim line As String = ""
        Dim time As Double = 0

        Dim groundResponseH1 As ResponseRecord = arp.H1TimeHistory.GroundResponse
        Dim groundResponseH2 As ResponseRecord = Nothing
        ' Number of source steps per output row, rounded by CInt and kept at no less than 1.
        ' Example: timeStep 0.02 with a 0.005 s record gives 4, so every fourth sample is written
        ' at times 0, 0.02, 0.04 and so on; a requested 0.002 s gives 1.
        Dim timeStepRatio As Integer = Math.Max(1, CInt(timeStep / arp.TimeStep))

        If (arp.H2TimeHistory IsNot Nothing) Then
            groundResponseH2 = arp.H2TimeHistory.GroundResponse
        End If

        ' Each header cell is padded to 14 characters, the width of one formatted number plus its
        ' two-space separator, so the headings line up with the columns.
        line = " Time".PadRight("+0.00000E+00  ".Length)
        line = line + " H1_Disp.".PadRight("+0.00000E+00  ".Length)
        If (groundResponseH2 IsNot Nothing) Then
            line = line + " H2_Disp.".PadRight("+0.00000E+00  ".Length)
        End If

        sw.WriteLine(line)

        ' Runs over TimeSteps, the shorter component's length, so both columns have a value on
        ' every row.
        For i1 As Integer = 0 To arp.TimeSteps - 1 Step timeStepRatio
            ' The format gives both positive and negative numbers an explicit sign, which keeps
            ' every column the same width.
            line = time.ToString("+0.00000E+00;-0.00000E+00")
            line = line & "  " & groundResponseH1.Displacements(i1).ToString("+0.00000E+00;-0.00000E+00")

            If (groundResponseH2 IsNot Nothing) Then
                line = line & "  " & groundResponseH2.Displacements(i1).ToString("+0.00000E+00;-0.00000E+00")
            End If

            sw.WriteLine(line)
            ' Time advances by the thinned step rather than being recomputed from the index.
            time = time + arp.TimeStep * timeStepRatio
        Next i1
        sw.Close()
        Return True
    End Function
#End Region

#Region "Enumerator"
    ''' <summary>
    ''' Enumerates H1, then H2 when present.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of AccelerationRecordFile) Implements System.Collections.Generic.IEnumerable(Of AccelerationRecordFile).GetEnumerator
        Return lList.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return lList.GetEnumerator
    End Function
#End Region

End Class
