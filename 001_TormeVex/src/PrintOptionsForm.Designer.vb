<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PrintOptionsForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PrintOptionsForm))
        Me.bClose = New System.Windows.Forms.Button()
        Me.propertyEditor = New MainClassLibrary.PropertyEditor.Container()
        Me.bEditPrinterSettings = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lbLayouts = New System.Windows.Forms.ListBox()
        Me.bPrintMultiple = New System.Windows.Forms.Button()
        Me.RichTextBox2 = New System.Windows.Forms.RichTextBox()
        Me.SuspendLayout()
        '
        'bClose
        '
        Me.bClose.Location = New System.Drawing.Point(423, 535)
        Me.bClose.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(112, 35)
        Me.bClose.TabIndex = 0
        Me.bClose.Text = "Close"
        Me.bClose.UseVisualStyleBackColor = True
        '
        'propertyEditor
        '
        Me.propertyEditor.AutoScroll = True
        Me.propertyEditor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.propertyEditor.Location = New System.Drawing.Point(18, 38)
        Me.propertyEditor.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.propertyEditor.Name = "propertyEditor"
        Me.propertyEditor.Size = New System.Drawing.Size(508, 170)
        Me.propertyEditor.SuppressBindingUpdate = False
        Me.propertyEditor.SuppressItemChangeEvents = False
        Me.propertyEditor.TabIndex = 1
        '
        'bEditPrinterSettings
        '
        Me.bEditPrinterSettings.Image = My.Resources.Resources.Icon_Properties
        Me.bEditPrinterSettings.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bEditPrinterSettings.Location = New System.Drawing.Point(23, 535)
        Me.bEditPrinterSettings.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.bEditPrinterSettings.Name = "bEditPrinterSettings"
        Me.bEditPrinterSettings.Size = New System.Drawing.Size(172, 35)
        Me.bEditPrinterSettings.TabIndex = 38
        Me.bEditPrinterSettings.Text = "Printer properties"
        Me.bEditPrinterSettings.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.bEditPrinterSettings.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 14)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 20)
        Me.Label1.TabIndex = 39
        Me.Label1.Text = "Options"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 216)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(153, 20)
        Me.Label2.TabIndex = 40
        Me.Label2.Text = "Print multiple layouts"
        '
        'lbLayouts
        '
        Me.lbLayouts.FormattingEnabled = True
        Me.lbLayouts.IntegralHeight = False
        Me.lbLayouts.ItemHeight = 20
        Me.lbLayouts.Location = New System.Drawing.Point(17, 241)
        Me.lbLayouts.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.lbLayouts.Name = "lbLayouts"
        Me.lbLayouts.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbLayouts.Size = New System.Drawing.Size(506, 182)
        Me.lbLayouts.TabIndex = 41
        '
        'bPrintMultiple
        '
        Me.bPrintMultiple.Image = CType(resources.GetObject("bPrintMultiple.Image"), System.Drawing.Image)
        Me.bPrintMultiple.Location = New System.Drawing.Point(21, 435)
        Me.bPrintMultiple.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.bPrintMultiple.Name = "bPrintMultiple"
        Me.bPrintMultiple.Size = New System.Drawing.Size(70, 35)
        Me.bPrintMultiple.TabIndex = 42
        Me.bPrintMultiple.UseVisualStyleBackColor = True
        '
        'RichTextBox2
        '
        Me.RichTextBox2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RichTextBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.25!)
        Me.RichTextBox2.ForeColor = System.Drawing.SystemColors.GrayText
        Me.RichTextBox2.Location = New System.Drawing.Point(101, 435)
        Me.RichTextBox2.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.RichTextBox2.Name = "RichTextBox2"
        Me.RichTextBox2.ReadOnly = True
        Me.RichTextBox2.Size = New System.Drawing.Size(424, 94)
        Me.RichTextBox2.TabIndex = 43
        Me.RichTextBox2.Text = "Printing multiple layouts will cause selected layouts to aquire all settings from " &
    "the primary layout."
        '
        'PrintOptionsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(549, 596)
        Me.Controls.Add(Me.RichTextBox2)
        Me.Controls.Add(Me.bPrintMultiple)
        Me.Controls.Add(Me.lbLayouts)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.bEditPrinterSettings)
        Me.Controls.Add(Me.propertyEditor)
        Me.Controls.Add(Me.bClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PrintOptionsForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Print Options"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bClose As Button
    Friend WithEvents propertyEditor As MainClassLibrary.PropertyEditor.Container
    Friend WithEvents bEditPrinterSettings As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Public WithEvents lbLayouts As ListBox
    Friend WithEvents bPrintMultiple As Button
    Friend WithEvents RichTextBox2 As RichTextBox
End Class
