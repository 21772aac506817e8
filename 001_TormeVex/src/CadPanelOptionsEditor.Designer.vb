<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class CadPanelOptionsEditor
    Inherits EditorBase

    Private components As System.ComponentModel.IContainer
    Public propertyEditor As MainClassLibrary.PropertyEditor.Container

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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.propertyEditor = New MainClassLibrary.PropertyEditor.Container()
        Me.mainPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Size = New System.Drawing.Size(61, 16)
        Me.lblTitle.Text = "Options"
        '
        'mainPanel
        '
        Me.mainPanel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.mainPanel.Controls.Add(Me.propertyEditor)
        Me.mainPanel.Size = New System.Drawing.Size(270, 522)
        '
        'propertyEditor
        '
        Me.propertyEditor.AutoScroll = True
        Me.propertyEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.propertyEditor.Location = New System.Drawing.Point(0, 0)
        Me.propertyEditor.Name = "propertyEditor"
        Me.propertyEditor.Size = New System.Drawing.Size(266, 518)
        Me.propertyEditor.SuppressBindingUpdate = False
        Me.propertyEditor.SuppressItemChangeEvents = False
        Me.propertyEditor.TabIndex = 17
        '
        'CadPanelOptionsEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "CadPanelOptionsEditor"
        Me.mainPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
