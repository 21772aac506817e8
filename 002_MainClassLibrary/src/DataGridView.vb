Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports MainClassLibrary.Printing

''' <summary>
''' An extended DataGridView.
''' </summary>
Public Class DataGridView
  Inherits System.Windows.Forms.DataGridView
  Implements Printing.IPrintableComponent

#Region "   Class Variable Declarations "

  'error provider-
  Private errorProviderCtrl As New Control()
  Private lErrorProvider As New ErrorProvider()

  'custom DataSource property-
  Private lDataSourceTypeName As String

  'docking and filtering-
  Private lSelectedObjects As New ArrayList()
  Private lSortedColumn As DataGridViewColumn
  Private lSortOnColumnClick As Boolean
  Private lSortOrder As System.Windows.Forms.SortOrder

  'object encapsulating the selected cells in the data grid-
  Private lSelection As New SortedSelection(Me)

  'suppression flags-
  Private lSuppressColumnListChangeEvents As Boolean
  Private lSuppressSelectionChanged As Boolean

#End Region ' Class Variable Declarations

#Region "   SyncCells Event "

  ''' <summary>
  ''' Event indicating some cells need to be synchronized with data in the data source.
  ''' </summary>
  Public Event SyncCells As SyncCellsEventHandler

#End Region ' SyncCells Event

  ' ---------------------------------------------------------------------------------------------------

#Region "   DataSource Property "

  ''' <summary>
  ''' Sets the DataSource property to the new value after first notifying the objects.  Assigns default
  ''' column sort mode, handles lDataSource events, and ensures that the selected objects list is kept
  ''' current.
  ''' </summary>
  <[ReadOnly](True)>
  <Browsable(False)>
  Public Shadows Property DataSource() As IBindingList
    Get
      ' This property Shadows the base one. Code holding a base DataGridView reference reads and
      ' writes the base property and bypasses settings, handlers and sync.
      Return MyBase.DataSource
    End Get
    Set(value As IBindingList)

      'turn off any previous sorting-
      ClearSort()

      'save settings and detach from previous source, if necessary-
      If DataSource IsNot Nothing Then

        'save settings
        WriteSettings(Me)

        'detach
        RemoveHandler DataSource.ListSorting, AddressOf DataSource_ListSorting
        ' WriteSettings ran while DataSource was still the old source, so the file written is
        ' keyed by the old source's Name. ReadSettings below is given the new source.
        RemoveHandler DataSource.ListSorted, AddressOf DataSource_ListSorted
        RemoveHandler DataSource.ListChanged1, AddressOf DataSource_ListChanged
      End If

      'set and read settings-
      ReadSettings(Me, value)

      'set base property-
      MyBase.DataSource = value

      'ensure all columns can be resized-
      If AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None Then
        ' Runs only when AutoSizeColumnsMode is None, and after binding, so widths fit the rows
        ' now shown.
        AutoResizeColumns(DataGridViewAutoSizeColumnsMode.DisplayedCells, True)
      End If

      If DataSource IsNot Nothing Then
        AddHandler DataSource.ListSorting, AddressOf DataSource_ListSorting
        AddHandler DataSource.ListSorted, AddressOf DataSource_ListSorted
        AddHandler DataSource.ListChanged1, AddressOf DataSource_ListChanged
      End If

      'now that a new data source has been applied, all cells should be synchronized with
      'underlying data-
      OnSyncCells(New SyncCellsEventArgs(-1))
    End Set
  End Property

#End Region ' DataSource Property

#Region "   DataSource Events "

  ''' <summary>
  ''' When DataSource changes, synchronize the affected cells.
  ''' </summary>
  Private Sub DataSource_ListChanged(sender As Object, e As ListChangedEventArgs)
    ' Only item changes, replacements and resets trigger a sync. Added, deleted and moved items
    ' do not; OnRowsAdded syncs everything once the row count matches the source.
    If e.ListChangedType = ListChangedType.ItemChanged OrElse
       e.ListChangedType = ListChangedType.Reset OrElse
       e.ListChangedType = ListChangedType.ReplaceItem Then

      OnSyncCells(New SyncCellsEventArgs(e.ChangedItemIndex))
    End If

    'if the ListChangedType is 'ItemChanged', redraw the changed row-
    If e.ListChangedType = ListChangedType.ItemChanged Then
      ' Only rows the grid already has are invalidated.
      If RowCount > e.ChangedItemIndex Then InvalidateRow(e.ChangedItemIndex)
    End If

  End Sub ' DataSource_ListChanged

  ''' <summary>
  ''' Before the underlying data source is sorted, end any pending edit.
  ''' </summary>
  Private Sub DataSource_ListSorting(sender As Object, e As EventArgs)

    'this simulates the code in the base DataGridView call,
    'OnColumnHeaderMouseClick-

    'end the edit operation, if possible-
    If IsCurrentCellDirty Then EndEdit()

  End Sub ' DataSource_ListSorting

  ''' <summary>
  ''' Handle sorting of underlying data source by notifying of selection change.
  ''' </summary>
  Private Sub DataSource_ListSorted(sender As Object, e As EventArgs)

    Dim column As DataGridViewColumn

    'if the source was just sorted, then update the glyph shown in the UI-
    If DataSource.IsSorted AndAlso
       DataSource.SortedPropertyName <> "" Then

      'find the column bound to the sorted property and update the control's
      'sort attributes-
      For Each column In Columns
        ' The loop does not stop at a match. If several columns bind the same property, the last
        ' one gets the glyph.
        If column.DataPropertyName = DataSource.SortedPropertyName Then
          lSortedColumn = column
          If DataSource.SortDirection = System.ComponentModel.ListSortDirection.Ascending Then
            lSortOrder = System.Windows.Forms.SortOrder.Ascending
          Else
            lSortOrder = System.Windows.Forms.SortOrder.Descending
          End If
        End If
      Next column

      ' Row positions now map to different items, so all cells are resynced.
      OnSyncCells(New SyncCellsEventArgs(-1))
    Else
      'no sorting is taking place by any column-
      lSortedColumn = Nothing
      lSortOrder = System.Windows.Forms.SortOrder.None
    End If

    'since DataSourceChanged via sort is not firing, make sure we update the
    'selection info when the sorting is done-
    OnSelectionChanged(New EventArgs())

    ' The repaint lets OnPaint draw the new glyph.
    MyBase.Refresh()

  End Sub ' DataSource_ListSorted

  ''' <summary>
  ''' Ensure that the data source's ListChanged and Sort event handlers are detached when disposing.
  ''' </summary>
  Protected Overrides Sub Dispose(disposing As Boolean)

    If disposing Then
      ' Settings are written and handlers removed only on explicit disposal. A source that
      ' outlives the grid would otherwise keep it reachable through these handlers.
      If DataSource IsNot Nothing Then

        'save settings-
        WriteSettings(Me)

        RemoveHandler DataSource.ListSorting, AddressOf DataSource_ListSorting
        RemoveHandler DataSource.ListSorted, AddressOf DataSource_ListSorted
        RemoveHandler DataSource.ListChanged1, AddressOf DataSource_ListChanged

        'detach from the source-
        MyBase.DataSource = Nothing
      End If
    End If

    MyBase.Dispose(disposing)
    If lCursorIcon <> IntPtr.Zero Then
      IO1.ImageInfo.DestroyIcon(lCursorIcon)
      lCursorIcon = IntPtr.Zero
    End If
  End Sub ' Dispose

#End Region ' DataSource Event Handlers

#Region "   Constructor "

  'icon handle behind the grid's cursor, released on dispose-
  Private lCursorIcon As IntPtr

  Public Sub New()

    'error provider-
    lErrorProvider.BlinkStyle = ErrorBlinkStyle.NeverBlink
    lErrorProvider.SetIconAlignment(Me, ErrorIconAlignment.MiddleRight)
    ' This hidden child control is the ErrorProvider's anchor. OnCellErrorTextChanged moves it
    ' to a cell's right edge so the icon can appear beside any cell.
    Me.Controls.Add(errorProviderCtrl)
    errorProviderCtrl.Visible = False

    'grid behavior-
    ShowCellErrors = False
    ' The built-in cell and row error glyphs are off because errors show through the
    ' ErrorProvider instead.
    ShowRowErrors = False
    ' Columns are never generated from the source; callers add them, e.g. through
    ' AddColumnRange.
    AutoGenerateColumns = False
    AllowUserToAddRows = False
    AllowUserToDeleteRows = True
    AllowUserToOrderColumns = True
    AllowUserToResizeColumns = True
    AllowUserToResizeRows = False

    'header and cell styles-
    EnableHeadersVisualStyles = False
    ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomLeft
    ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
    RowHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
    RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
    DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

    lSortOnColumnClick = True
    ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText
    ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
    AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
    AllowUserToResizeColumns = True

    'context menu-
    SetupContextMenu(Me)

    'colors-
    ForeColor = Color.Black
    BackgroundColor = Color.White

    'cursor-
    Dim crossBitmap As Bitmap = My.Resources.Icon_Cross.ToBitmap()
    lCursorIcon = crossBitmap.GetHicon()
    crossBitmap.Dispose()
    Me.Cursor = New System.Windows.Forms.Cursor(lCursorIcon)
  End Sub ' New

#End Region ' Constructor

#Region "   DataSource GUI Properties "

  ''' <summary>
  ''' Get the last object in the data source that is selected in the data grid.  This assumes a 
  ''' single-object selection.
  ''' </summary>
  Public ReadOnly Property SelectedObject As Object
    Get
      ' Returns the item for the first entry of SelectedRows, and Nothing when only cells, not
      ' whole rows, are selected.
      If DataSource Is Nothing OrElse SelectedRows.Count = 0 Then Return Nothing

      'return the selected object-
      Return DataSource(SelectedRows(0).Index)
    End Get
  End Property ' SelectedObject

  ''' <summary>
  ''' Get the objects in the data source that are selected in the data grid.
  ''' </summary>
  Public ReadOnly Property SelectedObjects As ArrayList
    Get
      ' The wrapper is read-only but still reflects later changes to the list, which
      ' OnSelectionChanged rebuilds.
      Return ArrayList.ReadOnly(lSelectedObjects)
    End Get
  End Property ' SelectedObjects

  ''' <summary>
  ''' Get the column the grid is currently sorted by, if any.
  ''' </summary>
  Public Shadows ReadOnly Property SortedColumn As Object
    Get
      Return lSortedColumn
    End Get
  End Property ' SortedColumn

  ''' <summary>
  ''' Get the current sort order.
  ''' </summary>
  Public Shadows ReadOnly Property SortOrder As System.Windows.Forms.SortOrder
    Get
      Return lSortOrder
    End Get
  End Property ' SortOrder

  ''' <summary>
  ''' Get the object describing the selected cells.
  ''' </summary>
  Public ReadOnly Property Selection As SortedSelection
    Get
      Return lSelection
    End Get
  End Property ' Selection

  ''' <summary>
  ''' Get or set whether clicking a column header sorts by that column.
  ''' </summary>
  Public Property SortOnColumnClick As Boolean
    Get
      Return lSortOnColumnClick
    End Get
    Set(value As Boolean)
      lSortOnColumnClick = value
    End Set
  End Property ' SortOnColumnClick

#End Region ' DataSource GUI Properties

  ' ---------------------------------------------------------------------------------------------------

#Region "   Public Method Overrides "

  ''' <summary>
  ''' Adds an enumerable range of columns to the DataGridView.ColumnCollection.
  ''' </summary>
  Public Sub AddColumnRange(columns As IEnumerable(Of DataGridViewColumn))

    'adds the columns with events suppressed, then fires the event once
    'for the last added column-
    Dim col As DataGridViewColumn = Nothing
    ' Each Add still runs OnColumnAdded, which clears the sort, but the base ColumnAdded event
    ' is held back until the single call below.
    lSuppressColumnListChangeEvents = True
    For Each col In columns
      Me.Columns.Add(col)
    Next col
    lSuppressColumnListChangeEvents = False

    'assumes non-empty iterable object-
    OnColumnAdded(New DataGridViewColumnEventArgs(col))
  End Sub ' AddColumnRange

  ''' <summary>
  ''' Clear the DataGridView.ColumnCollection.
  ''' </summary>
  Public Sub ClearColumns()
    lSuppressColumnListChangeEvents = True
    ' ColumnRemoved events are suppressed, and no single event is raised afterwards.
    Columns.Clear()
    lSuppressColumnListChangeEvents = False
  End Sub ' ClearColumns

  ''' <summary>
  ''' Clear the underlying variables that keep track of the last column sorted.  This is used when
  ''' implementing a custom DataGridView.DataSource value in which we do not want the visual
  ''' artifact / dependencies of sorting.
  ''' </summary>
  Public Sub ClearSort()
    ' Only the stored column and order are cleared; the data source stays sorted.
    lSortedColumn = Nothing
    lSortOrder = System.Windows.Forms.SortOrder.None
  End Sub ' ClearSort

  ''' <summary>
  ''' Show or hide the error icon beside the cell whose error text changed.
  ''' </summary>
  Protected Overrides Sub OnCellErrorTextChanged(e As DataGridViewCellEventArgs)

    Dim errorText As String = Me(e.ColumnIndex, e.RowIndex).ErrorText
    Dim cellRect As Rectangle

    'set error icon-
    If errorText = "" Then
      errorProviderCtrl.Visible = False
    Else
      cellRect = GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, True)
      ' A zero-width control at the cell's right edge puts the icon just outside the cell. There
      ' is only one icon, so it follows whichever cell's error text changed last, and clearing
      ' any cell's text hides it.
      errorProviderCtrl.Left = cellRect.Right
      errorProviderCtrl.Width = 0
      errorProviderCtrl.Top = cellRect.Top
      errorProviderCtrl.Height = cellRect.Height
      errorProviderCtrl.Visible = True
    End If

    lErrorProvider.SetError(errorProviderCtrl, errorText)

    MyBase.OnCellErrorTextChanged(e)
  End Sub ' OnCellErrorTextChanged

  ' -----------------------------------------------------------------

  ''' <summary>
  ''' On column add, clear the sort and raise the event unless columns are added in bulk.
  ''' </summary>
  Protected Overrides Sub OnColumnAdded(e As System.Windows.Forms.DataGridViewColumnEventArgs)
    ' The stored sort is dropped on every add, bulk or not. Only the base event is suppressed.
    ClearSort()
    If lSuppressColumnListChangeEvents Then Return

    MyBase.OnColumnAdded(e)
  End Sub ' OnColumnAdded

  ''' <summary>
  ''' On column removed, clear the sort and raise the event unless columns are removed in bulk.
  ''' </summary>
  Protected Overrides Sub OnColumnRemoved(e As System.Windows.Forms.DataGridViewColumnEventArgs)
    ClearSort()
    If lSuppressColumnListChangeEvents Then Return

    MyBase.OnColumnRemoved(e)
  End Sub ' OnColumnRemoved

  ' -----------------------------------------------------------------

  ''' <summary>
  ''' When a column header is clicked, sort the contained data source by that column.
  ''' </summary>
  Protected Overrides Sub OnColumnHeaderMouseClick(e As DataGridViewCellMouseEventArgs)

    'if sorting on header click is turned off, abort-
    If Not lSortOnColumnClick Then Return

    ' The base handler is never called, so the ColumnHeaderMouseClick event is not raised and
    ' the base grid's own header sorting does not run.
    Dim newColumn As DataGridViewColumn = Columns(e.ColumnIndex)
    'order should not change for columns with programmatic sorting-
    If newColumn.SortMode <> DataGridViewColumnSortMode.Automatic Then Return

    'need to determine direction of sort-
    Dim dir As ListSortDirection

    'flip the last order on the same column; a new column sorts descending first-
    If SortedColumn Is Nothing OrElse
       SortedColumn.Index <> e.ColumnIndex OrElse
       (SortedColumn.Index = e.ColumnIndex AndAlso
        SortOrder = System.Windows.Forms.SortOrder.Ascending) Then
      ' A new column, or the same column after Ascending, sorts Descending. The same column
      ' after Descending sorts Ascending, so three clicks on one column give Descending,
      ' Ascending, Descending.
      dir = ListSortDirection.Descending
    Else
      dir = ListSortDirection.Ascending
    End If

    ' With a bound source, SortedColumn and SortOrder are updated by DataSource_ListSorted, not
    ' here. An unbound grid uses the base sort and these fields stay unchanged.
    Sort(newColumn, dir)
  End Sub ' OnColumnHeaderMouseClick

  ' -----------------------------------------------------------------

  ''' <summary>
  ''' On datasource change, raise the base event.
  ''' </summary>
  Protected Overrides Sub OnDataSourceChanged(e As EventArgs)

    MyBase.OnDataSourceChanged(e)
  End Sub ' OnDataSourceChanged

  ''' <summary>
  ''' On error, do nothing here.
  ''' </summary>
  Protected Overrides Sub OnDataError(displayErrorDialogIfNoHandler As Boolean, e As System.Windows.Forms.DataGridViewDataErrorEventArgs)
    'Do not allow default error handling to occur (pop-up dialog with error message at the
    'current row).
  End Sub

  ' -----------------------------------------------------------------

  ''' <summary>
  ''' on foreground color change, set default cell style and header foreground colors accordingly.
  ''' </summary>
  Protected Overrides Sub OnForeColorChanged(e As EventArgs)

    'set foreground color of cells-
    Dim newForeColor As Color = ForeColor
    DefaultCellStyle.ForeColor = newForeColor

    'set foreground colors of headers-
    ColumnHeadersDefaultCellStyle.ForeColor = newForeColor
    ColumnHeadersDefaultCellStyle.SelectionForeColor = newForeColor
    RowHeadersDefaultCellStyle.ForeColor = newForeColor
    RowHeadersDefaultCellStyle.SelectionForeColor = newForeColor

    SetColors(Me)

    MyBase.OnForeColorChanged(e)
  End Sub ' OnForeColorChanged

  ''' <summary>
  ''' on background color change, set default cell style and header background colors accordingly.
  ''' </summary>
  Protected Overrides Sub OnBackgroundColorChanged(e As EventArgs)

    'set background colors-
    Dim newBackColor As Color = BackgroundColor
    Dim shift As Int32 = 1
    'determine whether we want to lighten or darken the alternating row background color-
    If newBackColor.GetLuminescence > 50 Then shift = -1

    DefaultCellStyle.BackColor = newBackColor
    ' Backgrounds with luminescence above 50 darken the headers and alternating rows by 10;
    ' darker ones lighten them by 10.
    ColumnHeadersDefaultCellStyle.BackColor = newBackColor.ShiftLuminescence(shift * 10)
    RowHeadersDefaultCellStyle.BackColor = newBackColor.ShiftLuminescence(shift * 10)
    AlternatingRowsDefaultCellStyle.BackColor = newBackColor.ShiftLuminescence(shift * 10)

    SetColors(Me)

    MyBase.OnBackgroundColorChanged(e)
  End Sub ' OnBackgroundColorChanged

  ' -----------------------------------------------------------------

  ''' <summary>
  ''' Mono marks a clicked grid inside a split container as active without focusing it, so the
  ''' keys below would never arrive; the click takes the focus itself.
  ''' </summary>
  Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
    MyBase.OnMouseDown(e)
    If Not ContainsFocus Then Focus()
  End Sub ' OnMouseDown

  ''' <summary>
  ''' Clear the selection when the user presses escape and remove the
  ''' selected items when the user presses the delete key.
  ''' </summary>
  Protected Overrides Sub OnKeyDown(e As KeyEventArgs)

    'on copying, put the selected cells on the clipboard (Mono's grid has no copy key)-
    If (e.KeyCode = Keys.C OrElse e.KeyCode = Keys.Insert) AndAlso e.Control Then
      Dim content As DataObject = GetClipboardContent()
      If content IsNot Nothing Then My.Computer.Clipboard.SetDataObject(content)
      e.Handled = True
      Return
    End If

    'on pasting, try to assign clipboard values to selected grid cells
    If (e.KeyCode = Keys.V) AndAlso e.Control Then
      ' Ctrl+V is handled before the Escape and Delete branches and never reaches the base grid.
      PasteFromClipboard(Me)
      e.Handled = True
      Return
    End If

    'on escape, clear selection-
    If e.KeyCode = Keys.Escape Then
      ClearSelection()
    Else
      'on delete, remove selected objects-
      If AllowUserToDeleteRows AndAlso
         DataSource IsNot Nothing Then
        If e.KeyCode = Keys.Delete OrElse e.KeyCode = Keys.Back Then
          'turn off selection changed queries while deleting-
          lSuppressSelectionChanged = True

          ' OnSelectionChanged clears and refills lSelectedObjects, the list handed to
          ' RemoveRange below. Selection processing therefore stays off until removal is done.
          Dim previousRowCount As Int32 = lSelectedObjects.Count

          'delete all selected objects from the persistent collection-
          If Not DataSource.RemoveRange(lSelectedObjects) = previousRowCount Then
            If DataSource.LastListChangedArgs Is Nothing Then
              MessageBox.Show(Me, "Some items could not be removed.", "Not All Items Removed",
                              MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
              MessageBox.Show(Me, "Some items could not be removed:" & ControlChars.Lf &
                              DataSource.LastListChangedArgs.Message,
                              "Not All Items Removed",
                              MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
          End If

          'refresh the selection object's RowIndices list via an OnSelectionChanged call-
          lSuppressSelectionChanged = False

          'reapply selection-
          OnSelectionChanged(e)

          e.Handled = True
          Return
        End If
      End If
      ' Only keys other than Escape, Ctrl+C, Ctrl+Insert, Ctrl+V and a handled Delete or
      ' Backspace reach the base handler.
      MyBase.OnKeyDown(e)
    End If
  End Sub ' OnKeyDown

  ''' <summary>
  ''' Mono's text cells begin an edit on a letter key, even with Ctrl, and hand the key to their
  ''' text box before OnKeyDown runs; unless a cell is being edited, Ctrl+C and Ctrl+V go to
  ''' OnKeyDown first.
  ''' </summary>
  Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
    If Not IsCurrentCellInEditMode AndAlso
       (keyData = (Keys.Control Or Keys.C) OrElse keyData = (Keys.Control Or Keys.V)) Then
      OnKeyDown(New KeyEventArgs(keyData))
      Return True
    End If
    Return MyBase.ProcessCmdKey(msg, keyData)
  End Function ' ProcessCmdKey

  ''' <summary>
  ''' Mono's grid begins an edit on the release of such a key as well; the release of C or V after
  ''' the Ctrl+C or Ctrl+V above goes no further, so the grid is left as it was.
  ''' </summary>
  Protected Overrides Function ProcessKeyEventArgs(ByRef m As Message) As Boolean
    If m.Msg = WM_MessageEnum.KeyUp AndAlso
       (m.WParam.ToInt32 = Keys.C OrElse m.WParam.ToInt32 = Keys.V) Then Return True
    Return MyBase.ProcessKeyEventArgs(m)
  End Function ' ProcessKeyEventArgs

  ' -----------------------------------------------------------------

  ''' <summary>
  ''' After painting, draw the sort direction glyph on the header of the sorted column.
  ''' </summary>
  Protected Overrides Sub OnPaint(e As PaintEventArgs)
    MyBase.OnPaint(e)

    'draw an arrow, indicating how the column is sorted (if applicable)-
    If lSortedColumn IsNot Nothing Then
      Dim colRect As Rectangle = GetCellDisplayRectangle(lSortedColumn.Index, -1, True)
      ' The glyph area is filled with the header's back color first, so it covers whatever the
      ' base painted there.
      Dim backB As New SolidBrush(lSortedColumn.HeaderCell.InheritedStyle.BackColor)
      ' The glyph sits 12 pixels in from the header's right edge. Y uses only the rectangle's
      ' height, so it is measured from the top of the control, where the header row lies.
      Dim loc As New Point(colRect.Right - 12, colRect.Height / 2 - 3)

      Dim sortGlyph As Image
      If lSortOrder = System.Windows.Forms.SortOrder.Ascending Then
        sortGlyph = My.Resources.Icon08_SortAscending
      Else
        sortGlyph = My.Resources.Icon08_SortDescending
      End If
      e.Graphics.FillRectangle(backB,
                               loc.X, loc.Y,
                               sortGlyph.Width, sortGlyph.Height)
      backB.Dispose()
      e.Graphics.DrawImage(sortGlyph, loc)
    End If

  End Sub ' OnPaint

  ''' <summary>
  ''' On rows added, synchronize all cells once the grid holds every item of the data source.
  ''' </summary>
  Protected Overrides Sub OnRowsAdded(e As DataGridViewRowsAddedEventArgs)
    MyBase.OnRowsAdded(e)

    'added a row, all rows now need to be synchronized-
    If DataSource IsNot Nothing AndAlso Rows.Count = DataSource.Count Then
      ' Rows can arrive over several calls. Syncing only once Rows.Count reaches
      ' DataSource.Count avoids a full sync for each call.
      OnSyncCells(New SyncCellsEventArgs(-1))
    End If

  End Sub ' OnRowsAdded

  ''' <summary>
  ''' On selection change, retrieve indexed object(s) from the selection list.
  ''' </summary>
  Protected Overrides Sub OnSelectionChanged(e As EventArgs)
    'bail if the control is invisible-
    If Not Visible Then Exit Sub
    'bail if we're not allowing selections to change or the data source is loading-
    If lSuppressSelectionChanged Then Exit Sub
    ' While the source has IgnoreChanges set, as during a paste, this returns before the base
    ' event. SelectionChanged subscribers hear nothing until a later call.
    If DataSource IsNot Nothing AndAlso DataSource.IgnoreChanges Then Exit Sub

    'if there is a change in selection, end the edit operation-
    If IsCurrentCellDirty Then EndEdit()

    'reset selection-
    lSelection.Update()

    ' lSelection was rebuilt first because the object list below reads its RowIndices.
    If DataSource IsNot Nothing Then
      'reset the selection list-
      lSelectedObjects.Clear()

      ' Only whole selected rows become selected objects, so a plain cell selection leaves
      ' SelectedObjects empty. Grid row positions are used directly as indexes into the data
      ' source.
      For Each rowIndex As Int32 In lSelection.RowIndices
        lSelectedObjects.Add(DataSource(rowIndex))
      Next rowIndex

    End If

    ' The base event fires only after lSelection and SelectedObjects are current, so handlers
    ' can read both.
    MyBase.OnSelectionChanged(e)
  End Sub ' OnSelectionChanged

  ''' <summary>
  ''' A SyncIndex of -1 asks for all cells to be synchronized.
  ''' </summary>
  Protected Overridable Sub OnSyncCells(e As SyncCellsEventArgs)
    RaiseEvent SyncCells(Me, e)
  End Sub ' OnSyncCells

#End Region ' Public Method Overrides

  ' ---------------------------------------------------------------------------------------------------

#Region "   Public Methods "

  ''' <summary>
  ''' Selects the object passed in the data grid.
  ''' </summary>
  Public Sub SelectObject(item As Object)
    If DataSource Is Nothing OrElse item Is Nothing Then Exit Sub
    ' Items not in the source are ignored, and the current selection stays as it was.
    If Not DataSource.Contains(item) Then Exit Sub

    'turn off selection processing-
    lSuppressSelectionChanged = True

    'clear old selection-
    ClearSelection()

    'get index of item to select-
    Dim indexOfItem As Int32 = DataSource.IndexOf(item)
    ' This moves the current cell to column 0 of the item's row without setting the selection
    ' anchor or validating the cell being left.
    MyBase.SetCurrentCellAddressCore(0, indexOfItem, False, False, False)

    'select item-
    Rows(indexOfItem).Selected = True

    'turn selection processing back on-
    lSuppressSelectionChanged = False

    'update selection object and objects list-
    OnSelectionChanged(New EventArgs())
  End Sub ' SelectObject

  ''' <summary>
  ''' Selects the objects passed in the data grid.
  ''' </summary>
  Public Sub SelectObjects(items As IEnumerable)
    If DataSource Is Nothing Then Exit Sub

    'turn off selection processing-
    lSuppressSelectionChanged = True

    'clear old selection-
    ClearSelection()

    Dim first As Boolean = True
    For Each item As Object In items
      Dim indexOfItem As Int32 = DataSource.IndexOf(item)
      If indexOfItem < 0 Then Continue For
      If first Then
        ' The first item becomes the current cell. The rest are only added to the selection.
        MyBase.SetCurrentCellAddressCore(0, indexOfItem, False, False, False)
        first = False
      End If
      MyBase.SetSelectedRowCore(indexOfItem, True)
    Next item

    'turn selection processing back on-
    lSuppressSelectionChanged = False

    'update selection object and objects list-
    OnSelectionChanged(New EventArgs())
  End Sub ' SelectObjects

#End Region ' Public Methods

  ' ---------------------------------------------------------------------------------------------------

#Region "   Sort Overrides "

  ''' <summary>
  ''' throw a not supported exception.
  ''' </summary>
  Public Overrides Sub Sort(comparer As System.Collections.IComparer)
    ' Only column-based sorting is supported.
    Throw New System.NotSupportedException()
  End Sub ' Sort

  ''' <summary>
  ''' sort the DGV according to the bound list's property and direction.
  ''' </summary>
  Public Overrides Sub Sort(dataGridViewColumn As DataGridViewColumn, direction As ListSortDirection)
    If DataSource Is Nothing Then
      MyBase.Sort(dataGridViewColumn, direction)
      Return
    End If

    'try to sort according to the lDataSource if possible.  may throw exception
    'if the DataPropertyName is invalid for the underlying data source-
    Try
      ' A failed sort raises nothing, so SortedColumn and SortOrder keep their previous values.
      DataSource.Sort(dataGridViewColumn.DataPropertyName, direction)

    Catch ex As Exception
      'leave the order unchanged-
    End Try
  End Sub ' Sort

#End Region ' Sort Overrides

  ' ---------------------------------------------------------------------------------------------------

#Region "   Pasted & Pasting Events "

  ''' <summary>
  ''' Event indicating that a paste operation has occurred.
  ''' </summary>
  Public Event Pasted As EventHandler

  ''' <summary>
  ''' Event indicating that a paste operation is starting.
  ''' </summary>
  Public Event Pasting As EventHandler

  Private Sub OnPasted(e As EventArgs)
    RaiseEvent Pasted(Me, e)
  End Sub ' OnPasted


  Private Sub OnPasting(e As EventArgs)
    RaiseEvent Pasting(Me, e)
  End Sub ' OnPasting

#End Region ' Pasted & Pasting Events

  ' ---------------------------------------------------------------------------------------------------

#Region "   GetClipboardContent "

  'object encapsulating the data in the data grid clipboard-
  Private lClipboard As New ClipboardData(Me)

  'what to include in the clipboard string-
  Private lCopyFormat As String = ""
  Private lCopyUnitsMode As CopyUnitsModeEnum = CopyUnitsModeEnum.None
  Private lCopyVectorsSeparated As Boolean = False

  Public ReadOnly Property Clipboard As ClipboardData
    Get
      Return lClipboard
    End Get
  End Property ' Clipboard

  Public Property CopyFormat As String
    Get
      Return lCopyFormat
    End Get
    Set(value As String)
      lCopyFormat = value
    End Set
  End Property ' CopyFormat

  Public Property CopyUnitsMode As CopyUnitsModeEnum
    Get
      Return lCopyUnitsMode
    End Get
    Set(value As CopyUnitsModeEnum)
      lCopyUnitsMode = value
    End Set
  End Property ' CopyUnitsMode

  Public Property CopyVectorsSeparated As Boolean
    Get
      Return lCopyVectorsSeparated
    End Get
    Set(value As Boolean)
      lCopyVectorsSeparated = value
    End Set
  End Property ' CopyVectorsSeparated

  ' -----------------------------------------------------------------

  ''' <summary>
  ''' Returns the DataObject that contains data on the clipboard for the
  ''' current selection.
  ''' </summary>
  ''' <returns>The textual representation of the selection to place on the 
  ''' clipboard, or Nothing when there is no text to copy.</returns>
  Public Overrides Function GetClipboardContent() As DataObject

    Dim cell As DataGridViewCell
    Dim stringBuffer As String = ""

    'handle case where the cell is in edit mode-
    If IsCurrentCellInEditMode Then

      ' While a cell is being edited, only that cell is copied, whatever the wider selection. A
      ' TextBoxCell supplies its own clipboard text.
      cell = CurrentCell

      'use clipboard content of current cell, if applicable-
      If GetType(TextBoxCell).IsAssignableFrom(cell.GetType) Then
        Dim tbCell As TextBoxCell = CType(cell, TextBoxCell)
        stringBuffer = tbCell.ClipboardContent
      Else
        'use string representation of value, if possible-
        If cell.Value IsNot Nothing Then stringBuffer = cell.Value.ToString
      End If

    Else 'if we've selected cells, put them in the clipboard-

      ' Mono raises no SelectionChanged for SelectAll or ClearSelection, so the selection is read
      ' afresh.
      lSelection.Update()
      Dim columnType As Type
      Dim syncConstant As Double

      'column and row index iterators-
      Dim indexRow As Int32 = lSelection.MinRow
      Dim indexCol As Int32
      Dim indexColStart As Int32 = lSelection.MinColumn
      Dim indexColEnd As Int32 = lSelection.MaxColumn
      indexCol = indexColStart

      '(dim NumericTextBoxColumn units as well if CopyMode is "InParenthesis," unless the
      'vector is decomposed, then "prepend" units symbol to each entry)-
      Dim ntbColumn As NumericTextBoxColumn
      Dim NTBValue As Object
      Dim ntbDisplayUnits As Units
      Dim ntbPropertyUnits As Units
      Dim vectorValue As VectorBase
      Dim vecColumn As VectorColumn
      Dim indexVector As Int32
      Dim vectorWrittenCol As Int32 = -1

      ' Each cell's text is preceded by one tab for every visible column between the previous
      ' cell and this one, so gaps in the selection come out as empty fields. Example: cells in
      ' columns 1 and 3 of one row give "v1", tab, tab, "v3".
      For Each cellIndex As RowColumnPair In lSelection

        'if the rows change, do so in the clipboard data as well
        'NOTE: this assumes that the selected cells are enumerated in a left-to-
        'right, top-down sequence (i.e. columns per row, rows top-down).
        If indexRow <> cellIndex.RowIndex Then
          ' A row with no selected cells produces no line, so copying rows 2 and 5 gives two
          ' lines. Fields after a row's last selected cell are not padded, so lines can differ
          ' in length.
          stringBuffer &= ControlChars.Lf

          'save the new indexRow
          indexRow = cellIndex.RowIndex

          'places the indexCol on the first column index-
          indexCol = indexColStart
          vectorWrittenCol = -1
        End If

        'the iterating indexCol should catch up with the cell's ColumnIndex and
        'append any columns that are NOT selected (i.e. when cell selection isn't
        'contiguous).  here, the cell clipboard strings are sequentially inserted
        'into the stringBuffer as we catch up with the appropriate columnIndex-
        While indexCol < cellIndex.ColumnIndex
          ' Hidden columns add no delimiter, so the text holds visible columns only.
          If Columns(indexCol).Visible Then

            columnType = Columns(indexCol).GetType

            'delimit cells by a tab-
            stringBuffer &= ControlChars.Tab

            'if we are copying a VectorColumn, and vectors are fully decomposed, then
            'the matching number of delimiters is appended to the string, so that the
            'next pasted column of data is not misaligned on paste.
            If GetType(VectorColumn).IsAssignableFrom(columnType) _
            AndAlso lCopyVectorsSeparated Then
              vecColumn = CType(Columns(indexCol), VectorColumn)

              'start decomposed vector iterator at 1, since we're representing the
              'width of a column, which by definition spans the vector height.
              For indexVector = 1 To If(indexCol = vectorWrittenCol, 0, vecColumn.VectorRowBound)
                stringBuffer &= ControlChars.Tab
              Next indexVector

            End If

          End If


          'move on to the next column-
          indexCol += 1

        End While

        'we've caught up to the cell's column, now convert the cell value to the
        'clipboard string-
        If Columns(indexCol).Visible Then

          ' indexCol is not advanced after a cell is written. The next catch-up loop writes this
          ' column's trailing tab.
          columnType = Columns(indexCol).GetType

          'get the cell at the index-
          cell = Me(indexCol, indexRow)

          ' An unbound grid copies cell values as plain strings, with no unit conversion or
          ' vector formatting.
          If DataSource Is Nothing Then

            If cell.Value IsNot Nothing Then stringBuffer &= cell.Value.ToString

          Else

            NTBValue = cell.Value
            ' An empty cell value writes nothing and leaves an empty field.
            If NTBValue IsNot Nothing Then

              'get UnitsConversionConstant, if we're respecting CopyUnits, and
              'the cell's column type inherits from NumericTextBoxColumn
              If lCopyUnitsMode = CopyUnitsModeEnum.InCell _
              AndAlso GetType(NumericTextBoxColumn).IsAssignableFrom(columnType) Then

                ntbDisplayUnits = CType(Columns(indexCol), NumericTextBoxColumn).DisplayUnits
                ntbPropertyUnits = CType(Columns(indexCol), NumericTextBoxColumn).PropertyUnits
                ' Only InCell mode converts. The stored value is multiplied by the constant from
                ' PropertyUnits to DisplayUnits, so a constant of 1000 copies a stored 2.5 as
                ' 2500. In the other modes the constant is 1 and Nothing is passed as units.
                syncConstant = Units.GetConversionConstant(ntbPropertyUnits, ntbDisplayUnits)

              Else

                ntbDisplayUnits = Nothing
                ntbPropertyUnits = Nothing
                syncConstant = 1

              End If


              'format each vector component, or the single numeric value-
              If GetType(VectorColumn).IsAssignableFrom(columnType) Then

                ' An undecomposed vector comes out as one field such as "[1, 2, 3]". A
                ' decomposed vector gives one tab-separated field per component.
                vectorValue = CType(NTBValue, VectorBase)
                vectorWrittenCol = indexCol

                'if we're NOT copying vectors separated, then prepend a bracket-
                If Not lCopyVectorsSeparated Then stringBuffer &= "["

                For indexVector = 0 To vectorValue.RowBound

                  stringBuffer &=
                    Units.GetFormattedString(vectorValue(indexVector) * syncConstant,
                                             ntbDisplayUnits, lCopyFormat)

                  If indexVector < vectorValue.RowBound Then
                    'separate row entries by the delimiter
                    If lCopyVectorsSeparated Then
                      stringBuffer &= ControlChars.Tab
                    Else
                      stringBuffer &= ", "
                    End If
                  End If
                Next indexVector

                'if we're NOT copying vectors separated, then append a bracket-
                If Not lCopyVectorsSeparated Then stringBuffer &= "]"
              ElseIf GetType(NumericTextBoxColumn).IsAssignableFrom(columnType) Then
                ' CDbl requires the cell value to be numeric or a numeric string. Anything else
                ' throws out of this method.
                stringBuffer &=
                  Units.GetFormattedString(CDbl(NTBValue) * syncConstant,
                                           ntbDisplayUnits, lCopyFormat)
              Else
                stringBuffer &= NTBValue.ToString
              End If
            End If
          End If
        End If
      Next cellIndex

      'if the ClipboardCopyMode is EnableAlwaysIncludeHeaderText, then include the header
      'text and, if requested, the NumericTextBoxColumn units symbols-
      If ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText Then
        ' Header lines are written only with EnableAlwaysIncludeHeaderText, which replaces the
        ' constructor's default. They cover every visible column from MinColumn to MaxColumn,
        ' even where a data row stops earlier.
        Dim Header As String = ""

        'first add the DataGridView.Column.HeaderText-
        For indexCol = indexColStart To indexColEnd
          If Columns.Item(indexCol).Visible Then

            columnType = Columns(indexCol).GetType
            Dim columnText As String = Columns(indexCol).HeaderText
            'add a header for every individual vector component
            If GetType(VectorColumn).IsAssignableFrom(columnType) _
            AndAlso lCopyVectorsSeparated Then
              vecColumn = CType(Columns(indexCol), VectorColumn)
              For indexVector = 0 To vecColumn.VectorRowBound
                ' Each decomposed vector component gets the header text with the component index
                ' appended, e.g. "Vel0", "Vel1", "Vel2".
                Header &= columnText & indexVector.ToString & ControlChars.Tab
              Next indexVector
            Else
              Header &= columnText & ControlChars.Tab
            End If
          End If
        Next indexCol
        ' Drops the tab after the last header field.
        Header = Header.Substring(0, Header.Length - 1)

        'second, check for the units and add units conditionally (i.e. by vector
        'component if we can respect the vector decomposition option...
        If lCopyUnitsMode = CopyUnitsModeEnum.Header Then
          Header &= ControlChars.Lf
          For indexCol = indexColStart To indexColEnd
            If Columns.Item(indexCol).Visible Then
              columnType = Columns(indexCol).GetType
              ' Symbol starts as a lone tab, so columns without units still keep their field in
              ' the units row.
              Dim Symbol As String = ControlChars.Tab
              If GetType(NumericTextBoxColumn).IsAssignableFrom(columnType) Then
                ntbColumn = CType(Columns(indexCol), NumericTextBoxColumn)
                If ntbColumn.DisplayUnits IsNot Nothing _
                Then Symbol = ntbColumn.DisplayUnits.ToString & ControlChars.Tab
                'add a header for every unit of a vector component
                If GetType(VectorColumn).IsAssignableFrom(columnType) _
                AndAlso lCopyVectorsSeparated Then
                  vecColumn = CType(ntbColumn, VectorColumn)
                  For indexVector = 0 To vecColumn.VectorRowBound
                    Header &= Symbol
                  Next indexVector
                Else
                  Header &= Symbol
                End If
              Else
                Header &= Symbol
              End If
            End If
          Next indexCol
          Header = Header.Substring(0, Header.Length - 1)
        End If

        'prepend the header on the data string buffer-
        stringBuffer = Header & ControlChars.Lf & stringBuffer
      End If
    End If

    'add to data object to return for clipboard-
    If stringBuffer = "" Then Return Nothing
    Dim returnValue As New DataObject
    ' Only plain text goes on the clipboard, with rows joined by line feeds alone.
    returnValue.SetText(stringBuffer, TextDataFormat.Text)

    Return returnValue
  End Function ' GetClipboardContent

#End Region ' GetClipboardContent

  ' ---------------------------------------------------------------------------------------------------

#Region "   Pasting Methods "

  ' --------------------------------------------------
  '  Attempted Paste to Cell Function-
  ' --------------------------------------------------

  ''' <summary>
  ''' Pastes clipboard text to the cell.  Leaves the cell unchanged if the text cannot be parsed.
  ''' </summary>
  Private Shared Sub PasteToCell(c As DataGridViewCell, text As String, pastedIndices As IList(Of RowColumnPair))
    ' Read-only cells and empty strings are skipped without being recorded. A blank clipboard
    ' field therefore leaves the target cell unchanged rather than clearing it.
    If c.ReadOnly Then Exit Sub

    If text = "" Then
      Exit Sub
    End If

    Try
      'this leverages the Convert.ChangeType static method and the cell's
      'ParseFormattedValue method to source the new value to be inserted into the
      'grid.  if the value was valid, then the operation succeeds and we update the
      'cell's value.  otherwise, the method fails and the cell is left as is.
      Dim newValue As Object

      ' Convert.ChangeType turns the text into the cell's formatted type, e.g. "True" into a
      ' Boolean for a check box cell, before ParseFormattedValue produces the value type. Either
      ' step can throw, and the Catch turns that into a skipped cell.
      If c.FormattedValueType Is GetType(String) Then
        'if the type of the value is a string, then we don't need
        'to change the type of the value to be parsed-
        newValue = c.ParseFormattedValue(text, c.Style, Nothing, Nothing)
      Else
        'change the value to insert into the grid to the value type
        'appropriate for the cell-
        newValue = Convert.ChangeType(text, c.FormattedValueType)

        'now attempt to parse the changed value type, which
        'returns a value of 'ValueType' specified by the
        'implemented cell type-
        newValue = c.ParseFormattedValue(newValue, c.Style, Nothing, Nothing)
      End If

      'paste if we mustered a valid return value-
      If newValue IsNot Nothing Then
        c.Value = newValue
        pastedIndices.Add(New RowColumnPair(c.RowIndex, c.ColumnIndex))
      End If

    Catch exp As Exception
      'do nothing.  leaves the cell's value as is-
    End Try

  End Sub ' PasteToCell

  ' --------------------------------------------------
  '  Paste from Clipboard Function-
  ' --------------------------------------------------

  ''' <summary>
  ''' Paste the data in the clipboard-
  ''' </summary>
  Public Shared Sub PasteFromClipboard(dgv As DataGridView)
    Dim indexPair As RowColumnPair

    'presumption is that the selection only considers selected cells and not rows, then
    'this method only pastes into cells.
    If dgv.ReadOnly Then
      MessageBox.Show("Pasting not allowed; table is read-only.",
                      "Could Not Paste Data", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Exit Sub
    End If

    'here, we gauge what kind of paste the data will be subject to by analysing the
    'clipboard data arrangement and the cell selection parameters-
    dgv.lClipboard.Update()
    ' Mono raises no SelectionChanged for SelectAll or ClearSelection, so the selection is read
    ' afresh.
    dgv.lSelection.Update()

    'if the clipboard is empty, show error-
    If dgv.lClipboard.DataArray Is Nothing Then
      MessageBox.Show("The clipboard is empty.", "Could Not Paste Data",
                      MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Exit Sub
    ElseIf dgv.lSelection.CellCount = 0 Then
      'point must be selected to place the top left corner of the clipboard data array-
      MessageBox.Show("No cells selected.", "Could Not Paste Data",
                      MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Exit Sub
    ElseIf Not dgv.lSelection.Contiguous OrElse Not dgv.lClipboard.Contiguous Then
      MessageBox.Show("Pasting not allowed; data in the clipboard is not " &
                      "compatible with the selection.",
                      "Could Not Paste Data", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Exit Sub
    End If

    '-- paste first value at first selected cell's position starting from
    'top-left to bottom-right ordering in the selection:

    'store FirstDisplayedScrollingRow, so we can restore it after the paste...
    Dim scrollRow As Int32 = dgv.FirstDisplayedScrollingRowIndex
    ' The scroll position saved here is restored in Finally, because selecting cells and moving
    ' the current cell during the paste can scroll the grid.
    Dim scrollCol As Int32 = dgv.FirstDisplayedScrollingColumnIndex

    'suppress selection changed processing-
    dgv.lSuppressSelectionChanged = True

    'handle synchronization with underlying data-
    If dgv.DataSource IsNot Nothing Then dgv.DataSource.IgnoreChanges = True

    'raise "paste start" event-
    dgv.OnPasting(New EventArgs())

    ' Both flags set above stay set through every paste case, so OnSelectionChanged returns
    ' early on each cell change. Finally clears the suppress flag and rebuilds the selection
    ' once.
    Try
      'hold the cell locations of every cell receiving data-
      Dim pastedIndices As New List(Of RowColumnPair)

      Dim cell As DataGridViewCell
      Dim indexRow, indexColumn, pastedIndex As Int32
      Dim oldValue As String

      'if a single cell is highlighted in the grid, then paste the whole clipboard
      'array starting from the selection's anchor cell-
      If (dgv.lSelection.RowRange = 1 AndAlso dgv.lSelection.ColumnCount = 1) Then

        ' A single selected cell anchors the whole clipboard block at its top left. Rows and
        ' columns past the grid's last row or column are dropped: a 3 by 4 block pasted at row 8
        ' of a 10-row grid fills rows 8 and 9 only.
        cell = dgv.lSelection(0)
        ' The exit tests compare for equality with RowCount and ColumnCount. That is enough
        ' because the start cell lies inside the grid and the offset grows by one.
        For indexRow = 0 To dgv.lClipboard.RowRange - 1

          'make sure the rowIndex is within DataGridView.RowCount-
          If cell.RowIndex + indexRow = dgv.RowCount Then Exit For

          For indexColumn = 0 To dgv.lClipboard.ColumnRange - 1

            'make sure the columnIndex is within DataGridView.ColumnCount-
            If cell.ColumnIndex + indexColumn = dgv.ColumnCount Then Exit For

            'attempt to paste clipboard value to the cell's location in dgv
            'corresponding to the iterators-
            PasteToCell(dgv(cell.ColumnIndex + indexColumn, cell.RowIndex + indexRow),
                        dgv.lClipboard(indexRow, indexColumn), pastedIndices)

          Next indexColumn
        Next indexRow

      ElseIf dgv.lClipboard.RowRange = 1 AndAlso dgv.lClipboard.ColumnRange = 1 Then

        'in this case, the clipboard data is a single cell and the selection is
        'multiple cells, so we paste the clipboard value into every cell in the
        'selection-
        oldValue = dgv.lClipboard(0, 0)

        For Each indexPair In dgv.lSelection
          'attempt to paste the unique clipboard value into every cell in the grid selection-
          PasteToCell(dgv(indexPair.ColumnIndex, indexPair.RowIndex), oldValue, pastedIndices)
        Next

        'here we differentiate between the cases in which the selection and
        'clipboard are columns, rows, or arrays of data-

        '(1) copy column clipboard data to selected column in a 1-to-1 copy-
      ElseIf dgv.lSelection.RowRange > 1 AndAlso dgv.lSelection.ColumnCount = 1 _
         AndAlso dgv.lClipboard.RowRange > 1 AndAlso dgv.lClipboard.ColumnRange = 1 Then

        ' Here indexColumn counts clipboard rows, not grid columns. Clipboard values repeat when
        ' the selection is longer, so 3 values pasted into 7 selected cells give a, b, c, a, b,
        ' c, a. A longer clipboard is cut off at the end of the selection.
        indexColumn = 0
        For indexRow = 0 To dgv.lSelection.RowRange - 1

          'copy values 1-1; if clipboard values run out, start again from the first
          'clipboard value until all selected cells are filled-
          PasteToCell(dgv.lSelection(indexRow), dgv.lClipboard(indexColumn, 0), pastedIndices)

          indexColumn += 1

          If indexColumn = dgv.lClipboard.RowRange Then indexColumn = 0

        Next

      ElseIf dgv.lSelection.RowRange > 1 AndAlso dgv.lSelection.ColumnCount = 1 _
         AndAlso dgv.lClipboard.RowRange = 1 AndAlso dgv.lClipboard.ColumnRange > 1 Then

        '(2) copy row clipboard data to selected column in a 1-to-1 copy-
        'the selection is a column, but the clipboard is a row or a vector, so we
        'paste into the selection until we run out of cells or clipboard-
        For indexRow = 0 To dgv.lSelection.RowRange - 1
          For indexColumn = 0 To dgv.lClipboard.ColumnRange - 1
            ' Each selected cell in the column receives the whole clipboard row, spread
            ' rightwards from that cell. Example: clipboard "1 2 3" on four selected cells in
            ' column 2 writes 1, 2, 3 into columns 2 to 4 of each of those four rows.
            cell = dgv.lSelection(indexRow)

            'paste into cell if the column is valid-
            If cell.ColumnIndex + indexColumn = dgv.ColumnCount Then Exit For

            PasteToCell(dgv(indexColumn + cell.ColumnIndex, cell.RowIndex),
                        dgv.lClipboard(0, indexColumn), pastedIndices)

          Next
        Next

      ElseIf dgv.lSelection.RowRange = 1 AndAlso dgv.lSelection.ColumnCount > 1 _
         AndAlso dgv.lClipboard.RowRange > 1 AndAlso dgv.lClipboard.ColumnRange = 1 Then

        '(3) copy a column clipboard data to selected row in a 1-to-1 copy-
        'the clipboard is a column, but the selection is a row or a vector, so we
        'paste into the selection until we run out of cells or clipboard-
        For indexColumn = 0 To dgv.lSelection.ColumnCount - 1
          ' Each selected cell in the row receives the whole clipboard column, written downwards
          ' from that cell and cut off at the grid's last row.
          cell = dgv.lSelection(indexColumn)

          For indexRow = 0 To dgv.lClipboard.RowRange - 1

            'paste into cell if row is valid-
            If cell.RowIndex + indexRow = dgv.RowCount Then Exit For

            PasteToCell(dgv(cell.ColumnIndex, cell.RowIndex + indexRow),
                        dgv.lClipboard(indexRow, 0), pastedIndices)

          Next
        Next

      ElseIf dgv.lSelection.RowRange = 1 AndAlso dgv.lSelection.ColumnCount > 1 _
         AndAlso dgv.lClipboard.RowRange = 1 AndAlso dgv.lClipboard.ColumnRange > 1 Then

        '(4) copy a row of clipboard data to a row selection in a 1-to-1 copy-
        'here, the clipboard is a row, and the selection is a row also, so we
        'simply copy 1 to 1, starting at the first selection-
        indexRow = 0
        ' Only as many cells as the shorter of the two rows are written. Extra selected cells or
        ' extra clipboard values are ignored.
        For indexColumn = 0 To Math.Min(dgv.lSelection.ColumnCount, dgv.lClipboard.ColumnRange) - 1
          PasteToCell(dgv.lSelection(indexColumn), dgv.lClipboard(indexRow, indexColumn),
                      pastedIndices)
        Next

      ElseIf dgv.lSelection.RowRange > 1 AndAlso dgv.lSelection.ColumnCount > 1 _
         AndAlso dgv.lSelection.ColumnCount = dgv.lClipboard.ColumnRange _
         AndAlso dgv.lSelection.RowRange <> dgv.lClipboard.RowRange Then

        '(5) copy an array of clipboard data to an array of selected cells,
        'assuming the array of cells is arranged vector-wise in columns-
        pastedIndex = 0
        ' Every selected row receives the first clipboard row, and clipboard rows after the
        ' first are not read here. Example: a 2 by 3 clipboard on a 4 by 3 selection writes
        ' clipboard row 0 into all four rows.
        For indexRow = 0 To dgv.lSelection.RowRange - 1
          For indexColumn = 0 To dgv.lSelection.ColumnCount - 1
            If pastedIndex < dgv.Selection.CellCount Then
              PasteToCell(dgv.lSelection(pastedIndex), dgv.lClipboard(0, indexColumn),
                          pastedIndices)
            End If
            pastedIndex += 1
          Next
        Next

      ElseIf dgv.lSelection.RowRange > 1 AndAlso dgv.lSelection.ColumnCount > 1 _
       AndAlso dgv.lSelection.RowRange = dgv.lClipboard.RowRange _
       AndAlso dgv.lSelection.ColumnCount = dgv.lClipboard.ColumnRange Then

        '(6) finally, copy an array of clipboard data to an array of selected cells,
        'assuming the array is arranged as a matrix with vectors in the columns-
        pastedIndex = 0
        For indexRow = 0 To dgv.lSelection.RowRange - 1
          For indexColumn = 0 To dgv.lSelection.ColumnCount - 1
            PasteToCell(dgv.lSelection(pastedIndex), dgv.lClipboard(indexRow, indexColumn), pastedIndices)
            pastedIndex += 1
          Next
        Next

      End If

      'if everything goes well, make sure to synchronize underlying data with the grid-
      If dgv.DataSource IsNot Nothing Then dgv.DataSource.IgnoreChanges = False

      'ensure that the changed cells remain the only selected cells after the paste-
      dgv.ClearSelection()
      ' Only cells that actually took a value are reselected. Read-only cells, empty clipboard
      ' entries and values that failed to parse drop out of the selection.
      For Each indexPair In pastedIndices
        dgv.SetSelectedCellCore(indexPair.ColumnIndex, indexPair.RowIndex, True)
      Next

      'indexPair holds the location of the last cell changed by the paste, so we'll
      'reset the current cell to that location to ensure any select operations now
      'move about the grid in a consistent way-
      dgv.SetCurrentCellAddressCore(indexPair.ColumnIndex,
                                    indexPair.RowIndex, True, False, False)

      'if the in-place edit control is active, then a call to SetCurrentCellAddressCore
      'will not move the "focus" to the new location, which may hamper keyboard usage.
      'EndEdit closes the in-place editor-
      dgv.EndEdit()

    Catch ex As Exception
      MessageBox.Show("An error occurred while trying to paste; exception message: " & ControlChars.Lf & ControlChars.Lf & ex.Message,
                      "Error Pasting Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
    Finally
      ' Everything in Finally also runs after a failed paste. The view returns to where it was,
      ' selection processing resumes, and Pasted is raised even if no cell changed. The early
      ' exits above raise neither Pasting nor Pasted.
      dgv.FirstDisplayedScrollingColumnIndex = scrollCol
      dgv.FirstDisplayedScrollingRowIndex = scrollRow

      'allow selection processing-
      dgv.lSuppressSelectionChanged = False

      'now obtain and associate data with selected object-
      dgv.OnSelectionChanged(New EventArgs())

      'raise "paste end event"-
      dgv.OnPasted(New EventArgs())
    End Try

  End Sub ' PasteFromClipboard

#End Region ' Pasting Methods

  ' ---------------------------------------------------------------------------------------------------

#Region "   IPrintableComponent Printing Members "

  Private printBrushText As New SolidBrush(Color.Black)
  Private printBrushHeaderFill As New SolidBrush(Color.FromArgb(225, 225, 225))
  Private printBrushAltRowFill As New SolidBrush(Color.FromArgb(240, 240, 240))

  Private printPenCellBorders As New Pen(Color.FromArgb(100, 100, 100), 1)
  Private printPenHeaderExtent As New Pen(Color.Black, 1)
  Private printPenTableExtent As New Pen(Color.Black, 2)

  Private printCellFont As System.Drawing.Font
  Private printColumnHeaderFont As System.Drawing.Font

  Private printPadding As Single = 5
  Private printRowHeightFactor As Single = 1.25

  ''' <summary>
  ''' Layout of one table split over pages. Paginate computes it and hands it back to PrintPage
  ''' for each page.
  ''' </summary>
  Private Class PrintPageArgs
    Friend firstPage As Int32
    Friend lastPage As Int32

    Friend columnPageIndices As New List(Of PageIndexRange)
    Friend columnHeaderHeight As Single
    Friend pageOffset As Int32
    Friend repeatColumns As Int32
    Friend rowHeaderWidth As Single

    Friend rowPageIndices As New List(Of PageIndexRange)
    Friend titleMargin As Int32
    Friend totalPages As Int32 = 0

    Public Sub New(titleMargin As Int32, repeatColumns As Int32)
      Me.titleMargin = titleMargin
      Me.repeatColumns = repeatColumns
    End Sub ' New

    Public Overrides Function ToString() As String

      Dim returnValue As String = "offset: " & pageOffset.ToString & ", " &
                                  "range: " & firstPage.ToString & "-" & lastPage.ToString &
                                  " (" & totalPages.ToString & ") total"
      returnValue &= ControlChars.Lf & "rowPageIndices: " & ControlChars.Lf
      For Each range As PageIndexRange In rowPageIndices
        returnValue &= range.ToString() & ControlChars.Lf
      Next

      Return returnValue
    End Function ' ToString

  End Class ' PrintPageArgs

#End Region ' IPrintableComponent Printing Members

#Region "   Printing "

  ' -------------------------------------------------------------------
  '  Class PaginationArgs
  ' -------------------------------------------------------------------
  Public Class PaginationArgs
    Inherits Printing.PaginationArgs

    ''' <summary>
    ''' Number of leading columns repeated on every page.
    ''' </summary>
    Private lRepeatColumns As Int32

    ''' <summary>
    ''' Table title text, font and brush-
    ''' </summary>
    Private lTitleArgs As PrintTitleArgs

    ''' <summary>
    ''' Counted in visible, non-button columns.
    ''' </summary>
    Public ReadOnly Property RepeatColumns As Int32
      Get
        Return lRepeatColumns
      End Get
    End Property ' RepeatColumns

    Public ReadOnly Property TitleArgs As PrintTitleArgs
      Get
        Return lTitleArgs
      End Get
    End Property ' TitleArgs

    Public Sub New(contextProvider As Printing.IPrintContextProvider,
                   contextArgs As Object, titleArgs As PrintTitleArgs,
                   repeatColumns As Int32)
      MyBase.New(contextProvider, contextArgs)
      lTitleArgs = titleArgs
      lRepeatColumns = repeatColumns
    End Sub ' New

  End Class ' PaginationArgs

  ' -------------------------------------------------------------------

  Public Class PageIndexRange

    ''' <summary>
    ''' Keyed by grid column or row index. Each value is the page coordinate of that column's left
    ''' edge or that row's top edge. AddGridLocation throws for an index already present.
    ''' </summary>
    Private lGridLocations As New Dictionary(Of Int32, Single)

    ''' <summary>
    ''' Gets or sets GridLocations.
    ''' </summary>
    Default Public Property GridLocation(index As Int32) As Single
      Get
        Return lGridLocations(index)
      End Get
      Set(value As Single)
        lGridLocations(index) = value
      End Set
    End Property ' GridLocation

    ''' <summary>
    ''' Location at which the header area of the table ends.
    ''' </summary>
    Private lHeaderExtent As Single

    Public ReadOnly Property HeaderExtent As Single
      Get
        Return lHeaderExtent
      End Get
    End Property ' HeaderExtent

    ''' <summary>
    ''' Set of indices in this range (i.e. column #, row #).
    ''' </summary>
    Private lIndices As New List(Of Int32)

    ''' <summary>
    ''' Indices keep insertion order, which is left to right or top to bottom as Paginate adds
    ''' them.
    ''' </summary>
    Public ReadOnly Property Indices As ReadOnlyList(Of Int32)
      Get
        Return lIndices.ReadOnlyList()
      End Get
    End Property ' Indices

    'extents of the rows or columns in this table, typically the drawing width-
    Private lTableExtent0 As Single
    Private lTableExtent1 As Single

    Public ReadOnly Property TableDimension As Single
      Get
        Return lTableDimension
      End Get
    End Property ' TableDimension
    Private lTableDimension As Single

    Public ReadOnly Property TableExtent0 As Single
      Get
        Return lTableExtent0
      End Get
    End Property ' TableExtent0

    Public Property TableExtent1 As Single
      Get
        Return lTableExtent1
      End Get
      Set(value As Single)
        ' TableDimension is recomputed from TableExtent0 on each set, and TableExtent0 is fixed
        ' by the constructor.
        lTableExtent1 = value
        lTableDimension = lTableExtent1 - lTableExtent0
      End Set
    End Property ' TableExtent1

    Public Sub AddGridLocation(index As Int32, location As Single)
      lIndices.Add(index)
      lGridLocations.Add(index, location)
    End Sub ' AddGridLocation

    Public Sub New(tableExtent0 As Single, headerExtent As Single)
      lTableExtent0 = tableExtent0
      lHeaderExtent = headerExtent
    End Sub ' New

    Public Overrides Function ToString() As String

      Dim returnValue As String = ""

      returnValue &= "Header Extent = " & lHeaderExtent.ToString & ControlChars.Lf

      returnValue &= "Table Extents = " & lTableExtent0.ToString & "-" & lTableExtent1.ToString &
                     ControlChars.Lf

      returnValue &= "Table Dimension = " & lTableDimension.ToString & ControlChars.Lf

      returnValue &= "Index List:" & ControlChars.Lf
      returnValue &= "Index".PadRight(16) & "Location".PadRight(16) & ControlChars.Lf
      For Each index As Int32 In Indices
        returnValue &= index.ToString().PadRight(16) &
                       lGridLocations(index).ToString().PadRight(16) & ControlChars.Lf
      Next index

      Return returnValue
    End Function ' ToString

  End Class ' PageIndexRange

  ' -----------------------------------------------------------------
  ''' <summary>
  '''  PrintPageEventHandler: Paginate:
  ''' </summary>
  Public Sub Paginate(e As Printing.PrintPageEventArgs, args As PaginationArgs)
    Dim dgvArgs As PaginationArgs = args

    ' -----------------------------------------------------------------
    'get title height (also needed for column and page layout)-
    Dim tocTitleHeight As Int32
    If dgvArgs.TitleArgs IsNot Nothing Then
      tocTitleHeight = e.Graphics.MeasureString(dgvArgs.TitleArgs.Text, dgvArgs.TitleArgs.Font,
                                e.MarginBounds.Width).Height
    End If

    Dim printArgs As New PrintPageArgs(tocTitleHeight, dgvArgs.RepeatColumns)

    ' -----------------------------------------------------------------
    'get header height and width of the repeat columns-
    Dim column As DataGridViewColumn
    printArgs.rowHeaderWidth = 0
    printArgs.columnHeaderHeight = Me.ColumnHeadersHeight + 5

    Dim dgvColumn0 As Int32
    Dim indexRepeat As Int32
    ' Only visible, non-button columns count toward RepeatColumns. dgvColumn0 ends one past the
    ' last repeated column, counting any hidden or button columns before it. Example:
    ' RepeatColumns 2 over visible, hidden, visible columns leaves dgvColumn0 at 3.
    While indexRepeat < dgvArgs.RepeatColumns
      column = Me.Columns(dgvColumn0)
      If column.Visible Then
        If column.GetType IsNot GetType(ButtonColumn) Then
          printArgs.rowHeaderWidth += column.Width
          indexRepeat += 1
        End If
      End If
      dgvColumn0 += 1
    End While

    ' -----------------------------------------------------------------
    'get font info, cell height, and adjust e.MarginBounds for title-
    printColumnHeaderFont = Me.ColumnHeadersDefaultCellStyle.Font
    printCellFont = Me.DefaultCellStyle.Font

    'get an estimate on the layout boundaries-
    Dim headerMargin As Single = tocTitleHeight + printPadding +
                                 printArgs.columnHeaderHeight + printPadding
    ' Example: a margin height of 1000 with a title of 20 and a header band of 25 leaves 1000 -
    ' (20 + 5 + 25 + 5) = 945 for rows.
    Dim pageMarginHeight As Single = e.MarginBounds.Height - headerMargin
    ' Example: a margin width of 700, 100 of repeated columns and a padding of 5 leave 590 for
    ' the other columns.
    Dim pageMarginWidth As Single = e.MarginBounds.Width - printPadding -
                                    printArgs.rowHeaderWidth - printPadding

    ' -----------------------------------------------------------------
    'page object across-
    '(columns)-
    Dim indexPage As Int32
    Dim indexColumn As Int32
    Dim column0, columnX As Single
    ' For columns, TableExtent0 is the table's left edge and HeaderExtent the line after the
    ' repeated columns. Row ranges reuse the class with the table top and the bottom of the
    ' header band.
    Dim indexPageRange As New PageIndexRange(e.MarginBounds.Left + printPadding,
                                             e.MarginBounds.Left + printPadding +
                                             printArgs.rowHeaderWidth)

    column0 = e.MarginBounds.Left + printPadding

    'add the repeat columns to the first page-
    For indexRepeat = 0 To dgvColumn0 - 1
      column = Me.Columns(indexRepeat)
      If Not column.Visible Then Continue For
      If column.GetType Is GetType(ButtonColumn) Then Continue For
      indexPageRange.AddGridLocation(indexRepeat, column0 + columnX)
      columnX += column.Width
    Next

    'reset start-
    column0 = e.MarginBounds.Left + printPadding + printArgs.rowHeaderWidth
    columnX = 0

    For indexColumn = dgvColumn0 To Me.ColumnCount - 1
      column = Me.Columns(indexColumn)
      If Not column.Visible Then Continue For
      If column.GetType Is GetType(ButtonColumn) Then Continue For

      Dim columnWidth As Single = column.Width
      'if we're still within the bounds of one page, 
      'add the column location to the growing page's location index-
      If (columnX + columnWidth) < pageMarginWidth Then
        ' The test is strict, so a column ending exactly at the page width starts the next page.
        ' A column wider than the page still gets a page to itself, because the reset below
        ' places it without a check.
        indexPageRange.AddGridLocation(indexColumn, column0 + columnX)
        columnX += columnWidth
      Else
        'set the table extent right after the last column has been added,
        'add the finished page to the column page index list, and reset/reinitialize
        'the indexPageRange object-
        indexPageRange.TableExtent1 = column0 + columnX
        printArgs.columnPageIndices.Add(indexPageRange)
        ' Every column page shares the first page's left edge and header line.
        indexPageRange = New PageIndexRange(indexPageRange.TableExtent0, indexPageRange.HeaderExtent)

        'reset column extent-
        columnX = 0
        column0 = e.MarginBounds.Left + printPadding

        'add the repeat columns again-
        For indexRepeat = 0 To dgvColumn0 - 1
          column = Me.Columns(indexRepeat)
          If Not column.Visible Then Continue For
          If column.GetType Is GetType(ButtonColumn) Then Continue For
          indexPageRange.AddGridLocation(indexRepeat, column0 + columnX)
          columnX += column.Width
        Next

        'now add the first column of the next page to the newly instanced page object...
        column0 = e.MarginBounds.Left + printPadding + printArgs.rowHeaderWidth
        indexPageRange.AddGridLocation(indexColumn, column0)

        columnX = columnWidth

      End If
    Next

    'set the final table extent-
    indexPageRange.TableExtent1 = column0 + columnX

    'add the final page of columns-
    printArgs.columnPageIndices.Add(indexPageRange)

    ' -----------------------------------------------------------------
    'page object down-
    '(rows)-
    Dim rowHeight, rowY As Single
    ' A table that spans several column pages starts on a fresh page unless the cursor is
    ' already at the page origin, so every column page begins at the same height.
    If printArgs.columnPageIndices.Count > 1 Then
      If e.PendingPage.CursorAtOrigin Then
        rowY = 0
      Else
        e.AddPage()
        rowY = 0
      End If
    Else
      ' A table one page wide continues below earlier content if room remains for twice the
      ' header block. Otherwise it begins a new page.
      If e.PendingPage.CursorY + 2 * headerMargin - e.MarginBounds.Top < pageMarginHeight Then
        ' rowY carries the cursor offset, so the first row page holds fewer rows than later
        ' ones.
        rowY = e.PendingPage.CursorY - e.MarginBounds.Top
      Else
        e.AddPage()
        rowY = 0
      End If
    End If

    indexPageRange = New PageIndexRange(e.MarginBounds.Top + rowY + tocTitleHeight + printPadding,
                                      e.MarginBounds.Top + rowY + tocTitleHeight + printPadding +
                                      printArgs.columnHeaderHeight)

    Dim indexRow As Int32
    ' column0 is reused here as the top of the first data row on a page.
    column0 = e.MarginBounds.Top + tocTitleHeight + printPadding + printArgs.columnHeaderHeight

    For indexRow = 0 To RowCount - 1
      ' Printed rows are 1.25 times their screen height.
      rowHeight = Rows(indexRow).Height * printRowHeightFactor
      'if a page break will occur, add the current row page
      'index object to the growing list and reset to the first row-
      If rowY + rowHeight < pageMarginHeight Then
        indexPageRange.AddGridLocation(indexRow, column0 + rowY)
        rowY += rowHeight
      Else
        indexPageRange.TableExtent1 = column0 + rowY
        printArgs.rowPageIndices.Add(indexPageRange)
        indexPageRange = New PageIndexRange(e.MarginBounds.Top + tocTitleHeight + printPadding,
                                          e.MarginBounds.Top + tocTitleHeight + printPadding +
                                          printArgs.columnHeaderHeight)

        indexPageRange.AddGridLocation(indexRow, column0)
        rowY = rowHeight
      End If

    Next indexRow

    indexPageRange.TableExtent1 = column0 + rowY

    'add the final page of rows-
    printArgs.rowPageIndices.Add(indexPageRange)

    ' -----------------------------------------------------------------
    'get page counting values and obtain the context information for each page-
    printArgs.pageOffset = e.PendingPage.Number - 1
    ' Every column page is printed for every row page, so 2 column pages and 3 row pages give 6
    ' pages.
    printArgs.totalPages = printArgs.columnPageIndices.Count * printArgs.rowPageIndices.Count

    printArgs.firstPage = e.PendingPage.Number
    printArgs.lastPage = e.PendingPage.Number + printArgs.totalPages - 1
    For indexPage = printArgs.firstPage To printArgs.lastPage

      'add the needed context based on this object's pagination args-
      e.PendingPage.AddContent(dgvArgs.ContextProvider, dgvArgs.ContextArgs, Me, printArgs)

      'add title, if required-
      If dgvArgs.TitleArgs IsNot Nothing Then
        e.PendingPage.AddText(dgvArgs.TitleArgs.Text,
                              dgvArgs.TitleArgs.Font,
                              dgvArgs.TitleArgs.Brush,
                              0, Nothing, "")
      End If

      ' No page is added after the last one, so following content can continue below this table
      ' on that page.
      If indexPage <> printArgs.lastPage Then e.AddPage()

    Next indexPage

    'position the cursor below the table we just generated for the next table-
    e.PendingPage.CursorX = e.MarginBounds.Left
    e.PendingPage.CursorY = indexPageRange.TableExtent1 + 4 * printPadding

  End Sub ' Paginate

  ' -----------------------------------------------------------------
  ''' <summary>
  '''  PrintPageEventHandler: PrintPage:
  ''' </summary>
  Public Sub PrintPage(e As Printing.PrintPageEventArgs, customArgs As Object) Implements IPrintableComponent.PrintPage
    ' -----------------------------------------------------------------
    'get column headers-
    Dim printArgs As PrintPageArgs = CType(customArgs, PrintPageArgs)
    Dim column As DataGridViewColumn

    Dim context As StringFormat = CType(StringFormat.GenericDefault.Clone(), StringFormat)

    ' -----------------------------------------------------------------
    'get page object-
    Dim indexPage As Int32 = e.PendingPage.Number - printArgs.pageOffset

    ' -----------------------------------------------------------------
    'get page object indices-
    Dim pageGraphics As Graphics = e.Graphics
    ' indexPage counts from 1 within this table. Pages run through all column pages of one row
    ' page before moving to the next: with 2 column pages, page 3 gives XAxisPageIndex 1 and
    ' YAxisPageIndex 0, the second row page and the first column page.
    Dim XAxisPageIndex As Int32 = Math.Floor((indexPage - 1) / printArgs.columnPageIndices.Count)
    Dim YAxisPageIndex As Int32 = indexPage - 1 - (printArgs.columnPageIndices.Count * XAxisPageIndex)

    Dim rect As Rectangle
    Dim pointS0, pointS1 As PointF

    ' -----------------------------------------------------------------
    'get index range from index page variables-
    Dim rowPageIndexRange As PageIndexRange = printArgs.rowPageIndices(XAxisPageIndex)
    Dim columnPageIndexRange As PageIndexRange = printArgs.columnPageIndices(YAxisPageIndex)

    ' -----------------------------------------------------------------
    'page coordinates, if the table spans several pages-
    If printArgs.totalPages > 1 Then
      context.Alignment = StringAlignment.Near
      context.LineAlignment = StringAlignment.Near

      'use the XAxis and YAxis page index values to locate the continuation page-
      pointS0.X = columnPageIndexRange.TableExtent0
      pointS0.Y = rowPageIndexRange.TableExtent1 + printPadding
      ' The label reads (row page, column page) of (row pages, column pages) and is drawn just
      ' below the table.
      pageGraphics.DrawString("(" &
                          (XAxisPageIndex + 1).ToString & ", " & (YAxisPageIndex + 1).ToString &
                          ") of (" &
                          printArgs.rowPageIndices.Count.ToString & ", " & printArgs.columnPageIndices.Count.ToString &
                          ")",
                          printCellFont, printBrushText, pointS0, context)
    End If

    ' -----------------------------------------------------------------
    'draw column headers shading-
    rect.X = columnPageIndexRange.TableExtent0
    ' Rectangle holds integers, so the Single extents are rounded on assignment.
    rect.Y = rowPageIndexRange.TableExtent0
    rect.Width = columnPageIndexRange.TableDimension
    rect.Height = printArgs.columnHeaderHeight
    pageGraphics.FillRectangle(printBrushHeaderFill, rect)

    ' -----------------------------------------------------------------
    'draw row dividers-
    Dim alternatingCounter As Int32 = 0
    Dim indexRow As Int32
    For Each indexRow In rowPageIndexRange.Indices
      pointS0.X = columnPageIndexRange.TableExtent0
      pointS1.X = columnPageIndexRange.TableExtent1
      pointS0.Y = rowPageIndexRange.GridLocation(indexRow)
      pointS1.Y = pointS0.Y

      'fill alternating cells BEFORE drawing borders in case a start or end fill point
      'obscures a border line-
      If (alternatingCounter Mod 2) = 1 Then
        ' The counter restarts on each page, so shading starts with the second row of every
        ' page.
        rect.X = columnPageIndexRange.TableExtent0
        rect.Y = pointS0.Y
        rect.Width = columnPageIndexRange.TableDimension
        rect.Height = Rows(indexRow).Height * printRowHeightFactor
        pageGraphics.FillRectangle(printBrushAltRowFill, rect)
      End If

      'draw row borders-
      e.Graphics.DrawLine(printPenCellBorders, pointS0, pointS1)

      'increment this counter for correct alternating row coloring-
      alternatingCounter += 1
    Next indexRow

    ' -----------------------------------------------------------------
    'draw column dividers-
    alternatingCounter = 0
    Dim indexColumn As Int32
    For Each indexColumn In columnPageIndexRange.Indices
      ' The first column of each page gets no divider line.
      If alternatingCounter > 0 Then
        pointS0.X = columnPageIndexRange.GridLocation(indexColumn)
        pointS1.X = pointS0.X
        pointS0.Y = rowPageIndexRange.TableExtent0
        pointS1.Y = rowPageIndexRange.TableExtent1
        e.Graphics.DrawLine(printPenCellBorders, pointS0, pointS1)
      Else
        alternatingCounter = 1
      End If
    Next indexColumn

    ' -----------------------------------------------------------------
    'draw header dividers-
    If printArgs.repeatColumns > 0 Then
      ' This line separates the repeated columns from the rest and is drawn in black rather than
      ' the gray border pen.
      pointS0.X = columnPageIndexRange.HeaderExtent
      pointS1.X = pointS0.X
      pointS0.Y = rowPageIndexRange.TableExtent0
      pointS1.Y = rowPageIndexRange.TableExtent1
      e.Graphics.DrawLine(printPenHeaderExtent, pointS0, pointS1)
    End If

    pointS0.X = columnPageIndexRange.TableExtent0
    pointS1.X = columnPageIndexRange.TableExtent1
    pointS0.Y = rowPageIndexRange.HeaderExtent
    pointS1.Y = pointS0.Y
    e.Graphics.DrawLine(printPenHeaderExtent, pointS0, pointS1)

    'now draw table border-
    rect.X = columnPageIndexRange.TableExtent0
    rect.Y = rowPageIndexRange.TableExtent0
    rect.Width = columnPageIndexRange.TableDimension
    rect.Height = rowPageIndexRange.TableDimension
    ' Only the bottom edge uses the 2-pixel table pen.
    e.Graphics.DrawLine(printPenTableExtent, rect.Left, rect.Bottom,
                       rect.Right, rect.Bottom)

    ' -----------------------------------------------------------------------------------------------------------
    ' SET context style for Cell Text-
    ' -----------------------------------------------------------------------------------------------------------
    context.Alignment = StringAlignment.Near
    ' Header text sits at the bottom of the header band. Cell text, further down, is centered
    ' vertically.
    context.LineAlignment = StringAlignment.Far
    ' NoClip lets text run past its cell rectangle instead of being cut off.
    context.FormatFlags = StringFormatFlags.NoClip
    context.Trimming = StringTrimming.Word

    ' ---------------------------------------------------------------------------------------------------------
    'print column headers-
    rect.Y = rowPageIndexRange.TableExtent0
    rect.Height = printArgs.columnHeaderHeight
    For Each indexColumn In columnPageIndexRange.Indices
      'locate the header cell-
      rect.X = columnPageIndexRange.GridLocation(indexColumn)
      column = Me.Columns(indexColumn)
      rect.Width = column.Width

      pageGraphics.DrawString(column.HeaderText, printColumnHeaderFont, printBrushText, rect, context)

    Next indexColumn

    'draw cell text-
    context.LineAlignment = StringAlignment.Center
    For Each indexRow In rowPageIndexRange.Indices

      For Each indexColumn In columnPageIndexRange.Indices
        rect.X = columnPageIndexRange.GridLocation(indexColumn)
        rect.Y = rowPageIndexRange.GridLocation(indexRow)
        rect.Height = Rows(indexRow).Height * printRowHeightFactor
        rect.Width = Me.Columns(indexColumn).Width

        ' Prints the grid's displayed text, not the raw value.
        pageGraphics.DrawString(CType(Me(indexColumn, indexRow).FormattedValue, String), printCellFont, printBrushText,
                           rect, context)

      Next indexColumn
    Next indexRow

    'set cursor location on page to be below the table we just generated for the next table-
    e.PendingPage.CursorX = e.MarginBounds.X
    e.PendingPage.CursorY = printArgs.rowPageIndices.Last().TableExtent1 + printPadding * 2

  End Sub ' PrintPage

#End Region ' Printing

  ' ---------------------------------------------------------------------------------------------------

#Region "   DataGridViewOptionsForm "

#Region "       Class UI Variable Declarations "

  'settings file variables-
  Private lMaintainSettingsFile As Boolean

  Public Property MaintainSettingsFile As Boolean
    Get
      Return lMaintainSettingsFile
    End Get
    Set(value As Boolean)
      lMaintainSettingsFile = value
    End Set
  End Property ' MaintainSettingsFile

#End Region ' Class UI Variable Declarations

#Region "       Class UI Event Handlers "

  ''' <summary>
  ''' Set columns to be hidden in the DataGridView...
  ''' </summary>
  Private Sub HideColumns_Click(sender As Object, e As EventArgs)
    Dim currentSelection As SortedSelection = Me.Selection
    ' Hides every column that holds a selected cell.
    If currentSelection.ColumnCount = 0 Then Exit Sub

    For Each column As DataGridViewColumn In currentSelection.Columns
      column.Visible = False
    Next column
  End Sub

  Private Sub ResizeColumns_Click(sender As Object, e As EventArgs)
    Me.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.DisplayedCells, True)
  End Sub

  Private Sub Settings_Click(sender As Object, e As EventArgs)
    Dim optionsForm As New DataGridViewOptionsForm()
    If Not optionsForm.ShowDialog(Me) = DialogResult.OK Then Exit Sub
    Refresh()

    ' Written only after the options dialog is confirmed, and only when MaintainSettingsFile is
    ' on.
    WriteSettings(Me)
  End Sub ' Settings_Click

  Private Sub ShowColumns_Click(sender As Object, e As EventArgs)
    For Each column As DataGridViewColumn In Me.Columns
      column.Visible = True
    Next column
  End Sub

#End Region ' Class UI Event Handlers

  ' ---------------------------------------------------------------------------------------------------

#Region "       Class UI Methods "

  Private Shared Sub ReadSettings(dgv As DataGridView, dataSource As IBindingList)
    If dgv Is Nothing Then Return
    If Not dgv.lMaintainSettingsFile Then Return
    If dataSource Is Nothing Then Return

    Dim foundFile As String = ""
    ' Settings are kept per data source Name. With MaintainSettingsFile off or no file found,
    ' the grid keeps its current layout.
    If Not ControlExtensions.HasSettingsFile(dgv, dataSource.Name, foundFile) Then Return

    'create strongly-typed objects-
    Dim readFile As New IO1.Rdr(foundFile)
    Dim currentLine As String = ""

    'skip to the start of the settings block-
    readFile.ReadUntilTag("<<Begin DataGridView Settings")
    currentLine = readFile.ReadBlankLines

    'version-specific reader initialization-
    If currentLine <> "SettingsVersion = 1.1" Then
      ' Any other version stops reading before anything is applied.
      readFile.Close()
      Return
    End If

    currentLine = readFile.ReadBlankLines
    currentLine = readFile.ReadBlankLines
    While Not currentLine = "<<Begin Column Settings"
      ' Each line reaching this loop is handed to Reflection.SetPropertyValue whole, in the
      ' "Property = value" form that WriteSettings writes.
      Reflection.SetPropertyValue(dgv, currentLine)
      currentLine = readFile.ReadBlankLines
    End While

    'read in column settings-
    currentLine = readFile.ReadBlankLines

    ' The column header line names the property for each field: Name, Visible,
    ' DefaultCellStyle.Format and DisplayUnits, as WriteSettings writes them.
    Dim info1() As String = currentLine.Split("|".ToCharArray)
    Dim indexValue As Int32
    For indexValue = 0 To info1.Length - 1
      info1(indexValue) = info1(indexValue).Trim
    Next indexValue

    currentLine = readFile.ReadBlankLines
    Dim info2() As String
    Dim ntbColumn As NumericTextBoxColumn
    While Not currentLine = ">>End Column Settings"
      info2 = currentLine.Split("|".ToCharArray)

      'get stored column name-
      Dim columnName As String = info2(0).Trim

      'apply column settings to matching column-
      If dgv.Columns.Contains(columnName) Then
        ' Stored columns the grid no longer has are skipped. Grid columns absent from the file
        ' keep their current settings.
        For Each column As DataGridViewColumn In dgv.Columns

          If column.Name <> columnName Then Continue For

          ' Fields between the name and the last apply to any column; the last field,
          ' DisplayUnits, goes only to NumericTextBoxColumn columns. With four fields, indexes 1
          ' and 2 are set on every matching column and index 3 only on numeric ones.
          For indexValue = 1 To info2.Length - 2
            Reflection.SetPropertyValue(column, info1(indexValue), info2(indexValue).Trim)
          Next indexValue

          'set value on ntbValue more specifically-
          If GetType(NumericTextBoxColumn).IsAssignableFrom(column.GetType) Then
            indexValue = info2.Length - 1
            ntbColumn = CType(column, NumericTextBoxColumn)
            Reflection.SetPropertyValue(ntbColumn, info1(indexValue), info2(indexValue).Trim)
          End If

          Exit For
        Next column
      End If

      currentLine = readFile.ReadBlankLines
    End While
    ' Lines after the column block are read and ignored.
    While Not currentLine = ">>End DataGridView Settings"
      currentLine = readFile.ReadBlankLines
    End While
    readFile.Close()
  End Sub ' ReadSettings

  Private Shared Sub WriteSettings(dgv As DataGridView)
    If Not dgv.lMaintainSettingsFile Then Return
    If dgv.DataSource Is Nothing Then Return

    Dim fileName As String = ""
    If Not ControlExtensions.GetSettingsFilePath(dgv, dgv.DataSource.Name, fileName) Then Return

    ' The file is overwritten each time.
    Dim sr As New System.IO.StreamWriter(fileName)

    'write settings to the file...
    sr.WriteLine("<<Begin DataGridView Settings")
    sr.WriteLine("SettingsVersion = 1.1")
    sr.WriteLine("Name = " & dgv.Name)
    sr.WriteLine("ColumnHeadersDefaultCellStyle.Font = " & TextStyle.GetFontDescription(dgv.ColumnHeadersDefaultCellStyle.Font))
    sr.WriteLine("DefaultCellStyle.Font = " & TextStyle.GetFontDescription(dgv.DefaultCellStyle.Font))
    sr.WriteLine("ClipboardCopyMode = " & dgv.ClipboardCopyMode.ToString)
    sr.WriteLine("CopyUnitsMode = " & dgv.CopyUnitsMode.ToString)
    sr.WriteLine("CopyVectorsSeparated = " & dgv.CopyVectorsSeparated.ToString)
    sr.WriteLine()

    'capture column info-
    If dgv.ColumnCount = 0 Then
      sr.Close()
      Exit Sub
    End If
    sr.WriteLine("<<Begin Column Settings")
    ' The padding is cosmetic, since ReadSettings trims every field.
    sr.WriteLine("Name".PadRight(60) & " | " &
                 "Visible".PadRight(16) & " | " &
                 "DefaultCellStyle.Format".PadRight(32) & " | " &
                 "DisplayUnits".PadRight(16))

    Dim column As DataGridViewColumn
    For Each column In dgv.Columns
      sr.Write(column.Name.PadRight(60) & " | ")
      sr.Write(column.Visible.ToString.PadRight(16) & " | ")
      sr.Write(column.DefaultCellStyle.Format.ToString.PadRight(32) & " | ")

      If GetType(NumericTextBoxColumn).IsAssignableFrom(column.GetType) Then
        Dim ntbColumn As NumericTextBoxColumn = CType(column, NumericTextBoxColumn)
        ' Non-numeric columns and columns without units get an empty DisplayUnits field, so
        ' every row has the same field count.
        If ntbColumn.DisplayUnits Is Nothing Then
          sr.Write("".PadRight(16))
        Else
          sr.Write(ntbColumn.DisplayUnits.ToString.PadRight(16))
        End If
      Else
        sr.Write("".PadRight(16))
      End If

      'new line-
      sr.Write(vbLf)
    Next column

    sr.WriteLine(">>End Column Settings")

    sr.WriteLine(">>End DataGridView Settings")
    sr.Close()
  End Sub ' WriteSettings

#End Region ' Class UI Methods

#End Region ' DataGridViewOptionsForm

  ' ---------------------------------------------------------------------------------------------------

#Region "   Utilities "

  Public Shared Sub SelectRows(dgv As DataGridView, rowIndices As IEnumerable(Of Int32))
    ' Rows are added to the existing selection; nothing is cleared first.
    dgv.lSuppressSelectionChanged = True
    For Each indexRow As Int32 In rowIndices
      dgv.Rows(indexRow).Selected = True
    Next indexRow
    dgv.lSuppressSelectionChanged = False

    'update the selection object and selected objects-
    dgv.OnSelectionChanged(New EventArgs())
  End Sub ' SelectRows

  ''' <summary>
  ''' Set the selection colors of the grid, given that the ForeColor property has changed.
  ''' </summary>
  Private Shared Sub SetColors(dgv As DataGridView)

    'set the selected background color-
    Dim cellForeColor As Color = dgv.DefaultCellStyle.ForeColor
    Dim luminescence As Int32 =
        cellForeColor.GetLuminescence

    Dim indexThreshold As Int32 = 40
    Dim indexPositive, indexNegative As Int32

    ' The two shifts always add up to 2 times indexThreshold, which is 80. They are chosen so
    ' that luminescence - indexPositive stays at 0 or above and luminescence + indexNegative
    ' stays at 100 or below. Examples: 20 gives 20 and 60; 50 gives 40 and 40; 75 gives 55 and
    ' 25.
    If luminescence < indexThreshold Then
      indexPositive = luminescence
      indexNegative = (2 * indexThreshold) - luminescence
    ElseIf luminescence + indexThreshold > 100 Then
      indexPositive = (2 * indexThreshold) - 100 + luminescence
      indexNegative = 100 - luminescence
    Else
      indexPositive = indexThreshold
      indexNegative = indexThreshold
    End If

    'obtain an adjusted backcolor that varies from the foreColor
    'by luminescence value...
    Dim selectionBack As Color =
        cellForeColor.ShiftLuminescence(-indexPositive)

    dgv.DefaultCellStyle.SelectionBackColor = selectionBack
    dgv.ColumnHeadersDefaultCellStyle.SelectionBackColor = selectionBack
    dgv.RowHeadersDefaultCellStyle.SelectionBackColor = selectionBack

    'set the selected fore color-
    Dim selectionFore As Color =
        cellForeColor.ShiftLuminescence(indexNegative)

    dgv.DefaultCellStyle.SelectionForeColor = selectionFore
    dgv.ColumnHeadersDefaultCellStyle.SelectionForeColor = selectionFore
    dgv.RowHeadersDefaultCellStyle.SelectionForeColor = selectionFore

  End Sub ' SetColors

  Private Shared Sub SetupContextMenu(dgv As DataGridView)

    ' Replaces any ContextMenuStrip set earlier. Assigning another one after construction
    ' removes these items.
    dgv.ContextMenuStrip = New ContextMenuStrip

    Dim menuItem As ToolStripMenuItem

    menuItem = New ToolStripMenuItem("Settings")
    menuItem.Image = My.Resources.Icon16_Properties
    AddHandler menuItem.Click, AddressOf dgv.Settings_Click
    dgv.ContextMenuStrip.Items.Add(menuItem)

    menuItem = New ToolStripMenuItem("Resize Columns")
    AddHandler menuItem.Click, AddressOf dgv.ResizeColumns_Click
    dgv.ContextMenuStrip.Items.Add(menuItem)

    menuItem = New ToolStripMenuItem("Hide Columns")
    menuItem.Image = My.Resources.Icon16_LightOff
    AddHandler menuItem.Click, AddressOf dgv.HideColumns_Click
    dgv.ContextMenuStrip.Items.Add(menuItem)

    menuItem = New ToolStripMenuItem("Show All Columns")
    menuItem.Image = My.Resources.Icon16_LightOn
    AddHandler menuItem.Click, AddressOf dgv.ShowColumns_Click
    dgv.ContextMenuStrip.Items.Add(menuItem)

  End Sub ' SetupContextMenu

#End Region ' Utilities

  ' ---------------------------------------------------------------------------------------------------

#Region "       Classes "

  ' ---------------------------------------------------------------------------------------------------

#Region "       Sorted Selection Object "

  ''' <summary>
  ''' Collects the property values of the selection and performs some operations on the
  ''' selection.
  ''' </summary>
  ''' <remarks>
  ''' Selected individual cells are kept as a sorted list of row and column index pairs,
  ''' together with their parent rows.
  ''' </remarks>
  Public Class SortedSelection
    Implements IEnumerable(Of RowColumnPair)

    '--------------------------------------------------------------------------------------------------------
    '   -Properties-
    '--------------------------------------------------------------------------------------------------------

#Region "   -Properties- "

    ''' <summary>
    ''' Gets the number of selected cells.
    ''' </summary>
    Public ReadOnly Property CellCount() As Int32
      Get
        Return lIndexPairs.Count
      End Get
    End Property ' CellCount

    ''' <summary>
    ''' Gets the number of columns spanned by the selection.
    ''' </summary>
    ''' <returns>The number of columns represented in the selection.</returns>
    Public ReadOnly Property ColumnCount() As Int32
      Get
        Return lColumnCount
      End Get
    End Property ' ColumnCount

    ''' <summary>
    ''' Gets the distinct columns of the selected cells.
    ''' </summary>
    Public ReadOnly Property Columns As DataGridViewColumn()
      Get
        Dim column As DataGridViewColumn
        Dim returnValues As New List(Of DataGridViewColumn)
        ' Each column is returned once, in order of its first appearance among the sorted pairs.
        For Each indexPair As RowColumnPair In lIndexPairs
          column = lDataGridView.Columns(indexPair.ColumnIndex)
          If returnValues.Contains(column) Then Continue For
          returnValues.Add(column)
        Next
        Return returnValues.ToArray
      End Get
    End Property ' Columns

    ''' <summary>
    ''' Gets whether the selected cells are contiguous.  Assumes that the cells are adjacent in left
    ''' to right, top to bottom order: (0,0), (0,1), ...
    ''' </summary>
    Public ReadOnly Property Contiguous As Boolean
      Get
        Return lContiguous
      End Get
    End Property ' Contiguous

    ''' <summary>
    ''' Get the associated grid control.
    ''' </summary>
    Public ReadOnly Property DataGridView As DataGridView
      Get
        Return lDataGridView
      End Get
    End Property ' DataGridView

    ''' <summary>
    ''' Gets the selected cell at the given position in the sorted selection.
    ''' </summary>
    Default Public ReadOnly Property Item(index As Int32) As DataGridViewCell
      Get
        ' The index is a position in the sorted selection, not a row or column number.
        Dim indexPair As RowColumnPair = lIndexPairs.Item(index)
        Return DataGridView(indexPair.ColumnIndex, indexPair.RowIndex)
      End Get
    End Property ' Item

    ''' <summary>
    ''' Gets the last cell in the sorted selection.
    ''' </summary>
    Public ReadOnly Property LastCell() As DataGridViewCell
      Get
        If lIndexPairs.Count = 0 Then Return Nothing

        Dim indexPair As RowColumnPair =
            lIndexPairs.Last
        Return lDataGridView(indexPair.ColumnIndex, indexPair.RowIndex)
      End Get
    End Property ' LastCell

    Public Function GetEnumerator() As IEnumerator(Of RowColumnPair) Implements IEnumerable(Of RowColumnPair).GetEnumerator
      Return lIndexPairs.GetEnumerator()
    End Function ' GetEnumerator

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
      Return lIndexPairs.GetEnumerator
    End Function ' GetEnumerator1

    'the collection of cell index pairs of the selection-
    Private lIndexPairs As New List(Of RowColumnPair)

    ''' <summary>
    ''' Gets the last column index in the selection.
    ''' </summary>
    Public ReadOnly Property MaxColumn As Int32
      Get
        Return lMaxColumn
      End Get
    End Property ' MaxColumn

    ''' <summary>
    ''' Gets the last row index in the selection.
    ''' </summary>
    Public ReadOnly Property MaxRow As Int32
      Get
        Return lMaxRow
      End Get
    End Property ' MaxRow

    ''' <summary>
    ''' Gets the first column index in the selection.
    ''' </summary>
    Public ReadOnly Property MinColumn As Int32
      Get
        Return lMinColumn
      End Get
    End Property ' MinColumn

    ''' <summary>
    ''' Gets the first row index in the selection.
    ''' </summary>
    Public ReadOnly Property MinRow As Int32
      Get
        Return lMinRow
      End Get
    End Property ' MinRow

    ''' <summary>
    ''' Gets the number of selected rows.
    ''' </summary>
    Public ReadOnly Property RowCount() As Int32
      Get
        Return lRowIndices.Count
      End Get
    End Property ' RowCount

    ''' <summary>
    ''' Gets the number of rows spanned by the selection.
    ''' </summary>
    ''' <returns>The number of rows spanned by the selection.</returns>
    Public ReadOnly Property RowRange() As Int32
      Get
        Return lRowRange
      End Get
    End Property ' RowRange

    ''' <summary>
    ''' Get row indices as an unmodifiable list.
    ''' </summary>
    Public ReadOnly Property RowIndices() As ReadOnlyList(Of Int32)
      Get
        Return lRowIndices.ReadOnlyList
      End Get
    End Property ' RowIndices

#End Region ' Properties

    '--------------------------------------------------------------------------------------------------------
    '   -Constructor-
    '--------------------------------------------------------------------------------------------------------

#Region "   -Constructor- "

    Public Sub New(dgv As DataGridView)
      lDataGridView = dgv
    End Sub ' New

#End Region ' Constructor

    '--------------------------------------------------------------------------------------------------------
    '   -Private Members-
    '--------------------------------------------------------------------------------------------------------

#Region "   -Private Members- "

    ''' <summary>
    ''' Reset all output variables.
    ''' </summary>
    Private Sub Reset()
      lIndexPairs.Clear()
      lRowIndices.Clear()

      lContiguous = False
      lRowRange = 0
      lColumnCount = 0
    End Sub ' Reset

    ' -----------------------------------------------------------------
    ''' <summary>
    ''' Generate a string that summarizes the output content.
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim returnValue As String = "Selection Description" & ControlChars.Lf & ControlChars.Lf

      returnValue &= "Selection Count: " & lIndexPairs.Count.ToString & ControlChars.Lf
      returnValue &= "Row Range: " & lRowRange.ToString & ControlChars.Lf
      returnValue &= "Column Range: " & lColumnCount.ToString & ControlChars.Lf
      returnValue &= "Contiguous: " & lContiguous.ToString & ControlChars.Lf & ControlChars.Lf

      returnValue &= "Rows:" & ControlChars.Lf
      For Each row As Int32 In RowIndices
        returnValue &= row.ToString & ControlChars.Lf
      Next

      returnValue &= ControlChars.Lf & "Cells:" & ControlChars.Lf
      For Each pair As RowColumnPair In lIndexPairs
        returnValue &= "(" & pair.RowIndex.ToString & ", " & pair.ColumnIndex.ToString & ")" &
                       ControlChars.Lf
      Next

      Return returnValue
    End Function ' ToString

    ' -----------------------------------------------------------------
    ''' <summary>
    ''' Get information about the selection in a sorted and ordered list collection.
    ''' </summary>
    Public Sub Update()
      'clean up all data.  we'll load in the new selection properties-
      Reset()

      Dim selectedCells As DataGridViewSelectedCellCollection = lDataGridView.SelectedCells
      If selectedCells.Count = 0 Then Return

      Dim column As DataGridViewColumn
      Dim firstIndex As RowColumnPair
      Dim lastIndex As RowColumnPair
      Dim noSelection As Boolean = True

      'build selection elements and map locations-
      For Each cell As DataGridViewCell In selectedCells

        'add the current location to the mapping list-
        lIndexPairs.Add(New RowColumnPair(cell.RowIndex, cell.ColumnIndex))

        'get the cell's column-
        column = lDataGridView.Columns(cell.ColumnIndex)

        'initialize all array dimensions with first index found-
        If noSelection Then
          lMaxColumn = cell.ColumnIndex
          lMinColumn = cell.ColumnIndex
          lMaxRow = cell.RowIndex
          lMinRow = cell.RowIndex
          noSelection = False
        Else
          'get maxima and minima-
          lMaxColumn = Math.Max(cell.ColumnIndex, lMaxColumn)
          lMinColumn = Math.Min(cell.ColumnIndex, lMinColumn)
          lMaxRow = Math.Max(cell.RowIndex, lMaxRow)
          lMinRow = Math.Min(cell.RowIndex, lMinRow)
        End If
      Next cell

      ' RowIndices holds only rows selected as whole rows. Rows with just some of their cells
      ' selected are not listed.
      For Each row As DataGridViewRow In lDataGridView.SelectedRows
        lRowIndices.Add(row.Index)
      Next row

      'sort indexPairs and rowIndices-
      lIndexPairs.Sort()
      lRowIndices.Sort()

      'get the bounds of the row and column locations, choose points on the diagonal to
      'compare to the presumed array length-
      lastIndex = lIndexPairs.Last
      firstIndex = lIndexPairs.Item(0)
      ' The ranges come from the first and last pairs after sorting, not from the min and max
      ' fields.
      lRowRange = lastIndex.RowIndex - firstIndex.RowIndex + 1
      lColumnCount = lastIndex.ColumnIndex - firstIndex.ColumnIndex + 1

      ' A selection counts as contiguous only when it fills the whole rectangle between its
      ' first and last sorted cells. Example: cells (0,0), (0,1), (2,0) and (2,1) give RowRange
      ' 3 and ColumnCount 2, so 6 cells are expected but only 4 are present, and Contiguous is
      ' False.
      lContiguous = (lIndexPairs.Count = lRowRange * lColumnCount)

    End Sub ' Update

#End Region ' Private Members

    '--------------------------------------------------------------------------------------------------------
    '   Class Variable Declarations-
    '--------------------------------------------------------------------------------------------------------

#Region "   -Class Variable Declarations- "

    'total number of columns in this selection object-
    Private lColumnCount As Int32
    'true for equal row-size arrays with no empty cells-
    Private lContiguous As Boolean
    'DataGridView associated with this object-
    Private lDataGridView As DataGridView

    'the first and last rows and columns of the selected cells:
    Private lMaxColumn As Int32
    Private lMaxRow As Int32
    Private lMinColumn As Int32
    Private lMinRow As Int32

    'number of rows spanned by the selection, presumes each row has the same number of columns
    Private lRowRange As Int32

    ' -----------------------------------------------------------------
    'indices of the selected rows-
    Private lRowIndices As New List(Of Int32)

#End Region ' Class Variable Declarations

  End Class ' SortedSelection

#End Region ' Sorted Selection Object

  ' ---------------------------------------------------------------------------------------------------

#Region "       Clipboard Data Object "

  ''' <summary>
  ''' Parses the text on the system clipboard into a table of cell strings.
  ''' </summary>
  Public Class ClipboardData
    '--------------------------------------------------------------------------------------------------------
    '   Class Variable Declarations-
    '--------------------------------------------------------------------------------------------------------

#Region "   -Class Variable Declarations- "

    'total number of columns in the clipboard data-
    Private lColumnRange As Int32
    'true for equal row-size arrays with no empty cells-
    Private lContiguous As Boolean

    'the data arranged in clipboard order delimited by newlines and tabs-
    Private lDataArray(,) As String

    'DataGridView associated with this object-
    Private lDataGridView As DataGridView

    'number of rows in the clipboard data, presumes each row has the same
    'number of columns
    Private lRowRange As Int32

#End Region ' Class Variable Declarations

    '--------------------------------------------------------------------------------------------------------
    '   -Properties-
    '--------------------------------------------------------------------------------------------------------

#Region "   -Properties- "

    ''' <summary>
    ''' Gets the number of columns in the clipboard data.
    ''' </summary>
    ''' <returns>The number of columns represented in the clipboard data.</returns>
    Public ReadOnly Property ColumnRange() As Int32
      Get
        Return lColumnRange
      End Get
    End Property ' ColumnRange

    ''' <summary>
    ''' Gets whether the clipboard data is contiguous.
    ''' </summary>
    Public ReadOnly Property Contiguous As Boolean
      Get
        Return lContiguous
      End Get
    End Property ' Contiguous

    ''' <summary>
    ''' Gets the clipboard data as a table of strings, by row and column.
    ''' </summary>
    Public ReadOnly Property DataArray As String(,)
      Get
        Return lDataArray
      End Get
    End Property ' DataArray

    ''' <summary>
    ''' Get the associated grid control.
    ''' </summary>
    Public ReadOnly Property DataGridView As DataGridView
      Get
        Return lDataGridView
      End Get
    End Property ' DataGridView

    ''' <summary>
    ''' Gets the clipboard string at the given row and column.
    ''' </summary>
    Default Public ReadOnly Property Item(rowIndex As Int32, columnIndex As Int32) As String
      Get
        Return lDataArray(rowIndex, columnIndex)
      End Get
    End Property ' Item

    ''' <summary>
    ''' Gets the number of rows in the clipboard data.
    ''' </summary>
    ''' <returns>The number of rows in the clipboard data.</returns>
    Public ReadOnly Property RowRange() As Int32
      Get
        Return lRowRange
      End Get
    End Property ' RowRange

#End Region ' Properties

    '--------------------------------------------------------------------------------------------------------
    '   -Constructor-
    '--------------------------------------------------------------------------------------------------------

#Region "   -Constructor- "

    Public Sub New(dgv As DataGridView)
      lDataGridView = dgv
    End Sub ' New

#End Region ' Constructor

    '--------------------------------------------------------------------------------------------------------
    '   -Private Members-
    '--------------------------------------------------------------------------------------------------------

#Region "   -Private Members- "

    ''' <summary>
    ''' Reset all output variables.
    ''' </summary>
    Private Sub Reset()
      lDataArray = Nothing
      lRowRange = 0
      lColumnRange = 0
      lContiguous = True
    End Sub ' Reset

    ''' <summary>
    ''' Generate a string that summarizes the output content.
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim returnValue As String = "Clipboard Data" & ControlChars.Lf & ControlChars.Lf

      returnValue &= "Row Range: " & lRowRange.ToString & ControlChars.Lf
      returnValue &= "Column Range: " & lColumnRange.ToString & ControlChars.Lf

      Return returnValue
    End Function ' ToString

    ''' <summary>
    ''' Read the clipboard text into the data array.
    ''' </summary>
    Public Sub Update()
      'clean up all data if this object is already instanced.  we'll load in the new
      'clipboard properties-
      Reset()

      'retrieve the system clipboard data.  if there is none, or Mono's X11 clipboard cannot read
      'what another program put there, bail-
      Dim clipboardObject As DataObject
      Try
        clipboardObject = CType(My.Computer.Clipboard.GetDataObject, DataObject)
      Catch ex As Runtime.Serialization.SerializationException
        Exit Sub
      End Try
      If clipboardObject Is Nothing Then Exit Sub

      'get the clipboard data string-
      Dim clipboardString As String =
          clipboardObject.GetText(System.Windows.Forms.TextDataFormat.Text)

      'get and validate the clipboard data.  if nothing, bail-
      Dim cbRows() As String = clipboardString.Split(ControlChars.Lf)
      If cbRows.Length = 0 Then Exit Sub

      Dim indexColumns() As String
      Dim indexRow, indexColumn As Int32

      lContiguous = True

      ' Text that ends with a line break yields a final row holding one empty field, and
      ' RowRange counts that row. Its empty entries are skipped when pasting.
      For indexRow = 0 To cbRows.Length - 1
        'tokenize the clipboard string assuming that the delimiter between
        'array elements is a tab-
        indexColumns = cbRows(indexRow).Split(ControlChars.Tab)

        'bail if first element is an Empty (i.e. has no delimiter)-
        If cbRows.Length = 1 _
           AndAlso indexColumns.Length = 1 _
           AndAlso indexColumns(0) = Nothing Then
          ' Empty clipboard text splits into one row with one empty field. Exiting here leaves
          ' DataArray as Nothing, which PasteFromClipboard reports as an empty clipboard.
          Exit Sub
        End If

        'first time out, set the data array dimensions-
        If indexRow = 0 Then
          ' The array width starts from the first row and widens for any longer row. Rows with
          ' fewer fields leave Nothing entries, which PasteToCell skips because Nothing equals ""
          ' in Visual Basic string comparison.
          ReDim lDataArray(0 To cbRows.Length - 1, 0 To indexColumns.Length - 1)
        ElseIf indexColumns.Length > lDataArray.GetLength(1) Then
          ReDim Preserve lDataArray(0 To cbRows.Length - 1, 0 To indexColumns.Length - 1)
        End If

        'set the array values-
        For indexColumn = 0 To indexColumns.Length - 1
          ' Rows were split on line feeds only, so text copied with carriage return and line
          ' feed leaves a carriage return at the end of each row's last field. This Trim removes
          ' it.
          lDataArray(indexRow, indexColumn) = indexColumns(indexColumn).Trim
        Next indexColumn
      Next indexRow

      'get the bounds of the data-
      lRowRange = lDataArray.GetUpperBound(0) + 1
      lColumnRange = lDataArray.GetUpperBound(1) + 1
    End Sub ' Update

#End Region ' Private Methods

  End Class ' ClipboardData

#End Region ' Clipboard Data Object

  ' ---------------------------------------------------------------------------------------------------

#End Region ' Classes   
  ' ---------------------------------------------------------------------------------------------------

#Region "   SyncCellsEventArgs Class "

  ''' <summary>
  ''' EventArgs object for the SyncCells event.
  ''' </summary>
  Public Class SyncCellsEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Index that began the event call.
    ''' <remarks>If -1, then we should update all cells against the data source.</remarks>
    ''' </summary>
    Private lSyncIndex As Int32

    Public ReadOnly Property SyncIndex As Int32
      Get
        Return lSyncIndex
      End Get
    End Property ' SyncIndex

    ''' <summary>
    ''' Initialize the event with the given sync index. 
    ''' </summary>
    ''' <param name="syncIndex">The first index in a possible series of sequential indices
    ''' in the data source that the cells should sync to.</param>
    Public Sub New(syncIndex As Int32)
      lSyncIndex = syncIndex
    End Sub ' New

  End Class ' SyncCellsEventArgs

#End Region ' SyncCellsEventArgs Class

  ' ---------------------------------------------------------------------------------------------------

#Region "   Copy Units Mode and SyncCells Delegate "

  ''' <summary>
  ''' Where units are written when cells are copied to the clipboard.
  ''' </summary>
  Public Enum CopyUnitsModeEnum As Integer
    ''' <summary>
    ''' Values are copied without conversion, and no units row is written.
    ''' </summary>
    None = 0
    ''' <summary>
    ''' Units go in a second header row, which is written only when header text is copied.
    ''' </summary>
    Header = 1
    ''' <summary>
    ''' Values are converted to DisplayUnits and formatted with them.
    ''' </summary>
    InCell = 2
  End Enum ' CopyUnitsModeEnum

  Public Delegate Sub SyncCellsEventHandler(sender As Object, e As SyncCellsEventArgs)

#End Region ' Copy Units Mode and SyncCells Delegate

End Class ' DataGridView
