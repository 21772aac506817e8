Partial Class SummaryControl
    Inherits BaseControl

    Friend tbSummary As System.Windows.Forms.RichTextBox
    Friend TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend ChartT As MainClassLibrary.Charting.ChartPanel
    Friend ChartY As MainClassLibrary.Charting.ChartPanel
    Friend ChartX As MainClassLibrary.Charting.ChartPanel
    Friend gbPlotContent As MainClassLibrary.GroupBox
    Friend WithEvents rbCarryingRatio As System.Windows.Forms.RadioButton
    Friend WithEvents rbForce As System.Windows.Forms.RadioButton
    Friend pnlLegend As System.Windows.Forms.Panel
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents gbYScales As MainClassLibrary.GroupBox
    Friend WithEvents rbContent As System.Windows.Forms.RadioButton
    Friend WithEvents rbMatched As System.Windows.Forms.RadioButton
    Friend WithEvents gbRetrofit As MainClassLibrary.GroupBox
    Friend WithEvents rbBeforeRetrofit As System.Windows.Forms.RadioButton
    Friend WithEvents rbAfterRetrofit As System.Windows.Forms.RadioButton
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tpEvaluationData As System.Windows.Forms.TabPage
    Friend WithEvents tpBackboneCurves As System.Windows.Forms.TabPage
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents tpPerformanceData As System.Windows.Forms.TabPage
    Friend WithEvents rbRatio As System.Windows.Forms.RadioButton
    Friend WithEvents tbPerformance As System.Windows.Forms.RichTextBox
    Friend WithEvents rbGroundBeforeAndAfter As System.Windows.Forms.RadioButton
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ChartPerformanceY As MainClassLibrary.Charting.ChartPanel
    Friend WithEvents ChartPerformanceX As MainClassLibrary.Charting.ChartPanel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents gbDriftCriteria As MainClassLibrary.GroupBox
    Friend WithEvents rbOSL As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents rbOD As System.Windows.Forms.RadioButton
    Friend WithEvents tbDriftCriteria As System.Windows.Forms.RichTextBox
    Friend WithEvents cobPOE As MainClassLibrary.ComboBoxEnum
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents gbEvaluationFlow As MainClassLibrary.GroupBox
    Friend WithEvents rbFlowUp As System.Windows.Forms.RadioButton
    Friend WithEvents rbFlowRight As System.Windows.Forms.RadioButton

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.tbSummary = New System.Windows.Forms.RichTextBox()
        Me.gbRetrofit = New MainClassLibrary.GroupBox()
        Me.rbGroundBeforeAndAfter = New System.Windows.Forms.RadioButton()
        Me.rbBeforeRetrofit = New System.Windows.Forms.RadioButton()
        Me.rbAfterRetrofit = New System.Windows.Forms.RadioButton()
        Me.gbYScales = New MainClassLibrary.GroupBox()
        Me.rbMatched = New System.Windows.Forms.RadioButton()
        Me.rbContent = New System.Windows.Forms.RadioButton()
        Me.gbPlotContent = New MainClassLibrary.GroupBox()
        Me.rbRatio = New System.Windows.Forms.RadioButton()
        Me.rbCarryingRatio = New System.Windows.Forms.RadioButton()
        Me.rbForce = New System.Windows.Forms.RadioButton()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.pnlLegend = New System.Windows.Forms.Panel()
        Me.ChartY = New MainClassLibrary.Charting.ChartPanel()
        Me.ChartT = New MainClassLibrary.Charting.ChartPanel()
        Me.ChartX = New MainClassLibrary.Charting.ChartPanel()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tpEvaluationData = New System.Windows.Forms.TabPage()
        Me.tpBackboneCurves = New System.Windows.Forms.TabPage()
        Me.tpPerformanceData = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.ChartPerformanceY = New MainClassLibrary.Charting.ChartPanel()
        Me.tbPerformance = New System.Windows.Forms.RichTextBox()
        Me.ChartPerformanceX = New MainClassLibrary.Charting.ChartPanel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.gbEvaluationFlow = New MainClassLibrary.GroupBox()
        Me.rbFlowUp = New System.Windows.Forms.RadioButton()
        Me.rbFlowRight = New System.Windows.Forms.RadioButton()
        Me.tbDriftCriteria = New System.Windows.Forms.RichTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.gbDriftCriteria = New MainClassLibrary.GroupBox()
        Me.rbOD = New System.Windows.Forms.RadioButton()
        Me.rbOSL = New System.Windows.Forms.RadioButton()
        Me.cobPOE = New MainClassLibrary.ComboBoxEnum()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.gbRetrofit.SuspendLayout()
        Me.gbYScales.SuspendLayout()
        Me.gbPlotContent.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.tpEvaluationData.SuspendLayout()
        Me.tpBackboneCurves.SuspendLayout()
        Me.tpPerformanceData.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.gbEvaluationFlow.SuspendLayout()
        Me.gbDriftCriteria.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.Color.Black
        Me.lblTitle.Location = New System.Drawing.Point(14, 6)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(126, 16)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "Building Summary"
        '
        'tbSummary
        '
        Me.tbSummary.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.tbSummary.Font = New System.Drawing.Font("Courier New", 9.0!)
        Me.tbSummary.Location = New System.Drawing.Point(6, 6)
        Me.tbSummary.Name = "tbSummary"
        Me.tbSummary.ReadOnly = True
        Me.tbSummary.Size = New System.Drawing.Size(621, 536)
        Me.tbSummary.TabIndex = 0
        Me.tbSummary.Text = ""
        Me.tbSummary.WordWrap = False
        '
        'gbRetrofit
        '
        Me.gbRetrofit.Controls.Add(Me.rbGroundBeforeAndAfter)
        Me.gbRetrofit.Controls.Add(Me.rbBeforeRetrofit)
        Me.gbRetrofit.Controls.Add(Me.rbAfterRetrofit)
        Me.gbRetrofit.Location = New System.Drawing.Point(7, 3)
        Me.gbRetrofit.Name = "gbRetrofit"
        Me.gbRetrofit.Size = New System.Drawing.Size(225, 93)
        Me.gbRetrofit.TabIndex = 6
        Me.gbRetrofit.TabStop = False
        Me.gbRetrofit.Text = "Backbone Comparison"
        '
        'rbGroundBeforeAndAfter
        '
        Me.rbGroundBeforeAndAfter.AutoSize = True
        Me.rbGroundBeforeAndAfter.Location = New System.Drawing.Point(8, 64)
        Me.rbGroundBeforeAndAfter.Name = "rbGroundBeforeAndAfter"
        Me.rbGroundBeforeAndAfter.Size = New System.Drawing.Size(195, 17)
        Me.rbGroundBeforeAndAfter.TabIndex = 4
        Me.rbGroundBeforeAndAfter.Text = "Ground level before and after retrofit"
        Me.rbGroundBeforeAndAfter.UseVisualStyleBackColor = True
        '
        'rbBeforeRetrofit
        '
        Me.rbBeforeRetrofit.AutoSize = True
        Me.rbBeforeRetrofit.Checked = True
        Me.rbBeforeRetrofit.Location = New System.Drawing.Point(8, 18)
        Me.rbBeforeRetrofit.Name = "rbBeforeRetrofit"
        Me.rbBeforeRetrofit.Size = New System.Drawing.Size(131, 17)
        Me.rbBeforeRetrofit.TabIndex = 2
        Me.rbBeforeRetrofit.TabStop = True
        Me.rbBeforeRetrofit.Text = "All levels before retrofit"
        Me.rbBeforeRetrofit.UseVisualStyleBackColor = True
        '
        'rbAfterRetrofit
        '
        Me.rbAfterRetrofit.AutoSize = True
        Me.rbAfterRetrofit.Location = New System.Drawing.Point(8, 41)
        Me.rbAfterRetrofit.Name = "rbAfterRetrofit"
        Me.rbAfterRetrofit.Size = New System.Drawing.Size(122, 17)
        Me.rbAfterRetrofit.TabIndex = 3
        Me.rbAfterRetrofit.Text = "All levels after retrofit"
        Me.rbAfterRetrofit.UseVisualStyleBackColor = True
        '
        'gbYScales
        '
        Me.gbYScales.Controls.Add(Me.rbMatched)
        Me.gbYScales.Controls.Add(Me.rbContent)
        Me.gbYScales.Location = New System.Drawing.Point(7, 207)
        Me.gbYScales.Name = "gbYScales"
        Me.gbYScales.Size = New System.Drawing.Size(225, 45)
        Me.gbYScales.TabIndex = 5
        Me.gbYScales.TabStop = False
        Me.gbYScales.Text = "Vertical Axis Scaling"
        '
        'rbMatched
        '
        Me.rbMatched.AutoSize = True
        Me.rbMatched.Location = New System.Drawing.Point(126, 19)
        Me.rbMatched.Name = "rbMatched"
        Me.rbMatched.Size = New System.Drawing.Size(96, 17)
        Me.rbMatched.TabIndex = 4
        Me.rbMatched.Text = "Match X and Y"
        Me.rbMatched.UseVisualStyleBackColor = True
        '
        'rbContent
        '
        Me.rbContent.AutoSize = True
        Me.rbContent.Checked = True
        Me.rbContent.Location = New System.Drawing.Point(8, 19)
        Me.rbContent.Name = "rbContent"
        Me.rbContent.Size = New System.Drawing.Size(90, 17)
        Me.rbContent.TabIndex = 3
        Me.rbContent.TabStop = True
        Me.rbContent.Text = "Chart Content"
        Me.rbContent.UseVisualStyleBackColor = True
        '
        'gbPlotContent
        '
        Me.gbPlotContent.Controls.Add(Me.rbRatio)
        Me.gbPlotContent.Controls.Add(Me.rbCarryingRatio)
        Me.gbPlotContent.Controls.Add(Me.rbForce)
        Me.gbPlotContent.Location = New System.Drawing.Point(7, 102)
        Me.gbPlotContent.Name = "gbPlotContent"
        Me.gbPlotContent.Size = New System.Drawing.Size(225, 99)
        Me.gbPlotContent.TabIndex = 4
        Me.gbPlotContent.TabStop = False
        Me.gbPlotContent.Text = "Plot Content"
        '
        'rbRatio
        '
        Me.rbRatio.AutoSize = True
        Me.rbRatio.Location = New System.Drawing.Point(8, 41)
        Me.rbRatio.Name = "rbRatio"
        Me.rbRatio.Size = New System.Drawing.Size(135, 17)
        Me.rbRatio.TabIndex = 4
        Me.rbRatio.Text = "Ratio (base-normalized)"
        Me.rbRatio.UseVisualStyleBackColor = True
        '
        'rbCarryingRatio
        '
        Me.rbCarryingRatio.AutoSize = True
        Me.rbCarryingRatio.Location = New System.Drawing.Point(8, 64)
        Me.rbCarryingRatio.Name = "rbCarryingRatio"
        Me.rbCarryingRatio.Size = New System.Drawing.Size(134, 17)
        Me.rbCarryingRatio.TabIndex = 2
        Me.rbCarryingRatio.Text = "Ratio (story-normalized)"
        Me.rbCarryingRatio.UseVisualStyleBackColor = True
        '
        'rbForce
        '
        Me.rbForce.AutoSize = True
        Me.rbForce.Checked = True
        Me.rbForce.Location = New System.Drawing.Point(8, 18)
        Me.rbForce.Name = "rbForce"
        Me.rbForce.Size = New System.Drawing.Size(52, 17)
        Me.rbForce.TabIndex = 3
        Me.rbForce.TabStop = True
        Me.rbForce.Text = "Force"
        Me.rbForce.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 126.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.pnlLegend, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ChartY, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ChartT, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.ChartX, 0, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(9, 6)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(618, 536)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.AutoScroll = True
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.gbYScales)
        Me.Panel1.Controls.Add(Me.gbRetrofit)
        Me.Panel1.Controls.Add(Me.gbPlotContent)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(375, 271)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(240, 262)
        Me.Panel1.TabIndex = 1
        '
        'pnlLegend
        '
        Me.pnlLegend.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlLegend.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlLegend.Location = New System.Drawing.Point(249, 3)
        Me.pnlLegend.Name = "pnlLegend"
        Me.TableLayoutPanel1.SetRowSpan(Me.pnlLegend, 2)
        Me.pnlLegend.Size = New System.Drawing.Size(120, 530)
        Me.pnlLegend.TabIndex = 1
        '
        'ChartY
        '
        Me.ChartY.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ChartY.CausesValidation = False
        Me.ChartY.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChartY.EqualScales = False
        Me.ChartY.Location = New System.Drawing.Point(375, 3)
        Me.ChartY.Name = "ChartY"
        Me.ChartY.ShowLegend = True
        Me.ChartY.Size = New System.Drawing.Size(240, 262)
        Me.ChartY.SuppressRedraw = False
        Me.ChartY.TabIndex = 1
        '
        'ChartT
        '
        Me.ChartT.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ChartT.CausesValidation = False
        Me.ChartT.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChartT.EqualScales = False
        Me.ChartT.Location = New System.Drawing.Point(3, 271)
        Me.ChartT.Name = "ChartT"
        Me.ChartT.ShowLegend = True
        Me.ChartT.Size = New System.Drawing.Size(240, 262)
        Me.ChartT.SuppressRedraw = False
        Me.ChartT.TabIndex = 2
        '
        'ChartX
        '
        Me.ChartX.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ChartX.CausesValidation = False
        Me.ChartX.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChartX.EqualScales = False
        Me.ChartX.Location = New System.Drawing.Point(3, 3)
        Me.ChartX.Name = "ChartX"
        Me.ChartX.ShowLegend = True
        Me.ChartX.Size = New System.Drawing.Size(240, 262)
        Me.ChartX.SuppressRedraw = False
        Me.ChartX.TabIndex = 0
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.TableLayoutPanel2.ColumnCount = 1
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(200, 100)
        Me.TableLayoutPanel2.TabIndex = 0
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.TabControl1.Controls.Add(Me.tpEvaluationData)
        Me.TabControl1.Controls.Add(Me.tpBackboneCurves)
        Me.TabControl1.Controls.Add(Me.tpPerformanceData)
        Me.TabControl1.Location = New System.Drawing.Point(13, 30)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(641, 574)
        Me.TabControl1.TabIndex = 9
        '
        'tpEvaluationData
        '
        Me.tpEvaluationData.Controls.Add(Me.tbSummary)
        Me.tpEvaluationData.Location = New System.Drawing.Point(4, 22)
        Me.tpEvaluationData.Name = "tpEvaluationData"
        Me.tpEvaluationData.Padding = New System.Windows.Forms.Padding(3)
        Me.tpEvaluationData.Size = New System.Drawing.Size(633, 548)
        Me.tpEvaluationData.TabIndex = 0
        Me.tpEvaluationData.Text = "Evaluation Data"
        Me.tpEvaluationData.UseVisualStyleBackColor = True
        '
        'tpBackboneCurves
        '
        Me.tpBackboneCurves.Controls.Add(Me.TableLayoutPanel1)
        Me.tpBackboneCurves.Location = New System.Drawing.Point(4, 22)
        Me.tpBackboneCurves.Name = "tpBackboneCurves"
        Me.tpBackboneCurves.Padding = New System.Windows.Forms.Padding(3)
        Me.tpBackboneCurves.Size = New System.Drawing.Size(633, 548)
        Me.tpBackboneCurves.TabIndex = 1
        Me.tpBackboneCurves.Text = "Backbone Curves"
        Me.tpBackboneCurves.UseVisualStyleBackColor = True
        '
        'tpPerformanceData
        '
        Me.tpPerformanceData.Controls.Add(Me.TableLayoutPanel3)
        Me.tpPerformanceData.Location = New System.Drawing.Point(4, 22)
        Me.tpPerformanceData.Name = "tpPerformanceData"
        Me.tpPerformanceData.Padding = New System.Windows.Forms.Padding(3)
        Me.tpPerformanceData.Size = New System.Drawing.Size(633, 548)
        Me.tpPerformanceData.TabIndex = 2
        Me.tpPerformanceData.Text = "Performance Data"
        Me.tpPerformanceData.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.TableLayoutPanel3.ColumnCount = 2
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.ChartPerformanceY, 1, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.tbPerformance, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.ChartPerformanceX, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.Panel2, 1, 0)
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(6, 6)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 2
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(624, 536)
        Me.TableLayoutPanel3.TabIndex = 5
        '
        'ChartPerformanceY
        '
        Me.ChartPerformanceY.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.ChartPerformanceY.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ChartPerformanceY.EqualScales = False
        Me.ChartPerformanceY.Location = New System.Drawing.Point(315, 271)
        Me.ChartPerformanceY.Name = "ChartPerformanceY"
        Me.ChartPerformanceY.ShowLegend = True
        Me.ChartPerformanceY.Size = New System.Drawing.Size(306, 262)
        Me.ChartPerformanceY.SuppressRedraw = False
        Me.ChartPerformanceY.TabIndex = 4
        '
        'tbPerformance
        '
        Me.tbPerformance.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.tbPerformance.Font = New System.Drawing.Font("Courier New", 9.0!)
        Me.tbPerformance.Location = New System.Drawing.Point(3, 3)
        Me.tbPerformance.Name = "tbPerformance"
        Me.tbPerformance.ReadOnly = True
        Me.tbPerformance.Size = New System.Drawing.Size(306, 262)
        Me.tbPerformance.TabIndex = 1
        Me.tbPerformance.Text = ""
        Me.tbPerformance.WordWrap = False
        '
        'ChartPerformanceX
        '
        Me.ChartPerformanceX.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.ChartPerformanceX.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ChartPerformanceX.EqualScales = False
        Me.ChartPerformanceX.Location = New System.Drawing.Point(3, 271)
        Me.ChartPerformanceX.Name = "ChartPerformanceX"
        Me.ChartPerformanceX.ShowLegend = True
        Me.ChartPerformanceX.Size = New System.Drawing.Size(306, 262)
        Me.ChartPerformanceX.SuppressRedraw = False
        Me.ChartPerformanceX.TabIndex = 3
        '
        'Panel2
        '
        Me.Panel2.AutoScroll = True
        Me.Panel2.Controls.Add(Me.gbEvaluationFlow)
        Me.Panel2.Controls.Add(Me.tbDriftCriteria)
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Controls.Add(Me.gbDriftCriteria)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(315, 3)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(306, 262)
        Me.Panel2.TabIndex = 5
        '
        'gbEvaluationFlow
        '
        Me.gbEvaluationFlow.Controls.Add(Me.rbFlowUp)
        Me.gbEvaluationFlow.Controls.Add(Me.rbFlowRight)
        Me.gbEvaluationFlow.Location = New System.Drawing.Point(6, 21)
        Me.gbEvaluationFlow.Name = "gbEvaluationFlow"
        Me.gbEvaluationFlow.Size = New System.Drawing.Size(277, 67)
        Me.gbEvaluationFlow.TabIndex = 3
        Me.gbEvaluationFlow.TabStop = False
        Me.gbEvaluationFlow.Text = "Evaluation Flow"
        '
        'rbFlowUp
        '
        Me.rbFlowUp.AutoSize = True
        Me.rbFlowUp.Checked = True
        Me.rbFlowUp.Location = New System.Drawing.Point(6, 19)
        Me.rbFlowUp.Name = "rbFlowUp"
        Me.rbFlowUp.Size = New System.Drawing.Size(108, 17)
        Me.rbFlowUp.TabIndex = 1
        Me.rbFlowUp.TabStop = True
        Me.rbFlowUp.Text = "Upward from Sd"
        Me.rbFlowUp.UseVisualStyleBackColor = True
        '
        'rbFlowRight
        '
        Me.rbFlowRight.AutoSize = True
        Me.rbFlowRight.Location = New System.Drawing.Point(6, 42)
        Me.rbFlowRight.Name = "rbFlowRight"
        Me.rbFlowRight.Size = New System.Drawing.Size(197, 17)
        Me.rbFlowRight.TabIndex = 0
        Me.rbFlowRight.Text = "Right from probability of exceedance"
        Me.rbFlowRight.UseVisualStyleBackColor = True
        '
        'tbDriftCriteria
        '
        Me.tbDriftCriteria.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbDriftCriteria.Location = New System.Drawing.Point(3, 167)
        Me.tbDriftCriteria.Name = "tbDriftCriteria"
        Me.tbDriftCriteria.ReadOnly = True
        Me.tbDriftCriteria.Size = New System.Drawing.Size(280, 110)
        Me.tbDriftCriteria.TabIndex = 2
        Me.tbDriftCriteria.Text = ""
        Me.tbDriftCriteria.WordWrap = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(3, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 15)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Chart Options"
        '
        'gbDriftCriteria
        '
        Me.gbDriftCriteria.Controls.Add(Me.rbOD)
        Me.gbDriftCriteria.Controls.Add(Me.rbOSL)
        Me.gbDriftCriteria.Location = New System.Drawing.Point(6, 94)
        Me.gbDriftCriteria.Name = "gbDriftCriteria"
        Me.gbDriftCriteria.Size = New System.Drawing.Size(277, 67)
        Me.gbDriftCriteria.TabIndex = 0
        Me.gbDriftCriteria.TabStop = False
        Me.gbDriftCriteria.Text = "Drift Criteria"
        '
        'rbOD
        '
        Me.rbOD.AutoSize = True
        Me.rbOD.Location = New System.Drawing.Point(6, 19)
        Me.rbOD.Name = "rbOD"
        Me.rbOD.Size = New System.Drawing.Size(133, 17)
        Me.rbOD.TabIndex = 1
        Me.rbOD.Text = "Onset of Damage (OD)"
        Me.rbOD.UseVisualStyleBackColor = True
        '
        'rbOSL
        '
        Me.rbOSL.AutoSize = True
        Me.rbOSL.Checked = True
        Me.rbOSL.Location = New System.Drawing.Point(6, 42)
        Me.rbOSL.Name = "rbOSL"
        Me.rbOSL.Size = New System.Drawing.Size(163, 17)
        Me.rbOSL.TabIndex = 0
        Me.rbOSL.TabStop = True
        Me.rbOSL.Text = "Onset of Strength Loss (OSL)"
        Me.rbOSL.UseVisualStyleBackColor = True
        '
        'cobPOE
        '
        Me.cobPOE.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.cobPOE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobPOE.FormattingEnabled = True
        Me.cobPOE.Location = New System.Drawing.Point(588, 3)
        Me.cobPOE.Name = "cobPOE"
        Me.cobPOE.SelectedEnumValue = Nothing
        Me.cobPOE.Size = New System.Drawing.Size(66, 21)
        Me.cobPOE.TabIndex = 11
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(336, 6)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(246, 13)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "Probability of Exceedance for Retrofit Acceptance:"
        '
        'SummaryControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.cobPOE)
        Me.Controls.Add(Me.Label2)
        Me.MinimumSize = New System.Drawing.Size(575, 432)
        Me.Name = "SummaryControl"
        Me.Size = New System.Drawing.Size(667, 617)
        Me.gbRetrofit.ResumeLayout(False)
        Me.gbRetrofit.PerformLayout()
        Me.gbYScales.ResumeLayout(False)
        Me.gbYScales.PerformLayout()
        Me.gbPlotContent.ResumeLayout(False)
        Me.gbPlotContent.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.tpEvaluationData.ResumeLayout(False)
        Me.tpBackboneCurves.ResumeLayout(False)
        Me.tpPerformanceData.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.gbEvaluationFlow.ResumeLayout(False)
        Me.gbEvaluationFlow.PerformLayout()
        Me.gbDriftCriteria.ResumeLayout(False)
        Me.gbDriftCriteria.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
