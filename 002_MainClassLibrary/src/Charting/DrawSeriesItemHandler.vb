' Owner-draw handlers for list controls that pick chart styling. Each DrawItem handler paints the
' background and focus cue, resolves the item's value, then draws a preview of it. The
' compound-line and dash-style handlers draw a short line sample at the left, followed by the
' value name in textBounds. The marker handler draws only a centred marker. The series handler
' renders a full legend entry through the chart's legend code, and MeasureItem sizes each item to
' match that entry. The layout fields are instance state set by the constructor, and textBounds is
' rewritten on every draw.
Imports System.Drawing.Drawing2D

Namespace Charting
Public Class DrawSeriesItemHandler
    Friend halfPad As Integer = 5 ' half width of padding between right edge of swatch and label text (pixels) (Read only)
    ''' <summary>
    ''' Only X and Width are set, to 0 and lineLength + pad; its Right edge, 40 with the constructor
    ''' values, is where item text begins after halfPad.
    ''' </summary>
    Friend fillBoundsCP As Rectangle
    ''' <summary>
    ''' These initialisers are overridden by the constructor, which sets lineLength to 30 and
    ''' halfPad to pad / 2.
    ''' </summary>
    Friend lineLength As Integer = 60
    ''' <summary>
    ''' One LineStyle is reused for every sample line; each draw sets its colour, dash style and
    ''' compound type before taking its Pen.
    ''' </summary>
    Private lineStyle As New LineStyle ' Used for drawing swatches
    Friend pad As Integer = 10 ' width of padding between right edge of swatch and label text (pixels) (Read only)
    Friend stringFormat As StringFormat
    Friend textBounds As Rectangle

    Public Sub DrawCompoundTypeItem(sender As Object, e As DrawItemEventArgs)
        ' A selected item gets a luminescence-shifted copy of its back colour instead of the
        ' system highlight.
        If (e.State And DrawItemState.Selected) <> 0 Then
            Using b As New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 20, -1))
                e.Graphics.FillRectangle(b, e.Bounds)
            End Using
        Else
            e.DrawBackground()
        End If

        If (e.State And DrawItemState.Focus) <> 0 Then
            e.DrawFocusRectangle()
        End If

        ' Index -1 means there is no item; background and focus are already painted, so only the
        ' preview is skipped.
        If e.Index = -1 Then Exit Sub

        Dim cb = DirectCast(sender, ComboBoxEnum)
        ' The sender must be a ComboBoxEnum; its GetEnumValue maps the row index to the enum value
        ' shown.
        Dim clt As LineStyle.CompoundLineEnum = CType(cb.GetEnumValue(e.Index), LineStyle.CompoundLineEnum)

        lineStyle.Color = e.ForeColor
        lineStyle.DashStyle = LineStyle.DashStyleEnum.Continuous
        lineStyle.CompoundType = clt
        ' The sample line runs from x = halfPad to halfPad + lineLength, which is 5 to 35 with the
        ' constructor values, at the vertical middle of the row; for example, Top 20 and Bottom 36
        ' give y 28.
        Dim p1 As New System.Drawing.Point(halfPad, CInt((e.Bounds.Top + e.Bounds.Bottom) / 2))
        Dim p2 As New System.Drawing.Point(halfPad + lineLength, p1.Y)

        textBounds.X = fillBoundsCP.Right + halfPad
        textBounds.Y = e.Bounds.Top
        ' Text starts at fillBoundsCP.Right + halfPad = 45. Its width is the row width less 2 *
        ' pad and lineLength; for example, a 200-pixel row gives 200 - 20 - 30 = 150. Overflow is
        ' trimmed with an ellipsis by stringFormat.
        textBounds.Width = e.Bounds.Width - 2 * pad - lineLength
        textBounds.Height = e.Bounds.Height
        e.Graphics.DrawLine(lineStyle.Pen, p1, p2)


        ' Print text
        e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Using textBrush As New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(clt.ToString,
                                  e.Font,
                                  textBrush,
                                  textBounds,
                                  stringFormat)
        End Using
    End Sub

    Public Sub DrawDashStyleItem(sender As Object, e As DrawItemEventArgs)
        If (e.State And DrawItemState.Selected) <> 0 Then
            Using b As New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 20, -1))
                e.Graphics.FillRectangle(b, e.Bounds)
            End Using
        Else
            e.DrawBackground()
        End If

        If (e.State And DrawItemState.Focus) <> 0 Then
            e.DrawFocusRectangle()
        End If

        If e.Index = -1 Then Exit Sub

        Dim cb = DirectCast(sender, ComboBoxEnum)
        Dim dst As LineStyle.DashStyleEnum = CType(cb.GetEnumValue(e.Index), LineStyle.DashStyleEnum)

        ' None is shown as a red circle with a diagonal stroke, centred on the line-sample area.
        ' For a 20-pixel row the centre is at x = 5 + 30 / 2 = 20 and the radius is 6. The stroke
        ' reaches 0.7 of the radius each way, about 4.2 pixels.
        If dst = LineStyle.DashStyleEnum.None Then
            Dim radius As Single = e.Bounds.Height * 0.3F
            Dim p0 As New PointF(CSng(halfPad + lineLength / 2), e.Bounds.Y + e.Bounds.Height * 0.5F)
            Using p As New Pen(Brushes.Red, 2)
                e.Graphics.DrawEllipse(p, p0.X - radius, p0.Y - radius, 2.0F * radius, 2.0F * radius)
                e.Graphics.DrawLine(p, p0.X - 0.7F * radius, p0.Y - 0.7F * radius, p0.X + 0.7F * radius, p0.Y + 0.7F * radius)
            End Using

        Else
            lineStyle.Color = e.ForeColor
            lineStyle.DashStyle = dst
            ' The compound type is forced to Single so that rows differ only by their dash
            ' pattern.
            lineStyle.CompoundType = LineStyle.CompoundLineEnum.Single
            Dim p1 As New System.Drawing.Point(halfPad, CInt((e.Bounds.Top + e.Bounds.Bottom) / 2))
            Dim p2 As New System.Drawing.Point(halfPad + lineLength, p1.Y)

            e.Graphics.DrawLine(lineStyle.Pen, p1, p2)
        End If

        textBounds.X = fillBoundsCP.Right + halfPad
        textBounds.Y = e.Bounds.Top
        textBounds.Width = e.Bounds.Width - 2 * pad - lineLength
        textBounds.Height = e.Bounds.Height


        ' Print text
        e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Using textBrush As New SolidBrush(e.ForeColor)
            e.Graphics.DrawString(dst.ToString,
                                  e.Font,
                                  textBrush,
                                  textBounds,
                                  stringFormat)
        End Using
    End Sub

    Public Sub DrawMarkerStyleItem(sender As Object, e As DrawItemEventArgs)
        If (e.State And DrawItemState.Selected) <> 0 Then
            Using b As New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 20, -1))
                e.Graphics.FillRectangle(b, e.Bounds)
            End Using
        Else
            e.DrawBackground()
        End If

        If (e.State And DrawItemState.Focus) <> 0 Then
            e.DrawFocusRectangle()
        End If

        If e.Index = -1 Then Exit Sub

        Dim cb = DirectCast(sender, ComboBoxEnum)
        Dim mst As Series.MarkerStyleEnum = CType(cb.GetEnumValue(e.Index), Series.MarkerStyleEnum)


        ' Same None symbol as the dash list, but centred on the whole row because no text is drawn
        ' beside markers.
        If mst = Series.MarkerStyleEnum.None Then
            Dim p0 As New PointF(e.Bounds.X + e.Bounds.Width * 0.5F,
                                     e.Bounds.Y + e.Bounds.Height * 0.5F)
            Dim radius As Single = e.Bounds.Height * 0.3F
            Using p As New Pen(Brushes.Red, 2)
                e.Graphics.DrawEllipse(p, p0.X - radius, p0.Y - radius, 2.0F * radius, 2.0F * radius)
                e.Graphics.DrawLine(p, p0.X - 0.7F * radius, p0.Y - 0.7F * radius, p0.X + 0.7F * radius, p0.Y + 0.7F * radius)
            End Using
        Else
            ' The marker fill uses the item foreground at alpha 128 and the outline the same
            ' colour fully opaque; both are disposed after drawing.
            Using markerPen As New Pen(e.ForeColor), markerBrush As New SolidBrush(Color.FromArgb(128, e.ForeColor))
                Series.DrawMarker(e.Graphics,
                                      mst,
                                      New PointF(CSng((e.Bounds.X + e.Bounds.Width / 2)),
                                                 CSng((e.Bounds.Y + e.Bounds.Height / 2))),
                                      markerPen,
                                      markerBrush,
                                      3,
                                      1)
            End Using
        End If
    End Sub

    Public Sub DrawSeriesItem(sender As Object, e As DrawItemEventArgs)
        If (e.State And DrawItemState.Selected) <> 0 Then
            Using b As New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 20, -1))
                e.Graphics.FillRectangle(b, e.Bounds)
            End Using
        Else
            e.DrawBackground()
        End If

        If (e.State And DrawItemState.Focus) <> 0 Then
            e.DrawFocusRectangle()
        End If

        ' For a ListBoxBinding, FilteredIndex maps the displayed index to a DataSource index. A
        ' negative or out-of-range result draws nothing further.
        Dim ser As Series = Nothing
        ' The ListBoxBinding test comes first, so a sender matching both tests is treated as a
        ' ListBoxBinding.
        If GetType(ListBoxBinding).IsAssignableFrom(sender.GetType) Then
            Dim lb As ListBoxBinding = DirectCast(sender, ListBoxBinding)
            If e.Index < 0 Then Exit Sub
            Dim i As Integer = lb.FilteredIndex(e.Index)
            If i < 0 Then
                Exit Sub
            ElseIf i >= lb.DataSource.Count Then
                ' Integrity check.
                Exit Sub
            End If
            ser = DirectCast(lb.DataSource(i), Series)

        ElseIf GetType(ComboBox).IsAssignableFrom(sender.GetType) Then
            Dim cb As ComboBox = DirectCast(sender, ComboBox)

            If e.Index < 0 Then Exit Sub
            If e.Index >= cb.Items.Count Then Exit Sub ' Integrity check.
            ser = DirectCast(cb.Items.Item(e.Index), Series)
        End If

        ' Calculate the upper left corner of the item.
        Dim upperLeft As PointF
        ' Item content is inset 4 pixels from the left and 2 from the top of the row.
        upperLeft = New PointF(e.Bounds.X + 4, e.Bounds.Y + 2)


        ' Saving the state lets the transforms below be undone at the end, so they do not carry
        ' over to later items drawn on the same Graphics.
        Dim gs As Drawing2D.GraphicsState = e.Graphics.Save()
        Dim ch = ser.Chart
        ' For example, LayoutScale 1 gives 1.5 and LayoutScale 2 gives 0.75.
        Dim scale As Single = CSng(1.5 / ch.LayoutScale) ' Scales things so that they are about 50% larger and
        ' are vector-quality.

        ' Backfill rectangle if not selected (otherwise if selected, this space will be selection color).
        If (e.State And DrawItemState.Selected) = 0 Then
            ' Two fills are layered when the item is not selected: the chart-area brush first,
            ' then the legend-area brush on top.
            e.Graphics.FillRectangle(ser.Chart.brushes(ItemTypeEnum.ChartArea), e.Bounds)
            e.Graphics.FillRectangle(ser.Chart.brushes(ItemTypeEnum.LegendArea), e.Bounds)
        End If

        ' get combobox bounds into which to place legend (amounts to a translation of 'upperLeft'
        e.Graphics.ScaleTransform(scale, scale)
        ' ScaleTransform followed by TranslateTransform, in the default prepend order, applies the
        ' translation in scaled units. Dividing by scale therefore moves the origin exactly
        ' upperLeft in pixels; with scale 1.5 and upperLeft (4, 22) the translation is about
        ' (2.67, 14.67).
        e.Graphics.TranslateTransform(upperLeft.X / scale,
                                      upperLeft.Y / scale)


        ' The entry is drawn at the origin because the transform already places it in the row.
        ChartRenderer.LegendClass.DrawEntry(ch.Legend, e.Graphics, ser, New Point(), GraphicsContextEnum.All)

        e.Graphics.Restore(gs)
    End Sub

    Public Sub MeasureItem(sender As Object, e As MeasureItemEventArgs)
        Dim s As Series = Nothing
        ' The series lookup mirrors DrawSeriesItem, so the measured item and the drawn item are
        ' the same series.
        If GetType(ListBoxBinding).IsAssignableFrom(sender.GetType) Then
            Dim lb As ListBoxBinding = DirectCast(sender, ListBoxBinding)
            If e.Index < 0 Then Exit Sub
            Dim i As Integer = lb.FilteredIndex(e.Index)
            If i < 0 Then
                Exit Sub
            ElseIf i >= lb.DataSource.Count Then
                ' Integrity check.
                Exit Sub
            End If
            s = DirectCast(lb.DataSource(i), Series)

        ElseIf GetType(ComboBox).IsAssignableFrom(sender.GetType) Then
            Dim cb As ComboBox = DirectCast(sender, ComboBox)

            If e.Index < 0 Then Exit Sub
            If e.Index >= cb.Items.Count Then Exit Sub ' Integrity check.
            s = DirectCast(cb.Items.Item(e.Index), Series)
        End If
        Dim scale As Single
        With s
            With s.Chart
                scale = CSng(1.5 / .LayoutScale)
            End With

            ' A zero width or height means the legend size has not been computed yet, so it is
            ' calculated here with this event's Graphics.
            If .LegendLayoutArea.Height = 0 OrElse
                .LegendLayoutArea.Width = 0 Then
                .CalculateLegendLayoutSize(e.Graphics)
            End If

            ' The size is the legend entry size times the scale DrawSeriesItem uses; for example,
            ' an 80 by 20 entry at LayoutScale 1 becomes 120 by 30 pixels.
            e.ItemHeight = CInt((.LegendLayoutArea.Height * scale))
            e.ItemWidth = CInt((.LegendLayoutArea.Width * scale))
        End With

    End Sub

    Public Sub New()
        pad = 10
        ' With pad 10 this gives 5.
        halfPad = CInt(pad / 2)
        lineLength = 30

        fillBoundsCP.X = 0
        fillBoundsCP.Width = lineLength + pad

        ' Text never wraps, starts at the near edge, is centred vertically and is cut with an
        ' ellipsis when it exceeds textBounds.
        stringFormat = New StringFormat()
        stringFormat.FormatFlags = StringFormatFlags.NoWrap
        stringFormat.Alignment = StringAlignment.Near
        stringFormat.LineAlignment = StringAlignment.Center
        stringFormat.Trimming = StringTrimming.EllipsisCharacter

    End Sub
End Class
End Namespace
