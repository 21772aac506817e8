<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NestedBlockForm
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
    Me.lb = New MainClassLibrary.ListBoxButtons()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.SuspendLayout()
    '
    'lb
    '
    Me.lb.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lb.DataSource = Nothing
    Me.lb.DrawCustom = False
    Me.lb.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
    Me.lb.FormattingEnabled = True
    Me.lb.IntegralHeight = False
    Me.lb.ItemHeight = 18
    Me.lb.Location = New System.Drawing.Point(12, 92)
    Me.lb.Name = "lb"
    Me.lb.Size = New System.Drawing.Size(273, 182)
    Me.lb.TabIndex = 0
    '
    'Label1
    '
    Me.Label1.Location = New System.Drawing.Point(9, 9)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(276, 72)
    Me.Label1.TabIndex = 1
    Me.Label1.Text = "The selected block has nested blocks. The list below is sorted so that lower item" & _
    "s are more deeply nested." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Please select the block definition to edit."
    '
    'NestedBlockForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(297, 286)
    Me.Controls.Add(Me.Label1)
    Me.Controls.Add(Me.lb)
    Me.MinimumSize = New System.Drawing.Size(313, 324)
    Me.Name = "NestedBlockForm"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Nested Blocks"
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents lb As MainClassLibrary.ListBoxButtons
  Friend WithEvents Label1 As Label
End Class
