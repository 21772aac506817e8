' Property-editor controls, each a subclass of PropertyEditor.Control that wraps one WinForms
' input: a folder path text box with a browse button, a font family combo, a font style picker, a
' list box, a multi-check box and a numeric text box. Each subclass builds its inner control in
' Init, registers it as InputControl and hooks one of its events to InputControl_ValueChanged, or
' to a local handler in the list box's case. Several constructors touch the inner control right
' after MyBase.New, so they rely on the base constructor having already run Init.
' InputControlValue maps the edited value to the inner control, and
' SetInputControlForMultipleValuesInternal sets the state shown when bound items disagree.
' ValuesMatch decides equality for each value type. ItemsChangingEventArgs is standalone event
' data carrying a control, a cancel flag and a message.
Imports System.ComponentModel

Namespace PropertyEditor

#Region "Folder Browser"

    ''' <summary>
    ''' Edits a directory path as text, checks the path on Validating, and offers a browse button
    ''' that opens a FolderBrowserDialog; the button image is the folder icon passed to the base
    ''' constructor.
    ''' </summary>
    <ToolboxItem(False)>
    Public Class FolderBrowser
        Inherits PropertyEditor.Control
        ''' <summary>
        ''' Created in Init. Its Validated event reports the change, and its Validating event runs
        ''' the path check, so a change is reported only once the check has passed.
        ''' </summary>
        Protected textBox As MainClassLibrary.ValidatingTextBox

        Public Overrides ReadOnly Property DataGridViewColumn As DataGridViewColumn
            Get
                ' A new column is built on every read, carrying this control's label, property
                ' name, tooltip, read-only state and button image.
                Return New FolderBrowserColumn(LabelText, PropertyName, ToolTipText, [ReadOnly], ButtonImage)
            End Get
        End Property

        Public Overrides Property InputControlValue As Object
            Get
                Return textBox.Text
            End Get
            Set(value As Object)
                ' The Object is converted to String implicitly. Assigning Nothing to a TextBox's
                ' Text leaves it empty.
                textBox.Text = value
            End Set
        End Property

        Public Overrides Property [ReadOnly] As Boolean
            Get
                Return textBox.ReadOnly
            End Get
            Set(Value As Boolean)
                ' Keeps the browse button in step with the text box, so a read-only editor cannot
                ' change the folder by typing or by browsing. The HasButton guard covers the case
                ' where no button exists.
                If HasButton Then lButton.Enabled = Not Value
                textBox.ReadOnly = Value
            End Set
        End Property

        Protected Overridable Sub Button_Click(sender As Object, e As ButtonClickArgs)
            Using fdb As New FolderBrowserDialog
                ' The current text is used as the starting folder only when it names an existing
                ' directory; otherwise the dialog opens at its own default location.
                If System.IO.Directory.Exists(textBox.Text) Then
                    fdb.SelectedPath = textBox.Text
                End If
                fdb.Description = "Browse for folder for " + PropertyName + ": "
                ' Cancelling the dialog leaves the text unchanged.
                If fdb.ShowDialog(Me) = DialogResult.OK Then
                    InputControlValue = fdb.SelectedPath
                End If
            End Using
        End Sub

        Protected Overrides Sub Init(args As Object)
            ' Base Init runs first, then the text box is created, shown under the label and
            ' registered as the input control before its events are wired.
            MyBase.Init(args)
            textBox = New MainClassLibrary.ValidatingTextBox

            lControlUnderLabel = True
            InputControl = textBox

            AddHandler textBox.Validated, AddressOf Me.InputControl_ValueChanged
            AddHandler textBox.Validating, AddressOf Me.TextBox_Validating
        End Sub

        Public Sub New(parentEditor As Container, labelText As String, propertyName As String,
                        Optional toolTipText As String = "", Optional [readOnly] As Boolean = False, Optional multipleValueCallback As Control.MultipleValueHandler = Nothing)
            ' Init needs no arguments, so Nothing is passed for args. No button callback is passed
            ' here because the next line sets one bound to Button_Click.
            MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], Nothing, My.Resources.Icon16_Folder, multipleValueCallback)
            ' Because Button_Click is Overridable, a subclass override becomes the handler through
            ' this delegate.
            ButtonCallback = New ButtonClickEventHandler(AddressOf Button_Click)
        End Sub

        Protected Overridable Sub TextBox_Validating(sender As Object, e As ValidatingEventArgs)
            ' While the base class flags input changes as ignored, any text passes without a path
            ' check.
            If lIgnoreInputControlChange Then Exit Sub
            Dim msg As String = ""
            ' On failure PathIsValid fills msg with the reason. Setting e.Cancel rejects the new
            ' text, and e.Message carries the reason.
            If Not IO1.DirectoryInfo.PathIsValid(e.NewValue, True, msg) Then
                e.Cancel = True
                e.Message = "Directory path not valid: " + msg
                Exit Sub
            End If
        End Sub

        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' The button is enabled only when the box is editable and at least one item is bound.
            ' For example, with zero bound items it stays disabled even if the box is not
            ' read-only.
            lButton.Enabled = Not textBox.ReadOnly AndAlso Me.PropertyEditor.BoundItemCount > 0
            ' Placeholder text shown when the bound items hold different paths.
            textBox.Text = "< multiple >"
        End Sub

        Protected Overrides Sub SetInputControlValueInternal(value As Object)
            lButton.Enabled = Not textBox.ReadOnly AndAlso Me.PropertyEditor.BoundItemCount > 0
            textBox.Text = value
            ' Puts the caret after the last character of the new text.
            textBox.SelectionStart = textBox.Text.Length
        End Sub

        ''' <summary>
        ''' Both values become Strings, and VB's string = treats Nothing and "" as equal, so an
        ''' unset path matches an empty one.
        ''' </summary>
        Protected Overrides Function ValuesMatch(value1 As Object, value2 As Object) As Boolean
            Dim val1 As String = value1
            Dim val2 As String = value2
            Return val1 = val2
        End Function

    End Class

#End Region

    ''' <summary>
    ''' Picks a font family from a ComboBoxFontFamily. The value is the selected FontFamily object.
    ''' </summary>
    <ToolboxItem(False)>
    Public Class FontFamilyPicker
        Inherits PropertyEditor.Control

        Dim comboBox As ComboBoxFontFamily

        Public Overrides ReadOnly Property DataGridViewColumn As DataGridViewColumn
            Get
                ' The column gets a copy of the combo's items as they are at the moment the column
                ' is requested.
                Dim column As New ComboBoxColumn(LabelText, PropertyName, Nothing, ToolTipText, [ReadOnly])
                column.Items.AddRange(comboBox.Items.Cast(Of Object).ToArray())
                Return column
            End Get
        End Property

        Public Overrides Property InputControlValue() As Object
            Get
                Return comboBox.SelectedItem
            End Get
            Set(value As Object)
                comboBox.SelectedItem = value
            End Set
        End Property

        Protected Overrides Sub Init(args As Object)
            MyBase.Init(args)
            comboBox = New ComboBoxFontFamily
            InputControl = comboBox
            ' SelectionChangeCommitted fires only for user choices, not when SelectedItem is set
            ' from code, so setting the value programmatically reports no change.
            AddHandler comboBox.SelectionChangeCommitted, AddressOf Me.InputControl_ValueChanged
        End Sub

        Public Sub New(parentEditor As Container, labelText As String, propertyName As String,
            Optional toolTipText As String = "", Optional [readOnly] As Boolean = False,
            Optional buttonCallback As ButtonClickEventHandler = Nothing, Optional buttonImage As Image = Nothing, Optional multipleValueCallback As Control.MultipleValueHandler = Nothing)
            MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)
        End Sub

        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' Clears the selection, leaving the combo blank when bound items disagree.
            comboBox.SelectedItem = Nothing
        End Sub

        Protected Overrides Function ValuesMatch(value1 As Object, value2 As Object) As Boolean
            Dim val1 As System.Drawing.FontFamily = value1
            Dim val2 As System.Drawing.FontFamily = value2
            ' Compares by family name, so two separate FontFamily objects for the same family
            ' match.
            If val1 Is Nothing OrElse val2 Is Nothing Then Return val1 Is val2
            Return val1.Name = val2.Name
        End Function

    End Class

    ''' <summary>
    ''' Edits a FontStyle value through a FontStyleControl and reports changes on its
    ''' FontStyleChanged event.
    ''' </summary>
    <ToolboxItem(False)>
    Public Class FontStylePicker
        Inherits PropertyEditor.Control
        Dim styleControl As FontStyleControl

        Public Overrides ReadOnly Property DataGridViewColumn As DataGridViewColumn
            Get
                ' A new column is built on every read, with the same label, property, tooltip,
                ' read-only and image values as the control.
                Return New FontStyleColumn(LabelText, PropertyName, ToolTipText, [ReadOnly], ButtonImage)
            End Get
        End Property

        Public Overrides Property InputControlValue As Object
            Get
                Return styleControl.SelectedFontStyle
            End Get
            Set(value As Object)
                styleControl.SelectedFontStyle = value
            End Set
        End Property

        Protected Overrides Sub Init(args As Object)
            MyBase.Init(args)
            styleControl = New FontStyleControl
            InputControl = styleControl

            AddHandler styleControl.FontStyleChanged, AddressOf Me.InputControl_ValueChanged
        End Sub

        Public Sub New(parentEditor As Container, labelText As String, propertyName As String,
            Optional toolTipText As String = "", Optional [readOnly] As Boolean = False,
            Optional buttonCallback As ButtonClickEventHandler = Nothing, Optional buttonImage As Image = Nothing, Optional multipleValueCallback As Control.MultipleValueHandler = Nothing)
            MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)
        End Sub

        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' When bound items differ, the picker shows Regular rather than a blank state.
            styleControl.SelectedFontStyle = FontStyle.Regular
        End Sub

        Protected Overrides Function ValuesMatch(value1 As Object, value2 As Object) As Boolean
            Dim val1 As System.Drawing.FontStyle = value1
            Dim val2 As System.Drawing.FontStyle = value2
            ' FontStyle is a flags enum compared as one whole value, so Bold Or Italic does not
            ' match Bold. Nothing converts to 0, which is Regular.
            Return val1 = val2
        End Function

    End Class


    ''' <summary>
    ''' Event data holding the control given at construction, read-only afterwards, plus a Cancel
    ''' flag and a Message that a handler can set.
    ''' </summary>
    Public Class ItemsChangingEventArgs
        Inherits EventArgs

        Private lCancel As Boolean
        Private lControl As Control
        Private lMessage As String

        Public Property Cancel As Boolean
            Get
                Return lCancel
            End Get
            Set(value As Boolean)
                lCancel = value
            End Set
        End Property

        Public ReadOnly Property Control As Control
            Get
                Return lControl
            End Get
        End Property


        Public Property Message As String
            Get
                Return lMessage
            End Get
            Set(value As String)
                lMessage = value
            End Set
        End Property

        Public Sub New(control As Control)
            lControl = control
        End Sub

    End Class

    ''' <summary>
    ''' Shows the items of a collection value in a list box, with optional owner drawing through
    ''' callbacks. The button is enabled only while an item is selected, and the list is never
    ''' read-only.
    ''' </summary>
    <ToolboxItem(False)>
    Public Class ListBox
        Inherits PropertyEditor.Control

        Protected listBox As System.Windows.Forms.ListBox

        Private lDrawItemCallback As DrawItemEventHandler
        ''' <summary>
        ''' DrawMode follows both callbacks: neither set gives Normal, a draw callback alone gives
        ''' OwnerDrawFixed, and draw plus measure gives OwnerDrawVariable. Assigning the same
        ''' delegate again does nothing, and the old handler is detached before the field changes,
        ''' so DrawItem is never subscribed twice.
        ''' </summary>
        Public Property DrawItemCallback() As DrawItemEventHandler
            Get
                Return lDrawItemCallback
            End Get
            Set(value As DrawItemEventHandler)
                If lDrawItemCallback Is value Then Exit Property
                If Not lDrawItemCallback Is Nothing Then
                    ' This removes the earlier subscription because delegates to the same method
                    ' on the same instance compare equal.
                    RemoveHandler listBox.DrawItem, AddressOf ComboBox_DrawItem
                End If

                lDrawItemCallback = value

                If lDrawItemCallback Is Nothing Then
                    listBox.DrawMode = DrawMode.Normal
                Else
                    If lMeasureItemCallback Is Nothing Then
                        listBox.DrawMode = DrawMode.OwnerDrawFixed
                    Else
                        listBox.DrawMode = DrawMode.OwnerDrawVariable
                    End If
                    AddHandler listBox.DrawItem, AddressOf ComboBox_DrawItem
                End If
            End Set
        End Property

        Public Overrides Property InputControlValue As Object
            Get
                ' Returns the live Items collection, so callers see later changes to the list.
                ' Values come in through SetInputControlValueInternal, not through this setter.
                Return listBox.Items
            End Get
            Set(value As Object)
                Throw New NotSupportedException
            End Set
        End Property

        Private lMeasureItemCallback As MeasureItemEventHandler
        ''' <summary>
        ''' Mirrors DrawItemCallback. With a measure callback but no draw callback the mode stays
        ''' Normal. If a draw callback arrives later, its setter finds the measure callback and
        ''' switches to OwnerDrawVariable.
        ''' </summary>
        Public Property MeasureItemCallback() As MeasureItemEventHandler
            Get
                Return lMeasureItemCallback
            End Get
            Set(value As MeasureItemEventHandler)
                If lMeasureItemCallback Is value Then Exit Property
                If Not lMeasureItemCallback Is Nothing Then
                    RemoveHandler listBox.MeasureItem, AddressOf ComboBox_MeasureItem
                End If
                lMeasureItemCallback = value
                If lMeasureItemCallback Is Nothing Then
                    If lDrawItemCallback Is Nothing Then
                        listBox.DrawMode = DrawMode.Normal
                    Else
                        listBox.DrawMode = DrawMode.OwnerDrawFixed
                    End If

                Else
                    If lDrawItemCallback Is Nothing Then
                        listBox.DrawMode = DrawMode.Normal
                    Else
                        listBox.DrawMode = DrawMode.OwnerDrawVariable
                    End If
                    AddHandler listBox.MeasureItem, AddressOf ComboBox_MeasureItem
                End If
            End Set
        End Property

        Public Property SelectedItem As Object
            Get
                Return listBox.SelectedItem
            End Get
            Set(value As Object)
                listBox.SelectedItem = value
            End Set
        End Property

        ''' <summary>
        ''' Reports False and ignores assignments, matching the False that the constructor always
        ''' passes to the base class.
        ''' </summary>
        Public Overrides Property [ReadOnly] As Boolean
            Get
                Return False
            End Get
            Set(Value As Boolean)
            End Set
        End Property

        Private Sub ComboBox_DrawItem(sender As Object, e As DrawItemEventArgs)
            ' Runs only while lDrawItemCallback is set, because the handler is attached only then.
            lDrawItemCallback.Invoke(sender, e)
        End Sub

        Private Sub ComboBox_MeasureItem(sender As Object, e As MeasureItemEventArgs)
            lMeasureItemCallback.Invoke(sender, e)
        End Sub

        Protected Overrides Sub Init(args As Object)
            MyBase.Init(args)
            ' Uses the wheel-handling subclass defined at the end of this class, with a starting
            ' height of 100.
            listBox = New ListBoxWithWheelHandler
            listBox.Height = 100
            'args(0) = items To add to the list.
            'args(1) = Draw Item Callback
            'args(2) = Measure Item Callback
            'args(3) = iteHeight property value for listbox.
            'If arg(0) is Nothing then no default list is added to the list box.
            If Not args(0) Is Nothing Then
                listBox.Items.AddRange(args(0))
            End If

            'IMPORTANT: Do this after adding the ComboBox items
            'Otherwise it will not find a DrawItem or MeasureItem
            'Call back.
            DrawItemCallback = args(1)
            MeasureItemCallback = args(2)

            Dim itemHeight As Integer
            ' args(3) is converted to Integer. A value of 0 or less keeps the list box's own
            ' ItemHeight, and the constructor's default is 13.
            itemHeight = args(3)
            If itemHeight > 0 Then listBox.ItemHeight = itemHeight

            lControlUnderLabel = True
            InputControl = listBox

            ' Selection changes only toggle the button; the list raises no value-change
            ' notification of its own.
            AddHandler listBox.SelectedIndexChanged, AddressOf Me.SelectedItem_Changed
        End Sub

        Public Sub New(parentEditor As Container, labelText As String, propertyName As String,
                       Optional toolTipText As String = "", Optional buttonCallback As ButtonClickEventHandler = Nothing, Optional buttonImage As Image = Nothing, Optional multipleValueCallback As Control.MultipleValueHandler = Nothing,
                       Optional items() As Object = Nothing, Optional drawItemCallback As DrawItemEventHandler = Nothing, Optional measureItemCallback As MeasureItemEventHandler = Nothing,
                       Optional itemHeight As Integer = 13)
            ' Packs the list arguments into args in the order Init reads them: items, draw
            ' callback, measure callback, item height.
            MyBase.New(parentEditor, New Object() {items, drawItemCallback, measureItemCallback, itemHeight}, labelText, propertyName, toolTipText, False, buttonCallback, buttonImage, multipleValueCallback)
            ' The button starts disabled until an item is selected.
            If HasButton Then lButton.Enabled = False
        End Sub

        Private Sub SelectedItem_Changed(sender As Object, e As System.EventArgs)
            ' SelectedIndex is -1 when nothing is selected, which disables the button.
            If HasButton Then lButton.Enabled = listBox.SelectedIndex > -1
        End Sub

        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' An empty list stands for mixed values.
            listBox.Items.Clear()
        End Sub

        ''' <summary>
        ''' The button is disabled and the list is refilled from scratch on every call. Nothing, or
        ''' a value that is not enumerable, leaves the list empty.
        ''' </summary>
        Protected Overrides Sub SetInputControlValueInternal(value As Object)
            If HasButton Then
                lButton.Enabled = False
            End If
            listBox.Items.Clear()

            If value Is Nothing Then Exit Sub

            Dim valueObjectType As System.Type = value.GetType

            ' Arrays go in directly, an IList is copied by index, and any other IEnumerable is
            ' first gathered into an ArrayList. An empty IList gives items(0 To -1), a zero-length
            ' array, so nothing is added. A String is IEnumerable, so "ab" lists the characters a
            ' and b.
            If valueObjectType.IsArray() Then
                listBox.Items.AddRange(value)
            ElseIf GetType(System.Collections.IList).IsAssignableFrom(valueObjectType) Then
                Dim valueList As System.Collections.IList = value
                Dim items(0 To valueList.Count - 1) As Object
                For i As Integer = 0 To valueList.Count - 1
                    items(i) = valueList.Item(i)
                Next
                listBox.Items.AddRange(items)
            ElseIf GetType(System.Collections.IEnumerable).IsAssignableFrom(valueObjectType) Then
                Dim valueList As New ArrayList
                For Each item1 As Object In value
                    valueList.Add(item1)
                Next
                Dim items(0 To valueList.Count - 1) As Object
                For i As Integer = 0 To valueList.Count - 1
                    items(i) = valueList.Item(i)
                Next
                listBox.Items.AddRange(items)
            End If

        End Sub

        Protected Overrides Function ValuesMatch(value1 As Object, value2 As Object) As Boolean
        End Function

        ''' <summary>
        ''' Mouse wheel messages go first to ControlExtensions.PreProcessMouseWheelMsg. Only when
        ''' that returns False does the list box take focus and scroll as normal; all other messages
        ''' pass straight through.
        ''' </summary>
        Private Class ListBoxWithWheelHandler
            Inherits System.Windows.Forms.ListBox
            Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
                Select Case CType(m.Msg, WM_MessageEnum)
                    Case WM_MessageEnum.MouseWheel
                        If Not ControlExtensions.PreProcessMouseWheelMsg(Me, m) Then
                            Me.Focus()
                            MyBase.WndProc(m)
                        End If
                    Case Else
                        MyBase.WndProc(m)
                End Select
            End Sub

        End Class

    End Class

#Region "MultiCheckBoxControl"

    ''' <summary>
    ''' Edits a set of selected items through a MainClassLibrary.MultiCheckBoxControl. The value is
    ''' its SelectedItems.
    ''' </summary>
    <ToolboxItem(False)>
    Public Class MultiCheckBoxControl
        Inherits PropertyEditor.Control

        Friend multiCheckBoxControl As MainClassLibrary.MultiCheckBoxControl

        Public Overrides ReadOnly Property DataGridViewColumn As DataGridViewColumn
            Get
                ' Passes True where the other columns in this file pass [ReadOnly], and no button
                ' callback or image.
                Return New TextBoxColumn(LabelText, PropertyName, ToolTipText, True, Nothing, Nothing)
            End Get
        End Property

        Public Overrides Property InputControlValue As Object
            Get
                Return multiCheckBoxControl.SelectedItems
            End Get
            Set(value As Object)
                multiCheckBoxControl.SelectedItems = value
            End Set
        End Property

        Protected Overrides Sub Init(args As Object)
            MyBase.Init(args)
            lControlUnderLabel = True
            multiCheckBoxControl = New MainClassLibrary.MultiCheckBoxControl
            InputControl = multiCheckBoxControl

            ' Any change to the checked items is reported through InputControl_ValueChanged.
            AddHandler multiCheckBoxControl.SelectedItemsChanged, AddressOf Me.InputControl_ValueChanged
        End Sub

        Public Sub New(parentEditor As Container, labelText As String, propertyName As String, values As IEnumerable,
                       Optional toolTipText As String = "", Optional [readOnly] As Boolean = False,
                       Optional buttonCallback As ButtonClickEventHandler = Nothing, Optional buttonImage As Image = Nothing, Optional multipleValueCallback As Control.MultipleValueHandler = Nothing)
            MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)
            ' The choices are loaded after the base constructor, which requires Init to have
            ' already created the inner control.
            multiCheckBoxControl.SetItems(values)
        End Sub

        Public Sub New(parentEditor As Container, labelText As String, propertyName As String, values As IEnumerable, names As IEnumerable(Of String),
                       Optional toolTipText As String = "", Optional [readOnly] As Boolean = False,
                       Optional buttonCallback As ButtonClickEventHandler = Nothing, Optional buttonImage As Image = Nothing, Optional multipleValueCallback As Control.MultipleValueHandler = Nothing)
            MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)
            ' This overload also passes display names alongside the values.
            multiCheckBoxControl.SetItems(values, names)
        End Sub

        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' Nothing is used for the mixed-value state.
            multiCheckBoxControl.SelectedItems = Nothing
        End Sub

        ''' <summary>
        ''' Check by reference: every item of value1 must appear in value2, and every item of value2
        ''' must appear in value1. For example {A} against {A, B} does not match. Nothing matches
        ''' only Nothing.
        ''' </summary>
        Protected Overrides Function ValuesMatch(value1 As Object, value2 As Object) As Boolean
            Dim vs1 As IEnumerable = value1
            Dim vs2 As IEnumerable = value2

            If vs1 Is Nothing OrElse vs2 Is Nothing Then Return vs1 Is vs2

            ' Duplicates are not counted, so {A, A} matches {A}. Each pass scans the other
            ' sequence in full, so the cost grows with the product of the two sizes.
            Dim match As Boolean
            For Each v1 As Object In vs1
                match = False
                For Each v2 As Object In vs2
                    If v1 Is v2 Then
                        match = True
                        Exit For
                    End If
                Next
                If Not match Then Return False
            Next
            For Each v2 As Object In vs2
                match = False
                For Each v1 As Object In vs1
                    If v1 Is v2 Then
                        match = True
                        Exit For
                    End If
                Next
                If Not match Then Return False
            Next

            Return True

        End Function

    End Class

#End Region

#Region "Numeric Text Box"

    ''' <summary>
    ''' Edits a number through a MainClassLibrary.NumericTextBox. Its display format comes from the
    ''' constructor, its range and blank rules from attributes on the bound property, and an
    ''' optional callback can add further checks on Validating.
    ''' </summary>
    <ToolboxItem(False)>
    Public Class NumericTextBox
        Inherits PropertyEditor.Control

        Dim textBox As MainClassLibrary.NumericTextBox

        Public Overrides ReadOnly Property DataGridViewColumn As DataGridViewColumn
            Get
                ' The column uses the text box's current Format string.
                Return New NumericTextBoxColumn(LabelText, PropertyName, textBox.Format, ToolTipText, [ReadOnly], Nothing, Nothing, Nothing, Nothing)
            End Get
        End Property

        Public Overrides Property InputControlValue As Object
            Get
                Return textBox.Number
            End Get
            Set(value As Object)
                ' The public setter uses SetNumber, while the base-driven path below uses
                ' SetNumberWithoutValidation.
                textBox.SetNumber(value)
            End Set
        End Property

        Public Overrides Property [ReadOnly] As Boolean
            Get
                Return textBox.ReadOnly
            End Get
            Set(Value As Boolean)
                textBox.ReadOnly = Value
            End Set
        End Property

        ''' <summary>
        ''' Set only when the constructor receives a callback; textBox_Validating forwards events to
        ''' it.
        ''' </summary>
        Dim validatingCallback As ValidatingEventHandler
        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Detaches this control's handlers from the text box before base disposal runs.
            If Not validatingCallback Is Nothing Then RemoveHandler textBox.Validating, New ValidatingEventHandler(AddressOf textBox_Validating)
            RemoveHandler textBox.Validated, AddressOf Me.InputControl_ValueChanged
            MyBase.Dispose(disposing)
        End Sub

        Protected Overrides Sub Init(args As Object)
            MyBase.Init(args)
            textBox = New MainClassLibrary.NumericTextBox
            InputControl = textBox

            AddHandler textBox.Validated, AddressOf Me.InputControl_ValueChanged
        End Sub

        Public Sub New(parentEditor As Container, labelText As String, propertyName As String, Optional toolTipText As String = "", Optional [readOnly] As Boolean = False, Optional buttonCallback As ButtonClickEventHandler = Nothing, Optional buttonImage As Image = Nothing, Optional multipleValueCallback As Control.MultipleValueHandler = Nothing,
                       Optional format As String = "auto", Optional validatingCallback As ValidatingEventHandler = Nothing)
            MyBase.New(parentEditor, Nothing, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)
            ' Format is set after the base constructor because the text box exists only once Init
            ' has run; the default is "auto".
            textBox.Format = format
            If Not validatingCallback Is Nothing Then
                Me.validatingCallback = validatingCallback
                ' The handler is attached only when a callback is given, so textBox_Validating
                ' never runs with a Nothing callback.
                AddHandler textBox.Validating, New ValidatingEventHandler(AddressOf textBox_Validating)
            End If
        End Sub

        Protected Overrides Sub OnPropertyInfoSet(boundItem As Object)
            Dim propInfo As System.Reflection.PropertyInfo = Me.PropertyInfo
            Dim tp As System.Type = Me.PropertyInfo.PropertyType
            ' Only Short, Integer and Long count as integral. A Byte, Decimal or Double property
            ' leaves IsIntegralValue False.
            Me.textBox.IsIntegralValue = tp Is GetType(Short) OrElse tp Is GetType(Integer) OrElse tp Is GetType(Long)

            Dim VR As New NumericValidationRules
            ' The rules object starts with its defaults and is filled from attributes on the
            ' property; each rule is then copied onto the text box.
            NumericValidationRules.SetValidationRulesFromAttribute(VR, propInfo)

            textBox.AllowBlank = VR.AllowBlank
            textBox.UseRange = VR.UseRange
            textBox.Maximum = VR.Maximum
            textBox.Minimum = VR.Minimum
            textBox.ExclusiveMax = VR.ExclusiveMax
            textBox.ExclusiveMin = VR.ExclusiveMin
        End Sub

        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' Clears the text to show that bound items hold different numbers.
            textBox.SetTextToNull()
        End Sub

        Protected Overrides Sub SetInputControlValueInternal(value As Object)
            textBox.SetNumberWithoutValidation(value)
        End Sub

        Private Sub textBox_Validating(sender As Object, e As ValidatingEventArgs)
            validatingCallback.Invoke(sender, e)
        End Sub

        Public Overrides Function TrySetInputControlValue(obj As Object, ByRef errMsg As String) As Boolean
            ' The result and errMsg both come directly from the text box's TrySetNumber.
            Return textBox.TrySetNumber(obj, errMsg)
        End Function

        Protected Overrides Function ValuesMatch(value1 As Object, value2 As Object) As Boolean
            ' Both sides are converted to Double, so Integer 3 and Double 3.0 match. Nothing
            ' matches only Nothing.
            If value1 Is Nothing OrElse value2 Is Nothing Then Return value1 Is value2
            ' A value with no Double conversion, such as the string "abc", throws
            ' InvalidCastException here.
            Dim val1 As Double = value1
            Dim val2 As Double = value2
            Return val1 = val2
        End Function

    End Class

#End Region


End Namespace
