<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FontDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FontDialog))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbSize = New MainClassLibrary.NumericTextBox()
        Me.bColor = New MainClassLibrary.ColorPickerButton()
        Me.cobFontFamily = New MainClassLibrary.ComboBoxFontFamily()
        Me.FontStyleControl1 = New MainClassLibrary.FontStyleControl()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(186, 274)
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
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(60, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Font family:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 82)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(30, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Size:"
        '
        'tbSize
        '
        Me.tbSize.AllowBlank = True
        Me.tbSize.ExclusiveMax = False
        Me.tbSize.ExclusiveMin = True
        Me.tbSize.Format = "0.##"
        Me.tbSize.Location = New System.Drawing.Point(78, 79)
        Me.tbSize.Maximum = 0R
        Me.tbSize.Minimum = 0R
        Me.tbSize.Name = "tbSize"
        Me.tbSize.Size = New System.Drawing.Size(64, 20)
        Me.tbSize.TabIndex = 5
        Me.tbSize.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'bColor
        '
        Me.bColor.ColorBarBackColor = System.Drawing.SystemColors.Control
        Me.bColor.DialogText = ""
        Me.bColor.DisableAlpha = False
        Me.bColor.Image = CType(resources.GetObject("bColor.Image"), System.Drawing.Image)
        Me.bColor.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bColor.Location = New System.Drawing.Point(249, 213)
        Me.bColor.Name = "bColor"
        Me.bColor.SelectedColor = System.Drawing.Color.Black
        Me.bColor.SelectedColorIsNull = False
        Me.bColor.Size = New System.Drawing.Size(81, 23)
        Me.bColor.TabIndex = 4
        Me.bColor.Text = "Color"
        Me.bColor.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bColor.UseVisualStyleBackColor = True
        '
        'cobFontFamily
        '
        Me.cobFontFamily.DisplayMember = "Name"
        Me.cobFontFamily.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        Me.cobFontFamily.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobFontFamily.FormattingEnabled = True
        Me.cobFontFamily.ItemHeight = 55
        Me.cobFontFamily.Location = New System.Drawing.Point(78, 12)
        Me.cobFontFamily.Name = "cobFontFamily"
        Me.cobFontFamily.Size = New System.Drawing.Size(255, 61)
        Me.cobFontFamily.TabIndex = 2
        '
        'FontStyleControl1
        '
        Me.FontStyleControl1.Location = New System.Drawing.Point(252, 79)
        Me.FontStyleControl1.MaximumSize = New System.Drawing.Size(81, 122)
        Me.FontStyleControl1.MinimumSize = New System.Drawing.Size(81, 122)
        Me.FontStyleControl1.Name = "FontStyleControl1"
        Me.FontStyleControl1.SelectedFontStyle = System.Drawing.FontStyle.Regular
        Me.FontStyleControl1.Size = New System.Drawing.Size(81, 122)
        Me.FontStyleControl1.TabIndex = 1
        '
        'FontDialog
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(344, 315)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbSize)
        Me.Controls.Add(Me.bColor)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cobFontFamily)
        Me.Controls.Add(Me.FontStyleControl1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FontDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Font"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents FontStyleControl1 As MainClassLibrary.FontStyleControl
    Friend WithEvents cobFontFamily As MainClassLibrary.ComboBoxFontFamily
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bColor As MainClassLibrary.ColorPickerButton
    Friend WithEvents tbSize As MainClassLibrary.NumericTextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label

End Class
