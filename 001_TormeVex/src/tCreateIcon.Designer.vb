Partial Class tCreateIcon
#Region "OptionsControl"
   Private Class OptionsControl
      Inherits TransctionEditorBase

      Private Sub InitializeComponent()
         Me.chkbShowGrips = New System.Windows.Forms.CheckBox()
         Me.Label1 = New System.Windows.Forms.Label()
         Me.Label2 = New System.Windows.Forms.Label()
         Me.tbIconHeight = New MainClassLibrary.NumericTextBox()
         Me.tbIconWidth = New MainClassLibrary.NumericTextBox()
         Me.Label3 = New System.Windows.Forms.Label()
         Me.chkbAlternate = New System.Windows.Forms.CheckBox()
         Me.SuspendLayout()
         '
         'chkbShowGrips
         '
         Me.chkbShowGrips.AutoSize = True
         Me.chkbShowGrips.Location = New System.Drawing.Point(47, 80)
         Me.chkbShowGrips.Name = "chkbShowGrips"
         Me.chkbShowGrips.Size = New System.Drawing.Size(78, 17)
         Me.chkbShowGrips.TabIndex = 0
         Me.chkbShowGrips.Text = "Show grips"
         Me.chkbShowGrips.UseVisualStyleBackColor = True
         '
         'Label1
         '
         Me.Label1.AutoSize = True
         Me.Label1.Location = New System.Drawing.Point(5, 29)
         Me.Label1.Name = "Label1"
         Me.Label1.Size = New System.Drawing.Size(56, 13)
         Me.Label1.TabIndex = 1
         Me.Label1.Text = "Icon width"
         '
         'Label2
         '
         Me.Label2.AutoSize = True
         Me.Label2.Location = New System.Drawing.Point(5, 6)
         Me.Label2.Name = "Label2"
         Me.Label2.Size = New System.Drawing.Size(49, 13)
         Me.Label2.TabIndex = 1
         Me.Label2.Text = "Icon height"
         '
         'tbIconHeight
         '
         Me.tbIconHeight.AllowBlank = True
         Me.tbIconHeight.ExclusiveMax = False
         Me.tbIconHeight.ExclusiveMin = False
         Me.tbIconHeight.Format = ""
         Me.tbIconHeight.Location = New System.Drawing.Point(65, 3)
         Me.tbIconHeight.Maximum = 0R
         Me.tbIconHeight.Minimum = 0R
         Me.tbIconHeight.Name = "tbIconHeight"
         Me.tbIconHeight.Size = New System.Drawing.Size(60, 20)
         Me.tbIconHeight.TabIndex = 3
         Me.tbIconHeight.Text = "16"
         Me.tbIconHeight.UseRange = MainClassLibrary.UseRangeEnum.None
         '
         'tbIconWidth
         '
         Me.tbIconWidth.AllowBlank = True
         Me.tbIconWidth.ExclusiveMax = False
         Me.tbIconWidth.ExclusiveMin = False
         Me.tbIconWidth.Format = ""
         Me.tbIconWidth.Location = New System.Drawing.Point(65, 26)
         Me.tbIconWidth.Maximum = 128R
         Me.tbIconWidth.Minimum = 9R
         Me.tbIconWidth.Name = "tbIconWidth"
         Me.tbIconWidth.Size = New System.Drawing.Size(60, 20)
         Me.tbIconWidth.TabIndex = 2
         Me.tbIconWidth.Text = "16"
         Me.tbIconWidth.UseRange = MainClassLibrary.UseRangeEnum.Both
         '
         'Label3
         '
         Me.Label3.AutoSize = True
         Me.Label3.Location = New System.Drawing.Point(5, 6)
         Me.Label3.Name = "Label3"
         Me.Label3.Size = New System.Drawing.Size(60, 13)
         Me.Label3.TabIndex = 4
         Me.Label3.Text = "Icon height"
         '
         'chkbAlternate
         '
         Me.chkbAlternate.AutoSize = True
         Me.chkbAlternate.Checked = True
         Me.chkbAlternate.CheckState = System.Windows.Forms.CheckState.Checked
         Me.chkbAlternate.Location = New System.Drawing.Point(47, 57)
         Me.chkbAlternate.Name = "chkbAlternate"
         Me.chkbAlternate.Size = New System.Drawing.Size(73, 17)
         Me.chkbAlternate.TabIndex = 5
         Me.chkbAlternate.Text = "Alternate"
         Me.chkbAlternate.UseVisualStyleBackColor = True
         '
         'OptionsControl1
         '
         Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
         Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
         Me.Controls.Add(Me.chkbAlternate)
         Me.Controls.Add(Me.Label3)
         Me.Controls.Add(Me.tbIconWidth)
         Me.Controls.Add(Me.tbIconHeight)
         Me.Controls.Add(Me.Label1)
         Me.Controls.Add(Me.chkbShowGrips)
         Me.Name = "OptionsControl1"
         Me.Size = New System.Drawing.Size(128, 100)
         Me.ResumeLayout(False)
         Me.PerformLayout()

      End Sub

      Public Sub New()
         InitializeComponent()
      End Sub


      Friend WithEvents Label3 As Label
      Friend WithEvents chkbAlternate As CheckBox
      Friend WithEvents chkbShowGrips As CheckBox
      Friend WithEvents Label1 As Label
      Friend WithEvents Label2 As Label
      Friend WithEvents tbIconHeight As Mainclasslibrary.NumericTextBox
      Friend WithEvents tbIconWidth As Mainclasslibrary.NumericTextBox

      Public Overrides ReadOnly Property ConsolePreProcessKeyMessages As Boolean
         Get
            Return True
         End Get
      End Property

   End Class
#End Region
End Class
