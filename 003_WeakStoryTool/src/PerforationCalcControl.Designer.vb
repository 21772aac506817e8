<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PerforationCalcControl
    Inherits System.Windows.Forms.UserControl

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
        Me.lblStoryHeight = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.bClearOpenings = New System.Windows.Forms.Button()
        Me.lblOpening = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.tbHeight = New MainClassLibrary.TextBoxWithUnits()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tbWidth = New MainClassLibrary.TextBoxWithUnits()
        Me.bAdd = New System.Windows.Forms.Button()
        Me.lbOpenings = New MainClassLibrary.ListBox()
        Me.lblSummary = New System.Windows.Forms.Label()
        Me.gbSelectedWalls = New MainClassLibrary.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbMaxHeight = New MainClassLibrary.TextBoxWithUnits()
        Me.tbMinHeight = New MainClassLibrary.TextBoxWithUnits()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tbLongestWall = New MainClassLibrary.TextBoxWithUnits()
        Me.tbShortestWall = New MainClassLibrary.TextBoxWithUnits()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbLevelHeight = New MainClassLibrary.TextBoxWithUnits()
        Me.bApply = New System.Windows.Forms.Button()
        Me.bClose = New System.Windows.Forms.Button()
        Me.gbSelectedWalls.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblStoryHeight
        '
        Me.lblStoryHeight.ForeColor = System.Drawing.Color.Black
        Me.lblStoryHeight.Location = New System.Drawing.Point(6, 29)
        Me.lblStoryHeight.Margin = New System.Windows.Forms.Padding(3)
        Me.lblStoryHeight.Name = "lblStoryHeight"
        Me.lblStoryHeight.Size = New System.Drawing.Size(169, 20)
        Me.lblStoryHeight.TabIndex = 48
        Me.lblStoryHeight.Text = "Floor to ceiling height of level (H)"
        Me.lblStoryHeight.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.Label7.Location = New System.Drawing.Point(3, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(156, 15)
        Me.Label7.TabIndex = 47
        Me.Label7.Text = "Calculate Perforation Data"
        '
        'bClearOpenings
        '
        Me.bClearOpenings.Image = Global.WeakStoryTool.My.Resources.Resources.Icon16_Delete
        Me.bClearOpenings.Location = New System.Drawing.Point(187, 294)
        Me.bClearOpenings.Name = "bClearOpenings"
        Me.bClearOpenings.Size = New System.Drawing.Size(23, 23)
        Me.bClearOpenings.TabIndex = 46
        Me.bClearOpenings.TabStop = False
        Me.bClearOpenings.UseVisualStyleBackColor = True
        '
        'lblOpening
        '
        Me.lblOpening.AutoSize = True
        Me.lblOpening.Location = New System.Drawing.Point(6, 152)
        Me.lblOpening.Name = "lblOpening"
        Me.lblOpening.Size = New System.Drawing.Size(55, 13)
        Me.lblOpening.TabIndex = 45
        Me.lblOpening.Text = "Openings:"
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Location = New System.Drawing.Point(6, 343)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(233, 50)
        Me.lblStatus.TabIndex = 44
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(3, 328)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(40, 13)
        Me.Label6.TabIndex = 43
        Me.Label6.Text = "Status:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(138, 299)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(15, 13)
        Me.Label5.TabIndex = 42
        Me.Label5.Text = "H"
        '
        'tbHeight
        '
        Me.tbHeight.AllowBlank = True
        Me.tbHeight.DefaultUnitsString = "ft"
        Me.tbHeight.ExclusiveMax = False
        Me.tbHeight.ExclusiveMin = True
        Me.tbHeight.Format = "auto"
        Me.tbHeight.IsIntegralValue = False
        Me.tbHeight.Location = New System.Drawing.Point(87, 295)
        Me.tbHeight.Maximum = 0.0R
        Me.tbHeight.Minimum = 0.0R
        Me.tbHeight.Name = "tbHeight"
        Me.tbHeight.Size = New System.Drawing.Size(50, 20)
        Me.tbHeight.TabIndex = 35
        Me.tbHeight.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(56, 299)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(29, 13)
        Me.Label4.TabIndex = 41
        Me.Label4.Text = "W  x"
        '
        'tbWidth
        '
        Me.tbWidth.AllowBlank = True
        Me.tbWidth.DefaultUnitsString = "ft"
        Me.tbWidth.ExclusiveMax = False
        Me.tbWidth.ExclusiveMin = True
        Me.tbWidth.Format = "auto"
        Me.tbWidth.IsIntegralValue = False
        Me.tbWidth.Location = New System.Drawing.Point(6, 295)
        Me.tbWidth.Maximum = 0.0R
        Me.tbWidth.Minimum = 0.0R
        Me.tbWidth.Name = "tbWidth"
        Me.tbWidth.Size = New System.Drawing.Size(50, 20)
        Me.tbWidth.TabIndex = 34
        Me.tbWidth.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'bAdd
        '
        Me.bAdd.Location = New System.Drawing.Point(216, 294)
        Me.bAdd.Name = "bAdd"
        Me.bAdd.Size = New System.Drawing.Size(23, 23)
        Me.bAdd.TabIndex = 37
        Me.bAdd.Text = "+"
        Me.bAdd.UseVisualStyleBackColor = True
        '
        'lbOpenings
        '
        Me.lbOpenings.DataSource = Nothing
        Me.lbOpenings.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lbOpenings.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbOpenings.FormattingEnabled = True
        Me.lbOpenings.ItemHeight = 18
        Me.lbOpenings.Location = New System.Drawing.Point(6, 201)
        Me.lbOpenings.Name = "lbOpenings"
        Me.lbOpenings.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbOpenings.Size = New System.Drawing.Size(233, 76)
        Me.lbOpenings.TabIndex = 40
        Me.lbOpenings.TabStop = False
        '
        'lblSummary
        '
        Me.lblSummary.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSummary.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSummary.Location = New System.Drawing.Point(6, 168)
        Me.lblSummary.Name = "lblSummary"
        Me.lblSummary.Size = New System.Drawing.Size(233, 30)
        Me.lblSummary.TabIndex = 39
        Me.lblSummary.Text = "Total Area:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Total Width:"
        '
        'gbSelectedWalls
        '
        Me.gbSelectedWalls.Controls.Add(Me.Label1)
        Me.gbSelectedWalls.Controls.Add(Me.Label3)
        Me.gbSelectedWalls.Controls.Add(Me.tbMaxHeight)
        Me.gbSelectedWalls.Controls.Add(Me.tbMinHeight)
        Me.gbSelectedWalls.Controls.Add(Me.Label8)
        Me.gbSelectedWalls.Controls.Add(Me.tbLongestWall)
        Me.gbSelectedWalls.Controls.Add(Me.tbShortestWall)
        Me.gbSelectedWalls.Controls.Add(Me.Label2)
        Me.gbSelectedWalls.Location = New System.Drawing.Point(6, 62)
        Me.gbSelectedWalls.Name = "gbSelectedWalls"
        Me.gbSelectedWalls.Size = New System.Drawing.Size(233, 83)
        Me.gbSelectedWalls.TabIndex = 38
        Me.gbSelectedWalls.TabStop = False
        Me.gbSelectedWalls.Text = "Selected walls (0) total"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(144, 48)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(16, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "to"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(144, 22)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(16, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "to"
        '
        'tbMaxHeight
        '
        Me.tbMaxHeight.AllowBlank = True
        Me.tbMaxHeight.DefaultUnitsString = "ft"
        Me.tbMaxHeight.ExclusiveMax = False
        Me.tbMaxHeight.ExclusiveMin = False
        Me.tbMaxHeight.Format = "auto"
        Me.tbMaxHeight.IsIntegralValue = False
        Me.tbMaxHeight.Location = New System.Drawing.Point(162, 45)
        Me.tbMaxHeight.Maximum = 0.0R
        Me.tbMaxHeight.Minimum = 0.0R
        Me.tbMaxHeight.Name = "tbMaxHeight"
        Me.tbMaxHeight.ReadOnly = True
        Me.tbMaxHeight.Size = New System.Drawing.Size(50, 20)
        Me.tbMaxHeight.TabIndex = 10
        Me.tbMaxHeight.TabStop = False
        Me.tbMaxHeight.UseRange = MainClassLibrary.UseRangeEnum.None
        '
        'tbMinHeight
        '
        Me.tbMinHeight.AllowBlank = True
        Me.tbMinHeight.DefaultUnitsString = "ft"
        Me.tbMinHeight.ExclusiveMax = False
        Me.tbMinHeight.ExclusiveMin = False
        Me.tbMinHeight.Format = "auto"
        Me.tbMinHeight.IsIntegralValue = False
        Me.tbMinHeight.Location = New System.Drawing.Point(88, 45)
        Me.tbMinHeight.Maximum = 0.0R
        Me.tbMinHeight.Minimum = 0.0R
        Me.tbMinHeight.Name = "tbMinHeight"
        Me.tbMinHeight.ReadOnly = True
        Me.tbMinHeight.Size = New System.Drawing.Size(50, 20)
        Me.tbMinHeight.TabIndex = 8
        Me.tbMinHeight.TabStop = False
        Me.tbMinHeight.UseRange = MainClassLibrary.UseRangeEnum.None
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(11, 48)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(71, 13)
        Me.Label8.TabIndex = 9
        Me.Label8.Text = "Height range:"
        '
        'tbLongestWall
        '
        Me.tbLongestWall.AllowBlank = True
        Me.tbLongestWall.DefaultUnitsString = "ft"
        Me.tbLongestWall.ExclusiveMax = False
        Me.tbLongestWall.ExclusiveMin = False
        Me.tbLongestWall.Format = "auto"
        Me.tbLongestWall.IsIntegralValue = False
        Me.tbLongestWall.Location = New System.Drawing.Point(162, 19)
        Me.tbLongestWall.Maximum = 0.0R
        Me.tbLongestWall.Minimum = 0.0R
        Me.tbLongestWall.Name = "tbLongestWall"
        Me.tbLongestWall.ReadOnly = True
        Me.tbLongestWall.Size = New System.Drawing.Size(50, 20)
        Me.tbLongestWall.TabIndex = 6
        Me.tbLongestWall.TabStop = False
        Me.tbLongestWall.UseRange = MainClassLibrary.UseRangeEnum.None
        '
        'tbShortestWall
        '
        Me.tbShortestWall.AllowBlank = True
        Me.tbShortestWall.DefaultUnitsString = "ft"
        Me.tbShortestWall.ExclusiveMax = False
        Me.tbShortestWall.ExclusiveMin = False
        Me.tbShortestWall.Format = "auto"
        Me.tbShortestWall.IsIntegralValue = False
        Me.tbShortestWall.Location = New System.Drawing.Point(88, 19)
        Me.tbShortestWall.Maximum = 0.0R
        Me.tbShortestWall.Minimum = 0.0R
        Me.tbShortestWall.Name = "tbShortestWall"
        Me.tbShortestWall.ReadOnly = True
        Me.tbShortestWall.Size = New System.Drawing.Size(50, 20)
        Me.tbShortestWall.TabIndex = 4
        Me.tbShortestWall.TabStop = False
        Me.tbShortestWall.UseRange = MainClassLibrary.UseRangeEnum.None
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(73, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Length range:"
        '
        'tbLevelHeight
        '
        Me.tbLevelHeight.AllowBlank = True
        Me.tbLevelHeight.DefaultUnitsString = "ft"
        Me.tbLevelHeight.ExclusiveMax = False
        Me.tbLevelHeight.ExclusiveMin = False
        Me.tbLevelHeight.Format = "auto"
        Me.tbLevelHeight.IsIntegralValue = False
        Me.tbLevelHeight.Location = New System.Drawing.Point(181, 29)
        Me.tbLevelHeight.Maximum = 0.0R
        Me.tbLevelHeight.Minimum = 0.0R
        Me.tbLevelHeight.Name = "tbLevelHeight"
        Me.tbLevelHeight.ReadOnly = True
        Me.tbLevelHeight.Size = New System.Drawing.Size(58, 20)
        Me.tbLevelHeight.TabIndex = 36
        Me.tbLevelHeight.TabStop = False
        Me.tbLevelHeight.UseRange = MainClassLibrary.UseRangeEnum.None
        '
        'bApply
        '
        Me.bApply.Location = New System.Drawing.Point(164, 396)
        Me.bApply.Name = "bApply"
        Me.bApply.Size = New System.Drawing.Size(75, 23)
        Me.bApply.TabIndex = 49
        Me.bApply.Text = "Apply"
        Me.bApply.UseVisualStyleBackColor = True
        '
        'bClose
        '
        Me.bClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bClose.Font = New System.Drawing.Font("Arial Unicode MS", 6.0!, System.Drawing.FontStyle.Bold)
        Me.bClose.Location = New System.Drawing.Point(227, 3)
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(20, 20)
        Me.bClose.TabIndex = 50
        Me.bClose.Text = "X"
        Me.bClose.UseVisualStyleBackColor = True
        '
        'PerforationCalcControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.bClose)
        Me.Controls.Add(Me.bApply)
        Me.Controls.Add(Me.lblStoryHeight)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.bClearOpenings)
        Me.Controls.Add(Me.lblOpening)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.tbHeight)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.tbWidth)
        Me.Controls.Add(Me.bAdd)
        Me.Controls.Add(Me.lbOpenings)
        Me.Controls.Add(Me.lblSummary)
        Me.Controls.Add(Me.gbSelectedWalls)
        Me.Controls.Add(Me.tbLevelHeight)
        Me.Name = "PerforationCalcControl"
        Me.Size = New System.Drawing.Size(250, 430)
        Me.gbSelectedWalls.ResumeLayout(False)
        Me.gbSelectedWalls.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStoryHeight As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents bClearOpenings As System.Windows.Forms.Button
    Friend WithEvents lblOpening As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents tbHeight As MainClassLibrary.TextBoxWithUnits
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tbWidth As MainClassLibrary.TextBoxWithUnits
    Friend WithEvents bAdd As System.Windows.Forms.Button
    Friend WithEvents lbOpenings As MainClassLibrary.ListBox
    Friend WithEvents lblSummary As System.Windows.Forms.Label
    Friend WithEvents gbSelectedWalls As MainClassLibrary.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tbMaxHeight As MainClassLibrary.TextBoxWithUnits
    Friend WithEvents tbMinHeight As MainClassLibrary.TextBoxWithUnits
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents tbLongestWall As MainClassLibrary.TextBoxWithUnits
    Friend WithEvents tbShortestWall As MainClassLibrary.TextBoxWithUnits
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbLevelHeight As MainClassLibrary.TextBoxWithUnits
    Friend WithEvents bApply As System.Windows.Forms.Button
    Friend WithEvents bClose As System.Windows.Forms.Button

End Class
