<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FontStyleControl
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
    Me.chkbStrikeout = New FontStyleControl.CheckBox()
    Me.chkbUnderline = New FontStyleControl.CheckBox()
    Me.chkbItalic = New FontStyleControl.CheckBox()
    Me.chkbBold = New FontStyleControl.CheckBox()
    Me.bRegular = New Button()
    Me.SuspendLayout()
    '
    'chkbStrikeout
    '
    Me.chkbStrikeout.AutoSize = True
    Me.chkbStrikeout.FontStyle = System.Drawing.FontStyle.Regular
    Me.chkbStrikeout.Location = New System.Drawing.Point(5, 99)
    Me.chkbStrikeout.Name = "chkbStrikeout"
    Me.chkbStrikeout.Size = New System.Drawing.Size(68, 17)
    Me.chkbStrikeout.TabIndex = 7
    Me.chkbStrikeout.Text = "Strikeout"
    Me.chkbStrikeout.UseVisualStyleBackColor = True
    '
    'chkbUnderline
    '
    Me.chkbUnderline.AutoSize = True
    Me.chkbUnderline.FontStyle = System.Drawing.FontStyle.Regular
    Me.chkbUnderline.Location = New System.Drawing.Point(5, 76)
    Me.chkbUnderline.Name = "chkbUnderline"
    Me.chkbUnderline.Size = New System.Drawing.Size(71, 17)
    Me.chkbUnderline.TabIndex = 6
    Me.chkbUnderline.Text = "Underline"
    Me.chkbUnderline.UseVisualStyleBackColor = True
    '
    'chkbItalic
    '
    Me.chkbItalic.AutoSize = True
    Me.chkbItalic.FontStyle = System.Drawing.FontStyle.Regular
    Me.chkbItalic.Location = New System.Drawing.Point(5, 53)
    Me.chkbItalic.Name = "chkbItalic"
    Me.chkbItalic.Size = New System.Drawing.Size(48, 17)
    Me.chkbItalic.TabIndex = 5
    Me.chkbItalic.Text = "Italic"
    Me.chkbItalic.UseVisualStyleBackColor = True
    '
    'chkbBold
    '
    Me.chkbBold.AutoSize = True
    Me.chkbBold.FontStyle = System.Drawing.FontStyle.Regular
    Me.chkbBold.Location = New System.Drawing.Point(5, 30)
    Me.chkbBold.Name = "chkbBold"
    Me.chkbBold.Size = New System.Drawing.Size(47, 17)
    Me.chkbBold.TabIndex = 4
    Me.chkbBold.Text = "Bold"
    Me.chkbBold.UseVisualStyleBackColor = True
    '
    'bRegular
    '
    Me.bRegular.Location = New System.Drawing.Point(3, 3)
    Me.bRegular.Name = "bRegular"
    Me.bRegular.Size = New System.Drawing.Size(75, 23)
    Me.bRegular.TabIndex = 8
    Me.bRegular.Text = "Regular"
    Me.bRegular.UseVisualStyleBackColor = True
    '
    'FontStyleControl
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.bRegular)
    Me.Controls.Add(Me.chkbStrikeout)
    Me.Controls.Add(Me.chkbUnderline)
    Me.Controls.Add(Me.chkbItalic)
    Me.Controls.Add(Me.chkbBold)
    Me.MaximumSize = New System.Drawing.Size(81, 122)
    Me.MinimumSize = New System.Drawing.Size(81, 122)
    Me.Name = "FontStyleControl"
    Me.Size = New System.Drawing.Size(81, 122)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Private chkbStrikeout As FontStyleControl.CheckBox
  Private chkbUnderline As FontStyleControl.CheckBox
  Private chkbItalic As FontStyleControl.CheckBox
  Private chkbBold As FontStyleControl.CheckBox
  Friend WithEvents bRegular As Button

End Class
