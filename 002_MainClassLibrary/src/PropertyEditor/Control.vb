' Base class for one labelled row of a property editor: a label, an input control that a derived
' class supplies, and an optional button on the right. Each row reads and writes one named
' property on every item the parent Container has bound, using reflection. UpdateBinding pulls
' values from the items into the input control, showing either one shared value or a
' multiple-value display. A change in the input control runs InputControl_ValueChanged, which
' raises the container's cancellable changing event, writes the value into all items and raises
' the changed events. Both directions share the lIgnoreInputControlChange flag, so filling the
' input control is not echoed back as an edit.
Imports MainClassLibrary.PropertyEditor.Container

Namespace PropertyEditor
<System.ComponentModel.ToolboxItem(False)>
Public MustInherit Class Control
    Inherits System.Windows.Forms.Control

    ' Public types, delegates:
    Public Delegate Sub MultipleValueHandler(ByVal e As MultipleValueArgs)

    ''' <summary>
    ''' Passed to a MultipleValueHandler: the handler reads Control and sets
    ''' ValueToRepresentMultiple, and SetInputControlForMultipleValues then writes that value into
    ''' the input control.
    ''' </summary>
    Public Class MultipleValueArgs
        Inherits EventArgs

#Region "Constructor"

        Public Sub New(ByVal control As Control)
            lControl = control
        End Sub

#End Region

#Region "Public vars, properties"

        Private lControl As Control
        Public ReadOnly Property Control As Control
            Get
                Return lControl
            End Get
        End Property

        Private lValueToRepresentMultiple As Object
        Public Property ValueToRepresentMultiple As Object
            Get
                Return lValueToRepresentMultiple
            End Get
            Set(ByVal value As Object)
                lValueToRepresentMultiple = value
            End Set
        End Property

#End Region
    End Class

    ''' <summary>
    ''' Raised by ItemsChangeFinalize after the value has been written to all bound items and the
    ''' container's changed event has fired.
    ''' </summary>
    Public Event Input_ValueChanged As EventHandler

#Region "Private vars"

    Private boundCheckBox As Windows.Forms.CheckBox
    ''' <summary>
    ''' Holds the last value given to the ReadOnly setter, so the bound check box handler does not
    ''' re-enable a read-only input when the row is enabled.
    ''' </summary>
    Private lReadOnly As Boolean

    ''' <summary>
    ''' Exists only while a button callback is set; the ButtonCallback setter creates and disposes
    ''' it.
    ''' </summary>
    Protected lButton As MainClassLibrary.Button
    Private lButtonCallback As ButtonClickEventHandler
    Private lButtonImage As Image
    ''' <summary>
    ''' When True the input control sits below the label rather than to its right. Derived Init
    ''' methods set this field before assigning InputControl, so the first layout already uses it.
    ''' </summary>
    Protected lControlUnderLabel As Boolean
    Friend filterableName As String
    Friend filteredOut As Boolean

#End Region

#Region "Abstract members"

    ''' <summary>
    ''' The value shown by the input control, in the form the bound property takes; ItemsChangeApply
    ''' writes it to every item.
    ''' </summary>
    Public MustOverride Property InputControlValue As Object

    ''' <summary>
    ''' Called when the bound items disagree and no multiple-value callback was given.
    ''' </summary>
    Protected MustOverride Sub SetInputControlForMultipleValuesInternal()

    ''' <summary>
    ''' Decides whether two property values count as equal. UpdateBinding uses it to compare items,
    ''' and InputControl_ValueChanged uses it to detect input that arrived during the write.
    ''' </summary>
    Protected MustOverride Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean

#End Region

#Region "Private functions"

    ''' <summary>
    ''' Hooked to the button's MouseDown, so the callback fires on press, with ButtonClickArgs that
    ''' carry this row.
    ''' </summary>
    Private Sub Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.lButtonCallback(Me, New ButtonClickArgs(Me))
    End Sub

    Private lHasButton As Boolean
    Public ReadOnly Property HasButton As Boolean
        Get
            Return lHasButton
        End Get
    End Property

#End Region

    Public Property ButtonCallback As ButtonClickEventHandler
#Region "Get"
        Get
            Return lButtonCallback
        End Get
#End Region

#Region "Set"
        Set(ByVal value As ButtonClickEventHandler)
            ' Assigning the same delegate again does nothing, so the button is not rebuilt. A
            ' later, different non-null callback only replaces the delegate and keeps the existing
            ' button; setting Nothing removes and disposes the button.
            If value Is lButtonCallback Then Exit Property
            lButtonCallback = value
            lHasButton = Not (value Is Nothing)
            If lHasButton Then
                If lButton Is Nothing Then
                    lButton = New MainClassLibrary.Button
                    lButton.Name = "Button"
                    lButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
                    lButton.Width = 24
                    ' An image stored earlier decides the look: with one the button is 24 by 24,
                    ' otherwise 24 by 20 showing three dots. The constructor sets ButtonCallback
                    ' before ButtonImage, so a button created there starts as the text button and
                    ' receives its image afterwards.
                    If lButtonImage Is Nothing Then
                        lButton.Height = 20
                        lButton.Text = "..."
                    Else
                        lButton.Height = 24
                        lButton.Image = lButtonImage
                        lButton.ImageAlign = ContentAlignment.MiddleCenter
                    End If
                    AddHandler lButton.MouseDown, AddressOf Button_Click
                    Me.Controls.Add(lButton)
                End If
            ElseIf lButton IsNot Nothing Then
                RemoveHandler lButton.MouseDown, AddressOf Button_Click
                lButton.Dispose()
                Me.Controls.Remove(lButton)
                lButton = Nothing
            End If
            ' Lays the row out again because the input control's width depends on whether the
            ' button is present.
            UpdateInputControlGeometry()
        End Set
#End Region
    End Property

    Public Property ButtonImage As Image
#Region "Get"
        Get
            Return lButtonImage
        End Get
#End Region

#Region "Set"
        Set(ByVal value As Image)
            lButtonImage = value
            ' Only an existing button is updated; otherwise the image is kept until ButtonCallback
            ' creates the button.
            If lHasButton Then lButton.Image = value
        End Set
#End Region
    End Property

    Public Property ControlUnderLabel As Boolean
#Region "Get"
        Get
            Return lControlUnderLabel
        End Get
#End Region

#Region "Set"
        Set(ByVal value As Boolean)
            If lControlUnderLabel = value Then Exit Property
            lControlUnderLabel = value
            UpdateInputControlGeometry()
        End Set
#End Region
    End Property

    ''' <summary>
    ''' Base rows return no grid column; the derived rows override this to supply one.
    ''' </summary>
    Public Overridable ReadOnly Property DataGridViewColumn() As System.Windows.Forms.DataGridViewColumn
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Property Font As System.Drawing.Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As System.Drawing.Font)
            MyBase.Font = value
        End Set
    End Property

    ''' <summary>
    ''' True while UpdateBinding fills the input control or while an edit is being written to the
    ''' items. Value-change handlers return early while it is set, which breaks the loop between the
    ''' two directions.
    ''' </summary>
    Protected lIgnoreInputControlChange As Boolean
    Public ReadOnly Property IgnoreInputControlChange As Boolean
        Get
            Return lIgnoreInputControlChange
        End Get
    End Property

    Private lInputControl As System.Windows.Forms.Control
    Public Property InputControl As System.Windows.Forms.Control
#Region "Get"
        Get
            Return lInputControl
        End Get
#End Region

#Region "Set"
        Protected Set(ByVal value As System.Windows.Forms.Control)
            ' The previous input control is disposed and removed before the new one is named, laid
            ' out and added. The layout needs Label to exist already. The tool tip is applied here
            ' because ToolTipText skips it while no input control exists.
            If lInputControl Is value Then Exit Property
            If lInputControl IsNot Nothing Then	  'replacement
                lInputControl.Dispose()
                Me.Controls.Remove(lInputControl)
            End If
            lInputControl = value
            If lInputControl IsNot Nothing Then
                Me.InputControl.Name = "InputControl"
                UpdateInputControlGeometry()
                Me.Controls.Add(lInputControl)
                Me.PropertyEditor.ToolTip.SetToolTip(Me, lToolTipText)
            End If
        End Set
#End Region
    End Property

    Private lIsBoundEnabledToCheckbox As Boolean
    Public ReadOnly Property IsBoundEnabledToCheckbox As Boolean
        Get
            Return lIsBoundEnabledToCheckbox
        End Get
    End Property

    ''' <summary>
    ''' Created in Init; the geometry code places the input control and button relative to its Left,
    ''' Right and Bottom.
    ''' </summary>
    Protected Label As Windows.Forms.Label

    Private lLabelText As String = "Label"
    Public Property LabelText As String
#Region "Get"
        Get
            Return lLabelText
        End Get
#End Region

#Region "Set"
        Set(ByVal value As String)
            lLabelText = value
            Me.Label.Text = value
            ' The cursor is Default only when there is label text and no tool tip; otherwise the
            ' help cursor shows, matching Label_Click, which displays the tool tip.
            If lLabelText <> "" AndAlso lToolTipText = "" Then
                Me.Label.Cursor = Cursors.Default
            Else
                Me.Label.Cursor = Cursors.Help
            End If
            UpdateInputControlGeometry()
        End Set
#End Region
    End Property

    Private multipleValueCallback As MultipleValueHandler 'member function to set input control to display multiple values

    Private lPropertyEditor As Container
    Public ReadOnly Property PropertyEditor As Container
        Get
            Return lPropertyEditor
        End Get
    End Property

    ''' <summary>
    ''' Resolved from the first bound item on the next UpdateBinding. It is cleared whenever
    ''' PropertyName changes or ClearPropertyInfo is called, so it is then looked up again.
    ''' </summary>
    Protected propertyInfo As System. _
                            Reflection.PropertyInfo

    Private lPropertyName As String
    Public Property PropertyName As String
#Region "Get"
        Get
            Return lPropertyName
        End Get
#End Region

#Region "Set"
        Set(ByVal value As String)
            lPropertyName = value
            propertyInfo = Nothing
        End Set
#End Region
    End Property

    ''' <summary>
    ''' The getter reports the input control's Enabled state rather than lReadOnly, so a row
    ''' disabled through a bound check box also reads as read-only.
    ''' </summary>
    Public Overridable Property [ReadOnly] As Boolean
#Region "Get"
        Get
            Return Not Me.InputControl.Enabled
        End Get
#End Region

#Region "Set"
        Set(ByVal value As Boolean)
            lReadOnly = value
            If lHasButton Then lButton.Enabled = Not value
            Me.InputControl.Enabled = Not value
        End Set
#End Region
    End Property

    Private lToolTipText As String = ""
    Public Property ToolTipText As String
#Region "Get"
        Get
            Return lToolTipText
        End Get
#End Region

#Region "Set"
        Set(ByVal value As String)
            lToolTipText = value
            If lLabelText <> "" AndAlso lToolTipText = "" Then
                Me.Label.Cursor = Cursors.Default
            Else
                Me.Label.Cursor = Cursors.Help
            End If
            ' Before an input control exists the text is only stored, and the InputControl setter
            ' applies it later.
            If Me.lInputControl IsNot Nothing Then
                Me.PropertyEditor.ToolTip.SetToolTip(Me, lToolTipText)
                Me.PropertyEditor.ToolTip.SetToolTip(Me.Label, lToolTipText)
            End If
        End Set
#End Region
    End Property

    ''' <summary>
    ''' Set when UpdateBinding is called while binding is not allowed. OnEnabledChanged retries the
    ''' update once the row is enabled, and losing the parent clears the flag.
    ''' </summary>
    Private lBindingPending As Boolean
    Public ReadOnly Property BindingPending As Boolean
        Get
            Return lBindingPending
        End Get
    End Property

#Region "Mutators"

    ''' <summary>
    ''' From now on the row's Enabled follows the check box, starting with its current Checked
    ''' value. Binding twice throws, so UnbindEnabled must come first.
    ''' </summary>
    Public Sub BindEnabledToCheckBox(ByVal chkb As System.Windows.Forms.CheckBox)
        If lIsBoundEnabledToCheckbox Then Throw New System.Exception("Already bound")
        Me.boundCheckBox = chkb
        lIsBoundEnabledToCheckbox = True
        Me.Enabled = chkb.Checked
        AddHandler chkb.CheckedChanged, AddressOf BoundCheckBox_CheckedChanged
    End Sub

    ''' <summary>
    ''' Overload for the library's own CheckBox wrapper; it binds to the inner Windows Forms check
    ''' box.
    ''' </summary>
    Public Sub BindEnabledToCheckBox(ByVal chkb As CheckBox)
        BindEnabledToCheckBox(chkb.checkBox)
    End Sub

    Private Sub BoundCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.Enabled = boundCheckBox.Checked
        ' Enabling also turns the input control on directly, unless it is read-only.
        Me.InputControl.Enabled = Me.Enabled AndAlso Not lReadOnly
    End Sub

    ''' <summary>
    ''' Makes the next UpdateBinding resolve propertyInfo again and call OnPropertyInfoSet.
    ''' </summary>
    Protected Friend Sub ClearPropertyInfo()
        Me.propertyInfo = Nothing
    End Sub

    ''' <summary>
    ''' Detaches the handlers this row added to its button, bound check box and label before the
    ''' base class disposes the child controls.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If lHasButton Then RemoveHandler lButton.MouseDown, AddressOf Button_Click
        If Me.boundCheckBox IsNot Nothing Then _
            RemoveHandler boundCheckBox.CheckedChanged, AddressOf BoundCheckBox_CheckedChanged
        RemoveHandler Label.Click, AddressOf Label_Click
        MyBase.Dispose(disposing)
    End Sub

    Protected Function GetBoundValues() As List(Of Object)
        Dim rval As New List(Of Object)()
        Dim bin As Boolean = False
        For Each bi As Object In lPropertyEditor.BoundItems
            rval.Add(Reflection.GetPropertyValue(bi, lPropertyName, Nothing, Nothing, Nothing), False)
        Next
        Return rval
    End Function

    ''' <summary>
    ''' Carries an edit from the input control into the items. The value is read first so it can be
    ''' compared afterwards. Then NotifyItemsChanging runs, followed by ItemsChangeInit, which
    ''' raises the cancellable changing event. Only when that event is not cancelled do
    ''' ItemsChangeApply (the write) and ItemsChangeFinalize (the events) run. NotifyItemsChanged is
    ''' called either way.
    ''' </summary>
    Protected Sub InputControl_ValueChanged( _
        ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Me.lIgnoreInputControlChange Then Return

        Dim e1 As ItemsChangingEventArgs = Nothing
        Dim value As Object = Me.InputControlValue
        Me.lPropertyEditor.NotifyItemsChanging()
        ItemsChangeInit(e, e1)
        ' ItemsChangeInit in this class always sets e1, so the Nothing test only matters for
        ' overrides that leave it unset. On cancel, Init has already reloaded the input from the
        ' items.
        If e1 Is Nothing OrElse Not e1.Cancel Then
            ItemsChangeApply()
            ItemsChangeFinalize(e, e1)
            ' Keys that a handler's message pump (such as a status update) dispatched meanwhile changed
            ' the input while the flag ignored them; what they typed is written now.
            If Not Me.ValuesMatch(value, Me.InputControlValue) Then InputControl_ValueChanged(sender, e)
        End If
        Me.lPropertyEditor.NotifyItemsChanged()
    End Sub

    ''' <summary>
    ''' Called from the constructor before any property is set; it creates the label at 5,8 and
    ''' gives the row a starting size of 1000 by 30. Overrides must call this first and then assign
    ''' InputControl, because the layout and the LabelText and ReadOnly setters use it as soon as
    ''' Init returns.
    ''' </summary>
    Protected Overridable Sub Init(ByVal args As Object)
        Me.Height = 30
        Me.Width = 1000

        Label = New Windows.Forms.Label
        Label.AutoSize = True
        Label.Name = "Label"
        Label.Text = lLabelText
        Label.Top = 8
        Label.Left = 5
        Label.TabStop = False

        Label.Anchor = Windows.Forms.AnchorStyles.Left Or _
                       Windows.Forms.AnchorStyles.Top
        AddHandler Label.Click, AddressOf Label_Click
        Me.Controls.Add(Me.Label)
    End Sub

    ''' <summary>
    ''' Writes the single input value to every bound item through reflection, so after an edit all
    ''' items share it even if they differed before.
    ''' </summary>
    Protected Overridable Sub ItemsChangeApply()
        Dim value As Object = Me.InputControlValue
        Dim tmp As Object
        For Each tmp In Me.lPropertyEditor.BoundItems
            Reflection.SetPropertyValue(tmp, Me.lPropertyName, value)
        Next tmp
    End Sub

    ''' <summary>
    ''' Clears the ignore flag last, after both events, so changes handlers make to the input
    ''' control while the events run do not start a nested edit.
    ''' </summary>
    Protected Overridable Sub ItemsChangeFinalize(ByRef e As EventArgs, ByRef e1 As ItemsChangingEventArgs)
        lPropertyEditor.RaiseItemsChangedEvent(e1)
        RaiseEvent Input_ValueChanged(Me, e)
        Me.lIgnoreInputControlChange = False
    End Sub

    ''' <summary>
    ''' If a handler cancels, UpdateBinding reloads the input control from the items and the ignore
    ''' flag stays clear. Otherwise the flag is set so the write to the items is not re-entered.
    ''' </summary>
    Protected Overridable Sub ItemsChangeInit(ByRef e As EventArgs, ByRef e1 As ItemsChangingEventArgs)
        e1 = New ItemsChangingEventArgs(Me)
        Me.lPropertyEditor.RaiseItemsChangingEvent(e1)
        If e1.Cancel Then
            Me.lPropertyEditor.UpdateBinding()
            Return
        End If
        Me.lIgnoreInputControlChange = True
    End Sub

    ''' <summary>
    ''' Shows the tool tip text in a message box titled with the label; with no tool tip the click
    ''' does nothing.
    ''' </summary>
    Private Sub Label_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Me.lToolTipText <> "" Then _
            MessageBox.Show(Me, Me.lToolTipText, Me.lLabelText, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    End Sub

    ''' <summary>
    ''' The order of steps matters. Init runs first because the LabelText, ToolTipText and ReadOnly
    ''' setters use the label, the input control and the container's tool tip. ButtonCallback comes
    ''' before ReadOnly so that a button created here gets its Enabled state, and ButtonImage then
    ''' sets the image on that button. The row's Name becomes the property name.
    ''' </summary>
    Public Sub New(ByVal parentEditor As Container, _
                    ByVal initArgs As Object, _
                    ByVal labelText As String,
                    ByVal propertyName As String,
                    ByVal toolTipText As String,
                    ByVal [readOnly] As Boolean,
                    ByVal buttonCallback As ButtonClickEventHandler,
                    ByVal buttonImage As Image,
                    ByVal multipleValueCallback As MultipleValueHandler)
        MyBase.New()
        Me.TabStop = False
        Me.lPropertyEditor = parentEditor
        Me.Init(initArgs)
        Me.LabelText = labelText
        Me.PropertyName = propertyName
        Me.Name = Me.lPropertyName
        Me.ToolTipText = toolTipText
        Me.ButtonCallback = buttonCallback
        Me.ReadOnly = [readOnly]
        Me.ButtonImage = buttonImage
        Me.multipleValueCallback = multipleValueCallback
    End Sub

#End Region

#Region "Members overrides"

    ''' <summary>
    ''' Completes a binding update that was put off while the row was disabled.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        If Me.Enabled AndAlso Me.lBindingPending Then UpdateBinding()
    End Sub

    Private groupBox As Container.GroupBox
    ''' <summary>
    ''' Remembers a GroupBox parent so AllowBinding can put off updates while that box is not
    ''' maximized; removal from a parent drops any pending update.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        If Me.Parent Is Nothing Then
            lBindingPending = False
            groupBox = Nothing
        Else
            If GetType(Container.GroupBox). _
               IsAssignableFrom(Me.Parent.GetType) Then groupBox = DirectCast(CObj(Me.Parent), Container.GroupBox) Else groupBox = Nothing
        End If
        MyBase.OnParentChanged(e)
    End Sub

    ''' <summary>
    ''' Draws a light gray frame inset two pixels inside the display area.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Dim r As Rectangle = Me.DisplayRectangle
        r.Inflate(-2, -2)
        e.Graphics.DrawRectangle(System.Drawing.Pens.LightGray, r)
    End Sub

    ''' <summary>
    ''' Hook for derived classes, called by UpdateBinding with the first bound item right after
    ''' propertyInfo has been resolved.
    ''' </summary>
    Protected Overridable Sub OnPropertyInfoSet(ByVal boundItem As Object)

    End Sub


#End Region

#Region "Mutators"

    'this func is here so that its visibility can match derived class 
    Protected Shared Sub RaiseItemsChangedEvent(ByVal pe As Container, ByVal e As ItemsChangingEventArgs)
        pe.RaiseItemsChangedEvent(e)
    End Sub

    Protected Shared Sub RaiseItemsChangingEvent(ByVal pe As Container, ByVal e As ItemsChangingEventArgs)
        pe.RaiseItemsChangingEvent(e)
    End Sub

    ''' <summary>
    ''' With no callback, the derived class decides what to show. Otherwise the callback supplies a
    ''' value that is written to InputControlValue. This runs inside UpdateBinding with the ignore
    ''' flag set, so it is not treated as an edit.
    ''' </summary>
    Private Sub SetInputControlForMultipleValues()
        If Me.multipleValueCallback Is Nothing Then
            SetInputControlForMultipleValuesInternal()
            Return
        End If
        Dim e As New MultipleValueArgs(Me)
        Me.multipleValueCallback(e)
        Me.InputControlValue = e.ValueToRepresentMultiple
    End Sub

    ''' <summary>
    ''' Default single-value display; derived classes can override it, as FileBrowser does to skip
    ''' its own validation.
    ''' </summary>
    Protected Overridable Sub SetInputControlValueInternal(ByVal value As Object)
        Me.InputControlValue = value
    End Sub

#End Region

#Region "Observers"
    Public Overrides Function ToString() As String
        Return Me.Name & " (" & MyBase.ToString & ")"
    End Function

    ''' <summary>
    ''' Reports failure through errMsg instead of throwing. The message names the row by the first
    ''' non-empty of LabelText, PropertyName and Name; for example, label Size gives "Could not set
    ''' value for property 'Size'; error message: ...".
    ''' </summary>
    Public Overridable Function TrySetInputControlValue(ByVal obj As Object, ByRef errMsg As String) As Boolean
        Try
            Me.InputControlValue = obj
            Return True
        Catch ex As Exception
            If Me.LabelText <> "" Then
                errMsg = "Could not set value for property '" & Me.LabelText & "'; error message: " & ex.Message
                Return False
            End If
            If Me.PropertyName <> "" Then
                errMsg = "Could not set value for property '" & Me.PropertyName & "'; error message: " & ex.Message
                Return False
            End If
            errMsg = "Could not set value for property '" & Me.Name & "'; error message: " & ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Stops Enabled from following the check box but leaves the current Enabled state as it is;
    ''' BindEnabledToCheckBox may be called again afterwards.
    ''' </summary>
    Public Sub UnbindEnabled()
        RemoveHandler Me.boundCheckBox.CheckedChanged, AddressOf Me.BoundCheckBox_CheckedChanged
        Me.boundCheckBox = Nothing
        Me.lIsBoundEnabledToCheckbox = False
    End Sub

#Region "Update binding"
    ''' <summary>
    ''' False while the row is disabled or sits in a GroupBox that is not maximized; in that case
    ''' UpdateBinding only marks the update as pending.
    ''' </summary>
    Private ReadOnly Property AllowBinding As Boolean
        Get
            If (Me.Enabled = False OrElse ((Me.groupBox IsNot Nothing) AndAlso (Me.groupBox.IsMaximized = False))) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Loads the input control from the bound items, returning at once if a fill or an edit is
    ''' already running.
    ''' </summary>
    Public Overridable Sub UpdateBinding()

        If Not Me.AllowBinding Then
            Me.lBindingPending = True
            Return
        End If
        If Me.lIgnoreInputControlChange Then Return
        Me.lIgnoreInputControlChange = True
        Try
            Dim diff As Boolean
            Dim tmpPVal As Object = Nothing
            ' Without a multiple-value callback, or with at most one item, the values are
            ' compared. The first item's value is kept and each later value is checked against it,
            ' stopping at the first mismatch; for 3, 3, 5 the third value sets diff. With a
            ' callback and two or more items, the multiple display is always used without reading
            ' any values. With no items, tmpPVal stays Nothing and that is what the input control
            ' receives.
            If (Me.multipleValueCallback Is Nothing OrElse Me.lPropertyEditor.BoundItemCount <= 1) Then
                diff = False
                Dim first As Boolean = True
                Dim bi As Object
                For Each bi In Me.lPropertyEditor.BoundItems
                    If first Then
                        ' propertyInfo is resolved from the first item only, and only when it is
                        ' not cached yet.
                        If Me.propertyInfo Is Nothing Then
                            Me.propertyInfo = Reflection.GetPropertyInfo(bi, Me.lPropertyName, Nothing, Nothing, Nothing, Nothing)
                            OnPropertyInfoSet(bi)
                        End If
                        tmpPVal = Reflection.GetPropertyValue(bi, Me.lPropertyName, Nothing, Nothing, Nothing)
                        first = False
                    Else
                        If Me.ValuesMatch(tmpPVal, Reflection.GetPropertyValue(bi, Me.lPropertyName, Nothing, Nothing, Nothing)) = False Then
                            diff = True
                            Exit For
                        End If
                    End If
                Next bi
            Else
                diff = True
            End If
            If diff Then
                SetInputControlForMultipleValues()
            Else
                SetInputControlValueInternal(tmpPVal)
            End If
            Me.lBindingPending = False
        Finally
            Me.lIgnoreInputControlChange = False
        End Try
    End Sub

    ''' <summary>
    ''' Needs Label and InputControl to exist. Take a client width of 1000 as set in Init, with the
    ''' label at left 5 and the input control under it. A button then sits at 1000 - 24 - 5 = 971,
    ''' and the input spans 971 - 2 - 5 = 964 pixels; without a button the input spans 1000 - 5 - 7
    ''' = 988. The width never drops below 20.
    ''' </summary>
    Protected Sub UpdateInputControlGeometry()
        If lControlUnderLabel Then
            lInputControl.Top = Me.Label.Bottom + 5
            ' The row's height follows the input control, so a taller input makes a taller row.
            Me.Height = lInputControl.Bottom + 5
            lInputControl.Left = Me.Label.Left
        Else
            lInputControl.Top = 5
            Me.Height = lInputControl.Height + 10
            lInputControl.Left = Me.Label.Right + 2
        End If
        If Me.lHasButton Then
            lButton.Left = Me.ClientSize.Width - lButton.Width - 5
            If lControlUnderLabel Then
                lButton.Top = Me.Label.Bottom + 5
            Else
                lButton.Top = 5
            End If
            lInputControl.Width = Math.Max(lButton.Left - 2 - lInputControl.Left, 20)
        Else
            lInputControl.Width = Math.Max(Me.ClientSize.Width - lInputControl.Left - 7, 20)
        End If
        ' Anchoring to the right after sizing makes the input stretch with the row, keeping the
        ' gap to the button or the edge.
        lInputControl.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
    End Sub

#End Region

End Class
End Namespace
