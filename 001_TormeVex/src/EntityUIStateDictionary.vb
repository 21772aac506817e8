' Keeps the panel's named EntityUIState objects, supplies the two default states and guards
' removal. A state still referenced by an entity in the current entity list, or the panel's
' current state, cannot be removed. FreezeUIStatesExcept dims and locks every other state while
' saving a clone of each, and ThawStates later copies those clones back; the frozenUIStates map
' links the two calls. Undo is not supported, and saving uses table data with the listed property
' names.
Imports MainClassLibrary

Public Class EntityUIStateDictionary
    Inherits ReferenceDictionary(Of EntityUIState)

    Private lBlockEditUIState As EntityUIState

    Friend ReadOnly Property BlockEditUIState As EntityUIState
        Get
            Return lBlockEditUIState
        End Get
    End Property

    Public Overrides ReadOnly Property SupportUndo As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Function CanRemoveInternal(item As EntityUIState, Optional ByRef msg As String = "") As Boolean
        ' The comparison is by reference, so another state with the same name does not block
        ' removal.
        For Each e As eEntity In CadPanel.CurrentEntityList
            If e.EntityUIState Is item Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Freezes all UI States, except the ones being passed as parameters.
    ''' </summary>
    ''' <param name="states">
    ''' The states that will not be frozen.
    ''' </param>
    Public Sub FreezeUIStatesExcept(ParamArray states As EntityUIState())
        ' If the dictionary is closed, it is opened for the loop and closed again afterwards, so
        ' its open state ends as it was found.
        Dim frozen As EntityUIState, originalOpenStatus = IsOpen
        If Not originalOpenStatus Then Open()
        For Each item As EntityUIState In Me
            ' Array.IndexOf matches by reference here, and an empty argument list freezes every
            ' state.
            If Array.IndexOf(states, item) = -1 Then
                ' The clone snapshots flags and transparency before they change. Each state is
                ' opened only for these edits and is closed afterwards, even if it was open
                ' before. Add throws for a state already in frozenUIStates, so ThawStates must run
                ' before freezing again.
                frozen = item.Clone
                item.Open()
                item.Transparency = 70
                item.AllowChangeLayer = False
                item.AllowEditGeometry = False
                item.AllowSelection = False
                item.Close()
                frozenUIStates.Add(item, frozen)
            End If
        Next
        If Not originalOpenStatus Then Close()
    End Sub

    Protected Overrides Function GetDefaultItems() As EntityUIState()
        Return {New EntityUIState(CadPanel, "Default UI State"),
                New EntityUIState(CadPanel, "BlockEditUIState")}
    End Function

    Public Function GetEntitiesOnUIState(ByVal uiStateNames As IEnumerable) As List(Of eEntity)
        Dim rv As New List(Of eEntity)({}), uiStateName As String
        For Each e As eEntity In CadPanel.CurrentEntityList
            For Each uiStateName In uiStateNames
                If e.EntityUIState.Name = uiStateName Then
                    rv.Add(e, False)
                End If
            Next
        Next
        Return rv
    End Function

    Public Overrides Function GetNewItem() As IReference
        Return New EntityUIState(CadPanel, GetValidName())
    End Function

    Protected Overrides Sub Init()
        MyBase.Init()
        ' This lookup relies on GetDefaultItems using exactly this name.
        lBlockEditUIState = Item("BlockEditUIState")
    End Sub

    Sub New(cp As CadPanel)
        MyBase.New(cp, "EntityUIStateDictionary")
        lNamePrefix = "ui"
    End Sub

    Protected Overrides Sub OnListChanged(e As ListChangedEventArgs)
        If e.ListChangedType = ListChangedType.RemoveItems Then
            For Each uiState As EntityUIState In e.ItemsAddedOrRemoved
                If CadPanel.CurrentEntityUIState Is uiState Then
                    ' The check runs before the base notification, so removing the panel's current
                    ' state throws instead of being announced.
                    Throw New Exception("Cannot delete current UI state.")
                End If
            Next
        End If

        MyBase.OnListChanged(e)
    End Sub

    Dim frozenUIStates As New Dictionary(Of EntityUIState, EntityUIState)

    Public Sub ThawStates()
        Dim originalState As Boolean = IsOpen
        If Not originalState Then Open()
        For Each k In frozenUIStates.Keys
            ' MatchTo writes fields directly, so the live states need not be opened and raise no
            ' Changed event; the map is emptied once all are restored.
            k.MatchTo(frozenUIStates.Item(k))
        Next
        If Not originalState Then Close()
        frozenUIStates.Clear()
    End Sub

    Public ReadOnly Overrides Property IOPropertyNames As String()
        Get
            Return lIOPropertyNames
        End Get
    End Property

    Private Shared lIOPropertyNames As String() = {
        "Name",
        "AllowChangeLayer",
        "AllowEditGeometry",
        "HideEntities",
        "Transparency"}

    Public Overrides Function GetIOMode(fileVersion As Version) As IOModeEnum
        Return IOModeEnum.TableData
    End Function
End Class
