Partial Class ColorBar

    ''' <summary>
    ''' Shows the gradient bitmap on the bar with a pair of arrows, one on each side, pointing at the
    ''' selected index. Nothing is marked when there is no selection (-1).
    ''' </summary>
    Protected Sub PaintPanel()
        If Me.lBitmap Is Nothing Then Return
        Dim g As Graphics = Me.Panel1.Graphics
        g.Clear(Me.Panel1.BackColor)
        g.DrawImageUnscaled(Me.lBitmap, 0, 0)
        If Me.lSelectedIndex >= 0 AndAlso Me.lMaxIndex > 0 Then
            Const s As Single = 5
            Dim arrows()() As PointF
            If Me.lOrientHorizontal Then
                Dim x As Single = CSng(Me.lSelectedIndex / Me.lMaxIndex * (Me.lBitmap.Width - 1))
                Dim h As Single = Me.lBitmap.Height - 1
                arrows = {New PointF() {New PointF(x - s, 0), New PointF(x + s, 0), New PointF(x, s)},
                          New PointF() {New PointF(x - s, h), New PointF(x + s, h), New PointF(x, h - s)}}
            Else
                ' The maximum is at the top, as in CalculateIndexFromMousePosition.
                Dim y As Single = CSng((1 - Me.lSelectedIndex / Me.lMaxIndex) * (Me.lBitmap.Height - 1))
                Dim w As Single = Me.lBitmap.Width - 1
                arrows = {New PointF() {New PointF(0, y - s), New PointF(0, y + s), New PointF(s, y)},
                          New PointF() {New PointF(w, y - s), New PointF(w, y + s), New PointF(w - s, y)}}
            End If
            For Each arrow As PointF() In arrows
                g.FillPolygon(Brushes.Black, arrow)
                g.DrawPolygon(Pens.White, arrow)
            Next
        End If
        Me.Panel1.Render()
    End Sub

End Class
