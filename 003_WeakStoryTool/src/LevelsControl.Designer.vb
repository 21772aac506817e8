Partial Class LevelsControl
    Inherits BaseControl

    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tpShearwallLayout As System.Windows.Forms.TabPage
    Friend WithEvents cobSelectedLevel As System.Windows.Forms.ComboBox
    Friend WithEvents tpShearwallTable As System.Windows.Forms.TabPage
    Friend WithEvents bCycleLevel As System.Windows.Forms.Button
    Private components As System.ComponentModel.IContainer
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblStatus1 As System.Windows.Forms.Label

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LevelsControl))
        Me.lblTitle = New System.Windows.Forms.Label
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.tpShearwallLayout = New System.Windows.Forms.TabPage
        Me.tpShearwallTable = New System.Windows.Forms.TabPage
        Me.cobSelectedLevel = New System.Windows.Forms.ComboBox
        Me.lblStatus = New System.Windows.Forms.Label
        Me.bCycleLevel = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.lblStatus1 = New System.Windows.Forms.Label
        Me.TabControl1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.Color.Black
        Me.lblTitle.Location = New System.Drawing.Point(16, 12)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(86, 16)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "Floor Levels"
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.tpShearwallLayout)
        Me.TabControl1.Controls.Add(Me.tpShearwallTable)
        Me.TabControl1.Location = New System.Drawing.Point(13, 37)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(542, 322)
        Me.TabControl1.TabIndex = 1
        '
        'tpShearwallLayout
        '
        Me.tpShearwallLayout.Location = New System.Drawing.Point(4, 22)
        Me.tpShearwallLayout.Name = "tpShearwallLayout"
        Me.tpShearwallLayout.Padding = New System.Windows.Forms.Padding(3)
        Me.tpShearwallLayout.Size = New System.Drawing.Size(534, 296)
        Me.tpShearwallLayout.TabIndex = 0
        Me.tpShearwallLayout.Text = "Shearwall/Frame Layout"
        Me.tpShearwallLayout.UseVisualStyleBackColor = True
        '
        'tpShearwallTable
        '
        Me.tpShearwallTable.Location = New System.Drawing.Point(4, 22)
        Me.tpShearwallTable.Name = "tpShearwallTable"
        Me.tpShearwallTable.Padding = New System.Windows.Forms.Padding(3)
        Me.tpShearwallTable.Size = New System.Drawing.Size(534, 296)
        Me.tpShearwallTable.TabIndex = 3
        Me.tpShearwallTable.Text = "Shearwall/Frame Table"
        Me.tpShearwallTable.UseVisualStyleBackColor = True
        '
        'cobSelectedLevel
        '
        Me.cobSelectedLevel.DisplayMember = "Description"
        Me.cobSelectedLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobSelectedLevel.FormattingEnabled = True
        Me.cobSelectedLevel.Location = New System.Drawing.Point(108, 10)
        Me.cobSelectedLevel.Name = "cobSelectedLevel"
        Me.cobSelectedLevel.Size = New System.Drawing.Size(153, 21)
        Me.cobSelectedLevel.TabIndex = 0
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(362, 14)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 13)
        Me.lblStatus.TabIndex = 10
        '
        'bCycleLevel
        '
        Me.bCycleLevel.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.bCycleLevel.Image = CType(resources.GetObject("bCycleLevel.Image"), System.Drawing.Image)
        Me.bCycleLevel.Location = New System.Drawing.Point(262, 10)
        Me.bCycleLevel.Name = "bCycleLevel"
        Me.bCycleLevel.Size = New System.Drawing.Size(21, 21)
        Me.bCycleLevel.TabIndex = 8
        Me.bCycleLevel.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(362, 14)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(0, 13)
        Me.Label2.TabIndex = 10
        '
        'lblStatus1
        '
        Me.lblStatus1.AutoSize = True
        Me.lblStatus1.Location = New System.Drawing.Point(289, 14)
        Me.lblStatus1.Name = "lblStatus1"
        Me.lblStatus1.Size = New System.Drawing.Size(67, 13)
        Me.lblStatus1.TabIndex = 9
        Me.lblStatus1.Text = "Input Status:"
        '
        'LevelsControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblStatus1)
        Me.Controls.Add(Me.bCycleLevel)
        Me.Controls.Add(Me.cobSelectedLevel)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.lblTitle)
        Me.MinimumSize = New System.Drawing.Size(568, 344)
        Me.Name = "LevelsControl"
        Me.Size = New System.Drawing.Size(568, 372)
        Me.TabControl1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
