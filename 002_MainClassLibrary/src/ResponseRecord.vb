''' <summary>
''' Holds one sampled acceleration history together with the velocity, displacement and time series
''' derived from it and the peak absolute value of each. GetNewResponseRecord is the main way to
''' build one: it integrates the accelerations step by step and fills every field. GetSumOfRecords
''' adds two histories sample by sample and reuses it. SRSS instead combines two existing records
''' series by series without re-integrating, and Clone copies all arrays. Dispose drops the arrays,
''' after which the indexers, array properties and Clone throw.
''' </summary>
Public Class ResponseRecord
    Implements IDisposable

#Region "Fields"
    Protected lAccelerations() As Double
    Protected lAmax As Double
    Protected lDisplacements() As Double
    ''' <summary>
    ''' Velocity and displacement peaks start at -1 but the acceleration peak starts at 0; any
    ''' processed sample replaces them with a non-negative value, so a record with no samples keeps
    ''' these starting values.
    ''' </summary>
    Protected lDmax As Double = -1
    Protected lDuration As Double
    Protected lName As String
    Protected lTimes() As Double
    Protected lTimeStep As Double
    Protected lTimeSteps As Integer
    Protected lVelocities() As Double
    Protected lVmax As Double = -1
#End Region

#Region "Properties"
    ''' <summary>
    ''' Default property, so rec(i) reads the i-th acceleration without copying the array.
    ''' </summary>
    <UnitsAttribute("g")>
    Default Public ReadOnly Property Accelerations(ByVal Index As Integer) As Double
        Get
            Return Me.lAccelerations(Index)
        End Get
    End Property
    ''' <summary>
    ''' Returns a new copy on each call, so changing it does not touch the record.
    ''' </summary>
    <UnitsAttribute("g")>
    Public ReadOnly Property AccelerationsArray() As Double()
        Get
            Return DirectCast(Me.lAccelerations.Clone, Double())
        End Get
    End Property
    <UnitsAttribute("g")>
    Public ReadOnly Property Amax() As Double
        Get
            Return Me.lAmax
        End Get
    End Property
    <UnitsAttribute("G*s2")>
    Public ReadOnly Property Displacements(ByVal Index As Integer) As Double
        Get
            Return Me.lDisplacements(Index)
        End Get
    End Property
    <UnitsAttribute("G*s2")>
    Public ReadOnly Property Displacements() As Double()
        Get
            Return DirectCast(Me.lDisplacements.Clone, Double())
        End Get
    End Property
    <UnitsAttribute("G*s2")>
    Public ReadOnly Property Dmax() As Double
        Get
            Return Me.lDmax
        End Get
    End Property
    <UnitsAttribute("sec")>
    Public ReadOnly Property Duration() As Double
        Get
            Return Me.lDuration
        End Get
    End Property
    Public Property Name() As String
        Get
            Return Me.lName
        End Get
        Set(value As String)
            Me.lName = value
        End Set
    End Property
    <UnitsAttribute("sec")>
    Public ReadOnly Property Times(ByVal index As Integer) As Double
        Get
            Return Me.lTimes(index)
        End Get
    End Property
    <UnitsAttribute("sec")>
    Public ReadOnly Property Times() As Double()
        Get
            Return DirectCast(Me.lTimes.Clone, Double())
        End Get
    End Property
    Public ReadOnly Property TimeStep() As Double
        Get
            Return Me.lTimeStep
        End Get
    End Property
    Public ReadOnly Property TimeSteps() As Integer
        Get
            Return Me.lTimeSteps
        End Get
    End Property
    <UnitsAttribute("G*s")>
    Public ReadOnly Property Velocities(ByVal Index As Integer) As Double
        Get
            Return Me.lVelocities(Index)
        End Get
    End Property
    <UnitsAttribute("G*s")>
    Public ReadOnly Property Velocities() As Double()
        Get
            Return DirectCast(Me.lVelocities.Clone, Double())
        End Get
    End Property
    <UnitsAttribute("G*s")>
    Public ReadOnly Property Vmax() As Double
        Get
            Return Me.lVmax
        End Get
    End Property
#End Region

#Region "Subroutines"
    ''' <summary>
    ''' Copies each array, so the clone and the original can change independently; the result is
    ''' always a plain ResponseRecord, and every array must be set or the Clone calls throw.
    ''' </summary>
    Public Overridable Function Clone() As Object
        Dim arRec As New ResponseRecord
        arRec.lName = lName
        arRec.lAccelerations = DirectCast(lAccelerations.Clone, Double())
        arRec.lVelocities = DirectCast(lVelocities.Clone, Double())
        arRec.lDisplacements = DirectCast(lDisplacements.Clone, Double())
        arRec.lTimes = DirectCast(lTimes.Clone, Double())
        arRec.lAmax = lAmax
        arRec.lVmax = lVmax
        arRec.lDmax = lDmax
        arRec.lTimeStep = lTimeStep
        arRec.lTimeSteps = lTimeSteps
        arRec.lDuration = lDuration
        Return arRec
    End Function

    ''' <summary>
    ''' Integrates the accelerations into velocities and displacements with a Newmark update (gamma
    ''' 1/2, beta 0.167) starting from rest, and records times and peaks as it goes. The
    ''' accelerations array is kept by reference, so later changes by the caller show through.
    ''' </summary>
    Public Shared Function GetNewResponseRecord(ByVal name As String, ByVal timeStep As Double, ByVal accelerations() As Double, Optional ByVal pm As IStatusMonitor = Nothing) As ResponseRecord
        Dim arVals() As Double, adVals() As Double
        Dim avVals() As Double
        Dim dPreviousAccel As Double, dPreviousVel As Double, dPreviousDisp As Double
        Dim dCurrentAccel As Double, dCurrentVel As Double, dCurrentDisp As Double
        Dim dAccel As Double, dVel As Double, dDisp As Double
        Dim iCounter As Integer, dTime As Double, dFactor As Double, dDt As Double, dGamma As Double, dbeta As Double
        Dim arRec As New ResponseRecord

        ReDim arVals(0 To arRec.lTimeSteps - 1)
        ReDim adVals(0 To arRec.lTimeSteps - 1)
        ReDim avVals(0 To arRec.lTimeSteps - 1)

        arRec.lName = name
        arRec.lAccelerations = accelerations
        arRec.lTimeStep = timeStep
        arRec.lTimeSteps = accelerations.Length

        ReDim arRec.lTimes(0 To arRec.lTimeSteps - 1)
        ReDim arRec.lVelocities(0 To arRec.lTimeSteps - 1)
        ReDim arRec.lDisplacements(0 To arRec.lTimeSteps - 1)

        arVals = arRec.lAccelerations
        avVals = arRec.lVelocities
        adVals = arRec.lDisplacements

        dTime = 0
        dFactor = 1
        dDt = timeStep
        dGamma = 1 / 2
        dbeta = 0.167

        If Not pm Is Nothing Then pm.StartProgress("Calculating Ground Response for " & arRec.Name, CDbl(arRec.lTimeSteps), "", Nothing)

        dPreviousDisp = 0
        dPreviousVel = 0
        dPreviousAccel = 0

        For iCounter = 0 To arRec.TimeSteps - 1
            dCurrentAccel = arRec.Accelerations(iCounter)
            ' Trapezoidal velocity step: with dt 0.01, previous acceleration 0 and current 1,
            ' velocity goes from 0 to 0.5*0.01*1 = 0.005.
            dCurrentVel = dPreviousVel + ((1 - dGamma) * dDt * dPreviousAccel) + (dGamma * dDt * dCurrentAccel)
            ' Displacement step weighted by beta; in the same example it gives 0.167*0.0001*1 =
            ' 1.67e-5, since previous velocity and acceleration are zero.
            dCurrentDisp = dPreviousDisp + (dDt * dPreviousVel) + ((1 / 2 - dbeta) * dDt ^ 2 * dPreviousAccel) + (dbeta * dDt ^ 2 * dCurrentAccel)
            arVals(iCounter) = dCurrentAccel
            avVals(iCounter) = dCurrentVel
            adVals(iCounter) = dCurrentDisp
            dPreviousDisp = dCurrentDisp
            dPreviousVel = dCurrentVel
            dPreviousAccel = dCurrentAccel
            ' Peaks compare absolute values, so a large negative sample can set the maximum.
            arRec.lAmax = Math.Max(arRec.lAmax, Math.Abs(dCurrentAccel))
            arRec.lVmax = Math.Max(arRec.lVmax, Math.Abs(dCurrentVel))
            arRec.lDmax = Math.Max(arRec.lDmax, Math.Abs(dCurrentDisp))
            ' Times start at 0, so sample i sits at i*timeStep.
            arRec.lTimes(iCounter) = dTime
            dTime += dDt
            If Not pm Is Nothing Then pm.Increase(1)
        Next iCounter
        ' dTime has run one step past the last sample, so duration is (N-1)*timeStep, e.g. 1000
        ' samples at 0.01 give 9.99 s; with no samples it comes out as -timeStep.
        arRec.lDuration = dTime - dDt
        If Not pm Is Nothing Then pm.EndProgress()
        Return arRec
    End Function

    ''' <summary>
    ''' Adds two histories sample by sample and re-integrates the sum from rest. Time steps must
    ''' match exactly as doubles, and the result is cut to the shorter record, e.g. 1000 and 800
    ''' samples give 800.
    ''' </summary>
    Public Shared Function GetSumOfRecords(ByVal ar0 As ResponseRecord, ByVal ar1 As ResponseRecord) As ResponseRecord
        Dim dVals() As Double
        Dim i As Integer

        If ar0.TimeStep <> ar1.TimeStep Then Throw New Exception("Time steps must be equal.")

        Dim iMin As Integer = Math.Min(ar0.TimeSteps, ar1.TimeSteps)
        ReDim dVals(0 To iMin - 1)

        For i = 0 To iMin - 1
            dVals(i) = ar0.lAccelerations(i) + ar1.lAccelerations(i)
        Next

        Return ResponseRecord.GetNewResponseRecord(ar0.lName & " + " & ar1.lName, ar0.TimeStep, dVals)
    End Function
    ''' <summary>
    ''' Combines two records point by point as the square root of the sum of squares for
    ''' accelerations, velocities and displacements, so all results are non-negative, e.g.
    ''' accelerations 0.3 and -0.4 give 0.5. It takes r0's time step and times, cuts to the shorter
    ''' length and does not re-integrate.
    ''' </summary>
    Public Shared Function SRSS(ByVal r0 As ResponseRecord, ByVal r1 As ResponseRecord, ByVal name As String) As ResponseRecord
        Dim arVals(), adVals(), avVals() As Double
        Dim i As Integer
        ' iMin is the last shared index, not a count, so arrays hold iMin + 1 entries and duration
        ' is iMin * timeStep, matching the (N-1) * timeStep of GetNewResponseRecord.
        Dim iMin As Integer = Math.Min(r0.AccelerationsArray.Length - 1, r1.AccelerationsArray.Length - 1)
        Dim out As New ResponseRecord

        ReDim out.lAccelerations(0 To iMin)
        ReDim out.lVelocities(0 To iMin)
        ReDim out.lDisplacements(0 To iMin)
        ReDim out.lTimes(0 To iMin)

        arVals = out.lAccelerations
        avVals = out.lVelocities
        adVals = out.lDisplacements

        out.lName = name
        out.lTimeStep = r0.TimeStep
        out.lTimeSteps = iMin + 1
        out.lDuration = iMin * out.lTimeStep

        For i = 0 To iMin
            ' Reads r0's time array directly, so r0 must have its times filled.
            out.lTimes(i) = r0.lTimes(i)
            arVals(i) = Math.Sqrt(r0.Accelerations(i) ^ 2 + r1.Accelerations(i) ^ 2)
            avVals(i) = Math.Sqrt(r0.Velocities(i) ^ 2 + r1.Velocities(i) ^ 2)
            adVals(i) = Math.Sqrt(r0.Displacements(i) ^ 2 + r1.Displacements(i) ^ 2)
            out.lAmax = Math.Max(out.lAmax, Math.Abs(out.lAccelerations(i)))
            out.lDmax = Math.Max(out.lDmax, Math.Abs(out.lDisplacements(i)))
            out.lVmax = Math.Max(out.lVmax, Math.Abs(out.lVelocities(i)))
        Next

        Return out
    End Function
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                lAccelerations = Nothing
                lDuration = Nothing
                lTimes = Nothing
                lTimeStep = Nothing
                lTimeSteps = Nothing
                lDisplacements = Nothing
                lVelocities = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
