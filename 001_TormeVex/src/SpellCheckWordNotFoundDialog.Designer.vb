<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SpellCheckWordNotFoundDialog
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
    Me.bApply = New System.Windows.Forms.Button()
    Me.bSkip = New System.Windows.Forms.Button()
    Me.bCancel = New System.Windows.Forms.Button()
    Me.tbReplaceWith = New MainClassLibrary.TeBo()
    Me.Label2 = New System.Windows.Forms.Label()
    Me.lblWordNotFound = New System.Windows.Forms.Label()
    Me.lbSuggestions = New MainClassLibrary.ListBox()
    Me.lblText = New MainClassLibrary.TextRendererMultilineControl()
    Me.SuspendLayout()
    '
    'bApply
    '
    Me.bApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bApply.Location = New System.Drawing.Point(130, 393)
    Me.bApply.Name = "bApply"
    Me.bApply.Size = New System.Drawing.Size(75, 23)
    Me.bApply.TabIndex = 0
    Me.bApply.Text = "Apply"
    Me.bApply.UseVisualStyleBackColor = True
    '
    'bSkip
    '
    Me.bSkip.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bSkip.Location = New System.Drawing.Point(211, 393)
    Me.bSkip.Name = "bSkip"
    Me.bSkip.Size = New System.Drawing.Size(75, 23)
    Me.bSkip.TabIndex = 1
    Me.bSkip.Text = "Skip"
    Me.bSkip.UseVisualStyleBackColor = True
    '
    'bCancel
    '
    Me.bCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bCancel.Location = New System.Drawing.Point(292, 393)
    Me.bCancel.Name = "bCancel"
    Me.bCancel.Size = New System.Drawing.Size(75, 23)
    Me.bCancel.TabIndex = 2
    Me.bCancel.Text = "Cancel"
    Me.bCancel.UseVisualStyleBackColor = True
    '
    'tbReplaceWith
    '
    Me.tbReplaceWith.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tbReplaceWith.Font = New System.Drawing.Font("Courier New", 8.25!)
    Me.tbReplaceWith.Location = New System.Drawing.Point(12, 354)
    Me.tbReplaceWith.Name = "tbReplaceWith"
    Me.tbReplaceWith.Prompt = "Enter text to insert."
    Me.tbReplaceWith.Size = New System.Drawing.Size(355, 20)
    Me.tbReplaceWith.TabIndex = 4
    Me.tbReplaceWith.Multiline = False
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Location = New System.Drawing.Point(15, 12)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(84, 13)
    Me.Label2.TabIndex = 6
    Me.Label2.Text = "Word not found:"
    '
    'lblWordNotFound
    '
    Me.lblWordNotFound.AutoSize = True
    Me.lblWordNotFound.Font = New System.Drawing.Font("Courier New", 9.25!)
    Me.lblWordNotFound.Location = New System.Drawing.Point(105, 12)
    Me.lblWordNotFound.Name = "lblWordNotFound"
    Me.lblWordNotFound.Size = New System.Drawing.Size(119, 14)
    Me.lblWordNotFound.TabIndex = 7
    Me.lblWordNotFound.Text = "(word not found)"
    '
    'lbSuggestions
    '
    Me.lbSuggestions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lbSuggestions.Font = New System.Drawing.Font("Courier New", 8.25!)
    Me.lbSuggestions.FormattingEnabled = True
    Me.lbSuggestions.IntegralHeight = False
    Me.lbSuggestions.ItemHeight = 14
    Me.lbSuggestions.Location = New System.Drawing.Point(12, 240)
    Me.lbSuggestions.Name = "lbSuggestions"
    Me.lbSuggestions.Size = New System.Drawing.Size(355, 108)
    Me.lbSuggestions.TabIndex = 8
    '
    'lblText
    '
    Me.lblText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lblText.Font = New System.Drawing.Font("Courier New", 8.25!)
    Me.lblText.Location = New System.Drawing.Point(12, 52)
    Me.lblText.Name = "lblText"
    Me.lblText.Size = New System.Drawing.Size(355, 182)
    Me.lblText.TabIndex = 5
    '
    'SpellCheckWordNotFoundDialog
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(379, 428)
    Me.ControlBox = False
    Me.Controls.Add(Me.lbSuggestions)
    Me.Controls.Add(Me.lblWordNotFound)
    Me.Controls.Add(Me.Label2)
    Me.Controls.Add(Me.lblText)
    Me.Controls.Add(Me.tbReplaceWith)
    Me.Controls.Add(Me.bCancel)
    Me.Controls.Add(Me.bSkip)
    Me.Controls.Add(Me.bApply)
    Me.Name = "SpellCheckWordNotFoundDialog"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.Text = "Check Spelling"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents NotifyReplacingText As System.Windows.Forms.Button
  Friend WithEvents bApply As System.Windows.Forms.Button
  Friend WithEvents bSkip As System.Windows.Forms.Button
  Friend WithEvents bCancel As System.Windows.Forms.Button
  Friend WithEvents tbReplaceWith As MainClassLibrary.TeBo
  Friend WithEvents Label2 As System.Windows.Forms.Label
  Friend WithEvents lblWordNotFound As System.Windows.Forms.Label
  Friend WithEvents lbSuggestions As MainClassLibrary.ListBox
  Friend WithEvents lblText As MainClassLibrary.TextRendererMultilineControl
End Class
