' Replaces each circle in boundariesValid with arcs joining its intersection points in order of
' angle, so a circle crossed at n points becomes n arcs, each running to the next point. The new
' arcs take the circle's place in the list and in both point maps.
Imports System.Math
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Shared Sub ProcessCircles(ByVal hbf As HatchBoundaryFinder)

        Dim angles As New List(Of Double)

        Dim b0 As BoundarySegment
        Dim b1 As BoundarySegment

        Dim ndx As Integer = 0

        Dim dC As Double
        Dim dA As Double

        Dim pnt As Vector2d
        While ndx < hbf.boundariesValid.Count

            b0 = hbf.boundariesValid(ndx)

            If b0.SegmentType = BoundarySegment.TypeEnum.Circle Then

                ' Read before the circle's entry is removed, so every circle reaching here must
                ' have an entry; the list itself stays usable afterwards.
                Dim plst As List(Of Vector2d) = hbf.pointsByBoundary(b0)

                hbf.boundariesValid.RemoveAt(ndx)

                If hbf.pointsByBoundary.ContainsKey(b0) Then
                    For Each pt As Vector2d In hbf.pointsByBoundary(b0)
                        hbf.boundariesByPoint(pt).Remove(b0)
                    Next
                    hbf.pointsByBoundary.Remove(b0)
                End If

                angles.Clear()
                For ndx2 As Integer = 0 To plst.Count - 1
                    angles.Add(Vector2d.Angle(plst(ndx2) - b0.Point0))
                Next

                ' Sorts the angles; the loop below reads angles and plst at the same index.
                angles.SortStacked(plst)

                For ndx2 As Integer = 0 To angles.Count - 1
                    dA = angles(ndx2)
                    ' The last arc wraps past 2π to the first point. Example: angles 0.5 and 3.0
                    ' give an arc starting at 0.5 with sweep 2.5 and one starting at 3.0 with
                    ' sweep 0.5 + 2π − 3.0 ≈ 3.78.
                    If ndx2 = angles.Count - 1 Then
                        dC = angles(0) + 2 * PI - angles(ndx2)
                    Else
                        dC = angles(ndx2 + 1) - angles(ndx2)
                    End If

                    b1 = BoundarySegment.NewArcSegment(b0.Entity, b0.Point0, b0.Radius, angles(ndx2), dC, OnSegmentOptionEnum.IncludingEnds)

                    Dim plst2 As New List(Of Vector2d)
                    hbf.pointsByBoundary.Add(b1, plst2)

                    pnt = plst(ndx2)
                    plst2.Add(pnt)
                    hbf.boundariesByPoint(pnt).Add(b1)

                    If ndx2 = angles.Count - 1 Then
                        pnt = plst(0)
                    Else
                        pnt = plst(ndx2 + 1)
                    End If
                    plst2.Add(pnt)
                    hbf.boundariesByPoint(pnt).Add(b1)

                    ' Inserting at ndx and then advancing keeps the arcs in the circle's slot and
                    ' steps the outer loop past them.
                    hbf.boundariesValid.Insert(ndx, b1)
                    ndx += 1
                Next

            Else
                ndx += 1
            End If

            If CheckIfCanceled(hbf) Then Exit Sub

        End While

    End Sub

End Class
