Imports MainClassLibrary
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ColorSetControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
                If cadPanel IsNot Nothing Then
                    RemoveHandler cadPanel.DisplayColorsChanged, AddressOf Me.CadPanel_DisplayColorsChanged
                End If
                RemoveHandler bFore.SelectedColorChanged, AddressOf Me.bColor_SelectedColorChanged
                RemoveHandler bForeAlt.SelectedColorChanged, AddressOf Me.bColor_SelectedColorChanged
                RemoveHandler bBack.SelectedColorChanged, AddressOf Me.bColor_SelectedColorChanged
                RemoveHandler bBackAlt.SelectedColorChanged, AddressOf Me.bColor_SelectedColorChanged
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ColorSetControl))
        Me.bBack = New TormeVex.ColorSetEditor.Button()
        Me.bBackAlt = New TormeVex.ColorSetEditor.Button()
        Me.bFore = New TormeVex.ColorSetEditor.Button()
        Me.bForeAlt = New TormeVex.ColorSetEditor.Button()
        Me.cobAutoColor = New MainClassLibrary.ComboBoxEnum()
        Me.lblSingle = New System.Windows.Forms.Label()
        Me.lblEnumerate = New System.Windows.Forms.Label()
        Me.cobAutoMultiple = New MainClassLibrary.ComboBoxEnum()
        Me.SuspendLayout()
        '
        'bBack
        '
        Me.bBack.ColorBarBackColor = System.Drawing.SystemColors.Control
        Me.bBack.DialogText = "Primary back-color"
        Me.bBack.DisableAlpha = False
        Me.bBack.Image = CType(resources.GetObject("bBack.Image"), System.Drawing.Image)
        Me.bBack.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bBack.Location = New System.Drawing.Point(47, 3)
        Me.bBack.Name = "bBack"
        Me.bBack.SelectedColor = System.Drawing.Color.Black
        Me.bBack.SelectedColorIsNull = False
        Me.bBack.Size = New System.Drawing.Size(47, 23)
        Me.bBack.TabIndex = 1
        Me.bBack.Text = "Fill"
        Me.bBack.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bBack.UseVisualStyleBackColor = True
        '
        'bBackAlt
        '
        Me.bBackAlt.ColorBarBackColor = System.Drawing.SystemColors.Control
        Me.bBackAlt.DialogText = "Alternate back-color"
        Me.bBackAlt.DisableAlpha = False
        Me.bBackAlt.Image = CType(resources.GetObject("bBackAlt.Image"), System.Drawing.Image)
        Me.bBackAlt.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bBackAlt.Location = New System.Drawing.Point(148, 3)
        Me.bBackAlt.Name = "bBackAlt"
        Me.bBackAlt.SelectedColor = System.Drawing.Color.Black
        Me.bBackAlt.SelectedColorIsNull = False
        Me.bBackAlt.Size = New System.Drawing.Size(47, 23)
        Me.bBackAlt.TabIndex = 3
        Me.bBackAlt.Text = "Fill"
        Me.bBackAlt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bBackAlt.UseVisualStyleBackColor = True
        '
        'bFore
        '
        Me.bFore.ColorBarBackColor = System.Drawing.SystemColors.Control
        Me.bFore.DialogText = "Primary fore-color"
        Me.bFore.DisableAlpha = False
        Me.bFore.Image = CType(resources.GetObject("bFore.Image"), System.Drawing.Image)
        Me.bFore.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bFore.Location = New System.Drawing.Point(0, 3)
        Me.bFore.Name = "bFore"
        Me.bFore.SelectedColor = System.Drawing.Color.Black
        Me.bFore.SelectedColorIsNull = False
        Me.bFore.Size = New System.Drawing.Size(47, 23)
        Me.bFore.TabIndex = 0
        Me.bFore.Text = "Line"
        Me.bFore.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bFore.UseVisualStyleBackColor = True
        '
        'bForeAlt
        '
        Me.bForeAlt.ColorBarBackColor = System.Drawing.SystemColors.Control
        Me.bForeAlt.DialogText = "Alternate fore-color"
        Me.bForeAlt.DisableAlpha = False
        Me.bForeAlt.Image = CType(resources.GetObject("bForeAlt.Image"), System.Drawing.Image)
        Me.bForeAlt.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bForeAlt.Location = New System.Drawing.Point(100, 3)
        Me.bForeAlt.Name = "bForeAlt"
        Me.bForeAlt.SelectedColor = System.Drawing.Color.Black
        Me.bForeAlt.SelectedColorIsNull = False
        Me.bForeAlt.Size = New System.Drawing.Size(47, 23)
        Me.bForeAlt.TabIndex = 2
        Me.bForeAlt.Text = "Line"
        Me.bForeAlt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bForeAlt.UseVisualStyleBackColor = True
        '
        'cobAutoColor
        '
        Me.cobAutoColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobAutoColor.FormattingEnabled = True
        Me.cobAutoColor.Location = New System.Drawing.Point(70, 32)
        Me.cobAutoColor.Name = "cobAutoColor"
        Me.cobAutoColor.SelectedEnumValue = Nothing
        Me.cobAutoColor.Size = New System.Drawing.Size(125, 21)
        Me.cobAutoColor.TabIndex = 4
        '
        'lblSingle
        '
        Me.lblSingle.AutoSize = True
        Me.lblSingle.Location = New System.Drawing.Point(3, 35)
        Me.lblSingle.Name = "lblSingle"
        Me.lblSingle.Size = New System.Drawing.Size(39, 13)
        Me.lblSingle.TabIndex = 14
        Me.lblSingle.Text = "Single:"
        '
        'lblEnumerate
        '
        Me.lblEnumerate.AutoSize = True
        Me.lblEnumerate.Location = New System.Drawing.Point(3, 62)
        Me.lblEnumerate.Name = "lblEnumerate"
        Me.lblEnumerate.Size = New System.Drawing.Size(61, 13)
        Me.lblEnumerate.TabIndex = 16
        Me.lblEnumerate.Text = "Enumerate:"
        '
        'cobAutoMultiple
        '
        Me.cobAutoMultiple.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobAutoMultiple.FormattingEnabled = True
        Me.cobAutoMultiple.Location = New System.Drawing.Point(70, 59)
        Me.cobAutoMultiple.Name = "cobAutoMultiple"
        Me.cobAutoMultiple.SelectedEnumValue = Nothing
        Me.cobAutoMultiple.Size = New System.Drawing.Size(125, 21)
        Me.cobAutoMultiple.TabIndex = 5
        '
        'ColorSetControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblEnumerate)
        Me.Controls.Add(Me.cobAutoMultiple)
        Me.Controls.Add(Me.lblSingle)
        Me.Controls.Add(Me.cobAutoColor)
        Me.Controls.Add(Me.bBack)
        Me.Controls.Add(Me.bBackAlt)
        Me.Controls.Add(Me.bFore)
        Me.Controls.Add(Me.bForeAlt)
        Me.Name = "ColorSetControl"
        Me.Size = New System.Drawing.Size(200, 86)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bForeAlt As ColorSetEditor.Button
    Friend WithEvents bFore As ColorSetEditor.Button
    Friend WithEvents bBack As ColorSetEditor.Button
    Friend WithEvents bBackAlt As ColorSetEditor.Button
    Friend WithEvents cobAutoColor As ComboBoxEnum
    Friend WithEvents lblSingle As System.Windows.Forms.Label
    Friend WithEvents lblEnumerate As System.Windows.Forms.Label
    Friend WithEvents cobAutoMultiple As ComboBoxEnum

End Class
