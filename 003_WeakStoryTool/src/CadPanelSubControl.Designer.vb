Partial Class CadPanelSubControl

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'CadPanelSubControl
        '
        Me.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Name = "CadPanelSubControl"
        Me.Size = New System.Drawing.Size(146, 146)
        Me.ResumeLayout(False)

    End Sub
End Class
