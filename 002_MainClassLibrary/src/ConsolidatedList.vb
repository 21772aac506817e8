' Presents several BindingList(Of T) sublists as one flat list for data binding, mapping a
' consolidated index to a sublist by subtracting the counts of the sublists in front of it. Whole
' sublists enter and leave through AddList, AddListRange, ReplaceList, RemoveList and Clear, which
' attach or detach SubList_Changed on each sublist's ListChanged1 event. That handler sends
' sublist changes to OnListChanged, which raises both the ComponentModel ListChanged and the
' richer ListChanged1. IgnoreChanges is pushed down to every sublist and ends with one Reset, and
' any sort is reapplied or dropped after every change depending on KeepSorted.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq

Public Class ConsolidatedList(Of T)
	Implements IBindingList
	Implements IComparer(Of T)
	Implements IEnumerable(Of T)


	#Region "**** FIELDS ****"

	''' <summary>
	''' ListChanged carries ComponentModel args for bound controls, while ListChanged1 carries this
	''' library's ListChangedEventArgs with the changed item, inner object args and replaced items.
	''' </summary>
	Public Event ListChanged As System.ComponentModel.ListChangedEventHandler Implements IBindingList.ListChanged
	Public Event ListChanged1 As ListChangedEventHandler Implements IBindingList.ListChanged1
	Public Event ListChanging As ListChangedEventHandler Implements IBindingList.ListChanging
	Public Event ListSorting As EventHandler Implements IBindingList.ListSorting
	Public Event ListSorted As EventHandler Implements IBindingList.ListSorted

	Private lIgnoreChanges As Boolean
	Private lIsSorted As Boolean
	Private lKeepSorted As Boolean
	''' <summary>
	''' Holds the args of the last change raised while notifications were on. Nothing is stored
	''' while IgnoreChanges is True.
	''' </summary>
	Private lLastListChangedArgs As ListChangedEventArgs
	''' <summary>
	''' Sublists in consolidated order. Because this is a UniqueList, AddList can reject a list that
	''' is already present.
	''' </summary>
	Protected lList As New UniqueList(Of BindingList(Of T))
	Private lName As String = "ConsolidatedList"
	Protected lSortDirection As ListSortDirection
	Protected lSortedPropertyName As String = ""

	#End Region


	#Region "**** PROPERTIES ****"

	ReadOnly Property AllowEdit As Boolean Implements IBindingList.AllowEdit
		Get
			Return True
		End Get
	End Property


	ReadOnly Property AllowNew As Boolean Implements IBindingList.AllowNew
		Get
			Return False
		End Get
	End Property

	ReadOnly Property AllowRemove As Boolean Implements IBindingList.AllowRemove
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' Recomputed on every call by summing the sublists. The index-based members call it once and
	''' then walk the sublists again.
	''' </summary>
	ReadOnly Property Count As Integer Implements IBindingList.Count
		Get
			Dim total As Integer

			For Each subList In lList
				total += subList.Count
			Next

			Return total
		End Get
	End Property

	''' <summary>
	''' Turning the flag on sets this list's flag before the sublists' flags. Turning it off clears
	''' the sublists first and this list last, so any event a sublist raises meanwhile is dropped by
	''' SubList_Changed. Only the single Reset that follows reaches listeners.
	''' </summary>
	Property IgnoreChanges As Boolean Implements IBindingList.IgnoreChanges
		Get
			Return lIgnoreChanges
		End Get
		Set(value As Boolean)
			Dim subList As BindingList(Of T)

			If value = lIgnoreChanges Then
				Exit Property

			ElseIf value = True Then
				lIgnoreChanges = value

				For Each subList In lList
					subList.IgnoreChanges = value
				Next

			Else
				For Each subList In lList
					subList.IgnoreChanges = value
				Next

				lIgnoreChanges = value

				Me.OnListChanged(ListChangedEventArgs.GetNewResetArgs)
			End If
		End Set
	End Property

	ReadOnly Property IsFixedSize As Boolean Implements IList.IsFixedSize
		Get
			Return False
		End Get
	End Property

	ReadOnly Property IsReadOnly As Boolean Implements IBindingList.IsReadOnly
		Get
			Return False
		End Get
	End Property

	ReadOnly Property IsSorted As Boolean Implements IBindingList.IsSorted
		Get
			Return lIsSorted
		End Get
	End Property

	ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
		Get
			Throw New NotSupportedException
		End Get
	End Property

	''' <summary>
	''' Walks the sublists, adding their counts to l until the next sublist would pass index. For
	''' example, with counts 3, 2 and 4, index 4 stops at the second sublist with l = 3, which gives
	''' local position 1.
	''' </summary>
	Public Property Item(index As Integer) As Object Implements IList.Item
		Get
			Dim l As Integer = 0
			Dim i As Integer = 0

			If index >= Me.Count Then
				Throw New IndexOutOfRangeException

			Else
				While l + lList.Item(i).Count <= index
					l += lList.Item(i).Count
					i += 1
				End While

				Return lList.Item(i).Item(index - l)
			End If
		End Get
		Set(value As Object)
			Dim l As Integer = 0
			Dim i As Integer = 0

			If index >= Me.Count Then
				Throw New IndexOutOfRangeException

			Else
				While l + lList.Item(i).Count <= index
					l += lList.Item(i).Count
					i += 1
				End While

				' The new value goes through the sublist's Replace, so the sublist can raise its
				' own replace notification and pass it up through SubList_Changed.
				lList.Item(i).Replace(lList.Item(i).Item(index - l), CType(value, T))
			End If
		End Set
	End Property

	ReadOnly Property ListCount As Integer
		Get
			Return lList.Count
		End Get
	End Property

	''' <summary>
	''' The setter goes through ReplaceList, so the event handler moves from the old sublist to the
	''' new one.
	''' </summary>
	Public Property ListItem(index As Integer) As BindingList(Of T)
		Get
			Return lList.Item(index)
		End Get
		Set(value As BindingList(Of T))
			Me.ReplaceList(lList.Item(index), value)
		End Set
	End Property

	Public Property KeepSorted As Boolean
		Get
			Return lKeepSorted
		End Get
		Set(value As Boolean)
			lKeepSorted = value
		End Set
	End Property

	ReadOnly Property LastListChangedArgs As ListChangedEventArgs Implements IBindingList.LastListChangedArgs
		Get
			Return lLastListChangedArgs
		End Get
	End Property

	ReadOnly Property Name As String Implements IBindingList.Name
		Get
			Return lName
		End Get
	End Property

	ReadOnly Property SortDirection As ListSortDirection Implements IBindingList.SortDirection
		Get
			Return lSortDirection
		End Get
	End Property

	ReadOnly Property SortProperty As PropertyDescriptor Implements IBindingList.SortProperty
		Get
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property SortedPropertyName As String Implements IBindingList.SortedPropertyName
		Get
			Return lSortedPropertyName
		End Get
	End Property

	ReadOnly Property SupportsChangeNotification As Boolean Implements IBindingList.SupportsChangeNotification
		Get
			Return True
		End Get
	End Property

	ReadOnly Property SupportsSearching As Boolean Implements IBindingList.SupportsSearching
		Get
			Return False
		End Get
	End Property

	ReadOnly Property SupportsSorting As Boolean Implements IBindingList.SupportsSorting
		Get
			Return True
		End Get
	End Property

	ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
		Get
			Throw New NotSupportedException
		End Get
	End Property

	#End Region


	#Region "**** METHODS ****"

	''' <summary>
	''' Single items cannot be added here because no sublist is chosen for them. Items enter through
	''' a sublist or Insert, and whole lists enter through AddList.
	''' </summary>
	Public Overloads Function Add(ByRef item As BindingList(Of T)) As Boolean
		Throw New NotSupportedException("Add method is ambiguous for consolidated list.")
	End Function

	Public Function Add1(value As Object) As Integer Implements IList.Add
		Throw New NotSupportedException("Add method is ambiguous for consolidated list.")
	End Function

	Public Sub AddIndex([property] As PropertyDescriptor) Implements IBindingList.AddIndex
		Throw New NotSupportedException
	End Sub

	''' <summary>
	''' Adds a list to the consolidated list.
	''' </summary>
	''' <param name="item"></param>
	''' <returns>True if the list was added.</returns>
	''' <remarks>If the list already exists in the collection
	''' or one of its items already exists in another list
	''' in the collection, the list will not be added.</remarks>
	Public Function AddList(ByRef item As BindingList(Of T)) As Boolean

		' The handler is attached and Reset is raised only when lList accepts the list, so a
		' rejected list gets no subscription.
		AddList = lList.Add(item)

		' do tasks if items were added
		If AddList = True Then
			ManageHandlersSingle(True, item)

			' notify list change to listeners
			OnListChanged(ListChangedEventArgs.GetNewResetArgs)

		End If
	End Function

	Public Function AddListRange(items As IEnumerable) As UniqueList(Of BindingList(Of T))

		' items must cast to IEnumerable(Of BindingList(Of T)). Reset is raised before the
		' handlers are attached, even when nothing was added. Handlers are then attached to each
		' list in the collection that AddRange returns.
		AddListRange = lList.AddRange(CType(items, IEnumerable(Of BindingList(Of T))))

		OnListChanged(ListChangedEventArgs.GetNewResetArgs)
		ManageHandlers(True, AddListRange)

	End Function

	Public Function AddNew() As Object Implements IBindingList.AddNew
		Throw New NotSupportedException
	End Function

	Public Function AddRange(items As IEnumerable) As UniqueList(Of BindingList(Of T))
		Throw New NotSupportedException("AddRange method is ambiguous for consolidated list.")
	End Function

	Public Sub ApplySort([property] As PropertyDescriptor, direction As ListSortDirection) Implements IBindingList.ApplySort
		Throw New NotSupportedException
	End Sub

	Public Sub Clear() Implements IList.Clear
		' Handlers are removed before the collection is emptied, so the dropped sublists stop
		' forwarding events. Their own items are left untouched.
		ManageHandlers(False, lList)

		lList.Clear()
		OnListChanged(ListChangedEventArgs.GetNewResetArgs)
	End Sub

	''' <summary>
	''' Reads the property named by lSortedPropertyName from both items through
	''' Reflection.GetPropertyValue and compares them as IComparable. Descending negates the result.
	''' With no sort property, every pair compares as equal.
	''' </summary>
	Public Function Compare(x As T, y As T) As Integer Implements IComparer(Of T).Compare
		Dim xType As Type
		Dim xValue As IComparable
		Dim yValue As IComparable

		If lSortedPropertyName = "" Then Return 0

		xType = x.GetType
		xValue = CType(Reflection.GetPropertyValue(x, lSortedPropertyName), IComparable)
		yValue = CType(Reflection.GetPropertyValue(y, lSortedPropertyName), IComparable)

		If lSortDirection = ListSortDirection.Ascending Then
			Return xValue.CompareTo(yValue)
		Else
			Return -xValue.CompareTo(yValue)
		End If
	End Function

	Public Function Contains(item As Object) As Boolean Implements IList.Contains
		For Each l In lList
			If l.Contains(item) Then Return True
		Next

		Return False
	End Function

	Public Function ContainsList(list As BindingList(Of T)) As Boolean
		Return lList.Contains(list)
	End Function

	''' <summary>
	''' Copies each sublist into its own block in the array and moves the start past that block. For
	''' example, counts 3 and 2 fill slots 0 to 2 and then 3 to 4 from index 0.
	''' </summary>
	Public Sub CopyTo(a As Array, index As Integer) Implements ICollection.CopyTo
		For Each l In lList
			l.CopyTo(a, index)
			index += l.Count
		Next
	End Sub

	Public Function Find([property] As PropertyDescriptor, key As Object) As Integer Implements IBindingList.Find
		Throw New NotSupportedException
	End Function

	''' <summary>
	''' Counts positions through the consolidated enumerator and returns the first item that Equals
	''' the argument, or -1. The search is linear over every sublist.
	''' </summary>
	Public Function IndexOf(item As Object) As Integer Implements IList.IndexOf
		Dim i As Integer
		Dim ie As IEnumerator(Of T)

		Try
			ie = Me.GetEnumerator

			While ie.MoveNext
				If ie.Current.Equals(item) Then
					Return i
				End If

				i += 1
			End While

		Finally
			If ie IsNot Nothing Then
				ie.Dispose()
			End If
		End Try

		Return -1
	End Function

	''' <summary>
	''' index must be below Count. The item goes into whichever sublist holds that position now,
	''' ahead of the element already there.
	''' </summary>
	Public Sub Insert(index As Integer, item As Object) Implements IList.Insert
		Dim l As Integer = 0
		Dim i As Integer = 0

		If index >= Me.Count Then
			Throw New IndexOutOfRangeException

		Else
			While l + lList.Item(i).Count <= index
				l += lList.Item(i).Count
				i += 1
			End While

			lList.Item(i).Insert(index - l, item)
		End If
	End Sub

	''' <summary>
	''' Adds or removes a handler to the ListChanged event of the specified sublist.
	''' Care should be exercised whenn using this method.
	''' </summary>
	''' <param name="add"></param>
	''' <param name="subList"></param>
	Protected Overridable Sub ManageHandlersSingle(ByVal add As Boolean, ByVal subList As BindingList(Of T))
		If add Then
			AddHandler subList.ListChanged1, AddressOf SubList_Changed
		Else
			RemoveHandler subList.ListChanged1, AddressOf SubList_Changed
		End If
	End Sub

	''' <summary>
	''' Adds or removes a handler to the ListChanged event of each sublist in the specified 
	''' collection.  Care should be exercised.
	''' </summary>
	''' <param name="add"></param>
	''' <param name="subLists"></param>
	''' <remarks>This method is slated for removal.</remarks>
	Private Sub ManageHandlers(ByVal add As Boolean, ByVal subLists As IEnumerable)
		Dim l As BindingList(Of T)

		For Each l In subLists
			ManageHandlersSingle(add, l)
		Next
	End Sub

	Public Function Move(item As Object, newIndex As Integer) As Boolean Implements IBindingList.Move
		Throw New NotSupportedException
	End Function

	Public Sub New(name As String)
		lName = name
	End Sub

	''' <summary>
	''' Skipped while IgnoreChanges is True. Otherwise it also records e as LastListChangedArgs.
	''' </summary>
	Protected Overridable Sub OnListChanging(e As ListChangedEventArgs)
		If lIgnoreChanges Then Exit Sub

		RaiseEvent ListChanging(Me, e)
		lLastListChangedArgs = e
	End Sub

	Protected Overridable Sub OnListChanged(e As ListChangedEventArgs)
		' notify list change to listeners
		If Not lIgnoreChanges Then
			' Recorded before the events are raised, so handlers that read LastListChangedArgs see
			' this change.
			lLastListChangedArgs = e

			' ItemChanged and ReplaceItem become a ComponentModel ItemChanged. ItemChanged keeps
			' its index; a sublist's ReplaceItem args hold none, so the new item's consolidated
			' position is used. Every other kind becomes Reset with index -1, so bound controls
			' reload the whole view.
			If e.ListChangedType = Global.MainClassLibrary.ListChangedType.ItemChanged _
				OrElse e.ListChangedType = Global.MainClassLibrary.ListChangedType.ReplaceItem Then
				RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemChanged, If(e.ListChangedType = Global.MainClassLibrary.ListChangedType.ReplaceItem, Me.IndexOf(e.NewReplacingItem), e.ChangedItemIndex)))

			Else
				RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))
			End If

			RaiseEvent ListChanged1(Me, e)

			' After every change that gets through, a KeepSorted list is sorted again by the
			' stored property and direction. Any other sorted list loses its sort through
			' RemoveSort.
			If lIsSorted AndAlso lKeepSorted Then
				Me.Sort(lSortedPropertyName, lSortDirection)

			ElseIf lIsSorted = True Then
				Me.RemoveSort()
			End If
		End If
	End Sub

	Protected Overridable Sub OnListSorting(e As EventArgs)
		RaiseEvent ListSorting(Me, e)
	End Sub

	Protected Overridable Sub OnListSorted(e As EventArgs)
		RaiseEvent ListSorted(Me, e)
	End Sub

	Public Function ReadOnlyList() As ReadOnlyList(Of T)
		Throw New NotSupportedException
	End Function

	''' <summary>
	''' Removes only from the first sublist that contains the item. An item found nowhere is ignored
	''' silently.
	''' </summary>
	Public Sub Remove(item As Object) Implements IList.Remove
		For Each sublist In lList
			If sublist.Contains(item) Then
				sublist.Remove(item)
				Exit Sub
			End If
		Next
	End Sub

	Public Function RemoveList(subList As BindingList(Of T)) As Boolean
		' Handlers are detached and Reset is raised only when the sublist was really a member.
		If lList.Remove(subList) Then
			ManageHandlersSingle(False, subList)
			OnListChanged(ListChangedEventArgs.GetNewResetArgs)
			Return True
		Else
			Return False
		End If
	End Function

	Public Sub RemoveAt(index As Integer) Implements IList.RemoveAt
		Dim l As Integer = 0
		Dim i As Integer = 0

		If index >= Me.Count Then
			Throw New IndexOutOfRangeException

		Else
			While l + lList.Item(i).Count <= index
				l += lList.Item(i).Count
				i += 1
			End While

			lList.Item(i).RemoveAt(index - l)
		End If
	End Sub

	Public Sub RemoveIndex([property] As PropertyDescriptor) Implements IBindingList.RemoveIndex
		Throw New NotSupportedException
	End Sub

	''' <summary>
	''' Notifications are off while items are removed, so the sublists' own removal events are
	''' dropped. Setting IgnoreChanges back to False raises one Reset. items is enumerated once per
	''' sublist, so it must allow repeated enumeration and its elements must cast to T.
	''' </summary>
	Public Function RemoveRange(items As IEnumerable) As Integer Implements IBindingList.RemoveRange
		Dim itemList As New List(Of T)
		Dim childCount As Integer

		Me.IgnoreChanges = True

		For Each p In lList
			itemList.Clear()

			For Each item As T In items
				If p.Contains(item) Then
					itemList.Add(item)
				End If
			Next

			childCount += p.RemoveRange(itemList)
		Next

		Me.IgnoreChanges = False
		Return childCount
	End Function

	''' <summary>
	''' Sets no direction and raises ListSorted, not ListChanged. The sublists keep whatever order
	''' they already have.
	''' </summary>
	Public Sub RemoveSort() Implements IBindingList.RemoveSort
		lSortedPropertyName = ""
		lIsSorted = False

		OnListSorted(New EventArgs)
	End Sub

	Public Function Replace(oldItem As T, newItem As T) As Boolean
		For Each list In lList
			If list.Contains(oldItem) Then
				list.Replace(oldItem, newItem)
				Return True
			End If
		Next

		Return False
	End Function

	''' <summary>
	''' Handlers move only when lList.Replace succeeds. The old list is detached before the new one
	''' is attached.
	''' </summary>
	Public Function ReplaceList(oldItem As BindingList(Of T), newItem As BindingList(Of T)) As Boolean
		ReplaceList = lList.Replace(oldItem, newItem)

		If ReplaceList Then
			' do tasks if items were added or removed
			ManageHandlersSingle(False, oldItem)
			ManageHandlersSingle(True, newItem)

			OnListChanged(ListChangedEventArgs.GetNewResetArgs)

		End If
	End Function

	Public Function ToArray() As T()
		' Sized to the total item count, so an empty consolidated list gives a zero-length array.
		Dim a((Me.Count) - 1) As T
		CopyTo(a, 0)
		Return a
	End Function

	''' <summary>
	''' Flips Ascending to Descending only when a sort is already in effect. Otherwise it sorts
	''' Ascending by the stored property name.
	''' </summary>
	Public Sub Sort() Implements IBindingList.Sort
		If IsSorted AndAlso SortDirection = ListSortDirection.Ascending Then
			lSortDirection = ListSortDirection.Descending
		Else
			lSortDirection = ListSortDirection.Ascending
		End If

		Me.Sort(lSortedPropertyName, lSortDirection)
	End Sub

	''' <summary>
	''' Calling again with the current property while ascending sorts descending. A new property, or
	''' no sort yet, starts ascending.
	''' </summary>
	Public Sub Sort(propertyName As String) Implements IBindingList.Sort
		If IsSorted AndAlso propertyName = SortedPropertyName AndAlso SortDirection = ListSortDirection.Ascending Then
			lSortDirection = ListSortDirection.Descending
		Else
			lSortDirection = ListSortDirection.Ascending
		End If

		Me.Sort(propertyName, lSortDirection)
	End Sub

	''' <summary>
	''' Each sublist is sorted on its own, so items never move between sublists. The consolidated
	''' order is sublist order first and sorted order within each sublist.
	''' </summary>
	Public Sub Sort(propertyName As String, direction As ListSortDirection) Implements IBindingList.Sort
		Dim subList As BindingList(Of T)

		If lIgnoreChanges = True Then
			Throw New Exception("You should not sort while IgnoreChanges is set to True because the sort will be removed once IgnoreChanges is set to False.")
		End If

		OnListSorting(New EventArgs)
		lSortDirection = direction
		lSortedPropertyName = propertyName

		For Each subList In lList
			subList.Sort(lSortedPropertyName, lSortDirection)
		Next

		lIsSorted = True

		If Me.lIgnoreChanges = False Then
			OnListSorted(New EventArgs)
		End If
	End Sub

	''' <summary>
	''' A sublist's ItemChanged index is local to that sublist. It is turned into a consolidated
	''' index by taking the element at that position and looking it up with IndexOf, which returns
	''' the first equal match. All other change kinds are passed on unchanged.
	''' </summary>
	Private Sub SubList_Changed(ByVal sender As Object, e As ListChangedEventArgs)
		If lIgnoreChanges Then Exit Sub

		If e.ListChangedType = ListChangedType.ItemChanged Then
			Dim parentList As BindingList(Of T)
			Dim args As ListChangedEventArgs
			Dim element As T
			Dim index As Integer

			parentList = CType(sender, BindingList(Of T))
			element = parentList.Item(e.ChangedItemIndex)
			index = Me.IndexOf(element)

			args = ListChangedEventArgs.GetNewItemChangedArgs(element, index, e.ItemChangedArgs)

			OnListChanged(args)

		Else
			OnListChanged(e)
		End If
	End Sub

	Public Function GetListEnumertor() As IEnumerator(Of BindingList(Of T))
		Return lList.GetEnumerator
	End Function

	Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
		Return New ConsolidatedListEnumerator(Me)
	End Function

	Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
		Return Me.GetEnumerator
	End Function

	#End Region

	#Region "**** CLASSES ****"
	''' <summary>
	''' Walks the sublists in order. Current returns Nothing for the item type when there is no
	''' sublist or the walk has finished.
	''' </summary>
	Public Class ConsolidatedListEnumerator
		Implements IEnumerator(Of T)


		Private consolidatedList As ConsolidatedList(Of T)
		Private currentEnumerator As IEnumerator(Of T)
		Private currentListEnumerator As IEnumerator(Of BindingList(Of T))

		Private disposedValue As Boolean = False        ' To detect redundant calls

		Public ReadOnly Property Current As T Implements IEnumerator(Of T).Current
			Get
				If currentEnumerator Is Nothing Then
					Return Nothing

				Else
					Return currentEnumerator.Current
				End If
			End Get
		End Property

		Private ReadOnly Property Current1 As Object Implements System.Collections.IEnumerator.Current
			Get
				If currentEnumerator Is Nothing Then
					Return Nothing
				Else
					Return currentEnumerator.Current
				End If
			End Get
		End Property

		''' <summary>
		''' When the current sublist runs out, this moves to the next sublist and keeps skipping
		''' empty ones until an item is found. After the last one it clears currentEnumerator, so
		''' later calls return False straight away.
		''' </summary>
		Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
			If currentEnumerator Is Nothing Then Return False

			If currentEnumerator.MoveNext Then
				Return True
			End If

			While currentListEnumerator.MoveNext
				currentEnumerator = currentListEnumerator.Current.GetEnumerator
				If currentEnumerator.MoveNext Then Return True
			End While

			currentEnumerator = Nothing
			Return False
		End Function

		Public Sub New(ByVal cl As ConsolidatedList(Of T))
			consolidatedList = cl

			Reset()
		End Sub

		''' <summary>
		''' Gets a fresh enumerator over the sublists and positions it on the first sublist. With no
		''' sublists, currentEnumerator stays Nothing and MoveNext returns False.
		''' </summary>
		Public Sub Reset() Implements System.Collections.IEnumerator.Reset
			currentListEnumerator = consolidatedList.GetListEnumertor

			If currentListEnumerator.MoveNext Then
				currentEnumerator = currentListEnumerator.Current.GetEnumerator
			Else
				currentEnumerator = Nothing
			End If
		End Sub

		' IDisposable
		Protected Overridable Sub Dispose(disposing As Boolean)
			If Not Me.disposedValue Then
			End If

			Me.disposedValue = True
		End Sub

		#Region " IDisposable Support "
		' This code added by Visual Basic to correctly implement the disposable pattern.
		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
		#End Region
	End Class

	#End Region


End Class
