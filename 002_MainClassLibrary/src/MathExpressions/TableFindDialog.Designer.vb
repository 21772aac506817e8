Namespace MathExpressions
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TableFindDialog
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
                MathExpression.SetExpressionSystem(tbQueryEx.TextBox.MathExpression, Nothing, ExpressionSystemMemberTypeEnum.None)
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#Region "Windows Form Designer generated code"

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.bSearch = New System.Windows.Forms.Button()
        Me.bClose = New System.Windows.Forms.Button()
        Me.lbResults = New System.Windows.Forms.ListBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tpCell = New System.Windows.Forms.TabPage()
        Me.tbCell = New MainClassLibrary.TeboSearch()
        Me.tpQuery = New System.Windows.Forms.TabPage()
        Me.tbQueryEx = New MainClassLibrary.MathExpressions.ExpressionEditorFixed()
        Me.lblResults = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cobHistory = New System.Windows.Forms.ComboBox()
        Me.TabControl1.SuspendLayout()
        Me.tpCell.SuspendLayout()
        Me.tpQuery.SuspendLayout()
        Me.SuspendLayout()
        '
        'bSearch
        '
        Me.bSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bSearch.Location = New System.Drawing.Point(191, 357)
        Me.bSearch.Name = "bSearch"
        Me.bSearch.Size = New System.Drawing.Size(78, 27)
        Me.bSearch.TabIndex = 1
        Me.bSearch.Text = "Search"
        Me.bSearch.UseVisualStyleBackColor = True
        '
        'bClose
        '
        Me.bClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bClose.Location = New System.Drawing.Point(275, 357)
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(78, 27)
        Me.bClose.TabIndex = 2
        Me.bClose.Text = "Close"
        Me.bClose.UseVisualStyleBackColor = True
        '
        'lbResults
        '
        Me.lbResults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbResults.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.lbResults.FormattingEnabled = True
        Me.lbResults.IntegralHeight = False
        Me.lbResults.ItemHeight = 14
        Me.lbResults.Location = New System.Drawing.Point(12, 187)
        Me.lbResults.Name = "lbResults"
        Me.lbResults.Size = New System.Drawing.Size(341, 164)
        Me.lbResults.TabIndex = 3
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tpCell)
        Me.TabControl1.Controls.Add(Me.tpQuery)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(341, 155)
        Me.TabControl1.TabIndex = 6
        '
        'tpCell
        '
        Me.tpCell.BackColor = System.Drawing.SystemColors.Control
        Me.tpCell.Controls.Add(Me.tbCell)
        Me.tpCell.Location = New System.Drawing.Point(4, 22)
        Me.tpCell.Name = "tpCell"
        Me.tpCell.Padding = New System.Windows.Forms.Padding(3)
        Me.tpCell.Size = New System.Drawing.Size(333, 74)
        Me.tpCell.TabIndex = 1
        Me.tpCell.Text = "Cell Text"
        '
        'tbCell
        '
        Me.tbCell.AcceptsTab = False
        Me.tbCell.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbCell.AutoSetRenderingHint = True
        Me.tbCell.AutoSizeWidth = 0!
        Me.tbCell.BackColor = System.Drawing.Color.White
        Me.tbCell.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tbCell.ButtonImage = Nothing
        Me.tbCell.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.tbCell.CursorIndex = 0
        Me.tbCell.Font = New System.Drawing.Font("Courier New", 9.25!)
        Me.tbCell.ForeColor = System.Drawing.Color.Black
        Me.tbCell.Graphics_TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Me.tbCell.HorizontalAlignment = MainClassLibrary.HorizontalAlignmentEnum.Left
        Me.tbCell.LayoutMargin = 2
        Me.tbCell.LineSpacingFactor = 0!
        Me.tbCell.Location = New System.Drawing.Point(6, 23)
        Me.tbCell.MaxLength = 0
        Me.tbCell.MinimumSize = New System.Drawing.Size(20, 15)
        Me.tbCell.Multiline = False
        Me.tbCell.Name = "tbCell"
        Me.tbCell.PreProcessMessages = False
        Me.tbCell.Prompt = "Search for text:"
        Me.tbCell.ReadOnly = False
        Me.tbCell.RenderMode = TextRenderer.RenderModeEnum.IgnoreSpecialChars
        Me.tbCell.SelectionLength = 0
        Me.tbCell.SelectionStart = 0
        Me.tbCell.Size = New System.Drawing.Size(321, 22)
        Me.tbCell.TabIndex = 6
        Me.tbCell.TabStop = True
        Me.tbCell.WrapText = True
        '
        'tpQuery
        '
        Me.tpQuery.BackColor = System.Drawing.SystemColors.Control
        Me.tpQuery.Controls.Add(Me.cobHistory)
        Me.tpQuery.Controls.Add(Me.Label1)
        Me.tpQuery.Controls.Add(Me.tbQueryEx)
        Me.tpQuery.Location = New System.Drawing.Point(4, 22)
        Me.tpQuery.Name = "tpQuery"
        Me.tpQuery.Padding = New System.Windows.Forms.Padding(3)
        Me.tpQuery.Size = New System.Drawing.Size(333, 129)
        Me.tpQuery.TabIndex = 0
        Me.tpQuery.Text = "Query Expression"
        '
        'tbQueryEx
        '
        Me.tbQueryEx.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbQueryEx.LabelText = "Expression:"
        Me.tbQueryEx.Location = New System.Drawing.Point(6, 6)
        Me.tbQueryEx.Name = "tbQueryEx"
        Me.tbQueryEx.Size = New System.Drawing.Size(68, 63)
        Me.tbQueryEx.TabIndex = 0
        '
        'lblResults
        '
        Me.lblResults.AutoSize = True
        Me.lblResults.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.lblResults.Location = New System.Drawing.Point(12, 170)
        Me.lblResults.Name = "lblResults"
        Me.lblResults.Size = New System.Drawing.Size(56, 14)
        Me.lblResults.TabIndex = 7
        Me.lblResults.Text = "Results"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(4, 109)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(42, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "History:"
        '
        'cobHistory
        '
        Me.cobHistory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cobHistory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobHistory.FormattingEnabled = True
        Me.cobHistory.Location = New System.Drawing.Point(52, 106)
        Me.cobHistory.Name = "cobHistory"
        Me.cobHistory.Size = New System.Drawing.Size(275, 21)
        Me.cobHistory.TabIndex = 2
        '
        'TableFindDialog
        '
        Me.AcceptButton = Me.bSearch
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(365, 396)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblResults)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.lbResults)
        Me.Controls.Add(Me.bClose)
        Me.Controls.Add(Me.bSearch)
        Me.Name = "TableFindDialog"
        Me.ShowInTaskbar = False
        Me.Text = "Find in Table"
        Me.TabControl1.ResumeLayout(False)
        Me.tpCell.ResumeLayout(False)
        Me.tpQuery.ResumeLayout(False)
        Me.tpQuery.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tbQueryEx As MathExpressions.ExpressionEditorFixed
    Friend WithEvents bSearch As System.Windows.Forms.Button
    Friend WithEvents bClose As System.Windows.Forms.Button
    Friend WithEvents lbResults As System.Windows.Forms.ListBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tpQuery As System.Windows.Forms.TabPage
    Friend WithEvents tpCell As System.Windows.Forms.TabPage
    Friend WithEvents tbCell As MainClassLibrary.TeboSearch
    Friend WithEvents lblResults As System.Windows.Forms.Label
    Friend WithEvents cobHistory As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Private components As System.ComponentModel.IContainer
#End Region

End Class
End Namespace
