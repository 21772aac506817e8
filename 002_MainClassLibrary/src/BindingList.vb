' Wraps an inner list of T and sends additions, insertions, removals, replacements and clearing
' through two phases. First a change-args object is built and ListChanging lets handlers cancel it
' or trim its items. Then the inner list is changed using the items the args still hold, item
' handlers are attached or detached, and OnListChanged reports the change. OnListChanged raises a
' simplified standard ListChanged and the detailed ListChanged1, then either re-sorts or drops the
' sort state. Items that implement IRaisesObjectChangedEvent are watched while they are in the
' list, so their edits become ItemChanged notifications.
Imports System.ComponentModel

Public Class BindingList(Of T)
    Implements IBindingList
    Implements System.Collections.Generic.IComparer(Of T)
    Implements System.Collections.Generic.IEnumerable(Of T)

    ''' <summary>
    ''' When True, OnListChanging, OnListChanged and Item_Changed return at once: no events are
    ''' raised and no re-sort or sort removal happens.
    ''' </summary>
    Protected lIgnoreChanges As Boolean
    ''' <summary>
    ''' Set by Sort(propertyName, direction) and cleared by RemoveSort; after each reported change
    ''' OnListChanged reads it together with lKeepSorted.
    ''' </summary>
    Protected lIsSorted As Boolean
    Private lKeepSorted As Boolean
    ''' <summary>
    ''' Holds the args of the latest ListChanging phase, stored after handlers ran so their Cancel
    ''' or trimmed items are visible; left untouched while changes are ignored.
    ''' </summary>
    Protected lLastListChangeArgs As ListChangedEventArgs
    Protected list As New List(Of T)
    Private lName As String = "BindingList"
    ''' <summary>
    ''' Empty means no sort property, and Compare then returns Nothing, which is zero, so every pair
    ''' compares equal.
    ''' </summary>
    Protected lSortedPropertyName As String = ""
    Protected lSortDirection As Global.System.ComponentModel.ListSortDirection

    Public Event ListChanged(ByVal sender As Object, ByVal e As Global.System.ComponentModel.ListChangedEventArgs) Implements Global.System.ComponentModel.IBindingList.ListChanged
    ''' <summary>
    ''' ListChanged carries only ItemChanged or Reset in the standard args, while ListChanged1
    ''' carries the library's detailed args with the added, removed or replaced items.
    ''' </summary>
    Public Event ListChanged1 As ListChangedEventHandler Implements IBindingList.ListChanged1
    Public Event ListChanging As ListChangedEventHandler Implements IBindingList.ListChanging
    Public Event ListSorting As EventHandler Implements IBindingList.ListSorting
    Public Event ListSorted As EventHandler Implements IBindingList.ListSorted

    Public ReadOnly Property AllowEdit As Boolean Implements Global.System.ComponentModel.IBindingList.AllowEdit
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowNew As Boolean Implements Global.System.ComponentModel.IBindingList.AllowNew
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AllowRemove As Boolean Implements Global.System.ComponentModel.IBindingList.AllowRemove
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements Global.System.Collections.ICollection.Count
        Get
            Return list.Count
        End Get
    End Property

    Public Property IgnoreChanges As Boolean Implements IBindingList.IgnoreChanges
        Get
            Return lIgnoreChanges
        End Get
        Set(value As Boolean)
            ' Setting the same value again returns early, so no extra Reset is sent.
            If value = lIgnoreChanges Then Return
            lIgnoreChanges = value
            ' A single Reset after re-enabling tells bound consumers to reload, because every
            ' change made while ignoring went unreported.
            If lIgnoreChanges = False Then OnListChanged(ListChangedEventArgs.GetNewResetArgs)
        End Set
    End Property

    Public ReadOnly Property IsFixedSize As Boolean Implements Global.System.Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements Global.System.Collections.IList.IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsSorted As Boolean Implements Global.System.ComponentModel.IBindingList.IsSorted
        Get
            Return lIsSorted
        End Get
    End Property

    Public ReadOnly Property IsSynchronized As Boolean Implements Global.System.Collections.ICollection.IsSynchronized
        Get
            Throw New Global.System.NotSupportedException
        End Get
    End Property

    Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As T
        Get
            Return list(index)
        End Get
    End Property

    Private Property Item1(ByVal index As Integer) As Object Implements Global.System.Collections.IList.Item
        Get
            Return list(index)
        End Get
        Set(value As Object)
            ' The item now at index is passed to Replace, so setting through IList gets the same
            ' cancellable notification and handler swap as a direct Replace.
            Replace(list(index), value)
        End Set
    End Property

    Public Property KeepSorted() As Boolean
        Get
            Return lKeepSorted
        End Get
        Set(ByVal value As Boolean)
            lKeepSorted = value
        End Set
    End Property

    Public ReadOnly Property Last As T
        Get
            Return list.Last
        End Get
    End Property

    Public ReadOnly Property LastListChangedArgs As ListChangedEventArgs Implements IBindingList.LastListChangedArgs
        Get
            Return lLastListChangeArgs
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IBindingList.Name
        Get
            Return lName
        End Get
    End Property

    Public ReadOnly Property SortDirection As Global.System.ComponentModel.ListSortDirection Implements Global.System.ComponentModel.IBindingList.SortDirection
        Get
            Return lSortDirection
        End Get
    End Property

    Public ReadOnly Property SortProperty As Global.System.ComponentModel.PropertyDescriptor Implements Global.System.ComponentModel.IBindingList.SortProperty
        Get
            Return Nothing 'Not supported
        End Get
    End Property

    Public ReadOnly Property SortedPropertyName As String Implements IBindingList.SortedPropertyName
        Get
            Return lSortedPropertyName
        End Get
    End Property

    Public ReadOnly Property SupportsChangeNotification As Boolean Implements Global.System.ComponentModel.IBindingList.SupportsChangeNotification
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsSearching As Boolean Implements Global.System.ComponentModel.IBindingList.SupportsSearching
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsSorting As Boolean Implements Global.System.ComponentModel.IBindingList.SupportsSorting
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SyncRoot As Object Implements Global.System.Collections.ICollection.SyncRoot
        Get
            Throw New Global.System.NotSupportedException
        End Get
    End Property

    ''' <summary>
    ''' Duplicates are rejected before any event fires. The single item is wrapped in a list so it
    ''' travels through the same AddItems args as AddRange, and only what handlers leave in
    ''' ItemsAddedOrRemoved is appended. Returns True only when something was added.
    ''' </summary>
    Public Function Add(ByRef item As T) As Boolean
        Dim onlyTLl As New List(Of T)
        If list.Contains(item) Then Return False
        onlyTLl.Add(item, False)
        Dim e As ListChangedEventArgs = ListChangedEventArgs.GetNewAddItemArgs(onlyTLl)
        OnListChanging(e)
        If Not e.Cancel AndAlso e.ItemsAddedOrRemoved.Count > 0 Then
            list.AddRange(e.ItemsAddedOrRemoved)
            ManageHandlers(e.ItemsAddedOrRemoved, True)
            OnListChanged(e)
            Return True
        End If
        Return False
    End Function

    Private Function Add1(ByVal value As Object) As Integer Implements Global.System.Collections.IList.Add
        ' IList.Add contract: the new item's index on success, -1 when the item was a duplicate or
        ' the add was cancelled or trimmed to nothing.
        If Add(value) Then Return IndexOf(value)
        Return -1
    End Function

    Public Sub AddIndex(ByVal [property] As Global.System.ComponentModel.PropertyDescriptor) Implements Global.System.ComponentModel.IBindingList.AddIndex
        Throw New NotSupportedException
    End Sub

    Public Function AddNew() As Object Implements Global.System.ComponentModel.IBindingList.AddNew
        Throw New NotSupportedException 'Not supported
    End Function

    ''' <summary>
    ''' Drops duplicates both within the input and against the current contents. For example, input
    ''' [a, b, a] with b already present yields candidates [a]. Returns the items actually added.
    ''' </summary>
    Public Function AddRange(ByVal items As IEnumerable(Of T)) As List(Of T)
        Dim onlyTls As New List(Of T)
        For Each ItemT As T In items
            If Not onlyTls.Contains(ItemT) AndAlso Not list.Contains(ItemT) Then
                onlyTls.Add(ItemT, False)
            End If
        Next
        Dim e As ListChangedEventArgs = ListChangedEventArgs.GetNewAddItemArgs(onlyTls)
        OnListChanging(e)
        If Not e.Cancel AndAlso e.ItemsAddedOrRemoved.Count > 0 Then
            list.AddRange(e.ItemsAddedOrRemoved)
            ManageHandlers(e.ItemsAddedOrRemoved, True)
            OnListChanged(e)
        ElseIf e.Cancel Then
            list.RemoveRange(e.ItemsAddedOrRemoved)
            e.ItemsAddedOrRemoved.Clear()
        End If
        Return e.ItemsAddedOrRemoved
    End Function


    Public Sub ApplySort(ByVal [property] As Global.System.ComponentModel.PropertyDescriptor, ByVal direction As Global.System.ComponentModel.ListSortDirection) Implements Global.System.ComponentModel.IBindingList.ApplySort
        Throw New NotSupportedException 'Not supported
    End Sub

    Public Sub Clear() Implements Global.System.Collections.IList.Clear
        ' The args get a clone of the contents, so the removed items are still available to
        ' ListChanged handlers after the inner list is cleared.
        Dim e As ListChangedEventArgs = ListChangedEventArgs.GetNewRemoveItemArgs(list.Clone)
        OnListChanging(e)
        If e.Cancel Then Return
        ' Handlers come off every item before clearing. Unlike the removal methods, Clear empties
        ' the whole list even if handlers trimmed ItemsAddedOrRemoved.
        ManageHandlers(Me, False)
        list.Clear()
        OnListChanged(e)
    End Sub

    ''' <summary>
    ''' Reads the property named by lSortedPropertyName from both items through GetPropertyValue and
    ''' compares the values as IComparable. A descending sort negates the result. For example,
    ''' values 3 and 5 give a negative result ascending and a positive one descending.
    ''' </summary>
    Public Overridable Function Compare(ByVal x As T, ByVal y As T) As Integer Implements Global.System.Collections.Generic.IComparer(Of T).Compare
        If lSortedPropertyName = "" Then Return Nothing
        Dim oType As Type = x.GetType
        Dim vx, vy As IComparable
        vx = CType(GetPropertyValue(x, lSortedPropertyName), System.IComparable)
        vy = CType(GetPropertyValue(y, lSortedPropertyName), System.IComparable)
        If lSortDirection = Global.System.ComponentModel.ListSortDirection.Ascending Then
            Return vx.CompareTo(vy)
        Else
            Return -vx.CompareTo(vy)
        End If
    End Function

    Public Function Contains(ByVal item As Object) As Boolean Implements Global.System.Collections.IList.Contains
        Return list.Contains(item)
    End Function

    ''' <summary>
    ''' Writes the items in list order into consecutive slots starting at index, so the array needs
    ''' Count free slots from index on.
    ''' </summary>
    Public Sub CopyTo(ByVal array As Global.System.Array, ByVal index As Integer) Implements Global.System.Collections.ICollection.CopyTo
        Dim i As Int32
        For Each ItemT As T In list
            array(index) = ItemT
            i += 1S
            index += 1S
        Next
        Return
    End Sub

    Public Function Find(ByVal [property] As Global.System.ComponentModel.PropertyDescriptor, ByVal key As Object) As Integer Implements Global.System.ComponentModel.IBindingList.Find
        Throw New NotSupportedException 'Not supported
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements Global.System.Collections.Generic.IEnumerable(Of T).GetEnumerator
        Return list.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements Global.System.Collections.IEnumerable.GetEnumerator
        Return list.GetEnumerator()
    End Function

    Public Function IndexOf(ByVal item As Object) As Integer Implements Global.System.Collections.IList.IndexOf
        Return list.IndexOf(item)
    End Function

    ''' <summary>
    ''' The single item goes into a UniqueList for the AddItems args. The original item is what gets
    ''' inserted: handlers can cancel or empty the args but cannot substitute another item. Handlers
    ''' are attached only when the inner Insert reports success.
    ''' </summary>
    Public Sub Insert(ByVal index As Integer, ByVal item As Object) Implements Global.System.Collections.IList.Insert
        Dim onlyTLl As UniqueList(Of T)
        onlyTLl = New UniqueList(Of T)
        onlyTLl.Add(item)
        Dim e As ListChangedEventArgs = ListChangedEventArgs.GetNewAddItemArgs(onlyTLl)
        OnListChanging(e)
        If Not e.Cancel AndAlso e.ItemsAddedOrRemoved.Count > 0 Then
            If list.Insert(index, item, False) = True Then
                ManageHandlers(e.ItemsAddedOrRemoved, True)
                OnListChanged(e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike Insert, this inserts whatever items the ListChanging handlers left in the args. It
    ''' attaches handlers and notifies only when the inner InsertRange succeeds.
    ''' </summary>
    Public Sub InsertRange(ByVal index As Integer, ByVal items As System.Collections.Generic.IEnumerable(Of T))
        Dim onlyTLl As UniqueList(Of T)
        onlyTLl = New UniqueList(Of T)
        onlyTLl.AddRange(items)
        Dim e As ListChangedEventArgs = ListChangedEventArgs.GetNewAddItemArgs(onlyTLl)
        OnListChanging(e)
        If Not e.Cancel AndAlso e.ItemsAddedOrRemoved.Count > 0 AndAlso _
                list.InsertRange(True, index, e.ItemsAddedOrRemoved) Then
            ManageHandlers(e.ItemsAddedOrRemoved, True)
            OnListChanged(e)
        End If
    End Sub

    ''' <summary>
    ''' Turns an item's Changed event into an ItemChanged notification. The index is looked up at
    ''' event time, so it stays correct after moves and sorts.
    ''' </summary>
    Protected Overridable Sub Item_Changed(sender As Object, e As ObjectChangedEventArgs)
        If lIgnoreChanges Then Return
        OnListChanged(ListChangedEventArgs.GetNewItemChangedArgs(sender, IndexOf(sender), e))
    End Sub

    ''' <summary>
    ''' Only items whose runtime type implements IRaisesObjectChangedEvent are wired. Every attach
    ''' on add is paired with a detach on removal, clear or replace, so items that leave the list
    ''' stop reporting into it.
    ''' </summary>
    Protected Overridable Sub ManageHandlersSingle(ByVal obj As T, ByVal add As Boolean)
        Dim oType As Type = obj.GetType
        If GetType(IRaisesObjectChangedEvent).IsAssignableFrom(oType) Then
            Dim ioce = DirectCast(CType(obj, Object), IRaisesObjectChangedEvent)
            If add = True Then
                AddHandler ioce.Changed, AddressOf Item_Changed
            Else
                RemoveHandler ioce.Changed, AddressOf Item_Changed
            End If
        End If
    End Sub

    Private Sub ManageHandlers(ByVal items As System.Collections.IEnumerable, ByVal add As Boolean)
        For Each item As T In items
            ManageHandlersSingle(item, add)
        Next
    End Sub

    ''' <summary>
    ''' Moves skip ListChanging, so they cannot be cancelled and do not update LastListChangedArgs.
    ''' The notification goes out only when the inner Move succeeds; otherwise the result is False.
    ''' </summary>
    Public Function Move(ByVal item As T, ByVal newIndex As Integer) As Boolean
        If list.Move(item, newIndex) Then
            OnListChanged(ListChangedEventArgs.GetNewItemMovedArgs(item, newIndex))
            Return True
        End If
    End Function
    Public Function Move1(ByVal item As Object, ByVal newIndex As Integer) As Boolean Implements IBindingList.Move
        Return Move(item, newIndex)
    End Function

    ''' <summary>
    ''' Finds the topmost index among the items and counts them, then reinserts them as one block
    ''' starting one below that index, in enumeration order. For example, with 5 items and a
    ''' selection at indexes 1 and 2: TopIndex is 1 and Count is 2, and 1+2 &lt; 5, so the block
    ''' lands at 2 and 3. Nothing happens when the block already reaches the end.
    ''' </summary>
    Public Sub MoveDown(ByVal items As IEnumerable(Of T))
        Dim Count As Int32
        Dim First As Boolean = True
        Dim TopIndex As Int32
        Dim TopT As T
        For Each ItemT As T In items
            If First = True Then
                First = False
                TopIndex = IndexOf(ItemT)
                TopT = ItemT
            Else
                TopIndex = Math.Min(TopIndex, IndexOf(ItemT))
            End If
            Count += 1S
        Next
        If TopIndex + Count < Me.Count Then
            list.RemoveRange(items)
            list.InsertRange(TopIndex + 1, items)
            ' The moved-args report only the first enumerated item and the block's new starting
            ' index.
            OnListChanged(ListChangedEventArgs.GetNewItemMovedArgs(TopT, TopIndex + 1))
        End If
    End Sub

    ''' <summary>
    ''' An item not in the list is ignored; otherwise it is removed and appended, and reported at
    ''' the last index.
    ''' </summary>
    Public Sub MoveToBottom(ByVal item As T)
        If list.Contains(item) Then
            list.Remove(item)
            list.Add(item, False)
            OnListChanged(ListChangedEventArgs.GetNewItemMovedArgs(item, list.Count - 1))
        End If
    End Sub

    ''' <summary>
    ''' The items are removed and appended as one block in enumeration order. Count sets the
    ''' reported start: with 6 items after the move and 2 moved, the block starts at 4.
    ''' </summary>
    Public Sub MoveToBottom(ByVal items As IEnumerable(Of T))
        Dim Count As Int32
        Dim First As Boolean = True
        Dim TopT As T
        For Each ItemT As T In items
            If First = True Then
                First = False
                TopT = ItemT
            End If
            Count += 1S
        Next
        list.RemoveRange(items)
        list.AddRange(items)
        OnListChanged(ListChangedEventArgs.GetNewItemMovedArgs(TopT, list.Count - Count))
    End Sub

    ''' <summary>
    ''' An item not in the list is ignored; otherwise it is removed and reinserted at index 0.
    ''' </summary>
    Public Sub MoveToTop(ByVal item As T)
        If list.Contains(item) Then
            list.Remove(item)
            list.Insert(0, item, False)
            OnListChanged(ListChangedEventArgs.GetNewItemMovedArgs(item, 0))
        End If
    End Sub

    ''' <summary>
    ''' Only the first enumerated item is kept for the notification, and the whole block is
    ''' reinserted at index 0 in enumeration order.
    ''' </summary>
    Public Sub MoveToTop(ByVal items As IEnumerable(Of T))
        Dim TopT As T
        For Each ItemT As T In items
            TopT = ItemT
            Exit For
        Next
        list.RemoveRange(items)
        list.InsertRange(0, items)
        OnListChanged(ListChangedEventArgs.GetNewItemMovedArgs(TopT, 0))
    End Sub

    ''' <summary>
    ''' Reinserts the items as one block starting one above the topmost selected index. For example,
    ''' a selection at 2 and 4 gives TopIndex 2, and after removal the block is inserted at 1,
    ''' occupying 1 and 2. A selection that already includes index 0 is left alone.
    ''' </summary>
    Public Sub MoveUp(ByVal items As IEnumerable(Of T))
        Dim First As Boolean = True
        Dim TopIndex As Int32
        Dim TopT As T
        For Each ItemT As T In items
            If First = True Then
                First = False
                TopIndex = IndexOf(ItemT)
                TopT = ItemT
            Else
                TopIndex = Math.Min(TopIndex, IndexOf(ItemT))
            End If
        Next
        If TopIndex > 0 Then
            list.RemoveRange(items)
            list.InsertRange(TopIndex - 1, items)
            OnListChanged(ListChangedEventArgs.GetNewItemMovedArgs(TopT, TopIndex - 1))
        End If
    End Sub

    ''' <summary>
    ''' The name is returned by ToString; an empty name falls back to the type name.
    ''' </summary>
    Public Sub New(ByVal name As String)
        lName = name
    End Sub

    Public Sub New()
        Me.New("")
    End Sub

    ''' <summary>
    ''' The args are stored after the handlers run, so later readers see any cancellation or
    ''' trimming they applied.
    ''' </summary>
    Protected Overridable Sub OnListChanging(ByVal e As ListChangedEventArgs)
        If lIgnoreChanges Then Return
        RaiseEvent ListChanging(Me, e)
        lLastListChangeArgs = e
    End Sub

    Protected Overridable Sub OnListChanged(ByVal e As ListChangedEventArgs)
        If lIgnoreChanges Then Return
        ' The standard ListChanged only ever carries ItemChanged or Reset with index -1. Adds,
        ' removes and moves all make bound controls reload fully. ReplaceItem args hold no index, so
        ' the new item's position is used. The detailed args go out through ListChanged1.
        If e.ListChangedType = ListChangedType.ItemChanged OrElse e.ListChangedType = ListChangedType.ReplaceItem Then
            RaiseEvent ListChanged(Me, New Global.System.ComponentModel.ListChangedEventArgs(Global.System.ComponentModel.ListChangedType.ItemChanged, If(e.ListChangedType = ListChangedType.ReplaceItem, Me.IndexOf(e.NewReplacingItem), e.ChangedItemIndex)))
        Else
            RaiseEvent ListChanged(Me, New Global.System.ComponentModel.ListChangedEventArgs(Global.System.ComponentModel.ListChangedType.Reset, -1))
        End If
        RaiseEvent ListChanged1(Me, e)
        ' A kept sort is reapplied with the same property and direction after each reported
        ' change. Otherwise the sort flag is dropped, because the change may have broken the
        ' order.
        If lIsSorted AndAlso lKeepSorted Then
            Sort(lSortedPropertyName, lSortDirection)
        ElseIf lIsSorted Then
            RemoveSort()
        End If
    End Sub

    Protected Overridable Sub OnListSorting(e As EventArgs)
        RaiseEvent ListSorting(Me, e)
    End Sub

    Protected Overridable Sub OnListSorted(e As EventArgs)
        RaiseEvent ListSorted(Me, e)
    End Sub

    Public Function ReadOnlyList() As ReadOnlyList(Of T)
        Return list.ReadOnlyList
    End Function

    ''' <summary>
    ''' An absent item returns silently, with no events.
    ''' </summary>
    Public Sub Remove(ByVal item As Object) Implements Global.System.Collections.IList.Remove
        If Not list.Contains(item) Then Return
        Dim AList As New ArrayList
        AList.Add(item)
        Dim e As ListChangedEventArgs = ListChangedEventArgs.GetNewRemoveItemArgs(AList)
        OnListChanging(e)
        If Not e.Cancel AndAlso e.ItemsAddedOrRemoved.Count > 0 Then
            list.RemoveRange(e.ItemsAddedOrRemoved)
            ManageHandlers(e.ItemsAddedOrRemoved, False)
            OnListChanged(e)
        End If
    End Sub

    ''' <summary>
    ''' The item at index is looked up first and then removed by value through the same cancellable
    ''' RemoveItems path as Remove.
    ''' </summary>
    Public Sub RemoveAt(ByVal index As Integer) Implements Global.System.Collections.IList.RemoveAt
        Dim AList As New ArrayList
        AList.Add(list(index))
        Dim e As ListChangedEventArgs = ListChangedEventArgs.GetNewRemoveItemArgs(AList)
        OnListChanging(e)
        If Not e.Cancel AndAlso e.ItemsAddedOrRemoved.Count > 0 Then
            list.RemoveRange(e.ItemsAddedOrRemoved)
            ManageHandlers(e.ItemsAddedOrRemoved, False)
            OnListChanged(e)
        End If
    End Sub

    Public Sub RemoveIndex(ByVal [property] As Global.System.ComponentModel.PropertyDescriptor) Implements Global.System.ComponentModel.IBindingList.RemoveIndex
        Throw New NotSupportedException 'Not supported
    End Sub

    ''' <summary>
    ''' Collects the items at index through index+count-1; for example, index 2 and count 3 take
    ''' items 2, 3 and 4. Returns how many were removed, and Nothing (zero) when the removal was
    ''' cancelled or count was zero.
    ''' </summary>
    Public Function RemoveRange(ByVal index As Integer, ByVal count As Integer) As Integer
        Dim AList As New ArrayList
        For i As Integer = index To (index + count - 1)
            AList.Add(Me.Item(i))
        Next
        Dim e As ListChangedEventArgs = ListChangedEventArgs.GetNewRemoveItemArgs(AList)
        OnListChanging(e)
        If Not e.Cancel AndAlso e.ItemsAddedOrRemoved.Count > 0 Then
            list.RemoveRange(e.ItemsAddedOrRemoved)
            ManageHandlers(e.ItemsAddedOrRemoved, False)
            OnListChanged(e)
            Return e.ItemsAddedOrRemoved.Count
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Only items currently in the list are kept as candidates, so unknown items are skipped rather
    ''' than reported.
    ''' </summary>
    Public Function RemoveRange(ByVal items As System.Collections.IEnumerable) As Integer Implements IBindingList.RemoveRange
        Dim AList As New System.Collections.ArrayList
        For Each item As T In items
            If list.Contains(item) Then AList.Add(item)
        Next
        Dim e As ListChangedEventArgs = ListChangedEventArgs.GetNewRemoveItemArgs(AList)
        OnListChanging(e)
        If Not e.Cancel AndAlso e.ItemsAddedOrRemoved.Count > 0 Then
            list.RemoveRange(e.ItemsAddedOrRemoved)
            ManageHandlers(e.ItemsAddedOrRemoved, False)
            OnListChanged(e)
            Return e.ItemsAddedOrRemoved.Count
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the sort state is cleared; the current order of the items stays as it is. ListSorted is
    ''' still raised.
    ''' </summary>
    Public Sub RemoveSort() Implements Global.System.ComponentModel.IBindingList.RemoveSort
        lSortedPropertyName = ""
        lIsSorted = False
        OnListSorted(New EventArgs)
    End Sub

    ''' <summary>
    ''' ListChanging runs before checking that oldItem is present. Handlers are swapped and the
    ''' change reported only when the inner Replace succeeds.
    ''' </summary>
    Public Function Replace(ByVal oldItem As T, ByVal newItem As T) As Boolean
        Dim e As ListChangedEventArgs = ListChangedEventArgs.GetNewReplaceItemArgs(oldItem, newItem)
        OnListChanging(e)
        If e.Cancel Then Return False
        If list.Replace(oldItem, newItem, False) Then
            ManageHandlersSingle(oldItem, False)
            ManageHandlersSingle(newItem, True)
            OnListChanged(e)
            Return True
        End If
        Return False
    End Function

    Public Function ToArray() As T()
        Return list.ToArray
    End Function

    Public Overrides Function ToString() As String
        If lName = "" Then
            Return MyBase.ToString
        Else
            Return lName
        End If
    End Function

    ''' <summary>
    ''' Sorts the inner list directly: the sort state is not set and neither sort event is raised.
    ''' </summary>
    Public Sub Sort() Implements IBindingList.Sort
        list.Sort()
    End Sub

    Public Sub Sort(ByVal comparer As Global.System.Collections.Generic.IComparer(Of T))
        list.Sort(comparer)
    End Sub

    ''' <summary>
    ''' Repeating a sort on the same property while ascending switches it to descending; any other
    ''' call sorts ascending. Sort("Name") three times gives ascending, then descending, then
    ''' ascending.
    ''' </summary>
    Public Sub Sort(propertyName As String) Implements IBindingList.Sort
        If IsSorted AndAlso propertyName = SortedPropertyName AndAlso SortDirection = ComponentModel.ListSortDirection.Ascending Then
            lSortDirection = ComponentModel.ListSortDirection.Descending
        Else
            lSortDirection = ComponentModel.ListSortDirection.Ascending
        End If
        Sort(propertyName, lSortDirection)
    End Sub

    Public Overridable Sub Sort(propertyName As String, direction As ComponentModel.ListSortDirection) Implements IBindingList.Sort
        ' Sorting while changes are ignored is refused: re-enabling triggers OnListChanged, which
        ' would re-sort or drop the sort.
        If lIgnoreChanges Then Throw New Exception("You should not sort while IgnoreChanges is set to True because the sort will be removed once IgnoreChanges is set to False.")
        ' ListSorting fires before the sort state changes, so its handlers still see the previous
        ' property and direction.
        OnListSorting(New EventArgs)
        lSortDirection = direction
        lSortedPropertyName = propertyName
        list.SortStacked(lSortedPropertyName, lSortDirection)
        lIsSorted = True
        If lIgnoreChanges = False Then
            OnListSorted(New EventArgs)
        End If
    End Sub


End Class
