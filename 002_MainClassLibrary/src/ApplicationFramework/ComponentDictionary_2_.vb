' Keeps a list of named components in step with a name-to-member dictionary, so members can be
' found by name as well as by position. List changes pass through two hooks. OnListChanging gives
' blank or invalid names a generated one and can cancel a replacement. OnListChanged then enters
' the names into the dictionary and tells removed members they are deleted. Handlers attached to
' each member rekey the dictionary after a rename that NameIsValid has approved. ValidateMembers
' walks the members, writes a status log against Parent and records the failing ones for
' InvalidComponents.
Imports System.ComponentModel

Namespace ApplicationFramework
    Partial Public MustInherit Class ComponentDictionary(Of T As IComponent, tParent As Class)
        Inherits BindingList(Of T)
        Implements IComponentDictionary

        ''' <summary>
        ''' Used by NameIsValid for its duplicate check; a blank name reports False without touching
        ''' the dictionary.
        ''' </summary>
        Public Function ContainsKey(ByVal name As String) As Boolean Implements IComponentDictionary.ContainsKey
            If name = "" Then Return False
            Return lDictionary.ContainsKey(name)
        End Function
        ''' <summary>
        ''' Filled by ValidateMembers with the members still invalid after UpdateStatus, and emptied
        ''' at the start of each run.
        ''' </summary>
        Private lInvalidComponents As New List(Of IComponent)({})
        Public ReadOnly Property InvalidComponents() As ReadOnlyList(Of IComponent) Implements IComponentDictionary.InvalidComponents
            Get
                Return lInvalidComponents.ReadOnlyList
            End Get
        End Property

        Default Overloads ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return MyBase.Item(index)
            End Get
        End Property
        ''' <summary>
        ''' Unlike the interface indexer below, an unknown key gives Nothing here instead of an
        ''' exception from the dictionary.
        ''' </summary>
        Default Overloads ReadOnly Property Item(ByVal key As String) As T
            Get
                If lDictionary.ContainsKey(key) Then
                    Return lDictionary(key)
                End If
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property IComponentDictionary_Item(ByVal key As String) As IComponent Implements IComponentDictionary.Item
            Get
                Return lDictionary(key)
            End Get
        End Property
        ''' <summary>
        ''' Counter for generated names; it only moves forward, so a name freed by a removal below
        ''' the counter is not handed out again.
        ''' </summary>
        Private lCurrentIndex As Integer = 1
        ''' <summary>
        ''' Protected so subclass constructors can set the prefix, as DocumentDictionary does.
        ''' </summary>
        Protected lNamePrefix As String
        Public Property NamePrefix() As String
            Get
                Return lNamePrefix
            End Get
            Set(ByVal value As String)
                lNamePrefix = value
            End Set
        End Property
        Public Overloads Sub Clear() Implements IComponentDictionary.Clear
            Me.RemoveRange(0, Me.Count)
        End Sub
        Public Overloads Function Contains(ByVal item As T) As Boolean
            Return MyBase.Contains(item)
        End Function
        ''' <summary>
        ''' Name-to-member index; the Item and ContainsKey lookups, Name_Validated and OnListChanged
        ''' all rely on its keys matching the members' current names.
        ''' </summary>
        Private lDictionary As New Dictionary(Of String, T)
        ''' <summary>
        ''' A new member for the table reader, not yet added; Nothing where members are not
        ''' created this way.
        ''' </summary>
        Public MustOverride Function GetNew() As IComponent Implements IComponentDictionary.GetNew
        Private lParent As tParent
        Public ReadOnly Property Parent() As tParent
            Get
                Return lParent
            End Get
        End Property
        ''' <summary>
        ''' Tries the prefix plus the counter padded to three digits: prefix "Layer" gives
        ''' "Layer001", then "Layer002" while that is taken, and past 999 the number grows to four
        ''' digits. The name is not reserved, so two calls before an add return the same value.
        ''' </summary>
        Public Overridable Function GetValidName() As String Implements IComponentDictionary.GetValidName
            Do While lDictionary.ContainsKey(lNamePrefix & lCurrentIndex.ToString.PadLeft(3, "0"))
                lCurrentIndex += 1
            Loop
            Return lNamePrefix & lCurrentIndex.ToString.PadLeft(3, "0")
        End Function
        ''' <summary>
        ''' Attaches or detaches the rename handlers for each member as well as whatever the base
        ''' class manages, so a member's renames keep its dictionary key current.
        ''' </summary>
        Protected Overrides Sub ManageHandlersSingle(ByVal obj As T, ByVal add As Boolean)
            MyBase.ManageHandlersSingle(obj, add)
            With obj
                If add Then
                    AddHandler .NameValidating, AddressOf Name_Validating
                    AddHandler .NameValidated, AddressOf Name_Validated
                Else
                    RemoveHandler .NameValidating, AddressOf Name_Validating
                    RemoveHandler .NameValidated, AddressOf Name_Validated
                End If
            End With
        End Sub
        ''' <summary>
        ''' Checks run in order and the first failure wins: blank, spaces only, '|', '.', longer
        ''' than 40 characters, then already used in this list. For example, "a.b" fails on the
        ''' period before length or duplication are looked at. errMsg is left untouched on success.
        ''' </summary>
        Public Overridable Function NameIsValid(ByVal name As String, ByRef errMsg As String) As Boolean Implements IComponentDictionary.NameIsValid
            If name = "" Then
                errMsg = "Name cannot be blank."
                Return False
            ElseIf name.Replace(" ", "") = "" Then
                errMsg = "Name cannot be made of only spaces."
                Return False
            ElseIf name.Contains("|") Then
                errMsg = "Name cannot contain the pipe '|' character."
                Return False
            ElseIf name.Contains(".") Then
                errMsg = "Name cannot contain the period '.' character."
                Return False
            ElseIf name.Length > 40 Then
                errMsg = "Name must be less than (" & 40.ToString & ") characters."
                Return False
            ElseIf ContainsKey(name) Then
                errMsg = "An item named '" & name & "' already exists."
                Return False
            Else
                Return True
            End If
        End Function
        ''' <summary>
        ''' Set while OnListChanged renames incoming members, so the handlers below neither recheck
        ''' those names nor rekey the dictionary for them.
        ''' </summary>
        Private ignoreNameValidation As Boolean
        ''' <summary>
        ''' Cancels the rename when the sender's Name fails NameIsValid, and writes the reason into
        ''' e.Message.
        ''' </summary>
        Protected Sub Name_Validating(ByVal sender As Object, ByVal e As ValidatingEventArgs)
            If ignoreNameValidation Then Return
            Dim item As T = sender
            e.Cancel = Not NameIsValid(item.Name, e.Message)
        End Sub
        ''' <summary>
        ''' Moves the member's dictionary entry from e.OldValue to its new name; sender.name is
        ''' late-bound, so the sender must expose a Name member.
        ''' </summary>
        Protected Sub Name_Validated(ByVal sender As Object, ByVal e As ValidatingEventArgs)
            If ignoreNameValidation Then Return
            lDictionary.Remove(e.OldValue)
            lDictionary.Add(sender.name, sender)
        End Sub
        Public Sub New(ByVal parent As tParent, ByVal name As String)
            MyBase.New(name)
            lParent = parent
        End Sub
        Protected Overrides Sub OnListChanged(ByVal e As ListChangedEventArgs)
            MyBase.OnListChanged(e)
            Select Case e.ListChangedType
                Case ListChangedType.AddItems
                    ' OnListChanging checks names only against members already present, so two
                    ' blank items in one batch can get the same generated name. The ContainsKey
                    ' test here renames the second item before it is entered, which avoids a
                    ' duplicate-key exception from Add.
                    ignoreNameValidation = True
                    For Each item As T In e.ItemsAddedOrRemoved
                        If item.Name = "" OrElse ContainsKey(item.Name) Then item.Name = GetValidName()
                        lDictionary.Add(item.Name, item)
                    Next
                    ignoreNameValidation = False
                Case ListChangedType.RemoveItems
                    For Each item As T In e.ItemsAddedOrRemoved
                        lDictionary.Remove(item.Name)
                        item.NotifyDeleted()
                    Next
                Case ListChangedType.ReplaceItem
                    ' The old key leaves before the new one is added, so a replacement may carry
                    ' the same name as the item it replaces.
                    lDictionary.Remove(e.OldReplacedItem.Name)
                    lDictionary.Add(e.NewReplacingItem.Name, e.NewReplacingItem)
                    Dim replacedItem As T = e.OldReplacedItem
                    replacedItem.NotifyDeleted()

            End Select
        End Sub
        ''' <summary>
        ''' Added items are never refused for their names: blank or invalid ones are renamed
        ''' instead, and a batch is cancelled only when it is empty. A replacement keeps its name if
        ''' it equals the old one; otherwise a failed NameIsValid cancels it.
        ''' </summary>
        Protected Overrides Sub OnListChanging(ByVal e As ListChangedEventArgs)
            Select Case e.ListChangedType
                Case ListChangedType.AddItems
                    For i As Integer = 0 To e.ItemsAddedOrRemoved.Count - 1
                        Dim item As T = e.ItemsAddedOrRemoved(i)
                        If item.Name = "" OrElse Not NameIsValid(item.Name, e.Message) Then
                            item.Name = GetValidName()
                        End If
                    Next
                    e.Cancel = e.ItemsAddedOrRemoved.Count = 0
                Case ListChangedType.ReplaceItem
                    Dim item As T = e.NewReplacingItem
                    If item.Name = "" Then item.Name = GetValidName()
                    If item.Name <> e.OldReplacedItem.Name AndAlso Not NameIsValid(item.Name, e.Message) Then e.Cancel = True
            End Select
            ' A change cancelled here is kept in lLastListChangeArgs and does not reach the base
            ' class.
            If e.Cancel Then
                lLastListChangeArgs = e
            Else
                MyBase.OnListChanging(e)
            End If
            ' Prefixes the list's own name, e.g. "Layers could not be changed: Name cannot be
            ' blank.", or uses a generic line when no reason was given.
            If e.Cancel Then
                If e.Message = "" Then
                    e.Message = Name & " could not be changed."
                Else
                    e.Message = Name & " could not be changed: " & e.Message
                End If
            End If
        End Sub
        Private lLastListChangeArgs As ListChangedEventArgs
        ''' <summary>
        ''' Unknown names are ignored silently.
        ''' </summary>
        Public Sub RemoveByName(ByVal name As String)
            If lDictionary.ContainsKey(name) Then Me.Remove(lDictionary(name))
        End Sub
        ''' <summary>
        ''' Returns True when every member is valid, or when the list is empty and allowEmptyList is
        ''' set. logValidItems chooses between logging every member and logging only the invalid
        ''' ones; in the quiet mode the header is written at the first failure, and one OK line is
        ''' written when none fails. Example: a list "Layers" with 3 members, one invalid, and
        ''' logValidItems False logs "Layers (3) total:" and that member's line, then returns False.
        ''' </summary>
        Public Overridable Function ValidateMembers(ByVal logValidItems As Boolean, ByVal addSpace As Boolean, ByVal allowEmptyList As Boolean, Optional sm As IStatusMonitor = Nothing) As Boolean
            lInvalidComponents.Clear()
            If Count = 0 Then
                If allowEmptyList Then
                    ComponentBase.AddLogLine(Parent, Name & ": OK (none defined)")
                    Return True
                End If
            End If
            If Count = 0 Then
                ComponentBase.AddLogLine(Parent, Name & ": Invalid (none defined)")
                Return False

            End If
            ' result becomes True once any member is found invalid; the function returns its
            ' negation.
            Dim result As Boolean = False
            If sm IsNot Nothing Then
                sm.StartProgress("Validating " & Name & "...", Count)
            End If
            If logValidItems Then
                ComponentBase.AddLogLine(Parent, Name & " (" & Count.ToString & ") total:")
                For Each item As T In Me
                    ' Only members not already valid are re-evaluated, so a valid member's status
                    ' is taken as it stands.
                    If Not item.IsValid Then item.UpdateStatus()
                    ' The validation log is appended on a new line only for invalid members that
                    ' have something to show.
                    If item.IsValid OrElse item.ValidationLog = "" Then
                        ComponentBase.AddLogLine(Parent, item.Name & ": " & item.Status)
                    Else
                        ComponentBase.AddLogLine(Parent, item.Name & ": " & item.Status & vbLf & item.ValidationLog)
                    End If
                    If Not item.IsValid Then
                        result = True
                        lInvalidComponents.Add(item)
                    End If
                    If sm IsNot Nothing Then
                        sm.Increase()
                    End If
                Next
            Else
                For Each item As T In Me
                    If Not item.IsValid Then item.UpdateStatus()
                    If Not item.IsValid Then
                        If Not result Then
                            ComponentBase.AddLogLine(Parent, Name & " (" & Count.ToString & ") total:")
                        End If
                        If item.ValidationLog = "" Then
                            ComponentBase.AddLogLine(Parent, item.Name & ": " & item.Status)
                        Else
                            ComponentBase.AddLogLine(Parent, item.Name & ": " & item.Status & vbLf & item.ValidationLog)
                        End If
                        result = True
                        lInvalidComponents.Add(item)
                    End If
                    If sm IsNot Nothing Then
                        sm.Increase()
                    End If
                Next
                If Not result Then
                    ComponentBase.AddLogLine(Parent, Name & " (" & Count.ToString & ") total: OK")
                End If
            End If
            ' Both empty-list returns above leave before this point, so they neither start
            ' progress nor add the blank line.
            If sm IsNot Nothing Then
                sm.EndProgress()
            End If
            If addSpace Then
                ComponentBase.AddLogLine(Parent, "")
            End If
            Return Not result
        End Function
    End Class
End Namespace
