<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits MainClassLibrary.ApplicationFramework.MainForm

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.MenuStrip = New System.Windows.Forms.MenuStrip()
        Me.lFileMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.bNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.bOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.bClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.bImport = New System.Windows.Forms.ToolStripMenuItem()
        Me.bImportShape = New System.Windows.Forms.ToolStripMenuItem()
        Me.bImportWalls = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.bSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.bSaveAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.bPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.bExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.WindowsMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.bCascade = New System.Windows.Forms.ToolStripMenuItem()
        Me.bTileVertical = New System.Windows.Forms.ToolStripMenuItem()
        Me.bTileHorizontal = New System.Windows.Forms.ToolStripMenuItem()
        Me.bCloseAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.bCADCommands = New System.Windows.Forms.ToolStripMenuItem()
        Me.bReportBug = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.bAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.bReleaseNotes = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStrip = New System.Windows.Forms.ToolStrip()
        Me.bNew1 = New System.Windows.Forms.ToolStripButton()
        Me.bOpen1 = New System.Windows.Forms.ToolStripButton()
        Me.bSave1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.bPrint1 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.bView0 = New System.Windows.Forms.ToolStripButton()
        Me.bView1 = New System.Windows.Forms.ToolStripButton()
        Me.bView2 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.bAutoAnalyze = New System.Windows.Forms.ToolStripButton()
        Me.bAnalyze = New System.Windows.Forms.ToolStripButton()
        Me.bView3 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.lblAnnoScale = New System.Windows.Forms.ToolStripLabel()
        Me.tbAnnoScale = New MainClassLibrary.NumericValidationToolStripTextBox()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.lblBuildingStatus = New System.Windows.Forms.ToolStripLabel()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.lStatusStrip = New MainClassLibrary.StatusStrip()
        Me.bAppendixA = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.bFAQ = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip.SuspendLayout()
        Me.ToolStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip
        '
        Me.MenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lFileMenu, Me.WindowsMenu, Me.HelpMenu})
        Me.MenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip.MdiWindowListItem = Me.WindowsMenu
        Me.MenuStrip.Name = "MenuStrip"
        Me.MenuStrip.Size = New System.Drawing.Size(1039, 24)
        Me.MenuStrip.TabIndex = 5
        Me.MenuStrip.Text = "MenuStrip"
        '
        'lFileMenu
        '
        Me.lFileMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.bNew, Me.bOpen, Me.bClose, Me.ToolStripSeparator3, Me.bImport, Me.ToolStripSeparator12, Me.bSave, Me.bSaveAs, Me.ToolStripSeparator4, Me.bPrint, Me.ToolStripSeparator5, Me.bExit})
        Me.lFileMenu.ImageTransparentColor = System.Drawing.SystemColors.ActiveBorder
        Me.lFileMenu.Name = "lFileMenu"
        Me.lFileMenu.Size = New System.Drawing.Size(37, 20)
        Me.lFileMenu.Text = "&File"
        '
        'bNew
        '
        Me.bNew.Image = CType(resources.GetObject("bNew.Image"), System.Drawing.Image)
        Me.bNew.ImageTransparentColor = System.Drawing.Color.Black
        Me.bNew.Name = "bNew"
        Me.bNew.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.bNew.Size = New System.Drawing.Size(146, 22)
        Me.bNew.Text = "&New"
        '
        'bOpen
        '
        Me.bOpen.Image = CType(resources.GetObject("bOpen.Image"), System.Drawing.Image)
        Me.bOpen.ImageTransparentColor = System.Drawing.Color.Black
        Me.bOpen.Name = "bOpen"
        Me.bOpen.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.bOpen.Size = New System.Drawing.Size(146, 22)
        Me.bOpen.Text = "&Open"
        '
        'bClose
        '
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(152, 22)
        Me.bClose.Text = "&Close"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(143, 6)
        '
        'bImport
        '
        Me.bImport.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.bImportShape, Me.bImportWalls})
        Me.bImport.Image = CType(resources.GetObject("bImport.Image"), System.Drawing.Image)
        Me.bImport.Name = "bImport"
        Me.bImport.Size = New System.Drawing.Size(146, 22)
        Me.bImport.Text = "Import"
        '
        'bImportShape
        '
        Me.bImportShape.Image = My.Resources.Resources.Icon16_EditLevelShape
        Me.bImportShape.Name = "bImportShape"
        Me.bImportShape.Size = New System.Drawing.Size(150, 22)
        Me.bImportShape.Text = "Shape of Level"
        '
        'bImportWalls
        '
        Me.bImportWalls.Image = My.Resources.Resources.Icon16_NewShearwall
        Me.bImportWalls.Name = "bImportWalls"
        Me.bImportWalls.Size = New System.Drawing.Size(150, 22)
        Me.bImportWalls.Text = "Shearwalls"
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(143, 6)
        '
        'bSave
        '
        Me.bSave.Image = CType(resources.GetObject("bSave.Image"), System.Drawing.Image)
        Me.bSave.ImageTransparentColor = System.Drawing.Color.Black
        Me.bSave.Name = "bSave"
        Me.bSave.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.bSave.Size = New System.Drawing.Size(146, 22)
        Me.bSave.Text = "&Save"
        '
        'bSaveAs
        '
        Me.bSaveAs.Name = "bSaveAs"
        Me.bSaveAs.Size = New System.Drawing.Size(146, 22)
        Me.bSaveAs.Text = "Save &As"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(143, 6)
        '
        'bPrint
        '
        Me.bPrint.Image = CType(resources.GetObject("bPrint.Image"), System.Drawing.Image)
        Me.bPrint.ImageTransparentColor = System.Drawing.Color.Black
        Me.bPrint.Name = "bPrint"
        Me.bPrint.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.P), System.Windows.Forms.Keys)
        Me.bPrint.Size = New System.Drawing.Size(146, 22)
        Me.bPrint.Text = "&Print"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(143, 6)
        '
        'bExit
        '
        Me.bExit.Name = "bExit"
        Me.bExit.Size = New System.Drawing.Size(146, 22)
        Me.bExit.Text = "E&xit"
        '
        'WindowsMenu
        '
        Me.WindowsMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.bCascade, Me.bTileVertical, Me.bTileHorizontal, Me.bCloseAll})
        Me.WindowsMenu.Name = "WindowsMenu"
        Me.WindowsMenu.Size = New System.Drawing.Size(68, 20)
        Me.WindowsMenu.Text = "&Windows"
        '
        'bCascade
        '
        Me.bCascade.Name = "bCascade"
        Me.bCascade.Size = New System.Drawing.Size(151, 22)
        Me.bCascade.Text = "&Cascade"
        '
        'bTileVertical
        '
        Me.bTileVertical.Name = "bTileVertical"
        Me.bTileVertical.Size = New System.Drawing.Size(151, 22)
        Me.bTileVertical.Text = "Tile &Vertical"
        '
        'bTileHorizontal
        '
        Me.bTileHorizontal.Name = "bTileHorizontal"
        Me.bTileHorizontal.Size = New System.Drawing.Size(151, 22)
        Me.bTileHorizontal.Text = "Tile &Horizontal"
        '
        'bCloseAll
        '
        Me.bCloseAll.Name = "bCloseAll"
        Me.bCloseAll.Size = New System.Drawing.Size(151, 22)
        Me.bCloseAll.Text = "C&lose All"
        '
        'HelpMenu
        '
        Me.HelpMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.bCADCommands, Me.bReportBug, Me.ToolStripSeparator7, Me.bFAQ, Me.bAppendixA, Me.bReleaseNotes, Me.ToolStripSeparator2, Me.bAbout})
        Me.HelpMenu.Name = "HelpMenu"
        Me.HelpMenu.Size = New System.Drawing.Size(44, 20)
        Me.HelpMenu.Text = "&Help"
        '
        'bCADCommands
        '
        Me.bCADCommands.Name = "bCADCommands"
        Me.bCADCommands.Size = New System.Drawing.Size(197, 22)
        Me.bCADCommands.Text = "CAD commands"
        '
        'bReportBug
        '
        Me.bReportBug.Name = "bReportBug"
        Me.bReportBug.Size = New System.Drawing.Size(197, 22)
        Me.bReportBug.Text = "Report bug"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(194, 6)
        '
        'bAbout
        '
        Me.bAbout.Name = "bAbout"
        Me.bAbout.Size = New System.Drawing.Size(197, 22)
        Me.bAbout.Text = "&About"
        '
        'bReleaseNotes
        '
        Me.bReleaseNotes.Name = "bReleaseNotes"
        Me.bReleaseNotes.Size = New System.Drawing.Size(197, 22)
        Me.bReleaseNotes.Text = "&Release Notes"
        '
        'ToolStrip
        '
        Me.ToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.bNew1, Me.bOpen1, Me.bSave1, Me.ToolStripSeparator1, Me.bPrint1, Me.ToolStripSeparator10, Me.bView0, Me.bView1, Me.bView2, Me.ToolStripSeparator6, Me.bAutoAnalyze, Me.bAnalyze, Me.bView3, Me.ToolStripSeparator11, Me.lblAnnoScale, Me.tbAnnoScale, Me.ToolStripSeparator9, Me.lblBuildingStatus})
        Me.ToolStrip.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip.Name = "ToolStrip"
        Me.ToolStrip.Size = New System.Drawing.Size(1039, 25)
        Me.ToolStrip.TabIndex = 6
        Me.ToolStrip.Text = "ToolStrip"
        '
        'bNew1
        '
        Me.bNew1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.bNew1.Image = CType(resources.GetObject("bNew1.Image"), System.Drawing.Image)
        Me.bNew1.ImageTransparentColor = System.Drawing.Color.Black
        Me.bNew1.Name = "bNew1"
        Me.bNew1.Size = New System.Drawing.Size(23, 22)
        Me.bNew1.Text = "New"
        '
        'bOpen1
        '
        Me.bOpen1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.bOpen1.Image = CType(resources.GetObject("bOpen1.Image"), System.Drawing.Image)
        Me.bOpen1.ImageTransparentColor = System.Drawing.Color.Black
        Me.bOpen1.Name = "bOpen1"
        Me.bOpen1.Size = New System.Drawing.Size(23, 22)
        Me.bOpen1.Text = "Open"
        '
        'bSave1
        '
        Me.bSave1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.bSave1.Image = CType(resources.GetObject("bSave1.Image"), System.Drawing.Image)
        Me.bSave1.ImageTransparentColor = System.Drawing.Color.Black
        Me.bSave1.Name = "bSave1"
        Me.bSave1.Size = New System.Drawing.Size(23, 22)
        Me.bSave1.Text = "Save"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'bPrint1
        '
        Me.bPrint1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.bPrint1.Image = CType(resources.GetObject("bPrint1.Image"), System.Drawing.Image)
        Me.bPrint1.ImageTransparentColor = System.Drawing.Color.Black
        Me.bPrint1.Name = "bPrint1"
        Me.bPrint1.Size = New System.Drawing.Size(23, 22)
        Me.bPrint1.Text = "Print"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(6, 25)
        '
        'bView0
        '
        Me.bView0.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.bView0.Image = CType(resources.GetObject("bView0.Image"), System.Drawing.Image)
        Me.bView0.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.bView0.Name = "bView0"
        Me.bView0.Size = New System.Drawing.Size(51, 22)
        Me.bView0.Text = "General"
        '
        'bView1
        '
        Me.bView1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.bView1.Image = CType(resources.GetObject("bView1.Image"), System.Drawing.Image)
        Me.bView1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.bView1.Name = "bView1"
        Me.bView1.Size = New System.Drawing.Size(70, 22)
        Me.bView1.Text = "Assemblies"
        '
        'bView2
        '
        Me.bView2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.bView2.Image = CType(resources.GetObject("bView2.Image"), System.Drawing.Image)
        Me.bView2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.bView2.Name = "bView2"
        Me.bView2.Size = New System.Drawing.Size(43, 22)
        Me.bView2.Text = "Levels"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'bAutoAnalyze
        '
        Me.bAutoAnalyze.CheckOnClick = True
        Me.bAutoAnalyze.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.bAutoAnalyze.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.bAutoAnalyze.Name = "bAutoAnalyze"
        Me.bAutoAnalyze.Size = New System.Drawing.Size(83, 22)
        Me.bAutoAnalyze.Text = "Auto-Analyze"
        '
        'bAnalyze
        '
        Me.bAnalyze.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.bAnalyze.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.bAnalyze.Name = "bAnalyze"
        Me.bAnalyze.Size = New System.Drawing.Size(52, 22)
        Me.bAnalyze.Text = "Analyze"
        '
        'bView3
        '
        Me.bView3.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.bView3.Image = CType(resources.GetObject("bView3.Image"), System.Drawing.Image)
        Me.bView3.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.bView3.Name = "bView3"
        Me.bView3.Size = New System.Drawing.Size(62, 22)
        Me.bView3.Text = "Summary"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(6, 25)
        '
        'lblAnnoScale
        '
        Me.lblAnnoScale.Name = "lblAnnoScale"
        Me.lblAnnoScale.Size = New System.Drawing.Size(100, 22)
        Me.lblAnnoScale.Text = "Annotation Scale:"
        '
        'tbAnnoScale
        '
        Me.tbAnnoScale.AllowBlank = False
        Me.tbAnnoScale.ExclusiveMax = False
        Me.tbAnnoScale.ExclusiveMin = True
        Me.tbAnnoScale.Format = ""
        Me.tbAnnoScale.Maximum = 0R
        Me.tbAnnoScale.Minimum = 0R
        Me.tbAnnoScale.Name = "tbAnnoScale"
        Me.tbAnnoScale.Size = New System.Drawing.Size(50, 25)
        Me.tbAnnoScale.Text = "200"
        Me.tbAnnoScale.ToolTipText = ""
        Me.tbAnnoScale.UseRange = MainClassLibrary.UseRangeEnum.Minimum
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(6, 25)
        '
        'lblBuildingStatus
        '
        Me.lblBuildingStatus.Name = "lblBuildingStatus"
        Me.lblBuildingStatus.Size = New System.Drawing.Size(89, 22)
        Me.lblBuildingStatus.Text = "Building Status:"
        '
        'lStatusStrip
        '
        Me.lStatusStrip.BlinkingInterval = 500
        Me.lStatusStrip.LabelText = "tsl1"
        Me.lStatusStrip.Location = New System.Drawing.Point(0, 575)
        Me.lStatusStrip.Name = "lStatusStrip"
        Me.lStatusStrip.Size = New System.Drawing.Size(1039, 22)
        Me.lStatusStrip.TabIndex = 30
        Me.lStatusStrip.Text = "StatusStrip1"
        '
        'bAppendixA
        '
        Me.bAppendixA.Name = "bAppendixA"
        Me.bAppendixA.Size = New System.Drawing.Size(197, 22)
        Me.bAppendixA.Text = "FEMA P807 Appendix A"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(194, 6)
        '
        'bFAQ
        '
        Me.bFAQ.Name = "bFAQ"
        Me.bFAQ.Size = New System.Drawing.Size(197, 22)
        Me.bFAQ.Text = "FAQ"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1039, 597)
        Me.Controls.Add(Me.lStatusStrip)
        Me.Controls.Add(Me.ToolStrip)
        Me.Controls.Add(Me.MenuStrip)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip
        Me.Name = "MainForm"
        Me.Text = "Weak Story Tool"
        Me.Controls.SetChildIndex(Me.MenuStrip, 0)
        Me.Controls.SetChildIndex(Me.ToolStrip, 0)
        Me.Controls.SetChildIndex(Me.lStatusStrip, 0)
        Me.MenuStrip.ResumeLayout(False)
        Me.MenuStrip.PerformLayout()
        Me.ToolStrip.ResumeLayout(False)
        Me.ToolStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#Region "Menu"
    Friend WithEvents HelpMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bCloseAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WindowsMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bCascade As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bTileVertical As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bTileHorizontal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents bPrint1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents bNew1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents bOpen1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents bSave1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents bPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents bExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents bSaveAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lFileMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents bSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStrip As System.Windows.Forms.MenuStrip
#End Region

#Region "Status Strip"
    Friend WithEvents lStatusStrip As MainClassLibrary.StatusStrip
    Friend WithEvents lblBuildingStatus As System.Windows.Forms.ToolStripLabel
#End Region
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents bView0 As System.Windows.Forms.ToolStripButton
    Friend WithEvents bView3 As System.Windows.Forms.ToolStripButton
    Friend WithEvents bView1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents bView2 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblAnnoScale As System.Windows.Forms.ToolStripLabel
    Friend WithEvents tbAnnoScale As MainClassLibrary.NumericValidationToolStripTextBox
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents bImport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bImportShape As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bImportWalls As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents bAnalyze As System.Windows.Forms.ToolStripButton
    Friend WithEvents bAutoAnalyze As System.Windows.Forms.ToolStripButton
    Friend WithEvents bReleaseNotes As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bCADCommands As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents bReportBug As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bAppendixA As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents bFAQ As System.Windows.Forms.ToolStripMenuItem
End Class
