' A ListView that mirrors a bindable list. SetLinkedProperties names the item properties shown as
' columns, and each refresh rebuilds the rows by reading those properties through reflection. Only
' rows whose text in the filter column matches a Like pattern are kept. lFilteredIndices maps each
' displayed row to its position in the bound list and is used wherever rows and list items are
' translated in either direction. Events from the list trigger a full or a single-row refresh,
' column clicks sort the list, and the key and mouse handlers manage selection, batching
' SelectionChanged through a suppression flag set around multi-item changes.
Imports System.ComponentModel

<ToolboxBitmap(GetType(ListView))>
<ToolboxItem(True)>
Public Class BindingListView
    Inherits ListView

    'read-only properties
    '------------------------------------------------------------------------------------
    'bound IBindingList
    Protected lBoundList As IBindingList
    '------------------------------------------------------------------------------------


    'read-write properties
    '------------------------------------------------------------------------------------
    'automatically sizes the width of columns when set
    Public Enum AutoSizeColumnModeEnum
        None = 0
        EqualSpacing = 1
        FitContent = 2
        FitHeader = 3
        BestFit = 4
    End Enum
    ''' <summary>
    ''' BestFit by default; AutoSizeColumns reads it on each refresh that asks for autosizing.
    ''' </summary>
    Private lAutoSizeColumnMode As AutoSizeColumnModeEnum = AutoSizeColumnModeEnum.BestFit
    Public Property AutoSizeColumnMode As AutoSizeColumnModeEnum
        Get
            Return lAutoSizeColumnMode
        End Get
        Set(value As AutoSizeColumnModeEnum)
            lAutoSizeColumnMode = value
        End Set
    End Property
    '------------------------------------------------------------------------------------
    'IBindingList
    Public Property BoundList As IBindingList
        Get
            Return lBoundList
        End Get
        Set(value As IBindingList)

            ' Assigning Nothing is ignored, so the current list stays bound and its handlers stay
            ' attached.
            If value Is Nothing Then Exit Property

            ' The old handlers are detached before the swap so the previous list can no longer
            ' trigger refreshes of this view.
            If lBoundList IsNot Nothing Then
                RemoveHandler lBoundList.ListChanged1, AddressOf BoundList_Changed
                RemoveHandler lBoundList.ListSorted, AddressOf BoundList_Sorted
            End If

            ' Setting the list does not rebuild rows; they appear on the next RefreshListItems or
            ' SetLinkedProperties call.
            lBoundList = value
            If lBoundList IsNot Nothing Then
                AddHandler lBoundList.ListChanged1, AddressOf BoundList_Changed
                AddHandler lBoundList.ListSorted, AddressOf BoundList_Sorted
            End If

        End Set
    End Property
    '------------------------------------------------------------------------------------
    'sets the filter string
    Private lFilter As String = "*"
    Public Property Filter As String
        Get
            Return lFilter
        End Get
        Set(value As String)
            ' The pattern is applied with the Like operator to the cell at FilterColumn, and the
            ' default "*" matches every row. The refresh neither autosizes nor reselects, so an
            ' existing selection is lost and SelectionChanged is raised if there was one.
            lFilter = value
            RefreshListItems(False, False)
        End Set
    End Property
    '------------------------------------------------------------------------------------
    'index of column to use for filtering
    Private lFilterColumn As Integer = 0
    Public Property FilterColumn As Integer
        Get
            Return lFilterColumn
        End Get
        Set(value As Integer)
            ' This is a position among the displayed columns, not an index into the linked
            ' property names, because it picks a subitem of each row.
            lFilterColumn = value
            RefreshListItems(False, False)
        End Set
    End Property
    '------------------------------------------------------------------------------------
    'IgnoreChanges -> This is simply passed to the underlying BindingList
    Private lIgnoreChanges As Boolean
    Public Property IgnoreChanges As Boolean
        Get
            Return lIgnoreChanges
        End Get
        Set(value As Boolean)
            lIgnoreChanges = value
            If lBoundList IsNot Nothing Then
                ' The flag is forwarded to the list, and BoundList_Changed and BoundList_Sorted
                ' also check the local copy and skip refreshes while it is True.
                lBoundList.IgnoreChanges = value
            End If
        End Set
    End Property
    '------------------------------------------------------------------------------------
    'the currently selected object
    '   SelectedObject simply returns the single currently selected object (the first if multiple selection)
    Public ReadOnly Property SelectedObject As Object
        Get
            If lBoundList Is Nothing Then Return Nothing
            If Me.SelectedIndices.Count = 0 Then Return Nothing
            ' The selected row is a display position, so it is mapped through lFilteredIndices
            ' first; if filter "A*" matches list items 1 and 3, selecting row 1 returns list item
            ' 3.
            Return lBoundList.Item(lFilteredIndices.Item(Me.SelectedIndices.Item(0)))
        End Get
    End Property
    '------------------------------------------------------------------------------------
    'the list of selected objects
    Private lSelectedObjects As ArrayList = New ArrayList
    Public ReadOnly Property SelectedObjects As ArrayList
        Get
            ' Returns a read-only wrapper over the internal list rather than a copy, so callers
            ' see later updates made by UpdatedSelectedObjects.
            Return ArrayList.ReadOnly(lSelectedObjects)
        End Get
    End Property
    '------------------------------------------------------------------------------------
    'the current sorted column
    '   Returns -1 if no properties have yet been linked
    Public ReadOnly Property SortedColumn As Integer
        Get
            ' The result is an index into lPropertyNames, not a displayed position; Array.IndexOf
            ' also yields -1 when the sorted property is not one of the linked names.
            If lPropertiesSet AndAlso lBoundList IsNot Nothing AndAlso lBoundList.SortedPropertyName <> "" Then
                Return Array.IndexOf(lPropertyNames, lBoundList.SortedPropertyName)
            End If
            Return -1
        End Get
    End Property
    '------------------------------------------------------------------------------------
    'determines if columns will sort when clicked
    Private lSortOnColumnClick As Boolean = True
    Public Property SortOnColumnClick As Boolean
        Get
            Return lSortOnColumnClick
        End Get
        Set(value As Boolean)
            lSortOnColumnClick = value
        End Set
    End Property
    '------------------------------------------------------------------------------------


    'events
    '------------------------------------------------------------------------------------
    'when an item in the list has been selected
    Public Event SelectionChanged As EventHandler
    '------------------------------------------------------------------------------------


    'private
    '------------------------------------------------------------------------------------
    Protected Sub BoundList_Changed(sender As Object, e As ListChangedEventArgs)
        If lIgnoreChanges = True Then Exit Sub
        ' An edit to one item updates just that row in place. Any other change type rebuilds all
        ' rows, autosizes the columns and tries to reselect the same row positions.
        Select Case e.ListChangedType
            Case ListChangedType.ItemChanged
                RefreshListItem(Me, e.ChangedItemIndex)
            Case Else
                RefreshListItems(True, True)
        End Select
    End Sub
    Protected Sub BoundList_Sorted(sender As Object, e As EventArgs)
        If lIgnoreChanges = True Then Exit Sub
        ' A sort reorders the items, so the rows are rebuilt; column widths stay as they are and
        ' the selection is not restored.
        RefreshListItems(False, False)
    End Sub
    '------------------------------------------------------------------------------------
    Private Enum ColumnImageEnum
        SortAscending = 0
        SortDescending = 1
    End Enum
    '------------------------------------------------------------------------------------
    Private lAttributesRead As Boolean
    ''' <summary>
    ''' False until SetLinkedProperties runs; while it is False, both refresh routines do nothing
    ''' and SortedColumn returns -1.
    ''' </summary>
    Protected lPropertiesSet As Boolean = False
    ''' <summary>
    ''' lPropertyNames, lHeaderNames and lFormatStrings are parallel arrays indexed by property
    ''' position, and lVisibleColumns maps displayed column positions to these indices.
    ''' </summary>
    Protected lPropertyNames() As String
    Protected lHeaderNames() As String
    Protected lFormatStrings() As String
    ''' <summary>
    ''' Holds one entry per displayed column; it is resized in RefreshColumnHeaders and filled by
    ''' CalculateColumnWidths.
    ''' </summary>
    Private lColumnWidths() As Integer
    '------------------------------------------------------------------------------------
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Detaching here keeps the bound list from calling back into a disposed control.
        If lBoundList IsNot Nothing Then
            RemoveHandler lBoundList.ListChanged1, AddressOf BoundList_Changed
            RemoveHandler lBoundList.ListSorted, AddressOf BoundList_Sorted
            lBoundList = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
    '------------------------------------------------------------------------------------
    Public Sub New()

        'images
        Me.SmallImageList = New ImageList
        ' The keys added here are the header ImageKey values: "Blank" goes on every new header and
        ' on the previously sorted one, and the sort icons go on the clicked header.
        Me.SmallImageList.ImageSize = New Size(9, 8)
        Me.SmallImageList.Images.Add("Blank", New Bitmap(1, 1))
        Me.SmallImageList.Images.Add("Sort Ascending", My.Resources.Icon08_SortAscending)
        Me.SmallImageList.Images.Add("Sort Descending", My.Resources.Icon08_SortDescending)

        'set layout
        Me.FullRowSelect = True
        Me.HideSelection = False

        'set columns
        Me.ContextMenuStrip = New ContextMenuStrip
        Me.ContextMenuStrip.AutoSize = True
        ' This menu entry opens VisibleColumnsForm to choose which linked properties are shown.
        Dim tsi As New ToolStripMenuItem("Set Visible Columns")
        tsi.Width = 100
        tsi.DisplayStyle = ToolStripItemDisplayStyle.Text
        Me.ContextMenuStrip.Items.Add(tsi)
        AddHandler tsi.Click, AddressOf SetVisibleColumns_Clicked

    End Sub
    Protected Overrides Sub OnColumnClick(ByVal e As ColumnClickEventArgs)

        If SortOnColumnClick = False Then Exit Sub
        If lBoundList Is Nothing Then Exit Sub

        ' SortedColumn is a property index, so it is translated to its displayed position before
        ' its icon is cleared; a hidden sorted column gives -1 and is skipped.
        If Me.SortedColumn <> -1 Then
            Dim k As Integer = lVisibleColumns.IndexOf(Me.SortedColumn)
            If k <> -1 Then
                Dim col As ColumnHeader = CType(Me.Columns.Item(k), ColumnHeader)
                col.ImageKey = "Blank"
            End If
        End If
        ' The clicked display position is mapped to its property name for sorting, and the icon
        ' then follows whatever SortDirection the list reports.
        Dim p As String = lPropertyNames(Me.lVisibleColumns.Item(e.Column))
        lBoundList.Sort(p)
        Dim c As ColumnHeader = CType(Me.Columns.Item(e.Column), ColumnHeader)
        Select Case lBoundList.SortDirection
            Case ListSortDirection.Ascending
                c.ImageKey = "Sort Ascending"
            Case ListSortDirection.Descending
                c.ImageKey = "Sort Descending"
        End Select
    End Sub
    Protected Overrides Sub OnItemSelectionChanged(ByVal e As ListViewItemSelectionChangedEventArgs)
        ' While a mouse press or a batch operation holds the suppression flag, changes are only
        ' recorded in lSelectedItemChanged. Otherwise SelectionChanged is raised only when an item
        ' becomes selected, not when one is deselected.
        If lSuppressSelectionChangedEvent = True Then
            lSelectedItemChanged = True
        Else
            If e.IsSelected = True Then
                UpdatedSelectedObjects(Me)
                RaiseEvent SelectionChanged(Me, New EventArgs)
            End If
        End If
    End Sub
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Escape, Delete, Backspace, A and C are handled here, and only other keys reach the base
        ' handler.
        Select Case e.KeyCode
            Case Keys.Escape
                ' The selection is cleared under suppression so that a single SelectionChanged
                ' reports the empty selection.
                Me.BeginUpdate()
                lSuppressSelectionChangedEvent = True
                Me.SelectedIndices.Clear()
                UpdatedSelectedObjects(Me)
                lSuppressSelectionChangedEvent = False
                Me.EndUpdate()
                RaiseEvent SelectionChanged(Me, New EventArgs)
            Case Keys.Delete, Keys.Back
                ' Objects, not row indices, are passed to RemoveRange, so the removal does not
                ' depend on filtering or row order.
                Dim objects As IList = SelectedObjects
                Me.SelectedIndices.Clear()
                If lBoundList IsNot Nothing Then lBoundList.RemoveRange(objects)
                UpdatedSelectedObjects(Me)
                RaiseEvent SelectionChanged(Me, New EventArgs)
            Case Keys.A
                If My.Computer.Keyboard.CtrlKeyDown = True Then
                    ' BeginUpdate is called only on the first item that actually changes, so
                    ' Ctrl+A with everything already selected neither redraws nor raises
                    ' SelectionChanged.
                    Dim updated As Boolean = False
                    lSuppressSelectionChangedEvent = True
                    For Each i As ListViewItem In Me.Items
                        If i.Selected = False Then
                            If updated = False Then
                                updated = True
                                Me.BeginUpdate()
                            End If
                            i.Selected = True
                        End If
                    Next
                    UpdatedSelectedObjects(Me)
                    lSuppressSelectionChangedEvent = False
                    If updated = True Then
                        Me.EndUpdate()
                        RaiseEvent SelectionChanged(Me, New EventArgs)
                    End If
                End If
            Case Keys.C
                If My.Computer.Keyboard.CtrlKeyDown = True Then
                    ' Simply checks if Control Key and C are pressed simultaneously and if so, clears the clipboard and pastes the text representing the
                    ' sub item's text into the clipboard
                    ' --> copies the selected lv.Items selected subitems into the clipboard(in excel friendly syntax)
                    Dim s As String = ""
                    For Each c As ColumnHeader In Me.Columns
                        s &= c.Text & vbTab
                    Next
                    s = s.TrimEnd(ControlChars.Tab) & vbLf
                    For Each i As ListViewItem In Me.SelectedItems
                        For Each si As ListViewItem.ListViewSubItem In i.SubItems
                            s &= si.Text & vbTab
                        Next
                        s = s.TrimEnd(ControlChars.Tab) & vbLf
                    Next
                    ' Trailing tabs are cut on each line and the final line feed is removed, so no
                    ' empty row follows the data.
                    s = s.TrimEnd(ControlChars.Lf)
                    My.Computer.Clipboard.SetText(s)
                End If
            Case Else
                MyBase.OnKeyDown(e)
        End Select
    End Sub
    Private lSuppressSelectionChangedEvent As Boolean = False
    Private lSelectedItemChanged As Boolean = False
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' A left press can change the selection of several items before release, so suppression
        ' makes each change only set lSelectedItemChanged.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            lSuppressSelectionChangedEvent = True
            MyBase.OnMouseDown(e)
        Else
            MyBase.OnMouseDown(e)
        End If
    End Sub
    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            lSuppressSelectionChangedEvent = False
            ' One SelectionChanged is raised for each press that changed the selection, after the
            ' object list has been rebuilt.
            If lSelectedItemChanged = True Then
                lSelectedItemChanged = False
                UpdatedSelectedObjects(Me)
                RaiseEvent SelectionChanged(Me, New EventArgs)
            End If
            MyBase.OnMouseUp(e)
        Else
            MyBase.OnMouseUp(e)
        End If
    End Sub
    Private Sub lRefreshListItems(Optional autoSizeColumns As Boolean = True, Optional tryReselect As Boolean = False)

        ' Needs both linked properties and a bound list; otherwise the call does nothing.
        If lPropertiesSet = True And lBoundList Is Nothing = False Then

            'get selected items
            Dim selectedIndices As New List(Of Integer)(New Integer() {})
            Dim s As Integer
            ' Selection is remembered by row position, so after the rebuild the same positions are
            ' selected even if they now hold other objects. Positions past the new row count are
            ' skipped: with rows 2 and 7 selected and five new rows, only row 2 is restored.
            If tryReselect = True Then
                For Each s In Me.SelectedIndices
                    selectedIndices.Add(s)
                Next
            End If

            'read attributes if newly bound...
            If lAttributesRead = False And lBoundList.Count > 0 Then ReadAttributes(Me)

            'update the listviewitems
            Dim hadSelection As Boolean = Me.SelectedIndices.Count > 0
            ' Rows are rebuilt from scratch, and GetListViewItems also refills lFilteredIndices,
            ' so index mappings are valid only after this point.
            Me.Items.Clear()
            Me.Items.AddRange(GetListViewItems(Me, lFilteredIndices, lFilter, lFilterColumn))

            If autoSizeColumns = True Then BindingListView.AutoSizeColumns(Me)
            If tryReselect = True Then
                ' Reselection runs under suppression, so this branch raises no SelectionChanged.
                ' The other branch raises one when rows were selected before the clear, since that
                ' selection is lost.
                lSuppressSelectionChangedEvent = True
                For Each s In selectedIndices
                    If s < Me.Items.Count Then Me.Items.Item(s).Selected = True
                Next
                UpdatedSelectedObjects(Me)
                lSuppressSelectionChangedEvent = False
            Else
                UpdatedSelectedObjects(Me)
                If hadSelection Then RaiseEvent SelectionChanged(Me, New EventArgs)
            End If

        End If
    End Sub
    '------------------------------------------------------------------------------------
    Private lFilteredIndices As New List(Of Integer)(New Integer() {})
    ''' <summary>
    ''' Public entry point that wraps the rebuild in BeginUpdate/EndUpdate; internal callers that
    ''' are already inside an update call lRefreshListItems directly.
    ''' </summary>
    Sub RefreshListItems(Optional autoSizeColumns As Boolean = True,
                         Optional tryReselect As Boolean = False)
        'refresh the listview
        If lPropertiesSet = True And lBoundList Is Nothing = False Then
            Me.BeginUpdate()
            lRefreshListItems(autoSizeColumns, tryReselect)
            Me.EndUpdate()
        End If
    End Sub
    Sub RefreshSelectedItems()
        ' SelectedIndices holds row positions, which are converted here because RefreshListItem
        ' expects a list index.
        For Each i As Integer In Me.SelectedIndices
            RefreshListItem(Me, lFilteredIndices.Item(i))
        Next
    End Sub
    '------------------------------------------------------------------------------------
    Private Sub SetVisibleColumns_Clicked(sender As Object, e As EventArgs)
        Dim f As New VisibleColumnsForm
        ' lVisibleColumns is handed to the form as its unselected indices, and
        ' GetUnselectedIndices refills it, so the columns shown after OK are the ones left
        ' unselected in the dialog.
        f.AddListItems(Me.lHeaderNames, lVisibleColumns)
        If f.ShowDialog(Me.Parent) = DialogResult.OK Then
            f.GetUnselectedIndices(lVisibleColumns)
            Me.BeginUpdate()
            ' RefreshColumnHeaders creates new header objects, so the display units are saved by
            ' property name and copied back; ReadAttributes keeps them because it only fills
            ' DisplayUnits when it is empty.
            Dim oldUnits As New Dictionary(Of String, Object)
            For Each c As ColumnHeader In Me.Columns
                oldUnits(c.PropertyName) = c.DisplayUnits
            Next
            RefreshColumnHeaders(Me)
            For Each c As ColumnHeader In Me.Columns
                If oldUnits.ContainsKey(c.PropertyName) Then c.DisplayUnits = oldUnits(c.PropertyName)
            Next
            ' The new headers have no Units yet, so attributes must be read again before the rows
            ' are formatted.
            lAttributesRead = False
            lRefreshListItems(True, False)
            Me.EndUpdate()
        End If
    End Sub
    Private lVisibleColumns As New List(Of Integer)(New Integer() {})
    '------------------------------------------------------------------------------------
    Class ColumnHeader
        Inherits System.Windows.Forms.ColumnHeader

        ''' <summary>
        ''' DisplayUnits and Units start empty and are filled by ReadAttributes from the property's
        ''' UnitsAttribute. Once Units is set, GetListViewItem formats that column's values in
        ''' DisplayUnits.
        ''' </summary>
        Private lDisplayUnits As Object
        Property DisplayUnits As Object
            Get
                Return lDisplayUnits
            End Get
            Set(value As Object)
                lDisplayUnits = value
            End Set
        End Property
        Private lFormat As String = ""
        Property Format As String
            Get
                Return lFormat
            End Get
            Set(value As String)
                lFormat = value
            End Set
        End Property
        Private lPropertyName As String = ""
        Property PropertyName As String
            Get
                Return lPropertyName
            End Get
            Set(value As String)
                lPropertyName = value
            End Set
        End Property
        Private lUnits As Units
        ReadOnly Property Units As Units
            Get
                Return lUnits
            End Get
        End Property

        Shared Sub ReadAttributes(c As ColumnHeader, item As Object)
            Dim pi As System.Reflection.PropertyInfo = Reflection.GetPropertyInfo(item, c.PropertyName, Nothing, Nothing, Nothing, Nothing)
            ' More than one UnitsAttribute on the property throws; with none, Units is left as it
            ' was and the column is formatted without units.
            Dim attributes() As Object = pi.GetCustomAttributes(GetType(UnitsAttribute), False)
            If attributes.Length > 1 Then
                Throw New Exception("Multiple units attributes set.")
            ElseIf attributes.Length = 1 Then
                Dim ua As UnitsAttribute = CType(attributes(0), UnitsAttribute)
                c.lUnits = ua.Units
                ' A DisplayUnits value that is already set is kept; only an empty one defaults to
                ' the attribute's units.
                If c.lDisplayUnits = Nothing Then
                    c.lDisplayUnits = c.lUnits
                End If
            End If
        End Sub

    End Class

    '------------------------------------------------------------------------------------
    Private Shared Sub AutoSizeColumns(lv As BindingListView)

        'get out if there are no columns
        If lv.Columns.Count = 0 Then Exit Sub
        ' None leaves the current widths untouched.
        If lv.lAutoSizeColumnMode = AutoSizeColumnModeEnum.None Then Exit Sub

        'do some sizing
        Select Case lv.lAutoSizeColumnMode

            Case AutoSizeColumnModeEnum.EqualSpacing

                ' The client width is divided evenly, so 400 pixels over 4 columns gives 100 each.
                ' The loop stops one short, which leaves the last column's width unchanged.
                Dim _Width As Single = lv.ClientSize.Width / lv.Columns.Count
                For i As Integer = 0 To lv.Columns.Count - 2
                    lv.Columns.Item(i).Width = CInt(_Width)
                Next

            Case AutoSizeColumnModeEnum.FitContent, AutoSizeColumnModeEnum.FitHeader, AutoSizeColumnModeEnum.BestFit

                ' With no rows there is no content to measure, so FitContent and BestFit also fall
                ' back to header widths.
                If lv.lAutoSizeColumnMode = AutoSizeColumnModeEnum.FitHeader Or lv.Items.Count = 0 Then
                    lv.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
                ElseIf lv.lAutoSizeColumnMode = AutoSizeColumnModeEnum.FitContent Then
                    lv.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
                ElseIf lv.lAutoSizeColumnMode = AutoSizeColumnModeEnum.BestFit Then
                    CalculateColumnWidths(lv)
                    For i As Integer = 0 To lv.Columns.Count - 1
                        lv.Columns.Item(i).Width = lv.lColumnWidths(i)
                    Next
                End If

        End Select
    End Sub
    Private Shared Sub CalculateColumnWidths(lv As BindingListView)

        Dim w, icol As Integer
        Dim sz As Size
        Dim col As ColumnHeader
        For icol = 0 To lv.Columns.Count - 1

            'get the initial width based on the header width
            If icol = lv.SortedColumn Then w = 40 Else w = 20
            col = CType(lv.Columns.Item(icol), ColumnHeader)
            lv.lColumnWidths(icol) = Windows.Forms.TextRenderer.MeasureText(col.Text, lv.Font, sz, TextFormatFlags.NoPrefix).Width + w

        Next

        'now work through the rows to find the longest string in each column
        Dim irow As Integer
        Dim sub_item As ListViewItem.ListViewSubItem
        Dim _Width As Integer
        ' Each cell adds 20 pixels and can only widen its column, so a cell measuring 80 raises a
        ' 70-pixel column to 100, while a 30-pixel cell changes nothing.
        w = 20
        For irow = 0 To lv.Items.Count - 1
            For icol = 0 To lv.Columns.Count - 1
                sub_item = lv.Items.Item(irow).SubItems.Item(icol)
                _Width = Windows.Forms.TextRenderer.MeasureText(sub_item.Text, lv.Font, sz, TextFormatFlags.NoPrefix).Width + w
                If lv.lColumnWidths(icol) < _Width Then lv.lColumnWidths(icol) = _Width
            Next
        Next
    End Sub
    Private Shared Function GetListViewColumns(lv As BindingListView) As ColumnHeader()
        ' Builds one header per visible column, taking the property and header names from the
        ' property index stored in lVisibleColumns.
        Dim a(lv.lVisibleColumns.Count - 1) As ColumnHeader
        Dim i, k As Integer
        For i = 0 To lv.lVisibleColumns.Count - 1
            k = lv.lVisibleColumns.Item(i)
            a(i) = New ColumnHeader
            a(i).PropertyName = lv.lPropertyNames(k)
            a(i).Name = lv.lHeaderNames(k)
            a(i).ImageKey = "Blank"
            a(i).Text = a(i).Name
        Next
        Return a
    End Function
    Private Shared Function GetListViewItem(lv As BindingListView, index As Integer) As ListViewItem
        Dim col As Integer
        Dim fmtstr As String
        Dim lvi As New ListViewItem
        ' index is a bound-list index. Each displayed column yields one cell: the first is written
        ' to the subitem a new ListViewItem already has, and the rest are appended.
        For icol As Integer = 0 To lv.lVisibleColumns.Count - 1
            col = lv.lVisibleColumns.Item(icol)
            With CType(lv.Columns.Item(icol), ColumnHeader)
                ' Format strings are indexed by property index, not display position; when none
                ' are linked, an empty format is used.
                If lv.lFormatStrings IsNot Nothing Then fmtstr = lv.lFormatStrings(col) Else fmtstr = ""
                Dim val As String
                If .Units IsNot Nothing Then
                    val = Units.GetFormattedString(Reflection.GetPropertyValue(lv.lBoundList(index), .PropertyName, Nothing, Nothing, Nothing),
                                                   .Units, .DisplayUnits, fmtstr)

                Else
                    val = Reflection.GetFormattedValue(lv.lBoundList(index), lv.lPropertyNames(col), fmtstr, False, Nothing, False, "|"c)
                End If
                If icol = 0 Then
                    lvi.SubItems.Item(0).Text = val
                Else
                    lvi.SubItems.Add(val)
                End If
            End With
        Next
        Return lvi
    End Function
    Private Shared Function GetListViewItems(lv As BindingListView,
                                             filteredIndices As List(Of Integer),
                                             Optional filter As String = "*",
                                             Optional FilterColumn As Integer = 0) As ListViewItem()
        Dim ssa As String
        Dim ctr As Integer
        Dim lItems As New List(Of ListViewItem)(New ListViewItem() {})

        ' Every list item is formatted, but only those whose cell at FilterColumn matches the
        ' pattern are kept, and their list indices are recorded in row order. With five items
        ' where 1 and 3 match, filteredIndices becomes {1, 3}.
        filteredIndices.Clear()
        For ctr = 0 To lv.lBoundList.Count - 1
            Dim i As ListViewItem = GetListViewItem(lv, ctr)
            ssa = i.SubItems.Item(FilterColumn).Text
            If ssa Like filter Then
                lItems.Add(i)
                filteredIndices.Add(ctr)
            End If
        Next
        Return lItems.ToArray
    End Function
    Private Shared Sub ReadAttributes(lv As BindingListView)
        ' Attributes are reflected from the first item's properties, so the list must not be
        ' empty; lRefreshListItems checks Count before calling.
        Dim item As Object = lv.lBoundList.Item(0)
        For Each c As ColumnHeader In lv.Columns
            ColumnHeader.ReadAttributes(c, item)
        Next
        lv.lAttributesRead = True
    End Sub
    Private Shared Sub RefreshColumnHeaders(lv As BindingListView)
        ' Clear removes both items and columns, and lColumnWidths is then resized to the new
        ' column count for CalculateColumnWidths.
        lv.Clear()
        lv.Columns.AddRange(GetListViewColumns(lv))
        ReDim lv.lColumnWidths(lv.Columns.Count - 1)
    End Sub
    Private Shared Sub RefreshListItem(lv As BindingListView, index As Integer)
        Dim lvi0 As ListViewItem
        Dim si0, si1 As ListViewItem.ListViewSubItem
        ' This is a reverse lookup from list index to row, and an item hidden by the filter is
        ' ignored. The filter is not re-applied, so an edited item keeps its row even if it no
        ' longer matches.
        Dim i As Integer = lv.lFilteredIndices.IndexOf(index)
        If i = -1 Then Exit Sub
        lvi0 = GetListViewItem(lv, index)
        ' Texts are copied into the existing subitems, so the row keeps its selection and position
        ' instead of being replaced.
        For k As Integer = 0 To lvi0.SubItems.Count - 1
            si0 = lv.Items.Item(i).SubItems.Item(k)
            si1 = lvi0.SubItems.Item(k)
            si0.Text = si1.Text
        Next
    End Sub
    Private Shared Sub UpdatedSelectedObjects(lv As BindingListView)
        ' Rebuilt from SelectedIndices by mapping each row through lFilteredIndices; with no bound
        ' list it stays empty.
        lv.lSelectedObjects.Clear()
        If lv.lBoundList Is Nothing Then Exit Sub
        For i As Integer = 0 To lv.SelectedIndices.Count - 1
            lv.lSelectedObjects.Add(lv.lBoundList.Item(lv.lFilteredIndices.Item(lv.SelectedIndices.Item(i))))
        Next
    End Sub

    Public Sub SetLinkedProperties(propertyNames() As String,
                                   columnHeaders() As String,
                                   Optional formatStrings() As String = Nothing)

        ' Property names and header names must have the same length, and so must the format
        ' strings when they are supplied.
        If propertyNames.Length <> columnHeaders.Length Then
            Throw New Exception("The length of PropertyNames must equal that of ColumnHeaders")
        ElseIf Not formatStrings Is Nothing AndAlso propertyNames.Length <> formatStrings.Length Then
            Throw New Exception("If FormatStrings is supplied, then the length of PropertyNames must equal that of FormatStrings")
        ElseIf formatStrings Is Nothing Then
            lFormatStrings = Nothing
        End If

        lPropertyNames = propertyNames
        lHeaderNames = columnHeaders
        lFormatStrings = formatStrings

        ' Every linked property starts visible, which resets any choice made in the column dialog.
        lVisibleColumns.Clear()
        For i As Integer = 0 To propertyNames.Length - 1
            lVisibleColumns.Add(i)
        Next

        Me.BeginUpdate()
        RefreshColumnHeaders(Me)
        ' This must be set before the refresh, since lRefreshListItems does nothing while it is
        ' False; attributes are marked unread so the new headers get their units.
        lPropertiesSet = True
        lAttributesRead = False
        lRefreshListItems()
        Me.EndUpdate()


    End Sub
    Public Sub SelectIndices(indices As IEnumerable(Of Integer))
        Dim i As Integer
        Dim updated As Boolean = False
        lSuppressSelectionChangedEvent = True
        ' indices are bound-list indices, each mapped to its row, and those filtered out are
        ' skipped. Nothing is deselected first, so existing selections are kept.
        For Each s As Integer In indices
            i = Me.lFilteredIndices.IndexOf(s)
            If i > -1 Then
                If Me.Items(i).Selected = False Then
                    If updated = False Then
                        updated = True
                        Me.BeginUpdate()
                    End If
                    Me.Items(i).Selected = True
                End If
            End If
        Next
        lSuppressSelectionChangedEvent = False
        ' SelectionChanged is raised only if at least one item was newly selected.
        If updated = True Then
            Me.EndUpdate()
            UpdatedSelectedObjects(Me)
            RaiseEvent SelectionChanged(Me, New EventArgs)
        End If
    End Sub

End Class
