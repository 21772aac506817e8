<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MeshingDebugDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MeshingDebugDialog))
        Me.bPause = New System.Windows.Forms.Button()
        Me.bCancel = New System.Windows.Forms.Button()
        Me.bStep = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbFrame = New MainClassLibrary.NumericTextBox()
        Me.pnl = New TormeVex.MeshingDebugDialog.Panel()
        Me.bSkip = New System.Windows.Forms.Button()
        Me.bStack = New System.Windows.Forms.Button()
        Me.chkbDrawHandles = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'bPause
        '
        Me.bPause.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bPause.Image = My.Resources.Resources.Icon16_Stop
        Me.bPause.Location = New System.Drawing.Point(774, 375)
        Me.bPause.Name = "bPause"
        Me.bPause.Size = New System.Drawing.Size(32, 23)
        Me.bPause.TabIndex = 0
        '
        'bCancel
        '
        Me.bCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bCancel.Location = New System.Drawing.Point(812, 375)
        Me.bCancel.Name = "bCancel"
        Me.bCancel.Size = New System.Drawing.Size(67, 23)
        Me.bCancel.TabIndex = 1
        Me.bCancel.Text = "Cancel"
        '
        'bStep
        '
        Me.bStep.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bStep.Image = CType(resources.GetObject("bStep.Image"), System.Drawing.Image)
        Me.bStep.Location = New System.Drawing.Point(702, 376)
        Me.bStep.Name = "bStep"
        Me.bStep.Size = New System.Drawing.Size(31, 23)
        Me.bStep.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(427, 381)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(138, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Frame interval (milliseconds)"
        '
        'tbFrame
        '
        Me.tbFrame.AllowBlank = True
        Me.tbFrame.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFrame.BackColor = System.Drawing.Color.White
        Me.tbFrame.ErrorBlinkRate = 250
        Me.tbFrame.ErrorBlinkStyle = System.Windows.Forms.ErrorBlinkStyle.BlinkIfDifferentError
        Me.tbFrame.ExclusiveMax = False
        Me.tbFrame.ExclusiveMin = False
        Me.tbFrame.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.tbFrame.Format = ""
        Me.tbFrame.IsIntegralValue = False
        Me.tbFrame.Location = New System.Drawing.Point(571, 378)
        Me.tbFrame.Maximum = 0R
        Me.tbFrame.Minimum = 0R
        Me.tbFrame.Name = "tbFrame"
        Me.tbFrame.Size = New System.Drawing.Size(89, 20)
        Me.tbFrame.TabIndex = 3
        Me.tbFrame.Text = "10"
        Me.tbFrame.UseRange = MainClassLibrary.UseRangeEnum.None
        '
        'pnl
        '
        Me.pnl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnl.Location = New System.Drawing.Point(24, 12)
        Me.pnl.Mesh = Nothing
        Me.pnl.Name = "pnl"
        Me.pnl.Size = New System.Drawing.Size(857, 355)
        Me.pnl.TabIndex = 1
        '
        'bSkip
        '
        Me.bSkip.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bSkip.Image = CType(resources.GetObject("bSkip.Image"), System.Drawing.Image)
        Me.bSkip.Location = New System.Drawing.Point(737, 376)
        Me.bSkip.Name = "bSkip"
        Me.bSkip.Size = New System.Drawing.Size(31, 23)
        Me.bSkip.TabIndex = 5
        '
        'bStack
        '
        Me.bStack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bStack.Location = New System.Drawing.Point(24, 376)
        Me.bStack.Name = "bStack"
        Me.bStack.Size = New System.Drawing.Size(67, 23)
        Me.bStack.TabIndex = 6
        Me.bStack.Text = "Stack"
        '
        'chkbDrawHandles
        '
        Me.chkbDrawHandles.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkbDrawHandles.AutoSize = True
        Me.chkbDrawHandles.Location = New System.Drawing.Point(97, 380)
        Me.chkbDrawHandles.Name = "chkbDrawHandles"
        Me.chkbDrawHandles.Size = New System.Drawing.Size(93, 17)
        Me.chkbDrawHandles.TabIndex = 7
        Me.chkbDrawHandles.Text = "Draw Handles"
        Me.chkbDrawHandles.UseVisualStyleBackColor = True
        '
        'MeshingDebugDialog
        '
        Me.AcceptButton = Me.bPause
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(894, 414)
        Me.Controls.Add(Me.chkbDrawHandles)
        Me.Controls.Add(Me.bStack)
        Me.Controls.Add(Me.bSkip)
        Me.Controls.Add(Me.bPause)
        Me.Controls.Add(Me.bCancel)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tbFrame)
        Me.Controls.Add(Me.bStep)
        Me.Controls.Add(Me.pnl)
        Me.Name = "MeshingDebugDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "MeshingDebugDialog"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents bPause As Button
    Friend WithEvents bCancel As Button
    Private pnl As Panel
    Friend WithEvents bStep As Button
    Friend WithEvents tbFrame As MainClassLibrary.NumericTextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents bSkip As Button
    Friend WithEvents bStack As Button
    Friend WithEvents chkbDrawHandles As CheckBox
End Class
