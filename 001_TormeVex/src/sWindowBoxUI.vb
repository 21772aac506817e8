' Adds on-panel drawing to a window selector. The box is converted to panel coordinates and
' stroked with a copy of the cursor tracking pen, dashed for crossing selection and solid at
' double width otherwise.
Imports System.Drawing.Drawing2D
Imports MainClassLibrary
Public Class sWindowBoxUI
    Inherits sWindowBox

    Private lCadPanel As CadPanel

    Friend Sub Draw(ByVal g As Graphics)
        ' transforms selector data to PCS and draws this:

        Dim drawPen As Pen = CType(lCadPanel.CursorCP.TrackingPen.Clone, Pen)
        Dim rotationAngle As Single
        Dim center As PointF
        Dim state As GraphicsState
        Dim rotation As Drawing2D.Matrix
        Dim bounds As RectangleF

        If Crossing Then
            drawPen.DashStyle = DashStyle.Dash
        Else
            drawPen.DashStyle = DashStyle.Solid
            drawPen.Width *= 2
        End If

        ' if a line:
        If (Height = 0 OrElse Width = 0) Then
            ' A zero width or height leaves no rectangle to rotate, so the box is drawn as the
            ' segment from Location to the top-right corner.
            g.DrawLine(drawPen, lCadPanel.ToPCS(Location), lCadPanel.ToPCS(GetTopRight))
            drawPen.Dispose()
            Return
        End If

        ' else draw box:
        lCadPanel.ToPCS(Me, bounds, center, rotationAngle)
        ' ToPCS returns the unrotated bounds plus a centre and an angle. The graphics transform is
        ' set to that rotation only for this rectangle, and the saved state is restored afterwards
        ' so later drawing on g is unaffected.
        state = g.Save()

        rotation = New Drawing2D.Matrix
        rotation.RotateAt(rotationAngle, center)
        g.Transform = rotation
        g.DrawRectangle(drawPen, bounds.X, bounds.Y, bounds.Width, bounds.Height)

        g.Restore(state)
        rotation.Dispose()
        drawPen.Dispose()

    End Sub

    Public Sub New(ByVal cp As CadPanel, ByVal corner0 As Vector2d, ByVal corner1 As Vector2d)
        MyBase.New(corner0, corner1)
        lCadPanel = cp
    End Sub

End Class
