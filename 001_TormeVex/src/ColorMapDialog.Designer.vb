<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ColorMapDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ColorMapDialog))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.bToColor = New MainClassLibrary.ColorPickerButton()
        Me.bFromColor = New MainClassLibrary.ColorPickerButton()
        Me.tbTolerance = New MainClassLibrary.TrackBarWithTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New MainClassLibrary.PictureBox()
        Me.GroupBox1 = New MainClassLibrary.GroupBox()
        Me.rbHSL = New MainClassLibrary.RadioButton()
        Me.rbRGB = New MainClassLibrary.RadioButton()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(440, 441)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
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
        'bToColor
        '
        Me.bToColor.ColorBarBackColor = System.Drawing.SystemColors.Control
        Me.bToColor.DialogText = ""
        Me.bToColor.DisableAlpha = False
        Me.bToColor.Image = CType(resources.GetObject("bToColor.Image"), System.Drawing.Image)
        Me.bToColor.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bToColor.Location = New System.Drawing.Point(120, 30)
        Me.bToColor.Name = "bToColor"
        Me.bToColor.SelectedColor = System.Drawing.Color.White
        Me.bToColor.SelectedColorIsNull = False
        Me.bToColor.Size = New System.Drawing.Size(102, 36)
        Me.bToColor.TabIndex = 2
        Me.bToColor.Text = "To color"
        Me.bToColor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bToColor.UseVisualStyleBackColor = True
        '
        'bFromColor
        '
        Me.bFromColor.ColorBarBackColor = System.Drawing.SystemColors.Control
        Me.bFromColor.DialogText = ""
        Me.bFromColor.DisableAlpha = False
        Me.bFromColor.Image = CType(resources.GetObject("bFromColor.Image"), System.Drawing.Image)
        Me.bFromColor.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bFromColor.Location = New System.Drawing.Point(12, 30)
        Me.bFromColor.Name = "bFromColor"
        Me.bFromColor.SelectedColor = System.Drawing.Color.Black
        Me.bFromColor.SelectedColorIsNull = False
        Me.bFromColor.Size = New System.Drawing.Size(102, 36)
        Me.bFromColor.TabIndex = 1
        Me.bFromColor.Text = "From color"
        Me.bFromColor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bFromColor.UseVisualStyleBackColor = True
        '
        'tbTolerance
        '
        Me.tbTolerance.ExclusiveMax = False
        Me.tbTolerance.ExclusiveMin = False
        Me.tbTolerance.Location = New System.Drawing.Point(228, 30)
        Me.tbTolerance.Maximum = 100R
        Me.tbTolerance.Minimum = 0R
        Me.tbTolerance.MinimumSize = New System.Drawing.Size(100, 45)
        Me.tbTolerance.Name = "tbTolerance"
        Me.tbTolerance.Size = New System.Drawing.Size(207, 45)
        Me.tbTolerance.SplitterOrientation = System.Windows.Forms.Orientation.Vertical
        Me.tbTolerance.TabIndex = 5
        Me.tbTolerance.TextBoxWidth = 40
        Me.tbTolerance.Value = 0R
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(225, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Tolerance:"
        '
        'PictureBox1
        '
        Me.PictureBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox1.Image = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(12, 81)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.PicturePath = ""
        Me.PictureBox1.Size = New System.Drawing.Size(574, 354)
        Me.PictureBox1.SuppressShowOptions = False
        Me.PictureBox1.TabIndex = 6
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbHSL)
        Me.GroupBox1.Controls.Add(Me.rbRGB)
        Me.GroupBox1.Location = New System.Drawing.Point(449, 11)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(138, 60)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Tolerance type"
        '
        'rbHSL
        '
        Me.rbHSL.AutoSize = True
        Me.rbHSL.Checked = True
        Me.rbHSL.Location = New System.Drawing.Point(16, 29)
        Me.rbHSL.Name = "rbHSL"
        Me.rbHSL.Size = New System.Drawing.Size(46, 17)
        Me.rbHSL.TabIndex = 1
        Me.rbHSL.TabStop = True
        Me.rbHSL.Text = "HSL"
        Me.rbHSL.UseVisualStyleBackColor = True
        '
        'rbRGB
        '
        Me.rbRGB.AutoSize = True
        Me.rbRGB.Location = New System.Drawing.Point(77, 29)
        Me.rbRGB.Name = "rbRGB"
        Me.rbRGB.Size = New System.Drawing.Size(48, 17)
        Me.rbRGB.TabIndex = 0
        Me.rbRGB.Text = "RGB"
        Me.rbRGB.UseVisualStyleBackColor = True
        '
        'ColorMapDialog
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(598, 482)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.tbTolerance)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.bToColor)
        Me.Controls.Add(Me.bFromColor)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(614, 520)
        Me.Name = "ColorMapDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Color Map"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents bFromColor As MainClassLibrary.ColorPickerButton
    Friend WithEvents bToColor As MainClassLibrary.ColorPickerButton
    Friend WithEvents tbTolerance As MainClassLibrary.TrackBarWithTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As MainClassLibrary.PictureBox
    Friend WithEvents GroupBox1 As MainClassLibrary.GroupBox
    Friend WithEvents rbHSL As MainClassLibrary.RadioButton
    Friend WithEvents rbRGB As MainClassLibrary.RadioButton
End Class
