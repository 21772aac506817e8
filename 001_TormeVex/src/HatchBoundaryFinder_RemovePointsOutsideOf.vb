' Discards every intersection point not inside shp, together with the segments touching it and any
' open or closed chain that uses it, so later growth stays within the loop just found.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Shared Sub RemovePointsOutsideOf(ByVal hbf As HatchBoundaryFinder, ByVal shp As eShape)

        Dim i As Integer = 0

        While i < hbf.points.Count

            Dim j As Integer

            Dim v As Vector2d = hbf.points(i)

            If shp.Contains(v, True, hbf.fuzz) Then

                i += 1

            Else

                hbf.points.RemoveAt(i)

                ' Each touching segment is also removed from the list at its other end and from
                ' the unused segments.
                For Each seg As Segment In hbf.segmentsByPoint(v)

                    If v Is seg.point0 Then

                        hbf.segmentsByPoint(seg.point1).Remove(seg)
                        If hbf.segments.Contains(seg) Then hbf.segments.Remove(seg)

                    Else

                        hbf.segmentsByPoint(seg.point0).Remove(seg)
                        If hbf.segments.Contains(seg) Then hbf.segments.Remove(seg)

                    End If

                Next

                hbf.segmentsByPoint.Remove(v)

                Dim stb As Stub

                j = 0
                While j < hbf.stubsOpen.Count
                    stb = hbf.stubsOpen(j)
                    ' points holds only segment starts, so both ends of the end segment are
                    ' checked too, since the chain's final end point is not in points.
                    If Not stb.points.Contains(v) AndAlso v IsNot stb.EndSeg.point0 AndAlso v IsNot stb.EndSeg.point1 Then
                        j += 1
                    Else
                        hbf.stubsOpen.RemoveAt(j)
                    End If
                End While

                j = 0
                While j < hbf.stubsClosed.Count
                    stb = hbf.stubsClosed(j)
                    If Not stb.points.Contains(v) AndAlso v IsNot stb.EndSeg.point0 AndAlso v IsNot stb.EndSeg.point1 Then
                        j += 1
                    Else
                        hbf.stubsClosed.RemoveAt(j)
                    End If
                End While

            End If

        End While

    End Sub

End Class
