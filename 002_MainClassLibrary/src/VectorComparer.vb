Imports System.Collections.Generic

Public Class VectorComparer
    Implements IComparer(Of VectorBase) ' Compare IVectors by the first element that differs.

    Dim eps As Double

    Public Function Compare(x As VectorBase, y As VectorBase) As Integer Implements IComparer(Of VectorBase).Compare
        ' The looser of the two tolerances applies: EPS 0.001 and 0.01 give 0.01.
        Dim tolerance As Double = Math.Max(x.EPS, y.EPS)

        ' y must reach index x.RowBound; elements within tolerance count as equal, so a later one
        ' decides.
        For i As Integer = 0 To x.RowBound
            If Math.Abs(x(i) - y(i)) > tolerance Then
                If x(i) > y(i) Then
                    Return 1 ' x follows y
                ElseIf x(i) < y(i) Then
                    Return -1 ' x precedes y
                End If
            End If
        Next
        Return 0 ' equal
    End Function

    Sub New(ByVal eps As Double)
        Me.eps = eps ' tolerance level
    End Sub
End Class
