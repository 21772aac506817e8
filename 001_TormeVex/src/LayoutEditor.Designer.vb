<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LayoutEditor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LayoutEditor))
        Me.propertyEditor = New MainClassLibrary.PropertyEditor.Container()
        Me.bSetCurrent = New MainClassLibrary.Button()
        Me.lblActiveLayout = New System.Windows.Forms.Label()
        Me.bDelete = New MainClassLibrary.Button()
        Me.lbLayouts = New MainClassLibrary.ListBoxBinding()
        Me.bPasteProperties = New MainClassLibrary.Button()
        Me.bCopyProperties = New MainClassLibrary.Button()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.bNewLayout = New MainClassLibrary.Button()
        Me.mainPanel.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Size = New System.Drawing.Size(99, 16)
        Me.lblTitle.Text = "Layout Editor"
        '
        'mainPanel
        '
        Me.mainPanel.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.mainPanel.Controls.Add(Me.SplitContainer1)
        Me.mainPanel.Size = New System.Drawing.Size(270, 522)
        '
        'propertyEditor
        '
        Me.propertyEditor.AutoScroll = True
        Me.propertyEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.propertyEditor.Location = New System.Drawing.Point(0, 0)
        Me.propertyEditor.Name = "propertyEditor"
        Me.propertyEditor.Size = New System.Drawing.Size(266, 284)
        Me.propertyEditor.SuppressBindingUpdate = False
        Me.propertyEditor.SuppressItemChangeEvents = False
        Me.propertyEditor.TabIndex = 17
        '
        'bSetCurrent
        '
        Me.bSetCurrent.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bSetCurrent.Image = CType(resources.GetObject("bSetCurrent.Image"), System.Drawing.Image)
        Me.bSetCurrent.Location = New System.Drawing.Point(197, 200)
        Me.bSetCurrent.Name = "bSetCurrent"
        Me.bSetCurrent.Size = New System.Drawing.Size(30, 23)
        Me.bSetCurrent.TabIndex = 24
        Me.bSetCurrent.UseVisualStyleBackColor = True
        '
        'lblActiveLayout
        '
        Me.lblActiveLayout.AutoSize = True
        Me.lblActiveLayout.Location = New System.Drawing.Point(4, 2)
        Me.lblActiveLayout.Name = "lblActiveLayout"
        Me.lblActiveLayout.Size = New System.Drawing.Size(74, 13)
        Me.lblActiveLayout.TabIndex = 23
        Me.lblActiveLayout.Text = "Active layout: "
        '
        'bDelete
        '
        Me.bDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bDelete.Image = CType(resources.GetObject("bDelete.Image"), System.Drawing.Image)
        Me.bDelete.Location = New System.Drawing.Point(40, 200)
        Me.bDelete.Name = "bDelete"
        Me.bDelete.Size = New System.Drawing.Size(30, 23)
        Me.bDelete.TabIndex = 22
        Me.bDelete.UseVisualStyleBackColor = True
        '
        'lbLayouts
        '
        Me.lbLayouts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbLayouts.DataSource = Nothing
        Me.lbLayouts.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        Me.lbLayouts.Filter = Nothing
        Me.lbLayouts.FormattingEnabled = True
        Me.lbLayouts.IgnoreDataSourceChanged = False
        Me.lbLayouts.IntegralHeight = False
        Me.lbLayouts.ItemHeight = 18
        Me.lbLayouts.Location = New System.Drawing.Point(4, 18)
        Me.lbLayouts.Name = "lbLayouts"
        Me.lbLayouts.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbLayouts.Size = New System.Drawing.Size(259, 176)
        Me.lbLayouts.TabIndex = 18
        '
        'bPasteProperties
        '
        Me.bPasteProperties.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.bPasteProperties.Enabled = False
        Me.bPasteProperties.Image = Global.TormeVex.My.Resources.Resources.Icon_PasteClip
        Me.bPasteProperties.Location = New System.Drawing.Point(136, 200)
        Me.bPasteProperties.Name = "bPasteProperties"
        Me.bPasteProperties.Size = New System.Drawing.Size(30, 23)
        Me.bPasteProperties.TabIndex = 25
        Me.ToolTip1.SetToolTip(Me.bPasteProperties, "Click to paste properties to selected layer(s).")
        Me.bPasteProperties.UseVisualStyleBackColor = True
        '
        'bCopyProperties
        '
        Me.bCopyProperties.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.bCopyProperties.Image = Global.TormeVex.My.Resources.Resources.Icon_CopyClip
        Me.bCopyProperties.Location = New System.Drawing.Point(105, 200)
        Me.bCopyProperties.Name = "bCopyProperties"
        Me.bCopyProperties.Size = New System.Drawing.Size(30, 23)
        Me.bCopyProperties.TabIndex = 26
        Me.ToolTip1.SetToolTip(Me.bCopyProperties, "Click to copy the properties of the selected layer.")
        Me.bCopyProperties.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblActiveLayout)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bPasteProperties)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbLayouts)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bCopyProperties)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bSetCurrent)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bNewLayout)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bDelete)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.propertyEditor)
        Me.SplitContainer1.Size = New System.Drawing.Size(270, 522)
        Me.SplitContainer1.SplitterDistance = 230
        Me.SplitContainer1.TabIndex = 27
        '
        'bNewLayout
        '
        Me.bNewLayout.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bNewLayout.Image = Global.TormeVex.My.Resources.Resources.Icon16_New
        Me.bNewLayout.Location = New System.Drawing.Point(4, 200)
        Me.bNewLayout.Name = "bNewLayout"
        Me.bNewLayout.Size = New System.Drawing.Size(30, 23)
        Me.bNewLayout.TabIndex = 21
        Me.bNewLayout.UseVisualStyleBackColor = True
        '
        'LayoutEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "LayoutEditor"
        Me.mainPanel.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents propertyEditor As MainClassLibrary.PropertyEditor.Container
    Friend WithEvents bSetCurrent As MainClassLibrary.Button
    Friend WithEvents lblActiveLayout As System.Windows.Forms.Label
    Friend WithEvents bDelete As MainClassLibrary.Button
    Friend WithEvents lbLayouts As MainClassLibrary.ListBoxBinding
    Friend WithEvents bPasteProperties As MainClassLibrary.Button
    Friend WithEvents bCopyProperties As MainClassLibrary.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents bNewLayout As MainClassLibrary.Button
End Class
