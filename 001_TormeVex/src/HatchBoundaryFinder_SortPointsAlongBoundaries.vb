' Orders each valid boundary's intersection points along it: by position on the arc for arcs, and
' along the line from Point0 to Point1 for lines. CreateSegments then pairs neighbours. Boundaries
' of other types keep their order.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Shared Sub SortPointsAlongBoundaries(ByVal hbf As HatchBoundaryFinder)

        Dim arcCompare As New Vector2d.ArcPositionComparer
        Dim linearCompare As New Vector2d.LinearComparer

        Dim pntLst As List(Of Vector2d)

        For Each bdy As BoundarySegment In hbf.boundariesValid

            pntLst = hbf.pointsByBoundary(bdy)

            Select Case bdy.SegmentType

                Case BoundarySegment.TypeEnum.Arc
                    arcCompare.SetProperties(bdy.Point0, bdy.Radius, bdy.StartAngle, bdy.SweepAngle)
                    pntLst.SortStacked(arcCompare)

                Case BoundarySegment.TypeEnum.Line
                    linearCompare.Reset(bdy.Point0, bdy.Point1)
                    pntLst.SortStacked(linearCompare)

            End Select

            If CheckIfCanceled(hbf) Then Exit Sub

        Next

    End Sub

End Class
