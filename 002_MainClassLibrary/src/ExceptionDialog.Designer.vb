<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExceptionDialog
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExceptionDialog))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.bOK = New System.Windows.Forms.Button()
        Me.lblPrompt = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.rtbMessage = New System.Windows.Forms.RichTextBox()
        Me.rtbStack = New System.Windows.Forms.RichTextBox()
        Me.rtbException = New System.Windows.Forms.RichTextBox()
        Me.lblExcection = New System.Windows.Forms.Label()
        Me.lblStack = New System.Windows.Forms.Label()
        Me.bCopyClip = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblStatus = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox1.TabIndex = 1
        Me.PictureBox1.TabStop = False
        '
        'bOK
        '
        Me.bOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bOK.Location = New System.Drawing.Point(800, 596)
        Me.bOK.Name = "bOK"
        Me.bOK.Size = New System.Drawing.Size(63, 23)
        Me.bOK.TabIndex = 3
        Me.bOK.Text = "OK"
        Me.bOK.UseVisualStyleBackColor = True
        '
        'lblPrompt
        '
        Me.lblPrompt.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPrompt.AutoEllipsis = True
        Me.lblPrompt.Location = New System.Drawing.Point(3, 0)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(807, 20)
        Me.lblPrompt.TabIndex = 6
        Me.lblPrompt.Text = "Error Message:"
        Me.lblPrompt.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.lblPrompt.UseMnemonic = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.rtbMessage, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.rtbStack, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.rtbException, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.lblPrompt, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblExcection, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lblStack, 0, 4)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(50, 12)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 6
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(813, 578)
        Me.TableLayoutPanel1.TabIndex = 7
        '
        'rtbMessage
        '
        Me.rtbMessage.DetectUrls = False
        Me.rtbMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbMessage.Font = New System.Drawing.Font("Courier New", 8.0!)
        Me.rtbMessage.Location = New System.Drawing.Point(3, 23)
        Me.rtbMessage.Name = "rtbMessage"
        Me.rtbMessage.ReadOnly = True
        Me.rtbMessage.ShortcutsEnabled = False
        Me.rtbMessage.Size = New System.Drawing.Size(807, 123)
        Me.rtbMessage.TabIndex = 13
        Me.rtbMessage.Text = ""
        Me.rtbMessage.WordWrap = False
        '
        'rtbStack
        '
        Me.rtbStack.DetectUrls = False
        Me.rtbStack.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbStack.Font = New System.Drawing.Font("Courier New", 8.0!)
        Me.rtbStack.Location = New System.Drawing.Point(3, 321)
        Me.rtbStack.Name = "rtbStack"
        Me.rtbStack.ReadOnly = True
        Me.rtbStack.ShortcutsEnabled = False
        Me.rtbStack.Size = New System.Drawing.Size(807, 254)
        Me.rtbStack.TabIndex = 13
        Me.rtbStack.Text = ""
        Me.rtbStack.WordWrap = False
        '
        'rtbException
        '
        Me.rtbException.DetectUrls = False
        Me.rtbException.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbException.Font = New System.Drawing.Font("Courier New", 8.0!)
        Me.rtbException.Location = New System.Drawing.Point(3, 172)
        Me.rtbException.Name = "rtbException"
        Me.rtbException.ReadOnly = True
        Me.rtbException.ShortcutsEnabled = False
        Me.rtbException.Size = New System.Drawing.Size(807, 123)
        Me.rtbException.TabIndex = 12
        Me.rtbException.Text = ""
        Me.rtbException.WordWrap = False
        '
        'lblExcection
        '
        Me.lblExcection.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblExcection.AutoEllipsis = True
        Me.lblExcection.Location = New System.Drawing.Point(3, 149)
        Me.lblExcection.Name = "lblExcection"
        Me.lblExcection.Size = New System.Drawing.Size(807, 20)
        Me.lblExcection.TabIndex = 8
        Me.lblExcection.Text = "Exception Message:"
        Me.lblExcection.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.lblExcection.UseMnemonic = False
        '
        'lblStack
        '
        Me.lblStack.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStack.AutoEllipsis = True
        Me.lblStack.Location = New System.Drawing.Point(3, 298)
        Me.lblStack.Name = "lblStack"
        Me.lblStack.Size = New System.Drawing.Size(807, 20)
        Me.lblStack.TabIndex = 10
        Me.lblStack.Text = "Stack Trace:"
        Me.lblStack.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.lblStack.UseMnemonic = False
        '
        'bCopyClip
        '
        Me.bCopyClip.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bCopyClip.Image = CType(resources.GetObject("bCopyClip.Image"), System.Drawing.Image)
        Me.bCopyClip.Location = New System.Drawing.Point(770, 596)
        Me.bCopyClip.Name = "bCopyClip"
        Me.bCopyClip.Size = New System.Drawing.Size(24, 24)
        Me.bCopyClip.TabIndex = 8
        Me.ToolTip1.SetToolTip(Me.bCopyClip, "Copy to clipboard")
        Me.bCopyClip.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(53, 602)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(244, 13)
        Me.lblStatus.TabIndex = 9
        Me.lblStatus.Text = "Error information has been copied to the clipboard."
        Me.lblStatus.Visible = False
        '
        'ExceptionDialog
        '
        Me.AcceptButton = Me.bOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(875, 631)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.bCopyClip)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.bOK)
        Me.Controls.Add(Me.PictureBox1)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(539, 284)
        Me.Name = "ExceptionDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Unexpected Error"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents bOK As System.Windows.Forms.Button
    Friend WithEvents lblPrompt As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents rtbStack As System.Windows.Forms.RichTextBox
    Friend WithEvents rtbException As System.Windows.Forms.RichTextBox
    Friend WithEvents lblExcection As System.Windows.Forms.Label
    Friend WithEvents lblStack As System.Windows.Forms.Label
    Friend WithEvents bCopyClip As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents rtbMessage As System.Windows.Forms.RichTextBox
End Class
