''' <summary>
''' A ListBox bound to an IBindingList that follows the list's changes, shows only the items that
''' pass Filter, and keeps its selection as the data objects themselves (SelectedItems).
''' </summary>
''' <remarks>Same purpose as ComboBoxBinding. The displayed items are the list's objects, so
''' DisplayMember and owner drawing work on them directly; FilteredIndex maps a displayed row back to
''' its position in DataSource.</remarks>
Public Class ListBoxBinding
    Inherits ListBox

#Region "Variables"
    Private lDataSource As IBindingList
    Private lFilter As Predicate(Of Object)
    Private lIgnoreDataSourceChanged As Boolean
    Private lSelectedItems As New MainClassLibrary.SelectedObjectCollection
    ''' <summary>
    ''' DataSource index of each displayed row.
    ''' </summary>
    Private translations As New List(Of Integer)
    ''' <summary>
    ''' Set while the control itself changes the rows or the selection, so that selection events
    ''' neither rebuild SelectedItems nor reach listeners.
    ''' </summary>
    Private ignoreSelectionChanged As Boolean
#End Region

    Public Sub New()
        AddHandler lSelectedItems.ListChanged, AddressOf SelectedItems_ListChanged
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Handlers move from the old list to the new one before the rows are rebuilt. Nothing leaves
    ''' the control empty.
    ''' </summary>
    Public Shadows Property DataSource As IBindingList
        Get
            Return lDataSource
        End Get
        Set(value As IBindingList)
            If lDataSource IsNot Nothing Then
                RemoveHandler lDataSource.ListSorted, AddressOf DataSource_ListSorted
                RemoveHandler lDataSource.ListChanged1, AddressOf DataSource_ListChanged
            End If
            lDataSource = value
            If lDataSource IsNot Nothing Then
                AddHandler lDataSource.ListSorted, AddressOf DataSource_ListSorted
                AddHandler lDataSource.ListChanged1, AddressOf DataSource_ListChanged
            End If
            ResetDisplayList()
        End Set
    End Property

    ''' <summary>
    ''' Only the items for which the predicate returns True are shown; Nothing shows them all.
    ''' </summary>
    Public Property Filter As Predicate(Of Object)
        Get
            Return lFilter
        End Get
        Set(value As Predicate(Of Object))
            lFilter = value
            ResetDisplayList()
        End Set
    End Property

    ''' <summary>
    ''' While True, changes of DataSource are not shown. Setting it back to False rebuilds the rows
    ''' once.
    ''' </summary>
    Public Property IgnoreDataSourceChanged As Boolean
        Get
            Return lIgnoreDataSourceChanged
        End Get
        Set(value As Boolean)
            Dim wasIgnoring As Boolean = lIgnoreDataSourceChanged
            lIgnoreDataSourceChanged = value
            If wasIgnoring AndAlso Not value Then ResetDisplayList()
        End Set
    End Property

    ''' <summary>
    ''' The selected data objects. Adding or removing items here selects or deselects their rows.
    ''' </summary>
    Public Shadows ReadOnly Property SelectedItems As MainClassLibrary.SelectedObjectCollection
        Get
            Return lSelectedItems
        End Get
    End Property
#End Region

#Region "Methods"
    Private Sub DataSource_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        If lIgnoreDataSourceChanged Then Return
        If e.ListChangedType = ListChangedType.ItemChanged Then
            Me.Refresh()
        Else
            ResetDisplayList()
        End If
    End Sub

    Private Sub DataSource_ListSorted(ByVal sender As Object, ByVal e As EventArgs)
        If lIgnoreDataSourceChanged Then Return
        ResetDisplayList()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If lDataSource IsNot Nothing Then
            RemoveHandler lDataSource.ListSorted, AddressOf DataSource_ListSorted
            RemoveHandler lDataSource.ListChanged1, AddressOf DataSource_ListChanged
            lDataSource = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' DataSource index of the displayed row, or -1 when there is no such row.
    ''' </summary>
    Public Function FilteredIndex(ByVal displayIndex As Integer) As Integer
        If displayIndex < 0 OrElse displayIndex >= translations.Count Then Return -1
        Return translations(displayIndex)
    End Function

    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        If ignoreSelectionChanged Then Return
        ' SelectedItems follows the rows selected by the user.
        ignoreSelectionChanged = True
        lSelectedItems.Clear()
        lSelectedItems.AddRange(MyBase.SelectedItems)
        ignoreSelectionChanged = False
        MyBase.OnSelectedIndexChanged(e)
    End Sub

    Protected Overrides Sub OnSelectedValueChanged(ByVal e As EventArgs)
        If ignoreSelectionChanged Then Return
        MyBase.OnSelectedValueChanged(e)
    End Sub

    ''' <summary>
    ''' Rebuilds the rows from DataSource and Filter. The selection is kept by object; objects no
    ''' longer shown leave SelectedItems.
    ''' </summary>
    Public Sub ResetDisplayList()
        Dim topIndex As Integer = Me.TopIndex
        Dim selectedCount As Integer = lSelectedItems.Count
        ignoreSelectionChanged = True
        Me.BeginUpdate()
        Me.Items.Clear()
        translations.Clear()
        If lDataSource IsNot Nothing Then
            For i As Integer = 0 To lDataSource.Count - 1
                If lFilter Is Nothing OrElse lFilter(lDataSource(i)) Then
                    Me.Items.Add(lDataSource(i))
                    translations.Add(i)
                End If
            Next
        End If
        SelectRows()
        lSelectedItems.Clear()
        lSelectedItems.AddRange(MyBase.SelectedItems)
        If topIndex < Me.Items.Count Then Me.TopIndex = topIndex
        Me.EndUpdate()
        ignoreSelectionChanged = False
        If lSelectedItems.Count <> selectedCount Then RaiseSelectionChanged()
    End Sub

    ''' <summary>
    ''' Raises SelectedIndexChanged and SelectedValueChanged once for a change made in code.
    ''' </summary>
    Private Sub RaiseSelectionChanged()
        MyBase.OnSelectedIndexChanged(New EventArgs)
        MyBase.OnSelectedValueChanged(New EventArgs)
    End Sub

    Private Sub SelectedItems_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        If ignoreSelectionChanged Then Return
        ignoreSelectionChanged = True
        SelectRows()
        ignoreSelectionChanged = False
        RaiseSelectionChanged()
    End Sub

    ''' <summary>
    ''' Selects exactly the rows whose objects are in SelectedItems.
    ''' </summary>
    Private Sub SelectRows()
        Dim items As Object() = lSelectedItems.ToArray()
        Me.ClearSelected()
        If Me.SelectionMode = SelectionMode.None Then Return
        For Each item As Object In items
            Dim i As Integer = Me.Items.IndexOf(item)
            If i >= 0 Then Me.SetSelected(i, True)
        Next
    End Sub
#End Region

End Class
