Imports System.IO
Imports WF = System.Windows.Forms
Imports MainClassLibrary
Imports MainClassLibrary.ApplicationFramework

''' <summary>
''' Application framework and base types: alignment text IO, Save As, text layout, component tables
''' in the document file, segment intersection, natural-order sorting.
''' </summary>
Public Class FrameworkTests

    Public Class Item
        Inherits ComponentBase
        Private lSize As Double
        Private lWhere As New Vector2d
        Public Notes As String = ""

        Public Property Size As Double
            Get
                Return lSize
            End Get
            Set(value As Double)
                lSize = value
                OnChanged(New ObjectChangedEventArgs(Me, "Size"))
            End Set
        End Property

        Public Property Where As Vector2d
            Get
                Return lWhere
            End Get
            Set(value As Vector2d)
                lWhere = value
            End Set
        End Property

        Protected Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return {"Size", "Where"}
            End Get
        End Property

        Public Overrides Sub ReadSpecialData(sr As IO1.Rdr)
            Notes = sr.ReadLine.Substring("Notes = ".Length)
        End Sub

        Public Overrides Sub WriteSpecialData(sw As StreamWriter)
            sw.WriteLine("Notes = " & Notes)
        End Sub
    End Class

    Public Class ItemDictionary
        Inherits ComponentDictionary(Of Item, Owner)
        Public Sub New(parent As Owner)
            MyBase.New(parent, "Items")
            lNamePrefix = "I"
        End Sub
        Public Overrides Function GetNew() As IComponent
            Return New Item
        End Function
    End Class

    Public Class Owner
        Inherits ComponentBase
        Public ReadOnly Property Items As New ItemDictionary(Me)
    End Class

    Public Class Doc
        Inherits DocumentForm
        Private lDepth As Double
        Public Special As String = ""
        Public Sub New(mf As MainForm)
            MyBase.New(mf)
        End Sub
        Public Property Depth As Double
            Get
                Return lDepth
            End Get
            Set(value As Double)
                lDepth = value
                OnChanged(New ObjectChangedEventArgs(Me, "Depth"))
            End Set
        End Property
        Public Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return {"Depth"}
            End Get
        End Property
        Protected Overrides Sub WriteSpecialData(sw As StreamWriter)
            sw.WriteLine(Special)
        End Sub
        Protected Overrides Sub ReadSpecialData(sr As IO1.Rdr, ss As SplashScreen)
            Special = sr.ReadBlankLines
        End Sub
    End Class

    <Fact>
    Public Sub DocumentSavedAndOpened()
        Dim mf As New MainForm
        Dim d As New Doc(mf)
        d.Description = "two" & vbLf & "lines"
        d.Depth = 2.5
        d.Special = "special data"
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath, "FrameworkTests.wst")
        Dim ex As Exception = Nothing
        Assert.True(DocumentForm.SaveAs(mf, d, path, ex))
        Dim d2 As DocumentForm = New Doc(mf)
        Dim msg As String = ""
        Assert.True(DocumentForm.Open(path, True, d2, msg), msg)
        Assert.Equal("two" & vbLf & "lines", d2.Description)
        Assert.Equal(2.5, CType(d2, Doc).Depth)
        Assert.Equal("special data", CType(d2, Doc).Special)
        Assert.True(d2.FileUpdated)
        Assert.False(d2.IsOpenForEdit)
    End Sub

    ''' <summary>
    ''' File > Save As with a name whose extension is not the document's: the document goes to the
    ''' folder chosen in the dialog, with the document extension.
    ''' </summary>
    <Fact>
    Public Sub SaveAsKeepsTheChosenFolder()
        Dim dir As String = Path.Combine(Path.GetTempPath, "FrameworkTests")
        Directory.CreateDirectory(dir)
        File.Delete(Path.Combine(dir, "plan.wst"))
        Using mf As New WeakStoryTool.MainForm
            mf.Show()
            ' Saved in the folder first, so the dialog opens in a folder that exists, whatever folder
            ' Mono's dialog used last.
            Dim saveErr As Exception = Nothing
            Assert.True(DocumentForm.SaveAs(mf, mf.ActiveDocument, Path.Combine(dir, "start.wst"), saveErr))
            Dim tm As New WF.Timer With {.Interval = 50}
            Dim err As Exception = Nothing
            AddHandler tm.Tick, Sub()
                                    ' Mono's file dialog is a form of its own, titled Save As.
                                    Dim f As WF.Form = WF.Application.OpenForms.Cast(Of WF.Form).FirstOrDefault(Function(x) x.Text = "Save As" AndAlso x.Visible)
                                    If f Is Nothing Then Return
                                    tm.Stop()
                                    For i As Integer = 1 To 10 : WF.Application.DoEvents() : Threading.Thread.Sleep(10) : Next
                                    Try
                                        f.Controls.OfType(Of WF.ComboBox).First(Function(c) c.Text.EndsWith(".wst")).Text = Path.Combine(dir, "plan.v2")
                                        f.Controls.OfType(Of WF.Button).First(Function(b) b.Text = "Save").PerformClick()
                                    Catch ex As Exception
                                        err = ex
                                    Finally
                                        If f.Visible Then f.Close()
                                    End Try
                                End Sub
            tm.Start()
            Tool(mf, "bSaveAs").PerformClick()
            tm.Dispose()
            If err IsNot Nothing Then Throw err
            Assert.Equal(Path.Combine(dir, "plan.wst"), mf.ActiveDocument.Name)
            Assert.True(File.Exists(Path.Combine(dir, "plan.wst")))
        End Using
    End Sub

    <Fact>
    Public Sub AlignmentRoundTripsThroughFileText()
        For Each a As Alignment In Alignment.Combinations
            Dim text As String = Reflection.GetFormattedValue(a, "", False, Nothing, True, "|"c)
            Dim back As Object = Nothing
            Assert.True(Reflection.TryConvert(text, GetType(Alignment), back))
            Assert.True(a = CType(back, Alignment), text)
        Next
        Assert.Equal(5, Array.IndexOf(Alignment.Combinations, New Alignment(VerticalAlignmentEnum.Center, HorizontalAlignmentEnum.Right)))
        Assert.Throws(Of FormatException)(Function() Alignment.Parse("Middle"))
    End Sub

    <Fact>
    Public Sub TextLayoutWrapsAtWidth()
        Using bmp As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(bmp)
            Dim f As New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel)
            Dim t As New TextRenderer
            t.Text = "aaaa bbbb cccc dddd"
            Dim oneLine As SizeF = TextRenderer.Layout(t, g, f, 0, Alignment.TopLeft, False, False)
            Assert.Equal(1, t.LineCount)
            Dim width As Single = oneLine.Width * 0.6F
            Dim wrapped As SizeF = TextRenderer.Layout(t, g, f, width, Alignment.TopLeft, True, True)
            Assert.Equal(2, t.LineCount)
            Assert.True(wrapped.Width <= width - 2 * t.HalfPad.X)
            Assert.True(wrapped.Height > oneLine.Height)
            Assert.Equal(wrapped.Height + 2 * t.HalfPad.Y, t.LayoutSizeWithMargin.Height, 3)
            t.Text = "aa" & vbLf & "bb"
            TextRenderer.Layout(t, g, f, 0, Alignment.TopLeft, False, False)
            Assert.Equal(2, t.LineCount)
        End Using
    End Sub

    Private Shared Function WriteOwner(o As Owner) As String
        Dim ms As New MemoryStream
        Dim sw As New StreamWriter(ms)
        ComponentBase.WriteTable(sw, o, "Items")
        sw.Flush()
        Return System.Text.Encoding.UTF8.GetString(ms.ToArray)
    End Function

    Private Shared Sub ReadOwner(o As Owner, text As String, updateExisting As Boolean)
        Dim sr As New IO1.Rdr(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(text)))
        Assert.Equal("Table = Items", sr.ReadBlankLines)
        ComponentBase.ReadTable(sr, o, "Items", updateExisting)
    End Sub

    <Fact>
    Public Sub ComponentTableWrittenAndReadBack()
        Dim o As New Owner
        For Each n As String In {"A", "B"}
            Dim i As New Item
            i.Name = n
            i.Description = "item " & n
            i.Size = 1.0 / 3
            i.Where = New Vector2d(0.1, -2.5)
            i.Notes = "notes of " & n
            o.Items.Add(i)
        Next
        Dim text As String = WriteOwner(o)

        Dim o2 As New Owner
        ReadOwner(o2, text, True)
        Assert.Equal(2, o2.Items.Count)
        Dim b As Item = o2.Items("B")
        Assert.Equal("item B", b.Description)
        Assert.Equal(1.0 / 3, b.Size)
        Assert.Equal(-2.5, b.Where(1))
        Assert.Equal("notes of B", b.Notes)
        Assert.Equal("", o2.ValidationLog)

        ' An existing name is updated in place; a value the property rejects is logged.
        ReadOwner(o2, text.Replace("item A", "changed").Replace("|0.333", "|abc"), True)
        Assert.Equal(2, o2.Items.Count)
        Assert.Equal("changed", o2.Items("A").Description)
        Assert.Contains("Size could not be set to 'abc", o2.ValidationLog)
    End Sub

    <Fact>
    Public Sub ComponentChangedHeldBackWhileOpen()
        Dim i As New Item
        Dim count As Integer
        AddHandler i.Changed, Sub(s, e) count += 1
        i.Open()
        i.Size = 2
        i.Description = "x"
        Assert.Equal(0, count)
        i.Close()
        Assert.Equal(1, count)
        Assert.False(i.Close())
    End Sub

    <Fact>
    Public Sub SegmentIntersection()
        Dim p As Vector2d = Nothing
        Dim r As IntersectionResult = Vector2d.Intersection(New Vector2d(0, 0), New Vector2d(2, 2), OnSegmentOptionEnum.IncludingEnds,
                                                            New Vector2d(0, 2), New Vector2d(2, 0), OnSegmentOptionEnum.IncludingEnds, p)
        Assert.Equal(IntersectionResult.Point, r)
        Assert.Equal(1.0, p(0), 9)
        Assert.Equal(1.0, p(1), 9)
        ' Parallel segments do not meet.
        Assert.Equal(IntersectionResult.None, Vector2d.Intersection(New Vector2d(0, 0), New Vector2d(1, 0), OnSegmentOptionEnum.IncludingEnds,
                                                                    New Vector2d(0, 1), New Vector2d(1, 1), OnSegmentOptionEnum.IncludingEnds, p))
        ' The lines cross at (3, 0), outside the first segment: only the extended line meets.
        Dim a0 As New Vector2d(0, 0), a1 As New Vector2d(1, 0), b0 As New Vector2d(3, -1), b1 As New Vector2d(3, 1)
        Assert.Equal(IntersectionResult.None, Vector2d.Intersection(a0, a1, OnSegmentOptionEnum.IncludingEnds, b0, b1, OnSegmentOptionEnum.IncludingEnds, p))
        Assert.Equal(IntersectionResult.Point, Vector2d.Intersection(a0, a1, OnSegmentOptionEnum.Extend, b0, b1, OnSegmentOptionEnum.IncludingEnds, p))
        Assert.Equal(3.0, p(0), 9)
    End Sub

    ''' <summary>
    ''' An arc from the fourth quadrant past angle 0 reaches the top of its circle.
    ''' </summary>
    <Fact>
    Public Sub ArcPastAngleZeroReachesTheTop()
        Dim bb As New BoundingBox
        BoundingBox.CalculateExtents(bb, New Vector2d(0, 0), 1, -Math.PI / 4, Math.PI, False)
        Assert.Equal(1.0, bb.Top, 9)
    End Sub

    ''' <summary>
    ''' Box text with too few parts is refused with a message.
    ''' </summary>
    <Fact>
    Public Sub BoxTextWithoutHeightIsRefused()
        Dim b As Box = Nothing, msg As String = ""
        Assert.False(Box.TryParse("BL = (1, 2); W = 3", b, msg))
        Assert.Contains("height or width", msg)
    End Sub

    ''' <summary>
    ''' Natural-order sorting puts "L2" before "L10"; a descending comparer gives the reverse order.
    ''' </summary>
    <Fact>
    Public Sub AlphaNumericSortFollowsDirection()
        Dim names As New System.Collections.Generic.List(Of String) From {"L10", "L1", "L2"}
        names.Sort(New AlphaNumericComparer(names, ComponentModel.ListSortDirection.Ascending, False))
        Assert.Equal(New String() {"L1", "L2", "L10"}, names.ToArray)
        names.Sort(New AlphaNumericComparer(names, ComponentModel.ListSortDirection.Descending, False))
        Assert.Equal(New String() {"L10", "L2", "L1"}, names.ToArray)
    End Sub

    ''' <summary>
    ''' A red just short of hue 360 belongs to the red scheme and each scheme's own colour to its
    ''' scheme, so the palette lookup finds it; ARGB text with a component out of range is refused.
    ''' </summary>
    <Fact>
    Public Sub ClosestColorSchemeWrapsToRed()
        Dim hue As HueEnum, lum As LuminescenceEnum
        Color1.GetClosestColorScheme(Color1.FromHSL(350, 100, 50, 255), hue, lum)
        Assert.Equal(HueEnum.Red, hue)
        Color1.GetColorSchemeColor(hue, lum)
        For Each h As HueEnum In {HueEnum.Red, HueEnum.Green, HueEnum.Pink}
            Color1.GetClosestColorScheme(Color1.GetColorSchemeColor(h, LuminescenceEnum.Medium), hue, lum)
            Assert.Equal(h, hue)
        Next
        Dim c As Color
        Assert.False(Color1.TryParse("Color [A=255, R=300, G=0, B=0]", c))
    End Sub

    ''' <summary>
    ''' With the default gradation of 30 the hue grid has twelve cells, the last one for hue 330.
    ''' </summary>
    <Fact>
    Public Sub HueGridSelectsHue330()
        Using grid As New HueGrid
            grid.SelectedHue = 330
            Assert.Equal(11, grid.SelectedRowIndex)
            Assert.Equal(330, grid.SelectedHue)
        End Using
    End Sub

    ''' <summary>
    ''' A copied dashed line style keeps its pattern length, which sizes the legend swatch.
    ''' </summary>
    <Fact>
    Public Sub ClonedLineStyleKeepsDashPatternLength()
        Dim ls As New LineStyle(Color.Blue, 1, LineStyle.DashStyleEnum.LongDash)
        Assert.Equal(24.0F, ls.DashPatternLength)
        Assert.Equal(24.0F, ls.Clone.DashPatternLength)
    End Sub

    ''' <summary>
    ''' 12 in is 1 ft by the enum overload as by units objects; formatting with no target units uses the
    ''' source units.
    ''' </summary>
    <Fact>
    Public Sub UnitsEnumConvertAndFormatWithoutTarget()
        Assert.Equal(1.0, Units.Convert(12, Units.LengthUnitsEnum.[in], Units.LengthUnitsEnum.ft), 9)
        Assert.Equal(Units.Convert(12, "in", "ft"), Units.Convert(12, Units.LengthUnitsEnum.[in], Units.LengthUnitsEnum.ft), 9)
        Assert.Equal("2.5 ft", Units.GetFormattedStringConv(2.5, "ft", "", "0.0"))
    End Sub

    ''' <summary>
    ''' An entry that is not a time reverts a new box to its blank text.
    ''' </summary>
    <Fact>
    Public Sub TimeTextBoxRevertsToBlank()
        Using tb As New TimeTextBox
            tb.Text = "noon"
            Assert.Equal("", tb.Text)
        End Using
    End Sub

    ''' <summary>
    ''' Raising Maximum from 10 to 20 at value 5 moves the thumb to the step of 5 in the new range.
    ''' </summary>
    <Fact>
    Public Sub TrackBarThumbFollowsNewRange()
        Using tb As New TrackBar
            tb.Value = 5
            tb.Maximum = 20
            Assert.Equal(5, DirectCast(tb, WF.TrackBar).Value)
            Assert.Equal(5.0, tb.Value)
        End Using
    End Sub

    ''' <summary>
    ''' A new range with exclusive ends shows the track bar's clamped value in the text box.
    ''' </summary>
    <Fact>
    Public Sub TrackBarWithTextBoxShowsClampedValue()
        Using c As New TrackBarWithTextBox
            c.Value = 10
            c.SetParams(0, 10, False, True)
            Assert.Equal(9.5, c.Value)
            Assert.Equal(9.5, DirectCast(c.Controls.Find("TextBox", True)(0), NumericTextBox).Number)
            c.Value = 0
            c.ExclusiveMin = True
            Assert.Equal(0.5, DirectCast(c.Controls.Find("TextBox", True)(0), NumericTextBox).Number)
        End Using
    End Sub

End Class
