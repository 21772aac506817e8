<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BitonalMapDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BitonalMapDialog))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.tbTolerance = New MainClassLibrary.TrackBarWithTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New MainClassLibrary.PictureBox()
        Me.bBackColor = New MainClassLibrary.ColorPickerButton()
        Me.bForeColor = New MainClassLibrary.ColorPickerButton()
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
        'tbTolerance
        '
        Me.tbTolerance.ExclusiveMax = False
        Me.tbTolerance.ExclusiveMin = False
        Me.tbTolerance.Location = New System.Drawing.Point(257, 30)
        Me.tbTolerance.Maximum = 100.0R
        Me.tbTolerance.Minimum = 0R
        Me.tbTolerance.MinimumSize = New System.Drawing.Size(100, 45)
        Me.tbTolerance.Name = "tbTolerance"
        Me.tbTolerance.Size = New System.Drawing.Size(207, 45)
        Me.tbTolerance.SplitterOrientation = System.Windows.Forms.Orientation.Vertical
        Me.tbTolerance.TabIndex = 5
        Me.tbTolerance.TextBoxWidth = 40
        Me.tbTolerance.Value = 50R
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(254, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(103, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Luminescence Limit:"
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
        'bBackColor
        '
        Me.bBackColor.ColorBarBackColor = System.Drawing.SystemColors.Control
        Me.bBackColor.DialogText = ""
        Me.bBackColor.DisableAlpha = False
        Me.bBackColor.Image = CType(resources.GetObject("bBackColor.Image"), System.Drawing.Image)
        Me.bBackColor.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bBackColor.Location = New System.Drawing.Point(120, 14)
        Me.bBackColor.Name = "bBackColor"
        Me.bBackColor.SelectedColor = System.Drawing.Color.White
        Me.bBackColor.SelectedColorIsNull = False
        Me.bBackColor.Size = New System.Drawing.Size(102, 36)
        Me.bBackColor.TabIndex = 8
        Me.bBackColor.Text = "Back color"
        Me.bBackColor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bBackColor.UseVisualStyleBackColor = True
        '
        'bForeColor
        '
        Me.bForeColor.ColorBarBackColor = System.Drawing.SystemColors.Control
        Me.bForeColor.DialogText = ""
        Me.bForeColor.DisableAlpha = False
        Me.bForeColor.Image = CType(resources.GetObject("bForeColor.Image"), System.Drawing.Image)
        Me.bForeColor.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bForeColor.Location = New System.Drawing.Point(12, 14)
        Me.bForeColor.Name = "bForeColor"
        Me.bForeColor.SelectedColor = System.Drawing.Color.Black
        Me.bForeColor.SelectedColorIsNull = False
        Me.bForeColor.Size = New System.Drawing.Size(102, 36)
        Me.bForeColor.TabIndex = 7
        Me.bForeColor.Text = "Fore color"
        Me.bForeColor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bForeColor.UseVisualStyleBackColor = True
        '
        'BitonalMapDialog
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(598, 482)
        Me.Controls.Add(Me.bBackColor)
        Me.Controls.Add(Me.bForeColor)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.tbTolerance)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(614, 520)
        Me.Name = "BitonalMapDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Color Map"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents tbTolerance As MainClassLibrary.TrackBarWithTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As MainClassLibrary.PictureBox
    Friend WithEvents bBackColor As MainClassLibrary.ColorPickerButton
    Friend WithEvents bForeColor As MainClassLibrary.ColorPickerButton
End Class
