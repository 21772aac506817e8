<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BlockDictionaryEditor
    Inherits EditorBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            If disposing AndAlso thumbnailer IsNot Nothing Then
                thumbnailer.Dispose()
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BlockDictionaryEditor))
        Me.propertyEditor = New MainClassLibrary.PropertyEditor.Container()
        Me.lblActiveBlockDefinition = New System.Windows.Forms.Label()
        Me.bDelete = New MainClassLibrary.Button()
        Me.bNewBlockDefinition = New MainClassLibrary.Button()
        Me.bAssignBlockDefinition = New MainClassLibrary.Button()
        Me.lbBlockDefinitions = New MainClassLibrary.ListBoxBinding()
        Me.pnlThumbnail = New System.Windows.Forms.PictureBox()
        Me.chkbInvert = New System.Windows.Forms.CheckBox()
        Me.tbFilter = New MainClassLibrary.TeboSearch()
        Me.mainPanel.SuspendLayout()
        CType(Me.pnlThumbnail, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Size = New System.Drawing.Size(157, 16)
        Me.lblTitle.Text = "BlockDefinition Editor"
        '
        'mainPanel
        '
        Me.mainPanel.Controls.Add(Me.chkbInvert)
        Me.mainPanel.Controls.Add(Me.tbFilter)
        Me.mainPanel.Controls.Add(Me.pnlThumbnail)
        Me.mainPanel.Controls.Add(Me.lblActiveBlockDefinition)
        Me.mainPanel.Controls.Add(Me.bDelete)
        Me.mainPanel.Controls.Add(Me.bNewBlockDefinition)
        Me.mainPanel.Controls.Add(Me.bAssignBlockDefinition)
        Me.mainPanel.Controls.Add(Me.lbBlockDefinitions)
        Me.mainPanel.Controls.Add(Me.propertyEditor)
        Me.mainPanel.Size = New System.Drawing.Size(270, 527)
        '
        'propertyEditor
        '
        Me.propertyEditor.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.propertyEditor.AutoScroll = True
        Me.propertyEditor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.propertyEditor.Location = New System.Drawing.Point(3, 206)
        Me.propertyEditor.Name = "propertyEditor"
        Me.propertyEditor.Size = New System.Drawing.Size(262, 131)
        Me.propertyEditor.SuppressBindingUpdate = False
        Me.propertyEditor.SuppressItemChangeEvents = False
        Me.propertyEditor.TabIndex = 17
        '
        'lblActiveBlockDefinition
        '
        Me.lblActiveBlockDefinition.AutoSize = True
        Me.lblActiveBlockDefinition.Location = New System.Drawing.Point(0, 7)
        Me.lblActiveBlockDefinition.Name = "lblActiveBlockDefinition"
        Me.lblActiveBlockDefinition.Size = New System.Drawing.Size(90, 13)
        Me.lblActiveBlockDefinition.TabIndex = 23
        Me.lblActiveBlockDefinition.Text = "Block definitions: "
        '
        'bDelete
        '
        Me.bDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bDelete.Image = CType(resources.GetObject("bDelete.Image"), System.Drawing.Image)
        Me.bDelete.Location = New System.Drawing.Point(39, 177)
        Me.bDelete.Name = "bDelete"
        Me.bDelete.Size = New System.Drawing.Size(30, 23)
        Me.bDelete.TabIndex = 22
        Me.bDelete.UseVisualStyleBackColor = True
        '
        'bNewBlockDefinition
        '
        Me.bNewBlockDefinition.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bNewBlockDefinition.Image = My.Resources.Resources.Icon16_New
        Me.bNewBlockDefinition.Location = New System.Drawing.Point(3, 177)
        Me.bNewBlockDefinition.Name = "bNewBlockDefinition"
        Me.bNewBlockDefinition.Size = New System.Drawing.Size(30, 23)
        Me.bNewBlockDefinition.TabIndex = 21
        Me.bNewBlockDefinition.UseVisualStyleBackColor = True
        '
        'bAssignBlockDefinition
        '
        Me.bAssignBlockDefinition.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bAssignBlockDefinition.Image = CType(resources.GetObject("bAssignBlockDefinition.Image"), System.Drawing.Image)
        Me.bAssignBlockDefinition.Location = New System.Drawing.Point(235, 177)
        Me.bAssignBlockDefinition.Name = "bAssignBlockDefinition"
        Me.bAssignBlockDefinition.Size = New System.Drawing.Size(30, 23)
        Me.bAssignBlockDefinition.TabIndex = 20
        Me.bAssignBlockDefinition.UseVisualStyleBackColor = True
        '
        'lbBlockDefinitions
        '
        Me.lbBlockDefinitions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbBlockDefinitions.DataSource = Nothing
        Me.lbBlockDefinitions.DisplayMember = "Name"
        Me.lbBlockDefinitions.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lbBlockDefinitions.Filter = Nothing
        Me.lbBlockDefinitions.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.lbBlockDefinitions.FormattingEnabled = True
        Me.lbBlockDefinitions.IgnoreDataSourceChanged = False
        Me.lbBlockDefinitions.IntegralHeight = False
        Me.lbBlockDefinitions.ItemHeight = 18
        Me.lbBlockDefinitions.Location = New System.Drawing.Point(3, 23)
        Me.lbBlockDefinitions.Name = "lbBlockDefinitions"
        Me.lbBlockDefinitions.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbBlockDefinitions.Size = New System.Drawing.Size(262, 118)
        Me.lbBlockDefinitions.TabIndex = 18
        '
        'pnlThumbnail
        '
        Me.pnlThumbnail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlThumbnail.Location = New System.Drawing.Point(2, 343)
        Me.pnlThumbnail.Name = "pnlThumbnail"
        Me.pnlThumbnail.Size = New System.Drawing.Size(263, 179)
        Me.pnlThumbnail.TabIndex = 24
        Me.pnlThumbnail.TabStop = False
        '
        'chkbInvert
        '
        Me.chkbInvert.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkbInvert.AutoSize = True
        Me.chkbInvert.Location = New System.Drawing.Point(207, 149)
        Me.chkbInvert.Name = "chkbInvert"
        Me.chkbInvert.Size = New System.Drawing.Size(53, 17)
        Me.chkbInvert.TabIndex = 26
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
        Me.tbFilter.Location = New System.Drawing.Point(3, 147)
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
        Me.tbFilter.TabIndex = 25
        Me.tbFilter.TabStop = True
        Me.tbFilter.WrapText = True
        '
        'BlockDictionaryEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "BlockDictionaryEditor"
        Me.mainPanel.ResumeLayout(False)
        Me.mainPanel.PerformLayout()
        CType(Me.pnlThumbnail, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents propertyEditor As MainClassLibrary.PropertyEditor.Container
    Friend WithEvents lblActiveBlockDefinition As System.Windows.Forms.Label
    Friend WithEvents bDelete As MainClassLibrary.Button
    Friend WithEvents bNewBlockDefinition As MainClassLibrary.Button
    Friend WithEvents bAssignBlockDefinition As MainClassLibrary.Button
    Friend WithEvents lbBlockDefinitions As MainClassLibrary.ListBoxBinding
    Friend WithEvents pnlThumbnail As System.Windows.Forms.PictureBox
    Friend WithEvents chkbInvert As System.Windows.Forms.CheckBox
    Friend WithEvents tbFilter As MainClassLibrary.TeboSearch
End Class
