' Holds the weak-story evaluation results for one building, either before or after retrofit. The
' constructor only stores the building and the retrofit flag, and every result field stays at its
' default until CalculateData runs. CalculateData fills the fields in a fixed order: ground-story
' values first, then upper-story ratios, then the weak-story ratios built from both, and last the
' spectral capacities and exceedance probabilities from shared DocumentForm routines that are
' handed this instance. The properties only return stored fields; most pick X or Y by testing the
' X bit of the direction flag.
Imports MainClassLibrary
Imports MainClassLibrary.Math1
Public Class EvaluationSet
#Region "Properties"
    Public ReadOnly Property AfterRetrofit As Boolean
        Get
            Return lAfterRetrofit
        End Get
    End Property
    'Base-Shear ratios: total pushover strength normalized to the capacity of the most critical story 
    Default Public ReadOnly Property BaseShearRatioCs(direction As BackboneTypeEnum) As Double
        Get
            If (direction And BackboneTypeEnum.X) <> 0 Then
                Return lBaseShearRatioCsX
            Else
                Return lBaseShearRatioCsY
            End If
        End Get
    End Property
    'Base-Shear ratios dispersion in the median building capacity
    Public ReadOnly Property Beta(direction As BackboneTypeEnum) As Double
        Get
            ' One dispersion per direction is shared by the OD and OSL capacities and
            ' probabilities computed in CalculateData.
            If (direction And BackboneTypeEnum.X) <> 0 Then Return lBetaX Else Return lBetaY
        End Get
    End Property
    'the North-South or East-West building to which this instance corresponds
    Public ReadOnly Property Building As DocumentForm
        Get
            Return lBuilding
        End Get
    End Property
    ''' <summary>
    ''' The Middle level with the lowest carrying ratio for that direction; it is still Nothing if
    ''' CalculateData found no Middle level.
    ''' </summary>
    Public ReadOnly Property ControllingUpperLevel(direction As BackboneTypeEnum) As LevelBase
        Get
            If (direction And BackboneTypeEnum.X) <> 0 Then
                Return lControllingUpperLevelX
            Else
                Return lControllingUpperLevelY
            End If
        End Get
    End Property
    'the ratio of the second-slope to the first-slope strength (pre or post retrofit)
    Public ReadOnly Property DegradationRatioCd(direction As BackboneTypeEnum) As Double
        Get
            If (direction And BackboneTypeEnum.X) <> 0 Then
                Return lDegradationRatioCdX
            Else
                Return lDegradationRatioCdY
            End If
        End Get
    End Property
    'the eccentricity of the ground floor (pre or post retrofit)
    Public ReadOnly Property Eccentricity As Vector2d
        Get
            Return lEccentricity
        End Get
    End Property
    'the absolute value of the eccentricity of the ground floor (pre or post retrofit)
    Public ReadOnly Property EccentricityAbs As Vector2d
        Get
            Return lEccentricityAbs
        End Get
    End Property
    'the median spectral capacity 
    Public ReadOnly Property MedianSpectralCapacity(direction As BackboneTypeEnum, driftCriteria As DriftCriteriaEnum) As Double
        Get
            ' Only an exact match with OD picks the OD value; every other criteria value, combined
            ' flags included, returns the OSL capacity.
            If (direction And BackboneTypeEnum.X) <> 0 Then
                'X
                If driftCriteria = DriftCriteriaEnum.OD Then Return lMedianSpectralCapacityODX
                Return lMedianSpectralCapacityOSLX
            End If
            'Y
            If driftCriteria = DriftCriteriaEnum.OD Then Return lMedianSpectralCapacityODY
            Return lMedianSpectralCapacityOSLY
        End Get
    End Property
    'the chance that the median spectral capacity for a given direction and drift criteria is less than the demand (ground-motion level)
    Public ReadOnly Property POE(direction As BackboneTypeEnum, driftCriteria As DriftCriteriaEnum) As Double
        Get
            ' Unlike the other per-direction properties, a direction with neither the X nor the Y
            ' bit returns the combined value, which is the larger of the two directions'
            ' probabilities.
            If (direction And BackboneTypeEnum.X) <> 0 Then
                'X
                If driftCriteria = DriftCriteriaEnum.OD Then Return lPOEODX
                Return lPOEOSLX
            ElseIf (direction And BackboneTypeEnum.Y) <> 0 Then
                'Y
                If driftCriteria = DriftCriteriaEnum.OD Then Return lPOEODY
                Return lPOEOSLY
            Else
                If driftCriteria = DriftCriteriaEnum.OD Then Return lPOEOD
                Return lPOEOSL
            End If
        End Get
    End Property
    'the percentile spectral capacity
    Public ReadOnly Property PxxSpectralCapacity(direction As BackboneTypeEnum, driftCriteria As DriftCriteriaEnum) As Double
        Get
            ' Tests the OSL bit rather than equality, so here any criteria without the OSL bit
            ' returns the OD value; this is the reverse of the default used by
            ' MedianSpectralCapacity.
            If (direction And BackboneTypeEnum.X) <> 0 Then
                'X
                If (driftCriteria And DriftCriteriaEnum.OSL) <> 0 Then Return lPxxSpectralCapacityOSLX
                Return lPxxSpectralCapacityODX
            End If
            'Y
            If (driftCriteria And DriftCriteriaEnum.OSL) <> 0 Then Return lPxxSpectralCapacityOSLY
            Return lPxxSpectralCapacityODY
        End Get
    End Property
    'the story-height factor that adjusts the score-drift based on the characteristic building story height (pre or post retrofit) 
    Public ReadOnly Property StoryHeightAdjustmentFactorQs As Double
        Get
            Return lStoryHeightAdjustmentFactorQs
        End Get
    End Property
    'the total story torsional strength demand (pre or post retrofit) 
    Public ReadOnly Property TorsionDemandTau As Double
        Get
            Return lTorsionDemandTau
        End Get
    End Property
    'the as-built actual torsional strength ratio (pre or post retrofit) 
    Public ReadOnly Property TorsionRatioCt As Double
        Get
            Return lTorsionRatioCt
        End Get
    End Property
    'the average torsional strength of the story (pre or post retrofit) 
    Public ReadOnly Property TorsionStrengthT As Double
        Get
            Return lTorsionStrengthT
        End Get
    End Property
    'the capacity of the upper structure (middle story) normalized by the total weight of the structure W above the mezzanine level, t^-1 (pre or post retrofit) 
    Public ReadOnly Property UpperStrengthRatioAu(direction As BackboneTypeEnum) As Double
        Get
            If (direction And BackboneTypeEnum.X) <> 0 Then
                Return lUpperStrengthRatioAuX
            Else
                Return lUpperStrengthRatioAuY
            End If
        End Get
    End Property
    'lowest capacity ratios, weight normalized, for first pass yield
    Public ReadOnly Property UpperStrengthRatioCu(direction As BackboneTypeEnum) As Double
        Get
            If (direction And BackboneTypeEnum.X) <> 0 Then
                Return lUpperStrengthRatioCuX
            Else
                Return lUpperStrengthRatioCuY
            End If
        End Get
    End Property
    'the weak story strength ratio based on first-slope strength of the ground story and the upper stories (pre or post retrofit)
    Public ReadOnly Property WeakStoryRatioAw(direction As BackboneTypeEnum) As Double
        Get
            If (direction And BackboneTypeEnum.X) <> 0 Then
                Return lWeakStoryRatioAwX
            Else
                Return lWeakStoryRatioAwY
            End If
        End Get
    End Property
    'the weak story strength ratio based on the first yield strength of the ground story and the upper stories (pre or post retrofit)
    Public ReadOnly Property WeakStoryRatioCw(direction As BackboneTypeEnum) As Double
        Get
            If (direction And BackboneTypeEnum.X) <> 0 Then
                Return lWeakStoryRatioCwX
            Else
                Return lWeakStoryRatioCwY
            End If
        End Get
    End Property

#End Region
#Region "Fields"
    ''' <summary>
    ''' Set once by the constructor; CalculateData uses it to choose the Retrofitted or Original
    ''' backbone for the ground story.
    ''' </summary>
    Private lAfterRetrofit As Boolean
    Private lBaseShearRatioCsX As Double
    Private lBaseShearRatioCsY As Double
    Private lBetaX As Double
    Private lBetaY As Double
    Private lBuilding As DocumentForm
    Private lControllingUpperLevelX As LevelBase
    Private lControllingUpperLevelY As LevelBase
    Private lDegradationRatioCdX As Double
    Private lDegradationRatioCdY As Double
    Private lEccentricity As Vector2d
    Private lEccentricityAbs As Vector2d
    Private lMedianSpectralCapacityODX As Double
    Private lMedianSpectralCapacityODY As Double
    Private lMedianSpectralCapacityOSLX As Double
    Private lMedianSpectralCapacityOSLY As Double
    ''' <summary>
    ''' Combined probabilities across both directions, returned by POE when the direction has
    ''' neither the X nor the Y bit.
    ''' </summary>
    Private lPOEOD As Double
    Private lPOEOSL As Double
    Private lPOEODX As Double
    Private lPOEODY As Double
    Private lPOEOSLX As Double
    Private lPOEOSLY As Double
    Private lPxxSpectralCapacityODX As Double
    Private lPxxSpectralCapacityODY As Double
    Private lPxxSpectralCapacityOSLX As Double
    Private lPxxSpectralCapacityOSLY As Double
    Private lStoryHeightAdjustmentFactorQs As Double
    Private lTorsionDemandTau As Double
    Private lTorsionRatioCt As Double
    Private lTorsionStrengthT As Double
    Private lUpperStrengthRatioAuX As Double
    Private lUpperStrengthRatioAuY As Double
    Private lWeakStoryRatioAwX As Double
    Private lWeakStoryRatioAwY As Double
    Private lUpperStrengthRatioCuX As Double
    Private lUpperStrengthRatioCuY As Double
    Private lWeakStoryRatioCwY As Double
    Private lWeakStoryRatioCwX As Double

#End Region
#Region "Methods"

    ''' <summary>
    ''' Must run before the properties return meaningful values. It returns False and sets errMsg
    ''' only when an exceedance probability cannot be computed. Fields set before that point keep
    ''' their new values, and the later probability fields keep whatever they held before.
    ''' </summary>
    Friend Function CalculateData(ByRef errMsg As String) As Boolean
        With Building
            Dim backboneType As BackboneTypeEnum
            ' Enum flags are combined below with +, which gives the same result as Or only while
            ' each added member is a distinct bit not already in the value.
            If lAfterRetrofit Then
                backboneType = BackboneTypeEnum.Retrofitted
            Else
                backboneType = BackboneTypeEnum.Original
            End If
            With .GroundLevel
                'FEMA 310 10.6.2
                lStoryHeightAdjustmentFactorQs = 0.55 + 0.0047 * .MaxWallHeight
                'FEMA 310 10.6.3 degradation ratio determination
                Dim xBackbone = .GetBackbone(backboneType + BackboneTypeEnum.X)
                ' The backbone's deformation and force arrays are passed to Linterp with 3, and
                ' the result is divided by the ground story's strength in the same direction. For
                ' example, a result of 80 against a strength of 100 gives Cd = 0.8.
                lDegradationRatioCdX = Linterp(3, xBackbone.Deformations, xBackbone.Forces) / .GetStrength(backboneType + BackboneTypeEnum.X)
                Dim yBackbone = .GetBackbone(backboneType + BackboneTypeEnum.Y)
                lDegradationRatioCdY = Linterp(3, yBackbone.Deformations, yBackbone.Forces) / .GetStrength(backboneType + BackboneTypeEnum.Y)
                'FEMA 310 10.6 base shear ratio determination
                lBaseShearRatioCsX = .GetStrength(backboneType + BackboneTypeEnum.X + BackboneTypeEnum.Base + BackboneTypeEnum.Ratio)
                lBaseShearRatioCsY = .GetStrength(backboneType + BackboneTypeEnum.Y + BackboneTypeEnum.Base + BackboneTypeEnum.Ratio)
                'FEMA 310 10.6.4 Torsional Strength ratio Ct
                lEccentricity = .Eccentricity(backboneType)
                lEccentricityAbs = .EccentricityAbs(backboneType)
                ' Each eccentricity component is multiplied by the strength in the other
                ' direction. For example, |e| = (2, 3) with a Y strength of 100 and an X strength
                ' of 50 gives 2*100 + 3*50 = 350.
                lTorsionDemandTau = lEccentricityAbs(0) * .GetStrength(backboneType + BackboneTypeEnum.Y) _
                        + lEccentricityAbs(1) * .GetStrength(backboneType + BackboneTypeEnum.X)
                lTorsionStrengthT = .GetStrength(backboneType + BackboneTypeEnum.Torsional + BackboneTypeEnum.Strength)
                ' Capped at 1.4. For example, tau = 50 over T = 40 gives 1.25, while 70 over 40
                ' gives 1.75, which is reduced to 1.4. A zero T with a positive tau gives positive
                ' infinity, which the cap also reduces to 1.4.
                lTorsionRatioCt = Math.Min(1.4, lTorsionDemandTau / lTorsionStrengthT)
            End With

            'FEMA310 10.6.6 story strength ratio determination
            Dim isFirst = True
            ' Only Middle levels take part. The first one seeds both directions, and later levels
            ' replace a direction only when their carrying ratio is strictly lower, so on a tie
            ' the earlier level wins. For example, Cu values of 0.30, 0.25 and 0.25 make the
            ' second level control. Upper-level values are read from the Original backbone whether
            ' or not this set is after retrofit.
            For Each lvl In .Levels
                If lvl.LevelType = LevelTypeEnum.Middle Then
                    If isFirst Then
                        lUpperStrengthRatioAuX = lvl.GetStrength(BackboneTypeEnum.Original + BackboneTypeEnum.X + BackboneTypeEnum.Ratio)
                        lUpperStrengthRatioAuY = lvl.GetStrength(BackboneTypeEnum.Original + BackboneTypeEnum.Y + BackboneTypeEnum.Ratio)
                        lUpperStrengthRatioCuX = lvl.GetStrength(BackboneTypeEnum.Original + BackboneTypeEnum.X + BackboneTypeEnum.Carrying + BackboneTypeEnum.Ratio)
                        lUpperStrengthRatioCuY = lvl.GetStrength(BackboneTypeEnum.Original + BackboneTypeEnum.Y + BackboneTypeEnum.Carrying + BackboneTypeEnum.Ratio)
                        lControllingUpperLevelX = lvl
                        lControllingUpperLevelY = lvl
                        isFirst = False
                    Else
                        ' Au is taken from the same level that sets the minimum Cu, so Au is not
                        ' necessarily the smallest Au among the levels.
                        If lUpperStrengthRatioCuX > lvl.GetStrength(BackboneTypeEnum.Original + BackboneTypeEnum.X + BackboneTypeEnum.Carrying + BackboneTypeEnum.Ratio) Then
                            lUpperStrengthRatioAuX = lvl.GetStrength(BackboneTypeEnum.Original + BackboneTypeEnum.X + BackboneTypeEnum.Ratio)
                            lUpperStrengthRatioCuX = lvl.GetStrength(BackboneTypeEnum.Original + BackboneTypeEnum.X + BackboneTypeEnum.Carrying + BackboneTypeEnum.Ratio)
                            lControllingUpperLevelX = lvl
                        End If
                        If lUpperStrengthRatioCuY > lvl.GetStrength(BackboneTypeEnum.Original + BackboneTypeEnum.Y + BackboneTypeEnum.Carrying + BackboneTypeEnum.Ratio) Then
                            lUpperStrengthRatioAuY = lvl.GetStrength(BackboneTypeEnum.Original + BackboneTypeEnum.Y + BackboneTypeEnum.Ratio)
                            lUpperStrengthRatioCuY = lvl.GetStrength(BackboneTypeEnum.Original + BackboneTypeEnum.Y + BackboneTypeEnum.Carrying + BackboneTypeEnum.Ratio)
                            lControllingUpperLevelY = lvl
                        End If
                    End If
                End If
            Next

            'FEMA310 10.6.7 weak story strength ratio
            lWeakStoryRatioAwX = lBaseShearRatioCsX / lUpperStrengthRatioAuX
            lWeakStoryRatioAwY = lBaseShearRatioCsY / lUpperStrengthRatioAuY
            lWeakStoryRatioCwX = lBaseShearRatioCsX / lUpperStrengthRatioCuX
            lWeakStoryRatioCwY = lBaseShearRatioCsY / lUpperStrengthRatioCuY

            'Median Spectral Capacity
            lMedianSpectralCapacityODX = DocumentForm.GetSpectralCapacity(Me, BackboneTypeEnum.X, DriftCriteriaEnum.OD, POEEnum.P50)
            lMedianSpectralCapacityODY = DocumentForm.GetSpectralCapacity(Me, BackboneTypeEnum.Y, DriftCriteriaEnum.OD, POEEnum.P50)
            lMedianSpectralCapacityOSLX = DocumentForm.GetSpectralCapacity(Me, BackboneTypeEnum.X, DriftCriteriaEnum.OSL, POEEnum.P50)
            lMedianSpectralCapacityOSLY = DocumentForm.GetSpectralCapacity(Me, BackboneTypeEnum.Y, DriftCriteriaEnum.OSL, POEEnum.P50)

            ' The dispersions are computed after the medians and before the probability calls that
            ' take them as inputs.
            lBetaX = DocumentForm.GetLogNormalStdDev(Me, BackboneTypeEnum.X)
            lBetaY = DocumentForm.GetLogNormalStdDev(Me, BackboneTypeEnum.Y)

            ' These use the same routine as the medians but with the building's POEMode in place
            ' of P50.
            lPxxSpectralCapacityODX = DocumentForm.GetSpectralCapacity(Me, BackboneTypeEnum.X, DriftCriteriaEnum.OD, .POEMode)
            lPxxSpectralCapacityODY = DocumentForm.GetSpectralCapacity(Me, BackboneTypeEnum.Y, DriftCriteriaEnum.OD, .POEMode)
            lPxxSpectralCapacityOSLX = DocumentForm.GetSpectralCapacity(Me, BackboneTypeEnum.X, DriftCriteriaEnum.OSL, .POEMode)
            lPxxSpectralCapacityOSLY = DocumentForm.GetSpectralCapacity(Me, BackboneTypeEnum.Y, DriftCriteriaEnum.OSL, .POEMode)

            ' Each call compares the building's short-period MCE acceleration with one median
            ' capacity and its direction's dispersion, and writes the probability into the given
            ' field. The checks run in a fixed order, and the first failure stops the method, so
            ' the later probabilities and the combined maxima are not updated.
            If Not DocumentForm.GetPOE(Building.ShortPeriodMCEAcceleration, lMedianSpectralCapacityODX, lBetaX, lPOEODX) Then
                errMsg = "Could not compute probability of exceedance for X-Direction, OD."
                Return False
            End If
            If Not DocumentForm.GetPOE(Building.ShortPeriodMCEAcceleration, lMedianSpectralCapacityODY, lBetaY, lPOEODY) Then
                errMsg = "Could not compute probability of exceedance for Y-Direction, OD."
                Return False
            End If
            If Not DocumentForm.GetPOE(Building.ShortPeriodMCEAcceleration, lMedianSpectralCapacityOSLX, lBetaX, lPOEOSLX) Then
                errMsg = "Could not compute probability of exceedance for X-Direction, OSL."
                Return False
            End If
            If Not DocumentForm.GetPOE(Building.ShortPeriodMCEAcceleration, lMedianSpectralCapacityOSLY, lBetaY, lPOEOSLY) Then
                errMsg = "Could not compute probability of exceedance for Y-Direction, OSL."
                Return False
            End If
            ' The worse direction governs; for example, X = 0.12 and Y = 0.08 give a combined
            ' 0.12.
            lPOEOD = Math.Max(lPOEODX, lPOEODY)
            lPOEOSL = Math.Max(lPOEOSLX, lPOEOSLY)
        End With
        Return True
    End Function
    ''' <summary>
    ''' Does not compute anything; CalculateData must be called on the new instance before its
    ''' results are read.
    ''' </summary>
    Public Sub New(bldg As DocumentForm, afterRetrofit As Boolean)
        lBuilding = bldg
        lAfterRetrofit = afterRetrofit
    End Sub
#End Region

End Class
