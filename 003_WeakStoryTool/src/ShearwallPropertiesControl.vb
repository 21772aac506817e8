' Provides a collapsible panel, hosted on a CadPanel, that shows and edits the properties of the
' shearwalls selected in the drawing. When the CAD selection changes, UpdateForSelectedEntities
' rebuilds selectedWalls from the selected eShearwall entities and loads their shared values into
' the controls, leaving a field blank or a checkbox indeterminate where the walls differ. Each
' edit handler then writes one field to every wall in selectedWalls between ActiveLevel.Open and
' Close, followed by a CadPanel.Regen. AdjustSettingsForActiveLevel refilters the sheathing
' assemblies offered in the combo box by level type and view mode. The ignoreCheckChanged and
' ignoreCadSelectionChanged flags stop programmatic control updates and mid-edit selection events
' from feeding back into these handlers.
Imports TormeVex
Imports MainClassLibrary

Public Class ShearwallPropertiesControl
    ''' <summary>
    ''' Data source of cobSheathingAssemblies, holding only the assemblies allowed for the active
    ''' level and view mode, so DrawItem indexes into this list rather than
    ''' Document.SheathingAssemblies.
    ''' </summary>
    Private lAvailableAssemblies As New MainClassLibrary.BindingList(Of SheathingAssembly)
    Private lExpanded As Boolean
    ''' <summary>
    ''' Full designer height, captured in OnParentChanged before the panel is collapsed to 116
    ''' pixels, and restored on expand.
    ''' </summary>
    Private lExpandedHeight As Int32
    ''' <summary>
    ''' True while code is setting checkboxes, radio buttons or text boxes itself, so their change
    ''' handlers return instead of writing the displayed values back to the walls.
    ''' </summary>
    Private ignoreCheckChanged As Boolean
    ''' <summary>
    ''' True while a handler has the level open for editing, so any CadPanel.SelectionChanged raised
    ''' meanwhile does not rebuild selectedWalls mid-edit.
    ''' </summary>
    Private ignoreCadSelectionChanged As Boolean

    ''' <summary>
    ''' Assigned from outside the class; it must be set before the perforation, backbone or
    ''' level-properties buttons are used or a selection update runs, since those paths dereference
    ''' it.
    ''' </summary>
    Friend levelsControl As LevelsControl
    ''' <summary>
    ''' Walls the edit handlers write to; rebuilt only by UpdateForSelectedEntities, so it holds the
    ''' last selection seen while the panel was visible.
    ''' </summary>
    Private selectedWalls As New MainClassLibrary.List(Of eShearwall)(New eShearwall() {})

    ''' <summary>
    ''' Rebuilds the assembly list and level-dependent controls. IgnoreChanges wraps the Clear and
    ''' Adds so the list's change notifications are held back until it is complete; with no active
    ''' level the list is simply left empty.
    ''' </summary>
    Private Sub AdjustSettingsForActiveLevel()
        lAvailableAssemblies.IgnoreChanges = True
        lAvailableAssemblies.Clear()

        Dim l As LevelBase = Document.ActiveLevel
        If l IsNot Nothing Then
            Dim bottom As Boolean = (l.LevelType = LevelTypeEnum.Bottom)

            ' Only the bottom level shows the before/after retrofit choice; other levels are
            ' forced back to before-retrofit with the flag set, so SyncCadPanelViewMode returns
            ' early and the CadPanel view mode is not changed here.
            ignoreCheckChanged = True
            If Not bottom Then
                rbViewBeforeRetrofit.Checked = True
            End If

            ignoreCheckChanged = False
            gbViewMode.Visible = bottom

            chkbSimplifiedQot.Visible = l.LevelType = LevelTypeEnum.Middle
            chkbRemoveDuringRetrofit.Visible = l.LevelType <> LevelTypeEnum.Middle

            ' Retrofit assemblies are offered only on the bottom level in after-retrofit view;
            ' otherwise any assembly whose AssemblyType has the Retrofit bit set is skipped.
            Dim retrofit = bottom AndAlso Document.CadPanel.ViewMode = ViewModeEnum.AfterRetrofit
            For Each assem As SheathingAssembly In Document.SheathingAssemblies
                If (retrofit OrElse (assem.AssemblyType And AssemblyTypeEnum.Retrofit) = 0) Then
                    lAvailableAssemblies.Add(assem)
                End If
            Next

            ' Shows at least 1 level: a level with 0 levels above it displays "1".
            tbLevels.Text = Math.Max(1, Document.GetNumberOfLevelsAbove(l)).ToString()
        End If

        lAvailableAssemblies.IgnoreChanges = False
    End Sub

    ''' <summary>
    ''' Copies the perforation calculator's results onto the selected walls. Length is compared
    ''' against SumW times 12 and divided by 12 for the result: Length 240 and SumW 8 give 240 &gt;
    ''' 96, so SumFullHeight becomes 240/12 - 8 = 12; if Length is 96 or less, SumFullHeight is left
    ''' as it was while SumOpenArea is still set. Ends by refreshing the panel from the selection.
    ''' </summary>
    Friend Sub ApplyPerf()
        Dim pcc As PerforationCalcControl = levelsControl.perforationCalcControl
        Document.ActiveLevel.Open()
        For Each w As eShearwall In selectedWalls
            w.SumOpenArea = pcc.SumA
            If w.Length > pcc.SumW * 12 Then
                w.SumFullHeight = w.Length / 12 - pcc.SumW
            End If
        Next
        Document.ActiveLevel.Close("")
        Document.CadPanel.Regen()
        UpdateForSelectedEntities()
    End Sub

    ''' <summary>
    ''' Toggles between the collapsed 116-pixel height and the full height. Edit-control handlers
    ''' are attached only while expanded and removed on collapse, so each is attached at most once
    ''' and hidden controls cannot push values to the walls; the panel starts collapsed with none
    ''' attached.
    ''' </summary>
    Private Sub bExpand_Click(sender As Object, e As EventArgs)
        If lExpanded Then
            Me.Height = 116
            lExpanded = False
            bExpand.Image = My.Resources.Icon08_SortDescending

            RemoveHandler bCalcPerf.Click, AddressOf bCalcPerf_Click
            RemoveHandler bMeasure.Click, AddressOf bMeasure_Click
            RemoveHandler cobBotLabel.SelectionChangeCommitted, AddressOf cobBotLabel_SelectionChangeCommitted
            RemoveHandler cobTopLabel.SelectionChangeCommitted, AddressOf cobTopLabel_SelectionChangeCommitted
            RemoveHandler chkbOverrideStory.CheckedChanged, AddressOf chkbOverrideStory_CheckedChanged
            RemoveHandler chkbRemoveDuringRetrofit.CheckedChanged, AddressOf chkbRemoveDuringRetrofit_CheckedChanged
            RemoveHandler chkbSimplifiedQot.CheckedChanged, AddressOf chkbSimplifiedQot_CheckedChanged
            RemoveHandler tbAreaLoad.Validated, AddressOf tbGravityLoad_Validated
            RemoveHandler tbHoldDownStrength.Validated, AddressOf tbHoldDownStrength_Validated
            RemoveHandler tbLevels.Validated, AddressOf tbGravityLoad_Validated
            RemoveHandler tbSumFullHeight.Validated, AddressOf tbSumFullHeight_Validated
            RemoveHandler tbSumOpenArea.Validated, AddressOf tbSumOpenArea_Validated
            RemoveHandler tbTribWidth.Validated, AddressOf tbGravityLoad_Validated
            RemoveHandler tbWallHeight.Validated, AddressOf tbWallHeight_Validated


        Else
            Me.Height = lExpandedHeight

            AddHandler bCalcPerf.Click, AddressOf bCalcPerf_Click
            AddHandler bMeasure.Click, AddressOf bMeasure_Click
            AddHandler cobBotLabel.SelectionChangeCommitted, AddressOf cobBotLabel_SelectionChangeCommitted
            AddHandler cobTopLabel.SelectionChangeCommitted, AddressOf cobTopLabel_SelectionChangeCommitted
            AddHandler chkbOverrideStory.CheckedChanged, AddressOf chkbOverrideStory_CheckedChanged
            AddHandler chkbRemoveDuringRetrofit.CheckedChanged, AddressOf chkbRemoveDuringRetrofit_CheckedChanged
            AddHandler chkbSimplifiedQot.CheckedChanged, AddressOf chkbSimplifiedQot_CheckedChanged
            AddHandler tbAreaLoad.Validated, AddressOf tbGravityLoad_Validated
            AddHandler tbHoldDownStrength.Validated, AddressOf tbHoldDownStrength_Validated
            AddHandler tbLevels.Validated, AddressOf tbGravityLoad_Validated
            AddHandler tbSumFullHeight.Validated, AddressOf tbSumFullHeight_Validated
            AddHandler tbSumOpenArea.Validated, AddressOf tbSumOpenArea_Validated
            AddHandler tbTribWidth.Validated, AddressOf tbGravityLoad_Validated
            AddHandler tbWallHeight.Validated, AddressOf tbWallHeight_Validated

            bExpand.Image = My.Resources.Icon08_SortAscending
            lExpanded = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the perforation calculator and seeds it with the active level and the current
    ''' selectedWalls; UpdateForSelectedEntities re-initializes it later while it stays shown.
    ''' </summary>
    Private Sub bCalcPerf_Click(sender As Object, e As EventArgs)
        levelsControl.ShowControl(LevelsControl.ControlTypeEnum.perforationCalc)
        levelsControl.perforationCalcControl.Init(Document.ActiveLevel, selectedWalls)
    End Sub

    ''' <summary>
    ''' Starts an interactive distance pick on the CadPanel; the result arrives later in
    ''' GetDistanceCallback, not on return from this method.
    ''' </summary>
    Private Sub bMeasure_Click(sender As Object, e As EventArgs)
        Dim f As New tGetDistance(Document.CadPanel)
        Document.CadPanel.BeginTransaction(f, New TransactionArgs(AddressOf GetDistanceCallback, Nothing))
    End Sub

    Private Sub bViewBackboneCurves_Click(sender As Object, e As EventArgs)
        levelsControl.ShowControl(LevelsControl.ControlTypeEnum.backboneChartControl)
    End Sub

    Private Sub bViewLevelProperties_Click(sender As Object, e As EventArgs)
        levelsControl.ShowControl(LevelsControl.ControlTypeEnum.levelPropertiesControl)
    End Sub

    ''' <summary>
    ''' Keeps the combo box in step when the active assembly is changed elsewhere.
    ''' </summary>
    Private Sub Building_ActiveAssemblyChanged(sender As Object, e As EventArgs)
        cobSheathingAssemblies.SelectedItem = Document.ActiveAssembly
    End Sub


    ''' <summary>
    ''' Both level and assembly-list changes alter which assemblies may be offered, so both rebuild
    ''' the filtered list.
    ''' </summary>
    Private Sub Building_ActiveLevelChanged(sender As Object, e As EventArgs)
        AdjustSettingsForActiveLevel()
    End Sub

    Private Sub Building_AssemblyListChanged(sender As Object, e As EventArgs)
        AdjustSettingsForActiveLevel()
    End Sub


    Private Sub CadPanel_SelectionChanged(sender As Object, e As EventArgs)
        If ignoreCadSelectionChanged Then
            Return
        End If

        UpdateForSelectedEntities()
    End Sub

    ''' <summary>
    ''' Only the OverrideHeight flag is written to the walls here; on checking, the height box is
    ''' prefilled with the level's StoryHeight without validation, so the walls' Height changes only
    ''' once the user commits the box and tbWallHeight_Validated runs.
    ''' </summary>
    Private Sub chkbOverrideStory_CheckedChanged(sender As Object, e As EventArgs)
        If Document IsNot Nothing Then
            If selectedWalls.Count = 0 Then
                Return
            End If

            If ignoreCheckChanged Then
                Return
            End If

            Dim l As LevelBase = Document.ActiveLevel

            If chkbOverrideStory.Checked Then
                tbWallHeight.Enabled = True
                tbWallHeight.SetNumberWithoutValidation(l.StoryHeight)
            Else
                tbWallHeight.Enabled = False
                tbWallHeight.SetTextToNull()
            End If


            l.Open()
            For Each w As eShearwall In selectedWalls
                w.OverrideHeight = chkbOverrideStory.Checked
            Next
            l.Close("")
            Document.CadPanel.Regen()
        End If
    End Sub

    ''' <summary>
    ''' Selection events are suppressed while the level is open, then the panel is refreshed once
    ''' explicitly after Regen, so the controls reflect the walls after the edit.
    ''' </summary>
    Private Sub chkbRemoveDuringRetrofit_CheckedChanged(sender As Object, e As EventArgs)
        If Document IsNot Nothing Then
            If selectedWalls.Count = 0 Then
                Return
            End If

            If ignoreCheckChanged Then
                Return
            End If

            Dim l As LevelBase = Document.ActiveLevel
            ignoreCadSelectionChanged = True
            l.Open()

            For Each w As eShearwall In selectedWalls
                w.IsRemovedDuringRetrofit = chkbRemoveDuringRetrofit.Checked
            Next
            l.Close("")
            ignoreCadSelectionChanged = False
            Document.CadPanel.Regen()

            'Need to do this because weak story indicators may only be visible when a shearwall is selected
            UpdateForSelectedEntities()
        End If
    End Sub

    Private Sub chkbSimplifiedQot_CheckedChanged(sender As Object, e As EventArgs)
        If Document IsNot Nothing Then
            If selectedWalls.Count = 0 Then
                Return
            End If

            If ignoreCheckChanged Then
                Return
            End If

            Dim l As LevelBase = Document.ActiveLevel
            ignoreCadSelectionChanged = True
            l.Open()

            For Each w As eShearwall In selectedWalls
                w.UseSimplifiedQot = chkbSimplifiedQot.Checked
            Next
            l.Close("")
            ignoreCadSelectionChanged = False
            Document.CadPanel.Regen()

            'Need to do this because weak story indicators may only be visible when a shearwall is selected
            UpdateForSelectedEntities()
        End If
    End Sub

    ''' <summary>
    ''' Owner-draws each assembly as a colored swatch plus its verbose name. With item bounds 16
    ''' pixels high the swatch is 12 by 48 at (X+2, Y+2) and the text starts at X+52. Background and
    ''' focus are drawn before the Index check, so an index of -1 still gets its background painted.
    ''' </summary>
    Private Sub cobSheathingAssemblies_DrawItem(sender As Object, e As DrawItemEventArgs)
        If (Document Is Nothing) Then
            Return
        End If

        ' Selected items get a background with luminescence shifted by 20 from the normal back
        ' color instead of the default highlight.
        If (e.State And DrawItemState.Selected) Then
            Dim br As New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 20, -1))
            e.Graphics.FillRectangle(br, e.Bounds)
            br.Dispose()
        Else
            e.DrawBackground()
        End If

        If (e.State And DrawItemState.Focus) Then
            e.DrawFocusRectangle()
        End If

        If e.Index = -1 Then
            Return
        End If

        Dim asm As SheathingAssembly = lAvailableAssemblies(e.Index)

        ' Outline and fill use the same scheme color; the fill's alpha of 200 lets the background
        ' show slightly through, while the outline is opaque.
        Dim pe As New System.Drawing.Pen(Color1.GetColorSchemeColor(asm.ColorScheme, LuminescenceEnum.Medium, 255), 1.0)
        Dim pb As New SolidBrush(Color1.GetColorSchemeColor(asm.ColorScheme, LuminescenceEnum.Medium, 200))
        Dim sz1 As Int32 = e.Bounds.Height - 4
        Dim r As New System.Drawing.Rectangle(e.Bounds.X + 2, e.Bounds.Y + 2, 4 * sz1, sz1)

        e.Graphics.FillRectangle(pb, r)
        e.Graphics.DrawRectangle(pe, r)

        r.X = r.Right + 2
        r.Width = Width - r.X
        pe.Color = e.ForeColor
        Dim tb As Brush = pe.Brush
        e.Graphics.DrawString(asm.VerboseName(), e.Font, tb, r)
        tb.Dispose()
        pe.Dispose()
        pb.Dispose()
    End Sub

    ''' <summary>
    ''' Sets the chosen assembly as the document's active assembly and assigns it to each selected
    ''' wall, nesting the opens entity list, level, then each wall and closing in reverse order. The
    ''' loop runs over an array copied before ActiveAssembly is assigned, so changes to
    ''' selectedWalls during the loop do not affect it. An undo mark is placed after all walls are
    ''' changed.
    ''' </summary>
    Private Sub cobSheathingAssemblies_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If Document Is Nothing Then
            Return
        End If

        Dim l As LevelBase = Document.ActiveLevel
        Dim asm As SheathingAssembly = cobSheathingAssemblies.SelectedItem
        Dim x() As eShearwall = selectedWalls.ToArray()
        Document.ActiveAssembly = asm

        Document.CadPanel.CurrentEntityList.Open()
        l.Open()
        For Each w As eShearwall In x
            w.Open()
            w.SheathingAssembly = asm
            w.Close("")
        Next
        l.Close("")
        Document.CadPanel.CurrentEntityList.Close()

        Document.CadPanel.UndoStack.PlaceUndoMark(Nothing)
        Document.CadPanel.Regen()
    End Sub


    ''' <summary>
    ''' TopLabelType and BotLabelType are read through the eShearwall type, so the choice applies to
    ''' every shearwall drawn, not only the selection.
    ''' </summary>
    Private Sub cobTopLabel_SelectionChangeCommitted(sender As Object, e As EventArgs)
        eShearwall.TopLabelType = CType(cobTopLabel.SelectedEnumValue, ShearwallLabelTypeEnum)
        Document.CadPanel.Regen()
    End Sub

    Private Sub cobBotLabel_SelectionChangeCommitted(sender As Object, e As EventArgs)
        eShearwall.BotLabelType = CType(cobBotLabel.SelectedEnumValue, ShearwallLabelTypeEnum)
        Document.CadPanel.Regen()
    End Sub

    ''' <summary>
    ''' Converts the picked distance from the CadPanel's length units into feet text, then calls the
    ''' gravity-load handler directly, since setting Text from code does not raise Validated.
    ''' </summary>
    Private Sub GetDistanceCallback(e As TransactionArgs)
        If e.Result = TransactorResultEnum.Successful Then
            Dim t As tGetDistance = CType(e.Transactor, tGetDistance)
            tbTribWidth.Text = Units.GetFormattedString(t.ReturnValue, Document.CadPanel.LengthUnits, Units.GetUnits("ft"), "0'-0 0/0""")
            tbGravityLoad_Validated(tbTribWidth, New EventArgs())
        End If
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Document handlers are removed before the base call and re-added below, so moving the control
    ''' between parents leaves one subscription per event. Without a document or parent it stays
    ''' detached. The parent is cast to CadPanel, so any other parent type throws here.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        If Document IsNot Nothing Then
            RemoveHandler Document.ActiveAssemblyChanged, AddressOf Building_ActiveAssemblyChanged
            RemoveHandler Document.ActiveLevelChanged, AddressOf Building_ActiveLevelChanged
            RemoveHandler Document.SheathingAssemblies.ListChanged1, AddressOf Building_AssemblyListChanged
            RemoveHandler Document.CadPanel.SelectionChanged, AddressOf CadPanel_SelectionChanged
        End If
        MyBase.OnParentChanged(e)

        If Document Is Nothing OrElse Parent Is Nothing Then
            Return
        End If

        Dim panel = CType(Me.Parent, CadPanel)

        ' The height set in the designer is remembered as the expanded height before the panel
        ' starts collapsed.
        lExpandedHeight = Me.Height
        Me.Height = 116
        Me.Cursor = Cursors.Arrow
        cobSheathingAssemblies.DataSource = lAvailableAssemblies

        AdjustSettingsForActiveLevel()

        ' labelTypes and uinames are parallel arrays of 17 entries each; an entry's position pairs
        ' the enum value with its display name, so both must be edited together and in the same
        ' order.
        Dim labelTypes() As ShearwallLabelTypeEnum = {
            ShearwallLabelTypeEnum.Name,
            ShearwallLabelTypeEnum.Status,
            ShearwallLabelTypeEnum.Assembly,
            ShearwallLabelTypeEnum.Length,
            ShearwallLabelTypeEnum.Vmax,
            ShearwallLabelTypeEnum.GravityTribWidth,
            ShearwallLabelTypeEnum.GravityLevelsAbove,
            ShearwallLabelTypeEnum.UnitGravityLoadPerArea,
            ShearwallLabelTypeEnum.UnitGravityLoadPerLength,
            ShearwallLabelTypeEnum.TotalGravityLoad,
            ShearwallLabelTypeEnum.HoldDownStrength,
            ShearwallLabelTypeEnum.SumOpenArea,
            ShearwallLabelTypeEnum.SumFullHeight,
            ShearwallLabelTypeEnum.Qperf,
            ShearwallLabelTypeEnum.Qot,
            ShearwallLabelTypeEnum.Qtotal,
            ShearwallLabelTypeEnum.None}

        Dim uinames() As String = {
            "Name",
            "Status",
            "Assembly",
            "Length",
            "Unfactored shear strength",
            "Gravity trib. width",
            "Gravity levels above",
            "Gravity unit area load",
            "Gravity unit linear load",
            "Total gravity load",
            "Hold-down strength",
            "Open area",
            "Full-height length",
            "Qperf",
            "Qot",
            "Qperf*Qot",
            "None"}

        cobTopLabel.SetUINames(labelTypes, uinames)
        cobBotLabel.SetUINames(labelTypes, uinames)

        cobTopLabel.SelectedEnumValue = eShearwall.TopLabelType
        cobBotLabel.SelectedEnumValue = eShearwall.BotLabelType

        AddHandler bExpand.Click, AddressOf bExpand_Click
        AddHandler bViewBackboneCurves.Click, AddressOf bViewBackboneCurves_Click
        AddHandler bViewLevelProperties.Click, AddressOf bViewLevelProperties_Click
        AddHandler Document.ActiveAssemblyChanged, AddressOf Building_ActiveAssemblyChanged
        AddHandler Document.ActiveLevelChanged, AddressOf Building_ActiveLevelChanged
        AddHandler Document.SheathingAssemblies.ListChanged1, AddressOf Building_AssemblyListChanged
        AddHandler Document.CadPanel.SelectionChanged, AddressOf CadPanel_SelectionChanged
        AddHandler cobSheathingAssemblies.DrawItem, AddressOf cobSheathingAssemblies_DrawItem
        AddHandler cobSheathingAssemblies.SelectionChangeCommitted, AddressOf cobSheathingAssemblies_SelectionChangeCommitted
        AddHandler rbViewBeforeRetrofit.CheckedChanged, AddressOf rbViewBeforeRetrofit_CheckedChanged
        AddHandler rbViewAfterRetrofit.CheckedChanged, AddressOf rbViewAfterRetrofit_CheckedChanged

        UpdateForSelectedEntities()
    End Sub

    ''' <summary>
    ''' CheckedChanged fires on both radio buttons when one is switched; acting only on the one
    ''' becoming checked runs SyncCadPanelViewMode once per switch.
    ''' </summary>
    Private Sub rbViewBeforeRetrofit_CheckedChanged(sender As Object, e As EventArgs)
        If sender.checked Then
            SyncCadPanelViewMode()
        End If
    End Sub

    Private Sub rbViewAfterRetrofit_CheckedChanged(sender As Object, e As EventArgs)
        If sender.checked Then
            SyncCadPanelViewMode()
        End If
    End Sub


    ''' <summary>
    ''' Shared by three text boxes; the sender picks which single property is written, so values of
    ''' the other two that differ between walls are left as they are. Any other sender throws.
    ''' </summary>
    Private Sub tbGravityLoad_Validated(sender As Object, e As EventArgs)
        If Document IsNot Nothing Then
            If selectedWalls.Count = 0 Then
                Return
            End If

            Dim load As Byte
            If (sender Is tbAreaLoad) Then
                load = 0
            ElseIf (sender Is tbLevels) Then
                load = 1
            ElseIf (sender Is tbTribWidth) Then
                load = 2
            Else
                Throw New Exception()
            End If

            Dim l As LevelBase = Document.ActiveLevel
            l.Open()

            For Each w As eShearwall In selectedWalls
                Select Case load
                    Case 0
                        w.GravityAreaLoad = tbAreaLoad.Number
                    Case 1
                        w.GravityLevels = tbLevels.Number
                    Case 2
                        w.GravityTribWidth = tbTribWidth.Number
                End Select
            Next

            ' The line load is the product of the three boxes: 10 × 2 × 12 gives 240, shown as "(=
            ' 240.0 plf)"; the format adds a thousands separator and one decimal, so 1234.56 shows
            ' as "1,234.6".
            Dim lineLoad As Double = tbAreaLoad.Number * tbLevels.Number * tbTribWidth.Number
            lblUnitGravityLoad.Text = "(= " & lineLoad.ToString("#,##0.0") & " plf)"

            l.Close("")
            Document.CadPanel.Regen()
        End If
    End Sub


    ''' <summary>
    ''' Writes the same hold-down strength to every selected wall; the remaining Validated handlers
    ''' follow this pattern for their own property.
    ''' </summary>
    Private Sub tbHoldDownStrength_Validated(sender As Object, e As EventArgs)
        If Document IsNot Nothing Then
            If selectedWalls.Count = 0 Then
                Return
            End If

            Dim l As LevelBase = Document.ActiveLevel
            l.Open()
            For Each w As eShearwall In selectedWalls
                w.HoldDownStrength = tbHoldDownStrength.Number
            Next
            l.Close("")
            Document.CadPanel.Regen()
        End If
    End Sub

    Private Sub tbSumFullHeight_Validated(sender As Object, e As EventArgs)
        If Document IsNot Nothing Then
            If selectedWalls.Count = 0 Then
                Return
            End If

            Dim l As LevelBase = Document.ActiveLevel
            l.Open()
            For Each w As eShearwall In selectedWalls
                w.SumFullHeight = tbSumFullHeight.Number
            Next
            l.Close("")
            Document.CadPanel.Regen()
        End If
    End Sub

    Private Sub tbSumOpenArea_Validated(sender As Object, e As EventArgs)
        If Document IsNot Nothing Then
            If selectedWalls.Count = 0 Then
                Return
            End If

            Dim l As LevelBase = Document.ActiveLevel
            l.Open()
            For Each w As eShearwall In selectedWalls
                w.SumOpenArea = tbSumOpenArea.Number
            Next
            l.Close("")
            Document.CadPanel.Regen()
        End If
    End Sub

    Private Sub tbWallHeight_Validated(sender As Object, e As EventArgs)
        If Document IsNot Nothing Then
            If selectedWalls.Count = 0 Then
                Return
            End If

            Dim l As LevelBase = Document.ActiveLevel
            l.Open()
            For Each w As eShearwall In selectedWalls
                ' Only walls with OverrideHeight set have this box enabled when the selection
                ' agrees; in a mixed selection the enabled state is left as it was.
                w.Height = tbWallHeight.Number
            Next
            l.Close("")
            Document.CadPanel.Regen()
        End If
    End Sub

    ''' <summary>
    ''' Collects the selected entities of exactly type eShearwall (subclasses fail the GetType test)
    ''' and merges their values. Numeric fields keep the first wall's value until a wall differs,
    ''' then become -1, which clears the box. Booleans use 0 for true, 1 for false and 2 for mixed:
    ''' first wall OverrideHeight True gives 0, a second with False gives 2, shown as an
    ''' indeterminate checkbox. Returns without touching selectedWalls while hidden.
    ''' </summary>
    Private Sub UpdateForSelectedEntities()
        If Not Visible Then
            Return
        End If

        Dim sa As SheathingAssembly = Nothing
        Dim al As Double = -1.0
        Dim nl As Int32 = -1
        Dim tw As Double = -1.0
        Dim sumO As Double = -1.0
        Dim sumH As Double = -1.0
        Dim wallH As Double = -1.0
        Dim hd As Double = -1.0
        Dim first As Boolean
        Dim changeStoryHeight As Byte
        Dim changeRetrofit As Byte
        Dim deform As Byte

        selectedWalls.Clear()

        For Each ent As eEntity In Document.CadPanel.SelectedEntities
            If ent.GetType Is GetType(eShearwall) Then
                Dim sw As eShearwall = CType(ent, eShearwall)

                If first = False Then
                    sa = sw.SheathingAssembly
                    al = sw.GravityAreaLoad
                    nl = sw.GravityLevels
                    tw = sw.GravityTribWidth
                    If sw.OverrideHeight = True Then
                        changeStoryHeight = 0
                    Else
                        changeStoryHeight = 1
                    End If

                    If sw.IsRemovedDuringRetrofit = True Then
                        changeRetrofit = 0
                    Else
                        changeRetrofit = 1
                    End If

                    If sw.UseSimplifiedQot = True Then
                        deform = 0
                    Else
                        deform = 1
                    End If


                    sumO = sw.SumOpenArea
                    sumH = sw.SumFullHeight
                    wallH = sw.Height
                    hd = sw.HoldDownStrength
                    first = True
                Else
                    If sw.SheathingAssembly IsNot sa Then sa = Nothing
                    If al <> sw.GravityAreaLoad Then al = -1.0
                    If nl <> sw.GravityLevels Then nl = -1
                    If tw <> sw.GravityTribWidth Then tw = -1.0
                    If (sw.OverrideHeight = True AndAlso changeStoryHeight <> 0) OrElse (sw.OverrideHeight = False AndAlso changeStoryHeight <> 1) Then changeStoryHeight = 2
                    If (sw.IsRemovedDuringRetrofit = True AndAlso changeRetrofit <> 0) OrElse (sw.IsRemovedDuringRetrofit = False AndAlso changeRetrofit <> 1) Then changeRetrofit = 2
                    If (sw.UseSimplifiedQot = True AndAlso deform <> 0) OrElse (sw.UseSimplifiedQot = False AndAlso deform <> 1) Then deform = 2
                    If sumO <> sw.SumOpenArea Then sumO = -1.0
                    If sumH <> sw.SumFullHeight Then sumH = -1.0
                    If wallH <> sw.Height Then wallH = -1.0
                    If hd <> sw.HoldDownStrength Then hd = -1.0
                End If
                selectedWalls.Add(sw, False)
            End If
        Next

        bCalcPerf.Enabled = selectedWalls.Count > 0
        ' Setting Checked and CheckState below raises CheckedChanged; the flag stops those
        ' handlers from writing the displayed state back to the walls.
        ignoreCheckChanged = True

        If first = True Then
            cobSheathingAssemblies.SelectedItem = sa
            If al = -1.0 Then
                tbAreaLoad.SetTextToNull()
            Else
                tbAreaLoad.SetNumberWithoutValidation(al)
            End If

            If nl = -1 Then
                tbLevels.SetTextToNull()
            Else
                tbLevels.SetNumberWithoutValidation(nl)
            End If
            If tw = -1.0 Then
                tbTribWidth.SetTextToNull()
            Else
                tbTribWidth.SetNumberWithoutValidation(tw)
            End If

            If sumO = -1.0 Then
                tbSumOpenArea.SetTextToNull()
            Else
                tbSumOpenArea.SetNumberWithoutValidation(sumO)
            End If
            If sumH = -1.0 Then
                tbSumFullHeight.SetTextToNull()
            Else
                tbSumFullHeight.SetNumberWithoutValidation(sumH)
            End If
            If wallH = -1.0 Then
                tbWallHeight.SetTextToNull()
            Else
                tbWallHeight.SetNumberWithoutValidation(wallH)
            End If
            If hd = -1.0 Then
                tbHoldDownStrength.SetTextToNull()
            Else
                tbHoldDownStrength.SetNumberWithoutValidation(hd)
            End If

            If changeStoryHeight = 0 Then
                chkbOverrideStory.Checked = True
                tbWallHeight.Enabled = True
            ElseIf changeStoryHeight = 1 Then
                chkbOverrideStory.Checked = False
                tbWallHeight.Enabled = False
            Else
                chkbOverrideStory.CheckState = CheckState.Indeterminate
            End If

            If changeRetrofit = 0 Then
                chkbRemoveDuringRetrofit.Checked = True
            ElseIf changeRetrofit = 1 Then
                chkbRemoveDuringRetrofit.Checked = False
            Else
                chkbRemoveDuringRetrofit.CheckState = CheckState.Indeterminate
            End If

            If deform = 0 Then
                chkbSimplifiedQot.Checked = True
            ElseIf deform = 1 Then
                chkbSimplifiedQot.Checked = False
            Else
                chkbSimplifiedQot.CheckState = CheckState.Indeterminate
            End If
        Else
            'default to the first sheathing assembly when nothing is selected....
            If cobSheathingAssemblies.Items.Count > 0 AndAlso cobSheathingAssemblies.SelectedItem Is Nothing Then
                cobSheathingAssemblies.SelectedIndex = 0
            End If


            chkbOverrideStory.Checked = False
            chkbRemoveDuringRetrofit.Checked = False
            chkbSimplifiedQot.Checked = False
            tbSumOpenArea.SetTextToNull()
            tbSumFullHeight.SetTextToNull()
            tbHoldDownStrength.SetTextToNull()
            tbAreaLoad.SetTextToNull()
            tbLevels.SetTextToNull()
            tbTribWidth.SetTextToNull()
            tbWallHeight.SetTextToNull()
        End If

        ' showingControl is tested as a bit flag, so the perforation calculator is re-seeded with
        ' the new selection only while it is shown.
        If (levelsControl.showingControl And LevelsControl.ControlTypeEnum.perforationCalc) <> 0 Then
            levelsControl.perforationCalcControl.Init(Document.ActiveLevel, selectedWalls)
        End If

        Me.Refresh()
        ignoreCheckChanged = False
    End Sub

    ''' <summary>
    ''' Ignored while controls are being set from code. Because the assembly filter depends on the
    ''' view mode, the list is rebuilt after the mode is applied and before the drawing is
    ''' regenerated.
    ''' </summary>
    Friend Sub SyncCadPanelViewMode()
        If ignoreCheckChanged Then
            Return
        End If

        If rbViewBeforeRetrofit.Checked Then
            Document.CadPanel.ViewMode = ViewModeEnum.BeforeRetrofit
        End If
        If rbViewAfterRetrofit.Checked Then
            Document.CadPanel.ViewMode = ViewModeEnum.AfterRetrofit
        End If

        AdjustSettingsForActiveLevel()
        Document.CadPanel.Regen()
    End Sub

End Class
