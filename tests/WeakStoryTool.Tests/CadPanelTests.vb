Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports MainClassLibrary
Imports TormeVex

''' <summary>
''' The CAD panel as the program uses it: its file format (layers, text styles and entities written
''' and read back), the rule that a layer in use cannot be removed, undo and redo of an edit, and
''' drawing commands driven by the mouse.
''' </summary>
Public Class CadPanelTests

    ''' <summary>
    ''' Builds a point on the panel's current entity list with the given location and layer, then
    ''' adds it to the list. Each change is made between Open and Close on the object being changed:
    ''' the point for its location and layer, and the list for the Add. The closing undo mark makes
    ''' the add one undo step of its own, and EditIsUndoneAndRedone relies on that.
    ''' </summary>
    Private Shared Function AddPoint(cp As TormeVex.CadPanel, x As Double, y As Double, la As Layer) As ePoint
        ' The point is given the list as its owner but is not in the list until the Add below.
        Dim p As New ePoint(cp.CurrentEntityList)
        p.Open()
        Vector2d.Assign(New Vector2d(x, y), p.Location)
        p.Layer = la
        p.Close()
        cp.CurrentEntityList.Open()
        cp.CurrentEntityList.Add(p)
        cp.CurrentEntityList.Close()
        ' Everything done since the previous mark becomes one step for UndoStack.Undo, which here
        ' is the adding of the point.
        cp.UndoStack.PlaceUndoMark("point")
        Return p
    End Function

    ''' <summary>
    ''' Creates a named, coloured layer in the panel's layer dictionary and adds it between Open and
    ''' Close. No undo mark is placed. Callers later find the layer by its name, such as "Walls".
    ''' </summary>
    Private Shared Function AddLayer(cp As TormeVex.CadPanel, name As String, c As Color) As Layer
        Dim la As New Layer(cp.LayerDictionary, name, c)
        cp.LayerDictionary.Open()
        cp.LayerDictionary.Add(la)
        cp.LayerDictionary.Close()
        Return la
    End Function

    <Fact>
    Public Sub PanelWrittenAndReadBackIsEqual()
        ' The panel is written with one extra layer, one text style and two points. The text is
        ' read into a fresh panel and each value is checked. Writing the read panel again must
        ' give the same text, apart from its ViewLimit lines.
        Dim text As String
        Using cp As New TormeVex.CadPanel
            Dim la As Layer = AddLayer(cp, "Walls", Color.Red)
            cp.TextStyleDictionary.Open()
            cp.TextStyleDictionary.Add(New TormeVex.TextStyle(cp.TextStyleDictionary, "Labels", "Arial", 0.25F, FontStyle.Bold))
            cp.TextStyleDictionary.Close()
            AddPoint(cp, 12.5, -3, la)
            ' This second point is on the default layer, so the file holds points on two layers.
            ' Only its y value of 48 is checked after the read.
            AddPoint(cp, 0, 48, cp.LayerDictionary.DefaultLayer)
            text = WriteToText(cp)
        End Using
        ' The written text opens with this marker line.
        Assert.StartsWith("<<Begin CadPanel Data", text)

        Using cp As New TormeVex.CadPanel
            Dim header As String = "", errLog As String = ""
            ' Read fills the panel given to it from a reader over the UTF-8 bytes of the text. It
            ' hands back the header and an error log through the ByRef strings, and an empty log
            ' means nothing failed to read.
            TormeVex.CadPanel.Read(cp, New IO1.Rdr(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(text))), header, errLog)
            Assert.Equal("", errLog)
            ' This layer is looked up in the new panel. The check at 63 therefore shows that the
            ' read point refers to this instance, not to the layer that was written.
            Dim la As Layer = cp.LayerDictionary("Walls")
            Assert.Equal(Color.Red.ToArgb, la.Color.ToArgb)
            Dim ts As TormeVex.TextStyle = cp.TextStyleDictionary("Labels")
            Assert.Equal("Arial", ts.FontName)
            Assert.Equal(0.25F, ts.FontHeight)
            ' The points come back in the order they were written: index 0 is the Walls point at
            ' (12.5, -3) and index 1 is the default-layer point at (0, 48).
            Dim pts = cp.CurrentEntityList.OfType(Of ePoint).ToList
            Assert.Equal(2, pts.Count)
            Assert.Equal(12.5, pts(0).Location(0))
            Assert.Equal(-3.0, pts(0).Location(1))
            Assert.Same(la, pts(0).Layer)
            Assert.Equal(48.0, pts(1).Location(1))
            ' What Read took in, Write puts out again unchanged; only the view is fitted anew to
            ' the panel.
            Assert.Equal(WithoutView(text), WithoutView(WriteToText(cp)))
        End Using
    End Sub

    ''' <summary>
    ''' A #5 bar with a square head turned 30 degrees keeps the angle that turns its head through a
    ''' write and a read.
    ''' </summary>
    <Fact>
    Public Sub RotatedSquareHeadIsReadBackTurned()
        Dim text As String
        Using cp As New TormeVex.CadPanel
            Dim rb As New eRebarSect(cp.CurrentEntityList)
            rb.Open()
            ' With this termination the bar's head is square, as the check at 87 confirms after
            ' Close.
            rb.Termination = eRebarSect.TerminationTypeEnum.Type2HeadForeground
            ' The angle is π/6 radians, which is 30 degrees.
            rb.Angle = Math.PI / 6
            rb.Close()
            cp.CurrentEntityList.Open()
            cp.CurrentEntityList.Add(rb)
            cp.CurrentEntityList.Close()
            Assert.Equal(eRebarSect.HeadShapeEnum.Square, rb.HeadShape)
            text = WriteToText(cp)
        End Using
        Using cp As New TormeVex.CadPanel
            Dim header As String = "", errLog As String = ""
            TormeVex.CadPanel.Read(cp, New IO1.Rdr(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(text))), header, errLog)
            Assert.Equal("", errLog)
            ' The angle is compared to 9 decimal places, because it makes a round trip through
            ' text.
            Assert.Equal(Math.PI / 6, cp.CurrentEntityList.OfType(Of eRebarSect).Single.Angle, 9)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the whole panel (IOOptionsEnum.All) into a StringWriter, leaving every remaining
    ''' argument Nothing, and returns the text. It is used for the first write and again after the
    ''' read.
    ''' </summary>
    Private Shared Function WriteToText(cp As TormeVex.CadPanel) As String
        Using sw As New StringWriter
            TormeVex.CadPanel.Write(cp, sw, IOOptionsEnum.All, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return sw.ToString
        End Using
    End Function

    ''' <summary>
    ''' Splits the text on CRLF or LF, drops each line starting with "ViewLimit = ", and joins the
    ''' rest with LF. Two texts that differ only in line endings or view limit therefore compare
    ''' equal. For example, "A" CRLF "ViewLimit = v" LF "B" becomes "A" LF "B".
    ''' </summary>
    Private Shared Function WithoutView(text As String) As String
        Return String.Join(vbLf, text.Split({vbCrLf, vbLf}, StringSplitOptions.None).Where(Function(l) Not l.StartsWith("ViewLimit = ")))
    End Function

    <Fact>
    Public Sub LayerInUseIsNotRemoved()
        Using cp As New TormeVex.CadPanel
            Dim la As Layer = AddLayer(cp, "Walls", Color.Red)
            Dim p As ePoint = AddPoint(cp, 1, 1, la)
            cp.LayerDictionary.Open()
            ' The point added at 113 still uses this layer, so the removal is refused. The
            ' dictionary keeps "Walls" and reports why in ValidationMessage.
            cp.LayerDictionary.Remove(la)
            cp.LayerDictionary.Close()
            Assert.True(cp.LayerDictionary.ContainsKey("Walls"))
            Assert.Contains("cannot be removed", cp.LayerDictionary.ValidationMessage)

            ' Default layers are never removed; a layer no entity uses is.
            cp.LayerDictionary.Open()
            ' Removing the default layer by name is refused in the same way.
            cp.LayerDictionary.RemoveByName("Default Layer")
            cp.LayerDictionary.Close()
            Assert.True(cp.LayerDictionary.ContainsKey("Default Layer"))
            cp.CurrentEntityList.Open()
            ' Once the only entity on Walls is gone, no entity uses the layer, so the Remove at
            ' 129 succeeds.
            cp.CurrentEntityList.Remove(p)
            cp.CurrentEntityList.Close()
            cp.LayerDictionary.Open()
            cp.LayerDictionary.Remove(la)
            cp.LayerDictionary.Close()
            Assert.False(cp.LayerDictionary.ContainsKey("Walls"))
        End Using
    End Sub

    <Fact>
    Public Sub EditIsUndoneAndRedone()
        Using cp As New TormeVex.CadPanel
            ' AddPoint leaves one "point" mark, and the move below adds a second mark, "move".
            Dim p As ePoint = AddPoint(cp, 1, 2, cp.CurrentLayer)
            cp.CurrentEntityList.Open()
            ' The point is opened while the list is also open. Both are closed before the mark, so
            ' the move becomes a single step.
            p.Open()
            Vector2d.Assign(New Vector2d(5, 6), p.Location)
            p.Close()
            cp.CurrentEntityList.Close()
            cp.UndoStack.PlaceUndoMark("move")

            ' Undo restores (1, 2) and Redo gives (5, 6) again.
            cp.UndoStack.Undo()
            Assert.Equal({1.0, 2.0}, {p.Location(0), p.Location(1)})
            cp.UndoStack.Redo()
            Assert.Equal({5.0, 6.0}, {p.Location(0), p.Location(1)})
            ' Undoing the first mark removes the point itself.
            cp.UndoStack.Undo()
            ' After the Redo, the first Undo takes back "move" once more. This second Undo takes
            ' back "point", which leaves the list empty.
            cp.UndoStack.Undo()
            Assert.Equal(0, cp.CurrentEntityList.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RemovingFirstLayoutWhileCurrentMovesToAnother()
        Using cp As New TormeVex.CadPanel
            ' GetNewItem returns an object that is cast to Layout. It belongs to the dictionary
            ' only after the Add at 162.
            Dim lo = CType(cp.LayoutDictionary.GetNewItem(), TormeVex.Layout)
            cp.LayoutDictionary.Open()
            cp.LayoutDictionary.Add(lo)
            cp.LayoutDictionary.Close()
            ' Takes the old name, the new name and a third argument, which is empty here.
            cp.LayoutDictionary.Rename(lo.Name, "A", "")
            ' Sorted by name, "A" comes before "Default Layout".
            cp.LayoutDictionary.Sort("Name")
            ' The layout is made current before it is removed, so the removal has to pick another
            ' current layout, and that turns out to be DefaultLayout.
            cp.CurrentLayout = lo
            cp.LayoutDictionary.Open()
            cp.LayoutDictionary.Remove(lo)
            cp.LayoutDictionary.Close()
            Assert.Same(cp.DefaultLayout, cp.CurrentLayout)
        End Using
    End Sub

    <Fact>
    Public Sub AnnotationScaleOfClosedLayoutIsSetWithTheLayoutOpen()
        Using cp As New TormeVex.CadPanel
            Dim lo As TormeVex.Layout = cp.CurrentLayout
            Dim openWhenChanged As New List(Of Boolean)
            ' Records whether the layout is open each time Changed is raised. The checks then show
            ' that the layout was open at every raise, and that afterwards both it and its entity
            ' list are closed again, although this code never opened them.
            AddHandler lo.Changed, Sub(s, e) openWhenChanged.Add(lo.IsOpen)
            lo.AnnotationScale = 50
            Assert.NotEmpty(openWhenChanged)
            Assert.All(openWhenChanged, Sub(o) Assert.True(o))
            Assert.False(lo.IsOpen)
            Assert.False(lo.EntityList.IsOpen)
        End Using
    End Sub

#Region "Drawing commands"

    ''' <summary>
    ''' A panel showing the drawing from -10 to 20 in both directions.
    ''' </summary>
    Private Shared Function ViewedPanel() As TormeVex.CadPanel
        Dim cp As TormeVex.CadPanel = NewPanel()
        ' A box with its corner at (-10, -10) and a width and height of 30 ends at (20, 20).
        cp.SetViewLimit(New BoxAligned(New Vector2d(-10, -10), 30, 30), True)
        Return cp
    End Function

    <Fact>
    Public Sub RightClickBeforeFirstPointCancelsSplineAndShapeButNotLeader()
        Using cp As TormeVex.CadPanel = ViewedPanel()
            ' Right-clicking at (0, 0) before any point is given ends both spline and shape with a
            ' status ending in "canceled.".
            For Each cmd As String In {"spline", "shape"}
                Enter(cp, cmd)
                Mouse(cp, MouseButtons.Right, 0, 0, "OnMouseDown")
                Assert.EndsWith("canceled.", cp.StatusMessage)
            Next
            ' A leader asks for more points and goes on.
            Enter(cp, "leader")
            Mouse(cp, MouseButtons.Right, 0, 0, "OnMouseDown")
            Assert.Contains("more points", cp.StatusMessage)
            ' None of the three commands has added an entity.
            Assert.Equal(0, cp.CurrentEntityList.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SketchStrokeAfterEscapeStandsAlone()
        Using cp As TormeVex.CadPanel = ViewedPanel()
            ' The first stroke runs from (0, 0) to (4, 0) and is escaped. The second runs from (0,
            ' 5) to (4, 5).
            Enter(cp, "sketch")
            Mouse(cp, MouseButtons.Left, 0, 0, "OnMouseMove", "OnMouseDown")
            Mouse(cp, MouseButtons.Left, 4, 0, "OnMouseMove")
            ' Escape during a stroke drops it; the next stroke starts afresh.
            Issue(cp, "", ConsoleControlEnum.Escape)
            ' The mouse-up after Escape ends the dropped stroke without adding it.
            Mouse(cp, MouseButtons.Left, 4, 0, "OnMouseUp")
            Mouse(cp, MouseButtons.Left, 0, 5, "OnMouseMove", "OnMouseDown")
            Mouse(cp, MouseButtons.Left, 4, 5, "OnMouseMove", "OnMouseUp")
            Dim pts = cp.CurrentEntityList.OfType(Of ePolyline).Single.Points
            Assert.Equal(2, pts.Count)
            ' With both points at y 5 (checked to one place), nothing of the escaped stroke at y 0
            ' is left in the single polyline.
            Assert.All(pts, Sub(p) Assert.Equal(5.0, p(1), 1))
        End Using
    End Sub

#End Region

End Class
