<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MeshOptionsControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkbShowMeshDialog = New System.Windows.Forms.CheckBox()
        Me.chkbCreateFourNode = New System.Windows.Forms.CheckBox()
        Me.chkbRegularize = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tbNearness = New MainClassLibrary.NumericTextBox()
        Me.cobRefinement = New MainClassLibrary.ComboBoxEnum()
        Me.tbCoarseningFactor = New MainClassLibrary.NumericTextBox()
        Me.tbTargetSize = New MainClassLibrary.TextBoxWithUnits()
        Me.chkbOverlappingEdgeError = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 40)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(123, 13)
        Me.Label6.TabIndex = 21
        Me.Label6.Text = "Shape coarsening factor"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 9)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(66, 13)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Element size"
        '
        'chkbShowMeshDialog
        '
        Me.chkbShowMeshDialog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkbShowMeshDialog.AutoSize = True
        Me.chkbShowMeshDialog.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkbShowMeshDialog.Location = New System.Drawing.Point(112, 194)
        Me.chkbShowMeshDialog.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkbShowMeshDialog.Name = "chkbShowMeshDialog"
        Me.chkbShowMeshDialog.Size = New System.Drawing.Size(126, 17)
        Me.chkbShowMeshDialog.TabIndex = 6
        Me.chkbShowMeshDialog.Text = "Show meshing dialog"
        Me.chkbShowMeshDialog.UseVisualStyleBackColor = True
        '
        'chkbCreateFourNode
        '
        Me.chkbCreateFourNode.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkbCreateFourNode.AutoSize = True
        Me.chkbCreateFourNode.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkbCreateFourNode.Checked = True
        Me.chkbCreateFourNode.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbCreateFourNode.Location = New System.Drawing.Point(88, 167)
        Me.chkbCreateFourNode.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkbCreateFourNode.Name = "chkbCreateFourNode"
        Me.chkbCreateFourNode.Size = New System.Drawing.Size(150, 17)
        Me.chkbCreateFourNode.TabIndex = 5
        Me.chkbCreateFourNode.Text = "Create four-node elements"
        Me.chkbCreateFourNode.UseVisualStyleBackColor = True
        '
        'chkbRegularize
        '
        Me.chkbRegularize.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkbRegularize.AutoSize = True
        Me.chkbRegularize.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkbRegularize.Checked = True
        Me.chkbRegularize.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbRegularize.Location = New System.Drawing.Point(162, 140)
        Me.chkbRegularize.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkbRegularize.Name = "chkbRegularize"
        Me.chkbRegularize.Size = New System.Drawing.Size(76, 17)
        Me.chkbRegularize.TabIndex = 4
        Me.chkbRegularize.Text = "Regularize"
        Me.chkbRegularize.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 71)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(61, 13)
        Me.Label1.TabIndex = 27
        Me.Label1.Text = "Refinement"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 103)
        Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(82, 13)
        Me.Label4.TabIndex = 29
        Me.Label4.Text = "Nearness factor"
        '
        'tbNearness
        '
        Me.tbNearness.AcceptsTab = False
        Me.tbNearness.AllowBlank = True
        Me.tbNearness.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbNearness.AutoSetRenderingHint = True
        Me.tbNearness.AutoSizeWidth = 0!
        Me.tbNearness.BackColor = System.Drawing.Color.White
        Me.tbNearness.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tbNearness.ButtonImage = Nothing
        Me.tbNearness.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbNearness.CursorIndex = 0
        Me.tbNearness.ErrorBlinkRate = 250
        Me.tbNearness.ErrorBlinkStyle = System.Windows.Forms.ErrorBlinkStyle.BlinkIfDifferentError
        Me.tbNearness.ExclusiveMax = False
        Me.tbNearness.ExclusiveMin = True
        Me.tbNearness.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.tbNearness.ForeColor = System.Drawing.Color.Black
        Me.tbNearness.Format = "auto"
        Me.tbNearness.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.tbNearness.HorizontalAlignment = MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.tbNearness.IsIntegralValue = False
        Me.tbNearness.LayoutMargin = 1
        Me.tbNearness.LineSpacingFactor = 0!
        Me.tbNearness.Location = New System.Drawing.Point(164, 98)
        Me.tbNearness.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tbNearness.Maximum = 0R
        Me.tbNearness.MaxLength = 0
        Me.tbNearness.Minimum = 0R
        Me.tbNearness.MinimumSize = New System.Drawing.Size(28, 21)
        Me.tbNearness.Multiline = False
        Me.tbNearness.Name = "tbNearness"
        Me.tbNearness.PreProcessMessages = False
        Me.tbNearness.Prompt = ""
        Me.tbNearness.ReadOnly = False
        Me.tbNearness.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.Default
        Me.tbNearness.SelectionLength = 0
        Me.tbNearness.SelectionStart = 0
        Me.tbNearness.Size = New System.Drawing.Size(74, 21)
        Me.tbNearness.TabIndex = 3
        Me.tbNearness.TabStop = True
        Me.tbNearness.Text = "1"
        Me.tbNearness.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        Me.tbNearness.WrapText = False
        '
        'cobRefinement
        '
        Me.cobRefinement.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cobRefinement.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobRefinement.FormattingEnabled = True
        Me.cobRefinement.Location = New System.Drawing.Point(94, 67)
        Me.cobRefinement.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.cobRefinement.Name = "cobRefinement"
        Me.cobRefinement.SelectedEnumValue = Nothing
        Me.cobRefinement.Size = New System.Drawing.Size(144, 21)
        Me.cobRefinement.TabIndex = 2
        '
        'tbCoarseningFactor
        '
        Me.tbCoarseningFactor.AcceptsTab = False
        Me.tbCoarseningFactor.AllowBlank = True
        Me.tbCoarseningFactor.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbCoarseningFactor.AutoSetRenderingHint = True
        Me.tbCoarseningFactor.AutoSizeWidth = 0!
        Me.tbCoarseningFactor.BackColor = System.Drawing.Color.White
        Me.tbCoarseningFactor.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tbCoarseningFactor.ButtonImage = Nothing
        Me.tbCoarseningFactor.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbCoarseningFactor.CursorIndex = 0
        Me.tbCoarseningFactor.ErrorBlinkRate = 250
        Me.tbCoarseningFactor.ErrorBlinkStyle = System.Windows.Forms.ErrorBlinkStyle.BlinkIfDifferentError
        Me.tbCoarseningFactor.ExclusiveMax = False
        Me.tbCoarseningFactor.ExclusiveMin = False
        Me.tbCoarseningFactor.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.tbCoarseningFactor.ForeColor = System.Drawing.Color.Black
        Me.tbCoarseningFactor.Format = "auto"
        Me.tbCoarseningFactor.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.tbCoarseningFactor.HorizontalAlignment = MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.tbCoarseningFactor.IsIntegralValue = False
        Me.tbCoarseningFactor.LayoutMargin = 1
        Me.tbCoarseningFactor.LineSpacingFactor = 0!
        Me.tbCoarseningFactor.Location = New System.Drawing.Point(164, 36)
        Me.tbCoarseningFactor.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tbCoarseningFactor.Maximum = 0.10000000000000001R
        Me.tbCoarseningFactor.MaxLength = 0
        Me.tbCoarseningFactor.Minimum = 0R
        Me.tbCoarseningFactor.MinimumSize = New System.Drawing.Size(28, 21)
        Me.tbCoarseningFactor.Multiline = False
        Me.tbCoarseningFactor.Name = "tbCoarseningFactor"
        Me.tbCoarseningFactor.PreProcessMessages = False
        Me.tbCoarseningFactor.Prompt = ""
        Me.tbCoarseningFactor.ReadOnly = False
        Me.tbCoarseningFactor.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.Default
        Me.tbCoarseningFactor.SelectionLength = 0
        Me.tbCoarseningFactor.SelectionStart = 0
        Me.tbCoarseningFactor.Size = New System.Drawing.Size(74, 21)
        Me.tbCoarseningFactor.TabIndex = 1
        Me.tbCoarseningFactor.TabStop = True
        Me.tbCoarseningFactor.Text = "0.01"
        Me.tbCoarseningFactor.UseRange = MainClassLibrary.UseRangeEnum.Both
        Me.tbCoarseningFactor.WrapText = False
        '
        'tbTargetSize
        '
        Me.tbTargetSize.AcceptsTab = False
        Me.tbTargetSize.AllowBlank = True
        Me.tbTargetSize.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbTargetSize.AutoSetRenderingHint = True
        Me.tbTargetSize.AutoSizeWidth = 0!
        Me.tbTargetSize.BackColor = System.Drawing.Color.White
        Me.tbTargetSize.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tbTargetSize.ButtonImage = Nothing
        Me.tbTargetSize.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbTargetSize.CursorIndex = 0
        Me.tbTargetSize.DefaultUnits = Nothing
        Me.tbTargetSize.DefaultUnitsString = ""
        Me.tbTargetSize.ErrorBlinkRate = 250
        Me.tbTargetSize.ErrorBlinkStyle = System.Windows.Forms.ErrorBlinkStyle.BlinkIfDifferentError
        Me.tbTargetSize.ExclusiveMax = False
        Me.tbTargetSize.ExclusiveMin = True
        Me.tbTargetSize.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.tbTargetSize.ForeColor = System.Drawing.Color.Black
        Me.tbTargetSize.Format = "auto"
        Me.tbTargetSize.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.tbTargetSize.HorizontalAlignment = MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.tbTargetSize.IsIntegralValue = False
        Me.tbTargetSize.LayoutMargin = 1
        Me.tbTargetSize.LineSpacingFactor = 0!
        Me.tbTargetSize.Location = New System.Drawing.Point(164, 5)
        Me.tbTargetSize.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.tbTargetSize.Maximum = 0R
        Me.tbTargetSize.MaxLength = 0
        Me.tbTargetSize.Minimum = 0R
        Me.tbTargetSize.MinimumSize = New System.Drawing.Size(28, 21)
        Me.tbTargetSize.Multiline = False
        Me.tbTargetSize.Name = "tbTargetSize"
        Me.tbTargetSize.PreProcessMessages = False
        Me.tbTargetSize.Prompt = ""
        Me.tbTargetSize.ReadOnly = False
        Me.tbTargetSize.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.Default
        Me.tbTargetSize.SelectionLength = 0
        Me.tbTargetSize.SelectionStart = 0
        Me.tbTargetSize.Size = New System.Drawing.Size(74, 21)
        Me.tbTargetSize.TabIndex = 0
        Me.tbTargetSize.TabStop = True
        Me.tbTargetSize.Text = "2"
        Me.tbTargetSize.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        Me.tbTargetSize.WrapText = False
        '
        'chkbOverlappingEdgeError
        '
        Me.chkbOverlappingEdgeError.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkbOverlappingEdgeError.AutoSize = True
        Me.chkbOverlappingEdgeError.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkbOverlappingEdgeError.Location = New System.Drawing.Point(54, 221)
        Me.chkbOverlappingEdgeError.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.chkbOverlappingEdgeError.Name = "chkbOverlappingEdgeError"
        Me.chkbOverlappingEdgeError.Size = New System.Drawing.Size(184, 17)
        Me.chkbOverlappingEdgeError.TabIndex = 30
        Me.chkbOverlappingEdgeError.Text = "Treat overlapping edges as errors"
        Me.chkbOverlappingEdgeError.UseVisualStyleBackColor = True
        '
        'MeshOptionsControl
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.Controls.Add(Me.chkbOverlappingEdgeError)
        Me.Controls.Add(Me.tbNearness)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cobRefinement)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.chkbRegularize)
        Me.Controls.Add(Me.chkbCreateFourNode)
        Me.Controls.Add(Me.chkbShowMeshDialog)
        Me.Controls.Add(Me.tbCoarseningFactor)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.tbTargetSize)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Name = "MeshOptionsControl"
        Me.Size = New System.Drawing.Size(242, 243)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents tbCoarseningFactor As MainClassLibrary.NumericTextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents tbTargetSize As MainClassLibrary.TextBoxWithUnits
    Public WithEvents chkbShowMeshDialog As System.Windows.Forms.CheckBox
    Public WithEvents chkbCreateFourNode As System.Windows.Forms.CheckBox
    Public WithEvents chkbRegularize As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents cobRefinement As MainClassLibrary.ComboBoxEnum
    Public WithEvents tbNearness As MainClassLibrary.NumericTextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents chkbOverlappingEdgeError As System.Windows.Forms.CheckBox
End Class
