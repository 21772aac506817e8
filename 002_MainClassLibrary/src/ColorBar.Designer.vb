<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ColorBar
    Inherits System.Windows.Forms.UserControl

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.label = New System.Windows.Forms.Label()
        Me.Panel1 = New MainClassLibrary.PanelOwnerDraw()
        Me.TextBox1 = New MainClassLibrary.NumericTextBox()
        Me.SuspendLayout()
        '
        'lblColor
        '
        Me.label.Location = New System.Drawing.Point(0, 0)
        Me.label.AutoSize = True
        Me.label.Name = "lblColor"
        Me.label.TabIndex = 2
        Me.label.Text = "Label1"
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Location = New System.Drawing.Point(0, 19)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(60, 256)
        Me.Panel1.TabIndex = 0
        Me.Panel1.TabStop = True
        '
        'TextBox1
        '
        Me.TextBox1.AllowBlank = True
        Me.TextBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox1.ExclusiveMax = False
        Me.TextBox1.ExclusiveMin = False
        Me.TextBox1.ForeColor = System.Drawing.Color.Black
        Me.TextBox1.Location = New System.Drawing.Point(0, 281)
        Me.TextBox1.Maximum = 255.0R
        Me.TextBox1.Minimum = 0.0R
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(60, 20)
        Me.TextBox1.TabIndex = 1
        Me.TextBox1.Text = "0"
        Me.TextBox1.UseRange = MainClassLibrary.UseRangeEnum.Both
        '
        'ColorBarBase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.label)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.TextBox1)
        Me.Name = "ColorBarBase"
        Me.Size = New System.Drawing.Size(60, 305)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents label As System.Windows.Forms.Label
    Friend WithEvents Panel1 As MainClassLibrary.PanelOwnerDraw
    Friend WithEvents TextBox1 As MainClassLibrary.NumericTextBox

End Class
