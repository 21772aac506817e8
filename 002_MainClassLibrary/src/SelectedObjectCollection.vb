' An IList over an ArrayList that refuses values already present, judged by ArrayList.Contains,
' and raises ListChanged after changing the list. Event arguments come from the
' ListChangedEventArgs factory methods and are built before the change, so removals still report
' the removed items. Insert adds a value without raising ListChanged. IsSynchronized and SyncRoot
' throw NotSupportedException, so code that locks on SyncRoot cannot use this list.
Imports System.Windows.Forms

''' <summary>
''' Base class for a collection that does not allow duplicate values or invalid values.
''' </summary>
Public Class SelectedObjectCollection
    Implements IList

    ''' <summary>
    ''' Changes made directly to this list skip the duplicate checks and raise no ListChanged.
    ''' </summary>
    Protected lList As New ArrayList()

    Public Event ListChanged As ListChangedEventHandler

    Public ReadOnly Property Count() As Integer Implements IList.Count
        Get
            Return lList.Count

        End Get

    End Property

    Default Public Property Item(ByVal index As Integer) As Object Implements IList.Item
        Get
            Return lList.Item(index)

        End Get
        Set(ByVal value As Object)
            ' A value already stored at another index is silently ignored, while storing it at its
            ' own index goes ahead. With [a, b], setting Item(0) = b exits because b is at 1,
            ' while Item(1) = b replaces b with itself and raises ListChanged.
            Dim existing As Integer = lList.IndexOf(value)
            If existing >= 0 AndAlso existing <> index Then Exit Property
            Dim items As New ArrayList()
            Dim args As ListChangedEventArgs
            args = ListChangedEventArgs.GetNewReplaceItemArgs(lList.Item(index), value)
            lList.Item(index) = value
            OnListChanged(args)

        End Set

    End Property

    Public ReadOnly Property IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements IList.IsSynchronized
        Get
            Throw New NotSupportedException

        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements IList.SyncRoot
        Get
            Throw New NotSupportedException
        End Get
    End Property

    Public Function Add(ByVal item As Object) As Integer Implements IList.Add
        'Do not add duplicate values
        If lList.Contains(item) Then
            ' Returning -1 tells the caller nothing was added; otherwise the return value is the
            ' new item's index, the last position.
            Return -1
        End If

        'Notify listeners of change
        Dim items As New ArrayList()
        items.Add(item)
        Dim args As ListChangedEventArgs = ListChangedEventArgs.GetNewAddItemArgs(items)

        'Add item
        lList.Add(item)

        OnListChanged(args)
        Return lList.Count - 1

    End Function


    Public Sub AddRange(ByVal items As IEnumerable)
        'Do not add duplicate values
        Dim argItems As New ArrayList()
        For Each item As Object In items
            ' Checking argItems as well drops duplicates inside the batch, so adding [a, b, b] to
            ' [a] adds only b. ListChanged is raised even when nothing was added.
            If Not lList.Contains(item) AndAlso Not argItems.Contains(item) Then
                argItems.Add(item)
            End If
        Next

        'Add items
        lList.AddRange(argItems)

        'Notify listeners of change
        Dim args As ListChangedEventArgs = ListChangedEventArgs.GetNewAddItemArgs(argItems)

        OnListChanged(args)

    End Sub

    Public Sub Clear() Implements IList.Clear
        ' The arguments are built from a Clone taken before Clear, so listeners receive the items
        ' that were removed.
        Dim args As ListChangedEventArgs = ListChangedEventArgs.GetNewRemoveItemArgs(lList.Clone)
        lList.Clear()

        OnListChanged(args)
    End Sub

    Public Function Contains(ByVal item As Object) As Boolean Implements IList.Contains
        Return lList.Contains(item)

    End Function

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements IList.CopyTo
        lList.CopyTo(array, index)

    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IList.GetEnumerator
        Return lList.GetEnumerator

    End Function

    Public Function IndexOf(ByVal item As Object) As Integer Implements IList.IndexOf
        Return lList.IndexOf(item)

    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
        If lList.Contains(value) Then Exit Sub
        lList.Insert(index, value)

    End Sub

    Protected Overridable Sub OnListChanged(e As ListChangedEventArgs)
        RaiseEvent ListChanged(Me, e)

    End Sub

    Public Sub Remove(ByVal item As Object) Implements IList.Remove
        Dim items As New ArrayList()
        items.Add(item)
        ' The event is raised and names the item even when the item was not in the list.
        Dim args As ListChangedEventArgs = ListChangedEventArgs.GetNewRemoveItemArgs(items)
        lList.Remove(item)

        OnListChanged(args)

    End Sub

    Public Sub RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
        Dim items As New ArrayList()
        ' The item is read before RemoveAt, since afterwards the index points at a different item.
        items.Add(lList.Item(index))
        Dim args As ListChangedEventArgs = ListChangedEventArgs.GetNewRemoveItemArgs(items)
        lList.RemoveAt(index)

        OnListChanged(args)

    End Sub

    Public Function RemoveRange(ByVal index As Integer, ByVal count As Integer) As Integer
        Dim items As New ArrayList()
        For i As Integer = index To index + count - 1
            items.Add(Me.Item(i))
        Next
        Dim args As ListChangedEventArgs = ListChangedEventArgs.GetNewRemoveItemArgs(items)
        lList.RemoveRange(index, count)

        OnListChanged(args)

    End Function

    Public Sub RemoveRange(ByVal lst As IEnumerable)
        Dim arglst As New ArrayList()
        For Each item As Object In lst
            ' Only items that were present are removed and reported.
            If lList.Contains(item) Then
                arglst.Add(item)
                lList.Remove(item)
            End If
        Next

        Dim args As ListChangedEventArgs = ListChangedEventArgs.GetNewRemoveItemArgs(arglst)

        OnListChanged(args)

    End Sub

    Public Function ToArray() As Object()
        ' An upper bound of Count - 1 gives Count elements. For an empty list it is -1, which
        ' yields a zero-length array.
        Dim objects(Count - 1) As Object
        CopyTo(objects, 0)
        Return objects

    End Function

End Class
