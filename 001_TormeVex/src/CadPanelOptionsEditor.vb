' Builds an options panel that shows a CadPanel's settings in a property editor, arranged in
' groups of controls bound by property paths such as "CursorCP.SnapZoneRadius". The constructor
' creates every control while binding updates are off, restores saved group states, then turns
' updates back on and hooks the editor's change events. Binding to the CadPanel and subscribing to
' its events happen only when the panel gets a parent; both are undone, and group states saved,
' when the parent is removed. UpdateUnitsComboBoxes refills the length precision lists from the
' current format's valid precisions and disables format selection while units are ft_in.
Imports MainClassLibrary
Imports MainClassLibrary.PropertyEditor

Partial Public Class CadPanelOptionsEditor

    ''' <summary>
    ''' These six length-unit boxes are fields because UpdateUnitsComboBoxes enables the format
    ''' boxes and refills the precision boxes after construction. The angle boxes stay local because
    ''' their item lists never change.
    ''' </summary>
    Private cobLengthDimensionFormats As PropertyEditor.ComboBoxEnum
    Private cobLengthDimensionPrecisions As PropertyEditor.ComboBox
    Private cobLengthDimensionUnits As PropertyEditor.ComboBoxEnum
    Private cobLengthTrackingFormats As PropertyEditor.ComboBoxEnum
    Private cobLengthTrackingPrecisions As PropertyEditor.ComboBox
    Private cobLengthTrackingUnits As PropertyEditor.ComboBoxEnum
    Private getAngle As tGetAngle

    ''' <summary>
    ''' Wired as the button of the "Show print area" check box. It starts the "PrintAreaSet" command
    ''' through the panel's transactor lookup.
    ''' </summary>
    Private Sub bPrintArea_Click(ByVal sender As Object, ByVal e As ButtonClickArgs)
        CadPanel.BeginTransaction(CadPanel.GetCommandTransactor("PrintAreaSet"))
    End Sub

    ''' <summary>
    ''' Only the current-layer control is refreshed when the panel's back color changes; no binding
    ''' update is made here.
    ''' </summary>
    Private Sub CadPanel_BackColorChanged(ByVal sender As Object, ByVal e As EventArgs)
        propertyEditor.PropertyEditorControls("CurrentLayer").Refresh()
    End Sub

    ''' <summary>
    ''' Settings changed elsewhere are pulled back into the editor, except while
    ''' SuppressBindingUpdate is set, as it is during construction.
    ''' </summary>
    Private Sub CadPanel_GlobalSettingChanged(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
        If Not propertyEditor.SuppressBindingUpdate Then propertyEditor.UpdateBinding()
    End Sub
    ''' <summary>
    ''' Passes the event on so only the affected format's precision list is rebuilt. False lets the
    ''' editor reload bound values afterwards.
    ''' </summary>
    Private Sub CadPanel_UnitsOrFormatChanged(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
        UpdateUnitsComboBoxes(e, False)
    End Sub

    ''' <summary>
    ''' Starts the "Layer" command transaction on the panel.
    ''' </summary>
    Protected Sub Layer_ButtonClick(ByVal sender As Object, ByVal e As ButtonClickArgs)
        CadPanel.BeginTransaction(CadPanel.GetCommandTransactor("Layer"))
    End Sub

    ''' <summary>
    ''' Wired to the button on the view angle box and overridable, so a derived editor can start a
    ''' different command for it.
    ''' </summary>
    Protected Overridable Sub GetAngle_ButtonClick(ByVal sender As Object, ByVal e As ButtonClickArgs)
        CadPanel.BeginTransaction(CadPanel.GetCommandTransactor("ViewAngle"))
    End Sub
    ''' <summary>
    ''' Initializes only the designer components. No property controls are created and no CadPanel
    ''' is passed to the base.
    ''' </summary>
    Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Builds every group in display order: current properties, colors, cursor, tracking units,
    ''' dimension units, grips, printing, then clipboard. The same controlGroup list is cleared and
    ''' refilled before each AddGroup call.
    ''' </summary>
    Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
        ' This call is required by the designer.
        InitializeComponent()
        getAngle = New tGetAngle(cp)

        ' Add any initialization after the InitializeComponent() call.

        Dim controlGroup As List(Of Control) = New List(Of Control)()
        ' Keeps the editor from re-reading bound values while it is only partly built. It is
        ' switched back off once all controls exist and group states are restored.
        propertyEditor.SuppressBindingUpdate = True
        propertyEditor.AddFilterTextBox()

        'Current properties
        controlGroup.Clear()
        controlGroup.Add(New LayerComboBox(propertyEditor, CadPanel, "Current Layer", "CurrentLayer"), False)
        Dim textStyleHandler As TextStyleDrawItemHandler = New TextStyleDrawItemHandler(CadPanel)
        ' The text style box lists CadPanel.TextStyleDictionary, is owner-drawn through the
        ' handler's DrawItem and MeasureItem, and its button starts the "TextStyle" command.
        controlGroup.Add(New PropertyEditor.ComboBoxBinding(propertyEditor, "Text style", "CurrentTextStyle", "Select text style.", False, AddressOf TextStyle_ButtonClick, Nothing, Nothing, CadPanel.TextStyleDictionary, AddressOf textStyleHandler.DrawItem, 20, AddressOf textStyleHandler.MeasureItem), False)
        ' The view angle is formatted with AngleFormatTracking, so changing the tracking angle
        ' units also changes how this value is shown.
        controlGroup.Add(New NumericTextBoxWithUnits(CadPanel, propertyEditor, "View angle", "ViewAngle", CadPanel.AngleFormatTracking, 1, "Enter view angle.", False, AddressOf GetAngle_ButtonClick, Nothing, Nothing), False)
        controlGroup.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Annotation scale", "CurrentLayout.AnnotationScale", "Enter annotation scale.", False, Nothing, Nothing, Nothing, "auto", Nothing), False)
        controlGroup.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Arrow move factor", "ArrowMoveFactor", "Enter the value that determines how much entities move when you click an arrow key as a factor of the annocation scale.", False, Nothing, Nothing, Nothing, "auto", Nothing), False)
        ' This box is added to the editor directly, not to controlGroup, so it is placed outside
        ' the "Current properties" group.
        propertyEditor.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Annotation spacing", "AnnotationSpacing", "Enter number of lines between annotations (applies to commands that auto-space annotations).", False, Nothing, Nothing, Nothing, "auto", Nothing))
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Show origin", "ShowOrigin", "Determines whether origin be shown.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Show print area", "ShowPrintArea", "Determines whether print area will be drawn.", False, AddressOf bPrintArea_Click, Nothing, Nothing, Nothing, Nothing), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Down and drag mode", "DownAndDragMode", "Determines whether selection and drawing items completes when the mouse button comes up or down a second time.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        propertyEditor.AddGroup("Current properties", controlGroup)

        'Colors
        controlGroup.Clear()
        ' Color and cursor controls bind to nested paths on the panel, such as
        ' "CursorCP.AngleConstraint.Interval", which the editor resolves against the bound
        ' CadPanel.
        controlGroup.Add(New ColorSetEditor(cp, propertyEditor, "Display Colors", "DisplayColors", "Select fore color.", False, True, True, True), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Display alternate colors", "DisplayAlternateColors", "Determines whether entities will be drawn using alternate layer properties.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        controlGroup.Add(New PropertyEditor.TrackBar(propertyEditor, "Annotation Mask Transparency", "MaskTransparency", "Select transparency of mask for annotations.", False, Nothing, Nothing, Nothing, 0, 1, False, False, 50), False)
        propertyEditor.AddGroup("Colors", controlGroup)

        'Cursor
        controlGroup.Clear()
        controlGroup.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Angle interval", "CursorCP.AngleConstraint.Interval", "Enter angle interval for angular constraint.", False, Nothing, Nothing, Nothing, "auto", Nothing), False)
        controlGroup.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Hover base point timer interval", "CursorCP.HoverBasePointInterval", "Enter the number of milliseconds to hover over a snapped point before it becomes the base point.", False, Nothing, Nothing, Nothing, "auto", Nothing), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Angular constraint active", "CursorCP.AngleConstraint.Active", "Determines whether angular constraint is active.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Snap constraint active", "CursorCP.SnapConstraint.Active", "Determines whether snapping is active.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Snapped to locked entities", "CursorCP.SnapIfLocked", "Determines whether entities on layers are considered for snapping.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        controlGroup.Add(New PropertyEditor.TrackBar(propertyEditor, "Pick radius", "CursorCP.PickZoneRadius", "Select radius of picking zone.", False, Nothing, Nothing, Nothing, 0, 1, False, False, 50), False)
        controlGroup.Add(New PropertyEditor.TrackBar(propertyEditor, "Snap radius", "CursorCP.SnapZoneRadius", "Select radius of snapping zone.", False, Nothing, Nothing, Nothing, 0, 1, False, False, 50), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Draw guidelines", "CursorCP.DrawGuidelines", "Determines whether guidelines will be drawn.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        controlGroup.Add(New PropertyEditor.TrackBar(propertyEditor, "Guideline opacity", "CursorCP.GuidelineOpacity", "Select cross hair length.", False, Nothing, Nothing, Nothing, 0, 1, False, False, 50), False)
        propertyEditor.AddGroup("Cursor", controlGroup)

        'Units settings for tracking
        propertyEditor.Add(New PropertyEditor.ComboBox(propertyEditor, "Length units", "LengthUnits", "Defines the units of length in the CadPanel.", False, Nothing, Nothing, Nothing, Units.GetUnitsList(Units.CompoundTypeEnum.Length), Nothing, Nothing, 13))
        controlGroup.Clear()
        ' The tracking length boxes are stored in fields so UpdateUnitsComboBoxes can reach them
        ' later.
        cobLengthTrackingUnits = New PropertyEditor.ComboBoxEnum(propertyEditor, "Length units", "LengthFormatTracking.UnitsType", GetType(LengthFormat.UnitsTypeEnum), "Select the units of length values" & vbLf & "displayed in the tracking (bottom right) area.", False, Nothing, Nothing, Nothing, Nothing, 13)
        controlGroup.Add(cobLengthTrackingUnits, False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Show units", "LengthFormatTracking.ShowUnits", "Determines whether units will be displayed in the tracking (bottom right) area.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        cobLengthTrackingFormats = New PropertyEditor.ComboBoxEnum(propertyEditor, "Format", "LengthFormatTracking.FormatType", GetType(LengthFormat.FormatTypeEnum), "Select the format of length values" & vbLf & "displayed in the tracking (bottom right) area.", False, Nothing, Nothing, Nothing, Nothing, 13)
        controlGroup.Add(cobLengthTrackingFormats, False)
        ' Created with no items. UpdateUnitsComboBoxes fills it from
        ' LengthFormatTracking.ValidPrecisions, because the valid choices depend on the current
        ' units and format.
        cobLengthTrackingPrecisions = New PropertyEditor.ComboBox(propertyEditor, "Precision", "LengthFormatTracking.Precision", "Select the precision of length values" & vbLf & "displayed in the tracking (bottom right) area.", False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 13)
        controlGroup.Add(cobLengthTrackingPrecisions, False)

        controlGroup.Add(New PropertyEditor.ComboBoxEnum(propertyEditor, "Angle units", "AngleFormatTracking.UnitsType", GetType(AngleFormat.UnitsTypeEnum), "Select the units of angle values" & vbLf & "displayed in the tracking (bottom right) area.", False, Nothing, Nothing, Nothing, Nothing, 13), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Show units", "AngleFormatTracking.ShowUnits", "Determines whether units will be displayed in dimension annotations.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        ' Angle precision always offers the eleven fixed values 0 through 10, whatever the angle
        ' units are.
        Dim cb As New PropertyEditor.ComboBox(propertyEditor, "Precision", "AngleFormatTracking.Precision", "Enter the precision of angle values" & vbLf & "displayed in the tracking (bottom right) area.", False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 13)
        For i As Integer = 0 To 10
            cb.ComboBox.Items.Add(i)
        Next i
        controlGroup.Add(cb, False)
        propertyEditor.AddGroup("Units settings for tracking", controlGroup)

        'Units settings for dimension annotations
        controlGroup.Clear()
        ' The dimension length boxes mirror the tracking set but bind to
        ' LengthFormatDimensionDefault. Their format and precision boxes are likewise kept in
        ' fields for UpdateUnitsComboBoxes.
        cobLengthDimensionUnits = New PropertyEditor.ComboBoxEnum(propertyEditor, "Length units", "LengthFormatDimensionDefault.UnitsType", GetType(LengthFormat.UnitsTypeEnum), "Select the units of length values" & vbLf & "displayed in dimension annotations.", False, Nothing, Nothing, Nothing, Nothing, 13)
        controlGroup.Add(cobLengthDimensionUnits, False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Show units", "LengthFormatDimensionDefault.ShowUnits", "Determines whether units will be displayed in dimension annotations.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        cobLengthDimensionFormats = New PropertyEditor.ComboBoxEnum(propertyEditor, "Format", "LengthFormatDimensionDefault.FormatType", GetType(LengthFormat.FormatTypeEnum), "Select the format of length values" & vbLf & "displayed in dimension annotations.", False, Nothing, Nothing, Nothing, Nothing, 13)
        controlGroup.Add(cobLengthDimensionFormats, False)
        cobLengthDimensionPrecisions = New PropertyEditor.ComboBox(propertyEditor, "Precision", "LengthFormatDimensionDefault.Precision", "Select the precision of length values" & vbLf & "displayed in dimension annotations.", False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 13)
        controlGroup.Add(cobLengthDimensionPrecisions, False)

        controlGroup.Add(New PropertyEditor.ComboBoxEnum(propertyEditor, "Angle units", "AngleFormatDimensionDefault.UnitsType", GetType(AngleFormat.UnitsTypeEnum), "Select the units of angle values" & vbLf & "displayed in dimension annotations.", False, Nothing, Nothing, Nothing, Nothing, 13), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Show units", "AngleFormatDimensionDefault.ShowUnits", "Determines whether units will be displayed in dimension annotations.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        ' Reuses cb for the dimension angle precision box, again with the fixed items 0 through
        ' 10.
        cb = New PropertyEditor.ComboBox(propertyEditor, "Precision", "AngleFormatDimensionDefault.Precision", "Enter the precision of angle values" & vbLf & "displayed in dimension annotations.", False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 13)
        For i As Integer = 0 To 10
            cb.ComboBox.Items.Add(i)
        Next i
        controlGroup.Add(cb, False)
        propertyEditor.AddGroup("Units settings for dimension annotations", controlGroup)

        'Grips
        controlGroup.Clear()
        controlGroup.Add(New PropertyEditor.TrackBar(propertyEditor, "Size", "GripStyle.Size", "Select grip size.", False, Nothing, Nothing, Nothing, 0, 1, False, False, 50), False)
        ' A default-constructed Color is shared by every color picker below as its undefined
        ' value.
        Dim undefinedColor As New Color()
        controlGroup.Add(New ColorPickerButton(cp, propertyEditor, "Default color", "GripStyle.DefaultColor", "Select default grip color.", False, True, undefinedColor), False)
        controlGroup.Add(New ColorPickerButton(cp, propertyEditor, "Selected color", "GripStyle.SelectedColor", "Select color of selected grips.", False, True, undefinedColor), False)
        controlGroup.Add(New ColorPickerButton(cp, propertyEditor, "Locked color", "GripStyle.LockedColor", "Select color of locked grips.", False, True, undefinedColor), False)
        controlGroup.Add(New ColorPickerButton(cp, propertyEditor, "Highlighted color", "GripStyle.HighlightedColor", "Select color of highlighted grip.", False, True, undefinedColor), False)
        controlGroup.Add(New ColorPickerButton(cp, propertyEditor, "Tracking color", "GripStyle.TrackingColor", "Select color of grip being edited.", False, True, undefinedColor), False)
        propertyEditor.AddGroup("Grips", controlGroup)

        'Printing
        controlGroup.Clear()
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Use alternate colors", "PrintUsingAlternateColors", "Determines whether alternate colors will be used for printing.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        controlGroup.Add(New MainClassLibrary.PropertyEditor.ColorPickerButton(propertyEditor, "Back color", "PrintBackColor", "Select back color for printing.", False, True, undefinedColor), False)
        propertyEditor.AddGroup("Printing", controlGroup)

        'Clipboard
        controlGroup.Clear()
        controlGroup.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Paste Image Scale", "PasteImageScale", "Enter the scale factor to apply to images pasted from the clipboard.", False, Nothing, Nothing, Nothing, "auto", Nothing), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Overwrite Block Definitions", "PasteOverwriteBlockDefinitions", "Determines whether a the block definition in the clipboard will overwrite the block definition in the current drawing if it exists.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Overwrite Layer Definitions", "PasteOverwriteLayerDefinitions", "Determines whether a the layer in the clipboard will overwrite the layer in the current drawing if it exists.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)

        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Clip bitmap", "ClipBitmap", "Determines whether a bitmap of the selected entities will be added to the clipboard.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Clip metafile", "ClipMetafile", "Determines whether a metafile of the selected entities will be added to the clipboard.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        ' The metafile type offers only EmfOnly and EmfPlusOnly, shown as "EMF" and "EMF+" in that
        ' order.
        controlGroup.Add(New PropertyEditor.ComboBoxEnum(propertyEditor, "Metafile Type", "EMFType", New System.Drawing.Imaging.EmfType() {System.Drawing.Imaging.EmfType.EmfOnly, System.Drawing.Imaging.EmfType.EmfPlusOnly}, New String() {"EMF", "EMF+"}, "Determines the type of metafile generated. EMF refers to an older standard; EMF+ is preferred. Old versions of Word would crash when inserting EmfPlus or EmfDual metafiles, but Word 2013 seems to work with EMFPlus.", False, Nothing, Nothing, Nothing, Nothing, 13), False)
        controlGroup.Add(New PropertyEditor.CheckBox(propertyEditor, "Use alternate colors", "ExportImageUsingAlternateColors", "Determines whether alternate colors will be used for the clipboard.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        controlGroup.Add(New MainClassLibrary.PropertyEditor.ColorPickerButton(propertyEditor, "Back color", "ExportImageBackColor", "Select back color for the clipboard.", False, False, undefinedColor), False)
        controlGroup.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Resolution", "ExportImageResolution", "Enter the resolution of images put onto the clipboard.", False, Nothing, Nothing, Nothing, "auto", Nothing), False)
        propertyEditor.AddGroup("Clipboard", controlGroup)

        ' The test button and the diagnostic controls are added only when a debugger is attached
        ' at construction time.
        If Debugger.IsAttached Then
            propertyEditor.Add(New MainClassLibrary.PropertyEditor.Button(propertyEditor, "Test", AddressOf TestButton_Click, "", False, Nothing))
            propertyEditor.Add(New PropertyEditor.CheckBox(propertyEditor, "Show selection bins", "CurrentLayout.ShowSelectionBins", "", False, Nothing, Nothing, Nothing, Nothing, Nothing))
            propertyEditor.Add(New PropertyEditor.NumericTextBox(propertyEditor, "RegenTimeOut", "RegenMonitor.RegenTimeOut", "", False, Nothing, Nothing, Nothing, "auto", Nothing))
        End If
        ' Restores group states saved by WriteGBMxStates when the panel was last removed from its
        ' parent. It runs after all groups exist.
        MainClassLibrary.PropertyEditor.Container.ReadGBMxStates(propertyEditor)
        propertyEditor.SuppressBindingUpdate = False
        ' The item change handlers are attached only after construction has finished adding
        ' controls.
        AddHandler propertyEditor.ItemsChanged, AddressOf PropertyEditor_ItemsChanged
        AddHandler propertyEditor.ItemsChanging, AddressOf PropertyEditor_ItemsChanging
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
        MyBase.OnHandleCreated(e)
    End Sub
    ''' <summary>
    ''' Removal from the parent saves group states, clears the bound item and detaches the three
    ''' CadPanel handlers. Gaining a parent reverses these steps.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        MyBase.OnParentChanged(e)
        If Parent Is Nothing Then
            MainClassLibrary.PropertyEditor.Container.WriteGBMxStates(propertyEditor)
            propertyEditor.ClearBoundItems()
            RemoveHandler CadPanel.BackColorChanged, AddressOf CadPanel_BackColorChanged
            RemoveHandler CadPanel.GlobalSettingChanged, AddressOf CadPanel_GlobalSettingChanged
            RemoveHandler CadPanel.UnitsOrFormatChanged, AddressOf CadPanel_UnitsOrFormatChanged
        Else
            ' Passing Nothing rebuilds both precision lists and sets both format boxes' enabled
            ' state. True skips UpdateBinding, since SetBoundItem on the next line binds the panel
            ' anyway.
            UpdateUnitsComboBoxes(Nothing, True)
            propertyEditor.SetBoundItem(CadPanel)
            AddHandler CadPanel.BackColorChanged, AddressOf CadPanel_BackColorChanged
            AddHandler CadPanel.GlobalSettingChanged, AddressOf CadPanel_GlobalSettingChanged
            AddHandler CadPanel.UnitsOrFormatChanged, AddressOf CadPanel_UnitsOrFormatChanged
        End If
    End Sub
    ''' <summary>
    ''' Edits to any "CurrentLayout.*" path are bracketed. ItemsChanging opens LayoutDictionary and
    ''' then CurrentLayout; this handler closes them in reverse order and places one undo mark.
    ''' Other properties get no open, close or undo mark here.
    ''' </summary>
    Protected Overridable Sub PropertyEditor_ItemsChanged(ByVal sender As Object, ByVal e As ItemsChangingEventArgs)
        If e.Control.PropertyName Like "CurrentLayout.*" Then
            CadPanel.CurrentLayout.Close()
            CadPanel.LayoutDictionary.Close()
            CadPanel.UndoStack.PlaceUndoMark("CadPanel options modifier")
        End If
    End Sub
    ''' <summary>
    ''' Opens the outer LayoutDictionary before CurrentLayout, matching the reverse close order in
    ''' PropertyEditor_ItemsChanged.
    ''' </summary>
    Protected Overridable Sub PropertyEditor_ItemsChanging(ByVal sender As Object, ByVal e As ItemsChangingEventArgs)
        If e.Control.PropertyName Like "CurrentLayout.*" Then
            CadPanel.LayoutDictionary.Open()
            CadPanel.CurrentLayout.Open()
        End If
    End Sub

    Private Sub TestButton_Click(ByVal sender As Object, ByVal e As ButtonClickArgs)
    End Sub
    Protected Sub TextStyle_ButtonClick(ByVal sender As Object, ByVal e As ButtonClickArgs)
        CadPanel.BeginTransaction(CadPanel.GetCommandTransactor("TextStyle"))
    End Sub

    ''' <summary>
    ''' Because AndAlso binds tighter than OrElse, a list is rebuilt when e is Nothing, or when e's
    ''' changed object is that format and the changed property is not "Precision". For example,
    ''' changing LengthFormatTracking.UnitsType rebuilds only the tracking list. Changing either
    ''' Precision rebuilds neither list, so the list being picked from is not cleared.
    ''' </summary>
    Private Sub UpdateUnitsComboBoxes(ByVal e As ObjectChangedEventArgs, ByVal suppressBindingUpdate As Boolean)
        ' Format enabling is recomputed on every call, whatever e is. Setting tracking units to
        ' ft_in disables the tracking format box.
        cobLengthTrackingFormats.Enabled = CadPanel.LengthFormatTracking.UnitsType <> LengthFormat.UnitsTypeEnum.ft_in

        Dim vp() As Integer
        If e Is Nothing OrElse e.ChangedObject Is CadPanel.LengthFormatTracking AndAlso e.ChangedPropertyName <> "Precision" Then
            ' The list is cleared and refilled in ValidPrecisions order, with each Integer boxed
            ' through CObj as a combo item.
            vp = CadPanel.LengthFormatTracking.ValidPrecisions.ToArray()
            cobLengthTrackingPrecisions.ComboBox.Items.Clear()
            For i As Integer = 0 To vp.Length - 1
                cobLengthTrackingPrecisions.ComboBox.Items.Add(CObj(vp(i)))
            Next i
        End If
        ' The same enabling rule is applied to the dimension format box, based on
        ' LengthFormatDimensionDefault.
        cobLengthDimensionFormats.Enabled = CadPanel.LengthFormatDimensionDefault.UnitsType <> LengthFormat.UnitsTypeEnum.ft_in

        If e Is Nothing OrElse e.ChangedObject Is CadPanel.LengthFormatDimensionDefault AndAlso e.ChangedPropertyName <> "Precision" Then
            vp = CadPanel.LengthFormatDimensionDefault.ValidPrecisions.ToArray()
            cobLengthDimensionPrecisions.ComboBox.Items.Clear()
            For i As Integer = 0 To vp.Length - 1
                cobLengthDimensionPrecisions.ComboBox.Items.Add(CObj(vp(i)))
            Next i
        End If

        ' When not suppressed, the editor re-reads bound values so the refilled precision boxes
        ' can show the current precision.
        If Not suppressBindingUpdate Then propertyEditor.UpdateBinding()
    End Sub
End Class
