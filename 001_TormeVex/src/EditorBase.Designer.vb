<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class EditorBase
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
        Me.components = New System.ComponentModel.Container()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.mainPanel = New System.Windows.Forms.Panel()
        Me.bClose = New MainClassLibrary.Button()
        Me.bExpand = New MainClassLibrary.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblTitle.Location = New System.Drawing.Point(6, 4)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(84, 16)
        Me.lblTitle.TabIndex = 6
        Me.lblTitle.Text = "Editor Title"
        '
        'mainPanel
        '
        Me.mainPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mainPanel.AutoScroll = True
        Me.mainPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.mainPanel.Location = New System.Drawing.Point(6, 29)
        Me.mainPanel.Name = "mainPanel"
        Me.mainPanel.Size = New System.Drawing.Size(274, 535)
        Me.mainPanel.TabIndex = 8
        '
        'bClose
        '
        Me.bClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bClose.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.bClose.Location = New System.Drawing.Point(250, 0)
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(30, 18)
        Me.bClose.TabIndex = 9
        Me.ToolTip1.SetToolTip(Me.bClose, "Click to close; Ctrl+click to close all; Ctrl+Shift+click to close all but this " &
                "editor.")
        Me.bClose.UseVisualStyleBackColor = True
        '
        'bExpand
        '
        Me.bExpand.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bExpand.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.bExpand.Location = New System.Drawing.Point(221, 0)
        Me.bExpand.Name = "bExpand"
        Me.bExpand.Size = New System.Drawing.Size(30, 18)
        Me.bExpand.TabIndex = 10
        Me.bExpand.UseVisualStyleBackColor = True
        '
        'EditorBase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.Controls.Add(Me.bExpand)
        Me.Controls.Add(Me.bClose)
        Me.Controls.Add(Me.mainPanel)
        Me.Controls.Add(Me.lblTitle)
        Me.Name = "EditorBase"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.Size = New System.Drawing.Size(286, 584)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Protected Friend WithEvents lblTitle As System.Windows.Forms.Label
    Protected Friend WithEvents mainPanel As System.Windows.Forms.Panel
    Protected Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Protected WithEvents bClose As MainClassLibrary.Button
    Protected WithEvents bExpand As MainClassLibrary.Button
End Class
