<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DataGridViewOptionsForm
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
    Friend WithEvents bHeaderFont As System.Windows.Forms.Button
    Friend WithEvents bCellFont As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cobUnits As MainClassLibrary.ComboBoxEnum
    Friend WithEvents tbNumberFormat As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkbIncludeHeader As System.Windows.Forms.CheckBox
    Friend WithEvents chkbVectorsSeparated As System.Windows.Forms.CheckBox
    Friend WithEvents dgvPanel As System.Windows.Forms.Panel

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DataGridViewOptionsForm))
        Me.bOK = New System.Windows.Forms.Button()
        Me.bCancel = New System.Windows.Forms.Button()
        Me.dgvPanel = New System.Windows.Forms.Panel()
        Me.bHeaderFont = New System.Windows.Forms.Button()
        Me.bCellFont = New System.Windows.Forms.Button()
        Me.gbCopyMode = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cobUnits = New ComboBoxEnum()
        Me.chkbVectorsSeparated = New System.Windows.Forms.CheckBox()
        Me.chkbIncludeHeader = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbNumberFormat = New System.Windows.Forms.TextBox()
        Me.gbCopyMode.SuspendLayout()
        Me.SuspendLayout()
        '
        'bOK
        '
        Me.bOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bOK.Location = New System.Drawing.Point(684, 306)
        Me.bOK.Name = "bOK"
        Me.bOK.Size = New System.Drawing.Size(60, 23)
        Me.bOK.TabIndex = 2
        Me.bOK.Text = "OK"
        Me.bOK.UseVisualStyleBackColor = True
        '
        'bCancel
        '
        Me.bCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bCancel.Location = New System.Drawing.Point(750, 306)
        Me.bCancel.Name = "bCancel"
        Me.bCancel.Size = New System.Drawing.Size(56, 23)
        Me.bCancel.TabIndex = 3
        Me.bCancel.Text = "Cancel"
        Me.bCancel.UseVisualStyleBackColor = True
        '
        'dgvPanel
        '
        Me.dgvPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvPanel.Location = New System.Drawing.Point(15, 12)
        Me.dgvPanel.Name = "dgvPanel"
        Me.dgvPanel.Size = New System.Drawing.Size(623, 316)
        Me.dgvPanel.TabIndex = 4
        '
        'bHeaderFont
        '
        Me.bHeaderFont.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bHeaderFont.Image = CType(resources.GetObject("bHeaderFont.Image"), System.Drawing.Image)
        Me.bHeaderFont.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bHeaderFont.Location = New System.Drawing.Point(644, 12)
        Me.bHeaderFont.Name = "bHeaderFont"
        Me.bHeaderFont.Size = New System.Drawing.Size(162, 23)
        Me.bHeaderFont.TabIndex = 5
        Me.bHeaderFont.Text = "Header Font"
        Me.bHeaderFont.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bHeaderFont.UseVisualStyleBackColor = True
        '
        'bCellFont
        '
        Me.bCellFont.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bCellFont.Image = CType(resources.GetObject("bCellFont.Image"), System.Drawing.Image)
        Me.bCellFont.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bCellFont.Location = New System.Drawing.Point(644, 41)
        Me.bCellFont.Name = "bCellFont"
        Me.bCellFont.Size = New System.Drawing.Size(162, 23)
        Me.bCellFont.TabIndex = 7
        Me.bCellFont.Text = "Cell Font"
        Me.bCellFont.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bCellFont.UseVisualStyleBackColor = True
        '
        'gbCopyMode
        '
        Me.gbCopyMode.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbCopyMode.Controls.Add(Me.tbNumberFormat)
        Me.gbCopyMode.Controls.Add(Me.Label2)
        Me.gbCopyMode.Controls.Add(Me.Label1)
        Me.gbCopyMode.Controls.Add(Me.cobUnits)
        Me.gbCopyMode.Controls.Add(Me.chkbVectorsSeparated)
        Me.gbCopyMode.Controls.Add(Me.chkbIncludeHeader)
        Me.gbCopyMode.Location = New System.Drawing.Point(644, 70)
        Me.gbCopyMode.Name = "gbCopyMode"
        Me.gbCopyMode.Size = New System.Drawing.Size(162, 152)
        Me.gbCopyMode.TabIndex = 1
        Me.gbCopyMode.TabStop = False
        Me.gbCopyMode.Text = "Copy Options"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 90)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(34, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Units:"
        '
        'cobUnits
        '
        Me.cobUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobUnits.FormattingEnabled = True
        Me.cobUnits.Location = New System.Drawing.Point(48, 87)
        Me.cobUnits.Name = "cobUnits"
        Me.cobUnits.SelectedEnumValue = Nothing
        Me.cobUnits.Size = New System.Drawing.Size(108, 21)
        Me.cobUnits.TabIndex = 3
        '
        'chkbVectorsSeparated
        '
        Me.chkbVectorsSeparated.CheckAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkbVectorsSeparated.Checked = True
        Me.chkbVectorsSeparated.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbVectorsSeparated.Location = New System.Drawing.Point(13, 44)
        Me.chkbVectorsSeparated.Name = "chkbVectorsSeparated"
        Me.chkbVectorsSeparated.Size = New System.Drawing.Size(136, 37)
        Me.chkbVectorsSeparated.TabIndex = 2
        Me.chkbVectorsSeparated.Text = "Vector components in separate columns"
        Me.chkbVectorsSeparated.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkbVectorsSeparated.UseVisualStyleBackColor = True
        '
        'chkbIncludeHeader
        '
        Me.chkbIncludeHeader.AutoSize = True
        Me.chkbIncludeHeader.Checked = True
        Me.chkbIncludeHeader.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbIncludeHeader.Location = New System.Drawing.Point(13, 21)
        Me.chkbIncludeHeader.Name = "chkbIncludeHeader"
        Me.chkbIncludeHeader.Size = New System.Drawing.Size(99, 17)
        Me.chkbIncludeHeader.TabIndex = 0
        Me.chkbIncludeHeader.Text = "Include Header"
        Me.chkbIncludeHeader.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 117)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(79, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Number format:"
        '
        'tbNumberFormat
        '
        Me.tbNumberFormat.Location = New System.Drawing.Point(93, 114)
        Me.tbNumberFormat.Name = "tbNumberFormat"
        Me.tbNumberFormat.Size = New System.Drawing.Size(63, 20)
        Me.tbNumberFormat.TabIndex = 6
        '
        'DataGridViewOptionsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(818, 341)
        Me.Controls.Add(Me.bCellFont)
        Me.Controls.Add(Me.bHeaderFont)
        Me.Controls.Add(Me.dgvPanel)
        Me.Controls.Add(Me.bCancel)
        Me.Controls.Add(Me.bOK)
        Me.Controls.Add(Me.gbCopyMode)
        Me.MinimizeBox = False
        Me.Name = "DataGridViewOptionsForm"
        Me.Text = "Options"
        Me.gbCopyMode.ResumeLayout(False)
        Me.gbCopyMode.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gbCopyMode As System.Windows.Forms.GroupBox
    Friend WithEvents bOK As System.Windows.Forms.Button
    Friend WithEvents bCancel As System.Windows.Forms.Button

End Class
