Imports TormeVex

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LevelPropertiesControl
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
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        rtbROProperties = New System.Windows.Forms.RichTextBox()
        lblStoryHeight = New System.Windows.Forms.Label()
        lblUnitWeight = New System.Windows.Forms.Label()
        Label1 = New System.Windows.Forms.Label()
        tbStoryHeight = New MainClassLibrary.TextBoxWithUnits()
        tbUnitWeight = New MainClassLibrary.TextBoxWithUnits()
        cobColorSchemes = New MainClassLibrary.ComboBoxEnum()
        bClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'rtbROProperties
        '
        rtbROProperties.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        rtbROProperties.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        rtbROProperties.DetectUrls = False
        rtbROProperties.Font = New System.Drawing.Font("Courier New", 9.0!)
        rtbROProperties.Location = New System.Drawing.Point(11, 89)
        rtbROProperties.Name = "rtbROProperties"
        rtbROProperties.ReadOnly = True
        rtbROProperties.Size = New System.Drawing.Size(590, 342)
        rtbROProperties.TabIndex = 13
        rtbROProperties.Text = ""
        rtbROProperties.WordWrap = False
        '
        'lblStoryHeight
        '
        lblStoryHeight.ForeColor = System.Drawing.Color.Black
        lblStoryHeight.Location = New System.Drawing.Point(8, 36)
        lblStoryHeight.Margin = New System.Windows.Forms.Padding(3)
        lblStoryHeight.Name = "lblStoryHeight"
        lblStoryHeight.Size = New System.Drawing.Size(126, 20)
        lblStoryHeight.TabIndex = 12
        lblStoryHeight.Text = "Floor to ceiling height (H)"
        lblStoryHeight.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUnitWeight
        '
        lblUnitWeight.ForeColor = System.Drawing.Color.Black
        lblUnitWeight.Location = New System.Drawing.Point(8, 10)
        lblUnitWeight.Margin = New System.Windows.Forms.Padding(3)
        lblUnitWeight.Name = "lblUnitWeight"
        lblUnitWeight.Size = New System.Drawing.Size(95, 20)
        lblUnitWeight.TabIndex = 11
        lblUnitWeight.Text = "Unit Weight"
        lblUnitWeight.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Label1.ForeColor = System.Drawing.Color.Black
        Label1.Location = New System.Drawing.Point(8, 61)
        Label1.Margin = New System.Windows.Forms.Padding(3)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(95, 21)
        Label1.TabIndex = 9
        Label1.Text = "Color Scheme"
        Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbStoryHeight
        '
        tbStoryHeight.AllowBlank = False
        tbStoryHeight.BackColor = System.Drawing.Color.White
        tbStoryHeight.DefaultUnitsString = "in"
        tbStoryHeight.ExclusiveMax = False
        tbStoryHeight.ExclusiveMin = True
        tbStoryHeight.Format = "0'-0 0/0"""
        tbStoryHeight.Location = New System.Drawing.Point(140, 36)
        tbStoryHeight.Maximum = 0
        tbStoryHeight.Minimum = 0
        tbStoryHeight.Name = "tbStoryHeight"
        tbStoryHeight.Size = New System.Drawing.Size(81, 20)
        tbStoryHeight.TabIndex = 8
        tbStoryHeight.Text = "8'-0"""
        tbStoryHeight.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'tbUnitWeight
        '
        tbUnitWeight.AllowBlank = False
        tbUnitWeight.BackColor = System.Drawing.Color.White
        tbUnitWeight.DefaultUnitsString = "psf"
        tbUnitWeight.ExclusiveMax = False
        tbUnitWeight.ExclusiveMin = False
        tbUnitWeight.Format = ""
        tbUnitWeight.Location = New System.Drawing.Point(140, 10)
        tbUnitWeight.Maximum = 0
        tbUnitWeight.Minimum = 0
        tbUnitWeight.Name = "tbUnitWeight"
        tbUnitWeight.Size = New System.Drawing.Size(81, 20)
        tbUnitWeight.TabIndex = 7
        tbUnitWeight.Text = "15 psf"
        tbUnitWeight.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'cobColorSchemes
        '
        cobColorSchemes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        cobColorSchemes.FormattingEnabled = True
        cobColorSchemes.Location = New System.Drawing.Point(140, 62)
        cobColorSchemes.Name = "cobColorSchemes"
        cobColorSchemes.SelectedEnumValue = Nothing
        cobColorSchemes.Size = New System.Drawing.Size(121, 21)
        cobColorSchemes.TabIndex = 10
        '
        'bClose
        '
        bClose.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        bClose.Font = New System.Drawing.Font("Arial Unicode MS", 6.0!, System.Drawing.FontStyle.Bold)
        bClose.Location = New System.Drawing.Point(584, 0)
        bClose.Name = "bClose"
        bClose.Size = New System.Drawing.Size(20, 20)
        bClose.TabIndex = 25
        bClose.Text = "X"
        bClose.UseVisualStyleBackColor = True
        '
        'LevelPropertiesControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(bClose)
        Me.Controls.Add(rtbROProperties)
        Me.Controls.Add(lblStoryHeight)
        Me.Controls.Add(lblUnitWeight)
        Me.Controls.Add(Label1)
        Me.Controls.Add(tbStoryHeight)
        Me.Controls.Add(tbUnitWeight)
        Me.Controls.Add(cobColorSchemes)
        Me.Name = "LevelPropertiesControl"
        Me.Size = New System.Drawing.Size(604, 444)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents rtbROProperties As System.Windows.Forms.RichTextBox
    Friend WithEvents lblStoryHeight As Label
    Friend WithEvents lblUnitWeight As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents tbStoryHeight As MainClassLibrary.TextBoxWithUnits
    Friend WithEvents tbUnitWeight As MainClassLibrary.TextBoxWithUnits
    Friend WithEvents cobColorSchemes As MainClassLibrary.ComboBoxEnum
    Friend WithEvents bClose As Button
End Class
