<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FindReplaceEditor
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
        Me.bFindNext = New System.Windows.Forms.Button()
        Me.bReplace = New System.Windows.Forms.Button()
        Me.bReplaceAll = New System.Windows.Forms.Button()
        Me.lblSearchResults = New System.Windows.Forms.Label()
        Me.tbLog = New System.Windows.Forms.RichTextBox()
        Me.bFindAll = New System.Windows.Forms.Button()
        Me.lbFound = New System.Windows.Forms.ListBox()
        Me.gbSearchMode = New MainClassLibrary.GroupBox()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.rbAll = New System.Windows.Forms.RadioButton()
        Me.rbSelected = New System.Windows.Forms.RadioButton()
        Me.FindReplaceControl1 = New MainClassLibrary.FindReplaceControl()
        Me.mainPanel.SuspendLayout()
        Me.gbSearchMode.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Size = New System.Drawing.Size(131, 16)
        Me.lblTitle.Text = "Find and Replace"
        '
        'mainPanel
        '
        Me.mainPanel.Controls.Add(Me.FindReplaceControl1)
        Me.mainPanel.Controls.Add(Me.lbFound)
        Me.mainPanel.Controls.Add(Me.bFindAll)
        Me.mainPanel.Controls.Add(Me.tbLog)
        Me.mainPanel.Controls.Add(Me.lblSearchResults)
        Me.mainPanel.Controls.Add(Me.gbSearchMode)
        Me.mainPanel.Controls.Add(Me.bReplaceAll)
        Me.mainPanel.Controls.Add(Me.bReplace)
        Me.mainPanel.Controls.Add(Me.bFindNext)
        Me.mainPanel.Size = New System.Drawing.Size(301, 616)
        '
        'bClose
        '
        Me.bClose.Location = New System.Drawing.Point(277, 0)
        '
        'bExpand
        '
        Me.bExpand.Location = New System.Drawing.Point(247, 0)
        '
        'bFindNext
        '
        Me.bFindNext.Location = New System.Drawing.Point(14, 408)
        Me.bFindNext.Name = "bFindNext"
        Me.bFindNext.Size = New System.Drawing.Size(84, 23)
        Me.bFindNext.TabIndex = 6
        Me.bFindNext.Text = "Find Next"
        Me.bFindNext.UseVisualStyleBackColor = True
        '
        'bReplace
        '
        Me.bReplace.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bReplace.Location = New System.Drawing.Point(208, 382)
        Me.bReplace.Name = "bReplace"
        Me.bReplace.Size = New System.Drawing.Size(84, 23)
        Me.bReplace.TabIndex = 8
        Me.bReplace.Text = "Replace"
        Me.bReplace.UseVisualStyleBackColor = True
        '
        'bReplaceAll
        '
        Me.bReplaceAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bReplaceAll.Location = New System.Drawing.Point(208, 408)
        Me.bReplaceAll.Name = "bReplaceAll"
        Me.bReplaceAll.Size = New System.Drawing.Size(84, 23)
        Me.bReplaceAll.TabIndex = 9
        Me.bReplaceAll.Text = "Replace All"
        Me.bReplaceAll.UseVisualStyleBackColor = True
        '
        'lblSearchResults
        '
        Me.lblSearchResults.AutoSize = True
        Me.lblSearchResults.Location = New System.Drawing.Point(11, 256)
        Me.lblSearchResults.Name = "lblSearchResults"
        Me.lblSearchResults.Size = New System.Drawing.Size(77, 13)
        Me.lblSearchResults.TabIndex = 13
        Me.lblSearchResults.Text = "Search results:"
        '
        'tbLog
        '
        Me.tbLog.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbLog.DetectUrls = False
        Me.tbLog.Font = New System.Drawing.Font("Courier New", 8.25!)
        Me.tbLog.Location = New System.Drawing.Point(13, 439)
        Me.tbLog.Name = "tbLog"
        Me.tbLog.ReadOnly = True
        Me.tbLog.Size = New System.Drawing.Size(279, 169)
        Me.tbLog.TabIndex = 10
        Me.tbLog.Text = ""
        '
        'bFindAll
        '
        Me.bFindAll.Location = New System.Drawing.Point(14, 382)
        Me.bFindAll.Name = "bFindAll"
        Me.bFindAll.Size = New System.Drawing.Size(84, 23)
        Me.bFindAll.TabIndex = 7
        Me.bFindAll.Text = "Find All"
        Me.bFindAll.UseVisualStyleBackColor = True
        '
        'lbFound
        '
        Me.lbFound.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbFound.FormattingEnabled = True
        Me.lbFound.IntegralHeight = False
        Me.lbFound.Location = New System.Drawing.Point(14, 271)
        Me.lbFound.Name = "lbFound"
        Me.lbFound.Size = New System.Drawing.Size(278, 105)
        Me.lbFound.TabIndex = 17
        '
        'gbSearchMode
        '
        Me.gbSearchMode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbSearchMode.Controls.Add(Me.RadioButton1)
        Me.gbSearchMode.Controls.Add(Me.rbAll)
        Me.gbSearchMode.Controls.Add(Me.rbSelected)
        Me.gbSearchMode.Location = New System.Drawing.Point(13, 197)
        Me.gbSearchMode.Name = "gbSearchMode"
        Me.gbSearchMode.Size = New System.Drawing.Size(279, 56)
        Me.gbSearchMode.TabIndex = 12
        Me.gbSearchMode.TabStop = False
        Me.gbSearchMode.Text = "Look in"
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Location = New System.Drawing.Point(93, 24)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(90, 17)
        Me.RadioButton1.TabIndex = 2
        Me.RadioButton1.Tag = 1
        Me.RadioButton1.Text = "Current layout"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'rbAll
        '
        Me.rbAll.AutoSize = True
        Me.rbAll.Checked = True
        Me.rbAll.Location = New System.Drawing.Point(10, 24)
        Me.rbAll.Name = "rbAll"
        Me.rbAll.Size = New System.Drawing.Size(72, 17)
        Me.rbAll.TabIndex = 0
        Me.rbAll.TabStop = True
        Me.rbAll.Tag = 0
        Me.rbAll.Text = "All layouts"
        Me.rbAll.UseVisualStyleBackColor = True
        '
        'rbSelected
        '
        Me.rbSelected.AutoSize = True
        Me.rbSelected.Location = New System.Drawing.Point(192, 24)
        Me.rbSelected.Name = "rbSelected"
        Me.rbSelected.Size = New System.Drawing.Size(67, 17)
        Me.rbSelected.TabIndex = 1
        Me.rbSelected.Tag = "2"
        Me.rbSelected.Text = "Selected"
        Me.rbSelected.UseVisualStyleBackColor = True
        '
        'FindReplaceControl1
        '
        Me.FindReplaceControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FindReplaceControl1.Location = New System.Drawing.Point(13, 3)
        Me.FindReplaceControl1.MinimumSize = New System.Drawing.Size(249, 110)
        Me.FindReplaceControl1.Name = "FindReplaceControl1"
        Me.FindReplaceControl1.SampleText = ""
        Me.FindReplaceControl1.Size = New System.Drawing.Size(279, 188)
        Me.FindReplaceControl1.TabIndex = 18
        '
        'FindReplaceEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "FindReplaceEditor"
        Me.Size = New System.Drawing.Size(317, 651)
        Me.mainPanel.ResumeLayout(False)
        Me.mainPanel.PerformLayout()
        Me.gbSearchMode.ResumeLayout(False)
        Me.gbSearchMode.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bReplaceAll As System.Windows.Forms.Button
    Friend WithEvents bReplace As System.Windows.Forms.Button
    Friend WithEvents bFindNext As System.Windows.Forms.Button
    Friend WithEvents gbSearchMode As MainClassLibrary.GroupBox
    Friend WithEvents rbAll As System.Windows.Forms.RadioButton
    Friend WithEvents rbSelected As System.Windows.Forms.RadioButton
    Friend WithEvents tbLog As System.Windows.Forms.RichTextBox
    Friend WithEvents lblSearchResults As System.Windows.Forms.Label
    Friend WithEvents bFindAll As System.Windows.Forms.Button
    Friend WithEvents lbFound As System.Windows.Forms.ListBox
    Friend WithEvents FindReplaceControl1 As MainClassLibrary.FindReplaceControl
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
End Class
