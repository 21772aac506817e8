<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RegExTester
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbPattern = New System.Windows.Forms.TextBox()
        Me.tbInput = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbResult = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbReplacementPattern = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.bReset = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(96, 41)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(44, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Pattern:"
        '
        'tbPattern
        '
        Me.tbPattern.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbPattern.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.tbPattern.Location = New System.Drawing.Point(151, 38)
        Me.tbPattern.Name = "tbPattern"
        Me.tbPattern.Size = New System.Drawing.Size(138, 20)
        Me.tbPattern.TabIndex = 1
        '
        'tbInput
        '
        Me.tbInput.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbInput.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.tbInput.Location = New System.Drawing.Point(151, 12)
        Me.tbInput.Name = "tbInput"
        Me.tbInput.Size = New System.Drawing.Size(138, 20)
        Me.tbInput.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(96, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(34, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Input:"
        '
        'tbResult
        '
        Me.tbResult.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbResult.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.tbResult.Location = New System.Drawing.Point(151, 105)
        Me.tbResult.Name = "tbResult"
        Me.tbResult.ReadOnly = True
        Me.tbResult.Size = New System.Drawing.Size(138, 20)
        Me.tbResult.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(101, 108)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(40, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Result:"
        '
        'tbReplacementPattern
        '
        Me.tbReplacementPattern.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbReplacementPattern.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.tbReplacementPattern.Location = New System.Drawing.Point(151, 64)
        Me.tbReplacementPattern.Name = "tbReplacementPattern"
        Me.tbReplacementPattern.Size = New System.Drawing.Size(138, 20)
        Me.tbReplacementPattern.TabIndex = 7
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(30, 67)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(110, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Replacement Pattern:"
        '
        'bReset
        '
        Me.bReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bReset.Location = New System.Drawing.Point(203, 144)
        Me.bReset.Name = "bReset"
        Me.bReset.Size = New System.Drawing.Size(86, 30)
        Me.bReset.TabIndex = 8
        Me.bReset.Text = "Reset"
        Me.bReset.UseVisualStyleBackColor = True
        '
        'RegExTester
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(301, 186)
        Me.Controls.Add(Me.bReset)
        Me.Controls.Add(Me.tbReplacementPattern)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tbResult)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.tbInput)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbPattern)
        Me.Controls.Add(Me.Label1)
        Me.MaximumSize = New System.Drawing.Size(10000, 214)
        Me.MinimumSize = New System.Drawing.Size(309, 214)
        Me.Name = "RegExTester"
        Me.Text = "RegExTester"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tbPattern As System.Windows.Forms.TextBox
    Friend WithEvents tbInput As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbResult As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tbReplacementPattern As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents bReset As System.Windows.Forms.Button
End Class
