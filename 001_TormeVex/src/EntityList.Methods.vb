' Holds entities in a list whose order is the draw order: index 0 is drawn first and the last
' index last. It issues unique handles, keeps a cached extents box, and supplies a spatial index
' that is kept current through the list's own events. Every add or remove takes one internal path:
' the list must be open, ListChanging may cancel, the list changes under lockingObject, handles
' and handlers are wired or unwired, and then ListChanged is raised. Close recomputes the extents
' and raises Closed, which starts indexing of queued entities. The shared draw order methods
' reorder the list and renumber every entity, and Read chooses a reader by file version.
Imports System.Windows.Forms
Imports MainClassLibrary
Imports MainClassLibrary.IO1
Imports MainClassLibrary.Reflection

Partial Public Class EntityList

#Region " PUBLIC METHODS "

    ''' <summary>
    ''' Wraps the single entity in a one-item list so it takes the same cancellable path as a bulk
    ''' add; returns False when a ListChanging handler cancels.
    ''' </summary>
    Public Function Add(e As eEntity) As Boolean
        Return AddRangeInternal(New List(Of eEntity)({e}))
    End Function

    ''' <summary>
    ''' Each item is converted to IeEntity during enumeration, so an item of another type throws
    ''' before anything is added.
    ''' </summary>
    Public Function AddRange(entities As IEnumerable) As Boolean

        'possible future task: this is a good place to put optimized code for adding entities in bulk.

        Dim lst As New List(Of eEntity)({})
        For Each e As IeEntity In entities
            lst.Add(e, False)
        Next e
        Return AddRangeInternal(lst)

    End Function

    ''' <summary>
    ''' Throws unless Open was called first. The entities actually added are the ones in the event
    ''' args' ItemsAddedOrRemoved, not lst itself. A cancelled ListChanging leaves the list, handles
    ''' and draw order untouched.
    ''' </summary>
    Protected Overridable Function AddRangeInternal(lst As IEnumerable(Of eEntity)) As Boolean

        If IsOpen = False Then
            Throw New Exception("EntityList is not Open; use 'Open' first.")
        End If

        Dim listChangeArgs As ListChangedEventArgs = ListChangedEventArgs.GetNewAddItemArgs(lst)
        OnListChanging(listChangeArgs)

        If listChangeArgs.Cancel Then
            Return False
        Else
            ' Checks only when a debugger is attached; an invalid entity then throws before the
            ' list is changed.
            ValidateEnts(listChangeArgs.ItemsAddedOrRemoved)
            Dim e As eEntity
            ' Taken so that code holding the same lock, such as the spatial index copying the
            ' whole list into its queue, never sees a half-appended list.
            SyncLock lockingObject
                list.AddRange(listChangeArgs.ItemsAddedOrRemoved)
            End SyncLock
            For Each e In listChangeArgs.ItemsAddedOrRemoved
                ' Assigns the handle and the owning list and subscribes to the entity's events
                ' before ListChanged, so listeners see entities that already have handles.
                ManageHandlers(e, True) 'setting the entity list of the new entity
                ' New entities are numbered on from the counter: with the counter at 5, adding two
                ' entities gives them 6 and 7.
                currentDrawOrderIndex += 1
                e.lDrawOrderIndex = currentDrawOrderIndex
            Next e

            ' The spatial index reacts here by queuing the added entities.
            OnListChanged(listChangeArgs)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns at once while the cache is valid; ManageHandlers and any entity bounding box change
    ''' clear the flag. Otherwise it takes the union of all entity bounding boxes and then widens
    ''' it. With an empty list l, r, b and t stay 0, so with a scale of 100 and no padding the
    ''' result runs from -1 to 1 on both axes.
    ''' </summary>
    Protected Overridable Sub CalculateExtents()

        If extentsValid Then Exit Sub

        Dim padx As Double
        Dim pady As Double
        ' True means no entity has been seen yet; the first entity seeds all four edges.
        Dim extentsInitialized As Boolean = True
        Dim l As Double
        Dim r As Double
        Dim b As Double
        Dim t As Double

        For Each e As eEntity In list
            If extentsInitialized Then
                l = e.BoundingBox.Left
                b = e.BoundingBox.Bottom
                r = e.BoundingBox.Right
                t = e.BoundingBox.Top
                extentsInitialized = False
            Else
                If l > e.BoundingBox.Left Then l = e.BoundingBox.Left
                If b > e.BoundingBox.Bottom Then b = e.BoundingBox.Bottom
                If r < e.BoundingBox.Right Then r = e.BoundingBox.Right
                If t < e.BoundingBox.Top Then t = e.BoundingBox.Top
            End If
        Next e

        ' Padding path example, scale 100: l = 0 and r = 20 gives a width under 100, so l becomes
        ' -50 and r 70; padx is 1.2, so the final left is -51.2 and the width 122.4.
        If AddExtentsPadding Then
            If r - l < lAnnotationScale Then
                l -= lAnnotationScale * 0.5
                r += lAnnotationScale * 0.5
            End If
            If t - b < lAnnotationScale Then
                b -= lAnnotationScale * 0.5
                t += lAnnotationScale * 0.5
            End If
            padx = Math.Abs(l - r) * 0.01
            pady = Math.Abs(b - t) * 0.01
        Else
            ' width of 0
            If l = r Then
                ' A zero width is widened by 1% of the annotation scale on each side: l = r = 10
                ' with scale 100 gives 9 to 11.
                l -= lAnnotationScale * 0.01
                r += lAnnotationScale * 0.01
            End If
            ' height of 0
            If b = t Then
                b -= lAnnotationScale * 0.01
                t += lAnnotationScale * 0.01
            End If
        End If

        ' padx and pady are still 0 on the non-padding path, so only the zero-size widening
        ' applies there.
        lExtents.SetValues(l - padx, b - pady, r - l + 2 * padx, t - b + 2 * pady)
        extentsValid = True

    End Sub

    Public Sub Clear()
        ' The entities are copied first because RemoveRangeInternal changes the list that the
        ' enumeration would otherwise walk; like any removal this throws when the list is not
        ' open.
        Dim invalidateQueue As New List(Of eEntity)(Me)
        RemoveRangeInternal(invalidateQueue)
    End Sub

    ''' <summary>
    ''' Does nothing when already closed. Closing is raised while IsOpen is still True, and the
    ''' extents are recalculated before Closed, so the spatial index, which processes its queue on
    ''' Closed, reads current extents if it has to rebuild its grid.
    ''' </summary>
    Public Overridable Sub Close()

        If lIsOpen = False Then Exit Sub
        Dim e As EventArgs = New EventArgs
        OnClosing(e)
        lIsOpen = False
        CalculateExtents()
        OnClosed(e)

    End Sub

    ''' <summary>
    ''' Returns the Boolean result of the list's Contains, boxed as Object.
    ''' </summary>
    Public Function Contains(e As eEntity) As Object
        Return list.Contains(e)
    End Function

    ''' <summary>
    ''' Marks the cached extents stale; they are recomputed on the next Close, or on Invalidate
    ''' while the list is closed.
    ''' </summary>
    Private Sub EntityBoundingBox_Changed(sender As Object, e As EventArgs)
        extentsValid = False
    End Sub

    ''' <summary>
    ''' Subscribed for every member entity; opening one while the list is closed throws, so editing
    ''' an entity needs the list open.
    ''' </summary>
    Protected Overridable Sub Entity_Opened(sender As Object, e As EventArgs)

        If lIsOpen = False Then
            Throw New Exception("EntityList is not Open; use 'Open' first.")
        End If

    End Sub

    Protected Sub ValidateEnts(entities As IEnumerable(Of eEntity))

        If Me.CadPanel.isDebuggerAttached = False Then Exit Sub

        For Each e As eEntity In entities
            If e.IsValid = False Then
                Throw New Exception("An attempt was made to add invalid entities. Entity handle, " & e.Handle.ToString & ": " & e.ValidationMessage)
            End If
        Next e

    End Sub

    ''' <summary>
    ''' Both enumerators walk the backing list in draw order, from the first drawn to the last.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of eEntity) Implements IEnumerable(Of eEntity).GetEnumerator
        Return list.GetEnumerator
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return list.GetEnumerator
    End Function

    ''' <summary>
    ''' Returns Nothing for any handle not registered, which includes 0, the handle given to removed
    ''' entities.
    ''' </summary>
    Public Function GetEntityByHandle(h As Int64) As eEntity
        If entitiesByHandle.ContainsKey(h) Then
            Return entitiesByHandle(h)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetNearbyEntities(point As Vector2d, fuzz As Double,
                                      Optional sorted As Boolean = False, Optional filter As EntityFilter = Nothing) As ReadOnlyList(Of eEntity)
        ' Like every query here, the result can also contain entities still waiting in the index
        ' queue.
        Return spacialIndex.GetNearbyEntities(point, fuzz, sorted, filter)
    End Function

    Public Function GetNearbyEntities(point0 As Vector2d, point1 As Vector2d,
                                      Optional sorted As Boolean = False, Optional filter As EntityFilter = Nothing) As ReadOnlyList(Of eEntity)
        Return spacialIndex.GetNearbyEntities(point0, point1, sorted, filter)
    End Function

    Public Function GetNearbyEntities(box As IBox,
                                      Optional sorted As Boolean = False, Optional filter As EntityFilter = Nothing) As ReadOnlyList(Of eEntity)
        Return spacialIndex.GetNearbyEntities(box, sorted, filter)
    End Function

    Public Function GetNearbyEntities(box As IBox, regenMonitor As CadPanel.RegenMonitorClass,
                                      Optional sorted As Boolean = False, Optional filter As EntityFilter = Nothing) As ReadOnlyList(Of eEntity)

        ' sorted becomes a sort limit: -1 always sorts, while 0 sorts only a result of zero
        ' entities, so unsorted queries skip the sort.
        Return spacialIndex.GetNearbyEntities(box, If(sorted, -1, 0), regenMonitor, filter)

    End Function

#End Region 'PUBLIC METHODS

#Region " PROTECTED ENTITY LIST METHODS "

    ''' <summary>
    ''' Searches upward from currentHandle for the first handle not in entitiesByHandle and wraps
    ''' from Long.MaxValue to 1, so 0 is never issued. The counter is not moved past the result;
    ''' once that handle is registered the next call skips over it. Example: with handles 1 to 3 in
    ''' use and the counter at 1, this returns 4.
    ''' </summary>
    Protected Function GetNewHandle() As Int64

        While entitiesByHandle.ContainsKey(currentHandle)
            If currentHandle = Long.MaxValue Then
                currentHandle = 1
            Else
                currentHandle += 1
            End If
        End While
        Return currentHandle

    End Function

    ''' <summary>
    ''' The index is the draw position; after any shared draw order method, lDrawOrderIndex equals
    ''' this index plus 1.
    ''' </summary>
    Public Function IndexOf(e As eEntity) As Int32
        Return list.IndexOf(e)
    End Function

    Public Sub Invalidate(e As eEntity)
        Invalidate(e, False)
    End Sub

    ''' <summary>
    ''' Entities in the middle of removal are ignored. The bounding box is recomputed by the
    ''' entity's class, and forcePutInQueue adds the entity to the spatial index queue if it is not
    ''' already there. While the list is open, extents and indexing wait for Close; while it is
    ''' closed they are brought up to date here.
    ''' </summary>
    Public Sub Invalidate(e As eEntity, forcePutInQueue As Boolean)

        If e.isBeingRemoved Then Exit Sub
        e.EntityClass.CalculateBoundingBox(e)
        If forcePutInQueue AndAlso spacialIndex.IsQueued(e) = False Then spacialIndex.QueueEntity(e)
        If IsOpen = False Then
            If extentsValid = False Then CalculateExtents()
            spacialIndex.ProcessQueue()
        End If

    End Sub

    Public Sub Invalidate(entities As IEnumerable)
        Invalidate(entities, False)
    End Sub

    ''' <summary>
    ''' Items are converted to eEntity while enumerating; if every entity is being removed, nothing
    ''' further happens.
    ''' </summary>
    Public Sub Invalidate(entities As IEnumerable, forcePutInQueue As Boolean)

        Dim invalidents As New List(Of eEntity)({})
        For Each e As eEntity In entities
            If e.isBeingRemoved = False Then
                invalidents.Add(e, False)
                e.EntityClass.CalculateBoundingBox(e)
                If forcePutInQueue AndAlso spacialIndex.IsQueued(e) = False Then spacialIndex.QueueEntity(e)
            End If
        Next e
        If invalidents.Count = 0 Then Exit Sub
        If IsOpen = False Then
            If extentsValid = False Then CalculateExtents()
            spacialIndex.ProcessQueue()
        End If

    End Sub

    ''' <summary>
    ''' Both directions mark the extents stale. Adding attaches the entity to this list with a
    ''' handle and subscribes to its bounding box and Opened events; removing reverses this and sets
    ''' the handle to 0, which spatial index queries use to skip removed entities.
    ''' </summary>
    Protected Overridable Sub ManageHandlers(ByVal e As eEntity, ByVal add As Boolean)
        extentsValid = False

        If [add] Then

            'an entity that still belongs to another entity list is removed from it first.
            If e.EntityList IsNot Me Then
                ' The other list's Remove throws if that list is not open.
                If (Not (e.EntityList Is Nothing)) AndAlso e.EntityList.Contains(e) Then
                    e.EntityList.Remove(e)
                End If
            End If

            ' While Read runs, a nonzero handle from the file is kept; Read_1_0_0_0 relies on this
            ' after setting handles itself, and a handle already registered throws.
            If isReading AndAlso e.Handle <> 0& Then

                'entities being read keep the handle stored in the file.
                If entitiesByHandle.ContainsKey(e.Handle) Then
                    Throw New Exception("Duplicate entity handle (" & e.Handle.ToString & ") for entity of type '" & e.EntityClass.Name & "'.")
                Else
                    eEntity.SetEntityList(e, Me, e.Handle)
                    entitiesByHandle.Add(e.Handle, e)
                End If

            Else

                ' Outside reading, a nonzero handle only brings up an error box; the entity is
                ' still given a new handle.
                If e.Handle <> 0& Then
                    MessageBox.Show("Handle is expected to be zero unless isReading property is True; entity handle (" &
                          e.Handle.ToString & ") for entity of type '" & e.EntityClass.Name & "'.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                eEntity.SetEntityList(e, Me, GetNewHandle)
                entitiesByHandle.Add(e.Handle, e)
            End If
            AddHandler e.BoundingBox.Changed, AddressOf EntityBoundingBox_Changed
            AddHandler e.Opened, AddressOf Entity_Opened

        Else

            ' Deselection happens before the handle is cleared, while the entity is still fully
            ' registered.
            If e.IsSelected Then lCadPanel.DeselectEntityWithoutEvent(e)
            RemoveHandler e.BoundingBox.Changed, AddressOf EntityBoundingBox_Changed
            RemoveHandler e.Opened, AddressOf Entity_Opened
            entitiesByHandle.Remove(e.Handle)
            ' The entity keeps this list as its owner, but with handle 0.
            eEntity.SetEntityList(e, Me, 0&)

        End If

    End Sub

    Protected Sub ManageHandlers(ByVal entities As IEnumerable(Of eEntity), ByVal add As Boolean)

        For Each e As eEntity In entities
            ManageHandlers(e, [add])
        Next e
    End Sub

    Protected Overridable Sub NotifySpacialIndexUpdated()

        ' Called by the spatial index worker through the panel's InvocationQueue rather than
        ' raised directly on the worker thread.
        RaiseEvent SpacialIndexUpdated(Me, New EventArgs)

    End Sub

    Protected Overridable Sub OnAnnotationScaleChanged(e As AnnotationScaleChangedEventArgs)

        RaiseEvent AnnotationScaleChanged(Me, e)

    End Sub

    Protected Overridable Sub OnClosed(e As EventArgs)

        RaiseEvent Closed(Me, e)

    End Sub

    Protected Overridable Sub OnClosing(e As EventArgs)

        RaiseEvent Closing(Me, e)

    End Sub

    Protected Overridable Sub OnDrawOrderChanged(e As DrawOrderEventArgs)

        RaiseEvent DrawOrderChanged(Me, e)

    End Sub

    Protected Overridable Sub OnListChanging(e As ListChangedEventArgs)

        ' Handlers receive the same args object that the add or remove then uses, and can set
        ' Cancel to veto the change.
        RaiseEvent ListChanging(Me, e)

    End Sub

    Protected Overridable Sub OnListChanged(e As ListChangedEventArgs)

        RaiseEvent ListChanged(Me, e)

    End Sub

    Protected Overridable Sub OnOpened(e As EventArgs)

        RaiseEvent Opened(Me, e)

    End Sub

    Public Overridable Sub Open()

        ' Calling Open again does nothing; the Opened event makes the spatial index cancel a
        ' running worker.
        If lIsOpen Then Exit Sub
        lIsOpen = True
        OnOpened(New EventArgs())

    End Sub

    Public Function ReadOnlyList() As ReadOnlyList(Of eEntity)
        Return list.ReadOnlyList
    End Function

    Public Function Remove(e As eEntity) As Int32
        ' Returns the number of entities removed, or 0 when a ListChanging handler cancels.
        Return RemoveRangeInternal(New List(Of eEntity)({e}))
    End Function

    Public Function RemoveRange(entities As IEnumerable) As Int32

        'possible future task: this is a good place to put optimized code for removing entities in bulk.

        Dim lst As New List(Of eEntity)({})
        ' As in AddRange, an item that is not an IeEntity throws before anything is removed.
        For Each e As IeEntity In entities
            lst.Add(e, False)
        Next e
        Return RemoveRangeInternal(lst)

    End Function

    ''' <summary>
    ''' Throws unless the list is open. The entities are flagged as being removed for the whole
    ''' operation, so an Invalidate call that reaches them meanwhile, for example during deselection
    ''' in ManageHandlers, returns without work. ListChanged comes last, and the spatial index then
    ''' drops the entities from its bins and queue.
    ''' </summary>
    Protected Overridable Function RemoveRangeInternal(lst As IEnumerable(Of eEntity)) As Int32

        If IsOpen = False Then
            Throw New Exception("EntityList is not Open; use 'Open' first.")
        End If

        Dim listChangeArgs As ListChangedEventArgs = ListChangedEventArgs.GetNewRemoveItemArgs(lst)
        OnListChanging(listChangeArgs)
        If listChangeArgs.Cancel Then
            Return 0
        Else
            Dim e As eEntity
            For Each e In listChangeArgs.ItemsAddedOrRemoved
                e.isBeingRemoved = True
            Next e
            SyncLock lockingObject
                ' Done under the same lock as adds, for readers of the list that hold
                ' lockingObject.
                list.RemoveRange(listChangeArgs.ItemsAddedOrRemoved)
            End SyncLock
            For Each e In listChangeArgs.ItemsAddedOrRemoved
                ManageHandlers(e, False)
            Next e
            For Each e In listChangeArgs.ItemsAddedOrRemoved
                ' The flags are cleared before ListChanged, so listeners see normal removed
                ' entities with handle 0.
                e.isBeingRemoved = False
            Next e
            OnListChanged(listChangeArgs)
            Return listChangeArgs.ItemsAddedOrRemoved.Count
        End If

    End Function

#End Region 'PROTECTED ENTITY LIST METHODS

#Region " OVERRIDDEN METHODS "

    Public Overrides Function ToString() As String
        ' Nothing when no name has been set.
        Return Me.Name
    End Function

#End Region 'OVERRIDDEN METHODS

#Region " SHARED DRAW ORDER METHODS "

    ''' <summary>
    ''' Only entities that are in the list are moved. They are ordered with
    ''' eEntity.DrawOrderComparer and then appended, so they end up drawn last in that comparer's
    ''' order while the rest keep their relative order. No ListChanging is raised and the list does
    ''' not need to be open.
    ''' </summary>
    Public Shared Sub BringToFront(ByVal eLst As EntityList, ByVal entities As IEnumerable(Of eEntity))

        Dim drawList As List(Of eEntity) = eLst.list
        Dim changedElements As New List(Of eEntity)({})
        'Moves a number of entities to the front of the display list. Only the entities that are
        'being sent to the front are sorted, not the entire list.
        Dim i As Int32
        For Each e As eEntity In entities
            If drawList.Contains(e) Then
                changedElements.Add(e, False)
            End If
        Next e

        If changedElements.Count = 0 Then Exit Sub
        changedElements.SortStacked(eEntity.DrawOrderComparer)
        SyncLock eLst.lockingObject
            drawList.RemoveRange(changedElements)
            drawList.AddRange(changedElements)
        End SyncLock
        ' Renumbers the whole list from 1: with 4 entities the indexes become 1 to 4 and the
        ' counter 4, so the next Add gives 5.
        eLst.currentDrawOrderIndex = 0
        For i = 0 To eLst.Count - 1
            eLst.currentDrawOrderIndex += 1
            eLst.list(i).lDrawOrderIndex = eLst.currentDrawOrderIndex
        Next
        eLst.OnDrawOrderChanged(New DrawOrderEventArgs(changedElements.ReadOnlyList))
    End Sub 'BringToFront

    ''' <summary>
    ''' Every entity in aboveEntities must be in the list or a plain Exception is thrown. The moved
    ''' entities are placed just after the highest of them. Example: list A,B,C,D,E, moving B above
    ''' D: insertDex is 3, B sits at 1 (at or below it), so removedBelow is 1; after removal A,C,D,E
    ''' the insert goes at 3, giving A,C,D,B,E.
    ''' </summary>
    Public Shared Sub SendAbove(ByVal eLst As EntityList, ByVal entities As IEnumerable(Of eEntity), ByVal aboveEntities As IEnumerable(Of eEntity))
        Dim insertDex As Int32

        Dim drawList As List(Of eEntity) = eLst.list
        Dim changedElements As List(Of eEntity)
        Dim i As Int32
        Dim notFirst As Boolean = True
        For Each e As eEntity In aboveEntities
            i = drawList.IndexOf(e)
            If i = -1 Then Throw New Exception()
            If notFirst = True Then
                insertDex = i
                notFirst = False
            Else
                If i > insertDex Then insertDex = i
            End If
        Next e   'defines insertDex as the largest index of the entities to be above

        ' All given entities are used here, with no check that each is in the list.
        changedElements = New List(Of eEntity)(entities)
        changedElements.SortStacked(eEntity.DrawOrderComparer)
        Dim removedBelow As Int32 = 0
        For Each e As eEntity In changedElements
            Dim j As Int32 = drawList.IndexOf(e)
            If j <> -1 AndAlso j <= insertDex Then removedBelow += 1
        Next e
        SyncLock eLst.lockingObject
            drawList.RemoveRange(changedElements)
            ' insertDex was taken before the removal, so it is shifted down by the entities removed
            ' at or below it; the result is clamped to Count.
            drawList.InsertRange(Math.Min(insertDex + 1 - removedBelow, eLst.Count), changedElements)
        End SyncLock
        eLst.currentDrawOrderIndex = 0
        For i = 0 To eLst.Count - 1
            eLst.currentDrawOrderIndex += 1
            eLst.list(i).lDrawOrderIndex = eLst.currentDrawOrderIndex
        Next
        eLst.OnDrawOrderChanged(New DrawOrderEventArgs(changedElements.ReadOnlyList))
    End Sub

    ''' <summary>
    ''' The moved entities are placed just before the lowest of underEntities, and any of those not
    ''' in the list throws. Example: A,B,C,D,E, moving D behind B: insertDex is 1, D at 3 is not
    ''' below it, so removedBelow is 0; after removal A,B,C,E the insert at 1 gives A,D,B,C,E. With
    ''' no underEntities, insertDex stays 0 and the entities go to the back.
    ''' </summary>
    Public Shared Sub SendBehind(ByVal eLst As EntityList, ByVal entities As IEnumerable(Of eEntity), ByVal underEntities As IEnumerable(Of eEntity))

        Dim insertDex As Int32

        Dim drawList As List(Of eEntity) = eLst.list

        Dim changedElements As List(Of eEntity)
        Dim i As Int32
        Dim notFirst As Boolean = True
        For Each e As eEntity In underEntities
            i = drawList.IndexOf(e)
            If i = -1 Then Throw New Exception()
            If notFirst = True Then
                insertDex = i
                notFirst = False
            Else
                If i < insertDex Then insertDex = i
            End If
        Next e   'defines insertDex as the smallest index of the entities to be under

        'next, remove the entities from the draw list and insert them at that index
        changedElements = New List(Of eEntity)(entities)
        changedElements.SortStacked(eEntity.DrawOrderComparer)
        Dim removedBelow As Int32 = 0
        For Each e As eEntity In changedElements
            Dim j As Int32 = drawList.IndexOf(e)
            ' Strictly below: an entity sitting exactly at insertDex is removed, but the target
            ' slot index does not shift.
            If j <> -1 AndAlso j < insertDex Then removedBelow += 1
        Next e
        SyncLock eLst.lockingObject
            drawList.RemoveRange(changedElements)
            ' insertDex was taken before the removal, so it is shifted down by the entities removed
            ' below it.
            drawList.InsertRange(insertDex - removedBelow, changedElements)
        End SyncLock
        eLst.currentDrawOrderIndex = 0
        For i = 0 To eLst.Count - 1
            eLst.currentDrawOrderIndex += 1
            eLst.list(i).lDrawOrderIndex = eLst.currentDrawOrderIndex
        Next
        eLst.OnDrawOrderChanged(New DrawOrderEventArgs(changedElements.ReadOnlyList))

    End Sub

    ''' <summary>
    ''' The given entities are inserted at index 0 in comparer order, so they are drawn first, and
    ''' all entities are then renumbered.
    ''' </summary>
    Public Shared Sub SendToBack(ByVal eLst As EntityList, ByVal entities As IEnumerable(Of eEntity))

        Dim drawList As List(Of eEntity) = eLst.list
        Dim changedEntities As New List(Of eEntity)(entities)
        changedEntities.SortStacked(eEntity.DrawOrderComparer)
        SyncLock eLst.lockingObject
            drawList.RemoveRange(changedEntities)
            drawList.InsertRange(0, changedEntities)
        End SyncLock
        eLst.currentDrawOrderIndex = 0
        For i As Int32 = 0 To eLst.Count - 1
            eLst.currentDrawOrderIndex += 1
            eLst.list(i).lDrawOrderIndex = eLst.currentDrawOrderIndex
        Next
        eLst.OnDrawOrderChanged(New DrawOrderEventArgs(changedEntities.ReadOnlyList))

    End Sub

    ''' <summary>
    ''' Does nothing if e1 is not in the list. ByEntityType calls this method again with AboveEntity
    ''' or BehindEntity; that nested call may raise DrawOrderChanged itself, and then this call
    ''' renumbers again and raises it once more with only e1. For AboveEntity and BehindEntity, e2
    ''' must be non-null and in the list.
    ''' </summary>
    Public Shared Sub SetDrawOrder(ByVal eLst As EntityList,
                                   ByVal e1 As eEntity,
                                   ByVal drawOrderType As DrawOrderTypeEnum,
                                   Optional e2 As eEntity = Nothing)

        Dim insertDex As Int32
        Dim drawList As List(Of eEntity) = eLst.list
        If drawList.Contains(e1) = False Then Exit Sub
        Dim changedElements As New List(Of eEntity)({})
        changedElements.Add(e1, False)
        Select Case drawOrderType
            Case EntityList.DrawOrderTypeEnum.Front
                drawList.Move(e1, eLst.Count)
            Case EntityList.DrawOrderTypeEnum.Back
                drawList.Move(e1, 0)
            Case EntityList.DrawOrderTypeEnum.ByEntityType
                Dim c As New EntityComparerByClass
                If c.Compare(e1, e2) > 0 Then
                    SetDrawOrder(eLst, e1, EntityList.DrawOrderTypeEnum.AboveEntity, e2)
                Else
                    SetDrawOrder(eLst, e1, EntityList.DrawOrderTypeEnum.BehindEntity, e2)
                End If
            Case EntityList.DrawOrderTypeEnum.BehindEntity, EntityList.DrawOrderTypeEnum.AboveEntity
                If e2 Is Nothing Then Exit Sub
                If (drawList.Contains(e1) = False) Then Exit Sub
                If (drawList.Contains(e2) = False) Then Exit Sub
                Dim i1, i2 As Int32
                i1 = drawList.IndexOf(e1)
                i2 = drawList.IndexOf(e2)
                If drawOrderType = EntityList.DrawOrderTypeEnum.AboveEntity Then
                    If i1 > i2 Then Exit Sub 'entities already in the desired draw order
                    ' e1 sits before e2 here, so removing e1 shifts e2 down to i2 - 1 and
                    ' inserting at i2 lands right after it: in A,B,C, putting A above C gives
                    ' B,C,A.
                    insertDex = i2
                ElseIf drawOrderType = EntityList.DrawOrderTypeEnum.BehindEntity Then
                    If i1 < i2 Then Exit Sub
                    ' e1 sits after e2, so e2 stays at i2 and e1 goes directly before it: in
                    ' A,B,C, putting C behind A gives C,A,B.
                    insertDex = i2
                End If
                drawList.Remove(e1)
                drawList.Insert(insertDex, e1, False)
                ' e2 is reported too, even though only e1 moved.
                changedElements.Add(e2, False)
        End Select
        eLst.currentDrawOrderIndex = 0
        For i As Int32 = 0 To eLst.Count - 1
            eLst.currentDrawOrderIndex = eLst.currentDrawOrderIndex + 1
            eLst.list(i).lDrawOrderIndex = eLst.currentDrawOrderIndex
        Next
        eLst.OnDrawOrderChanged(New DrawOrderEventArgs(changedElements.ReadOnlyList))

    End Sub

    ''' <summary>
    ''' Gathers the member entities. The anchor is the position of the one last in draw order, taken
    ''' before the group is regrouped by entity class and inserted back at that anchor. Example: in
    ''' A,B,C,D,E with B and D, where D comes last, the anchor is 3; after B and D are removed A,C,E
    ''' has 3 entries, so the group goes at index 3, after E.
    ''' </summary>
    Public Shared Sub SetDrawOrderByClass(ByVal eLst As EntityList, ByVal entities As IEnumerable(Of eEntity))

        Dim drawList As List(Of eEntity) = eLst.list
        Dim changedElements As New List(Of eEntity)({})
        Dim i As Int32
        For Each e As eEntity In entities
            If drawList.Contains(e) Then
                changedElements.Add(e, False)
            End If
        Next e
        If changedElements.Count = 0 Then Exit Sub
        changedElements.SortStacked(eEntity.DrawOrderComparer)
        Dim comp As New EntityComparerByClass
        Dim startDex As Int32 = drawList.IndexOf(changedElements.Last)
        changedElements.SortStacked(comp)
        drawList.RemoveRange(changedElements)
        ' The anchor was taken before removal, so it is clamped to the shortened list's count.
        drawList.InsertRange(Math.Min(startDex, drawList.Count), changedElements)

        eLst.currentDrawOrderIndex = 0
        For i = 0 To eLst.Count - 1
            eLst.currentDrawOrderIndex += 1
            eLst.list(i).lDrawOrderIndex = eLst.currentDrawOrderIndex
        Next
        eLst.OnDrawOrderChanged(New DrawOrderEventArgs(changedElements.ReadOnlyList))
    End Sub

#End Region 'SHARED DRAW ORDER METHODS

#Region " READ AND WRITE METHODS "

    Public Sub Read(fileVersion As Version, sr As Rdr, ioContext As IOContextEnum, ByRef header As String, ByRef errLog As String)
        isReading = True
        Try
            If fileVersion < New Version(1, 0, 1, 0) Then
                Select Case fileVersion.Revision
                    Case Is < 3
                        Read_1_0_0_0(Me, fileVersion, sr, ioContext, header, errLog)
                    Case 3
                        Read_1_0_0_3(Me, fileVersion, sr, ioContext, header, errLog)
                    Case Is < 10
                        Read_1_0_0_4(Me, fileVersion, sr, ioContext, header, errLog)
                    Case Is < 20
                        Read_1_0_0_10(Me, fileVersion, sr, ioContext, header, errLog)
                    Case Else
                        Read_1_0_0_20(Me, fileVersion, sr, ioContext, header, errLog)
                End Select
            Else
                Read_1_0_0_20(Me, fileVersion, sr, ioContext, header, errLog)
            End If
        Finally
            isReading = False
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors Write: an opening tag built from fileTag and the list name, the annotation scale,
    ''' the count, the entities, then the closing tag. The list is opened and the closing tag
    ''' searched for only when count is positive. Close runs even if the list was open before Read,
    ''' and progress events never fire because RaiseStatusEvents is always False.
    ''' </summary>
    Private Shared Sub Read_1_0_0_20(eLst As EntityList, fileVersion As Version, sr As Rdr, ioContext As IOContextEnum, ByRef header As String, ByRef errLog As String)
        sr.ReadUntilTag("<<" & fileTag.ToString & ":" & eLst.lName)
        ' Goes through the property, so a value of zero or less throws and a change raises
        ' AnnotationScaleChanged.
        eLst.AnnotationScale = Double.Parse(sr.ReadBlankLines)
        Dim count As Int32 = Int32.Parse(sr.ReadBlankLines)
        Dim e As eEntity
        If count > 0 Then
            If eLst.RaiseStatusEvents Then
                eLst.lCadPanel.OnStatusChanged(StatusEventArgs.GetStartProgressArgs("Reading entities for '" & eLst.lName & "'...", count, "", Nothing))
            End If
            eLst.Open()
            Dim readEnded As Boolean
            For i As Int32 = 1 To count
                e = eEntity.Read(sr, fileVersion, ioContext, header, eLst, errLog)
                ' A Nothing from eEntity.Read ends the read of this list: the reader skips forward
                ' to the closing tag unless the stream has ended, and the later search is skipped.
                If e Is Nothing Then
                    If sr.EndOfStream = False Then
                        header = ">>" & fileTag.ToString & ":" & eLst.lName
                        sr.ReadUntilTag(header)
                    End If
                    readEnded = True
                    Exit For
                End If
                eLst.Add(e)
                ' A cancelled read leaves the rest of the block unread, since readEnded also skips
                ' the closing tag search.
                If eLst.lCadPanel.CheckIfReadIsCanceled Then
                    readEnded = True
                    Exit For
                End If
            Next i
            If readEnded = False Then
                header = ">>" & fileTag.ToString & ":" & eLst.lName
                sr.ReadUntilTag(header)
            End If
            eLst.Close()
            If eLst.RaiseStatusEvents Then
                eLst.lCadPanel.OnStatusChanged(StatusEventArgs.GetEndProgressArgs(""))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the newest reader, except that the scale and count are assignment lines read
    ''' with ParseAssignmentString, the tags are in the older wording, and there is no cancel check.
    ''' </summary>
    Private Shared Sub Read_1_0_0_10(eLst As EntityList, fileVersion As Version, sr As Rdr, ioContext As IOContextEnum, ByRef header As String, ByRef errLog As String)
        sr.ReadUntilTag("<<Begin EntityList: " & eLst.lName)
        eLst.AnnotationScale = CDbl(ParseAssignmentString(sr.ReadLine))
        Dim count As Int32 = Int32.Parse(ParseAssignmentString(sr.ReadLine))
        If count > 0 Then
            If eLst.RaiseStatusEvents Then
                eLst.lCadPanel.OnStatusChanged(StatusEventArgs.GetStartProgressArgs("Reading entities for '" & eLst.lName & "'...", count, "", Nothing))
            End If
            eLst.Open()
            Dim e As eEntity
            Dim readEnded As Boolean
            For i As Int32 = 1 To count
                e = eEntity.Read(sr, fileVersion, ioContext, header, eLst, errLog)
                If e Is Nothing Then
                    If sr.EndOfStream = False Then
                        header = ">>End EntityList: " & eLst.lName
                        sr.ReadUntilTag(header)
                    End If
                    readEnded = True
                    Exit For
                End If
                eLst.Add(e)
            Next i
            If readEnded = False Then
                header = ">>End EntityList: " & eLst.lName
                sr.ReadUntilTag(header)
            End If
            eLst.Close()
            If eLst.RaiseStatusEvents Then
                eLst.lCadPanel.OnStatusChanged(StatusEventArgs.GetEndProgressArgs(""))
            End If
        End If
    End Sub

    ''' <summary>
    ''' No annotation scale is stored in this format. Entities that fail to read are skipped and
    ''' reading goes on, and the closing tag is always searched for once the count is positive.
    ''' </summary>
    Private Shared Sub Read_1_0_0_4(lst As EntityList, fileVersion As Version, sr As Rdr, ioContext As IOContextEnum, ByRef header As String, ByRef errLog As String)
        sr.ReadUntilTag("<<Begin EntityList: " & lst.lName)
        Dim count As Int32 = Int32.Parse(ParseAssignmentString(sr.ReadLine))
        If lst.RaiseStatusEvents Then
            lst.lCadPanel.OnStatusChanged(StatusEventArgs.GetStartProgressArgs("Reading entities for '" & lst.lName & "'...", count, "", Nothing))
        End If
        If count > 0 Then
            Dim e As eEntity
            Dim increaseArgs As StatusEventArgs = Nothing
            If lst.RaiseStatusEvents Then
                increaseArgs = StatusEventArgs.GetIncreaseArgs(1)
            End If
            lst.Open()
            For i As Int32 = 1 To count
                e = eEntity.Read(sr, fileVersion, ioContext, header, lst, errLog)
                If e IsNot Nothing Then
                    lst.Add(e)
                End If
                If lst.RaiseStatusEvents Then
                    lst.lCadPanel.OnStatusChanged(increaseArgs)
                End If
            Next i
            header = ">>End EntityList: " & lst.lName
            sr.ReadUntilTag(header)
            lst.Close()
        End If
        If lst.RaiseStatusEvents Then
            lst.lCadPanel.OnStatusChanged(StatusEventArgs.GetEndProgressArgs(""))
        End If
    End Sub

    ''' <summary>
    ''' Tags are matched by wildcard, so the list name in the file is not checked. Entities are
    ''' collected first and added in one AddRange between Open and Close, which gives a single
    ''' ListChanging and ListChanged pair.
    ''' </summary>
    Private Shared Sub Read_1_0_0_3(lst As EntityList, fileVersion As Version, sr As Rdr, ioContext As IOContextEnum, ByRef header As String, ByRef errLog As String)
        sr.ReadUntilWildCardTag("<<Begin EntityList:*", header)
        Dim count As Int32 = Int32.Parse(ParseAssignmentString(sr.ReadLine))
        If count > 0 Then
            Dim e As eEntity
            Dim readList As New List(Of eEntity)({})
            For i As Int32 = 1 To count
                e = eEntity.Read(sr, fileVersion, ioContext, header, lst, errLog)
                If e IsNot Nothing Then
                    readList.Add(e, False)
                End If
            Next i
            sr.ReadUntilWildCardTag(">>End EntityList:*", header)
            lst.Open()
            lst.AddRange(readList)
            lst.Close()
        End If
    End Sub

    ''' <summary>
    ''' No count is stored; entity blocks are read until the closing marker line. Handles are given
    ''' in sequence from the first free one: with handles 1 and 2 in use, the entities get 3, 4 and
    ''' so on. Because isReading is set, AddRange keeps them. The list must be a
    ''' Layout.LayoutEntityList or the DirectCast throws.
    ''' </summary>
    Private Shared Sub Read_1_0_0_0(lst As EntityList, fileVersion As Version, sr As Rdr, ioContext As IOContextEnum, ByRef header As String, ByRef errLog As String)
        sr.ReadUntilTag("<<Begin EntityList")
        Dim e As eEntity
        Dim readList As New List(Of eEntity)({})
        header = sr.ReadBlankLines
        Dim handle As Int64 = DirectCast(lst, Layout.LayoutEntityList).GetNewHandle
        While header <> ">>End EntityList"
            e = eEntity.Read(sr, fileVersion, ioContext, header, lst, errLog)
            If e IsNot Nothing Then
                eEntity.SetEntityList(e, lst, handle)
                handle += 1
                readList.Add(e, False)
            End If
            header = sr.ReadBlankLines
        End While
        lst.Open()
        lst.AddRange(readList)
        lst.Close()
    End Sub

    ''' <summary>
    ''' With no filter the live list is written; otherwise only entities the filter accepts. The
    ''' count written is the number actually written, which is what Read_1_0_0_20 expects, and
    ''' entities go out in draw order.
    ''' </summary>
    Public Sub Write(sw As System.IO.TextWriter, ioContext As IOContextEnum, filter As EntityFilter)
        Dim writeList As List(Of eEntity)
        If filter Is Nothing Then
            writeList = list
        Else
            writeList = New List(Of eEntity)({})
            For Each e As eEntity In Me
                If filter.Invoke(e) Then
                    writeList.Add(e, False)
                End If
            Next e
        End If
        sw.WriteLine("<<" & fileTag.ToString & ":" & lName)
        sw.WriteLine(lAnnotationScale.ToString)
        sw.WriteLine(writeList.Count.ToString)
        For Each e As eEntity In writeList
            eEntity.Write(e, sw, ioContext)
        Next e
        sw.WriteLine(">>" & fileTag.ToString & ":" & lName)
        sw.WriteLine()
    End Sub

#End Region 'READ AND WRITE METHODS

End Class 'EntityList
