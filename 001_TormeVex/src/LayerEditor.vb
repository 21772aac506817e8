Option Strict On
Option Explicit On
Option Infer Off

Imports MainClassLibrary
Imports MainClassLibrary.PropertyEditor


''' <summary>Provides a GUI for creating, selecting, and modifying layers.</summary>
''' <remarks>This editor actually is part of the <see cref="CadPanel"/> class as it maintains a consistent list of layers and form GUI widgets (e.g. check boxes, text boxes) 
''' specifically associated with the dialog and should not shared to a multiple instantiation.
''' There should only be one per CAD session.</remarks>
Public Class LayerEditor
    Inherits EditorBase

#Region " Class Constructors & Destructors"

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub  ' New()

    Friend Sub New(cp As CadPanel)
        MyBase.New(cp)
        InitializeComponent()

        Dim drawLayerHandler As New LayerDrawItemHandler(cp, False)
        lbLayers.cadPanel = cp
        lbLayers.layerEditor = Me
        lbLayers.drawLayerHandler = drawLayerHandler
        AddHandler lbLayers.DrawItem, AddressOf drawLayerHandler.DrawLayerItem

        Dim controls As New MainClassLibrary.List(Of PropertyEditor.Control)(New PropertyEditor.Control() {})
        controls.Add(New NameTextBox(propertyEditor, "Name", "Name", "Enter name; click the button for the automatic name.", False, AddressOf bAutoName, Nothing, Nothing), False)
        controls.Add(New ColorSetEditor(cp, propertyEditor, "Colors", "ColorSet", "Select line and fill colors.", False, True), False)
        controls.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Width", "Width", "Enter line width.", False, Nothing, Nothing, Nothing, "auto", Nothing), False)
        controls.Add(New PropertyEditor.ComboBoxEnum(propertyEditor, "Dash style", "DashStyle", GetType(Layer.DashStyleEnum), "Select dash style.", False, Nothing, Nothing, Nothing, AddressOf drawLayerHandler.DrawDashStyleItem, 18), False)
        controls.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Dash scale", "DashScale", "Enter dash scale.", False, Nothing, Nothing, Nothing, "auto", Nothing), False)
        controls.Add(New PropertyEditor.ComboBoxEnum(propertyEditor, "Compound type", "CompoundType", GetType(Layer.CompoundLineEnum), "Select compound line type.", False, Nothing, Nothing, Nothing, AddressOf drawLayerHandler.DrawCompoundTypeItem, 18), False)
        controls.Add(New PropertyEditor.CheckBox(propertyEditor, "Off", "IsOff", "Determines whether the layer is hidden."), False)
        controls.Add(New PropertyEditor.CheckBox(propertyEditor, "Frozen", "IsFrozen", "Determines whether the layer is hidden and cannot be selected."), False)
        controls.Add(New PropertyEditor.CheckBox(propertyEditor, "Locked", "IsLocked", "Determines whether entities on the layer can be edited."), False)
        controls.Add(New PropertyEditor.CheckBox(propertyEditor, "No plot", "IsNoPlot", "Determines whether the layer is left out of printing."), False)
        propertyEditor.AddControlRange(controls)

        ' The tag is the property to sort by, or "Isolate" (see lbLayers_MenuItemClicked).
        Dim contextMenu As New ContextMenuStrip
        Dim menuNames() As String = {"Sort by name", "Isolate selected layers"}
        Dim menuTags() As String = {"Name", "Isolate"}
        lbLayers.ContextMenuStrip = contextMenu
        For i As Integer = 0 To menuNames.Length - 1
            Dim mi As New ToolStripMenuItem(menuNames(i))
            mi.Tag = menuTags(i)
            AddHandler mi.Click, AddressOf lbLayers_MenuItemClicked
            contextMenu.Items.Add(mi)
        Next
    End Sub  ' New(cp)

    ''' <summary>
    ''' Panel and editor handlers are attached only while the editor has a parent.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(e As EventArgs)
        If Parent Is Nothing AndAlso CadPanel IsNot Nothing Then
            lbLayers.DataSource = Nothing
            lbLayers.Filter = Nothing
            RemoveHandler CadPanel.BackColorChanged, AddressOf CadPanel_BackColorChanged
            RemoveHandler CadPanel.DocumentSettingChanged, AddressOf CadPanel_DocumentSettingChanged
            RemoveHandler CadPanel.GlobalSettingChanged, AddressOf CadPanel_GlobalSettingChanged
            RemoveHandler CadPanel.LayerDictionary.Closed, AddressOf CadPanel_LayerDictionaryClosed
            RemoveHandler CadPanel.LayerDictionary.Opened, AddressOf CadPanel_LayerDictionaryOpened
            RemoveHandler CadPanel.SelectionChanged, AddressOf CadPanel_SelectionChanged
            RemoveHandler propertyEditor.ItemsChanged, AddressOf propertyEditor_ItemsChanged
            RemoveHandler propertyEditor.ItemsChanging, AddressOf propertyEditor_ItemsChanging
        ElseIf Parent IsNot Nothing Then
            lbLayers.DataSource = CadPanel.LayerDictionary
            lbLayers.Filter = AddressOf FilterLayer
            lblActiveLayer.Text = "Current Layer: " & CadPanel.CurrentLayer.Name
            UpdateForSelectedEntities()
            AddHandler CadPanel.BackColorChanged, AddressOf CadPanel_BackColorChanged
            AddHandler CadPanel.DocumentSettingChanged, AddressOf CadPanel_DocumentSettingChanged
            AddHandler CadPanel.GlobalSettingChanged, AddressOf CadPanel_GlobalSettingChanged
            AddHandler CadPanel.LayerDictionary.Closed, AddressOf CadPanel_LayerDictionaryClosed
            AddHandler CadPanel.LayerDictionary.Opened, AddressOf CadPanel_LayerDictionaryOpened
            AddHandler CadPanel.SelectionChanged, AddressOf CadPanel_SelectionChanged
            AddHandler propertyEditor.ItemsChanged, AddressOf propertyEditor_ItemsChanged
            AddHandler propertyEditor.ItemsChanging, AddressOf propertyEditor_ItemsChanging
        End If
        MyBase.OnParentChanged(e)
    End Sub

#End Region

#Region " Class Data "

    '================================================================================
    '   Class Data
    '================================================================================

    ''' <summary>For causing <see cref="Container.SuppressItemChangeEvents"/> to be set to true when the layer dictionary is opened and false when closed.</summary>
    Private allowPESuppressItemChangeEvents As Boolean

    ''' <summary>Stores the property values when copying properties of one layer to another layer.</summary>
    ''' <remarks>
    ''' <para>When this value is set to Nothing the <see cref="bPasteProperties"/> button is disabled, otherwise it is enabled.</para>
    ''' </remarks>
    Private copiedLayer As Layer

    Private filteredLayers As New BindingList(Of Layer)

    ''' <summary>To prevent modifications to the <see cref="lbLayers.DataSource"/> property by this class during key layer dictionary IO events.</summary>
    Private ignoreLayerDictIO As Boolean


    Private ignoreLayerDictEvents As Boolean


#End Region

#Region " Properties "

    '================================================================================
    '   Properties
    '================================================================================

#End Region

#Region " Methods "

    '================================================================================
    '   Methods
    '================================================================================

    ''' <summary>When a layer dictionary operation is ended re-enable all layer dictionary events.</summary>
    Protected Overridable Sub ApplyLayer_TransactionEnded(e As TransactionArgs)
        ' This undoes what bApplyLayer_Click set before the transaction began.
        Enabled = True
        ignoreLayerDictIO = False
    End Sub  ' ApplyLayer_TransactionEnded()

    ''' <summary>Assign the selected layer to the selected entities.</summary>
    ''' <remarks>If no layer is selected, then nothing is done.</remarks>
    Private Sub bApplyLayer_Click(sender As Object, e As EventArgs) Handles bAssignLayer.Click

        ' Get the selected layer.
        Dim appliedLayer As Layer = CType(lbLayers.SelectedItem, Layer)
        If appliedLayer Is Nothing Then
            StatusStrip.PostMessage("No layer selected.", StatusMessageTypeEnum.Exclamation)
            Return
        End If

        ' Create a new layer transaction.
        Dim applyTra As New tApplyLayer(CadPanel, appliedLayer)

        ' Ignore layer dictionary changes so that the display and the selection of the current layer do not change.
        ignoreLayerDictIO = True
        ' The editor stays disabled until ApplyLayer_TransactionEnded runs, so no other layer
        ' action can start during the transaction.
        Enabled = False
        ' The callback re-enables the editor and layer-dictionary handling when the transaction
        ' ends.
        CadPanel.BeginTransaction(applyTra, New TransactionArgs(New TransactorCallBack(AddressOf ApplyLayer_TransactionEnded), Nothing))

    End Sub  ' bApplyLayer_Click()

    ''' <summary>When the auto naming button is click, change the name of the selected layer to it's default name.</summary>
    Private Sub bAutoName(sender As Object, e As ButtonClickArgs)
        EditLayers(EditTypeEnum.AutoName)
    End Sub  ' bAutoNameLayer()

    ''' <summary>Change the names of selected layers to all-uppercase or all-lowercase if ctrl-key is pressed.</summary>
    Private Sub bCaps_Click(sender As Object, e As EventArgs) Handles bCaps.Click

        If lbLayers.SelectedIndices.Count = 0 Then
            StatusStrip.PostMessage("No layers selected.", StatusMessageTypeEnum.Exclamation)
            Return
        End If

        ' Copy the Selected Items array to a temporary array.
        Dim selLayNames As New ArrayList
        ' This loops over a copy, not the live selection, because renaming raises dictionary
        ' events that can refresh the list box.
        selLayNames.AddRange(lbLayers.SelectedItems)

        Dim errFlag As Boolean

        ' One Open/Close pair brackets all the renames, so the dictionary reports a single change.
        CadPanel.LayerDictionary.Open()

        ' If the ctrl-key is pressed then convert to all lowercase otherwise to uppercase.
        If (ModifierKeys And Keys.Control) <> 0 Then

            For Each lay1 As Layer In selLayNames

                ' Ensure the layer name is still valid.
                If CadPanel.LayerDictionary.CanRename(lay1) Then
                    lay1.Open()
                    lay1.Name = lay1.Name.ToLower
                    lay1.Close()
                Else
                    errFlag = True
                End If
            Next

        Else

            For Each lay2 As Layer In selLayNames

                ' Ensure the layer name is still valid.
                If CadPanel.LayerDictionary.CanRename(lay2) Then
                    lay2.Open()
                    lay2.Name = lay2.Name.ToUpper
                    lay2.Close()
                Else
                    errFlag = True
                End If

            Next

        End If

        CadPanel.LayerDictionary.Close()
        ' The undo mark is placed even when some renames failed.
        CadPanel.UndoStack.PlaceUndoMark("renamed layers")

        If errFlag Then
            StatusStrip.PostMessage("At least one layer could not be renamed; default layers cannot be renamed.", StatusMessageTypeEnum.Exclamation)
        Else
            StatusStrip.PostMessage("Selected layers renamed.", StatusMessageTypeEnum.Information)
        End If

    End Sub  ' bCaps_Click()

    ''' <summary>Copy the selected layer's properties to the buffer.</summary>
    Private Sub bCopyProperties_Click(sender As Object, e As EventArgs) Handles bCopyProperties.Click

        ' If no layer is selected then exit.
        If lbLayers.SelectedItem Is Nothing Then
            StatusStrip.PostMessage("Nothing selected.", StatusMessageTypeEnum.Exclamation)
            Return
        End If

        ' Copy the selected layer values.
        copiedLayer = CType(lbLayers.SelectedItem, Layer)

        ' Enable the paste button.
        bPasteProperties.Enabled = True

    End Sub  ' bCopyProperties_Click()

    ''' <summary>Deletes the selected layers.</summary>
    Private Sub bDelete_Click(sender As Object, e As EventArgs) Handles bDelete.Click

        If lbLayers.SelectedIndices.Count = 0 Then
            StatusStrip.PostMessage("No layers selected.", StatusMessageTypeEnum.Exclamation)
            Return
        End If

        ' Create an array to hold values to be removed.
        Dim laList As New ArrayList

        ' The selection is copied before RemoveRange, because removing layers changes the list box
        ' items and its selection.
        laList.AddRange(lbLayers.SelectedItems)

        CadPanel.LayerDictionary.Open()
        CadPanel.LayerDictionary.RemoveRange(laList)
        CadPanel.LayerDictionary.Close()

        CadPanel.UndoStack.PlaceUndoMark("delete layers")

        ' A non-empty ValidationMessage means some layers were not removed. In that case the
        ' requested count is not reported.
        If CadPanel.LayerDictionary.ValidationMessage = "" Then
            StatusStrip.PostMessage("(" & laList.Count.ToString & ") items(s) removed.", StatusMessageTypeEnum.Information)
        Else
            StatusStrip.PostMessage(CadPanel.LayerDictionary.ValidationMessage, StatusMessageTypeEnum.Exclamation)
        End If

    End Sub  ' bDelete_Click()

    ''' <summary>All <see cref="eEntity"/> which are linked to a selected layer are moved onto the layer chosen in the merge dialog.</summary>
    Private Sub bMerge_Click(sender As Object, e As EventArgs) Handles bMerge.Click

        ' A merge needs a target plus at least one other layer.
        If lbLayers.SelectedItems.Count < 2 Then
            StatusStrip.PostMessage("Need to select at least two layers.", StatusMessageTypeEnum.Exclamation)
            Return
        End If

        ' Pop up the panel to have the user select the layer to which the selected layers should be consolidated.
        Using lme As New LayerMergeDialog

            ' Copy selected layers to list.
            Dim selectedLayers As New BindingList(Of Layer)
            For Each lay As Layer In lbLayers.SelectedItems
                selectedLayers.Add(lay)
                lme.lbLayers.Items.Add(lay)
            Next

            ' Update the display of the listbox.
            lme.lbLayers.DrawMode = DrawMode.OwnerDrawFixed
            lme.lbLayers.ItemHeight = lbLayers.ItemHeight

            ' Assign the draw layer method to the function which draws the selected items.
            Dim dh As New LayerDrawItemHandler(CadPanel, False)
            ' The handler is removed after the dialog closes, so the dialog's list box keeps no
            ' link to dh.
            AddHandler lme.lbLayers.DrawItem, AddressOf dh.DrawLayerItemCompact

            ' The dialog's selection becomes the merge target after ShowDialog returns.
            lme.lbLayers.DataSource = selectedLayers

            ' Show the dialog box.
            Dim dlgResult As DialogResult = lme.ShowDialog(Me)

            ' Reset the draw layer method.
            RemoveHandler lme.lbLayers.DrawItem, AddressOf dh.DrawLayerItemCompact

            ' Nothing is merged when the dialog is cancelled or closed.
            If dlgResult = DialogResult.Cancel Then Return

            ' Remove the destination layer from the unselected layers list.
            Dim mergeLay As Layer = CType(lme.lbLayers.SelectedItem, Layer)
            ' The target is removed from the list, so it is neither re-layered below nor deleted
            ' with the merged layers.
            selectedLayers.Remove(mergeLay)

            ' Move entities sitting on obsolete layers to the target layer.
            For Each bLay As Layout In CadPanel.LayoutDictionary
                For Each ent As eEntity In bLay.EntityList
                    If selectedLayers.Contains(ent.Layer) Then
                        ' The entity list is opened only when an entity actually changes. Its open
                        ' state then decides whether it needs closing after the scan.
                        If Not bLay.EntityList.IsOpen Then bLay.EntityList.Open()
                        ent.Open()
                        ent.Layer = mergeLay
                        ent.Close()
                    End If
                Next
                If bLay.EntityList.IsOpen Then bLay.EntityList.Close()
            Next

            ' Entities inside block definitions are moved too, so no block entity keeps a merged
            ' layer.
            For Each bd As BlockDefinition In CadPanel.BlockDictionary
                For Each ent As eEntity In bd.entityList
                    If selectedLayers.Contains(ent.Layer) Then
                        If Not bd.IsOpen Then bd.Open()
                        ent.Open()
                        ent.Layer = mergeLay
                        ent.Close()
                    End If
                Next
                If bd.IsOpen Then bd.Close()
            Next

            ' Remove all layers which were consolidated.
            CadPanel.LayerDictionary.Open()
            ' Layers are removed only after every entity has been moved off them.
            CadPanel.LayerDictionary.RemoveRange(selectedLayers)
            CadPanel.LayerDictionary.Close()
            CadPanel.UndoStack.PlaceUndoMark("merge layers")

            If CadPanel.LayerDictionary.ValidationMessage = "" Then
                ' The count excludes the target. Selecting 3 layers and merging into one of them
                ' reports "(2) layers(s) merged".
                StatusStrip.PostMessage("(" & selectedLayers.Count.ToString & ") layers(s) merged into layer '" & mergeLay.Name & "'.", StatusMessageTypeEnum.Information)
            Else
                StatusStrip.PostMessage("(" & selectedLayers.Count.ToString & ") layers(s) merged into layer '" & mergeLay.Name & "'. " & CadPanel.LayerDictionary.ValidationMessage, StatusMessageTypeEnum.Exclamation)
            End If

        End Using

    End Sub  ' bMerge_Click()

    ''' <summary>Create and add a new layer to the drawing database and assign it some of the properties of the last selected layer..</summary>
    Private Sub bNewLayer_Click(sender As Object, e As EventArgs) Handles bNewLayer.Click

        CreateNewLayer(False)

    End Sub  ' bNewLayer_Click()

    ''' <summary>Paste the layer properties which has been buffered to the selected layers.</summary>
    Private Sub bPasteProperties_Click(sender As Object, e As EventArgs) Handles bPasteProperties.Click

        ' copiedLayer is not checked here. The button stays disabled, and the Ctrl-V path is
        ' skipped, until a layer has been copied.
        If lbLayers.SelectedItem Is Nothing Then
            StatusStrip.PostMessage("Nothing selected.", StatusMessageTypeEnum.Exclamation)
            Return
        End If

        CadPanel.LayerDictionary.Open()

        For Each subLayer As Layer In lbLayers.SelectedItems
            subLayer.Open()
            ' copiedLayer holds a reference to the layer, not a snapshot. Its values are read at
            ' paste time, so edits made to it after copying are pasted too.
            subLayer.MatchTo(copiedLayer)
            subLayer.Close()
        Next

        CadPanel.LayerDictionary.Close()
        CadPanel.UndoStack.PlaceUndoMark("layer editor")

    End Sub  ' bPasteProperties_Click()

    ''' <summary>Sets the selected layer value as the active layer.</summary>
    Private Sub bSetCurrent_Click(sender As Object, e As EventArgs) Handles bSetCurrent.Click

        ' Get reference to the selected Layer.
        Dim setLayer As Layer = CType(lbLayers.SelectedItem, Layer)

        If setLayer Is Nothing Then
            StatusStrip.PostMessage("No layer selected.", StatusMessageTypeEnum.Exclamation)
            Return
        End If

        CadPanel.CurrentLayer = setLayer

    End Sub  ' bSetCurrent_Click()

    ''' <summary>Responds to a change in the background color of the CAD panel.</summary>
    Private Sub CadPanel_BackColorChanged(sender As Object, e As EventArgs)
        ' Layer rows are owner-drawn against the panel colour, so they must be repainted.
        lbLayers.Refresh()
    End Sub  ' CadPanel_BackColorChanged()

    ''' <summary>Occurs when a document setting has been changed.</summary>
    Private Sub CadPanel_DocumentSettingChanged(sender As Object, e As ObjectChangedEventArgs)
        If e.ChangedPropertyName = "CurrentLayer" Then
            lbLayers.Refresh()
            ' This label text replaces the designer's "Active Layer: " prefix once the current
            ' layer changes.
            lblActiveLayer.Text = "Current Layer: " & CadPanel.CurrentLayer.Name
        End If
    End Sub
    ''' <summary>Occurs when a application global setting has been changed.</summary>
    Private Sub CadPanel_GlobalSettingChanged(sender As Object, e As ObjectChangedEventArgs)
        If e.ChangedPropertyName = "DisplayAlternateColors" Then
            lbLayers.Refresh()
        End If
    End Sub  ' CadPanel_GlobalSettingChanged()

    ''' <summary>When the layer dictionary is closed refresh the controls showing the current layer property values..</summary>
    Private Sub CadPanel_LayerDictionaryClosed(sender As Object, e As EventArgs)

        ' If copied layer deleted then disable the paste button.
        If copiedLayer IsNot Nothing AndAlso Not CadPanel.LayerDictionary.Contains(copiedLayer) Then
            ' This drops a copied layer that is no longer in the dictionary, so paste cannot match
            ' to a removed layer.
            copiedLayer = Nothing
            bPasteProperties.Enabled = False
        End If

        ' Suppression is lifted on close only when the property editor is not driving the change.
        If allowPESuppressItemChangeEvents Then propertyEditor.SuppressItemChangeEvents = False

        ' If events are being ignored then exit.
        If ignoreLayerDictIO Then Return

        ' Reset the update flags.
        If lbLayers.IgnoreDataSourceChanged Then lbLayers.IgnoreDataSourceChanged = False

        ' The editor is rebound after the dictionary closes, so it shows the changed values.
        propertyEditor.UpdateBinding()

    End Sub  ' CadPanel_LayerDictionaryClosed()

    ''' <summary>When the layer dictionary is opened dissable item selected events.</summary>
    Private Sub CadPanel_LayerDictionaryOpened(sender As Object, e As EventArgs)

        If allowPESuppressItemChangeEvents Then propertyEditor.SuppressItemChangeEvents = True

        ' If events are being ignored then exit.
        If ignoreLayerDictIO Then Return

        'If it is in the process of Transaction processing do not need to update the selected Node.
        lbLayers.IgnoreDataSourceChanged = True

    End Sub  ' CadPanel_LayerDictionaryOpened()

    ''' <summary>When entity selection changes update the layers highlighted in the list box.</summary>
    Private Sub CadPanel_SelectionChanged(sender As Object, e As EventArgs)
        UpdateForSelectedEntities()
    End Sub  ' CadPanel_SelectionChanged()

    ''' <summary>Causes the ListBox to be refreshed since changing the condition is whether or not a layer passes the filter way is changing.</summary>
    Private Sub chkbInvert_CheckedChanged(sender As Object, e As EventArgs) Handles chkbInvert.CheckedChanged
        ' Changing Invert changes which layers pass the filter, so the display list is rebuilt,
        ' not just repainted.
        lbLayers.ResetDisplayList()
    End Sub  ' chkbInvert_CheckedChanged()

    ''' <summary>Creates a new layer on the layer dictionary. The new layer base name will be based on either most recently selected new layer, or the current layer.</summary>
    ''' <param name="moveCursor">If <see langword="true"/> then the cursor is moved to the textbox in the property grid containing the layer name.</param>
    ''' <returns>The newly created layer.</returns>
    ''' <remarks><para>If the layer editor is hidden then it will first be shown. Since the layer editor is the only part of the CAD
    ''' program where layers can be assigned under most circumstances, the layer must first be created here.</para></remarks>
    Public Function CreateNewLayer(moveCursor As Boolean) As Layer

        ' Get a reference to the starting layer.
        Dim oldLayer As Layer = CadPanel.CurrentLayer

        ' A selected layer takes priority over the current layer as the source of the base name.
        If lbLayers.SelectedItem IsNot Nothing Then oldLayer = CType(lbLayers.SelectedItem, Layer)

        Return CreateNewLayerInternal(oldLayer.Name, moveCursor)

    End Function  ' CreateNewLayer()

    ''' <summary>Creates a new layer on the layer dictionary.</summary>
    ''' <param name="baseName">The base name for the new layer. If necessary a number will be added to the end of the base name to create a valid layer name, e.g.
    ''' if <paramref name="baseName"/> is "Test", then the layer name will become "Test (3)" if "Test", "Test (1)" and "Test (2)" prviously existed.</param>
    ''' <returns>The newly created layer.</returns>
    ''' <remarks><para>If the layer editor is hidden then it will first be shown. Since the layer editor is the only part of the CAD
    ''' program where layers can be assigned under most circumstances, the layer must first be created here.</para></remarks>
    Public Function CreateNewLayer(baseName As String) As Layer
        ' Callers passing a name always get the focus moved to the name field.
        Return CreateNewLayerInternal(baseName, True)
    End Function

    ''' <summary>Creates a new layer on the layer dictionary.</summary>
    ''' <param name="baseName">The base name for the new layer. If necessary a number will be added to the end of the base name to create a valid layer name, e.g.
    ''' if <paramref name="baseName"/> is "Test", then the layer name will become "Test (3)" if "Test", "Test (1)" and "Test (2)" prviously existed.</param>
    ''' <param name="moveCursor">If <see langword="true"/> then the cursor is moved to the textbox in the property grid containing the layer name. Otherwise the cursor
    ''' focus remains with whatever control has it.</param>
    ''' <returns>The newly created layer.</returns>
    ''' <remarks><para>If the layer editor is hidden then it will first be shown. Since the layer editor is the only part of the CAD
    ''' program where layers can be assigned under most circumstances, the layer must first be created here.</para></remarks>
    Private Function CreateNewLayerInternal(baseName As String, moveCursor As Boolean) As Layer

        ' Show the layer editor if it is invisible.
        If Not IsShowing Then Show()

        Dim oldLayer, newLayer As Layer
        Dim nmsg As String = ""

        ' A free base name is used unchanged, with no suffix. The validation message is discarded.
        If CadPanel.LayerDictionary.NameIsValid(baseName, nmsg) Then
            newLayer = New Layer(CadPanel.LayerDictionary, baseName)
        Else

            ' If the name is already suffixed with a value then strip off the suffix.
            If baseName Like "* (#)" Then
                ' A single-digit suffix " (N)" is four characters, so "Test (3)" becomes "Test". A
                ' two-digit suffix is five, so "Test (12)" becomes "Test". Longer suffixes are
                ' kept, and a new suffix is appended after them.
                baseName = baseName.Substring(0, baseName.Length - 4)
            ElseIf baseName Like "* (##)" Then
                baseName = baseName.Substring(0, baseName.Length - 5)
            End If

            ' Find the next available suffix start index.
            Dim suffix As Integer = 1
            ' Numbering always restarts at 1 after the suffix is stripped, so it takes the lowest
            ' free slot. From "Test (5)", with "Test" and "Test (1)" taken, the result is "Test
            ' (2)", not "Test (6)".
            Do While Not CadPanel.LayerDictionary.NameIsValid(baseName & " (" & suffix.ToString & ")", nmsg) : suffix += 1 : Loop

            newLayer = New Layer(CadPanel.LayerDictionary, baseName & " (" & suffix.ToString & ")")

        End If

        ' Get the last selected layer in the list.
        If lbLayers.SelectedItem Is Nothing Then
            ' Get a reference to the starting layer.
            oldLayer = CadPanel.CurrentLayer
        Else
            ' Properties come from the selected layer, or else the current layer. With
            ' CreateNewLayer(String) the name is the caller's, but the properties still follow
            ' this rule.
            oldLayer = CType(lbLayers.SelectedItem, Layer)
        End If

        ' Properties are copied before the layer is added, so it enters the dictionary already
        ' matched.
        newLayer.MatchTo(oldLayer)
        CadPanel.LayerDictionary.Open()
        CadPanel.LayerDictionary.Add(newLayer)
        CadPanel.LayerDictionary.Close()
        CadPanel.UndoStack.PlaceUndoMark("new layer")

        ' Make the new layer the active layer.
        CadPanel.CurrentLayer = newLayer

        ' If the layer editor is visible then ...
        If Parent IsNot Nothing Then

            ' Make sure none of the current selection is selected ...
            lbLayers.ClearSelected()

            ' Select the created layer ...
            lbLayers.SelectedItem = newLayer

            ' .. and move the focus to the property name textbox.
            propertyEditor.FocusOnControl("Name", moveCursor)

        End If

        Return newLayer

    End Function  ' CreateNewLayer()

    ''' <summary>Hides, shows, locks, unlocks, freezes and thaws the selected layer(s).</summary>
    Private Sub EditLayers(tp As EditTypeEnum)

        If lbLayers.SelectedIndices.Count = 0 Then
            StatusStrip.PostMessage("No layers selected.", StatusMessageTypeEnum.Exclamation)
            Return
        End If

        ' The dictionary is opened before ignoreLayerDictIO is set, so the Opened handler still
        ' sets lbLayers.IgnoreDataSourceChanged. That flag is cleared again below.
        CadPanel.LayerDictionary.Open()

        'We don't expect the Layer Selectd changing Event will be called while being modified the layer Properties.
        ignoreLayerDictIO = True

        For Each subLayer As Layer In lbLayers.SelectedItems
            subLayer.Open()

            Select Case tp
                Case EditTypeEnum.Hide
                    subLayer.IsOff = True
                Case EditTypeEnum.Lock
                    subLayer.IsLocked = True
                Case EditTypeEnum.Freeze
                    subLayer.IsFrozen = True
                Case EditTypeEnum.Show
                    subLayer.IsOff = False
                Case EditTypeEnum.Unlock
                    subLayer.IsLocked = False
                Case EditTypeEnum.Thaw
                    subLayer.IsFrozen = False
                Case EditTypeEnum.AutoName
                    subLayer.Name = Layer.GetAutoName(subLayer)
            End Select

            subLayer.Close()
        Next

        CadPanel.LayerDictionary.Close()
        ' Close above raised LayerDictionaryClosed while ignoreLayerDictIO was still True, so that
        ' handler returned early. The list-box flag reset and the binding update it would have
        ' done are done here instead.
        ignoreLayerDictIO = False
        lbLayers.IgnoreDataSourceChanged = False

        ' Refresh the display to show the changed colors
        lbLayers.Refresh()

        propertyEditor.UpdateBinding()

        ' The enum name becomes part of the undo label, for example "layer editor: Freeze".
        CadPanel.UndoStack.PlaceUndoMark("layer editor: " & tp.ToString)

    End Sub  ' EditLayers()

    ''' <summary>Determines whether or not the layer in the listbox is a match for the criteria in the textbox.</summary>
    ''' <param name="laObj">The object for testing.</param>
    ''' <returns><see langword="true"/> if the layer name contains a word which begins with the value in the text box.</returns>
    Private Function FilterLayer(laObj As Object) As Boolean

        ' Typecast item to the layer type.
        Dim lay As Layer = CType(laObj, Layer)

        ' If the checkbox invert filter is checked then ...
        If chkbInvert.Checked Then
            ' See if the layer is a layer is a match and if so return false.
            Return Not tbFilter.IsMatch(lay.Name)
        Else
            ' If the value in the filter textbox is a substring of any word in the layer name then return true.
            Return tbFilter.IsMatch(lay.Name)
        End If

    End Function  ' FilterLayer()

    ''' <summary>Sorts the layers by one of the properties by mouse-clicking the name of the propery menu time.</summary>
    Private Sub lbLayers_MenuItemClicked(sender As Object, e As EventArgs)

        Dim item As ToolStripMenuItem = CType(sender, ToolStripMenuItem)

        ' Get the layer property which will be used for sorting.
        Dim tp As String = CStr(item.Tag)

        Dim ld As LayerDictionary = CadPanel.LayerDictionary

        ' "Isolate" is the one special tag. Every other tag is taken as the property name to sort
        ' by.
        If tp = "Isolate" Then

            Dim currLay As Layer = Nothing
            Dim wasOpen As Boolean

            ' The dictionary is closed afterwards only if it was opened here.
            wasOpen = ld.IsOpen
            If Not wasOpen Then ld.Open()

            ' Selected layers are thawed and shown, and all others are turned off. Other layers
            ' are not frozen, and their lock state is left as it was.
            For Each la As Layer In ld
                la.Open()
                If lbLayers.SelectedItems.Contains(la) Then
                    la.IsFrozen = False
                    la.IsOff = False
                Else
                    la.IsOff = True
                End If
                la.Close()

                ' This is read after Close. currLay ends as the last layer, in dictionary order,
                ' that is on, thawed and unlocked.
                If Not (la.IsOff OrElse la.IsFrozen OrElse la.IsLocked) Then currLay = la
            Next

            If Not wasOpen Then
                ld.Close()
            End If

            ' If the current layer is isolated and it's off then switch to a layer which wis not.
            If currLay IsNot Nothing AndAlso CadPanel.CurrentLayer.IsOff Then
                CadPanel.CurrentLayer = currLay
            End If

        Else

            ' Sort the layer dictionary with the property.
            ld.Sort(tp)

            ' Unchecked the property if a menu item was checked prior to sorting now make the menu property item checked.
            For Each item In CType(lbLayers.ContextMenuStrip.Items, ToolStripItemCollection)
                ' Only the clicked sort item is left checked. Isolate skips this block, so it
                ' leaves the existing checkmarks alone.
                If item Is sender Then
                    item.Checked = True
                Else
                    item.Checked = False
                End If
            Next

        End If

    End Sub  ' lbLayers_MenuItemClicked()

    ''' <summary>Set the property values of the selected layers to be displayed by the custom control <see cref="Container"/>.</summary>
    Private Sub lbLayers_SelectedValueChanged(sender As Object, e As EventArgs) Handles lbLayers.SelectedValueChanged

        ' The count label is updated on every selection change, including selections made in code.
        lblSelectedCount.Text = "(" & lbLayers.SelectedItems.Count.ToString & ") selected"

        ' Put the selected layers in the property editor.
        propertyEditor.SetBoundItems(lbLayers.SelectedItems)

    End Sub  ' lbLayers_SelectedValueChanged()

    ''' <summary>After changes to the layers have been made, close the layers and the layer dictionary and reset the flags signaling that changes are to be ignored.</summary>
    Private Sub propertyEditor_ItemsChanged(sender As Object, e As EventArgs)

        ' Every layer opened in propertyEditor_ItemsChanging is closed here, before the
        ' dictionary.
        For Each subLayer As Layer In CType(propertyEditor.BoundItems, ReadOnlyList(Of Object))
            subLayer.Close()
        Next

        CadPanel.LayerDictionary.Close()

        ' allow update of property to restart.

        allowPESuppressItemChangeEvents = True
        ' These reset the flags set in propertyEditor_ItemsChanging, because the Closed handler
        ' returned early.
        ignoreLayerDictIO = False
        lbLayers.IgnoreDataSourceChanged = False

        ' Singular and plural messages are kept separate, for example "(1) layer modified." but
        ' "(3) layers modified.".
        If propertyEditor.BoundItemCount = 1 Then
            CadPanel.StatusMessage = "(1) layer modified."
        Else
            CadPanel.StatusMessage = "(" & propertyEditor.BoundItemCount.ToString & ") layers modified."
        End If

        CadPanel.UndoStack.PlaceUndoMark("layer editor")

    End Sub  ' propertyEditor_ItemsChanged()

    ''' <summary>Before changing any layer values open the layers and the layer dictionary.</summary>
    Private Sub propertyEditor_ItemsChanging(sender As Object, e As EventArgs)

        ' This stops the Opened and Closed handlers from toggling SuppressItemChangeEvents while
        ' the property editor is itself in the middle of a change. It is set back to True in
        ' propertyEditor_ItemsChanged.
        allowPESuppressItemChangeEvents = False
        ' The dictionary is opened before ignoreLayerDictIO is set, so the Opened handler flags
        ' the list box. The Closed handler will then return early, so propertyEditor_ItemsChanged
        ' clears the flag itself.
        CadPanel.LayerDictionary.Open()
        ignoreLayerDictIO = True

        For Each subLayer As Layer In CType(propertyEditor.BoundItems, ReadOnlyList(Of Object))
            subLayer.Open()
        Next

    End Sub  ' propertyEditor_ItemsChanging()

    ''' <summary>Reapplies the filter criteria for showing or hiding the layer . </summary>
    Private Sub tbFilter_CriteriaChanged(sender As Object, e As EventArgs) Handles tbFilter.CriteriaChanged
        ' Refresh to draw method to show only the layers which adhere to the search criteria.
        lbLayers.ResetDisplayList()
    End Sub  ' tbFilter_CriteriaChanged()

    ''' <summary>Clears the selection if the clear button is pressed.</summary>
    Private Sub tbFilter_ButtonMouseDown(sender As Object, e As EventArgs) Handles tbFilter.ButtonMouseDown
        tbFilter.Text = ""
    End Sub  ' tbFilter_ButtonMouseDown()

    ''' <summary>Refresh the <see cref="ListBox"/> to display the
    ''' layer of the selected entity as highlighted.</summary>
    Private Sub UpdateForSelectedEntities()

        ' If entity dictionary events are being ignored then exit.
        If ignoreLayerDictIO Then Return

        Dim nestedLayer As Layer = Nothing, lit As UniqueList(Of Layer), ic As Type

        lit = New UniqueList(Of Layer)
        ' This is the interface type checked against each entity's class below.
        ic = GetType(IcNestedLayer)

        ' If the nested layers check box is checked then add the layers of the nested entities to the selected list index array.
        If chkbNestedLayers.Checked Then

            For Each ent As eEntity In CadPanel.SelectedEntities

                ' The entity's own layer is always included. Its nested layer is added only when
                ' the entity class implements IcNestedLayer, a selection context exists, and
                ' GetNestedEntLayer returns True.
                lit.Add(ent.Layer)

                ' If the entity has nested entities then see if there is a different layer of the nested entity.
                If ic.IsAssignableFrom(ent.EntityClass.GetType()) AndAlso ent.SelectionContext IsNot Nothing _
                AndAlso CType(ent.EntityClass, IcNestedLayer).GetNestedEntLayer(ent, ent.SelectionContext, nestedLayer) Then
                    lit.Add(nestedLayer)
                End If

            Next

        Else

            ' If the nested layers check box is unchecked then add just the layers of the selection entities to the selected list index array.
            For Each ent As eEntity In CadPanel.SelectedEntities
                lit.Add(ent.Layer)
            Next

        End If

        ' Make sure at least one layer is selected.
        If lit.Count = 0 Then lit.Add(CadPanel.CurrentLayer)

        ' The list-box selection is replaced outright, so layers selected by hand are dropped when
        ' the entity selection changes.
        lbLayers.SelectedItems.Clear()
        lbLayers.SelectedItems.AddRange(lit)

    End Sub  ' UpdateForSelectedEntities()

#Region " Class ListBox"

    ''' <summary>
    ''' This list box takes over mouse clicks on the visibility, freeze and lock icon columns,
    ''' double-clicks, and the Del, Ctrl-C and Ctrl-V keys.
    ''' </summary>
    Friend Class ListBox
        Inherits ListBoxBinding

        ''' <summary>
        ''' WndProc uses these fields without checks, so they must be set before the first click or
        ''' key reaches it.
        ''' </summary>
        Public cadPanel As CadPanel
        Public drawLayerHandler As LayerDrawItemHandler
        Public layerEditor As LayerEditor

        Protected Overrides Sub WndProc(ByRef m As Message)

            Select Case CType(m.Msg, WM_MessageEnum)
                Case WM_MessageEnum.LeftButtonDown

                    Dim lay As Layer

                    ' Get the coordinates of the mouse click.
                    Dim tb As Point = PointToClient(MousePosition)

                    ' Get the index of the item at the clicked coordinates.
                    Dim m_idx As Integer = IndexFromPoint(tb.X, tb.Y)

                    ' If no item or an invalid item was selected then do nothing.
                    If m_idx = -1 Then
                        MyBase.WndProc(m)
                        Return
                    Else
                        ' m_idx is an index into the displayed, filtered rows. FilteredIndex maps
                        ' it back to the position in the full layer dictionary.
                        lay = cadPanel.LayerDictionary.Item(FilteredIndex(m_idx))
                    End If

                    ' If the mouse click is within the layer visibility or lock icons then toggle the visibility or lock properties.
                    If tb.X >= drawLayerHandler.visibilityLeft AndAlso tb.X <= drawLayerHandler.visibilityRight Then

                        ' EditLayers acts only on SelectedItems, so a clicked layer that is not
                        ' selected is selected first. The old selection is replaced unless Ctrl is
                        ' held.
                        If Not SelectedItems.Contains(lay) Then
                            If Not My.Computer.Keyboard.CtrlKeyDown Then
                                SelectedItems.Clear()
                            End If
                            SelectedItems.Add(lay)
                        End If

                        ' The clicked layer's state decides the direction. Every selected layer is
                        ' then set to the opposite of that state, even layers that already had it.
                        If lay.IsOff Then
                            layerEditor.EditLayers(EditTypeEnum.Show)
                        Else
                            layerEditor.EditLayers(EditTypeEnum.Hide)
                        End If

                    ElseIf tb.X >= drawLayerHandler.frozenLeft AndAlso tb.X <= drawLayerHandler.frozenRight Then

                        If Not SelectedItems.Contains(lay) Then
                            If Not My.Computer.Keyboard.CtrlKeyDown Then
                                SelectedItems.Clear()
                            End If
                            SelectedItems.Add(lay)
                        End If

                        If lay.IsFrozen Then
                            layerEditor.EditLayers(EditTypeEnum.Thaw)
                        Else
                            layerEditor.EditLayers(EditTypeEnum.Freeze)
                        End If

                    ElseIf (tb.X >= drawLayerHandler.lockLeft) AndAlso (tb.X <= drawLayerHandler.lockRight) Then

                        If Not SelectedItems.Contains(lay) Then
                            If Not My.Computer.Keyboard.CtrlKeyDown Then
                                SelectedItems.Clear()
                            End If
                            SelectedItems.Add(lay)
                        End If

                        If lay.IsLocked Then
                            layerEditor.EditLayers(EditTypeEnum.Unlock)
                        Else
                            layerEditor.EditLayers(EditTypeEnum.Lock)
                        End If

                    Else
                        ' Only clicks outside the icon columns reach the base list box. Icon
                        ' clicks are consumed here, so they do not change the selection the usual
                        ' way.
                        MyBase.WndProc(m)
                    End If

                Case WM_MessageEnum.LeftButtonDoubleClick
                    ' A double-click is not passed to the base, so it only sets the current layer.
                    layerEditor.bSetCurrent_Click(layerEditor.bSetCurrent, New EventArgs())
                Case WM_MessageEnum.KeyDown
                    If m.WParam = CType(46, IntPtr) Then
                        ' Handle the press of the Del key
                        layerEditor.bDelete_Click(layerEditor.bDelete, New EventArgs())
                    ElseIf (m.WParam = CType(67, IntPtr)) AndAlso My.Computer.Keyboard.CtrlKeyDown Then
                        ' Handle the press of the Ctrl-C key
                        layerEditor.bCopyProperties_Click(layerEditor.bCopyProperties, New EventArgs())
                    ElseIf (m.WParam = CType(86, IntPtr)) AndAlso My.Computer.Keyboard.CtrlKeyDown AndAlso layerEditor.copiedLayer IsNot Nothing Then
                        ' Handle the press of the Ctrl-V key
                        layerEditor.bPasteProperties_Click(layerEditor.bPasteProperties, New EventArgs())
                    Else
                        MyBase.WndProc(m)
                    End If
                Case Else
                    MyBase.WndProc(m)
            End Select

        End Sub  ' WndProc()

    End Class

#End Region

#End Region

#Region " Enumerators "

    ''' <summary>
    ''' Each value maps to one branch in EditLayers. AutoName renames instead of toggling a state.
    ''' </summary>
    Private Enum EditTypeEnum
        Show
        Hide
        Lock
        Unlock
        Freeze
        Thaw
        AutoName
    End Enum

#End Region

End Class
