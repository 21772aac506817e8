' Records one undoable step: the entities added, removed or modified, and the same three kinds of
' change for named items grouped by the dictionary that owns them. Callers fill it through the
' AddAdded, AddRemoved and AddModified overloads, and UndoStack reads a set back to reverse the
' step while building the inverse set with the same calls. A modified entity carries undo
' arguments captured at its first AddModified call. A modified item carries a clone kept at the
' same index in a parallel list, so both can later be returned to the state they had at that first
' call.
Imports MainClassLibrary

Public Class UndoSet

#Region " Member Variables"
    Private lModifierName As String = ""
    Private lAddedEntities As New List(Of eEntity)
    ''' <summary>
    ''' Keyed by entity, so only the first AddModified call for an entity in a set stores undo
    ''' arguments; later calls are ignored and the restored state is the one captured first.
    ''' </summary>
    Private lModifiedEntities As New Dictionary(Of eEntity, UndoEntityChangeArgs)
    Private lRemovedEntities As New List(Of eEntity)

    ' these item collections are keyed to parent dictionaries
    Private lAddedItems As New Dictionary(Of IReferenceDictionary, List(Of IReference))
    ''' <summary>
    ''' Items are kept in the order they were first marked modified, and the clone list for the same
    ''' dictionary grows in step, so index i in each refers to the same item.
    ''' </summary>
    Private lModifiedItems As New Dictionary(Of IReferenceDictionary, List(Of IReference))
    ''' <summary>
    ''' Every dictionary listed here has an entry, possibly empty, in all four item dictionaries;
    ''' UndoStack iterates this list, so these are the only keys the item indexers can look up
    ''' without a missing-key exception.
    ''' </summary>
    Private lParentDictionaries As New List(Of IReferenceDictionary)
    Private lRemovedItems As New Dictionary(Of IReferenceDictionary, List(Of IReference))

    ' when any modifiedItems are added, store a clone of its pre-modfied state (to be used for undo)
    Private lUnmodifiedClonedItems As New Dictionary(Of IReferenceDictionary, List(Of IReference))

#End Region

#Region " Properties"
    Public Property ModifierName() As String
        Get
            Return lModifierName
        End Get
        Set(ByVal value As String)
            lModifierName = value
        End Set
    End Property
    Public ReadOnly Property AddedEntities() As ReadOnlyList(Of eEntity)
        Get
            Return lAddedEntities.ReadOnlyList
        End Get
    End Property

    Friend ReadOnly Property ModifiedEntities() As Dictionary(Of eEntity, UndoEntityChangeArgs)
        Get
            Return lModifiedEntities
        End Get
    End Property

    Public ReadOnly Property RemovedEntities() As ReadOnlyList(Of eEntity)
        Get
            Return lRemovedEntities.ReadOnlyList
        End Get
    End Property

    ''' <summary>
    ''' Unlike AddModified, the add and remove overloads keep duplicates, so passing the same entity
    ''' twice lists it twice.
    ''' </summary>
    Public Sub AddAdded(ByVal addedEntities As System.Collections.IEnumerable)
        For Each e As eEntity In addedEntities
            lAddedEntities.Add(e)
        Next
    End Sub
    Public Sub AddAdded(ByVal addedEntity As eEntity)
        lAddedEntities.Add(addedEntity)
    End Sub
    Public Sub AddRemoved(ByVal removedEntities As System.Collections.IEnumerable)
        For Each e As eEntity In removedEntities
            lRemovedEntities.Add(e)
        Next
    End Sub
    Public Sub AddRemoved(ByVal removedEntity As eEntity)
        lRemovedEntities.Add(removedEntity)
    End Sub
    ''' <summary>
    ''' Undo arguments come from the entity's own class through GetUndoArgs at the moment of the
    ''' call, so the state recorded is the one the entity has when this runs.
    ''' </summary>
    Public Sub AddModified(ByVal preModifiedEntities As IEnumerable(Of eEntity))
        For Each e As eEntity In preModifiedEntities
            If Not lModifiedEntities.ContainsKey(e) Then
                lModifiedEntities.Add(e, e.EntityClass.GetUndoArgs(e))
            End If
        Next
    End Sub
    Public Sub AddModified(ByVal en As eEntity)
        If Not lModifiedEntities.ContainsKey(en) Then
            lModifiedEntities.Add(en, en.EntityClass.GetUndoArgs(en))
        End If
    End Sub
    ''' <summary>
    ''' Stores caller-supplied undo arguments instead of asking the entity class; still ignored when
    ''' the entity is already recorded.
    ''' </summary>
    Public Sub AddModified(ByVal en As eEntity, ByVal undoArgs As UndoEntityChangeArgs)
        If Not lModifiedEntities.ContainsKey(en) Then
            lModifiedEntities.Add(en, undoArgs)
        End If
    End Sub
    ''' <summary>
    ''' Default indexer, so set(dict) returns that dictionary's added items; it throws when dict was
    ''' never registered through one of the parentDict overloads.
    ''' </summary>
    Default Public ReadOnly Property AddedItems(ByVal parentDict As IReferenceDictionary) As ReadOnlyList(Of IReference)
        Get
            Return lAddedItems(parentDict).ReadOnlyList
        End Get
    End Property
    Public ReadOnly Property ModifiedItems(ByVal parentDict As IReferenceDictionary) As ReadOnlyList(Of IReference)
        Get
            Return lModifiedItems(parentDict).ReadOnlyList
        End Get
    End Property
    Public ReadOnly Property ParentDictionaries() As ReadOnlyList(Of IReferenceDictionary)
        Get
            Return lParentDictionaries.ReadOnlyList
        End Get
    End Property
    Public ReadOnly Property RemovedItems(ByVal parentDict As IReferenceDictionary) As ReadOnlyList(Of IReference)
        Get
            Return lRemovedItems(parentDict).ReadOnlyList
        End Get
    End Property
    Public ReadOnly Property UnmodifiedClonedItems(ByVal parentDict As IReferenceDictionary) As ReadOnlyList(Of IReference)
        Get
            Return lUnmodifiedClonedItems(parentDict).ReadOnlyList
        End Get
    End Property
#End Region

#Region " Public Methods"
    Public Sub AddAdded(ByVal parentDict As IReferenceDictionary, _
                        ByVal addedItems As System.Collections.IEnumerable)
        If Not lParentDictionaries.Contains(parentDict) Then Me.AddBlankparentDict(parentDict)
        For Each item As IReference In addedItems
            lAddedItems(parentDict).Add(item)
        Next
    End Sub
    Public Sub AddAdded(ByVal parentDict As IReferenceDictionary, _
                        ByVal addedItem As IReference)
        If Not lParentDictionaries.Contains(parentDict) Then Me.AddBlankparentDict(parentDict)
        lAddedItems(parentDict).Add(addedItem)
    End Sub
    ''' <summary>
    ''' Creates all four empty lists together, which keeps every item lookup for a registered
    ''' dictionary valid even when only one kind of change was recorded.
    ''' </summary>
    Private Sub AddBlankparentDict(ByVal parentDict As IReferenceDictionary)
        lAddedItems.Add(parentDict, New List(Of IReference))
        lModifiedItems.Add(parentDict, New List(Of IReference))
        lRemovedItems.Add(parentDict, New List(Of IReference))
        lUnmodifiedClonedItems.Add(parentDict, New List(Of IReference))
        lParentDictionaries.Add(parentDict)
    End Sub
    Public Sub AddModified(ByVal parentDict As IReferenceDictionary, _
                           ByVal preModifiedItem As IReference)
        If Not lParentDictionaries.Contains(parentDict) Then Me.AddBlankparentDict(parentDict)
        ' The Contains check keeps one entry and one clone per item, so the two lists stay paired
        ' by index as UndoStack expects when it calls MatchTo(otherItems(i)).
        If Not lModifiedItems(parentDict).Contains(preModifiedItem) Then
            lModifiedItems(parentDict).Add(preModifiedItem)
            lUnmodifiedClonedItems(parentDict).Add(preModifiedItem.Clone)
        End If
    End Sub
    Public Sub AddRemoved(ByVal parentDict As IReferenceDictionary, _
                          ByVal removedItems As System.Collections.IEnumerable)
        If Not lParentDictionaries.Contains(parentDict) Then Me.AddBlankparentDict(parentDict)
        For Each item As IReference In removedItems
            lRemovedItems(parentDict).Add(item)
        Next
    End Sub
    Public Sub AddRemoved(ByVal parentDict As IReferenceDictionary, _
                          ByVal removedItem As IReference)
        If Not lParentDictionaries.Contains(parentDict) Then Me.AddBlankparentDict(parentDict)
        lRemovedItems(parentDict).Add(removedItem)
    End Sub
#End Region

End Class
