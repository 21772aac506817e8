' Renders a table expression onto a GDI+ surface and supplies the scaled fonts it uses. Draw runs
' in two kinds of pass. With drawUI False it paints content: locked-column shading, the table
' name, column headers, cell values and grid lines. With drawUI True it paints interaction
' overlays: the active-item crosshair, selection fills and frames, the selection nub, hover
' frames, a column-drag marker and a header repainted at the top of the clip when the table is
' scrolled under it. Both passes lay out lazily, share the isLayingOutOrDrawing busy flag and the
' class pen, and place every stored layout rectangle by adding the anchor. GetFont yields the
' reference font from which line widths, icon sizes and the legibility threshold are measured.
Option Explicit On
Imports System.Drawing.Drawing2D
Imports System.Math
Imports MainClassLibrary.MathExpressions.Table

Namespace MathExpressions
Partial Public Class Table
    Implements IExpression
    Implements IDependentOnSymbol
    Implements IAssigningExpression
    Implements IExpressionSystem
    Implements ITableItem


    ''' <summary>
    ''' Layout rectangles (table, header, row, cell and column bounds) are stored relative to the
    ''' table, so each drawing step copies one and adds anchor.X and anchor.Y. The drawUI flag
    ''' splits the work: False paints content and grid, True paints only overlays, so a caller that
    ''' wants both calls this twice. Cancellation is polled only inside the cell loop; on cancel the
    ''' method jumps to END_DRAW so the working pen is still disposed and the busy flag is still
    ''' cleared.
    ''' </summary>
    Public Sub Draw(g As Graphics, anchor As PointF, baseColor As Color, gridColor As Color, clip As RectangleF, allowClipShift As Boolean, backgroundColor As Color, drawUI As Boolean, shadeLockedCells As Boolean, cancelMonitor As ICancelMonitor)
        'NOTE: Be aware that the foreColor determines color for all elements, it is not equal for symbol name, but grid lines etc follow this foreColor.

        'Can not draw in the middle of layout
        'If eventually, drawing outside of the draw thread results may try to draw before previous drawing is completed
        If isLayingOutOrDrawing Then Exit Sub

        'Force recalc; after this, do not allow query of state, otherwise may start layout in the middle of drawing
        If Not isLayoutUpdated Then Layout(g)

        'Really outside view?
        If Not clip.Contains(lTableBounds) AndAlso Not clip.IntersectsWith(lTableBounds) Then
            ' Leaves before the busy flag is raised, so this early exit needs no cleanup.
            Exit Sub
        End If

        allowClipShift = False
        ' From here on every exit goes through END_DRAW, which clears this flag, so a nested or
        ' overlapping call returns at the guard above instead of drawing half-updated state.
        isLayingOutOrDrawing = True
        ' Elements(0) is the M11 component of the world transform, i.e. roughly how many device
        ' units one table unit spans horizontally; together with Elements(1) it also sizes dotted
        ' lines and icons further down.
        Dim scalingX As Single = g.Transform.Elements(0) 'this includes scaling, and any other relevant transformations (typically UserToGraphics and GraphicsToDevice)
        Dim refFont As Font = Me.GetFont(0, FontContextEnum.Default) 'font representation must match level setting
        ' Text and cell values are drawn only when the reference font would exceed 3 points on the
        ' device: a 12 pt font at scale 0.2 gives 2.4, so the content loop is skipped and only
        ' grid lines appear.
        Dim handleDrawing As Boolean = (scalingX * refFont.SizeInPoints > 3)
        ' How far content is shifted past the top or left edge of the clip; it is added to anchor
        ' for drawing and to layout coordinates when culling, and stays zero unless clip shifting
        ' applies below.
        Dim offset As PointF 'table offset in relation to visible area
        ' One tenth of the reference font size is the unit for frame and bold line widths, so they
        ' scale with the font: a 20 px font gives 2, making selection frames 3 wide and hover
        ' frames 2.5.
        Dim halfLockHeight As Single = refFont.Size / 10
        Dim headerHeight As Single = lHeaderBounds.Height

        Dim hasFloatingHeader As Boolean
        ' The clip starts below the fixed header. With shifting, offset.Y comes from the row
        ' straddling the clip top: a row spanning 100 to 120, clip top 110 and header height 25
        ' give 25 + 10 = 35.
        If clip.Top > lHeaderBounds.Bottom Then
            hasFloatingHeader = False
            If allowClipShift Then
                For Each r1 As Row In lRows
                    If r1.lBounds.Top <= clip.Top AndAlso r1.lBounds.Bottom >= clip.Top Then
                        offset.Y = headerHeight + (clip.Top - r1.lBounds.Top)
                        Exit For
                    End If
                Next
            End If
        Else
            hasFloatingHeader = True
        End If
        ' Horizontally the offset is the part of the first partly visible column lying left of the
        ' clip: a column header from 40 to 90 with clip left 60 gives offset.X = 20.
        If clip.Left > lHeaderBounds.Left Then
            If allowClipShift Then
                For Each c As Column In lColumns
                    If c.lHeaderBounds.Left < clip.Left AndAlso c.lHeaderBounds.Right > clip.Left Then
                        offset.X = clip.Left - c.lHeaderBounds.Left
                        Exit For
                    End If
                Next
            End If
        End If

        anchor.X += offset.X
        anchor.Y += offset.Y
        Dim headerAnchor As PointF = anchor
        pen.Color = baseColor 'This is regardless of drawUI state
        ' Working fill brush taken from the pen's brush; its colour is overwritten before each
        ' use, first with the derived locked-cell shade and later with alpha-replaced versions of
        ' its current colour.
        Dim brush As SolidBrush = CType(pen.Brush, SolidBrush)

        ' The header floats, meaning it is repainted at the top of the clip, only in the overlay
        ' pass and only when the fixed header lies above the clip or content has been shifted
        ' down.
        lHasFloatingHeader = drawUI AndAlso ((clip.Top > lHeaderBounds.Bottom) OrElse (offset.Y > 0))
        ' Floating bounds are reset from the fixed layout bounds on every call so an earlier
        ' scroll position never carries over; only their Y is moved when floating.
        lHeaderBoundsFloating = lHeaderBounds
        lHeaderSeparatorBoundsFloating = lHeaderSeparatorBounds
        For Each c As Column In lColumns
            c.lHeaderBoundsFloating = c.lHeaderBounds
        Next

        If lHasFloatingHeader Then
            ' Subtracting offset.Y cancels the offset already added to anchor, so once anchor is
            ' added the floating header's top lands exactly on clip.Top.
            lHeaderBoundsFloating.Y = clip.Top - offset.Y
            lHeaderSeparatorBoundsFloating.Y = clip.Top + headerHeight - offset.Y
            For Each c As Column In lColumns
                c.lHeaderBoundsFloating.Y = clip.Top - offset.Y
            Next
        End If

        ' Column selections are laid out against the floating header bounds, so this must follow
        ' the assignments above; when the header is not floating those bounds equal the fixed
        ' ones.
        For Each cr As ColumnRange In lSelectedColumnRanges
            ColumnRange.LayoutFloating(cr)
        Next


        'Draw all structures and text - use transparent color if nothing else given
        Dim r As RectangleF

        'Draw locked cell background color (or non empty if !drawUI)
        If shadeLockedCells AndAlso Not drawUI Then
            Dim hue, saturation, luminescence As Integer
            Color1.GetHSL(gridColor, hue, saturation, luminescence)
            ' The shade keeps the grid colour's hue and saturation but takes a luminescence
            ' halfway between it and the background: grid luminescence 40 on a background of 240
            ' gives 140; alpha follows gridColor.
            luminescence = CInt(0.5 * (Color1.GetLuminescence(backgroundColor) + luminescence))
            brush.Color = Color1.FromHSL(hue, saturation, luminescence, gridColor.A)

            ' The shaded band starts below the header separator and runs for the rest of the table
            ' height, one strip per visible column whose descriptor is an expression or a symbol
            ' definition; other columns stay unshaded.
            r.Y = HeaderSeparatorBounds.Bottom + anchor.Y
            r.Height = lTableBounds.Height - HeaderSeparatorBounds.Bottom
            For Each c As Column In lColumns
                If c.IsHidden Then Continue For
                If c.Descriptor <> Column.DescriptorEnum.SymbolExpressionDefined AndAlso c.Descriptor <> Column.DescriptorEnum.SymbolGlobalDefined AndAlso c.Descriptor <> Column.DescriptorEnum.Expression Then Continue For

                r.X = c.lHeaderBounds.X + anchor.X
                r.Width = c.lWidth
                g.FillRectangle(brush, r)
            Next
        End If

        'Draw input state table name
        If Not drawUI AndAlso offset.IsEmpty Then
            ' Drawn only when nothing is shifted. Adding the ascent moves p to the baseline. A
            ' valid name draws an optional prefix comment, the symbol, then an optional suffix
            ' comment half a font height further on, advancing p by each width; an invalid name
            ' with a suffix comment draws only that comment; otherwise the raw input string is
            ' drawn.
            Dim p As PointF = lInputStringBounds.Location
            p.X += anchor.X
            p.Y += anchor.Y + lInputStringAscent
            If lIsTableNameValid Then
                If atomPrefixComment IsNot Nothing Then
                    atomPrefixComment.Draw(g, p, pen)
                    p.X += atomPrefixComment.Width
                End If
                lAtomSymbol.Draw(g, p, pen)
                p.X += lAtomSymbol.Width
                If atomSuffixComment IsNot Nothing Then
                    p.X += refFont.Height * 0.5
                    atomSuffixComment.Draw(g, p, pen)
                    p.X += atomSuffixComment.Width
                End If
            ElseIf atomSuffixComment IsNot Nothing Then
                atomSuffixComment.Draw(g, p, pen)
            Else
                ' DrawString positions by the top edge of the text, so the baseline ascent added
                ' above is taken off again.
                p.Y -= lInputStringAscent
                g.DrawString(lInputStringTableName, refFont, pen.Brush, p, MathExpression.StringFormat)
            End If
        End If

        'Draw Active Cell background color
        If drawUI Then
            If lActiveItem IsNot Nothing Then
                ' Highlight at alpha 35 of the current colour. For an active cell both its row
                ' band and its column band are filled, forming a crosshair that crosses at the
                ' cell; for an active column header only the column band is filled. The column
                ' band starts at the header top and is as tall as the whole table.
                If lActiveItem.ItemType = ItemTypeEnum.Cell OrElse lActiveItem.ItemType = ItemTypeEnum.ColumnHeader Then
                    brush.Color = Color.FromArgb(35, brush.Color)
                    Dim c As Column
                    If lActiveItem.ItemType = ItemTypeEnum.Cell Then
                        Dim activeCell As Cell = CType(lActiveItem, Cell)
                        Dim r1 As Row = activeCell.Row
                        r = r1.lBounds
                        r.X += anchor.X
                        r.Y += anchor.Y
                        g.FillRectangle(brush, r)
                        c = activeCell.Column
                    Else
                        c = CType(lActiveItem, Column)
                    End If
                    r.Location = c.lHeaderBounds.Location
                    r.Height = lTableBounds.Height 'show full range
                    r.Width = c.Width
                    r.X += anchor.X
                    r.Y += anchor.Y
                    g.FillRectangle(brush, r)
                End If
            End If

            ' FromArgb replaces the alpha rather than stacking it, so selections use the same RGB
            ' at alpha 50 regardless of the 35 applied above.
            brush.Color = Color.FromArgb(50, brush.Color)
            For Each selectedRange As CellRange In lSelectedCellRanges
                r = selectedRange.Bounds
                r.X += anchor.X
                r.Y += anchor.Y
                g.FillRectangle(brush, r)
            Next
            For Each selectedColumnRange As ColumnRange In lSelectedColumnRanges
                r = selectedColumnRange.Bounds
                r.X += anchor.X
                r.Y += anchor.Y
                g.FillRectangle(brush, r)
            Next
            ' Shown as a hatched ring only: the clip excludes the rectangle shrunk by 1.5 units on
            ' each side, so just a border about that thick is painted, and Save/Restore hands the
            ' caller's clip back afterwards.
            If lActiveItem IsNot Nothing AndAlso Not clipBounds.IsEmpty Then
                r = clipBounds
                r.X += anchor.X
                r.Y += anchor.Y
                Dim s As HatchBrush = New HatchBrush(Drawing2D.HatchStyle.WideUpwardDiagonal, Color.FromArgb(100, pen.Color), Color.Transparent)
                Dim state = g.Save
                g.SetClip(RectangleF.Inflate(r, -1.5 * halfLockHeight, -1.5 * halfLockHeight), CombineMode.Exclude)
                g.FillRectangle(s, r)
                g.Restore(state)
                s.Dispose()
            End If
            ' Temporary ranges are filled with the same brush and alpha as committed selections,
            ' so both look alike in the fill layer.
            If lTempSelectedCellRange IsNot Nothing Then 'If anything else has been selected, empty any column selection
                r = lTempSelectedCellRange.Bounds
                r.X += anchor.X
                r.Y += anchor.Y
                g.FillRectangle(brush, r)
            End If
            If lTempSelectedColumnRange IsNot Nothing Then 'If anything else has been selected, empty any column selection
                r = lTempSelectedColumnRange.Bounds
                r.X += anchor.X
                r.Y += anchor.Y
                g.FillRectangle(brush, r)
            End If
        End If
        ' Private copy of the class pen whose width, colour and dash style this call changes
        ' freely while the class pen keeps baseColor; it is disposed at END_DRAW and swapped for a
        ' fresh clone where a clean dotted pen is needed.
        Dim pen2 As Pen = CType(pen.Clone, Pen)
        If Not drawUI Then
            If handleDrawing Then
                'Draw headers, frames
                anchor.X -= offset.X
                anchor.Y -= offset.Y
                For Each c As Column In lColumns
                    If c.IsHidden Then Continue For

                    Dim p As PointF = c.lHeaderBounds.Location
                    If offset.X > 0 Then
                        p.X += offset.X
                    End If
                    If allowClipShift AndAlso offset.Y > 0 Then
                        p.Y = clip.Top
                    End If
                    p.X += anchor.X + paddingH
                    ' All header kinds sit on the shared header baseline; the TextRenderer case
                    ' also adds the renderer's bottom baseline offset because it is drawn
                    ' bottom-left aligned.
                    Select Case c.HeaderDisplayOption
                        Case Column.HeaderDisplayOptionEnum.Expression
                            p.Y += anchor.Y + lHeaderAscent
                            c.HeaderExpression.Draw(g, p, baseColor)
                        Case Column.HeaderDisplayOptionEnum.Symbol
                            p.Y += anchor.Y + lHeaderAscent
                            c.HeaderExpression.AtomSymbolAssigned.Draw(g, p, pen2)
                        Case Column.HeaderDisplayOptionEnum.TextRenderer
                            p.Y += anchor.Y + lHeaderAscent + TextRenderer.GetBaselineOffset(refFont, g, TextRenderer.OffsetReferenceEnum.Bottom)
                            TextRenderer.Draw(c.textRenderer, g, p, baseColor, refFont, Alignment.BottomLeft, False, False)
                    End Select
                Next
                anchor.X += offset.X
                anchor.Y += offset.Y

                'Draw cell values
                For Each r1 As Row In lRows
                    ' Rows lying wholly above or below the clip are skipped; the test shifts
                    ' layout coordinates by offset to match what is drawn.
                    If r1.lBounds.Bottom + offset.Y < clip.Top OrElse r1.lBounds.Top + offset.Y > clip.Bottom Then Continue For

                    ' An index loop is needed because a row's cells are addressed by column
                    ' position, pairing r1.Item(col) with lColumns.Item(col).
                    For col As Int32 = 0 To lColumns.Count - 1
                        Dim c As Column = lColumns.Item(col)
                        If Not c.IsHidden Then
                            Dim currentCell As Cell = r1.Item(col)
                            ' Cells wholly left or right of the clip are skipped; the cancel check
                            ' below still runs for them.
                            If currentCell.lBounds.Left <= clip.Right AndAlso currentCell.lBounds.Right >= clip.Left Then 'save time if outside of display area

                                Dim p As PointF = currentCell.lBounds.Location
                                p.X += anchor.X
                                p.Y += anchor.Y + r1.lAscent

                                ' In formula view expression cells draw their source expression
                                ' left-aligned instead of their value.
                                If c.ShowFormulas AndAlso currentCell.Descriptor = Cell.DescriptorEnum.Expression Then
                                    Dim displayExpression As MathExpression = currentCell.Expression
                                    p.X += paddingH
                                    displayExpression.Draw(g, p, baseColor)
                                Else
                                    If Not currentCell.IsBlank Then
                                        ' A cell's own contour colour overrides baseColor; pen2 is
                                        ' reset for every non-blank cell so a coloured cell does
                                        ' not tint the next one.
                                        If currentCell.HasContourColor Then
                                            pen2.Color = currentCell.ContourColor
                                        Else
                                            pen2.Color = baseColor
                                        End If
                                        If currentCell.DisplayValue Is Nothing Then
                                            'Draw value
                                            Dim gv As GeneralValueGraphical = currentCell.Value
                                            ' Text is left-aligned after padding, other values
                                            ' right-aligned. With width 100, padding 4 and value
                                            ' width 30, p.X moves 66 from the cell's left edge; a
                                            ' value whose size is set directly is positioned at
                                            ' width minus padding, 96, without subtracting its
                                            ' width.
                                            Select Case gv.ValueType
                                                Case ValueTypeEnum.Text
                                                    p.X += paddingH
                                                Case Else
                                                    If gv.IsSizeSetDirect Then
                                                        p.X += c.Width - paddingH
                                                    Else
                                                        p.X += c.Width - paddingH - gv.Width
                                                    End If
                                            End Select
                                            gv.Draw(g, p, pen2)
                                        Else
                                            'Draw display version
                                            p.X += c.Width - paddingH - currentCell.DisplayValue.Width
                                            ' The display version is always right-aligned using
                                            ' its own width.
                                            currentCell.DisplayValue.Draw(g, p, pen2)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Polled after every column of every row, hidden or culled ones included;
                        ' GoTo skips all remaining painting but still reaches the cleanup.
                        If cancelMonitor.CheckIfCanceled Then GoTo END_DRAW
                    Next
                Next
            End If
        Else
            'Draw selection nub of active cell, which is always displayed on top, includes any information if relevant
            If SelectedCellRanges.Count = 1 Then
                ' A single selected cell range gets a solid frame 1.5 units wide at alpha 100;
                ' when several ranges are selected only their fills mark them.
                pen2.Width = 1.0 * halfLockHeight
                pen2.DashStyle = DashStyle.Solid
                pen2.Color = Color.FromArgb(100, pen.Color)
                r = Me.lSelectedCellRanges.Item(0).Bounds
                r.X += anchor.X
                r.Y += anchor.Y
                pen2.DashStyle = DashStyle.Solid
                pen2.Width = 1.5 * halfLockHeight
                g.DrawRectangle(pen2, r.X, r.Y, r.Width, r.Height)
            End If
            ' Same framing for a single column selection at its fixed position; a floating copy is
            ' framed again later.
            If SelectedColumnRanges.Count = 1 Then
                pen2.Width = 1.0 * halfLockHeight
                pen2.DashStyle = DashStyle.Solid
                pen2.Color = Color.FromArgb(100, pen.Color)
                r = SelectedColumnRanges.Item(0).Bounds
                r.X += anchor.X
                r.Y += anchor.Y
                pen2.DashStyle = DashStyle.Solid
                pen2.Width = 1.5 * halfLockHeight
                g.DrawRectangle(pen2, r.X, r.Y, r.Width, r.Height)
            End If
            ' The nub is filled solid with the pen colour while hovered and at alpha 150
            ' otherwise, then outlined with the class pen.
            If SelectionNub.IsBound Then
                r = SelectionNub.Bounds
                r.X += anchor.X
                r.Y += anchor.Y
                If lHotItem Is lSelectionNub Then
                    g.FillRectangle(pen.Brush, r.X, r.Y, r.Width, r.Height)
                Else
                    Using nubBrush As New SolidBrush(Color.FromArgb(150, pen.Color))
                        g.FillRectangle(nubBrush, r.X, r.Y, r.Width, r.Height)
                    End Using
                End If
                g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height)
            End If
            ' Temporary ranges get a slightly thinner frame (1.25 units) than committed single
            ' selections (1.5 units).
            If lTempSelectedCellRange IsNot Nothing Then
                r = lTempSelectedCellRange.Bounds
                r.X += anchor.X
                r.Y += anchor.Y
                pen2.DashStyle = DashStyle.Solid
                pen2.Width = 1.25 * halfLockHeight
                g.DrawRectangle(pen2, r.X, r.Y, r.Width, r.Height)
            End If
            If lTempSelectedColumnRange IsNot Nothing Then
                r = lTempSelectedColumnRange.Bounds
                r.X += anchor.X
                r.Y += anchor.Y
                pen2.DashStyle = DashStyle.Solid
                pen2.Width = 1.25 * halfLockHeight
                g.DrawRectangle(pen2, r.X, r.Y, r.Width, r.Height)
            End If
            If lActiveItem IsNot Nothing Then

                pen2.Dispose()
                ' A fresh clone drops the widths, colours and dash styles set above so the dotted
                ' frame starts from the class pen.
                pen2 = CType(pen.Clone, Pen)
                pen2.Width = 0
                ' One over the length of the transformed x unit vector gives table units per
                ' device unit, capped at 10. At scale 2 this is 0.5, so the 10 x density icon
                ' spans 5 table units, i.e. 10 device pixels; at scale 0.05 the result 20 is
                ' capped to 10.
                Dim density As Single = CSng(Min(10, 1 / Sqrt((scalingX ^ 2 + g.Transform.Elements(1) ^ 2))))
                LineStyle.SetPenDashPattern(pen2, LineStyle.DashStyleEnum.Dot, density)

                r = lActiveItem.Bounds
                ' Inset by one unit so the dotted frame sits just inside the item's grid lines.
                r = RectangleF.Inflate(r, -1.0 * halfLockHeight, -1.0 * halfLockHeight)
                r.X += anchor.X
                r.Y += anchor.Y
                g.DrawRectangle(pen2, r.X, r.Y, r.Width, r.Height)
                ' Cells show a corner icon for text or overridden content; other descriptors get
                ' none.
                If lActiveItem.ItemType = ItemTypeEnum.Cell Then
                    Dim p As PointF = New PointF(r.Right - 10 * density, r.Top)
                    r.Location = p
                    r.Width = 10 * density
                    r.Height = 10 * density
                    Dim c As Cell = CType(lActiveItem, Cell)
                    If c.Descriptor = Cell.DescriptorEnum.Text Then
                        g.DrawImage(My.Resources.Icon10_T, r)
                    ElseIf c.Descriptor = Cell.DescriptorEnum.Overridden Then
                        g.DrawImage(My.Resources.Icon10_Lock, r)
                    End If
                ElseIf Not lHasFloatingHeader AndAlso lActiveItem.ItemType = ItemTypeEnum.ColumnHeader Then
                    Dim c As Column = CType(lActiveItem, Column)
                    Dim p As PointF = New PointF(r.Right - 10 * density, r.Top)
                    r.Location = p
                    r.Width = 10 * density
                    r.Height = 10 * density
                    If c.Descriptor = Column.DescriptorEnum.Text Then
                        g.DrawImage(My.Resources.Icon10_T, r)
                    ElseIf c.Descriptor = Column.DescriptorEnum.SymbolGlobalDefined Then
                        g.DrawImage(My.Resources.Icon10_Earth, r)
                    End If
                End If

                pen2.DashStyle = DashStyle.Solid
            End If
            If lHotItem IsNot Nothing Then
                ' The nub already has its own hover treatment, so it gets no extra frame.
                If lHotItem IsNot lSelectionNub Then
                    r = lHotItem.Bounds
                    r.X += anchor.X
                    r.Y += anchor.Y
                    pen2.DashStyle = DashStyle.Solid
                    pen2.Width = 1.25 * halfLockHeight
                    ' Alpha 150 is applied to whatever colour pen2 holds at this point, which
                    ' depends on the frames drawn before it.
                    pen2.Color = Color.FromArgb(150, pen2.Color)
                    g.DrawRectangle(pen2, r.X, r.Y, r.Width, r.Height)
                End If
            End If
            If lHasFloatingHeader Then
                'Redraw header background to mask cell contents if need be 
                r = lHeaderBoundsFloating
                ' Painting the floating header area with the background masks cell content
                ' scrolled underneath; fills, lines, text and frames for the header are then
                ' redrawn on top.
                Using backgroundBrush As New SolidBrush(backgroundColor)
                    g.FillRectangle(backgroundBrush, r.X + anchor.X, r.Y + anchor.Y, r.Width, r.Height)
                End Using

                'redraw solid fill selected range
                brush.Color = Color.FromArgb(50, brush.Color)
                For Each selectedColumnRange As ColumnRange In lSelectedColumnRanges
                    r = selectedColumnRange.BoundsFloating
                    r.X += anchor.X
                    r.Y += anchor.Y
                    g.FillRectangle(brush, r)
                Next
                If lTempSelectedColumnRange IsNot Nothing Then
                    r = lTempSelectedColumnRange.BoundsFloating
                    r.X += anchor.X
                    r.Y += anchor.Y
                    g.FillRectangle(brush, r)
                End If

                'redraw column lines
                Dim p2 As PointF
                pen2.Width = 0
                pen2.Color = gridColor
                ' Only column lines are redrawn across the header; lines left of the clip are
                ' skipped, matching the grid pass.
                For Each gridline As LineF In gridlinesCol
                    p2 = gridline.Point0
                    If p2.X + offset.X < clip.Left Then Continue For
                    g.DrawLine(pen2, gridline.Point0.X + anchor.X, gridline.Point0.Y + anchor.Y, gridline.Point1.X + anchor.X, gridline.Point1.Y + anchor.Y)
                Next

                'redraw header bounds
                pen2.Width = 0
                pen2.Color = gridColor
                pen2.DashStyle = DashStyle.Solid
                r = lHeaderBoundsFloating
                g.DrawRectangle(pen2, r.X + anchor.X, r.Y + anchor.Y, r.Width, r.Height)
                'redraw separator bounds
                pen2.Width = 0
                pen2.Color = gridColor
                r = lHeaderSeparatorBoundsFloating
                ' The separator is filled as a band rather than stroked so it keeps its laid-out
                ' thickness.
                g.FillRectangle(pen2.Brush, r.X + anchor.X, r.Y + anchor.Y, r.Width, r.Height)
                If SelectedColumnRanges.Count = 1 Then
                    pen2.Width = 1.0 * halfLockHeight
                    pen2.DashStyle = DashStyle.Solid
                    pen2.Color = Color.FromArgb(100, pen.Color)
                    r = SelectedColumnRanges.Item(0).BoundsFloating
                    r.X += anchor.X
                    r.Y += anchor.Y
                    pen2.DashStyle = DashStyle.Solid
                    pen2.Width = 1.5 * halfLockHeight
                    g.DrawRectangle(pen2, r.X, r.Y, r.Width, r.Height)
                End If
                If lTempSelectedColumnRange IsNot Nothing Then
                    r = lTempSelectedColumnRange.BoundsFloating
                    r.X += anchor.X
                    r.Y += anchor.Y
                    pen2.DashStyle = DashStyle.Solid
                    pen2.Width = 1.25 * halfLockHeight
                    g.DrawRectangle(pen2, r.X, r.Y, r.Width, r.Height)
                End If
                ' Restores pen2 to the class pen before header text, which uses it for symbol
                ' headers.
                pen2.Color = pen.Color
                pen2.Width = pen.Width

                'Redraw headers
                anchor.X -= offset.X
                anchor.Y -= offset.Y
                For Each c As Column In lColumns
                    If c.IsHidden Then Continue For
                    Dim p As PointF = c.lHeaderBoundsFloating.Location
                    If offset.X > 0 Then
                        p.X += offset.X
                    End If
                    ' The floating header's text is pinned to clip.Top whenever the header was
                    ' scrolled away or content is shifted.
                    If Not hasFloatingHeader OrElse offset.Y > 0 Then
                        p.Y = clip.Top
                    End If
                    p.X += anchor.X + paddingH
                    Select Case c.HeaderDisplayOption
                        Case Column.HeaderDisplayOptionEnum.Expression
                            p.Y += anchor.Y + lHeaderAscent
                            c.HeaderExpression.Draw(g, p, baseColor)
                        Case Column.HeaderDisplayOptionEnum.Symbol
                            p.Y += anchor.Y + lHeaderAscent
                            c.HeaderExpression.AtomSymbolAssigned.Draw(g, p, pen2)
                        Case Column.HeaderDisplayOptionEnum.TextRenderer
                            p.Y += anchor.Y + lHeaderAscent + TextRenderer.GetBaselineOffset(refFont, g, TextRenderer.OffsetReferenceEnum.Bottom)
                            TextRenderer.Draw(c.textRenderer, g, p, baseColor, refFont, Alignment.BottomLeft, False, False)
                    End Select
                Next
                anchor.X += offset.X
                anchor.Y += offset.Y
                'Draw selection frame for columns (on top of everything else)
                If lActiveItem IsNot Nothing AndAlso lActiveItem.ItemType = ItemTypeEnum.ColumnHeader Then
                    Dim c As Column = CType(lActiveItem, Column)
                    pen2.Dispose()
                    pen2 = CType(pen.Clone, Pen)
                    pen2.Width = 0
                    Dim density As Single = CSng(Min(10, 1 / Sqrt((scalingX ^ 2 + g.Transform.Elements(1) ^ 2))))
                    LineStyle.SetPenDashPattern(pen2, LineStyle.DashStyleEnum.Dot, density)
                    r = c.lHeaderBoundsFloating
                    r = RectangleF.Inflate(r, -1.0 * halfLockHeight, -1.0 * halfLockHeight)
                    r.X += anchor.X
                    r.Y += anchor.Y
                    g.DrawRectangle(pen2, r.X, r.Y, r.Width, r.Height)
                    Dim p As PointF = New PointF(r.Right - 10 * density, r.Top)
                    r.Location = p
                    r.Width = 10 * density
                    r.Height = 10 * density
                    If c.Descriptor = Column.DescriptorEnum.Text Then
                        g.DrawImage(My.Resources.Icon10_T, r)
                    ElseIf c.Descriptor = Column.DescriptorEnum.SymbolGlobalDefined Then
                        g.DrawImage(My.Resources.Icon10_Earth, r)
                    End If
                End If
                If lHotItem IsNot Nothing Then
                    If lHotItem.ItemType = ItemTypeEnum.ColumnHeader Then
                        Dim c As Column = CType(lHotItem, Column)
                        r = c.lHeaderBoundsFloating
                        r.X += anchor.X
                        r.Y += anchor.Y
                        pen2.DashStyle = DashStyle.Solid
                        pen2.Width = 1.25 * halfLockHeight
                        pen2.Color = Color.FromArgb(150, pen2.Color)
                        g.DrawRectangle(pen2, r.X, r.Y, r.Width, r.Height)
                    End If
                End If
            End If

            'column dragging
            If lDragColumnDestinationIndex >= 0 Then
                ' Full-height drag marker at alpha 50. An index equal to the column count means
                ' after the last column, so the right edge of the last column is used; otherwise
                ' the left edge of the destination column.
                pen2.Width = 1.5 * halfLockHeight
                pen2.Color = Color.FromArgb(50, pen.Color)
                Dim p1 As PointF
                If lDragColumnDestinationIndex = lColumns.Count() Then
                    Dim c As Column = lColumns.Last
                    p1 = New PointF(anchor.X + c.lHeaderBounds.Right, anchor.Y + lTableBounds.Top)
                Else
                    Dim c As Column = lColumns.Item(lDragColumnDestinationIndex)
                    p1 = New PointF(anchor.X + c.lHeaderBounds.Left, anchor.Y + lTableBounds.Top)
                End If
                Dim p2 As PointF = New PointF(p1.X, p1.Y + lTableBounds.Height)
                g.DrawLine(pen2, p1, p2)
            End If
        End If

        'Draw gridlines
        If Not drawUI Then

            ' Grid pass. A pen width of 0 draws one device pixel wide in GDI+, so these lines stay
            ' thin at any zoom.
            pen2.Width = 0
            pen2.Color = gridColor
            r = lHeaderSeparatorBounds
            If allowClipShift AndAlso offset.Y > 0 Then
                r.Y = clip.Top + headerHeight - offset.Y
            End If
            g.FillRectangle(pen2.Brush, r.X + anchor.X, r.Y + anchor.Y, r.Width, r.Height) 'draw separator line

            'Draw remaining grid lines
            pen2.Width = pen.Width
            pen2.Color = gridColor
            For Each gridline As LineF In gridlinesRows
                ' Row lines on or beyond the clip's top or bottom edge are skipped, after shifting
                ' by offset.
                If gridline.Point0.Y + offset.Y <= clip.Top Then Continue For
                If gridline.Point0.Y + offset.Y >= clip.Bottom Then Continue For
                LineF.Draw(gridline, g, anchor, pen2)
            Next
            pen2.Width = 0
            pen2.Color = gridColor
            For Each gridline As LineF In gridlinesCol
                Dim p2 As PointF = gridline.Point0
                If p2.X + offset.X < clip.Left Then Continue For
                ' Heavy column lines are drawn 1.5 units wide; the rest stay one pixel.
                If gridline.Heavy Then
                    pen2.Width = 1.5 * halfLockHeight 'make bold at column
                Else
                    pen2.Width = 0 'cells use system pen.Width
                End If
                LineF.Draw(gridline, g, anchor, pen2)
            Next

            pen2.Width = 0
            pen2.Color = gridColor
            ' The outer table frame is drawn last, over the ends of the grid lines.
            g.DrawRectangle(pen2, anchor.X + lTableBounds.X, anchor.Y + lTableBounds.Y, lTableBounds.Width, lTableBounds.Height)

        End If

' Single exit for both normal completion and cancellation, releasing the working pen and the busy
' flag.
END_DRAW:
        pen2.Dispose()
        isLayingOutOrDrawing = False
    End Sub

    Friend Function GetFont(level As Integer, context As FontContextEnum) As Font Implements IExpression.GetFont
        ' Each nesting level shrinks the font by 30 percent of the base size, floored at 30
        ' percent: level 0 gives 1.0, level 1 gives 0.7, level 2 gives 0.4, and level 3 would give
        ' 0.1 but is clamped to 0.3.
        Dim size As Single = CSng(lFontSize * Max(0.3, 1 - 0.3 * level))
        Dim family As FontFamily
        Dim style As FontStyle = FontStyle.Regular
        If (context And FontContextEnum.Italic) <> 0 Then style = FontStyle.Italic
        ' The Default flag selects the table's own family; without it the expression system's
        ' symbol family is used. Italic is read independently, so both flags can combine.
        If (context And FontContextEnum.Default) <> 0 Then
            family = lFontFamily
        Else
            family = MathExpressions.ExpressionSystem.FontFamilySymbol
        End If
        ' Sizes are in pixels, so the reference font's Size is in the same units as the layout
        ' rectangles.
        Return FontManager.GetFont(family, size, style, GraphicsUnit.Pixel, 1, False)
    End Function

End Class
End Namespace
