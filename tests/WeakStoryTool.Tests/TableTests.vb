Imports System.Reflection
Imports WF = System.Windows.Forms
Imports MainClassLibrary.MathExpressions
Imports WeakStoryTool

''' <summary>
''' Tables of the expression engine: cell formulas, the functions listed in FunctionMetadata.txt,
''' and export and import of table data.
''' </summary>
Public Class TableTests

    ''' <summary>
    ''' A table in its own expression system, with the columns named and the cell texts set by row.
    ''' </summary>
    Private Shared Function NewTable(columnNames As String(), ParamArray rows As String()()) As Table
        Dim tbl As New Table
        tbl.Open()
        tbl.InputStringTableName = "T"
        tbl.SetExpressionSystem(New ExpressionSystem, ExpressionSystemMemberTypeEnum.Persistent)
        If columnNames.Length > tbl.ColumnCount Then Table.AddNewColumns(tbl, columnNames.Length - tbl.ColumnCount)
        If rows.Length > tbl.RowCount Then Table.AddNewRows(tbl, rows.Length - tbl.RowCount)
        For j As Integer = 0 To columnNames.Length - 1
            tbl.Columns(j).Text = columnNames(j)
        Next
        For i As Integer = 0 To rows.Length - 1
            For j As Integer = 0 To rows(i).Length - 1
                tbl(i, j).Text = rows(i)(j)
            Next
        Next
        tbl.Close()
        Return tbl
    End Function

    <Fact>
    Public Sub CellFormulaEvaluatedFromOtherCells()
        Dim tbl As Table = NewTable({"a", "b", "c"}, {"2", "3", "a*b + 1"}, {"4", "5", "a*b + 1"})

        Assert.True(tbl.Evaluate())
        Assert.Equal(7.0, tbl(0, 2).Value.Number)
        Assert.Equal(21.0, tbl(1, 2).Value.Number)
    End Sub

    <Fact>
    Public Sub FunctionsCalledWithTheirArguments()
        Dim tbl As Table = NewTable({"f"}, {"max(2, 7, 3) + sqrt(16)"}, {"round(2.346, 2)"}, {"select(2, [1, 2, 3], [10, 20, 30])"},
                                    {"solve(x, x^2 = 9, 1)"}, {"sqrt([4, 9])"}, {"[1, 2] * 3"})

        Assert.True(tbl.Evaluate())
        Assert.Equal(11.0, tbl(0, 0).Value.Number)
        Assert.Equal(2.35, tbl(1, 0).Value.Number, 10)
        Assert.Equal(20.0, tbl(2, 0).Value.Number)
        Assert.Equal(3.0, tbl(3, 0).Value.Number, 8)
        ' A scalar function over an array, and an operator over an array, act on each element.
        Assert.Equal(3.0, tbl(4, 0).Value(0, 1).Number)
        Assert.Equal(6.0, tbl(5, 0).Value(0, 1).Number)
    End Sub

    ''' <summary>
    ''' The real root of x^3 - 1 = 0, and the area between two curves from a lower limit inside
    ''' their last segment.
    ''' </summary>
    <Fact>
    Public Sub CubicRootAndAreaInLastSegment()
        Dim tbl As Table = NewTable({"f"}, {"solveCubic(1, 0, 0, -1)"}, {"areaBtwn([0, 1, 2], [0, 0, 0], [0, 1, 2], [1, 1, 1], 1.5, 1.75)"})

        tbl.Evaluate()
        Assert.Equal(1.0, tbl(0, 0).Value(0, 0).Number, 10)
        Assert.Equal(0.25, tbl(1, 0).Value.Number, 10)
    End Sub

    <Fact>
    Public Sub WrongArgumentCountReported()
        Dim tbl As Table = NewTable({"f"}, {"sqrt(4, 9)"}, {"[1, 2] + [1, 2, 3]"})

        tbl.Evaluate()
        Assert.Contains("Function 'sqrt' not found for (2) arguments", tbl(0, 0).ValidationLog)
        Assert.Contains("same dimensions", tbl(1, 0).ValidationLog)
    End Sub

    ''' <summary>
    ''' Sorting a table with nothing active leaves its rows as they are.
    ''' </summary>
    <Fact>
    Public Sub SortWithNothingActiveLeavesRows()
        Dim tbl As Table = NewTable({"a"}, {"3"}, {"1"})

        Table.Sort(tbl, True)
        Assert.Equal("3", tbl(0, 0).Text)
    End Sub

    <Fact>
    Public Sub TableWrittenAndReadBack()
        Dim tbl As Table = NewTable({"a", "b", "c"}, {"2", "3", "a*b"}, {"4", "5", "1.5"})
        tbl.Evaluate()
        Dim text As String = Table.ExportData(tbl, Table.TableDataDelimiterEnum.Comma)

        Dim copy As New Table
        copy.ActiveItem = copy.Columns(0)
        Assert.True(Table.ImportData(copy, text, Table.TableDataDelimiterEnum.Comma, ""))

        Assert.Equal(text, Table.ExportData(copy, Table.TableDataDelimiterEnum.Comma))
        Assert.Equal(6.0, copy(0, 2).Value.Number)
        Assert.Equal("a", copy.Columns(0).Text)
    End Sub

    ''' <summary>
    ''' A key pressed on a grid that has the focus, in the order Mono delivers it: ProcessCmdKey;
    ''' if that leaves it, the current cell begins an edit when the key enters one, then OnKeyDown.
    ''' </summary>
    Private Shared Sub PressKey(g As WF.DataGridView, k As WF.Keys)
        Dim bf As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim m As WF.Message = WF.Message.Create(g.Handle, &H100, New IntPtr(CInt(k And WF.Keys.KeyCode)), IntPtr.Zero)
        If CBool(GetType(WF.Control).GetMethod("ProcessCmdKey", bf).Invoke(g, New Object() {m, k})) Then Return
        Dim e As New WF.KeyEventArgs(k)
        If g.CurrentCell.KeyEntersEditMode(e) Then g.BeginEdit(True)
        GetType(WF.Control).GetMethod("OnKeyDown", bf).Invoke(g, {e})
    End Sub

    ''' <summary>
    ''' Ctrl+C on two cells of the Levels view's walls table puts their text on the clipboard, and
    ''' Ctrl+V pastes it onto another wall; Ctrl+C after Escape has cleared the selection leaves the
    ''' clipboard as it was.
    ''' </summary>
    <Fact>
    Public Sub WallCellsCopiedWithCtrlCPasteOntoAnotherWall()
        Using mf As New MainForm
            mf.Show()
            Dim d As DocumentForm = mf.ActiveDocument
            Tool(mf, "bView2").PerformClick()
            Enter(d.CadPanel, "sw", "0,0", "240,0", "sw", "0,0", "0,120")
            Dim walls As ShearwallDictionary = d.GroundLevel.Shearwalls
            d.CadPanel.CurrentEntityList.Open()
            walls(0).Open()
            walls(0).HoldDownStrength = 5000
            walls(0).GravityLevels = 1
            walls(0).Close()
            d.CadPanel.CurrentEntityList.Close()
            Dim lc As LevelsControl = M(d, "ucLevels")
            CType(M(lc, "TabControl1"), WF.TabControl).SelectedTab = CType(M(lc, "tpShearwallTable"), WF.TabPage)
            WF.Application.DoEvents()
            Dim g As WF.DataGridView = M(lc, "dgvShearwalls")
            Dim hd As Integer = g.Columns("Hold-Down Strength").Index

            g.CurrentCell = g(hd, 0)
            g(hd + 1, 0).Selected = True
            PressKey(g, WF.Keys.Control Or WF.Keys.C)
            Assert.Equal("5000 lbs" & vbTab & "1", WF.Clipboard.GetText())

            g.CurrentCell = g(hd, 1)
            PressKey(g, WF.Keys.Control Or WF.Keys.V)
            Assert.Equal(5000.0, walls(1).HoldDownStrength)
            Assert.Equal(1, walls(1).GravityLevels)

            PressKey(g, WF.Keys.Escape)
            PressKey(g, WF.Keys.Control Or WF.Keys.C)
            Assert.Equal("5000 lbs" & vbTab & "1", WF.Clipboard.GetText())
        End Using
    End Sub

    ''' <summary>
    ''' The cross product of the first and third unit vectors is minus the second; a cancelled
    ''' SetValues of another length keeps the old values.
    ''' </summary>
    <Fact>
    Public Sub VectorCrossSignAndCancelledSetValues()
        Dim r As MainClassLibrary.Vector = Nothing, msg As String = ""
        Assert.True(MainClassLibrary.Vector.Cross(r, msg, New MainClassLibrary.Vector({1.0, 0.0, 0.0}), New MainClassLibrary.Vector({0.0, 0.0, 1.0})))
        Assert.Equal({0.0, -1.0, 0.0}, MainClassLibrary.VectorBase.GetArray(r))

        Dim v As New MainClassLibrary.Vector({1.0, 2.0})
        v.CausesValidation = True
        AddHandler v.Validating, Sub(s, e) e.Cancel = True
        v.SetValues({5.0, 6.0, 7.0})
        Assert.Equal({1.0, 2.0}, MainClassLibrary.VectorBase.GetArray(v))
    End Sub

    <Fact>
    Public Sub VectorComparedAndAssigned()
        Dim a As New MainClassLibrary.Vector({2.0, 0.0}), b As New MainClassLibrary.Vector({1.0, 5.0})
        Assert.Equal({True, False, True, False}, {a > b, b > a, b < a, a < a})
        Assert.True(MainClassLibrary.VectorBase.Assign(a, b))
        Assert.Equal(2.0, b(0))
    End Sub

    <Fact>
    Public Sub ValidationPreviewChecksTheCandidateText()
        Using tb As New MainClassLibrary.ValidatingTextBox
            AddHandler tb.Validating, Sub(s, e)
                                          e.Cancel = CStr(e.NewValue) = "x"
                                          e.Message = "No x."
                                      End Sub
            Dim msg As String = ""
            Assert.False(tb.ValidationPreview("x", msg))
            Assert.Equal("No x.", msg)
            Assert.Equal("", tb.Text)
        End Using
    End Sub

    ''' <summary>
    ''' Dragging the fill handle up, or to the left, extends the selected cells' pattern that way.
    ''' </summary>
    <Fact>
    Public Sub FillHandleDraggedUpAndLeftExtendsThePattern()
        Dim tbl As Table = NewTable({"a", "b", "c", "d"}, {"", "", "", ""}, {"", "", "", ""}, {"", "", "3", "4"}, {"", "", "4", ""})

        Table.NubMouseUp(tbl, New Table.CellRange(tbl(2, 2), tbl(3, 2)), New Table.CellRange(tbl(0, 2), tbl(3, 2)))
        Assert.Equal({"1", "2"}, {tbl(0, 2).Text, tbl(1, 2).Text})
        Table.NubMouseUp(tbl, New Table.CellRange(tbl(2, 2), tbl(2, 3)), New Table.CellRange(tbl(2, 0), tbl(2, 3)))
        Assert.Equal({"1", "2"}, {tbl(2, 0).Text, tbl(2, 1).Text})
    End Sub

    <Fact>
    Public Sub RaggedPasteRefusedAndTableClosedAgain()
        ' A paste whose lines differ in cell count is refused, and a table closed before it is
        ' closed again.
        Dim tbl As Table = NewTable({"a", "b"}, {"1", "2"})
        Dim args As Object() = {tbl, New WF.DataObject(WF.DataFormats.Text, "1" & vbTab & "2" & vbLf & "3"), CType(0, Table.PasteFlags), ""}
        Assert.False(CBool(GetType(Table).GetMethod("PasteCellsFromClipboard", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)))
        Assert.Contains("number of columns on row (2)", CStr(args(3)))
        Assert.False(tbl.IsOpen)
    End Sub

End Class
