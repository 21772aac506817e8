<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LayerOverrideControl
    Inherits TransctionEditorBase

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LayerOverrideControl))
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.bRevert = New MainClassLibrary.Button()
        Me.chkbInvert = New System.Windows.Forms.CheckBox()
        Me.tbFilter = New MainClassLibrary.TeboSearch()
        Me.bPasteProperties = New MainClassLibrary.Button()
        Me.bCopyProperties = New MainClassLibrary.Button()
        Me.lbLayers = New TormeVex.LayerOverrideControl.ListBox()
        Me.propertyEditor = New MainClassLibrary.PropertyEditor.Container()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.StatusProvider1 = New MainClassLibrary.StatusProvider()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 16)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.bRevert)
        Me.SplitContainer1.Panel1.Controls.Add(Me.chkbInvert)
        Me.SplitContainer1.Panel1.Controls.Add(Me.tbFilter)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bPasteProperties)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bCopyProperties)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbLayers)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.propertyEditor)
        Me.SplitContainer1.Size = New System.Drawing.Size(264, 738)
        Me.SplitContainer1.SplitterDistance = 301
        Me.SplitContainer1.TabIndex = 20
        '
        'bRevert
        '
        Me.bRevert.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bRevert.Image = CType(resources.GetObject("bRevert.Image"), System.Drawing.Image)
        Me.bRevert.Location = New System.Drawing.Point(6, 271)
        Me.bRevert.Name = "bRevert"
        Me.bRevert.Size = New System.Drawing.Size(24, 23)
        Me.bRevert.TabIndex = 22
        Me.bRevert.UseVisualStyleBackColor = True
        '
        'chkbInvert
        '
        Me.chkbInvert.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkbInvert.AutoSize = True
        Me.chkbInvert.Location = New System.Drawing.Point(193, 247)
        Me.chkbInvert.Name = "chkbInvert"
        Me.chkbInvert.Size = New System.Drawing.Size(53, 17)
        Me.chkbInvert.TabIndex = 21
        Me.chkbInvert.Text = "Invert"
        Me.chkbInvert.UseVisualStyleBackColor = True
        '
        'tbFilter
        '
        Me.tbFilter.AcceptsTab = False
        Me.tbFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFilter.AutoSetRenderingHint = True
        Me.tbFilter.AutoSizeWidth = 0!
        Me.tbFilter.BackColor = System.Drawing.Color.White
        Me.tbFilter.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tbFilter.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbFilter.CursorIndex = 0
        Me.tbFilter.ForeColor = System.Drawing.Color.Black
        Me.tbFilter.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.tbFilter.HorizontalAlignment = MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.tbFilter.LayoutMargin = 2
        Me.tbFilter.LineSpacingFactor = 0!
        Me.tbFilter.Location = New System.Drawing.Point(6, 245)
        Me.tbFilter.MaxLength = 0
        Me.tbFilter.MinimumSize = New System.Drawing.Size(20, 15)
        Me.tbFilter.Multiline = False
        Me.tbFilter.Name = "tbFilter"
        Me.tbFilter.PreProcessMessages = False
        Me.tbFilter.Prompt = "Filter"
        Me.tbFilter.ReadOnly = False
        Me.tbFilter.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.Default
        Me.tbFilter.SelectionLength = 0
        Me.tbFilter.SelectionStart = 0
        Me.tbFilter.Size = New System.Drawing.Size(181, 24)
        Me.tbFilter.TabIndex = 20
        Me.tbFilter.TabStop = True
        Me.tbFilter.WrapText = True
        '
        'bPasteProperties
        '
        Me.bPasteProperties.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bPasteProperties.Enabled = False
        Me.bPasteProperties.Image = My.Resources.Resources.Icon_PasteClip
        Me.bPasteProperties.Location = New System.Drawing.Point(61, 271)
        Me.bPasteProperties.Name = "bPasteProperties"
        Me.bPasteProperties.Size = New System.Drawing.Size(24, 23)
        Me.bPasteProperties.TabIndex = 18
        Me.bPasteProperties.UseVisualStyleBackColor = True
        '
        'bCopyProperties
        '
        Me.bCopyProperties.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bCopyProperties.Image = My.Resources.Resources.Icon_CopyClip
        Me.bCopyProperties.Location = New System.Drawing.Point(36, 271)
        Me.bCopyProperties.Name = "bCopyProperties"
        Me.bCopyProperties.Size = New System.Drawing.Size(24, 23)
        Me.bCopyProperties.TabIndex = 19
        Me.bCopyProperties.UseVisualStyleBackColor = True
        '
        'lbLayers
        '
        Me.lbLayers.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbLayers.DataSource = Nothing
        Me.lbLayers.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lbLayers.Filter = Nothing
        Me.lbLayers.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.lbLayers.FormattingEnabled = True
        Me.lbLayers.IgnoreDataSourceChanged = False
        Me.lbLayers.IntegralHeight = False
        Me.lbLayers.ItemHeight = 18
        Me.lbLayers.Location = New System.Drawing.Point(6, 13)
        Me.lbLayers.Name = "lbLayers"
        Me.lbLayers.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbLayers.Size = New System.Drawing.Size(251, 226)
        Me.lbLayers.TabIndex = 10
        '
        'propertyEditor
        '
        Me.propertyEditor.AutoScroll = True
        Me.propertyEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.propertyEditor.Location = New System.Drawing.Point(0, 0)
        Me.propertyEditor.Name = "propertyEditor"
        Me.propertyEditor.Size = New System.Drawing.Size(260, 429)
        Me.propertyEditor.SuppressBindingUpdate = False
        Me.propertyEditor.SuppressItemChangeEvents = False
        Me.propertyEditor.TabIndex = 17
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(81, 13)
        Me.Label1.TabIndex = 21
        Me.Label1.Text = "Override Layers"
        '
        'StatusProvider1
        '
        Me.StatusProvider1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.StatusProvider1.BlinkingInterval = 500
        Me.StatusProvider1.Location = New System.Drawing.Point(5, 760)
        Me.StatusProvider1.MaximumSize = New System.Drawing.Size(16, 16)
        Me.StatusProvider1.MinimumSize = New System.Drawing.Size(16, 16)
        Me.StatusProvider1.Name = "StatusProvider1"
        Me.StatusProvider1.Size = New System.Drawing.Size(16, 16)
        Me.StatusProvider1.SuppressSound = False
        Me.StatusProvider1.TabIndex = 22
        '
        'LayerOverrideControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.StatusProvider1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "LayerOverrideControl"
        Me.Size = New System.Drawing.Size(270, 781)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents bRevert As MainClassLibrary.Button
    Friend WithEvents chkbInvert As System.Windows.Forms.CheckBox
    Friend WithEvents tbFilter As MainClassLibrary.TeboSearch
    Friend WithEvents bPasteProperties As MainClassLibrary.Button
    Friend WithEvents bCopyProperties As MainClassLibrary.Button
    Friend WithEvents lbLayers As TormeVex.LayerOverrideControl.ListBox
    Friend WithEvents propertyEditor As MainClassLibrary.PropertyEditor.Container
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents StatusProvider1 As MainClassLibrary.StatusProvider

End Class
