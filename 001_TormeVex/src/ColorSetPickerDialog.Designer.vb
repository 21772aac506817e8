<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ColorSetPickerDialog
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
        Me.Label2 = New System.Windows.Forms.Label
        Me.bOK = New MainClassLibrary.Button
        Me.bCancel = New MainClassLibrary.Button
        Me.flgsApplyTo = New MainClassLibrary.MultiCheckBoxControl
        Me.lColorPickerControl = New MainClassLibrary.ColorPickerControl
        Me.rbStartWith = New MainClassLibrary.MultiRadioButtonControl
        Me.lblStsrtWith = New System.Windows.Forms.Label
        Me.chkbComponents = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(538, 238)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(45, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Apply to"
        '
        'bOK
        '
        Me.bOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bOK.Location = New System.Drawing.Point(505, 448)
        Me.bOK.Name = "bOK"
        Me.bOK.Size = New System.Drawing.Size(67, 23)
        Me.bOK.TabIndex = 0
        Me.bOK.Text = "OK"
        '
        'bCancel
        '
        Me.bCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bCancel.Location = New System.Drawing.Point(578, 448)
        Me.bCancel.Name = "bCancel"
        Me.bCancel.Size = New System.Drawing.Size(67, 23)
        Me.bCancel.TabIndex = 1
        Me.bCancel.Text = "Cancel"
        '
        'flgsApplyTo
        '
        Me.flgsApplyTo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.flgsApplyTo.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.flgsApplyTo.Location = New System.Drawing.Point(538, 254)
        Me.flgsApplyTo.Name = "flgsApplyTo"
        Me.flgsApplyTo.SelectedItems = New Object(-1) {}
        Me.flgsApplyTo.Size = New System.Drawing.Size(100, 174)
        Me.flgsApplyTo.TabIndex = 6
        '
        'lColorPickerControl
        '
        Me.lColorPickerControl.BarBackColor = System.Drawing.SystemColors.Control
        Me.lColorPickerControl.DisableAlpha = False
        Me.lColorPickerControl.Location = New System.Drawing.Point(12, 12)
        Me.lColorPickerControl.Name = "lColorPickerControl"
        Me.lColorPickerControl.Size = New System.Drawing.Size(520, 416)
        Me.lColorPickerControl.TabIndex = 0
        '
        'rbStartWith
        '
        Me.rbStartWith.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.rbStartWith.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.rbStartWith.Location = New System.Drawing.Point(538, 63)
        Me.rbStartWith.Name = "rbStartWith"
        Me.rbStartWith.SelectedItem = Nothing
        Me.rbStartWith.Size = New System.Drawing.Size(100, 137)
        Me.rbStartWith.TabIndex = 7
        '
        'lblStsrtWith
        '
        Me.lblStsrtWith.AutoSize = True
        Me.lblStsrtWith.Location = New System.Drawing.Point(535, 47)
        Me.lblStsrtWith.Name = "lblStsrtWith"
        Me.lblStsrtWith.Size = New System.Drawing.Size(51, 13)
        Me.lblStsrtWith.TabIndex = 8
        Me.lblStsrtWith.Text = "Start with"
        '
        'chkbComponents
        '
        Me.chkbComponents.AutoSize = True
        Me.chkbComponents.Location = New System.Drawing.Point(538, 206)
        Me.chkbComponents.Name = "chkbComponents"
        Me.chkbComponents.Size = New System.Drawing.Size(85, 17)
        Me.chkbComponents.TabIndex = 9
        Me.chkbComponents.Text = "Components"
        Me.chkbComponents.UseVisualStyleBackColor = True
        '
        'ColorSetPickerDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(657, 483)
        Me.Controls.Add(Me.chkbComponents)
        Me.Controls.Add(Me.lblStsrtWith)
        Me.Controls.Add(Me.rbStartWith)
        Me.Controls.Add(Me.bOK)
        Me.Controls.Add(Me.bCancel)
        Me.Controls.Add(Me.flgsApplyTo)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lColorPickerControl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "ColorSetPickerDialog"
        Me.ShowInTaskbar = False
        Me.Text = "Color Picker Dialog"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private lColorPickerControl As MainClassLibrary.ColorPickerControl
    Private WithEvents bOK As MainClassLibrary.Button
    Private WithEvents bCancel As MainClassLibrary.Button
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents flgsApplyTo As MainClassLibrary.MultiCheckBoxControl
    Private WithEvents rbStartWith As MainClassLibrary.MultiRadioButtonControl
    Private WithEvents lblStsrtWith As System.Windows.Forms.Label
    Private WithEvents chkbComponents As System.Windows.Forms.CheckBox
End Class
