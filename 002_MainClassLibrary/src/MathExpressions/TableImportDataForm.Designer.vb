Imports System.ComponentModel

Namespace MathExpressions
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TableImportDataForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.bOK = New System.Windows.Forms.Button()
        Me.bCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lbText = New System.Windows.Forms.ListBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblEncoding = New System.Windows.Forms.Label()
        Me.gbImportExtent = New System.Windows.Forms.GroupBox()
        Me.rbSelectedLines = New System.Windows.Forms.RadioButton()
        Me.rbEndOfFile = New System.Windows.Forms.RadioButton()
        Me.cobEncoding = New MainClassLibrary.ComboBoxEnum()
        Me.cobDelimiter = New MainClassLibrary.ComboBoxEnum()
        Me.bcFile = New MathExpressions.BrowserControl()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.chkbFirstRowIsHeader = New System.Windows.Forms.CheckBox()
        Me.bAutoFormatHeader = New System.Windows.Forms.Button()
        Me.bReset = New System.Windows.Forms.Button()
        Me.bFindReplace = New System.Windows.Forms.Button()
        Me.bAutoFormatSelected = New System.Windows.Forms.Button()
        Me.bRemoveBlankCols = New System.Windows.Forms.Button()
        Me.bRemoveBlankRows = New System.Windows.Forms.Button()
        Me.lbBatch = New System.Windows.Forms.ListBox()
        Me.bOpenBatch = New System.Windows.Forms.Button()
        Me.lblBatch = New System.Windows.Forms.Label()
        Me.gbImportExtent.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'bOK
        '
        Me.bOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bOK.Enabled = False
        Me.bOK.Location = New System.Drawing.Point(381, 506)
        Me.bOK.Name = "bOK"
        Me.bOK.Size = New System.Drawing.Size(68, 23)
        Me.bOK.TabIndex = 1
        Me.bOK.Text = "OK"
        Me.bOK.UseVisualStyleBackColor = True
        '
        'bCancel
        '
        Me.bCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bCancel.Location = New System.Drawing.Point(455, 506)
        Me.bCancel.Name = "bCancel"
        Me.bCancel.Size = New System.Drawing.Size(68, 23)
        Me.bCancel.TabIndex = 2
        Me.bCancel.Text = "Cancel"
        Me.bCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 129)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Delimiter:"
        '
        'lbText
        '
        Me.lbText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbText.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbText.FormattingEnabled = True
        Me.lbText.IntegralHeight = False
        Me.lbText.ItemHeight = 15
        Me.lbText.Location = New System.Drawing.Point(65, 158)
        Me.lbText.Name = "lbText"
        Me.lbText.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbText.Size = New System.Drawing.Size(316, 297)
        Me.lbText.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 158)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(31, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Text:"
        '
        'lblEncoding
        '
        Me.lblEncoding.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblEncoding.AutoSize = True
        Me.lblEncoding.Location = New System.Drawing.Point(204, 129)
        Me.lblEncoding.Name = "lblEncoding"
        Me.lblEncoding.Size = New System.Drawing.Size(55, 13)
        Me.lblEncoding.TabIndex = 8
        Me.lblEncoding.Text = "Encoding:"
        '
        'gbImportExtent
        '
        Me.gbImportExtent.Controls.Add(Me.rbSelectedLines)
        Me.gbImportExtent.Controls.Add(Me.rbEndOfFile)
        Me.gbImportExtent.Location = New System.Drawing.Point(7, 214)
        Me.gbImportExtent.Name = "gbImportExtent"
        Me.gbImportExtent.Size = New System.Drawing.Size(133, 80)
        Me.gbImportExtent.TabIndex = 11
        Me.gbImportExtent.TabStop = False
        Me.gbImportExtent.Text = "Import"
        '
        'rbSelectedLines
        '
        Me.rbSelectedLines.AutoSize = True
        Me.rbSelectedLines.Location = New System.Drawing.Point(7, 48)
        Me.rbSelectedLines.Name = "rbSelectedLines"
        Me.rbSelectedLines.Size = New System.Drawing.Size(91, 17)
        Me.rbSelectedLines.TabIndex = 1
        Me.rbSelectedLines.Text = "Selected lines"
        Me.rbSelectedLines.UseVisualStyleBackColor = True
        '
        'rbEndOfFile
        '
        Me.rbEndOfFile.AutoSize = True
        Me.rbEndOfFile.Checked = True
        Me.rbEndOfFile.Location = New System.Drawing.Point(7, 21)
        Me.rbEndOfFile.Name = "rbEndOfFile"
        Me.rbEndOfFile.Size = New System.Drawing.Size(59, 17)
        Me.rbEndOfFile.TabIndex = 0
        Me.rbEndOfFile.TabStop = True
        Me.rbEndOfFile.Text = "To end"
        Me.rbEndOfFile.UseVisualStyleBackColor = True
        '
        'cobEncoding
        '
        Me.cobEncoding.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cobEncoding.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobEncoding.FormattingEnabled = True
        Me.cobEncoding.Location = New System.Drawing.Point(260, 126)
        Me.cobEncoding.Name = "cobEncoding"
        Me.cobEncoding.SelectedEnumValue = Nothing
        Me.cobEncoding.Size = New System.Drawing.Size(121, 21)
        Me.cobEncoding.TabIndex = 7
        '
        'cobDelimiter
        '
        Me.cobDelimiter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobDelimiter.FormattingEnabled = True
        Me.cobDelimiter.Location = New System.Drawing.Point(65, 126)
        Me.cobDelimiter.Name = "cobDelimiter"
        Me.cobDelimiter.SelectedEnumValue = Nothing
        Me.cobDelimiter.Size = New System.Drawing.Size(121, 21)
        Me.cobDelimiter.TabIndex = 3
        '
        'bcFile
        '
        Me.bcFile.AllowBlank = False
        Me.bcFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bcFile.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.bcFile.AutoValidate = System.Windows.Forms.AutoValidate.EnablePreventFocusChange
        Me.bcFile.BrowserTitle = Nothing
        Me.bcFile.BrowserType = MathExpressions.BrowserControl.BrowserTypeEnum.OpenFile
        Me.bcFile.ConfirmOverwrite = False
        Me.bcFile.FileFilter = Nothing
        Me.bcFile.FileFilterIndex = 0
        Me.bcFile.InitialDirectory = Nothing
        Me.bcFile.LabelText = "File path:"
        Me.bcFile.Location = New System.Drawing.Point(12, 12)
        Me.bcFile.MinimumSize = New System.Drawing.Size(220, 26)
        Me.bcFile.Name = "bcFile"
        Me.bcFile.SaveSelectedPath = True
        Me.bcFile.SelectedPath = ""
        Me.bcFile.Size = New System.Drawing.Size(369, 30)
        Me.bcFile.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.chkbFirstRowIsHeader)
        Me.Panel1.Controls.Add(Me.bAutoFormatHeader)
        Me.Panel1.Controls.Add(Me.bReset)
        Me.Panel1.Controls.Add(Me.bFindReplace)
        Me.Panel1.Controls.Add(Me.bAutoFormatSelected)
        Me.Panel1.Controls.Add(Me.bRemoveBlankCols)
        Me.Panel1.Controls.Add(Me.bRemoveBlankRows)
        Me.Panel1.Controls.Add(Me.gbImportExtent)
        Me.Panel1.Location = New System.Drawing.Point(387, 158)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(147, 297)
        Me.Panel1.TabIndex = 15
        '
        'chkbFirstRowIsHeader
        '
        Me.chkbFirstRowIsHeader.AutoSize = True
        Me.chkbFirstRowIsHeader.Location = New System.Drawing.Point(14, 32)
        Me.chkbFirstRowIsHeader.Name = "chkbFirstRowIsHeader"
        Me.chkbFirstRowIsHeader.Size = New System.Drawing.Size(111, 17)
        Me.chkbFirstRowIsHeader.TabIndex = 16
        Me.chkbFirstRowIsHeader.Text = "First row is header"
        Me.chkbFirstRowIsHeader.UseVisualStyleBackColor = True
        '
        'bAutoFormatHeader
        '
        Me.bAutoFormatHeader.Enabled = False
        Me.bAutoFormatHeader.Location = New System.Drawing.Point(10, 3)
        Me.bAutoFormatHeader.Name = "bAutoFormatHeader"
        Me.bAutoFormatHeader.Size = New System.Drawing.Size(126, 23)
        Me.bAutoFormatHeader.TabIndex = 17
        Me.bAutoFormatHeader.Text = "Auto-format header"
        Me.bAutoFormatHeader.UseVisualStyleBackColor = True
        '
        'bReset
        '
        Me.bReset.Location = New System.Drawing.Point(10, 185)
        Me.bReset.Name = "bReset"
        Me.bReset.Size = New System.Drawing.Size(126, 23)
        Me.bReset.TabIndex = 16
        Me.bReset.Text = "Reset text"
        Me.bReset.UseVisualStyleBackColor = True
        '
        'bFindReplace
        '
        Me.bFindReplace.Location = New System.Drawing.Point(10, 156)
        Me.bFindReplace.Name = "bFindReplace"
        Me.bFindReplace.Size = New System.Drawing.Size(126, 23)
        Me.bFindReplace.TabIndex = 15
        Me.bFindReplace.Text = "Find/replace"
        Me.bFindReplace.UseVisualStyleBackColor = True
        '
        'bAutoFormatSelected
        '
        Me.bAutoFormatSelected.Location = New System.Drawing.Point(10, 68)
        Me.bAutoFormatSelected.Name = "bAutoFormatSelected"
        Me.bAutoFormatSelected.Size = New System.Drawing.Size(126, 23)
        Me.bAutoFormatSelected.TabIndex = 14
        Me.bAutoFormatSelected.Text = "Auto-format data"
        Me.bAutoFormatSelected.UseVisualStyleBackColor = True
        '
        'bRemoveBlankCols
        '
        Me.bRemoveBlankCols.Location = New System.Drawing.Point(10, 127)
        Me.bRemoveBlankCols.Name = "bRemoveBlankCols"
        Me.bRemoveBlankCols.Size = New System.Drawing.Size(126, 23)
        Me.bRemoveBlankCols.TabIndex = 13
        Me.bRemoveBlankCols.Text = "Remove blank columns"
        Me.bRemoveBlankCols.UseVisualStyleBackColor = True
        '
        'bRemoveBlankRows
        '
        Me.bRemoveBlankRows.Location = New System.Drawing.Point(10, 98)
        Me.bRemoveBlankRows.Name = "bRemoveBlankRows"
        Me.bRemoveBlankRows.Size = New System.Drawing.Size(126, 23)
        Me.bRemoveBlankRows.TabIndex = 12
        Me.bRemoveBlankRows.Text = "Remove blank rows"
        Me.bRemoveBlankRows.UseVisualStyleBackColor = True
        '
        'lbBatch
        '
        Me.lbBatch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbBatch.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbBatch.FormattingEnabled = True
        Me.lbBatch.IntegralHeight = False
        Me.lbBatch.ItemHeight = 15
        Me.lbBatch.Location = New System.Drawing.Point(65, 48)
        Me.lbBatch.Name = "lbBatch"
        Me.lbBatch.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbBatch.Size = New System.Drawing.Size(289, 72)
        Me.lbBatch.TabIndex = 17
        '
        'bOpenBatch
        '
        Me.bOpenBatch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bOpenBatch.Image = My.Resources.Resources.Icon16_OpenFolder
        Me.bOpenBatch.Location = New System.Drawing.Point(360, 48)
        Me.bOpenBatch.Name = "bOpenBatch"
        Me.bOpenBatch.Size = New System.Drawing.Size(24, 24)
        Me.bOpenBatch.TabIndex = 19
        Me.bOpenBatch.UseVisualStyleBackColor = True
        '
        'lblBatch
        '
        Me.lblBatch.AutoSize = True
        Me.lblBatch.Location = New System.Drawing.Point(9, 48)
        Me.lblBatch.Name = "lblBatch"
        Me.lblBatch.Size = New System.Drawing.Size(38, 13)
        Me.lblBatch.TabIndex = 18
        Me.lblBatch.Text = "Batch:"
        '
        'TableImportDataForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bCancel
        Me.ClientSize = New System.Drawing.Size(546, 540)
        Me.Controls.Add(Me.bOpenBatch)
        Me.Controls.Add(Me.lblBatch)
        Me.Controls.Add(Me.lbBatch)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblEncoding)
        Me.Controls.Add(Me.cobEncoding)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lbText)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cobDelimiter)
        Me.Controls.Add(Me.bCancel)
        Me.Controls.Add(Me.bOK)
        Me.Controls.Add(Me.bcFile)
        Me.MinimumSize = New System.Drawing.Size(562, 463)
        Me.Name = "TableImportDataForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Import Data"
        Me.gbImportExtent.ResumeLayout(False)
        Me.gbImportExtent.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bcFile As BrowserControl
    Friend WithEvents bOK As Button
    Friend WithEvents bCancel As Button
    Friend WithEvents cobDelimiter As ComboBoxEnum
    Friend WithEvents Label1 As Label
    Friend WithEvents lbText As ListBox
    Friend WithEvents Label2 As Label
    Friend WithEvents lblEncoding As Label
    Friend WithEvents cobEncoding As ComboBoxEnum
    Friend WithEvents gbImportExtent As GroupBox
    Friend WithEvents rbSelectedLines As RadioButton
    Friend WithEvents rbEndOfFile As RadioButton
    Friend WithEvents Panel1 As Panel
    Friend WithEvents bReset As Button
    Friend WithEvents bFindReplace As Button
    Friend WithEvents bAutoFormatSelected As Button
    Friend WithEvents bRemoveBlankCols As Button
    Friend WithEvents bRemoveBlankRows As Button
    Friend WithEvents bAutoFormatHeader As Button
    Friend WithEvents chkbFirstRowIsHeader As CheckBox
    Friend WithEvents lbBatch As ListBox
    Friend WithEvents bOpenBatch As Button
    Friend WithEvents lblBatch As Label
End Class
End Namespace
