' Hosts a vertical stack of property-editing controls for one or more bound objects. Each control
' is registered in a dictionary keyed by property name and placed at the running y-coordinate
' botLast. Callers add controls or collapsible GroupBoxes first, then set bound items.
' UpdateBinding then asks every registered control to refresh, and bound items that raise a
' Changed event trigger further refreshes unless suppressed. NotifyItemsChanging and
' NotifyItemsChanged bracket batch edits, queuing bound items in pendingBoundItems until the batch
' ends, while RaiseItemsChangingEvent and RaiseItemsChangedEvent pause and restore binding updates
' around it. Groups report expand and collapse back so the container can shift the controls below,
' an optional filter box re-lays out everything, and a table dialog shows the bound items as grid
' rows.
Namespace PropertyEditor
Public Partial Class Container
    Inherits UserControl

#Region " Constructor "
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region 'Constructor

#Region " Events "
    ''' <summary>
    ''' BindingUpdating and BindingUpdated are raised just before and just after UpdateBinding
    ''' refreshes the registered controls; neither is raised while SuppressBindingUpdate is True.
    ''' </summary>
    Public Event BindingUpdated As EventHandler
    Public Event BindingUpdating As EventHandler
    ''' <summary>
    ''' These are raised only through RaiseItemsChangingEvent and RaiseItemsChangedEvent, which also
    ''' turn binding updates off and back on around them.
    ''' </summary>
    Public Event ItemsChanged As ItemsChangingEventHandler
    Public Event ItemsChanging As ItemsChangingEventHandler
    ''' <summary>
    ''' These relay the list-change notifications of the BindingList shown in the table view dialog,
    ''' and are raised only while that dialog is open.
    ''' </summary>
    Public Event TableViewListChanged As ListChangedEventHandler
    Public Event TableViewListChanging As ListChangedEventHandler
#End Region 'Events

#Region " Properties "
    ' The items whose properties are edited by this property editor.
    Public ReadOnly Property BoundItems(ByVal index As Integer) As Object
        Get
            ' Indexes straight into the bound item list; valid indexes run from 0 to
            ' BoundItemCount - 1.
            Return lBoundItems.Item(index)
        End Get
    End Property
    ''' <summary>
    ''' Callers get a read-only view, so bound items are changed only through SetBoundItem,
    ''' SetBoundItems, ClearBoundItems and SortBoundItems, which keep the Changed handlers in step.
    ''' </summary>
    Public ReadOnly Property BoundItems As ReadOnlyList(Of Object)
        Get
            Return lBoundItems.ReadOnlyList
        End Get
    End Property
    Public ReadOnly Property BoundItemCount As Integer
        Get
            Return lBoundItems.Count
        End Get
    End Property
    ''' <summary>
    ''' The key is the control's PropertyName, or a generated name such as c1 for controls without
    ''' one (see AddControlInternal).
    ''' </summary>
    Public ReadOnly Property ContainsKey(ByVal propertyName As String) As Boolean
        Get
            Return lPropertyEditorControls.ContainsKey(key:=propertyName)
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing rather than throwing when no control is registered under propertyName.
    ''' </summary>
    Public ReadOnly Property Item(ByVal propertyName As String) As Control
        Get
            If lPropertyEditorControls.ContainsKey(key:=propertyName) Then
                Return lPropertyEditorControls.Item(key:=propertyName)
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Same lookup as Item, with the same Nothing result for an unknown name.
    ''' </summary>
    Public ReadOnly Property PropertyEditorControls(ByVal propertyName As String) As Control
        Get
            If lPropertyEditorControls.ContainsKey(key:=propertyName) Then
                Return lPropertyEditorControls.Item(key:=propertyName)
            End If
            Return Nothing
        End Get
    End Property
    ' When SuppressBindingUpdate is set to True (typically before performing a operation affecting multiple
    ' properties), none of the property inputs is affected by property changes to one of the BoundItems. 
    Public Property SuppressBindingUpdate As Boolean
        Get
            Return lSuppressBindingUpdate
        End Get
        Set(value As Boolean)
            ' Only the flag changes here; clearing it does not refresh the controls, so
            ' UpdateBinding has to be called afterward if needed.
            lSuppressBindingUpdate = value
        End Set
    End Property
    ' When set to True, changes reported by the bound items do not update the bound controls.
    Public Property SuppressItemChangeEvents As Boolean
        Get
            Return lSuppressItemChangeEvents
        End Get
        Set(value As Boolean)
            ' Read only by BoundItem_Changed, so direct calls to UpdateBinding still refresh the
            ' controls.
            lSuppressItemChangeEvents = value
        End Set
    End Property
#End Region 'Properties

#Region " Public Methods "
    ''' <summary>
    ''' Places the control directly in the container at botLast, then moves botLast to its bottom
    ''' with no gap, so the next control stacks flush beneath it. Add does not refresh the binding.
    ''' </summary>
    Public Sub Add(ByVal control As Control)
        AddControlInternal(Me, control)
        botLast = control.Bottom
    End Sub
    ''' <summary>
    ''' Only one filter box is allowed; a second call throws. The filter pass restarts the layout
    ''' from this box's bottom, so controls added before it are moved below it once filtering runs.
    ''' </summary>
    Public Function AddFilterTextBox() As TeboSearch

        If tbFilter IsNot Nothing Then Throw New Exception("Already has FilterTextBox")

        ' create a new filter and add to container
        tbFilter = New TeboSearch()
        tbFilter.Name = "tbFilter"
        tbFilter.Prompt = "Filter Properties"
        tbFilter.Width = Me.ClientSize.Width - pad - pad
        tbFilter.Top = botLast
        tbFilter.Left = pad
        tbFilter.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(tbFilter)
        ' Unlike Add, a pad-sized gap is left below the filter box.
        botLast = tbFilter.Bottom + pad

        AddHandler tbFilter.CriteriaChanged, AddressOf tbFilter_CriteriaChanged

        AddFilterTextBox = tbFilter

    End Function
    ''' <summary>
    ''' These convenience overloads forward to the four-argument form, defaulting to no enabling
    ''' checkbox and a collapsed group (maximized False).
    ''' </summary>
    Public Function AddGroup(ByVal groupName As String, ByVal controls As IEnumerable(Of Control)) As GroupBox
        Return AddGroup(groupName, controls, Nothing, False)
    End Function
    Public Function AddGroup(ByVal groupName As String, ByVal controls As IEnumerable(Of Control), ByVal maximized As Boolean) As GroupBox
        Return AddGroup(groupName, controls, Nothing, maximized)
    End Function
    Public Function AddGroup(ByVal groupName As String, ByVal controls As IEnumerable(Of Control), ByVal bindEnabledCheckBox As CheckBox) As GroupBox
        Return AddGroup(groupName, controls, bindEnabledCheckBox, False)
    End Function
    Public Function AddGroup(ByVal groupName As String, ByVal controls As IEnumerable(Of Control), ByVal bindEnabledCheckBox As CheckBox, ByVal maximized As Boolean) As GroupBox

        ' The enabling checkbox is added to the container just above the group, unless ContainsKey
        ' already reports a control under the checkbox's Name.
        If bindEnabledCheckBox IsNot Nothing AndAlso Not ContainsKey(bindEnabledCheckBox.Name) Then
            Add(bindEnabledCheckBox)
        End If
        ' The group keeps a reference to this container so its IsMaximized setter can call
        ' NotifyGroupBoxIsMaximizedChanged.
        Dim gb As New GroupBox(Me)
        gb.Name = groupName
        gb.Text = groupName
        gb.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gb.Width = Me.ClientSize.Width - pad - pad
        ' A 10-pixel gap separates a group from the control above it.
        gb.Top = botLast + 10
        gb.Left = pad


        ' botLast is reused as the y-coordinate inside the group, because AddControlInternal
        ' places each child at botLast; it is set back from the group's bottom afterward. Example:
        ' children 25 and 30 high sit at 20 and 45, giving a MaximizedHeight of 75 + 5 = 80.
        botLast = 20 ' start with room for the title text
        For Each control In controls
            AddControlInternal(gb, control)
            botLast += control.Height
        Next
        ' A new GroupBox starts maximized, so this assignment also sets its Height.
        gb.MaximizedHeight = botLast + pad
        ' The group is not yet in Controls, so IndexOf would return -1 and a notification would
        ' shift every existing control and botLast. The flag limits the collapse to the group's
        ' own height.
        ignoreGbMaximize = True
        gb.IsMaximized = maximized
        ignoreGbMaximize = False
        Me.Controls.Add(gb)

        ' botLast goes back to container coordinates, 10 pixels below the group at whichever
        ' height (MaximizedHeight or 18) was just applied.
        botLast = gb.Bottom + 10

        ' Binding sets Enabled and IsMaximized from the checkbox. Because ignoreGbMaximize is
        ' False again, a state change here adjusts botLast by the height difference.
        If bindEnabledCheckBox IsNot Nothing Then
            gb.BindEnabledToCheckBox(bindEnabledCheckBox)
        End If

        Return gb

    End Function
    ''' <summary>
    ''' Unlike Add, refreshes the binding once after all controls are placed, but only when items
    ''' are already bound.
    ''' </summary>
    Public Sub AddControlRange(ByVal controls As IEnumerable(Of Control))
        For Each control In controls
            AddControlInternal(Me, control)
            botLast = control.Bottom
        Next
        If lBoundItems.Count > 0 Then
            UpdateBinding()
        End If
    End Sub
    ''' <summary>
    ''' The button is stacked like any other control and opens the table dialog through
    ''' TableViewClick. UpdateBinding enables it only while at least one item is bound.
    ''' </summary>
    Public Sub AddDataViewButton()
        dataViewButton = New Button(Me, "Table view", AddressOf TableViewClick, "Click to show properties in table format.", False, My.Resources.Icon16_DataView)
        Add(dataViewButton)
    End Sub
    ''' <summary>
    ''' Throws if a Table view button already exists; otherwise adds it the same way as the
    ''' parameterless overload.
    ''' </summary>
    Public Sub AddDataViewButton(ByVal selectedItemChangedHandler As Object)
        If dataViewButton IsNot Nothing Then Throw New Exception("Already has DataViewButton")
        dataViewButton = New Button(Me, "Table view", AddressOf TableViewClick, "Click to show properties in table format.", False, My.Resources.Icon16_DataView)
        Add(dataViewButton)
    End Sub
    ''' <summary>
    ''' Unbinds first so bound items no longer call BoundItem_Changed, then disposes every child
    ''' (groups, filter box and button included) and empties the dictionary.
    ''' </summary>
    Public Sub Clear()
        ClearBoundItems()
        botLast = 0
        ' Index 0 is taken each time because a disposed WinForms control is removed from its
        ' parent's Controls, which is what lets the loop end.
        Do While Me.Controls.Count > 0
            ControlExtensions.ClearControlsAndDispose(Me.Controls(0))
        Loop
        lPropertyEditorControls.Clear()
        tbFilter = Nothing
        If dataViewButton IsNot Nothing Then
            dataViewButton.Dispose()
            dataViewButton = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Does nothing during a batch change (isItemsChanging). Otherwise Changed handlers are
    ''' detached before the list is emptied, so the removed items stop triggering UpdateBinding.
    ''' </summary>
    Public Sub ClearBoundItems()
        If isItemsChanging Then Return
        ManageHandlers(lBoundItems, False)
        lBoundItems.Clear()
    End Sub
    ' Collapses all maximized GroupBoxes.
    Public Sub CollapseAllGroups()
        ' Only direct children are examined; groups hold property controls, not other groups.
        For Each c As System.Windows.Forms.Control In Controls
            If GetType(GroupBox).IsAssignableFrom(c.GetType) Then
                DirectCast(c, GroupBox).IsMaximized = False
            End If
        Next
    End Sub
    ' Expands all minimized GroupBoxes.
    Public Sub ExpandAllGroups()
        For Each c As System.Windows.Forms.Control In Controls
            ' Disabled groups, for example those whose enabling checkbox is unchecked, stay
            ' collapsed.
            If GetType(GroupBox).IsAssignableFrom(c.GetType) AndAlso c.Enabled Then
                DirectCast(c, GroupBox).IsMaximized = True
            End If
        Next
    End Sub
    ' Moves focus to the control that edits the property named propertyName.
    '   moveCursor : Moves the mouse cursor to the right of the property's input control.
    Public Sub FocusOnControl(ByVal propertyName As String, _
           Optional ByVal moveCursor As Boolean = False)
        ' An unknown property name is silently ignored.
        If lPropertyEditorControls.ContainsKey(propertyName) Then
            Dim c = lPropertyEditorControls.Item(key:=propertyName).InputControl
            If moveCursor Then
                Dim parent = c.Parent
                ' Right, Top and Bottom are relative to the parent, so the point is converted
                ' through the parent. Example: Right 200, Top 10, Bottom 30 gives (200, 20), the
                ' right edge at mid-height.
                Dim pt = New Point(c.Right, CInt((c.Top + c.Bottom) / 2))
                System.Windows.Forms.Cursor.Position = parent.PointToScreen(pt)
            End If
            c.Focus()
        End If
    End Sub
    ' Sets focus on the text box used to filter properties.
    Public Sub FocusOnFilterTextBox()
        Dim tb = tbFilter
        ' Without a filter box there is nothing to focus.
        If tb Is Nothing Then Return
        Dim pt As New Point(CInt((tb.Right + tb.Left) / 2), CInt((tb.Top + tb.Bottom) / 2))
        Dim screenPt = tb.Parent.PointToScreen(pt)
        tb.Focus()
    End Sub
    ''' <summary>
    ''' Items that do not implement IRaisesObjectChangedEvent are skipped, so any object can be
    ''' bound. Add and remove calls must be paired, since AddHandler twice subscribes twice.
    ''' </summary>
    Public Sub ManageHandlers(ByVal item As Object, ByVal add As Boolean)
        Dim raiserType = GetType(IRaisesObjectChangedEvent)
        If raiserType.IsAssignableFrom(item.GetType) Then
            Dim raiser = DirectCast(item, IRaisesObjectChangedEvent)
            If add Then
                AddHandler raiser.Changed, AddressOf BoundItem_Changed
            Else
                RemoveHandler raiser.Changed, AddressOf BoundItem_Changed
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sequence form used for whole sets of bound items; the same per-item rules apply.
    ''' </summary>
    Public Sub ManageHandlers(ByVal items As IEnumerable, ByVal add As Boolean)
        Dim raiserType = GetType(IRaisesObjectChangedEvent)
        Dim raiser As IRaisesObjectChangedEvent
        For Each item As Object In items
            If raiserType.IsAssignableFrom(item.GetType) Then
                raiser = DirectCast(item, IRaisesObjectChangedEvent)
                If add Then
                    AddHandler raiser.Changed, AddressOf BoundItem_Changed
                Else
                    RemoveHandler raiser.Changed, AddressOf BoundItem_Changed
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Clears the property information stored in each control, then calls UpdateBinding so the
    ''' controls refresh against the current BoundItems.
    ''' </summary>
    Public Sub ResetPropertyInfos()
        For Each control In lPropertyEditorControls.Values
            control.ClearPropertyInfo()
        Next
        UpdateBinding()
    End Sub
    ''' <summary>
    ''' During a batch the item is only queued, and NotifyItemsChanged binds it later. Otherwise it
    ''' replaces all bound items, refreshes the controls, and only then subscribes to the item's
    ''' Changed event.
    ''' </summary>
    Public Sub SetBoundItem(ByVal item As Object)
        If isItemsChanging Then
            ' while items are changing bound items will be set only when isItemsChanging is False
            pendingBoundItems.Add(item, False)
            Return
        Else
            ' ClearBoundItems also detaches the previous items' handlers.
            If lBoundItems.Count > 0 Then
                ClearBoundItems()
            End If
            lBoundItems.Add(item, False)
            UpdateBinding()
            ' Subscribing after the refresh means a change the item raises during UpdateBinding
            ' does not start a nested refresh.
            ManageHandlers(item, True)
        End If
    End Sub
    ''' <summary>
    ''' Multi-item counterpart of SetBoundItem. Outside a batch, items is enumerated twice (to add
    ''' and to subscribe), so it must yield the same items both times.
    ''' </summary>
    Public Sub SetBoundItems(ByVal items As IEnumerable)
        If isItemsChanging Then
            ' while items are changing bound items will be set only when isItemsChanging is False
            For Each item As Object In items
                pendingBoundItems.Add(item, False)
            Next
            Return
        Else
            If lBoundItems.Count > 0 Then
                ClearBoundItems()
            End If
            For Each item As Object In items
                lBoundItems.Add(item, False)
            Next
            UpdateBinding()
            ManageHandlers(items, True)
        End If
    End Sub
    ''' <summary>
    ''' Only reorders the list; controls are not refreshed here.
    ''' </summary>
    Public Sub SortBoundItems(ByVal cmpr As IComparer(Of Object))
        lBoundItems.SortStacked(cmpr)
    End Sub
    ' Notifies bound controls that they should display and edit the value of the property they are bound to
    ' with reference to the state of BoundItems.
    Public Sub UpdateBinding()
        ' The Table view button is updated even while binding updates are suppressed.
        If dataViewButton IsNot Nothing Then
            dataViewButton.Enabled = lBoundItems.Count > 0
        End If
        If lSuppressBindingUpdate Then Return
        RaiseEvent BindingUpdating(Me, New EventArgs)
        ' The dictionary holds every control added through AddControlInternal, including those
        ' inside groups, so grouped controls refresh too.
        For Each control In lPropertyEditorControls.Values
            control.UpdateBinding()
        Next
        RaiseEvent BindingUpdated(Me, New EventArgs)
    End Sub
    ' Reads states (maximized or minimized) of GroupBoxes from disk.
    Public Shared Sub ReadGBMxStates(ByVal cntr As Container)
        ' Containers without a Name neither read nor write group states.
        If cntr.Name = "" Then Return
        Dim pth As String = Nothing
        ' The file holds a first line assigning gbMxStateVersion, then one GroupName = True/False
        ' line per group, as WriteGBMxStates writes it. GetSettingsFilePath returning False means
        ' nothing is read.
        If cntr.GetSettingsFilePath("gbMxState", pth) Then
            If Not System.IO.File.Exists(pth) Then Return
            Dim controlName As String = Nothing
            Dim assignedValue As String = Nothing
            Using rdr As New IO1.Rdr(pth)
                ' A file with a different version is ignored entirely; Integer.Parse throws if the
                ' value is not an integer.
                If Integer.Parse(Reflection.ParseAssignmentString(rdr.ReadLine)) = gbMxStateVersion Then
                    While Not rdr.EndOfStream
                        Reflection.ParseAssignmentString(rdr.ReadLine, controlName, assignedValue)
                        ' Names that no longer match a child, and disabled groups, are skipped, so
                        ' a disabled group keeps its current state.
                        If cntr.Controls.ContainsKey(controlName) Then
                            Dim ctrl = cntr.Controls(controlName)
                            If ctrl.Enabled AndAlso GetType(GroupBox).IsAssignableFrom(ctrl.GetType) Then
                                Dim gb = DirectCast(ctrl, GroupBox)
                                ' Boolean.Parse accepts the text written by IsMaximized.ToString.
                                ' Setting the state goes through IsMaximized, so the controls
                                ' below the group shift as well.
                                gb.IsMaximized = Boolean.Parse(assignedValue)
                            End If
                        End If
                    End While
                End If
                rdr.Close()
            End Using
        End If
    End Sub
    ' Writes states (maximized or minimized) of GroupBoxes to disk.
    Public Shared Sub WriteGBMxStates(ByVal cntr As Container)
        If cntr.Name = "" Then Return
        Dim pth As String = Nothing
        If Not cntr.GetSettingsFilePath("gbMxState", pth) Then Return
        ' StreamWriter replaces any existing file at this path.
        Using writer As New System.IO.StreamWriter(pth)
            writer.WriteLine("Version = " + gbMxStateVersion.ToString)
            For Each ctrl As System.Windows.Forms.Control In cntr.Controls
                If GetType(GroupBox).IsAssignableFrom(ctrl.GetType) Then
                    Dim gb = DirectCast(ctrl, GroupBox)
                    ' Unnamed groups are skipped, since ReadGBMxStates finds groups by name.
                    If gb.Name <> "" Then
                        writer.WriteLine(gb.Name + " = " + gb.IsMaximized.ToString)
                    End If
                End If
            Next
            writer.Close()
        End Using
    End Sub
#End Region 'Public methods

#Region " Friend Methods "
    ''' <summary>
    ''' The flag is cleared first so SetBoundItems binds instead of queuing again. Then all queued
    ''' items are bound in one refresh and the queue is emptied.
    ''' </summary>
    Friend Sub NotifyItemsChanged()
        isItemsChanging = False
        If pendingBoundItems.Count > 0 Then
            SetBoundItems(pendingBoundItems)
            pendingBoundItems.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Starts a batch: until NotifyItemsChanged, SetBoundItem and SetBoundItems queue their items
    ''' and ClearBoundItems does nothing.
    ''' </summary>
    Friend Sub NotifyItemsChanging()
        isItemsChanging = True
    End Sub
    ''' <summary>
    ''' Updates are restored and refreshed only if RaiseItemsChangingEvent turned them off. If the
    ''' caller had already suppressed them, the flag stays True and no refresh happens.
    ''' </summary>
    Friend Sub RaiseItemsChangedEvent(ByVal e As ItemsChangingEventArgs)
        RaiseEvent ItemsChanged(Me, e)
        If Not wasSuppressingBindingUpdate Then
            lSuppressBindingUpdate = False
            UpdateBinding()
        End If
    End Sub
    ''' <summary>
    ''' The earlier suppression state is saved for RaiseItemsChangedEvent, and ItemsChanging
    ''' handlers run with updates suppressed. Only one state is stored, so calls must be paired and
    ''' not nested.
    ''' </summary>
    Friend Sub RaiseItemsChangingEvent(ByVal e As ItemsChangingEventArgs)
        wasSuppressingBindingUpdate = lSuppressBindingUpdate
        If Not wasSuppressingBindingUpdate Then
            lSuppressBindingUpdate = True
        End If
        RaiseEvent ItemsChanging(Me, e)
    End Sub
#End Region 'Friend methods

#Region " Protected Methods "
    ''' <summary>
    ''' By default the table rows are the bound items with no highlighted row; derived classes can
    ''' supply other rows and ask for the last row to be highlighted.
    ''' </summary>
    Protected Overridable Sub GetTableViewItems(ByRef itms As IEnumerable, ByRef highlightLastRow As Boolean)
        itms = lBoundItems.ReadOnlyList
        highlightLastRow = False ' no focus
    End Sub
    ' Allows derived classes to return some appropriate caption for the table view dialog.
    Protected Overridable Function GetTableViewTitle() As String
        Return ""
    End Function
    ''' <summary>
    ''' Text for the dialog's caption label; empty by default.
    ''' </summary>
    Protected Overridable Function GetTableViewCaption() As String
        Return ""
    End Function
    ' Called after the TableViewDialog has been closed.
    Protected Overridable Sub OnTableViewHidden(ByVal d As TableViewDialog)
    End Sub
    ' Allows interaction with the TableViewDialog
    Protected Overridable Sub OnTableViewShown(ByVal d As TableViewDialog)
    End Sub
#End Region 'Protected methods

#Region " Overriden Methods "
    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
        MyBase.OnFontChanged(e)
    End Sub
    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
        MyBase.OnLayout(e)
    End Sub
    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
    End Sub
    ' Forwards mouse wheel messages received by child controls to this control.
    Public Overrides Function PreProcessMessage(ByRef m As Message) As Boolean
        ' A mouse-wheel message aimed at a child is resent to this control's own window procedure
        ' and reported as handled, so the container handles the wheel instead of the child.
        Select Case m.Msg
            Case WM_MessageEnum.MouseWheel
                If m.HWnd <> Me.Handle Then
                    Dim msg As New Message
                    msg.HWnd = Me.Handle
                    msg.LParam = m.LParam
                    msg.WParam = m.WParam
                    msg.Msg = m.Msg
                    MyBase.WndProc(msg)
                    Return True
                End If
        End Select
        Return MyBase.PreProcessMessage(m)
    End Function
#End Region 'Overriden methods

#Region " Private Methods "

    ''' <summary>
    ''' The objects whose properties the controls display; Changed handlers are attached to those
    ''' that raise them.
    ''' </summary>
    Private lBoundItems As New List(Of Object)(New Object() {})
    ' The y-coordinate of the bottom of the last control added to the layout. This is used when we add a control
    ' to the layout, so that it can be inserted at the bottom.
    Private botLast As Integer = pad
    ''' <summary>
    ''' Set by AddDataViewButton; TableViewClick skips it when gathering grid columns.
    ''' </summary>
    Private dataViewButton As Button
    ' When set, changes of the maximized state of GroupBoxes do not move the controls below them.
    Private ignoreGbMaximize As Boolean
    ' True while the items are changing; bound items set meanwhile are kept in pendingBoundItems.
    Private isItemsChanging As Boolean
    ' The margin between the controls and the edges of their parent.
    Private Const pad As Integer = 5
    ' pendingBoundItems is used to update after the Items have finished changing.
    ' This can be used to avoid multiple intermediate updates if there are several items to add.
    Private pendingBoundItems As New List(Of Object)(New Object() {})
    ''' <summary>
    ''' Holds every property control added through AddControlInternal, keyed by PropertyName or a
    ''' generated c-number name. A duplicate PropertyName makes Dictionary.Add throw.
    ''' </summary>
    Private lPropertyEditorControls As New Dictionary(Of String, Control)
    Private lSuppressBindingUpdate As Boolean
    Private lSuppressItemChangeEvents As Boolean
    Private tbFilter As TeboSearch
    ''' <summary>
    ''' Suppression state saved by RaiseItemsChangingEvent so RaiseItemsChangedEvent can restore it.
    ''' </summary>
    Private wasSuppressingBindingUpdate As Boolean
    ''' <summary>
    ''' Written as the first line of the group-state file; files with a different value are ignored
    ''' when read.
    ''' </summary>
    Private Const gbMxStateVersion As Integer = 1

    ''' <summary>
    ''' Registers the control and places it at botLast inside parent, as wide as the parent minus
    ''' pad on each side; callers advance botLast. A control without a PropertyName gets the first
    ''' free generated name: with c1 and c2 taken, it becomes c3.
    ''' </summary>
    Private Sub AddControlInternal(ByVal parent As System.Windows.Forms.Control, ByVal control As Control)
        If control.PropertyName = "" Then
            Dim i As Integer = 1
            Do While lPropertyEditorControls.ContainsKey(key:="c" + i.ToString)
                i += 1
            Loop
            control.Name = "c" + i.ToString
            lPropertyEditorControls.Add(key:=control.Name, value:=control)
        Else
            lPropertyEditorControls.Add(key:=control.PropertyName, value:=control)
        End If
        control.Width = parent.ClientSize.Width - pad - pad
        control.Top = botLast
        control.Left = pad
        control.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' The filter text is LabelText, or the input control's text when there is no label. Inside
        ' a group the group title is prefixed, so the filter also sees the title.
        Dim lbl = control.LabelText
        If lbl = "" AndAlso control.InputControl IsNot Nothing Then lbl = control.InputControl.Text
        If parent Is Me Then ' the control is placed directly in this container
            control.filterableName = lbl
        Else ' the control is placed in a GroupBox
            control.filterableName = parent.Text + " " + lbl
        End If
        parent.Controls.Add(control)
    End Sub
    ''' <summary>
    ''' Any bound item's change refreshes all controls unless SuppressItemChangeEvents is set;
    ''' UpdateBinding still honours SuppressBindingUpdate.
    ''' </summary>
    Private Sub BoundItem_Changed(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
        If lSuppressItemChangeEvents Then Return
        UpdateBinding()
    End Sub
    ''' <summary>
    ''' Called by GroupBox.IsMaximized after the height has changed. deltaHeight is how much the
    ''' layout shrinks: expanding a group with MaximizedHeight 80 gives 18 - 80 = -62, so botLast
    ''' and every later child move down 62 pixels.
    ''' </summary>
    Private Sub NotifyGroupBoxIsMaximizedChanged(ByVal gb As GroupBox)
        If ignoreGbMaximize Then Return
        Dim startIdx = Me.Controls.IndexOf(gb)
        Dim deltaHeight As Integer
        If gb.IsMaximized Then
            deltaHeight = gb.MinimizedHeight - gb.MaximizedHeight
        Else
            deltaHeight = gb.MaximizedHeight - gb.MinimizedHeight
        End If
        ' adjust the bottom of the layout whenever a group changes its maximized state
        botLast = botLast - deltaHeight
        ' starting from the next control, translate its y-coordinate (all the controls below
        ' the maximized/minimized group move up or down depending on its state)
        For i = startIdx + 1 To Me.Controls.Count - 1
            ' Controls order is taken as top-to-bottom order, since children are appended in the
            ' order they are stacked.
            Dim ctrl = Me.Controls.Item(i)
            ctrl.Top = ctrl.Top - deltaHeight
        Next
    End Sub
    ''' <summary>
    ''' Gathers one grid column from each enabled property control that defines one, both direct
    ''' children and controls in enabled groups, then shows the modal dialog over the rows from
    ''' GetTableViewItems.
    ''' </summary>
    Private Sub TableViewClick(ByVal sender As Object, ByVal e As ButtonClickArgs)
        Dim ctrlType = GetType(Control)
        Dim gbType = GetType(GroupBox)
        Dim colDefs As New List(Of System.Windows.Forms.DataGridViewColumn)(New DataGridViewColumn() {})
        For Each c As System.Windows.Forms.Control In Controls
            ' Disabled controls and groups are left out of the table.
            If c IsNot dataViewButton AndAlso c.Enabled Then
                If GetType(Control).IsAssignableFrom(c.GetType) Then
                    Dim pec = DirectCast(c, Control)
                    Dim colDef = pec.DataGridViewColumn
                    If colDef IsNot Nothing Then
                        colDefs.Add(colDef, False)
                    End If
                ElseIf GetType(GroupBox).IsAssignableFrom(c.GetType) Then
                    Dim gb = DirectCast(c, GroupBox)
                    If gb.Enabled Then
                        For Each ctrl As System.Windows.Forms.Control In gb.Controls
                            If GetType(Control).IsAssignableFrom(ctrl.GetType) Then
                                Dim pec = DirectCast(ctrl, Control)
                                Dim colDef = pec.DataGridViewColumn
                                If colDef IsNot Nothing Then
                                    colDefs.Add(colDef, False)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Next
        ' With no columns, only a message is shown and no dialog opens.
        If colDefs.Count = 0 Then
            MessageBox.Show(Me, "Sorry, there are no properties available to edit in table format.", "No properties available", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Rows are copied into a BindingList so grid edits can be relayed through its ListChanging
        ' and ListChanged1 events.
        Dim tableItems As New BindingList(Of Object)()
        Dim itms As IEnumerable = Nothing
        Dim highlightLastRow As Boolean
        GetTableViewItems(itms, highlightLastRow)
        For Each item As Object In itms
            tableItems.Add(item)
        Next
        Using d As New TableViewDialog
            d.PropertyEditor = Me
            d.Name = "PropertyEditorTableDialog"
            d.lblCaption.Text = GetTableViewCaption()
            d.Text = GetTableViewTitle()
            d.SetDataSource(colDefs, tableItems, highlightLastRow)
            ' Handlers are attached after SetDataSource, so changes made while loading the data
            ' source are not relayed.
            AddHandler tableItems.ListChanging, AddressOf TableView_DataSourceChanging
            AddHandler tableItems.ListChanged1, AddressOf TableView_DataSourceChanged
            ' Derived classes adjust the dialog before it is shown; OnTableViewHidden runs after
            ' it closes, before Using disposes it.
            OnTableViewShown(d)
            d.ShowDialog(Me)
            RemoveHandler tableItems.ListChanging, AddressOf TableView_DataSourceChanging
            RemoveHandler tableItems.ListChanged1, AddressOf TableView_DataSourceChanged
            OnTableViewHidden(d)
        End Using
    End Sub
    Private Sub TableView_DataSourceChanging(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        RaiseEvent TableViewListChanging(Me, e)
    End Sub
    Private Sub TableView_DataSourceChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        RaiseEvent TableViewListChanged(Me, e)
    End Sub
    ' Applies the filter text to the controls and rearranges the layout.
    Private Sub tbFilter_CriteriaChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The layout starts below the filter text box.
        botLast = tbFilter.Bottom + pad
        ' Group boxes are positioned here, so their maximized state changes must not move other controls.
        ignoreGbMaximize = True
        ' An empty filter restores everything: every property control is shown and re-stacked, and
        ' every group is collapsed.
        If tbFilter.Text = "" Then
            For Each C As System.Windows.Forms.Control In Controls
                If GetType(GroupBox).IsAssignableFrom(C.GetType) Then
                    Dim Box As GroupBox = DirectCast(C, GroupBox)
                    ' 1. Show all controls of the group.
                    Dim secondPass = 20
                    For Each SubControl As System.Windows.Forms.Control In Box.Controls
                        If GetType(Control).IsAssignableFrom(SubControl.GetType) Then
                            Dim PEC = DirectCast(SubControl, Control)
                            PEC.filteredOut = False
                            SubControl.Visible = True
                            SubControl.Top = secondPass
                            secondPass = SubControl.Bottom
                        End If
                    Next SubControl
                    ' 2. We now know the group's size.
                    Box.MaximizedHeight = secondPass + pad
                    ' 3. Position the group below the previous control.
                    Box.Top = botLast + 10
                    ' Collapsing under ignoreGbMaximize only sets the group's height, so botLast
                    ' comes from the collapsed bottom (18 pixels) plus the 10-pixel gap.
                    Box.filteredOut = False
                    Box.IsMaximized = False
                    botLast = Box.Bottom + 10
                    Box.Visible = True
                ElseIf GetType(Control).IsAssignableFrom(C.GetType) Then
                    Dim item = DirectCast(C, Control)
                    item.filteredOut = False
                    C.Top = botLast
                    botLast = item.Bottom
                    C.Visible = True
                End If
            Next C
        Else
            ' Groups auto-expand only once at least two characters are typed; a single character
            ' filters without expanding.
            Dim autoExpand As Boolean = tbFilter.TextLength >= 2
            For Each C As System.Windows.Forms.Control In Controls
                If GetType(GroupBox).IsAssignableFrom(C.GetType) Then
                    Dim Box As GroupBox = DirectCast(C, GroupBox)
                    ' The group counts as filtered out until one of its property controls matches.
                    Box.filteredOut = True
                    ' 1. Show only the controls whose filterable name matches the filter;
                    '    the group is filtered out if none of them matches.
                    For Each SubControl As System.Windows.Forms.Control In Box.Controls
                        If GetType(Control).IsAssignableFrom(SubControl.GetType) Then
                            Dim PEC = DirectCast(SubControl, Control)
                            PEC.filteredOut = Not tbFilter.IsMatch(PEC.filterableName)
                            SubControl.Visible = Not PEC.filteredOut
                            If Not PEC.filteredOut Then Box.filteredOut = False
                        End If
                    Next SubControl
                    If Not Box.filteredOut Then
                        ' 2. Stack the visible controls, starting 20 pixels below the top of the group.
                        Dim secondPass = 20
                        For Each SubControl As System.Windows.Forms.Control In Box.Controls
                            If GetType(Control).IsAssignableFrom(SubControl.GetType) Then
                                Dim PEC = DirectCast(SubControl, Control)
                                If Not PEC.filteredOut Then
                                    SubControl.Top = secondPass
                                    secondPass = SubControl.Bottom
                                End If
                            End If
                        Next SubControl
                        ' 3. We now know the group's size.
                        Box.MaximizedHeight = secondPass + pad
                        ' 4. Position the group below the previous control.
                        Box.Top = botLast + 10
                        ' 5. Finally, expand while search words are typed (only after two characters).
                        If autoExpand AndAlso Box.IsMaximized = False Then
                            Box.IsMaximized = True
                        End If
                        botLast = Box.Bottom + 10
                    End If
                    ' The GroupBox itself is hidden if none of its controls matches the filter.
                    Box.Visible = Not Box.filteredOut
                ElseIf GetType(Control).IsAssignableFrom(C.GetType) Then
                    ' A non-matching direct control keeps its old Top but is hidden, so it takes
                    ' no space in the new stack.
                    Dim item = DirectCast(C, Control)
                    item.filteredOut = Not tbFilter.IsMatch(item.filterableName)
                    If Not item.filteredOut Then
                        C.Top = botLast
                        botLast = item.Bottom
                    End If
                    item.Visible = Not item.filteredOut
                End If
            Next
        End If
        ' Turned back on only after the whole pass, so later clicks on a group's button shift the
        ' controls again.
        ignoreGbMaximize = False
    End Sub

#End Region 'Private methods

#Region " GroupBox "
    ''' <summary>
    ''' Collapsible group whose height toggles between MaximizedHeight and a fixed 18 pixels, with a
    ''' plus/minus button at the top right. Each toggle is reported to the owning Container so the
    ''' following controls move, and Enabled and the expanded state can follow a checkbox.
    ''' </summary>
    Public Class GroupBox
        Inherits System.Windows.Forms.GroupBox

        ''' <summary>
        ''' Small expand/collapse button anchored to the group's top-right corner.
        ''' </summary>
        Friend bExpand As MainClassLibrary.Button
        Private boundCheckBox As System.Windows.Forms.CheckBox
        Private buttonPen As New Pen(Color.FromArgb(255, 100, 100, 100), 1.0!)
        ''' <summary>
        ''' Set by the container's filter pass; True when none of the group's property controls
        ''' matches.
        ''' </summary>
        Friend filteredOut As Boolean
        Private lIsBoundEnabledToCheckbox As Boolean
        ''' <summary>
        ''' Groups start maximized, so setting MaximizedHeight on a new group sets its Height too.
        ''' </summary>
        Private lIsMaximized As Boolean = True
        Private lMaximizedHeight As Integer
        Private parentContainer As Container

        ''' <summary>
        ''' Left is computed from the group's Right at construction; the Right anchor then keeps the
        ''' button at the corner as the group is widened.
        ''' </summary>
        Public Sub New(ByVal parent As Container)
            TabStop = False
            parentContainer = parent
            bExpand = New MainClassLibrary.Button()
            bExpand.Name = "bExpand"
            bExpand.Size = New Size(20, 12)
            bExpand.Top = 6
            bExpand.Left = Me.Right - bExpand.Width
            bExpand.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            Me.Controls.Add(bExpand)
            AddHandler bExpand.MouseClick, AddressOf bExpand_MouseClick
            AddHandler bExpand.Paint, AddressOf bExpand_Paint
        End Sub

        Public ReadOnly Property IsBoundEnabledToCheckbox As Boolean
            Get
                Return lIsBoundEnabledToCheckbox
            End Get
        End Property
        Public Property IsMaximized As Boolean
            Get
                Return lIsMaximized
            End Get
            Set(value As Boolean)
                ' Assigning the current value does nothing, so no notification or shift happens.
                If value = lIsMaximized Then Return
                lIsMaximized = value
                If lIsMaximized Then
                    Me.Height = MaximizedHeight
                    Dim pecType = GetType(Control)
                    For Each c As System.Windows.Forms.Control In Me.Controls
                        If pecType.IsAssignableFrom(c.GetType) Then
                            Dim pec = DirectCast(c, Control)
                            ' On expanding, controls reporting BindingPending are refreshed now.
                            If pec.BindingPending Then
                                pec.UpdateBinding()
                            End If
                        End If
                    Next
                Else
                    Me.Height = MinimizedHeight
                End If
                ' The container is notified after the height has changed and computes the shift
                ' from IsMaximized.
                parentContainer.NotifyGroupBoxIsMaximizedChanged(Me)
                bExpand.Refresh()
            End Set
        End Property
        Public Property MaximizedHeight As Integer
            Get
                Return lMaximizedHeight
            End Get
            Set(value As Integer)
                ' While collapsed, only the stored value changes; the new height applies on the
                ' next expand.
                lMaximizedHeight = value
                If lIsMaximized Then
                    Me.Height = value
                End If
            End Set
        End Property
        Public ReadOnly Property MinimizedHeight As Integer
            Get
                Return 18
            End Get
        End Property

        ' Draws a minus sign when maximized and a plus sign when minimized.
        Private Sub bExpand_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
            Dim btn = DirectCast(sender, MainClassLibrary.Button)
            ' The centre of the 20 x 12 button is (10, 6): the horizontal stroke spans x 6 to 14,
            ' and the vertical stroke, drawn only when collapsed, spans y 4 to 8.
            Dim center As New Point(CInt(btn.Width / 2), CInt(btn.Height / 2))
            Dim halfWidth As Integer = 4
            Dim halfHeight As Integer = 2
            e.Graphics.DrawLine(buttonPen, center.X - halfWidth, center.Y, center.X + halfWidth, center.Y)
            If Not lIsMaximized Then
                e.Graphics.DrawLine(buttonPen, center.X, center.Y - halfHeight, center.X, center.Y + halfHeight)
            End If
        End Sub
        ' Ctrl+click expands or collapses all groups of the container.
        Private Sub bExpand_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
            ' Ctrl+click acts on all groups based on this group's state; a plain click toggles
            ' only this group.
            If My.Computer.Keyboard.CtrlKeyDown Then
                If lIsMaximized Then
                    parentContainer.CollapseAllGroups()
                Else
                    parentContainer.ExpandAllGroups()
                End If
            ElseIf lIsMaximized Then
                IsMaximized = False
            Else
                IsMaximized = True
            End If
        End Sub
        ''' <summary>
        ''' One checkbox at a time; binding again throws until UnbindEnabled is called. The group is
        ''' immediately enabled and expanded, or disabled and collapsed, to match Checked.
        ''' </summary>
        Public Sub BindEnabledToCheckBox(ByVal chkb As System.Windows.Forms.CheckBox)
            If lIsBoundEnabledToCheckbox Then Throw New Exception("Already bound")
            boundCheckBox = chkb
            lIsBoundEnabledToCheckbox = True
            Me.Enabled = chkb.Checked
            IsMaximized = Me.Enabled
            AddHandler chkb.CheckedChanged, AddressOf BoundCheckBox_CheckedChanged
        End Sub
        ''' <summary>
        ''' Overload for the library's CheckBox; it binds to the WinForms CheckBox it wraps.
        ''' </summary>
        Public Sub BindEnabledToCheckBox(ByVal chkb As CheckBox)
            BindEnabledToCheckBox(chkb.checkBox)
        End Sub
        Private Sub BoundCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.Enabled = boundCheckBox.Checked
            IsMaximized = Me.Enabled
        End Sub
        ''' <summary>
        ''' Handlers are detached whether or not disposing is True; the pen is disposed only on
        ''' explicit disposal.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If boundCheckBox IsNot Nothing Then
                RemoveHandler boundCheckBox.CheckedChanged, AddressOf BoundCheckBox_CheckedChanged
            End If
            RemoveHandler bExpand.MouseClick, AddressOf bExpand_MouseClick
            RemoveHandler bExpand.Paint, AddressOf bExpand_Paint
            If disposing Then buttonPen.Dispose()
            MyBase.Dispose(disposing)
        End Sub
        ''' <summary>
        ''' On enabled groups, a rectangle the size of the title is cleared with the back colour at
        ''' (4, 0) and the title redrawn in a fixed colour; disabled groups keep the default
        ''' drawing.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Me.Enabled Then
                Dim backBrush As SolidBrush
                Dim textBrush As New SolidBrush(Color.FromArgb(255, 0, 35, 173))
                backBrush = New SolidBrush(Me.BackColor)
                ' The graphics state is saved and restored so the text rendering hint does not
                ' carry into later drawing in this paint pass.
                Dim state = e.Graphics.Save()
                e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
                Dim textSize = e.Graphics.MeasureString(Text, Me.Font, 0)
                e.Graphics.FillRectangle(backBrush, New Rectangle(4, 0, CInt(textSize.Width), CInt(textSize.Height)))
                e.Graphics.DrawString(Text, Me.Font, textBrush, 4.0!, 0.0!)
                e.Graphics.Restore(state)
                backBrush.Dispose()
                textBrush.Dispose()
            End If
        End Sub
        ''' <summary>
        ''' Only the link to the checkbox is removed; Enabled and IsMaximized keep their current
        ''' values.
        ''' </summary>
        Public Sub UnbindEnabled()
            RemoveHandler boundCheckBox.CheckedChanged, AddressOf BoundCheckBox_CheckedChanged
            boundCheckBox = Nothing
            lIsBoundEnabledToCheckbox = False
        End Sub
    End Class
#End Region 'GroupBox
End Class
End Namespace
