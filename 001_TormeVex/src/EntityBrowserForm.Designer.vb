<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EntityBrowserForm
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EntityBrowserForm))
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lbSource = New System.Windows.Forms.ListBox()
        Me.lbEntities = New System.Windows.Forms.ListBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.tbPropVal = New MainClassLibrary.TeboSearch()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cobFilterType = New MainClassLibrary.ComboBoxEnum()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(4, 458)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(78, 20)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Entity List"
        '
        'lbSource
        '
        Me.lbSource.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbSource.FormattingEnabled = True
        Me.lbSource.IntegralHeight = False
        Me.lbSource.ItemHeight = 20
        Me.lbSource.Location = New System.Drawing.Point(9, 31)
        Me.lbSource.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.lbSource.Name = "lbSource"
        Me.lbSource.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbSource.Size = New System.Drawing.Size(300, 344)
        Me.lbSource.TabIndex = 5
        '
        'lbEntities
        '
        Me.lbEntities.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbEntities.FormattingEnabled = True
        Me.lbEntities.IntegralHeight = False
        Me.lbEntities.ItemHeight = 20
        Me.lbEntities.Location = New System.Drawing.Point(4, 483)
        Me.lbEntities.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.lbEntities.Name = "lbEntities"
        Me.lbEntities.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbEntities.Size = New System.Drawing.Size(300, 245)
        Me.lbEntities.TabIndex = 5
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(22, 18)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.cobFilterType)
        Me.SplitContainer1.Panel1.Controls.Add(Me.tbPropVal)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label4)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbEntities)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbSource)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label2)
        Me.SplitContainer1.Size = New System.Drawing.Size(771, 735)
        Me.SplitContainer1.SplitterDistance = 310
        Me.SplitContainer1.SplitterWidth = 6
        Me.SplitContainer1.TabIndex = 6
        '
        'tbPropVal
        '
        Me.tbPropVal.AcceptsTab = False
        Me.tbPropVal.AutoSetRenderingHint = True
        Me.tbPropVal.AutoSizeWidth = 0!
        Me.tbPropVal.BackColor = System.Drawing.Color.White
        Me.tbPropVal.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tbPropVal.ButtonImage = CType(resources.GetObject("tbPropVal.ButtonImage"), System.Drawing.Image)
        Me.tbPropVal.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbPropVal.CursorIndex = 0
        Me.tbPropVal.ForeColor = System.Drawing.Color.Black
        Me.tbPropVal.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.tbPropVal.HorizontalAlignment = MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.tbPropVal.LayoutMargin = 2
        Me.tbPropVal.LineSpacingFactor = 0!
        Me.tbPropVal.Location = New System.Drawing.Point(9, 422)
        Me.tbPropVal.MaxLength = 0
        Me.tbPropVal.MinimumSize = New System.Drawing.Size(20, 15)
        Me.tbPropVal.Multiline = False
        Me.tbPropVal.Name = "tbPropVal"
        Me.tbPropVal.PreProcessMessages = False
        Me.tbPropVal.Prompt = "Filter Value"
        Me.tbPropVal.ReadOnly = False
        Me.tbPropVal.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.Default
        Me.tbPropVal.SelectionLength = 0
        Me.tbPropVal.SelectionStart = 0
        Me.tbPropVal.Size = New System.Drawing.Size(295, 33)
        Me.tbPropVal.TabIndex = 8
        Me.tbPropVal.TabStop = True
        Me.tbPropVal.WrapText = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(4, 6)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(126, 20)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Entity Source(s):"
        '
        'cobFilterType
        '
        Me.cobFilterType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobFilterType.FormattingEnabled = True
        Me.cobFilterType.Location = New System.Drawing.Point(90, 383)
        Me.cobFilterType.Name = "cobFilterType"
        Me.cobFilterType.SelectedEnumValue = Nothing
        Me.cobFilterType.Size = New System.Drawing.Size(214, 28)
        Me.cobFilterType.TabIndex = 9
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 386)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(82, 20)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Filter type:"
        '
        'EntityBrowserForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(814, 772)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Name = "EntityBrowserForm"
        Me.Text = "Browse Entities"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lbSource As System.Windows.Forms.ListBox
    Friend WithEvents lbEntities As System.Windows.Forms.ListBox
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tbPropVal As MainClassLibrary.TeboSearch
    Friend WithEvents cobFilterType As MainClassLibrary.ComboBoxEnum
    Friend WithEvents Label1 As Label
End Class
