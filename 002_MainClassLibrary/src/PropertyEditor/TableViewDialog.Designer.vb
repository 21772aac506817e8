Namespace PropertyEditor
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TableViewDialog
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TableViewDialog))
    Me.pnlDataView = New System.Windows.Forms.Panel()
    Me.bApply = New System.Windows.Forms.Button()
    Me.bClose = New System.Windows.Forms.Button()
    Me.lblCaption = New System.Windows.Forms.Label()
    Me.SuspendLayout()
    '
    'pnlDataView
    '
    Me.pnlDataView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
    Me.pnlDataView.Location = New System.Drawing.Point(12, 25)
    Me.pnlDataView.Name = "pnlDataView"
    Me.pnlDataView.Size = New System.Drawing.Size(412, 188)
    Me.pnlDataView.TabIndex = 0
    '
    'bApply
    '
    Me.bApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bApply.Location = New System.Drawing.Point(236, 219)
    Me.bApply.Name = "bApply"
    Me.bApply.Size = New System.Drawing.Size(75, 23)
    Me.bApply.TabIndex = 1
    Me.bApply.Text = "Apply"
    Me.bApply.UseVisualStyleBackColor = True
    '
    'bClose
    '
    Me.bClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bClose.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.bClose.Location = New System.Drawing.Point(317, 219)
    Me.bClose.Name = "bClose"
    Me.bClose.Size = New System.Drawing.Size(108, 23)
    Me.bClose.TabIndex = 3
    Me.bClose.Text = "Apply and Close"
    Me.bClose.UseVisualStyleBackColor = True
    '
    'lblCaption
    '
    Me.lblCaption.AutoSize = True
    Me.lblCaption.Location = New System.Drawing.Point(12, 9)
    Me.lblCaption.Name = "lblCaption"
    Me.lblCaption.Size = New System.Drawing.Size(43, 13)
    Me.lblCaption.TabIndex = 4
    Me.lblCaption.Text = "Caption"
    '
    'TableViewDialog
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(436, 249)
    Me.Controls.Add(Me.lblCaption)
    Me.Controls.Add(Me.bClose)
    Me.Controls.Add(Me.bApply)
    Me.Controls.Add(Me.pnlDataView)
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Name = "TableViewDialog"
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultBounds
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents pnlDataView As System.Windows.Forms.Panel
  Friend WithEvents bApply As System.Windows.Forms.Button
  Friend WithEvents bClose As System.Windows.Forms.Button
  Friend WithEvents lblCaption As System.Windows.Forms.Label
End Class
End Namespace
