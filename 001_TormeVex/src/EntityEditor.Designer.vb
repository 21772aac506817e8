<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EntityEditor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EntityEditor))
        Me.pnlClassSpecific = New System.Windows.Forms.Panel()
        Me.cobSelectedEntityTypes = New System.Windows.Forms.ComboBox()
        Me.bFilter = New System.Windows.Forms.Button()
        Me.mainPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Size = New System.Drawing.Size(91, 16)
        Me.lblTitle.Text = "Entity Editor"
        '
        'mainPanel
        '
        Me.mainPanel.Controls.Add(Me.bFilter)
        Me.mainPanel.Controls.Add(Me.pnlClassSpecific)
        Me.mainPanel.Controls.Add(Me.cobSelectedEntityTypes)
        Me.mainPanel.Size = New System.Drawing.Size(270, 522)
        '
        'pnlClassSpecific
        '
        Me.pnlClassSpecific.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlClassSpecific.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlClassSpecific.Location = New System.Drawing.Point(7, 30)
        Me.pnlClassSpecific.Name = "pnlClassSpecific"
        Me.pnlClassSpecific.Size = New System.Drawing.Size(258, 487)
        Me.pnlClassSpecific.TabIndex = 4
        '
        'cobSelectedEntityTypes
        '
        Me.cobSelectedEntityTypes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cobSelectedEntityTypes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobSelectedEntityTypes.FormattingEnabled = True
        Me.cobSelectedEntityTypes.Location = New System.Drawing.Point(7, 3)
        Me.cobSelectedEntityTypes.Name = "cobSelectedEntities"
        Me.cobSelectedEntityTypes.Size = New System.Drawing.Size(227, 21)
        Me.cobSelectedEntityTypes.TabIndex = 0
        '
        'bFilter
        '
        Me.bFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bFilter.Image = CType(resources.GetObject("bIsolate.Image"), System.Drawing.Image)
        Me.bFilter.Location = New System.Drawing.Point(240, 3)
        Me.bFilter.Name = "bIsolate"
        Me.bFilter.Size = New System.Drawing.Size(26, 23)
        Me.bFilter.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.bFilter, "Click to isolate selected entities, or Shift+click to isolate all entities but th" & _
        "e ones currently selected.")
        Me.bFilter.UseVisualStyleBackColor = True
        '
        'EntityEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "EntityEditor"
        Me.mainPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlClassSpecific As System.Windows.Forms.Panel
    Friend WithEvents cobSelectedEntityTypes As System.Windows.Forms.ComboBox
    Friend WithEvents bFilter As System.Windows.Forms.Button

End Class
