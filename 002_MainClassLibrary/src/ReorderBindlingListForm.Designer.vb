<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReorderBindlingListForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReorderBindlingListForm))
        Me.bClose = New System.Windows.Forms.Button()
        Me.bUp = New System.Windows.Forms.Button()
        Me.bDown = New System.Windows.Forms.Button()
        Me.bSortAscending = New System.Windows.Forms.Button()
        Me.ListBox = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'bClose
        '
        Me.bClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bClose.Location = New System.Drawing.Point(197, 258)
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(75, 23)
        Me.bClose.TabIndex = 1
        Me.bClose.Text = "Close"
        Me.bClose.UseVisualStyleBackColor = True
        '
        'bUp
        '
        Me.bUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bUp.Image = CType(resources.GetObject("bUp.Image"), System.Drawing.Image)
        Me.bUp.Location = New System.Drawing.Point(12, 197)
        Me.bUp.Name = "bUp"
        Me.bUp.Size = New System.Drawing.Size(217, 23)
        Me.bUp.TabIndex = 2
        Me.bUp.UseVisualStyleBackColor = True
        '
        'bDown
        '
        Me.bDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bDown.Image = CType(resources.GetObject("bDown.Image"), System.Drawing.Image)
        Me.bDown.Location = New System.Drawing.Point(12, 221)
        Me.bDown.Name = "bDown"
        Me.bDown.Size = New System.Drawing.Size(217, 23)
        Me.bDown.TabIndex = 3
        Me.bDown.UseVisualStyleBackColor = True
        '
        'bSortAscending
        '
        Me.bSortAscending.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bSortAscending.Image = CType(resources.GetObject("bSortAscending.Image"), System.Drawing.Image)
        Me.bSortAscending.Location = New System.Drawing.Point(235, 197)
        Me.bSortAscending.Name = "bSortAscending"
        Me.bSortAscending.Size = New System.Drawing.Size(37, 48)
        Me.bSortAscending.TabIndex = 4
        Me.bSortAscending.UseVisualStyleBackColor = True
        '
        'ListBox
        '
        Me.ListBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.ListBox.FormattingEnabled = True
        Me.ListBox.IntegralHeight = False
        Me.ListBox.ItemHeight = 18
        Me.ListBox.Location = New System.Drawing.Point(12, 12)
        Me.ListBox.Name = "ListBox"
        Me.ListBox.Size = New System.Drawing.Size(260, 179)
        Me.ListBox.TabIndex = 0
        '
        'ReorderBindlingListForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 293)
        Me.Controls.Add(Me.bSortAscending)
        Me.Controls.Add(Me.bDown)
        Me.Controls.Add(Me.bUp)
        Me.Controls.Add(Me.bClose)
        Me.Controls.Add(Me.ListBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "ReorderBindlingListForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Re-order List"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ListBox As System.Windows.Forms.ListBox
    Friend WithEvents bClose As System.Windows.Forms.Button
    Friend WithEvents bUp As System.Windows.Forms.Button
    Friend WithEvents bDown As System.Windows.Forms.Button
    Friend WithEvents bSortAscending As System.Windows.Forms.Button
End Class
