<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TextStyleEditor
    Inherits TormeVex.EditorBase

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TextStyleEditor))
        Me.propertyEditor = New MainClassLibrary.PropertyEditor.Container()
        Me.bSetCurrent = New MainClassLibrary.Button()
        Me.lblActiveTextStyle = New System.Windows.Forms.Label()
        Me.bDelete = New MainClassLibrary.Button()
        Me.bNewTextStyle = New MainClassLibrary.Button()
        Me.bAssignTextStyle = New MainClassLibrary.Button()
        Me.lbTextStyles = New MainClassLibrary.ListBoxBinding()
        Me.bPasteProperties = New MainClassLibrary.Button()
        Me.bCopyProperties = New MainClassLibrary.Button()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.mainPanel.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Size = New System.Drawing.Size(118, 16)
        Me.lblTitle.Text = "TextStyle Editor"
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
        Me.propertyEditor.Size = New System.Drawing.Size(266, 244)
        Me.propertyEditor.SuppressBindingUpdate = False
        Me.propertyEditor.SuppressItemChangeEvents = False
        Me.propertyEditor.TabIndex = 17
        '
        'bSetCurrent
        '
        Me.bSetCurrent.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bSetCurrent.Image = CType(resources.GetObject("bSetCurrent.Image"), System.Drawing.Image)
        Me.bSetCurrent.Location = New System.Drawing.Point(197, 240)
        Me.bSetCurrent.Name = "bSetCurrent"
        Me.bSetCurrent.Size = New System.Drawing.Size(30, 23)
        Me.bSetCurrent.TabIndex = 24
        Me.bSetCurrent.UseVisualStyleBackColor = True
        '
        'lblActiveTextStyle
        '
        Me.lblActiveTextStyle.AutoSize = True
        Me.lblActiveTextStyle.Location = New System.Drawing.Point(4, 2)
        Me.lblActiveTextStyle.Name = "lblActiveTextStyle"
        Me.lblActiveTextStyle.Size = New System.Drawing.Size(87, 13)
        Me.lblActiveTextStyle.TabIndex = 23
        Me.lblActiveTextStyle.Text = "Active text style: "
        '
        'bDelete
        '
        Me.bDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bDelete.Image = CType(resources.GetObject("bDelete.Image"), System.Drawing.Image)
        Me.bDelete.Location = New System.Drawing.Point(40, 240)
        Me.bDelete.Name = "bDelete"
        Me.bDelete.Size = New System.Drawing.Size(30, 23)
        Me.bDelete.TabIndex = 22
        Me.bDelete.UseVisualStyleBackColor = True
        '
        'bNewTextStyle
        '
        Me.bNewTextStyle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bNewTextStyle.Image = CType(resources.GetObject("bNewTextStyle.Image"), System.Drawing.Image)
        Me.bNewTextStyle.Location = New System.Drawing.Point(4, 240)
        Me.bNewTextStyle.Name = "bNewTextStyle"
        Me.bNewTextStyle.Size = New System.Drawing.Size(30, 23)
        Me.bNewTextStyle.TabIndex = 21
        Me.bNewTextStyle.UseVisualStyleBackColor = True
        '
        'bAssignTextStyle
        '
        Me.bAssignTextStyle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bAssignTextStyle.Image = CType(resources.GetObject("bAssignTextStyle.Image"), System.Drawing.Image)
        Me.bAssignTextStyle.Location = New System.Drawing.Point(233, 240)
        Me.bAssignTextStyle.Name = "bAssignTextStyle"
        Me.bAssignTextStyle.Size = New System.Drawing.Size(30, 23)
        Me.bAssignTextStyle.TabIndex = 20
        Me.bAssignTextStyle.UseVisualStyleBackColor = True
        '
        'lbTextStyles
        '
        Me.lbTextStyles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbTextStyles.DataSource = Nothing
        Me.lbTextStyles.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        Me.lbTextStyles.Filter = Nothing
        Me.lbTextStyles.FormattingEnabled = True
        Me.lbTextStyles.IgnoreDataSourceChanged = False
        Me.lbTextStyles.IntegralHeight = False
        Me.lbTextStyles.ItemHeight = 18
        Me.lbTextStyles.Location = New System.Drawing.Point(4, 18)
        Me.lbTextStyles.Name = "lbTextStyles"
        Me.lbTextStyles.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbTextStyles.Size = New System.Drawing.Size(259, 216)
        Me.lbTextStyles.TabIndex = 18
        '
        'bPasteProperties
        '
        Me.bPasteProperties.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.bPasteProperties.Enabled = False
        Me.bPasteProperties.Image = My.Resources.Icon_PasteClip
        Me.bPasteProperties.Location = New System.Drawing.Point(136, 240)
        Me.bPasteProperties.Name = "bPasteProperties"
        Me.bPasteProperties.Size = New System.Drawing.Size(30, 23)
        Me.bPasteProperties.TabIndex = 25
        Me.ToolTip1.SetToolTip(Me.bPasteProperties, "Click to paste properties to selected layer(s).")
        Me.bPasteProperties.UseVisualStyleBackColor = True
        '
        'bCopyProperties
        '
        Me.bCopyProperties.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.bCopyProperties.Image = My.Resources.Icon_CopyClip
        Me.bCopyProperties.Location = New System.Drawing.Point(105, 240)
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
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblActiveTextStyle)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bPasteProperties)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbTextStyles)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bCopyProperties)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bAssignTextStyle)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bSetCurrent)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bNewTextStyle)
        Me.SplitContainer1.Panel1.Controls.Add(Me.bDelete)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.propertyEditor)
        Me.SplitContainer1.Size = New System.Drawing.Size(270, 522)
        Me.SplitContainer1.SplitterDistance = 270
        Me.SplitContainer1.TabIndex = 27
        '
        'TextStyleEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "TextStyleEditor"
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
    Friend WithEvents lblActiveTextStyle As System.Windows.Forms.Label
    Friend WithEvents bDelete As MainClassLibrary.Button
    Friend WithEvents bNewTextStyle As MainClassLibrary.Button
    Friend WithEvents bAssignTextStyle As MainClassLibrary.Button
    Friend WithEvents lbTextStyles As MainClassLibrary.ListBoxBinding
    Friend WithEvents bPasteProperties As MainClassLibrary.Button
    Friend WithEvents bCopyProperties As MainClassLibrary.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer

End Class
