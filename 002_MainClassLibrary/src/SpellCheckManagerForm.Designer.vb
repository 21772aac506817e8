<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SpellCheckManagerForm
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
    Me.bClose = New System.Windows.Forms.Button()
    Me.bDelete = New System.Windows.Forms.Button()
    Me.bReset = New System.Windows.Forms.Button()
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.bNew = New System.Windows.Forms.Button()
    Me.tb = New TeBo()
    Me.lb = New ListBox()
    Me.SuspendLayout()
    '
    'bClose
    '
    Me.bClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bClose.Location = New System.Drawing.Point(300, 259)
    Me.bClose.Name = "bClose"
    Me.bClose.Size = New System.Drawing.Size(75, 23)
    Me.bClose.TabIndex = 1
    Me.bClose.Text = "Close"
    Me.bClose.UseVisualStyleBackColor = True
    '
    'bDelete
    '
    Me.bDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bDelete.Image = Global.MainClassLibrary.My.Resources.Resources.Icon16_Delete
    Me.bDelete.Location = New System.Drawing.Point(345, 215)
    Me.bDelete.Name = "bDelete"
    Me.bDelete.Size = New System.Drawing.Size(30, 23)
    Me.bDelete.TabIndex = 3
    Me.ToolTip1.SetToolTip(Me.bDelete, "Remove selected word from dictionary.")
    Me.bDelete.UseVisualStyleBackColor = True
    '
    'bReset
    '
    Me.bReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.bReset.Image = Global.MainClassLibrary.My.Resources.Resources.Icon16_Sync
    Me.bReset.Location = New System.Drawing.Point(12, 259)
    Me.bReset.Name = "bReset"
    Me.bReset.Size = New System.Drawing.Size(30, 23)
    Me.bReset.TabIndex = 5
    Me.ToolTip1.SetToolTip(Me.bReset, "Click to restore default dictionary.")
    Me.bReset.UseVisualStyleBackColor = True
    '
    'bNew
    '
    Me.bNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bNew.Image = Global.MainClassLibrary.My.Resources.Resources.Icon16_New
    Me.bNew.Location = New System.Drawing.Point(300, 215)
    Me.bNew.Name = "bNew"
    Me.bNew.Size = New System.Drawing.Size(30, 23)
    Me.bNew.TabIndex = 6
    Me.ToolTip1.SetToolTip(Me.bNew, "Click to add word to dictionary")
    Me.bNew.UseVisualStyleBackColor = True
    '
    'tb
    '
    Me.tb.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tb.Font = New System.Drawing.Font("Courier New", 8.25!)
    Me.tb.Location = New System.Drawing.Point(12, 218)
    Me.tb.Name = "tb"
    Me.tb.Prompt = "Enter word to add to dictionary."
    Me.tb.Size = New System.Drawing.Size(282, 20)
    Me.tb.TabIndex = 0
    Me.tb.Multiline = False
    '
    'lb
    '
    Me.lb.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lb.Font = New System.Drawing.Font("Courier New", 8.25!)
    Me.lb.FormattingEnabled = True
    Me.lb.IntegralHeight = False
    Me.lb.ItemHeight = 14
    Me.lb.Location = New System.Drawing.Point(12, 12)
    Me.lb.Name = "lb"
    Me.lb.Size = New System.Drawing.Size(363, 200)
    Me.lb.TabIndex = 2
    '
    'SpellCheckManagerForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(387, 294)
    Me.Controls.Add(Me.bNew)
    Me.Controls.Add(Me.bReset)
    Me.Controls.Add(Me.tb)
    Me.Controls.Add(Me.lb)
    Me.Controls.Add(Me.bDelete)
    Me.Controls.Add(Me.bClose)
    Me.Name = "SpellCheckManagerForm"
    Me.ShowInTaskbar = False
    Me.Text = "Manage Spell-Check Dictionary"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents bClose As System.Windows.Forms.Button
  Friend WithEvents lb As ListBox
  Friend WithEvents bDelete As System.Windows.Forms.Button
  Friend WithEvents bReset As System.Windows.Forms.Button
  Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
  Friend WithEvents bNew As System.Windows.Forms.Button
  Friend WithEvents tb As TeBo
End Class
