' Turns a closed chain into a shape entity and returns it through retShape only when the shape
' closes and contains internalPoint.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder


    Private Shared Function CreateShapeEnt(ByVal hbf As HatchBoundaryFinder, ByVal stb As Stub, ByRef retShape As eShape) As Boolean

        Dim s2 As String = ""
        Dim arcMidPoints As New Vector2d.ArcPositionComparer
        Dim nuPointList As New List(Of Vector2d)()

        Dim shp As New eShape(hbf.eLst)
        shp.Open()

        For ndx As Integer = 0 To stb.Count - 1

            Dim sgmt As Segment = stb(ndx)

            ' Each segment contributes its start point; because the chain is closed, the next
            ' segment's start, wrapping to the first, is this segment's end.
            Dim nupoint As Vector2d = sgmt.point0.Clone
            shp.AddPoint(nupoint)

            If sgmt.bdy.SegmentType = BoundarySegment.TypeEnum.Arc Then

                Dim nupoint2 As Vector2d

                If ndx = stb.Count - 1 Then
                    nupoint2 = stb(0).point0
                Else
                    nupoint2 = stb(ndx + 1).point0
                End If

                Dim bdy As BoundarySegment = sgmt.bdy
                arcMidPoints.SetProperties(bdy.Point0, bdy.Radius, bdy.StartAngle, bdy.SweepAngle)

                ' Half the signed angle from start to end along the boundary arc gives the arc's
                ' midpoint, which is added as an extra vertex. Example: center (0,0), start (1,0)
                ' and end (0,1) in the positive direction give π/2, so the midpoint is (0.7071,
                ' 0.7071).
                Dim ang As Double = Vector2d.Angle(nupoint - bdy.Point0, nupoint2 - bdy.Point0, (bdy.SweepAngle > 0) = (arcMidPoints.Compare(nupoint2, nupoint) > 0))

                Dim nupt As Vector2d = Vector2d.GetRotated(nupoint, bdy.Point0, ang / 2)
                shp.AddPoint(nupt)
                nuPointList.Add(nupt)

            ElseIf sgmt.bdy.SegmentType = BoundarySegment.TypeEnum.Line Then
                'continue

            Else
                Throw New Exception("Unexpected boundary type '" & sgmt.bdy.SegmentType.ToString & "'.")
            End If

        Next

        ' Every midpoint added above is passed to SetArcSegment; a False result throws.
        For Each pt As Vector2d In nuPointList
            If Not shp.EntityClass.SetArcSegment(shp, pt, "") Then Throw New Exception("Could not set arc segment.")
        Next

        ' A shape that fails to close yields False, and retShape is left unchanged.
        If Not shp.Close(s2) Then Return False

        If shp.Contains(hbf.internalPoint, False, hbf.fuzz) Then
            retShape = shp
            Return True
        End If

        Return False

    End Function

End Class
