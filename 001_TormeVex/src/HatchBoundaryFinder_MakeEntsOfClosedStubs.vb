Imports System.Math
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    ''' <summary>
    ''' Adds the whole source boundary of every segment in every closed loop, not just the piece
    ''' used. A boundary appears once per segment that uses it, shifted by (10,0).
    ''' </summary>
    Private Sub MakeEntsOfClosedStubs()

        Dim entList As New List(Of eEntity)

        For Each stb As Stub In stubsClosed
            For Each sgmt As Segment In stb
                Dim bdy As BoundarySegment = sgmt.bdy
                ' Boundary types other than Arc, Circle and Line fall through and add no entity.
                Select Case bdy.SegmentType

                    Case BoundarySegment.TypeEnum.Arc

                        Dim ea As New eArc(eLst)
                        ea.Open()

                        ' For an arc, Point0 is the center, and the start point is the center plus
                        ' Radius along StartAngle: center (0,0), radius 2 and StartAngle 0 give
                        ' (2,0).
                        Vector2d.Assign(bdy.Point0 + New Vector2d(Cos(bdy.StartAngle), Sin(bdy.StartAngle)) * bdy.Radius, ea.Point0)
                        ' The grip is the start point rotated about the center by half the sweep,
                        ' so a sweep of pi/2 puts it near (1.414,1.414), and Point1 below ends at
                        ' (0,2).
                        Vector2d.Assign(Vector2d.GetRotated(ea.Point0, bdy.Point0, bdy.SweepAngle / 2), ea.Grip)
                        Vector2d.Assign(Vector2d.GetRotated(ea.Point0, bdy.Point0, bdy.SweepAngle), ea.Point1)
                        ea.Close("")

                        entList.Add(ea)

                    Case BoundarySegment.TypeEnum.Circle

                        Dim ec As New eCircle(eLst)
                        ec.Open()

                        ' A circle boundary maps directly, since Point0 is its center.
                        Vector2d.Assign(bdy.Point0, ec.Center)
                        ec.Radius = bdy.Radius
                        ec.Close("")

                        entList.Add(ec)

                    Case BoundarySegment.TypeEnum.Line

                        Dim el As New eLine(eLst)
                        el.Open()

                        Vector2d.Assign(bdy.Point0, el.Point0)
                        Vector2d.Assign(bdy.Point1, el.Point1)
                        el.Close("")

                        entList.Add(el)

                End Select

            Next
        Next

        Dim vBase As New Vector2d(10, 0)

        ' Each entity is opened again so that Translate runs inside an Open/Close pair.
        For Each e0 As eEntity In entList
            e0.Open()
            e0.EntityClass.Translate(e0, vBase)
            e0.Close("")
        Next

        ' All entities are added to eLst in one AddRange, inside a single Open/Close of the list.
        eLst.Open()
        eLst.AddRange(entList)
        eLst.Close()

    End Sub

End Class
