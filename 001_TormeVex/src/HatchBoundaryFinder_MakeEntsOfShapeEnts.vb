' Moves the found shapes 10 units along x and adds those same objects to the entity list.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Sub MakeEntsOfShapeEnts()

        Dim vBase As New Vector2d(10, 0)

        For Each e0 As eEntity In shapeEnts
            e0.Open()
            e0.EntityClass.Translate(e0, vBase)
            e0.Close("")
        Next

        eLst.Open()
        eLst.AddRange(shapeEnts)
        eLst.Close()
    End Sub

End Class
