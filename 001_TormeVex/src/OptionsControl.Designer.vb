Partial Public Class tRebar

    Partial Private Class OptionsControl

        Friend WithEvents cobSize As ComboBox
        Friend WithEvents cobTermination0 As MainClassLibrary.ComboBoxEnum
        Friend WithEvents cobTermination1 As MainClassLibrary.ComboBoxEnum
        Friend WithEvents cobOffset As MainClassLibrary.ComboBoxEnum
        Friend WithEvents chkbIsStirrup As System.Windows.Forms.CheckBox
        Friend WithEvents lblOffset As System.Windows.Forms.Label
        Friend WithEvents Label1 As System.Windows.Forms.Label
        Friend WithEvents Label2 As System.Windows.Forms.Label
        Friend WithEvents Label3 As System.Windows.Forms.Label

        Private Sub InitializeComponent()
            Me.cobSize = New System.Windows.Forms.ComboBox
            Me.cobOffset = New MainClassLibrary.ComboBoxEnum
            Me.cobTermination0 = New MainClassLibrary.ComboBoxEnum
            Me.chkbIsStirrup = New System.Windows.Forms.CheckBox
            Me.lblOffset = New System.Windows.Forms.Label
            Me.Label1 = New System.Windows.Forms.Label
            Me.Label2 = New System.Windows.Forms.Label
            Me.cobTermination1 = New MainClassLibrary.ComboBoxEnum
            Me.Label3 = New System.Windows.Forms.Label
            Me.SuspendLayout()
            '
            'cobSize
            '
            Me.cobSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cobSize.FormattingEnabled = True
            Me.cobSize.Tag = tRebar.OptionsControl.SettingEnum.Size
            Me.cobSize.Location = New System.Drawing.Point(81, 7)
            Me.cobSize.Name = "cobSize"
            Me.cobSize.Size = New System.Drawing.Size(121, 21)
            Me.cobSize.TabIndex = 0
            '
            'cobOffset
            '
            Me.cobOffset.DrawMode = System.Windows.Forms.DrawMode.Normal
            Me.cobOffset.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cobOffset.Tag = tRebar.OptionsControl.SettingEnum.Offset
            Me.cobOffset.FormattingEnabled = True
            Me.cobOffset.ItemHeight = 36
            Me.cobOffset.Location = New System.Drawing.Point(81, 34)
            Me.cobOffset.Name = "cobOffset"
            Me.cobOffset.SelectedEnumValue = Nothing
            Me.cobOffset.Size = New System.Drawing.Size(121, 42)
            Me.cobOffset.TabIndex = 1
            '
            'cobTermination0
            '
            Me.cobTermination0.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
            Me.cobTermination0.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cobTermination0.Tag = tRebar.OptionsControl.SettingEnum.Termination0
            Me.cobTermination0.FormattingEnabled = True
            Me.cobTermination0.ItemHeight = 36
            Me.cobTermination0.Location = New System.Drawing.Point(81, 82)
            Me.cobTermination0.Name = "cobTermination0"
            Me.cobTermination0.SelectedEnumValue = Nothing
            Me.cobTermination0.Size = New System.Drawing.Size(121, 42)
            Me.cobTermination0.TabIndex = 2
            '
            'cobTermination1
            '
            Me.cobTermination1.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
            Me.cobTermination1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cobTermination1.FormattingEnabled = True
            Me.cobTermination1.ItemHeight = 36
            Me.cobTermination1.Location = New System.Drawing.Point(81, 130)
            Me.cobTermination1.Name = "cobTermination1"
            Me.cobTermination1.SelectedEnumValue = Nothing
            Me.cobTermination1.Size = New System.Drawing.Size(121, 42)
            Me.cobTermination1.TabIndex = 3
            Me.cobTermination1.Tag = tRebar.OptionsControl.SettingEnum.Termination1
            '
            'chkbIsStirrup
            '
            Me.chkbIsStirrup.AutoSize = True
            Me.chkbIsStirrup.Location = New System.Drawing.Point(81, 182)
            Me.chkbIsStirrup.Name = "chkbIsStirrup"
            Me.chkbIsStirrup.Size = New System.Drawing.Size(56, 17)
            Me.chkbIsStirrup.TabIndex = 4
            Me.chkbIsStirrup.Text = "Stirrup"
            Me.chkbIsStirrup.UseVisualStyleBackColor = True
            Me.chkbIsStirrup.Tag = tRebar.OptionsControl.SettingEnum.IsStirrup
            '
            'lblOffset
            '
            Me.lblOffset.AutoSize = True
            Me.lblOffset.Location = New System.Drawing.Point(7, 37)
            Me.lblOffset.Name = "lblOffset"
            Me.lblOffset.Size = New System.Drawing.Size(68, 13)
            Me.lblOffset.TabIndex = 4
            Me.lblOffset.Text = "Offset"
            '
            'Label1
            '
            Me.Label1.AutoSize = True
            Me.Label1.Location = New System.Drawing.Point(7, 85)
            Me.Label1.Name = "Label1"
            Me.Label1.Size = New System.Drawing.Size(68, 13)
            Me.Label1.TabIndex = 4
            Me.Label1.Text = "Termination0"
            '
            'Label2
            '
            Me.Label2.AutoSize = True
            Me.Label2.Location = New System.Drawing.Point(7, 133)
            Me.Label2.Name = "Label2"
            Me.Label2.Size = New System.Drawing.Size(68, 13)
            Me.Label2.TabIndex = 5
            Me.Label2.Text = "Termination1"
            '
            'Label3
            '
            Me.Label3.AutoSize = True
            Me.Label3.Location = New System.Drawing.Point(7, 10)
            Me.Label3.Name = "Label3"
            Me.Label3.Size = New System.Drawing.Size(27, 13)
            Me.Label3.TabIndex = 6
            Me.Label3.Text = "Size"
            '
            'OptionsControl
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.Controls.Add(Me.Label3)
            Me.Controls.Add(Me.Label2)
            Me.Controls.Add(Me.Label1)
            Me.Controls.Add(Me.chkbIsStirrup)
            Me.Controls.Add(Me.cobTermination1)
            Me.Controls.Add(Me.cobTermination0)
            Me.Controls.Add(Me.lblOffset)
            Me.Controls.Add(Me.cobOffset)
            Me.Controls.Add(Me.cobSize)
            Me.Name = "OptionsControl"
            Me.Size = New System.Drawing.Size(213, 208)
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

    End Class

End Class
