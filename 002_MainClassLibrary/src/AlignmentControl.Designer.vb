<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AlignmentControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.rbTR = New MainClassLibrary.AlignmentControl.RadioButton()
        Me.rbTL = New MainClassLibrary.AlignmentControl.RadioButton()
        Me.rbCR = New MainClassLibrary.AlignmentControl.RadioButton()
        Me.rbBL = New MainClassLibrary.AlignmentControl.RadioButton()
        Me.rbBR = New MainClassLibrary.AlignmentControl.RadioButton()
        Me.rbCL = New MainClassLibrary.AlignmentControl.RadioButton()
        Me.rbTC = New MainClassLibrary.AlignmentControl.RadioButton()
        Me.rbBC = New MainClassLibrary.AlignmentControl.RadioButton()
        Me.rbCC = New MainClassLibrary.AlignmentControl.RadioButton()
        Me.SuspendLayout()
        '
        'rbTR
        '
        Me.rbTR.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbTR.Location = New System.Drawing.Point(28, 0)
        Me.rbTR.Name = "rbTR"
        Me.rbTR.Size = New System.Drawing.Size(15, 15)
        Me.rbTR.TabIndex = 16
        Me.rbTR.UseVisualStyleBackColor = True
        '
        'rbTL
        '
        Me.rbTL.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbTL.Checked = True
        Me.rbTL.Location = New System.Drawing.Point(0, 0)
        Me.rbTL.Name = "rbTL"
        Me.rbTL.Size = New System.Drawing.Size(15, 15)
        Me.rbTL.TabIndex = 10
        Me.rbTL.TabStop = True
        Me.rbTL.UseVisualStyleBackColor = True
        '
        'rbCR
        '
        Me.rbCR.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbCR.Location = New System.Drawing.Point(28, 14)
        Me.rbCR.Name = "rbCR"
        Me.rbCR.Size = New System.Drawing.Size(15, 15)
        Me.rbCR.TabIndex = 17
        Me.rbCR.UseVisualStyleBackColor = True
        '
        'rbBL
        '
        Me.rbBL.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbBL.Location = New System.Drawing.Point(0, 28)
        Me.rbBL.Name = "rbBL"
        Me.rbBL.Size = New System.Drawing.Size(15, 15)
        Me.rbBL.TabIndex = 12
        Me.rbBL.UseVisualStyleBackColor = True
        '
        'rbBR
        '
        Me.rbBR.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbBR.Location = New System.Drawing.Point(28, 28)
        Me.rbBR.Name = "rbBR"
        Me.rbBR.Size = New System.Drawing.Size(15, 15)
        Me.rbBR.TabIndex = 18
        Me.rbBR.UseVisualStyleBackColor = True
        '
        'rbCL
        '
        Me.rbCL.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbCL.Location = New System.Drawing.Point(0, 14)
        Me.rbCL.Name = "rbCL"
        Me.rbCL.Size = New System.Drawing.Size(15, 15)
        Me.rbCL.TabIndex = 11
        Me.rbCL.UseVisualStyleBackColor = True
        '
        'rbTC
        '
        Me.rbTC.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbTC.Location = New System.Drawing.Point(14, 0)
        Me.rbTC.Name = "rbTC"
        Me.rbTC.Size = New System.Drawing.Size(15, 15)
        Me.rbTC.TabIndex = 13
        Me.rbTC.UseVisualStyleBackColor = True
        '
        'rbBC
        '
        Me.rbBC.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbBC.Location = New System.Drawing.Point(14, 28)
        Me.rbBC.Name = "rbBC"
        Me.rbBC.Size = New System.Drawing.Size(15, 15)
        Me.rbBC.TabIndex = 15
        Me.rbBC.UseVisualStyleBackColor = True
        '
        'rbCC
        '
        Me.rbCC.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbCC.Location = New System.Drawing.Point(14, 14)
        Me.rbCC.Name = "rbCC"
        Me.rbCC.Size = New System.Drawing.Size(15, 15)
        Me.rbCC.TabIndex = 14
        Me.rbCC.UseVisualStyleBackColor = True
        '
        'AlignmentControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.rbTR)
        Me.Controls.Add(Me.rbTL)
        Me.Controls.Add(Me.rbCR)
        Me.Controls.Add(Me.rbBL)
        Me.Controls.Add(Me.rbBR)
        Me.Controls.Add(Me.rbCL)
        Me.Controls.Add(Me.rbTC)
        Me.Controls.Add(Me.rbBC)
        Me.Controls.Add(Me.rbCC)
        Me.MaximumSize = New System.Drawing.Size(44, 44)
        Me.MinimumSize = New System.Drawing.Size(44, 44)
        Me.Name = "AlignmentControl"
        Me.Size = New System.Drawing.Size(44, 44)
        Me.ResumeLayout(False)

    End Sub

    Private rbTR As AlignmentControl.RadioButton
    Private rbTL As AlignmentControl.RadioButton
    Private rbCR As AlignmentControl.RadioButton
    Private rbBL As AlignmentControl.RadioButton
    Private rbBR As AlignmentControl.RadioButton
    Private rbCL As AlignmentControl.RadioButton
    Private rbTC As AlignmentControl.RadioButton
    Private rbBC As AlignmentControl.RadioButton
    Private rbCC As AlignmentControl.RadioButton

End Class
