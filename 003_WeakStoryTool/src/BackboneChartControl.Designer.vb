<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BackboneChartControl
    Inherits CadPanelSubControl

    'Control overrides dispose to clean up the component list.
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

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Chart = New MainClassLibrary.Charting.ChartPanel()
        Me.chkbAddCurves = New System.Windows.Forms.CheckBox()
        Me.gbDirection = New MainClassLibrary.GroupBox()
        Me.lblAngle = New System.Windows.Forms.Label()
        Me.tbAngle = New MainClassLibrary.NumericTextBox()
        Me.rbX = New System.Windows.Forms.RadioButton()
        Me.rbY = New System.Windows.Forms.RadioButton()
        Me.bClose = New System.Windows.Forms.Button()
        Me.chkbShowLegend = New System.Windows.Forms.CheckBox()
        Me.gbDirection.SuspendLayout()
        Me.SuspendLayout()
        '
        'Chart
        '
        Me.Chart.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Chart.BackColor = System.Drawing.Color.White
        Me.Chart.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Chart.EqualScales = False
        Me.Chart.Location = New System.Drawing.Point(10, 33)
        Me.Chart.Name = "Chart"
        Me.Chart.ShowLegend = True
        Me.Chart.Size = New System.Drawing.Size(592, 329)
        Me.Chart.SuppressRedraw = False
        Me.Chart.TabIndex = 22
        '
        'chkbAddCurves
        '
        Me.chkbAddCurves.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkbAddCurves.AutoSize = True
        Me.chkbAddCurves.Location = New System.Drawing.Point(10, 375)
        Me.chkbAddCurves.Name = "chkbAddCurves"
        Me.chkbAddCurves.Size = New System.Drawing.Size(81, 17)
        Me.chkbAddCurves.TabIndex = 23
        Me.chkbAddCurves.Text = "Add Curves"
        Me.chkbAddCurves.UseVisualStyleBackColor = True
        '
        'gbDirection
        '
        Me.gbDirection.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbDirection.Controls.Add(Me.lblAngle)
        Me.gbDirection.Controls.Add(Me.tbAngle)
        Me.gbDirection.Controls.Add(Me.rbX)
        Me.gbDirection.Controls.Add(Me.rbY)
        Me.gbDirection.Location = New System.Drawing.Point(383, 361)
        Me.gbDirection.Name = "gbDirection"
        Me.gbDirection.Size = New System.Drawing.Size(188, 38)
        Me.gbDirection.TabIndex = 21
        Me.gbDirection.TabStop = False
        '
        'lblAngle
        '
        Me.lblAngle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblAngle.AutoSize = True
        Me.lblAngle.Location = New System.Drawing.Point(91, 16)
        Me.lblAngle.Name = "lblAngle"
        Me.lblAngle.Size = New System.Drawing.Size(37, 13)
        Me.lblAngle.TabIndex = 21
        Me.lblAngle.Text = "Angle:"
        '
        'tbAngle
        '
        Me.tbAngle.AllowBlank = False
        Me.tbAngle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbAngle.ExclusiveMax = False
        Me.tbAngle.ExclusiveMin = True
        Me.tbAngle.Location = New System.Drawing.Point(129, 13)
        Me.tbAngle.Maximum = 90.0R
        Me.tbAngle.Minimum = -90.0R
        Me.tbAngle.Name = "tbAngle"
        Me.tbAngle.Size = New System.Drawing.Size(53, 20)
        Me.tbAngle.TabIndex = 20
        Me.tbAngle.Text = "0"
        Me.tbAngle.UseRange = MainClassLibrary.UseRangeEnum.Both
        '
        'rbX
        '
        Me.rbX.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rbX.AutoSize = True
        Me.rbX.Checked = True
        Me.rbX.Location = New System.Drawing.Point(15, 14)
        Me.rbX.Name = "rbX"
        Me.rbX.Size = New System.Drawing.Size(32, 17)
        Me.rbX.TabIndex = 17
        Me.rbX.TabStop = True
        Me.rbX.Text = "X"
        Me.rbX.UseVisualStyleBackColor = True
        '
        'rbY
        '
        Me.rbY.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rbY.AutoSize = True
        Me.rbY.Location = New System.Drawing.Point(53, 14)
        Me.rbY.Name = "rbY"
        Me.rbY.Size = New System.Drawing.Size(32, 17)
        Me.rbY.TabIndex = 18
        Me.rbY.Text = "Y"
        Me.rbY.UseVisualStyleBackColor = True
        '
        'bClose
        '
        Me.bClose.Font = New System.Drawing.Font("Arial Unicode MS", 6.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bClose.Location = New System.Drawing.Point(592, 0)
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(20, 20)
        Me.bClose.TabIndex = 24
        Me.bClose.Text = "X"
        Me.bClose.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.bClose.UseVisualStyleBackColor = True
        '
        'chkbShowLegend
        '
        Me.chkbShowLegend.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkbShowLegend.AutoSize = True
        Me.chkbShowLegend.Checked = True
        Me.chkbShowLegend.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbShowLegend.Location = New System.Drawing.Point(289, 375)
        Me.chkbShowLegend.Name = "chkbShowLegend"
        Me.chkbShowLegend.Size = New System.Drawing.Size(88, 17)
        Me.chkbShowLegend.TabIndex = 25
        Me.chkbShowLegend.Text = "Show legend"
        Me.chkbShowLegend.UseVisualStyleBackColor = True
        '
        'BackboneChartControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.chkbShowLegend)
        Me.Controls.Add(Me.bClose)
        Me.Controls.Add(Me.Chart)
        Me.Controls.Add(Me.chkbAddCurves)
        Me.Controls.Add(Me.gbDirection)
        Me.Name = "BackboneChartControl"
        Me.Size = New System.Drawing.Size(612, 409)
        Me.gbDirection.ResumeLayout(False)
        Me.gbDirection.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Chart As MainClassLibrary.Charting.ChartPanel
    Friend WithEvents chkbAddCurves As System.Windows.Forms.CheckBox
    Friend WithEvents gbDirection As MainClassLibrary.GroupBox
    Friend WithEvents lblAngle As System.Windows.Forms.Label
    Friend WithEvents tbAngle As MainClassLibrary.NumericTextBox
    Friend WithEvents rbX As System.Windows.Forms.RadioButton
    Friend WithEvents rbY As System.Windows.Forms.RadioButton
    Friend WithEvents bClose As System.Windows.Forms.Button
    Friend WithEvents chkbShowLegend As System.Windows.Forms.CheckBox

End Class
