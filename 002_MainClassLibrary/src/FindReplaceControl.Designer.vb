<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FindReplaceControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FindReplaceControl))
        Me.chkbWholeWord = New System.Windows.Forms.CheckBox()
        Me.chkbUseRegex = New System.Windows.Forms.CheckBox()
        Me.chkbMatchCase = New System.Windows.Forms.CheckBox()
        Me.cobHistory = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbSampleEffect = New System.Windows.Forms.RichTextBox()
        Me.tbSample = New MainClassLibrary.TeBo()
        Me.tbReplaceWith = New MainClassLibrary.TeBo()
        Me.tbFindWhat = New MainClassLibrary.TeBo()
        Me.bEscapeSpecialChars = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.bFlip = New System.Windows.Forms.Button()
        Me.bRegex = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'chkbWholeWord
        '
        Me.chkbWholeWord.AutoSize = True
        Me.chkbWholeWord.Location = New System.Drawing.Point(52, 111)
        Me.chkbWholeWord.Name = "chkbWholeWord"
        Me.chkbWholeWord.Size = New System.Drawing.Size(83, 17)
        Me.chkbWholeWord.TabIndex = 16
        Me.chkbWholeWord.Text = "Whole word"
        Me.chkbWholeWord.UseVisualStyleBackColor = True
        '
        'chkbUseRegex
        '
        Me.chkbUseRegex.AutoSize = True
        Me.chkbUseRegex.Location = New System.Drawing.Point(141, 88)
        Me.chkbUseRegex.Name = "chkbUseRegex"
        Me.chkbUseRegex.Size = New System.Drawing.Size(57, 17)
        Me.chkbUseRegex.TabIndex = 17
        Me.chkbUseRegex.Text = "Regex"
        Me.chkbUseRegex.UseVisualStyleBackColor = True
        '
        'chkbMatchCase
        '
        Me.chkbMatchCase.AutoSize = True
        Me.chkbMatchCase.Location = New System.Drawing.Point(52, 88)
        Me.chkbMatchCase.Name = "chkbMatchCase"
        Me.chkbMatchCase.Size = New System.Drawing.Size(82, 17)
        Me.chkbMatchCase.TabIndex = 15
        Me.chkbMatchCase.Text = "Match case"
        Me.chkbMatchCase.UseVisualStyleBackColor = True
        '
        'cobHistory
        '
        Me.cobHistory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cobHistory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobHistory.Font = New System.Drawing.Font("Courier New", 9.0!)
        Me.cobHistory.FormattingEnabled = True
        Me.cobHistory.Location = New System.Drawing.Point(52, 59)
        Me.cobHistory.Name = "cobHistory"
        Me.cobHistory.Size = New System.Drawing.Size(195, 23)
        Me.cobHistory.TabIndex = 20
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(4, 62)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(42, 13)
        Me.Label1.TabIndex = 21
        Me.Label1.Text = "History:"
        '
        'tbSampleEffect
        '
        Me.tbSampleEffect.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSampleEffect.DetectUrls = False
        Me.tbSampleEffect.Font = New System.Drawing.Font("Courier New", 9.0!)
        Me.tbSampleEffect.Location = New System.Drawing.Point(3, 163)
        Me.tbSampleEffect.Name = "tbSampleEffect"
        Me.tbSampleEffect.ReadOnly = True
        Me.tbSampleEffect.Size = New System.Drawing.Size(243, 65)
        Me.tbSampleEffect.TabIndex = 23
        Me.tbSampleEffect.Text = ""
        Me.tbSampleEffect.WordWrap = False
        '
        'tbSample
        '
        Me.tbSample.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSample.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbSample.Location = New System.Drawing.Point(3, 136)
        Me.tbSample.Name = "tbSample"
        Me.tbSample.Prompt = "Sample text"
        Me.tbSample.Size = New System.Drawing.Size(243, 21)
        Me.tbSample.TabIndex = 22
        Me.tbSample.Multiline = false
        Me.tbSample.WrapText = false
        '
        'tbReplaceWith
        '
        Me.tbReplaceWith.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbReplaceWith.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbReplaceWith.Location = New System.Drawing.Point(3, 32)
        Me.tbReplaceWith.Name = "tbReplaceWith"
        Me.tbReplaceWith.Prompt = "Replace"
        Me.tbReplaceWith.Size = New System.Drawing.Size(219, 21)
        Me.tbReplaceWith.TabIndex = 14
        Me.tbReplaceWith.Multiline = false
        Me.tbReplaceWith.WrapText = false
        '
        'tbFindWhat
        '
        Me.tbFindWhat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFindWhat.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbFindWhat.Location = New System.Drawing.Point(3, 3)
        Me.tbFindWhat.Name = "tbFindWhat"
        Me.tbFindWhat.Prompt = "Find"
        Me.tbFindWhat.Size = New System.Drawing.Size(219, 21)
        Me.tbFindWhat.TabIndex = 13
        Me.tbFindWhat.Multiline = false
        Me.tbFindWhat.WrapText = false
        '
        'bEscapeSpecialChars
        '
        Me.bEscapeSpecialChars.Location = New System.Drawing.Point(223, 83)
        Me.bEscapeSpecialChars.Name = "bEscapeSpecialChars"
        Me.bEscapeSpecialChars.Size = New System.Drawing.Size(24, 24)
        Me.bEscapeSpecialChars.TabIndex = 24
        Me.bEscapeSpecialChars.Text = "\("
        Me.ToolTip1.SetToolTip(Me.bEscapeSpecialChars, "Click to escape regex search characters in the Find string.")
        Me.bEscapeSpecialChars.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        '
        'bFlip
        '
        Me.bFlip.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bFlip.Image = My.Resources.Resources.Icon16_Flip
        Me.bFlip.Location = New System.Drawing.Point(223, 9)
        Me.bFlip.Name = "bFlip"
        Me.bFlip.Size = New System.Drawing.Size(23, 40)
        Me.bFlip.TabIndex = 25
        Me.ToolTip1.SetToolTip(Me.bFlip, "Click to flip the Find and Replace strings.")
        Me.bFlip.UseVisualStyleBackColor = True
        '
        'bRegex
        '
        Me.bRegex.Image = CType(resources.GetObject("bRegex.Image"), System.Drawing.Image)
        Me.bRegex.Location = New System.Drawing.Point(198, 84)
        Me.bRegex.Name = "bRegex"
        Me.bRegex.Size = New System.Drawing.Size(24, 24)
        Me.bRegex.TabIndex = 18
        Me.ToolTip1.SetToolTip(Me.bRegex, "Click to open website resource for learning Regular Expressions.")
        Me.bRegex.UseVisualStyleBackColor = True
        '
        'FindReplaceControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.bFlip)
        Me.Controls.Add(Me.bEscapeSpecialChars)
        Me.Controls.Add(Me.tbSampleEffect)
        Me.Controls.Add(Me.tbSample)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cobHistory)
        Me.Controls.Add(Me.chkbWholeWord)
        Me.Controls.Add(Me.bRegex)
        Me.Controls.Add(Me.chkbUseRegex)
        Me.Controls.Add(Me.tbReplaceWith)
        Me.Controls.Add(Me.chkbMatchCase)
        Me.Controls.Add(Me.tbFindWhat)
        Me.MinimumSize = New System.Drawing.Size(249, 231)
        Me.Name = "FindReplaceControl"
        Me.Size = New System.Drawing.Size(249, 231)
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub

    Friend WithEvents chkbWholeWord As System.Windows.Forms.CheckBox
    Friend WithEvents bRegex As System.Windows.Forms.Button
    Friend WithEvents chkbUseRegex As System.Windows.Forms.CheckBox
    Friend WithEvents tbReplaceWith As MainClassLibrary.TeBo
    Friend WithEvents chkbMatchCase As System.Windows.Forms.CheckBox
    Friend WithEvents tbFindWhat As MainClassLibrary.TeBo
    Friend WithEvents cobHistory As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tbSample As MainClassLibrary.TeBo
    Friend WithEvents tbSampleEffect As System.Windows.Forms.RichTextBox
    Friend WithEvents bEscapeSpecialChars As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents bFlip As System.Windows.Forms.Button
End Class
