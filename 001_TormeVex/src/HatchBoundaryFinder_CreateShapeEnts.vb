' Drops duplicate closed chains, converts each remaining chain into a shape entity, and adds a
' circle entity for each isolated circle, collecting all of them in shapeEnts.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Shared Sub CreateShapeEnts(ByVal hbf As HatchBoundaryFinder)

        Dim s2 As String = ""
        Dim arcMidPoints As New Vector2d.ArcPositionComparer
        Dim nuPointList As New List(Of Vector2d)()

        Dim ndx0 As Integer = 0

        ' Two chains count as the same loop when they have the same number of segments and every
        ' start point of one appears in the other. For example, A→B→C→A and B→C→A→B both have 3
        ' segments and points {A,B,C}. A duplicate is removed at ndx1 without advancing ndx1.
        While ndx0 < hbf.stubsClosed.Count - 1

            Dim stb0 As Stub = hbf.stubsClosed(ndx0)

            Dim ndx1 As Integer = ndx0 + 1
            While ndx1 < hbf.stubsClosed.Count

                Dim stb1 As Stub = hbf.stubsClosed(ndx1)
                Dim same As Boolean = (stb0.Count = stb1.Count)

                If same Then
                    For Each v As Vector2d In stb1.points
                        If Not stb0.points.Contains(v) Then
                            same = False
                            Exit For
                        End If
                    Next
                End If

                If same Then
                    hbf.stubsClosed.RemoveAt(ndx1)
                Else
                    ndx1 += 1
                End If

            End While

            ndx0 += 1
            If CheckIfCanceled(hbf) Then Exit Sub

        End While

        For Each stb As Stub In hbf.stubsClosed

            ' The list is shared across chains and must be emptied for each one.
            nuPointList.Clear()

            Dim shp As New eShape(hbf.eLst)
            shp.Open()

            ' Vertices and arc midpoints are built as in CreateShapeEnt, but no containment test
            ' is made, so every chain that closes is kept.
            For ndx0 = 0 To stb.Count - 1

                Dim sgmt As Segment = stb(ndx0)

                Dim nupoint As Vector2d = sgmt.point0.Clone
                shp.AddPoint(nupoint)

                If sgmt.bdy.SegmentType = BoundarySegment.TypeEnum.Arc Then

                    Dim nupoint2 As Vector2d

                    If ndx0 = stb.Count - 1 Then
                        nupoint2 = stb(0).point0
                    Else
                        nupoint2 = stb(ndx0 + 1).point0
                    End If

                    Dim bdy As BoundarySegment = sgmt.bdy
                    arcMidPoints.SetProperties(bdy.Point0, bdy.Radius, bdy.StartAngle, bdy.SweepAngle)

                    Dim ang As Double = Vector2d.Angle(nupoint - bdy.Point0, nupoint2 - bdy.Point0, (bdy.SweepAngle > 0) = (arcMidPoints.Compare(nupoint2, nupoint) > 0))
                    Dim pt2 As Vector2d = Vector2d.GetRotated(nupoint, bdy.Point0, ang / 2)
                    shp.AddPoint(pt2)
                    nuPointList.Add(pt2)

                ElseIf sgmt.bdy.SegmentType = BoundarySegment.TypeEnum.Line Then
                    'continue

                Else
                    Throw New Exception("Unexpected boundary type '" & sgmt.bdy.SegmentType.ToString & "'.")
                End If

            Next

            For Each pt As Vector2d In nuPointList
                If Not shp.EntityClass.SetArcSegment(shp, pt, "") Then Throw New Exception("Could not set arc segment.")
            Next

            ' A chain whose shape fails to close is skipped without error.
            If shp.Close(s2) Then hbf.shapeEnts.Add(shp)

            If CheckIfCanceled(hbf) Then Exit Sub

        Next

        ' Circles with fewer than two intersection points, set aside by RemoveInvalidBoundaries,
        ' become whole circles.
        For Each island As BoundarySegment In hbf.circleIslands
            Dim ec As New eCircle(hbf.eLst)
            ec.Open()
            ec.Radius = island.Radius
            Vector2d.Assign(island.Point0, ec.Center)
            If ec.Close(s2) Then hbf.shapeEnts.Add(ec)
        Next

    End Sub

End Class
