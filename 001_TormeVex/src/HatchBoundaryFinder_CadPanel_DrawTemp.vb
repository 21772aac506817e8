' Draws the search's current candidate shape and current chain over the CAD panel, but only while
' showWork is on.
Imports System.Math

Partial Public Class HatchBoundaryFinder

    Private Sub CadPanel_DrawTemp(ByVal sender As Object, ByVal e As System.EventArgs, ByVal g As System.Drawing.Graphics)

        If Not showWork Then
            Exit Sub
        End If

        Dim ia As New DrawArgs(eLst, g, cadPanel, cadPanel, DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp,
                               cadPanel.DisplayAlternateColors, cadPanel.BackColor)

        If cShp IsNot Nothing Then
            eEntity.Draw(cShp, ia)
        End If

        If cStub IsNot Nothing Then

            Dim tp As Pen = Layer.GetPen(cadPanel.CurrentLayer, Layer.PenTypeEnum.SelectedTemp, ia)
            For Each sgmt As Segment In cStub
                If sgmt.bdy.SegmentType = BoundarySegment.TypeEnum.Arc Then
                    Dim center As PointF = ia.TransformPCS.ToPCS(sgmt.center)
                    Dim radius As Single = ia.TransformPCS.ToPCS(sgmt.radius)
                    ' Converted to degrees and negated because Graphics.DrawArc measures angles
                    ' clockwise on screen; e.g. a start angle of π/2 becomes −90°.
                    Dim sa As Single = -sgmt.startAngle * 180.0 / PI
                    Dim sw As Single = -sgmt.sweepAngle * 180.0 / PI
                    ' The rectangle is the circle's bounding square in panel coordinates, center ±
                    ' radius.
                    g.DrawArc(tp, center.X - radius, center.Y - radius,
                              2 * radius, 2 * radius, sa, sw)
                Else
                    g.DrawLine(tp, ia.TransformPCS.ToPCS(sgmt.point0),
                               ia.TransformPCS.ToPCS(sgmt.point1))
                End If
            Next

        End If

    End Sub

End Class
