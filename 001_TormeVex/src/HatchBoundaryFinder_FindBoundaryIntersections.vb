' Builds the intersection graph. boundariesValid starts as a copy of boundariesIn, line segments
' lying wholly on another line are dropped, and every remaining pair is intersected. Each
' intersection inside viewLimit is snapped to an already known point within fuzz, so each location
' is one shared Vector2d object. That point is then recorded in both boundariesByPoint and
' pointsByBoundary.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Shared Sub FindBoundaryIntersections(ByVal hbf As HatchBoundaryFinder)

        hbf.boundariesValid.AddRange(hbf.boundariesIn)

        Dim pnts() As Vector2d = Nothing

        Dim bdy0 As BoundarySegment
        Dim bdy1 As BoundarySegment

        Dim lst As List(Of BoundarySegment)

        Dim ndx0 As Integer = 0

        While ndx0 < hbf.boundariesValid.Count

            bdy0 = hbf.boundariesValid(ndx0)

            Dim redo As Boolean = False

            If bdy0.SegmentType = BoundarySegment.TypeEnum.Line Then
                Dim ndx1 As Integer = ndx0 + 1
                While ndx1 < hbf.boundariesValid.Count
                    bdy1 = hbf.boundariesValid(ndx1)
                    If bdy1.SegmentType <> BoundarySegment.TypeEnum.Line Then
                        'continue
                    ElseIf Vector2d.OnSegment(bdy1.Point0, bdy0.Point0, bdy0.Point1, hbf.fuzz) AndAlso
                           Vector2d.OnSegment(bdy1.Point1, bdy0.Point0, bdy0.Point1, hbf.fuzz) Then
                        ' bdy1 lies within bdy0, e.g. (2,0)-(5,0) on (0,0)-(10,0): bdy1 is dropped
                        ' and the line now at ndx1 is tested without advancing. Identical lines
                        ' take this branch, keeping bdy0.
                        hbf.boundariesValid.RemoveAt(ndx1)
                        Continue While
                    ElseIf Vector2d.OnSegment(bdy0.Point0, bdy1.Point0, bdy1.Point1, hbf.fuzz) AndAlso
                           Vector2d.OnSegment(bdy0.Point1, bdy1.Point0, bdy1.Point1, hbf.fuzz) Then
                        ' bdy0 lies within bdy1: bdy0 is dropped and the outer pass reruns for the
                        ' line that moved into ndx0; if bdy0 was last, the outer loop ends.
                        hbf.boundariesValid.RemoveAt(ndx0)
                        If ndx0 < hbf.boundariesValid.Count Then redo = True
                        Exit While
                    End If
                    ndx1 += 1
                End While
            End If

            If Not redo Then

                ndx0 += 1

                If CheckIfCanceled(hbf) Then Exit Sub

            End If

        End While

        Dim pnt As Vector2d

        For ndx0 = 0 To hbf.boundariesValid.Count - 2

            bdy0 = hbf.boundariesValid(ndx0)

            For ndx1 As Integer = ndx0 + 1 To hbf.boundariesValid.Count - 1

                bdy1 = hbf.boundariesValid(ndx1)

                If BoundarySegment.Intersect(bdy0, bdy1, pnts, hbf.fuzz) Then

                    ' A boundary gets a point list once it meets any other boundary, even if every
                    ' point falls outside viewLimit, so a list may stay empty; boundaries that
                    ' meet nothing get no entry.
                    If Not hbf.pointsByBoundary.ContainsKey(bdy0) Then
                        hbf.pointsByBoundary.Add(bdy0, New List(Of Vector2d))
                    End If

                    If Not hbf.pointsByBoundary.ContainsKey(bdy1) Then
                        hbf.pointsByBoundary.Add(bdy1, New List(Of Vector2d))
                    End If

                    For Each pnt In pnts

                        If Box.Contains(hbf.viewLimit, pnt, True) Then

                            ' IsUnique writes the matching existing point back into pnt, so the
                            ' lists below receive the shared instance rather than the new copy.
                            If IsUnique(pnt, hbf.boundariesByPoint.Keys, pnt, hbf.fuzz) Then
                                lst = New List(Of BoundarySegment)
                                hbf.boundariesByPoint.Add(pnt, lst)
                                hbf.points.Add(pnt)
                            Else
                                lst = hbf.boundariesByPoint(pnt)
                            End If

                            If Not lst.Contains(bdy0) Then lst.Add(bdy0)
                            If Not lst.Contains(bdy1) Then lst.Add(bdy1)

                            ' Contains keeps one point from being recorded twice on a boundary,
                            ' e.g. where three boundaries cross at one spot.
                            If Not hbf.pointsByBoundary(bdy0).Contains(pnt) Then
                                hbf.pointsByBoundary(bdy0).Add(pnt)
                            End If

                            If Not hbf.pointsByBoundary(bdy1).Contains(pnt) Then
                                hbf.pointsByBoundary(bdy1).Add(pnt)
                            End If

                        End If

                    Next

                End If

            Next

            If CheckIfCanceled(hbf) Then Exit Sub

        Next

    End Sub

End Class
