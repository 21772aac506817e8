<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BackboneTemplateForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.chkbAbsolute = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbK = New MainClassLibrary.NumericTextBox()
        Me.tbFU = New MainClassLibrary.NumericTextBox()
        Me.lblStiffnessUnits = New System.Windows.Forms.Label()
        Me.lblUltimateForceUnits = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbDU = New MainClassLibrary.NumericTextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblYieldForceUnits = New System.Windows.Forms.Label()
        Me.tbFY = New MainClassLibrary.NumericTextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(92, 178)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 5
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'chkbAbsolute
        '
        Me.chkbAbsolute.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkbAbsolute.AutoSize = True
        Me.chkbAbsolute.Checked = True
        Me.chkbAbsolute.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbAbsolute.Location = New System.Drawing.Point(63, 155)
        Me.chkbAbsolute.Name = "chkbAbsolute"
        Me.chkbAbsolute.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkbAbsolute.Size = New System.Drawing.Size(170, 17)
        Me.chkbAbsolute.TabIndex = 4
        Me.chkbAbsolute.Text = "Backbone has absolute forces"
        Me.chkbAbsolute.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(31, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Initial Stiffness:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(17, 70)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(91, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Ultimate Strength:"
        '
        'tbK
        '
        Me.tbK.AllowBlank = False
        Me.tbK.ExclusiveMax = False
        Me.tbK.ExclusiveMin = True
        Me.tbK.Location = New System.Drawing.Point(114, 16)
        Me.tbK.Maximum = 0R
        Me.tbK.Minimum = 0R
        Me.tbK.Name = "tbK"
        Me.tbK.Size = New System.Drawing.Size(68, 20)
        Me.tbK.TabIndex = 0
        Me.tbK.Text = "30"
        Me.tbK.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'tbFU
        '
        Me.tbFU.AllowBlank = False
        Me.tbFU.ExclusiveMax = False
        Me.tbFU.ExclusiveMin = True
        Me.tbFU.Location = New System.Drawing.Point(114, 67)
        Me.tbFU.Maximum = 0R
        Me.tbFU.Minimum = 0R
        Me.tbFU.Name = "tbFU"
        Me.tbFU.Size = New System.Drawing.Size(68, 20)
        Me.tbFU.TabIndex = 2
        Me.tbFU.Text = "35"
        Me.tbFU.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'lblStiffnessUnits
        '
        Me.lblStiffnessUnits.AutoSize = True
        Me.lblStiffnessUnits.Location = New System.Drawing.Point(186, 19)
        Me.lblStiffnessUnits.Name = "lblStiffnessUnits"
        Me.lblStiffnessUnits.Size = New System.Drawing.Size(61, 13)
        Me.lblStiffnessUnits.TabIndex = 11
        Me.lblStiffnessUnits.Text = "kips/% Drift"
        '
        'lblUltimateForceUnits
        '
        Me.lblUltimateForceUnits.AutoSize = True
        Me.lblUltimateForceUnits.Location = New System.Drawing.Point(186, 70)
        Me.lblUltimateForceUnits.Name = "lblUltimateForceUnits"
        Me.lblUltimateForceUnits.Size = New System.Drawing.Size(26, 13)
        Me.lblUltimateForceUnits.TabIndex = 12
        Me.lblUltimateForceUnits.Text = "kips"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(186, 96)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(15, 13)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "%"
        '
        'tbDU
        '
        Me.tbDU.AllowBlank = False
        Me.tbDU.ExclusiveMax = False
        Me.tbDU.ExclusiveMin = True
        Me.tbDU.Location = New System.Drawing.Point(114, 93)
        Me.tbDU.Maximum = 0R
        Me.tbDU.Minimum = 0R
        Me.tbDU.Name = "tbDU"
        Me.tbDU.Size = New System.Drawing.Size(68, 20)
        Me.tbDU.TabIndex = 3
        Me.tbDU.Text = "5"
        Me.tbDU.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(22, 96)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(82, 13)
        Me.Label4.TabIndex = 13
        Me.Label4.Text = "Drift at Ultimate:"
        '
        'lblYieldForceUnits
        '
        Me.lblYieldForceUnits.AutoSize = True
        Me.lblYieldForceUnits.Location = New System.Drawing.Point(186, 45)
        Me.lblYieldForceUnits.Name = "lblYieldForceUnits"
        Me.lblYieldForceUnits.Size = New System.Drawing.Size(26, 13)
        Me.lblYieldForceUnits.TabIndex = 18
        Me.lblYieldForceUnits.Text = "kips"
        '
        'tbFY
        '
        Me.tbFY.AllowBlank = False
        Me.tbFY.ExclusiveMax = False
        Me.tbFY.ExclusiveMin = True
        Me.tbFY.Location = New System.Drawing.Point(114, 42)
        Me.tbFY.Maximum = 0R
        Me.tbFY.Minimum = 0R
        Me.tbFY.Name = "tbFY"
        Me.tbFY.Size = New System.Drawing.Size(68, 20)
        Me.tbFY.TabIndex = 1
        Me.tbFY.Text = "25"
        Me.tbFY.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(28, 45)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(76, 13)
        Me.Label6.TabIndex = 16
        Me.Label6.Text = "Yield Strength:"
        '
        'BackboneTemplateForm
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(250, 219)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblYieldForceUnits)
        Me.Controls.Add(Me.tbFY)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.tbDU)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lblUltimateForceUnits)
        Me.Controls.Add(Me.lblStiffnessUnits)
        Me.Controls.Add(Me.tbFU)
        Me.Controls.Add(Me.tbK)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.chkbAbsolute)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BackboneTemplateForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Trilinear Backbone Template"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents chkbAbsolute As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbK As MainClassLibrary.NumericTextBox
    Friend WithEvents tbFU As MainClassLibrary.NumericTextBox
    Friend WithEvents lblStiffnessUnits As System.Windows.Forms.Label
    Friend WithEvents lblUltimateForceUnits As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tbDU As MainClassLibrary.NumericTextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblYieldForceUnits As System.Windows.Forms.Label
    Friend WithEvents tbFY As MainClassLibrary.NumericTextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
End Class
