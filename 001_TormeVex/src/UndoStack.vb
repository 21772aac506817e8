' Keeps the undo and redo history for a CadPanel as two stacks of UndoSet. Changes gather in the
' current set until PlaceUndoMark pushes it onto the undo stack. Undo pops a set, reverses it
' against the named-item dictionaries and the current entity list, and pushes the inverse set it
' built while reversing onto the redo stack; Redo does the same with the stacks swapped, so a step
' can move back and forth between them. Both suspend drawing and undo recording while they work
' and put the panel flags back afterwards.
Imports MainClassLibrary

Public Class UndoStack

#Region " Member Variables"
    Private lCadPanel As CadPanel

    ''' <summary>
    ''' Gathers changes since the last mark; Undo and Redo neither read nor reset it.
    ''' </summary>
    Private lCurrentUndoSet As UndoSet
    ''' <summary>
    ''' Each set on the redo stack is the inverse of the undo it came from, which is why Redo can
    ''' apply it with the same logic Undo uses.
    ''' </summary>
    Private rStack As New Stack(Of UndoSet)()
    Private uStack As New Stack(Of UndoSet)()
#End Region

#Region " Properties"
    Public ReadOnly Property CountRedo() As Integer
        Get
            Return rStack.Count
        End Get
    End Property
    Public ReadOnly Property CountUndo() As Integer
        Get
            Return uStack.Count
        End Get
    End Property
    ''' <summary>
    ''' Callers should check CountRedo first, since Peek on an empty stack throws.
    ''' </summary>
    Public ReadOnly Property CurrentRedoSet() As UndoSet
        Get
            Return rStack.Peek  'will throw error if empty
        End Get
    End Property
    Public ReadOnly Property CurrentUndoSet() As UndoSet
        Get
            Return lCurrentUndoSet
        End Get
    End Property
#End Region

#Region " Public Methods"

    ''' <summary>
    ''' Drops all history and any unmarked changes held in the current set.
    ''' </summary>
    Public Sub Clear()
        lCurrentUndoSet = New UndoSet
        rStack.Clear()
        uStack.Clear()
    End Sub

    Public Sub New(ByVal cp As CadPanel)
        lCadPanel = cp
        lCurrentUndoSet = New UndoSet
    End Sub
    ''' <summary>
    ''' Names the pending set, so a modifier name of "Move" later yields "Undo (Move) complete",
    ''' then starts a new set; clearing the redo stack means any newly marked step discards the
    ''' history that was undone.
    ''' </summary>
    Public Sub PlaceUndoMark(ByVal modifierName As String)
        ' reinitialise
        lCurrentUndoSet.ModifierName = modifierName
        uStack.Push(lCurrentUndoSet)
        lCurrentUndoSet = New UndoSet
        rStack.Clear()
    End Sub
    ''' <summary>
    ''' Discards the newest undo set without reversing its changes; the redo stack is untouched and
    ''' an empty stack is left as it is.
    ''' </summary>
    Public Sub RemoveLast()
        If uStack.Count > 0 Then uStack.Pop()
    End Sub
    Public Sub Redo(Optional ByRef msg As String = "")

        If rStack.Count = 0 Then
            msg = "Nothing to redo"
            Exit Sub
        End If
        ' The caller's SuppressDraw value is kept so that drawing already suppressed stays
        ' suppressed and no Regen runs at the end.
        Dim suppressDraw As Boolean = lCadPanel.SuppressDraw
        If Not suppressDraw Then lCadPanel.SuppressDraw = True
        Dim redoSet As UndoSet = rStack.Pop  ' this is the set already applied
        Dim undoSet As New UndoSet  ' this will be created and put on the uStack
        undoSet.ModifierName = redoSet.ModifierName
        Dim suppressUndo As Boolean = lCadPanel.SuppressUndo

        lCadPanel.SuppressUndo = True ' so redo doesn't add to undo stack

        For Each parentDict As IReferenceDictionary In redoSet.ParentDictionaries
            parentDict.Open()
            Dim items As ReadOnlyList(Of IReference)
            Dim otherItems As ReadOnlyList(Of IReference)

            ' so when we redo, the original added items have to be removed,
            ' and the original removed items are added
            items = redoSet.AddedItems(parentDict)
            If items.Count > 0 Then
                parentDict.RemoveRange(items)
                undoSet.AddRemoved(parentDict, items)
            End If
            items = redoSet.RemovedItems(parentDict)
            If items.Count > 0 Then
                parentDict.AddRange(items)
                undoSet.AddAdded(parentDict, items)
            End If
            items = redoSet.ModifiedItems(parentDict)
            If items.Count > 0 Then
                otherItems = redoSet.UnmodifiedClonedItems(parentDict)
                For i = 0 To items.Count - 1
                    Dim item As IReference = items(i)
                    ' Recording the item before MatchTo lets the new set clone its current state,
                    ' so the next Undo can return to it.
                    undoSet.AddModified(parentDict, item)
                    item.Open()
                    item.MatchTo(otherItems(i))
                    item.Close()
                Next
            End If
            parentDict.Close()
        Next


        ' now do the same for entities:

        lCadPanel.CurrentEntityList.Open()
        ' addedEntities should be removed
        If redoSet.AddedEntities.Count > 0 Then
            lCadPanel.DeselectEntities(redoSet.AddedEntities, True)
            lCadPanel.CurrentEntityList.RemoveRange(redoSet.AddedEntities)
            undoSet.AddRemoved(redoSet.AddedEntities)
        End If
        ' removedEntities should be added
        If redoSet.RemovedEntities.Count > 0 Then
            lCadPanel.CurrentEntityList.AddRange(redoSet.RemovedEntities)
            undoSet.AddAdded(redoSet.RemovedEntities)
        End If
        If redoSet.ModifiedEntities.Count > 0 Then
            ' modifiedEntities methods will reset any previous changes
            For Each pair As KeyValuePair(Of eEntity, UndoEntityChangeArgs) In redoSet.ModifiedEntities
                ' AddModified runs before Undo so the inverse set captures the entity as it is
                ' now; swapping them would capture the restored state and make the next Undo
                ' change nothing.
                undoSet.AddModified(pair.Key)
                pair.Value.Undo()
            Next
        End If
        lCadPanel.CurrentEntityList.Close()
        uStack.Push(undoSet)
        If Not suppressUndo Then lCadPanel.SuppressUndo = False
        If redoSet.ModifierName = "" Then
            msg = "Redo complete"
        Else
            msg = "Redo (" & redoSet.ModifierName & ") complete"
        End If
        lCadPanel.SuppressDraw = suppressDraw
        If Not suppressDraw Then lCadPanel.Regen()
    End Sub
    ''' <summary>
    ''' Example: a step that added entity A and removed entity B is undone by removing A and adding
    ''' B back, and the redo set records A as removed and B as added, so Redo removes A and adds B
    ''' again.
    ''' </summary>
    Public Sub Undo(Optional ByRef msg As String = "")

        If uStack.Count = 0 Then
            msg = "Nothing to Undo"
            Exit Sub
        End If

        Dim suppressDraw As Boolean = lCadPanel.SuppressDraw
        If Not suppressDraw Then lCadPanel.SuppressDraw = True

        Dim undoSet As UndoSet = uStack.Pop
        Dim redoSet As New UndoSet

        redoSet.ModifierName = undoSet.ModifierName

        Dim suppressUndo As Boolean = lCadPanel.SuppressUndo
        lCadPanel.SuppressUndo = True ' so undo doesn't add to undo stack

        For Each parentDict As IReferenceDictionary In undoSet.ParentDictionaries
            parentDict.Open()
            Dim items As ReadOnlyList(Of IReference)
            Dim otherItems As ReadOnlyList(Of IReference)

            'so when we undo, the original added items have to be removed,
            'and the original removed items are added
            items = undoSet.AddedItems(parentDict)
            If items.Count > 0 Then
                parentDict.RemoveRange(items)
                redoSet.AddRemoved(parentDict, items)
            End If
            items = undoSet.RemovedItems(parentDict)
            If items.Count > 0 Then
                parentDict.AddRange(items)
                redoSet.AddAdded(parentDict, items)
            End If
            items = undoSet.ModifiedItems(parentDict)
            If items.Count > 0 Then
                otherItems = undoSet.UnmodifiedClonedItems(parentDict)
                ' Each item is matched to the clone at the same index, returning it to the state
                ' saved when it was first marked modified.
                For i = 0 To items.Count - 1
                    Dim item As IReference = items(i)
                    redoSet.AddModified(parentDict, item)
                    item.Open()
                    item.MatchTo(otherItems(i))
                    item.Close()
                Next
            End If
            parentDict.Close()
        Next

        ' now do the same for entities:

        lCadPanel.CurrentEntityList.Open()
        ' addedEntities should be removed
        If undoSet.AddedEntities.Count > 0 Then
            lCadPanel.DeselectEntities(undoSet.AddedEntities, True)
            lCadPanel.CurrentEntityList.RemoveRange(undoSet.AddedEntities)

            redoSet.AddRemoved(undoSet.AddedEntities)
        End If

        ' removedEntities should be added
        If undoSet.RemovedEntities.Count > 0 Then
            lCadPanel.CurrentEntityList.AddRange(undoSet.RemovedEntities)
            redoSet.AddAdded(undoSet.RemovedEntities)
        End If

        If undoSet.ModifiedEntities.Count > 0 Then
            ' modifiedEntities methods will reset any previous changes

            For Each pair As KeyValuePair(Of eEntity, UndoEntityChangeArgs) In undoSet.ModifiedEntities
                ' Same order as in Redo: the entity is recorded for the redo set before its undo
                ' arguments restore it.
                redoSet.AddModified(pair.Key)
                pair.Value.Undo()
            Next
        End If
        lCadPanel.CurrentEntityList.Close()
        ' The redo stack is only pushed, not cleared, so repeated Undo calls can be redone one by
        ' one in reverse order.
        rStack.Push(redoSet)
        ' Restores SuppressUndo only when it was off on entry, which leaves a caller's own
        ' suppression in place.
        If Not suppressUndo Then lCadPanel.SuppressUndo = False
        If undoSet.ModifierName = "" Then
            msg = "Undo complete"
        Else
            msg = "Undo (" & undoSet.ModifierName & ") complete"
        End If
        lCadPanel.SuppressDraw = suppressDraw
        ' Regen runs only when drawing was not suppressed on entry, so all the changes appear in a
        ' single redraw.
        If Not suppressDraw Then lCadPanel.Regen()
    End Sub
#End Region

End Class
