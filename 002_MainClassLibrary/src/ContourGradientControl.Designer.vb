<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ContourGradientControl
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ContourGradientControl))
        Me.chkbHardStep = New System.Windows.Forms.CheckBox()
        Me.pnl = New MainClassLibrary.ContourGradientControl.ButtonPanel()
        Me.bAdd = New System.Windows.Forms.Button()
        Me.bRemove = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'chkbHardStep
        '
        Me.chkbHardStep.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkbHardStep.AutoSize = True
        Me.chkbHardStep.Location = New System.Drawing.Point(4, 80)
        Me.chkbHardStep.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkbHardStep.Name = "chkbHardStep"
        Me.chkbHardStep.Size = New System.Drawing.Size(108, 24)
        Me.chkbHardStep.TabIndex = 9
        Me.chkbHardStep.Text = "Hard Step"
        Me.ToolTip1.SetToolTip(Me.chkbHardStep, "Determines whether the transtion smoothly or step-wise.")
        Me.chkbHardStep.UseVisualStyleBackColor = True
        '
        'pnl
        '
        Me.pnl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnl.Location = New System.Drawing.Point(4, 5)
        Me.pnl.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnl.Name = "pnl"
        Me.pnl.Size = New System.Drawing.Size(355, 57)
        Me.pnl.TabIndex = 8
        '
        'bAdd
        '
        Me.bAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bAdd.Image = CType(resources.GetObject("bAdd.Image"), System.Drawing.Image)
        Me.bAdd.Location = New System.Drawing.Point(279, 70)
        Me.bAdd.Name = "bAdd"
        Me.bAdd.Size = New System.Drawing.Size(37, 34)
        Me.bAdd.TabIndex = 10
        Me.ToolTip1.SetToolTip(Me.bAdd, "Add color.")
        Me.bAdd.UseVisualStyleBackColor = True
        Me.bAdd.Visible = False
        '
        'bRemove
        '
        Me.bRemove.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bRemove.Image = CType(resources.GetObject("bRemove.Image"), System.Drawing.Image)
        Me.bRemove.Location = New System.Drawing.Point(322, 70)
        Me.bRemove.Name = "bRemove"
        Me.bRemove.Size = New System.Drawing.Size(37, 34)
        Me.bRemove.TabIndex = 11
        Me.ToolTip1.SetToolTip(Me.bRemove, "Remove color.")
        Me.bRemove.UseVisualStyleBackColor = True
        Me.bRemove.Visible = False
        '
        'ContourGradientControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.bRemove)
        Me.Controls.Add(Me.bAdd)
        Me.Controls.Add(Me.chkbHardStep)
        Me.Controls.Add(Me.pnl)
        Me.Name = "ContourGradientControl"
        Me.Size = New System.Drawing.Size(363, 109)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkbHardStep As System.Windows.Forms.CheckBox
    Private WithEvents pnl As ContourGradientControl.ButtonPanel
    Friend WithEvents bAdd As System.Windows.Forms.Button
    Friend WithEvents bRemove As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

End Class
