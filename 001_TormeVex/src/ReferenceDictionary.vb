' Keeps a list of named reference items together with a name-keyed lookup. It enforces unique,
' non-blank names, protects default items from rename and removal, records adds, removals and
' edits on the panel's undo stack, and reads and writes the collection in a tagged text format.
' Every list change must happen between Open and Close: OnListChanging first filters or cancels
' invalid batches, then OnListChanged updates the lookup, records undo and raises either the
' normal or the ignored event. Name_Validating and Name_Validated handle item renames and keep the
' lookup keyed by current names. Read picks a reader by file version, and Write emits the layout
' GetIOMode chooses.
Imports MainClassLibrary

''' <summary>
''' Derived classes supply GetNewItem, GetIOMode, IOPropertyNames and CanRemoveInternal, and may
''' supply default items through GetDefaultItems, which the constructor pulls in.
''' </summary>
Public MustInherit Class ReferenceDictionary(Of T As {Class, IReference})
    Inherits MainClassLibrary.BindingList(Of T)
    Implements IReferenceDictionary

    ''' <summary>
    ''' Raised instead of the base list-changed notification for changes OnListChanged processes
    ''' while lIgnoreChanges is set, so listeners can still observe changes made inside an
    ''' Open/Close block.
    ''' </summary>
    Public Event ListChangedIgnored As ListChangedEventHandler

    ''' <summary>A class for sorting dictionary items based on their io index.</summary>
    Public Class IOIndexComparer
        Implements IComparer(Of IReference)
        ''' <summary>
        ''' Orders ascending by IOIndex; items with indices 2 and 5 compare negative, so the
        ''' readers' sort puts items back in the order they appeared in the file.
        ''' </summary>
        Public Function Compare(x As IReference, y As IReference) As Integer Implements IComparer(Of IReference).Compare
            Return x.IOIndex.CompareTo(y.IOIndex)
        End Function
    End Class

    ''' <summary>
    ''' Panel that owns the dictionary; it supplies the undo stack, SuppressUndo, PasteOverwrite,
    ''' status events and the current file version used by Write.
    ''' </summary>
    Private lCadPanel As CadPanel
    Public ReadOnly Property CadPanel() As CadPanel Implements IReferenceDictionary.CadPanel
        Get
            Return lCadPanel
        End Get
    End Property

    ''' <summary>
    ''' First element returned by GetDefaultItems, set once in Init; stays Nothing when a derived
    ''' class returns no defaults.
    ''' </summary>
    Private lDefaultItem As T
    Public ReadOnly Property DefaultItem() As T
        Get
            Return lDefaultItem
        End Get
    End Property

    ''' <summary>If set to true, the list changed event will not be raised.</summary>
    Public Overloads Property IgnoreChanges() As Boolean
        Get
            Return MyBase.IgnoreChanges
        End Get
        Set(ByVal value As Boolean)
            ' The setter always throws, so the base flag is only switched on by Open and off by
            ' Close, keeping it in step with IsOpen.
            Throw New System.Exception("Not allowed. This occurs through the Open and Close methods")
        End Set
    End Property

    ''' <summary>
    ''' True only while the class-mode readers add items that have just a name; OnListChanging then
    ''' returns at once, skipping ItemIsValid and CanRemove for those items.
    ''' </summary>
    Private lIgnoreValidation As Boolean
    ''' <summary>Set to True while writing spaces in for example... This dictionary is open and it was adversely affecting the validatation of new spaces.</summary>
    Public ReadOnly Property IgnoreValidation() As Boolean Implements IReferenceDictionary.IgnoreValidation
        Get
            Return lIgnoreValidation
        End Get
    End Property

    ''' <summary>
    ''' Set by Open and cleared by Close; OnListChanged throws unless it is set, so every add,
    ''' remove or replace must happen inside an Open/Close pair.
    ''' </summary>
    Private lIsOpen As Boolean
    Public ReadOnly Property IsOpen() As Boolean Implements IReferenceDictionary.IsOpen
        Get
            Return lIsOpen
        End Get
    End Property
    Public Event Closed As System.EventHandler Implements IReferenceDictionary.Closed
    Public Event Opened As System.EventHandler Implements IReferenceDictionary.Opened

    ''' <summary>
    ''' Next number GetValidName tries. It only grows and is not advanced after a name is returned,
    ''' so a name that is never used is offered again on the next call.
    ''' </summary>
    Protected currentIndex As Integer = 1
    ''' <summary>
    ''' Name-to-item lookup kept in step with the list: OnListChanged adds and removes entries as
    ''' items enter and leave, and Name_Validated rekeys an entry when an item is renamed.
    ''' </summary>
    Protected dictionary As New MainClassLibrary.Dictionary(Of String, T)

    Default Public Overloads ReadOnly Property Item(ByVal key As String) As T
        Get
            ' A missing key gives Nothing rather than an exception.
            If dictionary.ContainsKey(key) Then
                Return dictionary.Item(key)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Private ReadOnly Property IReferenceDictionary_Item(ByVal index As Integer) As IReference Implements IReferenceDictionary.ItemByIndex
        Get
            ' A negative index, such as the -1 IndexOf returns for an unknown name, yields
            ' Nothing; any other index goes straight to the underlying list.
            If index < 0 Then
                Return Nothing
            Else
                Return list(index)
            End If
        End Get
    End Property
    Private ReadOnly Property ItemByKey(ByVal key As String) As IReference Implements IReferenceDictionary.ItemByKey
        Get
            If dictionary.ContainsKey(key) Then
                Return dictionary.Item(key)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Protected lNamePrefix As String
    Public Property NamePrefix() As String
        Get
            Return lNamePrefix
        End Get
        Set(ByVal Value As String)
            lNamePrefix = Value
        End Set
    End Property

    ''' <summary>
    ''' Always True, so Read always reports progress through the panel.
    ''' </summary>
    Public ReadOnly Property RaiseStatusEvents() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Overridable; when it returns False, no undo entries are recorded for adds, removes,
    ''' replacements or opened items.
    ''' </summary>
    Public Overridable ReadOnly Property SupportUndo() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ValidationMessage() As String
        Get
            Return lValidationMessage
        End Get
    End Property

    Protected Overrides Sub Item_Changed(ByVal sender As Object, ByVal e As MainClassLibrary.ObjectChangedEventArgs)
        ' Turns a change inside one item into an item-changed list notification that carries the
        ' item's current position and the original change details.
        OnListChanged(ListChangedEventArgs.GetNewItemChangedArgs(sender, IndexOf(sender), e))
    End Sub

    ''' <summary>
    ''' Set from the type of the most recently added item, then used for every item in a removal
    ''' batch, where each item is cast to IReferenceWithRemoveEvents when it is True.
    ''' </summary>
    Private supportsRemoveEvents As Boolean
    Protected Overrides Sub ManageHandlersSingle(ByVal obj As T, ByVal add As Boolean)
        ' Base handlers are attached or detached first. The name and open handlers below mirror
        ' each other, so a removed item no longer routes renames or undo records here.
        MyBase.ManageHandlersSingle(obj, add)
        With obj
            If add Then
                If GetType(IReferenceWithRemoveEvents).IsAssignableFrom(obj.GetType) Then
                    supportsRemoveEvents = True
                Else
                    supportsRemoveEvents = False
                End If

                AddHandler obj.NameValidating, AddressOf Name_Validating
                AddHandler obj.NameValidated, AddressOf Name_Validated
                AddHandler obj.Opened, AddressOf Item_Opened
            Else
                RemoveHandler obj.NameValidating, AddressOf Name_Validating
                RemoveHandler obj.NameValidated, AddressOf Name_Validated
                RemoveHandler obj.Opened, AddressOf Item_Opened
            End If
        End With
    End Sub
    Private Sub Item_Opened(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Opening an item marks the start of an edit, so the item is recorded as modified in the
        ' current undo set before its properties change, unless undo is unsupported or the panel
        ' suppresses it.
        If SupportUndo AndAlso Not lCadPanel.SuppressUndo Then
            lCadPanel.UndoStack.CurrentUndoSet.AddModified(Me, sender)
        End If
    End Sub

    Protected Sub Name_Validating(ByVal sender As Object, ByVal e As MainClassLibrary.ValidatingEventArgs)
        ' Cleared first so ValidationMessage reflects only this rename attempt.
        lValidationMessage = ""
        ' The old name decides protection: a default item cannot be renamed to anything, even to
        ' an otherwise valid name.
        If defaultItems.ContainsKey(CStr(e.OldValue)) Then
            e.Message = "Renaming '" + e.OldValue + "' is not allowed because it is a default item."
            lValidationMessage = e.Message
            e.Cancel = True
            Exit Sub
        End If
        ' The new name must be non-blank and unused. NameIsValid fills e.Message, which is copied
        ' to ValidationMessage when the rename is cancelled.
        If Not NameIsValid(CStr(e.NewValue), e.Message) Then
            e.Cancel = True
            lValidationMessage = e.Message
            Exit Sub
        End If
    End Sub

    Protected Sub Name_Validated(ByVal sender As Object, ByVal e As MainClassLibrary.ValidatingEventArgs)
        ' Runs after a rename is accepted; removing the old key before adding the new one keeps
        ' exactly one lookup entry per item.
        dictionary.Remove(CStr(e.OldValue))
        dictionary.Add(CStr(e.NewValue), CType(sender, T))
    End Sub

    ''' <summary>Also checks that name is not the name of another item. Sets errMsg.</summary>
    Private Function ItemIsValid(ByVal item As IReference, Optional ByRef msg As String = "") As Boolean
        ' Checks items entering the list. Unlike NameIsValid, it also rejects '|', which the table
        ' rows and class-name lines use as their field separator, and it defers to the item's own
        ' IsValid. msg is written only on failure.
        Dim name As String = item.Name
        If name = "" Then
            msg = "Name cannot be blank."
            Return False
        End If
        If name.Contains("|") Then
            msg = "Name cannot contain '|' character."
            Return False
        End If
        If name.Contains("|") Then
            msg = "Name cannot contain '.' character."
            Return False
        End If
        ' Duplicate names are rejected because the lookup holds one item per name.
        If dictionary.ContainsKey(name) Then
            msg = "An item named '" & name & "' already exists."
            Return False
        End If
        If Not item.IsValid Then
            msg = "Item not valid."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Overridable check for a candidate name: blank or already-used names fail with errMsg set,
    ''' and characters are not tested. Name_Validating, CanRename and GetValidName all rely on it.
    ''' </summary>
    Public Overridable Function NameIsValid(ByVal name As String, ByRef errMsg As String) As Boolean Implements IReferenceDictionary.NameIsValid
        If name = "" Then
            errMsg = "Name is blank."
            Return False
        End If
        If dictionary.ContainsKey(name) Then
            errMsg = "An item named '" & name & "' already exists."
            Return False
        End If
        Return True
    End Function

    ''' <summary>Dictionary with key = name of item and the value = item that is the default.</summary>
    Protected Friend defaultItems As New MainClassLibrary.Dictionary(Of String, T)

    Public Sub AddDefaultItem(ByVal item As T)
        ' The name is registered as protected first. The item is added to the list only when no
        ' item of that name is present, so an existing item with that name becomes the protected
        ' one instead.
        defaultItems.Add(item.Name, item)
        If Not dictionary.ContainsKey(item.Name) Then
            Add(item)
        End If
    End Sub
    Public Overloads Sub AddRange(ByVal items As System.Collections.IEnumerable) Implements IReferenceDictionary.AddRange
        ' Each element is converted to T into a fresh list before the base AddRange, so an element
        ' that cannot convert to T fails before anything is added.
        Dim list As New MainClassLibrary.List(Of T)
        Dim itm As T
        For Each obj As Object In items
            itm = obj
            list.Add(itm, False)
        Next

        MyBase.AddRange(list)
    End Sub

    Public Overloads Function CanRemove(ByVal item As T, Optional ByRef msg As String = "") As Boolean
        ' Default items are refused for every caller; any other removal rules come from the
        ' derived CanRemoveInternal.
        If defaultItems.ContainsKey(item.Name) Then
            msg = "Removing '" & item.Name & "' is not allowed because it is a default item."
            Return False
        End If
        Return CanRemoveInternal(item, msg)
    End Function
    Protected MustOverride Function CanRemoveInternal(ByVal item As T, Optional ByRef msg As String = "") As Boolean
    Public Overloads Function CanRename(ByVal item As T, Optional ByRef errorMsg As String = "") As Boolean
        ' The item's current name must be a key in the lookup and must not be a default name; only
        ' the default-item refusal updates ValidationMessage.
        If Not ContainsKey(item.Name) Then
            errorMsg = "No item exists with the name '" & item.Name & "'."
            Return False
        End If
        If defaultItems.ContainsKey(item.Name) Then
            errorMsg = "Renaming '" & item.Name & "' is not allowed because it is a default item."
            lValidationMessage = errorMsg
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs the same checks as the item overload, plus NameIsValid on newName; renaming an item to
    ''' a name already in use fails with an 'already exists' message.
    ''' </summary>
    Public Overloads Function CanRename(ByVal oldName As String, ByVal newName As String, ByRef errorMsg As String) As Boolean
        If Not ContainsKey(oldName) Then
            errorMsg = "No item exists with the name '" & oldName & "'."
            Return False
        End If
        If defaultItems.ContainsKey(oldName) Then
            errorMsg = "Renaming '" & oldName & "' is not allowed because it is a default item."
            lValidationMessage = errorMsg
            Return False
        End If
        If Not NameIsValid(newName, errorMsg) Then
            Return False
        End If
        Return True
    End Function

    Public Sub Close() Implements IReferenceDictionary.Close
        ' Close without a prior Open throws, whereas Open does nothing when the dictionary is
        ' already open.
        If Not lIsOpen Then
            Throw New System.Exception("Not open.")
        End If
        ' Restores base change reporting, then clears IsOpen so that later list changes throw
        ' until the next Open.
        MyBase.IgnoreChanges = False
        lIsOpen = False
        RaiseEvent Closed(Me, New System.EventArgs)
    End Sub

    Public Overloads Function Contains(ByVal item As T) As Boolean
        Return MyBase.Contains(item)
    End Function

    Public Overloads Function ContainsKey(ByVal name As String) As Boolean
        ' A blank name is never a key, so it returns False without a lookup.
        If name = "" Then
            Return False
        Else
            Return dictionary.ContainsKey(name)
        End If
    End Function

    ''' <summary>
    ''' In MultipleClasses mode, Write puts this value before ' | ' and each name, and the readers
    ''' pass it back into GetNewItem(classIdentifier). The default returns Nothing.
    ''' </summary>
    Protected Overridable Function GetClassIdentifier(ByVal obj As IReference) As String

        Return Nothing
    End Function

    ''' <summary>
    ''' Init uses the result: Nothing means no defaults; otherwise the first element becomes
    ''' DefaultItem and all elements are protected and added.
    ''' </summary>
    Protected Overridable Function GetDefaultItems() As T()
        Return Nothing
    End Function

    ''' <summary>
    ''' The readers pass the identifier read in MultipleClasses mode; this default ignores it and
    ''' makes a plain new item.
    ''' </summary>
    Protected Overridable Function GetNewItem(ByVal classIdentifier As String) As IReference
        Return GetNewItem()
    End Function
    ''' <summary>
    ''' Creates an empty item of the dictionary's type; the readers fill it in and then decide
    ''' whether to add it.
    ''' </summary>
    Public MustOverride Function GetNewItem() As IReference Implements IReferenceDictionary.GetNewItem
    Public Overridable Function GetValidName() As String
        ' Tries the prefix plus a three-digit, zero-padded number until NameIsValid accepts one.
        ' With prefix 'Bm' and currentIndex 7 it tries 'Bm007', and 'Bm008' if that exists;
        ' numbers above 999 print in full, such as 'Bm1000'.
        Do While Not NameIsValid(lNamePrefix & currentIndex.ToString.PadLeft(3, "0"), "")
            currentIndex += 1
        Loop
        Return lNamePrefix & currentIndex.ToString.PadLeft(3, "0")
    End Function

    ''' <summary>Case sensitive.</summary>
    Public Overloads Function IndexOf(ByVal name As String) As Integer
        ' Returns -1 for an unknown name, otherwise the list position of the item the name maps
        ' to.
        If Not dictionary.ContainsKey(name) Then
            Return -1
        Else
            Return MyBase.IndexOf(dictionary(name))
        End If
    End Function

    ''' <summary>
    ''' Property names, in column order, used for the table header and for each row in TableData
    ''' mode.
    ''' </summary>
    Public MustOverride ReadOnly Property IOPropertyNames() As String() Implements IReferenceDictionary.IOPropertyNames
    Public Overloads Function IndexOf(ByVal item As T) As Integer
        Return MyBase.IndexOf(item)
    End Function


    Protected Overridable Sub Init()

        ' Runs from the base constructor, so an override executes before the derived class's
        ' constructor body and field initializers.
        Dim itms() As T = GetDefaultItems()
        If itms IsNot Nothing Then
            lDefaultItem = itms(0)
            For Each itm As T In itms
                ' Names are registered as defaults before AddRange so the items are protected as
                ' soon as they are in the list.
                defaultItems.Add(itm.Name, itm)
            Next
            ' Open is needed because OnListChanged throws on a closed dictionary; Close afterwards
            ' restores normal change reporting.
            Open()
            AddRange(itms)
            Close()
        End If
    End Sub

    Public Sub New(ByVal cp As CadPanel, ByVal name As String)
        MyBase.New(name)
        lCadPanel = cp
        ' lCadPanel must be set before Init, because adding the defaults can record undo entries
        ' through it.
        Init()
    End Sub

    Protected Overrides Sub OnListChanged(ByVal e As ListChangedEventArgs)

        ' Enforces the Open/Close rule: any list change outside it throws with the dictionary's
        ' name.
        If Not lIsOpen Then
            Throw New System.Exception("Must call 'Open' method on dictionary '" & Name & "' first.")
        End If

        Select Case e.ListChangedType
            Case ListChangedType.AddItems
                Dim itm As T
                ' Items that got through OnListChanging are entered in the lookup under their
                ' names, then recorded as added unless undo is off or suppressed.
                For Each obj As Object In e.ItemsAddedOrRemoved
                    itm = obj
                    dictionary.Add(itm.Name, itm)
                Next
                If SupportUndo AndAlso Not lCadPanel.SuppressUndo Then
                    lCadPanel.UndoStack.CurrentUndoSet.AddAdded(Me, e.ItemsAddedOrRemoved)
                End If
            Case ListChangedType.RemoveItems
                Dim itm As T
                ' Items leave the lookup first and are then told they were removed, with one
                ' EventArgs instance shared across the batch.
                If supportsRemoveEvents Then
                    Dim e2 As New EventArgs
                    For Each obj As Object In e.ItemsAddedOrRemoved
                        itm = obj
                        dictionary.Remove(itm.Name)
                        CType(itm, IReferenceWithRemoveEvents).NotifyRemoved(e2)
                    Next
                Else
                    Dim itm2 As T
                    For Each obj As Object In e.ItemsAddedOrRemoved
                        itm2 = obj
                        dictionary.Remove(itm2.Name)
                    Next
                End If
                If SupportUndo AndAlso Not lCadPanel.SuppressUndo Then
                    lCadPanel.UndoStack.CurrentUndoSet.AddRemoved(Me, e.ItemsAddedOrRemoved)
                End If
            Case ListChangedType.ReplaceItem
                ' The new item is entered and recorded as added before the old one is removed from
                ' the lookup and recorded as removed.
                Dim itm As T = e.NewReplacingItem
                dictionary.Add(itm.Name, itm)
                If SupportUndo AndAlso Not lCadPanel.SuppressUndo Then
                    lCadPanel.UndoStack.CurrentUndoSet.AddAdded(Me, e.NewReplacingItem)
                End If
                itm = e.OldReplacedItem
                dictionary.Remove(e.OldReplacedItem.Name)
                If SupportUndo AndAlso Not lCadPanel.SuppressUndo Then
                    lCadPanel.UndoStack.CurrentUndoSet.AddRemoved(Me, e.OldReplacedItem)
                End If
        End Select
        ' While lIgnoreChanges is set, listeners get ListChangedIgnored instead of the base
        ' notification; the lookup and undo updates above happen either way.
        If lIgnoreChanges Then
            RaiseEvent ListChangedIgnored(Me, e)
        Else
            MyBase.OnListChanged(e)
        End If
    End Sub

    ''' <summary>
    ''' Holds the message from the last rejected item or cancelled change; it is cleared at the
    ''' start of each validated list change and each rename check.
    ''' </summary>
    Private lValidationMessage As String
    Protected Overrides Sub OnListChanging(ByVal e As ListChangedEventArgs)
        ' During class-mode reading, validation is skipped entirely, including the base
        ' OnListChanging call.
        If lIgnoreValidation Then
            Exit Sub
        End If
        lValidationMessage = ""
        Dim i As Integer = 0
        Dim itm As T
        Select Case e.ListChangedType
            Case ListChangedType.AddItems
                ' Rejected items are removed from the batch in place, so i advances only when an
                ' item is kept. For a batch [A, '', B], A is kept at i=0, '' is dropped at i=1,
                ' and B, now at i=1, is checked next.
                Do While i < e.ItemsAddedOrRemoved.Count
                    itm = e.ItemsAddedOrRemoved(i)
                    If ItemIsValid(itm, lValidationMessage) Then
                        i += 1
                    Else
                        e.ItemsAddedOrRemoved.Remove(itm)
                    End If
                Loop
            Case ListChangedType.RemoveItems
                If supportsRemoveEvents Then
                    ' One CancelRemoveEventArgs is reused and cleared before each item. An item
                    ' can veto its own removal through NotifyRemoving; otherwise CanRemove still
                    ' applies, and either refusal drops the item from the batch.
                    Dim e2 As New CancelRemoveEventArgs
                    Do While i < e.ItemsAddedOrRemoved.Count
                        e2.Clear()
                        itm = e.ItemsAddedOrRemoved(i)
                        CType(itm, IReferenceWithRemoveEvents).NotifyRemoving(e2)
                        If e2.Cancel Then
                            lValidationMessage = e2.Message
                            e.ItemsAddedOrRemoved.Remove(itm)
                        ElseIf CanRemove(itm, lValidationMessage) Then
                            i += 1
                        Else
                            e.ItemsAddedOrRemoved.Remove(itm)
                        End If

                    Loop
                Else
                    Do While i < e.ItemsAddedOrRemoved.Count
                        itm = e.ItemsAddedOrRemoved(i)
                        If CanRemove(itm, lValidationMessage) Then
                            i += 1
                        Else
                            e.ItemsAddedOrRemoved.Remove(itm)
                        End If
                    Loop
                End If
            Case ListChangedType.ReplaceItem
                ' A replacement is all or nothing: it is cancelled when the old item cannot be
                ' removed or the new one is invalid.
                If Not CanRemove(CType(e.OldReplacedItem, T), lValidationMessage) OrElse Not ItemIsValid(e.NewReplacingItem, lValidationMessage) Then
                    e.Cancel = True
                End If
        End Select
        ' Only an uncancelled change reaches the base. An add or remove batch that the filtering
        ' above emptied still goes through, because those branches never set Cancel.
        If Not e.Cancel Then
            MyBase.OnListChanging(e)
        End If


    End Sub

    Public Sub Open() Implements IReferenceDictionary.Open
        ' A second Open while open does nothing. A caller that wraps work in Open/Close should
        ' call Close only if it did the opening, as Rename does.
        If lIsOpen Then
            Exit Sub
        End If
        lIsOpen = True
        ' Opening switches on the base IgnoreChanges flag and raises Opened.
        MyBase.IgnoreChanges = True
        RaiseEvent Opened(Me, New System.EventArgs)
    End Sub

    ''' <summary>Case sensitive.</summary>
    Public Function RemoveByName(ByVal name As String) As Boolean Implements IReferenceDictionary.RemoveByName
        ' Returns False for an unknown name. Otherwise it removes the mapped item through the
        ' normal remove path, which still requires the dictionary to be open.
        If dictionary.ContainsKey(name) Then
            Remove(dictionary(name))
            Return True
        End If
        Return False

    End Function

    Public Overloads Sub RemoveRange(ByVal items As System.Collections.IEnumerable) Implements IReferenceDictionary.RemoveRange
        MyBase.RemoveRange(items)
    End Sub
    Public Function Rename(ByVal oldName As String, ByVal newName As String, ByRef errorMsg As String) As Boolean
        If Not CanRename(oldName, newName, errorMsg) Then
            Return False
        End If
        ' Remembers whether the dictionary and the item were already open, so only what this call
        ' opened is closed again and a caller's own Open/Close stays intact.
        Dim itm As T = dictionary(oldName)
        Dim dctW As Boolean = IsOpen
        Dim itmW As Boolean = itm.IsOpen
        If Not dctW Then
            Open()
        End If
        If Not itmW Then
            itm.Open()
        End If
        ' The name is set while both the dictionary and the item are open; this method does not
        ' touch the lookup, which Name_Validated rekeys.
        itm.Name = newName
        If Not itmW Then
            itm.Close()
        End If
        If Not dctW Then
            Close()
        End If
        Return True
    End Function

    Public Overrides Sub Sort(ByVal propertyName As String, ByVal direction As System.ComponentModel.ListSortDirection)
        ' An empty list has nothing to sort, and Me(0) below needs at least one item.
        If Count = 0 Then
            Exit Sub
        End If
        ' The property type is taken from the first item. Only String properties get the
        ' alphanumeric ordering below; all other types use the base sort.
        Dim info As System.Reflection.PropertyInfo = MainClassLibrary.Reflection.GetPropertyInfo(Me(0), propertyName, Nothing, Nothing, Nothing, Nothing)
        If info.PropertyType Is GetType(String) Then
            ' Sorting while lIgnoreChanges is set throws, because the sort would be dropped once
            ' change reporting resumes.
            If lIgnoreChanges Then
                Throw New System.Exception("You should not sort while IgnoreChanges is set to True because the sort will be removed once IgnoreChanges is set to False.")
            Else
                OnListSorting(New EventArgs)
            End If
            lSortDirection = direction
            lSortedPropertyName = propertyName
            ' The list is first sorted by the property. The property values are then collected in
            ' that order and sorted with AlphaNumericComparer, with list passed alongside them.
            list.SortStacked(lSortedPropertyName, lSortDirection)
            Dim propertyList As New MainClassLibrary.List(Of String)
            For Each itm As T In Me
                propertyList.Add(MainClassLibrary.Reflection.GetPropertyValue(itm, propertyName, Nothing, Nothing, Nothing), False)
            Next
            Dim comp As New AlphaNumericComparer(propertyList, direction, True)
            propertyList.SortStacked(comp, list)
            lIsSorted = True
            If Not lIgnoreChanges Then
                OnListSorted(New EventArgs)
            End If
        Else
            MyBase.Sort(propertyName, direction)
        End If
    End Sub

    Public Overloads Function ToArray() As Object() Implements IReferenceDictionary.ToArray
        Return MyBase.ToArray
    End Function

    ''' <summary>
    ''' Hook for derived classes. The table-mode readers call it when a read item's name already
    ''' exists, whether or not the existing item was overwritten.
    ''' </summary>
    Protected Overridable Sub OnDuplicateRead(ByVal itm As IReference)

    End Sub
    ''' <summary>Sorts based on IOIndexProperty. Just reads the data, does nothing else.</summary>
    Public Sub Read(ByVal sr As MainClassLibrary.IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef header As String, ByRef errLog As String)
        ' Start and end progress events bracket the whole read; the version readers may report
        ' their own progress inside it.
        If RaiseStatusEvents Then
            lCadPanel.OnStatusChanged(StatusEventArgs.GetStartProgressArgs("Reading dictionary '" & Name & "'...", "", Nothing))
        End If
        Dim ver As Version = fileVersion
        Select Case ver
            Case Is < New Version(1, 0, 1, 0)
                Select Case fileVersion.Revision
                    Case Is < 4
                        Read_1_0_0_0(sr, fileVersion, ioContext, header, errLog)
                    Case Is < 20
                        Read_1_0_0_4(sr, fileVersion, ioContext, header, errLog)
                    Case Is < 22
                        Read_1_0_0_20(sr, fileVersion, ioContext, header, errLog)
                    Case Else
                        Read_1_0_0_22(sr, fileVersion, ioContext, header, errLog)
                End Select
            Case Else
                Read_1_0_0_22(sr, fileVersion, ioContext, header, errLog)
        End Select
        If RaiseStatusEvents Then
            lCadPanel.OnStatusChanged(StatusEventArgs.GetEndProgressArgs(""))
        End If
    End Sub

    Private Sub Read_1_0_0_22(ByVal sr As MainClassLibrary.IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef header As String, ByRef errLog As String)
        ' Reads the layout Write produces: '<<Name', a 'Count = n' line, the body, then '>>Name'.
        ' header is ByRef, so callers see the last tag or line read.
        header = "<<" & Name
        sr.ReadUntilTag(header)
        Dim cn As Integer = Integer.Parse(MainClassLibrary.Reflection.ParseAssignmentString(sr.ReadBlankLines))
        ' A zero count returns before Open, leaving the dictionary unchanged.
        If cn = 0 Then
            Exit Sub
        End If
        Open()
        Dim ioMode As IOModeEnum = GetIOMode(fileVersion)
        Dim se As StatusEventArgs
        If RaiseStatusEvents Then
            se = StatusEventArgs.GetStartProgressArgs("Reading '" & Name & "'...", cn, "", Nothing)
            lCadPanel.OnStatusChanged(se)
            ' Cancelling at the start closes the dictionary and skips to the closing tag, so the
            ' reader is positioned for whatever follows.
            If se.Cancel Then
                Close()
                header = ">>" & Name
                sr.ReadUntilTag(header)
                Exit Sub
            End If
        End If
        Select Case ioMode
            Case IOModeEnum.TableData
                Dim props() As String = Nothing
                Dim items() As String
                header = sr.ReadBlankLines
                ' The first body line lists property names separated by '|'. Each following row is
                ' split the same way and assigned by position, so a row needs at least as many
                ' fields as the header.
                props = header.Split("|")
                For i As Integer = 0 To props.Length - 1
                    props(i) = props(i).Trim
                Next
                Dim n As IReference
                For i As Integer = 0 To cn - 1
                    header = sr.ReadBlankLines
                    n = GetNewItem()
                    If RaiseStatusEvents Then
                        lCadPanel.OnStatusChanged(StatusEventArgs.GetIncreaseArgs("Reading '" & Name & "...", 1))
                    End If
                    n.Open()
                    ' IOIndex records the row's position so the final sort can restore file order.
                    n.IOIndex = i
                    items = header.Split("|")
                    For j As Integer = 0 To props.Length - 1
                        MainClassLibrary.Reflection.SetPropertyValue(n, props(j), items(j).Trim)
                    Next
                    n.Close()
                    ' A repeated name is merged only when ioContext has the File flag set or the
                    ' panel allows paste overwrite: the existing item copies the read one through
                    ' MatchTo and takes its file position. Otherwise the read item is dropped.
                    If dictionary.ContainsKey(n.Name) Then
                        If (ioContext And IOContextEnum.File) > 0 OrElse CadPanel.PasteOverwrite(Me) Then
                            dictionary.Item(n.Name).MatchTo(n)
                            dictionary.Item(n.Name).IOIndex = i
                        End If
                        OnDuplicateRead(n)
                    Else
                        ' A False result from Add is logged, and reading continues with the next
                        ' row.
                        If Not Add(n) Then
                            errLog &= "Error defining '" & n.Name & "'." & vbLf
                        End If
                    End If
                Next
                ' Matched existing items got new IOIndex values, so sorting by IOIndex places them
                ' in file order; items absent from the file keep their previous IOIndex.
                list.SortStacked(New IOIndexComparer)
            Case IOModeEnum.SingleClass, IOModeEnum.MultipleClasses
                Dim n As IReference = Nothing
                ' Class modes read two sections. '<<70' holds one name per item, prefixed by a
                ' class identifier and '|' in MultipleClasses mode, and '<<60' holds each item's
                ' data in the same order.
                header = "<<" & 70.ToString
                sr.ReadUntilTag(header)
                Dim names As New MainClassLibrary.List(Of IReference)
                ' Validation is off because items are added with only a name, before their data is
                ' read; it is reset on every exit from this branch, including cancel.
                lIgnoreValidation = True
                For i As Integer = 0 To cn - 1
                    If ioMode = IOModeEnum.SingleClass Then
                        n = GetNewItem()
                        n.Open()
                        n.Name = sr.ReadBlankLines.Trim
                    ElseIf ioMode = IOModeEnum.MultipleClasses Then
                        Dim s() As String = sr.ReadBlankLines.Split("|")
                        n = GetNewItem(s(0).Trim)
                        n.Open()
                        n.Name = s(1).Trim
                    End If
                    ' With overwrite allowed, the existing item takes the new one's place and is
                    ' opened, which can record it as modified for undo. Without overwrite, the new
                    ' item stays in names but is not added, so its data is still consumed below
                    ' and the reader stays aligned.
                    If dictionary.ContainsKey(n.Name) Then
                        If (ioContext And IOContextEnum.File) > 0 OrElse CadPanel.PasteOverwrite(Me) Then
                            n = dictionary.Item(n.Name)
                            n.Open()
                        End If
                    Else
                        If Not Add(n) Then
                            errLog &= "Error defining '" & n.Name & "'. It has been ignored." & vbLf
                        End If
                    End If
                    n.IOIndex = i
                    names.Add(n, False)
                Next
                list.SortStacked(New IOIndexComparer)
                header = "<<" & 60.ToString
                sr.ReadUntilTag(header)
                ' Each entry in names was opened in the first pass; here it reads its own data and
                ' is then closed.
                For i As Integer = 0 To cn - 1
                    n = names(i)
                    If RaiseStatusEvents Then
                        se = StatusEventArgs.GetIncreaseArgs("Reading '" & Name & " (" & n.Name & ")...", 1)
                        lCadPanel.OnStatusChanged(se)
                        ' On cancel, the items not yet read are closed, validation is restored,
                        ' the dictionary is closed, and the reader skips to '>>Name'.
                        If se.Cancel Then
                            For j As Integer = i To cn - 1
                                names(j).Close()
                            Next
                            lIgnoreValidation = False
                            Close()
                            header = ">>" & Name
                            sr.ReadUntilTag(header)
                            Exit Sub
                        End If
                    End If
                    n.ReadClassSpecific(sr, fileVersion, ioContext, lCadPanel, header, errLog)
                    n.Close()
                Next
                lIgnoreValidation = False
        End Select
        Close()
        header = ">>" & Name
        sr.ReadUntilTag(header)
    End Sub

    ''' <see cref="1.0.0.22"/>
    Private Sub Read_1_0_0_20(ByVal sr As MainClassLibrary.IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef header As String, ByRef errLog As String)
        ' Works like Read_1_0_0_22, except that the load-sequence dictionary uses a spaced tag
        ' name and the read cannot be cancelled.
        If Name = "LoadSequenceDictionary" Then
            header = "<<Load Sequence Dictionary"
        Else
            header = "<<" & Name
        End If
        sr.ReadUntilTag(header)
        Dim cn As Integer = Integer.Parse(MainClassLibrary.Reflection.ParseAssignmentString(sr.ReadBlankLines))
        If cn = 0 Then
            Exit Sub
        End If
        Open()
        Dim ioMode As IOModeEnum = GetIOMode(fileVersion)
        If RaiseStatusEvents Then
            lCadPanel.OnStatusChanged(StatusEventArgs.GetStartProgressArgs("Reading '" & Name & "'...", cn, "", Nothing))
        End If
        Select Case ioMode
            Case IOModeEnum.TableData
                Dim props() As String = Nothing
                Dim items() As String
                header = sr.ReadBlankLines
                props = header.Split("|")
                For i As Integer = 0 To props.Length - 1
                    props(i) = props(i).Trim
                Next
                Dim n As IReference
                For i As Integer = 0 To cn - 1
                    header = sr.ReadBlankLines
                    n = GetNewItem()
                    If RaiseStatusEvents Then
                        lCadPanel.OnStatusChanged(StatusEventArgs.GetIncreaseArgs("Reading '" & Name & "...", 1))
                    End If
                    n.Open()
                    n.IOIndex = i
                    items = header.Split("|")
                    For j As Integer = 0 To props.Length - 1
                        MainClassLibrary.Reflection.SetPropertyValue(n, props(j), items(j).Trim)
                    Next
                    n.Close()
                    If dictionary.ContainsKey(n.Name) Then
                        If (ioContext And IOContextEnum.File) > 0 OrElse CadPanel.PasteOverwrite(Me) Then
                            dictionary.Item(n.Name).MatchTo(n)
                            dictionary.Item(n.Name).IOIndex = i
                        End If
                        OnDuplicateRead(n)
                    Else
                        If Not Add(n) Then
                            errLog &= "Error defining '" & n.Name & "'." & vbLf
                        End If
                    End If
                Next
                list.SortStacked(New IOIndexComparer)
            Case IOModeEnum.SingleClass, IOModeEnum.MultipleClasses
                Dim n As IReference = Nothing
                header = "<<" & 70.ToString
                sr.ReadUntilTag(header)
                Dim names As New MainClassLibrary.List(Of IReference)
                lIgnoreValidation = True
                For i As Integer = 0 To cn - 1
                    If ioMode = IOModeEnum.SingleClass Then
                        n = GetNewItem()
                        n.Open()
                        n.Name = sr.ReadBlankLines.Trim
                    ElseIf ioMode = IOModeEnum.MultipleClasses Then
                        Dim s() As String = sr.ReadBlankLines.Split("|")
                        n = GetNewItem(s(0).Trim)
                        n.Open()
                        n.Name = s(1).Trim
                    End If
                    If dictionary.ContainsKey(n.Name) Then
                        If (ioContext And IOContextEnum.File) > 0 OrElse CadPanel.PasteOverwrite(Me) Then
                            n = dictionary.Item(n.Name)
                            n.Open()
                        End If
                    Else
                        If Not Add(n) Then
                            errLog &= "Error defining '" & n.Name & "'. It has been ignored." & vbLf
                        End If
                    End If
                    n.IOIndex = i
                    names.Add(n, False)
                Next
                list.SortStacked(New IOIndexComparer)
                header = "<<" & 60.ToString
                sr.ReadUntilTag(header)
                For i As Integer = 0 To cn - 1
                    n = names(i)
                    If RaiseStatusEvents Then
                        lCadPanel.OnStatusChanged(StatusEventArgs.GetIncreaseArgs("Reading '" & Name & " (" & n.Name & ")...", 1))
                    End If
                    n.ReadClassSpecific(sr, fileVersion, ioContext, lCadPanel, header, errLog)
                    n.Close()
                Next
                lIgnoreValidation = False
        End Select
        Close()
        If Name = "LoadSequenceDictionary" Then
            header = ">>Load Sequence Dictionary"
        Else
            header = ">>" & Name
        End If
        sr.ReadUntilTag(header)
    End Sub

    ''' <see cref="1.0.0.20"/>
    Private Sub Read_1_0_0_4(ByVal sr As MainClassLibrary.IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef header As String, ByRef errLog As String)
        ' Older layout with '<<Begin' and '>>End' tags and a spaced tag name for the load-sequence
        ' dictionary; no IOIndex sort follows, so items stay in the order they were added.
        If Name = "LoadSequenceDictionary" Then
            header = "<<Begin Load Sequence Dictionary"
        Else
            header = "<<Begin " & Name
        End If
        sr.ReadUntilTag(header)
        Dim cn As Integer = Integer.Parse(MainClassLibrary.Reflection.ParseAssignmentString(sr.ReadBlankLines))
        If cn = 0 Then
            Exit Sub
        End If
        Open()
        Dim ioMode As IOModeEnum = GetIOMode(fileVersion)
        Select Case ioMode
            Case IOModeEnum.TableData
                Dim props() As String = Nothing
                header = sr.ReadBlankLines
                props = header.Split("|")
                For i As Integer = 0 To props.Length - 1
                    props(i) = props(i).Trim
                Next

                Dim n As IReference
                Dim items() As String
                For i As Integer = 0 To cn - 1
                    header = sr.ReadBlankLines
                    n = GetNewItem()
                    n.Open()
                    n.IOIndex = i
                    items = header.Split("|")
                    For j As Integer = 0 To props.Length - 1
                        MainClassLibrary.Reflection.SetPropertyValue(n, props(j), items(j).Trim)
                    Next
                    n.Close()
                    If dictionary.ContainsKey(n.Name) Then
                        If (ioContext And IOContextEnum.File) > 0 OrElse CadPanel.PasteOverwrite(Me) Then
                            dictionary.Item(n.Name).MatchTo(n)
                            dictionary.Item(n.Name).IOIndex = i
                        End If

                        OnDuplicateRead(n)
                    Else
                        If Not Add(n) Then
                            errLog &= "Error defining '" & n.Name & "'." & vbLf
                        End If
                    End If
                Next
            Case IOModeEnum.SingleClass, IOModeEnum.MultipleClasses
                Dim n As IReference = Nothing
                ' Class modes here use '<<Begin list of names' and '<<Begin list of items' instead
                ' of the numeric section tags, and progress starts only in these modes.
                header = "<<Begin list of names"
                sr.ReadUntilTag(header)
                Dim names As New MainClassLibrary.List(Of IReference)
                lIgnoreValidation = True
                If RaiseStatusEvents Then
                    lCadPanel.OnStatusChanged(StatusEventArgs.GetStartProgressArgs("Reading '" & Name & "'...", cn, "", Nothing))
                End If
                For i As Integer = 0 To cn - 1
                    If ioMode = IOModeEnum.SingleClass Then
                        n = GetNewItem()
                        n.Open()
                        n.Name = sr.ReadBlankLines.Trim
                    ElseIf ioMode = IOModeEnum.MultipleClasses Then
                        Dim s() As String = sr.ReadBlankLines.Split("|")
                        n = GetNewItem(s(0).Trim)
                        n.Open()
                        n.Name = s(1).Trim
                    End If
                    If dictionary.ContainsKey(n.Name) Then
                        If (ioContext And IOContextEnum.File) > 0 OrElse CadPanel.PasteOverwrite(Me) Then
                            n = dictionary.Item(n.Name)
                            n.Open()
                        End If
                    Else
                        If Not Add(n) Then
                            errLog &= "Error defining '" & n.Name & "'. It has been ignored." & vbLf
                        End If
                    End If
                    n.IOIndex = i
                    names.Add(n, False)
                Next
                header = "<<Begin list of items"
                sr.ReadUntilTag(header)
                For i As Integer = 0 To cn - 1
                    n = names(i)
                    If RaiseStatusEvents Then
                        lCadPanel.OnStatusChanged(StatusEventArgs.GetIncreaseArgs("Reading '" & Name & " (" & n.Name & ")...", 1))
                    End If
                    n.ReadClassSpecific(sr, fileVersion, ioContext, lCadPanel, header, errLog)
                    n.Close()
                Next
                lIgnoreValidation = False
        End Select
        Close()
        If Name = "LoadSequenceDictionary" Then
            header = ">>End Load Sequence Dictionary"
        Else
            header = ">>End " & Name
        End If
        sr.ReadUntilTag(header)
    End Sub

    '''<see cref="1.0.0.3"/>
    Private Sub Read_1_0_0_0(ByVal sr As MainClassLibrary.IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef header As String, ByRef errLog As String)

        ' The oldest layout has no count: items are read until a '>>End Name' line, and an end tag
        ' straight after the opening tag returns before Open.
        header = "<<Begin " & Name
        sr.ReadUntilTag(header)

        Dim n As IReference
        Dim props() As String = Nothing

        header = sr.ReadBlankLines
        If header = ">>End " & Name Then
            Exit Sub
        End If

        Dim ioMode As IOModeEnum = GetIOMode(fileVersion)

        ' In table mode the first line is the header and the first row follows it; in other modes
        ' each item reads its own data with ReadClassSpecific.
        If ioMode = IOModeEnum.TableData Then
            props = header.Split("|")
            For i As Integer = 0 To props.Length - 1
                props(i) = props(i).Trim
            Next
            header = sr.ReadLine()
        End If
        Open()
        Dim items() As String
        Do While header <> ">>End " & Name
            n = GetNewItem()
            n.Open()

            If ioMode = IOModeEnum.TableData Then
                items = header.Split("|")

                For i As Integer = 0 To props.Length - 1
                    MainClassLibrary.Reflection.SetPropertyValue(n, props(i), items(i).Trim)
                Next
            Else
                n.ReadClassSpecific(sr, fileVersion, ioContext, lCadPanel, header, errLog)
            End If
            n.Close()
            ' Duplicates are never merged here; the read item is dropped, and it is logged only
            ' when ioContext is anything other than exactly File.
            If dictionary.ContainsKey(n.Name) Then
                If ioContext <> IOContextEnum.File Then
                    errLog &= "Duplicate definition of '" & n.Name & "' ignored." & vbLf
                End If
            Else
                If Not Add(n) Then
                    errLog &= "Error defining '" & n.Name & "'. It has been ignored." & vbLf
                End If
            End If
            ' The next line is either another row or item, or the end tag that stops the loop.
            header = sr.ReadBlankLines
        Loop

        Close()

    End Sub

    Public Sub Write(ByVal sw As System.IO.TextWriter, ByVal ioContext As IOContextEnum, ByVal filter As FilterReference)
        ' Only items without OwnerSave that pass the optional filter are written, and the count
        ' written is the number of those items.
        Dim list As New MainClassLibrary.List(Of T)
        For Each obj As IReference In Me.list
            If Not obj.OwnerSave Then
                If filter Is Nothing OrElse filter(obj) Then
                    list.Add(obj, False)
                End If
            End If
        Next
        sw.WriteLine("<<" & Name)
        sw.WriteLine("Count = " & list.Count.ToString)
        ' The layout follows the panel's current file version. IOIndex is renumbered from 0 in
        ' write order, so reading the file back restores this order.
        Dim ioMode As IOModeEnum = GetIOMode(CadPanel.CurrentFileVersion)
        Dim n As IReference
        Dim i As Integer
        Dim o As IReference
        Select Case ioMode
            Case IOModeEnum.TableData
                WriteTableHeader(sw)
                For Each n In list
                    n.IOIndex = i
                    i += 1
                    WriteTableEntry(sw, n)
                Next
            Case IOModeEnum.SingleClass, IOModeEnum.MultipleClasses
                sw.WriteLine("<<" & 70.ToString)
                If ioMode = IOModeEnum.SingleClass Then
                    For Each o In list
                        sw.WriteLine(o.Name)
                    Next
                ElseIf ioMode = IOModeEnum.MultipleClasses Then
                    For Each o In list
                        ' MultipleClasses lines take the form 'identifier | name'; the readers
                        ' split them on '|' and trim both parts.
                        sw.WriteLine(GetClassIdentifier(o) & " | " & o.Name)
                    Next
                End If
                sw.WriteLine(">>" & 70.ToString)
                sw.WriteLine()
                sw.WriteLine("<<" & 60.ToString)
                For Each o In list
                    o.IOIndex = i
                    i += 1
                    o.WriteClassSpecific(sw, ioContext)
                Next
                sw.WriteLine(">>" & 60.ToString)
        End Select
        sw.WriteLine(">>" & Name)
        sw.WriteLine()

    End Sub

    Private Sub WriteTableEntry(ByVal sw As System.IO.TextWriter, ByVal obj As IReference)
        ' Each value is prefixed with '|' and the leading one is cut off: properties Name and
        ' Width with values A and 5 give '|A|5', written as 'A|5'. The '|' passed to
        ' GetFormattedValue is the separator in use.
        Dim str As String = ""
        For Each prop As String In IOPropertyNames
            str &= "|" & MainClassLibrary.Reflection.GetFormattedValue(obj, prop, "", False, Nothing, True, "|"c)
        Next
        str = str.Substring(1)
        sw.WriteLine(str)
    End Sub


    Public Sub WriteTableHeader(ByVal sw As System.IO.TextWriter)
        Dim str As New System.Text.StringBuilder
        Dim sep As Char = "|"
        ' Separators go only between names, so names A, B and C give 'A|B|C', matching the split
        ' done by the readers.
        Dim count As Integer = IOPropertyNames.Length
        Dim i As Integer

        For Each p As String In IOPropertyNames
            str.Append(p)
            i += 1
            If i < count Then
                str.Append(sep)
            End If
        Next
        sw.WriteLine(str.ToString)
    End Sub

#Region "IO Stuff"

    ''' <summary>The way in which the dictionary is written out to and read in from the binary file.</summary>
    Public Enum IOModeEnum
        ''' <summary>Just a table of data.</summary>
        TableData
        ''' <summary>Classes are written inside the dictionary such that each item in the dictionary has the same class.</summary>
        SingleClass
        ''' <summary>Classes are written inside the dictionary such that each item in the dictionary may have a different class.</summary>
        MultipleClasses
    End Enum

    ''' <summary>
    ''' Decides the layout for a file version: Write asks with the panel's current version, and each
    ''' reader asks with the file's version.
    ''' </summary>
    Public MustOverride Function GetIOMode(ByVal fileVersion As Version) As IOModeEnum

#End Region

End Class
