''' <summary>
''' Computes and stores the response of a single-degree-of-freedom oscillator driven by an input
''' record. CalculateSDOFResponseRecord steps the equation of motion with the Newmark
''' average-acceleration method. It fills relative and absolute acceleration, velocity and
''' displacement histories, spring forces and their peak magnitudes. SRSS combines several records
''' step by step into one that carries only absolute histories, times and peaks. Clone and
''' GetResponse hand out array copies, so callers cannot alter the stored histories through them.
''' </summary>
Public Class SDOFResponseRecord
    Inherits ResponseRecord

#Region "Shared"

    ''' <summary>
    ''' Calculates the Response Record of a single-degree-of-freedom system given the system's input record, damping ratio, scale factor, and vibration period.
    ''' </summary>
    ''' <param name="inputRecord"></param>
    ''' <param name="dampingRatio"></param>
    ''' <param name="scaleFactor"></param>
    ''' <param name="period"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Shared Function CalculateSDOFResponseRecord(ByVal inputRecord As ResponseRecord, ByVal dampingRatio As Double, ByVal scaleFactor As Double, ByVal period As Double, Optional pm As IStatusMonitor = Nothing) As SDOFResponseRecord
        Dim gamma As Double
        Dim accelerations As Double()
        Dim a As Double
        Dim b As Double
        Dim displacements As Double()
        Dim t As Double
        Dim w As Double
        Dim kHat As Double
        Dim pHat1 As Double
        Dim pHat2 As Double
        Dim dUHat2 As Double
        Dim beta As Double
        Dim dVHat As Double
        Dim dUdotHat As Double
        Dim velocities As Double()
        Dim relativeAccelerations As Double()
        Dim relativeVelocities As Double()
        Dim relativeDisplacements As Double()
        Dim Ugd_i1 As Double()
        Dim Ugdot_i1 As Double()
        Dim Ug_i1 As Double()
        Dim Fo As Double()
        Dim Uddot_i As Double
        Dim Udot_i As Double
        Dim Ud_i As Double
        Dim U_i As Double
        Dim Fs_i As Double

        Dim num As Integer
        Dim m As Double
        Dim w2 As Double
        Dim cc As Double
        Dim dt As Double
        ' The progress total is the number of time steps, while the loop below calls Increase
        ' TimeSteps - 1 times.
        If pm IsNot Nothing Then
            pm.StartProgress("Calculating Response Record for " & inputRecord.Name & ", Damping Ratio = " & dampingRatio.ToString & ", Scale Factor = " & scaleFactor.ToString & ", Period = " & period.ToString, inputRecord.TimeSteps, "", Nothing)
        End If
        Dim rr As New SDOFResponseRecord
        rr.lDampingRatio = dampingRatio
        rr.lPeriod = period
        rr.lScaleFactor = scaleFactor
        ' Example: input "X" with period 1.5, damping ratio 0.05 and scale factor 2 gives "X,
        ' T=1.5, Bd=5%, SF=2.0".
        rr.lName = inputRecord.Name & ", T=" & period.ToString("0.##") & ", Bd=" & dampingRatio.ToString("0%") & ", SF=" & scaleFactor.ToString("0.0")
        rr.lTimes = inputRecord.Times
        rr.lTimeStep = inputRecord.TimeStep
        ' Arrays are sized to the input's step count. Index 0 is never written, so every history
        ' starts at rest with zero values.
        ReDim rr.lAccelerations(inputRecord.TimeSteps - 1)
        ReDim rr.lVelocities(inputRecord.TimeSteps - 1)
        ReDim rr.lDisplacements(inputRecord.TimeSteps - 1)
        ReDim rr.lRelativeAccelerations(inputRecord.TimeSteps - 1)
        ReDim rr.lRelativeVelocities(inputRecord.TimeSteps - 1)
        ReDim rr.lRelativeDisplacements(inputRecord.TimeSteps - 1)
        ReDim rr.lForces(inputRecord.TimeSteps - 1)
        accelerations = rr.lAccelerations
        velocities = rr.lVelocities
        displacements = rr.lDisplacements
        relativeAccelerations = rr.lRelativeAccelerations
        relativeVelocities = rr.lRelativeVelocities
        relativeDisplacements = rr.lRelativeDisplacements
        Ugd_i1 = inputRecord.AccelerationsArray
        Ugdot_i1 = inputRecord.Velocities
        Ug_i1 = inputRecord.Displacements
        Fo = rr.lForces
        ' With unit mass, w2 is both the squared circular frequency and the stiffness, and all
        ' forces are per unit mass.
        m = 1.0
        dt = inputRecord.TimeStep
        ' These are the Newmark constants gamma = 0.5 and beta = 1/4, the average
        ' acceleration scheme. kHat, a, b and both increment formulas below all depend on them.
        gamma = 0.5
        beta = 1.0 / 4.0
        t = period
        ' Example: T = 1 s gives w2 = (2π)² ≈ 39.48 and w ≈ 6.283 rad/s. With damping ratio 0.05,
        ' cc = 2 · 6.283 · 0.05 ≈ 0.628.
        w2 = ((2.0 * Math.PI / t) ^ 2) * m
        w = Math.Sqrt(w2 / m)
        cc = 2.0 * w * dampingRatio * m
        ' Effective stiffness k + γc/(βΔt) + m/(βΔt²), which here is k + 2c/Δt + 4m/Δt². For the
        ' example above with Δt = 0.01 this is 39.48 + 125.7 + 40000 ≈ 40165.
        kHat = w2 + gamma * cc / beta / dt + m / beta / (dt ^ 2)
        ' a equals 4m/Δt + 2c. Because γ/(2β) − 1 is zero here, b reduces to 2m. Both carry the
        ' current velocity and acceleration into the effective load.
        a = m / beta / dt + gamma * cc / beta
        b = m / 2.0 / beta + dt * (gamma / 2.0 / beta - 1.0) * cc

        ' Zero initial conditions for the oscillator's relative displacement, velocity and
        ' acceleration.
        Ud_i = 0
        Uddot_i = 0
        Udot_i = 0
        U_i = 0


        ' Each pass advances from step num to num + 1 and writes index num + 1. With fewer than
        ' two steps nothing is computed and every array stays zero.
        For num = 0 To inputRecord.TimeSteps - 2
            ' Incremental effective load: minus the mass times the change in the input record's
            ' indexed value between the two steps, scaled by scaleFactor.
            pHat2 = -m * (inputRecord(num + 1) - inputRecord(num)) * scaleFactor
            pHat1 = pHat2 + a * Udot_i + b * Uddot_i
            ' Solving k̂·Δu = p̂ gives the displacement increment, and the velocity and
            ' acceleration increments below follow from it.
            dUHat2 = pHat1 / kHat

            ' Here the velocity increment reduces to 2Δu/Δt − 2v, and the acceleration increment
            ' on the next line to 4Δu/Δt² − 4v/Δt − 2a. Both use the old v and a, so the three
            ' updates below must come after these two lines.
            dVHat = (gamma * dUHat2 / beta / dt - gamma * Udot_i / beta + (1.0 - gamma / 2.0 / beta) * dt * Uddot_i)
            dUdotHat = (dUHat2 / beta / dt ^ 2 - Udot_i / beta / dt - Uddot_i / 2.0 / beta)

            Ud_i = Ud_i + dUHat2
            Udot_i = Udot_i + dVHat
            Uddot_i = Uddot_i + dUdotHat



            'end of time step calculations 
            'Calculate Force 

            Fs_i = w2 * Ud_i


            ' Absolute response is the relative response plus the scaled input motion of that step.
            accelerations(num + 1) = Uddot_i + Ugd_i1(num + 1) * scaleFactor
            velocities(num + 1) = Udot_i + Ugdot_i1(num + 1) * scaleFactor
            displacements(num + 1) = Ud_i + Ug_i1(num + 1) * scaleFactor

            relativeAccelerations(num + 1) = Uddot_i
            relativeVelocities(num + 1) = Udot_i
            relativeDisplacements(num + 1) = Ud_i

            Fo(num + 1) = Fs_i

            ' Peaks are tracked as absolute values over all computed steps.
            rr.lAmax = Math.Max(rr.lAmax, Math.Abs(accelerations(num + 1)))
            rr.lVmax = Math.Max(rr.lVmax, Math.Abs(velocities(num + 1)))
            rr.lDmax = Math.Max(rr.lDmax, Math.Abs(displacements(num + 1)))
            rr.lRelativeAmax = Math.Max(rr.lRelativeAmax, Math.Abs(Uddot_i))
            rr.lRelativeVmax = Math.Max(rr.lRelativeVmax, Math.Abs(Udot_i))
            rr.lRelativeDmax = Math.Max(rr.lRelativeDmax, Math.Abs(Ud_i))
            rr.lFmax = Math.Max(rr.lFmax, Math.Abs(Fs_i))

            If pm IsNot Nothing Then
                pm.Increase(1)
            End If

        Next


        If pm IsNot Nothing Then
            pm.EndProgress()
        End If
        Return rr
    End Function
#End Region

#Region "Variables"
    Protected lDampingRatio As Double
    Protected lFmax As Double
    Protected lForces As Double()
    Protected lPeriod As Double
    Protected lRelativeAccelerations As Double()
    Protected lRelativeAmax As Double
    Protected lRelativeDisplacements As Double()
    ''' <summary>
    ''' Stays −1 only when the step loop never runs; any computed step raises it to a non-negative
    ''' magnitude. lRelativeVmax below works the same way.
    ''' </summary>
    Protected lRelativeDmax As Double = -1.0
    Protected lRelativeVelocities As Double()
    Protected lRelativeVmax As Double = -1.0
    Protected lScaleFactor As Double
#End Region

#Region "Properties"
    ReadOnly Property DampingRatio As Double
        Get
            DampingRatio = lDampingRatio
        End Get
    End Property

    Public Property Fmax As Double
        Get
            Fmax = lFmax
        End Get
        Set(value As Double)
            lFmax = value
        End Set
    End Property

    ''' <summary>
    ''' Default indexer into the spring-force history. For records from CalculateSDOFResponseRecord,
    ''' index 0 is zero.
    ''' </summary>
    <Units("g")> Default ReadOnly Property Forces(index As Integer) As Double
        Get
            Forces = lForces(index)
        End Get
    End Property

    <Units("g")> ReadOnly Property ForcesArray As Double()
        Get
            ForcesArray = lForces.Clone
        End Get
    End Property

    <Units("sec")> ReadOnly Property Period As Double
        Get
            Period = lPeriod
        End Get
    End Property

    ReadOnly Property RelativeAccelerations(ByVal Index As Integer) As Double
        Get
            RelativeAccelerations = lRelativeAccelerations(Index)
        End Get
    End Property

    <Units("g")> ReadOnly Property RelativeAccelerations As Double()
        Get
            RelativeAccelerations = lRelativeAccelerations.Clone
        End Get
    End Property

    <Units("g")> ReadOnly Property RelativeAmax As Double
        Get
            RelativeAmax = lRelativeAmax
        End Get
    End Property

    ReadOnly Property RelativeRelativeDisplacements(ByVal Index As Integer) As Double
        Get
            RelativeRelativeDisplacements = lRelativeDisplacements(Index)
        End Get
    End Property

    <Units("g*s2")> ReadOnly Property RelativeDisplacements As Double()
        Get
            RelativeDisplacements = lRelativeDisplacements.Clone
        End Get
    End Property

    <Units("g*s2")> ReadOnly Property RelativeDmax As Double
        Get
            RelativeDmax = lRelativeDmax
        End Get
    End Property

    ReadOnly Property RelativeVelocities(ByVal Index As Integer) As Double
        Get
            RelativeVelocities = lRelativeVelocities(Index)
        End Get
    End Property

    <Units("g*s")> ReadOnly Property RelativeVelocities As Double()
        Get
            RelativeVelocities = lRelativeVelocities.Clone
        End Get
    End Property

    <Units("g*s")> ReadOnly Property RelativeVmax As Double
        Get
            RelativeVmax = lRelativeVmax
        End Get
    End Property

    ReadOnly Property ScaleFactor As Double
        Get
            ScaleFactor = lScaleFactor
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Copies every field into a new record. The force and relative arrays use ?., so records built
    ''' by SRSS, where those arrays are Nothing, clone without error; the absolute arrays and times
    ''' must be set.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim v As SDOFResponseRecord = New SDOFResponseRecord
        v.lDampingRatio = DampingRatio
        v.lPeriod = Period
        v.lScaleFactor = ScaleFactor
        v.lName = lName
        v.lAccelerations = lAccelerations.Clone
        v.lVelocities = lVelocities.Clone
        v.lDisplacements = lDisplacements.Clone
        v.lTimes = lTimes.Clone
        v.lAmax = lAmax
        v.lVmax = lVmax
        v.lDmax = lDmax
        v.lTimeStep = lTimeStep
        v.lTimeSteps = lTimeSteps
        v.lDuration = lDuration
        v.lForces = lForces?.Clone
        v.lRelativeAccelerations = lRelativeAccelerations?.Clone
        v.lRelativeVelocities = lRelativeVelocities?.Clone
        v.lRelativeDisplacements = lRelativeDisplacements?.Clone
        v.lFmax = lFmax
        v.lRelativeAmax = lRelativeAmax
        v.lRelativeVmax = lRelativeVmax
        v.lRelativeDmax = lRelativeDmax
        Return v
    End Function
#End Region

#Region "Shared"
    ''' <summary>
    ''' Returns a copy of the selected history, or Nothing for an unlisted type. The Force and
    ''' Relative cases read arrays that only CalculateSDOFResponseRecord fills.
    ''' </summary>
    Public Shared Function GetResponse(ByVal type As SDOFResponseTypeEnum, ByVal rr As SDOFResponseRecord) As Double()
        Select Case type
            Case SDOFResponseTypeEnum.AbsoluteAcceleration
                GetResponse = rr.lAccelerations.Clone
            Case SDOFResponseTypeEnum.AbsoluteDisplacement
                GetResponse = rr.lDisplacements.Clone
            Case SDOFResponseTypeEnum.AbsoluteVelocity
                GetResponse = rr.lVelocities.Clone
            Case SDOFResponseTypeEnum.Force
                GetResponse = rr.lForces.Clone
            Case SDOFResponseTypeEnum.RelativeAcceleration
                GetResponse = rr.lRelativeAccelerations.Clone
            Case SDOFResponseTypeEnum.RelativeDisplacement
                GetResponse = rr.lRelativeDisplacements.Clone
            Case SDOFResponseTypeEnum.RelativeVelocity
                GetResponse = rr.lRelativeVelocities.Clone
            Case Else
                GetResponse = Nothing
        End Select
    End Function

    ''' <summary>
    ''' Combines records step by step as the square root of the sum of squares; values 3 and 4 at
    ''' one step give 5. The length comes from the first two records only, so rcs needs at least two
    ''' entries and every record needs that many steps. Damping, period, scale factor, time step and
    ''' times come from rcs(0).
    ''' </summary>
    Public Shared Function SRSS(ByVal rcs As SDOFResponseRecord(), ByVal name As String) As SDOFResponseRecord
        Dim t As Integer
        t = Math.Min(rcs(0).AccelerationsArray.Length, rcs(1).AccelerationsArray.Length) - 1
        Dim rr As New SDOFResponseRecord
        rr.lDampingRatio = rcs(0).DampingRatio
        rr.lPeriod = rcs(0).Period
        rr.lScaleFactor = rcs(0).ScaleFactor
        rr.lTimeStep = rcs(0).lTimeStep
        rr.lTimeSteps = t + 1
        ' t intervals of TimeStep for t + 1 samples.
        rr.lDuration = t * rr.lTimeStep
        ReDim rr.lAccelerations(t)
        ReDim rr.lVelocities(t)
        ReDim rr.lDisplacements(t)
        ReDim rr.lTimes(t)
        Dim accel = rr.lAccelerations
        Dim vel = rr.lVelocities
        Dim disp = rr.lDisplacements
        Dim times = rr.lTimes
        rr.lName = name
        Dim j As Integer
        For j = 0 To t
            Dim rcx As SDOFResponseRecord
            For Each rcx In rcs
                ' The new arrays start at zero, so this accumulates the squares before the square
                ' roots below.
                accel(j) += rcx.Accelerations(j) ^ 2.0
                vel(j) += rcx.Velocities(j) ^ 2.0
                disp(j) += rcx.Displacements(j) ^ 2.0
            Next
            times(j) = rcs(0).lTimes(j)
            accel(j) = Math.Sqrt(accel(j))
            vel(j) = Math.Sqrt(vel(j))
            disp(j) = Math.Sqrt(disp(j))
            rr.lAmax = Math.Max(rr.lAmax, Math.Abs(rr.lAccelerations(j)))
            rr.lDmax = Math.Max(rr.lDmax, Math.Abs(rr.lDisplacements(j)))
            rr.lVmax = Math.Max(rr.lVmax, Math.Abs(rr.lVelocities(j)))
        Next
        SRSS = rr
    End Function
#End Region

End Class
