' Drives the per-level shearwall editing view: a level selector, a tab hosting the document's
' shared CadPanel, a tab holding a shearwall grid, and floating editor controls stacked inside the
' CAD panel. OnParentChanged does the wiring. On attach it hooks document and panel events,
' restores the remembered level (or the ground level) and docks the panel into its tab. On detach
' it undoes this and remembers the active level. Level changes from the combo or the cycle button
' go into Document.ActiveLevel, whose Changing/Changed events move the per-level subscription and
' rebind the grid and command states. ShowControl and DisposeControl keep the showingControl bits
' in step with the four overlay fields. Paginate prints each level, passing PrintContextArgs for
' SetupPrintContext to apply.
Imports MainClassLibrary
Imports MainClassLibrary.Printing
Imports TormeVex

Public Class LevelsControl
    Implements IPrintContextProvider

    ''' <summary>
    ''' Holds what SetupPrintContext restores before a page is drawn: the level, the view mode, and
    ''' whether the CAD panel (True) or the grid (False) is being printed. It travels inside the
    ''' pagination args as an Object and is cast back with DirectCast.
    ''' </summary>
    Private Class PrintContextArgs
        Public Sub New(ByVal controlIsCadPanel As Boolean, lev As LevelBase, ByVal viewMode As ViewModeEnum)
            Me.controlIsCadPanel = controlIsCadPanel
            Me.viewMode = viewMode
            level = lev
        End Sub
        Public level As LevelBase
        Public viewMode As ViewModeEnum
        Public controlIsCadPanel As Boolean
    End Class

    ''' <summary>
    ''' Created by SetupDataView on the first attach only; isDGVInit stops it from being built and
    ''' added to the tab a second time.
    ''' </summary>
    Friend dgvShearwalls As DataGridView
    Private isDGVInit As Boolean

#Region " Control Display Management "
    ''' <summary>
    ''' Each overlay has its own bit, so showingControl can record several at once, and none is 0.
    ''' For example, the shearwall editor plus the perforation calculator is 1 Or 8 = 9.
    ''' </summary>
    <Flags()> _
    Public Enum ControlTypeEnum
        none
        shearWallPropertiesEditor = 1
        backboneChartControl = 2
        levelPropertiesControl = 4
        perforationCalc = 8
    End Enum

    ''' <summary>
    ''' Saved when the control is detached, so that reattaching restores the same level instead of
    ''' going back to the ground level.
    ''' </summary>
    Private prevActiveLevel As LevelBase
    Friend showingControl As ControlTypeEnum = ControlTypeEnum.none
    Friend backboneChartControl As BackboneChartControl
    Friend levelPropertiesControl As LevelPropertiesControl
    Friend perforationCalcControl As PerforationCalcControl
    Friend shearwallPropertiesControl As ShearwallPropertiesControl

    ''' <summary>
    ''' Hooked only to the current active level's Changed event. It refreshes the status text and
    ''' the chart, then drops a ceiling assembly selection when the active level is not the bottom
    ''' level.
    ''' </summary>
    Private Sub ActiveLevel_Changed(sender As Object, e As ObjectChangedEventArgs)
        If Document.ActiveLevel IsNot Nothing Then _
            lblStatus.Text = Document.ActiveLevel.Status

        If Me.backboneChartControl IsNot Nothing Then _
            Me.backboneChartControl.RefreshChart(False)

        If Document.ActiveAssembly IsNot Nothing Then
            ' And on the flags value is nonzero when the IsCeiling bit is set, and VB treats that
            ' as True.
            If Document.ActiveAssembly.AssemblyType And SheathingAssembly.AssemblyTypeEnum.IsCeiling Then
                If Document.ActiveLevel.LevelType <> LevelTypeEnum.Bottom Then _
                    Document.ActiveAssembly = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs after the document has switched levels. Building_ActiveLevelChanging has already
    ''' unhooked the old level, so only the new level's Changed is added here, keeping one
    ''' subscription at a time.
    ''' </summary>
    Private Sub Building_ActiveLevelChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim lev As LevelBase = Document.ActiveLevel
        If lev Is Nothing Then Return

        Me.lblStatus.Text = lev.Status

        ' Keeps the combo in step when the level is changed elsewhere, such as by Paginate or
        ' SetupPrintContext.
        Me.cobSelectedLevel.SelectedItem = Document.ActiveLevel

        AddHandler Document.ActiveLevel.Changed, AddressOf ActiveLevel_Changed

        Dim panel As CadPanel = Document.CadPanel

        ' Drawing a level outline is allowed only on a non-bottom level that has no CadShape yet.
        ' CadPanel_ListChanged recomputes this after an outline is drawn.
        panel.GetCommandTransactor("Level").Enabled = _
            lev.LevelType <> LevelTypeEnum.Bottom AndAlso _
            lev.CadShape Is Nothing

        ' Shearwalls cannot be placed on the top level.
        panel.GetCommandTransactor("Shearwall").Enabled = _
            lev IsNot Nothing AndAlso _
            lev.LevelType <> LevelTypeEnum.Top

        If Me.backboneChartControl IsNot Nothing Then _
            Me.backboneChartControl.RefreshChart(False)

        Me.dgvShearwalls.DataSource = lev.Shearwalls

        ' The simplified overturning reduction can be edited only for middle levels. For top and
        ' bottom levels the column stays read-only.
        dgvShearwalls.Columns("Used Simplified OT Reduction").ReadOnly = _
            lev.LevelType <> LevelTypeEnum.Middle
    End Sub

    ''' <summary>
    ''' Unhooks the outgoing level before the switch. Otherwise every level visited would keep
    ''' raising ActiveLevel_Changed into this control.
    ''' </summary>
    Private Sub Building_ActiveLevelChanging(ByVal sender As Object, ByVal e As EventArgs)
        If Document.ActiveLevel IsNot Nothing Then _
            RemoveHandler Document.ActiveLevel.Changed, AddressOf ActiveLevel_Changed
    End Sub

    ''' <summary>
    ''' Fires when entities in the panel's current list change. Beyond the refreshes, it
    ''' re-evaluates the Level command, because drawing a level shape makes CadShape non-null and
    ''' should then disable it.
    ''' </summary>
    Private Sub CadPanel_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        If Me.backboneChartControl IsNot Nothing Then _
            Me.backboneChartControl.RefreshChart(False)

        If Me.levelPropertiesControl IsNot Nothing Then Me.levelPropertiesControl.UpdateROProperties()

        Dim lev As LevelBase = Document.ActiveLevel
        If lev Is Nothing Then Return

        Dim panel As CadPanel = Document.CadPanel

        panel.GetCommandTransactor("Level").Enabled = _
            lev.LevelType <> LevelTypeEnum.Bottom AndAlso _
            lev.CadShape Is Nothing
    End Sub

    Private Sub CadPanel_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Me.backboneChartControl IsNot Nothing Then _
            Me.backboneChartControl.RefreshChart(False)
    End Sub

    ''' <summary>
    ''' Left click steps forward and right click steps back, wrapping at the ends. For example, with
    ''' 3 levels, a left click at index 2 goes to 0 and a right click at index 0 goes to 2.
    ''' </summary>
    Private Sub bCycleLevel_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles bCycleLevel.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If Me.cobSelectedLevel.SelectedIndex = (Me.cobSelectedLevel.Items.Count - 1) Then
                Me.cobSelectedLevel.SelectedIndex = 0
            Else
                Me.cobSelectedLevel.SelectedIndex += 1
            End If

            ' Setting SelectedIndex in code does not raise SelectionChangeCommitted, so the
            ' handler is called directly to push the new level into the document.
            cobSelectedLevel_SelectionChangeCommitted(sender, e)

        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            If Me.cobSelectedLevel.SelectedIndex = 0 Then
                Me.cobSelectedLevel.SelectedIndex = (Me.cobSelectedLevel.Items.Count - 1)
            Else
                Me.cobSelectedLevel.SelectedIndex -= 1
            End If

            cobSelectedLevel_SelectionChangeCommitted(sender, e)
        End If
    End Sub

    Private Sub cobSelectedLevel_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles cobSelectedLevel.SelectionChangeCommitted
        ' Assigning ActiveLevel raises the document's level-change events, which then update the
        ' grid, the commands and the status text through Building_ActiveLevelChanged.
        Document.ActiveLevel = DirectCast(Me.cobSelectedLevel.SelectedItem, LevelBase)
    End Sub

    ''' <summary>
    ''' Removes, disposes and clears each overlay whose bit is in tp, then re-lays out the rest. The
    ''' bits are toggled with Xor, so tp should hold only bits that are currently shown; an unset
    ''' bit would be switched on.
    ''' </summary>
    Public Sub DisposeControl(tp As ControlTypeEnum)
        showingControl = showingControl Xor tp

        If tp And ControlTypeEnum.backboneChartControl Then
            Document.CadPanel.Controls.Remove(backboneChartControl)
            backboneChartControl.Dispose()
            backboneChartControl = Nothing
        End If

        If tp And ControlTypeEnum.levelPropertiesControl Then
            Document.CadPanel.Controls.Remove(levelPropertiesControl)
            levelPropertiesControl.Dispose()
            levelPropertiesControl = Nothing
        End If

        If tp And ControlTypeEnum.perforationCalc Then
            Document.CadPanel.Controls.Remove(perforationCalcControl)
            perforationCalcControl.Dispose()
            perforationCalcControl = Nothing
        End If

        If tp And ControlTypeEnum.shearWallPropertiesEditor Then
            Document.CadPanel.Controls.Remove(shearwallPropertiesControl)
            shearwallPropertiesControl.Dispose()
            shearwallPropertiesControl = Nothing
        End If

        UpdateControlPositions()
    End Sub
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Switches between the attached and detached states. isInit records which state the control is
    ''' in, so teardown runs only after a completed setup.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        MyBase.OnParentChanged(e)

        If Me.Parent Is Nothing Then
            If Me.isInit Then
                ' Passing the whole showingControl value disposes every overlay that is showing in
                ' one call and leaves the flags at none.
                DisposeControl(showingControl)

                cobSelectedLevel.DataSource = Nothing

                RemoveHandler Document.ActiveLevelChanged, AddressOf Building_ActiveLevelChanged
                RemoveHandler Document.ActiveLevelChanging, AddressOf Building_ActiveLevelChanging

                Dim panel As CadPanel = Document.CadPanel

                ' Pending panel transactions are flushed while the handlers and the active level
                ' are still in place, before the panel leaves this tab.
                panel.FlushAllTransactions()

                prevActiveLevel = Document.ActiveLevel

                If Document.ActiveLevel IsNot Nothing Then _
                    RemoveHandler Document.ActiveLevel.Changed, AddressOf ActiveLevel_Changed

                RemoveHandler panel.CurrentEntityList.ListChanged, AddressOf CadPanel_ListChanged
                RemoveHandler panel.SelectionChanged, AddressOf CadPanel_SelectionChanged

                ' The CadPanel belongs to the document, not to this control. It is only taken out
                ' of the tab here, not disposed, so it can be hosted again on the next attach.
                Me.tpShearwallLayout.Controls.Remove(panel)

                Me.isInit = False
            End If
        Else
            If Not Me.isDGVInit Then SetupDataView()
            ' The column starts read-only; Building_ActiveLevelChanged later unlocks it for middle
            ' levels.
            dgvShearwalls.Columns("Used Simplified OT Reduction").ReadOnly = True

            cobSelectedLevel.DataSource = Document.Levels
            ' Clearing the DataSource on detach also clears DisplayMember, so it is set again.
            cobSelectedLevel.DisplayMember = "Description"
            cobSelectedLevel.SelectedItem = Document.ActiveLevel

            ' These handlers are hooked before ActiveLevel is assigned below, so a change raised
            ' by that assignment reaches Building_ActiveLevelChanged.
            AddHandler Document.ActiveLevelChanged, AddressOf Building_ActiveLevelChanged
            AddHandler Document.ActiveLevelChanging, AddressOf Building_ActiveLevelChanging

            Dim panel As CadPanel = Document.CadPanel

            ' On the first attach no level has been remembered yet, so the ground level becomes
            ' active.
            If prevActiveLevel Is Nothing Then
                Document.ActiveLevel = Document.GroundLevel
            Else
                Document.ActiveLevel = prevActiveLevel
            End If

            AddHandler panel.CurrentEntityList.ListChanged, AddressOf CadPanel_ListChanged
            AddHandler panel.SelectionChanged, AddressOf CadPanel_SelectionChanged

            Dim lev As LevelBase = Document.ActiveLevel

            If lev IsNot Nothing Then
                ' Removing before adding leaves exactly one subscription, even if
                ' Building_ActiveLevelChanged already hooked this level during the assignment
                ' above.
                RemoveHandler lev.Changed, AddressOf ActiveLevel_Changed
                AddHandler lev.Changed, AddressOf ActiveLevel_Changed
            End If

            ' These are the same rules as in the level-change handlers, with a null check added
            ' because no level may be active here.
            panel.GetCommandTransactor("Level").Enabled = _
                lev IsNot Nothing AndAlso _
                lev.LevelType <> LevelTypeEnum.Bottom AndAlso _
                lev.CadShape Is Nothing

            panel.GetCommandTransactor("Shearwall").Enabled = _
                lev IsNot Nothing AndAlso _
                lev.LevelType <> LevelTypeEnum.Top

            ' Block definition and insertion are turned off while the panel is hosted in this
            ' view.
            panel.GetCommandTransactor("DefineBlock").Enabled = False
            panel.GetCommandTransactor("InsertBlock").Enabled = False

            panel.Open()
            panel.Dock = DockStyle.Fill
            panel.ZoomExtents(False)
            panel.Close()

            Me.tpShearwallLayout.Controls.Add(panel)

            ' The shearwall editor is always shown on attach. UpdateControlPositions measures from
            ' it, so it must exist before any other overlay is positioned.
            ShowControl(ControlTypeEnum.shearWallPropertiesEditor)
            ' Set last, so a detach only tears down state that was fully set up.
            isInit = True
        End If
    End Sub

    Private Sub SetupDataView()
        dgvShearwalls = New DataGridView(Document)
        dgvShearwalls.Name = "dgvShearwalls"
        dgvShearwalls.Dock = DockStyle.Fill
        dgvShearwalls.AllowUserToDeleteRows = False
        tpShearwallTable.Controls.Add(dgvShearwalls)

        Dim tmp As New List(Of DataGridViewColumn)

        ' The first argument is the column name that Columns(...) lookups use. Renaming "Used
        ' Simplified OT Reduction" also requires changing the two lookups in OnParentChanged and
        ' Building_ActiveLevelChanged.
        tmp.Add(New TextBoxColumn("Name", "Name", "", True, Nothing, Nothing), False)
        tmp.Add(New TextBoxColumn("Input Status", "Status", "", True, Nothing, Nothing), False)
        ' The assembly column takes its drop-down choices from the document's SheathingAssemblies
        ' collection.
        tmp.Add(New ComboBoxColumn("Assembly", "SheathingAssembly", _
                                   Document.SheathingAssemblies, "", False), False)
        tmp.Add(New VectorColumn("Point0", "Point0", "0'-0 0/0""", "", True, Nothing, Nothing), False)
        tmp.Add(New VectorColumn("Point1", "Point1", "0'-0 0/0""", "", True, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Length", "Length", "0'-0 0/0""", "", True, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Angle", "AngleUI", "0.#", "", True, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New CheckBoxColumn("Override Story Height", "OverrideHeight", "", False, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Height", "Height", "0'-0 0/0""", "", False, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New CheckBoxColumn("Removed During Retrofit", "IsRemovedDuringRetrofit", "", False, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Open Area", "SumOpenArea", "auto", "", False, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Length Full-Height", "SumFullHeight", "0'-0 0/0""", "", False, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Hold-Down Strength", "HoldDownStrength", "#,##0", "", False, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Gravity Levels", "GravityLevels", "0", "", False, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New CheckBoxColumn("Used Simplified OT Reduction", "UseSimplifiedQot", "", False, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Gravity Area Load", "GravityAreaLoad", "auto", "", False, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Gravity Trib. Width", "GravityTribWidth", "0'-0 0/0""", "", False, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Gravity Load", "GravityLoad", "0.0", "", True, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Qperf", "FactorQperf", "0.00", "", True, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Qot", "FactorQot", "0.00", "", True, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("Qot*Qperf", "FactorQtotal", "0.00", "", True, Nothing, Nothing, Nothing, Nothing), False)
        tmp.Add(New NumericTextBoxColumn("djh exponent", "FactorDh", "0.00", "", True, Nothing, Nothing, Nothing, Nothing), False)

        dgvShearwalls.AddColumnRange(tmp)

        isDGVInit = True
    End Sub

    ''' <summary>
    ''' Returns early if any bit of tp is already shown. Select Case matches single bit values only,
    ''' so tp should be one member; a combined value would create nothing yet still set its bits.
    ''' </summary>
    Public Sub ShowControl(ByVal tp As ControlTypeEnum)
        If (showingControl And tp) > 0 Then Return

        Select Case tp
            Case ControlTypeEnum.shearWallPropertiesEditor
                shearwallPropertiesControl = New ShearwallPropertiesControl()
                shearwallPropertiesControl.levelsControl = Me
                shearwallPropertiesControl.Name = "ShearwallPropertiesControl"
                shearwallPropertiesControl.Anchor = Windows.Forms.AnchorStyles.Top Or Windows.Forms.AnchorStyles.Left
                Document.CadPanel.Controls.Add(shearwallPropertiesControl)
                shearwallPropertiesControl.SyncCadPanelViewMode()

            Case ControlTypeEnum.backboneChartControl
                backboneChartControl = New BackboneChartControl()
                backboneChartControl.levelsControl = Me
                backboneChartControl.Name = "BackboneChartControl"
                backboneChartControl.Cursor = Cursors.Arrow
                backboneChartControl.Anchor = Windows.Forms.AnchorStyles.Top Or Windows.Forms.AnchorStyles.Left
                Document.CadPanel.Controls.Add(backboneChartControl)

            Case ControlTypeEnum.levelPropertiesControl
                levelPropertiesControl = New LevelPropertiesControl()
                levelPropertiesControl.levelsControl = Me
                levelPropertiesControl.Name = "LevelPropertiesControl"
                levelPropertiesControl.Cursor = Cursors.Arrow
                levelPropertiesControl.Anchor = Windows.Forms.AnchorStyles.Top Or Windows.Forms.AnchorStyles.Left
                Document.CadPanel.Controls.Add(levelPropertiesControl)

            Case ControlTypeEnum.perforationCalc
                perforationCalcControl = New PerforationCalcControl()
                ' The perforation calculator gets the shearwall editor instance that exists at
                ' this moment, so the editor has to be shown first for this reference to be set.
                perforationCalcControl.shearwallPropertiesControl = shearwallPropertiesControl
                perforationCalcControl.levelsControl = Me
                perforationCalcControl.Name = "PerforationCalcControl"
                perforationCalcControl.Cursor = Cursors.Arrow
                perforationCalcControl.Anchor = Windows.Forms.AnchorStyles.Top Or Windows.Forms.AnchorStyles.Left
                Document.CadPanel.Controls.Add(perforationCalcControl)

        End Select

        showingControl = showingControl Or tp

        UpdateControlPositions()
    End Sub

    ''' <summary>
    ''' Lays out the overlays left to right, starting at the shearwall editor's top-right corner.
    ''' For example, with the editor's Right at 300 and a 200-wide perforation calculator, that
    ''' control goes at x=300 and the next shown one at x=500. The editor must exist whenever any
    ''' bit is set.
    ''' </summary>
    Private Sub UpdateControlPositions()
        If showingControl = ControlTypeEnum.none Then Return

        Dim y As Integer = shearwallPropertiesControl.Top, x As Integer = shearwallPropertiesControl.Right

        For Each tmpControl As Control In _
        New Control() {perforationCalcControl, levelPropertiesControl, _
                       backboneChartControl}
            ' Overlays that are not shown have Nothing in their fields and take no space in the
            ' row.
            If tmpControl Is Nothing Then Continue For

            tmpControl.Location = New System.Drawing.Point(x, y)

            x += tmpControl.Width
        Next
    End Sub
#Region " Printing "
    ''' <summary>
    ''' Each level is made active in turn so that the CAD panel and the grid show its data, which
    ''' leaves the last level active when printing ends.
    ''' </summary>
    Friend Overrides Sub Paginate(e As MainClassLibrary.Printing.PrintPageEventArgs)
        ' /////////////////////////////////////////////////////////////////
        ' NOTE:
        '
        '   The wall layout of the bottom level is printed in the report both
        '   BEFORE RETROFIT and AFTER RETROFIT, to provide a visual comparison
        '   of the two.
        '

        Dim textBrush As System.Drawing.SolidBrush = Document.textBrush

        ' A single title object is reused: its Text is overwritten before each layout or table
        ' page.
        Dim pArgs As New PrintTitleArgs(textBrush, DocumentForm.fontHeader1, "")

        For Each lev As LevelBase In Document.Levels
            Document.ActiveLevel = lev

            e.PendingPage.AddText(lev.Description, DocumentForm.fontHeader1, textBrush)

            e.PendingPage.AddText("Evaluation Log:", DocumentForm.fontHeader2, _
                    Document.textBrush, 2)

            e.PendingPage.AddText(LevelBase.GetEvaluationLog(lev), DocumentForm.fontLog, Document.textBrush, 1)
            '--------------------------------------------------------------------------------------------------
            'Wall Layout page
            '--------------------------------------------------------------------------------------------------
            If Document.IncludeInReport And DocumentForm.IncludeInReportEnum.WallLayout Then
                pArgs.Text = lev.Description
                ' Top levels get only their description as the title, and the bottom level's first
                ' layout is labelled as before retrofit.
                If lev.LevelType <> LevelTypeEnum.Top Then _
                    pArgs.Text &= " wall layout"

                If lev.LevelType = LevelTypeEnum.Bottom Then _
                    pArgs.Text &= " before retrofit"

                ' The layout receives this control together with a PrintContextArgs asking for the
                ' CAD panel view of this level in BeforeRetrofit mode; SetupPrintContext applies
                ' that context.
                Document.CadPanel.CurrentLayout.Paginate(e, New TormeVex.Layout.PaginationArgs( _
                                                         Me, New PrintContextArgs(True, lev, ViewModeEnum.BeforeRetrofit), pArgs))

                e.AddPage()
            End If
            '--------------------------------------------------------------------------------------------------
            'Shearwall table page
            '--------------------------------------------------------------------------------------------------
            If lev.LevelType <> LevelTypeEnum.Top Then
                If Document.IncludeInReport And DocumentForm.IncludeInReportEnum.WallTable Then
                    pArgs.Text = lev.Description & " shearwall table"
                    Me.dgvShearwalls.Paginate(e, New DataGridView.PaginationArgs( _
                            Me, New PrintContextArgs(False, lev, ViewModeEnum.BeforeRetrofit), pArgs, 1))
                End If
                '--------------------------------------------------------------------------------------------------
                'Wall layout after retrofit page
                '--------------------------------------------------------------------------------------------------
                If Document.IncludeInReport And DocumentForm.IncludeInReportEnum.WallLayout Then
                    ' Only the bottom level prints a second layout, in AfterRetrofit mode, for the
                    ' comparison the note above describes.
                    If lev.LevelType = LevelTypeEnum.Bottom Then
                        pArgs.Text = lev.Description & " wall layout after retrofit"
                        Document.CadPanel.CurrentLayout.Paginate(e, New TormeVex.Layout.PaginationArgs( _
                                                                 Me, New PrintContextArgs(True, lev, ViewModeEnum.AfterRetrofit), pArgs))

                        e.AddPage()

                    ElseIf e.PendingPage.CursorY <> e.MarginBounds.Top Then
                        e.AddPage()
                    End If
                End If
                '--------------------------------------------------------------------------------------------------

            End If
        Next
    End Sub

    ''' <summary>
    ''' Brings up the levels view, then switches the level and the view mode only when they differ
    ''' from the ones requested. On CAD panel pages it sets the shearwall labels to show the name on
    ''' top and the status below.
    ''' </summary>
    Public Sub SetupPrintContext(ByVal contextArgs As Object) Implements MainClassLibrary.Printing.IPrintContextProvider.SetupPrintContext
        Document.ShowControl(Global.WeakStoryTool.ControlTypeEnum.Levels)

        Dim args As PrintContextArgs = DirectCast(contextArgs, PrintContextArgs)

        ' Comparing first skips assigning the same level again, and with it the level-change
        ' handlers that assignment would trigger.
        If Document.ActiveLevel IsNot args.level Then
            Document.ActiveLevel = args.level
        End If

        If args.viewMode <> Document.CadPanel.ViewMode Then _
            Document.CadPanel.ViewMode = args.viewMode

        If args.controlIsCadPanel Then
            eShearwall.TopLabelType = ShearwallLabelTypeEnum.Name
            eShearwall.BotLabelType = ShearwallLabelTypeEnum.Status
        End If
    End Sub

#End Region

End Class
