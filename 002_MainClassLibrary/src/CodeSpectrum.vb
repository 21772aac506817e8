''' <summary>
''' Computes a code design response spectrum from mapped spectral accelerations SS and S1, a site
''' class and a long-period transition period TL. Setting any of those inputs or FundamentalPeriod
''' goes through OnChanged, which recomputes the site coefficients Fa and Fv, then the DBE and MCE
''' accelerations at the stored periods, and then raises Changed. Open suspends that recomputation
''' so several inputs can be changed, and Close performs it once. Results can be read as arrays or
''' by index, or converted to a ResponseSpectrum.
''' </summary>
<System.Reflection.DefaultMember("AccelerationsDBE")>
Public Class CodeSpectrum
	''' <summary>
	''' Parallel to lSpectralPeriods: entry i is the acceleration at period i, rebuilt whenever the
	''' spectrum is recalculated.
	''' </summary>
	Private lAccelerationsDBE() As Double ' g
	Private lAccelerationsMCE() As Double ' g
	Private lFa As Double
	Private lFundamentalPeriod As Double
	Private lFv As Double
	Private lIsOpen As Boolean
    Private lSpectralPeriods() As Double

    Private lS1 As Double
    Private lSiteClass As SiteClassEnum
    Private lSS As Double
    Private lTL As Double

    Event Changed As EventHandler

    <Units("g")>
    Public ReadOnly Property AccelerationsDBE(index As Int32) As Double
        Get
            Return lAccelerationsDBE(index)
        End Get
    End Property

    <Units("g")>
    Public ReadOnly Property AccelerationsDBE() As Double()
        Get
            ' Returns a copy of the array, so callers cannot change the stored accelerations
            ' through it.
            Return lAccelerationsDBE.Clone
        End Get
    End Property

    <Units("g")>
    Public ReadOnly Property AccelerationsMCE(index As Int32) As Double
        Get
            Return lAccelerationsMCE(index)
        End Get
    End Property

    <Units("g")>
    Public ReadOnly Property AccelerationsMCE() As Double()
        Get
            Return lAccelerationsMCE.Clone
        End Get
    End Property

	Public ReadOnly Property Fa() As Double
		Get
			Return lFa
		End Get
	End Property

	Public ReadOnly Property Fv() As Double
		Get
			Return lFv
		End Get
	End Property

	''' <summary>
	''' Fundamental period (seconds)
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	<Units("sec")>
	Public Property FundamentalPeriod As Double
		Get
			Return lFundamentalPeriod
		End Get
		Set(value As Double)
            ' Zero or negative periods are rejected before anything is stored.
            If (value <= 0) Then Throw New Exception
            lFundamentalPeriod = value
            OnChanged(New EventArgs)
		End Set
	End Property
	Public ReadOnly Property IsOpen As Boolean
		Get
			Return lIsOpen
		End Get
	End Property

	<Units("sec")>
	Public ReadOnly Property MaxPeriod() As Double
		Get
			' 1.5 and 0.2 times the fundamental period bound the period range; for example, T =
			' 1.2 s gives 0.24 s to 1.8 s.
			Return lFundamentalPeriod * 1.5
		End Get
	End Property

	<Units("sec")>
	Public ReadOnly Property MinPeriod() As Double
		Get
			Return lFundamentalPeriod * 0.2
		End Get
	End Property

#Region "ASCE"
    Public Enum SiteClassEnum
        A = 0
        B = 1
        C = 2
        D = 3
        E = 4
    End Enum

    <Units("g")>
    Public Property S1 As Double
        Get
            Return lS1
        End Get
        Set(value As Double)
            lS1 = value
            OnChanged(New EventArgs)
        End Set
    End Property

    <Units("g")>
    Public ReadOnly Property SD1 As Double
        Get
            ' Design values are two thirds of the MCE values SM1 = S1·Fv and SMS = SS·Fa. Example:
            ' S1 = 0.6 and Fv = 1.5 give SM1 = 0.9 and SD1 = 0.6.
            Return lS1 * lFv / 1.5
        End Get
    End Property

    <Units("g")>
    Public ReadOnly Property SDS As Double
        Get
            Return lSS * lFa / 1.5
        End Get
    End Property

    Public Property SiteClass As SiteClassEnum
        Get
            Return lSiteClass
        End Get
        Set(value As SiteClassEnum)
            ' Only the five values 0–4 are accepted, matching the rows of the Fa and Fv tables.
            If (value < 0 OrElse value > 4) Then Throw New Exception("Invalid site class: " & value.ToString)
            lSiteClass = value
            OnChanged(New EventArgs)
        End Set
    End Property

    <Units("g")>
    Public ReadOnly Property SM1 As Double
        Get
            Return lS1 * lFv
        End Get
    End Property

    <Units("g")>
    Public ReadOnly Property SMS As Double
        Get
            Return lSS * lFa
        End Get
    End Property

    <Units("sec")>
    Public ReadOnly Property SpectralPeriods(index As Int32) As Double
        Get
            Return lSpectralPeriods(index)
        End Get
    End Property

    <Units("sec")>
    Public Property SpectralPeriods() As Double()
        Get
            Return lSpectralPeriods.Clone
        End Get
        Set(value As Double())
            ' Stores the given array and recomputes the accelerations with the current Fa and Fv,
            ' even while open; no Changed event is raised.
            lSpectralPeriods = value
            CalculateSpectra()
        End Set
    End Property

    <Units("g")>
    Public Property SS As Double
        Get
            Return lSS
        End Get
        Set(value As Double)
            lSS = value
            OnChanged(New EventArgs)
        End Set
    End Property

	<Units("sec")>
	Public ReadOnly Property T0() As Double
		Get
			' T0 = 0.2·TS, and both follow from SD1 and SDS, so they change whenever Fa, Fv, SS or
			' S1 change. Example: SDS = 1.0 and SD1 = 0.6 give TS = 0.6 s and T0 = 0.12 s.
			Return 0.2 * SD1 / SDS
		End Get
	End Property


    <Units("sec")>
    Public Property TL As Double
        Get
            Return lTL
        End Get
        Set(value As Double)
            lTL = value
            OnChanged(New EventArgs)
        End Set
    End Property


    <Units("sec")>
    Public ReadOnly Property TS As Double
        Get
            Return SD1 / SDS
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Picks the row by site class and interpolates linearly across the SS columns; SS at or below
    ''' 0.25 uses the first column and SS above 1.25 the last. Example: class D with SS = 0.6 falls
    ''' between 0.5 and 0.75, giving 1.4 + (1.2 − 1.4)·(0.1/0.25) = 1.32.
    ''' </summary>
    Private Sub CalculateFa()
        ' Short period site coefficient Fa

        ' Site class vs. SS {0.25, 0.5, 0.75, 1.0, 1.25+}
        Dim faTable(,) As Double
        Dim j, k As Integer
        Dim siteInterp() As Double
        Dim x1, y1, x2, y2 As Double
        ReDim faTable(0 To 4, 0 To 4)
        ReDim siteInterp(0 To 4)

        faTable(0, 0) = 0.8
        faTable(0, 1) = 0.8
        faTable(0, 2) = 0.8
        faTable(0, 3) = 0.8
        faTable(0, 4) = 0.8
        faTable(1, 0) = 1.0
        faTable(1, 1) = 1.0
        faTable(1, 2) = 1.0
        faTable(1, 3) = 1.0
        faTable(1, 4) = 1.0
        faTable(2, 0) = 1.2
        faTable(2, 1) = 1.2
        faTable(2, 2) = 1.1
        faTable(2, 3) = 1.0
        faTable(2, 4) = 1.0
        faTable(3, 0) = 1.6
        faTable(3, 1) = 1.4
        faTable(3, 2) = 1.2
        faTable(3, 3) = 1.1
        faTable(3, 4) = 1.0
        faTable(4, 0) = 2.5
        faTable(4, 1) = 1.7
        faTable(4, 2) = 1.2
        faTable(4, 3) = 0.9
        faTable(4, 4) = 0.9

        siteInterp(0) = 0.25
        siteInterp(1) = 0.5
        siteInterp(2) = 0.75
        siteInterp(3) = 1.0
        siteInterp(4) = 1.25

        j = CType(lSiteClass, Int32)
        ' Finds the first column whose SS value is not exceeded; if there is none, k ends at 5.
        For k = 0 To siteInterp.Length - 1
            If (lSS <= siteInterp(k)) Then : Exit For : End If
        Next k
        If (k = 0) Then
            lFa = faTable(j, 0)
        ElseIf (k = 5) Then
            lFa = faTable(j, 4)
        Else
            y1 = faTable(j, k - 1)
            y2 = faTable(j, k)
            x1 = siteInterp(k - 1)
            x2 = siteInterp(k)
            lFa = y1 + (y2 - y1) * (lSS - x1) / (x2 - x1)
        End If
    End Sub

    ''' <summary>
    ''' Same scheme as CalculateFa, over S1 columns 0.1–0.5. Example: class C with S1 = 0.25 gives
    ''' 1.6 + (1.5 − 1.6)·(0.05/0.1) = 1.55.
    ''' </summary>
    Private Sub CalculateFv()
        ' Long period site coefficient Fv

        ' Site class vs. S1 {0.1, 0.2, 0.3, 0.4, 0.5+}
        Dim fvTable(,) As Double
        Dim j, k As Integer
        Dim siteInterp() As Double
        Dim x1, y1, x2, y2 As Double
        ReDim fvTable(4, 4)
        ReDim siteInterp(4)
        fvTable(0, 0) = 0.8
        fvTable(0, 1) = 0.8
        fvTable(0, 2) = 0.8
        fvTable(0, 3) = 0.8
        fvTable(0, 4) = 0.8
        fvTable(1, 0) = 1.0
        fvTable(1, 1) = 1.0
        fvTable(1, 2) = 1.0
        fvTable(1, 3) = 1.0
        fvTable(1, 4) = 1.0
        fvTable(2, 0) = 1.7
        fvTable(2, 1) = 1.6
        fvTable(2, 2) = 1.5
        fvTable(2, 3) = 1.4
        fvTable(2, 4) = 1.3
        fvTable(3, 0) = 2.4
        fvTable(3, 1) = 2.0
        fvTable(3, 2) = 1.8
        fvTable(3, 3) = 1.6
        fvTable(3, 4) = 1.5
        fvTable(4, 0) = 3.5
        fvTable(4, 1) = 3.2
        fvTable(4, 2) = 2.8
        fvTable(4, 3) = 2.4
        fvTable(4, 4) = 2.4

        siteInterp(0) = 0.1
        siteInterp(1) = 0.2
        siteInterp(2) = 0.3
        siteInterp(3) = 0.4
        siteInterp(4) = 0.5

        j = lSiteClass
        For k = 0 To siteInterp.Length - 1
            If (lS1 <= siteInterp(k)) Then : Exit For : End If
        Next k
        If (k = 0) Then
            lFv = fvTable(j, 0)
        ElseIf (k = 5) Then
            lFv = fvTable(j, 4)
        Else
            y1 = fvTable(j, k - 1)
            y2 = fvTable(j, k)
            x1 = siteInterp(k - 1)
            x2 = siteInterp(k)
            lFv = y1 + (y2 - y1) * (lS1 - x1) / (x2 - x1)
        End If

    End Sub

    ''' <summary>
    ''' Reads lSpectralPeriods, so periods must be set before any input changes while the spectrum
    ''' is closed. Cases are tested in order: a rising branch up to T0, a plateau at SDS up to TS,
    ''' SD1/T up to TL, then SD1·TL/T². Example with SDS = 1.0, SD1 = 0.6 and TL = 8: T = 0.06 gives
    ''' 0.7, T = 1 gives 0.6 and T = 10 gives 0.048.
    ''' </summary>
    Private Sub CalculateSpectra()
        ' ASCE 7-05 design response spectrum
        Dim period, Sa As Double
        Dim i As Integer
        ReDim lAccelerationsDBE(0 To lSpectralPeriods.Length - 1)
        ReDim lAccelerationsMCE(0 To lSpectralPeriods.Length - 1)
        For i = 0 To lSpectralPeriods.Length - 1
            period = lSpectralPeriods(i)
            Select Case period
                Case Is < 0
                    Throw New Exception("Invalid period.")
                Case Is <= T0
                    Sa = SDS * (0.4 + 0.6 * period / T0)
                Case Is <= TS
                    Sa = SDS
                Case Is <= TL
                    Sa = SD1 / period
                Case Else
                    Sa = SD1 * TL / period ^ 2
            End Select
            ' Set values into the code spectrum in Accelerations (g)
            lAccelerationsDBE(i) = Sa
            ' MCE ordinates are 1.5 times the DBE ordinates.
            lAccelerationsMCE(i) = Sa * 1.5
        Next i

    End Sub

    ''' <summary>
    ''' Close the code spectrum. This method triggers a change notification which is detected by anything that used this code spectrum.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()
        ' Closing an already closed spectrum does nothing; otherwise the flag is cleared first so
        ' that OnChanged is not skipped.
        If (Not lIsOpen) Then Return
        lIsOpen = False
        OnChanged(New EventArgs)
    End Sub

    ''' <summary>
    ''' Returns a response spectrum corresponding to the current code spectrum.
    ''' </summary>
    ''' <param name="useMCE">
    ''' Optional. If set to True, the MCE accelerations (1.5 times the DBE accelerations) are used; otherwise the DBE accelerations.
    ''' </param>
    ''' <returns>
    ''' A <see cref="ResponseSpectrum">ResponseSpectrum</see> instance representing the code spectrum.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function ConvertToResponseSpectrum(Optional useMCE As Boolean = False) As ResponseSpectrum
        Dim spectrum As ResponseSpectrum
        If (useMCE) Then
            ' Uses 5% damping and a scale factor of 1 with the stored periods.
            spectrum = New ResponseSpectrum(0.05, 1.0, lSpectralPeriods, "ASCE7-05 MCE")
            spectrum.SetAccelerations(lAccelerationsMCE)
        Else
            spectrum = New ResponseSpectrum(0.05, 1.0, lSpectralPeriods, "ASCE7-05 DBE")
            spectrum.SetAccelerations(lAccelerationsDBE)
        End If
        Return spectrum
    End Function

    Protected Overridable Sub OnChanged(ByVal e As EventArgs)
        ' While the spectrum is open, inputs are stored without recalculation or notification.
        If (lIsOpen) Then Return

        ' Order matters: SDS and SD1, and through them T0 and TS, depend on Fa and Fv, so the
        ' coefficients must be current before the spectrum is rebuilt.
        CalculateFa()
        CalculateFv()
        CalculateSpectra()

        RaiseEvent Changed(Me, e)
    End Sub

    ''' <summary>
    ''' Open the code spectrum. When open, the code spectrum will not trigger any change events, nor update values. Most commonly, this method is used when multiple properties need to be changed all at once. In that event, open the code spectrum, change the necessary parameters, and then close the CodeSpectrum.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Open()
        ' Opening twice has no extra effect; a single Close ends the open state.
        If (lIsOpen) Then Return
        lIsOpen = True
    End Sub

    Public Sub New()
	End Sub
End Class
