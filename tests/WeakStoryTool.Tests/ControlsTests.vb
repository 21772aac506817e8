Imports System.Windows.Forms
Imports MainClassLibrary

''' <summary>
''' Controls and colour UI of MainClassLibrary: the HSL colour rules and the colour picker built on
''' them, time parsing, the bound list box and the grid's copy with units.
''' </summary>
Public Class ControlsTests

    <Fact>
    Public Sub HslRoundTripGivesBackTheColor()
        Dim c As Color = Color.FromArgb(255, 200, 100, 50)
        Dim h, s, l As Integer
        c.GetHSL(h, s, l)
        Assert.Equal({20, 60, 49}, {h, s, l})
        Dim back As Color = FromHSL(h, s, l)
        Assert.InRange(Math.Abs(back.R - 200) + Math.Abs(back.G - 100) + Math.Abs(back.B - 50), 0, 6)
        ' Gray has no hue and saturation.
        Color.FromArgb(128, 128, 128).GetHSL(h, s, l)
        Assert.Equal({0, 0, 50}, {h, s, l})
        Assert.Equal(Color.FromArgb(255, 128, 128, 128).ToArgb(), FromHSL(0, 0, 50).ToArgb())
    End Sub

    <Fact>
    Public Sub ColorPickerBuildsColorFromEitherComponentFamily()
        Using cp As New ColorPickerControl
            cp.SelectedColor = Color.FromArgb(255, 255, 0, 0)
            Assert.Equal({0, 100, 50}, {cp.Hue, cp.Saturation, cp.Luminescence})

            ' Differing reds: ARGB is incomplete but AHSL is complete, so the color follows HSL.
            Dim d As New Dictionary(Of ColorComponentEnum, Integer) From {
                {ColorComponentEnum.Alpha, 255}, {ColorComponentEnum.Red, -1},
                {ColorComponentEnum.Hue, 120}, {ColorComponentEnum.Saturation, 100}, {ColorComponentEnum.Luminescence, 50}}
            cp.SetComponents(d, True)
            Assert.False(cp.SelectedColorIsNull)
            Assert.Equal(Color.FromArgb(255, 0, 255, 0).ToArgb(), cp.SelectedColor.ToArgb())

            ' With a component of each family unknown the color is null.
            d(ColorComponentEnum.Hue) = -1
            cp.SetComponents(d, True)
            Assert.True(cp.SelectedColorIsNull)
            Assert.True(cp.BaseColorIsNull)
        End Using
    End Sub

    <Fact>
    Public Sub TimeTextBoxParsesTimesAndRejectsOthers()
        Using tb As New TimeTextBox
            Dim t As Date
            Assert.True(tb.TryParse("13:05:30", t))
            Assert.Equal(New TimeSpan(13, 5, 30), t.TimeOfDay)
            Assert.True(tb.TryParse("1:05 PM", t))
            Assert.Equal(New TimeSpan(13, 5, 0), t.TimeOfDay)
            Assert.False(tb.TryParse("25:61", t))
            Assert.False(tb.TryParse("noon", t))
            Assert.False(tb.TryParse("", t))
            tb.AllowBlank = True
            Assert.True(tb.TryParse("", t))
            ' A range set by UseRange rejects times outside it.
            tb.Maximum = New Date(1, 1, 1, 12, 0, 0)
            tb.UseRange = UseRangeEnum.Maximum
            Assert.False(tb.TryParse("13:00:00", t))
            Assert.True(tb.TryParse("11:00:00", t))
        End Using
    End Sub

    Public Class LengthItem
        Private lLength As Double
        Private lName As String
        Public Property Length As Double
            Get
                Return lLength
            End Get
            Set(value As Double)
                lLength = value
            End Set
        End Property
        Public Property Name As String
            Get
                Return lName
            End Get
            Set(value As String)
                lName = value
            End Set
        End Property
        Public Sub New(name As String, length As Double)
            lName = name
            lLength = length
        End Sub
    End Class

    <Fact>
    Public Sub ListBoxBindingFiltersAndSelectsDataObjects()
        Dim items As New MainClassLibrary.BindingList(Of LengthItem)
        Dim a As New LengthItem("a", 1), b As New LengthItem("b", 2), c As New LengthItem("c", 3)
        items.Add(a) : items.Add(b) : items.Add(c)
        Using lb As New ListBoxBinding
            lb.SelectionMode = SelectionMode.MultiExtended
            lb.DataSource = items
            lb.Filter = Function(o) DirectCast(o, LengthItem).Length <> 2
            Assert.Equal(2, lb.Items.Count)
            Assert.Equal(2, lb.FilteredIndex(1))
            Assert.Equal(-1, lb.FilteredIndex(2))

            lb.SelectedItems.Add(c)
            Assert.Equal(New Integer() {1}, lb.SelectedIndices.Cast(Of Integer)().ToArray())
            lb.SetSelected(0, True)
            Assert.True(lb.SelectedItems.Contains(a))
            ' Filtered out, a leaves the selection.
            lb.Filter = Function(o) DirectCast(o, LengthItem).Length > 1
            Assert.Equal(New Object() {c}, lb.SelectedItems.ToArray())
        End Using
    End Sub

    Private Class NumericTextBoxProbe : Inherits NumericTextBox
        Public Function TextBounds() As RectangleF
            Return textObject.GetBounds(Graphics)
        End Function
    End Class

    ''' <summary>
    ''' At the program's size of 50 x 20, the digits of the owner-drawn box reach their baseline
    ''' inside the text area, so none is clipped at the bottom.
    ''' </summary>
    <Fact>
    Public Sub NumericTextBoxDrawsItsDigitsWhole()
        Using f As New Form, tb As New NumericTextBoxProbe With {.Size = New Size(50, 20)}
            f.Controls.Add(tb)
            f.Show()
            tb.SetNumberWithoutValidation(2)
            Dim baseline As Single = tb.TextBounds.Top + MainClassLibrary.TextRenderer.GetBaselineOffset(tb.Font, tb.Graphics)
            Assert.InRange(baseline, tb.LayoutBounds.Top, tb.LayoutBounds.Bottom)
        End Using
    End Sub

    ''' <summary>
    ''' A numeric box disposed with its form repaints while its window goes; the dialog shown next
    ''' still waits for its answer.
    ''' </summary>
    <Fact>
    Public Sub DialogAfterDisposedNumericBoxWaitsForItsAnswer()
        Using f As New Form, tb As New NumericTextBox
            f.Controls.Add(tb)
            f.Show()
        End Using
        Using d As New Form, tm As New Timer With {.Interval = 100}
            AddHandler tm.Tick, Sub() d.DialogResult = DialogResult.OK
            tm.Start()
            Assert.Equal(DialogResult.OK, d.ShowDialog())
        End Using
    End Sub

    <Fact>
    Public Sub GridCopiesSelectionInDisplayUnits()
        Dim items As New MainClassLibrary.BindingList(Of LengthItem)
        items.Add(New LengthItem("a", 2.5))
        items.Add(New LengthItem("b", 0.1))
        Using f As New Form, dgv As New MainClassLibrary.DataGridView
            dgv.AutoGenerateColumns = False
            dgv.Columns.Add(New TextBoxColumn("Name", "Name"))
            dgv.Columns.Add(New NumericTextBoxColumn("Length", "Length", "0.##", , , , , Units.GetUnits("m"), Units.GetUnits("mm")))
            f.Controls.Add(dgv)
            dgv.DataSource = items
            ' The grid tracks its selection only while shown.
            f.Show()
            dgv.SelectAll()

            dgv.CopyUnitsMode = MainClassLibrary.DataGridView.CopyUnitsModeEnum.InCell
            Assert.Equal("a" & vbTab & "2500 mm" & vbLf & "b" & vbTab & "100 mm", dgv.GetClipboardContent().GetText())

            ' Without conversion the stored values are copied, with the units in a header row.
            dgv.CopyUnitsMode = MainClassLibrary.DataGridView.CopyUnitsModeEnum.Header
            dgv.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
            Assert.Equal("Name" & vbTab & "Length" & vbLf & vbTab & "mm" & vbLf & "a" & vbTab & "2.5" & vbLf & "b" & vbTab & "0.1",
                         dgv.GetClipboardContent().GetText())
        End Using
    End Sub

    ''' <summary>
    ''' A block pasted onto a selection of its own size fills each row from its own clipboard row;
    ''' clipboard text whose second row is the longer one is pasted whole.
    ''' </summary>
    <Fact>
    Public Sub GridPastesEveryRowOfTheClipboard()
        Dim a As New LengthItem("a", 1), b As New LengthItem("b", 2)
        Dim items As New MainClassLibrary.BindingList(Of LengthItem)
        items.Add(a) : items.Add(b)
        Using f As New Form, dgv As New MainClassLibrary.DataGridView
            dgv.Columns.Add(New TextBoxColumn("Name", "Name"))
            dgv.Columns.Add(New NumericTextBoxColumn("Length", "Length", "0.##", , , , , Units.GetUnits("m"), Units.GetUnits("mm")))
            f.Controls.Add(dgv)
            dgv.DataSource = items
            f.Show()

            dgv.SelectAll()
            Clipboard.SetText("c" & vbTab & "3000" & vbLf & "d" & vbTab & "4000")
            MainClassLibrary.DataGridView.PasteFromClipboard(dgv)
            Assert.Equal({"c", "d"}, {a.Name, b.Name})
            Assert.Equal({3.0, 4.0}, {a.Length, b.Length})

            dgv.ClearSelection()
            dgv(0, 0).Selected = True
            Clipboard.SetText("e" & vbLf & "f" & vbTab & "5000")
            MainClassLibrary.DataGridView.PasteFromClipboard(dgv)
            Assert.Equal({"e", "f"}, {a.Name, b.Name})
            Assert.Equal(5.0, b.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Selecting objects of which one is not in the grid's list selects the others, and the grid
    ''' goes on following the user's selection.
    ''' </summary>
    <Fact>
    Public Sub GridSelectsTheListedObjectsItHolds()
        Dim a As New LengthItem("a", 1), b As New LengthItem("b", 2)
        Dim items As New MainClassLibrary.BindingList(Of LengthItem)
        items.Add(a) : items.Add(b)
        Using f As New Form, dgv As New MainClassLibrary.DataGridView
            dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            dgv.Columns.Add(New TextBoxColumn("Name", "Name"))
            f.Controls.Add(dgv)
            dgv.DataSource = items
            f.Show()

            dgv.SelectObjects({New LengthItem("x", 0), b})
            Assert.Same(b, dgv.SelectedObject)
            dgv.ClearSelection()
            dgv.Rows(0).Selected = True
            Assert.Same(a, dgv.SelectedObject)
        End Using
    End Sub

    ''' <summary>
    ''' A new filter clears the list view's selection, so Delete pressed then removes nothing.
    ''' </summary>
    <Fact>
    Public Sub BindingListViewDeletesNoObjectAfterAFilterClearedTheSelection()
        Dim items As New MainClassLibrary.BindingList(Of LengthItem)
        items.Add(New LengthItem("a", 1)) : items.Add(New LengthItem("b", 2))
        Using f As New Form, lv As New BindingListView
            lv.BoundList = items
            lv.SetLinkedProperties({"Name", "Length"}, {"Name", "Length"})
            f.Controls.Add(lv)
            f.Show()
            lv.Items(1).Selected = True
            Assert.Equal(1, lv.SelectedObjects.Count)

            lv.Filter = "*"
            Assert.Equal(0, lv.SelectedObjects.Count)
            Raise(lv, "OnKeyDown", New KeyEventArgs(Keys.Delete))
            Assert.Equal(2, items.Count)
        End Using
    End Sub

    ''' <summary>
    ''' The Length units list of op ▸ Units settings for tracking draws its rows, as Windows does,
    ''' at least as tall as its names, so each row shows its name.
    ''' </summary>
    <Fact>
    Public Sub OptionsLengthUnitsRowsFitTheirNames()
        Using mf As New WeakStoryTool.MainForm
            mf.Show()
            Dim cp As TormeVex.CadPanel = mf.ActiveDocument.CadPanel
            Enter(cp, "op")
            Dim combo As ComboBoxEnum = CType(M(cp.CadPanelOptionsEditor, "cobLengthTrackingUnits"), PropertyEditor.ComboBoxEnum).ComboBox
            Assert.InRange(combo.ItemHeight, System.Windows.Forms.TextRenderer.MeasureText("in_frac", combo.Font).Height, 100)
        End Using
    End Sub

    ''' <summary>
    ''' A units box with no default units rejects text it cannot read, without an exception.
    ''' </summary>
    <Fact>
    Public Sub UnitsBoxWithoutDefaultUnitsRejectsUnreadableText()
        Using tb As New TextBoxWithUnits
            tb.Text = "abc"
            Assert.NotEqual("abc", tb.Text)
        End Using
    End Sub

    ''' <summary>
    ''' Turning Multiline off turns the line breaks of the shown text into spaces.
    ''' </summary>
    <Fact>
    Public Sub SingleLineBoxShowsLineBreaksAsSpaces()
        Using tb As New TextRendererMultilineControl
            tb.Text = "a" & vbLf & "b"
            tb.Multiline = False
            Assert.Equal("a b", tb.Text)
        End Using
    End Sub

    ''' <summary>
    ''' A laid-out text moved by X reports its bounds at the new place.
    ''' </summary>
    <Fact>
    Public Sub TextObjectMovedByXReportsMovedBounds()
        Using bmp As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(bmp), t As New TextObject("abc")
            Dim x0 As Single = t.GetBounds(g).X
            t.X = 50
            Assert.Equal(x0 + 50, t.GetBounds(g).X, 3)
        End Using
    End Sub

    ''' <summary>
    ''' An item replaced in the second sublist is reported at its row in the consolidated list, and
    ''' one replaced in a plain list at its row there.
    ''' </summary>
    <Fact>
    Public Sub ConsolidatedListReportsReplacedItemAtItsOwnRow()
        Dim first As New MainClassLibrary.BindingList(Of LengthItem), second As New MainClassLibrary.BindingList(Of LengthItem)
        first.Add(New LengthItem("a", 1)) : first.Add(New LengthItem("b", 2))
        second.Add(New LengthItem("c", 3))
        Dim cl As New ConsolidatedList(Of LengthItem)("all")
        cl.AddList(first) : cl.AddList(second)
        Dim rows As New List(Of Integer)
        AddHandler cl.ListChanged, Sub(s, e) rows.Add(e.NewIndex)
        cl.Item(2) = New LengthItem("d", 4)
        Assert.Equal({2}, rows)
        ' A plain list reports its own replaced row too.
        Dim own As New List(Of Integer)
        AddHandler first.ListChanged, Sub(s, e) own.Add(e.NewIndex)
        first.Replace(first(1), New LengthItem("e", 5))
        Assert.Equal({1}, own)
    End Sub

    ''' <summary>
    ''' A panel hidden while its redraw is suspended lays out its children again once resumed
    ''' and shown.
    ''' </summary>
    <Fact>
    Public Sub PanelHiddenWhileRedrawSuspendedLaysOutAfterResume()
        Using f As New Form, p As New Panel, c As New Panel With {.Dock = DockStyle.Fill}
            p.Controls.Add(c) : f.Controls.Add(p)
            f.Show()
            p.SuspendRedraw()
            p.Visible = False
            p.ResumeRedraw(False)
            p.Visible = True
            p.Size = New Size(150, 120)
            Assert.Equal(p.ClientSize, c.Size)
        End Using
    End Sub

    ''' <summary>
    ''' A status dialog shown as its own form disables and enables again its owner's controls.
    ''' </summary>
    <Fact>
    Public Sub StatusDialogDisablesItsOwnersControls()
        Using owner As New Form, b As New System.Windows.Forms.Button, sd As New StatusDialog
            owner.Controls.Add(b)
            owner.Show()
            sd.Show(owner, Nothing, Nothing)
            sd.DisableParentControls()
            Assert.False(b.Enabled)
            sd.EnableParentControls()
            Assert.True(b.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' Reading properties that were never written leaves the control as it is. Properties written
    ''' by another version are ignored, and the file can be written again.
    ''' </summary>
    <Fact>
    Public Sub ReadPropertiesWithoutAFileOrOfAnotherVersionLeavesTheControl()
        Using tb As New TextBox With {.Name = "tb" & Guid.NewGuid.ToString("N"), .Text = "x"}
            tb.ReadProperties(New Version(1, 0), "Text")
            Assert.Equal("x", tb.Text)
            tb.WriteProperties(New Version(1, 0), "Text")
            tb.Text = "y"
            tb.ReadProperties(New Version(2, 0), "Text")
            Assert.Equal("y", tb.Text)
            tb.WriteProperties(New Version(2, 0), "Text")
        End Using
    End Sub

    ''' <summary>
    ''' A file that is no font is refused with a message.
    ''' </summary>
    <Fact>
    Public Sub FontInstallRefusesAFileThatIsNoFont()
        Dim path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path, "no font")
        Dim msg As String = ""
        Assert.False(FontInstaller.InstallFont(path, msg))
        Assert.Equal("Font installation failed: not valid font file.", msg)
        IO.File.Delete(path)
    End Sub

End Class
