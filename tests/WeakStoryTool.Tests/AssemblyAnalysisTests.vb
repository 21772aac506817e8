Imports System.Reflection
Imports WF = System.Windows.Forms
Imports MainClassLibrary
Imports WeakStoryTool

''' <summary>
''' Building properties, sheathing assemblies, the analysis and its summary, reached as the user
''' reaches them: MainForm's toolbar, the document's views and their dialogs.
''' </summary>
Public Class AssemblyAnalysisTests

    Friend Shared Sub AddWall(d As DocumentForm, x0 As Double, y0 As Double, x1 As Double, y1 As Double, Optional holdDown As Double = 0)
        Dim w As New eShearwall(d.CadPanel.CurrentEntityList)
        w.Open()
        Vector2d.Assign(New Vector2d(x0, y0), w.Point0)
        Vector2d.Assign(New Vector2d(x1, y1), w.Point1)
        w.SheathingAssembly = d.ActiveAssembly
        If (d.ActiveAssembly.AssemblyType And SheathingAssembly.AssemblyTypeEnum.Retrofit) <> 0 Then holdDown = 10000
        w.HoldDownStrength = holdDown
        w.Close()
        d.CadPanel.CurrentEntityList.Open()
        d.CadPanel.CurrentEntityList.Add(w)
        d.CadPanel.CurrentEntityList.Close()
    End Sub

    Friend Shared Sub AddShape(d As DocumentForm, w As Double, h As Double)
        Dim s As New eLevel(d.CadPanel.CurrentEntityList)
        s.Open()
        eLevel.AddPointRange(s, {New Vector2d(0, 0), New Vector2d(w, 0), New Vector2d(w, h), New Vector2d(0, h)})
        s.Close()
        d.BeginEdit()
        d.ActiveLevel.CadShape = s
        d.CadPanel.CurrentEntityList.Open()
        d.CadPanel.CurrentEntityList.Add(s)
        d.CadPanel.CurrentEntityList.Close()
        d.EndEdit("")
    End Sub

    ''' <summary>
    ''' The program's first document as a two-story box, 30 x 40 ft, with walls of one assembly
    ''' on all four sides of both stories.
    ''' </summary>
    Private Shared Function NewBuilding(mf As MainForm, spec As String) As DocumentForm
        mf.Show()
        Dim d As DocumentForm = mf.ActiveDocument
        Dim a As SheathingAssembly = d.SheathingAssemblies.GetNew
        d.SheathingAssemblies.Add(a)
        a.AssemblySpec = spec
        For Each i As Integer In {0, 1}
            d.ActiveLevel = d.Levels(i)
            If i > 0 Then AddShape(d, 360, 480)
            AddWall(d, 0, 0, 360, 0) : AddWall(d, 360, 0, 360, 480)
            AddWall(d, 360, 480, 0, 480) : AddWall(d, 0, 480, 0, 0)
        Next
        d.ActiveLevel = d.Levels(2)
        AddShape(d, 360, 480)
        Return d
    End Function

    <Fact>
    Public Sub BuildingPropertiesReachTheDocument()
        Using mf As New MainForm
            mf.Show()
            Dim d As DocumentForm = mf.ActiveDocument
            Find(Of WF.Control)(d, "tbStories").Text = "3"
            Find(Of WF.Control)(d, "tbWallWidth").Text = "4"
            d.ValidateChildren()
            Assert.Equal(4, d.NumberOfLevels)
            Assert.Equal("Bottom Middle Middle Top", String.Join(" ", d.Levels.Cast(Of LevelBase).Select(Function(l) l.LevelType.ToString)))
            Assert.Equal(4.0, d.WallWidth)

            ' The Sms found by zip code (Ss 0.22 g, site class D) becomes the spectral demand. Shown
            ' reads the Ss table with a progress bar, whose DoEvents can run the timer first: wait.
            OnDialog(Of SmsLookupForm)(Sub(f)
                                           Find(Of WF.Control)(f, "tbZipCode").Text = "2134"
                                           f.ValidateChildren()
                                           Find(Of WF.Button)(f, "OK_Button").PerformClick()
                                       End Sub, Sub() Find(Of WF.Button)(d, "bCalcSms").PerformClick(),
                                       Function(f) CBool(GetType(SmsLookupForm).GetField("isLoaded", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
            d.ValidateChildren()
            Assert.Equal(0.352, d.ShortPeriodMCEAcceleration, 6)

            Dim bp As WF.Control = Find(Of WF.Control)(d, "bExpand").Parent
            Dim h As Integer = bp.Height
            Find(Of WF.Button)(d, "bExpand").PerformClick()
            Assert.Equal(30, bp.Height)
            Find(Of WF.Button)(d, "bExpand").PerformClick()
            Assert.Equal(h, bp.Height)
        End Using
    End Sub

    ''' <summary>
    ''' New adds a blank (invalid) assembly; its spec is then built in the dialog behind the
    ''' cell's "..." button: WSP picked twice gives "(2)WSP".
    ''' </summary>
    <Fact>
    Public Sub NewAssemblySpecBuiltInDialog()
        Using mf As New MainForm
            mf.Show()
            Dim d As DocumentForm = mf.ActiveDocument
            Tool(mf, "bView1").PerformClick()
            Find(Of WF.Button)(d, "bAddNew").PerformClick()
            Dim a As SheathingAssembly = d.SheathingAssemblies(0)
            Assert.False(a.IsValid)

            Dim g As WF.DataGridView = Find(Of WF.DataGridView)(d, "dgvAssemblies")
            OnDialog(Of EditAssemblySpecDialog)(Sub(f)
                                                     Find(Of WF.ListBox)(f, "lbSheathingLayers").SelectedIndex = 3
                                                     Find(Of WF.Button)(f, "bAdd").PerformClick()
                                                     Find(Of WF.Button)(f, "bAdd").PerformClick()
                                                     Find(Of WF.Button)(f, "OK_Button").PerformClick()
                                                 End Sub, Sub() ClickCellButton(g, g.Columns("Assembly").Index, 0))
            Assert.Equal("(2)WSP", a.AssemblySpec)
            Assert.True(a.IsValid)
            Assert.Equal(1360.0, a.Fmax)
        End Using
    End Sub

    ''' <summary>
    ''' Delete on a selected row removes the assembly; its walls drop it and the input turns
    ''' invalid.
    ''' </summary>
    <Fact>
    Public Sub DeletedAssemblyRowLeavesWallsWithout()
        Using mf As New MainForm
            Dim d As DocumentForm = NewBuilding(mf, "GWB")
            Tool(mf, "bView1").PerformClick()
            Dim g As WF.DataGridView = Find(Of WF.DataGridView)(d, "dgvAssemblies")
            g.Rows(0).Selected = True
            GetType(WF.Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(g, {New WF.KeyEventArgs(WF.Keys.Delete)})
            Assert.Equal(0, d.SheathingAssemblies.Count)
            Assert.Null(d.Levels(0).Shearwalls(0).SheathingAssembly)
            Assert.False(d.IsValid)
        End Using
    End Sub

    ''' <summary>
    ''' Editing the type cell starts from the assembly's own type, so leaving it keeps it.
    ''' </summary>
    <Fact>
    Public Sub AssemblyTypeCellKeepsTypeWhenEdited()
        Using mf As New MainForm
            mf.Show()
            Dim d As DocumentForm = mf.ActiveDocument
            Tool(mf, "bView1").PerformClick()
            Find(Of WF.Button)(d, "bAddNew").PerformClick()
            Dim a As SheathingAssembly = d.SheathingAssemblies(0)
            a.AssemblyType = SheathingAssembly.AssemblyTypeEnum.Retrofit
            Dim g As WF.DataGridView = Find(Of WF.DataGridView)(d, "dgvAssemblies")
            g.CurrentCell = g(g.Columns("Assembly Type").Index, 0)
            g.BeginEdit(True)
            Assert.Equal("Retrofit using standard layers", g.EditingControl.Text)
            g.EndEdit()
            Assert.Equal(SheathingAssembly.AssemblyTypeEnum.Retrofit, a.AssemblyType)
        End Using
    End Sub

    ''' <summary>
    ''' The console of the General view's CAD panel keeps the focus under Mono when the view is
    ''' left; a click on the spec cell takes it, so typed keys reach the cell.
    ''' </summary>
    <Fact>
    Public Sub ClickOnSpecCellTakesTheKeysFromTheHiddenConsole()
        Using mf As New MainForm
            mf.Show()
            Dim d As DocumentForm = mf.ActiveDocument
            d.CadPanel.Console.Focus()
            Tool(mf, "bView1").PerformClick()
            Find(Of WF.Button)(d, "bAddNew").PerformClick()
            Dim g As WF.DataGridView = Find(Of WF.DataGridView)(d, "dgvAssemblies")
            Dim r As Rectangle = g.GetCellDisplayRectangle(g.Columns("Assembly").Index, 0, False)
            GetType(WF.DataGridView).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(g, {New WF.MouseEventArgs(WF.MouseButtons.Left, 1, r.X + 5, r.Y + 5, 0)})
            Assert.True(g.ContainsFocus)
            Assert.False(d.CadPanel.Console.Focused)
        End Using
    End Sub

    ''' <summary>
    ''' A custom-backbone assembly opens the custom form instead; a template curve made there
    ''' reaches the assembly on OK.
    ''' </summary>
    <Fact>
    Public Sub CustomBackboneFromTemplateReachesAssemblyOnOk()
        Using mf As New MainForm
            mf.Show()
            Dim d As DocumentForm = mf.ActiveDocument
            Tool(mf, "bView1").PerformClick()
            Find(Of WF.Button)(d, "bAddNew").PerformClick()
            Dim a As SheathingAssembly = d.SheathingAssemblies(0)
            a.AssemblyType = SheathingAssembly.AssemblyTypeEnum.CustomBackbone
            Dim g As WF.DataGridView = Find(Of WF.DataGridView)(d, "dgvAssemblies")
            OnDialog(Of CustomAssemblyForm)(Sub(f)
                                                Assert.False(Find(Of WF.Button)(f, "bOK").Enabled)
                                                OnDialog(Of BackboneTemplateForm)(Sub(t) Find(Of WF.Button)(t, "OK_Button").PerformClick(),
                                                                                  Sub() Find(Of WF.Button)(f, "bTemplate").PerformClick())
                                                Find(Of WF.Button)(f, "bOK").PerformClick()
                                            End Sub, Sub() ClickCellButton(g, g.Columns("Assembly").Index, 0))
            ' The template's defaults: K 30, Fy 25, Du 5, Fu 35, absolute forces.
            Assert.Equal(BackboneCurve.CreateFromTemplate(30, 25, 5, 35).Forces, a.Backbone.Forces)
            Assert.Equal(SheathingAssembly.AssemblyTypeEnum.CustomBackbone Or SheathingAssembly.AssemblyTypeEnum.AbsoluteForceBackbone, a.AssemblyType)
            Assert.True(a.IsValid)
        End Using
    End Sub

    ''' <summary>
    ''' ComposeBackbone: with a structural panel the larger of (panel + half finish) and (finish +
    ''' half panel); a retrofit must keep 80 % of its peak at 3 % drift; a bad count or an unknown
    ''' layer is refused.
    ''' </summary>
    <Fact>
    Public Sub AssemblySpecRules()
        Using mf As New MainForm
            mf.Show()
            Dim d As DocumentForm = mf.ActiveDocument
            Dim a As SheathingAssembly = d.SheathingAssemblies.GetNew
            d.SheathingAssemblies.Add(a)
            a.AssemblySpec = "stucco + wsp"
            ' At 1 % drift: STUCCO 330, WSP 450 plf: 450 + 165 beats 330 + 225.
            Assert.Equal(615.0, a.Backbone.Force(3))
            Assert.Equal(SheathingAssembly.SheathingCombinationEnum.HalfFinishAllStructural, a.SheathingCombination)
            ' Two STUCCO and half a WSP (885 at 1 %) peak above WSP and one STUCCO (870 at 2 %).
            a.AssemblySpec = "(2)STUCCO+WSP"
            Assert.Equal(885.0, a.Backbone.Force(3))
            Assert.Equal(SheathingAssembly.SheathingCombinationEnum.AllFinishHalfStructural, a.SheathingCombination)
            a.AssemblySpec = "(2)GWB+SIDING"
            Assert.Equal(235.0, a.Backbone.Force(3))
            Assert.Equal(SheathingAssembly.SheathingCombinationEnum.AllOfAll, a.SheathingCombination)

            a.AssemblyType = SheathingAssembly.AssemblyTypeEnum.Retrofit
            a.AssemblySpec = "STUCCO"
            Assert.False(a.IsValid)
            a.AssemblySpec = "WSP"
            Assert.True(a.IsValid)
            a.AssemblySpec = "(x)WSP"
            Assert.False(a.IsValid)
            a.AssemblySpec = "WSP+PLASTER"
            Assert.Equal("Sheathing layer 'PLASTER' not defined.", a.Status)
            Dim msg As String = ""
            Assert.False(SheathingAssembly.CheckIfAssemblySpecValid("WSP+PLASTER", d, msg))
            Assert.Equal("Sheathing layer 'PLASTER' not defined.", msg)
        End Using
    End Sub

    ''' <summary>
    ''' Analyze on a valid building: strengths, ratios and the lognormal POE in the logs, the
    ''' status label, and Summary enabled. Numbers follow from the sample data files.
    ''' </summary>
    <Fact>
    Public Sub AnalysisOfValidBuildingWritesLogs()
        Using mf As New MainForm
            Dim d As DocumentForm = NewBuilding(mf, "STUCCO+GWB")
            Assert.True(d.IsValid, d.ValidationLog)
            Assert.True(Tool(mf, "bAnalyze").Enabled)
            Tool(mf, "bAnalyze").PerformClick()
            Assert.True(d.IsAnalysisValid, d.ValidationLog)
            Assert.True(Tool(mf, "bView3").Enabled)
            Assert.StartsWith("Input status: OK. Analysis complete.", Tool(mf, "lblBuildingStatus").Text)
            Dim es As EvaluationSet = d.EvaluationSetBeforeRetrofit
            ' W = 2 x 1200 ft2 x 35 psf; Cd = F(3 %) / Fmax = 195 / 430 for every wall.
            Assert.Equal(84.0, d.Weight, 6)
            Assert.Equal(195 / 430, es.DegradationRatioCd(BackboneTypeEnum.X), 6)
            Assert.Equal(d.GroundLevel.GetStrength(BackboneTypeEnum.Original Or BackboneTypeEnum.X) / 84, es(BackboneTypeEnum.X), 6)
            Assert.Equal(0.5 * es.DegradationRatioCd(BackboneTypeEnum.X) + 0.6 * (1 - es.DegradationRatioCd(BackboneTypeEnum.X)), es.Beta(BackboneTypeEnum.X), 6)
            Assert.Equal(Math1.LogNormalCDF(1, Math.Log(es.MedianSpectralCapacity(BackboneTypeEnum.X, DriftCriteriaEnum.OSL)), es.Beta(BackboneTypeEnum.X)), es.POE(BackboneTypeEnum.X, DriftCriteriaEnum.OSL), 9)
            Assert.StartsWith("Evaluation Log---", d.EvaluationLog)
            Assert.Contains(vbLf & "X-Direction: Existing performance is NOT ADEQUATE; No retrofit modeled." & vbLf, d.EvaluationLog)
            Assert.Contains(vbLf & "Y-Direction-----", d.PerformanceLog)
            Assert.False(Tool(mf, "bAnalyze").Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' A retrofit wall in X only: no added strength in Y leaves Y's least eccentricity as it is,
    ''' and the log is written. Auto-Analyze reruns on each change.
    ''' </summary>
    <Fact>
    Public Sub RetrofitInOneDirectionIsAnalyzedWithAutoAnalyze()
        Using mf As New MainForm
            Dim d As DocumentForm = NewBuilding(mf, "STUCCO+GWB")
            CType(Tool(mf, "bAutoAnalyze"), WF.ToolStripButton).PerformClick()
            Assert.True(d.IsAnalysisValid)
            Dim r As SheathingAssembly = d.SheathingAssemblies.GetNew
            d.SheathingAssemblies.Add(r)
            r.AssemblyType = SheathingAssembly.AssemblyTypeEnum.Retrofit
            r.AssemblySpec = "WSP"
            d.ActiveAssembly = r
            d.ActiveLevel = d.Levels(0)
            AddWall(d, 40, 0, 100, 0)
            Assert.True(d.IsAnalysisValid, d.ValidationLog)
            Assert.True(d.HasRetrofit(BackboneTypeEnum.X))
            Assert.False(d.HasRetrofit(BackboneTypeEnum.Y))
            Assert.Equal(0.0, d.GroundLevel.EccentricityMin(0))
            Assert.Contains("After Retrofit", d.EvaluationLog)
        End Using
    End Sub

    ''' <summary>
    ''' The Summary view shows the logs and one curve per story, and a new POE from its combo
    ''' reruns the analysis.
    ''' </summary>
    <Fact>
    Public Sub SummaryShowsAnalysisAndPoeComboReanalyzes()
        Using mf As New MainForm
            Dim d As DocumentForm = NewBuilding(mf, "STUCCO+GWB")
            Tool(mf, "bAnalyze").PerformClick()
            Tool(mf, "bView3").PerformClick()
            Assert.Equal(d.EvaluationLog.Replace(vbLf, ""), Find(Of WF.RichTextBox)(d, "tbSummary").Text.Replace(vbCr, "").Replace(vbLf, ""))
            Assert.Equal(2, Find(Of Charting.ChartPanel)(d, "ChartX").Chart.SeriesCollection.Count)

            Dim cob As ComboBoxEnum = Find(Of ComboBoxEnum)(d, "cobPOE")
            cob.SelectedEnumValue = POEEnum.P10
            GetType(WF.ComboBox).GetMethod("OnSelectionChangeCommitted", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(cob, {EventArgs.Empty})
            Assert.Equal(POEEnum.P10, d.POEMode)
            Assert.True(d.IsAnalysisValid)
            Assert.Contains("Spectral Capacity (Sc: P10, OSL)", Find(Of WF.RichTextBox)(d, "tbSummary").Text)
        End Using
    End Sub

    ''' <summary>
    ''' The absolute response of an oscillator is its relative response plus the scaled ground
    ''' motion of the same step, and the peaks are taken over the whole series.
    ''' </summary>
    <Fact>
    Public Sub SdofAbsoluteResponseAddsScaledGroundMotionOfTheSameStep()
        Dim ground As ResponseRecord = ResponseRecord.GetNewResponseRecord("g", 0.01, {0.0, 0.5, 1.0, 0.5, 0.0, -0.5})
        Dim r As SDOFResponseRecord = SDOFResponseRecord.CalculateSDOFResponseRecord(ground, 0.05, 2.0, 0.5)
        For i As Integer = 1 To 5
            Assert.Equal(r.RelativeAccelerations(i) + 2.0 * ground.Accelerations(i), r.Accelerations(i), 12)
            Assert.Equal(r.RelativeVelocities(i) + 2.0 * ground.Velocities(i), r.Velocities(i), 12)
            Assert.Equal(r.RelativeDisplacements(i) + 2.0 * ground.Displacements(i), r.Displacements(i), 12)
        Next
        Assert.Equal(r.AccelerationsArray.Max(Function(a) Math.Abs(a)), r.Amax, 12)
        Assert.Equal(r.Velocities.Max(Function(v) Math.Abs(v)), r.Vmax, 12)
    End Sub

    ''' <summary>
    ''' The spring force of each step is the stiffness times the relative displacement of that step.
    ''' </summary>
    <Fact>
    Public Sub SdofForceOfEachStepFollowsItsDisplacement()
        Dim ground As ResponseRecord = ResponseRecord.GetNewResponseRecord("g", 0.01, {0.0, 0.5, 1.0, 0.5, 0.0, -0.5})
        Dim r As SDOFResponseRecord = SDOFResponseRecord.CalculateSDOFResponseRecord(ground, 0.05, 1.0, 0.5)
        For i As Integer = 0 To 5
            Assert.Equal((2 * Math.PI / 0.5) ^ 2 * r.RelativeDisplacements(i), r.Forces(i), 12)
        Next
    End Sub

    ''' <summary>
    ''' The SRSS of two oscillator responses combines their accelerations, as it does their
    ''' velocities and displacements.
    ''' </summary>
    <Fact>
    Public Sub SdofSrssCombinesTheAccelerations()
        Dim ground As ResponseRecord = ResponseRecord.GetNewResponseRecord("g", 0.01, {0.0, 0.5, 1.0, 0.5, 0.0, -0.5})
        Dim r As SDOFResponseRecord = SDOFResponseRecord.CalculateSDOFResponseRecord(ground, 0.05, 1.0, 0.5)
        Dim srss As SDOFResponseRecord = SDOFResponseRecord.SRSS({r, r}, "pair")
        For i As Integer = 0 To 5
            Assert.Equal(Math.Sqrt(2) * Math.Abs(r.Accelerations(i)), srss.Accelerations(i), 12)
        Next
    End Sub

    ''' <summary>
    ''' A clone of an oscillator response keeps its forces, relative series and their peaks.
    ''' </summary>
    <Fact>
    Public Sub SdofCloneKeepsForcesAndRelativeResponse()
        Dim ground As ResponseRecord = ResponseRecord.GetNewResponseRecord("g", 0.01, {0.0, 0.5, 1.0, 0.5, 0.0, -0.5})
        Dim r As SDOFResponseRecord = SDOFResponseRecord.CalculateSDOFResponseRecord(ground, 0.05, 1.0, 0.5)
        Dim c As SDOFResponseRecord = DirectCast(r.Clone, SDOFResponseRecord)
        Assert.Equal(r.ForcesArray, c.ForcesArray)
        Assert.Equal(r.RelativeDisplacements, c.RelativeDisplacements)
        Assert.Equal(r.RelativeDmax, c.RelativeDmax)
    End Sub

End Class
