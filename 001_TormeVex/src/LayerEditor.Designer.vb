<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LayerEditor
    Inherits EditorBase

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LayerEditor))
        Me.lblActiveLayer = New System.Windows.Forms.Label()
        Me.lbLayers = New TormeVex.LayerEditor.ListBox()
        Me.propertyEditor = New MainClassLibrary.PropertyEditor.Container()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.bCaps = New MainClassLibrary.Button()
        Me.bMerge = New MainClassLibrary.Button()
        Me.chkbInvert = New System.Windows.Forms.CheckBox()
        Me.tbFilter = New MainClassLibrary.TeboSearch()
        Me.bPasteProperties = New MainClassLibrary.Button()
        Me.bCopyProperties = New MainClassLibrary.Button()
        Me.lblSelectedCount = New System.Windows.Forms.Label()
        Me.bAssignLayer = New MainClassLibrary.Button()
        Me.bDelete = New MainClassLibrary.Button()
        Me.bSetCurrent = New MainClassLibrary.Button()
        Me.bNewLayer = New MainClassLibrary.Button()
        Me.chkbNestedLayers = New System.Windows.Forms.CheckBox()
        Me.mainPanel.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Size = New System.Drawing.Size(92, 16)
        Me.lblTitle.Text = "Layer Editor"
        '
        'mainPanel
        '
        Me.mainPanel.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.mainPanel.Controls.Add(Me.SplitContainer1)
        Me.mainPanel.Size = New System.Drawing.Size(270, 531)
        '
        'lblActiveLayer
        '
        Me.lblActiveLayer.AutoSize = True
        Me.lblActiveLayer.Location = New System.Drawing.Point(3, 3)
        Me.lblActiveLayer.Name = "lblActiveLayer"
        Me.lblActiveLayer.Size = New System.Drawing.Size(72, 13)
        Me.lblActiveLayer.TabIndex = 11
        Me.lblActiveLayer.Text = "Active Layer: "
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
        Me.lbLayers.Location = New System.Drawing.Point(6, 19)
        Me.lbLayers.Name = "lbLayers"
        Me.lbLayers.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbLayers.Size = New System.Drawing.Size(257, 161)
        Me.lbLayers.TabIndex = 10
        '
        'propertyEditor
        '
        Me.propertyEditor.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.propertyEditor.AutoScroll = True
        Me.propertyEditor.Location = New System.Drawing.Point(0, 0)
        Me.propertyEditor.Name = "propertyEditor"
        Me.propertyEditor.Size = New System.Drawing.Size(266, 261)
        Me.propertyEditor.SuppressBindingUpdate = False
        Me.propertyEditor.SuppressItemChangeEvents = False
        Me.propertyEditor.TabIndex = 17
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.chkbNestedLayers)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bCaps)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bMerge)
        Me.SplitContainer1.Panel1.Controls.Add(Me.chkbInvert)
        Me.SplitContainer1.Panel1.Controls.Add(Me.tbFilter)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bPasteProperties)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bCopyProperties)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblSelectedCount)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblActiveLayer)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bAssignLayer)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bDelete)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bSetCurrent)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bNewLayer)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbLayers)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.propertyEditor)
        Me.SplitContainer1.Size = New System.Drawing.Size(270, 531)
        Me.SplitContainer1.SplitterDistance = 262
        Me.SplitContainer1.TabIndex = 18
        '
        'bCaps
        '
        Me.bCaps.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bCaps.Image = My.Resources.Resources.Icon_aA
        Me.bCaps.Location = New System.Drawing.Point(182, 232)
        Me.bCaps.Name = "bCaps"
        Me.bCaps.Size = New System.Drawing.Size(24, 23)
        Me.bCaps.TabIndex = 23
        Me.ToolTip1.SetToolTip(Me.bCaps, "Click to covert selected layer names to all-caps; Ctrl-click to convert to all lo" &
        "wer-case.")
        Me.bCaps.UseVisualStyleBackColor = True
        '
        'bMerge
        '
        Me.bMerge.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bMerge.Image = My.Resources.Resources.Icon_Merge
        Me.bMerge.Location = New System.Drawing.Point(34, 232)
        Me.bMerge.Name = "bMerge"
        Me.bMerge.Size = New System.Drawing.Size(24, 23)
        Me.bMerge.TabIndex = 22
        Me.ToolTip1.SetToolTip(Me.bMerge, "Click to move all entities on selected layers onto one layer.")
        Me.bMerge.UseVisualStyleBackColor = True
        '
        'chkbInvert
        '
        Me.chkbInvert.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkbInvert.AutoSize = True
        Me.chkbInvert.Location = New System.Drawing.Point(210, 208)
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
        Me.tbFilter.Location = New System.Drawing.Point(6, 206)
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
        Me.tbFilter.Size = New System.Drawing.Size(198, 24)
        Me.tbFilter.TabIndex = 20
        Me.tbFilter.TabStop = True
        Me.tbFilter.WrapText = True
        '
        'bPasteProperties
        '
        Me.bPasteProperties.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bPasteProperties.Enabled = False
        Me.bPasteProperties.Image = My.Resources.Resources.Icon_PasteClip
        Me.bPasteProperties.Location = New System.Drawing.Point(138, 232)
        Me.bPasteProperties.Name = "bPasteProperties"
        Me.bPasteProperties.Size = New System.Drawing.Size(24, 23)
        Me.bPasteProperties.TabIndex = 18
        Me.ToolTip1.SetToolTip(Me.bPasteProperties, "Click to paste properties to selected layer(s).")
        Me.bPasteProperties.UseVisualStyleBackColor = True
        '
        'bCopyProperties
        '
        Me.bCopyProperties.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bCopyProperties.Image = My.Resources.Resources.Icon_CopyClip
        Me.bCopyProperties.Location = New System.Drawing.Point(113, 232)
        Me.bCopyProperties.Name = "bCopyProperties"
        Me.bCopyProperties.Size = New System.Drawing.Size(24, 23)
        Me.bCopyProperties.TabIndex = 19
        Me.ToolTip1.SetToolTip(Me.bCopyProperties, "Click to copy the properties of the selected layer.")
        Me.bCopyProperties.UseVisualStyleBackColor = True
        '
        'lblSelectedCount
        '
        Me.lblSelectedCount.Location = New System.Drawing.Point(191, 3)
        Me.lblSelectedCount.Name = "lblSelectedCount"
        Me.lblSelectedCount.Size = New System.Drawing.Size(72, 13)
        Me.lblSelectedCount.TabIndex = 17
        Me.lblSelectedCount.Text = "(0) selected"
        Me.lblSelectedCount.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'bAssignLayer
        '
        Me.bAssignLayer.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bAssignLayer.Image = CType(resources.GetObject("bAssignLayer.Image"), System.Drawing.Image)
        Me.bAssignLayer.Location = New System.Drawing.Point(237, 232)
        Me.bAssignLayer.Name = "bAssignLayer"
        Me.bAssignLayer.Size = New System.Drawing.Size(24, 23)
        Me.bAssignLayer.TabIndex = 13
        Me.ToolTip1.SetToolTip(Me.bAssignLayer, "Click to assign the selected layer to some entities.")
        Me.bAssignLayer.UseVisualStyleBackColor = True
        '
        'bDelete
        '
        Me.bDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bDelete.Image = CType(resources.GetObject("bDelete.Image"), System.Drawing.Image)
        Me.bDelete.Location = New System.Drawing.Point(61, 232)
        Me.bDelete.Name = "bDelete"
        Me.bDelete.Size = New System.Drawing.Size(24, 23)
        Me.bDelete.TabIndex = 15
        Me.ToolTip1.SetToolTip(Me.bDelete, "Click to delete selected layer(s).")
        Me.bDelete.UseVisualStyleBackColor = True
        '
        'bSetCurrent
        '
        Me.bSetCurrent.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bSetCurrent.Image = CType(resources.GetObject("bSetCurrent.Image"), System.Drawing.Image)
        Me.bSetCurrent.Location = New System.Drawing.Point(212, 232)
        Me.bSetCurrent.Name = "bSetCurrent"
        Me.bSetCurrent.Size = New System.Drawing.Size(24, 23)
        Me.bSetCurrent.TabIndex = 16
        Me.ToolTip1.SetToolTip(Me.bSetCurrent, "Click to make selected layer current.")
        Me.bSetCurrent.UseVisualStyleBackColor = True
        '
        'bNewLayer
        '
        Me.bNewLayer.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bNewLayer.Image = CType(resources.GetObject("bNewLayer.Image"), System.Drawing.Image)
        Me.bNewLayer.Location = New System.Drawing.Point(6, 232)
        Me.bNewLayer.Name = "bNewLayer"
        Me.bNewLayer.Size = New System.Drawing.Size(24, 23)
        Me.bNewLayer.TabIndex = 14
        Me.ToolTip1.SetToolTip(Me.bNewLayer, "Click to create new layer.")
        Me.bNewLayer.UseVisualStyleBackColor = True
        '
        'chkbNestedLayers
        '
        Me.chkbNestedLayers.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkbNestedLayers.AutoSize = True
        Me.chkbNestedLayers.Location = New System.Drawing.Point(6, 183)
        Me.chkbNestedLayers.Name = "chkbNestedLayers"
        Me.chkbNestedLayers.Size = New System.Drawing.Size(156, 17)
        Me.chkbNestedLayers.TabIndex = 24
        Me.chkbNestedLayers.Text = "Select layer of nested entity"
        Me.ToolTip1.SetToolTip(Me.chkbNestedLayers, "If checked when an entity is selected, if the entity has nested entities (e.g. a b" &
        "lock), the layer of the nested entity and the main entity will be selected. ")
        Me.chkbNestedLayers.UseVisualStyleBackColor = True
        '
        'LayerEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "LayerEditor"
        Me.mainPanel.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblActiveLayer As Label
    Friend WithEvents lbLayers As ListBox
    Friend WithEvents bSetCurrent As MainClassLibrary.Button
    Friend WithEvents bDelete As MainClassLibrary.Button
    Friend WithEvents bNewLayer As MainClassLibrary.Button
    Friend WithEvents bAssignLayer As MainClassLibrary.Button
    Friend WithEvents propertyEditor As MainClassLibrary.PropertyEditor.Container
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents lblSelectedCount As Label
    Friend WithEvents bPasteProperties As MainClassLibrary.Button
    Friend WithEvents bCopyProperties As MainClassLibrary.Button
    Friend WithEvents tbFilter As MainClassLibrary.TeboSearch
    Friend WithEvents chkbInvert As CheckBox
    Friend WithEvents bMerge As MainClassLibrary.Button
    Friend WithEvents bCaps As MainClassLibrary.Button
    Friend WithEvents chkbNestedLayers As CheckBox
End Class
