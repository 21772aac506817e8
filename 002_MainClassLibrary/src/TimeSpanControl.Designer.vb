<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TimeSpanControl
    Inherits System.Windows.Forms.UserControl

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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbSeconds = New NumericTextBox()
        Me.tbMinutes = New NumericTextBox()
        Me.tbHours = New NumericTextBox()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(22, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(16, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "h:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(61, 3)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(18, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "m:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(102, 3)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(12, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "s"
        '
        'tbSeconds
        '
        Me.tbSeconds.AllowBlank = True
        Me.tbSeconds.ExclusiveMax = False
        Me.tbSeconds.ExclusiveMin = False
        Me.tbSeconds.Format = "00"
        Me.tbSeconds.Location = New System.Drawing.Point(79, 0)
        Me.tbSeconds.Maximum = 0R
        Me.tbSeconds.MaxLength = 2
        Me.tbSeconds.Minimum = 0R
        Me.tbSeconds.Name = "tbSeconds"
        Me.tbSeconds.Size = New System.Drawing.Size(22, 20)
        Me.tbSeconds.TabIndex = 2
        Me.tbSeconds.Text = "00"
        Me.ToolTip1.SetToolTip(Me.tbSeconds, "Enter the number of seconds.")
        Me.tbSeconds.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'tbMinutes
        '
        Me.tbMinutes.AllowBlank = True
        Me.tbMinutes.ExclusiveMax = False
        Me.tbMinutes.ExclusiveMin = False
        Me.tbMinutes.Format = "00"
        Me.tbMinutes.Location = New System.Drawing.Point(38, 0)
        Me.tbMinutes.Maximum = 0R
        Me.tbMinutes.MaxLength = 2
        Me.tbMinutes.Minimum = 0R
        Me.tbMinutes.Name = "tbMinutes"
        Me.tbMinutes.Size = New System.Drawing.Size(22, 20)
        Me.tbMinutes.TabIndex = 1
        Me.tbMinutes.Text = "00"
        Me.ToolTip1.SetToolTip(Me.tbMinutes, "Enter the number of minutes.")
        Me.tbMinutes.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'tbHours
        '
        Me.tbHours.AllowBlank = True
        Me.tbHours.ExclusiveMax = False
        Me.tbHours.ExclusiveMin = False
        Me.tbHours.Format = "00"
        Me.tbHours.Location = New System.Drawing.Point(0, 0)
        Me.tbHours.Maximum = 0R
        Me.tbHours.MaxLength = 2
        Me.tbHours.Minimum = 0R
        Me.tbHours.Name = "tbHours"
        Me.tbHours.Size = New System.Drawing.Size(22, 20)
        Me.tbHours.TabIndex = 0
        Me.tbHours.Text = "00"
        Me.ToolTip1.SetToolTip(Me.tbHours, "Enter the number of hours.")
        Me.tbHours.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'TimeSpanControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbSeconds)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tbMinutes)
        Me.Controls.Add(Me.tbHours)
        Me.Name = "TimeSpanControl"
        Me.Size = New System.Drawing.Size(115, 20)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tbHours As NumericTextBox
    Friend WithEvents tbMinutes As NumericTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbSeconds As NumericTextBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label3 As System.Windows.Forms.Label

End Class
