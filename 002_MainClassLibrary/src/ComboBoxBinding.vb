Imports System
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' An alternative implementation for a ComboBox control that can be bound to a collection and synchronize with changes to the collection.
''' </summary>
''' <remarks>The built-in datasource binding for standard ComboBoxes takes an item's display member value at the time it's added to the list. Since none of 
''' the data objects that will be used in the application implement a ToString() override and won't implement INotifyPropertyChanged, changes to a collection
''' item cannot therefore be reflected automatically in the ComboBox that it is bound to unless the list is rebuilt. This class adds the behaviour of re-evaluating
''' the item's property/method and retrieving a new value for the ComboBox item's display member value any time an item is changed.
''' If INotifyPropertyChanged was implement, this class's technique of manually polling for changes on collection events would not be necessary.</remarks>
Public Class ComboBoxBinding
    Inherits ComboBox

#Region "Variables"
    ''' <summary>
    ''' The collection that is contained within the ComboBox.
    ''' </summary>
    Private lDataSource As IBindingList

    ''' <summary>
    ''' Used to flag if OnSelectionChanged() can execute. If the list contents change, the internal ComboBox SelectedIndex value will be updated to remain unchanged.
    ''' When this update occurs the ComboBox.SelectedIndexChanged() event is raised. We will ignore this event until the underlying combo box list is ready.
    ''' </summary>
    ''' <remarks>In essence, a call is made to OnSelectedIndexChanged() after the call to OnListChanged() and OnListSorted(). By 'ignoring' the initial call
    ''' to OnSelectedIndexChanged() we are ensuring that the selected item is not inadvertently lost.</remarks>
    Private ignoreSelectionChanged As Boolean
#End Region

    ''' <summary>
    ''' Handlers move from the old list to the new one before the display list is rebuilt. Assigning
    ''' Nothing leaves the control with no items.
    ''' </summary>
    Public Property DataSource As IBindingList
        Get
            Return Me.lDataSource
        End Get
        Set(value As IBindingList)
            If (Not (Me.lDataSource Is Nothing)) Then
                RemoveHandler Me.lDataSource.ListSorted, New EventHandler(AddressOf Me.DataSource_ListSorted)
                RemoveHandler Me.lDataSource.ListChanged1, New ListChangedEventHandler(AddressOf Me.DataSource_ListChanged)
            End If
            Me.lDataSource = value
            If (Not (Me.lDataSource Is Nothing)) Then
                AddHandler Me.lDataSource.ListSorted, New EventHandler(AddressOf Me.DataSource_ListSorted)
                AddHandler Me.lDataSource.ListChanged1, New ListChangedEventHandler(AddressOf Me.DataSource_ListChanged)
            End If
            Me.ResetDisplayList()
        End Set
    End Property

    ''' <summary>
    ''' Shadows, so callers holding a base ComboBox reference get the base SelectedItem instead.
    ''' This relies on Items being in the same order as lDataSource.
    ''' </summary>
    Public Shadows Property SelectedItem As Object
        Get
            If ((Not (Me.lDataSource Is Nothing)) AndAlso ((Me.SelectedIndex >= 0) AndAlso (Me.SelectedIndex < Me.lDataSource.Count))) Then
                Return Me.lDataSource.Item(Me.SelectedIndex)
            End If
            Return Nothing
        End Get
        Set(value As Object)
            If (((Me.lDataSource Is Nothing) OrElse (value Is Nothing))) Then
                Me.SelectedIndex = -1
            Else
                ' A value that is not in the list gives IndexOf -1, which clears the selection.
                Me.SelectedIndex = Me.lDataSource.IndexOf(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' ItemChanged only refreshes the text and keeps the same index. Adds, removes and resets
    ''' rebuild the list and reselect by object, because positions may have moved.
    ''' </summary>
    Private Sub DataSource_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        If (e.ListChangedType = ListChangedType.ItemChanged) Then
            Me.RefreshDisplayList()
        Else
            Me.ResetDisplayList()
        End If
    End Sub

    Private Sub DataSource_ListSorted(ByVal sender As Object, ByVal e As EventArgs)
        Me.ResetDisplayList()
    End Sub

    ''' <summary>
    ''' Unhooking means the bound list no longer holds references to this control through its event
    ''' handlers.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If (Not (Me.lDataSource Is Nothing)) Then
            RemoveHandler Me.lDataSource.ListSorted, New EventHandler(AddressOf Me.DataSource_ListSorted)
            RemoveHandler Me.lDataSource.ListChanged1, New ListChangedEventHandler(AddressOf Me.DataSource_ListChanged)
            Me.lDataSource = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Setting MyBase.SelectedItem raises SelectedIndexChanged again; the flag swallows that nested
    ''' call so listeners see the event once. While the display list is being rebuilt, the flag
    ''' suppresses the event entirely.
    ''' </summary>
    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        If (Not Me.ignoreSelectionChanged) Then
            Me.ignoreSelectionChanged = True

            If (Me.SelectedIndex = -1) Then
                MyBase.SelectedItem = Nothing
            Else
                MyBase.SelectedItem = Me.Items(Me.SelectedIndex)
            End If

            Me.ignoreSelectionChanged = False
            MyBase.OnSelectedIndexChanged(e)
        End If
    End Sub

    Protected Overrides Sub OnSelectionChangeCommitted(e As EventArgs)
        MyBase.OnSelectionChangeCommitted(e)
        ' Every committed choice also raises Validated, so handlers on Validated see user
        ' selections.
        MyBase.OnValidated(e)               'Raises the control's Validated() event.
    End Sub

    ''' <summary>
    ''' Update the ComboBox's item list with new values for each list item, but preserve the SelectedIndex and ListIndex values.
    ''' </summary>
    ''' <remarks>When a ComboBox List is updated, its ListIndex and SelectedIndex properties are also updated. 
    ''' The ListIndex is set to the current item in focus (the item that's 'highlighted' by the next selection action), 
    ''' and the SelectedIndex is the item that is currently selected.</remarks>
    Public Sub RefreshDisplayList()
        ' Selection is restored by index, which holds only when the items kept their positions.
        Me.ignoreSelectionChanged = True

        Dim index As Integer
        Dim selectionIndex As Integer = Me.SelectedIndex
        ' An upper bound of Count - 1 gives exactly Count slots, one per list item.
        Dim displayArray(lDataSource.Count - 1) As Object

        If (Me.DisplayMember = "") Then
            For Each obj In Me.lDataSource
                displayArray(index) = obj.ToString()
                index += 1
            Next
        Else
            Dim p As PropertyInfo = Reflection.GetPropertyInfo(Me.lDataSource(0), Me.DisplayMember, Nothing, Nothing, Nothing, Nothing)

            For Each obj In Me.lDataSource
                'Use GetFormattedValue() to synchronize with the formatting the ComboBoxBase does when binding rather than implemented here within this class.
                displayArray(index) = Reflection.GetFormattedValue(obj, Me.DisplayMember, Me.FormatString, True, Nothing, False, "|"c)
                index += 1
            Next
        End If

        Me.Items.Clear()
        Me.Items.AddRange(displayArray)
        ' Restored while the flag is set, so no SelectedIndexChanged handling runs.
        Me.SelectedIndex = selectionIndex
        Me.ignoreSelectionChanged = False
    End Sub

    ''' <summary>
    ''' Update the ComboBox's item list with new values for each list item, but preserve the SelectedIndex and ListIndex values.
    ''' </summary>
    ''' <remarks>When a ComboBox List is updated, its ListIndex and SelectedIndex properties are also updated. 
    ''' The ListIndex is set to the current item in focus (the item that's 'highlighted' by the next selection action), 
    ''' and the SelectedIndex is the item that is currently selected.</remarks>
    Public Sub ResetDisplayList()
        ' Selection is restored by object rather than by index, since sorting, adding or removing
        ' can move items.
        Me.ignoreSelectionChanged = True

        If (Me.lDataSource Is Nothing) OrElse (Me.lDataSource.Count = 0) Then
            Me.Items.Clear()
        Else
            Dim index As Integer
            ' Read before Items.Clear, which resets the selection.
            Dim previousItem As Object = Me.SelectedItem
            Dim displayArray(lDataSource.Count - 1) As Object

            If (Me.DisplayMember = "") Then
                For Each obj In Me.lDataSource
                    displayArray(index) = obj.ToString()
                    index += 1
                Next
            Else
                For Each obj In Me.lDataSource
                    displayArray(index) = Reflection.GetFormattedValue(obj, Me.DisplayMember, Me.FormatString, True, Nothing, False, "|"c)
                    index += 1
                Next
            End If

            Me.Items.Clear()
            Me.Items.AddRange(displayArray)

            ' If the previous item has left the list, the selection stays cleared.
            If previousItem IsNot Nothing Then
                'Reinstate the Previously selected item.
                index = Me.lDataSource.IndexOf(previousItem)
                If (index >= 0) Then
                    Me.SelectedIndex = index
                    MyBase.SelectedItem = Me.Items(Me.SelectedIndex)
                End If
            End If
        End If

        Me.ignoreSelectionChanged = False
    End Sub

End Class
