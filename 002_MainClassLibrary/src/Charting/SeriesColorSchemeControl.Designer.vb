Namespace Charting
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SeriesColorSchemeControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.tbMarkerFill = New MainClassLibrary.TrackBarWithTextBox()
        Me.tbMarkerEdge = New MainClassLibrary.TrackBarWithTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbMarkerSize = New MainClassLibrary.TrackBarWithTextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cbAlpha = New MainClassLibrary.ColorBar()
        Me.MarkerGrid = New MainClassLibrary.Charting.SeriesColorSchemeControl.MarkerGridControl()
        Me.HueGrid = New MainClassLibrary.HueGrid()
        Me.RichLabel1 = New MainClassLibrary.TextRendererControl()
        Me.RichLabel2 = New MainClassLibrary.TextRendererControl()
        Me.RichLabel3 = New MainClassLibrary.TextRendererControl()
        Me.RichLabel4 = New MainClassLibrary.TextRendererControl()
        Me.RichLabel5 = New MainClassLibrary.TextRendererControl()
        Me.RichLabel6 = New MainClassLibrary.TextRendererControl()
        Me.cobMarker = New MainClassLibrary.ComboBoxEnum()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.tbL = New MainClassLibrary.NumericTextBox()
        Me.tbS = New MainClassLibrary.NumericTextBox()
        Me.GroupBox3 = New MainClassLibrary.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbLineWidth = New MainClassLibrary.NumericTextBox()
        Me.cobDashStyle = New MainClassLibrary.ComboBoxEnum()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.tbMarkerFill)
        Me.GroupBox1.Controls.Add(Me.tbMarkerEdge)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(211, 367)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(196, 123)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Marker luminescence shift"
        '
        'tbMarkerFill
        '
        Me.tbMarkerFill.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbMarkerFill.ExclusiveMax = False
        Me.tbMarkerFill.ExclusiveMin = False
        Me.tbMarkerFill.Location = New System.Drawing.Point(47, 70)
        Me.tbMarkerFill.Maximum = 50.0R
        Me.tbMarkerFill.Minimum = -50.0R
        Me.tbMarkerFill.MinimumSize = New System.Drawing.Size(100, 45)
        Me.tbMarkerFill.Name = "tbMarkerFill"
        Me.tbMarkerFill.Size = New System.Drawing.Size(143, 45)
        Me.tbMarkerFill.SplitterOrientation = System.Windows.Forms.Orientation.Vertical
        Me.tbMarkerFill.TabIndex = 19
        Me.tbMarkerFill.TextBoxWidth = 40
        Me.tbMarkerFill.Value = 10.0R
        '
        'tbMarkerEdge
        '
        Me.tbMarkerEdge.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbMarkerEdge.ExclusiveMax = False
        Me.tbMarkerEdge.ExclusiveMin = False
        Me.tbMarkerEdge.Location = New System.Drawing.Point(47, 19)
        Me.tbMarkerEdge.Maximum = 50.0R
        Me.tbMarkerEdge.Minimum = -50.0R
        Me.tbMarkerEdge.MinimumSize = New System.Drawing.Size(100, 45)
        Me.tbMarkerEdge.Name = "tbMarkerEdge"
        Me.tbMarkerEdge.Size = New System.Drawing.Size(143, 45)
        Me.tbMarkerEdge.SplitterOrientation = System.Windows.Forms.Orientation.Vertical
        Me.tbMarkerEdge.TabIndex = 18
        Me.tbMarkerEdge.TextBoxWidth = 40
        Me.tbMarkerEdge.Value = -10.0R
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 77)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(22, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Fill:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(35, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Edge:"
        '
        'tbMarkerSize
        '
        Me.tbMarkerSize.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbMarkerSize.ExclusiveMax = False
        Me.tbMarkerSize.ExclusiveMin = True
        Me.tbMarkerSize.Location = New System.Drawing.Point(6, 64)
        Me.tbMarkerSize.Maximum = 5.0R
        Me.tbMarkerSize.Minimum = 0.0R
        Me.tbMarkerSize.MinimumSize = New System.Drawing.Size(100, 45)
        Me.tbMarkerSize.Name = "tbMarkerSize"
        Me.tbMarkerSize.Size = New System.Drawing.Size(150, 45)
        Me.tbMarkerSize.SplitterOrientation = System.Windows.Forms.Orientation.Vertical
        Me.tbMarkerSize.TabIndex = 17
        Me.tbMarkerSize.TextBoxWidth = 40
        Me.tbMarkerSize.Value = 1.0R
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(84, 10)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(102, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Color scheme (S, L):"
        '
        'cbAlpha
        '
        Me.cbAlpha.BarBackColor = System.Drawing.SystemColors.Control
        Me.cbAlpha.ColorComponentType = MainClassLibrary.ColorComponentEnum.Alpha
        Me.cbAlpha.LabelText = "A"
        Me.cbAlpha.Location = New System.Drawing.Point(5, 25)
        Me.cbAlpha.Name = "cbAlpha"
        Me.cbAlpha.OrientHorizontal = False
        Me.cbAlpha.SelectedIndex = 0
        Me.cbAlpha.Size = New System.Drawing.Size(35, 304)
        Me.cbAlpha.TabIndex = 5
        '
        'MarkerGrid
        '
        Me.MarkerGrid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.MarkerGrid.Location = New System.Drawing.Point(87, 29)
        Me.MarkerGrid.Name = "MarkerGrid"
        Me.MarkerGrid.ReferenceBackColor = Global.System.Drawing.Color.Empty
        Me.MarkerGrid.SelectedL = 10
        Me.MarkerGrid.SelectedS = 0
        Me.MarkerGrid.Size = New System.Drawing.Size(470, 304)
        Me.MarkerGrid.TabIndex = 0
        '
        'HueGrid
        '
        Me.HueGrid.Gradation = 30
        Me.HueGrid.Location = New System.Drawing.Point(46, 42)
        Me.HueGrid.Name = "HueGrid"
        Me.HueGrid.OrientHorizontal = False
        Me.HueGrid.SelectedHue = 0
        Me.HueGrid.Size = New System.Drawing.Size(35, 267)
        Me.HueGrid.TabIndex = 9
        '
        'RichLabel1
        '
        Me.RichLabel1.HorizontalAlignment = Global.MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.RichLabel1.Location = New System.Drawing.Point(558, 83)
        Me.RichLabel1.Name = "RichLabel1"
        Me.RichLabel1.OrientVertical = True
        Me.RichLabel1.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.[Default]
        Me.RichLabel1.Size = New System.Drawing.Size(28, 198)
        Me.RichLabel1.TabIndex = 10
        Me.RichLabel1.Text = "Luminescence ( brightness )"
        Me.RichLabel1.VerticalAlignment = Global.MainClassLibrary.VerticalAlignmentEnum.Center
        '
        'RichLabel2
        '
        Me.RichLabel2.HorizontalAlignment = Global.MainClassLibrary.HorizontalAlignmentEnum.Center
        Me.RichLabel2.Location = New System.Drawing.Point(273, 333)
        Me.RichLabel2.Name = "RichLabel2"
        Me.RichLabel2.OrientVertical = False
        Me.RichLabel2.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.[Default]
        Me.RichLabel2.Size = New System.Drawing.Size(120, 24)
        Me.RichLabel2.TabIndex = 11
        Me.RichLabel2.Text = "Saturation"
        Me.RichLabel2.VerticalAlignment = Global.MainClassLibrary.VerticalAlignmentEnum.Top
        '
        'RichLabel3
        '
        Me.RichLabel3.HorizontalAlignment = Global.MainClassLibrary.HorizontalAlignmentEnum.Center
        Me.RichLabel3.Location = New System.Drawing.Point(88, 333)
        Me.RichLabel3.Name = "RichLabel3"
        Me.RichLabel3.OrientVertical = False
        Me.RichLabel3.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.[Default]
        Me.RichLabel3.Size = New System.Drawing.Size(41, 24)
        Me.RichLabel3.TabIndex = 12
        Me.RichLabel3.Text = "100"
        Me.RichLabel3.VerticalAlignment = Global.MainClassLibrary.VerticalAlignmentEnum.Top
        '
        'RichLabel4
        '
        Me.RichLabel4.HorizontalAlignment = Global.MainClassLibrary.HorizontalAlignmentEnum.Center
        Me.RichLabel4.Location = New System.Drawing.Point(516, 333)
        Me.RichLabel4.Name = "RichLabel4"
        Me.RichLabel4.OrientVertical = False
        Me.RichLabel4.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.[Default]
        Me.RichLabel4.Size = New System.Drawing.Size(41, 24)
        Me.RichLabel4.TabIndex = 13
        Me.RichLabel4.Text = "0"
        Me.RichLabel4.VerticalAlignment = Global.MainClassLibrary.VerticalAlignmentEnum.Top
        '
        'RichLabel5
        '
        Me.RichLabel5.HorizontalAlignment = Global.MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.RichLabel5.Location = New System.Drawing.Point(558, 305)
        Me.RichLabel5.Name = "RichLabel5"
        Me.RichLabel5.OrientVertical = True
        Me.RichLabel5.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.[Default]
        Me.RichLabel5.Size = New System.Drawing.Size(28, 27)
        Me.RichLabel5.TabIndex = 14
        Me.RichLabel5.Text = "0"
        Me.RichLabel5.VerticalAlignment = Global.MainClassLibrary.VerticalAlignmentEnum.Center
        '
        'RichLabel6
        '
        Me.RichLabel6.HorizontalAlignment = Global.MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.RichLabel6.Location = New System.Drawing.Point(558, 28)
        Me.RichLabel6.Name = "RichLabel6"
        Me.RichLabel6.OrientVertical = True
        Me.RichLabel6.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.[Default]
        Me.RichLabel6.Size = New System.Drawing.Size(28, 27)
        Me.RichLabel6.TabIndex = 15
        Me.RichLabel6.Text = "100"
        Me.RichLabel6.VerticalAlignment = Global.MainClassLibrary.VerticalAlignmentEnum.Center
        '
        'cobMarker
        '
        Me.cobMarker.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobMarker.FormattingEnabled = True
        Me.cobMarker.Location = New System.Drawing.Point(6, 26)
        Me.cobMarker.Name = "cobMarker"
        Me.cobMarker.SelectedEnumValue = Nothing
        Me.cobMarker.Size = New System.Drawing.Size(150, 21)
        Me.cobMarker.TabIndex = 16
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.tbMarkerSize)
        Me.GroupBox2.Controls.Add(Me.cobMarker)
        Me.GroupBox2.Location = New System.Drawing.Point(413, 367)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(163, 123)
        Me.GroupBox2.TabIndex = 18
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Marker style"
        '
        'tbL
        '
        Me.tbL.AcceptsTab = False
        Me.tbL.AllowBlank = True
        Me.tbL.AutoSetRenderingHint = True
        Me.tbL.AutoSizeWidth = 0!
        Me.tbL.BackColor = System.Drawing.Color.White
        Me.tbL.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tbL.ButtonImage = Nothing
        Me.tbL.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbL.CursorIndex = 0
        Me.tbL.ErrorBlinkRate = 250
        Me.tbL.ErrorBlinkStyle = System.Windows.Forms.ErrorBlinkStyle.BlinkIfDifferentError
        Me.tbL.ExclusiveMax = False
        Me.tbL.ExclusiveMin = False
        Me.tbL.ForeColor = System.Drawing.Color.Black
        Me.tbL.Format = "auto"
        Me.tbL.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.tbL.HorizontalAlignment = Global.MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.tbL.IsIntegralValue = True
        Me.tbL.LayoutMargin = 1
        Me.tbL.LineSpacingFactor = 0!
        Me.tbL.Location = New System.Drawing.Point(226, 7)
        Me.tbL.Maximum = 90.0R
        Me.tbL.MaxLength = 0
        Me.tbL.Minimum = 0.0R
        Me.tbL.MinimumSize = New System.Drawing.Size(20, 15)
        Me.tbL.Multiline = False
        Me.tbL.Name = "tbL"
        Me.tbL.PreProcessMessages = False
        Me.tbL.Prompt = ""
        Me.tbL.ReadOnly = False
        Me.tbL.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars
        Me.tbL.SelectionLength = 0
        Me.tbL.SelectionStart = 0
        Me.tbL.Size = New System.Drawing.Size(28, 24)
        Me.tbL.TabIndex = 19
        Me.tbL.TabStop = True
        Me.tbL.Text = "40"
        Me.tbL.UseRange = MainClassLibrary.UseRangeEnum.Both
        Me.tbL.WrapText = False
        '
        'tbS
        '
        Me.tbS.AcceptsTab = False
        Me.tbS.AllowBlank = True
        Me.tbS.AutoSetRenderingHint = True
        Me.tbS.AutoSizeWidth = 0!
        Me.tbS.BackColor = System.Drawing.Color.White
        Me.tbS.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tbS.ButtonImage = Nothing
        Me.tbS.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbS.CursorIndex = 0
        Me.tbS.ErrorBlinkRate = 250
        Me.tbS.ErrorBlinkStyle = System.Windows.Forms.ErrorBlinkStyle.BlinkIfDifferentError
        Me.tbS.ExclusiveMax = False
        Me.tbS.ExclusiveMin = False
        Me.tbS.ForeColor = System.Drawing.Color.Black
        Me.tbS.Format = "auto"
        Me.tbS.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.tbS.HorizontalAlignment = Global.MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.tbS.IsIntegralValue = True
        Me.tbS.LayoutMargin = 1
        Me.tbS.LineSpacingFactor = 0!
        Me.tbS.Location = New System.Drawing.Point(192, 7)
        Me.tbS.Maximum = 100.0R
        Me.tbS.MaxLength = 0
        Me.tbS.Minimum = 0.0R
        Me.tbS.MinimumSize = New System.Drawing.Size(20, 15)
        Me.tbS.Multiline = False
        Me.tbS.Name = "tbS"
        Me.tbS.PreProcessMessages = False
        Me.tbS.Prompt = ""
        Me.tbS.ReadOnly = False
        Me.tbS.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars
        Me.tbS.SelectionLength = 0
        Me.tbS.SelectionStart = 0
        Me.tbS.Size = New System.Drawing.Size(28, 24)
        Me.tbS.TabIndex = 20
        Me.tbS.TabStop = True
        Me.tbS.Text = "90"
        Me.tbS.UseRange = MainClassLibrary.UseRangeEnum.Both
        Me.tbS.WrapText = False
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.tbLineWidth)
        Me.GroupBox3.Controls.Add(Me.cobDashStyle)
        Me.GroupBox3.Location = New System.Drawing.Point(42, 367)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(163, 123)
        Me.GroupBox3.TabIndex = 21
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Line Style"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 67)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(38, 13)
        Me.Label3.TabIndex = 19
        Me.Label3.Text = "Width:"
        '
        'tbLineWidth
        '
        Me.tbLineWidth.AcceptsTab = False
        Me.tbLineWidth.AllowBlank = True
        Me.tbLineWidth.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbLineWidth.AutoSetRenderingHint = True
        Me.tbLineWidth.AutoSizeWidth = 0!
        Me.tbLineWidth.BackColor = System.Drawing.Color.White
        Me.tbLineWidth.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tbLineWidth.ButtonImage = Nothing
        Me.tbLineWidth.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbLineWidth.CursorIndex = 0
        Me.tbLineWidth.ErrorBlinkRate = 250
        Me.tbLineWidth.ErrorBlinkStyle = System.Windows.Forms.ErrorBlinkStyle.BlinkIfDifferentError
        Me.tbLineWidth.ExclusiveMax = False
        Me.tbLineWidth.ExclusiveMin = True
        Me.tbLineWidth.ForeColor = System.Drawing.Color.Black
        Me.tbLineWidth.Format = "auto"
        Me.tbLineWidth.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.tbLineWidth.HorizontalAlignment = Global.MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.tbLineWidth.IsIntegralValue = False
        Me.tbLineWidth.LayoutMargin = 1
        Me.tbLineWidth.LineSpacingFactor = 0!
        Me.tbLineWidth.Location = New System.Drawing.Point(45, 64)
        Me.tbLineWidth.Maximum = 0.0R
        Me.tbLineWidth.MaxLength = 0
        Me.tbLineWidth.Minimum = 0.0R
        Me.tbLineWidth.MinimumSize = New System.Drawing.Size(20, 15)
        Me.tbLineWidth.Multiline = False
        Me.tbLineWidth.Name = "tbLineWidth"
        Me.tbLineWidth.PreProcessMessages = False
        Me.tbLineWidth.Prompt = ""
        Me.tbLineWidth.ReadOnly = False
        Me.tbLineWidth.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars
        Me.tbLineWidth.SelectionLength = 0
        Me.tbLineWidth.SelectionStart = 0
        Me.tbLineWidth.Size = New System.Drawing.Size(74, 24)
        Me.tbLineWidth.TabIndex = 18
        Me.tbLineWidth.TabStop = True
        Me.tbLineWidth.Text = "1"
        Me.tbLineWidth.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        Me.tbLineWidth.WrapText = False
        '
        'cobDashStyle
        '
        Me.cobDashStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobDashStyle.FormattingEnabled = True
        Me.cobDashStyle.Location = New System.Drawing.Point(6, 26)
        Me.cobDashStyle.Name = "cobDashStyle"
        Me.cobDashStyle.SelectedEnumValue = Nothing
        Me.cobDashStyle.Size = New System.Drawing.Size(150, 21)
        Me.cobDashStyle.TabIndex = 17
        '
        'SeriesColorSchemeControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.tbS)
        Me.Controls.Add(Me.tbL)
        Me.Controls.Add(Me.RichLabel6)
        Me.Controls.Add(Me.RichLabel5)
        Me.Controls.Add(Me.RichLabel4)
        Me.Controls.Add(Me.RichLabel3)
        Me.Controls.Add(Me.RichLabel2)
        Me.Controls.Add(Me.RichLabel1)
        Me.Controls.Add(Me.HueGrid)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cbAlpha)
        Me.Controls.Add(Me.MarkerGrid)
        Me.Controls.Add(Me.GroupBox2)
        Me.Name = "SeriesColorSchemeControl"
        Me.Size = New System.Drawing.Size(599, 500)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private MarkerGrid As MarkerGridControl
    Friend WithEvents cbAlpha As ColorBar
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents HueGrid As HueGrid
    Friend WithEvents RichLabel1 As TextRendererControl
    Friend WithEvents RichLabel2 As TextRendererControl
    Friend WithEvents RichLabel3 As TextRendererControl
    Friend WithEvents RichLabel4 As TextRendererControl
    Friend WithEvents RichLabel5 As TextRendererControl
    Friend WithEvents RichLabel6 As TextRendererControl
    Friend WithEvents cobMarker As ComboBoxEnum
    Friend WithEvents tbMarkerSize As TrackBarWithTextBox
    Friend WithEvents tbMarkerEdge As TrackBarWithTextBox
    Friend WithEvents tbMarkerFill As TrackBarWithTextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents tbL As NumericTextBox
    Friend WithEvents tbS As NumericTextBox
    Friend WithEvents GroupBox3 As MainClassLibrary.GroupBox
    Friend WithEvents cobDashStyle As ComboBoxEnum
    Friend WithEvents tbLineWidth As NumericTextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
End Class
End Namespace
