<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StatusDialog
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
        Me.progressBar = New System.Windows.Forms.ProgressBar()
        Me.label = New System.Windows.Forms.Label()
        Me.button = New MainClassLibrary.Button()
        Me.SuspendLayout()
        '
        'progressBar
        '
        Me.progressBar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.progressBar.Location = New System.Drawing.Point(12, 57)
        Me.progressBar.Name = "progressBar"
        Me.progressBar.Size = New System.Drawing.Size(194, 21)
        Me.progressBar.TabIndex = 1
        '
        'label
        '
        Me.label.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.label.AutoEllipsis = True
        Me.label.Location = New System.Drawing.Point(12, 9)
        Me.label.Name = "label"
        Me.label.Size = New System.Drawing.Size(258, 35)
        Me.label.TabIndex = 2
        Me.label.Text = "Status Label"
        '
        'button
        '
        Me.button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.button.AutoSize = True
        Me.button.Location = New System.Drawing.Point(212, 57)
        Me.button.Name = "button"
        Me.button.Size = New System.Drawing.Size(58, 23)
        Me.button.TabIndex = 3
        Me.button.Text = "Cancel"
        Me.button.UseVisualStyleBackColor = True
        '
        'StatusDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(282, 104)
        Me.ControlBox = False
        Me.Controls.Add(Me.button)
        Me.Controls.Add(Me.label)
        Me.Controls.Add(Me.progressBar)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(290, 120)
        Me.Name = "StatusDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents progressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents label As System.Windows.Forms.Label
    Friend WithEvents button As MainClassLibrary.Button
End Class
