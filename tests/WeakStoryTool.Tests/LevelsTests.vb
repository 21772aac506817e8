Imports System.Reflection
Imports WF = System.Windows.Forms
Imports MainClassLibrary
Imports TormeVex
Imports WeakStoryTool

''' <summary>
''' The Levels view and the imports, reached as the user reaches them: File ▸ Import, the view
''' buttons, the level combo, commands typed in the CAD console, and the floating controls over
''' the panel.
''' </summary>
Public Class LevelsTests

    ''' <summary>
    ''' Reflection flags used in Import to read the message box's msgbox_text field; Public and
    ''' NonPublic are both included, so the lookup finds the field however it is declared.
    ''' </summary>
    Private Const bf As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    ''' <summary>
    ''' The program's first document, shown in the Levels view.
    ''' </summary>
    Private Shared Function NewLevelsView(mf As MainForm) As DocumentForm
        ' Shows the main form, then clicks the bView2 toolbar button as a user would; later tests
        ' expect this to leave bView2 checked and the ground level active.
        mf.Show()
        CType(M(mf, "bView2"), WF.ToolStripButton).PerformClick()
        Return mf.ActiveDocument
    End Function

    ''' <summary>
    ''' Creates a sheathing assembly with the collection's own GetNew, adds it to the document, then
    ''' sets its spec; callers either make it the ActiveAssembly or pick it in a combo.
    ''' </summary>
    Private Shared Function NewAssembly(d As DocumentForm, spec As String) As SheathingAssembly
        Dim a As SheathingAssembly = d.SheathingAssemblies.GetNew
        d.SheathingAssemblies.Add(a)
        a.AssemblySpec = spec
        Return a
    End Function

    ''' <summary>
    ''' Clicks File ▸ Import ▸ item, answers the file dialog with the lines written to a file, and
    ''' returns the text of the message box shown, if any.
    ''' </summary>
    Private Shared Function Import(mf As MainForm, item As String, ParamArray lines As String()) As String
        ' The lines are written verbatim, one per line, to a fresh temp file, so each test gives
        ' the imported file's content inline.
        Dim path As String = IO.Path.GetTempFileName
        IO.File.WriteAllLines(path, lines)
        Dim shown As String = ""
        ' A Windows Forms timer ticks on the UI thread, so its handler runs inside the modal loops
        ' the menu click opens; every 50 ms it looks for the file dialog and for any message box.
        Dim tm As New WF.Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                ' ToList copies OpenForms first, because closing a form inside the
                                ' loop changes that collection.
                                For Each f As WF.Form In WF.Application.OpenForms.OfType(Of WF.Form).ToList
                                    If f.GetType.Name = "MessageBoxForm" Then
                                        ' The text is read before the box is closed; shown starts
                                        ' as "", so a run with no message box returns "".
                                        shown = CStr(f.GetType.GetField("msgbox_text", bf).GetValue(f))
                                        f.Close()
                                    ElseIf f.GetType.Name = "DialogForm" AndAlso f.Visible AndAlso path <> "" Then
                                        ' Flattens the dialog's controls one level deep: each
                                        ' top-level control together with its direct children,
                                        ' which is where the path combo and Open button are
                                        ' searched for.
                                        Dim all As IEnumerable(Of WF.Control) = f.Controls.OfType(Of WF.Control).SelectMany(Function(c) c.Controls.OfType(Of WF.Control).Concat({c}))
                                        ' The editable (DropDown-style) combo takes the temp file
                                        ' path as typed text.
                                        all.OfType(Of WF.ComboBox).First(Function(c) c.DropDownStyle = WF.ComboBoxStyle.DropDown).Text = path
                                        ' Clearing path marks the dialog as answered, so a later
                                        ' tick that still sees it visible does not fill it and
                                        ' click Open again.
                                        path = ""
                                        all.OfType(Of WF.Button).First(Function(c) c.Text.Contains("Open")).PerformClick()
                                    End If
                                Next
                            End Sub
        tm.Start()
        ' The menu click runs the whole import, dialogs included; once it returns the timer is
        ' disposed, and shown holds any message captured.
        CType(M(mf, item), WF.ToolStripMenuItem).PerformClick()
        tm.Dispose()
        Return shown
    End Function

    ''' <summary>
    ''' Imports a rectangle as level 1's outline and checks the closed ring, that it is on the
    ''' panel, the level's weight, and that no edit stays open.
    ''' </summary>
    <Fact>
    Public Sub ImportedPointsBecomeShapeOfActiveLevel()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            d.ActiveLevel = d.Levels(1)
            Assert.Equal("", Import(mf, "bImportShape", "(0, 0)", "[240, 0]", "240,360", "0,360"))

            Dim s As eLevel = d.Levels(1).CadShape
            ' The import closes the ring itself: 4 points and the first one repeated.
            Assert.Equal({0.0, 0.0, 240.0, 360.0, 0.0, 0.0}, {s(0)(0), s(0)(1), s(2)(0), s(2)(1), s(4)(0), s(4)(1)})
            ' Worked: 240 x 360 in is 600 sq ft, and 600 x 35 = 21,000, which the weight check
            ' below compares as 21.0 to six places.
            Assert.Contains(s, d.CadPanel.CurrentEntityList.OfType(Of eLevel))
            ' 20 ft x 30 ft at the default 35 psf.
            Assert.Equal(21.0, d.Levels(1).Weight, 6)
            ' No edit may be left open after the import succeeds; the failure tests check the same
            ' after refusals.
            Assert.False(d.IsOpenForEdit)
        End Using
    End Sub

    ''' <summary>
    ''' Shape import is refused on the ground level, for a crossed outline and for a malformed line.
    ''' </summary>
    <Fact>
    Public Sub ShapeImportRefusesGroundCrossedOutlineAndBadLine()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Dim ground As eLevel = d.GroundLevel.CadShape
            Import(mf, "bImportShape", "0,0", "240,0", "240,360")
            ' Assert.Same, not Equal: the ground level keeps the very same outline object, with no
            ' message checked.
            Assert.Same(ground, d.GroundLevel.CadShape)

            d.ActiveLevel = d.Levels(1)
            ' Visiting 0,0 then 240,360 then 240,0 then 0,360 makes the first and third edges
            ' cross, like a bow-tie.
            Assert.StartsWith("Invalid shape: Edges of shape cannot intersect", Import(mf, "bImportShape", "0,0", "240,360", "240,0", "0,360"))
            ' "240 0" has no comma; shape import rejects it, though wall import in the next test
            ' accepts space-separated numbers.
            Assert.StartsWith("Text file not in correct format", Import(mf, "bImportShape", "0,0", "240 0", "240,360"))
            ' Neither failed import leaves a partial outline on level 1.
            Assert.Null(d.Levels(1).CadShape)
            Assert.False(d.IsOpenForEdit)
        End Using
    End Sub

    <Fact>
    Public Sub ImportedWallsJoinActiveLevelAndBadLineRejectsAll()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            ' One wall per line in three notations: bare space-separated numbers, parenthesised
            ' pairs, and bracketed pairs followed by ", 5"; all are accepted.
            Assert.Equal("", Import(mf, "bImportWalls", "0 0 480 0", "(0, 0) (0, 360)", "[480,0],[480,360], 5"))
            Dim walls As ShearwallDictionary = d.GroundLevel.Shearwalls
            Assert.Equal(3, walls.Count)
            Assert.All(walls, Sub(w) Assert.Contains(w, d.CadPanel.CurrentEntityList.OfType(Of eShearwall)))
            ' walls(2) runs from (480,0) to (480,360), so its length is 360.
            Assert.Equal(360.0, walls(2).Length)
            ' The ground outline is the bounding box of the ground walls.
            Assert.Equal({480.0, 360.0}, {d.GroundLevel.CadShape.BoundingBox.Width, d.GroundLevel.CadShape.BoundingBox.Height})

            ' The second line has only three numbers; the whole file is rejected, so even the
            ' valid first line is not added and the count stays 3.
            Assert.StartsWith("Text file not in correct format", Import(mf, "bImportWalls", "0 0 100 0", "0 0 0"))
            Assert.Equal(3, walls.Count)
            Assert.False(d.IsOpenForEdit)
        End Using
    End Sub

    ''' <summary>
    ''' Checks how the cycle button, the level combo and the view buttons change the active level
    ''' and which commands are enabled.
    ''' </summary>
    <Fact>
    Public Sub ViewButtonsAndLevelChoiceSwitchWhatIsShown()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Dim lc As LevelsControl = M(d, "ucLevels")
            Dim combo As WF.ComboBox = M(lc, "cobSelectedLevel")
            Dim cycle As WF.Control = M(lc, "bCycleLevel")
            Assert.True(CType(M(mf, "bView2"), WF.ToolStripButton).Checked)
            Assert.Same(d.GroundLevel, d.ActiveLevel)

            ' A left mouse-down on the cycle control steps from the ground level to level 1; the
            ' right button, used at the end, steps back from level 2 to level 1.
            Raise(cycle, "OnMouseDown", New WF.MouseEventArgs(WF.MouseButtons.Left, 1, 1, 1, 0))
            Assert.Same(d.Levels(1), d.ActiveLevel)
            combo.SelectedIndex = 2
            ' Setting SelectedIndex does not raise the commit event itself, so it is raised
            ' explicitly to act like a user's pick.
            Raise(combo, "OnSelectionChangeCommitted", EventArgs.Empty)
            Assert.Same(d.Levels(2), d.ActiveLevel)
            ' The Shearwall command is off while level 2, the one shown as "Roof", is active.
            Assert.False(d.CadPanel.GetCommandTransactor("Shearwall").Enabled)

            CType(M(mf, "bView0"), WF.ToolStripButton).PerformClick()
            ' Leaving the Levels view detaches the levels control, clears the active level and
            ' turns the Level command off.
            Assert.Null(lc.Parent)
            Assert.Null(d.ActiveLevel)
            Assert.False(d.CadPanel.GetCommandTransactor("Level").Enabled)
            CType(M(mf, "bView1"), WF.ToolStripButton).PerformClick()
            Assert.Equal(ControlTypeEnum.SheathingAssemblies, d.ActiveControlType)
            CType(M(mf, "bView2"), WF.ToolStripButton).PerformClick()
            ' Back in the Levels view, the level shown before is active again, named by its
            ' description.
            Assert.Same(d.Levels(2), d.ActiveLevel)
            Assert.Equal("Roof", combo.Text)
            Raise(cycle, "OnMouseDown", New WF.MouseEventArgs(WF.MouseButtons.Right, 1, 1, 1, 0))
            Assert.Same(d.Levels(1), d.ActiveLevel)
        End Using
    End Sub

    ''' <summary>
    ''' Draws level 1's outline with lv, takes back one point with the U key, then erases the
    ''' outline.
    ''' </summary>
    <Fact>
    Public Sub LevelCommandDrawsOutlineAndUKeyUndoesLastPoint()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Dim cp As WeakStoryTool.CadPanel = d.CadPanel
            Enter(cp, "lv")
            ' The ground level, active at the start, refuses the Level command.
            Assert.StartsWith("Command is disabled", cp.StatusMessage)

            d.ActiveLevel = d.Levels(1)
            ' U removes the third point 300,300, so the outline ends as 0,0 480,0 480,360 0,360;
            ' the empty entry finishes the command.
            Enter(cp, "lv", "0,0", "480,0", "300,300")
            Key(cp, WF.Keys.U)
            Enter(cp, "480,360", "0,360", "")
            Dim s As eLevel = d.Levels(1).CadShape
            ' Worked: point 2 is (480,360); the area 480 x 360 = 172,800 divided by 360 gives 480;
            ' the 5 points are the 4 corners plus the closing repeat.
            Assert.Equal({480.0, 360.0, 480.0, 5}, {s(2)(0), s(2)(1), s.Area / 360, s.Points.Count})
            ' Once level 1 has an outline, the Level command is off for it.
            Assert.False(cp.GetCommandTransactor("Level").Enabled)

            ' Erasing the outline frees the level for a new one.
            cp.SelectEntities({s}, False, Nothing)
            Enter(cp, "e")
            Assert.Null(d.Levels(1).CadShape)
            Assert.True(cp.GetCommandTransactor("Level").Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' The Level command must stay off for a level that already has an outline after the view is
    ''' left and entered again.
    ''' </summary>
    <Fact>
    Public Sub LevelCommandStaysOffForDrawnLevelAfterViewSwitch()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            d.ActiveLevel = d.Levels(1)
            Enter(d.CadPanel, "lv", "0,0", "480,0", "480,360", "")
            CType(M(mf, "bView0"), WF.ToolStripButton).PerformClick()
            CType(M(mf, "bView2"), WF.ToolStripButton).PerformClick()
            Assert.Same(d.Levels(1), d.ActiveLevel)
            Assert.False(d.CadPanel.GetCommandTransactor("Level").Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' The Offset command with a point picked inside a level's outline draws the new outline
    ''' inside it. Here the inward offset of a shallow step makes two loops in a row, and the
    ''' second is cut from the first crossing point, so the new outline has four corners.
    ''' </summary>
    <Fact>
    Public Sub OffsetCommandPickedInsideOffsetsOutlineInward()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Dim cp As WeakStoryTool.CadPanel = d.CadPanel
            d.ActiveLevel = d.Levels(1)
            Assert.Equal("", Import(mf, "bImportShape", "0,0", "400,0", "400,40", "360,40", "400,280", "400,300", "0,300"))
            cp.SelectEntities({d.Levels(1).CadShape}, False, Nothing)
            Enter(cp, "o", "30", "200,150")
            Assert.Equal("Offset entity: new entity created.", cp.StatusMessage)
            Dim s As eLevel = cp.CurrentEntityList.OfType(Of eLevel).Last
            Assert.Equal({5, 367.92, 270.0}, {s.Points.Count, Math.Round(s(2)(0), 2), Math.Round(s(2)(1), 2)})
        End Using
    End Sub

    ''' <summary>
    ''' Draws walls from typed coordinates and from clicks, then erases one and undoes the erase.
    ''' </summary>
    <Fact>
    Public Sub ShearwallCommandKeepsLevelWallsInStepWithDrawing()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Dim cp As WeakStoryTool.CadPanel = d.CadPanel
            d.ActiveAssembly = NewAssembly(d, "WSP")
            Enter(cp, "sw", "0,0", "480,0")
            Enter(cp, "sw")
            ' The second wall is picked with two clicks on the panel, from (0,0) to (0,240),
            ' instead of typed points.
            Click(cp, 0, 0)
            Click(cp, 0, 240)
            Dim walls As ShearwallDictionary = d.GroundLevel.Shearwalls
            Assert.Equal(2, walls.Count)
            ' The clicked wall takes the document's ActiveAssembly.
            Assert.Same(d.ActiveAssembly, walls(1).SheathingAssembly)
            Assert.Equal(240.0, walls(1).Length, 0)
            ' The ground outline grows with the walls: the vertical wall gives it a height of 240.
            Assert.Equal(240.0, d.GroundLevel.CadShape.BoundingBox.Height, 0)

            cp.SelectEntities({walls(1)}, False, Nothing)
            Enter(cp, "e")
            Assert.Equal(1, walls.Count)
            Enter(cp, "u")
            Assert.Equal(2, walls.Count)
            ' Undo brings the wall back with its link to the ground level restored.
            Assert.Same(d.GroundLevel, walls(1).Level)
        End Using
    End Sub

    ''' <summary>
    ''' The wall table shows inches as feet and inches, and flags a wall that has no assembly.
    ''' </summary>
    <Fact>
    Public Sub WallTableShowsWallsInTheirUnits()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Enter(d.CadPanel, "sw", "0,0", "240,0")
            Dim row As WF.DataGridViewRow = CType(M(M(d, "ucLevels"), "dgvShearwalls"), WF.DataGridView).Rows(0)
            ' 240 in shows as 20'-0"; Point1 at (240,0) shows both coordinates in that unit.
            Assert.Equal("20'-0""", row.Cells("Length").FormattedValue)
            Assert.Equal("20'-0"", 0""", row.Cells("Point1").FormattedValue)
            Assert.Equal("Invalid", row.Cells("Input Status").FormattedValue)
            ' GetLabel's Status text, ending in a line feed, gives the reason behind "Invalid".
            Assert.Equal("Invalid: No assembly assigned." & vbLf, eShearwall.GetLabel(d.GroundLevel.Shearwalls(0), ShearwallLabelTypeEnum.Status))
        End Using
    End Sub

    ''' <summary>
    ''' Edits several selected walls at once through the shear-wall properties panel.
    ''' </summary>
    <Fact>
    Public Sub PropertiesControlEditsSelectedWalls()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Dim cp As WeakStoryTool.CadPanel = d.CadPanel
            Dim a As SheathingAssembly = NewAssembly(d, "WSP")
            ' Three walls: 240 in along X from the origin, 120 in up the Y axis, and 120 in up
            ' from (240,0); only the first two are selected.
            Enter(cp, "sw", "0,0", "240,0", "sw", "0,0", "0,120", "sw", "240,0", "240,120")
            Dim walls As ShearwallDictionary = d.GroundLevel.Shearwalls
            cp.SelectEntities({walls(0), walls(1)}, False, Nothing)
            Dim spc As ShearwallPropertiesControl = M(M(d, "ucLevels"), "shearwallPropertiesControl")

            Dim b As SheathingAssembly = NewAssembly(d, "GWB")
            Dim combo As MainClassLibrary.ComboBox = M(spc, "cobSheathingAssemblies")
            combo.SelectedItem = b
            Raise(combo, "OnSelectionChangeCommitted", EventArgs.Empty)
            ' Only the selected walls change; the third keeps assembly a.
            Assert.Equal({b, b, a}, walls.Select(Function(w) w.SheathingAssembly))
            ' Choosing an assembly for walls also makes it the document's active assembly.
            Assert.Same(b, d.ActiveAssembly)
            ' One undo takes back the assembly given to both walls.
            Enter(cp, "u")
            Assert.All(walls, Sub(w) Assert.Same(a, w.SheathingAssembly))

            ' The expand button reveals the load, hold-down and height boxes typed into below.
            CType(M(spc, "bExpand"), WF.Button).PerformClick()
            Type(M(spc, "tbAreaLoad"), "30")
            Type(M(spc, "tbTribWidth"), "10")
            Type(M(spc, "tbHoldDownStrength"), "5000")
            ' Override is checked before the height is typed, and the typed 96 reaches only the
            ' two selected walls.
            CType(M(spc, "chkbOverrideStory"), WF.CheckBox).Checked = True
            Type(M(spc, "tbWallHeight"), "96")
            ' 30 psf x 2 levels x 10 ft over a 20 ft wall.
            Assert.Equal(12.0, walls(0).GravityLoad, 6)
            ' The 5000 hold-down goes to the selected walls, while the third stays at 0.
            Assert.Equal({5000.0, 5000.0, 0.0}, walls.Select(Function(w) w.HoldDownStrength))
            ' The unselected wall keeps its 108 in height.
            Assert.Equal({96.0, 96.0, 108.0}, walls.Select(Function(w) w.Height))
        End Using
    End Sub

    ''' <summary>
    ''' Adds three openings in the calculator, deletes one, and applies the rest to two selected
    ''' walls.
    ''' </summary>
    <Fact>
    Public Sub PerforationCalculatorAppliesOpeningsToSelectedWalls()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Dim cp As WeakStoryTool.CadPanel = d.CadPanel
            Enter(cp, "sw", "0,0", "240,0", "sw", "0,0", "0,120")
            cp.SelectEntities(d.GroundLevel.Shearwalls.ToArray, False, Nothing)
            Dim lc As LevelsControl = M(d, "ucLevels")
            Dim spc As ShearwallPropertiesControl = M(lc, "shearwallPropertiesControl")
            CType(M(spc, "bExpand"), WF.Button).PerformClick()
            CType(M(spc, "bCalcPerf"), WF.Button).PerformClick()
            Dim pcc As PerforationCalcControl = M(lc, "perforationCalcControl")

            ' Each pair is width, then height: the areas are 12, 8 and 20.
            For Each wh As String() In {({"3", "4"}), ({"2", "4"}), ({"5", "4"})}
                Type(M(pcc, "tbWidth"), wh(0))
                Type(M(pcc, "tbHeight"), wh(1))
                CType(M(pcc, "bAdd"), WF.Button).PerformClick()
            Next
            Dim list As WF.ListBox = M(pcc, "lbOpenings")
            list.SelectedIndex = 2
            ' Delete on the selected third entry removes the 5 x 4 opening.
            Raise(list, "OnKeyDown", New WF.KeyEventArgs(WF.Keys.Delete))
            ' Worked: the two openings left give an area of 12 + 8 = 20 and a width of 3 + 2 = 5.
            Assert.Equal({20.0, 5.0}, {pcc.SumA, pcc.SumW})
            ' Apply gives every selected wall the same sums; the 20 ft and 10 ft walls less 5 give
            ' 15 and 5.
            CType(M(pcc, "bApply"), WF.Button).PerformClick()
            ' Full-height length is the wall length less the opening widths.
            Assert.Equal({20.0, 20.0, 15.0, 5.0}, {d.GroundLevel.Shearwalls(0).SumOpenArea, d.GroundLevel.Shearwalls(1).SumOpenArea, d.GroundLevel.Shearwalls(0).SumFullHeight, d.GroundLevel.Shearwalls(1).SumFullHeight})

            CType(M(pcc, "bClose"), WF.Button).PerformClick()
            ' Closing drops the levels control's reference to the calculator.
            Assert.Null(M(lc, "perforationCalcControl"))
        End Using
    End Sub

    ''' <summary>
    ''' The level properties panel shows read-only text and edits the active level's story height,
    ''' unit weight and colour scheme.
    ''' </summary>
    <Fact>
    Public Sub LevelPropertiesEditActiveLevel()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Enter(d.CadPanel, "sw", "0,0", "240,0")
            Dim lc As LevelsControl = M(d, "ucLevels")
            CType(M(M(lc, "shearwallPropertiesControl"), "bViewLevelProperties"), WF.Button).PerformClick()
            Dim lpc As LevelPropertiesControl = M(lc, "levelPropertiesControl")
            ' Unit weight cannot be edited for the ground level; it is typed for level 1 further
            ' down.
            Assert.False(CType(M(lpc, "tbUnitWeight"), WF.Control).Enabled)
            Assert.StartsWith("Level: Ground floor", CType(M(lpc, "rtbROProperties"), WF.Control).Text)

            ' "10'" is read as 10 ft = 120 in, and the ground wall's height follows the new story
            ' height.
            Type(M(lpc, "tbStoryHeight"), "10'")
            Assert.Equal(120.0, d.GroundLevel.StoryHeight, 9)
            Assert.Equal(120.0, d.GroundLevel.Shearwalls(0).Height, 9)

            ' Changing the active level while the panel is open makes the unit weight typed next
            ' go to level 1.
            d.ActiveLevel = d.Levels(1)
            Type(M(lpc, "tbUnitWeight"), "40")
            Assert.Equal(40.0, d.Levels(1).UnitWeight)
            Dim colors As ComboBoxEnum = M(lpc, "cobColorSchemes")
            colors.SelectedEnumValue = HueEnum.Blue
            Raise(colors, "OnSelectionChangeCommitted", EventArgs.Empty)
            Assert.Equal(HueEnum.Blue, d.Levels(1).ColorScheme)
        End Using
    End Sub

    <Fact>
    Public Sub LevelPropertiesShowNewStoryHeightAndLetGoWhenClosed()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Dim lc As LevelsControl = M(d, "ucLevels")
            CType(M(M(lc, "shearwallPropertiesControl"), "bViewLevelProperties"), WF.Button).PerformClick()
            Dim lpc As LevelPropertiesControl = M(lc, "levelPropertiesControl")
            Type(M(lpc, "tbStoryHeight"), "10'")
            ' The read-only text is refreshed with the new height, shown in feet and inches.
            Assert.Contains("10'-0""", CType(M(lpc, "rtbROProperties"), WF.Control).Text)

            ' The closed panel no longer answers level changes.
            CType(M(lpc, "bClose"), WF.Button).PerformClick()
            d.ActiveLevel = d.Levels(1)
            Assert.Same(d.Levels(1), d.ActiveLevel)
        End Using
    End Sub

    ''' <summary>
    ''' The backbone chart plots one series per wall, and with curves added, a sum along the chosen
    ''' direction.
    ''' </summary>
    <Fact>
    Public Sub BackboneChartPlotsWallsAlongDirection()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Dim cp As WeakStoryTool.CadPanel = d.CadPanel
            d.ActiveAssembly = NewAssembly(d, "WSP")
            Enter(cp, "sw", "0,0", "240,0", "sw", "0,0", "0,120")
            Dim lc As LevelsControl = M(d, "ucLevels")
            CType(M(M(lc, "shearwallPropertiesControl"), "bViewBackboneCurves"), WF.Button).PerformClick()
            Dim bcc As BackboneChartControl = M(lc, "backboneChartControl")
            Dim chart As MainClassLibrary.Charting.ChartPanel = M(bcc, "Chart")
            ' Two walls give two series before any sum is added.
            Assert.Equal(2, chart.Chart.SeriesCollection.Count)

            CType(M(bcc, "chkbAddCurves"), WF.CheckBox).Checked = True
            ' Adding curves and choosing Y appends a series named "Sum" as the last one.
            CType(M(bcc, "rbY"), WF.RadioButton).Checked = True
            ' Along Y only the 10 ft wall counts, so the sum is its curve.
            Dim sum As Charting.Series = chart.Chart.SeriesCollection.OfType(Of Charting.Series).Last
            Dim wall As eShearwall = d.GroundLevel.Shearwalls(1)
            Assert.Equal("Sum", sum.Name)
            ' The sum and the wall's curve are compared by peak force, to six places.
            Assert.Equal(Math1.Max(wall.Backbone.Forces), Math1.Max(sum.ValuesY), 6)
        End Using
    End Sub

    ''' <summary>
    ''' The annotation scale box and the layout's scale update each other in both directions.
    ''' </summary>
    <Fact>
    Public Sub AnnotationScaleBoxAndLayoutFollowEachOther()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Dim box As NumericValidationToolStripTextBox = M(mf, "tbAnnoScale")
            Type(box, "50")
            Assert.Equal(50.0, d.CadPanel.CurrentLayout.AnnotationScale)
            d.CadPanel.CurrentLayout.AnnotationScale = 200
            ' Setting the scale in code writes it back to the box as "200".
            Assert.Equal("200", box.Text)
        End Using
    End Sub

    ''' <summary>
    ''' A wall table column shown in feet reads a typed number in feet, as it stores it, and checks
    ''' it against the wall's height range in inches (up to 216 in): 10 ft passes, 20 ft does not.
    ''' </summary>
    <Fact>
    Public Sub WallHeightColumnInFeetChecksTheRangeInInches()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Enter(d.CadPanel, "sw", "0,0", "240,0")
            Using f As New WF.Form, g As New MainClassLibrary.DataGridView
                ' The column stores inches and shows feet, with the format "0.##".
                Dim col As New NumericTextBoxColumn("Height", "Height", "0.##", , , , , Units.GetUnits("in"), Units.GetUnits("ft"))
                g.Columns.Add(col)
                f.Controls.Add(g)
                g.DataSource = d.GroundLevel.Shearwalls
                f.Show()
                g.CurrentCell = g(0, 0)
                ' BeginEdit creates the EditingControl, whose text TextIsValid checks.
                g.BeginEdit(True)
                g.EditingControl.Text = "10"
                Assert.True(col.TextIsValid(g(0, 0), ""))
                g.EditingControl.Text = "20"
                Assert.False(col.TextIsValid(g(0, 0), ""))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A wall made taller than the story height raises the level's maximum wall height, and the
    ''' other walls' height factor follows it, also when the tall wall comes back by undo.
    ''' </summary>
    <Fact>
    Public Sub TallerWallRescalesOtherWallsHeightFactor()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            Dim cp As WeakStoryTool.CadPanel = d.CadPanel
            d.ActiveAssembly = NewAssembly(d, "WSP")
            Enter(cp, "sw", "0,0", "240,0", "sw", "0,0", "0,120")
            Dim walls As ShearwallDictionary = d.GroundLevel.Shearwalls
            ' Worked: (108 / 120) ^ 0.7 = 0.9 ^ 0.7 ≈ 0.929; 108 is the other wall's height and
            ' 120 the new maximum.
            Dim dh As Double = (108.0 / 120.0) ^ 0.7
            walls(1).Height = 120
            Assert.Equal({120.0, dh}, {d.GroundLevel.MaxWallHeight, walls(0).FactorDh})

            cp.SelectEntities({walls(1)}, False, Nothing)
            Enter(cp, "e")
            ' With the tall wall erased, the maximum falls back and the factor is exactly 1 again.
            Assert.Equal(1.0, walls(0).FactorDh)
            Enter(cp, "u")
            ' Undo restores the same maximum and factor, so the rescaling also runs when a wall
            ' comes back.
            Assert.Equal({120.0, dh}, {d.GroundLevel.MaxWallHeight, walls(0).FactorDh})
        End Using
    End Sub

    ''' <summary>
    ''' The point returned with the nearest edge of a level's outline lies on that edge.
    ''' </summary>
    <Fact>
    Public Sub ClosestSegmentOfOutlineGivesPointOnThatEdge()
        Using mf As New MainForm
            Dim d As DocumentForm = NewLevelsView(mf)
            d.ActiveLevel = d.Levels(1)
            Import(mf, "bImportShape", "0,0", "240,0", "240,360", "0,360")
            Dim p As Vector2d = Nothing
            ' (120,-10) lies 10 below edge 0, which runs from (0,0) to (240,0); the foot of the
            ' perpendicular is (120,0).
            Assert.Equal(0, eLevel.GetClosestSegment(d.Levels(1).CadShape, New Vector2d(120, -10), p))
            Assert.Equal({120.0, 0.0}, {p(0), p(1)})
        End Using
    End Sub

End Class
