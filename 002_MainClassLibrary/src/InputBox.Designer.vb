<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InputBox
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
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.tbResponse = New MainClassLibrary.ValidatingTextBox()
        Me.lbPrompt = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OK_Button.Location = New System.Drawing.Point(220, 95)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(58, 23)
        Me.OK_Button.TabIndex = 1
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(284, 95)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(58, 23)
        Me.Cancel_Button.TabIndex = 2
        Me.Cancel_Button.Text = "Cancel"
        '
        'tbResponse
        '
        Me.tbResponse.AcceptsTab = False
        Me.tbResponse.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbResponse.AutoSetRenderingHint = True
        Me.tbResponse.AutoSizeWidth = 0!
        Me.tbResponse.BackColor = System.Drawing.Color.White
        Me.tbResponse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tbResponse.ButtonImage = Nothing
        Me.tbResponse.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbResponse.CursorIndex = 0
        Me.tbResponse.ErrorBlinkRate = 250
        Me.tbResponse.ErrorBlinkStyle = System.Windows.Forms.ErrorBlinkStyle.BlinkIfDifferentError
        Me.tbResponse.ForeColor = System.Drawing.Color.Black
        Me.tbResponse.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.tbResponse.HorizontalAlignment = HorizontalAlignmentEnum.Left
        Me.tbResponse.LayoutMargin = 1
        Me.tbResponse.LineSpacingFactor = 0!
        Me.tbResponse.Location = New System.Drawing.Point(15, 68)
        Me.tbResponse.MaxLength = 0
        Me.tbResponse.MinimumSize = New System.Drawing.Size(20, 15)
        Me.tbResponse.Multiline = False
        Me.tbResponse.Name = "tbResponse"
        Me.tbResponse.PreProcessMessages = False
        Me.tbResponse.Prompt = ""
        Me.tbResponse.ReadOnly = False
        Me.tbResponse.RenderMode = TextRenderer.RenderModeEnum.IgnoreSpecialChars
        Me.tbResponse.SelectionLength = 0
        Me.tbResponse.SelectionStart = 0
        Me.tbResponse.Size = New System.Drawing.Size(327, 26)
        Me.tbResponse.TabIndex = 0
        Me.tbResponse.TabStop = True
        Me.tbResponse.WrapText = False
        '
        'lbPrompt
        '
        Me.lbPrompt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbPrompt.AutoEllipsis = True
        Me.lbPrompt.Location = New System.Drawing.Point(12, 10)
        Me.lbPrompt.Name = "lbPrompt"
        Me.lbPrompt.Size = New System.Drawing.Size(330, 52)
        Me.lbPrompt.TabIndex = 2
        Me.lbPrompt.Text = "Label1"
        '
        'InputBox
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnablePreventFocusChange
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(354, 136)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.lbPrompt)
        Me.Controls.Add(Me.tbResponse)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(360, 164)
        Me.Name = "InputBox"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents tbResponse As MainClassLibrary.ValidatingTextBox
    Friend WithEvents lbPrompt As System.Windows.Forms.Label

End Class
