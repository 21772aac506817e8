Imports MainClassLibrary
Imports WeakStoryTool

''' <summary>
''' The program's own types as its jobs use them.
''' </summary>
Public Class AnalysisTests

    ''' <summary>
    ''' The custom backbone grid binds its columns to "PropertyValue(Deformations)" and
    ''' "PropertyValue(Forces)" of the wrapper's rows; its cells read and write them by reflection.
    ''' </summary>
    <Fact>
    Public Sub CustomBackboneGridRowsEditTheLiveCurve()
        Dim b As New BackboneCurve()
        Dim w As New ArrayPropertyWrapper(b, "Deformations", "Forces")
        Dim changes As Integer
        AddHandler w.PropertyValueChanged, Sub(s, e) changes += 1

        Assert.Equal(BackboneCurve.PointCount, w.BindableList.Count)
        Assert.True(Reflection.SetPropertyValue(w.BindableList(3), "PropertyValue(Forces)", "12.5"))
        Assert.Equal(12.5, b.Force(3))
        Assert.Equal(1, changes)

        ' A template matched onto the curve shows in the rows.
        BackboneCurve.Match(BackboneCurve.CreateFromTemplate(100, 50, 2, 60), b)
        Assert.Equal(0.5, Reflection.GetPropertyValue(w.BindableList(1), "PropertyValue(Deformations)"))
        Assert.Equal(60.0, Reflection.GetPropertyValue(w.BindableList(3), "PropertyValue(Forces)"))
    End Sub

    ''' <summary>
    ''' A two-story box, 30 x 40 ft, 35 psf on each floor (W = 84 kips, 42 above the middle
    ''' story): X walls of GWB and Y walls of WSP on the ground, STUCCO+GWB all round above. The
    ''' hold-downs give Qot = 1, so a wall's curve is its length (ft) x the unit curve (plf) / 1000.
    ''' </summary>
    Private Shared Function WeakStoryBuilding(mf As MainForm, sd As Double) As DocumentForm
        mf.Show()
        Dim d As DocumentForm = mf.ActiveDocument
        Dim a As New List(Of SheathingAssembly)
        For Each spec As String In {"GWB", "STUCCO+GWB", "WSP"}
            a.Add(d.SheathingAssemblies.GetNew)
            d.SheathingAssemblies.Add(a.Last)
            a.Last.AssemblySpec = spec
        Next
        For i As Integer = 0 To 1
            d.ActiveLevel = d.Levels(i)
            If i > 0 Then AssemblyAnalysisTests.AddShape(d, 360, 480)
            d.ActiveAssembly = a(i)
            AssemblyAnalysisTests.AddWall(d, 0, 0, 360, 0, 10000) : AssemblyAnalysisTests.AddWall(d, 360, 480, 0, 480, 10000)
            d.ActiveAssembly = a(2 - i)
            AssemblyAnalysisTests.AddWall(d, 360, 0, 360, 480, 10000) : AssemblyAnalysisTests.AddWall(d, 0, 480, 0, 0, 10000)
        Next
        d.ActiveLevel = d.Levels(2)
        AssemblyAnalysisTests.AddShape(d, 360, 480)
        Return Analyzed(d, sd)
    End Function

    Private Shared Function Analyzed(d As DocumentForm, sd As Double) As DocumentForm
        d.ShortPeriodMCEAcceleration = sd
        d.Analyze()
        Assert.True(d.IsAnalysisValid, d.ValidationLog)
        Return d
    End Function

    ''' <summary>
    ''' The analysis of WeakStoryBuilding, worked by hand from the sample data files.
    ''' </summary>
    <Fact>
    Public Sub BuildingAnalysisFromLevelsWallsAndAssemblies()
        Using mf As New MainForm
            Dim d As DocumentForm = WeakStoryBuilding(mf, 0.5)
            Dim g As GroundLevel = d.GroundLevel, m As LevelBase = d.Levels(1)
            ' Summed per direction: 60 ft of GWB along X and 80 ft of WSP along Y below, 60 and
            ' 80 ft of STUCCO+GWB above.
            Assert.Equal(New Double() {0, 3.6, 5.4, 6, 5.4, 4.5, 3.6, 2.7, 1.5, 0.6}, g.GetBackbone(BackboneTypeEnum.Original Or BackboneTypeEnum.X).Forces.Select(Function(f) Math.Round(f, 9)))
            Assert.Equal(54.4, g.GetStrength(BackboneTypeEnum.Original Or BackboneTypeEnum.Y), 9)
            Assert.Equal(25.8, m.GetStrength(BackboneTypeEnum.Original Or BackboneTypeEnum.X), 9)
            Assert.Equal(34.4, m.GetStrength(BackboneTypeEnum.Original Or BackboneTypeEnum.Y), 9)
            ' Ratios V / W of the building, and V / W carried by the story.
            Assert.Equal(6 / 84, g.GetStrength(BackboneTypeEnum.Original Or BackboneTypeEnum.AX), 9)
            Assert.Equal(25.8 / 84, m.GetStrength(BackboneTypeEnum.Original Or BackboneTypeEnum.AX), 9)
            Assert.Equal(25.8 / 42, m.GetStrength(BackboneTypeEnum.Original Or BackboneTypeEnum.CX), 9)

            Dim ev As EvaluationSet = d.EvaluationSetBeforeRetrofit
            ' Cd = F(3 %) / Vmax: 45 / 100 for GWB, 680 / 680 for WSP.
            Assert.Equal(0.45, ev.DegradationRatioCd(BackboneTypeEnum.X), 9)
            Assert.Equal(1.0, ev.DegradationRatioCd(BackboneTypeEnum.Y), 9)
            ' Sc = Cd^3 Sc(Cd = 1) + (1 - Cd^3) Sc(general), each (alphaU + alphaW Aw) Qs Au^gammaU
            ' from the OSL rows; the box has no eccentricity, so Ct = 0.
            Dim qs As Double = 0.55 + 0.0047 * 108, au As Double = 25.8 / 84, aw As Double = 6 / 25.8, c3 As Double = 0.45 ^ 3
            Dim s1 As Double = (1.2 + 0.3 * aw) * qs * au ^ 0.5, s0 As Double = (0.8 + 0.2 * aw) * qs * au ^ 0.4
            Assert.Equal(c3 * s1 + (1 - c3) * s0, ev.MedianSpectralCapacity(BackboneTypeEnum.X, DriftCriteriaEnum.OSL), 9)
            ' POE of Sd, lognormal about the median with beta = 0.5 Cd + 0.6 (1 - Cd).
            Assert.Equal(Math1.LogNormalCDF(0.5, Math.Log(c3 * s1 + (1 - c3) * s0), 0.555), ev.POE(BackboneTypeEnum.X, DriftCriteriaEnum.OSL), 9)
            ' At the chosen POE (P20) each part takes its factor from X_Xmean.txt; Cd = 1 in Y.
            Assert.Equal(c3 * s1 * 0.657 + (1 - c3) * s0 * 0.604, ev.PxxSpectralCapacity(BackboneTypeEnum.X, DriftCriteriaEnum.OSL), 9)
            Assert.Equal((1.2 + 0.3 * 54.4 / 34.4) * qs * (34.4 / 84) ^ 0.5 * 0.657, ev.PxxSpectralCapacity(BackboneTypeEnum.Y, DriftCriteriaEnum.OSL), 9)
            d.POEMode = POEEnum.P10
            Analyzed(d, 0.5)
            Assert.Equal(c3 * s1 * 0.527 + (1 - c3) * s0 * 0.464, ev.PxxSpectralCapacity(BackboneTypeEnum.X, DriftCriteriaEnum.OSL), 9)
        End Using
    End Sub

    ''' <summary>
    ''' EvaluateRetrofit on WeakStoryBuilding. X: Sc(P20, OSL) = 0.351, so Sd 0.3 passes and 0.5
    ''' fails. Y: the ground story (54.4 kips) is above 1.1 Vr,max = 1.1 (0.11 Au + 1.22) 34.4 =
    ''' 47.9 kips, too strong to be rated, and a retrofit there is not evaluated.
    ''' </summary>
    <Fact>
    Public Sub RetrofitEvaluationFlagsOfAdequateAndInadequateBuilding()
        Using mf As New MainForm
            Dim d As DocumentForm = WeakStoryBuilding(mf, 0.3)
            Dim tooStrong As EvaluationStatusEnum = EvaluationStatusEnum.ExistingTooStrong Or EvaluationStatusEnum.ExistingPerformanceNotAdequate Or EvaluationStatusEnum.OtherMeasuresRequired
            Assert.Equal(EvaluationStatusEnum.ExistingPerformanceAdequate, d(BackboneTypeEnum.X))
            Assert.Equal(tooStrong, d(BackboneTypeEnum.Y))
            Analyzed(d, 0.5)
            Assert.Equal(EvaluationStatusEnum.ExistingPerformanceNotAdequate, d(BackboneTypeEnum.X))
            Assert.Equal("No retrofit modeled.", d.RetrofitInadequteReason(BackboneTypeEnum.X))

            ' Retrofit walls of WSP on the centre lines, 30 ft along X and 10 ft along Y.
            Dim r As SheathingAssembly = d.SheathingAssemblies.GetNew
            d.SheathingAssemblies.Add(r)
            r.AssemblyType = SheathingAssembly.AssemblyTypeEnum.Retrofit
            r.AssemblySpec = "WSP"
            d.ActiveAssembly = r
            d.ActiveLevel = d.GroundLevel
            AssemblyAnalysisTests.AddWall(d, 0, 240, 360, 240)
            AssemblyAnalysisTests.AddWall(d, 180, 60, 180, 180)
            Analyzed(d, 0.5)
            ' X after retrofit: 23.4 kips, between Vr,min = 9.8 and 1.1 Vr,max = 35.6; Sc = 0.560.
            Assert.Equal(EvaluationStatusEnum.ExistingPerformanceNotAdequate Or EvaluationStatusEnum.RetrofitInStrengthRange Or
                         EvaluationStatusEnum.RetrofitPerformanceNeedsJudgement Or EvaluationStatusEnum.RetrofitPerformanceAdequate, d(BackboneTypeEnum.X))
            Assert.Equal(tooStrong Or EvaluationStatusEnum.NotEvaluated, d(BackboneTypeEnum.Y))
            ' Of SIDING: 7.05 kips, below 0.9 Vr,max = 29.1, and Sc = 0.384.
            r.AssemblySpec = "SIDING"
            Analyzed(d, 0.5)
            Assert.Equal(EvaluationStatusEnum.ExistingPerformanceNotAdequate Or EvaluationStatusEnum.RetrofitPerformanceNotAdequate, d(BackboneTypeEnum.X))
            ' Of WSP with 10 ft more: 30.0 kips, in range, but for Sd = 1.5 even the median falls short.
            r.AssemblySpec = "WSP"
            AssemblyAnalysisTests.AddWall(d, 0, 300, 120, 300)
            Analyzed(d, 1.5)
            Assert.Equal(EvaluationStatusEnum.ExistingPerformanceNotAdequate Or EvaluationStatusEnum.RetrofitInStrengthRange Or
                         EvaluationStatusEnum.RetrofitPerformanceNeedsJudgement Or EvaluationStatusEnum.OtherMeasuresRequired, d(BackboneTypeEnum.X))
            Assert.Contains("Sm, OSL ( = " & d.EvaluationSetAfterRetrofit.MedianSpectralCapacity(BackboneTypeEnum.X, DriftCriteriaEnum.OSL).ToString("0.000") & ")", d.RetrofitInadequteReason(BackboneTypeEnum.X))
        End Using
    End Sub

End Class
