Namespace Charting
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SeriesAutoFormatDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
                Me.selectedSeries = Nothing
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
        Me.bCancel = New System.Windows.Forms.Button()
        Me.bOK = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.bColor1 = New System.Windows.Forms.Button()
        Me.pnlSwatch1 = New System.Windows.Forms.Panel()
        Me.gbLastSeries = New System.Windows.Forms.GroupBox()
        Me.bColor2 = New System.Windows.Forms.Button()
        Me.pnlSwatch2 = New System.Windows.Forms.Panel()
        Me.gbMarkerStyle = New GroupBox()
        Me.cobMarker = New MainClassLibrary.ComboBoxEnum()
        Me.tbMarkerSize = New MainClassLibrary.TrackBarWithTextBox()
        Me.gbMarker = New GroupBox()
        Me.rbMarkerConst = New System.Windows.Forms.RadioButton()
        Me.rbMarkerMC = New System.Windows.Forms.RadioButton()
        Me.rbMarkerCM = New System.Windows.Forms.RadioButton()
        Me.gbColor = New GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.rbColorConst = New System.Windows.Forms.RadioButton()
        Me.rbColorConstSL = New System.Windows.Forms.RadioButton()
        Me.rbColorGradient = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New GroupBox()
        Me.tbLineWidth = New MainClassLibrary.TrackBarWithTextBox()
        Me.cobDashStyle = New MainClassLibrary.ComboBoxEnum()
        Me.GroupBox3.SuspendLayout()
        Me.gbLastSeries.SuspendLayout()
        Me.gbMarkerStyle.SuspendLayout()
        Me.gbMarker.SuspendLayout()
        Me.gbColor.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'bCancel
        '
        Me.bCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.bCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bCancel.Location = New System.Drawing.Point(326, 575)
        Me.bCancel.Name = "bCancel"
        Me.bCancel.Size = New System.Drawing.Size(75, 23)
        Me.bCancel.TabIndex = 3
        Me.bCancel.Text = "Cancel"
        Me.bCancel.UseVisualStyleBackColor = true
        '
        'bOK
        '
        Me.bOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.bOK.Location = New System.Drawing.Point(245, 575)
        Me.bOK.Name = "bOK"
        Me.bOK.Size = New System.Drawing.Size(75, 23)
        Me.bOK.TabIndex = 2
        Me.bOK.Text = "OK"
        Me.bOK.UseVisualStyleBackColor = true
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.bColor1)
        Me.GroupBox3.Controls.Add(Me.pnlSwatch1)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 464)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(182, 90)
        Me.GroupBox3.TabIndex = 4
        Me.GroupBox3.TabStop = false
        Me.GroupBox3.Text = "First series"
        '
        'bColor1
        '
        Me.bColor1.Location = New System.Drawing.Point(12, 24)
        Me.bColor1.Name = "bColor1"
        Me.bColor1.Size = New System.Drawing.Size(83, 23)
        Me.bColor1.TabIndex = 1
        Me.bColor1.Text = "Color scheme"
        Me.bColor1.UseVisualStyleBackColor = true
        '
        'pnlSwatch1
        '
        Me.pnlSwatch1.Location = New System.Drawing.Point(101, 24)
        Me.pnlSwatch1.Name = "pnlSwatch1"
        Me.pnlSwatch1.Size = New System.Drawing.Size(66, 50)
        Me.pnlSwatch1.TabIndex = 0
        '
        'gbLastSeries
        '
        Me.gbLastSeries.Controls.Add(Me.bColor2)
        Me.gbLastSeries.Controls.Add(Me.pnlSwatch2)
        Me.gbLastSeries.Location = New System.Drawing.Point(222, 464)
        Me.gbLastSeries.Name = "gbLastSeries"
        Me.gbLastSeries.Size = New System.Drawing.Size(182, 93)
        Me.gbLastSeries.TabIndex = 5
        Me.gbLastSeries.TabStop = false
        Me.gbLastSeries.Text = "Last series"
        '
        'bColor2
        '
        Me.bColor2.Location = New System.Drawing.Point(12, 24)
        Me.bColor2.Name = "bColor2"
        Me.bColor2.Size = New System.Drawing.Size(83, 23)
        Me.bColor2.TabIndex = 1
        Me.bColor2.Text = "Color scheme"
        Me.bColor2.UseVisualStyleBackColor = true
        '
        'pnlSwatch2
        '
        Me.pnlSwatch2.Location = New System.Drawing.Point(101, 24)
        Me.pnlSwatch2.Name = "pnlSwatch2"
        Me.pnlSwatch2.Size = New System.Drawing.Size(66, 50)
        Me.pnlSwatch2.TabIndex = 0
        '
        'gbMarkerStyle
        '
        Me.gbMarkerStyle.Controls.Add(Me.cobMarker)
        Me.gbMarkerStyle.Controls.Add(Me.tbMarkerSize)
        Me.gbMarkerStyle.Location = New System.Drawing.Point(12, 334)
        Me.gbMarkerStyle.Name = "gbMarkerStyle"
        Me.gbMarkerStyle.Size = New System.Drawing.Size(182, 123)
        Me.gbMarkerStyle.TabIndex = 6
        Me.gbMarkerStyle.TabStop = false
        Me.gbMarkerStyle.Text = "Marker Style"
        '
        'cobMarker
        '
        Me.cobMarker.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobMarker.FormattingEnabled = true
        Me.cobMarker.Location = New System.Drawing.Point(6, 26)
        Me.cobMarker.Name = "cobMarker"
        Me.cobMarker.SelectedEnumValue = Nothing
        Me.cobMarker.Size = New System.Drawing.Size(161, 21)
        Me.cobMarker.TabIndex = 2
        '
        'tbMarkerSize
        '
        Me.tbMarkerSize.ExclusiveMax = false
        Me.tbMarkerSize.ExclusiveMin = true
        Me.tbMarkerSize.Location = New System.Drawing.Point(6, 72)
        Me.tbMarkerSize.Maximum = 5R
        Me.tbMarkerSize.Minimum = 0R
        Me.tbMarkerSize.MinimumSize = New System.Drawing.Size(100, 45)
        Me.tbMarkerSize.Name = "tbMarkerSize"
        Me.tbMarkerSize.Size = New System.Drawing.Size(161, 45)
        Me.tbMarkerSize.SplitterOrientation = System.Windows.Forms.Orientation.Vertical
        Me.tbMarkerSize.TabIndex = 3
        Me.tbMarkerSize.TextBoxWidth = 40
        Me.tbMarkerSize.Value = 1R
        '
        'gbMarker
        '
        Me.gbMarker.Controls.Add(Me.rbMarkerConst)
        Me.gbMarker.Controls.Add(Me.rbMarkerMC)
        Me.gbMarker.Controls.Add(Me.rbMarkerCM)
        Me.gbMarker.Location = New System.Drawing.Point(12, 242)
        Me.gbMarker.Name = "gbMarker"
        Me.gbMarker.Size = New System.Drawing.Size(392, 87)
        Me.gbMarker.TabIndex = 1
        Me.gbMarker.TabStop = false
        Me.gbMarker.Text = "Marker Enumeration"
        '
        'rbMarkerConst
        '
        Me.rbMarkerConst.AutoSize = true
        Me.rbMarkerConst.Location = New System.Drawing.Point(269, 24)
        Me.rbMarkerConst.Name = "rbMarkerConst"
        Me.rbMarkerConst.Size = New System.Drawing.Size(102, 17)
        Me.rbMarkerConst.TabIndex = 2
        Me.rbMarkerConst.Tag = "2"
        Me.rbMarkerConst.Text = "Constant marker"
        Me.rbMarkerConst.UseVisualStyleBackColor = true
        '
        'rbMarkerMC
        '
        Me.rbMarkerMC.AutoSize = true
        Me.rbMarkerMC.Location = New System.Drawing.Point(19, 52)
        Me.rbMarkerMC.Name = "rbMarkerMC"
        Me.rbMarkerMC.Size = New System.Drawing.Size(190, 17)
        Me.rbMarkerMC.TabIndex = 1
        Me.rbMarkerMC.Tag = "1"
        Me.rbMarkerMC.Text = "Enumerate markers first then colors"
        Me.rbMarkerMC.UseVisualStyleBackColor = true
        '
        'rbMarkerCM
        '
        Me.rbMarkerCM.AutoSize = true
        Me.rbMarkerCM.Checked = true
        Me.rbMarkerCM.Location = New System.Drawing.Point(19, 24)
        Me.rbMarkerCM.Name = "rbMarkerCM"
        Me.rbMarkerCM.Size = New System.Drawing.Size(188, 17)
        Me.rbMarkerCM.TabIndex = 0
        Me.rbMarkerCM.TabStop = true
        Me.rbMarkerCM.Tag = "0"
        Me.rbMarkerCM.Text = "Enumerate colors first, then marker"
        Me.rbMarkerCM.UseVisualStyleBackColor = true
        '
        'gbColor
        '
        Me.gbColor.Controls.Add(Me.Label3)
        Me.gbColor.Controls.Add(Me.Label2)
        Me.gbColor.Controls.Add(Me.Label1)
        Me.gbColor.Controls.Add(Me.rbColorConst)
        Me.gbColor.Controls.Add(Me.rbColorConstSL)
        Me.gbColor.Controls.Add(Me.rbColorGradient)
        Me.gbColor.Location = New System.Drawing.Point(12, 12)
        Me.gbColor.Name = "gbColor"
        Me.gbColor.Size = New System.Drawing.Size(392, 224)
        Me.gbColor.TabIndex = 0
        Me.gbColor.TabStop = false
        Me.gbColor.Text = "Color Enumeration"
        '
        'Label3
        '
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label3.Location = New System.Drawing.Point(36, 117)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(350, 35)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Pick first and last color schemes. Other color schemes will be interpolated in HS"& _ 
    "L space. Marker style varies as specified below."
        '
        'Label2
        '
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label2.Location = New System.Drawing.Point(36, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(350, 49)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Vary hue, starting with hue of first series. Hold saturation and luminescence con"& _ 
    "stant. Marker style incremenets once hue angle repeats."
        '
        'Label1
        '
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label1.Location = New System.Drawing.Point(36, 190)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 23)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Enumerate marker styles only."
        '
        'rbColorConst
        '
        Me.rbColorConst.AutoSize = true
        Me.rbColorConst.Location = New System.Drawing.Point(19, 167)
        Me.rbColorConst.Name = "rbColorConst"
        Me.rbColorConst.Size = New System.Drawing.Size(93, 17)
        Me.rbColorConst.TabIndex = 2
        Me.rbColorConst.Tag = "2"
        Me.rbColorConst.Text = "Constant color"
        Me.rbColorConst.UseVisualStyleBackColor = true
        '
        'rbColorConstSL
        '
        Me.rbColorConstSL.AutoSize = true
        Me.rbColorConstSL.Checked = true
        Me.rbColorConstSL.Location = New System.Drawing.Point(19, 22)
        Me.rbColorConstSL.Name = "rbColorConstSL"
        Me.rbColorConstSL.Size = New System.Drawing.Size(186, 17)
        Me.rbColorConstSL.TabIndex = 1
        Me.rbColorConstSL.TabStop = true
        Me.rbColorConstSL.Tag = "1"
        Me.rbColorConstSL.Text = "Constant saturation/luminescence"
        Me.rbColorConstSL.UseVisualStyleBackColor = true
        '
        'rbColorGradient
        '
        Me.rbColorGradient.AutoSize = true
        Me.rbColorGradient.Location = New System.Drawing.Point(19, 97)
        Me.rbColorGradient.Name = "rbColorGradient"
        Me.rbColorGradient.Size = New System.Drawing.Size(228, 17)
        Me.rbColorGradient.TabIndex = 0
        Me.rbColorGradient.Tag = "0"
        Me.rbColorGradient.Text = "Gradient (pick first and later color schemes)"
        Me.rbColorGradient.UseVisualStyleBackColor = true
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.tbLineWidth)
        Me.GroupBox1.Controls.Add(Me.cobDashStyle)
        Me.GroupBox1.Location = New System.Drawing.Point(222, 335)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(182, 123)
        Me.GroupBox1.TabIndex = 22
        Me.GroupBox1.TabStop = false
        Me.GroupBox1.Text = "Line Style"
        '
        'tbLineWidth
        '
        Me.tbLineWidth.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tbLineWidth.ExclusiveMax = false
        Me.tbLineWidth.ExclusiveMin = true
        Me.tbLineWidth.Location = New System.Drawing.Point(6, 64)
        Me.tbLineWidth.Maximum = 4R
        Me.tbLineWidth.Minimum = 0R
        Me.tbLineWidth.MinimumSize = New System.Drawing.Size(100, 45)
        Me.tbLineWidth.Name = "tbLineWidth"
        Me.tbLineWidth.Size = New System.Drawing.Size(161, 45)
        Me.tbLineWidth.SplitterOrientation = System.Windows.Forms.Orientation.Vertical
        Me.tbLineWidth.TabIndex = 18
        Me.tbLineWidth.TextBoxWidth = 40
        Me.tbLineWidth.Value = 1R
        '
        'cobDashStyle
        '
        Me.cobDashStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobDashStyle.FormattingEnabled = true
        Me.cobDashStyle.Location = New System.Drawing.Point(6, 26)
        Me.cobDashStyle.Name = "cobDashStyle"
        Me.cobDashStyle.SelectedEnumValue = Nothing
        Me.cobDashStyle.Size = New System.Drawing.Size(161, 21)
        Me.cobDashStyle.TabIndex = 17
        '
        'SeriesAutoFormatDialog
        '
        Me.AcceptButton = Me.bOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bCancel
        Me.ClientSize = New System.Drawing.Size(413, 610)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.gbMarkerStyle)
        Me.Controls.Add(Me.gbLastSeries)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.gbMarker)
        Me.Controls.Add(Me.gbColor)
        Me.Controls.Add(Me.bCancel)
        Me.Controls.Add(Me.bOK)
        Me.Name = "SeriesAutoFormatDialog"
        Me.Text = "Series Auto Format"
        Me.GroupBox3.ResumeLayout(false)
        Me.gbLastSeries.ResumeLayout(false)
        Me.gbMarkerStyle.ResumeLayout(false)
        Me.gbMarker.ResumeLayout(false)
        Me.gbMarker.PerformLayout
        Me.gbColor.ResumeLayout(false)
        Me.gbColor.PerformLayout
        Me.GroupBox1.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents bCancel As System.Windows.Forms.Button
    Friend WithEvents bOK As System.Windows.Forms.Button
    Friend WithEvents gbColor As GroupBox
    Friend WithEvents rbColorConstSL As System.Windows.Forms.RadioButton
    Friend WithEvents rbColorGradient As System.Windows.Forms.RadioButton
    Friend WithEvents gbMarker As GroupBox
    Friend WithEvents rbMarkerConst As System.Windows.Forms.RadioButton
    Friend WithEvents rbMarkerMC As System.Windows.Forms.RadioButton
    Friend WithEvents rbMarkerCM As System.Windows.Forms.RadioButton
    Friend WithEvents rbColorConst As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents cobMarker As MainClassLibrary.ComboBoxEnum
    Friend WithEvents bColor1 As System.Windows.Forms.Button
    Friend WithEvents pnlSwatch1 As System.Windows.Forms.Panel
    Friend WithEvents gbLastSeries As System.Windows.Forms.GroupBox
    Friend WithEvents bColor2 As System.Windows.Forms.Button
    Friend WithEvents pnlSwatch2 As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbMarkerSize As MainClassLibrary.TrackBarWithTextBox
    Friend WithEvents gbMarkerStyle As GroupBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents tbLineWidth As MainClassLibrary.TrackBarWithTextBox
    Friend WithEvents cobDashStyle As MainClassLibrary.ComboBoxEnum
End Class
End Namespace
