Partial Class ContourGradientControl

    Partial Private Class ButtonPanel

        ''' <summary>
        ''' Draws the gradient across the upper half (equal bands when HardStep is set) and one color
        ''' button per color across the lower half, then shows the result.
        ''' </summary>
        Friend Sub PaintPanel()
            If Me.cg Is Nothing Then Return
            Dim r As Rectangle = Me.DisplayRectangle
            Dim n As Integer = Me.cg.Count
            Dim g As Graphics = Me.Graphics
            g.Clear(Me.BackColor)
            Dim strip As New RectangleF(r.X + 2, r.Y + 2, r.Width - 4, r.Height \ 2 - 3)
            Dim w As Single = strip.Width / n
            If Me.cg.HardStep Then
                For i As Integer = 0 To n - 1
                    Using b As New SolidBrush(Me.cg(i))
                        g.FillRectangle(b, strip.X + i * w, strip.Y, w, strip.Height)
                    End Using
                Next
            Else
                Me.cg.FillRectangleWithGradient(g, strip, True)
            End If
            ReDim Me.btnAreas(n - 1)
            For i As Integer = 0 To n - 1
                Me.btnAreas(i) = New RectangleF(strip.X + i * w + 2, strip.Bottom + 4, w - 4, r.Bottom - strip.Bottom - 6)
                Using b As New SolidBrush(Me.cg(i))
                    g.FillRectangle(b, Me.btnAreas(i))
                End Using
                g.DrawRectangle(Pens.Gray, Rectangle.Round(Me.btnAreas(i)))
            Next
            Me.Render()
        End Sub

        ''' <summary>
        ''' A click on a color button opens the color dialog; a color chosen with OK replaces it.
        ''' </summary>
        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If Me.btnAreas Is Nothing Then Return
            For i As Integer = 0 To Me.btnAreas.Length - 1
                If Not Me.btnAreas(i).Contains(e.X, e.Y) Then Continue For
                Using dlg As New ColorPickerDialog
                    dlg.Text = "Choose: color " & (i + 1).ToString()
                    dlg.ColorPickerControl.SelectedColor = Me.cg(i)
                    If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                    Me.cg(i) = dlg.ColorPickerControl.SelectedColor
                End Using
                Me.PaintPanel()
                Me.cgc.OnColorChanged(New ColorChangedEventArgs(i))
                Return
            Next
        End Sub

        ''' <summary>
        ''' The buttons exist once the panel is shown, before any mouse movement reads them.
        ''' </summary>
        Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
            MyBase.OnHandleCreated(e)
            Me.PaintPanel()
        End Sub

    End Class

End Class
