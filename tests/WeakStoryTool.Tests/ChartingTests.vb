Imports MainClassLibrary
Imports MainClassLibrary.Charting
Imports MX = MainClassLibrary.MathExpressions
Imports TableColumns = MainClassLibrary.MathExpressions.ChartRenderer.SeriesAdapterTableColumns
Imports System.Windows.Forms

''' <summary>
''' The chart the program's views and print pages show: automatic and fixed axis extents with their
''' ticks, the data-to-pixel transform, and the drawing of series, legend and printout.
''' </summary>
Public Class ChartingTests

    ''' <summary>
    ''' A chart panel with one series through the given points, drawn once on a bitmap.
    ''' </summary>
    Private Shared Function NewChart(x As Double(), y As Double(), ByRef bmp As Bitmap) As ChartPanel
        ' Creates a chart panel holding one blue series, "s", 3 pixels wide, and draws it once.
        ' The bitmap comes back through bmp. Drawing sets the axis extents and the graph area that
        ' the tests then read.
        Dim cht As New ChartPanel
        Dim s As Series = cht.GetNewSeries("s")
        s.SetPoints(x, y)
        s.LineStyle.Color = Color.Blue
        s.LineStyle.Width = 3
        cht.AddSeries(s)
        ' A chart that has never been drawn cannot transform points; see
        ' TransformFailsWithoutLayout.
        bmp = Draw(cht)
        Return cht
    End Function

    ''' <summary>
    ''' Each call draws the whole chart into a new 400 by 300 bitmap covering its full rectangle.
    ''' Callers that only need the layout to be updated ignore the bitmap it returns.
    ''' </summary>
    Private Shared Function Draw(cht As ChartPanel) As Bitmap
        Dim bmp As New Bitmap(400, 300)
        Using g As Graphics = Graphics.FromImage(bmp)
            cht.Chart.Draw(g, New RectangleF(0, 0, 400, 300))
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Maps the data point (x, y) to a chart pixel, rounds it with CInt, and reads that pixel from
    ''' bmp. The bitmap has to come from a drawing made with the current layout.
    ''' </summary>
    Private Shared Function PixelAt(cht As ChartPanel, bmp As Bitmap, x As Double, y As Double) As Color
        Dim pt As PointF
        Assert.True(cht.Chart.TryTransformGSToCS(x, y, pt, ""))
        Return bmp.GetPixel(CInt(pt.X), CInt(pt.Y))
    End Function

    <Fact>
    Public Sub AutoExtentsRoundOutToTicksOfAllSeries()
        Dim bmp As Bitmap = Nothing
        ' This series spans x 0 to 9.3 and y 0 to 47.
        Dim cht As ChartPanel = NewChart({0, 2, 9.3}, {0, 47, 10}, bmp)
        Dim s2 As Series = cht.GetNewSeries("s2")
        ' s2 spans x 1 to 5 and y -2 to 3.
        s2.SetPoints({1, 5}, {-2, 3})
        Dim gs As GridSeries = cht.GetNewGridSeries("grid")
        gs.Value = 1000
        ' The series are added after NewChart has already drawn, so the Draw below works the
        ' extents out again.
        cht.AddSeriesRange({s2, gs})
        Draw(cht)

        ' The grid series is left out of the extents.
        Assert.Equal({0.0, 10.0, 2.0}, {cht.AxisX.MinValue, cht.AxisX.MaxValue, cht.AxisX.TickInterval})
        Assert.Equal({-10.0, 50.0, 10.0}, {cht.AxisY.MinValue, cht.AxisY.MaxValue, cht.AxisY.TickInterval})
    End Sub

    <Fact>
    Public Sub FixedExtentsAreKeptUntilAutoExtentsIsSetAgain()
        Dim bmp As Bitmap = Nothing
        Dim cht As ChartPanel = NewChart({0, 2}, {0, 47}, bmp)
        ' Setting the limits by hand turns AutoExtents off, as the check at 300 shows. The 1.05 is
        ' kept as given rather than rounded to a tick, while the tick interval becomes 0.2.
        cht.AxisY.MinValue = 0
        cht.AxisY.MaxValue = 1.05
        Draw(cht)
        Assert.False(cht.AxisY.AutoExtents)
        Assert.Equal({0.0, 1.05, 0.2}, {cht.AxisY.MinValue, cht.AxisY.MaxValue, cht.AxisY.TickInterval})

        ' When AutoExtents is turned back on, the y maximum returns to 50, worked out from the
        ' data maximum of 47.
        cht.AxisY.AutoExtents = True
        Draw(cht)
        Assert.Equal(50.0, cht.AxisY.MaxValue)
    End Sub

    <Fact>
    Public Sub SingleValueGetsRangeAroundIt()
        Dim bmp As Bitmap = Nothing
        ' Both y values are 5. The range still has to have some width, and it must lie strictly on
        ' both sides of 5.
        Dim cht As ChartPanel = NewChart({0, 1}, {5, 5}, bmp)
        Assert.True(cht.AxisY.MinValue < 5 AndAlso cht.AxisY.MaxValue > 5)
    End Sub

    <Fact>
    Public Sub TransformMapsExtentsToGraphAreaCorners()
        Dim bmp As Bitmap = Nothing
        ' With x running 0 to 10 and y 0 to 100, the point (0, 0) lands on the bottom-left corner,
        ' since pixel y grows downwards. The point (5, 50) lands on the centre.
        Dim cht As ChartPanel = NewChart({0, 10}, {0, 100}, bmp)
        Dim ga As RectangleF = cht.Chart.GraphArea
        Dim pt As PointF
        Assert.True(cht.Chart.TryTransformGSToCS(0, 0, pt, ""))
        Assert.Equal(New PointF(ga.Left, ga.Bottom), pt)
        Assert.True(cht.Chart.TryTransformGSToCS(5, 50, pt, ""))
        Assert.Equal(ga.Left + ga.Width / 2, pt.X, 3)
        Assert.Equal(ga.Top + ga.Height / 2, pt.Y, 3)
        ' The inverse transform gives back (5, 50) to 6 places.
        Dim v As Vector2d = cht.Chart.TransformCSToGS(pt.X, pt.Y)
        Assert.Equal(5, v(0), 6)
        Assert.Equal(50, v(1), 6)

        ' With x reversed, the next Draw puts x = 0 on the right edge of the graph area.
        cht.AxisX.ReverseOrder = True
        Draw(cht)
        Assert.True(cht.Chart.TryTransformGSToCS(0, 0, pt, ""))
        Assert.Equal(cht.Chart.GraphArea.Right, pt.X, 3)
    End Sub

    <Fact>
    Public Sub TransformFailsWithoutLayout()
        Dim cht As New ChartPanel
        Dim pt As PointF, msg As String = ""
        ' Without any Draw, the transform fails and explains why in msg.
        Assert.False(cht.Chart.TryTransformGSToCS(1, 1, pt, msg))
        Assert.NotEqual("", msg)
    End Sub

    <Fact>
    Public Sub SeriesIsDrawnWhereItsDataSays()
        Dim bmp As Bitmap = Nothing
        Dim cht As ChartPanel = NewChart({0, 10}, {5, 5}, bmp)
        ' With y fixed at 0 to 10, the horizontal line at y = 5 runs through the middle of the
        ' graph area. The pixels at x 5 and x 2.5 on it are blue, while the pixel at (5, 7.5)
        ' above it is not.
        cht.AxisY.MinValue = 0
        cht.AxisY.MaxValue = 10
        bmp = Draw(cht)

        Assert.Equal(Color.Blue.ToArgb, PixelAt(cht, bmp, 5, 5).ToArgb)
        Assert.Equal(Color.Blue.ToArgb, PixelAt(cht, bmp, 2.5, 5).ToArgb)
        Assert.NotEqual(Color.Blue.ToArgb, PixelAt(cht, bmp, 5, 7.5).ToArgb)
    End Sub

    <Fact>
    Public Sub PointsOutsideFixedExtentsAreClippedToGraphArea()
        Dim bmp As Bitmap = Nothing
        Dim cht As ChartPanel = NewChart({0, 10}, {5, 5}, bmp)
        ' The data runs to x = 10 but the axis stops at 5. The point x = 7 maps to the right of
        ' the area, and the pixel 3 to the right of the edge at the line's height is not blue.
        cht.AxisX.MinValue = 0
        cht.AxisX.MaxValue = 5
        bmp = Draw(cht)
        Dim ga As RectangleF = cht.Chart.GraphArea
        Dim pt As PointF
        cht.Chart.TryTransformGSToCS(7, 5, pt, "")
        Assert.True(pt.X > ga.Right)
        Assert.NotEqual(Color.Blue.ToArgb, bmp.GetPixel(CInt(ga.Right + 3), CInt(pt.Y)).ToArgb)
    End Sub

    <Fact>
    Public Sub LegendDrawsOnlyExternalEntries()
        Dim bmp As Bitmap = Nothing
        Dim cht As ChartPanel = NewChart({0, 10}, {5, 5}, bmp)
        Dim ser As ISeries = cht.Chart.SeriesCollection(0)
        For Each loc As LegendLocationEnum In {LegendLocationEnum.External, LegendLocationEnum.Internal}
            ser.LegendLocation = loc
            Dim leg As New Bitmap(120, 60)
            Using g As Graphics = Graphics.FromImage(leg)
                ' Only the entries marked External are drawn into the 120 by 60 bitmap.
                cht.Legend.DrawExernalEntries(g, New Rectangle(0, 0, 120, 60), False)
            End Using
            ' Samples a row inside the first entry, using half of the series' legend entry height.
            ' The pixel there is blue only when the series' legend is External.
            Dim y As Integer = CInt(4 + ser.LegendLayoutArea.Height / 2)
            Assert.Equal(loc = LegendLocationEnum.External, leg.GetPixel(20, y).ToArgb = Color.Blue.ToArgb)
        Next
    End Sub

    <Fact>
    Public Sub PrintAsBitmapDrawsChartIntoItsRectangle()
        Dim bmp As Bitmap = Nothing
        Dim cht As ChartPanel = NewChart({0, 10}, {5, 5}, bmp)
        cht.PrintAsBitmap = True
        ' The page is 500 by 400. The chart rectangle starts at (50, 50) and is 400 by 300, the
        ' same size Draw uses, so every screen pixel reappears on the page shifted by 50 in each
        ' direction.
        Dim page As New Bitmap(500, 400)
        ' The event arguments are built with Nothing, and their Graphics is then set by hand to
        ' draw on the page bitmap.
        Dim e As New MainClassLibrary.Printing.PrintPageEventArgs(Nothing)
        Using g As Graphics = Graphics.FromImage(page)
            e.Graphics = g
            cht.PrintPage(e, New RectangleF(50, 50, 400, 300))
        End Using
        ' The chart is the same size as the bitmap drawn on screen, only moved by (50, 50).
        Dim pt As PointF
        cht.Chart.TryTransformGSToCS(5, 5, pt, "")
        Dim c As Color = page.GetPixel(CInt(pt.X) + 50, CInt(pt.Y) + 50)
        ' The colour check takes anything near blue rather than requiring an exact match. The
        ' pixel at (20, 20) lies outside the chart's rectangle, so it stays fully transparent.
        Assert.True(c.B > 200 AndAlso c.R < 80 AndAlso c.G < 80, c.ToString)
        Assert.Equal(0, page.GetPixel(20, 20).A)
    End Sub

    <Fact>
    Public Sub ClickOnSeriesSelectsIt()
        Dim bmp As Bitmap = Nothing
        Dim cht As ChartPanel = NewChart({0, 10}, {5, 5}, bmp)
        Dim pt As PointF
        cht.Chart.TryTransformGSToCS(3, 5, pt, "")
        Dim args As GraphAreaMouseEventArgs = Nothing
        AddHandler cht.Chart.GraphAreaMouseDown, Sub(sender, e) args = e
        ' The click is 2 pixels below the line at x 3. It selects the series, and the event
        ' reports an x of about 3 on the graph. A click 40 pixels below, at 418, clears the
        ' selection.
        cht.Chart.OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, CInt(pt.X), CInt(pt.Y) + 2, 0))
        Assert.Equal(1, cht.Chart.SeriesCollection.SelectedSeries.Count)
        Assert.Equal(3, args.PointOnGraph(0), 1)

        cht.Chart.OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, CInt(pt.X), CInt(pt.Y) + 40, 0))
        Assert.Equal(0, cht.Chart.SeriesCollection.SelectedSeries.Count)
    End Sub

    <Fact>
    Public Sub CategoriesArePlacedAtTheirIndexes()
        Dim cht As New ChartPanel
        Dim s As Series = cht.GetNewSeries("s")
        ' Strings for x make the axis a category axis. The series' x values become the indexes 0,
        ' 1 and 2, and the extents go half a step beyond them, to -0.5 and 2.5.
        s.SetPoints({"a", "b", "c"}, {1.0, 2, 3})
        cht.AddSeries(s)
        Draw(cht)
        Assert.Equal(ValueTypeEnum.Category, cht.AxisX.ValueType)
        Assert.Equal({-0.5, 2.5}, {cht.AxisX.MinValue, cht.AxisX.MaxValue})
        Assert.Equal({0.0, 1, 2}, s.ValuesX)
    End Sub

    <Fact>
    Public Sub CategoryAxisSpansOnlyTheValues()
        Dim cht As New ChartPanel
        Dim s As Series = cht.GetNewSeries("s")
        s.SetPoints({"a", "b", "c"}, {21.0, 24, 27})
        cht.AddSeries(s)
        ' The y axis covers exactly 21 to 27. It is not rounded out to ticks, as numeric x data
        ' would be.
        Draw(cht)
        ' Zero is no value of the series, so the y axis does not reach down to it.
        Assert.Equal({21.0, 27.0}, {cht.AxisY.MinValue, cht.AxisY.MaxValue})
    End Sub

    <Fact>
    Public Sub CategoryLabelIsReadByIndex()
        Dim s As Series = New ChartPanel().GetNewSeries("s")
        s.SetPoints({"a", "b"}, {1.0, 2})
        ' Index 1 gives the second label, "b".
        Assert.Equal("b", s.CategoriesX(1))
    End Sub

    <Fact>
    Public Sub StepPlotsTurnWherePlotSpecialSays()
        Dim bmp As Bitmap = Nothing
        ' The points are (2, 2) and (8, 8), with both axes fixed at 0 to 10.
        Dim cht As ChartPanel = NewChart({2, 8}, {2, 8}, bmp)
        cht.AxisX.MinValue = 0 : cht.AxisX.MaxValue = 10
        cht.AxisY.MinValue = 0 : cht.AxisY.MaxValue = 10
        Dim s As Series = CType(cht.Chart.SeriesCollection(0), Series)
        ' StepX runs across at the first y and then up to the second point; StepY runs up at the
        ' first x and then across.
        For Each ps As Series.PlotSpecialEnum In {Series.PlotSpecialEnum.StepX, Series.PlotSpecialEnum.StepY}
            s.PlotSpecial = ps
            bmp = Draw(cht)
            ' Only StepX turns the pixel at (5, 2) on the lower horizontal blue. Only StepY does
            ' the same for (2, 5) on the left vertical.
            Assert.Equal(ps = Series.PlotSpecialEnum.StepX, PixelAt(cht, bmp, 5, 2).ToArgb = Color.Blue.ToArgb)
            Assert.Equal(ps = Series.PlotSpecialEnum.StepY, PixelAt(cht, bmp, 2, 5).ToArgb = Color.Blue.ToArgb)
        Next
    End Sub

    ''' <summary>
    ''' A series on a table column plots the rows that its filter matches, whatever the rows before
    ''' them or the other columns hold; a column of values it cannot plot leaves it invalid, saying why.
    ''' </summary>
    <Fact>
    Public Sub TableColumnSeriesPlotsMatchedRows()
        ' Table T is registered as Persistent in the expression system xs. The series adapters
        ' below read it from there.
        Dim xs As New MX.ExpressionSystem
        Dim tbl As New MX.Table
        tbl.Open()
        tbl.InputStringTableName = "T"
        tbl.SetExpressionSystem(xs, MX.ExpressionSystemMemberTypeEnum.Persistent)
        MX.Table.RemoveRowRange(tbl, tbl.RowCount - 3)
        ' Adds columns up to 4, the number the loop below fills.
        MX.Table.AddNewColumns(tbl, 4 - tbl.ColumnCount)
        ' The first row holds the column names n, y, w and a. Then row 0 is 1, text "x", 1, [1,
        ' 2]; row 1 is blank, 2, 2, [1, 2]; and row 2 is 3, 3, 3, [1, 2]. Every row of column a
        ' holds an array.
        Dim cells As String()() = {({"n", "y", "w", "a"}), ({"1", """x""", "1", "[1, 2]"}), ({"", "2", "2", "[1, 2]"}), ({"3", "3", "3", "[1, 2]"})}
        For j As Integer = 0 To 3
            tbl.Columns(j).Text = cells(0)(j)
            For i As Integer = 0 To 2
                tbl(i, j).Text = cells(i + 1)(j)
            Next
        Next
        tbl.Close()
        Dim cht As New MX.ChartRenderer
        ' Adds a TableColumns adapter named after the column, binds it to xs as Persistent, and
        ' sets it up on table T with the column name given twice, the filter, no sorting and
        ' DisambiguatorEnum.All.
        Dim plot = Function(col As String, filter As String) As TableColumns
                       Dim sa As TableColumns = CType(cht.AddNewSeries(MX.SeriesAdapterTypeEnum.TableColumns, col), TableColumns)
                       sa.ExpressionSystem = xs
                       sa.ExpressionSystemMemberType = MX.ExpressionSystemMemberTypeEnum.Persistent
                       sa.Init("T", "", "", col, col, filter, TableColumns.SortByEnum.None, MX.DisambiguatorEnum.All)
                       Return sa
                   End Function

        ' The text in row 0, which the filter leaves out, and the blank first cell of row 1 change
        ' nothing: rows 1 and 2 are plotted as numbers.
        Dim s As TableColumns = plot("y", "w > 1")
        Assert.True(s.HasValidData)
        Assert.Equal(ValueTypeEnum.Numeric, s.ValueTypesY)
        Assert.Equal({2.0, 3.0}, s.ValuesY)

        ' With no filter, every row of column a holds an array, so the series is invalid and its
        ' message gives the reason.
        s = plot("a", "")
        Assert.False(s.HasValidData)
        Assert.Equal("Y value is of type 'Array' which is not numeric.", s.ErrorMessage)
    End Sub

End Class
