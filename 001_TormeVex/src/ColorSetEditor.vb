' Edits a ColorSet property shared by all items bound to a property editor, using a
' ColorSetControl that has one color button per color type and two auto-color drop-downs. Values
' are read and written per bound item through Reflection on PropertyName, and the write paths end
' by refreshing the cad panel and rebinding. Clicking a color button opens a picker dialog; the
' nested Button snapshots each item's set into savedColors, applies whole colors or single
' components live or on OK, and restores the snapshot on cancel. When items disagree,
' GetComponents marks the differing components as -1 and SetInputControlForMultipleValuesInternal
' marks the differing buttons as null.
Imports MainClassLibrary

Public Class ColorSetEditor
    Inherits PropertyEditor.Control

    Private lAllowTransparency As Boolean
    Private cadPanel As CadPanel
    Private colorSetControl As ColorSetControl

    ''' <summary>
    ''' Snapshot of each bound item's ColorSet, keyed by the item, taken when a picker dialog opens.
    ''' Button.OnClick clears it when the dialog closes, because SaveColorsBeforeChange uses Add and
    ''' would throw on an item that is already present.
    ''' </summary>
    Private savedColors As New Dictionary(Of Object, ColorSet)
    ''' <summary>
    ''' When True, each color chosen in the picker is written to the items at once; when False it is
    ''' written only after the dialog closes with OK.
    ''' </summary>
    Private lSetChangesRealTime As Boolean

    ''' <summary>
    ''' Raised by OnButtonClick just before a picker dialog opens; ColorButtonFinalize is raised
    ''' after it closes and all changes are finished.
    ''' </summary>
    Public Event ColorButtonInit As EventHandler
    Public Event ColorButtonFinalize As EventHandler

    Public Overrides Property InputControlValue As Object
        Get
            Return colorSetControl.SelectedColorSet
        End Get
        Set(value As Object)
            ' A null value stays null; any other value must be a ColorSet or the cast throws.
            colorSetControl.SelectedColorSet = If(value Is Nothing, Nothing, CType(value, ColorSet))
        End Set
    End Property
    Public ReadOnly Property SelectedColorSet As ColorSet
        Get
            Return colorSetControl.SelectedColorSet
        End Get
    End Property

    Public Property SetChangesRealTime As Boolean
        Get
            Return lSetChangesRealTime
        End Get
        Set(value As Boolean)
            lSetChangesRealTime = value
        End Set
    End Property

    Public Enum ColorMacroMultipleEnum
        Hue
        Luminescence
    End Enum


    ''' <summary>
    ''' The selected enum value is converted to Integer, so the SetColors overload taking a
    ''' Layer.ColorMacroEnum handles it.
    ''' </summary>
    Private Sub cobAutoColor_SelectionChangeCommitted(sender As Object, e As System.EventArgs)
        SetColors(CInt(colorSetControl.cobAutoColor.SelectedEnumValue))
    End Sub
    Private Sub cobAutoMultiple_SelectionChangeCommitted(sender As Object, e As System.EventArgs)
        SetColorsMultiple(CInt(colorSetControl.cobAutoMultiple.SelectedEnumValue))
    End Sub

    ''' <summary>
    ''' Builds the ARGB and HSL components of the requested color types across all bound items. The
    ''' first item's first color type fills the dictionary. Each later pair sets a component to -1
    ''' if it differs, and a -1 then stays. Example: reds of 200 and 200 give 200, while 200 and 150
    ''' give -1.
    ''' </summary>
    Friend Function GetComponents(ByVal colorTypes As ColorSet.ColorTypeEnum()) As Dictionary(Of ColorComponentEnum, Integer)
        Dim c As Color = Nothing
        Dim colorType As ColorSet.ColorTypeEnum
        Dim dic As New Dictionary(Of ColorComponentEnum, Integer)
        Dim cs As ColorSet
        Dim first As Boolean = True
        Dim hue As Single
        Dim luminescence As Single
        Dim saturation As Single

        For Each itm In PropertyEditor.BoundItems
            For Each colorType In colorTypes
                If first Then
                    ' propertyInfo is looked up lazily from the first bound item, and
                    ' OnPropertyInfoSet runs only on that first lookup.
                    If propertyInfo Is Nothing Then
                        propertyInfo = Reflection.GetPropertyInfo(itm, PropertyName) : OnPropertyInfoSet(itm)
                    End If
                    cs = Reflection.GetPropertyValue(itm, PropertyName)

                    Select Case colorType
                        Case ColorSet.ColorTypeEnum.Fore : c = cs.ForeColor
                        Case ColorSet.ColorTypeEnum.ForeAlt : c = cs.ForeColorAlternate
                        Case ColorSet.ColorTypeEnum.Back : c = cs.BackColor
                        Case ColorSet.ColorTypeEnum.BackAlt : c = cs.BackColorAlternate
                    End Select
                    dic.Add(ColorComponentEnum.Alpha, c.A)
                    dic.Add(ColorComponentEnum.Red, c.R)
                    dic.Add(ColorComponentEnum.Green, c.G)
                    dic.Add(ColorComponentEnum.Blue, c.B)
                    ' The HSL keys must exist before GetHSL fills them through the dictionary
                    ' entries.
                    dic.Add(ColorComponentEnum.Hue, 0)
                    dic.Add(ColorComponentEnum.Saturation, 0)
                    dic.Add(ColorComponentEnum.Luminescence, 0)
                    Color1.GetHSL(c, dic(ColorComponentEnum.Hue), dic(ColorComponentEnum.Saturation), dic(ColorComponentEnum.Luminescence))
                    first = False
                Else
                    cs = Reflection.GetPropertyValue(itm, PropertyName)
                    Select Case colorType
                        Case ColorSet.ColorTypeEnum.Fore : c = cs.ForeColor
                        Case ColorSet.ColorTypeEnum.ForeAlt : c = cs.ForeColorAlternate
                        Case ColorSet.ColorTypeEnum.Back : c = cs.BackColor
                        Case ColorSet.ColorTypeEnum.BackAlt : c = cs.BackColorAlternate
                    End Select
                    If dic(ColorComponentEnum.Alpha) <> c.A Then dic(ColorComponentEnum.Alpha) = -1
                    If dic(ColorComponentEnum.Red) <> c.R Then dic(ColorComponentEnum.Red) = -1
                    If dic(ColorComponentEnum.Green) <> c.G Then dic(ColorComponentEnum.Green) = -1
                    If dic(ColorComponentEnum.Blue) <> c.B Then dic(ColorComponentEnum.Blue) = -1
                    Color1.GetHSL(c, hue, luminescence, saturation)
                    If dic(ColorComponentEnum.Hue) <> hue Then dic(ColorComponentEnum.Hue) = -1
                    If dic(ColorComponentEnum.Saturation) <> luminescence Then dic(ColorComponentEnum.Saturation) = -1
                    If dic(ColorComponentEnum.Luminescence) <> saturation Then dic(ColorComponentEnum.Luminescence) = -1
                End If
            Next
        Next

        Return dic
    End Function

    ''' <summary>
    ''' The args are the array passed to the base constructor in New, {cp, disableAlpha,
    ''' disableMultiEdit}. They are handed to the ColorSetControl before the base Init runs, and the
    ''' control becomes the InputControl only afterwards.
    ''' </summary>
    Protected Overrides Sub Init(ByVal args As Object)
        lControlUnderLabel = True

        colorSetControl = New ColorSetControl
        colorSetControl.Init(Me, args(0), args(1), args(2))
        Call MyBase.Init(args)

        InputControl = colorSetControl
        AddHandler colorSetControl.cobAutoColor.SelectionChangeCommitted, AddressOf cobAutoColor_SelectionChangeCommitted
        AddHandler colorSetControl.cobAutoMultiple.SelectionChangeCommitted, AddressOf cobAutoMultiple_SelectionChangeCommitted
        ' A change of the control's selected set goes through the base value-changed path, like
        ' any other input control.
        AddHandler colorSetControl.SelectedColorSetChanged, AddressOf InputControl_ValueChanged
    End Sub
    Public Sub New(ByVal cp As CadPanel, ByVal parentEditor As PropertyEditor.Container, ByVal labelText As String, ByVal propertyName As String, ByVal toolTipText As String, ByVal [readOnly] As Boolean, ByVal setChangesRealTime As Boolean, Optional ByVal disableAlpha As Boolean = False, Optional ByVal disableMultiEdit As Boolean = False)
        MyBase.New(parentEditor, New Object() {cp, disableAlpha, disableMultiEdit}, labelText, propertyName, toolTipText, [readOnly], Nothing, Nothing, Nothing)
        cadPanel = cp
        lSetChangesRealTime = setChangesRealTime
    End Sub

    Private Sub OnButtonClick(ByVal init As Boolean)
        If init Then
            RaiseEvent ColorButtonInit(Me, New EventArgs)
        Else
            RaiseEvent ColorButtonFinalize(Me, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Shows the bound items' colors on the buttons. The first item's set is the reference, and
    ''' flags(colorType) becomes True once any later item differs in that type. The loop stops early
    ''' once all four flags are True, since no further item can change the result. Flagged buttons
    ''' show a null color and the rest show the first item's color.
    ''' </summary>
    Protected Overrides Sub SetInputControlForMultipleValuesInternal()
        Dim atp As ColorSet.ColorTypeEnum()
        Dim colorType As ColorSet.ColorTypeEnum
        Dim cs As ColorSet
        Dim csFirst As ColorSet
        Dim first As Boolean
        Dim flags As Boolean()
        Dim lIsSame As Boolean

        flags = New Boolean(3) {}
        first = True
        atp = [Enum].GetValues(GetType(ColorSet.ColorTypeEnum))

        For Each itm In PropertyEditor.BoundItems
            If first Then
                csFirst = Reflection.GetPropertyValue(itm, PropertyName)
                cs = csFirst
                first = False
            Else
                cs = Reflection.GetPropertyValue(itm, PropertyName)
                For Each colorType In atp
                    If Not Color1.Equal(csFirst(colorType), cs(colorType)) Then flags(colorType) = True
                Next
            End If

            lIsSame = True
            For Each colorType In atp
                ' lIsSame is True only when every color type already differs.
                If Not flags(colorType) Then lIsSame = False
            Next

            If lIsSame Then Exit For
        Next

        For Each colorType In atp
            If flags(colorType) Then
                colorSetControl.colorButtons(colorType).SelectedColorIsNull = True
            Else
                colorSetControl.colorButtons(colorType).SelectedColor = csFirst(colorType)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Regenerates the cad panel and repaints its child controls. It then clears
    ''' lIgnoreInputControlChange for the duration of UpdateBinding and restores it afterwards, so
    ''' the input control picks up the new values even in the middle of an edit.
    ''' </summary>
    Private Sub RefreshAll()
        Dim ctl As System.Windows.Forms.Control
        Dim lIgnoreInputControlChangeWasSet As Boolean

        cadPanel.Regen()
        For Each ctl In cadPanel.Controls : ctl.Refresh() : Next

        lIgnoreInputControlChangeWasSet = lIgnoreInputControlChange : If lIgnoreInputControlChange Then lIgnoreInputControlChange = False
        UpdateBinding()
        If lIgnoreInputControlChangeWasSet Then lIgnoreInputControlChange = True
    End Sub
    ''' <summary>
    ''' Writes each snapshot set back to its item. suppressRefresh lets a caller skip the regen and
    ''' rebind.
    ''' </summary>
    Friend Sub RevertColorsWithoutChange(ByVal suppressRefresh As Boolean)
        For Each kvp As KeyValuePair(Of Object, ColorSet) In savedColors
            Reflection.SetPropertyValue(kvp.Key, PropertyName, kvp.Value)
        Next
        If Not suppressRefresh Then RefreshAll()
    End Sub
    Private Sub SaveColorsBeforeChange()
        For Each itm In PropertyEditor.BoundItems : savedColors.Add(itm, Reflection.GetPropertyValue(itm, PropertyName)) : Next
    End Sub
    ''' <summary>
    ''' Applies only the changed components to each bound item and each chosen color type, so
    ''' components that differ between items keep their own values. A change with no valid component
    ''' types does nothing.
    ''' </summary>
    Private Sub SetColorComponents(ByVal e As ColorComponentChangedArgs, ByVal colorTypes As ColorSet.ColorTypeEnum())
        If e.ValidChangedComponentTypes = 0 Then Exit Sub

        Dim colorType As ColorSet.ColorTypeEnum
        Dim itm As Object

        For Each colorType In colorTypes
            For Each itm In PropertyEditor.BoundItems
                SetColorComponentsSingle(itm, e, colorType)
            Next
        Next

        RefreshAll()
    End Sub
    ''' <summary>
    ''' Rebuilds one color from its current components plus the changed ones. Negative values in
    ''' ChangedComponents mean unchanged and are skipped, matching the -1 used by GetComponents.
    ''' ARGB is checked before AHSL. Example: a color (255,10,20,30) with Red 100 and Green -1
    ''' becomes (255,100,20,30).
    ''' </summary>
    Private Sub SetColorComponentsSingle(ByVal itm As Object, ByVal e As ColorComponentChangedArgs, ByVal colorType As ColorSet.ColorTypeEnum)
        Dim cs As ColorSet
        Dim c As Color
        Dim cNew As Color
        Dim dic As Dictionary(Of ColorComponentEnum, Integer)
        Dim kvp As KeyValuePair(Of ColorComponentEnum, Integer)

        cs = Reflection.GetPropertyValue(itm, PropertyName)
        c = cs(colorType)
        If (e.ValidChangedComponentTypes And ColorComponentTypeEnum.ARGB) <> 0 Then
            dic = New Dictionary(Of ColorComponentEnum, Integer)
            dic.Add(ColorComponentEnum.Alpha, c.A)
            dic.Add(ColorComponentEnum.Red, c.R)
            dic.Add(ColorComponentEnum.Green, c.G)
            dic.Add(ColorComponentEnum.Blue, c.B)
            For Each kvp In e.ChangedComponents
                If kvp.Value < 0 Then Continue For
                dic(kvp.Key) = kvp.Value
            Next
            cNew = Color.FromArgb(dic(ColorComponentEnum.Alpha), dic(ColorComponentEnum.Red), dic(ColorComponentEnum.Green), dic(ColorComponentEnum.Blue))
        ElseIf (e.ValidChangedComponentTypes And ColorComponentTypeEnum.AHSL) <> 0 Then
            dic = New Dictionary(Of ColorComponentEnum, Integer)
            dic.Add(ColorComponentEnum.Alpha, c.A)
            dic.Add(ColorComponentEnum.Hue, 0)
            dic.Add(ColorComponentEnum.Saturation, 0)
            dic.Add(ColorComponentEnum.Luminescence, 0)
            Color1.GetHSL(c, dic(ColorComponentEnum.Hue), dic(ColorComponentEnum.Saturation), dic(ColorComponentEnum.Luminescence))
            For Each kvp In e.ChangedComponents
                If kvp.Value < 0 Then Continue For
                dic(kvp.Key) = kvp.Value
            Next
            cNew = Color1.FromHSL(dic(ColorComponentEnum.Hue), dic(ColorComponentEnum.Saturation), dic(ColorComponentEnum.Luminescence), dic(ColorComponentEnum.Alpha))
        End If

        ' The modified set is written back through SetPropertyValue rather than left in the local
        ' copy.
        cs(colorType) = cNew : Reflection.SetPropertyValue(itm, PropertyName, cs)
    End Sub

    ''' <summary>
    ''' Sets the same whole color on each chosen color type of each bound item, then refreshes once
    ''' after all writes.
    ''' </summary>
    Friend Sub SetColors(ByVal c As Color, ByVal colorTypes As ColorSet.ColorTypeEnum())
        Dim cs As ColorSet
        Dim colorType As ColorSet.ColorTypeEnum
        Dim itm As Object

        For Each colorType In colorTypes
            For Each itm In PropertyEditor.BoundItems
                cs = Reflection.GetPropertyValue(itm, PropertyName)
                cs(colorType) = c : Reflection.SetPropertyValue(itm, PropertyName, cs)
            Next
        Next

        RefreshAll()
    End Sub
    Private Sub SetColors(ByVal tp As Layer.ColorMacroEnum, ByRef cs As ColorSet)
        ' The macro receives all four colors of the set and the macro type.
        Call Layer.MacroSetColors(cadPanel, cs.ForeColor, cs.BackColor, cs.ForeColorAlternate, cs.BackColorAlternate, tp)
    End Sub
    ''' <summary>
    ''' Applies one color macro to every bound item's set, bracketed by ItemsChangeInit and
    ''' ItemsChangeFinalize, then rebinds the editor.
    ''' </summary>
    Private Sub SetColors(ByVal tp As Layer.ColorMacroEnum)
        Dim cs As ColorSet
        Dim e As New EventArgs
        Dim itemsChangingArgs As PropertyEditor.ItemsChangingEventArgs = Nothing
        Dim itm As Object

        ItemsChangeInit(e, itemsChangingArgs)
        For Each itm In PropertyEditor.BoundItems
            cs = Reflection.GetPropertyValue(itm, PropertyName)
            SetColors(tp, cs)
            Reflection.SetPropertyValue(itm, PropertyName, cs)
        Next
        ItemsChangeFinalize(e, itemsChangingArgs)
        PropertyEditor.UpdateBinding()
    End Sub
    ''' <summary>
    ''' Gives the bound items a sequence of fore colors that starts from the first item's fore
    ''' color. Each item's other three colors are then set by the Auto macro. The first item's alpha
    ''' is used for every item, and with no bound items nothing happens.
    ''' </summary>
    Private Sub SetColorsMultiple(ByVal tp As ColorComponentEnum)
        If PropertyEditor.BoundItemCount = 0 Then Exit Sub

        Dim a As Byte
        Dim cs As ColorSet
        Dim e As New EventArgs
        Dim itemsChangingArgs As PropertyEditor.ItemsChangingEventArgs = Nothing
        Dim hueCounter As Integer
        Dim itmNext As Object
        Dim lightnessCounter As Integer
        Dim maxLightness As Integer
        Dim hueFirst As Integer
        Dim lightnessFirst As Integer
        Dim saturationFirst As Integer

        ItemsChangeInit(e, itemsChangingArgs)
        cs = Reflection.GetPropertyValue(PropertyEditor.BoundItems(0), PropertyName)
        ' GetHSL fills hue, saturation and lightness in that order. maxLightness keeps the
        ' starting saturation so Saturation mode can reset to it.
        Color1.GetHSL(cs.ForeColor, hueCounter, saturationFirst, lightnessFirst)
        hueFirst = hueCounter
        lightnessCounter = lightnessFirst
        maxLightness = saturationFirst
        a = cs.ForeColor.A
        For Each itmNext In PropertyEditor.BoundItems
            cs = Reflection.GetPropertyValue(itmNext, PropertyName)
            ' Sets the color from the current counters before they advance.
            cs.ForeColor = Color1.FromHSL(hueCounter, saturationFirst, lightnessCounter, a)

            Call SetColors(Layer.ColorMacroEnum.Auto, cs)
            Reflection.SetPropertyValue(itmNext, PropertyName, cs)

            ' Each item gets the current counters and then the counters advance, so the first
            ' item keeps the first item's own color. Hue mode adds 30 to the hue for each item,
            ' which gives 12 steps per cycle. With hueFirst 200 the hues run 200, 230, …, 350,
            ' 20, …, 170. On returning to 200, lightnessCounter drops by 10.
            Select Case tp
                Case ColorComponentEnum.Hue
                    hueCounter = hueCounter + 30
                    If hueCounter >= 360 Then hueCounter = hueCounter - 360
                    If hueCounter = hueFirst Then
                        lightnessCounter = lightnessCounter - 10
                    End If
                    If lightnessCounter < 0 Then
                        lightnessCounter = lightnessFirst
                    End If
                ' Luminescence mode lowers lightnessCounter by 10 for each item. With lightnessFirst 45
                ' the values are 45, 35, 25, 15, 5, and then -5 resets to 45 while the hue
                ' moves on by 30.
                Case ColorComponentEnum.Luminescence
                    lightnessCounter = lightnessCounter - 10
                    If lightnessCounter < 0 Then
                        lightnessCounter = lightnessFirst
                        hueCounter = hueCounter + 30
                    End If
                    If hueCounter >= 360 Then hueCounter = hueCounter - 360
                ' Saturation mode lowers saturationFirst by 10 for each item. Below zero it resets to
                ' maxLightness, its starting value, and lightnessCounter drops by 10.
                Case ColorComponentEnum.Saturation
                    saturationFirst = saturationFirst - 10
                    If saturationFirst < 0 Then
                        saturationFirst = maxLightness
                        lightnessCounter = lightnessCounter - 10
                    End If
                    If lightnessCounter < 0 Then
                        lightnessCounter = lightnessFirst
                    End If
            End Select
        Next

        ItemsChangeFinalize(e, itemsChangingArgs)
        PropertyEditor.UpdateBinding()
    End Sub

    ''' <summary>
    ''' Compares the two values with the = operator on Object, resolved when the code runs.
    ''' </summary>
    Protected Overrides Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean
        Return (value1 = value2)
    End Function

    ''' <summary>
    ''' A color button for one color type that edits the bound items through a modal picker dialog.
    ''' </summary>
    Friend Class Button
        Inherits MainClassLibrary.ColorPickerButton

        Friend colorType As ColorSet.ColorTypeEnum
        Friend parentColorSetControl As ColorSetControl
        Friend parentColorSetEditor As ColorSetEditor

        ''' <summary>
        ''' Opening the dialog starts an item change and snapshots the colors, and live picker
        ''' events may change the items while the dialog is open. On OK in non-real-time mode the
        ''' chosen color is applied once. On cancel the snapshot is restored and refreshed. The
        ''' handlers are removed and the snapshot is cleared in every case, before the change and
        ''' the click are finalized.
        ''' </summary>
        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            Using dlg As New ColorSetPickerDialog
                Dim cp As ColorPickerControl
                Dim itemsChangingArgs As PropertyEditor.ItemsChangingEventArgs

                parentColorSetEditor.OnButtonClick(True)

                dlg.StartPosition = FormStartPosition.CenterParent
                If DialogText = "" Then
                    dlg.Text = "Choose: " + MyBase.Text
                Else
                    dlg.Text = DialogText
                End If
                cp = dlg.ColorPickerControl
                cp.DisableAlpha = DisableAlpha

                itemsChangingArgs = New PropertyEditor.ItemsChangingEventArgs(parentColorSetEditor)
                parentColorSetEditor.ItemsChangeInit(e, itemsChangingArgs)
                parentColorSetEditor.SaveColorsBeforeChange()

                AddHandler cp.ColorComponentChanged, AddressOf ColorPicker_ColorComponentChanged
                AddHandler cp.SelectedColorChanged, AddressOf ColorPicker_SelectedColorChanged
                If dlg.ShowDialog(Parent, colorType, parentColorSetEditor, ColorBarBackColor) = DialogResult.OK Then
                    ' In real-time mode the color was already applied by
                    ' ColorPicker_SelectedColorChanged, so nothing more is written here.
                    If Not parentColorSetEditor.SetChangesRealTime Then
                        ' A null selection means no whole color was chosen, for example when the
                        ' items hold mixed values, so no whole color is set.
                        If Not cp.SelectedColorIsNull Then
                            parentColorSetEditor.SetColors(cp.SelectedColor, dlg.ApplyToFlags)
                        End If
                    End If
                Else
                    parentColorSetEditor.RevertColorsWithoutChange(False)
                End If
                RemoveHandler cp.ColorComponentChanged, AddressOf ColorPicker_ColorComponentChanged
                RemoveHandler cp.SelectedColorChanged, AddressOf ColorPicker_SelectedColorChanged
                parentColorSetEditor.savedColors.Clear()
                parentColorSetEditor.ItemsChangeFinalize(e, itemsChangingArgs)
                parentColorSetEditor.OnButtonClick(False)
            End Using
        End Sub
        ''' <summary>
        ''' Component edits are applied only while the picker's color is null, which is the
        ''' mixed-values case. They reach the items regardless of SetChangesRealTime.
        ''' </summary>
        Private Sub ColorPicker_ColorComponentChanged(ByVal sender As Object, ByVal e As ColorComponentChangedArgs)
            Dim cp As ColorPickerControl = sender
            Dim dlg As ColorSetPickerDialog = cp.ParentForm

            If cp.SelectedColorIsNull Then
                parentColorSetEditor.SetColorComponents(e, dlg.ApplyToFlags)
            End If
        End Sub
        Private Sub ColorPicker_SelectedColorChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim cp As ColorPickerControl = sender
            Dim dlg As ColorSetPickerDialog = cp.ParentForm

            ' Whole-color changes are written live only in real-time mode. Otherwise OnClick
            ' writes the final color after OK.
            If parentColorSetEditor.SetChangesRealTime Then
                If Not cp.SelectedColorIsNull Then
                    parentColorSetEditor.SetColors(cp.SelectedColor, dlg.ApplyToFlags)
                End If
            End If
        End Sub

    End Class

End Class
