' Grows chains of segments outward from internalPoint until they close into loops, shrinking the
' search each time a loop encloses internalPoint. Each new chain is seeded with the nearest unused
' segment. At each chain end, the first other segment at that point extends the chain in place,
' and every further one starts a forked copy that is passed to AddStub. Consumed segments leave
' hbf.segments, so they seed nothing later. When a closed chain's shape contains internalPoint,
' RemovePointsOutsideOf discards all geometry and chains outside it.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Shared Sub CloseStubs(ByVal hbf As HatchBoundaryFinder)

        Dim shp As eShape = Nothing

        While hbf.segments.Count > 0

            Dim stb As New Stub(hbf)
            stb.Add(hbf.segments(0))
            hbf.segments.RemoveAt(0)

            hbf.AddStub(stb, True)

            While hbf.stubsOpen.Count > 0

                hbf.cStub = hbf.stubsOpen(0)
                hbf.stubsOpen.RemoveAt(0)

                While Not hbf.cStub.IsClosed

                    If Not hbf.cStub.TryClose Then

                        Dim sgLast As Segment = hbf.cStub.EndSeg

                        Dim segsAtLastPoint As List(Of Segment) = hbf.segmentsByPoint(sgLast.point1)

                        ' Snapshot taken before extending, so forks branch from the chain as it
                        ' was at this point.
                        Dim stbTemp As Stub = hbf.cStub.Clone

                        Dim ok As Boolean = True

                        For Each sg As Segment In segsAtLastPoint

                            If sg <> sgLast Then

                                If ok Then
                                    ok = False
                                    ' Orients the piece so its point0 meets the chain's end;
                                    ' GetReversed is used when the piece is stored the other way
                                    ' round.
                                    If sgLast.point1 Is sg.point0 Then
                                        hbf.cStub.Add(sg)
                                    Else
                                        hbf.cStub.Add(Segment.GetReversed(sg))
                                    End If
                                Else
                                    stb = stbTemp.Clone
                                    If sgLast.point1 Is sg.point0 Then
                                        stb.Add(sg)
                                    Else
                                        stb.Add(Segment.GetReversed(sg))
                                    End If
                                    hbf.AddStub(stb, True)
                                End If

                                ' Segment does not override Equals, so Contains and Remove match
                                ' by reference; sg is the original object shared with segments,
                                ' not a reversed copy.
                                If hbf.segments.Contains(sg) Then hbf.segments.Remove(sg)

                            End If

                        Next

                    End If


                    If CheckIfCanceled(hbf) Then
                        Exit Sub
                    End If

                    If hbf.showWork Then hbf.cadPanel.Refresh()

                End While

                ' Only a loop whose shape contains internalPoint narrows the search.
                If CreateShapeEnt(hbf, hbf.cStub, shp) Then

                    RemovePointsOutsideOf(hbf, shp)

                    If hbf.showWork Then
                        hbf.cadPanel.Refresh()
                    End If

                End If

            End While

        End While

    End Sub

End Class
