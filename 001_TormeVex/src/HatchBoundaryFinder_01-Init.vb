' Private parameterless constructor of the finder.
Partial Public Class HatchBoundaryFinder

    Private Sub New()
    End Sub

End Class
