' Labels each intersection point on the entity list with the number of boundaries passing through
' it, centred on the point and not shifted.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Sub MakeEntsOfPts()

        Dim entLst As New List(Of eEntity)

        For Each v As Vector2d In points
            Dim et As New eText(eLst)
            et.Open()
            Vector2d.Assign(v, et.TextLocation)
            et.Text = boundariesByPoint(v).Count.ToString
            et.Alignment = Alignment.CenterCenter
            et.Close("")
            entLst.Add(et)
        Next

        eLst.Open()
        eLst.AddRange(entLst)
        eLst.Close()

    End Sub

End Class
