Imports System.Drawing.Drawing2D

Namespace Charting

    ''' <summary>
    ''' Lays out and draws a chart: the title, two axes with titles, ticks and grid lines, the graph
    ''' area with its series, and the legend. GS is the graph (data) coordinate system, CS the
    ''' coordinate system of the Graphics drawn on.
    ''' </summary>
    Public Class ChartRenderer

#Region "Fields"

        Private lAxisX As AxisClass
        Private lAxisY As AxisClass
        Private lEqualScales As Boolean
        Private lGraphArea As RectangleF
        Private lIsValidLayout As Boolean
        Private lLayoutArea As RectangleF
        Private lLayoutScale As Single = 1
        Private lLegend As LegendClass
        Private lRemoveClosePoints As Boolean = True
        Private lSeriesCollection As New SeriesCollectionClass
        Private lShowLegend As Boolean = True
        Private lTitle As TextObject

        ''' <summary>
        ''' The space in CS units kept between chart elements; also the tick length.
        ''' </summary>
        Friend gap As Single = 4

        ''' <summary>
        ''' Fill brushes, outline pens and text styles of the chart elements.
        ''' </summary>
        Friend brushes As New Dictionary(Of ItemTypeEnum, SolidBrush)
        Private pens As New Dictionary(Of ItemTypeEnum, Pen)
        Private textStyles As New Dictionary(Of ItemTypeEnum, TextStyle)

        ''' <summary>
        ''' If true, OnInvalidated does not raise the Invalidated event.
        ''' </summary>
        Protected suppressInvalidatedEvent As Boolean

#End Region

#Region "Events"

        ''' <summary>
        ''' Occurs when the chart must be drawn again.
        ''' </summary>
        Public Event Invalidated As EventHandler

        ''' <summary>
        ''' Occurs when a mouse button is pressed over the graph area.
        ''' </summary>
        Public Event GraphAreaMouseDown As GraphAreaMouseEventHandler

#End Region

#Region "Public properties"

        Public ReadOnly Property AxisX() As AxisClass
            Get
                Return lAxisX
            End Get
        End Property

        Public ReadOnly Property AxisY() As AxisClass
            Get
                Return lAxisY
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets a value of true to widen one axis range so that a unit spans the same
        ''' length on both axes.
        ''' </summary>
        Public Property EqualScales() As Boolean
            Get
                Return lEqualScales
            End Get
            Set(ByVal value As Boolean)
                lEqualScales = value
                InvalidateLayout()
            End Set
        End Property

        ''' <summary>
        ''' Gets the fill color of a chart element.
        ''' </summary>
        Public ReadOnly Property FillColors(ByVal item As ItemTypeEnum) As Color
            Get
                Return brushes(item).Color
            End Get
        End Property

        ''' <summary>
        ''' Gets the rectangle, in CS, inside the axes in which the series are drawn.
        ''' </summary>
        Public ReadOnly Property GraphArea() As RectangleF
            Get
                Return lGraphArea
            End Get
        End Property

        ''' <summary>
        ''' Gets the rectangle, in CS, of the whole chart.
        ''' </summary>
        Public ReadOnly Property LayoutArea() As RectangleF
            Get
                Return lLayoutArea
            End Get
        End Property

        ''' <summary>
        ''' Gets the factor by which line widths and marker sizes are scaled in CS.
        ''' </summary>
        Public ReadOnly Property LayoutScale() As Single
            Get
                Return lLayoutScale
            End Get
        End Property

        Public ReadOnly Property Legend() As LegendClass
            Get
                Return lLegend
            End Get
        End Property

        ''' <summary>
        ''' Gets the line color of a chart element.
        ''' </summary>
        Public ReadOnly Property LineColors(ByVal item As ItemTypeEnum) As Color
            Get
                Return pens(item).Color
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets a value of true to leave out series points that lie too close to the
        ''' previous point to be seen.
        ''' </summary>
        Public Property RemoveClosePoints() As Boolean
            Get
                Return lRemoveClosePoints
            End Get
            Set(ByVal value As Boolean)
                lRemoveClosePoints = value
                InvalidateLayout()
            End Set
        End Property

        Public ReadOnly Property SeriesCollection() As SeriesCollectionClass
            Get
                Return lSeriesCollection
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets a value of true to draw the legend of the series located Internal.
        ''' </summary>
        Public Property ShowLegend() As Boolean
            Get
                Return lShowLegend
            End Get
            Set(ByVal value As Boolean)
                lShowLegend = value
                InvalidateLayout()
            End Set
        End Property

        Public ReadOnly Property Title() As TextObject
            Get
                Return lTitle
            End Get
        End Property

#End Region

#Region "Public methods"

        ''' <summary>
        ''' Lays the chart out in layoutArea when needed and draws it on g.
        ''' </summary>
        Public Sub Draw(ByVal g As Graphics, ByVal layoutArea As RectangleF)
            If Not lIsValidLayout OrElse layoutArea <> lLayoutArea Then
                lLayoutArea = layoutArea
                Layout(g)
            End If

            g.FillRectangle(brushes(ItemTypeEnum.ChartArea), lLayoutArea)
            g.FillRectangle(brushes(ItemTypeEnum.GraphArea), lGraphArea)
            Dim centerX As Single = lGraphArea.X + lGraphArea.Width / 2
            lTitle.Alignment = Alignment.TopCenter
            lTitle.Anchor = New PointF(centerX, lLayoutArea.Top + gap)
            lTitle.Draw(g)
            lAxisX.Title.Alignment = Alignment.BottomCenter
            lAxisX.Title.Anchor = New PointF(centerX, lLayoutArea.Bottom - gap)
            lAxisX.Title.Draw(g)
            ' Turned 90 degrees, the top of the text faces the left edge of the chart.
            lAxisY.Title.Angle = 90
            lAxisY.Title.Alignment = Alignment.TopCenter
            lAxisY.Title.Anchor = New PointF(lLayoutArea.Left + gap, lGraphArea.Y + lGraphArea.Height / 2)
            lAxisY.Title.Draw(g)

            ' Grid lines, ticks and tick labels of both axes
            Dim font As Font = textStyles(ItemTypeEnum.AxisTickLabel).Font
            Using textBrush As New SolidBrush(textStyles(ItemTypeEnum.AxisTickLabel).ForeColor), sf As New StringFormat
                For Each ax As AxisClass In New AxisClass() {lAxisX, lAxisY}
                    sf.Alignment = If(ax Is lAxisX, StringAlignment.Center, StringAlignment.Far)
                    sf.LineAlignment = If(ax Is lAxisX, StringAlignment.Near, StringAlignment.Center)
                    For Each v As Double In ax.GetTicks()
                        Dim pt As PointF
                        If Not TryTransformGSToCS(If(ax Is lAxisX, v, lAxisX.MinValue), If(ax Is lAxisX, lAxisY.MinValue, v), pt, "") Then Exit For
                        If ax Is lAxisX Then
                            g.DrawLine(pens(ItemTypeEnum.AxisMajorGridline), pt.X, lGraphArea.Top, pt.X, lGraphArea.Bottom)
                            g.DrawLine(pens(ItemTypeEnum.AxisMajorTick), pt.X, lGraphArea.Bottom, pt.X, lGraphArea.Bottom + gap)
                            g.DrawString(ax.GetTickLabel(v), font, textBrush, pt.X, lGraphArea.Bottom + gap, sf)
                        Else
                            g.DrawLine(pens(ItemTypeEnum.AxisMajorGridline), lGraphArea.Left, pt.Y, lGraphArea.Right, pt.Y)
                            g.DrawLine(pens(ItemTypeEnum.AxisMajorTick), lGraphArea.Left - gap, pt.Y, lGraphArea.Left, pt.Y)
                            g.DrawString(ax.GetTickLabel(v), font, textBrush, lGraphArea.Left - gap, pt.Y, sf)
                        End If
                    Next
                Next
            End Using
            g.DrawRectangle(pens(ItemTypeEnum.GraphBorder), lGraphArea.X, lGraphArea.Y, lGraphArea.Width, lGraphArea.Height)

            ' Lines and fills stay inside the graph area; labels may reach over the whole chart.
            Dim gs As GraphicsState = g.Save()
            g.SetClip(lGraphArea)
            For Each ser As ISeries In lSeriesCollection
                ser.Draw(g, GraphicsContextEnum.LineContext Or GraphicsContextEnum.Foreground)
            Next
            g.Restore(gs)
            For Each ser As ISeries In lSeriesCollection
                ser.Draw(g, GraphicsContextEnum.TextContext)
                ser.DrawPointLabels(g)
            Next

            If lLegend.bounds.Width > 0 Then
                g.FillRectangle(brushes(ItemTypeEnum.LegendArea), lLegend.bounds)
                g.DrawRectangle(pens(ItemTypeEnum.LegendBorder), lLegend.bounds.X, lLegend.bounds.Y, lLegend.bounds.Width, lLegend.bounds.Height)
                For Each ser As ISeries In LegendClass.GetEntries(Me, LegendLocationEnum.Internal)
                    LegendClass.DrawEntry(lLegend, g, ser, ser.LegendLayoutArea.Location, GraphicsContextEnum.All)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Gets the pen of a chart element.
        ''' </summary>
        Public Shared Function GetPen(ByVal chart As ChartRenderer, ByVal item As ItemTypeEnum) As Pen
            Return chart.pens(item)
        End Function

        ''' <summary>
        ''' Returns a copy of the text style of a chart element.
        ''' </summary>
        Public Shared Function GetTextStyle(ByVal chart As ChartRenderer, ByVal item As ItemTypeEnum) As TextStyle
            Return chart.textStyles(item).Clone
        End Function

        ''' <summary>
        ''' Marks the layout invalid, so the next Draw lays the chart out again, and raises
        ''' Invalidated.
        ''' </summary>
        Public Sub InvalidateLayout()
            lIsValidLayout = False
            OnInvalidated(New EventArgs)
        End Sub

        ''' <summary>
        ''' Sets the text style ts to that of a chart element.
        ''' </summary>
        Public Shared Sub MatchTextStyle(ByVal chart As ChartRenderer, ByVal item As ItemTypeEnum, ByVal ts As TextStyle)
            TextStyle.Match(chart.textStyles(item), ts)
        End Sub

        ''' <summary>
        ''' Handles a mouse press at a CS location: over the graph area, it selects the series drawn
        ''' within a few units of the location, clears the selection of the others, and raises
        ''' GraphAreaMouseDown.
        ''' </summary>
        Public Sub OnMouseDown(ByVal e As MouseEventArgs)
            If Not lGraphArea.Contains(e.Location) Then Return
            Dim p As New Vector2d(e.X, e.Y)
            For Each ser As Series In lSeriesCollection.OfType(Of Series)()
                Dim pts As PointF() = ser.PointsCS
                Dim hit As Boolean = False
                If ser.IsValidLayout AndAlso pts IsNot Nothing Then
                    For i As Integer = 0 To pts.Length - 1
                        Dim j As Integer = Math.Min(i + 1, pts.Length - 1)
                        If Vector2d.Distance(p, New Vector2d(pts(i).X, pts(i).Y), New Vector2d(pts(j).X, pts(j).Y), OnSegmentOptionEnum.IncludingEnds) <= 2 * gap Then hit = True
                    Next
                End If
                ser.IsSelected = hit
            Next
            OnInvalidated(New EventArgs)
            RaiseEvent GraphAreaMouseDown(Me, New GraphAreaMouseEventArgs(e.Button, e.Location, TransformCSToGS(e.X, e.Y)))
        End Sub

        ''' <summary>
        ''' Returns the GS point at a CS location.
        ''' </summary>
        Public Function TransformCSToGS(ByVal x As Single, ByVal y As Single) As Vector2d
            Dim sx As Double = lAxisX.GetScale(lGraphArea.Width), sy As Double = lAxisY.GetScale(lGraphArea.Height)
            Dim gx As Double = If(lAxisX.ReverseOrder, lAxisX.MaxValue - (x - lGraphArea.Left) / sx, lAxisX.MinValue + (x - lGraphArea.Left) / sx)
            Dim gy As Double = If(lAxisY.ReverseOrder, lAxisY.MaxValue - (lGraphArea.Bottom - y) / sy, lAxisY.MinValue + (lGraphArea.Bottom - y) / sy)
            Return New Vector2d(gx, gy)
        End Function

        ''' <summary>
        ''' Gets the CS point of a GS point. Returns False, with the reason in errorMessage, while
        ''' the chart has no valid layout.
        ''' </summary>
        Public Function TryTransformGSToCS(ByVal x As Double, ByVal y As Double, ByRef pt As PointF, ByRef errorMessage As String) As Boolean
            If lGraphArea.Width <= 0 OrElse lGraphArea.Height <= 0 OrElse lAxisX.MaxValue <= lAxisX.MinValue OrElse lAxisY.MaxValue <= lAxisY.MinValue Then
                errorMessage = "The chart has no valid layout."
                Return False
            End If
            Dim sx As Double = lAxisX.GetScale(lGraphArea.Width), sy As Double = lAxisY.GetScale(lGraphArea.Height)
            Dim cx As Double = If(lAxisX.ReverseOrder, lGraphArea.Left + (lAxisX.MaxValue - x) * sx, lGraphArea.Left + (x - lAxisX.MinValue) * sx)
            Dim cy As Double = If(lAxisY.ReverseOrder, lGraphArea.Bottom - (lAxisY.MaxValue - y) * sy, lGraphArea.Bottom - (y - lAxisY.MinValue) * sy)
            pt = New PointF(CSng(cx), CSng(cy))
            Return True
        End Function

#End Region

#Region "Protected and private methods"

        ''' <summary>
        ''' Works out the axis extents, the graph area, the series layouts and the legend.
        ''' </summary>
        Private Sub Layout(ByVal g As Graphics)
            ' The extents come first: the series are placed by them and grid series read them.
            lAxisX.UpdateExtents(lSeriesCollection)
            lAxisY.UpdateExtents(lSeriesCollection)

            ' The graph area is the layout area less the title, the axis titles and tick labels.
            Dim ga As RectangleF = RectangleF.Inflate(lLayoutArea, -gap, -gap)
            Dim font As Font = textStyles(ItemTypeEnum.AxisTickLabel).Font
            Dim h As Single
            If lTitle.Text <> "" Then h = lTitle.GetBoundsWithMargin(g).Height + gap : ga.Y += h : ga.Height -= h
            h = g.MeasureString("0", font).Height + gap
            If lAxisX.Title.Text <> "" Then h += lAxisX.Title.GetBoundsWithMargin(g).Height + gap
            ga.Height -= h
            h = 0
            For Each v As Double In lAxisY.GetTicks()
                h = Math.Max(h, g.MeasureString(lAxisY.GetTickLabel(v), font).Width)
            Next
            h += gap
            If lAxisY.Title.Text <> "" Then h += lAxisY.Title.GetBoundsWithMargin(g).Height + gap
            ga.X += h : ga.Width -= h
            ' Leaves room for half of the last x tick label past the graph area.
            ga.Width -= g.MeasureString(lAxisX.GetTickLabel(lAxisX.MaxValue), font).Width / 2
            lGraphArea = ga

            If lEqualScales AndAlso ga.Width > 0 AndAlso ga.Height > 0 Then
                Dim sx As Double = lAxisX.GetScale(ga.Width), sy As Double = lAxisY.GetScale(ga.Height)
                If sx > sy Then
                    lAxisX.Widen(ga.Width / sy)
                Else
                    lAxisY.Widen(ga.Height / sx)
                End If
            End If

            Dim isTransparent As Boolean
            For Each ser As ISeries In lSeriesCollection
                ser.Layout(isTransparent)
                ser.CalculateLegendLayoutSize(g)
            Next

            ' Internal legend entries are stacked in a box at the top right of the graph area.
            Dim entries As List(Of ISeries) = LegendClass.GetEntries(Me, LegendLocationEnum.Internal)
            Dim w As Single = 0
            For Each ser As ISeries In entries
                w = Math.Max(w, ser.LegendLayoutArea.Width)
            Next
            Dim x As Single = ga.Right - 2 * gap - w, y As Single = ga.Top + 2 * gap
            For Each ser As ISeries In entries
                ser.SetLegendLayoutLocation(x, y)
                y += ser.LegendLayoutArea.Height + gap
            Next
            lLegend.bounds = If(entries.Count = 0, RectangleF.Empty, New RectangleF(x - gap, ga.Top + gap, w + 2 * gap, y - ga.Top - gap))

            lIsValidLayout = True
        End Sub

        ''' <summary>
        ''' Raises the Invalidated event unless suppressInvalidatedEvent is set.
        ''' </summary>
        Protected Overridable Sub OnInvalidated(ByVal e As EventArgs)
            If suppressInvalidatedEvent Then Return
            RaiseEvent Invalidated(Me, e)
        End Sub

        Private Sub SeriesCollection_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            ' Categories of added series join the category axes.
            If e.ListChangedType = ListChangedType.AddItems Then
                For Each ser As Series In e.ItemsAddedOrRemoved.OfType(Of Series)()
                    If ser.ValueTypesX = ValueTypeEnum.Category Then lAxisX.AddCategories(ser.CategoriesX)
                    If ser.ValueTypesY = ValueTypeEnum.Category Then lAxisY.AddCategories(ser.CategoriesY)
                Next
            End If
            InvalidateLayout()
        End Sub

        Public Sub New()
            For Each item As ItemTypeEnum In [Enum].GetValues(GetType(ItemTypeEnum))
                brushes(item) = New SolidBrush(Color.White)
                pens(item) = New Pen(Color.Black)
                textStyles(item) = New TextStyle("Arial", 12)
            Next
            pens(ItemTypeEnum.AxisMajorGridline).Color = Color.Gainsboro
            pens(ItemTypeEnum.LegendBorder).Color = Color.Gray
            pens(ItemTypeEnum.SeriesFaded).Color = Color.LightGray
            pens(ItemTypeEnum.SeriesSelected).Color = Color.FromArgb(128, Color.Gold)
            textStyles(ItemTypeEnum.ChartTitle).FontSize = 16
            textStyles(ItemTypeEnum.ChartTitle).FontStyle = FontStyle.Bold
            textStyles(ItemTypeEnum.AxisTitle).FontSize = 14
            lTitle = New TextObject(GetTextStyle(Me, ItemTypeEnum.ChartTitle))
            lAxisX = New AxisClass(Me, True)
            lAxisY = New AxisClass(Me, False)
            lLegend = New LegendClass(Me)
            AddHandler lSeriesCollection.ListChanged1, AddressOf SeriesCollection_ListChanged
        End Sub

#End Region

#Region "Nested classes"

        ''' <summary>
        ''' One axis of the chart: its title, extents, ticks and value type.
        ''' </summary>
        Public Class AxisClass

            Private lAutoExtents As Boolean = True
            Private lCategories As New List(Of String)
            Private lChart As ChartRenderer
            Private lIsX As Boolean
            Private lMaxValue As Double = 1
            Private lMinValue As Double = 0
            Private lNumberFormat As String = ""
            Private lReverseOrder As Boolean
            Private lTickInterval As Double = 1
            Private lTitle As TextObject
            Private lValueType As ValueTypeEnum

            ''' <summary>
            ''' Gets or sets a value of true to fit the extents to the series at each layout.
            ''' Setting MinValue or MaxValue sets it to False.
            ''' </summary>
            Public Property AutoExtents() As Boolean
                Get
                    Return lAutoExtents
                End Get
                Set(ByVal value As Boolean)
                    lAutoExtents = value
                    lChart.InvalidateLayout()
                End Set
            End Property

            Public Property MaxValue() As Double
                Get
                    Return lMaxValue
                End Get
                Set(ByVal value As Double)
                    lMaxValue = value
                    AutoExtents = False
                End Set
            End Property

            Public Property MinValue() As Double
                Get
                    Return lMinValue
                End Get
                Set(ByVal value As Double)
                    lMinValue = value
                    AutoExtents = False
                End Set
            End Property

            ''' <summary>
            ''' Gets or sets the format string of the tick labels.
            ''' </summary>
            Public Property NumberFormat() As String
                Get
                    Return lNumberFormat
                End Get
                Set(ByVal value As String)
                    lNumberFormat = value
                    lChart.InvalidateLayout()
                End Set
            End Property

            ''' <summary>
            ''' Gets or sets a value of true to run the values from right to left or top to bottom.
            ''' </summary>
            Public Property ReverseOrder() As Boolean
                Get
                    Return lReverseOrder
                End Get
                Set(ByVal value As Boolean)
                    lReverseOrder = value
                    lChart.InvalidateLayout()
                End Set
            End Property

            ''' <summary>
            ''' Gets the distance between major ticks, worked out at the last layout.
            ''' </summary>
            Public ReadOnly Property TickInterval() As Double
                Get
                    Return lTickInterval
                End Get
            End Property

            Public ReadOnly Property Title() As TextObject
                Get
                    Return lTitle
                End Get
            End Property

            Public Property ValueType() As ValueTypeEnum
                Get
                    Return lValueType
                End Get
                Set(ByVal value As ValueTypeEnum)
                    lValueType = value
                    lChart.InvalidateLayout()
                End Set
            End Property

            ''' <summary>
            ''' Adds the categories not yet on the axis, in order, and makes it a category axis.
            ''' </summary>
            Public Sub AddCategories(ByVal categories As String())
                For Each s As String In categories
                    lCategories.Add(s, True)
                Next
                ValueType = ValueTypeEnum.Category
            End Sub

            ''' <summary>
            ''' Returns the CS length of one GS unit when the axis spans length.
            ''' </summary>
            Friend Function GetScale(ByVal length As Single) As Double
                Return length / (lMaxValue - lMinValue)
            End Function

            ''' <summary>
            ''' Returns the tick label text of the value v.
            ''' </summary>
            Friend Function GetTickLabel(ByVal v As Double) As String
                Select Case lValueType
                    Case ValueTypeEnum.Category
                        Return lCategories(CInt(v))
                    Case ValueTypeEnum.Date
                        Return Date.FromFileTime(CLng(v)).ToString(lNumberFormat)
                    Case Else
                        Return v.ToString(lNumberFormat)
                End Select
            End Function

            ''' <summary>
            ''' Returns the values of the major ticks from MinValue to MaxValue.
            ''' </summary>
            Friend Function GetTicks() As List(Of Double)
                Dim ticks As New List(Of Double)
                If Not lMaxValue > lMinValue Then Return ticks
                ' The small allowance keeps a tick that lies on an end despite rounding.
                Dim eps As Double = lTickInterval * 0.000001
                For i As Long = CLng(Math.Ceiling((lMinValue - eps) / lTickInterval)) To CLng(Math.Floor((lMaxValue + eps) / lTickInterval))
                    ticks.Add(i * lTickInterval)
                Next
                Return ticks
            End Function

            ''' <summary>
            ''' Sets the extents, and the tick interval, to fit the series that take part in
            ''' auto-extents, rounded out to whole ticks. Fixed extents only get a tick interval.
            ''' </summary>
            Friend Sub UpdateExtents(ByVal seriesList As IEnumerable(Of ISeries))
                If lValueType = ValueTypeEnum.Category Then
                    ' Each category sits at its index, one tick apart.
                    Dim positions As New Dictionary(Of String, Double)
                    For i As Integer = 0 To lCategories.Count - 1
                        positions(lCategories(i)) = i
                    Next
                    For Each ser As Series In seriesList.OfType(Of Series)()
                        If If(lIsX, ser.ValueTypesX, ser.ValueTypesY) = ValueTypeEnum.Category Then ser.SetValuesForCategories(positions, lIsX)
                    Next
                    lMinValue = -0.5 : lMaxValue = lCategories.Count - 0.5 : lTickInterval = 1
                    Return
                End If
                If lAutoExtents Then
                    Dim first As Boolean = True, lo As Double, hi As Double
                    For Each ser As ISeries In seriesList
                        If ser.IgnoreForAutoExtents OrElse ser.HasError Then Continue For
                        Dim bb As BoundingBox = ser.BoundingBox
                        Dim a As Double = If(lIsX, bb.Left, bb.Bottom), b As Double = If(lIsX, bb.Right, bb.Top)
                        If first OrElse a < lo Then lo = a
                        If first OrElse b > hi Then hi = b
                        first = False
                    Next
                    If first Then lo = 0 : hi = 1
                    If hi = lo Then
                        ' A single value gets a range around it.
                        Dim d As Double = If(lo = 0, 1, Math.Abs(lo) * 0.1)
                        lo -= d : hi += d
                    End If
                    lTickInterval = GetTickInterval(lo, hi)
                    lMinValue = Math.Floor(lo / lTickInterval) * lTickInterval
                    lMaxValue = Math.Ceiling(hi / lTickInterval) * lTickInterval
                ElseIf lMaxValue > lMinValue Then
                    lTickInterval = GetTickInterval(lMinValue, lMaxValue)
                End If
            End Sub

            ''' <summary>
            ''' Returns the tick interval of 1, 2 or 5 times a power of ten that splits the range
            ''' into at most six parts. Example: 0 to 3.5 gives 1, 0 to 1.05 gives 0.2.
            ''' </summary>
            Friend Shared Function GetTickInterval(ByVal min As Double, ByVal max As Double) As Double
                Dim raw As Double = (max - min) / 6
                Dim mag As Double = 10 ^ Math.Floor(Math.Log10(raw))
                For Each f As Double In New Double() {1, 2, 5}
                    If f * mag >= raw Then Return f * mag
                Next
                Return 10 * mag
            End Function

            ''' <summary>
            ''' Widens the range about its middle so that it spans the given number of units.
            ''' </summary>
            Friend Sub Widen(ByVal range As Double)
                Dim d As Double = (range - (lMaxValue - lMinValue)) / 2
                lMinValue -= d : lMaxValue += d
            End Sub

            Public Sub New(ByVal chart As ChartRenderer, ByVal isX As Boolean)
                lChart = chart
                lIsX = isX
                lTitle = New TextObject(GetTextStyle(chart, ItemTypeEnum.AxisTitle))
            End Sub

        End Class

        ''' <summary>
        ''' Draws the legend entries, a swatch and the name of each series.
        ''' </summary>
        Public Class LegendClass

            Private lChart As ChartRenderer

            ''' <summary>
            ''' The CS bounds of the legend box in the chart; empty when it has no entries.
            ''' </summary>
            Friend bounds As RectangleF

            ''' <summary>
            ''' Draws the entries of the series located External, one below the other, in rect.
            ''' </summary>
            Public Sub DrawExernalEntries(ByVal g As Graphics, ByVal rect As RectangleF, ByVal drawBorder As Boolean)
                g.FillRectangle(lChart.brushes(ItemTypeEnum.LegendArea), rect)
                If drawBorder Then g.DrawRectangle(lChart.pens(ItemTypeEnum.LegendBorder), rect.X, rect.Y, rect.Width - 1, rect.Height - 1)
                Dim y As Single = rect.Top + lChart.gap
                For Each ser As ISeries In GetEntries(lChart, LegendLocationEnum.External)
                    ser.CalculateLegendLayoutSize(g)
                    DrawEntry(Me, g, ser, New PointF(rect.Left + lChart.gap, y), GraphicsContextEnum.All)
                    y += ser.LegendLayoutArea.Height + lChart.gap
                Next
            End Sub

            ''' <summary>
            ''' Draws the legend entry of ser with its top left corner at location: the swatch when
            ''' context includes LineContext, the name when it includes TextContext.
            ''' </summary>
            Public Shared Sub DrawEntry(ByVal legend As LegendClass, ByVal g As Graphics, ByVal ser As ISeries, ByVal location As PointF, ByVal context As GraphicsContextEnum)
                Dim img As SizeF = ser.LegendImageSize, h As Single = ser.LegendLayoutArea.Height
                If (context And GraphicsContextEnum.LineContext) > 0 Then
                    ser.DrawSwatch(g, New RectangleF(location.X, location.Y + (h - img.Height) / 2, img.Width, img.Height), 1)
                End If
                If (context And GraphicsContextEnum.TextContext) > 0 Then
                    Dim ts As TextStyle = legend.lChart.textStyles(ItemTypeEnum.LegendEntry)
                    Using br As New SolidBrush(ts.ForeColor), sf As New StringFormat
                        sf.LineAlignment = StringAlignment.Center
                        g.DrawString(ser.Name, ts.Font, br, location.X + img.Width + legend.lChart.gap, location.Y + h / 2, sf)
                    End Using
                End If
            End Sub

            ''' <summary>
            ''' Returns the series of the chart whose legend entries go to location.
            ''' </summary>
            Friend Shared Function GetEntries(ByVal chart As ChartRenderer, ByVal location As LegendLocationEnum) As List(Of ISeries)
                Dim lst As New List(Of ISeries)
                If location = LegendLocationEnum.Internal AndAlso Not chart.lShowLegend Then Return lst
                For Each ser As ISeries In chart.lSeriesCollection
                    If ser.LegendLocation = location Then lst.Add(ser)
                Next
                Return lst
            End Function

            ''' <summary>
            ''' Returns the CS size of a legend entry: the swatch of imageSize, a gap and the name.
            ''' </summary>
            Friend Shared Function GetEntrySize(ByVal chart As ChartRenderer, ByVal g As Graphics, ByVal name As String, ByVal imageSize As SizeF) As SizeF
                Dim sz As SizeF = g.MeasureString(name, chart.textStyles(ItemTypeEnum.LegendEntry).Font)
                Return New SizeF(imageSize.Width + chart.gap + sz.Width, Math.Max(imageSize.Height, sz.Height))
            End Function

            Public Sub New(ByVal chart As ChartRenderer)
                lChart = chart
            End Sub

        End Class

        ''' <summary>
        ''' The series of the chart, in drawing order.
        ''' </summary>
        Public Class SeriesCollectionClass
            Inherits BindingList(Of ISeries)
            Implements ICollection(Of ISeries)

            ''' <summary>
            ''' Gets the series that are selected.
            ''' </summary>
            Public ReadOnly Property SelectedSeries() As List(Of ISeries)
                Get
                    Dim lst As New List(Of ISeries)
                    lst.AddRange(list.Where(Function(s) s.IsSelected))
                    Return lst
                End Get
            End Property

            Private ReadOnly Property ICollection_Count() As Integer Implements ICollection(Of ISeries).Count
                Get
                    Return list.Count
                End Get
            End Property

            Private ReadOnly Property ICollection_IsReadOnly() As Boolean Implements ICollection(Of ISeries).IsReadOnly
                Get
                    Return False
                End Get
            End Property

            Private Sub ICollection_Add(ByVal item As ISeries) Implements ICollection(Of ISeries).Add
                Add(item)
            End Sub

            Private Sub ICollection_Clear() Implements ICollection(Of ISeries).Clear
                Clear()
            End Sub

            Private Function ICollection_Contains(ByVal item As ISeries) As Boolean Implements ICollection(Of ISeries).Contains
                Return list.Contains(item)
            End Function

            Private Sub ICollection_CopyTo(ByVal array() As ISeries, ByVal arrayIndex As Integer) Implements ICollection(Of ISeries).CopyTo
                list.CopyTo(array, arrayIndex)
            End Sub

            Private Function ICollection_Remove(ByVal item As ISeries) As Boolean Implements ICollection(Of ISeries).Remove
                If Not list.Contains(item) Then Return False
                Remove(item)
                Return True
            End Function

        End Class

#End Region

    End Class

End Namespace
