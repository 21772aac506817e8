' Writes diagnostics through TempWriter on the consistency of the boundary and point maps. It
' reports valid boundaries with no point list, boundaries still listed at a point that are no
' longer valid, and points repeated on one boundary.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Shared Sub DumpBoundaryPointValidation(ByVal hbf As HatchBoundaryFinder)

        TempWriter.WriteLine("Checking boundaries", True, 0)

        For i As Integer = 0 To hbf.boundariesValid.Count - 1
            Dim b As BoundarySegment = hbf.boundariesValid(i)
            If hbf.pointsByBoundary.ContainsKey(b) = False Then
                TempWriter.WriteLine("valid boundary; no Me.points: " & b.ToString, True, 0)
            End If
        Next

        For Each lst As List(Of BoundarySegment) In hbf.boundariesByPoint.Values
            For Each b As BoundarySegment In lst
                If hbf.boundariesValid.Contains(b) = False Then
                    TempWriter.WriteLine("Invalid boundary: " & b.ToString, True, 0)
                End If
            Next
        Next

        Dim bl As New List(Of BoundarySegment)(hbf.boundariesValid)
        For bndx As Integer = 0 To bl.Count - 1
            If hbf.pointsByBoundary.ContainsKey(bl(bndx)) = False Then Continue For
            Dim plst As List(Of Vector2d) = hbf.pointsByBoundary(bl(bndx))

            For p1f As Integer = 0 To plst.Count - 2
                For p2f As Integer = p1f + 1 To plst.Count - 1
                    ' A repeated reference means the same point was added twice to one list.
                    If plst(p1f) Is plst(p2f) Then
                        TempWriter.WriteLine("duplicate reference" & plst(p1f).ToString, True, 0)
                    ElseIf Vector2d.Eq(plst(p1f), plst(p2f), hbf.fuzz) Then
                        TempWriter.WriteLine("duplicate values" & plst(p1f).ToString, True, 0)
                    End If
                Next
            Next
        Next

    End Sub

End Class
