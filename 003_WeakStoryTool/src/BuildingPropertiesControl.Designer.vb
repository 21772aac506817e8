Partial Class BuildingPropertiesControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tbSMS = New MainClassLibrary.NumericTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbStories = New MainClassLibrary.NumericTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tbWallWidth = New MainClassLibrary.NumericTextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblRefGeometry = New System.Windows.Forms.Label()
        Me.tbDescription = New System.Windows.Forms.RichTextBox()
        Me.bExpand = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.bCalcSms = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(103, 71)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(9, 9)
        Me.Label4.TabIndex = 33
        Me.Label4.Text = "d"
        '
        'tbSMS
        '
        Me.tbSMS.AllowBlank = False
        Me.tbSMS.BackColor = System.Drawing.Color.White
        Me.tbSMS.ExclusiveMax = False
        Me.tbSMS.ExclusiveMin = True
        Me.tbSMS.Format = ""
        Me.tbSMS.Location = New System.Drawing.Point(132, 61)
        Me.tbSMS.Maximum = 0R
        Me.tbSMS.Minimum = 0R
        Me.tbSMS.Name = "tbSMS"
        Me.tbSMS.Size = New System.Drawing.Size(50, 20)
        Me.tbSMS.TabIndex = 1
        Me.tbSMS.Text = "1"
        Me.tbSMS.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(10, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(109, 13)
        Me.Label2.TabIndex = 32
        Me.Label2.Text = "Spectral demand S   :"
        '
        'tbStories
        '
        Me.tbStories.AllowBlank = False
        Me.tbStories.ExclusiveMax = False
        Me.tbStories.ExclusiveMin = False
        Me.tbStories.Format = ""
        Me.tbStories.Location = New System.Drawing.Point(132, 35)
        Me.tbStories.Maximum = 0R
        Me.tbStories.Minimum = 2R
        Me.tbStories.Name = "tbStories"
        Me.tbStories.Size = New System.Drawing.Size(50, 20)
        Me.tbStories.TabIndex = 0
        Me.tbStories.Text = "2"
        Me.tbStories.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(10, 38)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 13)
        Me.Label1.TabIndex = 30
        Me.Label1.Text = "Number of Stories:"
        '
        'tbWallWidth
        '
        Me.tbWallWidth.AllowBlank = False
        Me.tbWallWidth.BackColor = System.Drawing.Color.White
        Me.tbWallWidth.ExclusiveMax = False
        Me.tbWallWidth.ExclusiveMin = True
        Me.tbWallWidth.Format = ""
        Me.tbWallWidth.Location = New System.Drawing.Point(132, 87)
        Me.tbWallWidth.Maximum = 8R
        Me.tbWallWidth.Minimum = 0R
        Me.tbWallWidth.Name = "tbWallWidth"
        Me.tbWallWidth.Size = New System.Drawing.Size(50, 20)
        Me.tbWallWidth.TabIndex = 3
        Me.tbWallWidth.Text = "6"
        Me.tbWallWidth.UseRange = MainClassLibrary.UseRangeEnum.Both
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(10, 90)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(110, 13)
        Me.Label3.TabIndex = 27
        Me.Label3.Text = "Typical wall thickness"
        '
        'lblRefGeometry
        '
        Me.lblRefGeometry.AutoSize = True
        Me.lblRefGeometry.ForeColor = System.Drawing.Color.Black
        Me.lblRefGeometry.Location = New System.Drawing.Point(10, 113)
        Me.lblRefGeometry.Name = "lblRefGeometry"
        Me.lblRefGeometry.Size = New System.Drawing.Size(63, 13)
        Me.lblRefGeometry.TabIndex = 26
        Me.lblRefGeometry.Text = "Description:"
        '
        'tbDescription
        '
        Me.tbDescription.DetectUrls = False
        Me.tbDescription.Location = New System.Drawing.Point(132, 113)
        Me.tbDescription.Name = "tbDescription"
        Me.tbDescription.Size = New System.Drawing.Size(313, 70)
        Me.tbDescription.TabIndex = 4
        Me.tbDescription.Text = ""
        '
        'bExpand
        '
        Me.bExpand.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bExpand.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bExpand.Image = Global.WeakStoryTool.My.Resources.Resources.Icon08_SortAscending
        Me.bExpand.Location = New System.Drawing.Point(421, 3)
        Me.bExpand.Name = "bExpand"
        Me.bExpand.Size = New System.Drawing.Size(24, 20)
        Me.bExpand.TabIndex = 5
        Me.bExpand.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(4, 6)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(115, 15)
        Me.Label5.TabIndex = 35
        Me.Label5.Text = "Building Properties"
        '
        'bCalcSms
        '
        Me.bCalcSms.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bCalcSms.Location = New System.Drawing.Point(188, 59)
        Me.bCalcSms.Name = "bCalcSms"
        Me.bCalcSms.Size = New System.Drawing.Size(145, 24)
        Me.bCalcSms.TabIndex = 2
        Me.bCalcSms.Text = "Look up Sms by zip code"
        Me.bCalcSms.UseVisualStyleBackColor = True
        '
        'BuildingPropertiesControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.bCalcSms)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.bExpand)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tbSMS)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbStories)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tbWallWidth)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblRefGeometry)
        Me.Controls.Add(Me.tbDescription)
        Me.Name = "BuildingPropertiesControl"
        Me.Size = New System.Drawing.Size(448, 186)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tbSMS As MainClassLibrary.NumericTextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbStories As MainClassLibrary.NumericTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tbWallWidth As MainClassLibrary.NumericTextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblRefGeometry As System.Windows.Forms.Label
    Friend WithEvents tbDescription As System.Windows.Forms.RichTextBox
    Friend WithEvents bExpand As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents bCalcSms As System.Windows.Forms.Button
End Class
