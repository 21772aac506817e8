' Fills shapes with a solid color, a GDI+ hatch, or a custom pattern drawn as lines, and draws
' pattern previews for a combo box and as swatch bitmaps. Each public fill method takes one of
' three routes. Custom patterns, as IsCustom lists them, are clipped to the shape; GetCircumRect
' then turns the graphics to the hatch angle, and DrawHatch draws lines or repeated tiles in that
' turned frame. Solid uses a SolidBrush, and every other value goes to a GDI+ HatchBrush. Tile
' shapes come from an embedded text resource, parsed once into the shared hatchPatterns dictionary
' on first use. Each custom route needs Save before the clip and Restore after drawing, because
' GetCircumRect leaves a translation and rotation on the graphics.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports MainClassLibrary

Partial Public Class HatchBrush

    Private lDrawArgs As DrawArgs
    Private lEntity As IeHatch
    Private lFillBackground As Boolean
    Private lIsCustom As Boolean
    Private lPattern As HatchPatternEnum
    ''' <summary>
    ''' Tile polylines for each pattern. ReadHatchPatterns fills this on the first tile-pattern
    ''' draw, and it is shared from then on; it is Nothing until then. Each list entry is one
    ''' polyline in tile units, which DrawHatch scales and offsets.
    ''' </summary>
    Private Shared hatchPatterns As Dictionary(Of HatchPatternEnum, List(Of Vector2d()))
    Private lScale As Double
    ''' <summary>
    ''' Shared text layout for combo box labels, made on the first DrawItem call. Labels stay on one
    ''' line, are centred vertically, and are cut with an ellipsis when they are too long.
    ''' </summary>
    Private Shared lStringFormat As StringFormat

    ''' <summary>
    ''' Owner-draw handler for a ComboBoxEnum of hatch patterns. It draws the background, a
    ''' 24-pixel-wide preview box and the pattern's enum name. The sender must be a ComboBoxEnum, or
    ''' the DirectCast throws.
    ''' </summary>
    Public Shared Sub cobHatchPattern_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
        If lStringFormat Is Nothing Then
            lStringFormat = New StringFormat
            lStringFormat.FormatFlags = StringFormatFlags.NoWrap
            lStringFormat.Alignment = StringAlignment.Near
            lStringFormat.LineAlignment = StringAlignment.Center
            lStringFormat.Trimming = StringTrimming.EllipsisCharacter
        End If
        'Prepare:
        Dim cob As ComboBoxEnum = DirectCast(sender, ComboBoxEnum)

        Dim rectImg As Rectangle
        Dim rectText As Rectangle
        'Draw back color:

        If (e.State And DrawItemState.Selected) <> 0 Then
            ' A selected item is filled with a color derived from the back color by
            ' Color1.ShiftLuminescence. Other items get the standard background.
            Dim bb As New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 10, -1))
            e.Graphics.FillRectangle(bb, e.Bounds)
            bb.Dispose()
        Else
            e.DrawBackground()
        End If
        If (e.State And DrawItemState.Focus) <> 0 Then
            e.DrawFocusRectangle()
        End If

        ' The preview box sits 2 pixels inside the item's left and top edges. The text starts 4
        ' pixels after the box and runs to the item's right edge. For an item at X 0 with width
        ' 200, the box spans 2 to 26 and the text spans 30 to 200.
        rectImg = New Rectangle(e.Bounds.X + 2, e.Bounds.Y + 2, 24, e.Bounds.Height - 4)
        rectText = New Rectangle(rectImg.Right + 4, e.Bounds.Y, e.Bounds.Width - 4 - rectImg.Right, e.Bounds.Height)
        ' Index -1 means there is no item. A red crossed box is drawn with no text, and the method
        ' returns early.
        If e.Index = -1 Then
            'Invalid item
            Dim p As New Pen(Brushes.Red)
            e.Graphics.DrawLine(p, rectImg.X, rectImg.Y, rectImg.Right, rectImg.Bottom)
            e.Graphics.DrawLine(p, rectImg.X, rectImg.Bottom, rectImg.Right, rectImg.Y)
            e.Graphics.DrawRectangle(p, rectImg)
            p.Dispose()
            Exit Sub
        End If
        'Prepare pens, rects:

        'Make graphics for color and texts:
        Dim pn As New Pen(e.ForeColor)
        ' The item index is turned into its pattern through cob.GetEnumValue, and the pattern's
        ' ToString later gives the label.
        Dim pat As HatchPatternEnum = CType(cob.GetEnumValue(e.Index), HatchPatternEnum)
        Dim br As Color = Color1.ShiftLuminescence(e.BackColor, -10, -1)
        'Draw color:
        If pat = HatchPatternEnum.None Then
            e.Graphics.DrawLine(pn, rectImg.X, rectImg.Y, rectImg.Right, rectImg.Bottom)
        ElseIf pat = HatchPatternEnum.Solid Then
            Using sb As New SolidBrush(br)
                e.Graphics.FillRectangle(sb, rectImg)
            End Using
        ElseIf pat = HatchPatternEnum.GradientLinear Then
            ' The gradient preview runs from the fore color to the back color, left to right. The
            ' two-point Blend makes the change linear from 0 to 1.
            Dim gb As New LinearGradientBrush(New Point(rectImg.Left, rectImg.Top), New Point(rectImg.Right, rectImg.Top), e.ForeColor, e.BackColor)
            Dim bl As New Blend(2)
            bl.Factors = New Single() {0.0F, 1.0F}
            bl.Positions = New Single() {0.0F, 1.0F}
            gb.Blend = bl
            e.Graphics.FillRectangle(gb, rectImg)
            gb.Dispose()
        ElseIf pat = HatchPatternEnum.GradientRadial Then
            Dim gp As New GraphicsPath
            ' The radius is half the box width, so the circle is centred in the box and spans its
            ' width.
            Dim pt As PointF = New PointF(rectImg.Left + rectImg.Width / 2, rectImg.Top + rectImg.Height / 2)
            Dim r As Single = rectImg.Width / 2
            Dim rp As New RectangleF(pt.X - r, pt.Y - r, 2 * r, 2 * r)
            gp.AddEllipse(rp)
            Dim pgb As New PathGradientBrush(gp)
            pgb.CenterColor = e.ForeColor
            pgb.SurroundColors = New Color() {e.BackColor}
            pgb.CenterPoint = pt
            Dim bl As New Blend(2)
            bl.Factors = New Single() {0.0F, 1.0F}
            bl.Positions = New Single() {0.0F, 1.0F}
            pgb.Blend = bl
            e.Graphics.FillRectangle(pgb, rectImg)
            pgb.Dispose()
            gp.Dispose()
        Else
            ' Custom patterns are drawn at a fixed scale of 100, using only their base angle.
            ' Save, clip, then Restore keeps this item's clip and the rotation set by
            ' GetCircumRect from reaching later items. At scale 100, line patterns get 4-pixel
            ' spacing (100 × 0.04).
            If IsCustom(pat) Then
                Dim sv = e.Graphics.Save
                e.Graphics.SetClip(rectImg)
                Dim r As RectangleF
                If GetCircumRect(e.Graphics, pat, rectImg, r) Then
                    DrawHatch(e.Graphics, pat, pn, 100, r)
                End If
                e.Graphics.Restore(sv)
            Else
                ' Other patterns cast their enum value straight to HatchStyle, so those values
                ' must equal the matching HatchStyle numbers. The transparent background lets the
                ' item background show through.
                Using hb As New Drawing2D.HatchBrush(CType(pat, Drawing2D.HatchStyle), e.ForeColor, Color.Transparent)
                    e.Graphics.FillRectangle(hb, rectImg)
                End Using
            End If
        End If
        e.Graphics.DrawRectangle(pn, rectImg)
        'Write text:
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality
        e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
        ' The label brush comes from the pen's Brush property, and Using disposes it once the text
        ' is drawn.
        Using tb As Brush = pn.Brush
            e.Graphics.DrawString(pat.ToString(), e.Font, tb, rectText, lStringFormat)
        End Using
        pn.Dispose()
    End Sub
    ''' <summary>
    ''' Fills an ellipse with the entity's pattern. For custom patterns, the clip is the ellipse
    ''' intersected with any existing clip. The hatch area, however, is computed from the entity's
    ''' whole bounding box, so every shape filled for the same entity shares one pattern grid.
    ''' </summary>
    Public Shared Sub FillEllipse(ByVal e As IeHatch, ByVal args As DrawArgs, ByVal r As RectangleF)
        If IsCustom(e.HatchPattern) Then
            ' Save comes before SetClip, and Restore comes after DrawHatch. This undoes both the
            ' clip and the transform that GetCircumRect applies; without it, later drawing would
            ' stay clipped and rotated.
            Dim sv = args.Graphics.Save()
            Dim gp As New GraphicsPath()
            gp.AddEllipse(r)
            args.Graphics.SetClip(gp, CombineMode.Intersect)
            Dim rect As RectangleF
            ' False means the entity's page bounding rect has zero width or height, and then
            ' nothing is drawn.
            If GetCircumRect(e, args, rect) Then
                DrawHatch(e, args, rect)
            End If
            args.Graphics.Restore(sv)
            gp.Dispose()
        ElseIf e.HatchPattern = HatchPatternEnum.Solid Then
            ' Solid takes only the color of args.FillBrush and puts it in a new SolidBrush.
            Using sb As New SolidBrush(args.FillBrush.Color)
                args.Graphics.FillEllipse(sb, r)
            End Using
        Else
            Using hb As New Drawing2D.HatchBrush(CType(e.HatchPattern, Drawing2D.HatchStyle), args.FillBrush.Color, System.Drawing.Color.Transparent)
                args.Graphics.FillEllipse(hb, r)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Same three routes as FillEllipse, but the caller's path is used directly as the clip. It is
    ''' not disposed here.
    ''' </summary>
    Public Shared Sub FillPath(ByVal e As IeHatch, ByVal args As DrawArgs, ByVal gp As GraphicsPath)
        If IsCustom(e.HatchPattern) Then
            Dim sv = args.Graphics.Save()
            args.Graphics.SetClip(gp, CombineMode.Intersect)
            Dim rect As RectangleF
            If GetCircumRect(e, args, rect) Then
                DrawHatch(e, args, rect)
            End If
            args.Graphics.Restore(sv)
        ElseIf e.HatchPattern = HatchPatternEnum.Solid Then
            Using sb As New SolidBrush(args.FillBrush.Color)
                args.Graphics.FillPath(sb, gp)
            End Using
        Else
            Using hb As New Drawing2D.HatchBrush( _
                CType(e.HatchPattern, Drawing2D.HatchStyle), args.FillBrush.Color, System.Drawing.Color.Transparent)
                args.Graphics.FillPath(hb, gp)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Polygon form of FillEllipse. The points become a temporary path for the clip, which is
    ''' disposed after Restore.
    ''' </summary>
    Public Shared Sub FillPolygon(ByVal e As IeHatch, ByVal args As DrawArgs, ByVal points() As PointF)
        If IsCustom(e.HatchPattern) Then
            Dim sv = args.Graphics.Save()
            Dim gp As New GraphicsPath()
            gp.AddPolygon(points)
            args.Graphics.SetClip(gp, CombineMode.Intersect)
            Dim rect As RectangleF
            If GetCircumRect(e, args, rect) Then
                DrawHatch(e, args, rect)
            End If
            args.Graphics.Restore(sv)
            gp.Dispose()
        ElseIf e.HatchPattern = HatchPatternEnum.Solid Then
            Using sb As New SolidBrush(args.FillBrush.Color)
                args.Graphics.FillPolygon(sb, points)
            End Using
        Else
            Using hb As New Drawing2D.HatchBrush(CType(e.HatchPattern, Drawing2D.HatchStyle), args.FillBrush.Color, System.Drawing.Color.Transparent)
                args.Graphics.FillPolygon(hb, points)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Form for entities that are not IeHatch. The angle and pattern come from the caller, and the
    ''' hatch scale passed to DrawHatch is fixed at 1. So only the annotation scale and the
    ''' minimum-size rule set the tile size.
    ''' </summary>
    Public Shared Sub FillPolygon(ByVal e As IeEntity, ByVal angle As Double, ByVal pattern As HatchPatternEnum, ByVal args As DrawArgs, ByVal points() As PointF)
        If IsCustom(pattern) Then
            Dim sv = args.Graphics.Save()
            Dim gp As New GraphicsPath()
            gp.AddPolygon(points)
            args.Graphics.SetClip(gp, CombineMode.Intersect)
            Dim rect As RectangleF
            If GetCircumRect(e, angle, pattern, args, rect) Then
                DrawHatch(e, 1, pattern, args, rect)
            End If
            args.Graphics.Restore(sv)
            gp.Dispose()
        ElseIf pattern = HatchPatternEnum.Solid Then
            Using sb As New SolidBrush(args.FillBrush.Color)
                args.Graphics.FillPolygon(sb, points)
            End Using
        Else
            Using hb As New Drawing2D.HatchBrush(CType(pattern, Drawing2D.HatchStyle), args.FillBrush.Color, System.Drawing.Color.Transparent)
                args.Graphics.FillPolygon(hb, points)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Rectangle form. The rectangle itself is the clip, so no path is built.
    ''' </summary>
    Public Shared Sub FillRectangle(ByVal e As IeHatch, ByVal args As DrawArgs, ByVal r As RectangleF)
        If IsCustom(e.HatchPattern) Then
            Dim sv = args.Graphics.Save()
            args.Graphics.SetClip(r, CombineMode.Intersect)
            Dim rect As RectangleF
            If GetCircumRect(e, args, rect) Then
                DrawHatch(e, args, rect)
            End If
            args.Graphics.Restore(sv)
        ElseIf e.HatchPattern = HatchPatternEnum.Solid Then
            Using sb As New SolidBrush(args.FillBrush.Color)
                args.Graphics.FillRectangle(sb, r)
            End Using
        Else
            Using hb As New Drawing2D.HatchBrush(CType(e.HatchPattern, Drawing2D.HatchStyle), args.FillBrush.Color, System.Drawing.Color.Transparent)
                args.Graphics.FillRectangle(hb, r)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Forwards the entity's own HatchScale and HatchPattern to the general overload.
    ''' </summary>
    Private Shared Sub DrawHatch(ByVal e As IeHatch, ByVal args As DrawArgs, ByVal circumRect As RectangleF)
        DrawHatch(e, e.HatchScale, e.HatchPattern, args, circumRect)
    End Sub
    ''' <summary>
    ''' Chooses the on-page size of one hatch tile, then draws. The model-space size is hatchScale
    ''' times the entity list's AnnotationScale, raised to at least 5% of the entity's bounding-box
    ''' diagonal, then converted to page units. For example, a diagonal of 200 gives a minimum of
    ''' 10, so hatchScale 2 with annotation scale 3 (giving 6) is raised to 10.
    ''' </summary>
    Private Shared Sub DrawHatch(ByVal e As IeEntity, ByVal hatchScale As Double, ByVal pattern As HatchPatternEnum, ByVal args As DrawArgs, ByVal circumRect As RectangleF)
        Dim g As Graphics = args.Graphics
        Dim symbolScale As Double = hatchScale * e.EntityList.AnnotationScale
        'Check min size restriction:
        Dim minSize As Double = e.BoundingBox.Diagonal * 0.05
        If symbolScale < minSize Then
            symbolScale = minSize
        End If
        symbolScale = args.TransformPCS.ToPCS(symbolScale)
        ' A page size under 10 skips the line drawing and fills the circumscribed rect with the
        ' fill brush. The clip set by the caller keeps this fill inside the shape.
        If symbolScale < 10 Then
            'Too small scale, just fill:
            g.FillRectangle(args.FillBrush, circumRect)
            Exit Sub
        End If

        ' Speed-oriented settings for the many short lines. The caller's Restore undoes them,
        ' along with the clip and transform.
        g.InterpolationMode = InterpolationMode.NearestNeighbor
        g.SmoothingMode = SmoothingMode.HighSpeed
        g.PixelOffsetMode = PixelOffsetMode.HighSpeed
        g.CompositingQuality = CompositingQuality.AssumeLinear
        'Draw texture:
        Using p As New Pen(args.FillBrush.Color, 0.01F)
            DrawHatch(g, pattern, p, symbolScale, circumRect)
        End Using


    End Sub
    ''' <summary>
    ''' Draws one custom pattern axis-aligned across circumRect, in the current, already rotated
    ''' frame. Only the nine values IsCustom accepts are handled. Tile patterns repeat a set of
    ''' polylines every scale units, and line patterns space straight lines scale × 0.04 apart.
    ''' </summary>
    Private Shared Sub DrawHatch(ByVal g As Graphics, ByVal pat As HatchPatternEnum, ByVal pn As Pen, ByVal scale As Double, ByVal circumRect As RectangleF)
        Dim lineScale As Double = 0.04
        Dim ds As Double
        Dim ri, rc, rm, mc, mm As Integer
        Dim hsc As List(Of Vector2d())
        Dim dx As PointF()
        Dim pc As Vector2d()
        Dim left As Double
        Dim top As Double

        Select Case pat
            Case HatchPatternEnum.Concrete, HatchPatternEnum.Earth, HatchPatternEnum.Gravel, HatchPatternEnum.Sand, HatchPatternEnum.Wood, HatchPatternEnum.Zigzag
                ' The resource is read only on the first tile draw.
                If hatchPatterns Is Nothing Then
                    ReadHatchPatterns()
                End If
                hsc = hatchPatterns(pat)
                ds = scale
                left = circumRect.Left
                top = circumRect.Top
                ' The tile count per axis is the ceiling of size over tile size, and the loops run
                ' from 0 to that count inclusive. For example, height 250 with scale 100 gives rc
                ' 3, so rows start at top, +100, +200 and +300. Rows beyond the rect are clipped
                ' away.
                rc = CInt(Math.Ceiling(circumRect.Height / ds))
                rm = CInt(Math.Ceiling(circumRect.Width / ds))
                For ri = 0 To rc
                    ' left resets at the start of each row, while top only grows row by row.
                    left = circumRect.Left
                    For mc = 0 To rm
                        For Each pc In hsc
                            ' A fresh point array is built for each polyline, since DrawLines
                            ' takes the whole array. Each point is the tile coordinate times scale
                            ' plus the tile corner. For example, (0.5, 0.25) at scale 100 in the
                            ' tile at (200, 300) maps to (250, 325).
                            ReDim dx(pc.Length - 1)
                            For mm = 0 To dx.Length - 1
                                dx(mm).X = CSng(pc(mm)(0) * scale + left)
                                dx(mm).Y = CSng(pc(mm)(1) * scale + top)
                            Next mm
                            g.DrawLines(pn, dx)
                        Next
                        left = left + ds
                    Next mc
                    top = top + ds
                Next ri
            ' Cross draws horizontal lines down the rect, then vertical lines across it, ds apart.
            ' CInt rounds to even, so height 50 at ds 4 gives 12 (from 12.5), and the loop draws
            ' 13 lines.
            Case HatchPatternEnum.Cross
                ds = scale * lineScale
                rc = CInt(circumRect.Height / ds)
                Dim posF As PointF = circumRect.Location
                Dim posT As PointF = New PointF(circumRect.Right, circumRect.Top)
                For ri = 0 To rc
                    g.DrawLine(pn, posF, posT)
                    posF.Y = CSng(posF.Y + ds)
                    posT.Y = CSng(posT.Y + ds)
                Next ri
                rc = CInt(circumRect.Width / ds)
                posF = circumRect.Location
                posT = New PointF(circumRect.Left, circumRect.Bottom)
                For mm = 0 To rc
                    g.DrawLine(pn, posF, posT)
                    posF.X = CSng(posF.X + ds)
                    posT.X = CSng(posT.X + ds)
                Next mm
            ' Lines is only the first half of Cross: horizontal lines, which the 45° base angle
            ' turns diagonal.
            Case HatchPatternEnum.Lines
                ds = scale * lineScale
                rc = CInt(circumRect.Height / ds)
                Dim posF As PointF = circumRect.Location
                Dim posT As PointF = New PointF(circumRect.Right, circumRect.Top)
                For ri = 0 To rc
                    g.DrawLine(pn, posF, posT)
                    posF.Y = CSng(posF.Y + ds)
                    posT.Y = CSng(posT.Y + ds)
                Next ri
            Case HatchPatternEnum.Steel
                ds = scale * lineScale
                rc = CInt(circumRect.Height / ds)
                Dim posF As PointF = circumRect.Location
                Dim posT As PointF = New PointF(circumRect.Right, circumRect.Top)
                For ri = 0 To rc
                    ' Steel skips every third line (ri 2, 5, 8, …), leaving pairs of lines
                    ' separated by a gap.
                    If (ri + 1) Mod 3 <> 0 Then
                        g.DrawLine(pn, posF, posT)
                    End If
                    posF.Y = CSng(posF.Y + ds)
                    posT.Y = CSng(posT.Y + ds)
                Next ri
            ' Reached for any pattern that IsCustom rejects. Every caller checks IsCustom before
            ' calling.
            Case Else
                Throw New Exception()
        End Select
    End Sub
    ''' <summary>
    ''' Decides whether a fill with pattern ptrn should be drawn. None never draws, and outside
    ''' print context everything else draws. In print context, bit 2 of GraphicsContext means draw
    ''' when the fill color is partly transparent or when bit 1 is also set. With only bit 1 set,
    ''' draw only for an opaque fill. With neither bit, control falls out of the If, and the
    ''' function returns its default of False.
    ''' </summary>
    Public Shared Function DrawInContext(ByVal ptrn As HatchPatternEnum, ByVal args As DrawArgs) As Boolean
        If ptrn = HatchPatternEnum.None Then Return False
        If (args.Context And DrawContextEnum.Print) <> 0 Then
            If (args.GraphicsContext And 2) > 0 Then
                'Draw the hatch if backcolor is not 100% opaque:
                If args.FillBrush.Color.A <> 255 Then Return True
                'Draw if required:
                If (args.GraphicsContext And 1) > 0 Then Return True
                Return False
            Else
                If (args.GraphicsContext And 1) > 0 Then
                    'Draw only if backcolor is 100% opaque:
                    If args.FillBrush.Color.A = 255 Then Return True
                    Return False
                End If
            End If
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Cross, Earth, Lines and Steel are turned a further 45° (π/4) on top of any hatch angle. The
    ''' others keep the hatch angle as given.
    ''' </summary>
    Private Shared Function GetBaseAngle(ByVal pat As HatchPatternEnum) As Double
        Select Case pat
            Case HatchPatternEnum.Cross, HatchPatternEnum.Earth, HatchPatternEnum.Lines, HatchPatternEnum.Steel
                Return Math.PI / 4
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Maps the entity's bounding-box corners to page coordinates and takes their min and max. A
    ''' rotated or flipped page transform therefore still gives an axis-aligned rect that contains
    ''' them. Only the first four points from GetPoints are read.
    ''' </summary>
    Private Shared Function GetBoundingRect(ByVal e As IeEntity, ByVal args As DrawArgs) As RectangleF
        Dim p() As PointF = args.TransformPCS.ToPCS(e.BoundingBox.GetPoints(False))
        Dim xMin As Single
        Dim xMax As Single
        Dim yMin As Single
        Dim yMax As Single
        Dim retRect As RectangleF
        For i As Integer = 0 To 3
            If i = 0 Then
                xMin = p(i).X
                xMax = p(i).X
                yMin = p(i).Y
                yMax = p(i).Y
            Else
                xMin = Math.Min(xMin, p(i).X)
                xMax = Math.Max(xMax, p(i).X)
                yMin = Math.Min(yMin, p(i).Y)
                yMax = Math.Max(yMax, p(i).Y)
            End If
        Next
        retRect.X = xMin
        retRect.Y = yMin
        retRect.Width = xMax - xMin
        retRect.Height = yMax - yMin
        Return retRect

    End Function
    ''' <summary>
    ''' The IeHatch form uses the entity's HatchAngle. The combo box and swatch forms use only the
    ''' pattern's base angle.
    ''' </summary>
    Private Shared Function GetCircumRect(ByVal e As IeHatch, ByVal args As DrawArgs, ByRef retRect As RectangleF) As Boolean
        Return GetCircumRect(e, e.HatchAngle, e.HatchPattern, args, retRect)
    End Function
    Private Shared Function GetCircumRect(ByVal e As IeEntity, ByVal angle As Double, ByVal pattern As HatchPatternEnum, ByVal args As DrawArgs, ByRef retRect As RectangleF) As Boolean
        ' Adds the pattern's base angle to the given angle and covers the entity's page bounding
        ' rect.
        Return GetCircumRect(args.Graphics, angle + GetBaseAngle(pattern), GetBoundingRect(e, args), retRect)
    End Function
    Private Shared Function GetCircumRect(ByVal g As Graphics, ByVal pattern As HatchPatternEnum, ByVal rect As RectangleF, ByRef retRect As RectangleF) As Boolean
        Return GetCircumRect(g, GetBaseAngle(pattern), rect, retRect)
    End Function
    ''' <summary>
    ''' Turns g by the hatch angle about the centre of rect and returns the rectangle, in the turned
    ''' frame, that covers rect, so the pattern can be drawn axis-aligned in it. Callers wrap this in
    ''' Save/Restore. An empty rect gives False.
    ''' </summary>
    Private Shared Function GetCircumRect(ByVal g As Graphics, ByVal angle As Double, ByVal rect As RectangleF, ByRef retRect As RectangleF) As Boolean
        If rect.Width <= 0 OrElse rect.Height <= 0 Then Return False
        g.TranslateTransform(rect.X + rect.Width / 2, rect.Y + rect.Height / 2)
        ' The y axis points down on the page, so a counterclockwise angle turns by minus degrees.
        g.RotateTransform(CSng(-angle * 180 / Math.PI))
        ' Bounding size of rect turned by angle. For example, 100 by 50 at 45° gives w = h = 150 ×
        ' 0.707 ≈ 106.1, so retRect is about (-53, -53, 106, 106) around the rect's centre.
        Dim w As Single = CSng(rect.Width * Math.Abs(Math.Cos(angle)) + rect.Height * Math.Abs(Math.Sin(angle)))
        Dim h As Single = CSng(rect.Width * Math.Abs(Math.Sin(angle)) + rect.Height * Math.Abs(Math.Cos(angle)))
        retRect = New RectangleF(-w / 2, -h / 2, w, h)
        Return True
    End Function

    ''' <summary>
    ''' Returns a new bitmap preview of pat, owned by the caller, using fixed black, white and gray
    ''' rather than control colors. The bitmap is 5 pixels wider and 1 taller than size, so the
    ''' border drawn at x = size.Width and y = size.Height still lands inside it.
    ''' </summary>
    Public Shared Function GetSwatch(ByVal pat As HatchPatternEnum, ByVal size As System.Drawing.Size) As Bitmap
        Dim img As New Bitmap(size.Width + 5, size.Height + 1)

        Dim pn As New Pen(Brushes.Black)
        Dim rect As New Rectangle(New Point(0, 0), size)
        Using g As Graphics = Graphics.FromImage(img)
            If pat = HatchPatternEnum.None Then
                g.DrawLine(pn, rect.X, rect.Y, rect.Right, rect.Bottom)
            ElseIf pat = HatchPatternEnum.Solid Then
                Using sb As New SolidBrush(System.Drawing.Color.Gray)
                    g.FillRectangle(sb, rect)
                End Using
            ElseIf pat = HatchPatternEnum.GradientLinear Then
                Dim gb As New LinearGradientBrush(New Point(rect.Left, rect.Top), New Point(rect.Right, rect.Top), System.Drawing.Color.Black, System.Drawing.Color.White)
                Dim bl As New Blend(2)
                bl.Factors = New Single() {0.0F, 1.0F}
                bl.Positions = New Single() {0.0F, 1.0F}
                gb.Blend = bl
                g.FillRectangle(gb, rect)
                gb.Dispose()
            ElseIf pat = HatchPatternEnum.GradientRadial Then
                Dim gp As New Drawing2D.GraphicsPath
                Dim c As PointF = New PointF(rect.Left + rect.Width / 2, rect.Top + rect.Height / 2)
                Dim r As Single = rect.Width / 2
                Dim rp As New RectangleF(c.X - r, c.Y - r, 2 * r, 2 * r)
                gp.AddEllipse(rp)
                Dim pgb As New Drawing2D.PathGradientBrush(gp)
                pgb.CenterColor = System.Drawing.Color.White
                pgb.SurroundColors = New System.Drawing.Color() {System.Drawing.Color.Black}
                pgb.CenterPoint = c
                Dim bl As New Drawing2D.Blend(2)
                bl.Factors = New Single() {0.0F, 1.0F}
                bl.Positions = New Single() {0.0F, 1.0F}
                pgb.Blend = bl
                g.FillRectangle(pgb, rect)
                pgb.Dispose()
                gp.Dispose()
            Else
                ' Custom swatches follow the combo box preview: scale 100, base angle only, with
                ' the clip and transform undone by Restore.
                If IsCustom(pat) Then
                    Dim sv = g.Save()
                    g.SetClip(rect)
                    Dim r As RectangleF
                    If GetCircumRect(g, pat, rect, r) Then
                        DrawHatch(g, pat, pn, 100, r)
                    End If
                    g.Restore(sv)
                Else
                    ' Built-in hatches here use a white background rather than transparent, so the
                    ' swatch is opaque.
                    Using hb As New Drawing2D.HatchBrush(CType(pat, Drawing2D.HatchStyle), System.Drawing.Color.Black, System.Drawing.Color.White)
                        g.FillRectangle(hb, rect)
                    End Using
                End If
            End If
            g.DrawRectangle(pn, rect)
            pn.Dispose()

        End Using
        Return img
    End Function
    ''' <summary>
    ''' The nine patterns that DrawHatch draws instead of a GDI+ brush. This list must match the
    ''' cases in DrawHatch; a pattern listed here with no case there throws.
    ''' </summary>
    Public Shared Function IsCustom(ByVal ptrn As HatchPatternEnum) As Boolean
        Select Case ptrn
            Case HatchPatternEnum.Concrete, HatchPatternEnum.Cross, HatchPatternEnum.Earth, HatchPatternEnum.Gravel, HatchPatternEnum.Lines, HatchPatternEnum.Sand, HatchPatternEnum.Steel, HatchPatternEnum.Wood, HatchPatternEnum.Zigzag
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' The private constructor keeps code outside this class from creating instances.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Parses the embedded HatchPatterns.txt into hatchPatterns. A block starts at a header
    ''' matching "&lt;&lt;Begin HatchPattern:*", whose text after the colon names the enum value,
    ''' and ends at "&gt;&gt;End HatchPattern". Each line in between is one polyline of
    ''' comma-separated x,y pairs. An unknown name makes Enum.Parse throw, and a repeated name makes
    ''' Dictionary.Add throw.
    ''' </summary>
    Private Shared Sub ReadHatchPatterns()
        Dim child As Integer
        Dim lst As List(Of Vector2d())
        Dim pn As HatchPatternEnum
        Dim pc() As Vector2d
        hatchPatterns = New Dictionary(Of HatchPatternEnum, List(Of Vector2d()))
        Dim strm As IO.Stream = IO1.GetEmbeddedResource("HatchPatterns.txt")
        Dim sr As New IO.StreamReader(strm)
        Dim rd As String
        Dim sz() As String
        rd = ""
        While IO1.ReadUntilWildCardTag(sr, "<<Begin HatchPattern:*", rd)
            sz = rd.Split(":".ToCharArray)
            pn = CType([Enum].Parse(GetType(HatchPatternEnum), sz(1).Trim), HatchPatternEnum)

            lst = New List(Of Vector2d())
            rd = IO1.ReadBlankLines(sr)
            While rd <> ">>End HatchPattern"
                sz = rd.Split(",".ToCharArray)
                ' The point count is half the number of fields. For example, "0,0,1,0.5" has 4
                ' fields and gives 2 points, (0, 0) and (1, 0.5).
                ReDim pc(sz.Length / 2 - 1)
                For child = 0 To pc.Length - 1
                    ' Double.Parse with the invariant culture reads dot-decimal values
                    ' whatever the current culture is.
                    pc(child) = New Vector2d(Double.Parse(sz(2 * child), Globalization.CultureInfo.InvariantCulture), Double.Parse(sz(2 * child + 1), Globalization.CultureInfo.InvariantCulture))
                Next
                lst.Add(pc, False)
                rd = IO1.ReadBlankLines(sr)
            End While
            hatchPatterns.Add(pn, lst)
        End While
        ' Closing the reader also closes the resource stream beneath it.
        sr.Close()
    End Sub
End Class
