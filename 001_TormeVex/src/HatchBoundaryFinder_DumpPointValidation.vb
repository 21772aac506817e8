' Writes diagnostics through TempWriter for every pair of intersection points that are the same
' object or equal within fuzz; the check compares every pair, so it is quadratic in the point
' count.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Shared Sub DumpPointValidation(ByVal hbf As HatchBoundaryFinder)

        Dim llst As New List(Of Vector2d)(hbf.points)

        TempWriter.WriteLine("Checking Me.points", True, 0)
        For p1f As Integer = 0 To llst.Count - 2
            For p2f As Integer = p1f + 1 To llst.Count - 1
                If llst(p1f) Is llst(p2f) Then
                    TempWriter.WriteLine("duplicate reference" & llst(p1f).ToString, True, 0)
                ElseIf Vector2d.Eq(llst(p1f), llst(p2f), hbf.fuzz) Then
                    TempWriter.WriteLine("duplicate values" & llst(p1f).ToString, True, 0)
                End If
            Next
        Next

    End Sub

End Class
