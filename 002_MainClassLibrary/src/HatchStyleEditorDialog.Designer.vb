<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HatchStyleEditorDialog
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(HatchStyleEditorDialog))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.bOK = New Button()
        Me.bCancel = New Button()
        Me.bFillBackColor = New ColorPickerButton()
        Me.bFillForeColor = New ColorPickerButton()
        Me.cobFill = New ComboBoxEnum()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.bOK, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.bCancel, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(206, 100)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'bOK
        '
        Me.bOK.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.bOK.Location = New System.Drawing.Point(3, 3)
        Me.bOK.Name = "bOK"
        Me.bOK.Size = New System.Drawing.Size(67, 23)
        Me.bOK.TabIndex = 0
        Me.bOK.Text = "OK"
        '
        'bCancel
        '
        Me.bCancel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.bCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bCancel.Location = New System.Drawing.Point(76, 3)
        Me.bCancel.Name = "bCancel"
        Me.bCancel.Size = New System.Drawing.Size(67, 23)
        Me.bCancel.TabIndex = 1
        Me.bCancel.Text = "Cancel"
        '
        'bFillBackColor
        '
        Me.bFillBackColor.DisableAlpha = False
        Me.bFillBackColor.Image = CType(resources.GetObject("bFillBackColor.Image"), System.Drawing.Image)
        Me.bFillBackColor.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bFillBackColor.Location = New System.Drawing.Point(24, 44)
        Me.bFillBackColor.Name = "bFillBackColor"
        Me.bFillBackColor.SelectedColor = System.Drawing.Color.Black
        Me.bFillBackColor.Size = New System.Drawing.Size(93, 23)
        Me.bFillBackColor.TabIndex = 7
        Me.bFillBackColor.Text = "Back Color"
        Me.bFillBackColor.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bFillBackColor.UseVisualStyleBackColor = True
        '
        'bFillForeColor
        '
        Me.bFillForeColor.DisableAlpha = False
        Me.bFillForeColor.Image = CType(resources.GetObject("bFillForeColor.Image"), System.Drawing.Image)
        Me.bFillForeColor.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bFillForeColor.Location = New System.Drawing.Point(256, 44)
        Me.bFillForeColor.Name = "bFillForeColor"
        Me.bFillForeColor.SelectedColor = System.Drawing.Color.Black
        Me.bFillForeColor.Size = New System.Drawing.Size(93, 23)
        Me.bFillForeColor.TabIndex = 3
        Me.bFillForeColor.Text = "Fore Color"
        Me.bFillForeColor.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bFillForeColor.UseVisualStyleBackColor = True
        '
        'cobFill
        '
        Me.cobFill.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cobFill.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobFill.FormattingEnabled = True
        Me.cobFill.ItemHeight = 20
        Me.cobFill.Location = New System.Drawing.Point(24, 12)
        Me.cobFill.Name = "cobFill"
        Me.cobFill.SelectedEnumValue = Nothing
        Me.cobFill.Size = New System.Drawing.Size(325, 26)
        Me.cobFill.TabIndex = 6
        '
        'HatchStyleEditorDialog
        '
        Me.AcceptButton = Me.bOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bCancel
        Me.ClientSize = New System.Drawing.Size(364, 141)
        Me.Controls.Add(Me.bFillBackColor)
        Me.Controls.Add(Me.bFillForeColor)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.cobFill)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "HatchStyleEditorDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Hatch Style Editor"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents bOK As Button
    Friend WithEvents bCancel As Button
    Friend WithEvents bFillBackColor As ColorPickerButton
    Friend WithEvents bFillForeColor As ColorPickerButton
    Friend WithEvents cobFill As ComboBoxEnum
End Class
