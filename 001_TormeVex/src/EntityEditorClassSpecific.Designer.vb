<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EntityEditorClassSpecific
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
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.propertyEditor = CType(Me.GetPropertyEditor, PropertyEditorClass)
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblTitle.Location = New System.Drawing.Point(3, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(106, 15)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "Entity (0) selected."
        '
        'propertyEditor
        '
        Me.propertyEditor.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.propertyEditor.AutoScroll = True
        Me.propertyEditor.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.propertyEditor.Location = New System.Drawing.Point(3, 18)
        Me.propertyEditor.Name = "propertyEditor"
        Me.propertyEditor.Size = New System.Drawing.Size(237, 221)
        Me.propertyEditor.TabIndex = 1
        '
        'EntityEditorClassSpecific
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.propertyEditor)
        Me.Controls.Add(Me.lblTitle)
        Me.Name = "EntityEditorClassSpecific"
        Me.Size = New System.Drawing.Size(243, 242)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Protected Friend WithEvents lblTitle As System.Windows.Forms.Label
    Protected Friend propertyEditor As PropertyEditorClass
End Class
