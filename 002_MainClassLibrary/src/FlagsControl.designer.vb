<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FlagsControl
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
        Me.checkBoxContainer = New System.Windows.Forms.FlowLayoutPanel()
        Me.chkbAll = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'checkBoxContainer
        '
        Me.checkBoxContainer.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.checkBoxContainer.AutoScroll = True
        Me.checkBoxContainer.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.checkBoxContainer.Location = New System.Drawing.Point(3, 3)
        Me.checkBoxContainer.Name = "checkBoxContainer"
        Me.checkBoxContainer.Size = New System.Drawing.Size(116, 127)
        Me.checkBoxContainer.TabIndex = 2
        Me.checkBoxContainer.WrapContents = False
        '
        'chkbAll
        '
        Me.chkbAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkbAll.AutoSize = True
        Me.chkbAll.Location = New System.Drawing.Point(3, 136)
        Me.chkbAll.Name = "chkbAll"
        Me.chkbAll.Size = New System.Drawing.Size(37, 17)
        Me.chkbAll.TabIndex = 3
        Me.chkbAll.Text = "All"
        Me.chkbAll.UseVisualStyleBackColor = True
        '
        'FlagsControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkbAll)
        Me.Controls.Add(Me.checkBoxContainer)
        Me.Name = "FlagsControl"
        Me.Size = New System.Drawing.Size(123, 156)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents checkBoxContainer As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents chkbAll As System.Windows.Forms.CheckBox

End Class
