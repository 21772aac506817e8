' Static GDI+ helpers for drawing shaded pipes, wavy underlines, gradient-filled ellipses and
' rounded-rectangle paths. Every DrawPipe overload gets its per-segment brush from GetPipeBrush,
' which shades across the line's width. The multi-segment overloads also fit custom pen caps from
' GetLineJoinCap where segments meet, so the corners close. GetBlend supplies the intensity curve
' for FillEllipse and both SetInterpolation overloads. The helpers dispose the pens, brushes, caps
' and paths they create themselves, but GetRoundedRectanglePath hands its path to the caller.
Imports System.Drawing.Drawing2D

Public Class GraphicalStyles

    ''' <summary>
    ''' Draws one straight pipe segment. When the segment is shorter than one unit, GetPipeBrush
    ''' declines and brush stays Nothing, so a plain centerColor pen is used and nothing extra needs
    ''' disposing.
    ''' </summary>
    Public Shared Sub DrawPipe(g As Graphics, width As Single, centerColor As Color, edgeColor As Color, point0 As PointF, point1 As PointF)
        Dim brush As Brush = Nothing
        If GetPipeBrush(width, centerColor, edgeColor, point0, point1, brush) Then
            Using pn As New Pen(brush, width)
                g.DrawLine(pn, point0, point1)
            End Using
            brush.Dispose()
        Else
            Using pn As New Pen(centerColor, width)
                g.DrawLine(pn, point0, point1)
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Draws the outline of r as four pipe sides joined at the corners by rounded caps. A
    ''' zero-width or zero-height rectangle draws nothing.
    ''' </summary>
    Public Shared Sub DrawPipe(g As Graphics, width As Single, centerColor As Color, edgeColor As Color, r As RectangleF)
        If r.Width = 0 OrElse r.Height = 0 Then Return

        '      2 _____________ 1
        '       |             |
        '       |   Control   |
        '       |             |
        '      3 ------------- 0
        If r.Width = 0 OrElse r.Height = 0 Then Return
        Dim p As New Pen(Brushes.Black, width)
        ' r1 holds corners 0..4 as pictured, with corner 4 repeating corner 0, so the loop can
        ' always read r1(i + 1).
        Dim r1 = GetRectangleEdges(r)
        Dim cap0 As CustomLineCap = Nothing
        Dim cap3 As CustomLineCap = Nothing

        Dim brush0 As Drawing2D.LinearGradientBrush = Nothing

        ' Each corner of the rectangle is a right angle, so one start cap and one end cap built
        ' from corners 0, 1 and 2 fit all four sides. For 90 degrees, GetLineJoinCap yields a
        ' half-angle of 45 degrees, an offset of 0.5 and a 45 degree arc.
        GetLineJoinCap(r1(0), r1(1), r1(2), True, True, cap0)
        GetLineJoinCap(r1(0), r1(1), r1(2), False, True, cap3)
        p.StartCap = Drawing2D.LineCap.Custom
        p.CustomStartCap = cap0
        p.EndCap = Drawing2D.LineCap.Custom
        p.CustomEndCap = cap3
        For i = 0 To 3
            If GetPipeBrush(width, centerColor, edgeColor, r1(i), r1(i + 1), brush0) Then
                p.Brush = brush0
            Else
                p.Color = centerColor
            End If
            g.DrawLine(p, r1(i), r1(i + 1))
            ' GetPipeBrush leaves brush0 untouched when it returns False, so resetting it keeps an
            ' already disposed brush from being disposed again on the next side.
            If brush0 IsNot Nothing Then brush0.Dispose()
            brush0 = Nothing
        Next
        p.Dispose()
        cap0.Dispose()
        cap3.Dispose()
    End Sub

    ''' <summary>
    ''' Draws a polyline as a pipe, one segment from r1 to r2 per iteration. r0 and r3 are the
    ''' neighbours that shape the join caps at each end, and indices past either end wrap modulo c.
    ''' rounded stays False, so joins get pointed polygon caps, with a round cap wherever
    ''' GetLineJoinCap rejects the join.
    ''' </summary>
    Public Shared Sub DrawPipe(g As Graphics, width As Single, centerColor As Color, edgeColor As Color, points As PointF(), closed As Boolean)
        Dim p As New Pen(Brushes.Black, width)
        Dim rounded As Boolean = False
        Dim c As Integer = points.Length
        Dim capAtStart As CustomLineCap = Nothing
        Dim capAtEnd As CustomLineCap = Nothing

        If closed Then
            Dim start As Integer = -1
            Dim last As Integer = c - 3
            ' When the last point differs from the first, the loop ends one later so the closing
            ' segment is drawn, e.g. four points draw 0-1, 1-2, 2-3 and 3-0.
            If points(0) <> points(c - 1) Then
                start = -1
                last = last + 1
            End If
            For i As Integer = start To last
                ' With four points and i = -1, r0..r3 are points 3, 0, 1 and 2, so segment 0-1 is
                ' drawn with its start cap shaped by the corner at point 0.
                Dim r0, r1, r2, r3 As PointF

                If i >= 0 Then
                    r0 = points(i)
                Else
                    r0 = points(c + i)
                End If
                If i + 1 < c Then
                    r1 = points(i + 1)
                Else
                    r1 = points(i + 1 - c)
                End If
                If i + 2 < c Then
                    r2 = points(i + 2)
                Else
                    r2 = points(i + 2 - c)
                End If
                If i + 3 < c Then
                    r3 = points(i + 3)
                Else
                    r3 = points(i + 3 - c)
                End If


                If i = start Then
                    If GetLineJoinCap(r0, r1, r2, True, rounded, capAtStart) Then
                        p.StartCap = Drawing2D.LineCap.Custom
                        p.CustomStartCap = capAtStart
                    Else
                        p.StartCap = Drawing2D.LineCap.Round
                    End If

                    If GetLineJoinCap(r1, r2, r3, False, rounded, capAtEnd) Then
                        p.EndCap = Drawing2D.LineCap.Custom
                        p.CustomEndCap = capAtEnd
                    Else
                        p.EndCap = Drawing2D.LineCap.Round
                    End If

                ElseIf i = last Then
                    If GetLineJoinCap(r0, r1, r2, True, rounded, capAtStart) Then
                        p.StartCap = Drawing2D.LineCap.Custom
                        p.CustomStartCap = capAtStart
                    Else
                        p.StartCap = Drawing2D.LineCap.Round
                    End If
                    If GetLineJoinCap(r1, r2, r3, False, rounded, capAtEnd) Then
                        p.EndCap = Drawing2D.LineCap.Custom
                        p.CustomEndCap = capAtEnd
                    Else
                        p.EndCap = Drawing2D.LineCap.Round
                    End If


                Else
                    If GetLineJoinCap(r0, r1, r2, True, rounded, capAtStart) Then
                        p.StartCap = Drawing2D.LineCap.Custom
                        p.CustomStartCap = capAtStart
                    Else
                        p.StartCap = Drawing2D.LineCap.Round
                    End If
                    If GetLineJoinCap(r1, r2, r3, False, rounded, capAtEnd) Then
                        p.EndCap = Drawing2D.LineCap.Custom
                        p.CustomEndCap = capAtEnd
                    Else
                        p.EndCap = Drawing2D.LineCap.Round
                    End If
                End If

                Dim brush As Drawing2D.LinearGradientBrush = Nothing
                If GetPipeBrush(width, centerColor, edgeColor, r1, r2, brush) Then
                    p.Brush = brush
                Else
                    p.Color = centerColor
                End If
                g.DrawLine(p, r1, r2)
                ' The brush and caps exist for this single DrawLine. They are disposed straight
                ' away and set to Nothing so the Nothing checks hold on the next iteration.
                If brush IsNot Nothing Then brush.Dispose()
                If capAtStart IsNot Nothing Then capAtStart.Dispose()
                If capAtEnd IsNot Nothing Then capAtEnd.Dispose()
                capAtStart = Nothing
                capAtEnd = Nothing
            Next
        Else
            'not closed
            For i As Integer = -1 To c - 3
                ' An open path of c points draws segments 0-1 through (c-2)-(c-1). The wrapped r0
                ' at i = -1 and the wrapped r3 at i = c - 3 are never used, because those ends get
                ' flat caps.
                Dim r0, r1, r2, r3 As PointF

                If i >= 0 Then
                    r0 = points(i)
                Else
                    r0 = points(c + i)
                End If
                If i + 1 < c Then
                    r1 = points(i + 1)
                Else
                    r1 = points(i + 1 - c)
                End If
                If i + 2 < c Then
                    r2 = points(i + 2)
                Else
                    r2 = points(i + 2 - c)
                End If
                If i + 3 < c Then
                    r3 = points(i + 3)
                Else
                    r3 = points(i + 3 - c)
                End If


                ' With three points, i takes -1 and 0. Segment 0-1 gets a flat start and a join
                ' cap toward point 2, then segment 1-2 gets a join cap from point 0 and a flat
                ' end.
                If i = -1 Then
                    p.StartCap = Drawing2D.LineCap.Flat

                    'LineCap.Round and RoundAnchor are identical btw.
                    If GetLineJoinCap(r1, r2, r3, False, rounded, capAtEnd) Then
                        p.EndCap = Drawing2D.LineCap.Custom
                        p.CustomEndCap = capAtEnd
                    Else
                        p.EndCap = Drawing2D.LineCap.Round
                    End If

                ElseIf i = c - 3 Then
                    If GetLineJoinCap(r0, r1, r2, True, rounded, capAtStart) Then
                        p.StartCap = Drawing2D.LineCap.Custom
                        p.CustomStartCap = capAtStart
                    Else
                        p.StartCap = Drawing2D.LineCap.Round
                    End If

                    p.EndCap = Drawing2D.LineCap.Flat
                Else
                    If GetLineJoinCap(r0, r1, r2, True, rounded, capAtStart) Then
                        p.StartCap = Drawing2D.LineCap.Custom
                        p.CustomStartCap = capAtStart
                    Else
                        p.StartCap = Drawing2D.LineCap.Round
                    End If
                    If GetLineJoinCap(r1, r2, r3, False, rounded, capAtEnd) Then
                        p.EndCap = Drawing2D.LineCap.Custom
                        p.CustomEndCap = capAtEnd
                    Else
                        p.EndCap = Drawing2D.LineCap.Round
                    End If
                End If

                Dim brush As Drawing2D.LinearGradientBrush = Nothing
                If GetPipeBrush(width, centerColor, edgeColor, r1, r2, brush) Then
                    p.Brush = brush
                Else
                    p.Color = centerColor
                End If
                g.DrawLine(p, r1, r2)
                If brush IsNot Nothing Then brush.Dispose()
                If capAtStart IsNot Nothing Then capAtStart.Dispose()
                If capAtEnd IsNot Nothing Then capAtEnd.Dispose()
                capAtStart = Nothing
                capAtEnd = Nothing
            Next
        End If
        p.Dispose()
    End Sub


    ''' <summary>
    ''' The zig-zag's height is a tenth of r's height but at least 4, and each wave is twice that
    ''' height wide. Only whole waves ending before r.Right are added: width 20 and height 10 give
    ''' height 4 and waves over 0-8 and 8-16 from r.Left. A rectangle no wider than one wave draws
    ''' nothing.
    ''' </summary>
    Public Shared Sub DrawWavyUnderline(g As Graphics, r As RectangleF, pen As Pen)

        Dim baseLineY As Single = CSng(Math.Max(r.Height * 0.1, 4))

        Dim wavepoints As List(Of PointF)
        Dim xStart As Single
        Dim yBase1 As Single
        Dim yBase2 As Single

        xStart = r.Left
        yBase1 = r.Bottom
        yBase2 = r.Bottom - baseLineY
        wavepoints = New List(Of PointF)({})
        While xStart + 2 * baseLineY < r.Right
            wavepoints.Add(New PointF(xStart, yBase1))
            wavepoints.Add(New PointF(xStart + baseLineY, yBase2))
            wavepoints.Add(New PointF(xStart + 2 * baseLineY, yBase1))
            xStart += 2 * baseLineY
        End While
        If wavepoints.Count > 0 Then
            g.DrawLines(pen, wavepoints.ToArray())
        End If

    End Sub

    ''' <summary>
    ''' Fills r with a radial gradient from centerColor at the middle, moved by centerOffset (an
    ''' omitted offset is the zero point), to edgeColor at the rim. interpolationPointCount 0 keeps
    ''' a sigma bell fall-off. Any other count goes through GetBlend, which throws unless the count
    ''' is at least 5.
    ''' </summary>
    Public Shared Sub FillEllipse(g As Graphics, centerColor As Color, edgeColor As Color, r As RectangleF, Optional centerOffset As PointF = Nothing, Optional interpolationPointCount As Integer = 0, Optional power As Single = 1, Optional flatZone As Single = 0)

        Dim pth As New Drawing2D.GraphicsPath
        Dim centerPoint As New PointF(r.X + r.Width / 2 + centerOffset.X, r.Y + r.Height / 2 + centerOffset.Y)
        pth.AddEllipse(r)

        Dim gBGBrush As New Drawing2D.PathGradientBrush(pth)
        gBGBrush.CenterPoint = centerPoint
        gBGBrush.CenterColor = centerColor
        gBGBrush.SurroundColors = {edgeColor}

        If interpolationPointCount = 0 Then
            gBGBrush.SetSigmaBellShape(1, 1)
        Else
            SetInterpolation(gBGBrush, interpolationPointCount, power, flatZone)
        End If
        g.FillEllipse(gBGBrush, r)
        gBGBrush.Dispose()
        pth.Dispose()

    End Sub

    ''' <summary>
    ''' Apart from a final 1 in each array, both branches compute, up to rounding, factors(i) = i *
    ''' (1 - flatZone) / r and positions(i) = (i / r) ^ power. For example, pointCount 5, power 1
    ''' and flatZone 0.2 give r = 3, factors 0, 0.267, 0.533, 0.8, 1 and positions 0, 0.333, 0.667,
    ''' 1, 1.
    ''' </summary>
    Public Shared Function GetBlend(pointCount As Integer, power As Single, flatZone As Single) As Drawing2D.Blend
        If pointCount < 5 Then Throw New ArgumentException("pointCount must be greater than four.")
        If power < 0 Then Throw New ArgumentException("power must be greater than or equal to zero.")
        'flat zone may be 0 <= f < 1
        Dim blend As Drawing2D.Blend = New Drawing2D.Blend(pointCount - 1)
        Dim i As Single
        Dim factors(0 To pointCount - 1) As Single
        Dim positions(0 To pointCount - 1) As Single
        Dim r As Single = pointCount - 1

        If flatZone < 0 OrElse flatZone >= 1 Then Throw New ArgumentException("flatZone must be between zero (inclusive) and one (exclusive).")
        If power = 0 OrElse power >= 1 Then
            factors(r) = 1
            positions(r) = 1
            r -= 1
            For i = 0 To r
                factors(i) = i * (1 - flatZone) / r
            Next
            For i = 0 To r
                positions(i) = (factors(i) / (1 - flatZone)) ^ power
            Next
        Else
            Dim invPow = 1 / power
            factors(r) = 1
            positions(r) = 1
            r -= 1
            For i = 0 To r
                positions(i) = (i / r) ^ power
            Next
            For i = 0 To r
                factors(i) = (positions(i) ^ invPow * (1 - flatZone))
            Next
        End If

        ' The evenly spread array becomes Positions and the powered values become Factors.
        ' Strength therefore reaches 1 at position 1 - flatZone (0.8 in the example) and holds
        ' there up to 1.
        blend.Positions = factors
        blend.Factors = positions
        Return blend
    End Function


    ''' <summary>
    ''' Get the CustomLineCap and its custom defined shape, which can be used if you want to draw a circular arc on a beginning edge of a line.
    ''' </summary>
    ''' <param name="p0"></param>
    ''' <param name="p1"></param>
    ''' <param name="p2"></param>
    ''' <param name="atStart"></param>
    ''' <param name="rounded"></param>
    ''' <param name="cap"></param>
    ''' <returns></returns>
    Public Shared Function GetLineJoinCap(p0 As PointF, p1 As PointF, p2 As PointF, atStart As Boolean, rounded As Boolean, ByRef cap As CustomLineCap) As Boolean
        ' Builds a cap, in units of the pen width, that fills the corner at p1 between segments
        ' p0-p1 and p1-p2. It returns False and leaves cap unchanged when the points are in line
        ' or the path nearly doubles back.
        Dim sweep As Single
        Dim startAngle As Single
        Dim a As Double, det As Double, dot As Double

        Dim v As PointF = New PointF(p0.X - p1.X, p0.Y - p1.Y) 'p0 -> p1
        Dim u As PointF = New PointF(p2.X - p1.X, p2.Y - p1.Y) 'p2 -> p1

        'calculate angle
        det = (v.X * u.Y - v.Y * u.X)
        dot = (v.X * u.X + v.Y * u.Y)

        'this is half of the angle, because this helps positioning the cap correctly
        a = Math.Atan2(det, dot) / 2
        'a must be -pi/2< a < pi/2
        Dim ds As Single = Math.Sign(a) 'direction/sign
        ' Atan2 gives the signed angle between v and u in (-pi, pi], so its half lies in (-pi/2,
        ' pi/2]. ds records the turning side and is mirrored for a start cap, which faces the
        ' other way along its segment.
        If atStart Then ds = ds * -1
        a = Math.Abs(a)

        'dont round line cap if the angle is too small
        If a < 0.1 OrElse Math.Abs(a - Math.PI / 2) < 1.0E-05 Then Return False

        ' A half-angle below 0.1 radians or equal to pi/2 has already returned False. For a right
        ' angle, a is pi/4, so sweep is 45 degrees, signed opposite to ds, and the arc starts at
        ' 180 degrees when ds is 1.
        sweep = CSng(90 - a * 180 / Math.PI)
        sweep = sweep * (-ds)
        startAngle = 0
        If ds = 1 Then startAngle = 180

        'calculate offset
        a = 0.5 / Math.Tan(a)

        'define custom line transform
        Dim pth As New Drawing2D.GraphicsPath
        ' a now holds 0.5 / tan(half-angle), for example 0.5 for a right angle. The rounded shape
        ' is a rectangle one unit wide reaching back to -a, closed by an arc of diameter one
        ' centred on the line end. The pointed shape is a triangle spanning -a to a.
        If (rounded) Then
            pth.AddLines({New PointF(ds / 2, -a), New PointF(-ds / 2, -a), New PointF(-ds / 2, 0)})
            pth.AddArc(New RectangleF(-0.5, -0.5, 1, 1), startAngle, sweep)
            pth.CloseFigure()
        Else
            pth.AddPolygon({New PointF(ds / 2, -a), New PointF(-ds / 2, -a), New PointF(-ds / 2, a)})
        End If

        'create custom line cap and assign polygon with the size "one"
        'the arc's center is at (0,0)

        cap = New CustomLineCap(pth, Nothing)
        ' BaseInset pulls the line's end back by the same offset so that the cap shape covers the
        ' corner.
        cap.BaseInset = CSng(a)
        cap.StrokeJoin = System.Drawing.Drawing2D.LineJoin.Miter
        cap.WidthScale = 1
        Return True
    End Function

    ''' <summary>
    ''' The gradient runs along the normal vt from one side of the pipe to the other. For width 10,
    ''' p0 (0,0) and p1 (20,0), the gradient points are (0,5) and (0,-5). Segments shorter than 1
    ''' return False and leave brush as passed in.
    ''' </summary>
    Public Shared Function GetPipeBrush(width As Single, centerColor As Color, edgeColor As Color, p0 As PointF, p1 As PointF, ByRef brush As Drawing2D.LinearGradientBrush) As Boolean
        Dim v As PointF = New PointF(p1.X - p0.X, p1.Y - p0.Y)
        Dim l As Single = CSng(Math.Sqrt(v.X ^ 2 + v.Y ^ 2))

        If l < 1 Then Return False
        Dim vn As New PointF(v.X / l, v.Y / l)
        Dim vt As New PointF(-vn.Y, vn.X)
        Dim pGrad0 As New PointF(p0.X + vt.X * width / 2, p0.Y + vt.Y * width / 2)
        Dim pGrad1 As New PointF(p0.X - vt.X * width / 2, p0.Y - vt.Y * width / 2)
        brush = New Drawing2D.LinearGradientBrush(pGrad0, pGrad1, edgeColor, centerColor)
        'set interpolation
        brush.SetSigmaBellShape(0.5, 0.8)
        Return True
    End Function

    ''' <summary>
    ''' The corners of r as a closed path of five points, numbered as in DrawPipe: bottom right,
    ''' top right, top left, bottom left, and bottom right again.
    ''' </summary>
    Public Shared Function GetRectangleEdges(r As RectangleF) As PointF()
        Return {New PointF(r.Right, r.Bottom), New PointF(r.Right, r.Top), New PointF(r.Left, r.Top),
                New PointF(r.Left, r.Bottom), New PointF(r.Right, r.Bottom)}
    End Function

    ''' <summary>
    ''' An Alignment value not listed falls out of the Select, and the function returns the default
    ''' PointF, (0, 0).
    ''' </summary>
    Public Shared Function GetRectanglePoint(r As RectangleF, edgeLocation As Alignment) As PointF
        Select Case edgeLocation
            Case Alignment.BottomCenter
                Return New PointF(r.Left + r.Width / 2, r.Bottom)
            Case Alignment.BottomLeft
                Return New PointF(r.Left, r.Bottom)
            Case Alignment.BottomRight
                Return New PointF(r.Right, r.Bottom)
            Case Alignment.CenterCenter
                Return New PointF(r.Left + r.Width / 2, r.Top + r.Height / 2)
            Case Alignment.CenterLeft
                Return New PointF(r.Left, r.Top + r.Height / 2)
            Case Alignment.CenterRight
                Return New PointF(r.Right, r.Top + r.Height / 2)
            Case Alignment.TopCenter
                Return New PointF(r.Left + r.Width / 2, r.Top)
            Case Alignment.TopLeft
                Return New PointF(r.Left, r.Top)
            Case Alignment.TopRight
                Return New PointF(r.Right, r.Top)
        End Select
    End Function

    ''' <summary>
    ''' Traces the outline counter-clockwise on screen from the top-left corner. r is a square of
    ''' side 2 * radius moved to each corner for its -90 degree arc, with a side line between arcs.
    ''' A radius over half the shorter side makes the corners overlap. The figure is left open but
    ''' ends where it began.
    ''' </summary>
    Public Shared Function GetRoundedRectanglePath(rect As RectangleF, radius As Single) As Drawing2D.GraphicsPath
        Dim path As New Drawing2D.GraphicsPath
        Dim p1 As PointF
        Dim p2 As PointF
        Dim r As New RectangleF(rect.Location, New SizeF(2 * radius, 2 * radius))

        path.AddArc(r, 270, -90)
        p1.X = rect.X
        p1.Y = rect.Y + radius
        p2.X = rect.X
        p2.Y = rect.Bottom - radius
        path.AddLine(p1, p2)
        r.Y = rect.Bottom - 2 * radius
        path.AddArc(r, 180, -90)
        p1.X = rect.X + radius
        p1.Y = rect.Bottom
        p2.X = rect.Right - radius
        p2.Y = rect.Bottom
        path.AddLine(p1, p2)
        r.X = rect.Right - 2 * radius
        path.AddArc(r, 90, -90)
        p1.X = rect.Right
        p1.Y = rect.Bottom - radius
        p2.X = rect.Right
        p2.Y = rect.Y + radius
        path.AddLine(p1, p2)
        r.Y = rect.Top
        path.AddArc(r, 0, -90)
        p1.X = rect.Right - radius
        p1.Y = rect.Y
        p2.X = rect.X + radius
        p2.Y = rect.Y
        path.AddLine(p1, p2)

        Return path

    End Function

    ''' <summary>
    ''' Scales m about basePoint: the scale is applied first, then the appended translation shifts
    ''' by (1 - scale) times basePoint. For an identity m, base (10, 10) and scale 2 send the base
    ''' to (20, 20) and back to (10, 10).
    ''' </summary>
    Public Shared Sub ScaleAt(m As System.Drawing.Drawing2D.Matrix, basePoint As PointF, scaleX As Single, scaleY As Single)

        m.Scale(scaleX, scaleY)
        m.Translate(basePoint.X - scaleX * basePoint.X, basePoint.Y - scaleY * basePoint.Y, Drawing2D.MatrixOrder.Append)

    End Sub

    ''' <summary>
    ''' Both overloads replace the whole Blend with GetBlend's curve, so its argument limits apply
    ''' and an ArgumentException is thrown if they are broken.
    ''' </summary>
    Public Shared Sub SetInterpolation(ByRef b As Drawing2D.LinearGradientBrush, pointCount As Integer, power As Single, flatZone As Single)
        b.Blend = GetBlend(pointCount, power, flatZone)
    End Sub

    Public Shared Sub SetInterpolation(ByRef b As Drawing2D.PathGradientBrush, pointCount As Integer, power As Single, flatZone As Single)
        b.Blend = GetBlend(pointCount, power, flatZone)
    End Sub


End Class
