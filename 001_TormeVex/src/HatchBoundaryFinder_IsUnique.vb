' Linear search for a point within fuzz of p; returns False with that point in retPoint, or True
' with p itself.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Shared Function IsUnique(ByVal p As Vector2d, ByVal points As IEnumerable(Of Vector2d),
                                     ByRef retPoint As Vector2d, ByVal fuzz As Double) As Boolean
        For Each q As Vector2d In points
            If Vector2d.Eq(p, q, fuzz) Then
                retPoint = q
                Return False
            End If
        Next
        retPoint = p
        Return True

    End Function

End Class
