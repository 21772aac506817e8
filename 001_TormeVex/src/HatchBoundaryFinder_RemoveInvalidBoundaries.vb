' Prunes the graph until nothing changes. Boundaries with fewer than two points and points met by
' fewer than two boundaries are removed, and removing either can expose more of the other.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Shared Sub RemoveInvalidBoundaries(ByVal hbf As HatchBoundaryFinder)

        Dim b0 As BoundarySegment

        Dim ndx As Integer
        Dim p0 As Vector2d
        Dim redo As Boolean

        redo = True
        While redo

            redo = False

            '   1.   no boundaries without points and open boundaries
            ndx = 0
            While ndx < hbf.boundariesValid.Count

                b0 = hbf.boundariesValid(ndx)

                'remove boundary if it has no points or only one

                If Not hbf.pointsByBoundary.ContainsKey(b0) OrElse hbf.pointsByBoundary.Item(b0).Count < 2 Then

                    ' A circle with fewer than two points is kept aside as an island rather than
                    ' dropped.
                    If b0.SegmentType = BoundarySegment.TypeEnum.Circle Then
                        hbf.circleIslands.Add(b0)
                    End If

                    If hbf.pointsByBoundary.ContainsKey(b0) Then

                        For Each p0 In hbf.pointsByBoundary(b0)
                            hbf.boundariesByPoint(p0).Remove(b0)
                        Next

                        hbf.pointsByBoundary.Remove(b0)

                    End If

                    hbf.boundariesValid.RemoveAt(ndx)
                    redo = True

                Else
                    ndx += 1
                End If

            End While

            '   2.   no points without boundaries
            ndx = 0

            While ndx < hbf.points.Count
                p0 = hbf.points(ndx)

                ' A point on a single boundary is a dead end. Removing it from that boundary's
                ' list may leave the boundary with too few points, which the next pass catches.
                If hbf.boundariesByPoint(p0).Count < 2 Then
                    'remove impossible point

                    For Each b0 In hbf.boundariesByPoint(p0)
                        hbf.pointsByBoundary(b0).Remove(p0)
                    Next

                    hbf.boundariesByPoint.Remove(p0)
                    hbf.points.RemoveAt(ndx)
                    redo = True
                Else
                    ndx += 1
                End If

            End While

            ' Passes repeat while the last one removed anything.
            If CheckIfCanceled(hbf) Then Exit Sub

        End While

    End Sub

End Class
