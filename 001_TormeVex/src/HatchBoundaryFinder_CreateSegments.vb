' Cuts each valid boundary into segments between consecutive intersection points, indexes every
' segment under both of its end points, and records its distance to internalPoint. The point lists
' must already be ordered along each boundary, since neighbours in a list become segment ends.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Shared Sub CreateSegments(ByVal hbf As HatchBoundaryFinder)

        For Each bdy As BoundarySegment In hbf.boundariesValid

            Dim plst As List(Of Vector2d) = hbf.pointsByBoundary(bdy)

            Dim seg As Segment

            ' A boundary with n points yields n−1 segments; e.g. 4 points give 3.
            For ptndx As Integer = 0 To plst.Count - 2
                seg = New Segment(hbf, bdy, plst(ptndx), plst(ptndx + 1))
                hbf.segments.Add(seg)

                Dim ptc As Vector2d = plst(ptndx)

                If Not hbf.segmentsByPoint.ContainsKey(ptc) Then
                    hbf.segmentsByPoint.Add(ptc, New List(Of Segment))
                End If

                hbf.segmentsByPoint(ptc).Add(seg)

                ptc = plst(ptndx + 1)

                If Not hbf.segmentsByPoint.ContainsKey(ptc) Then
                    hbf.segmentsByPoint.Add(ptc, New List(Of Segment))
                End If

                hbf.segmentsByPoint(ptc).Add(seg)

                Segment.SetDistance(seg, hbf)

            Next

        Next

        For Each lst As List(Of Segment) In hbf.segmentsByPoint.Values
            lst.SortStacked()
        Next

        ' Segment compares by dist, so the segment nearest internalPoint comes first, which is
        ' where CloseStubs seeds its chains.
        hbf.segments.SortStacked()

    End Sub

End Class
