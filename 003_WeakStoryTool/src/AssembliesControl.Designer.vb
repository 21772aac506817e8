Partial Class AssembliesControl
    Inherits BaseControl

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents bAddNew As System.Windows.Forms.Button
    Friend WithEvents chtAssemblies As MainClassLibrary.Charting.ChartPanel
    Private dgvAssemblies As MainClassLibrary.DataGridView
    Private dgvLayers As MainClassLibrary.DataGridView
    Friend WithEvents chtLayers As MainClassLibrary.Charting.ChartPanel
    Friend WithEvents pnlAssemblies As System.Windows.Forms.Panel
    Friend WithEvents pnlLayers As System.Windows.Forms.Panel
    Friend WithEvents lblLayers As System.Windows.Forms.Label
    Friend WithEvents lblAssemblies As System.Windows.Forms.Label
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblTitle As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Component Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.chtAssemblies = New MainClassLibrary.Charting.ChartPanel()
        Me.bAddNew = New System.Windows.Forms.Button()
        Me.pnlAssemblies = New System.Windows.Forms.Panel()
        Me.lblAssemblies = New System.Windows.Forms.Label()
        Me.chtLayers = New MainClassLibrary.Charting.ChartPanel()
        Me.pnlLayers = New System.Windows.Forms.Panel()
        Me.lblLayers = New System.Windows.Forms.Label()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlAssemblies.SuspendLayout()
        Me.pnlLayers.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.Color.Black
        Me.lblTitle.Location = New System.Drawing.Point(16, 10)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(222, 16)
        Me.lblTitle.TabIndex = 31
        Me.lblTitle.Text = "Sheathing Layers and Assemblies"
        '
        'chtAssemblies
        '
        Me.chtAssemblies.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chtAssemblies.EqualScales = False
        Me.chtAssemblies.Location = New System.Drawing.Point(3, 217)
        Me.chtAssemblies.MinimumSize = New System.Drawing.Size(319, 107)
        Me.chtAssemblies.Name = "chtAssemblies"
        Me.chtAssemblies.ShowLegend = True
        Me.chtAssemblies.Size = New System.Drawing.Size(341, 208)
        Me.chtAssemblies.SuppressRedraw = False
        Me.chtAssemblies.TabIndex = 25
        '
        'bAddNew
        '
        Me.bAddNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bAddNew.Image = My.Resources.Icon16_NewDocument
        Me.bAddNew.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.bAddNew.Location = New System.Drawing.Point(225, 1)
        Me.bAddNew.Name = "bAddNew"
        Me.bAddNew.Size = New System.Drawing.Size(113, 22)
        Me.bAddNew.TabIndex = 29
        Me.bAddNew.Text = "New Assembly"
        Me.bAddNew.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'pnlAssemblies
        '
        Me.pnlAssemblies.Controls.Add(Me.lblAssemblies)
        Me.pnlAssemblies.Controls.Add(Me.bAddNew)
        Me.pnlAssemblies.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlAssemblies.Location = New System.Drawing.Point(3, 3)
        Me.pnlAssemblies.Name = "pnlAssemblies"
        Me.pnlAssemblies.Size = New System.Drawing.Size(341, 208)
        Me.pnlAssemblies.TabIndex = 28
        '
        'lblAssemblies
        '
        Me.lblAssemblies.AutoSize = True
        Me.lblAssemblies.ForeColor = System.Drawing.Color.Black
        Me.lblAssemblies.Location = New System.Drawing.Point(3, 6)
        Me.lblAssemblies.Name = "lblAssemblies"
        Me.lblAssemblies.Size = New System.Drawing.Size(110, 13)
        Me.lblAssemblies.TabIndex = 1
        Me.lblAssemblies.Text = "Sheathing Assemblies"
        '
        'chtLayers
        '
        Me.chtLayers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chtLayers.EqualScales = False
        Me.chtLayers.Location = New System.Drawing.Point(3, 217)
        Me.chtLayers.MinimumSize = New System.Drawing.Size(319, 107)
        Me.chtLayers.Name = "chtLayers"
        Me.chtLayers.ShowLegend = True
        Me.chtLayers.Size = New System.Drawing.Size(321, 208)
        Me.chtLayers.SuppressRedraw = False
        Me.chtLayers.TabIndex = 26
        '
        'pnlLayers
        '
        Me.pnlLayers.Controls.Add(Me.lblLayers)
        Me.pnlLayers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlLayers.Location = New System.Drawing.Point(3, 3)
        Me.pnlLayers.Name = "pnlLayers"
        Me.pnlLayers.Size = New System.Drawing.Size(321, 208)
        Me.pnlLayers.TabIndex = 27
        '
        'lblLayers
        '
        Me.lblLayers.AutoSize = True
        Me.lblLayers.ForeColor = System.Drawing.Color.Black
        Me.lblLayers.Location = New System.Drawing.Point(3, 6)
        Me.lblLayers.Name = "lblLayers"
        Me.lblLayers.Size = New System.Drawing.Size(89, 13)
        Me.lblLayers.TabIndex = 0
        Me.lblLayers.Text = "Sheathing Layers"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer1.Location = New System.Drawing.Point(13, 29)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TableLayoutPanel2)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.TableLayoutPanel3)
        Me.SplitContainer1.Size = New System.Drawing.Size(686, 432)
        Me.SplitContainer1.SplitterDistance = 331
        Me.SplitContainer1.TabIndex = 32
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 1
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.pnlLayers, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.chtLayers, 0, 1)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(327, 428)
        Me.TableLayoutPanel2.TabIndex = 0
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.ColumnCount = 1
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.chtAssemblies, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.pnlAssemblies, 0, 0)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 2
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(347, 428)
        Me.TableLayoutPanel3.TabIndex = 1
        '
        'AssembliesControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.lblTitle)
        Me.MinimumSize = New System.Drawing.Size(712, 474)
        Me.Name = "AssembliesControl"
        Me.Size = New System.Drawing.Size(712, 474)
        Me.pnlAssemblies.ResumeLayout(False)
        Me.pnlAssemblies.PerformLayout()
        Me.pnlLayers.ResumeLayout(False)
        Me.pnlLayers.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
