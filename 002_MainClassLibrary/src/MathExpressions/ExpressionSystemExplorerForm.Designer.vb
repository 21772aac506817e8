Namespace MathExpressions
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExpressionSystemExplorerForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExpressionSystemExplorerForm))
        Me.cobExpressionSystem = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblSymbolInfo = New MainClassLibrary.TextRendererMultilineControl()
        Me.lbDependents = New MainClassLibrary.ListBoxButtons()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblExpressionTitle = New System.Windows.Forms.Label()
        Me.lblExpression = New System.Windows.Forms.Label()
        Me.bBack = New MainClassLibrary.MathExpressions.ExpressionSystemExplorerForm.StackButton()
        Me.bFore = New MainClassLibrary.MathExpressions.ExpressionSystemExplorerForm.StackButton()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.lbDependencies = New MainClassLibrary.ListBoxButtons()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lbExpressions = New MainClassLibrary.ListBoxButtons()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblSymbol = New System.Windows.Forms.Label()
        Me.chkbAllXS = New MainClassLibrary.Checkbox()
        Me.chkbShowBlankExpressions = New MainClassLibrary.Checkbox()
        Me.chkbShowUnassignedSymbols = New MainClassLibrary.Checkbox()
        Me.bRefresh = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.lbAssigningExpressions = New MainClassLibrary.ListBoxButtons()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lbSymbols = New MainClassLibrary.ListBoxButtons()
        Me.Label7 = New System.Windows.Forms.Label()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.SuspendLayout()
        '
        'cobExpressionSystem
        '
        Me.cobExpressionSystem.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cobExpressionSystem.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobExpressionSystem.FormattingEnabled = True
        Me.cobExpressionSystem.ItemHeight = 22
        Me.cobExpressionSystem.Location = New System.Drawing.Point(121, 12)
        Me.cobExpressionSystem.Name = "cobExpressionSystem"
        Me.cobExpressionSystem.Size = New System.Drawing.Size(213, 28)
        Me.cobExpressionSystem.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(95, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Expression System"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 89)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(62, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Symbol Info"
        '
        'lblSymbolInfo
        '
        Me.lblSymbolInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSymbolInfo.AutoSetRenderingHint = True
        Me.lblSymbolInfo.AutoSizeWidth = 0.0!
        Me.lblSymbolInfo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSymbolInfo.ButtonImage = Nothing
        Me.lblSymbolInfo.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.lblSymbolInfo.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.lblSymbolInfo.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.lblSymbolInfo.HorizontalAlignment = MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.lblSymbolInfo.LayoutMargin = 2
        Me.lblSymbolInfo.LineSpacingFactor = 0.25!
        Me.lblSymbolInfo.Location = New System.Drawing.Point(121, 86)
        Me.lblSymbolInfo.MinimumSize = New System.Drawing.Size(20, 15)
        Me.lblSymbolInfo.Multiline = True
        Me.lblSymbolInfo.Name = "lblSymbolInfo"
        Me.lblSymbolInfo.RenderMode = MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars
        Me.lblSymbolInfo.SelectionLength = 0
        Me.lblSymbolInfo.SelectionStart = 0
        Me.lblSymbolInfo.Size = New System.Drawing.Size(281, 71)
        Me.lblSymbolInfo.TabIndex = 6
        Me.lblSymbolInfo.Text = "Synbol Info" & Global.Microsoft.VisualBasic.ChrW(10) & "Synbol Info" & Global.Microsoft.VisualBasic.ChrW(10) & "Synbol Info" & Global.Microsoft.VisualBasic.ChrW(10) & "Synbol Info" & Global.Microsoft.VisualBasic.ChrW(10) & "Synbol Info" & Global.Microsoft.VisualBasic.ChrW(10) & "Synbol Info"
        '
        'lbDependents
        '
        Me.lbDependents.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbDependents.DataSource = Nothing
        Me.lbDependents.DrawCustom = True
        Me.lbDependents.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lbDependents.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.lbDependents.FormattingEnabled = True
        Me.lbDependents.IntegralHeight = False
        Me.lbDependents.ItemHeight = 18
        Me.lbDependents.Location = New System.Drawing.Point(6, 19)
        Me.lbDependents.Name = "lbDependents"
        Me.lbDependents.Size = New System.Drawing.Size(608, 440)
        Me.lbDependents.Sorted = True
        Me.lbDependents.TabIndex = 8
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 3)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(65, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Dependents"
        '
        'lblExpressionTitle
        '
        Me.lblExpressionTitle.AutoSize = True
        Me.lblExpressionTitle.Location = New System.Drawing.Point(9, 67)
        Me.lblExpressionTitle.Name = "lblExpressionTitle"
        Me.lblExpressionTitle.Size = New System.Drawing.Size(103, 13)
        Me.lblExpressionTitle.TabIndex = 10
        Me.lblExpressionTitle.Text = "Selected Expression"
        '
        'lblExpression
        '
        Me.lblExpression.AutoSize = True
        Me.lblExpression.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.lblExpression.Location = New System.Drawing.Point(118, 67)
        Me.lblExpression.Name = "lblExpression"
        Me.lblExpression.Size = New System.Drawing.Size(154, 14)
        Me.lblExpression.TabIndex = 11
        Me.lblExpression.Text = "(Selected Expression)"
        '
        'bBack
        '
        Me.bBack.Enabled = False
        Me.bBack.Image = CType(resources.GetObject("bBack.Image"), System.Drawing.Image)
        Me.bBack.Location = New System.Drawing.Point(340, 12)
        Me.bBack.Name = "bBack"
        Me.bBack.Size = New System.Drawing.Size(30, 24)
        Me.bBack.TabIndex = 12
        Me.bBack.UseVisualStyleBackColor = True
        '
        'bFore
        '
        Me.bFore.Enabled = False
        Me.bFore.Image = CType(resources.GetObject("bFore.Image"), System.Drawing.Image)
        Me.bFore.Location = New System.Drawing.Point(372, 12)
        Me.bFore.Name = "bFore"
        Me.bFore.Size = New System.Drawing.Size(30, 24)
        Me.bFore.TabIndex = 13
        Me.bFore.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 3)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(76, 13)
        Me.Label6.TabIndex = 15
        Me.Label6.Text = "Dependencies"
        '
        'lbDependencies
        '
        Me.lbDependencies.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbDependencies.DataSource = Nothing
        Me.lbDependencies.DrawCustom = True
        Me.lbDependencies.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lbDependencies.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.lbDependencies.FormattingEnabled = True
        Me.lbDependencies.IntegralHeight = False
        Me.lbDependencies.ItemHeight = 18
        Me.lbDependencies.Location = New System.Drawing.Point(6, 19)
        Me.lbDependencies.Name = "lbDependencies"
        Me.lbDependencies.Size = New System.Drawing.Size(609, 440)
        Me.lbDependencies.Sorted = True
        Me.lbDependencies.TabIndex = 14
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(6, 3)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(114, 13)
        Me.Label8.TabIndex = 18
        Me.Label8.Text = "Read-only Expressions"
        '
        'lbExpressions
        '
        Me.lbExpressions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbExpressions.DataSource = Nothing
        Me.lbExpressions.DrawCustom = True
        Me.lbExpressions.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lbExpressions.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.lbExpressions.FormattingEnabled = True
        Me.lbExpressions.IntegralHeight = False
        Me.lbExpressions.ItemHeight = 18
        Me.lbExpressions.Location = New System.Drawing.Point(6, 19)
        Me.lbExpressions.Name = "lbExpressions"
        Me.lbExpressions.Size = New System.Drawing.Size(608, 440)
        Me.lbExpressions.Sorted = True
        Me.lbExpressions.TabIndex = 17
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SplitContainer1.Location = New System.Drawing.Point(6, 6)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label7)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lbSymbols)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label5)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lbAssigningExpressions)
        Me.SplitContainer1.Size = New System.Drawing.Size(619, 453)
        Me.SplitContainer1.SplitterDistance = 285
        Me.SplitContainer1.TabIndex = 19
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 44)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(86, 13)
        Me.Label3.TabIndex = 20
        Me.Label3.Text = "Selected Symbol"
        '
        'lblSymbol
        '
        Me.lblSymbol.AutoSize = True
        Me.lblSymbol.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.lblSymbol.Location = New System.Drawing.Point(118, 44)
        Me.lblSymbol.Name = "lblSymbol"
        Me.lblSymbol.Size = New System.Drawing.Size(126, 14)
        Me.lblSymbol.TabIndex = 21
        Me.lblSymbol.Text = "(Selected Symbol)"
        '
        'chkbAllXS
        '
        Me.chkbAllXS.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkbAllXS.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkbAllXS.Checked = True
        Me.chkbAllXS.CheckedImage = Nothing
        Me.chkbAllXS.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbAllXS.Location = New System.Drawing.Point(501, 14)
        Me.chkbAllXS.Name = "chkbAllXS"
        Me.chkbAllXS.ShowBorder = True
        Me.chkbAllXS.Size = New System.Drawing.Size(150, 52)
        Me.chkbAllXS.TabIndex = 22
        Me.chkbAllXS.Text = "Show symbols and expressions from all systems"
        Me.chkbAllXS.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkbAllXS.UncheckedImage = Nothing
        Me.chkbAllXS.UseVisualStyleBackColor = True
        '
        'chkbShowBlankExpressions
        '
        Me.chkbShowBlankExpressions.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkbShowBlankExpressions.AutoSize = True
        Me.chkbShowBlankExpressions.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkbShowBlankExpressions.CheckedImage = Nothing
        Me.chkbShowBlankExpressions.Location = New System.Drawing.Point(501, 71)
        Me.chkbShowBlankExpressions.Name = "chkbShowBlankExpressions"
        Me.chkbShowBlankExpressions.ShowBorder = True
        Me.chkbShowBlankExpressions.Size = New System.Drawing.Size(140, 17)
        Me.chkbShowBlankExpressions.TabIndex = 23
        Me.chkbShowBlankExpressions.Text = "Show blank expressions"
        Me.chkbShowBlankExpressions.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkbShowBlankExpressions.UncheckedImage = Nothing
        Me.chkbShowBlankExpressions.UseVisualStyleBackColor = True
        '
        'chkbShowUnassignedSymbols
        '
        Me.chkbShowUnassignedSymbols.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkbShowUnassignedSymbols.AutoSize = True
        Me.chkbShowUnassignedSymbols.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkbShowUnassignedSymbols.Checked = True
        Me.chkbShowUnassignedSymbols.CheckedImage = Nothing
        Me.chkbShowUnassignedSymbols.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbShowUnassignedSymbols.Location = New System.Drawing.Point(501, 94)
        Me.chkbShowUnassignedSymbols.Name = "chkbShowUnassignedSymbols"
        Me.chkbShowUnassignedSymbols.ShowBorder = True
        Me.chkbShowUnassignedSymbols.Size = New System.Drawing.Size(150, 17)
        Me.chkbShowUnassignedSymbols.TabIndex = 24
        Me.chkbShowUnassignedSymbols.Text = "Show unassigned symbols"
        Me.chkbShowUnassignedSymbols.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkbShowUnassignedSymbols.UncheckedImage = Nothing
        Me.chkbShowUnassignedSymbols.UseVisualStyleBackColor = True
        '
        'bRefresh
        '
        Me.bRefresh.Image = My.Resources.Resources.Icon16_Sync
        Me.bRefresh.Location = New System.Drawing.Point(408, 12)
        Me.bRefresh.Name = "bRefresh"
        Me.bRefresh.Size = New System.Drawing.Size(35, 24)
        Me.bRefresh.TabIndex = 25
        Me.bRefresh.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Location = New System.Drawing.Point(12, 163)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(639, 491)
        Me.TabControl1.TabIndex = 26
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.SplitContainer1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(631, 465)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Symbols"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.lbDependencies)
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(631, 465)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Dependencies"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.lbDependents)
        Me.TabPage3.Controls.Add(Me.Label4)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(631, 465)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Dependents"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.Label8)
        Me.TabPage4.Controls.Add(Me.lbExpressions)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(631, 465)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Read-only Expressions"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'lbAssigningExpressions
        '
        Me.lbAssigningExpressions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbAssigningExpressions.DataSource = Nothing
        Me.lbAssigningExpressions.DrawCustom = True
        Me.lbAssigningExpressions.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lbAssigningExpressions.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.lbAssigningExpressions.FormattingEnabled = True
        Me.lbAssigningExpressions.IntegralHeight = False
        Me.lbAssigningExpressions.ItemHeight = 18
        Me.lbAssigningExpressions.Location = New System.Drawing.Point(3, 16)
        Me.lbAssigningExpressions.Name = "lbAssigningExpressions"
        Me.lbAssigningExpressions.Size = New System.Drawing.Size(322, 432)
        Me.lbAssigningExpressions.Sorted = True
        Me.lbAssigningExpressions.TabIndex = 19
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(3, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(111, 13)
        Me.Label5.TabIndex = 20
        Me.Label5.Text = "Assigning Expressions"
        '
        'lbSymbols
        '
        Me.lbSymbols.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbSymbols.DataSource = Nothing
        Me.lbSymbols.DrawCustom = True
        Me.lbSymbols.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lbSymbols.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.lbSymbols.FormattingEnabled = True
        Me.lbSymbols.IntegralHeight = False
        Me.lbSymbols.ItemHeight = 18
        Me.lbSymbols.Location = New System.Drawing.Point(3, 16)
        Me.lbSymbols.Name = "lbSymbols"
        Me.lbSymbols.Size = New System.Drawing.Size(277, 432)
        Me.lbSymbols.Sorted = True
        Me.lbSymbols.TabIndex = 1
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(3, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(46, 13)
        Me.Label7.TabIndex = 16
        Me.Label7.Text = "Symbols"
        '
        'ExpressionSystemExplorerForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(666, 666)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.bRefresh)
        Me.Controls.Add(Me.chkbShowUnassignedSymbols)
        Me.Controls.Add(Me.chkbShowBlankExpressions)
        Me.Controls.Add(Me.chkbAllXS)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblSymbolInfo)
        Me.Controls.Add(Me.lblSymbol)
        Me.Controls.Add(Me.lblExpressionTitle)
        Me.Controls.Add(Me.bFore)
        Me.Controls.Add(Me.lblExpression)
        Me.Controls.Add(Me.bBack)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cobExpressionSystem)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(682, 478)
        Me.Name = "ExpressionSystemExplorerForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Expression System Explorer"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Protected Friend WithEvents cobExpressionSystem As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblSymbolInfo As MainClassLibrary.TextRendererMultilineControl
    Protected WithEvents lbDependents As MainClassLibrary.ListBoxButtons
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblExpressionTitle As System.Windows.Forms.Label
    Protected Friend WithEvents lblExpression As System.Windows.Forms.Label
    Private bBack As ExpressionSystemExplorerForm.StackButton
    Private bFore As ExpressionSystemExplorerForm.StackButton
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Protected WithEvents lbDependencies As MainClassLibrary.ListBoxButtons
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Protected WithEvents lbExpressions As MainClassLibrary.ListBoxButtons
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Protected Friend WithEvents lblSymbol As System.Windows.Forms.Label
    Friend WithEvents chkbAllXS As MainClassLibrary.Checkbox
    Friend WithEvents chkbShowBlankExpressions As MainClassLibrary.Checkbox
    Friend WithEvents chkbShowUnassignedSymbols As MainClassLibrary.Checkbox
    Friend WithEvents bRefresh As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Protected WithEvents lbSymbols As MainClassLibrary.ListBoxButtons
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Protected WithEvents lbAssigningExpressions As MainClassLibrary.ListBoxButtons
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
End Class
End Namespace
