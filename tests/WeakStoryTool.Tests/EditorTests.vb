Imports System.Reflection
Imports System.Windows.Forms
Imports MainClassLibrary
Imports TormeVex

''' <summary>
''' TormeVex's editors and dialogs opened by their typed commands on a shown panel, each with one
''' typical edit that must reach the drawing.
''' </summary>
Public Class EditorTests

    Private Const bf As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    Private Shared Sub Click(o As Object, name As String)
        CType(M(o, name), System.Windows.Forms.Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Runs the edit on a panel in a shown form, then closes every form it left open.
    ''' </summary>
    Private Shared Sub OnPanel(edit As Action(Of TormeVex.CadPanel))
        Dim f As New Form With {.Size = New Size(1200, 900)}
        Dim cp As New TormeVex.CadPanel With {.Dock = DockStyle.Fill}
        cp.RegisterDefaultCommands()
        f.Controls.Add(cp)
        Try
            f.Show()
            edit(cp)
        Finally
            For Each o As Form In Application.OpenForms.Cast(Of Form).ToArray
                If o IsNot f Then o.Close()
            Next
            f.Close()
            f.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Answers modal dialogs shown while the command runs: each tick passes the open dialog of
    ''' type T to reply, and closes any message box.
    ''' </summary>
    Private Shared Function Answer(Of T As Form)(reply As Action(Of T)) As Timer
        Dim tm As New Timer With {.Interval = 100}
        AddHandler tm.Tick, Sub()
                                For Each o As Form In Application.OpenForms.Cast(Of Form).ToArray
                                    If o.GetType.Name.Contains("MessageBox") Then o.Close() : Return
                                Next
                                Dim d As T = Application.OpenForms.OfType(Of T).FirstOrDefault
                                If d IsNot Nothing AndAlso d.Visible Then reply(d)
                            End Sub
        tm.Start()
        Return tm
    End Function

    Private Shared Function NewText(cp As TormeVex.CadPanel, s As String) As eText
        Dim t As New eText(cp.CurrentEntityList)
        t.Open()
        t.Text = s
        t.Close()
        Return Add(cp, t)
    End Function

    Private Shared Function NewLine(cp As TormeVex.CadPanel) As eLine
        Dim l As New eLine(cp.CurrentEntityList)
        l.Open()
        Vector2d.Assign(New Vector2d(10, 5), l.Point1)
        l.Close()
        Return Add(cp, l)
    End Function

#Region "Layers and styles"

    <Fact>
    Public Sub LayerRenamedMergedAndColouredInLayerEditorReachesEntities()
        OnPanel(Sub(cp)
                    Dim l As eLine = NewLine(cp)
                    Enter(cp, "la")
                    Dim le As LayerEditor = cp.LayerEditor
                    Dim pe As PropertyEditor.Container = M(le, "propertyEditor")
                    Click(le, "bNewLayer")
                    Dim first As Layer = cp.CurrentLayer
                    cp.CurrentEntityList.Open() : l.Open() : l.Layer = first : l.Close() : cp.CurrentEntityList.Close()
                    pe.Item("Name").InputControl.Text = "Walls"
                    Assert.Equal("Walls", l.Layer.Name)

                    ' The line colour is picked in the colour set's dialog.
                    Using tm As Timer = Answer(Of ColorSetPickerDialog)(Sub(d)
                                                                             d.ColorPickerControl.SelectedColor = Color.Red
                                                                             Click(d, "bOK")
                                                                         End Sub)
                        GetType(Control).GetMethod("OnClick", bf).Invoke(M(M(pe.Item("ColorSet"), "colorSetControl"), "bFore"), {EventArgs.Empty})
                    End Using
                    Assert.Equal(Color.Red.ToArgb, l.Layer.ColorSet.ForeColor.ToArgb)

                    ' Merging both selected layers into the new one moves the line onto it.
                    Click(le, "bNewLayer")
                    Dim target As Layer = cp.CurrentLayer
                    Dim lb As Object = M(le, "lbLayers")
                    lb.SelectedItems.Add(first)
                    Using tm As Timer = Answer(Of LayerMergeDialog)(Sub(d)
                                                                        M(d, "lbLayers").SelectedItem = target
                                                                        Click(d, "OK_Button")
                                                                    End Sub)
                        Click(le, "bMerge")
                    End Using
                    Assert.Same(target, l.Layer)
                    Assert.False(cp.LayerDictionary.Contains(first))
                End Sub)
    End Sub

    <Fact>
    Public Sub TextStyleHeightChangedInEditorResizesTexts()
        OnPanel(Sub(cp)
                    Dim t As eText = NewText(cp, "Hello")
                    Enter(cp, "ts")
                    Dim ed As TextStyleEditor = cp.TextStyleEditor
                    cp.SelectEntities({t}, False, Nothing)
                    Dim h As Double = t.LayoutBox.Height
                    CType(M(ed, "propertyEditor"), PropertyEditor.Container).Item("FontHeightInPoints").InputControl.Text = CStr(t.TextStyle.FontHeightInPoints * 2)
                    Assert.InRange(t.LayoutBox.Height, 1.9 * h, 2.1 * h)
                End Sub)
    End Sub

    ''' <summary>
    ''' In the current layout's layer overrides (llor), isolating Walls turns the other layers off
    ''' on the layout, so a line on Beams is no longer drawn; Walls' settings pasted onto Beams turn
    ''' it on again.
    ''' </summary>
    <Fact>
    Public Sub LayerOverridesIsolatedAndPastedReachLayout()
        OnPanel(Sub(cp)
                    Dim l As eLine = NewLine(cp)
                    Dim walls As New Layer(cp.LayerDictionary, "Walls"), beams As New Layer(cp.LayerDictionary, "Beams")
                    cp.LayerDictionary.Open() : cp.LayerDictionary.Add(walls) : cp.LayerDictionary.Add(beams) : cp.LayerDictionary.Close()
                    cp.CurrentEntityList.Open() : l.Open() : l.Layer = beams : l.Close() : cp.CurrentEntityList.Close()
                    Enter(cp, "llor")
                    Dim loc As LayerOverrideControl = M(cp.CurrentTransactor, "editor")
                    Dim lb As Object = M(loc, "lbLayers")
                    Dim items = CType(M(loc, "layerOverrides"), IEnumerable).Cast(Of LayerOverride).ToList
                    lb.ClearSelected()
                    lb.SelectedItems.Add(items.First(Function(o) o.Layer Is walls))
                    CType(lb.ContextMenuStrip, ContextMenuStrip).Items(0).PerformClick()
                    Assert.True(cp.CurrentLayout.LayerOverrides.IsDrawSupressed(l))

                    Click(loc, "bCopyProperties")
                    lb.ClearSelected()
                    lb.SelectedItems.Add(items.First(Function(o) o.Layer Is beams))
                    Click(loc, "bPasteProperties")
                    Assert.False(cp.CurrentLayout.LayerOverrides.IsDrawSupressed(l))
                End Sub)
    End Sub

    ''' <summary>
    ''' Letters typed in the layer editor's name field, delivered as the message loop delivers
    ''' them, go into the field and open none of the program's menus.
    ''' </summary>
    <Fact>
    Public Sub LayerNameTypedInProgramOpensNoMenu()
        Using mf As New WeakStoryTool.MainForm
            mf.Show()
            Dim cp As TormeVex.CadPanel = mf.ActiveDocument.CadPanel
            Enter(cp, "la")
            Dim tb As TeBo = CType(M(cp.LayerEditor, "propertyEditor"), PropertyEditor.Container).Item("Name").InputControl
            tb.SelectAll()
            For Each c As Char In "Walls Hf"
                Dim m As Message = Message.Create(tb.Handle, CInt(WM_MessageEnum.Char), New IntPtr(AscW(c)), IntPtr.Zero)
                If tb.PreProcessControlMessage(m) <> PreProcessControlState.MessageProcessed Then GetType(TeBo).GetMethod("WndProc", bf).Invoke(tb, {m})
            Next
            Assert.Equal("Walls Hf", tb.Text)
            Assert.DoesNotContain(mf.MainMenuStrip.Items.OfType(Of ToolStripMenuItem), Function(i) i.DropDown.Visible)
            Assert.Single(mf.MdiChildren)
        End Using
    End Sub

#End Region

#Region "Entities"

    ''' <summary>
    ''' With two blocks, InsertBlock and ChangeBlock ask for the block in a list of thumbnails.
    ''' </summary>
    <Fact>
    Public Sub BlockInsertedAndChangedFromListOfTwo()
        OnPanel(Sub(cp)
                    For Each name As String In {"B1", "B2"}
                        cp.SelectEntities({NewLine(cp)}, False, Nothing)
                        Enter(cp, "b", name, "0,0")
                    Next
                    Enter(cp, "i")
                    Choose(cp, "B1")
                    Enter(cp, "20,20", "2", "30")
                    Dim r As eBlockReference = cp.CurrentEntityList.OfType(Of eBlockReference).Last
                    Assert.Equal({"B1", "2", "30"}, {r.BlockDefinition.Name, CStr(r.Transform.Scale), CStr(Math.Round(r.Transform.Angle * 180 / Math.PI, 9))})
                    cp.SelectEntities({r}, False, Nothing)
                    Enter(cp, "chb")
                    Choose(cp, "B2")
                    Assert.Equal("B2", r.BlockDefinition.Name)
                End Sub)
    End Sub

    <Fact>
    Public Sub LayerChosenInEntityEditorMovesLine()
        OnPanel(Sub(cp)
                    Dim l As eLine = NewLine(cp)
                    Dim la As New Layer(cp.LayerDictionary, "Beams")
                    cp.LayerDictionary.Open() : cp.LayerDictionary.Add(la) : cp.LayerDictionary.Close()
                    cp.SelectEntities({l}, False, Nothing)
                    Enter(cp, "mo")
                    Dim se As EntityEditorLine = M(cp.EntityEditor, "selectedEditor")
                    Dim cb As Object = CType(M(se, "propertyEditor"), PropertyEditor.Container).Item("Layer").InputControl
                    cb.SelectedItem = la
                    GetType(System.Windows.Forms.ComboBox).GetMethod("OnSelectionChangeCommitted", bf).Invoke(cb, {EventArgs.Empty})
                    Assert.Same(la, l.Layer)
                End Sub)
    End Sub

    ''' <summary>
    ''' A letter above code 255 (Greek Delta), typed as the message loop delivers it: the layer
    ''' editor's name box drops it, as it drops all but printable ASCII, and the Entity Editor's
    ''' layer list finds the layer it starts and moves the line onto it.
    ''' </summary>
    <Fact>
    Public Sub GreekLetterTypedInLayerEditorAndEntityEditorLayerList()
        OnPanel(Sub(cp)
                    Dim l As eLine = NewLine(cp)
                    Dim delta As Char = ChrW(&H394)
                    Dim la As New Layer(cp.LayerDictionary, delta & "-Walls")
                    cp.LayerDictionary.Open() : cp.LayerDictionary.Add(la) : cp.LayerDictionary.Close()
                    Enter(cp, "la")
                    Dim tb As Control = CType(M(cp.LayerEditor, "propertyEditor"), PropertyEditor.Container).Item("Name").InputControl
                    cp.SelectEntities({l}, False, Nothing)
                    Enter(cp, "mo")
                    Dim cb As Control = CType(M(M(cp.EntityEditor, "selectedEditor"), "propertyEditor"), PropertyEditor.Container).Item("Layer").InputControl
                    Dim name As String = tb.Text
                    For Each c As Control In {tb, cb}
                        Dim m As Message = Message.Create(c.Handle, CInt(WM_MessageEnum.Char), New IntPtr(AscW(delta)), IntPtr.Zero)
                        c.GetType.GetMethod("WndProc", bf).Invoke(c, {m})
                    Next
                    Assert.Equal(name, tb.Text)
                    Assert.Same(la, l.Layer)
                End Sub)
    End Sub

    ''' <summary>
    ''' Of two selected lines one displays its length and the other its area, so the Entity Editor
    ''' shows both mixed; unchecking Length clears it on the first line and does not set it on the
    ''' other, whose area stays.
    ''' </summary>
    <Fact>
    Public Sub DisplayPropertyUncheckedForTwoLinesSetsItOnNeither()
        OnPanel(Sub(cp)
                    Dim l1 As eLine = NewLine(cp), l2 As eLine = NewLine(cp)
                    cp.CurrentEntityList.Open()
                    l1.Open() : l1.DisplayProperties = eLinearEntity.PropertyEnum.Length : l1.Close()
                    l2.Open() : l2.DisplayProperties = eLinearEntity.PropertyEnum.Area : l2.Close()
                    cp.CurrentEntityList.Close()
                    cp.SelectEntities({l1, l2}, False, Nothing)
                    Enter(cp, "mo")
                    Dim fc As Control = CType(M(M(cp.EntityEditor, "selectedEditor"), "propertyEditor"), PropertyEditor.Container).Item("DisplayProperties").InputControl
                    Dim box As System.Windows.Forms.CheckBox = fc.Controls.Find("Length", True)(0)
                    Assert.Equal(CheckState.Indeterminate, box.CheckState)
                    box.Checked = False
                    Assert.Equal({eLinearEntity.PropertyEnum.None, eLinearEntity.PropertyEnum.Area}, {l1.DisplayProperties, l2.DisplayProperties})
                End Sub)
    End Sub

    <Fact>
    Public Sub EntityBrowserClosesEntityListItOpened()
        OnPanel(Sub(cp)
                    NewLine(cp)
                    Dim listed As Integer
                    Using tm As Timer = Answer(Of EntityBrowserForm)(Sub(f)
                                                                         listed = CType(M(f, "lbEntities"), System.Windows.Forms.ListBox).Items.Count
                                                                         f.Close()
                                                                     End Sub)
                        Enter(cp, "BrowseEntities")
                    End Using
                    Assert.Equal(1, listed)
                    Assert.False(cp.CurrentEntityList.IsOpen)
                End Sub)
    End Sub

    ''' <summary>
    ''' One embedded and one external bitmap disable the embed button; pointing the embedded one at
    ''' a file makes both external, which enables the button again, to embed.
    ''' </summary>
    <Fact>
    Public Sub BitmapEmbedButtonEnabledAgainAfterMixedSelection()
        OnPanel(Sub(cp)
                    Dim inside As eBitmap = Add(cp, New eBitmap(cp.CurrentEntityList))
                    Dim outside As eBitmap = Add(cp, New eBitmap(cp.CurrentEntityList))
                    ' The image thread that Add started is let finish first, so it does not race the embedding below.
                    Threading.SpinWait.SpinUntil(Function() inside.FileState = eImage.FileStateEnum.NoFilePath, 5000)
                    GetType(eBitmap).GetMethod("SetEmbeddedImage", BindingFlags.NonPublic Or BindingFlags.Static, Nothing,
                                               {GetType(eBitmap), GetType(Bitmap), GetType(IO1.ImageInfo.ImageTypeEnum), GetType(Exception).MakeByRefType}, Nothing) _
                        .Invoke(Nothing, {inside, New Bitmap(4, 4), IO1.ImageInfo.ImageTypeEnum.Png, Nothing})
                    cp.SelectEntities({inside, outside}, False, Nothing)
                    Enter(cp, "mo")
                    Dim bEmbed As PropertyEditor.Button = M(M(cp.EntityEditor, "selectedEditor"), "bEmbed")
                    Assert.False(bEmbed.Enabled)
                    Dim file As String = IO.Path.Combine(IO.Path.GetTempPath, "EmbedButton.png")
                    Using png As New Bitmap(4, 4) : png.Save(file, Imaging.ImageFormat.Png) : End Using
                    cp.CurrentEntityList.Open() : inside.Open() : inside.FilePath = file : inside.Close() : cp.CurrentEntityList.Close()
                    Assert.True(bEmbed.Enabled)
                    Assert.Equal("Embed image", bEmbed.ButtonControl.Text)
                End Sub)
    End Sub

    ''' <summary>
    ''' With no bitmap left bound, the bitonal map button, like the colour map button, asks for an
    ''' image instead of opening its dialog.
    ''' </summary>
    <Fact>
    Public Sub BitonalMapButtonWithNoBitmapBoundAsksForOne()
        OnPanel(Sub(cp)
                    cp.SelectEntities({Add(cp, New eBitmap(cp.CurrentEntityList))}, False, Nothing)
                    Enter(cp, "mo")
                    Dim se As EntityEditorBitmap = M(cp.EntityEditor, "selectedEditor")
                    CType(M(se, "propertyEditor"), PropertyEditor.Container).ClearBoundItems()
                    GetType(EntityEditorBitmap).GetMethod("bBitonalMap_Click", bf).Invoke(se, {Nothing, Nothing})
                    Assert.Equal("Select at lease one image", M(cp.EntityEditor.StatusStrip, "msg"))
                End Sub)
    End Sub

#End Region

#Region "Texts"

    <Fact>
    Public Sub FindReplaceReplacesOneThenAll()
        OnPanel(Sub(cp)
                    Dim t1 As eText = NewText(cp, "Hello world"), t2 As eText = NewText(cp, "other world")
                    Enter(cp, "FindReplace")
                    Dim ed As FindReplaceEditor = cp.FindReplaceEditor
                    For Each box In {New With {.Name = "tbFindWhat", .Text = "world"}, New With {.Name = "tbReplaceWith", .Text = "earth"}}
                        Dim tb As Control = M(M(ed, "FindReplaceControl1"), box.Name)
                        tb.Text = box.Text
                        GetType(Control).GetMethod("OnValidated", bf).Invoke(tb, {EventArgs.Empty})
                    Next
                    Click(ed, "bFindAll")
                    Click(ed, "bReplace")
                    Assert.Equal({"Hello earth", "other world"}, {t1.Text, t2.Text})
                    Using tm As Timer = Answer(Of Form)(Sub(f)
                                                        End Sub)
                        Click(ed, "bReplaceAll")
                    End Using
                    Assert.Equal("other earth", t2.Text)
                End Sub)
    End Sub

    <Fact>
    Public Sub SpellCheckAppliesReplacementAndSkipsIgnoredWord()
        OnPanel(Sub(cp)
                    Dim t As eText = NewText(cp, "Helo wrld")
                    Dim words As New List(Of String)
                    Using tm As Timer = Answer(Of SpellCheckWordNotFoundDialog)(Sub(d)
                                                                                    words.Add(CType(M(d, "lblWordNotFound"), Control).Text.Split(Chr(10))(0))
                                                                                    CType(M(d, "tbReplaceWith"), Control).Text = "Hello"
                                                                                    Click(d, If(words.Count = 1, "bApply", "bSkip"))
                                                                                End Sub),
                          tmStart As Timer = Answer(Of SpellCheckDialog)(Sub(d) If words.Count = 0 Then Click(d, "bStart"))
                        Enter(cp, "SpellCheck")
                    End Using
                    Assert.Equal({"Helo", "wrld"}, words)
                    Assert.Equal("Hello wrld", t.Text)
                End Sub)
    End Sub

    ''' <summary>
    ''' With Whole word on, the search text is plain text: "1.5" replaces 1.5 but not 105.
    ''' </summary>
    <Fact>
    Public Sub FindReplaceWholeWordTakesDotAsPlainText()
        OnPanel(Sub(cp)
                    Dim t As eText = NewText(cp, "size 1.5 or 105")
                    Enter(cp, "FindReplace")
                    Dim ed As FindReplaceEditor = cp.FindReplaceEditor
                    CType(M(M(ed, "FindReplaceControl1"), "chkbWholeWord"), System.Windows.Forms.CheckBox).Checked = True
                    For Each box In {New With {.Name = "tbFindWhat", .Text = "1.5"}, New With {.Name = "tbReplaceWith", .Text = "2.0"}}
                        Dim tb As Control = M(M(ed, "FindReplaceControl1"), box.Name)
                        tb.Text = box.Text
                        GetType(Control).GetMethod("OnValidated", bf).Invoke(tb, {EventArgs.Empty})
                    Next
                    Click(ed, "bFindAll")
                    Click(ed, "bReplace")
                    Assert.Equal("size 2.0 or 105", t.Text)
                End Sub)
    End Sub

    ''' <summary>
    ''' Letters typed in a row into the Entity Editor's Text box of a selected text, all queued
    ''' before the first is handled (as keys typed at 80 ms are while the program writes the one
    ''' before), all reach the text; undo takes the last edit back in the box and the text.
    ''' </summary>
    <Fact>
    Public Sub TextTypedInRowInEntityEditorReachesText()
        Using mf As New WeakStoryTool.MainForm
            mf.Show()
            Dim cp As TormeVex.CadPanel = mf.ActiveDocument.CadPanel
            Dim t As eText = NewText(cp, "Hello")
            cp.SelectEntities({t}, False, Nothing)
            Enter(cp, "mo")
            Dim tb As TeBo = CType(M(M(cp.EntityEditor, "selectedEditor"), "propertyEditor"), PropertyEditor.Container).Item("Text").InputControl
            tb.CursorIndex = tb.TextLength
            For Each c As Char In " world"
                tb.BeginInvoke(Sub()
                                   Dim m As Message = Message.Create(tb.Handle, CInt(WM_MessageEnum.Char), New IntPtr(AscW(c)), IntPtr.Zero)
                                   If tb.PreProcessControlMessage(m) <> PreProcessControlState.MessageProcessed Then GetType(TeBo).GetMethod("WndProc", bf).Invoke(tb, {m})
                               End Sub)
            Next
            Application.DoEvents()
            Assert.Equal({"Hello world", "Hello world"}, {tb.Text, t.Text})
            Enter(cp, "u")
            Assert.Equal({"Hello ", "Hello "}, {tb.Text, t.Text})
        End Using
    End Sub

#End Region

#Region "Units"

    ''' <summary>
    ''' Tracking lengths set as op sets them, in_frac without units, read as decimal inches
    ''' converted from the panel's feet: the line command's thickness, a length and a point.
    ''' </summary>
    <Fact>
    Public Sub TrackingInFractionalInchesWithoutUnitsReadsDecimalInches()
        OnPanel(Sub(cp)
                    cp.LengthUnits = Units.GetUnits("ft")
                    Dim lf As LengthFormat = cp.LengthFormatTracking
                    lf.UnitsType = LengthFormat.UnitsTypeEnum.in_frac
                    lf.ShowUnits = False
                    lf.FormatType = LengthFormat.FormatTypeEnum.Decimal
                    lf.Precision = 2
                    Enter(cp, "line")
                    Assert.Contains("(currently 0.00)", cp.ConsolePrompt)
                    Assert.Equal({"18.00", "[12.00, 6.00]"}, {lf.GetFormattedString(1.5), lf.GetFormattedString(New Vector2d(1, 0.5))})
                End Sub)
    End Sub

    ''' <summary>
    ''' Under a decimal-comma culture, steel and wood sections inserted with stl and wd keep the
    ''' tables' sizes: W12X26 is 6.49 by 12.2 in, 2x10 is 1.5 by 9.25 in.
    ''' </summary>
    <Fact>
    Public Sub CrossSectionsUnderDecimalCommaCultureKeepTableSizes()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        OnPanel(Sub(cp)
                    Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                    Try
                        For Each c In {New With {.Cmd = "stl", .Name = "W12X26", .W = 6.49, .H = 12.2}, New With {.Cmd = "wd", .Name = "2x10", .W = 1.5, .H = 9.25}}
                            Enter(cp, c.Cmd)
                            Choose(cp, c.Name)
                            UserInput.Click(cp, 0, 0)
                            Enter(cp, "")
                            Dim bb As BoundingBox = cp.CurrentEntityList.OfType(Of eCrossSection).Last.BoundingBox
                            Assert.Equal({c.W, c.H}, {Math.Round(bb.Width, 9), Math.Round(bb.Height, 9)})
                        Next
                    Finally
                        Threading.Thread.CurrentThread.CurrentCulture = culture
                    End Try
                End Sub)
    End Sub

#End Region

End Class
