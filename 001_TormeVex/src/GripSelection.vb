' Keeps the selected grips in a unique list and keeps each grip's IsSelected flag in step with
' membership: adding sets the flag, and every removal path clears it. Linked grips follow extra
' rules when added, and FilterCurrentSelection prunes the selection with entity and grip
' predicates.
Imports MainClassLibrary
Public Class GripSelection
    Implements IEnumerable(Of Grip)

    Private list As UniqueList(Of Grip)
    Default Public ReadOnly Property Item(ByVal index As Integer) As Grip
        Get
            Return list.Item(index)
        End Get
    End Property

    Public Sub New()
        list = New UniqueList(Of Grip)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return list.Count
        End Get
    End Property
    Public Sub Add(item As Grip)

        ' Selecting a linked grip first drops its constrained grips from the selection. If any
        ' grip constraining it is already selected, the new grip is not added, though the
        ' constrained grips stay removed.
        If item.IsLinked Then
            Dim ip As LinkedGrip = DirectCast(item, LinkedGrip)

            RemoveRange(ip.ConstrainedGrips)
            For Each grp As Grip In ip.ConstrainingGrips
                If list.Contains(grp) Then Exit Sub
            Next
        End If
        list.Add(item)
        item.IsSelected = True
    End Sub
    Public Sub Clear()

        For Each grip As Grip In list
            grip.IsSelected = False
        Next
        list.Clear()
    End Sub
    Public Function Contains(item As Grip) As Boolean
        Return list.Contains(item)
    End Function
    Public Sub FilterCurrentSelection(entityFilter As EntityFilter, gripFilter As GripFilter, Optional suppressRegen As Boolean = False)
        Dim i As Integer
        Dim grip As Grip


        ' The index advances only when a grip is kept, because removing a grip shifts the next one
        ' into position i; a Nothing filter accepts everything.
        While i < list.Count
            grip = list(i)
            If Not ((entityFilter Is Nothing OrElse entityFilter(grip.Entity)) AndAlso (gripFilter Is Nothing OrElse gripFilter(grip))) Then
                list.Remove(grip)
                grip.IsSelected = False
            Else
                i += 1
            End If
        End While
    End Sub
    Public Function GetEnumerator() As IEnumerator(Of Grip) Implements IEnumerable(Of Grip).GetEnumerator
        Return list.GetEnumerator
    End Function
    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator
    End Function
    Public Function Remove(item As Grip) As Boolean
        If list.Remove(item) Then
            item.IsSelected = False
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub RemoveRange(items As IEnumerable(Of Grip))
        For Each itm As Grip In items
            itm.IsSelected = False
        Next
        list.RemoveRange(items)
    End Sub
End Class
