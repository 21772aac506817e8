''' <summary>
''' A list whose Add, Insert and Replace can refuse items already present. These members shadow the
''' base ones, so a call through a System.Collections.Generic.List(Of T) reference reaches the base
''' versions, which have no uniqueness option.
''' </summary>
Public Class List(Of T) : Inherits System.Collections.Generic.List(Of T)

    ''' <summary>
    ''' Returns False only when OnlyIfUnique is set and an equal item is already present. An
    ''' unconditional add always returns True.
    ''' </summary>
    Public Shadows Function Add(ByVal item As T, Optional ByVal OnlyIfUnique As Boolean = False) As Boolean
        'only add if the item is unique
        If OnlyIfUnique Then
            If Me.Contains(item) = False Then
                MyBase.Add(item)
                Return True
            End If
        Else 'unconditionally add
            MyBase.Add(item)
            Return True
        End If

        Return False
    End Function

    Public Sub AddParamArray(ByVal ParamArray items As T())
        MyBase.AddRange(items)
    End Sub

    ''' <summary>
    ''' This method adds a range of items, which must all be unique (i.e. not currently form part of the list. The method returns
    ''' the list of new items.
    ''' </summary>
    ''' <param name="items"></param>
    ''' <returns></returns>
    ''' <remarks>This method works by first creating a UniqueList and adding only those items which are unique. Then that list is
    ''' added to the current list via normal addrange. Not a very efficient way to do things, but as good as it gets right now.</remarks>
    Public Shadows Function AddUniqueRange(ByVal items As IEnumerable(Of T)) As UniqueList(Of T)
        ' Collecting into a UniqueList also drops repeats within items itself, not only those
        ' already in this list. For example, adding {x, y, x} to {y} adds and returns only {x}.
        Dim newItems As New UniqueList(Of T)

        For Each item As T In items
            ' Contains checks only this list, which is unchanged until the AddRange below.
            If Contains(item) = False Then newItems.Add(item)
        Next

        MyBase.AddRange(newItems)

        'boy, that is inefficient. First adding and allocating a unique list. Then copying that into the return list. Ack
        Return newItems
    End Function

    Public Function Clone() As List(Of T)
        Dim l As New List(Of T)(New T() {}) 'the blank array tells vb that you want to create a List(Of T).
        ' The copy has its own storage, so adding to or removing from one list does not change the
        ' other. For reference types the items themselves are shared.
        l.AddRange(Me)
        Return l
    End Function

    ''' <summary>
    ''' Removes every item equal to an earlier one; the first occurrence keeps its place.
    ''' </summary>
    Public Sub ClearDuplicates()
        Dim seen As New HashSet(Of T)
        RemoveAll(Function(item) Not seen.Add(item))
    End Sub

    ''' <summary>
    ''' Takes from the front, so together with Add this works as a queue. An empty list throws from
    ''' the indexer before anything is removed.
    ''' </summary>
    Public Function Dequeue() As T
        Dequeue = Me(0)
        RemoveAt(0)
    End Function

    ''' <summary>
    ''' Returns False and leaves the list unchanged when onlyIfUnique is set and the item is already
    ''' present.
    ''' </summary>
    Public Shadows Function Insert(ByVal index As Integer, ByVal item As T, Optional ByVal onlyIfUnique As Boolean = False) As Boolean
        'insert only if the item does not exist in the current list
        If (onlyIfUnique = False) OrElse (onlyIfUnique And Me.Contains(item) = False) Then
            MyBase.Insert(index, item)
            Insert = True
        Else
            Insert = False
        End If
    End Function

    ''' <summary>
    ''' Copies the items into the current list at a given index, adding them from first to last. If <paramref name="onlyIfUnique"/> is
    ''' true, then returns true if any of the items were inserted, otherwise returns false if the list already contains all items
    ''' </summary>
    ''' <param name="onlyIfUnique">if true, only adds items which are not already in the list</param>
    ''' <param name="items">the items to add to the list</param>
    ''' <returns>if <paramref name="onlyIfUnique"/> true and it inserted one or more items, or false if it would insert no items. Returns
    ''' true in all other cases</returns>
    ''' <remarks></remarks>
    Public Overloads Function InsertRange(ByVal onlyIfUnique As Boolean, ByVal index As Integer, ByVal items As IEnumerable(Of T)) As Boolean
        'insert only if the item does not exist in the current list
        If onlyIfUnique Then
            ' i advances only for items actually inserted, so the kept items sit together at index
            ' in their given order. For example, inserting {c, a, d} at 1 into {a, b} gives {a, c,
            ' d, b}.
            Dim i As Integer = index, hasReallyRangeAdded = False
            For Each item As T In items
                ' Contains also sees items inserted earlier in this loop, so an item repeated
                ' within items is inserted only once.
                If Contains(item) = False Then
                    MyBase.Insert(i, item)
                    i += 1
                    hasReallyRangeAdded = True
                End If
            Next
            Return hasReallyRangeAdded
        Else
            ' Returns True even when items is empty.
            MyBase.InsertRange(index, items)
            Return True
        End If
    End Function

    ''' <summary>
    ''' With countFromEnd, index counts back from the last item. In a five-item list, index 0 is
    ''' item 4 and index 1 is item 3.
    ''' </summary>
    Default Public Overloads Property Item(ByVal index As Integer, ByVal countFromEnd As Boolean) As T
        Get
            Return MyBase.Item(If(countFromEnd, Me.Count - 1 - index, index))
        End Get
        Set(ByVal value As T)
            MyBase.Item(If(countFromEnd, Me.Count - 1 - index, index)) = value
        End Set
    End Property

    Public Function Last() As T
        ' Returns Nothing on an empty list. For a value type that is its default, e.g. 0 for
        ' Integer, which cannot be told apart from a stored default.
        If Me.Count = 0 Then Return Nothing
        Return Me.Item(Me.Count - 1)
    End Function

    ''' <summary>
    ''' Moves the specified item to the new index. Returns false if the item could not be moved
    ''' </summary>
    ''' <param name="item"></param>
    ''' <param name="newIndex"></param>
    ''' <returns></returns>
    Public Function Move(ByVal item As T, ByVal newIndex As Integer) As Boolean
        ' IndexOf and Remove both find the first equal item, so only that occurrence moves.
        Dim index = IndexOf(item)
        If (index = -1) Then Return False

        'just do a remove and insert as it is easier to code then debug. I hope it is just as fast
        Remove(item)
        ' newIndex is applied after the item has been taken out, so it is the item's final
        ' position. Moving the item at 1 to 3 in a five-item list leaves it at 3.
        Insert(newIndex, item)

        Return True
    End Function

    ''' <summary>
    ''' Initialises an empty list from the array of items
    ''' </summary>
    ''' <param name="items"></param>
    ''' <remarks>This constructor is used when the parameter list is specified individually (eg: list(1, 2, 5)) or
    ''' to convert an array of items (eg: list(someArray)). For all other IEnumerables, use
    ''' the IEnumerable overload</remarks>
    Public Sub New(ByVal ParamArray items As T())
        MyBase.AddRange(items)
    End Sub

    ''' <summary>
    ''' Initialises an empty list from the IEnumerable. This constructor is used for everything apart from arrays.
    ''' </summary>
    ''' <param name="Items"></param>
    ''' <remarks>Use the paramarray constructor for creating a list from an array. This constructor is
    ''' used for everything else</remarks>
    Public Sub New(ByVal Items As System.Collections.Generic.IEnumerable(Of T))
        MyBase.AddRange(Items)
    End Sub

    ''' <summary>
    ''' Takes from the end, so together with Add this works as a stack. An empty list throws before
    ''' anything is removed.
    ''' </summary>
    Public Function Pop() As T
        Pop = Me(Me.Count - 1)
        RemoveAt(Me.Count - 1)
    End Function

    Public Function ReadOnlyList() As ReadOnlyList(Of T)
        ' The wrapper reads this list directly, so later changes to it show through the wrapper.
        Return New ReadOnlyList(Of T)(Me)
    End Function

    Public Overloads Sub Remove(ByVal item As T, ByVal removeAllOccurances As Boolean)
        If removeAllOccurances Then
            Dim index As Integer
            ' index advances only when nothing is removed, because RemoveAt shifts the next item
            ' into the same slot. For example, removing 2 from {2, 2, 3} checks index 0 twice
            ' before moving on.
            While index < Me.Count
                If (System.Collections.Generic.EqualityComparer(Of T).Default.Equals(Me(index), item)) Then
                    RemoveAt(index)
                Else
                    index += 1
                End If
            End While
        Else
            MyBase.Remove(item)
        End If
    End Sub

    ''' <summary>
    ''' Replaces one item by another. Therefore if the <paramref name="newItem"/> already exists it
    ''' will get two copies
    ''' </summary>
    ''' <param name="oldItem"></param>
    ''' <param name="newItem"></param>
    ''' <param name="onlyIfUnique">only replace <paramref name="oldItem"/> with <paramref name="newItem"/> if <paramref name="newItem"/>
    ''' is not already part of the list</param>
    ''' <returns></returns>
    Public Shadows Function Replace(ByVal oldItem As T, ByVal newItem As T, Optional ByVal onlyIfUnique As Boolean = False) As Boolean
        ' The uniqueness check comes first, so a refused replace leaves oldItem in place.
        ' Replacing an item with itself under onlyIfUnique therefore returns False.
        If onlyIfUnique AndAlso Contains(newItem) Then Return False
        Dim index = IndexOf(oldItem)
        If (index = -1) Then Return False
        ' Remove takes the first equal item, which is the one found at index, and newItem goes
        ' into that same slot.
        Remove(oldItem)
        Insert(index, newItem)
        Return True
    End Function

    ''' <summary>
    ''' Each item removes only its first equal occurrence. Items that are not in the list are
    ''' ignored.
    ''' </summary>
    Public Overloads Sub RemoveRange(ByVal items As System.Collections.IEnumerable)
        For Each thing As T In items
            MyBase.Remove(thing)
        Next
    End Sub

    ''' <summary>
    ''' Removes all items from the list whose indices are listed in <paramref name="indices"/>
    ''' </summary>
    ''' <param name="indices">an array of indices within the list.</param>
    Public Sub RemoveRangeOfIndices(ByVal indices As IEnumerable(Of Integer))
        ' All items are read before any removal, so every index refers to the list as it was on
        ' entry.
        Dim items As New ArrayList
        Dim marked(Count - 1) As Boolean
        For Each index As Integer In indices
            items.Add(Me(index))
            marked(index) = True
        Next
        For index As Integer = Count - 1 To 0 Step -1
            If marked(index) Then MyBase.RemoveAt(index)
        Next
    End Sub

    ''' <summary>
    ''' Sorts the collection in place, and in a stacked manner (see below)
    ''' </summary>
    ''' <param name="propertyName">the property to compare each object by</param>
    ''' <param name="direction">Ascending or descending sort</param>
    ''' <remarks>This method will only work for objects which can cast to IComparable(Of TValue), where
    ''' TValue is the type of the propertyname value. For other objects you can provide a custom
    ''' IComparer(Of TValue) via one of the overrided sort functions. See that object's notes for details
    ''' on this topic.</remarks>
    Public Sub SortStacked(ByVal propertyName As String, ByVal direction As ComponentModel.ListSortDirection)
        ' Needed because the first key is read from Me(0) before the loop.
        If Count = 0 Then Exit Sub
        Dim thisIndex As Integer, compareIndex As Integer, thisObject As T

        'first we store the sort values in advance to avoid a GetPropertyValue call
        'everytime we want to do a comparison. Usually the comparison functions
        'are called very often and are computationally expensive, so this 
        'will save us a lot of time.
        Dim o1 As New List(Of IComparable)(New IComparable() {})
        ' Descending multiplies each CompareTo result by -1. For example, comparing 5 with 3 gives
        ' a positive result, which becomes negative, so 5 moves ahead of 3.
        Dim direction_ As Integer = 1 : If direction = ComponentModel.ListSortDirection.Descending Then direction_ = -1
        ' o1 holds each item's key at the same index as the item, and every move below is repeated
        ' on o1 to keep it that way. Each key must convert to IComparable.
        o1.Add(Reflection.GetPropertyValue(Me(0), propertyName, Nothing, Nothing, Nothing))
        For thisIndex = 1 To Me.Count - 1
            o1.Add(Reflection.GetPropertyValue(Me(thisIndex), propertyName, Nothing, Nothing, Nothing))
            'if the item is less than the last item, then insert the item into an earlier position
            compareIndex = thisIndex - 1
            Dim thisObjectValue As IComparable = o1(thisIndex)
            'if the value is null, do not step backwards
            If thisObjectValue Is Nothing = False Then
                'if thisObjectValue is smaller than the previous item in the list, keep stepping compareindex backwards
                'so we can insert this item earlier in the sort list
                While (compareIndex >= 0) AndAlso (o1(compareIndex) Is Nothing = False) AndAlso (thisObjectValue.CompareTo(o1(compareIndex)) * direction_) < 0
                    compareIndex -= 1
                End While
            End If
            thisObject = Me(thisIndex)
            ' Removing and then inserting at compareIndex + 1 leaves the item in place when no
            ' earlier key is larger.
            Me.RemoveAt(thisIndex)
            Me.Insert(compareIndex + 1, thisObject)
            'finally remember to do the same for the stored sort values
            thisObjectValue = o1(thisIndex)
            o1.RemoveAt(thisIndex)
            o1.Insert(compareIndex + 1, thisObjectValue)
        Next

    End Sub

    ''' <summary>
    ''' Performs a stacked sort, using the item's existing CompareTo(Of T) method to perform the comparison
    ''' </summary>
    ''' <remarks>For objects which implement IComparable(Of TValue)</remarks>
    Public Sub SortStacked()
        ' T must implement IComparable(Of T), because each item is converted to it on assignment
        ' below. Only a strict < 0 moves an item back, so equal items keep their order. Lists of
        ' zero or one item are left untouched.
        Dim thisIndex As Integer, compareIndex As Integer, thisObject As System.IComparable(Of T)
        For thisIndex = 1 To Count - 1
            'if the item is less than the last item, then insert the item into an earlier position
            compareIndex = thisIndex - 1
            thisObject = Me(thisIndex)
            While compareIndex >= 0 AndAlso thisObject.CompareTo(Me(compareIndex)) < 0
                compareIndex -= 1
            End While
            Me.RemoveAt(thisIndex)
            Me.Insert(compareIndex + 1, thisObject)
        Next
    End Sub

    ''' <summary>
    ''' Performs a stacked sort, using the provided IComparer() object to perform the comparison
    ''' </summary>
    ''' <remarks>Use this overload for compound objects, which don't implement their own comparers,
    ''' but where an IComparer has been constructed for that specific purpose</remarks>
    Public Sub SortStacked(ByVal comparer As System.Collections.Generic.IComparer(Of T))
        ' Only a result below zero moves an item back, so items the comparer treats as equal keep
        ' their order.
        Dim thisIndex As Integer, compareIndex As Integer, thisObject As T
        For thisIndex = 1 To Count - 1
            'if the item is less than the last item, then insert the item into an earlier position
            compareIndex = thisIndex - 1
            thisObject = Me(thisIndex)
            While compareIndex >= 0 AndAlso comparer.Compare(thisObject, Me(compareIndex)) < 0
                compareIndex -= 1
            End While
            Me.RemoveAt(thisIndex)
            Me.Insert(compareIndex + 1, thisObject)
        Next
    End Sub

    ''' <summary>
    ''' Performs a stacked sort on this object and also a constrained list. The constrained list
    ''' only checks equality, i.e. makes sure the objects are at the same indices both before
    ''' and after the sort in both lists.
    ''' </summary>
    ''' <param name="constrainedList">a list of objects whose indices must coincide with this one, before
    ''' and after it is sorted.</param>
    ''' <remarks>The constrained list does not need to be of type \(T), in factit can be of any type. The only
    ''' constraint is that the constrained list and this list (the primary list) must have the same
    ''' length.</remarks>
    Public Sub SortStacked(ByVal constrainedList As System.Collections.IList)
        ' T must implement IComparable(Of T). constrainedList must hold at least Count items.
        ' Entries 0 to Count - 1 are moved exactly as this list's items are, and any entries
        ' beyond those are untouched.
        Dim thisIndex As Integer, compareIndex As Integer, thisObject As System.IComparable(Of T), constrainedObject As Object
        For thisIndex = 1 To Count - 1
            'if the item is less than the last item, then insert the item into an earlier position
            compareIndex = thisIndex - 1
            thisObject = Me(thisIndex)
            ' The partner entry is read before either list changes, so it is reinserted at the
            ' same index as its item.
            constrainedObject = constrainedList(thisIndex)
            While compareIndex >= 0 AndAlso thisObject.CompareTo(Me(compareIndex)) < 0
                compareIndex -= 1
            End While
            Me.RemoveAt(thisIndex)
            constrainedList.RemoveAt(thisIndex)
            Me.Insert(compareIndex + 1, thisObject)
            constrainedList.Insert(compareIndex + 1, constrainedObject)
        Next

    End Sub

    ''' <summary>
    ''' Performs a stacked sort on this object and also a constrained list. The constrained list
    ''' only checks equality, i.e. makes sure the objects are at the same indices both before
    ''' and after the sort in both lists.
    ''' </summary>
    ''' <param name="constrainedList">a list of objects whose indices must coincide with this one, before
    ''' and after it is sorted.</param>
    ''' <remarks>The constrained list does not need to be of type \(T), in factit can be of any type. The only
    ''' constraint is that the constrained list and this list (the primary list) must have the same
    ''' length.</remarks>
    Public Sub SortStacked(ByVal comparer As System.Collections.Generic.IComparer(Of T), ByVal constrainedList As System.Collections.IList)
        Dim thisIndex As Integer, compareIndex As Integer, thisObject As T, constrainedObject As Object
        For thisIndex = 1 To Count - 1
            'if the item is less than the last item, then insert the item into an earlier position
            compareIndex = thisIndex - 1
            thisObject = Me(thisIndex)
            constrainedObject = constrainedList(thisIndex)
            While compareIndex >= 0 AndAlso comparer.Compare(thisObject, Me(compareIndex)) < 0
                compareIndex -= 1
            End While
            Me.RemoveAt(thisIndex)
            constrainedList.RemoveAt(thisIndex)
            Me.Insert(compareIndex + 1, thisObject)
            constrainedList.Insert(compareIndex + 1, constrainedObject)
        Next

    End Sub

    ''' <summary>
    ''' Performs a stacked sort on this object and also a constrained list. The constrained lists
    ''' only checks equality, i.e. makes sure the objects are at the same indices both before
    ''' and after the sort in both lists.
    ''' </summary>
    ''' <param name="constrainedLists">a comma separated list of objects whose indices must coincide with this one, before
    ''' and after it is sorted.</param>
    ''' <remarks>The constrained list does not need to be of type \(T), in factit can be of any type. The only
    ''' constraint is that the constrained list and this list (the primary list) must have the same
    ''' length.</remarks>
    Public Sub SortStacked(ByVal comparer As System.Collections.Generic.IComparer(Of T), ByVal ParamArray constrainedLists As System.Collections.IList())
        ' Every list in constrainedLists needs at least Count entries. Each is moved the same way
        ' right after this list, so all stay aligned by index. With no lists passed, this sorts
        ' like the comparer-only overload.
        Dim thisIndex As Integer, compareIndex As Integer, thisObject As T, constrainedObjects As System.Collections.IList, constrainedObjectValue As Object

        For thisIndex = 1 To Count - 1
            'if the item is less than the last item, then insert the item into an earlier position
            compareIndex = thisIndex - 1
            thisObject = Me(thisIndex)
            While compareIndex >= 0 AndAlso comparer.Compare(thisObject, Me(compareIndex)) < 0
                compareIndex -= 1
            End While
            Me.RemoveAt(thisIndex)
            Me.Insert(compareIndex + 1, thisObject)
            'finally remember to do the same for the constrained list
            For Each constrainedObjects In constrainedLists
                ' Read at thisIndex before removal, which matches where this list's item was.
                constrainedObjectValue = constrainedObjects(thisIndex)
                constrainedObjects.RemoveAt(thisIndex)
                constrainedObjects.Insert(compareIndex + 1, constrainedObjectValue)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Matching items are kept in their original order.
    ''' </summary>
    Public Shared Function FilteredList(ByVal objects As IEnumerable(Of T), ByVal match As Predicate(Of T)) As List(Of T)
        Dim l As New List(Of T)(New T() {})
        For Each obj In objects
            If match.Invoke(obj) Then l.Add(obj)
        Next
        Return l
    End Function

    ''' <summary>
    ''' Filters the list of objects using the criteria specified in the propertyname and validvalues list,
    ''' returning an IList(Of T) containing the results of the filter. 
    ''' </summary>
    ''' <param name="propertyName">The propertyname to test. Must exist in the datatype. Has to be public</param>
    ''' <param name="validValues">The propertyname value must equal one of these values in order to 'pass' the filter.</param>
    ''' <returns></returns>
    ''' <remarks>This code is quite inefficient, both in runtime speed and also
    ''' in coding. To optimise it, use the lambda version of this code, which
    ''' is both faster and has better type-checking</remarks>
    Public Shared Function FilteredList(ByVal objects As IEnumerable(Of T), ByVal propertyName As String, ByVal ParamArray validValues As Object()) As List(Of T)
        'the default result
        Dim result As New List(Of T)(New T() {})

        'cycle through all of the objects and any objects which have the correct propertyname value, copy across to the list
        For Each obj In objects
            ' An object is added once for each valid value it equals, so repeated valid values add
            ' it more than once. The property is read again for every valid value.
            For Each validValue In validValues
                ' The = on two Object values is evaluated at run time on their actual types.
                If Reflection.GetPropertyValue(obj, propertyName, Nothing, Nothing, Nothing) = validValue Then result.Add(obj)
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing, the default of T, when no object matches or objects is empty.
    ''' </summary>
    Public Shared Function FilterFirst(ByVal objects As IEnumerable(Of T), ByVal propertyName As String, ByVal ParamArray validValues As Object()) As T
        'cycle through all of the objects and return the first object which has the correct propertyname value
        For Each obj As Object In objects
            For Each validValue In validValues
                If Reflection.GetPropertyValue(obj, propertyName, Nothing, Nothing, Nothing) = validValue Then Return obj
            Next
        Next
    End Function

    ''' <summary>
    ''' Performs a filter on a list of objects and returns a boolean value indicating whether any objects
    ''' passed the filter, or not, as specified by <paramref name="filterOption"/>
    ''' </summary>
    ''' <param name="objects">the list of objects to filter</param>
    ''' <param name="filterOption">How to return the final filtered value. Must be a member of the FilterOptionEnum object</param>
    ''' <param name="propertyName">the property/propertyname in propertyName corresponding to the list of objects to filter on</param>
    ''' <param name="validValues">the valid values for the propertyname property/propertyname</param>
    ''' <returns>
    ''' Depending on the filteroption specified returns a boolean value indicating whether all objects, no objects or some but not all
    ''' objects passed the test on their propertyname.
    ''' </returns>
    Public Shared Function FilterPassed(ByVal objects As IEnumerable(Of T), ByVal filterOption As FilterOptionEnum, ByVal propertyName As String, ByVal ParamArray validValues As Object()) As Boolean
        ' An unlisted filterOption falls through and the function returns False. With objects
        ' empty, TrueForAll and TrueForNone return True and TrueForSome returns False.
        Select Case filterOption

            Case FilterOptionEnum.TrueForAll
                'return result is true unless at least one object fails the filter
                Dim thisResult As Boolean

                'loop through each object and test it against each valid value. If it fails the filter then stop processing and return a false result
                For Each obj As Object In objects
                    ' With validValues empty no object can match, so TrueForAll fails on the first
                    ' object.
                    thisResult = False

                    'reset the thisresult flag for every object, then loop thru all valid values until the object matches, then move onto the next object
                    For Each validValue In validValues
                        If Reflection.GetPropertyValue(obj, propertyName, Nothing, Nothing, Nothing) = validValue Then
                            thisResult = True
                            Exit For
                        End If
                    Next
                    'if the object isn't valid, then stop processing and return a false
                    If thisResult = False Then
                        Return False
                    End If
                Next

                'if you reach here it means all objects pass
                Return True

            Case FilterOptionEnum.TrueForNone
                For Each obj As Object In objects
                    For Each validValue In validValues
                        'if we find an object which has a valid value, return false now
                        If Reflection.GetPropertyValue(obj, propertyName, Nothing, Nothing, Nothing) = validValue Then Return False
                    Next
                Next

                'if you reach there it means none of the objects have a valid value
                Return True

            Case FilterOptionEnum.TrueForSome
                For Each obj As Object In objects
                    For Each validValue In validValues
                        'if we find an object which has a valid value, return true now
                        If Reflection.GetPropertyValue(obj, propertyName, Nothing, Nothing, Nothing) = validValue Then Return True
                    Next
                Next

                'if you reach here none of the objects were found to have the valid value
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Returns a unique list containing what's passed in
    ''' </summary>
    Public Shared Function UniqueList(ByVal items As IEnumerable(Of T)) As UniqueList(Of T)
        ' Repeats are dropped, keeping the first occurrence of each.
        Dim l As New UniqueList(Of T)
        For Each item As T In items
            l.Add(item)
        Next
        Return l
    End Function


End Class
