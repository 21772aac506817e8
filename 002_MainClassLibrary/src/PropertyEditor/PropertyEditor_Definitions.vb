' Defines property-editor controls for a boolean, an action button, a choice from a list, an
' alignment and a color, each deriving from PropertyEditor.Control. Each class creates its input
' control in Init, and its constructor uses that control right after MyBase.New returns, so the
' base constructor must run Init first. Each class reports its value through InputControlValue and
' builds a DataGridViewColumn for grid editing. ValuesMatch compares values taken from different
' bound items, and SetInputControlForMultipleValuesInternal shows a mixed state when they differ.
' ColorPickerButton instead reads and writes the color property of every bound item through
' Reflection, and saves the old colors so a cancelled dialog can restore them.
Imports System.ComponentModel
Imports MainClassLibrary.PropertyEditor

Namespace PropertyEditor

''' <summary>
''' Boolean editor around a MainClassLibrary.Checkbox; every CheckedChanged raises the base
''' InputControl_ValueChanged, and a mixed selection is shown as the Indeterminate state.
''' </summary>
<ToolboxItem(False)>
Public Class CheckBox
    Inherits PropertyEditor.Control

    ''' <summary>
    ''' Stays Nothing until Init runs, so the constructor and every member depend on Init having
    ''' been called by the base constructor.
    ''' </summary>
    Friend checkBox As MainClassLibrary.Checkbox

    Public Overrides ReadOnly Property DataGridViewColumn() As DataGridViewColumn
        Get
            ' The column takes the checkbox's images at the moment it is built, so images changed
            ' later only reach columns created afterwards.
            Return New CheckBoxColumn(Me.LabelText, Me.PropertyName, Me.ToolTipText, Me.ReadOnly, checkBox.CheckedImage, checkBox.UncheckedImage)
        End Get
    End Property

    Public Overrides Property InputControlValue() As Object
        Get
            Return checkBox.Checked
        End Get
        Set(value As Object)
            ' Late-bound conversion from Object; a Nothing value converts to False and unchecks
            ' the box.
            Dim boolValue As Boolean = value
            If boolValue Then
                checkBox.CheckState = CheckState.Checked
            Else
                checkBox.CheckState = CheckState.Unchecked
            End If
        End Set
    End Property

    Protected Overrides Sub Init(args As Object)
        MyBase.Init(args)
        checkBox = New MainClassLibrary.Checkbox()
        Me.InputControl = checkBox
        ' Because the handler is on CheckedChanged, setting InputControlValue in code also raises
        ' InputControl_ValueChanged.
        AddHandler checkBox.CheckedChanged, AddressOf Me.InputControl_ValueChanged
    End Sub

    Public Sub New(parentEditor As PropertyEditor.Container, labelText As String, propertyName As String, Optional toolTipText As String = "", Optional [readOnly] As Boolean = False, Optional buttonCallback As ButtonClickEventHandler = Nothing, Optional buttonImage As Image = Nothing, Optional multipleValueCallback As MultipleValueHandler = Nothing, Optional checkedImage As Image = Nothing, Optional uncheckedImage As Image = Nothing)
        ' No Init arguments are needed, so Nothing is passed as the args object.
        MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)
        checkBox.CheckedImage = checkedImage
        checkBox.UncheckedImage = uncheckedImage
    End Sub

    Protected Overrides Sub SetInputControlForMultipleValuesInternal()
        checkBox.CheckState = CheckState.Indeterminate
    End Sub

    Protected Overrides Function ValuesMatch(value1 As Object, value2 As Object) As Boolean
        ' Both values are converted to Boolean before comparing, so Nothing and False count as a
        ' match.
        Dim boolValue1 As Boolean = value1
        Dim boolValue2 As Boolean = value2
        Return boolValue1 = boolValue2
    End Function
End Class

''' <summary>
''' Action-only control: it edits no property, and its only job is to run the callback given to the
''' constructor when it is clicked.
''' </summary>
<ToolboxItem(False)>
Public Class Button
    Inherits PropertyEditor.Control

    Public ButtonControl As MainClassLibrary.Button
    ''' <summary>
    ''' Kept here rather than handed to the base constructor, which receives Nothing for its own
    ''' button callback.
    ''' </summary>
    Private lButtonCallback As ButtonClickEventHandler

    Private Sub Button_Click(sender As Object, e As EventArgs)
        ' Me is passed both as the sender and as ButtonClickArgs.Control; the callback must not be
        ' Nothing, or Invoke throws on click.
        lButtonCallback.Invoke(Me, New ButtonClickArgs(Me))
    End Sub

    Public Overrides ReadOnly Property DataGridViewColumn() As DataGridViewColumn
        Get
            Return MyBase.DataGridViewColumn()
        End Get
    End Property

    Public Overrides Property InputControlValue() As Object
        Get
            ' There is no value to read; assigning one throws, so callers must not set
            ' InputControlValue on this control.
            Return Nothing
        End Get
        Set(value As Object)
            Throw New NotSupportedException()
        End Set
    End Property

    Private Sub DataGridViewColumn_ButtonClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Sends a grid cell click down the same path as a real click, with a synthetic left-button
        ' MouseEventArgs.
        Button_Click(sender, New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0))
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Detaches the Click handler added in the constructor before the base disposes.
        RemoveHandler ButtonControl.Click, AddressOf Button_Click
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub Init(args As Object)
        MyBase.Init(args)

        ButtonControl = New MainClassLibrary.Button()
        Me.InputControl = ButtonControl
    End Sub

    Public Sub New(parentEditor As PropertyEditor.Container, labelText As String, buttonCallback As ButtonClickEventHandler, Optional toolTipText As String = "", Optional [readOnly] As Boolean = False, Optional buttonImage As Image = Nothing)
        ' An empty label text and an empty property name are passed, so no separate label is
        ' shown; labelText becomes the button's own caption instead.
        MyBase.New(parentEditor, Nothing, "", "", toolTipText, [readOnly], Nothing, Nothing, Nothing)

        ButtonControl.Text = labelText

        lButtonCallback = buttonCallback

        AddHandler ButtonControl.Click, AddressOf Button_Click

        ' With an image and no text the image is centred; with both, for example "Add" plus an
        ' icon, the icon sits on the left and the text on the right.
        If Not buttonImage Is Nothing Then
            If labelText = "" Then
                ButtonControl.ImageAlign = ContentAlignment.MiddleCenter
            Else
                ButtonControl.TextAlign = ContentAlignment.MiddleRight
                ButtonControl.ImageAlign = ContentAlignment.MiddleLeft
            End If
            ButtonControl.Image = buttonImage
        End If
    End Sub

    ''' <summary>
    ''' There is no shared value to show, so the multiple-value and set-value hooks are left empty.
    ''' </summary>
    Protected Overrides Sub SetInputControlForMultipleValuesInternal()
    End Sub

    Protected Overrides Sub SetInputControlValueInternal(value As Object)
    End Sub

    ''' <summary>
    ''' The body is empty, so the function returns the Boolean default, False.
    ''' </summary>
    Protected Overrides Function ValuesMatch(value1 As Object, value2 As Object) As Boolean
    End Function
End Class

''' <summary>
''' Passed to button callbacks; Handled can be set by the callback, but nothing in this file reads
''' it back.
''' </summary>
Public Class ButtonClickArgs
    Inherits EventArgs

    Private lControl As Control
    Private lHandled As Boolean

    Public ReadOnly Property Control() As Control
        Get
            Return lControl
        End Get
    End Property

    Public Property Handled() As Boolean
        Get
            Return lHandled
        End Get
        Set(value As Boolean)
            lHandled = value
        End Set
    End Property

    Public Sub New(control As Control)
        lControl = control
    End Sub
End Class

''' <summary>
''' Drop-down list editor; the item list, the owner-draw callbacks and the item height are packed
''' into the args array and unpacked in Init.
''' </summary>
<ToolboxItem(False)>
Public Class ComboBox
    Inherits PropertyEditor.Control

    Private lComboBox As MainClassLibrary.ComboBox
    Private lDrawItemCallback As DrawItemEventHandler
    Private lMeasureItemCallback As MeasureItemEventHandler

    ''' <summary>
    ''' Returns the same lComboBox instance, typed as the WinForms ComboBox; the event wiring in the
    ''' callback setters goes through this property.
    ''' </summary>
    Public ReadOnly Property ComboBox() As System.Windows.Forms.ComboBox
        Get
            Return Me.lComboBox
        End Get
    End Property

    Public Overrides ReadOnly Property DataGridViewColumn() As DataGridViewColumn
        Get
            Dim column As New ComboBoxColumn(Me.LabelText, Me.PropertyName, Nothing, Me.ToolTipText, Me.ReadOnly)
            ' The column gets a copy of the items present when it is built; a later SetItems or
            ' ClearItems does not change columns already created.
            column.Items.AddRange(Me.lComboBox.Items.Cast(Of Object)().ToArray())

            Return column
        End Get
    End Property

    Public Property DrawItemCallback() As DrawItemEventHandler
        Get
            Return Me.lDrawItemCallback
        End Get
        Set(value As DrawItemEventHandler)
            ' The DrawMode depends on both callbacks: no draw callback gives Normal, a draw
            ' callback alone gives OwnerDrawFixed, and both give OwnerDrawVariable.
            If Me.lDrawItemCallback IsNot value Then
                ' The old handler is removed before the stored callback is replaced, so
                ' ComboBox_DrawItem stays attached at most once.
                If Me.lDrawItemCallback IsNot Nothing Then RemoveHandler ComboBox.DrawItem, AddressOf ComboBox_DrawItem

                Me.lDrawItemCallback = value
                If Me.lDrawItemCallback Is Nothing Then
                    Me.lComboBox.DrawMode = DrawMode.Normal
                Else
                    If Me.lMeasureItemCallback Is Nothing Then
                        Me.lComboBox.DrawMode = DrawMode.OwnerDrawFixed
                    Else
                        Me.lComboBox.DrawMode = DrawMode.OwnerDrawVariable
                    End If

                    AddHandler ComboBox.DrawItem, AddressOf ComboBox_DrawItem
                End If
            End If
        End Set
    End Property

    Public Overrides Property InputControlValue() As Object
        Get
            Return Me.lComboBox.SelectedItem
        End Get
        Set(value As Object)
            Me.lComboBox.SelectedItem = value
        End Set
    End Property

    Public Property MeasureItemCallback() As MeasureItemEventHandler
        Get
            Return Me.lMeasureItemCallback
        End Get
        Set(value As MeasureItemEventHandler)
            ' A measure callback alone still leaves DrawMode Normal; OwnerDrawVariable needs a
            ' draw callback as well, and removing the measure callback drops back to
            ' OwnerDrawFixed or Normal.
            If Not Me.lMeasureItemCallback Is value Then
                If Not Me.lMeasureItemCallback Is Nothing Then RemoveHandler Me.lComboBox.MeasureItem, AddressOf Me.ComboBox_MeasureItem

                Me.lMeasureItemCallback = value
                If Me.lMeasureItemCallback Is Nothing Then
                    If Me.lDrawItemCallback Is Nothing Then
                        Me.lComboBox.DrawMode = DrawMode.Normal
                    Else
                        Me.lComboBox.DrawMode = DrawMode.OwnerDrawFixed
                    End If
                Else
                    If Me.lDrawItemCallback Is Nothing Then
                        Me.lComboBox.DrawMode = DrawMode.Normal
                    Else
                        Me.lComboBox.DrawMode = DrawMode.OwnerDrawVariable
                    End If

                    AddHandler ComboBox.MeasureItem, AddressOf Me.ComboBox_MeasureItem
                End If
            End If
        End Set
    End Property

    Public Sub ClearItems()
        lComboBox.Items.Clear()
    End Sub

    Private Sub ComboBox_DrawItem(sender As Object, e As DrawItemEventArgs)
        lDrawItemCallback.Invoke(sender, e)
    End Sub

    Private Sub ComboBox_MeasureItem(sender As Object, e As MeasureItemEventArgs)
        lMeasureItemCallback.Invoke(sender, e)
    End Sub

    Protected Overrides Sub Init(args As Object)
        MyBase.Init(args)

        lComboBox = New MainClassLibrary.ComboBox()
        lComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        ' The args indexes follow the order of the array built in the constructor: 0 is the items,
        ' 1 the draw callback, 2 the measure callback, 3 the item height.
        If args(0) IsNot Nothing Then
            lComboBox.Items.AddRange(args(0))
        End If
        Dim itemHeight As Integer
        itemHeight = args(3)
        ' Only a positive height is applied; the constructor default of 13 passes this check.
        If itemHeight > 0 Then
            lComboBox.ItemHeight = itemHeight
        End If
        ' The draw callback is set before the measure callback. With both present, the draw setter
        ' first picks OwnerDrawFixed, and the measure setter then sees the draw callback and
        ' switches to OwnerDrawVariable.
        Me.DrawItemCallback = args(1)
        Me.MeasureItemCallback = args(2)
        itemHeight = args(3)
        ' The item height is applied a second time, after the DrawMode changes made by the
        ' callback setters.
        If itemHeight > 0 Then lComboBox.ItemHeight = itemHeight
        lComboBox.DropDownHeight = 200
        Me.InputControl = lComboBox

        ' SelectionChangeCommitted fires only on a user selection, so setting SelectedItem through
        ' InputControlValue does not raise InputControl_ValueChanged.
        AddHandler ComboBox.SelectionChangeCommitted, AddressOf InputControl_ValueChanged
    End Sub

    Public Sub New(parentEditor As PropertyEditor.Container, labelText As String, propertyName As String, Optional toolTipText As String = "", Optional [readOnly] As Boolean = False, Optional buttonCallback As ButtonClickEventHandler = Nothing, Optional buttonImage As Image = Nothing, Optional multipleValueCallback As MultipleValueHandler = Nothing, Optional items As Object = Nothing, Optional drawItemCallback As DrawItemEventHandler = Nothing, Optional measureItemCallback As MeasureItemEventHandler = Nothing, Optional itemHeight As Integer = 13)
        MyBase.New(parentEditor, New Object() {items, drawItemCallback, measureItemCallback, itemHeight}, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)

        Me.ControlUnderLabel = True
    End Sub

    Protected Overrides Sub SetInputControlForMultipleValuesInternal()
        ' A mixed value across bound items is shown as no selection.
        lComboBox.SelectedItem = Nothing
    End Sub

    Public Sub SetItems(items As Object)
        lComboBox.Items.Clear()
        ' Passing Nothing leaves the list empty.
        If items IsNot Nothing Then lComboBox.Items.AddRange(items)
    End Sub

    Protected Overrides Function ValuesMatch(value1 As Object, value2 As Object) As Boolean
        ' Both Nothing counts as a match; if only one is Nothing, the type check below returns
        ' False.
        If value1 Is Nothing AndAlso value2 Is Nothing Then Return True
        Dim t1 = value1?.GetType
        Dim t2 = value2?.GetType
        If t1 IsNot t2 Then Return False
        If t1 Is Nothing Then Return True
        ' Strings and primitives are compared by value, for example "a" with "a" or boxed 3 with
        ' 3; any other type matches only when both are the same instance.
        If t1 Is GetType(String) Then
            Dim string1 As String = value1
            Dim string2 As String = value2
            Return value1 = value2
        ElseIf t1.IsPrimitive Then
            Return value1 = value2
        Else
            Return value1 Is value2
        End If
    End Function
End Class

''' <summary>
''' Alignment editor; the grid column offers every value in Alignment.Combinations as a combo
''' choice.
''' </summary>
<ToolboxItem(False)>
Public Class AlignmentPicker
    Inherits PropertyEditor.Control

    Private alignmentControl As AlignmentControl

    Public Overrides ReadOnly Property DataGridViewColumn() As DataGridViewColumn
        Get
            Dim l = New BindingList(Of Alignment)
            l.AddRange(Alignment.Combinations)
            Return New ComboBoxColumn(Me.LabelText, Me.PropertyName, l, Me.ToolTipText, Me.ReadOnly)
        End Get
    End Property

    Public Overrides Property InputControlValue() As Object
        Get
            Return alignmentControl.Alignment
        End Get
        Set(value As Object)
            alignmentControl.Alignment = value
        End Set
    End Property

    Protected Overrides Sub Init(args As Object)
        MyBase.Init(args)

        alignmentControl = New AlignmentControl
        Me.InputControl = alignmentControl

        ' Every AlignmentChanged from the control reports a value change to the base.
        AddHandler alignmentControl.AlignmentChanged, AddressOf Me.InputControl_ValueChanged
    End Sub

    Public Sub New(parentEditor As PropertyEditor.Container, labelText As String, propertyName As String, Optional toolTipText As String = "", Optional [readOnly] As Boolean = False, Optional buttonCallback As ButtonClickEventHandler = Nothing, Optional buttonImage As Image = Nothing, Optional multipleValueCallback As MultipleValueHandler = Nothing)
        MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)
    End Sub

    Protected Overrides Sub SetInputControlForMultipleValuesInternal()
        ' A mixed alignment across bound items is shown through the control's null alignment.
        Me.alignmentControl.SetNullAlignment()
    End Sub

    Protected Overrides Function ValuesMatch(value1 As Object, value2 As Object) As Boolean
        ' Both values must convert to Alignment, since CType runs on each before the comparison.
        Return CType(value1, Alignment) = CType(value2, Alignment)
    End Function
End Class

''' <summary>
''' Color editor whose button opens a picker dialog and writes the chosen color straight into every
''' bound item's property, rather than only through InputControlValue.
''' </summary>
<ToolboxItem(False)>
Public Class ColorPickerButton
    Inherits Control

    ''' <summary>
    ''' Refers to the nested private Button class below, not to the PropertyEditor.Button class in
    ''' this file.
    ''' </summary>
    Private colorButton As Button
    ''' <summary>
    ''' Holds each bound item's color from before the dialog opened, keyed by the item; it is filled
    ''' when the dialog opens and cleared when it closes.
    ''' </summary>
    Private savedColors As New Dictionary(Of Object, Color)

    Public Property ColorBarBackColor As Color
        Get
            Return Me.colorButton.ColorBarBackColor
        End Get
        Set(value As Color)
            Me.colorButton.ColorBarBackColor = value
        End Set
    End Property

    Public Property DisableAlpha As Boolean
        Get
            Return Me.colorButton.DisableAlpha
        End Get
        Set(ByVal value As Boolean)
            Me.colorButton.DisableAlpha = value
        End Set
    End Property

    Public Overrides ReadOnly Property DataGridViewColumn As System.Windows.Forms.DataGridViewColumn
        Get
            Return New ColorColumn(Me.LabelText, Me.PropertyName, Me.ToolTipText, Me.ReadOnly, Me.DisableAlpha, Me.ColorBarBackColor)
        End Get
    End Property

    Public Overrides Property InputControlValue As Object
        Get
            Return Me.colorButton.SelectedColor
        End Get
        Set(value As Object)
            Me.colorButton.SelectedColor = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False here; an override returning True makes each SelectedColorChanged write to the
    ''' items while the dialog is still open.
    ''' </summary>
    Protected Overridable ReadOnly Property SetChangesRealTime As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Merges color components across all bound items; a component that differs between any two
    ''' items becomes -1. For example, (255,10,20,30) and (255,10,99,30) give Alpha 255, Red 10,
    ''' Green -1, Blue 30. With no bound items the result is empty.
    ''' </summary>
    Private Function GetComponents() As Dictionary(Of ColorComponentEnum, Integer)
        Dim c As Color = Nothing
        Dim red As Integer
        Dim green As Integer
        Dim blue As Integer

        Dim result As New Dictionary(Of ColorComponentEnum, Integer)
        Dim firstValue = True
        For Each itm In Me.PropertyEditor.BoundItems
            If firstValue Then
                ' propertyInfo is filled from the first item only when it has not been set yet,
                ' and OnPropertyInfoSet is then told about that item.
                If Me.propertyInfo Is Nothing Then
                    Me.propertyInfo = Reflection.GetPropertyInfo(itm, Me.PropertyName)
                    Me.OnPropertyInfoSet(itm)
                End If

                c = Reflection.GetPropertyValue(itm, Me.PropertyName)
                result.Add(ColorComponentEnum.Alpha, c.A)
                result.Add(ColorComponentEnum.Red, c.R)
                result.Add(ColorComponentEnum.Green, c.G)
                result.Add(ColorComponentEnum.Blue, c.B)
                ' The HSL entries start at 0 and are passed with c to Color1.GetHSL, in the same
                ' order as the Hue, Saturation and Luminescence keys.
                result.Add(ColorComponentEnum.Hue, 0)
                result.Add(ColorComponentEnum.Saturation, 0)
                result.Add(ColorComponentEnum.Luminescence, 0)
                Color1.GetHSL(c, result(ColorComponentEnum.Hue), result(ColorComponentEnum.Saturation), result(ColorComponentEnum.Luminescence))

                firstValue = False
            Else
                c = Reflection.GetPropertyValue(itm, Me.PropertyName)
                ' Once an entry is -1 it stays -1, because no real component value equals -1.
                If result(ColorComponentEnum.Alpha) <> c.A Then
                    result(ColorComponentEnum.Alpha) = -1
                End If
                If result(ColorComponentEnum.Red) <> c.R Then
                    result(ColorComponentEnum.Red) = -1
                End If
                If result(ColorComponentEnum.Green) <> c.G Then
                    result(ColorComponentEnum.Green) = -1
                End If
                If result(ColorComponentEnum.Blue) <> c.B Then
                    result(ColorComponentEnum.Blue) = -1
                End If
                ' For later items the three GetHSL outputs land in the locals red, green and blue,
                ' and are compared with the first item's Hue, Saturation and Luminescence in that
                ' order.
                Color1.GetHSL(c, red, green, blue)
                If result(ColorComponentEnum.Hue) <> red Then
                    result(ColorComponentEnum.Hue) = -1
                End If
                If result(ColorComponentEnum.Saturation) <> green Then
                    result(ColorComponentEnum.Saturation) = -1
                End If
                If result(ColorComponentEnum.Luminescence) <> blue Then
                    result(ColorComponentEnum.Luminescence) = -1
                End If
            End If
        Next

        Return result
    End Function

    Protected Overrides Sub Init(args As Object)
        MyBase.Init(args)

        Me.colorButton = New Button(Me)
        Me.InputControl = Me.colorButton
    End Sub

    Public Sub New(parentEditor As PropertyEditor.Container, labelText As String, propertyName As String, Optional toolTipText As String = "", Optional [readOnly] As Boolean = False, Optional disableAlpha As Boolean = False, Optional colorBarBackColor As Color = Nothing)
        MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], Nothing, Nothing, Nothing)

        ' Only a color other than the Color default (Nothing) replaces the button's own bar color.
        If colorBarBackColor <> Nothing Then Me.colorButton.ColorBarBackColor = colorBarBackColor
        Me.colorButton.DisableAlpha = disableAlpha
        ' With an empty label, DialogText stays unset and OnClick builds the title from the
        ' button's Text instead.
        If labelText <> "" Then Me.colorButton.DialogText = "Choose: " + labelText
    End Sub

    Protected Overridable Sub RevertColorsWithoutChange()
        For Each kvp In Me.savedColors
            ' Writes each saved color back to its item, which undoes any changes made while the
            ' dialog was open.
            Reflection.SetPropertyValue(kvp.Key, Me.PropertyName, kvp.Value)
        Next
    End Sub

    Private Sub SaveColorsBeforeChange()
        For Each itm In Me.PropertyEditor.BoundItems
            ' Dictionary.Add throws on a duplicate key, so savedColors must be empty on entry;
            ' OnClick clears it after every dialog.
            Me.savedColors.Add(itm, Reflection.GetPropertyValue(itm, Me.PropertyName))
        Next
    End Sub

    Protected Overrides Sub SetInputControlForMultipleValuesInternal()
        Me.colorButton.SelectedColorIsNull = True
    End Sub

    Protected Overridable Sub SetColorComponents(e As ColorComponentChangedArgs)
        ' An event that reports no valid component type changes nothing.
        If e.ValidChangedComponentTypes = ColorComponentTypeEnum.None Then Exit Sub

        ' Each item is updated separately, so components the event does not change keep that
        ' item's own values.
        For Each itm In Me.PropertyEditor.BoundItems
            Me.SetColorComponentsSingle(itm, e)
        Next
    End Sub

    Private Sub SetColorComponentsSingle(itm As Object, e As ColorComponentChangedArgs)
        Dim c As Color = Reflection.GetPropertyValue(itm, Me.PropertyName)
        Dim newColor As Color

        ' ARGB is checked before AHSL, so if both flags are set the ARGB path wins. Negative
        ' values mean unchanged; for example, item (255,10,20,30) with Red 200 and Green -1
        ' becomes (255,200,20,30).
        If (e.ValidChangedComponentTypes And ColorComponentTypeEnum.ARGB) <> 0 Then
            Dim components As New Dictionary(Of ColorComponentEnum, Integer)
            components.Add(ColorComponentEnum.Alpha, c.A)
            components.Add(ColorComponentEnum.Red, c.R)
            components.Add(ColorComponentEnum.Green, c.G)
            components.Add(ColorComponentEnum.Blue, c.B)
            For Each itm2 In e.ChangedComponents
                If itm2.Value >= 0 Then components(itm2.Key) = itm2.Value
            Next

            newColor = Color.FromArgb(CInt(components(ColorComponentEnum.Alpha)), CInt(components(ColorComponentEnum.Red)), CInt(components(ColorComponentEnum.Green)), CInt(components(ColorComponentEnum.Blue)))
        ElseIf (e.ValidChangedComponentTypes And ColorComponentTypeEnum.AHSL) <> 0 Then
            Dim components As New Dictionary(Of ColorComponentEnum, Integer)
            components.Add(ColorComponentEnum.Alpha, c.A)
            components.Add(ColorComponentEnum.Hue, 0)
            components.Add(ColorComponentEnum.Saturation, 0)
            components.Add(ColorComponentEnum.Luminescence, 0)
            ' The item's current hue, saturation and luminescence are taken first, so that only
            ' non-negative changed components replace them before the color is rebuilt.
            Color1.GetHSL(c, components(ColorComponentEnum.Hue), components(ColorComponentEnum.Saturation), components(ColorComponentEnum.Luminescence))
            For Each itm2 In e.ChangedComponents
                If itm2.Value >= 0 Then components(itm2.Key) = itm2.Value
            Next

            newColor = Color1.FromHSL(components(ColorComponentEnum.Hue), components(ColorComponentEnum.Saturation), components(ColorComponentEnum.Luminescence), components(ColorComponentEnum.Alpha))
        End If

        Reflection.SetPropertyValue(itm, Me.PropertyName, newColor)
    End Sub

    Protected Overridable Sub SetColors(c As Color)
        For Each itm In Me.PropertyEditor.BoundItems
            ' Gives every bound item the same color, unlike SetColorComponentsSingle, which keeps
            ' each item's unchanged components.
            Reflection.SetPropertyValue(itm, Me.PropertyName, c)
        Next
    End Sub

    Protected Overrides Function ValuesMatch(value1 As Object, value2 As Object) As Boolean
        ' Late-bound equality on the two boxed values.
        Return value1 = value2
    End Function

    Private Class Button
        Inherits MainClassLibrary.ColorPickerButton

        ''' <summary>
        ''' The owning editor; the dialog works through its bound items, saved colors and change
        ''' bracketing.
        ''' </summary>
        Private parentColorPicker As ColorPickerButton

        Public Sub New(prnt As ColorPickerButton)
            Me.parentColorPicker = prnt
        End Sub

        ''' <summary>
        ''' The picker starts from the components the bound items share. A whole color is written
        ''' on OK, or at once in real-time mode; Cancel restores each item's saved color.
        ''' </summary>
        Protected Overrides Sub OnClick(e As EventArgs)
            Using dlg As New ColorPickerDialog
                Dim cp As ColorPickerControl = dlg.ColorPickerControl
                Dim itemsChangingArgs As ItemsChangingEventArgs = Nothing

                dlg.Text = If(Me.DialogText = "", "Choose: " + Me.Text, Me.DialogText)
                cp.DisableAlpha = Me.DisableAlpha
                cp.BarBackColor = Me.ColorBarBackColor
                cp.SetComponents(Me.parentColorPicker.GetComponents(), True)

                ' ItemsChangeInit and ItemsChangeFinalize bracket all writes that happen during
                ' the dialog.
                Me.parentColorPicker.ItemsChangeInit(e, itemsChangingArgs)
                ' Colors are saved before the change handlers are attached, so the snapshot holds
                ' the values from before any real-time or per-component write.
                Me.parentColorPicker.SaveColorsBeforeChange()
                AddHandler cp.ColorComponentChanged, AddressOf ColorPicker_ColorComponentChanged
                AddHandler cp.SelectedColorChanged, AddressOf ColorPicker_SelectedColorChanged
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    If Not cp.SelectedColorIsNull Then
                        ' In real-time mode the items already hold the color from
                        ' SelectedColorChanged, so they are written here only when that mode is
                        ' off.
                        If Not Me.parentColorPicker.SetChangesRealTime Then Me.parentColorPicker.SetColors(cp.SelectedColor)
                        Me.SelectedColor = cp.SelectedColor
                    End If
                Else
                    ' Any result other than OK restores the saved colors, including writes made
                    ' while the dialog was open.
                    Me.parentColorPicker.RevertColorsWithoutChange()
                End If
                RemoveHandler cp.ColorComponentChanged, AddressOf ColorPicker_ColorComponentChanged
                RemoveHandler cp.SelectedColorChanged, AddressOf ColorPicker_SelectedColorChanged
                ' Emptied so that the next SaveColorsBeforeChange can Add every item again without
                ' duplicate keys.
                Me.parentColorPicker.savedColors.Clear()
                Me.parentColorPicker.ItemsChangeFinalize(e, itemsChangingArgs)
            End Using
        End Sub

        Private Sub ColorPicker_ColorComponentChanged(sender As Object, e As ColorComponentChangedArgs)
            Dim ctrl As ColorPickerControl = sender

            ' Per-component writes happen only while the control reports BaseColorIsNull; each
            ' bound item then keeps its own values for the components the event leaves negative.
            If ctrl.BaseColorIsNull Then
                Me.parentColorPicker.SetColorComponents(e)
            End If
        End Sub

        Private Sub ColorPicker_SelectedColorChanged(sender As Object, e As EventArgs)
            Dim ctrl As ColorPickerControl = sender

            ' A null selection is never written, even in real-time mode.
            If Me.parentColorPicker.SetChangesRealTime AndAlso Not ctrl.SelectedColorIsNull Then
                Me.parentColorPicker.SetColors(ctrl.SelectedColor)
            End If
        End Sub
    End Class

End Class

End Namespace
