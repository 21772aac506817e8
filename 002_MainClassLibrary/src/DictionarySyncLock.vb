''' <summary>
''' Wraps a Dictionary so that every member takes the same private lock before touching it, letting
''' several threads count, look up, add, remove and clear entries without their calls interleaving.
''' Each member holds the lock only for its own call, so a ContainsKey check followed by Item or Add
''' is two separate locked steps, and another thread may change the dictionary between them. GetKeys
''' and GetValues copy into new arrays sized from Count inside one lock, so callers get a snapshot
''' they can enumerate while other threads keep editing.
''' </summary>
Public Class DictionarySyncLock(Of TKey, TValue)

    Private dict As New Dictionary(Of TKey, TValue)
    Private lockingObject As New Object

    Public ReadOnly Property Count As Integer
        Get
            SyncLock lockingObject
                Return dict.Count
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ContainsKey(ByVal key As TKey) As Boolean
        Get
            SyncLock lockingObject
                Return dict.ContainsKey(key)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Item(ByVal key As TKey) As TValue
        Get
            SyncLock lockingObject
                Return dict(key)
            End SyncLock
        End Get
    End Property

    Public Sub Add(ByVal key As TKey, ByVal item As TValue)
        SyncLock lockingObject
            dict.Add(key, item)
        End SyncLock
    End Sub

    Public Sub Clear()
        SyncLock lockingObject
            dict.Clear()
        End SyncLock
    End Sub

    Public Function GetKeys() As TKey()
        SyncLock lockingObject
            Dim i As Integer
            Dim keys(dict.Count - 1) As TKey
            For Each tk In dict.Keys
                keys(i) = tk
                i += 1
            Next
            Return keys
        End SyncLock
    End Function

    Public Function GetValues() As TValue()
        SyncLock lockingObject
            Dim i As Integer
            Dim values(dict.Count - 1) As TValue
            For Each t In dict.Values
                values(i) = t
                i += 1
            Next
            Return values
        End SyncLock
    End Function

    Public Function Remove(ByVal key As TKey) As Boolean
        SyncLock lockingObject
            Return dict.Remove(key)
        End SyncLock
    End Function

End Class
