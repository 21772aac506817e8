''' <summary>
''' Edits per-layer display overrides (visibility, freezing, colors, line width, dash and compound
''' style, no-plot flag) for several entities or layouts at once, showing one row per panel layer in
''' a filtered list box. Selecting rows binds them to the property editor. Every edit runs inside
''' one bracket: PropertyEditor_ItemsChanging marks the selected rows as changed and suspends
''' data-source updates, the rows are edited, then PropertyEditor_ItemsChanged writes each marked
''' row into every target's override list and regenerates the panel. Toolbar buttons, clicks on the
''' nested ListBox's icon columns, Ctrl+C/Ctrl+V and the Isolate command all feed that bracket,
''' while color buttons push changes per item through Item_Changed.
''' </summary>
Public Class LayerOverrideControl
    Inherits TransctionEditorBase

    ''' <summary>
    ''' Rows touched by any edit. MarkChanged adds each row at most once, and nothing here removes
    ''' one, so every later ItemsChanged writes all rows edited so far.
    ''' </summary>
    Private changedLayerOverrides As New MainClassLibrary.List(Of LayerOverrideUI)(New LayerOverrideUI() {})
    Private ents As IEnumerable(Of eEntity)
    ''' <summary>
    ''' One row per layer of the panel, in LayerDictionary order. This list is the list box's data
    ''' source, and FilteredIndex maps displayed rows back into it.
    ''' </summary>
    Private layerOverrides As New MainClassLibrary.BindingList(Of LayerOverrideUI)
    ''' <summary>
    ''' One override list per target entity or layout. Every change is mirrored into each of them,
    ''' so all targets end up with the same overrides for the edited layers.
    ''' </summary>
    Private layerOverrideLists As New MainClassLibrary.List(Of LayerOverrideList)(New LayerOverrideList() {})
    Private los As IEnumerable(Of Layout)
    Private drawLayerHandler As LayerDrawItemHandler

    ''' <summary>
    ''' Only the members are compared in Select Case, so their numeric values have no effect here.
    ''' </summary>
    Private Enum EditTypeEnum
        Show
        Hide
        Freeze = 4
        Thaw
        Revert
    End Enum
    Public Overrides ReadOnly Property LocationType As LocationTypeEnum
        Get
            Return LocationTypeEnum.TopRight
        End Get
    End Property
    Public Overrides ReadOnly Property PreferMaxHeight As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Ctrl+C in the nested ListBox also calls this. It keeps only the first selected row as the
    ''' paste source, and paste stays disabled until a copy has been made.
    ''' </summary>
    Private Sub bCopyProperties_Click(sender As Object, e As EventArgs) Handles bCopyProperties.Click
        If lbLayers.SelectedItem Is Nothing Then
            StatusProvider1.PostMessage("Nothing selected.", 2, MainClassLibrary.StatusMessageTypeEnum.Exclamation)
            Exit Sub
        End If

        copiedLayerOverride = CType(lbLayers.SelectedItem, LayerOverride)
        bPasteProperties.Enabled = True
    End Sub
    Private Sub bPasteProperties_Click(sender As Object, e As EventArgs) Handles bPasteProperties.Click

        If lbLayers.SelectedItem Is Nothing Then
            StatusProvider1.PostMessage("Nothing selected.", 2, MainClassLibrary.StatusMessageTypeEnum.Exclamation)
            Exit Sub
        End If
        ' Marks every selected row before MatchTo changes it; without this step, ItemsChanged
        ' would not write the pasted values to the targets.
        PropertyEditor_ItemsChanging(Me, Nothing)
        For Each la As LayerOverride In lbLayers.SelectedItems
            la.MatchTo(copiedLayerOverride)
        Next
        PropertyEditor_ItemsChanged(Me, Nothing)
        ' Refreshes the editor's fields, because the bound rows were changed outside the editor.
        propertyEditor.UpdateBinding()

    End Sub
    Private copiedLayerOverride As LayerOverride
    Private Sub bRevert_Click(sender As Object, e As EventArgs) Handles bRevert.Click
        If lbLayers.SelectedItem Is Nothing Then
            StatusProvider1.PostMessage("Nothing selected.", 2, MainClassLibrary.StatusMessageTypeEnum.Exclamation)
            Exit Sub
        End If
        ' EditLayers checks the selection as well, so the Nothing check above only decides which
        ' message is shown.
        EditLayers(EditTypeEnum.Revert)
    End Sub

    ''' <summary>
    ''' Re-runs FilterLayer on every row, so the inverted test takes effect at once.
    ''' </summary>
    Private Sub chkbInvert_CheckedChanged(sender As Object, e As EventArgs) Handles chkbInvert.CheckedChanged
        lbLayers.ResetDisplayList()
    End Sub
    Private Sub ColorButton_Finalize(sender As Object, e As EventArgs)
        Dim la As LayerOverrideUI

        For Each la In lbLayers.SelectedItems
            RemoveHandler la.Changed, AddressOf Item_Changed
        Next
    End Sub

    ''' <summary>
    ''' While a color button is active, each selected row's Changed event is wired to Item_Changed,
    ''' so every color change is written to the targets as it happens. ColorButton_Finalize unwires
    ''' the rows selected at that time.
    ''' </summary>
    Private Sub ColorButton_Init(sender As Object, e As EventArgs)
        Dim la As LayerOverrideUI

        For Each la In lbLayers.SelectedItems
            AddHandler la.Changed, AddressOf Item_Changed
        Next
    End Sub
    ''' <summary>
    ''' Does the same per-row write as PropertyEditor_ItemsChanged, but for one row and without
    ''' regenerating the panel. A target that has no override for the layer gets a new one built
    ''' from the row.
    ''' </summary>
    Private Sub Item_Changed(sender As Object, e As EventArgs)
        Dim laUI As LayerOverrideUI = CType(sender, LayerOverrideUI)
        Dim laList As LayerOverrideList

        For Each laList In layerOverrideLists
            If laList.ContainsKey(laUI.Layer) Then
                laList(laUI.Layer).MatchTo(laUI)
            Else
                laList.Add(New LayerOverride(laUI))
            End If
        Next

    End Sub
    ''' <summary>
    ''' Applies one toggle to all selected rows inside the ItemsChanging/ItemsChanged bracket, so
    ''' the targets and the panel are updated once. Show and Hide set IsOff, Freeze and Thaw set
    ''' IsFrozen, and other properties stay as they are.
    ''' </summary>
    Private Sub EditLayers(tp As EditTypeEnum)
        Dim la As LayerOverride

        If lbLayers.SelectedIndices.Count = 0 Then
            StatusProvider1.PostMessage("No layers selected.", 2, MainClassLibrary.StatusMessageTypeEnum.Exclamation)
            Exit Sub
        End If
        PropertyEditor_ItemsChanging(Me, Nothing)

        For Each la In lbLayers.SelectedItems

            Select Case tp
                Case EditTypeEnum.Hide
                    la.IsOff = True
                Case EditTypeEnum.Freeze
                    la.IsFrozen = True
                Case EditTypeEnum.Show
                    la.IsOff = False
                Case EditTypeEnum.Thaw
                    la.IsFrozen = False
                ' Revert copies the layer's own settings back into the row; the targets keep an
                ' override entry, which now holds the layer's values.
                Case EditTypeEnum.Revert
                    la.MatchTo(la.Layer)
            End Select
        Next

        PropertyEditor_ItemsChanged(Me, Nothing)

        propertyEditor.UpdateBinding()

    End Sub
    ''' <summary>
    ''' Row filter for the list box: keeps a row when its layer name matches tbFilter, or when it
    ''' does not match if Invert is checked. For example, with criteria matching "Wall" and Invert
    ''' checked, "Wall1" is hidden and "Door" is shown.
    ''' </summary>
    Private Function FilterLayer(laObj As Object) As Boolean
        Dim la As LayerOverride
        Dim myName As String

        la = CType(laObj, LayerOverride)

        If chkbInvert.Checked Then
            myName = la.Layer.Name
            Return Not (tbFilter.IsMatch(myName))
        Else
            Return (tbFilter.IsMatch(la.Layer.Name))
        End If
    End Function
    ''' <summary>
    ''' Handles the context menu; the Tag decides the command.
    ''' </summary>
    Private Sub lbLayers_MenuItemClicked(sender As Object, e As EventArgs)
        Dim mI As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim s As String = mI.Tag
        Dim la As LayerOverride

        If s = "Isolate" Then
            ' Isolate does not go through ItemsChanging, so it suspends data-source updates
            ' itself; ItemsChanged below turns them back on.
            lbLayers.IgnoreDataSourceChanged = True
            For Each la In layerOverrides
                If lbLayers.SelectedItems.Contains(la) Then
                    ' Only rows whose state really changes are marked. Selected rows are thawed
                    ' and shown; all other rows are turned off. For example, with A selected and
                    ' frozen and B on, both A and B are marked, A ends thawed and on, and B ends
                    ' off.
                    If la.IsFrozen OrElse la.IsOff Then MarkChanged(la)
                    la.IsFrozen = False
                    la.IsOff = False
                Else
                    If Not la.IsOff Then MarkChanged(la)
                    la.IsOff = True
                End If
            Next
            PropertyEditor_ItemsChanged(Me, Nothing)
            propertyEditor.UpdateBinding()
            Exit Sub
        End If

        ' For any other tag, the clicked item becomes the only checked item in the menu.
        For Each mI In lbLayers.ContextMenuStrip.Items
            If mI Is sender Then
                mI.Checked = True
            Else
                mI.Checked = False
            End If

        Next

    End Sub
    ''' <summary>
    ''' The cast works because every row in layerOverrides is a LayerOverrideUI. The Contains check
    ''' keeps the list free of duplicates, and the row's State shows it as Edited.
    ''' </summary>
    Private Sub MarkChanged(la As LayerOverride)
        Dim laUI As LayerOverrideUI = CType(la, LayerOverrideUI)
        If Not (changedLayerOverrides.Contains(laUI)) Then
            changedLayerOverrides.Add(laUI, False)
            laUI.State = LayerOverrideUI.StateEnum.Edited
        End If
    End Sub
    ''' <summary>
    ''' Binds the property editor to every selected row, so one edit applies to all of them.
    ''' </summary>
    Private Sub lbLayers_SelectedValueChanged(sender As Object, e As EventArgs) Handles lbLayers.SelectedValueChanged
        propertyEditor.SetBoundItems(CType(lbLayers.SelectedItems, IEnumerable))
    End Sub
    Public Sub New()

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' List box that hit-tests its own icon columns, using the x ranges from the shared
    ''' LayerDrawItemHandler, and turns clicks there into layer edits on the owning control.
    ''' </summary>
    Friend Class ListBox
        Inherits MainClassLibrary.ListBoxBinding
        Public cadPanel As CadPanel
        Public drawLayerHandler As LayerDrawItemHandler
        Public layerOverrideControl As LayerOverrideControl

        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Handling clicks and key presses here lets them run before the base list box changes the
        ''' selection.
        ''' </summary>
        Protected Overrides Sub WndProc(ByRef m As Message)
            Dim myMsg As MainClassLibrary.WM_MessageEnum = CType(m.Msg, MainClassLibrary.WM_MessageEnum)
            Dim mPos As Point
            Dim mouseIndex As Integer
            Dim la As LayerOverride

            Select Case myMsg

                Case MainClassLibrary.WM_MessageEnum.LeftButtonDown
                    mPos = PointToClient(MousePosition)
                    mouseIndex = IndexFromPoint(mPos.X, mPos.Y)

                    ' A click below the last row goes to the default handling.
                    If mouseIndex = -1 Then
                        MyBase.WndProc(m)
                        Exit Sub
                    End If

                    ' The index under the mouse counts only the displayed rows, so FilteredIndex
                    ' maps it to the row in the unfiltered layerOverrides list.
                    la = layerOverrideControl.layerOverrides(FilteredIndex(mouseIndex))

                    ' In an icon column the clicked row is added to the selection, replacing it
                    ' unless Ctrl is held. The toggle then follows the clicked row's state and
                    ' applies to every selected row: with A off and B on both selected, clicking
                    ' A's visibility icon shows both. The message is not passed to the base list
                    ' box. The lock column only selects.
                    If mPos.X >= drawLayerHandler.visibilityLeft AndAlso mPos.X <= drawLayerHandler.visibilityRight Then
                        If Not (SelectedItems.Contains(la)) Then
                            If Not My.Computer.Keyboard.CtrlKeyDown Then
                                SelectedItems.Clear()
                            End If
                            SelectedItems.Add(la)
                        End If
                        If la.IsOff Then
                            layerOverrideControl.EditLayers(EditTypeEnum.Show)
                        Else
                            layerOverrideControl.EditLayers(EditTypeEnum.Hide)
                        End If

                    ElseIf (mPos.X >= drawLayerHandler.frozenLeft AndAlso mPos.X <= drawLayerHandler.frozenRight) Then
                        If Not (SelectedItems.Contains(la)) Then
                            If Not My.Computer.Keyboard.CtrlKeyDown Then
                                SelectedItems.Clear()
                            End If
                            SelectedItems.Add(la)
                        End If
                        If la.IsFrozen Then
                            layerOverrideControl.EditLayers(EditTypeEnum.Thaw)
                        Else
                            layerOverrideControl.EditLayers(EditTypeEnum.Freeze)
                        End If

                    ElseIf (mPos.X >= drawLayerHandler.lockLeft AndAlso mPos.X <= drawLayerHandler.lockRight) Then
                        If Not (SelectedItems.Contains(la)) Then
                            If Not My.Computer.Keyboard.CtrlKeyDown Then
                                SelectedItems.Clear()
                            End If
                            SelectedItems.Add(la)
                        End If

                    Else
                        MyBase.WndProc(m)
                    End If

                Case MainClassLibrary.WM_MessageEnum.KeyDown

                    ' Ctrl+V is passed through while nothing has been copied; then
                    ' bPasteProperties_Click is not called.
                    If m.WParam = Keys.C AndAlso My.Computer.Keyboard.CtrlKeyDown Then
                        layerOverrideControl.bCopyProperties_Click(layerOverrideControl.bCopyProperties, New EventArgs())
                    ElseIf m.WParam = Keys.V AndAlso My.Computer.Keyboard.CtrlKeyDown AndAlso Not layerOverrideControl.copiedLayerOverride Is Nothing Then
                        layerOverrideControl.bPasteProperties_Click(layerOverrideControl.bPasteProperties, New EventArgs())
                    Else
                        MyBase.WndProc(m)
                    End If

                Case Else
                    MyBase.WndProc(m)
            End Select
        End Sub
    End Class
    ''' <summary>
    ''' These public constructors each supply one kind of target and leave the other Nothing; the
    ''' private constructor chooses by whether ents is Nothing.
    ''' </summary>
    Friend Sub New(ByVal cp As CadPanel, ByVal ents As IEnumerable(Of eEntity))
        MyClass.New(cp, ents, Nothing)
    End Sub
    Friend Sub New(ByVal cp As CadPanel, ByVal los As IEnumerable(Of Layout))
        MyClass.New(cp, Nothing, los)
    End Sub
    ''' <summary>
    ''' Lists every layer of the panel: as the first target's override of it (NotEdited), or as the
    ''' layer itself (FromLayer) where no target overrides it.
    ''' </summary>
    Private Sub New(ByVal cp As CadPanel, ByVal ents As IEnumerable(Of eEntity), ByVal los As IEnumerable(Of Layout))
        MyClass.New()
        cadPanel = cp
        Me.ents = ents
        Me.los = los
        If ents IsNot Nothing Then
            For Each e As eEntity In ents
                ' Each entity must implement IeLayerOverride, or this cast fails.
                layerOverrideLists.Add(CType(e, IeLayerOverride).LayerOverrides, False)
            Next
        Else
            For Each lo As Layout In los
                layerOverrideLists.Add(lo.LayerOverrides, False)
            Next
        End If
        For Each la As Layer In cp.LayerDictionary
            Dim laUI As New LayerOverrideUI(la)
            For Each laList As LayerOverrideList In layerOverrideLists
                If laList.ContainsKey(la) Then
                    laUI = New LayerOverrideUI(laList(la))
                    Exit For
                End If
            Next
            layerOverrides.Add(laUI)
        Next

        ' The list box's DrawItem and the editor's dash and compound combo boxes use this handler,
        ' and the nested ListBox reads its column bounds for hit-testing.
        drawLayerHandler = New LayerDrawItemHandler(cp, False)
        lbLayers.cadPanel = cp
        lbLayers.drawLayerHandler = drawLayerHandler
        lbLayers.layerOverrideControl = Me
        AddHandler lbLayers.DrawItem, AddressOf drawLayerHandler.DrawLayerOverrideItem
        lbLayers.DataSource = layerOverrides
        ' Filtering is set after the data source, and each ResetDisplayList call applies it again.
        lbLayers.Filter = AddressOf FilterLayer

        Dim colorSetEditor As New ColorSetEditor(cp, propertyEditor, "Colors", "ColorSet", "Select line and fill colors.", False, True)
        ' These handlers let ColorSetEditor write color changes through Item_Changed while a color
        ' button is active.
        AddHandler colorSetEditor.ColorButtonInit, AddressOf ColorButton_Init
        AddHandler colorSetEditor.ColorButtonFinalize, AddressOf ColorButton_Finalize
        propertyEditor.Add(colorSetEditor)
        propertyEditor.Add(New MainClassLibrary.PropertyEditor.NumericTextBox(propertyEditor, "Width", "Width", "Enter line width.", False, Nothing, Nothing, Nothing, "auto", Nothing))
        propertyEditor.Add(New MainClassLibrary.PropertyEditor.ComboBoxEnum(propertyEditor, "Dash style", "DashStyle", GetType(Layer.DashStyleEnum), "Select dash style.", False, Nothing, Nothing, Nothing, AddressOf drawLayerHandler.DrawDashStyleItem, 18))
        propertyEditor.Add(New MainClassLibrary.PropertyEditor.NumericTextBox(propertyEditor, "Dash scale", "DashScale", "Enter dash scale.", False, Nothing, Nothing, Nothing, "auto", Nothing))
        propertyEditor.Add(New MainClassLibrary.PropertyEditor.ComboBoxEnum(propertyEditor, "Compound type", "CompoundType", GetType(Layer.CompoundLineEnum), "Select compound line type.", False, Nothing, Nothing, Nothing, AddressOf drawLayerHandler.DrawCompoundTypeItem, 18))
        propertyEditor.Add(New MainClassLibrary.PropertyEditor.CheckBox(propertyEditor, "No plot", "IsNoPlot", "Determines whether the layer is left out of printing."))
        ' Edits made in the property editor go through the same marking and writing steps as the
        ' buttons.
        AddHandler propertyEditor.ItemsChanging, AddressOf PropertyEditor_ItemsChanging
        AddHandler propertyEditor.ItemsChanged, AddressOf PropertyEditor_ItemsChanged

        Dim contextMenu As New ContextMenuStrip
        Dim mi As New ToolStripMenuItem("Isolate selected layers")
        mi.Tag = "Isolate"
        AddHandler mi.Click, AddressOf lbLayers_MenuItemClicked
        contextMenu.Items.Add(mi)
        lbLayers.ContextMenuStrip = contextMenu
    End Sub
    ''' <summary>
    ''' Writes every row in changedLayerOverrides into every target list: MatchTo updates an
    ''' override that exists, and a new LayerOverride is added where the target has none. Then the
    ''' panel is regenerated. For example, with 2 marked rows and 3 targets, this makes 6 updates or
    ''' additions, followed by one Regen.
    ''' </summary>
    Protected Overridable Sub PropertyEditor_ItemsChanged(sender As Object, e As EventArgs)
        Dim la As LayerOverrideUI
        Dim laList As LayerOverrideList

        lbLayers.IgnoreDataSourceChanged = False

        For Each la In changedLayerOverrides

            For Each laList In layerOverrideLists
                If laList.ContainsKey(la.Layer) Then
                    laList(la.Layer).MatchTo(la)
                Else
                    laList.Add(New LayerOverride(la))
                End If
            Next
        Next


        cadPanel.Regen()

    End Sub
    ''' <summary>
    ''' Must run before rows are edited. It suspends data-source updates until ItemsChanged and
    ''' marks each selected row, so ItemsChanged knows which rows to write.
    ''' </summary>
    Protected Overridable Sub PropertyEditor_ItemsChanging(sender As Object, e As MainClassLibrary.PropertyEditor.ItemsChangingEventArgs)
        Dim la As LayerOverrideUI

        lbLayers.IgnoreDataSourceChanged = True

        For Each la In lbLayers.SelectedItems
            MarkChanged(la)
        Next

    End Sub
    ''' <summary>
    ''' Re-applies FilterLayer to every row whenever the filter criteria change.
    ''' </summary>
    Private Sub tbFilter_CriteriaChanged(sender As Object, e As EventArgs) Handles tbFilter.CriteriaChanged
        lbLayers.ResetDisplayList()
    End Sub

End Class
