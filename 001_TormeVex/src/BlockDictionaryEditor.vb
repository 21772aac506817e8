Imports MainClassLibrary
Imports MainClassLibrary.PropertyEditor

''' <summary>
''' BlockDefinitions dictionary editor
''' </summary>
Public Class BlockDictionaryEditor
    Inherits EditorBase

    Public Sub New()
        InitializeComponent()
    End Sub

    Friend Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        TeBo.AddClearTextButton(tbFilter)

        Dim ln As New List(Of PropertyEditor.Control)
        ln.Add(New NameTextBox(propertyEditor, "Name", "Name",
                               "Enter name.", False, Nothing, Nothing, Nothing), False)
        ln.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Annotation Scale", "AnnotationScale",
                                  "Enter annotation scale of block definition.",
                                  False, Nothing, Nothing, Nothing, "auto", Nothing), False)
        ln.Add(New PropertyEditor.Button(propertyEditor, "Make all entities ByBlock", AddressOf bMakeAllByBlock_Click,
                          "Click to put all entities in the selected block(s) on the ByBlock layer.",
                          False, Nothing), False)
        propertyEditor.AddControlRange(ln)

        ' Overrides the designer's OwnerDrawFixed.
        lbBlockDefinitions.DrawMode = Windows.Forms.DrawMode.Normal
        ' Create a new ContextMenuStrip control.
        Dim menuItem As ToolStripMenuItem
        Dim contextMenuStrip As New Windows.Forms.ContextMenuStrip()

        ' menutitles and menuTags are read by the same index and must stay the same length and
        ' order.
        Dim menutitles() As String = {"Sort by name"}
        Dim menuTags() As String = {"SortName"}

        ' Attach the ContextMenuStrip to the listbox
        lbBlockDefinitions.ContextMenuStrip = contextMenuStrip
        ' Loop variable for "For/Next"
        Dim i As Integer
        ' Loop through each menu item title and create the new menu items
        For i = 0 To menutitles.Length - 1
            ' Create Menu items from the titles collection
            menuItem = New ToolStripMenuItem(menutitles(i))
            menuItem.Tag = menuTags(i)
            ' Create menu item icons
            Select Case menuItem.Tag
                Case "SortName"
                    menuItem.Image = My.Resources.Icon16_SortAscending
            End Select
            ' Add a Click event - The Click event handles all menu items click events
            AddHandler menuItem.Click, New EventHandler(AddressOf lbBlockDefinitions_MenuItemClicked)
            ' Add the new menu item to the ContextMenuStrip
            contextMenuStrip.Items.Add(menuItem)
        Next
    End Sub

    Private Sub lbBlockDefinitions_MenuItemClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim menuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        ' Dispatch on Tag, not Text, so titles can be translated without breaking this match.
        Select Case menuItem.Tag ' Use the .Tag property so you can implement multi language
            Case "SortName"
                CadPanel.BlockDictionary.Sort("Name")
        End Select
    End Sub

    Private Sub lbBlockDefinitions_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lbBlockDefinitions.KeyDown
        If e.KeyCode = Windows.Forms.Keys.Delete Then
            ' The Delete key reuses the button handler. Handled stops the key from being processed
            ' further.
            bDelete_Click(lbBlockDefinitions, New EventArgs)
            e.Handled = True
        End If
    End Sub

    ' When the databinding of the owner panel changes, 
    ' bind the entity dictionary of the new owner panel to this listbox.
    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        ' On detach, unbind and drop the handlers so the CadPanel no longer calls into this
        ' editor. Every AddHandler below needs its RemoveHandler here.
        If Me.Parent Is Nothing AndAlso CadPanel IsNot Nothing Then
            lbBlockDefinitions.DataSource = Nothing
            RemoveHandler CadPanel.SelectionChanged, AddressOf CadPanel_SelectionChanged
            RemoveHandler propertyEditor.ItemsChanged, AddressOf propertyEditor_ItemsChanged
            RemoveHandler propertyEditor.ItemsChanging, AddressOf propertyEditor_ItemsChanging
            lbBlockDefinitions.Filter = Nothing
        ElseIf CadPanel IsNot Nothing Then
            ' DataSource is bound before the filter is set. The selection is then synced before
            ' events are hooked.
            lbBlockDefinitions.DataSource = CadPanel.BlockDictionary
            lbBlockDefinitions.Filter = AddressOf FilterBlock
            UpdateForSelectedEntities()
            AddHandler CadPanel.SelectionChanged, AddressOf CadPanel_SelectionChanged
            AddHandler propertyEditor.ItemsChanged, AddressOf propertyEditor_ItemsChanged
            AddHandler propertyEditor.ItemsChanging, AddressOf propertyEditor_ItemsChanging
        End If
        MyBase.OnParentChanged(e)
    End Sub

    Private Function FilterBlock(ByVal obj As Object) As Boolean
        Dim bDef As BlockDefinition = obj
        ' Invert returns the definitions that do not match the filter text.
        If chkbInvert.Checked Then
            Return Not tbFilter.IsMatch(bDef.Name)
        Else
            Return tbFilter.IsMatch(bDef.Name)
        End If
    End Function

    Private Sub tbFilter_CriteriaChanged(sender As Object, e As EventArgs) Handles tbFilter.CriteriaChanged
        ' Re-runs FilterBlock over the whole dictionary.
        lbBlockDefinitions.ResetDisplayList()
    End Sub

    ''' <summary>
    ''' Synchronize list of block definitions with block references in the selection set.
    ''' </summary>
    Private ignoreBlockDefinitionDictIO As Boolean
    Private Sub UpdateForSelectedEntities()
        ' Set while the apply transaction runs, so selection changes it causes do not overwrite
        ' the list selection.
        If ignoreBlockDefinitionDictIO Then Return
        Dim blockRef As eBlockReference
        Dim blockDef As BlockDefinition = Nothing
        lbBlockDefinitions.ClearSelected()
        ' A definition used by several selected references is added once.
        Dim ul As New UniqueList(Of BlockDefinition)
        For Each ent As eEntity In CadPanel.SelectedEntities
            ' IsAssignableFrom also accepts types derived from eBlockReference.
            If GetType(eBlockReference).IsAssignableFrom(ent.GetType) Then
                blockRef = ent
                ul.Add(blockRef.BlockDefinition)
            End If
        Next
        lbBlockDefinitions.SelectedItems.AddRange(ul)
    End Sub

    Private thumbnailer As New BlockThumbnailProvider
    ''' <summary>
    ''' Handles selection changed event of the CadPanel control. Under certain conditions 
    ''' executes a method to update listbox item selection.
    ''' </summary>
    Private Sub CadPanel_SelectionChanged(sender As Object, e As EventArgs)
        If ignoreBlockDefinitionDictIO Then Return
        UpdateForSelectedEntities()
    End Sub

    Private Sub propertyEditor_ItemsChanging(sender As Object, e As EventArgs)
        ' Paired with propertyEditor_ItemsChanged: the dictionary and every bound item are opened
        ' before the edit and closed after it. List refresh stays suppressed in between.
        lbBlockDefinitions.IgnoreDataSourceChanged = True
        CadPanel.BlockDictionary.Open()
        For Each item As BlockDefinition In propertyEditor.BoundItems
            item.Open()
        Next
    End Sub
    Private Sub propertyEditor_ItemsChanged(sender As Object, e As EventArgs)
        ' Always close edited items to ensure data validation takes place
        ' even if property editor failed to register changes.
        For Each item As BlockDefinition In propertyEditor.BoundItems
            ' Items are closed before the dictionary, the reverse of the opening order.
            item.Close()
        Next

        'Without the explicit BlockDictionary.Close statement the blockdefinitions would
        'only be updated after the block editor performs a transaction on the manager.  
        CadPanel.BlockDictionary.Close()
        lbBlockDefinitions.IgnoreDataSourceChanged = False

        ' Singular wording for one item, e.g. "(1) block definition modified." versus "(3) block
        ' definitions modified."
        If propertyEditor.BoundItemCount = 1 Then
            CadPanel.StatusMessage = "(1) block definition modified."
        Else
            CadPanel.StatusMessage = "(" & propertyEditor.BoundItemCount.ToString & ") block definitions modified."
        End If
        ' Placed after all closes so the whole edit is one undo step.
        CadPanel.UndoStack.PlaceUndoMark("block editor")
    End Sub

    ' Clears the BlockDefinition thumbnail if not a single block definition is selected.
    Private Sub RefreshThumbnail()
        ' Dropped first so the previous definition is not kept. Only a single selection gets a
        ' thumbnail.
        thumbnailer.BlockDefinition = Nothing
        If propertyEditor.BoundItemCount = 1 Then
            ' The background matches the CadPanel so the preview looks like the drawing.
            pnlThumbnail.BackColor = CadPanel.BackColor
            thumbnailer.LayoutSize = pnlThumbnail.Size
            thumbnailer.BlockDefinition = lbBlockDefinitions.SelectedItem
            pnlThumbnail.Image = thumbnailer.Thumbnail
        Else
            pnlThumbnail.BackColor = BackColor
            pnlThumbnail.Image = Nothing
        End If
    End Sub

    Private Sub lbBlockDefinitions_SelectedValueChanged(sender As Object, e As EventArgs) Handles lbBlockDefinitions.SelectedValueChanged
        ' Property edits apply to every selected definition at once.
        propertyEditor.SetBoundItems(lbBlockDefinitions.SelectedItems)
        RefreshThumbnail()
    End Sub

    Protected Overridable Sub ApplyBlockDefinition_TransactionEnded(ByVal e As TransactionArgs)
        Me.Enabled = True
        ignoreBlockDefinitionDictIO = False
    End Sub

    Private Sub bApplyBlockDefinition_Click(sender As Object, e As EventArgs) Handles bAssignBlockDefinition.Click
        If lbBlockDefinitions.SelectedItem Is Nothing Then
            StatusStrip.PostMessage("No block definition selected.", StatusMessageTypeEnum.Exclamation)
            Return
        End If
        Dim t As New tApplyBlockDefinition(CadPanel, lbBlockDefinitions.SelectedItem)
        Me.Enabled = False
        ' Cleared again only in ApplyBlockDefinition_TransactionEnded. Until that callback runs,
        ' the editor stays disabled and does not follow the selection.
        ignoreBlockDefinitionDictIO = True
        CadPanel.BeginTransaction(t, New TransactionArgs(New TransactorCallBack(AddressOf ApplyBlockDefinition_TransactionEnded), Nothing))
    End Sub

    Private Sub bDelete_Click(sender As Object, e As EventArgs) Handles bDelete.Click
        If lbBlockDefinitions.SelectedIndices.Count = 0 Then
            StatusStrip.PostMessage("No block definitions selected.", StatusMessageTypeEnum.Exclamation)
            Return
        End If
        Dim ia As New ArrayList
        ' Copied first because SelectedItems changes as entries leave the bound dictionary.
        ia.AddRange(lbBlockDefinitions.SelectedItems)
        CadPanel.BlockDictionary.Open()
        CadPanel.BlockDictionary.RemoveRange(ia)
        CadPanel.BlockDictionary.Close()
        ' With the block definitions  gone, the block references are now invalid.
        CadPanel.UndoStack.PlaceUndoMark("delete block")
        ' An empty ValidationMessage is taken as success. Any other text is shown as a warning in
        ' place of the count.
        If CadPanel.BlockDictionary.ValidationMessage = "" Then
            StatusStrip.PostMessage("(" & ia.Count.ToString & ") items(s) removed.", StatusMessageTypeEnum.Information)
        Else
            StatusStrip.PostMessage(CadPanel.BlockDictionary.ValidationMessage, StatusMessageTypeEnum.Exclamation)
        End If
    End Sub

    Private Sub bMakeAllByBlock_Click(sender As Object, e As ButtonClickArgs)
        If lbBlockDefinitions.SelectedItems.Count = 0 Then
            StatusStrip.PostMessage("Nothing selected.", StatusMessageTypeEnum.Exclamation)
            Return
        End If
        ' The target layer is found by its name "ByBlock".
        Dim layer As Layer = CadPanel.LayerDictionary("ByBlock")
        ' Opened in nested order: dictionary, then each definition, then each entity. They close
        ' innermost first.
        CadPanel.BlockDictionary.Open()
        ' Suppresses list refreshes while many entities change. It is reset before the dictionary
        ' closes.
        lbBlockDefinitions.IgnoreDataSourceChanged = True

        Dim ent As eEntity
        For Each bDef As BlockDefinition In lbBlockDefinitions.SelectedItems
            bDef.Open()
            For Each ent In bDef
                ent.Open()
                ent.Layer = layer
                ent.Close()
            Next
            bDef.Close()
        Next
        lbBlockDefinitions.IgnoreDataSourceChanged = False
        CadPanel.BlockDictionary.Close()
        ' Entity layers changed, so the thumbnail is redrawn.
        RefreshThumbnail()

        CadPanel.UndoStack.PlaceUndoMark("block editor")
    End Sub

    Private Sub bNewBlockDefinition_Click(sender As Object, e As EventArgs) Handles bNewBlockDefinition.Click
        If lbBlockDefinitions.SelectedItem Is Nothing Then
            StatusStrip.PostMessage("No block definition selected.", StatusMessageTypeEnum.Exclamation)
            Return
        End If
        Dim t As tInsertBlock = CadPanel.GetCommandTransactor("InsertBlock")
        t.PreSelectedDefinition = lbBlockDefinitions.SelectedItem
        CadPanel.BeginTransaction(t)
        ' Cleared once BeginTransaction returns so the transactor does not keep this definition
        ' preselected.
        t.PreSelectedDefinition = Nothing
    End Sub

End Class
