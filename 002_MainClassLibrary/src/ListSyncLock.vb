''' <summary>
''' Wraps a List so that each member takes one private lock for the duration of its call, letting
''' several threads read by index, add, remove and clear. Add and RemoveRange forward to
''' two-argument list extensions, passing onlyIfUnique through and returning Add's Boolean result.
''' No enumerator is exposed, and Count followed by Item is two separate locked steps, so an index
''' taken from Count can fall outside the list if another thread removed items in between.
''' </summary>
Public Class ListSyncLock(Of T)
    Private list As New List(Of T)({})
    Private lockingObject As New Object

    Public ReadOnly Property Count As Integer
        Get
            SyncLock lockingObject
                Return list.Count
            End SyncLock
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As T
        Get
            SyncLock lockingObject
                Return list(index)
            End SyncLock
        End Get
    End Property

    Public Function Add(ByVal item As T, Optional ByVal onlyIfUnique As Boolean = False) As Boolean
        SyncLock lockingObject
            Return list.Add(item, onlyIfUnique)
        End SyncLock
    End Function

    Public Sub AddRange(ByVal items As IEnumerable(Of T))
        SyncLock lockingObject
            list.AddRange(items)
        End SyncLock
    End Sub

    Public Sub Clear()
        SyncLock lockingObject
            list.Clear()
        End SyncLock
    End Sub

    Public Function Contains(ByVal item As T) As Boolean
        SyncLock lockingObject
            Return list.Contains(item)
        End SyncLock
    End Function

    Public Function Remove(ByVal item As T) As Boolean
        SyncLock lockingObject
            Return list.Remove(item)
        End SyncLock
    End Function

    Public Sub RemoveAt(ByVal index As Integer)
        SyncLock lockingObject
            list.RemoveAt(index)
        End SyncLock
    End Sub

    Public Sub RemoveRange(ByVal items As IEnumerable(Of T))
        SyncLock lockingObject
            list.RemoveRange(items)
        End SyncLock
    End Sub

End Class
