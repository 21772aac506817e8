<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SpellCheckDialog
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.bStart = New System.Windows.Forms.Button()
        Me.bCancel = New System.Windows.Forms.Button()
        Me.gbSearchMode = New MainClassLibrary.GroupBox()
        Me.rbCurrentLayout = New System.Windows.Forms.RadioButton()
        Me.rbAll = New System.Windows.Forms.RadioButton()
        Me.rbSelected = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New MainClassLibrary.GroupBox()
        Me.chkbIgnoreWordsWithCaret = New System.Windows.Forms.CheckBox()
        Me.chkbIgnoreWordsWithTilde = New System.Windows.Forms.CheckBox()
        Me.chkbIgnoreWordsWithUnderscore = New System.Windows.Forms.CheckBox()
        Me.chkbIgnoreWordsWithNumbers = New System.Windows.Forms.CheckBox()
        Me.chbFilterTextFlags = New System.Windows.Forms.CheckBox()
        Me.chkbIgnoreWordsWithOperators = New System.Windows.Forms.CheckBox()
        Me.gbSearchMode.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'bStart
        '
        Me.bStart.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bStart.Image = My.Resources.Resources.Icon16_Go
        Me.bStart.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bStart.Location = New System.Drawing.Point(63, 303)
        Me.bStart.Name = "bStart"
        Me.bStart.Size = New System.Drawing.Size(75, 23)
        Me.bStart.TabIndex = 0
        Me.bStart.Text = "Start"
        Me.bStart.UseVisualStyleBackColor = True
        '
        'bCancel
        '
        Me.bCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bCancel.Location = New System.Drawing.Point(144, 303)
        Me.bCancel.Name = "bCancel"
        Me.bCancel.Size = New System.Drawing.Size(75, 23)
        Me.bCancel.TabIndex = 2
        Me.bCancel.Text = "Cancel"
        Me.bCancel.UseVisualStyleBackColor = True
        '
        'gbSearchMode
        '
        Me.gbSearchMode.Controls.Add(Me.rbCurrentLayout)
        Me.gbSearchMode.Controls.Add(Me.rbAll)
        Me.gbSearchMode.Controls.Add(Me.rbSelected)
        Me.gbSearchMode.Location = New System.Drawing.Point(12, 12)
        Me.gbSearchMode.Name = "gbSearchMode"
        Me.gbSearchMode.Size = New System.Drawing.Size(206, 108)
        Me.gbSearchMode.TabIndex = 13
        Me.gbSearchMode.TabStop = False
        Me.gbSearchMode.Text = "Look in"
        '
        'rbCurrentLayout
        '
        Me.rbCurrentLayout.AutoSize = True
        Me.rbCurrentLayout.Location = New System.Drawing.Point(10, 51)
        Me.rbCurrentLayout.Name = "rbCurrentLayout"
        Me.rbCurrentLayout.Size = New System.Drawing.Size(90, 17)
        Me.rbCurrentLayout.TabIndex = 2
        Me.rbCurrentLayout.Tag = 1
        Me.rbCurrentLayout.Text = "Current layout"
        Me.rbCurrentLayout.UseVisualStyleBackColor = True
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
        Me.rbSelected.Location = New System.Drawing.Point(10, 77)
        Me.rbSelected.Name = "rbSelected"
        Me.rbSelected.Size = New System.Drawing.Size(67, 17)
        Me.rbSelected.TabIndex = 1
        Me.rbSelected.Tag = "2"
        Me.rbSelected.Text = "Selected"
        Me.rbSelected.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkbIgnoreWordsWithOperators)
        Me.GroupBox1.Controls.Add(Me.chkbIgnoreWordsWithCaret)
        Me.GroupBox1.Controls.Add(Me.chkbIgnoreWordsWithTilde)
        Me.GroupBox1.Controls.Add(Me.chkbIgnoreWordsWithUnderscore)
        Me.GroupBox1.Controls.Add(Me.chkbIgnoreWordsWithNumbers)
        Me.GroupBox1.Controls.Add(Me.chbFilterTextFlags)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 126)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(206, 158)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Options"
        '
        'chkbIgnoreWordsWithCaret
        '
        Me.chkbIgnoreWordsWithCaret.AutoSize = True
        Me.chkbIgnoreWordsWithCaret.Checked = True
        Me.chkbIgnoreWordsWithCaret.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbIgnoreWordsWithCaret.Location = New System.Drawing.Point(10, 111)
        Me.chkbIgnoreWordsWithCaret.Name = "chkbIgnoreWordsWithCaret"
        Me.chkbIgnoreWordsWithCaret.Size = New System.Drawing.Size(160, 17)
        Me.chkbIgnoreWordsWithCaret.TabIndex = 4
        Me.chkbIgnoreWordsWithCaret.Text = "Ignore words with  caret ( ^ )"
        Me.chkbIgnoreWordsWithCaret.UseVisualStyleBackColor = True
        '
        'chkbIgnoreWordsWithTilde
        '
        Me.chkbIgnoreWordsWithTilde.AutoSize = True
        Me.chkbIgnoreWordsWithTilde.Checked = True
        Me.chkbIgnoreWordsWithTilde.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbIgnoreWordsWithTilde.Location = New System.Drawing.Point(10, 88)
        Me.chkbIgnoreWordsWithTilde.Name = "chkbIgnoreWordsWithTilde"
        Me.chkbIgnoreWordsWithTilde.Size = New System.Drawing.Size(156, 17)
        Me.chkbIgnoreWordsWithTilde.TabIndex = 3
        Me.chkbIgnoreWordsWithTilde.Text = "Ignore words with  tilde ( ~ )"
        Me.chkbIgnoreWordsWithTilde.UseVisualStyleBackColor = True
        '
        'chkbIgnoreWordsWithUnderscore
        '
        Me.chkbIgnoreWordsWithUnderscore.AutoSize = True
        Me.chkbIgnoreWordsWithUnderscore.Checked = True
        Me.chkbIgnoreWordsWithUnderscore.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbIgnoreWordsWithUnderscore.Location = New System.Drawing.Point(10, 65)
        Me.chkbIgnoreWordsWithUnderscore.Name = "chkbIgnoreWordsWithUnderscore"
        Me.chkbIgnoreWordsWithUnderscore.Size = New System.Drawing.Size(189, 17)
        Me.chkbIgnoreWordsWithUnderscore.TabIndex = 2
        Me.chkbIgnoreWordsWithUnderscore.Text = "Ignore words with  underscore ( _ )"
        Me.chkbIgnoreWordsWithUnderscore.UseVisualStyleBackColor = True
        '
        'chkbIgnoreWordsWithNumbers
        '
        Me.chkbIgnoreWordsWithNumbers.AutoSize = True
        Me.chkbIgnoreWordsWithNumbers.Checked = True
        Me.chkbIgnoreWordsWithNumbers.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbIgnoreWordsWithNumbers.Location = New System.Drawing.Point(10, 42)
        Me.chkbIgnoreWordsWithNumbers.Name = "chkbIgnoreWordsWithNumbers"
        Me.chkbIgnoreWordsWithNumbers.Size = New System.Drawing.Size(152, 17)
        Me.chkbIgnoreWordsWithNumbers.TabIndex = 1
        Me.chkbIgnoreWordsWithNumbers.Text = "Ignore words with numbers"
        Me.chkbIgnoreWordsWithNumbers.UseVisualStyleBackColor = True
        '
        'chbFilterTextFlags
        '
        Me.chbFilterTextFlags.AutoSize = True
        Me.chbFilterTextFlags.Checked = True
        Me.chbFilterTextFlags.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chbFilterTextFlags.Location = New System.Drawing.Point(10, 19)
        Me.chbFilterTextFlags.Name = "chbFilterTextFlags"
        Me.chbFilterTextFlags.Size = New System.Drawing.Size(93, 17)
        Me.chbFilterTextFlags.TabIndex = 0
        Me.chbFilterTextFlags.Text = "Filter text flags"
        Me.chbFilterTextFlags.UseVisualStyleBackColor = True
        '
        'chkbIgnoreWordsWithOperators
        '
        Me.chkbIgnoreWordsWithOperators.AutoSize = True
        Me.chkbIgnoreWordsWithOperators.Checked = True
        Me.chkbIgnoreWordsWithOperators.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbIgnoreWordsWithOperators.Location = New System.Drawing.Point(10, 134)
        Me.chkbIgnoreWordsWithOperators.Name = "chkbIgnoreWordsWithOperators"
        Me.chkbIgnoreWordsWithOperators.Size = New System.Drawing.Size(159, 17)
        Me.chkbIgnoreWordsWithOperators.TabIndex = 5
        Me.chkbIgnoreWordsWithOperators.Text = "Ignore words with  operators"
        Me.chkbIgnoreWordsWithOperators.UseVisualStyleBackColor = True
        '
        'SpellCheckDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(231, 338)
        Me.ControlBox = False
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.gbSearchMode)
        Me.Controls.Add(Me.bCancel)
        Me.Controls.Add(Me.bStart)
        Me.Name = "SpellCheckDialog"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Check Spelling"
        Me.gbSearchMode.ResumeLayout(False)
        Me.gbSearchMode.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents bStart As System.Windows.Forms.Button
    Friend WithEvents bCancel As System.Windows.Forms.Button
    Friend WithEvents gbSearchMode As MainClassLibrary.GroupBox
    Friend WithEvents rbCurrentLayout As System.Windows.Forms.RadioButton
    Friend WithEvents rbAll As System.Windows.Forms.RadioButton
    Friend WithEvents rbSelected As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As MainClassLibrary.GroupBox
    Friend WithEvents chkbIgnoreWordsWithTilde As System.Windows.Forms.CheckBox
    Friend WithEvents chkbIgnoreWordsWithUnderscore As System.Windows.Forms.CheckBox
    Friend WithEvents chkbIgnoreWordsWithNumbers As System.Windows.Forms.CheckBox
    Friend WithEvents chbFilterTextFlags As System.Windows.Forms.CheckBox
    Friend WithEvents chkbIgnoreWordsWithCaret As System.Windows.Forms.CheckBox
    Friend WithEvents chkbIgnoreWordsWithOperators As System.Windows.Forms.CheckBox
End Class
