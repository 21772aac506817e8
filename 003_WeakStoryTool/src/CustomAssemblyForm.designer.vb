<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CustomAssemblyForm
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
        Me.components = New System.ComponentModel.Container()
        Me.bOK = New System.Windows.Forms.Button()
        Me.dgvPanel = New System.Windows.Forms.Panel()
        Me.chkbAbsolute = New System.Windows.Forms.CheckBox()
        Me.bTemplate = New System.Windows.Forms.Button()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.Chart1 = New MainClassLibrary.Charting.ChartPanel()
        Me.bCancel = New System.Windows.Forms.Button()
        Me.chkbFixedLength = New System.Windows.Forms.CheckBox()
        Me.tbFixedLength = New MainClassLibrary.TextBoxWithUnits()
        Me.StatusProvider1 = New MainClassLibrary.StatusProvider()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'bOK
        '
        Me.bOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bOK.Location = New System.Drawing.Point(565, 436)
        Me.bOK.Name = "bOK"
        Me.bOK.Size = New System.Drawing.Size(67, 23)
        Me.bOK.TabIndex = 3
        Me.bOK.Text = "OK"
        '
        'dgvPanel
        '
        Me.dgvPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvPanel.Location = New System.Drawing.Point(0, 0)
        Me.dgvPanel.Name = "dgvPanel"
        Me.dgvPanel.Size = New System.Drawing.Size(327, 392)
        Me.dgvPanel.TabIndex = 0
        '
        'chkbAbsolute
        '
        Me.chkbAbsolute.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkbAbsolute.AutoSize = True
        Me.chkbAbsolute.Location = New System.Drawing.Point(16, 414)
        Me.chkbAbsolute.Name = "chkbAbsolute"
        Me.chkbAbsolute.Size = New System.Drawing.Size(170, 17)
        Me.chkbAbsolute.TabIndex = 1
        Me.chkbAbsolute.Text = "Backbone has absolute forces"
        Me.chkbAbsolute.UseVisualStyleBackColor = True
        '
        'bTemplate
        '
        Me.bTemplate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bTemplate.Location = New System.Drawing.Point(192, 410)
        Me.bTemplate.Name = "bTemplate"
        Me.bTemplate.Size = New System.Drawing.Size(124, 23)
        Me.bTemplate.TabIndex = 2
        Me.bTemplate.Text = "Create from Template"
        Me.bTemplate.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(15, 12)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.dgvPanel)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Chart1)
        Me.SplitContainer1.Size = New System.Drawing.Size(693, 392)
        Me.SplitContainer1.SplitterDistance = 327
        Me.SplitContainer1.TabIndex = 6
        '
        'Chart1
        '
        Me.Chart1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Chart1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Chart1.EqualScales = False
        Me.Chart1.Location = New System.Drawing.Point(3, 4)
        Me.Chart1.Name = "Chart1"
        Me.Chart1.PrintAsBitmap = False
        Me.Chart1.ShowLegend = True
        Me.Chart1.Size = New System.Drawing.Size(356, 385)
        Me.Chart1.SuppressRedraw = False
        Me.Chart1.TabIndex = 5
        '
        'bCancel
        '
        Me.bCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bCancel.Location = New System.Drawing.Point(638, 436)
        Me.bCancel.Name = "bCancel"
        Me.bCancel.Size = New System.Drawing.Size(67, 23)
        Me.bCancel.TabIndex = 7
        Me.bCancel.Text = "Cancel"
        '
        'chkbFixedLength
        '
        Me.chkbFixedLength.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkbFixedLength.AutoSize = True
        Me.chkbFixedLength.Location = New System.Drawing.Point(340, 414)
        Me.chkbFixedLength.Name = "chkbFixedLength"
        Me.chkbFixedLength.Size = New System.Drawing.Size(129, 17)
        Me.chkbFixedLength.TabIndex = 9
        Me.chkbFixedLength.Text = "Fixed-length assembly"
        Me.chkbFixedLength.UseVisualStyleBackColor = True
        '
        'tbFixedLength
        '
        Me.tbFixedLength.AllowBlank = False
        Me.tbFixedLength.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tbFixedLength.BackColor = System.Drawing.Color.White
        Me.tbFixedLength.DefaultUnitsString = "in"
        Me.tbFixedLength.Enabled = False
        Me.tbFixedLength.ExclusiveMax = False
        Me.tbFixedLength.ExclusiveMin = True
        Me.tbFixedLength.Format = "auto"
        Me.tbFixedLength.Location = New System.Drawing.Point(475, 413)
        Me.tbFixedLength.Maximum = 0R
        Me.tbFixedLength.Minimum = 0R
        Me.tbFixedLength.Name = "tbFixedLength"
        Me.tbFixedLength.Size = New System.Drawing.Size(54, 20)
        Me.tbFixedLength.TabIndex = 10
        Me.tbFixedLength.Text = "10 ft"
        Me.tbFixedLength.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'StatusProvider1
        '
        Me.StatusProvider1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StatusProvider1.BlinkingInterval = 0
        Me.StatusProvider1.Location = New System.Drawing.Point(540, 438)
        Me.StatusProvider1.MaximumSize = New System.Drawing.Size(16, 16)
        Me.StatusProvider1.MinimumSize = New System.Drawing.Size(16, 16)
        Me.StatusProvider1.Name = "StatusProvider1"
        Me.StatusProvider1.Size = New System.Drawing.Size(16, 16)
        Me.StatusProvider1.SuppressSound = True
        Me.StatusProvider1.TabIndex = 8
        '
        'CustomAssemblyForm
        '
        Me.AcceptButton = Me.bOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(722, 471)
        Me.Controls.Add(Me.tbFixedLength)
        Me.Controls.Add(Me.chkbFixedLength)
        Me.Controls.Add(Me.StatusProvider1)
        Me.Controls.Add(Me.bTemplate)
        Me.Controls.Add(Me.chkbAbsolute)
        Me.Controls.Add(Me.bCancel)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.bOK)
        Me.MinimumSize = New System.Drawing.Size(738, 404)
        Me.Name = "CustomAssemblyForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Custom backbone definition"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bOK As System.Windows.Forms.Button
    Friend WithEvents dgvPanel As System.Windows.Forms.Panel
    Friend WithEvents Chart1 As MainClassLibrary.Charting.ChartPanel
    Friend WithEvents chkbAbsolute As System.Windows.Forms.CheckBox
    Friend WithEvents bTemplate As System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents bCancel As System.Windows.Forms.Button
    Friend WithEvents StatusProvider1 As MainClassLibrary.StatusProvider
    Friend WithEvents chkbFixedLength As System.Windows.Forms.CheckBox
    Friend WithEvents tbFixedLength As MainClassLibrary.TextBoxWithUnits
End Class
