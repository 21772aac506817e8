<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SaveErrorDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SaveErrorDialog))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.bNoSave = New System.Windows.Forms.Button()
        Me.bRetry = New System.Windows.Forms.Button()
        Me.bSaveAs = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.RichTextBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox1.TabIndex = 7
        Me.PictureBox1.TabStop = False
        '
        'bNoSave
        '
        Me.bNoSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bNoSave.Location = New System.Drawing.Point(375, 159)
        Me.bNoSave.Name = "bNoSave"
        Me.bNoSave.Size = New System.Drawing.Size(77, 23)
        Me.bNoSave.TabIndex = 11
        Me.bNoSave.Text = "Don't Save"
        Me.bNoSave.UseVisualStyleBackColor = True
        '
        'bRetry
        '
        Me.bRetry.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bRetry.Location = New System.Drawing.Point(306, 159)
        Me.bRetry.Name = "bRetry"
        Me.bRetry.Size = New System.Drawing.Size(63, 23)
        Me.bRetry.TabIndex = 10
        Me.bRetry.Text = "Try again"
        Me.bRetry.UseVisualStyleBackColor = True
        '
        'bSaveAs
        '
        Me.bSaveAs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bSaveAs.Location = New System.Drawing.Point(237, 159)
        Me.bSaveAs.Name = "bSaveAs"
        Me.bSaveAs.Size = New System.Drawing.Size(63, 23)
        Me.bSaveAs.TabIndex = 9
        Me.bSaveAs.Text = "Save As"
        Me.bSaveAs.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Label1.DetectUrls = False
        Me.Label1.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.Label1.Location = New System.Drawing.Point(50, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.ReadOnly = True
        Me.Label1.Size = New System.Drawing.Size(402, 141)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = ""
        '
        'SaveErrorDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(464, 194)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.bNoSave)
        Me.Controls.Add(Me.bRetry)
        Me.Controls.Add(Me.bSaveAs)
        Me.Controls.Add(Me.PictureBox1)
        Me.Name = "SaveErrorDialog"
        Me.Text = "Save Error"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents bNoSave As System.Windows.Forms.Button
    Friend WithEvents bRetry As System.Windows.Forms.Button
    Friend WithEvents bSaveAs As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.RichTextBox
End Class
