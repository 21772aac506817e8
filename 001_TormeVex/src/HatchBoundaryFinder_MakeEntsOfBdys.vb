' Adds copies of the valid boundaries to the entity list as arcs, circles and lines for inspecting
' the search. Each copy is shifted 10 units along x so it does not overlay the source geometry.
Imports System.Math
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Sub MakeEntsOfBdys()

        Dim entLst As New List(Of eEntity)

        For Each b As BoundarySegment In Me.boundariesValid

            Select Case b.SegmentType

                Case BoundarySegment.TypeEnum.Arc

                    Dim ea As New eArc(eLst)
                    ea.Open()

                    ' The arc starts at the boundary's start angle on the circle; the grip is
                    ' turned by half the sweep and the end by the full sweep. E.g. center (0,0),
                    ' radius 2, start 0 and sweep π give (2,0), (0,2) and (−2,0).
                    Vector2d.Assign(b.Point0 + New Vector2d(Cos(b.StartAngle), Sin(b.StartAngle)) * b.Radius, ea.Point0)
                    Vector2d.Assign(Vector2d.GetRotated(ea.Point0, b.Point0, b.SweepAngle / 2), ea.Grip)
                    Vector2d.Assign(Vector2d.GetRotated(ea.Point0, b.Point0, b.SweepAngle), ea.Point1)
                    ea.Close("")

                    entLst.Add(ea)

                Case BoundarySegment.TypeEnum.Circle

                    Dim ec As New eCircle(eLst)
                    ec.Open()

                    Vector2d.Assign(b.Point0, ec.Center)
                    ec.Radius = b.Radius
                    ec.Close("")

                    entLst.Add(ec)

                Case BoundarySegment.TypeEnum.Line

                    Dim el As New eLine(eLst)
                    el.Open()

                    Vector2d.Assign(b.Point0, el.Point0)
                    Vector2d.Assign(b.Point1, el.Point1)
                    el.Close("")

                    entLst.Add(el)

            End Select

        Next

        Dim translatePt As New Vector2d(10, 0)

        For Each e0 As eEntity In entLst
            e0.Open()
            e0.EntityClass.Translate(e0, translatePt)
            e0.Close("")
        Next

        eLst.Open()
        eLst.AddRange(entLst)
        eLst.Close()

    End Sub

End Class
