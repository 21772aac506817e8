' Draws termination symbols for rebar ends: a plain bar, a round dot, a flat head of two heights,
' or a 90, 135 or 180 degree hook. DrawItem is an owner-draw combo box handler that paints the
' selection background and focus rectangle, then draws the item's symbol at the end chosen by
' atStart. GetKeyWordCollection instead renders the icons into 100 x 36 bitmaps through GetIcon
' and pairs them with captions and enum values. Both paths share Draw, which works out the bar,
' mark and hook geometry inside the given bounds.
Imports System.Drawing.Drawing2D

Imports MainClassLibrary

Public Class RebarTerminationDrawItemHandler ' def `eRebar.TerminationTypeEnum` combobox drawing

    Private atStart As Boolean
    ''' <summary>
    ''' pad insets the bar from both sides of the bounds, and thk is the stroke width of every pen
    ''' used here.
    ''' </summary>
    Private Const pad As Integer = 16
    Private Const thk As Single = 3
    Private itemPen As New Pen(Brushes.Black, thk)

    Sub New(ByVal atStart As Boolean)
     
    Me.atStart = atStart

    End Sub

    ' handles comboboxes of one-line rebars
    Public Sub DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
        If (e.State And DrawItemState.Selected) <> 0 Then ' if selected, draw background in light color
            Using backBrush As New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 20, -1))
                e.Graphics.FillRectangle(backBrush, e.Bounds)
            End Using
        Else: e.DrawBackground() ' else draw background in standard color, defined by current theme
        End If
        If (e.State And DrawItemState.Focus) <> 0 Then e.DrawFocusRectangle() ' draw focus rectangle
        ' Index -1 means there is no item, so only the background is painted. Otherwise the index
        ' is converted straight to TerminationTypeEnum, so each list position must equal the
        ' enum's numeric value.
        If e.Index = -1 Then Exit Sub
        ' now we draw the bitmap of the item
        Draw(e.Graphics, itemPen, e.Index, atStart, e.Bounds)
    End Sub

    Private Shared Function GetIcon(
        ByVal t As eRebar.TerminationTypeEnum,
        ByVal imageSize As Size,
        ByVal drawPen As Pen) As Bitmap
        Dim bmp As New Bitmap(imageSize.Width, imageSize.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            ' Icons are always drawn as far-end terminations (atStart False), so the mark sits at
            ' the right end.
            Draw(g, drawPen, t, False, New Rectangle(Nothing, imageSize))
        End Using
        Return bmp
    End Function

    ' draws the required icon
    Private Shared Sub Draw(ByVal g As Graphics, ByVal drawPen As Pen, ByVal t As eRebar.TerminationTypeEnum, ByVal atStart As Boolean, ByVal bounds As Rectangle)
        ' dim sets the hook radius and the head size, and segL is the length of the hook leg.
        Dim [dim] As Single = 6
        Dim segL As Single = 3 * [dim]
        Dim start, [end] As PointF
        Dim b As Single, arcCenter, lineCenter As PointF, arcRect As RectangleF, strtAng As Single, sweepAng As Single
        Select Case t
            Case eRebar.TerminationTypeEnum.None, eRebar.TerminationTypeEnum.Type1Head, eRebar.TerminationTypeEnum.Type2Head, eRebar.TerminationTypeEnum.Round
                ' The bar spans the vertical middle of the bounds between the pads, and start is
                ' swapped to the right end for the far end, so the mark is always drawn at start.
                ' In a 100 x 36 icon, start becomes (84, 18) and end becomes (16, 18).
                start = New PointF(bounds.Left + pad, bounds.Y + bounds.Height / 2)
                [end] = New PointF(bounds.Right - pad, start.Y)
                If atStart = False Then
                    Dim tmp As PointF = start
                    start = [end]
                    [end] = tmp
                End If
                Select Case t
                    Case eRebar.TerminationTypeEnum.Round
                        ' New Rectangle takes integers, so these Single values are rounded. In the
                        ' 100 x 36 icon, Round gives a 4 x 4 dot at (82, 16), Type1Head a 3 x 12
                        ' bar at (82, 12), and Type2Head a 3 x 18 bar at (82, 9).
                        arcRect = New Rectangle(start.X - 1.9500000000000002, [end].Y - 1.9500000000000002, 4, 4)
                    Case eRebar.TerminationTypeEnum.Type1Head
                        arcRect = New Rectangle(start.X - 1.5F, [end].Y - [dim], 3, 2 * [dim])
                    Case eRebar.TerminationTypeEnum.Type2Head
                        arcRect = New Rectangle(start.X - 1.5F, [end].Y - 1.5 * [dim], 3, 3 * [dim])
                End Select
            Case Else
                ' start is pulled in by dim so the arc stays inside the pad, and b (+1 or -1)
                ' mirrors the hook horizontally for the far end.
                If atStart Then
                    start = New PointF(bounds.Left + pad + [dim], bounds.Y + bounds.Height / 2)
                    [end] = New PointF(bounds.Right - pad, start.Y)
                    b = 1
                Else
                    start = New PointF(bounds.Right - pad - [dim], bounds.Y + bounds.Height / 2)
                    [end] = New PointF(bounds.Left + pad, start.Y)
                    b = -1
                End If
                Dim dirY As Single
                Select Case t
                    Case eRebar.TerminationTypeEnum.Hook090Left, eRebar.TerminationTypeEnum.Hook135Left, eRebar.TerminationTypeEnum.Hook180Left
                        dirY = -1
                        ' Left hooks move the bar down a quarter of the height and bend upward
                        ' (dirY -1), with the arc box above start; right hooks do the opposite.
                        start.Y += bounds.Height / 4
                        [end].Y += bounds.Height / 4
                        arcRect = New RectangleF(start.X - [dim], start.Y - 2 * [dim], 2 * [dim], 2 * [dim])
                    Case eRebar.TerminationTypeEnum.Hook090Right, eRebar.TerminationTypeEnum.Hook135Right, eRebar.TerminationTypeEnum.Hook180Right
                        dirY = 1
                        start.Y -= bounds.Height / 4
                        [end].Y -= bounds.Height / 4
                        arcRect = New RectangleF(start.X - [dim], start.Y, 2 * [dim], 2 * [dim])
                End Select
                Select Case t
                    Case eRebar.TerminationTypeEnum.Hook090Left, eRebar.TerminationTypeEnum.Hook090Right
                        ' lineCenter is where the arc ends and the leg begins, and arcCenter is
                        ' the leg's far end. For Hook090Right in the icon: start is (78, 9), the
                        ' arc box is (72, 9, 12, 12), angle -90 sweeping +90 ends at (84, 15), and
                        ' the leg runs down to (84, 33).
                        lineCenter = New PointF(start.X - b * [dim], start.Y + dirY * [dim])
                        arcCenter = New PointF(lineCenter.X, lineCenter.Y + dirY * segL)
                        strtAng = -dirY * 90
                        sweepAng = -dirY * 90 * b
                    Case eRebar.TerminationTypeEnum.Hook135Left, eRebar.TerminationTypeEnum.Hook135Right
                        ' 0.707 approximates cos 45 degrees, so the arc ends 135 degrees round
                        ' from start and the leg runs diagonally. In the same icon, the arc ends
                        ' near (82.2, 19.2).
                        lineCenter = New PointF(start.X - b * 0.707 * [dim], start.Y + dirY * 1.707 * [dim])
                        arcCenter = New PointF(lineCenter.X + b * 0.707 * segL, lineCenter.Y + dirY * 0.707 * segL)
                        strtAng = -dirY * 90
                        sweepAng = -dirY * 135 * b
                    Case eRebar.TerminationTypeEnum.Hook180Left, eRebar.TerminationTypeEnum.Hook180Right
                        ' The arc ends opposite start, 2 * dim away, and the leg runs back
                        ' alongside the bar; the icon example gives a leg from (78, 21) to (60,
                        ' 21).
                        lineCenter = New PointF(start.X, start.Y + dirY * 2 * [dim])
                        arcCenter = New PointF(lineCenter.X + b * segL, lineCenter.Y)
                        strtAng = -dirY * 90
                        sweepAng = -dirY * 180 * b
                End Select
        End Select
        g.SmoothingMode = SmoothingMode.AntiAlias
        Select Case t
            Case eRebar.TerminationTypeEnum.Hook090Left, eRebar.TerminationTypeEnum.Hook090Right, eRebar.TerminationTypeEnum.Hook135Left, eRebar.TerminationTypeEnum.Hook135Right,
                 eRebar.TerminationTypeEnum.Hook180Left, eRebar.TerminationTypeEnum.Hook180Right
                Using grPath As New GraphicsPath()
                    grPath.AddLine(start, [end])
                    ' Adding the bar, arc and leg to one path strokes the hook as a single figure.
                    grPath.AddArc(arcRect, strtAng, sweepAng)
                    grPath.AddLine(lineCenter, arcCenter)
                    g.DrawPath(drawPen, grPath)
                End Using
            Case eRebar.TerminationTypeEnum.Round
                g.DrawLine(drawPen, start, [end])
                g.FillEllipse(drawPen.Brush, arcRect)
            Case eRebar.TerminationTypeEnum.Type1Head, eRebar.TerminationTypeEnum.Type2Head
                g.DrawLine(drawPen, start, [end])
                g.FillRectangle(drawPen.Brush, arcRect)
            Case Else
                g.DrawLine(drawPen, start, [end])
        End Select
    End Sub

    Public Shared Function GetKeyWordCollection(ByVal color As System.Drawing.Color) As tGetKeyWord.KeyWordCollection
        Dim clc As New tGetKeyWord.KeyWordCollection
        Dim iconPen As New Pen(color, thk)
        clc.ImageSize = New Size(100, 36)
        clc.Add(New tGetKeyWord.KeyWordArgs("Nothing", eRebar.TerminationTypeEnum.None, GetIcon(eRebar.TerminationTypeEnum.None, clc.ImageSize, iconPen)))
        clc.Add(New tGetKeyWord.KeyWordArgs("Round", eRebar.TerminationTypeEnum.Round, GetIcon(eRebar.TerminationTypeEnum.Round, clc.ImageSize, iconPen)))
        clc.Add(New tGetKeyWord.KeyWordArgs("Hook 90", eRebar.TerminationTypeEnum.Hook090Right, GetIcon(eRebar.TerminationTypeEnum.Hook090Right, clc.ImageSize, iconPen)))
        clc.Add(New tGetKeyWord.KeyWordArgs("Hook 135", eRebar.TerminationTypeEnum.Hook135Right, GetIcon(eRebar.TerminationTypeEnum.Hook135Right, clc.ImageSize, iconPen)))
        clc.Add(New tGetKeyWord.KeyWordArgs("Hook 180", eRebar.TerminationTypeEnum.Hook180Right, GetIcon(eRebar.TerminationTypeEnum.Hook180Right, clc.ImageSize, iconPen)))
        clc.Add(New tGetKeyWord.KeyWordArgs("Type 1 Head", eRebar.TerminationTypeEnum.Type1Head, GetIcon(eRebar.TerminationTypeEnum.Type1Head, clc.ImageSize, iconPen)))
        clc.Add(New tGetKeyWord.KeyWordArgs("Type 2 Head", eRebar.TerminationTypeEnum.Type2Head, GetIcon(eRebar.TerminationTypeEnum.Type2Head, clc.ImageSize, iconPen)))
        ' The pen can be disposed here because every icon is already rendered into its own bitmap.
        iconPen.Dispose()
        Return clc
    End Function
End Class
