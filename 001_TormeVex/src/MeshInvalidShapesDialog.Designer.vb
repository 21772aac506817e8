<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MeshInvalidShapesDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MeshInvalidShapesDialog))
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.bClose = New System.Windows.Forms.Button()
        Me.bDelete = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.bZoom = New System.Windows.Forms.Button()
        Me.bZoomExt = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ListBox1
        '
        Me.ListBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListBox1.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.IntegralHeight = False
        Me.ListBox1.ItemHeight = 14
        Me.ListBox1.Location = New System.Drawing.Point(12, 117)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ListBox1.Size = New System.Drawing.Size(779, 210)
        Me.ListBox1.TabIndex = 1
        '
        'bClose
        '
        Me.bClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bClose.Location = New System.Drawing.Point(724, 373)
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(67, 23)
        Me.bClose.TabIndex = 1
        Me.bClose.Text = "Close"
        '
        'bDelete
        '
        Me.bDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bDelete.Image = My.Resources.Resources.Icon_Erase
        Me.bDelete.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bDelete.Location = New System.Drawing.Point(12, 333)
        Me.bDelete.Name = "bDelete"
        Me.bDelete.Size = New System.Drawing.Size(135, 24)
        Me.bDelete.TabIndex = 2
        Me.bDelete.Text = "Overlapping Shapes"
        Me.bDelete.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bDelete.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(779, 105)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Some input shapes were not valid." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "You may bro" & _
    "wse (and delete) them in the list below. "
        '
        'bZoom
        '
        Me.bZoom.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bZoom.Image = My.Resources.Resources.Icon_Zoom
        Me.bZoom.Location = New System.Drawing.Point(691, 333)
        Me.bZoom.Name = "bZoom"
        Me.bZoom.Size = New System.Drawing.Size(24, 24)
        Me.bZoom.TabIndex = 4
        Me.bZoom.UseVisualStyleBackColor = True
        '
        'bZoomExt
        '
        Me.bZoomExt.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bZoomExt.Image = My.Resources.Resources.Icon_Zoom
        Me.bZoomExt.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bZoomExt.Location = New System.Drawing.Point(721, 333)
        Me.bZoomExt.Name = "bZoomExt"
        Me.bZoomExt.Size = New System.Drawing.Size(70, 24)
        Me.bZoomExt.TabIndex = 5
        Me.bZoomExt.Text = "Extents"
        Me.bZoomExt.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bZoomExt.UseVisualStyleBackColor = True
        '
        'MeshInvalidShapesDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bClose
        Me.ClientSize = New System.Drawing.Size(803, 408)
        Me.Controls.Add(Me.bZoomExt)
        Me.Controls.Add(Me.bZoom)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.bDelete)
        Me.Controls.Add(Me.bClose)
        Me.Controls.Add(Me.ListBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MeshInvalidShapesDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Mesh: Invalid Shapes"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents bClose As System.Windows.Forms.Button
    Friend WithEvents bDelete As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bZoom As System.Windows.Forms.Button
    Friend WithEvents bZoomExt As System.Windows.Forms.Button
End Class
