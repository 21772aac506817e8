' Shows a building's analysis results on two tabs: backbone curves (shear or torsion against drift
' or rotation) for the X, Y and torsion directions, and fragility charts comparing probability of
' exceedance before and after retrofit, with the evaluation and performance logs as text. Radio
' buttons carry enum flags in their Tag, and the refresh methods read the checked tag of each
' group box to choose curves, normalization and captions. The control is attached to the
' document's Analyzed event while it has a parent, and it redraws when the document is re-analyzed
' or an option changes. For printing, Paginate lays charts out on pages and gives each a context
' number from 1 to 6. SetupPrintContext turns that number back into a tab and radio selections.
Imports MainClassLibrary.Printing
Imports MainClassLibrary.Charting
Imports MainClassLibrary

Partial Public Class SummaryControl
    Implements IPrintContextProvider

    ''' <summary>
    ''' Handler attached to Document.Analyzed in OnParentChanged; it rebuilds both chart tabs and
    ''' reloads the two log boxes from the newly analyzed document. Nothing is done while the
    ''' control is hidden, so a hidden control keeps its previous results until another refresh path
    ''' runs.
    ''' </summary>
    Private Sub Building_Analyzed(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not Me.Visible Then Return
        RefreshBackboneCharts()
        RefreshPerformanceChart()
        tbSummary.Text = Document.EvaluationLog
        tbPerformance.Text = Document.PerformanceLog
    End Sub

    Private Sub cobPOE_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cobPOE.SelectionChangeCommitted
        If Document Is Nothing Then Return
        ' The combo's selected value is cast back to POEEnum; PlotSc and PlotScGuides read this
        ' mode to place the POE level on the performance charts.
        Document.POEMode = CType(cobPOE.SelectedEnumValue, POEEnum)
        ' Analyze is called here only when the main form's auto-analyze box is unchecked; the
        ' redraw itself then arrives through the Analyzed event rather than from this handler.
        If Not Document.MainForm.bAutoAnalyze.Checked Then
            Document.Analyze()
        End If
    End Sub

    ''' <summary>
    ''' Selects which of the three captions GetChartLabel builds for a chart.
    ''' </summary>
    Private Enum ChartLabelEnum
        ChartTitle
        AxisXTitle
        AxisYTitle
    End Enum
    ''' <summary>
    ''' Builds a chart or axis caption from BackboneTypeEnum flags tested with bitwise And. Example:
    ''' X plus Ratio plus Carrying plus Original gives the title "Story Shear Ratio
    ''' (story-normalized) X-Direction Before Retrofit" and the Y-axis caption "Shear Ratio
    ''' (V/Wabove)". Flags that match no branch return an empty string.
    ''' </summary>
    Private Function GetChartLabel( _
    ByVal labelType As ChartLabelEnum, _
    ByVal backboneType As BackboneTypeEnum) As String

        Dim retval As String = ""
        Select Case labelType
            Case ChartLabelEnum.ChartTitle
                ' With neither retrofit-state flag present, the caption describes the ground-level
                ' before-and-after comparison, so it starts with "Ground " and gets no retrofit
                ' suffix at the end.
                If CBool(backboneType And BackboneTypeEnum.Original) = False AndAlso _
                   CBool(backboneType And BackboneTypeEnum.Retrofitted) = False Then
                    retval = "Ground "
                End If


                ' X and Y are tested ahead of T, so if a direction flag and T were both set, only
                ' the shear wording would appear.
                If CBool(backboneType And BackboneTypeEnum.X) OrElse _
                CBool(backboneType And BackboneTypeEnum.Y) Then
                    If CBool(backboneType And BackboneTypeEnum.Ratio) Then
                        retval &= "Story Shear Ratio "
                    Else
                        retval &= "Story Shear Force "
                    End If

                    ' Carrying marks forces divided by the weight above the story; without it,
                    ' ratios are divided by the total building weight, matching the two
                    ' normalizations in RefreshBackboneCharts.
                    If CBool(backboneType And BackboneTypeEnum.Carrying) Then
                        retval &= "(story-normalized) "
                    Else
                        retval &= "(base-normalized) "
                    End If

                    If CBool(backboneType And BackboneTypeEnum.X) Then
                        retval &= "X-Direction "
                    Else
                        retval &= "Y-Direction "
                    End If

                    If CBool(backboneType And BackboneTypeEnum.Original) Then
                        retval &= "Before Retrofit"
                    End If
                    If CBool(backboneType And BackboneTypeEnum.Retrofitted) Then
                        retval &= "After Retrofit"
                    End If
                ElseIf CBool(backboneType And BackboneTypeEnum.T) Then
                    retval &= "Story Torsion "
                    If CBool(backboneType And BackboneTypeEnum.Original) Then
                        retval &= "Before Retrofit"
                    End If
                    If CBool(backboneType And BackboneTypeEnum.Retrofitted) Then
                        retval &= "After Retrofit"
                    End If
                End If
            ' Each matching flag overwrites the result, so T wins over X or Y if both are present.
            Case ChartLabelEnum.AxisXTitle
                If CBool(backboneType And BackboneTypeEnum.X) Then
                    retval = "Interstory Drift, %"
                End If
                If CBool(backboneType And BackboneTypeEnum.Y) Then
                    retval = "Interstory Drift, %"
                End If
                If CBool(backboneType And BackboneTypeEnum.T) Then
                    retval = "Plan Rotation, rad"
                End If
            Case ChartLabelEnum.AxisYTitle
                If CBool(backboneType And BackboneTypeEnum.X) OrElse _
                   CBool(backboneType And BackboneTypeEnum.Y) Then
                    If CBool(backboneType And BackboneTypeEnum.Ratio) Then
                        retval &= "Shear Ratio"
                        If CBool(backboneType And BackboneTypeEnum.Carrying) Then
                            retval &= " (V/Wabove)"
                        Else
                            retval &= " (V/W)"
                        End If
                    Else
                        ' Without the Ratio flag the forces are plotted unscaled, which is what
                        ' the Force radio (tag None) produces.
                        retval &= "Shear Force (V), kips"
                    End If
                End If
                ' Torsion replaces rather than appends, discarding any shear text built above.
                If CBool(backboneType And BackboneTypeEnum.T) Then
                    retval = "Torsion, kip-in"
                End If
        End Select
        Return retval
    End Function

    ''' <summary>
    ''' Paints ChartX's external legend entries into the separate legend panel. Only ChartX series
    ''' are given LegendLocationEnum.External, so this one legend stands for all three backbone
    ''' charts, whose series share names and styles. Painting is skipped while the control is hidden
    ''' or while ignoreSelectionChanged is True.
    ''' </summary>
    Private Sub pnlLegend_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        If Not Me.Visible Then Return

        If ignoreSelectionChanged Then Return

        ChartX.Legend.DrawExernalEntries(e.Graphics, pnlLegend.ClientRectangle, False)
    End Sub
    ''' <summary>
    ''' When True, pnlLegend_Paint returns without drawing.
    ''' </summary>
    Private ignoreSelectionChanged As Boolean
    ''' <summary>
    ''' Sets the chart defaults and radio tags that the refresh and plot methods depend on, then
    ''' draws once.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        ' Tags hold the flag each radio contributes. GetRbTrueTag on the enclosing group box
        ' returns the checked radio's tag, which RefreshBackboneCharts adds to the chart's
        ' direction flag. Force is None, so it adds nothing. The carrying-ratio radio stores Ratio
        ' Or Carrying as an Integer, so one radio sets both bits.
        rbForce.Tag = BackboneTypeEnum.None
        rbRatio.Tag = BackboneTypeEnum.Ratio
        rbCarryingRatio.Tag = CInt(BackboneTypeEnum.Ratio Or BackboneTypeEnum.Carrying)
        rbBeforeRetrofit.Tag = BackboneTypeEnum.Original
        rbAfterRetrofit.Tag = BackboneTypeEnum.Retrofitted
        ' Drift-criteria tags are read back and cast to DriftCriteriaEnum by every performance
        ' plot method.
        rbOD.Tag = DriftCriteriaEnum.OD
        rbOSL.Tag = DriftCriteriaEnum.OSL
        ' Each chart's Tag is its direction flag; the plot methods cast it back to
        ' BackboneTypeEnum, and RefreshBackboneCharts adds it to the content and retrofit flags.
        ChartX.Tag = BackboneTypeEnum.X
        ChartY.Tag = BackboneTypeEnum.Y
        ChartT.Tag = BackboneTypeEnum.T

        For Each cht As ChartPanel In New ChartPanel() {ChartX, ChartY, ChartT}
            cht.Title.TextStyle.FontSize = 11
            cht.AxisX.Title.TextStyle.FontSize = 10
            cht.AxisY.Title.TextStyle.FontSize = 10
            cht.BackColor = Color.White
            ' Per-chart legends stay off on screen; RefreshBackboneCharts turns them on only when
            ' asked for internal legends, as SetupPrintContext does.
            cht.ShowLegend = False
            cht.PrintAsBitmap = True
        Next

        ChartPerformanceX.BackColor = Color.White
        ChartPerformanceX.ShowLegend = False
        ChartPerformanceX.Tag = BackboneTypeEnum.X
        ' Fixed extents: the X axis spans the same 0 to 3.5 range as the sampled accelerations in
        ' the plot methods. The Y axis reaches a little past 1, so a probability of 1 is not drawn
        ' on the chart border.
        ChartPerformanceX.AxisX.MinValue = 0
        ChartPerformanceX.AxisX.MaxValue = 3.5
        ChartPerformanceX.AxisY.MinValue = 0
        ChartPerformanceX.AxisY.MaxValue = 1.05

        ChartPerformanceY.BackColor = Color.White
        ChartPerformanceY.ShowLegend = False
        ChartPerformanceY.Tag = BackboneTypeEnum.Y
        ChartPerformanceY.AxisX.MinValue = 0
        ChartPerformanceY.AxisX.MaxValue = 3.5
        ChartPerformanceY.AxisY.MinValue = 0
        ChartPerformanceY.AxisY.MaxValue = 1.05


        ' Attached in code rather than with Handles; the panel draws the shared backbone legend.
        AddHandler pnlLegend.Paint, AddressOf pnlLegend_Paint
        ' Pairs the ten POEEnum values with the percent text shown in the combo box; the combo
        ' later returns the enum through SelectedEnumValue.
        cobPOE.SetUINames( _
            New POEEnum() {POEEnum.P05, POEEnum.P10, POEEnum.P15, POEEnum.P20, POEEnum.P25, _
                POEEnum.P30, POEEnum.P35, POEEnum.P40, POEEnum.P45, POEEnum.P50}, _
            New String() {"5%", "10%", "15%", "20%", "25%", "30%", "35%", "40%", "45%", "50%"})

        ' Both refresh methods return at once while Document is Nothing, so this draws only if a
        ' document is already available.
        RefreshBackboneCharts()
        RefreshPerformanceChart()

    End Sub
    ''' <summary>
    ''' Attaches Building_Analyzed to Document.Analyzed when the control gains a parent and removes
    ''' it when the parent becomes Nothing. isInit records that the handler was added, so removal
    ''' happens only after an add.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        MyBase.OnParentChanged(e)
        If Me.Parent Is Nothing Then
            If isInit Then
                RemoveHandler Document.Analyzed, AddressOf Building_Analyzed
                isInit = False
            End If
        Else
            ' The after-retrofit and ground-comparison views need retrofit data in at least one
            ' direction. Without it, those radios are disabled and the before-retrofit view is
            ' forced, so no retrofitted backbone is requested.
            If Document.HasRetrofit(BackboneTypeEnum.X) OrElse _
            Document.HasRetrofit(BackboneTypeEnum.Y) Then
                rbAfterRetrofit.Enabled = True
                rbGroundBeforeAndAfter.Enabled = True
            Else
                rbAfterRetrofit.Enabled = False
                rbGroundBeforeAndAfter.Enabled = False
                rbBeforeRetrofit.Checked = True
            End If
            rbAfterRetrofit.Enabled = Document.HasRetrofit(BackboneTypeEnum.X) OrElse _
                    Document.HasRetrofit(BackboneTypeEnum.Y)
            rbGroundBeforeAndAfter.Enabled = Document.HasRetrofit(BackboneTypeEnum.X) OrElse _
                    Document.HasRetrofit(BackboneTypeEnum.Y)

            ' Charts are refreshed before subscribing so the current results show immediately; the
            ' logs and the stored POE level are then loaded into their controls.
            RefreshBackboneCharts()
            RefreshPerformanceChart()

            tbSummary.Text = Document.EvaluationLog
            tbPerformance.Text = Document.PerformanceLog
            cobPOE.SelectedEnumValue = Document.POEMode
            AddHandler Document.Analyzed, AddressOf Building_Analyzed
            isInit = True
        End If
    End Sub

    ''' <summary>
    ''' Plots lognormal fragility curves on a performance chart: probability of exceedance against
    ''' spectral acceleration, sampled from 0.05 to 3.5 in steps of 0.05. esB holds the
    ''' before-retrofit results and esA the after-retrofit ones, as RefreshPerformanceChart passes
    ''' them. Each curve has its own Try, so a failure on the first still lets the second be
    ''' attempted.
    ''' </summary>
    Private Sub PlotFragility( _
    ByVal cht As ChartPanel, _
    ByVal esA As EvaluationSet, _
    ByVal esB As EvaluationSet)

        ' The chart's Tag selects the direction, and the checked drift-criteria radio selects OD
        ' or OSL.
        Dim bType As BackboneTypeEnum = CType(cht.Tag, BackboneTypeEnum)
        Dim dType As DriftCriteriaEnum = CType(gbDriftCriteria.GetRbTrueTag(), DriftCriteriaEnum)
        Dim ss As Series
        Dim acs As Double() = Math1.GetNumberRange(0.05, 3.5, 0.05)

        Dim fcys(acs.Length - 1) As Double

        Try
            ss = cht.GetNewSeries("Fragility before retrofit")
            ' The log of the median capacity and the dispersion Beta define the distribution,
            ' which is evaluated at every sample. At a sample equal to the median the value is
            ' 0.5, which is where PlotSMedians places its marker.
            fcys = Math1.LogNormalCDFRange( _
                Math.Log(esB.MedianSpectralCapacity(bType, dType)), esB.Beta(bType), acs)
            ss.SetPoints(acs, fcys)
            ' Style index 0 here and 1 after retrofit match the indices PlotSMedians uses, so each
            ' median marker shares its curve's style.
            Series.SetDefaultProperties(ss, 0, False)
            ss.LineStyle.Width = 3
            cht.AddSeries(ss)
        Catch ex As Exception
            ExceptionDialog.Show(Me, ex, _
            "An error occurred while trying to plot the fragility curve for the building before retrofit. " & vbLf & vbLf & _
            "This probably means the performance is either extremely poor of extremely good." & vbLf & vbLf & _
            "You should review the Evaluation Data tab for more information.", _
            "Error Plotting Fragility Curve Before Retrofit")
        End Try

        ' Without retrofit data in this direction, only the before curve is drawn.
        If Not Document.HasRetrofit(bType) Then
            Return
        End If

        Try
            ss = cht.GetNewSeries("Fragility after retrofit")
            fcys = Math1.LogNormalCDFRange( _
                Math.Log(esA.MedianSpectralCapacity(bType, dType)), esA.Beta(bType), acs)
            ss.SetPoints(acs, fcys)
            Series.SetDefaultProperties(ss, 1, False)
            ss.LineStyle.Width = 3
            cht.AddSeries(ss)

        Catch ex As Exception
            ExceptionDialog.Show(Me, ex, _
            "An error occurred while trying to plot the fragility curve for the building after retrofit. " & vbLf & vbLf & _
            "This probably means the performance is either extremely poor of extremely good." & vbLf & vbLf & _
            "You should review the Evaluation Data tab for more information.", _
            "Error Plotting Fragility Curve After Retrofit")
            Return
        End Try

    End Sub
    ''' <summary>
    ''' Draws guide lines that read the probability at the design demand off the fragility curves.
    ''' Example: with Sd 1.5 and a before probability of 0.3, a vertical line runs from (1.5, 0) to
    ''' (1.5, 0.3), and a horizontal one runs from (0, 0.3) to (1.5, 0.3).
    ''' </summary>
    Private Sub PlotPGuides( _
    ByVal cht As ChartPanel, _
    ByVal esA As EvaluationSet, _
    ByVal esB As EvaluationSet)
        Dim bType As BackboneTypeEnum = CType(cht.Tag, BackboneTypeEnum)
        Dim dType As DriftCriteriaEnum = CType(gbDriftCriteria.GetRbTrueTag(), DriftCriteriaEnum)
        Dim ss As Series

        Dim acs As Double() = Math1.GetNumberRange(0.05, 3.5, 0.05)
        Dim fcys(acs.Length - 1) As Double

        Dim xx As Double() = New Double(1) {}
        Dim yy As Double() = New Double(1) {}

        'plot seismic demand
        ss = cht.GetNewSeries("SmsGuide")
        ' The vertical demand line rises only to the before-retrofit probability.
        xx(0) = Document.ShortPeriodMCEAcceleration : xx(1) = Document.ShortPeriodMCEAcceleration
        yy(0) = 0 : yy(1) = esB.POE(bType, dType)
        ss.SetPoints(xx, yy)
        Series.SetDefaultProperties(ss, 2, False)
        ss.LineStyle.Width = 3
        cht.AddSeries(ss)

        ' Indexing Document by direction returns evaluation status flags. When the existing
        ' building is flagged too strong, its probability is not known, so no horizontal guide is
        ' drawn for it.
        If (Document(bType) And EvaluationStatusEnum.ExistingTooStrong) = 0 Then
            'plot before retrofit Pxx performance guide
            ss = cht.GetNewSeries("pBeforeGuide")
            xx(0) = 0 : xx(1) = Document.ShortPeriodMCEAcceleration
            yy(0) = esB.POE(bType, dType) : yy(1) = esB.POE(bType, dType)
            ss.SetPoints(xx, yy)
            Series.SetDefaultProperties(ss, 2, False)
            ss.LineStyle.Width = 3
            cht.AddSeries(ss)

        End If

        If Not Document.HasRetrofit(bType) Then Return

        ' The same rule applies to the retrofitted building, using the RetrofitTooStrong flag.
        If (Document(bType) And EvaluationStatusEnum.RetrofitTooStrong) = 0 Then
            ss = cht.GetNewSeries("pAfterGuide")
            xx(0) = 0 : xx(1) = Document.ShortPeriodMCEAcceleration
            yy(0) = esA.POE(bType, dType) : yy(1) = esA.POE(bType, dType)
            ss.SetPoints(xx, yy)
            Series.SetDefaultProperties(ss, 2, False)
            ss.PointLabels.LabelProperties.Alignment = Alignment.TopLeft
            ss.LineStyle.Width = 3
            cht.AddSeries(ss)
        End If
    End Sub
    ''' <summary>
    ''' Marks the point (Sd, probability of exceedance) for the before evaluation and, when present,
    ''' the after-retrofit one, labeled with the value to two decimals. The point is still plotted
    ''' when the status flags say too strong; only its label changes to say the value is unknown.
    ''' </summary>
    Private Sub PlotP( _
    ByVal cht As ChartPanel, _
    ByVal esA As EvaluationSet, _
    ByVal esB As EvaluationSet)

        Dim bType As BackboneTypeEnum = CType(cht.Tag, BackboneTypeEnum)
        Dim dType As DriftCriteriaEnum = CType(gbDriftCriteria.GetRbTrueTag(), DriftCriteriaEnum)
        Dim ss As Series
        Dim label As String

        Dim acs As Double() = Math1.GetNumberRange(0.05, 3.5, 0.05)


        Dim fcys(acs.Length - 1) As Double
        Dim xx(0) As Double
        Dim yy(0) As Double

        'plot before performance assessment
        ss = cht.GetNewSeries("P Before Retrofit")
        xx(0) = Document.ShortPeriodMCEAcceleration : yy(0) = esB.POE(bType, dType)
        ss.SetPoints(xx, yy)
        Series.SetDefaultProperties(ss, 2, True)
        ' The status flags are And-ed and the result is converted to Boolean, so any nonzero bit
        ' selects the "unknown" label.
        If Document(bType) And EvaluationStatusEnum.ExistingTooStrong Then
            label = "Existing too strong; P(Sd) unknown"
        Else
            label = "Before retrofit, P(Sd) = " & yy(0).ToString("0.00")
        End If
        ss.PointLabels.Add(New PointLabel(0, label))
        ' Labels sit to the right of the marker, in the marker's color, on a mostly opaque white
        ' backing (alpha 200), so they stay readable over the curves.
        ss.PointLabels.LabelProperties.Offset = New Point(5, 0)
        ss.PointLabels.LabelProperties.TextStyle.ForeColor = ss.MarkerColor
        ss.PointLabels.LabelProperties.TextStyle.BackColor = Color.FromArgb(200, 255, 255, 255)
        ss.PointLabels.LabelProperties.Alignment = Alignment.TopLeft
        ss.MarkerStyle = Series.MarkerStyleEnum.Plus
        cht.AddSeries(ss)

        If Not Document.HasRetrofit(bType) Then Return

        'plot after performance assessment
        ss = cht.GetNewSeries("P After Retrofit")
        xx(0) = Document.ShortPeriodMCEAcceleration : yy(0) = esA.POE(bType, dType)
        ss.SetPoints(xx, yy)
        Series.SetDefaultProperties(ss, 2, True)
        If Document(bType) And EvaluationStatusEnum.RetrofitTooStrong Then
            label = "Retrofit too strong; P(Sd) unknown"
        Else
            label = "After retrofit, P(Sd) = " & yy(0).ToString("0.00")
        End If
        ss.PointLabels.Add(New PointLabel(0, label))
        ss.PointLabels.LabelProperties.Offset = New Point(5, 0)
        ss.PointLabels.LabelProperties.TextStyle.ForeColor = ss.MarkerColor
        ss.PointLabels.LabelProperties.TextStyle.BackColor = Color.FromArgb(200, 255, 255, 255)
        ss.PointLabels.LabelProperties.Alignment = Alignment.TopLeft
        ss.MarkerStyle = Series.MarkerStyleEnum.Plus
        cht.AddSeries(ss)

    End Sub
    ''' <summary>
    ''' Reads the fragility curves the other way: for the selected POE level it marks the spectral
    ''' capacity Sc at which that probability is reached, before and after retrofit. The point's
    ''' height comes from DocumentForm.GetPOENumber for the document's POEMode, and the label names
    ''' the mode through its enum text.
    ''' </summary>
    Private Sub PlotSc( _
    ByVal cht As ChartPanel, _
    ByVal esA As EvaluationSet, _
    ByVal esB As EvaluationSet)

        Dim bType As BackboneTypeEnum = CType(cht.Tag, BackboneTypeEnum)
        Dim dType As DriftCriteriaEnum = CType(gbDriftCriteria.GetRbTrueTag(), DriftCriteriaEnum)
        Dim ss As Series
        Dim label As String

        Dim acs As Double() = Math1.GetNumberRange(0.05, 3.5, 0.05)


        Dim fcys(acs.Length - 1) As Double
        Dim xx(0) As Double
        Dim yy(0) As Double

        'plot before performance assessment
        ss = cht.GetNewSeries("Sc Before Retrofit")
        xx(0) = esB.PxxSpectralCapacity(bType, dType) : yy(0) = DocumentForm.GetPOENumber(Document.POEMode)
        ss.SetPoints(xx, yy)
        Series.SetDefaultProperties(ss, 3, True)
        If Document(bType) And EvaluationStatusEnum.ExistingTooStrong Then
            label = "Existing too strong; Sc(" & Document.POEMode.ToString() & ") unknown"
        Else
            label = "Before retrofit, Sc(" & Document.POEMode.ToString() & ") = " & _
            esB.PxxSpectralCapacity(bType, dType).ToString("0.00")
        End If
        ss.PointLabels.Add(New PointLabel(0, label))
        ss.PointLabels.LabelProperties.Offset = New PointF(5, 0)
        ss.PointLabels.LabelProperties.TextStyle.ForeColor = ss.MarkerColor
        ss.PointLabels.LabelProperties.TextStyle.BackColor = Color.FromArgb(200, 255, 255, 255)
        ' The before label is aligned bottom-left and the after label top-left, placing them on
        ' opposite sides of their markers.
        ss.PointLabels.LabelProperties.Alignment = Alignment.BottomLeft
        ss.MarkerStyle = Series.MarkerStyleEnum.Plus
        cht.AddSeries(ss)

        If Not Document.HasRetrofit(bType) Then Return

        'plot after performance assessment
        ss = cht.GetNewSeries("Sc After Retrofit")
        xx(0) = esA.PxxSpectralCapacity(bType, dType) : yy(0) = DocumentForm.GetPOENumber(Document.POEMode)
        ss.SetPoints(xx, yy)
        Series.SetDefaultProperties(ss, 3, True)
        If Document(bType) And EvaluationStatusEnum.RetrofitTooStrong Then
            label = "Retrofit too strong; Sc(" & Document.POEMode.ToString() & ") unknown"
        Else
            label = "After retrofit, Sc(" & Document.POEMode.ToString() & ") = " & _
            esA.PxxSpectralCapacity(bType, dType).ToString("0.00")
        End If
        ss.PointLabels.Add(New PointLabel(0, label))
        ss.PointLabels.LabelProperties.Offset = New PointF(5, 0)
        ss.PointLabels.LabelProperties.TextStyle.ForeColor = ss.MarkerColor
        ss.PointLabels.LabelProperties.TextStyle.BackColor = Color.FromArgb(200, 255, 255, 255)
        ss.PointLabels.LabelProperties.Alignment = Alignment.TopLeft
        ss.MarkerStyle = Series.MarkerStyleEnum.Plus
        cht.AddSeries(ss)

    End Sub
    ''' <summary>
    ''' Draws guides for the Sc view: a horizontal line at the selected POE level and vertical drops
    ''' from that level to the axis at each capacity. Example: with a POE number of 0.1, a before
    ''' capacity of 0.8 and an after capacity of 1.4, the horizontal runs from (0, 0.1) to (1.4,
    ''' 0.1), and the verticals run from (0.8, 0) to (0.8, 0.1) and from (1.4, 0) to (1.4, 0.1).
    ''' </summary>
    Private Sub PlotScGuides( _
    ByVal cht As ChartPanel, _
    ByVal esA As EvaluationSet, _
    ByVal esB As EvaluationSet)

        Dim bType As BackboneTypeEnum = CType(cht.Tag, BackboneTypeEnum)
        Dim dType As DriftCriteriaEnum = CType(gbDriftCriteria.GetRbTrueTag(), DriftCriteriaEnum)
        Dim ss As Series

        Dim acs As Double() = Math1.GetNumberRange(0.05, 3.5, 0.05)
        Dim fcys(acs.Length - 1) As Double

        Dim xx As Double() = New Double(1) {}
        Dim yy As Double() = New Double(1) {}

        'plot pGuide
        yy(0) = DocumentForm.GetPOENumber(Document.POEMode) : yy(1) = DocumentForm.GetPOENumber(Document.POEMode)
        ss = cht.GetNewSeries("pGuide")
        ' The horizontal guide ends at the after-retrofit capacity.
        xx(0) = 0 : xx(1) = esA.PxxSpectralCapacity(bType, dType)
        ss.SetPoints(xx, yy)
        Series.SetDefaultProperties(ss, 3, False)
        ss.LineStyle.Width = 3
        cht.AddSeries(ss)
        ' Y values are reset once here for both vertical guides, each running from 0 up to the POE
        ' level.
        yy(0) = 0 : yy(1) = DocumentForm.GetPOENumber(Document.POEMode)

        ' A capacity flagged too strong gets no vertical guide.
        If (Document(bType) And EvaluationStatusEnum.ExistingTooStrong) = 0 Then
            'plot before retrofit Pxx performance guide
            ss = cht.GetNewSeries("ScBeforeGuide")
            xx(0) = esB.PxxSpectralCapacity(bType, dType) : xx(1) = esB.PxxSpectralCapacity(bType, dType)
            ss.SetPoints(xx, yy)
            Series.SetDefaultProperties(ss, 3, False)
            ss.LineStyle.Width = 3
            cht.AddSeries(ss)
        End If

        If Not Document.HasRetrofit(bType) Then Return

        If (Document(bType) And EvaluationStatusEnum.RetrofitTooStrong) = 0 Then
            ss = cht.GetNewSeries("ScAfterGuide")
            xx(0) = esA.PxxSpectralCapacity(bType, dType) : xx(1) = esA.PxxSpectralCapacity(bType, dType)
            ss.SetPoints(xx, yy)
            Series.SetDefaultProperties(ss, 3, False)
            ss.LineStyle.Width = 3
            cht.AddSeries(ss)
        End If
    End Sub
    ''' <summary>
    ''' Marks each median spectral capacity at probability 0.5, which lies on the matching fragility
    ''' curve because a lognormal CDF equals one half at its median. The label gives the median and
    ''' Beta to two decimals, or says they are unknown when the status flags mark the building too
    ''' strong.
    ''' </summary>
    Private Sub PlotSMedians( _
        ByVal cht As ChartPanel, _
        ByVal esA As EvaluationSet, _
        ByVal esB As EvaluationSet)

        Dim bType As BackboneTypeEnum = CType(cht.Tag, BackboneTypeEnum)
        Dim dType As DriftCriteriaEnum = CType(gbDriftCriteria.GetRbTrueTag(), DriftCriteriaEnum)
        Dim ss As Series
        Dim label As String

        Dim acs As Double() = Math1.GetNumberRange(0.05, 3.5, 0.05)


        Dim fcys(acs.Length - 1) As Double
        Dim xx(0) As Double
        Dim yy(0) As Double

        'plot before retrofit Sm point
        yy(0) = 0.5
        ' The before and after markers share the height of 0.5 set just above; only x differs.
        ss = cht.GetNewSeries("Sm Before Retrofit")
        xx(0) = esB.MedianSpectralCapacity(bType, dType)
        ss.SetPoints(xx, yy)
        Series.SetDefaultProperties(ss, 0, True)
        If Document(bType) And EvaluationStatusEnum.ExistingTooStrong Then
            label = "Existing too strong; Sm unknown"
        Else
            label = "Before retrofit, Sm = " & _
            esB.MedianSpectralCapacity(bType, dType).ToString("0.00") & _
            ", Beta = " & esB.Beta(bType).ToString("0.00")
        End If
        ss.PointLabels.Add(New PointLabel(0, label))
        ss.PointLabels.LabelProperties.Offset = New Point(5, 0)
        ss.PointLabels.LabelProperties.TextStyle.ForeColor = ss.MarkerColor
        ss.PointLabels.LabelProperties.TextStyle.BackColor = Color.FromArgb(200, 255, 255, 255)
        ss.PointLabels.LabelProperties.Alignment = Alignment.BottomLeft
        ss.MarkerStyle = Series.MarkerStyleEnum.Plus
        cht.AddSeries(ss)

        If Not Document.HasRetrofit(bType) Then Return

        'plot after retrofit Sm point
        ss = cht.GetNewSeries("Sm After Retrofit")
        xx(0) = esA.MedianSpectralCapacity(bType, dType)
        ss.SetPoints(xx, yy)
        Series.SetDefaultProperties(ss, 1, True)
        If Document(bType) And EvaluationStatusEnum.RetrofitTooStrong Then
            label = "Retrofit too strong; Sm unknown"
        Else
            label = "After retrofit, Sm = " & _
            esA.MedianSpectralCapacity(bType, dType).ToString("0.00") & _
            ", Beta = " & esA.Beta(bType).ToString("0.00")
        End If
        ss.PointLabels.Add(New PointLabel(0, label))
        ss.PointLabels.LabelProperties.Offset = New Point(5, 0)
        ss.PointLabels.LabelProperties.TextStyle.ForeColor = ss.MarkerColor
        ss.PointLabels.LabelProperties.TextStyle.BackColor = Color.FromArgb(200, 255, 255, 255)
        ss.PointLabels.LabelProperties.Alignment = Alignment.TopLeft
        ss.MarkerStyle = Series.MarkerStyleEnum.Plus
        cht.AddSeries(ss)

    End Sub

    ''' <summary>
    ''' CheckedChanged fires for both the radio being cleared and the one being set; acting only
    ''' when the sender is now checked redraws once per change. sender is typed Object, so Checked
    ''' is read through late binding.
    ''' </summary>
    Private Sub rbBackbone_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbBeforeRetrofit.CheckedChanged, rbAfterRetrofit.CheckedChanged, rbContent.CheckedChanged, rbMatched.CheckedChanged, rbCarryingRatio.CheckedChanged, rbRatio.CheckedChanged, rbGroundBeforeAndAfter.CheckedChanged
        If sender.Checked Then RefreshBackboneCharts()
    End Sub
    Private Sub rbForce_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbForce.CheckedChanged
        If sender.Checked Then RefreshBackboneCharts()
    End Sub
    ''' <summary>
    ''' The flow radios switch the performance charts between the probability-at-demand view and the
    ''' capacity-at-POE view.
    ''' </summary>
    Private Sub rbFlowUp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbFlowUp.CheckedChanged
        If sender.checked Then RefreshPerformanceChart()
    End Sub
    Private Sub rbFlowRight_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbFlowRight.CheckedChanged
        If sender.checked Then RefreshPerformanceChart()
    End Sub
    ''' <summary>
    ''' Changing the drift criteria changes which capacities and probabilities the plot methods
    ''' read, so the performance charts are rebuilt.
    ''' </summary>
    Private Sub rbPerf_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbOSL.CheckedChanged, rbOD.CheckedChanged
        If sender.checked Then RefreshPerformanceChart()
    End Sub
    ''' <summary>
    ''' Rebuilds the three backbone charts from the document's levels. In ground-comparison mode it
    ''' plots the ground level's original and retrofitted backbones together; otherwise it plots one
    ''' curve per level for the chosen retrofit state. Forces are plotted raw, divided by the weight
    ''' above the story, or divided by the total building weight, and the torsion chart also gets a
    ''' line at the torsion demand. internalLegends puts each series' legend inside its own chart.
    ''' </summary>
    Private Sub RefreshBackboneCharts(Optional ByVal internalLegends As Boolean = False)
        If Document Is Nothing Then Return

        Dim bb As BackboneCurve
        Dim bType As BackboneTypeEnum
        Dim cht As ChartPanel
        Dim es As EvaluationSet
        Dim supacity As Double
        Dim frcs() As Double
        Dim ss As Series
        Dim gs As GridSeries
        Dim i As Integer
        Dim ii As Integer
        Dim lvl As LevelBase
        Dim ll As Integer

        ' Redraw is suppressed while series are replaced, so the chart does not repaint partway
        ' through.
        For Each cht In New ChartPanel() {ChartX, ChartY, ChartT}

            cht.SuppressRedraw = True
            cht.RemoveAllSeries()
            If internalLegends Then
                cht.ShowLegend = True
            Else
                cht.ShowLegend = False
            End If
            If rbGroundBeforeAndAfter.Checked Then

                ' Adding the direction tag to the content tag passes both sets of flags to
                ' GetChartLabel; with no retrofit-state flag, the title gets the "Ground " prefix.
                cht.Title.Text = GetChartLabel(ChartLabelEnum.ChartTitle, cht.Tag + gbPlotContent.GetRbTrueTag)
                cht.AxisX.Title.Text = GetChartLabel(ChartLabelEnum.AxisXTitle, cht.Tag + gbPlotContent.GetRbTrueTag)
                cht.AxisY.Title.Text = GetChartLabel(ChartLabelEnum.AxisYTitle, cht.Tag + gbPlotContent.GetRbTrueTag)

                lvl = Document.GroundLevel
                ii = 0
                For Each bType In New BackboneTypeEnum() {BackboneTypeEnum.Original, BackboneTypeEnum.Retrofitted}
                    ' The retrofit state plus the chart's direction flag select which of the
                    ' ground level's backbones to fetch.
                    bb = lvl.GetBackbone((bType + cht.Tag))
                    ss = cht.GetNewSeries(bType.ToString())
                    ' Torsion is never divided by weight, whichever normalization radio is
                    ' checked.
                    If rbForce.Checked OrElse cht Is ChartT Then
                        frcs = bb.Forces
                    ElseIf CBool(rbCarryingRatio.Checked) Then
                        'Story weight above...
                        frcs = CType(bb.Forces.Clone, Double())
                        ' The forces are cloned above, so the division leaves the backbone's own
                        ' array unchanged; only indices 0 through 9 are scaled.
                        For i = 0 To 9 : frcs(i) /= lvl.WeightAbove : Next i

                    Else
                        frcs = CType(bb.Forces.Clone, Double())
                        For i = 0 To 9 : frcs(i) /= Document.Weight : Next i
                    End If

                    ' In matched mode, the largest plotted value across X and Y, before and after,
                    ' is tracked so that both shear charts can share one Y-axis maximum. supacity
                    ' is a local, so it starts at 0 on every call.
                    If rbMatched.Checked AndAlso cht IsNot ChartT Then
                        supacity = Math.Max(supacity, Math1.Max(frcs))
                    End If

                    ss.SetPoints(bb.Deformations, frcs)
                    ' ii is 0 for original and 1 for retrofitted, so the two curves get different
                    ' default styles.
                    Series.SetDefaultProperties(ss, ii, True, False)
                    cht.AddSeries(ss)

                    If internalLegends Then
                        ss.LegendLocation = LegendLocationEnum.Internal
                    Else
                        ' Only ChartX's series feed the external legend panel; the Y and torsion
                        ' charts repeat the same series names, so their entries are hidden.
                        If cht Is ChartX Then
                            ss.LegendLocation = LegendLocationEnum.External
                        Else
                            ss.LegendLocation = LegendLocationEnum.None
                        End If
                    End If

                    'Plot seismic demand...
                    If bType = BackboneTypeEnum.Original Then
                        ' Each curve is paired with the torsion demand from its own evaluation
                        ' set.
                        es = Document.EvaluationSetBeforeRetrofit
                    Else
                        es = Document.EvaluationSetAfterRetrofit
                    End If

                    ' On the torsion chart the demand is a dash-dot line at TorsionDemandTau
                    ' (OrientX), labeled with the retrofit state.
                    If cht Is ChartT Then
                        gs = cht.GetNewGridSeries("Demand" & bType.ToString())
                        gs.OrientX = True
                        gs.Value = es.TorsionDemandTau
                        GridSeries.SetDefaultProperties(gs, ii, True, False)
                        gs.LegendLocation = LegendLocationEnum.None

                        gs.LineStyle.DashStyle = LineStyle.DashStyleEnum.DashDot
                        gs.PointLabels.LabelProperties.TextStyle.BackColor = Color.FromArgb(200, 255, 255, 255)
                        gs.PointLabels.LabelProperties.TextStyle.ForeColor = gs.MarkerColor
                        ss.PointLabels.LabelProperties.Alignment = Alignment.BottomRight
                        gs.PointLabels.Add(New PointLabel(1, bType.ToString() & " demand"))
                        gs.MarkerStyle = Series.MarkerStyleEnum.None
                        cht.AddSeries(gs)
                    End If
                    ii += 1
                Next

            Else
                ' This bType only shapes the captions; inside the level loop it is recomputed for
                ' each level.
                If rbAfterRetrofit.Checked Then bType = BackboneTypeEnum.Retrofitted Else bType = BackboneTypeEnum.Original
                cht.Title.Text = GetChartLabel(ChartLabelEnum.ChartTitle, cht.Tag + gbPlotContent.GetRbTrueTag() + bType)
                cht.AxisX.Title.Text = GetChartLabel(ChartLabelEnum.AxisXTitle, cht.Tag + gbPlotContent.GetRbTrueTag() + bType)
                cht.AxisY.Title.Text = GetChartLabel(ChartLabelEnum.AxisYTitle, cht.Tag + gbPlotContent.GetRbTrueTag() + bType)

                ' Walks every level except the last entry in Document.Levels.
                For ll = 0 To Document.Levels.Count - 2
                    lvl = Document.Levels(ll)

                    ' In the after-retrofit view, only the Bottom level uses its retrofitted
                    ' backbone; every other level keeps the original one.
                    If rbAfterRetrofit.Checked AndAlso lvl.LevelType = LevelTypeEnum.Bottom Then
                        bType = BackboneTypeEnum.Retrofitted
                    Else
                        bType = BackboneTypeEnum.Original
                    End If
                    ' The torsion chart shows only the Bottom level; the shear charts show every
                    ' level visited.
                    If cht IsNot ChartT OrElse lvl.LevelType = LevelTypeEnum.Bottom Then
                        bb = lvl.GetBackbone((bType + cht.Tag))
                        ss = cht.GetNewSeries(lvl.Description)
                        If rbForce.Checked OrElse cht Is ChartT Then
                            frcs = bb.Forces
                        ElseIf CBool(rbCarryingRatio.Checked) Then
                            'Story weight above...
                            frcs = CType(bb.Forces.Clone, Double())
                            For i = 0 To 9 : frcs(i) /= lvl.WeightAbove : Next i

                        Else
                            frcs = CType(bb.Forces.Clone, Double())
                            For i = 0 To 9 : frcs(i) /= Document.Weight : Next i
                        End If

                        If rbMatched.Checked AndAlso cht IsNot ChartT Then
                            supacity = Math.Max(supacity, Math1.Max(frcs))
                        End If

                        ss.SetPoints(bb.Deformations, frcs)
                        ' Each level supplies its own color scheme, so a level's curve and its
                        ' torsion demand line share a color and match across the three charts.
                        Series.SetDefaultProperties(ss, 0, True, lvl.ColorScheme, False)
                        cht.AddSeries(ss)

                        If internalLegends Then
                            ss.LegendLocation = LegendLocationEnum.Internal
                        Else
                            If cht Is ChartX Then
                                ss.LegendLocation = LegendLocationEnum.External
                            Else
                                ss.LegendLocation = LegendLocationEnum.None
                            End If
                        End If

                        If cht Is ChartT Then
                            'Plot seismic demand...
                            If bType = BackboneTypeEnum.Original Then
                                es = Document.EvaluationSetBeforeRetrofit
                            Else
                                es = Document.EvaluationSetAfterRetrofit
                            End If

                            gs = cht.GetNewGridSeries("Demand" & bType.ToString())
                            gs.OrientX = True
                            gs.Value = es.TorsionDemandTau
                            GridSeries.SetDefaultProperties(gs, 0, True, lvl.ColorScheme, False)
                            gs.LegendLocation = LegendLocationEnum.None

                            gs.LineStyle.DashStyle = LineStyle.DashStyleEnum.DashDot
                            gs.PointLabels.LabelProperties.TextStyle.BackColor = Color.FromArgb(200, 255, 255, 255)
                            gs.PointLabels.LabelProperties.TextStyle.ForeColor = gs.MarkerColor
                            gs.PointLabels.LabelProperties.Alignment = Alignment.BottomRight
                            gs.PointLabels.Add(New PointLabel(1, bType.ToString() & " demand"))
                            gs.MarkerStyle = Series.MarkerStyleEnum.None
                            cht.AddSeries(gs)
                        End If
                    End If
                Next
            End If

            ' The X axis always fits its data. Unmatched charts and the torsion chart redraw now;
            ' in matched mode, ChartX and ChartY stay suppressed until the shared maximum is known
            ' after the loop.
            cht.AxisX.AutoExtents = True
            If Not rbMatched.Checked OrElse cht Is ChartT Then
                cht.AxisY.AutoExtents = True

                cht.SuppressRedraw = False
                cht.RedrawChart()
            End If
        Next

        ' Example: peak ratios of 0.42 on X and 0.55 on Y give both charts a Y maximum of 0.605,
        ' ten percent above the largest curve.
        If rbMatched.Checked Then
            ChartX.AxisY.MaxValue = supacity * 1.1
            ChartY.AxisY.MaxValue = supacity * 1.1
            ChartX.SuppressRedraw = False
            ChartY.SuppressRedraw = False
            ChartX.RedrawChart()
            ChartY.RedrawChart()
        End If
        ' Repaints the legend panel so it reflects ChartX's new series.
        pnlLegend.Refresh()
    End Sub

    ''' <summary>
    ''' Rebuilds both performance charts for the checked drift criteria, after writing a short
    ''' definition of those criteria into tbDriftCriteria. Each chart gets the fragility curves
    ''' first, then either the probability guides and points or the capacity guides and points
    ''' depending on the flow radio, and finally the median markers.
    ''' </summary>
    Private Sub RefreshPerformanceChart()
        If Document Is Nothing Then Return
        Dim dc As DriftCriteriaEnum = CType(gbDriftCriteria.GetRbTrueTag(), DriftCriteriaEnum)
        Dim esR As EvaluationSet = Document.EvaluationSetAfterRetrofit
        Dim esG As EvaluationSet = Document.EvaluationSetBeforeRetrofit
        Dim s As String = "Drift Criteria Definition (% Drift)" & vbLf

        ' Column width for the OSL table is the length of "Upper Stories" (13) plus 2, giving 15
        ' characters; the first column is padded to 6.
        Dim indent As Integer = "Upper Stories".Length + 2
        Select Case dc
            Case DriftCriteriaEnum.OD
                s &= "Onset of Damage:" & vbLf & vbLf
                s &= "1.0% Drift limit in all cases" & vbLf
                s &= vbLf
            Case DriftCriteriaEnum.OSL
                s &= "Onset of Strength Loss" & vbLf & vbLf
                s &= "Cd".PadRight(6) & "Ground Story".PadRight(indent) & "Upper Stories".PadRight(indent) & vbLf
                s &= "0.0".PadRight(6) & "1.25".PadRight(indent) & "1.25".PadRight(indent) & vbLf
                s &= "1.0".PadRight(6) & "4.00".PadRight(indent) & "4.00".PadRight(indent) & vbLf
        End Select

        tbDriftCriteria.Text = s
        For Each cht As ChartPanel In New ChartPanel() {ChartPerformanceX, ChartPerformanceY}
            ' The chart's Tag holds X or Y, so ToString puts the direction name into the title.
            cht.Title.Text = "Comparison of Fragilities for " & _
            dc.ToString() & " Drift Criteria in " & cht.Tag.ToString() & _
            " Direction"
            cht.AxisX.Title.Text = "Short-Period Spectral Acceleration Demand (Sd =" & Document.ShortPeriodMCEAcceleration.ToString("0.00") & ")"
            cht.AxisY.Title.Text = "Probability of Exceedance (" & dc.ToString() & ")"
            cht.SuppressRedraw = True
            cht.RemoveAllSeries()
            ' esR is the after-retrofit set and esG the before-retrofit set, passed in that order
            ' as esA and esB.
            PlotFragility(cht, esR, esG)
            If rbFlowUp.Checked Then
                PlotPGuides(cht, esR, esG)
                PlotP(cht, esR, esG)
            Else
                PlotScGuides(cht, esR, esG)
                PlotSc(cht, esR, esG)
            End If
            PlotSMedians(cht, esR, esG)

            cht.SuppressRedraw = False
            cht.RedrawChart()
        Next

    End Sub

    ''' <summary>
    ''' Lays out the printed summary. When the analysis is valid, it prints the evaluation log, four
    ''' pages of backbone charts, the performance log and two pages of performance charts; otherwise
    ''' it prints the model's state and its validation log. Each chart is paginated with Me as print
    ''' context provider and a context number from 1 to 6, the same numbers SetupPrintContext
    ''' switches on.
    ''' </summary>
    Friend Overrides Sub Paginate(ByVal e As MainClassLibrary.Printing.PrintPageEventArgs)
        Dim textBrush As Brush = Document.textBrush
        Dim margin As Integer = 20
        Dim previewRect As RectangleF


        e.PendingPage.AddText( _
            "Analysis Summary", DocumentForm.fontHeader0, _
            textBrush,
            2)

        If Document.IsAnalysisValid Then

            'Print the evaluation log...
            Dim logedText As String = Document.EvaluationLog
            Dim loggedRemainder As String = ""
            ' AddText returns False when the text does not fit on the current page and hands back
            ' the unprinted tail in the remainder argument. The loop then starts a new page with a
            ' continuation header and retries with that tail until all of it fits.
            While Not e.PendingPage.AddText( _
                    logedText, DocumentForm.fontLog, _
                    Document.textBrush, 1, Nothing, loggedRemainder)

                logedText = loggedRemainder

                e.AddPage()
                e.PendingPage.AddText( _
                    "Evaluation Log (continued):", DocumentForm.fontHeader2, _
                    Document.textBrush, 2)

            End While

            ' Starts the charts on a fresh page unless the cursor is already at the top margin,
            ' which avoids printing a blank page.
            If e.PendingPage.CursorY <> e.MarginBounds.Top Then e.AddPage()
            ' Contexts 1 to 4 are the force and carrying-ratio views, before and after retrofit.
            ' ChartT prints only for contexts 1 and 2, because RefreshBackboneCharts never
            ' normalizes torsion and contexts 3 and 4 would repeat it.
            For i As Integer = 1 To 4
                If e.PrintDocument.DefaultPageSettings.Landscape Then
                    ' Landscape places the charts in a two-by-two grid, each half the margin box
                    ' less the gap. Example: a 1000 by 700 box gives 480 by 330 charts, with
                    ' ChartY starting 500 to the right and ChartT 350 down.
                    previewRect.Width = CSng(e.MarginBounds.Width * 0.5 - margin)
                    previewRect.Height = CSng(e.MarginBounds.Height * 0.5 - margin)

                    previewRect.X = e.MarginBounds.X
                    previewRect.Y = e.MarginBounds.Y
                    ChartX.Paginate(e, previewRect, Me, i)

                    previewRect.X = e.MarginBounds.X + previewRect.Width + margin
                    previewRect.Y = e.MarginBounds.Y
                    ChartY.Paginate(e, previewRect, Me, i)

                    If i < 3 Then
                        previewRect.X = e.MarginBounds.X
                        previewRect.Y = e.MarginBounds.Y + previewRect.Height + margin
                        ChartT.Paginate(e, previewRect, Me, i)
                    End If

                Else
                    ' Portrait stacks the charts in one column, each a third of the height less
                    ' the gap.
                    previewRect.Width = e.MarginBounds.Width - margin
                    previewRect.Height = CSng(e.MarginBounds.Height * 0.33 - margin)

                    previewRect.X = e.MarginBounds.X
                    previewRect.Y = e.MarginBounds.Y
                    ChartX.Paginate(e, previewRect, Me, i)

                    previewRect.Y = e.MarginBounds.Y + previewRect.Height + margin
                    ChartY.Paginate(e, previewRect, Me, i)

                    If i < 3 Then
                        previewRect.Y = e.MarginBounds.Y + 2 * (previewRect.Height + margin)
                        ChartT.Paginate(e, previewRect, Me, i)
                    End If

                End If

                ' Each context gets its own page; the page added after context 4 receives the
                ' second header.
                e.AddPage()

            Next

            e.PendingPage.AddText( _
                "Analysis Summary", DocumentForm.fontHeader0, _
                textBrush,
                2)

            'Print the Performance Log
            Dim pxxText As String = Document.PerformanceLog
            Dim pxxRemainder As String = ""
            ' Same overflow loop as the evaluation log, with its own continuation header.
            While Not e.PendingPage.AddText( _
                    pxxText, DocumentForm.fontLog, _
                    Document.textBrush, 1, Nothing, pxxRemainder)

                pxxText = pxxRemainder

                e.AddPage()
                e.PendingPage.AddText( _
                    "Performance Log (continued):", DocumentForm.fontHeader2, _
                    Document.textBrush, 2)

            End While

            If e.PendingPage.CursorY <> e.MarginBounds.Top Then e.AddPage()

            ' Contexts 5 and 6 print the performance charts in the probability view and then in
            ' the capacity view.
            For i As Integer = 5 To 6
                If e.PrintDocument.DefaultPageSettings.Landscape Then
                    previewRect.Width = CSng(e.MarginBounds.Width * 0.5 - margin)
                    previewRect.Height = CSng(e.MarginBounds.Height * 0.5 - margin)

                    previewRect.X = e.MarginBounds.X
                    previewRect.Y = e.MarginBounds.Y
                    ChartPerformanceX.Paginate(e, previewRect, Me, i)

                    previewRect.X = e.MarginBounds.X + previewRect.Width + margin
                    previewRect.Y = e.MarginBounds.Y
                    ChartPerformanceY.Paginate(e, previewRect, Me, i)

                Else
                    ' Portrait stacks the two performance charts, each half the height less the
                    ' gap.
                    previewRect.Width = e.MarginBounds.Width - margin
                    previewRect.Height = CSng(e.MarginBounds.Height * 0.5 - margin)

                    previewRect.X = e.MarginBounds.X
                    previewRect.Y = e.MarginBounds.Y
                    ChartPerformanceX.Paginate(e, previewRect, Me, i)

                    previewRect.Y = e.MarginBounds.Y + previewRect.Height + margin
                    ChartPerformanceY.Paginate(e, previewRect, Me, i)

                End If

                ' Each performance context gets its own page, as the backbone contexts do; none is
                ' added after the last.
                If i < 6 Then e.AddPage()

            Next
        Else
            ' Without a valid analysis, the page states whether the model is invalid or only
            ' unanalyzed, then prints the validation log with the same overflow loop.
            If Document.IsValid Then
                e.PendingPage.AddText( _
                    "Building model is currently valid but has not been analyzed.", DocumentForm.fontHeader2, _
                    Document.textBrush,
                    2)
            Else
                e.PendingPage.AddText( _
                    "Building model is currently invalid.", DocumentForm.fontHeader2, _
                    Document.textBrush,
                    2)
            End If

            e.PendingPage.AddText( _
                "Validation Log:", DocumentForm.fontHeader2, _
                Document.textBrush,
                1)

            Dim validationText As String = Document.ValidationLog
            Dim validationRemainder As String = ""
            While Not e.PendingPage.AddText( _
                    validationText, DocumentForm.fontLog, _
                    Document.textBrush, 1, Nothing, validationRemainder)

                validationText = validationRemainder

                e.AddPage()
                e.PendingPage.AddText( _
                    "Validation Log (continued):", DocumentForm.fontHeader2, _
                    Document.textBrush, 2)

            End While


        End If
    End Sub

    ''' <summary>
    ''' Turns a print context number from Paginate into control state. Contexts 1 and 2 select raw
    ''' forces before and after retrofit, 3 and 4 select carrying ratios before and after, 5 selects
    ''' the probability-at-demand flow and 6 selects the capacity flow.
    ''' </summary>
    Public Sub SetupPrintContext(ByVal contextArgs As Object) Implements Printing.IPrintContextProvider.SetupPrintContext
        Dim i As Integer = CType(contextArgs, Integer)
        If i < 5 Then
            TabControl1.SelectedTab = Me.tpBackboneCurves
            Select Case i
                Case 1
                    rbBeforeRetrofit.Checked = True : rbForce.Checked = True
                Case 2
                    rbAfterRetrofit.Checked = True : rbForce.Checked = True
                Case 3
                    rbBeforeRetrofit.Checked = True : rbCarryingRatio.Checked = True
                Case 4
                    rbAfterRetrofit.Checked = True : rbCarryingRatio.Checked = True
            End Select
            ' Setting the radios already triggers refreshes through their CheckedChanged handlers,
            ' but those use on-screen legend placement; this call redraws with internal legends so
            ' each printed chart carries its own.
            RefreshBackboneCharts(True)
        Else
            TabControl1.SelectedTab = Me.tpPerformanceData
            If i = 5 Then
                ' The drift-criteria radio is left unchanged, so both performance contexts use
                ' whichever criteria is checked.
                rbFlowUp.Checked = True
            Else
                rbFlowRight.Checked = True
            End If
            RefreshPerformanceChart()
        End If
    End Sub
End Class
