<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Rectangle1Control
    Inherits TormeVex.TransctionEditorBase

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

    'Required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents basePointPicker As MainClassLibrary.AlignmentControl
    Friend WithEvents bRotate As MainClassLibrary.Button
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Rectangle1Control))
        Me.basePointPicker = New MainClassLibrary.AlignmentControl()
        Me.bRotate = New MainClassLibrary.Button()
        Me.SuspendLayout()
        '
        'basePointPicker
        '
        Me.basePointPicker.Location = New System.Drawing.Point(3, 3)
        Me.basePointPicker.MaximumSize = New System.Drawing.Size(44, 44)
        Me.basePointPicker.MinimumSize = New System.Drawing.Size(44, 44)
        Me.basePointPicker.Name = "basePointPicker"
        Me.basePointPicker.Size = New System.Drawing.Size(44, 44)
        Me.basePointPicker.TabIndex = 0
        '
        'bRotate
        '
        Me.bRotate.Image = CType(resources.GetObject("bRotate.Image"), System.Drawing.Image)
        Me.bRotate.Location = New System.Drawing.Point(3, 48)
        Me.bRotate.Name = "bRotate"
        Me.bRotate.Size = New System.Drawing.Size(43, 26)
        Me.bRotate.TabIndex = 1
        Me.bRotate.UseVisualStyleBackColor = True
        '
        'Rectangle1Control
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.bRotate)
        Me.Controls.Add(Me.basePointPicker)
        Me.Name = "Rectangle1Control"
        Me.Size = New System.Drawing.Size(50, 79)
        Me.ResumeLayout(False)

    End Sub
End Class
