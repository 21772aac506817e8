<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShearwallPropertiesControl
    Inherits CadPanelSubControl

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShearwallPropertiesControl))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cobSheathingAssemblies = New MainClassLibrary.ComboBox()
        Me.bExpand = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbSumOpenArea = New MainClassLibrary.TextBoxWithUnits()
        Me.gbGravityLoad = New MainClassLibrary.GroupBox()
        Me.lblUnitGravityLoad = New System.Windows.Forms.Label()
        Me.bMeasure = New System.Windows.Forms.Button()
        Me.lblGrav4 = New System.Windows.Forms.Label()
        Me.lblGrav2 = New System.Windows.Forms.Label()
        Me.tbAreaLoad = New MainClassLibrary.TextBoxWithUnits()
        Me.lblGrav3 = New System.Windows.Forms.Label()
        Me.tbTribWidth = New MainClassLibrary.TextBoxWithUnits()
        Me.tbLevels = New MainClassLibrary.NumericTextBox()
        Me.lblGrav5 = New System.Windows.Forms.Label()
        Me.lblGrav6 = New System.Windows.Forms.Label()
        Me.cobBotLabel = New MainClassLibrary.ComboBoxEnum()
        Me.cobTopLabel = New MainClassLibrary.ComboBoxEnum()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.tbSumFullHeight = New MainClassLibrary.TextBoxWithUnits()
        Me.chkbOverrideStory = New System.Windows.Forms.CheckBox()
        Me.gbPerforations = New MainClassLibrary.GroupBox()
        Me.bCalcPerf = New System.Windows.Forms.Button()
        Me.lblWallHeight = New System.Windows.Forms.Label()
        Me.tbWallHeight = New MainClassLibrary.TextBoxWithUnits()
        Me.tbHoldDownStrength = New MainClassLibrary.TextBoxWithUnits()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.gbViewMode = New MainClassLibrary.GroupBox()
        Me.rbViewAfterRetrofit = New System.Windows.Forms.RadioButton()
        Me.rbViewBeforeRetrofit = New System.Windows.Forms.RadioButton()
        Me.chkbRemoveDuringRetrofit = New System.Windows.Forms.CheckBox()
        Me.bViewBackboneCurves = New System.Windows.Forms.Button()
        Me.chkbSimplifiedQot = New System.Windows.Forms.CheckBox()
        Me.bViewLevelProperties = New System.Windows.Forms.Button()
        Me.gbGravityLoad.SuspendLayout()
        Me.gbPerforations.SuspendLayout()
        Me.gbViewMode.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(21, 91)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(62, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Assemblies:"
        '
        'cobSheathingAssemblies
        '
        Me.cobSheathingAssemblies.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cobSheathingAssemblies.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobSheathingAssemblies.FormattingEnabled = True
        Me.cobSheathingAssemblies.ItemHeight = 18
        Me.cobSheathingAssemblies.Location = New System.Drawing.Point(88, 87)
        Me.cobSheathingAssemblies.Name = "cobSheathingAssemblies"
        Me.cobSheathingAssemblies.Size = New System.Drawing.Size(224, 24)
        Me.cobSheathingAssemblies.TabIndex = 0
        '
        'bExpand
        '
        Me.bExpand.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bExpand.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bExpand.Image = My.Resources.Resources.Icon08_SortDescending
        Me.bExpand.Location = New System.Drawing.Point(325, 10)
        Me.bExpand.Name = "bExpand"
        Me.bExpand.Size = New System.Drawing.Size(24, 20)
        Me.bExpand.TabIndex = 1
        Me.bExpand.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(21, 133)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(58, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Top Label:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(21, 160)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(58, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Bot. Label:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(22, 51)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(85, 13)
        Me.Label2.TabIndex = 48
        Me.Label2.Text = "Total open area:"
        '
        'tbSumOpenArea
        '
        Me.tbSumOpenArea.AllowBlank = False
        Me.tbSumOpenArea.BackColor = System.Drawing.Color.White
        Me.tbSumOpenArea.DefaultUnitsString = "ft2"
        Me.tbSumOpenArea.ExclusiveMax = False
        Me.tbSumOpenArea.ExclusiveMin = False
        Me.tbSumOpenArea.Format = "auto"
        Me.tbSumOpenArea.IsIntegralValue = False
        Me.tbSumOpenArea.Location = New System.Drawing.Point(113, 48)
        Me.tbSumOpenArea.Maximum = 0R
        Me.tbSumOpenArea.Minimum = 0R
        Me.tbSumOpenArea.Name = "tbSumOpenArea"
        Me.tbSumOpenArea.Size = New System.Drawing.Size(50, 20)
        Me.tbSumOpenArea.TabIndex = 47
        Me.tbSumOpenArea.Text = "0 ft2"
        Me.tbSumOpenArea.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'gbGravityLoad
        '
        Me.gbGravityLoad.Controls.Add(Me.lblUnitGravityLoad)
        Me.gbGravityLoad.Controls.Add(Me.bMeasure)
        Me.gbGravityLoad.Controls.Add(Me.lblGrav4)
        Me.gbGravityLoad.Controls.Add(Me.lblGrav2)
        Me.gbGravityLoad.Controls.Add(Me.tbAreaLoad)
        Me.gbGravityLoad.Controls.Add(Me.lblGrav3)
        Me.gbGravityLoad.Controls.Add(Me.tbTribWidth)
        Me.gbGravityLoad.Controls.Add(Me.tbLevels)
        Me.gbGravityLoad.Controls.Add(Me.lblGrav5)
        Me.gbGravityLoad.Controls.Add(Me.lblGrav6)
        Me.gbGravityLoad.Location = New System.Drawing.Point(20, 271)
        Me.gbGravityLoad.Name = "gbGravityLoad"
        Me.gbGravityLoad.Size = New System.Drawing.Size(292, 79)
        Me.gbGravityLoad.TabIndex = 46
        Me.gbGravityLoad.TabStop = False
        Me.gbGravityLoad.Text = "Gravity Load"
        '
        'lblUnitGravityLoad
        '
        Me.lblUnitGravityLoad.AutoSize = True
        Me.lblUnitGravityLoad.Location = New System.Drawing.Point(292, 42)
        Me.lblUnitGravityLoad.Name = "lblUnitGravityLoad"
        Me.lblUnitGravityLoad.Size = New System.Drawing.Size(0, 13)
        Me.lblUnitGravityLoad.TabIndex = 44
        '
        'bMeasure
        '
        Me.bMeasure.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bMeasure.Location = New System.Drawing.Point(206, 38)
        Me.bMeasure.Name = "bMeasure"
        Me.bMeasure.Size = New System.Drawing.Size(24, 20)
        Me.bMeasure.TabIndex = 2
        Me.bMeasure.Text = "..."
        Me.bMeasure.UseVisualStyleBackColor = True
        '
        'lblGrav4
        '
        Me.lblGrav4.AutoSize = True
        Me.lblGrav4.Location = New System.Drawing.Point(248, 21)
        Me.lblGrav4.Name = "lblGrav4"
        Me.lblGrav4.Size = New System.Drawing.Size(38, 13)
        Me.lblGrav4.TabIndex = 43
        Me.lblGrav4.Text = "Levels"
        '
        'lblGrav2
        '
        Me.lblGrav2.AutoSize = True
        Me.lblGrav2.Location = New System.Drawing.Point(68, 21)
        Me.lblGrav2.Name = "lblGrav2"
        Me.lblGrav2.Size = New System.Drawing.Size(56, 13)
        Me.lblGrav2.TabIndex = 41
        Me.lblGrav2.Text = "Area Load"
        '
        'tbAreaLoad
        '
        Me.tbAreaLoad.AllowBlank = False
        Me.tbAreaLoad.BackColor = System.Drawing.Color.White
        Me.tbAreaLoad.DefaultUnitsString = "psf"
        Me.tbAreaLoad.ExclusiveMax = False
        Me.tbAreaLoad.ExclusiveMin = False
        Me.tbAreaLoad.Format = "auto"
        Me.tbAreaLoad.IsIntegralValue = False
        Me.tbAreaLoad.Location = New System.Drawing.Point(68, 37)
        Me.tbAreaLoad.Maximum = 0R
        Me.tbAreaLoad.Minimum = 0R
        Me.tbAreaLoad.Name = "tbAreaLoad"
        Me.tbAreaLoad.Size = New System.Drawing.Size(59, 20)
        Me.tbAreaLoad.TabIndex = 0
        Me.tbAreaLoad.Text = "30 psf"
        Me.tbAreaLoad.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'lblGrav3
        '
        Me.lblGrav3.AutoSize = True
        Me.lblGrav3.Location = New System.Drawing.Point(144, 21)
        Me.lblGrav3.Name = "lblGrav3"
        Me.lblGrav3.Size = New System.Drawing.Size(59, 13)
        Me.lblGrav3.TabIndex = 42
        Me.lblGrav3.Text = "Trib. Width"
        '
        'tbTribWidth
        '
        Me.tbTribWidth.AllowBlank = False
        Me.tbTribWidth.BackColor = System.Drawing.Color.White
        Me.tbTribWidth.DefaultUnitsString = "ft"
        Me.tbTribWidth.ExclusiveMax = False
        Me.tbTribWidth.ExclusiveMin = False
        Me.tbTribWidth.Format = "auto"
        Me.tbTribWidth.IsIntegralValue = False
        Me.tbTribWidth.Location = New System.Drawing.Point(147, 37)
        Me.tbTribWidth.Maximum = 0R
        Me.tbTribWidth.Minimum = 0R
        Me.tbTribWidth.Name = "tbTribWidth"
        Me.tbTribWidth.Size = New System.Drawing.Size(59, 20)
        Me.tbTribWidth.TabIndex = 1
        Me.tbTribWidth.Text = "10 ft"
        Me.tbTribWidth.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'tbLevels
        '
        Me.tbLevels.AllowBlank = False
        Me.tbLevels.ExclusiveMax = False
        Me.tbLevels.ExclusiveMin = False
        Me.tbLevels.Format = "auto"
        Me.tbLevels.IsIntegralValue = False
        Me.tbLevels.Location = New System.Drawing.Point(251, 37)
        Me.tbLevels.Maximum = 0R
        Me.tbLevels.Minimum = 1R
        Me.tbLevels.Name = "tbLevels"
        Me.tbLevels.Size = New System.Drawing.Size(35, 20)
        Me.tbLevels.TabIndex = 3
        Me.tbLevels.Text = "1"
        Me.tbLevels.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'lblGrav5
        '
        Me.lblGrav5.AutoSize = True
        Me.lblGrav5.Location = New System.Drawing.Point(131, 40)
        Me.lblGrav5.Name = "lblGrav5"
        Me.lblGrav5.Size = New System.Drawing.Size(12, 13)
        Me.lblGrav5.TabIndex = 39
        Me.lblGrav5.Text = "x"
        '
        'lblGrav6
        '
        Me.lblGrav6.AutoSize = True
        Me.lblGrav6.Location = New System.Drawing.Point(235, 40)
        Me.lblGrav6.Name = "lblGrav6"
        Me.lblGrav6.Size = New System.Drawing.Size(12, 13)
        Me.lblGrav6.TabIndex = 40
        Me.lblGrav6.Text = "x"
        '
        'cobBotLabel
        '
        Me.cobBotLabel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobBotLabel.FormattingEnabled = True
        Me.cobBotLabel.ItemHeight = 13
        Me.cobBotLabel.Location = New System.Drawing.Point(88, 157)
        Me.cobBotLabel.Name = "cobBotLabel"
        Me.cobBotLabel.SelectedEnumValue = Nothing
        Me.cobBotLabel.Size = New System.Drawing.Size(224, 21)
        Me.cobBotLabel.TabIndex = 3
        '
        'cobTopLabel
        '
        Me.cobTopLabel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobTopLabel.FormattingEnabled = True
        Me.cobTopLabel.ItemHeight = 13
        Me.cobTopLabel.Location = New System.Drawing.Point(88, 130)
        Me.cobTopLabel.Name = "cobTopLabel"
        Me.cobTopLabel.SelectedEnumValue = Nothing
        Me.cobTopLabel.Size = New System.Drawing.Size(224, 21)
        Me.cobTopLabel.TabIndex = 2
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(20, 25)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(174, 13)
        Me.Label7.TabIndex = 51
        Me.Label7.Text = "Total length of full-height segments:"
        '
        'tbSumFullHeight
        '
        Me.tbSumFullHeight.AllowBlank = False
        Me.tbSumFullHeight.BackColor = System.Drawing.Color.White
        Me.tbSumFullHeight.DefaultUnitsString = "ft"
        Me.tbSumFullHeight.ExclusiveMax = False
        Me.tbSumFullHeight.ExclusiveMin = True
        Me.tbSumFullHeight.Format = "auto"
        Me.tbSumFullHeight.IsIntegralValue = False
        Me.tbSumFullHeight.Location = New System.Drawing.Point(200, 22)
        Me.tbSumFullHeight.Maximum = 0R
        Me.tbSumFullHeight.Minimum = 0R
        Me.tbSumFullHeight.Name = "tbSumFullHeight"
        Me.tbSumFullHeight.Size = New System.Drawing.Size(50, 20)
        Me.tbSumFullHeight.TabIndex = 50
        Me.tbSumFullHeight.Text = "0 ft"
        Me.tbSumFullHeight.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'chkbOverrideStory
        '
        Me.chkbOverrideStory.AutoSize = True
        Me.chkbOverrideStory.Location = New System.Drawing.Point(149, 386)
        Me.chkbOverrideStory.Name = "chkbOverrideStory"
        Me.chkbOverrideStory.Size = New System.Drawing.Size(123, 17)
        Me.chkbOverrideStory.TabIndex = 53
        Me.chkbOverrideStory.Text = "Override story height"
        Me.chkbOverrideStory.UseVisualStyleBackColor = True
        '
        'gbPerforations
        '
        Me.gbPerforations.Controls.Add(Me.bCalcPerf)
        Me.gbPerforations.Controls.Add(Me.tbSumFullHeight)
        Me.gbPerforations.Controls.Add(Me.Label2)
        Me.gbPerforations.Controls.Add(Me.Label7)
        Me.gbPerforations.Controls.Add(Me.tbSumOpenArea)
        Me.gbPerforations.Location = New System.Drawing.Point(20, 184)
        Me.gbPerforations.Name = "gbPerforations"
        Me.gbPerforations.Size = New System.Drawing.Size(292, 81)
        Me.gbPerforations.TabIndex = 54
        Me.gbPerforations.TabStop = False
        Me.gbPerforations.Text = "Perforations"
        '
        'bCalcPerf
        '
        Me.bCalcPerf.Image = CType(resources.GetObject("bCalcPerf.Image"), System.Drawing.Image)
        Me.bCalcPerf.Location = New System.Drawing.Point(257, 21)
        Me.bCalcPerf.Name = "bCalcPerf"
        Me.bCalcPerf.Size = New System.Drawing.Size(28, 47)
        Me.bCalcPerf.TabIndex = 52
        Me.bCalcPerf.UseVisualStyleBackColor = True
        '
        'lblWallHeight
        '
        Me.lblWallHeight.AutoSize = True
        Me.lblWallHeight.Location = New System.Drawing.Point(24, 387)
        Me.lblWallHeight.Name = "lblWallHeight"
        Me.lblWallHeight.Size = New System.Drawing.Size(63, 13)
        Me.lblWallHeight.TabIndex = 55
        Me.lblWallHeight.Text = "Wall height:"
        '
        'tbWallHeight
        '
        Me.tbWallHeight.AllowBlank = False
        Me.tbWallHeight.BackColor = System.Drawing.Color.White
        Me.tbWallHeight.DefaultUnitsString = "in"
        Me.tbWallHeight.Enabled = False
        Me.tbWallHeight.ExclusiveMax = False
        Me.tbWallHeight.ExclusiveMin = True
        Me.tbWallHeight.Format = "auto"
        Me.tbWallHeight.IsIntegralValue = False
        Me.tbWallHeight.Location = New System.Drawing.Point(93, 384)
        Me.tbWallHeight.Maximum = 216.0R
        Me.tbWallHeight.Minimum = 0R
        Me.tbWallHeight.Name = "tbWallHeight"
        Me.tbWallHeight.Size = New System.Drawing.Size(50, 20)
        Me.tbWallHeight.TabIndex = 56
        Me.tbWallHeight.Text = "8'-0"""
        Me.tbWallHeight.UseRange = MainClassLibrary.UseRangeEnum.Both
        '
        'tbHoldDownStrength
        '
        Me.tbHoldDownStrength.AllowBlank = False
        Me.tbHoldDownStrength.DefaultUnitsString = "lbs"
        Me.tbHoldDownStrength.ExclusiveMax = False
        Me.tbHoldDownStrength.ExclusiveMin = False
        Me.tbHoldDownStrength.Format = ""
        Me.tbHoldDownStrength.IsIntegralValue = False
        Me.tbHoldDownStrength.Location = New System.Drawing.Point(133, 412)
        Me.tbHoldDownStrength.Maximum = 0R
        Me.tbHoldDownStrength.Minimum = 0R
        Me.tbHoldDownStrength.Name = "tbHoldDownStrength"
        Me.tbHoldDownStrength.Size = New System.Drawing.Size(50, 20)
        Me.tbHoldDownStrength.TabIndex = 58
        Me.tbHoldDownStrength.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(25, 415)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(102, 13)
        Me.Label5.TabIndex = 57
        Me.Label5.Text = "Hold-down strength:"
        '
        'gbViewMode
        '
        Me.gbViewMode.Controls.Add(Me.rbViewAfterRetrofit)
        Me.gbViewMode.Controls.Add(Me.rbViewBeforeRetrofit)
        Me.gbViewMode.Location = New System.Drawing.Point(20, 7)
        Me.gbViewMode.Name = "gbViewMode"
        Me.gbViewMode.Size = New System.Drawing.Size(292, 45)
        Me.gbViewMode.TabIndex = 59
        Me.gbViewMode.TabStop = False
        Me.gbViewMode.Text = "View Mode"
        '
        'rbViewAfterRetrofit
        '
        Me.rbViewAfterRetrofit.AutoSize = True
        Me.rbViewAfterRetrofit.Location = New System.Drawing.Point(149, 19)
        Me.rbViewAfterRetrofit.Name = "rbViewAfterRetrofit"
        Me.rbViewAfterRetrofit.Size = New System.Drawing.Size(84, 17)
        Me.rbViewAfterRetrofit.TabIndex = 1
        Me.rbViewAfterRetrofit.Tag = "2"
        Me.rbViewAfterRetrofit.Text = "After Retrofit"
        Me.rbViewAfterRetrofit.UseVisualStyleBackColor = True
        '
        'rbViewBeforeRetrofit
        '
        Me.rbViewBeforeRetrofit.AutoSize = True
        Me.rbViewBeforeRetrofit.Checked = True
        Me.rbViewBeforeRetrofit.Location = New System.Drawing.Point(23, 19)
        Me.rbViewBeforeRetrofit.Name = "rbViewBeforeRetrofit"
        Me.rbViewBeforeRetrofit.Size = New System.Drawing.Size(93, 17)
        Me.rbViewBeforeRetrofit.TabIndex = 0
        Me.rbViewBeforeRetrofit.TabStop = True
        Me.rbViewBeforeRetrofit.Tag = "1"
        Me.rbViewBeforeRetrofit.Text = "Before Retrofit"
        Me.rbViewBeforeRetrofit.UseVisualStyleBackColor = True
        '
        'chkbRemoveDuringRetrofit
        '
        Me.chkbRemoveDuringRetrofit.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkbRemoveDuringRetrofit.Location = New System.Drawing.Point(24, 439)
        Me.chkbRemoveDuringRetrofit.Name = "chkbRemoveDuringRetrofit"
        Me.chkbRemoveDuringRetrofit.Size = New System.Drawing.Size(154, 22)
        Me.chkbRemoveDuringRetrofit.TabIndex = 61
        Me.chkbRemoveDuringRetrofit.Text = "Remove wall during retrofit:"
        Me.chkbRemoveDuringRetrofit.UseVisualStyleBackColor = True
        '
        'bViewBackboneCurves
        '
        Me.bViewBackboneCurves.Location = New System.Drawing.Point(169, 58)
        Me.bViewBackboneCurves.Name = "bViewBackboneCurves"
        Me.bViewBackboneCurves.Size = New System.Drawing.Size(143, 23)
        Me.bViewBackboneCurves.TabIndex = 62
        Me.bViewBackboneCurves.Text = "View Backbone Curves"
        Me.bViewBackboneCurves.UseVisualStyleBackColor = True
        '
        'chkbSimplifiedQot
        '
        Me.chkbSimplifiedQot.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkbSimplifiedQot.Location = New System.Drawing.Point(23, 354)
        Me.chkbSimplifiedQot.Name = "chkbSimplifiedQot"
        Me.chkbSimplifiedQot.Size = New System.Drawing.Size(263, 22)
        Me.chkbSimplifiedQot.TabIndex = 63
        Me.chkbSimplifiedQot.Text = "Use simplified approach for overturning  reduction:"
        Me.chkbSimplifiedQot.UseVisualStyleBackColor = True
        '
        'bViewLevelProperties
        '
        Me.bViewLevelProperties.Location = New System.Drawing.Point(20, 58)
        Me.bViewLevelProperties.Name = "bViewLevelProperties"
        Me.bViewLevelProperties.Size = New System.Drawing.Size(143, 23)
        Me.bViewLevelProperties.TabIndex = 64
        Me.bViewLevelProperties.Text = "Level Properties"
        Me.bViewLevelProperties.UseVisualStyleBackColor = True
        '
        'ShearwallPropertiesControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.bViewLevelProperties)
        Me.Controls.Add(Me.chkbSimplifiedQot)
        Me.Controls.Add(Me.bViewBackboneCurves)
        Me.Controls.Add(Me.chkbRemoveDuringRetrofit)
        Me.Controls.Add(Me.gbViewMode)
        Me.Controls.Add(Me.tbHoldDownStrength)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.tbWallHeight)
        Me.Controls.Add(Me.lblWallHeight)
        Me.Controls.Add(Me.chkbOverrideStory)
        Me.Controls.Add(Me.gbPerforations)
        Me.Controls.Add(Me.gbGravityLoad)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.bExpand)
        Me.Controls.Add(Me.cobBotLabel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cobTopLabel)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cobSheathingAssemblies)
        Me.Name = "ShearwallPropertiesControl"
        Me.Size = New System.Drawing.Size(365, 484)
        Me.gbGravityLoad.ResumeLayout(False)
        Me.gbGravityLoad.PerformLayout()
        Me.gbPerforations.ResumeLayout(False)
        Me.gbPerforations.PerformLayout()
        Me.gbViewMode.ResumeLayout(False)
        Me.gbViewMode.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend bExpand As System.Windows.Forms.Button
    Friend cobTopLabel As MainClassLibrary.ComboBoxEnum
    Friend cobBotLabel As MainClassLibrary.ComboBoxEnum
    Friend cobSheathingAssemblies As MainClassLibrary.ComboBox
    Friend Label1 As System.Windows.Forms.Label
    Friend Label3 As System.Windows.Forms.Label
    Friend Label4 As System.Windows.Forms.Label
    Friend bMeasure As System.Windows.Forms.Button
    Friend lblGrav4 As System.Windows.Forms.Label
    Friend lblGrav3 As System.Windows.Forms.Label
    Friend lblGrav2 As System.Windows.Forms.Label
    Friend lblGrav6 As System.Windows.Forms.Label
    Friend lblGrav5 As System.Windows.Forms.Label
    Friend tbLevels As MainClassLibrary.NumericTextBox
    Friend tbTribWidth As MainClassLibrary.TextBoxWithUnits
    Friend tbAreaLoad As MainClassLibrary.TextBoxWithUnits
    Friend gbGravityLoad As MainClassLibrary.GroupBox
    Friend lblUnitGravityLoad As System.Windows.Forms.Label
    Friend tbSumOpenArea As MainClassLibrary.TextBoxWithUnits
    Friend Label2 As System.Windows.Forms.Label
    Friend Label7 As System.Windows.Forms.Label
    Friend tbSumFullHeight As MainClassLibrary.TextBoxWithUnits
    Friend chkbOverrideStory As System.Windows.Forms.CheckBox
    Friend gbPerforations As MainClassLibrary.GroupBox
    Friend lblWallHeight As System.Windows.Forms.Label
    Friend tbWallHeight As MainClassLibrary.TextBoxWithUnits
    Friend tbHoldDownStrength As MainClassLibrary.TextBoxWithUnits
    Friend Label5 As System.Windows.Forms.Label
    Friend gbViewMode As MainClassLibrary.GroupBox
    Friend rbViewBeforeRetrofit As System.Windows.Forms.RadioButton
    Friend rbViewAfterRetrofit As System.Windows.Forms.RadioButton
    Friend chkbRemoveDuringRetrofit As System.Windows.Forms.CheckBox
    Friend bCalcPerf As System.Windows.Forms.Button
    Friend bViewBackboneCurves As System.Windows.Forms.Button
    Friend chkbSimplifiedQot As System.Windows.Forms.CheckBox
    Friend bViewLevelProperties As System.Windows.Forms.Button
End Class
