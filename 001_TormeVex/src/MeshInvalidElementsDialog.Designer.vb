Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MeshInvalidElementsDialog
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MeshInvalidElementsDialog))
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.bClose = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.bZoom = New System.Windows.Forms.Button()
        Me.bZoomExt = New System.Windows.Forms.Button()
        Me.bZoomOut = New System.Windows.Forms.Button()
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
        Me.ListBox1.Size = New System.Drawing.Size(605, 210)
        Me.ListBox1.TabIndex = 1
        '
        'bClose
        '
        Me.bClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bClose.Location = New System.Drawing.Point(550, 373)
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(67, 23)
        Me.bClose.TabIndex = 1
        Me.bClose.Text = "Close"
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(605, 105)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Some input shapes were not valid." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "You may browse" & _
    " (and delete) them in the list below. "
        '
        'bZoom
        '
        Me.bZoom.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bZoom.Image = Global.TormeVex.My.Resources.Resources.Icon_Zoom
        Me.bZoom.Location = New System.Drawing.Point(456, 333)
        Me.bZoom.Name = "bZoom"
        Me.bZoom.Size = New System.Drawing.Size(24, 24)
        Me.bZoom.TabIndex = 4
        Me.bZoom.UseVisualStyleBackColor = True
        '
        'bZoomExt
        '
        Me.bZoomExt.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bZoomExt.Image = Global.TormeVex.My.Resources.Resources.Icon_Zoom
        Me.bZoomExt.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bZoomExt.Location = New System.Drawing.Point(547, 333)
        Me.bZoomExt.Name = "bZoomExt"
        Me.bZoomExt.Size = New System.Drawing.Size(70, 24)
        Me.bZoomExt.TabIndex = 5
        Me.bZoomExt.Text = "Extents"
        Me.bZoomExt.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bZoomExt.UseVisualStyleBackColor = True
        '
        'bZoomOut
        '
        Me.bZoomOut.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bZoomOut.Enabled = False
        Me.bZoomOut.Image = Global.TormeVex.My.Resources.Resources.Icon_Zoom
        Me.bZoomOut.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bZoomOut.Location = New System.Drawing.Point(486, 333)
        Me.bZoomOut.Name = "bZoomOut"
        Me.bZoomOut.Size = New System.Drawing.Size(55, 24)
        Me.bZoomOut.TabIndex = 7
        Me.bZoomOut.Text = "Out"
        Me.bZoomOut.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bZoomOut.UseVisualStyleBackColor = True
        '
        'MeshInvalidElementsDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bClose
        Me.ClientSize = New System.Drawing.Size(629, 408)
        Me.Controls.Add(Me.bZoomOut)
        Me.Controls.Add(Me.bZoomExt)
        Me.Controls.Add(Me.bZoom)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.bClose)
        Me.Controls.Add(Me.ListBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MeshInvalidElementsDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Mesh: Invalid Elements"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents bClose As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bZoom As System.Windows.Forms.Button
    Friend WithEvents bZoomExt As System.Windows.Forms.Button
    Friend WithEvents bZoomOut As System.Windows.Forms.Button
End Class
