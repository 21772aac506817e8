' Shows a CadPanel's layouts in a listbox bound to its layout dictionary, and lets the user edit
' the selected layouts through a property editor. Selecting items in the list binds them to the
' property editor. Each edit is bracketed by ItemsChanging and ItemsChanged, which open and close
' the dictionary and the bound layouts and then place one undo mark. Two flags coordinate the
' dictionary's Opened and Closed events with the editor's own edits. Buttons, keys and a context
' menu create, delete, copy, paste, sort and make current layouts, or start command transactions
' with the selected layouts preselected.
Option Explicit On

Imports MainClassLibrary

Partial Public Class LayoutEditor
    Inherits EditorBase
    '=======================================================
#Region "Global"
    ''' <summary>
    ''' Starts True and is False only between ItemsChanging and ItemsChanged, so the dictionary
    ''' opens and closes caused by an editor edit do not toggle the editor's
    ''' SuppressItemChangeEvents.
    ''' </summary>
    Private allowPESuppressItemChangeEvents As Boolean = True
    ''' <summary>
    ''' Source layout for paste, set by the copy button; Ctrl+V does nothing while it is Nothing.
    ''' </summary>
    Private copiedLayout As Layout
    ''' <summary>
    ''' While True, the dictionary Opened/Closed handlers leave the listbox's
    ''' IgnoreDataSourceChanged alone; ItemsChanging sets it, and ItemsChanged and
    ''' ApplyLayout_TransactionEnded clear it.
    ''' </summary>
    Private ignoreLayoutDictIO As Boolean

#End Region
    '=======================================================
#Region "Start new instance"
    Public Sub New()
        InitializeComponent()
    End Sub

#End Region
    '=======================================================
#Region "Initialization"

    Friend Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
        InitializeComponent()
        lbLayouts.DrawMode = DrawMode.Normal
        lblActiveLayout.Text = "Current layout: " & Me.cadPanel.CurrentLayout.Name

        ' The same list is reused: it is cleared after the top-level controls are added, so the
        ' second batch becomes the Printing group.
        Dim controls As New List(Of PropertyEditor.Control)
        controls.Add(New NameTextBox(propertyEditor, "Name", "Name", "Enter name."), False)
        controls.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Annotation Scale", "AnnotationScale", "Enter annotation scale.", , , , , "auto"), False)
        controls.Add(New PropertyEditor.Button(propertyEditor, "Copy Entities", AddressOf bCopyEntitiesToLayout, "Copy entities to selected layout(s)."), False)
        controls.Add(New PropertyEditor.Button(propertyEditor, "Override Layers", AddressOf bOverrideLayers_Click, "Click to override layers."), False)
        propertyEditor.AddControlRange(controls)
        controls.Clear()

        controls.Add(New PropertyEditor.NumericTextBox(propertyEditor, "First Page Number", "FirstPageNumber", "Enter first page number.", , , , , "auto"), False)
        controls.Add(New PropertyEditor.CheckBox(propertyEditor, "Landscape", "Landscape", ""), False)
        controls.Add(New PropertyEditor.CheckBox(propertyEditor, "Use Alternate Colors", "UseAlternateColors"), False)
        controls.Add(New PropertyEditor.CheckBox(propertyEditor, "Show Print Area", "ShowPrintArea"), False)
        propertyEditor.AddGroup("Printing", controls)

        propertyEditor.AddDataViewButton()

        ' set up a context menu for the listbox
        Dim menuItem As ToolStripMenuItem

        ' Menu text and tag arrays are parallel; the tag is what lbLayouts_MenuItemClicked
        ' switches on, so both arrays must stay in step.
        Dim contextMenu As ContextMenuStrip = New ContextMenuStrip
        Dim mnuNames() = New String() {"Sort by name"}
        Dim mnuTags() = New String() {"SortName"}
        lbLayouts.ContextMenuStrip = contextMenu
        For i As Integer = 0 To mnuNames.Length - 1
            menuItem = New ToolStripMenuItem(mnuNames(i))
            menuItem.Tag = mnuTags(i)
            Select Case CStr(menuItem.Tag)
                Case "SortName"
                    menuItem.Image = My.Resources.Icon16_SortAscending
            End Select
            AddHandler menuItem.Click, AddressOf lbLayouts_MenuItemClicked
            contextMenu.Items.Add(menuItem)
        Next i
    End Sub

    ''' <summary>
    ''' Binds the list and subscribes to panel, dictionary and editor events when the control gets a
    ''' parent, and undoes all of it when the parent is removed, so a detached editor stops reacting
    ''' to the panel.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        If Me.Parent Is Nothing AndAlso Me.CadPanel IsNot Nothing Then
            lbLayouts.DataSource = Nothing
            RemoveHandler cadPanel.DocumentSettingChanged, AddressOf CadPanel_DocumentSettingChanged
            RemoveHandler cadPanel.LayoutDictionary.Closed, AddressOf CadPanel_LayoutDictionaryClosed
            RemoveHandler cadPanel.LayoutDictionary.Opened, AddressOf CadPanel_LayoutDictionaryOpened
            RemoveHandler propertyEditor.ItemsChanged, AddressOf propertyEditor_ItemsChanged
            RemoveHandler propertyEditor.ItemsChanging, AddressOf propertyEditor_ItemsChanging

        ElseIf Me.CadPanel IsNot Nothing Then
            lbLayouts.DataSource = Me.cadPanel.LayoutDictionary
            AddHandler cadPanel.DocumentSettingChanged, AddressOf CadPanel_DocumentSettingChanged
            AddHandler cadPanel.LayoutDictionary.Closed, AddressOf CadPanel_LayoutDictionaryClosed
            AddHandler cadPanel.LayoutDictionary.Opened, AddressOf CadPanel_LayoutDictionaryOpened
            AddHandler propertyEditor.ItemsChanged, AddressOf propertyEditor_ItemsChanged
            AddHandler propertyEditor.ItemsChanging, AddressOf propertyEditor_ItemsChanging
            ' The current layout may have changed while the editor was detached, so the label is
            ' rebuilt on reattach.
            lblActiveLayout.Text = "Current layout: " & Me.cadPanel.CurrentLayout.Name
        End If
        MyBase.OnParentChanged(e)
    End Sub

#End Region
    '=======================================================
#Region "Events"

    ''' <summary>
    ''' Restores the state that a layout transaction leaves disabled: the control is re-enabled and
    ''' dictionary open/close handling resumes.
    ''' </summary>
    Protected Overridable Sub ApplyLayout_TransactionEnded(ByVal e As TransactionArgs)
        Me.Enabled = True
        ignoreLayoutDictIO = False
    End Sub

    ''' <summary>
    ''' Ends an editor edit: the bound layouts are closed, then the dictionary, which is the reverse
    ''' of ItemsChanging's order; the flags are reset; and the count goes in the status, e.g. 3
    ''' bound items gives "(3) layouts modified.".
    ''' </summary>
    Private Sub propertyEditor_ItemsChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        For Each layout As Layout In DirectCast(propertyEditor.BoundItems, IList(Of Object))
            layout.Close()
        Next
        ' This Close runs while both flags still hold their edit values, so the Closed handler
        ' changes neither SuppressItemChangeEvents nor the listbox flag; the flags are reset
        ' afterwards by hand.
        cadPanel.LayoutDictionary.Close()
        allowPESuppressItemChangeEvents = True
        ignoreLayoutDictIO = False
        lbLayouts.IgnoreDataSourceChanged = False
        If (propertyEditor.BoundItemCount = 1) Then
            cadPanel.StatusMessage = "(1) layout modified."
        Else
            cadPanel.StatusMessage = "(" & propertyEditor.BoundItemCount.ToString & ") layouts modified."
        End If
        ' One undo mark covers the whole edit, however many layouts were bound.
        cadPanel.UndoStack.PlaceUndoMark("layout editor")
    End Sub

    ''' <summary>
    ''' Starts an editor edit. The allow flag is cleared before the dictionary is opened so that the
    ''' Opened handler does not suppress the editor's events mid-edit. ignoreLayoutDictIO is set
    ''' only after Open, so an Opened event raised during Open still sets the listbox's
    ''' IgnoreDataSourceChanged.
    ''' </summary>
    Private Sub propertyEditor_ItemsChanging(ByVal sender As Object, ByVal e As System.EventArgs)
        allowPESuppressItemChangeEvents = False
        cadPanel.LayoutDictionary.Open()
        ignoreLayoutDictIO = True
        For Each layout As Layout In DirectCast(propertyEditor.BoundItems, IList(Of Object))
            layout.Open()
        Next
    End Sub

    ''' <summary>
    ''' When other code opens the dictionary, the editor's item-change events are suppressed and the
    ''' listbox ignores data source changes until the matching close.
    ''' </summary>
    Private Sub CadPanel_LayoutDictionaryOpened(ByVal sender As Object, ByVal e As System.EventArgs)
        If allowPESuppressItemChangeEvents Then propertyEditor.SuppressItemChangeEvents = True
        If ignoreLayoutDictIO Then Exit Sub
        lbLayouts.IgnoreDataSourceChanged = True
    End Sub

    ''' <summary>
    ''' Mirrors the Opened handler, lifting the suppression once the dictionary is closed.
    ''' </summary>
    Private Sub CadPanel_LayoutDictionaryClosed(ByVal sender As Object, ByVal e As System.EventArgs)
        If allowPESuppressItemChangeEvents Then propertyEditor.SuppressItemChangeEvents = False
        If ignoreLayoutDictIO Then Exit Sub
        If lbLayouts.IgnoreDataSourceChanged Then lbLayouts.IgnoreDataSourceChanged = False
    End Sub

    ''' <summary>
    ''' Only a change of the CurrentLayout setting matters here; the list is redrawn and the label
    ''' updated.
    ''' </summary>
    Private Sub CadPanel_DocumentSettingChanged(ByVal sender As Object, ByVal e As MainClassLibrary.ObjectChangedEventArgs)
        If e.changedPropertyName = "CurrentLayout" Then
            lbLayouts.Refresh()
            lblActiveLayout.Text = "Current layout: " & Me.cadPanel.CurrentLayout.Name
        End If
    End Sub

#End Region
    '=======================================================
#Region "Button Click Events"

    ''' <summary>
    ''' Needs both selected entities and at least one selected layout, and reports the first one
    ''' that is missing.
    ''' </summary>
    Private Sub bCopyEntitiesToLayout(ByVal sender As Object, ByVal e As PropertyEditor.ButtonClickArgs)
        If cadPanel.SelectedEntityCount = 0 Then
            StatusStrip.PostMessage("No entities selected.", 2)
            Exit Sub
        ElseIf lbLayouts.SelectedItem Is Nothing Then
            StatusStrip.PostMessage("No layouts selected.", 2)
            Exit Sub
        End If
        Dim tfm As tCopyToLayout = cadPanel.GetCommandTransactor("CopyToLayout")
        ' VB array bounds are upper indices, so Count - 1 gives exactly Count slots for CopyTo.
        Dim selectedLayouts(lbLayouts.SelectedItems.Count - 1) As Layout
        lbLayouts.SelectedItems.CopyTo(selectedLayouts, 0)
        tfm.preSelectedLayouts = selectedLayouts
        cadPanel.BeginTransaction(tfm)
    End Sub

    Private Sub bNewLayout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
    bNewLayout.Click
        Dim newLayoutName As String

        Dim statusMessage As String = ""
        ' The new layout is based on the selected layout, or on the current layout if nothing is
        ' selected.
        Dim selectedLayout As Layout
        Dim newLayout As Layout
        If lbLayouts.SelectedItem Is Nothing Then
            selectedLayout = Me.cadPanel.CurrentLayout
        Else
            selectedLayout = CType(lbLayouts.SelectedItem, Layout)
        End If
        newLayoutName = selectedLayout.name
        If newLayoutName Like "* (#)" Then
            newLayoutName = newLayoutName.Substring(0, newLayoutName.Length - 4)
        ElseIf newLayoutName Like "* (##)" Then
            newLayoutName = newLayoutName.Substring(0, newLayoutName.Length - 5)
        End If
        ' The new item is opened only while MatchTo copies settings into it, then added inside a
        ' dictionary Open/Close pair, the same bracket every edit in this editor uses.
        newLayout = CType(cadPanel.LayoutDictionary.GetNewItem, Layout)
        newLayout.Open()
        newLayout.MatchTo(selectedLayout)
        newLayout.Close()
        cadPanel.LayoutDictionary.Open()
        cadPanel.LayoutDictionary.Add(newLayout)
        cadPanel.LayoutDictionary.Close()
        cadPanel.UndoStack.PlaceUndoMark("new layout")
        cadPanel.CurrentLayout = newLayout
        ' The list is bound only while the control has a parent, so the new layout is selected and
        ' the Name field focused only then.
        If Me.Parent IsNot Nothing Then
            lbLayouts.ClearSelected()
            lbLayouts.SelectedItem = newLayout
            propertyEditor.FocusOnControl("Name", False)
        End If
    End Sub

    Private Sub bDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
    bDelete.Click
        If lbLayouts.SelectedIndices.Count = 0 Then
            StatusStrip.PostMessage("No layouts selected.", 2)
            Exit Sub
        End If
        ' The selection is copied first, since removing items from the bound dictionary changes
        ' SelectedItems.
        Dim delObjects As New ArrayList

        delObjects.AddRange(lbLayouts.SelectedItems)

        ' The current layout is moved to the default before removal, so CurrentLayout never refers
        ' to a deleted layout.
        If delObjects.Contains(Me.cadPanel.CurrentLayout) Then
            Me.cadPanel.CurrentLayout = Me.cadPanel.DefaultLayout
        End If

        Me.cadPanel.LayoutDictionary.Open()
        Me.cadPanel.LayoutDictionary.RemoveRange(delObjects)
        Me.cadPanel.LayoutDictionary.Close()

        Me.cadPanel.UndoStack.PlaceUndoMark("delete layout")
        ' If RemoveRange left a validation message, it is shown instead of the count; otherwise 2
        ' deleted items give "(2) items(s) removed.".
        If Me.cadPanel.LayoutDictionary.ValidationMessage = "" Then
            StatusStrip.PostMessage("(" & delObjects.Count.ToString & ") items(s) removed.", 3)
        Else
            StatusStrip.PostMessage(Me.cadPanel.LayoutDictionary.ValidationMessage, 2)
        End If
    End Sub

    ''' <summary>
    ''' Remembers the first selected layout as the paste source and enables pasting.
    ''' </summary>
    Private Sub bCopyProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
    bCopyProperties.Click
        If lbLayouts.SelectedItem Is Nothing Then
            StatusStrip.PostMessage("Nothing selected.", 2)
        Else
            copiedLayout = CType(lbLayouts.SelectedItem, Layout)
            bPasteProperties.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Collects every selected layout and starts the override-layers transaction with them
    ''' preselected.
    ''' </summary>
    Private Sub bOverrideLayers_Click(ByVal sender As Object, ByVal e As PropertyEditor.ButtonClickArgs)
        If lbLayouts.SelectedItem Is Nothing Then
            StatusStrip.PostMessage("Nothing selected.", 2)
        Else
            Dim selectedLayouts As New List(Of Layout)
            For Each layout As Layout In lbLayouts.SelectedItems
                selectedLayouts.Add(layout, False)
            Next
            Dim tsch As tOverrideLayoutLayers = cadPanel.GetCommandTransactor("OverrideLayoutLayers")
            tsch.preSelectedLayouts = selectedLayouts.ToArray
            cadPanel.BeginTransaction(tsch)
        End If
    End Sub

    Private Sub bPasteProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
    bPasteProperties.Click
        If lbLayouts.SelectedItem Is Nothing Then
            StatusStrip.PostMessage("Nothing selected.", 2)
        Else
            ' Every selected layout is matched to the copied one inside a single dictionary
            ' Open/Close, so the paste takes a single undo mark.
            cadPanel.LayoutDictionary.Open()
            For Each layout As Layout In lbLayouts.SelectedItems
                layout.Open()
                layout.MatchTo(copiedLayout)
                layout.Close()
            Next
            cadPanel.LayoutDictionary.Close()
            cadPanel.UndoStack.PlaceUndoMark("layout editor")
        End If
    End Sub

    ''' <summary>
    ''' With a multi-selection, SelectedItem gives the first selected layout.
    ''' </summary>
    Private Sub bSetCurrent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
    bSetCurrent.Click
        Dim layout As Layout = CType(lbLayouts.SelectedItem, Layout)
        If layout Is Nothing Then
            StatusStrip.PostMessage("No layout selected.", 2)
        Else
            cadPanel.CurrentLayout = layout
        End If
    End Sub

#End Region
    '=======================================================
#Region "Listbox Events"

    ''' <summary>
    ''' The property editor always shows exactly the listbox selection; a multi-selection edits all
    ''' of it at once.
    ''' </summary>
    Private Sub lbLayouts_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
    lbLayouts.SelectedValueChanged
        propertyEditor.SetBoundItems(lbLayouts.SelectedItems)
    End Sub

    Private Sub lbLayouts_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _
    lbLayouts.MouseDoubleClick
        bSetCurrent_Click(lbLayouts, New EventArgs())
    End Sub

    ''' <summary>
    ''' Delete deletes the selection and Ctrl+C copies; Ctrl+V is ignored until something has been
    ''' copied, because paste needs copiedLayout.
    ''' </summary>
    Private Sub lbLayouts_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _
    lbLayouts.KeyDown
        If e.KeyCode = Keys.Delete Then
            bDelete_Click(lbLayouts, New System.EventArgs)
            e.Handled = True
        ElseIf (System.Windows.Forms.Control.ModifierKeys And Keys.Control) <> 0 Then
            If e.KeyCode = Keys.C Then
                bCopyProperties_Click(bCopyProperties, New System.EventArgs)
            ElseIf e.KeyCode = Keys.V AndAlso copiedLayout IsNot Nothing Then
                bPasteProperties_Click(bPasteProperties, New System.EventArgs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The menu item's tag, set in the constructor, selects the action; sorting happens on the
    ''' dictionary, which the bound list reflects.
    ''' </summary>
    Private Sub lbLayouts_MenuItemClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim mnuItem As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Select Case mnuItem.Tag
            Case "SortName"
                cadPanel.LayoutDictionary.Sort("Name")
        End Select
    End Sub

#End Region
    '=======================================================
End Class
