' Collects the snap candidates for one constraint and chooses between them. Clear starts a round:
' it resets the sort state and index and captures the cursor's snap zone radius, which Compare
' needs. GetFirstSnapSet picks the best candidate by a linear scan and moves it to the front.
' GetNextSnapSet sorts with Compare once per round and then cycles through the candidates,
' wrapping to the start.
Imports MainClassLibrary

Public Class SnapSetList
    Implements IEnumerable(Of SnapSet),
               IComparer(Of SnapSet)

    Public ReadOnly Property Count As Integer
        Get
            Return list.Count
        End Get
    End Property

    Public ReadOnly Property CurrentSnapSet As SnapSet
        Get
            ' The index is -1 after Clear, so reading this before a Get call throws.
            Return list(currentSnapSetIndex)
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As SnapSet
        Get
            Return list(index)
        End Get
    End Property

    Public Sub Add(item As SnapSet)
        ' Candidates with a NaN or infinite distance are dropped without notice.
        If item.IsValid Then list.Add(item, False)
    End Sub

    Friend Sub Clear()
        isSorted = False
        snapZoneRadiusWCS = snapConstraint.Cursor.SnapZoneRadiusWCS
        currentSnapSetIndex = -1
        list.Clear()
    End Sub

    Public Function Compare(x As SnapSet, y As SnapSet) As Integer Implements IComparer(Of SnapSet).Compare
        Dim xdist As Double = x.DistanceFromPointToConstrain
        Dim ydist As Double = y.DistanceFromPointToConstrain
        Dim xnear As Boolean = x.SnapFlag = SnapFlagsEnum.Nearest
        Dim ynear As Boolean = y.SnapFlag = SnapFlagsEnum.Nearest

        ' A Nearest snap gets a handicap of 2.5 zone radii. With radius 2, a Nearest at 1 against
        ' an endpoint at 5 gives Sign(1 - 5 + 5) = 1, so the endpoint wins unless it is more than
        ' 5 farther away.
        If xnear And Not ynear Then
            Return Math.Sign(xdist - ydist + snapZoneRadiusWCS * 2.5)
        ElseIf Not xnear And ynear Then
            Return Math.Sign(xdist - ydist - snapZoneRadiusWCS * 2.5)
        Else
            Return Math.Sign(xdist - ydist)
        End If
    End Function

    Public Function GetFirstSnapSet() As SnapSet
        Dim shortestSnapSet As SnapSet = Nothing

        For Each snapset As SnapSet In list
            If shortestSnapSet Is Nothing Then
                shortestSnapSet = snapset
            ElseIf Compare(snapset, shortestSnapSet) < 0 Then
                shortestSnapSet = snapset
            End If
        Next

        ' Putting the winner at index 0 makes it the current set.
        list.Move(shortestSnapSet, 0)
        currentSnapSetIndex = 0

        Return shortestSnapSet
    End Function

    Public Function GetNextSnapSet() As SnapSet
        If Not isSorted Then
            ' Add does not reset isSorted, so sets added after the first sort stay at the end
            ' until Clear.
            list.Sort(Me)
            isSorted = True
        End If

        currentSnapSetIndex += 1
        ' Stepping past the last set wraps to the first, so repeated calls cycle through all the
        ' candidates.
        If currentSnapSetIndex = list.Count Then currentSnapSetIndex = 0

        Return list(currentSnapSetIndex)
    End Function

    Public Function GetEnumerator() As IEnumerator(Of SnapSet) Implements IEnumerable(Of SnapSet).GetEnumerator
        Return list.GetEnumerator
    End Function

    Public Function GetEnumerator1() As IEnumerator
        Return list.GetEnumerator
    End Function

    Private Function GetEnumerator2() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator1()
    End Function

    Dim isSorted As Boolean
    Private snapConstraint As SnapConstraint
    Dim list As New List(Of SnapSet)({})
    Dim snapZoneRadiusWCS As Double
    Dim currentSnapSetIndex As Integer

    Public Sub New(sc As SnapConstraint)
        snapConstraint = sc
    End Sub

    Public Sub Remove(item As SnapSet)
        list.Remove(item)
    End Sub
End Class
