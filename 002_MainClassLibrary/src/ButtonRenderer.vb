''' <summary>
''' Paints a button background for one of three states in the shape held by shape, using the color
''' set that matches the state.
''' </summary>
Public Class ButtonRenderer

    Public Enum StateEnum
        Normal
        Hot
        Pressed
    End Enum

    Private colorsHot As GraphicalStyleColorSet
    Private colorsPressed As GraphicalStyleColorSet
    Private colorsNormal As GraphicalStyleColorSet

    Public Enum ShapeTypeEnum
        RoundedRectangle
        SharpRectangle
        Elliptical
    End Enum

    ''' <summary>
    ''' An unset enum field holds its first member, so RoundedRectangle is the default shape.
    ''' </summary>
    Private shape As ShapeTypeEnum


    ''' <summary>
    ''' The 2-pixel inset applies on every side, e.g. a 40x20 rectangle at (0,0) becomes 36x16 at
    ''' (2,2).
    ''' </summary>
    Public Sub DrawBackground(g As Graphics, r As Rectangle, state As StateEnum)

        'there is a padding all around
        r = Rectangle.Inflate(r, -2, -2)

        Dim col As GraphicalStyleColorSet

        Select Case state
            Case StateEnum.Hot
                col = colorsHot
            Case StateEnum.Pressed
                col = colorsPressed
            Case StateEnum.Normal
                col = colorsNormal
        End Select

        Select Case shape

            Case ShapeTypeEnum.SharpRectangle, ShapeTypeEnum.RoundedRectangle

                'two colors are used
                'first color is the 'fill' color used to fill out the shape, the secondary color is used as the 'border' color
                'both colors will be a gradient from top to bottom to provide a dynamic looking rendition of the shape

                'Setup a gradient blend from top to bottom
                Dim b As New System.Drawing.Drawing2D.Blend(3)

                'standart top/bottom gradient
                Dim pGradTopLeft As Point = New Point(r.Left, r.Bottom)
                ' The gradient runs from r.Bottom to r.Top, so the 0 colors sit at the bottom and
                ' the 1 colors at the top.
                Dim pGradBottomRight As Point = New Point(r.Left, r.Top)

                'define the interpolation blend
                b.Factors = {0 / 2, 1 / 2, 2 / 2}
                ' Factors equal positions, which gives a plain linear ramp; change both arrays
                ' together to reshape it.
                b.Positions = {0 / 2, 1 / 2, 2 / 2}

                'Use the generated blend to draw a gradient rectangle/rounded rectangle inside the border
                Dim gBGBrush As New Drawing2D.LinearGradientBrush(pGradTopLeft, pGradBottomRight, col.fillColor0, col.fillColor1)
                gBGBrush.Blend = b

                'get rounded rectangle path
                Dim pth As Drawing2D.GraphicsPath = Nothing
                If shape = ShapeTypeEnum.RoundedRectangle Then
                    ' The corner radius is 15% of the shorter side, e.g. 36x16 gives 2.4.
                    pth = GraphicalStyles.GetRoundedRectanglePath(r, CSng(Math.Min(r.Width, r.Height) * 0.15))
                    g.FillPath(gBGBrush, pth)
                Else
                    g.FillRectangle(gBGBrush, r)
                End If

                'do the same for the border pen (use same blend)
                Dim grad As New Drawing2D.LinearGradientBrush(pGradTopLeft, pGradBottomRight, col.penColor0, col.penColor1)
                grad.Blend = b
                Dim pen As New Pen(grad)
                'smaller rect so anti aliasing looks better
                Dim r2 As Rectangle = Rectangle.Inflate(r, -1, -1)
                'draw it
                If shape = ShapeTypeEnum.RoundedRectangle Then
                    ' The inner border uses 10% of the shorter side of r2, so its corners are
                    ' tighter than the fill's.
                    Dim pth2 As Drawing2D.GraphicsPath = GraphicalStyles.GetRoundedRectanglePath(r2, CSng(Math.Min(r2.Width, r2.Height) * 0.1))
                    g.DrawPath(pen, pth2)
                    pth2.Dispose()
                Else
                    g.DrawRectangle(pen, r2)
                End If


                'draw outer border
                pen.Color = col.edgeColor
                ' Setting Color made the pen solid, so the outer edge is one flat color drawn on
                ' the fill outline pth, not on r2.
                If shape = ShapeTypeEnum.RoundedRectangle Then
                    g.DrawPath(pen, pth)
                Else
                    g.DrawRectangle(pen, r)
                End If
                pen.Dispose()
                grad.Dispose()
                gBGBrush.Dispose()
                If pth IsNot Nothing Then pth.Dispose()


            Case ShapeTypeEnum.Elliptical

                Dim pth As New Drawing2D.GraphicsPath
                Dim centerPoint As New PointF(r.X + r.Width / 2, r.Y + r.Height / 2)
                pth.AddEllipse(r)

                Dim gBGBrush As New Drawing2D.PathGradientBrush(pth)
                gBGBrush.CenterColor = col.fillColor1
                gBGBrush.SurroundColors = {col.fillColor0}
                gBGBrush.CenterPoint = centerPoint
                ' Focus 1 at scale 1 keeps the center color at the center point with a bell-shaped
                ' falloff to the rim.
                gBGBrush.SetSigmaBellShape(1, 1)

                g.FillEllipse(gBGBrush, r)


                'draw the border in the same way
                gBGBrush.CenterColor = col.penColor1
                gBGBrush.SurroundColors = {col.penColor0}
                ' The brush has already filled the ellipse, so its colors can be switched to the
                ' pen pair before the border pen is built from it.
                Dim pen As New Pen(gBGBrush)
                Dim r2 As Rectangle = Rectangle.Inflate(r, -1, -1)

                g.DrawEllipse(pen, r2)
                'the outer frame color (to blend the shape into the background)
                pen.Color = col.edgeColor
                ' The edge ring is drawn on r itself, one pixel outside the gradient border on r2.
                g.DrawEllipse(pen, r)
                pen.Dispose()
                gBGBrush.Dispose()
                pth.Dispose()


        End Select

    End Sub


End Class
