' Editor panels hosted by a CadPanel. Each panel has a hand-drawn close button and expand button,
' plus a status strip at the bottom that shows timed messages. The CadPanel-aware constructor
' stores the panel, adds the strip and then turns on OnParentChanged. From then on, each attach
' lays out mainPanel and maximizes the editor, and each detach resets the maximized flag. Show and
' Hide go through CadPanel.ShowEditor and CadPanel.HideEditor. The nested property-editor controls
' attach handlers to CadPanel drawing and unit/format events, either while focused (the list
' boxes) or while parented (the text boxes). They call Regen or Refresh so that overlays and
' formatting follow.
Imports MainClassLibrary
Imports MainClassLibrary.PropertyEditor

Public Class EditorBase

#Region "Properties"

    ''' <summary>
    ''' Two-pixel grey pen shared by the close and expand glyph paint handlers.
    ''' </summary>
    Private buttonPen As New Pen(Color.FromArgb(255, 100, 100, 100), 2)
    Private lCadPanel As CadPanel
    ''' <summary>
    ''' Set only at the end of the CadPanel constructor. Until then OnParentChanged returns at once,
    ''' so parent changes during InitializeComponent, or on an editor built by the parameterless
    ''' constructor, run no layout.
    ''' </summary>
    Private isLoaded As Boolean
    ''' <summary>
    ''' Backing flag read by the expand glyph. OnParentChanged writes it directly on detach,
    ''' bypassing the height and anchor side effects of IsMaximized.
    ''' </summary>
    Private lIsMaximized As Boolean
    Private lStatusStrip As StatusStripStretcher


    Public ReadOnly Property CadPanel As CadPanel
        Get
            Return lCadPanel
        End Get
    End Property


    ''' <summary>
    ''' Forwards straight to the close button's Enabled state, so it also controls whether
    ''' bClose_Click can fire.
    ''' </summary>
    Public Property EnableUIClose As Boolean
        Get
            Return bClose.Enabled
        End Get
        Set(value As Boolean)
            bClose.Enabled = value
        End Set
    End Property


    Public Property IsMaximized As Boolean
        Get
            Return lIsMaximized
        End Get
        Set(value As Boolean)
            ' The equality guard means Bottom is added to or taken from Anchor only on a real
            ' state change, so the flag arithmetic below runs once per change.
            If value = lIsMaximized Then Exit Property
            lIsMaximized = value

            If lIsMaximized Then
                Height = MaximizedHeight
                ' Anchoring to the bottom lets a maximized editor stretch with its parent; a
                ' minimized editor keeps the fixed MinimizedHeight.
                Anchor = Anchor + AnchorStyles.Bottom
            Else
                Height = MinimizedHeight
                Anchor = Anchor - AnchorStyles.Bottom
            End If
        End Set
    End Property


    Public ReadOnly Property IsShowing As Boolean
        Get
            ' True only while this editor is a direct child of its CadPanel; an editor parented
            ' anywhere else reports False.
            Return CadPanel.Controls.Contains(Me)
        End Get
    End Property


    Public ReadOnly Property MaximizedHeight As Integer
        Get
            ' With a non-CadPanel parent the editor fills that parent less 10 px (parent height
            ' 600 gives 590). With no parent, or a CadPanel parent, AndAlso falls to
            ' CadPanel.GetMaxEditorHeight.
            If Parent IsNot Nothing AndAlso Not GetType(CadPanel).IsAssignableFrom(Parent.GetType) Then _
            Return Parent.Height - 10 _
            Else Return CadPanel.GetMaxEditorHeight
        End Get
    End Property


    Public ReadOnly Property MinimizedHeight As Integer
        Get
            ' Also used as the height of MinimumSize, so the editor can never shrink below this
            ' header height.
            Return 44
        End Get
    End Property


    Public ReadOnly Property StatusStrip As StatusStripStretcher
        Get
            Return lStatusStrip
        End Get
    End Property


#End Region 'Properties

#Region "Methods"

    Protected Overridable Sub bClose_Click(sender As Object, e As EventArgs) Handles bClose.Click
        ' ModifierKeys is compared by equality. Ctrl alone hides every editor, and exactly
        ' Ctrl+Shift hides all but this one. Any other combination, including Shift alone or
        ' Ctrl+Alt, hides only this editor.
        If System.Windows.Forms.Control.ModifierKeys = Keys.Control Then CadPanel.HideAllEditors() _
        Else If System.Windows.Forms.Control.ModifierKeys = (Keys.Control Or Keys.Shift) Then CadPanel.HideAllEditorsExcept(Me) _
        Else Hide()
    End Sub


    Private Sub bClose_Paint(sender As Object, e As PaintEventArgs) Handles bClose.Paint
        Dim b = DirectCast(sender, MainClassLibrary.Button)
        ' Integer division by / yields a Double that is rounded when converted to Point; the two
        ' lines then form an X reaching 4 px from the centre in each direction.
        Dim p As New Point(b.Width / 2, b.Height / 2)
        Dim n As Integer = 4
        e.Graphics.DrawLine(buttonPen, p.X - n, p.Y - n, p.X + n, p.Y + n)
        e.Graphics.DrawLine(buttonPen, p.X - n, p.Y + n, p.X + n, p.Y - n)

    End Sub

    Private Sub bExpand_Paint(sender As Object, e As PaintEventArgs) Handles bExpand.Paint
        Dim b = DirectCast(sender, MainClassLibrary.Button)
        ' The centre sits 1 px lower than the close glyph. The horizontal stroke is always drawn,
        ' and the vertical stroke only while minimized, so the glyph reads as plus when collapsed
        ' and minus when expanded.
        Dim p As New Point(b.Width / 2, (b.Height / 2) + 1)
        Dim n As Integer = 4
        e.Graphics.DrawLine(buttonPen, p.X - n, p.Y, p.X + n, p.Y)
        If Not lIsMaximized Then e.Graphics.DrawLine(buttonPen, p.X, p.Y - n, p.X, p.Y + n)

    End Sub

    Private Sub bExpand_Click(sender As Object, e As EventArgs) Handles bExpand.Click
        ' Goes through the property rather than the field so height and anchor change too. The
        ' Refresh that follows repaints the glyph, which depends on lIsMaximized.
        If lIsMaximized Then _
            IsMaximized = False _
        Else _
            IsMaximized = True
        bExpand.Refresh()
    End Sub


    Public Overridable Sub Hide()
        ' A second Hide returns here immediately, so HideEditor and ClearControlsAndDispose run at
        ' most once per showing.
        If Not IsShowing Then Exit Sub
        CadPanel.HideEditor(Me)
        Me.ClearControlsAndDispose()

    End Sub

    ''' <summary>
    ''' Leaves lCadPanel and the status strip as Nothing and isLoaded False, so parent changes do
    ''' nothing on this instance.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Friend Sub New(ByVal cp As CadPanel)
        ' The panel is stored before InitializeComponent and isLoaded is set last, so
        ' OnParentChanged stays inert for the whole construction.
        lCadPanel = cp
        InitializeComponent()
        Cursor = Cursors.Default
        MinimumSize = New Size(Width, MinimizedHeight)
        lStatusStrip = New StatusStripStretcher()
        ' Adding the strip fires its own OnParentChanged, which binds it to this editor, sizes it
        ' to the client width and pins it to the bottom.
        Controls.Add(lStatusStrip)
        isLoaded = True

    End Sub


    Protected Overrides Sub OnParentChanged(e As EventArgs)
        ' Returns before the base call as well, so nothing is laid out until construction has
        ' finished.
        If Not isLoaded Then Exit Sub
        MyBase.OnParentChanged(e)
        If Parent Is Nothing Then
            ' On detach the Bottom anchor is removed and the flag reset directly. The next
            ' attach's IsMaximized = True then passes the equality guard and applies
            ' MaximizedHeight with the anchor again.
            If lIsMaximized Then Anchor = Anchor - AnchorStyles.Bottom
            lIsMaximized = False
        Else
            ' Uses the current height before maximizing. With Height 300, mainPanel.Top 30 and a
            ' 20 px strip, mainPanel becomes 245 high and the strip top becomes 275.
            mainPanel.Height = Height - mainPanel.Top - StatusStrip.Height - 5
            StatusStrip.Top = mainPanel.Bottom
            IsMaximized = True
        End If

    End Sub


    Public Sub Show()
        ' Already-showing editors are left alone; otherwise CadPanel.ShowEditor does the
        ' attaching.
        If IsShowing Then Exit Sub
        CadPanel.ShowEditor(Me)
    End Sub

#End Region 'Methods


#Region "Classes"

    ''' <summary>
    ''' Bottom strip of an editor. When idle it paints three shrinking grip lines. A posted message
    ''' shows for 8 seconds with an optional icon; clicking repeats it in a message box, and
    ''' double-clicking toggles the editor's maximized state.
    ''' </summary>
    Public Class StatusStripStretcher
        Inherits Panel

        ''' <summary>
        ''' Assigned in OnParentChanged only when the parent is an EditorBase; OnDoubleClick reads
        ''' it.
        ''' </summary>
        Private lEditorBase As EditorBase
        Private msg As String = ""
        Private msgType As StatusMessageTypeEnum
        Private format As New StringFormat
        ''' <summary>
        ''' Only this pen's Brush is used, for message text; linePen is the same colour at alpha 100
        ''' for the idle lines.
        ''' </summary>
        Private pen As New Pen(Brushes.White)
        Private linePen As New Pen(Brushes.White)
        Private showMessage As Boolean
        ''' <summary>
        ''' Runs only while a message is showing; Timer_Tick stops it after one interval.
        ''' </summary>
        Private timer As New Timer
#Region "Methods"

        Public Sub ClearMessage()
            ' Restores the north-south resize cursor, stops the countdown only if one is running,
            ' and repaints the idle lines.
            Cursor = Cursors.SizeNS
            If showMessage Then timer.Stop()
            msg = ""
            msgType = 0
            showMessage = False
            Refresh()
        End Sub

        Public Sub New()
            Name = "StatusStrip"
            ' 8000 ms, so a message stays visible for 8 seconds after the most recent PostMessage.
            timer.Interval = 8000
            ' Text too long for the layout rectangle is cut with an ellipsis instead of wrapping
            ' out of view.
            format.Trimming = StringTrimming.EllipsisCharacter
            AddHandler timer.Tick, AddressOf Timer_Tick

        End Sub

        Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
            ' Same toggle as the expand button, but through lEditorBase; the expand glyph is not
            ' refreshed here.
            If lEditorBase.IsMaximized Then lEditorBase.IsMaximized = False Else lEditorBase.IsMaximized = True
            MyBase.OnDoubleClick(e)
        End Sub


        Protected Overrides Sub OnForeColorChanged(ByVal e As System.EventArgs)
            MyBase.OnForeColorChanged(e)
            pen.Color = ForeColor
            ' Alpha 100 of 255 keeps the idle lines at about 40 percent opacity of the text
            ' colour.
            linePen.Color = Color.FromArgb(100, ForeColor)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            ' Left at its default (MessageBoxIcon.None) if msgType matches no case; a click with
            ' no message showing opens nothing.
            Dim mbi As MessageBoxIcon
            If showMessage Then
                Select Case msgType
                    Case StatusMessageTypeEnum.Error : mbi = MessageBoxIcon.Error
                    Case StatusMessageTypeEnum.Exclamation : mbi = MessageBoxIcon.Warning
                    Case StatusMessageTypeEnum.Information : mbi = MessageBoxIcon.Information
                    Case StatusMessageTypeEnum.None : mbi = MessageBoxIcon.None
                End Select
                ' Modal, owned by this strip, so the full text is readable even when the strip
                ' trimmed it.
                MessageBox.Show(Me, msg, "CadPanel Editor Message", MessageBoxButtons.OK, mbi)
            End If

        End Sub


        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)

            If showMessage Then
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
                ' A None message gets the whole strip less a 4 px margin. Typed messages draw a 16
                ' px icon at x 4, and their text starts at 22, leaving a 2 px gap and a 4 px right
                ' margin.
                If msgType = StatusMessageTypeEnum.None Then
                    e.Graphics.DrawString(msg, Font, pen.Brush, New Rectangle(4, 4, Width - 8, Height - 8), format)
                Else
                    Select Case msgType
                        Case StatusMessageTypeEnum.Error : e.Graphics.DrawImage(My.Resources.Icon16_Error, 4, 0)
                        Case StatusMessageTypeEnum.Exclamation : e.Graphics.DrawImage(My.Resources.Icon16_Exclamation, 4, 0)
                        Case StatusMessageTypeEnum.Information : e.Graphics.DrawImage(My.Resources.Icon16_Information, 4, 0)
                    End Select
                    e.Graphics.DrawString(msg, Font, pen.Brush, New Rectangle(22, 4, Width - 26, Height - 8), format)

                End If

            Else
                Dim s As New PointF(Width * 0.1, 4)
                Dim f As New PointF(Width * 0.9, 4)
                For n = 1 To 3
                    e.Graphics.DrawLine(linePen, s, f)
                    s.Y += 2
                    f.Y += 2
                    s.X += 10
                    f.X -= 10

                Next

            End If
        End Sub


        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            ' Detaching keeps the old editor reference and layout; only attaching re-binds.
            If Parent Is Nothing Then Exit Sub
            If GetType(EditorBase).IsAssignableFrom(Parent.GetType) Then _
                lEditorBase = Parent
            ' Fills the parent's client width at a fixed 20 px height, flush with the bottom. The
            ' Bottom, Left and Right anchors keep it there as the editor resizes.
            Width = Parent.ClientSize.Width
            Height = 20
            Top = Parent.ClientRectangle.Height - Height
            Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            ' Re-synced here because attaching can change the inherited ForeColor without the
            ' strip being told through OnForeColorChanged.
            pen.Color = ForeColor
            linePen.Color = Color.FromArgb(100, ForeColor)
        End Sub


        Public Sub PostMessage(ByVal msg As String, ByVal messageType As StatusMessageTypeEnum)
            ' A new message replaces the old one and restarts the full 8-second countdown rather
            ' than queueing.
            If showMessage Then timer.Stop()
            Me.msg = msg
            Me.msgType = messageType
            showMessage = True
            timer.Start()
            Refresh()

        End Sub


        Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            ' One-shot: msg and msgType stay set but are ignored until the next PostMessage,
            ' because painting and clicks check showMessage.
            timer.Stop()
            showMessage = False
            Refresh()
        End Sub

#End Region 'Methods
    End Class

    ''' <summary>
    ''' Lists the fill or hole sub-shapes of a compound shape. While focused it highlights the
    ''' selected items on the CadPanel, and Delete removes them from the single bound shape.
    ''' </summary>
    Public Class CompoundSubShapeListBox
        Inherits MainClassLibrary.PropertyEditor.ListBox

#Region "Fields"

        Private cadPanel As CadPanel
        ''' <summary>
        ''' Chooses between RemoveFillRange and RemoveHoleRange when Delete is pressed.
        ''' </summary>
        Private isForFills As Boolean

#End Region 'Fields


#Region "Methods"
        ''' <summary>
        ''' Subscribed only between GotFocus and LostFocus, so highlights appear only while the list
        ''' has focus.
        ''' </summary>
        Private Sub CadPanel_DrawTemp(ByVal sender As Object, ByVal e As EventArgs, ByVal g As Graphics)
            If Me.listBox.SelectedItems.Count = 0 Then Exit Sub
            Dim selObjects As IEnumerable = Me.listBox.SelectedItems
            If selObjects IsNot Nothing Then
                ' Both DrawContextEnum flags are combined so the selection is drawn as a
                ' highlighted selected preview.
                cadPanel.Highlight(g, selObjects, DrawContextEnum.Highlight Or DrawContextEnum.SelectedPreview)
            End If

        End Sub

        Public Sub New(ByVal parentEditor As Container, ByVal labelText As String, ByVal propertyName As String,
                       ByVal isForFills As Boolean, Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing)
            MyBase.New(parentEditor, labelText, propertyName, "", buttonCallback, Nothing, Nothing, Nothing, Nothing, Nothing, 13)
            Me.isForFills = isForFills
            AddHandler Me.listBox.KeyDown, AddressOf Me.listBox_KeyDown
            AddHandler Me.listBox.GotFocus, AddressOf listBox_GotFocus
            AddHandler Me.listBox.LostFocus, AddressOf listBox_LostFocus
            AddHandler Me.listBox.SelectedValueChanged, AddressOf listBox_SelectedValueChanged


        End Sub

        Private Sub listBox_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
            ' The CadPanel is taken from the first bound entity. With nothing bound, no handler is
            ' added and cadPanel stays Nothing, so LostFocus later does nothing.
            If PropertyEditor.BoundItemCount = 0 Then Exit Sub
            Dim entity As eEntity = PropertyEditor.BoundItems(0)
            cadPanel = entity.CadPanel
            AddHandler cadPanel.DrawTemp, AddressOf CadPanel_DrawTemp
            ' Regen makes the CadPanel redraw so the new DrawTemp handler paints the highlight at
            ' once.
            cadPanel.Regen()


        End Sub


        Private Sub listBox_KeyDown(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.Delete Then
                If Me.listBox.SelectedItems.Count = 0 Then Exit Sub
                ' Removal targets one compound shape, so multi-item binding and empty selections
                ' are ignored.
                If PropertyEditor.BoundItemCount <> 1 Then Exit Sub
                Dim item As IeCompoundShape = PropertyEditor.BoundItems(0)
                ' The changing and changed events bracket the removal, so listeners see the state
                ' before and after it.
                RaiseItemsChangingEvent(PropertyEditor, New ItemsChangingEventArgs(Me))
                If isForFills Then item.RemoveFillRange(Me.listBox.SelectedItems) _
                Else item.RemoveHoleRange(Me.listBox.SelectedItems)
                RaiseItemsChangedEvent(PropertyEditor, New ItemsChangingEventArgs(Me))
                ' cadPanel is set only while focused, so a Delete handled without a prior GotFocus
                ' skips the redraw.
                If cadPanel IsNot Nothing Then cadPanel.Regen()
            End If


        End Sub


        Private Sub listBox_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
            If cadPanel Is Nothing Then Exit Sub
            ' Removes the one handler added in GotFocus and regenerates to erase the highlight.
            ' Clearing the field stops SelectedValueChanged from regenerating after focus is gone.
            RemoveHandler cadPanel.DrawTemp, AddressOf CadPanel_DrawTemp
            cadPanel.Regen()
            cadPanel = Nothing

        End Sub


        Private Sub listBox_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' Redraws only while focused, so the highlight follows the selection.
            If cadPanel IsNot Nothing Then cadPanel.Regen()

        End Sub


#End Region 'Methods

    End Class

    ''' <summary>
    ''' Lists grips. While focused it draws tracking for the selected grip on the CadPanel, using
    ''' the same focus-scoped DrawTemp subscription as CompoundSubShapeListBox.
    ''' </summary>
    Public Class GripLocationListBox
        Inherits MainClassLibrary.PropertyEditor.ListBox

#Region "Fields"

        Private cadPanel As CadPanel

#End Region 'Fields


#Region "Methods"

        Private Sub CadPanel_DrawTemp(ByVal sender As Object, ByVal e As EventArgs, ByVal g As Graphics)
            ' SelectedItem is Nothing when no grip is selected, and then nothing is drawn.
            Dim selectedGrip As Grip = Me.listBox.SelectedItem
            If selectedGrip IsNot Nothing Then Grip.DrawTracking(Me.listBox.SelectedItem, g, cadPanel)

        End Sub

        Public Sub New(ByVal parentEditor As Container, ByVal labelText As String, ByVal propertyName As String,
                       Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing)
            MyBase.New(parentEditor, labelText, propertyName, "", buttonCallback, Nothing, Nothing, Nothing, Nothing, Nothing, 13)
            AddHandler Me.listBox.GotFocus, AddressOf listBox_GotFocus
            AddHandler Me.listBox.LostFocus, AddressOf listBox_LostFocus
            AddHandler Me.listBox.SelectedValueChanged, AddressOf listBox_SelectedValueChanged

        End Sub


        Private Sub listBox_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
            ' The panel comes from the first bound entity; with nothing bound no handler is
            ' attached.
            If PropertyEditor.BoundItemCount = 0 Then Exit Sub
            Dim entity As eEntity = PropertyEditor.BoundItems(0)
            cadPanel = entity.CadPanel
            AddHandler cadPanel.DrawTemp, AddressOf CadPanel_DrawTemp
            cadPanel.Regen()

        End Sub


        Private Sub listBox_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
            ' Removes the GotFocus handler, regenerates to erase the tracking and forgets the
            ' panel so selection changes stop causing redraws.
            If cadPanel Is Nothing Then Exit Sub
            RemoveHandler cadPanel.DrawTemp, AddressOf CadPanel_DrawTemp
            cadPanel.Regen()
            cadPanel = Nothing

        End Sub


        Private Sub listBox_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs)
            If cadPanel IsNot Nothing Then cadPanel.Regen()

        End Sub


#End Region 'Methods

    End Class

    ''' <summary>
    ''' Edits one grip position through the path "Grips(n).GrippedPoint" (gripIndex 2 gives
    ''' "Grips(2).GrippedPoint"). Units and format follow the panel's LengthFormatTracking. While
    ''' the box is focused, that grip is drawn as tracking on every bound entity.
    ''' </summary>
    Public Class GripLocationTextBox
        Inherits MainClassLibrary.PropertyEditor.VectorTextBox

#Region "Fields"

        Private cadPanel As CadPanel
        Private lGripIndex As Integer

#End Region 'Fields


#Region "Properties"

        Public ReadOnly Property GripIndex As Integer
            Get
                Return lGripIndex
            End Get
        End Property


#End Region 'Properties


#Region "Methods"

        Private Sub CadPanel_DrawTemp(ByVal sender As Object, ByVal e As EventArgs, ByVal g As Graphics)
            ' DrawTemp stays subscribed for as long as the box is parented, so this focus check is
            ' what limits drawing to editing time.
            If Not Me.textBox.Focused Then Exit Sub
            If PropertyEditor.BoundItemCount = 0 Then Exit Sub
            For Each entity As eEntity In PropertyEditor.BoundItems
                ' Entities with fewer grips than lGripIndex + 1 are skipped rather than indexed
                ' out of range.
                If entity.Grips.Count > lGripIndex Then Grip.DrawTracking(entity.Grips(lGripIndex), g, cadPanel)
            Next

        End Sub


        Private Sub CadPanel_UnitsOrFormatChanged(sender As Object, e As ObjectChangedEventArgs)
            ' Other property changes are ignored; a length-unit change drops the cached property
            ' info and rebinds if anything is bound.
            If e.ChangedPropertyName = "LengthUnits" Then
                ClearPropertyInfo()
                If PropertyEditor.BoundItemCount > 0 Then UpdateBinding()
            End If
        End Sub

        Private Sub DimensionFormat_Changed(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
            ' Copies the panel's current tracking units and format into the box, then rebinds so
            ' shown values are reformatted.
            textBox.DefaultUnits = cadPanel.LengthFormatTracking.Units
            textBox.Format = cadPanel.LengthFormatTracking.Format
            If PropertyEditor.BoundItemCount > 0 Then Me.UpdateBinding()
        End Sub


        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Removes the two handlers the constructor added; the DrawTemp and focus handlers are
            ' removed separately on detach.
            RemoveHandler cadPanel.LengthFormatTracking.Changed, AddressOf DimensionFormat_Changed
            RemoveHandler cadPanel.UnitsOrFormatChanged, AddressOf CadPanel_UnitsOrFormatChanged
            MyBase.Dispose(disposing)
        End Sub

        Public Sub New(ByVal cp As CadPanel, ByVal parentEditor As Container, ByVal labelText As String, ByVal gripIndex As Integer,
                       Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False,
                                                        Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing, Optional ByVal buttonImage As Image = Nothing,
                                                        Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing)

            ' The property path is built from the index, and the panel's current tracking format
            ' and units seed the base control.
            MyBase.New(parentEditor, labelText, "Grips(" & gripIndex.ToString & ").GrippedPoint", toolTipText,
                   [readOnly], buttonCallback, buttonImage, multipleValueCallback, cp.LengthFormatTracking.Format, cp.LengthFormatTracking.Units, Nothing)
            cadPanel = cp
            lGripIndex = gripIndex
            AddHandler cadPanel.LengthFormatTracking.Changed, AddressOf DimensionFormat_Changed
            AddHandler cadPanel.UnitsOrFormatChanged, AddressOf CadPanel_UnitsOrFormatChanged

        End Sub


        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            ' DrawTemp and focus handlers follow parent attachment, so a box moved between parents
            ' subscribes only once per attach.
            If Parent Is Nothing Then
                RemoveHandler cadPanel.DrawTemp, AddressOf CadPanel_DrawTemp
                RemoveHandler textBox.GotFocus, AddressOf textBox_GotFocus
                RemoveHandler textBox.LostFocus, AddressOf textBox_LostFocus
            Else
                AddHandler cadPanel.DrawTemp, AddressOf CadPanel_DrawTemp
                AddHandler textBox.GotFocus, AddressOf textBox_GotFocus
                AddHandler textBox.LostFocus, AddressOf textBox_LostFocus
            End If
        End Sub

        Private Sub textBox_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
            If cadPanel Is Nothing Then Exit Sub
            If PropertyEditor.BoundItemCount = 0 Then Exit Sub
            ' Refresh repaints the panel so the DrawTemp handler, now seeing focus, draws the
            ' tracked grip.
            cadPanel.Refresh()
        End Sub


        Private Sub textBox_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
            If cadPanel Is Nothing Then Exit Sub
            ' Repaints so the tracking disappears once the focus check fails.
            cadPanel.Refresh()
        End Sub
#End Region 'Methods

    End Class

    ''' <summary>
    ''' Text box for the Name of an IReference. The owner dictionary validates new names in both the
    ''' single-item box and its grid column. The box is disabled while it shows several differing
    ''' values.
    ''' </summary>
    Public Class NameTextBox
        Inherits MainClassLibrary.PropertyEditor.ValidatingTextBox

        Private Class NameColumn
            Inherits ValidatingColumn

#Region "Fields"

            Private parent As NameTextBox

#End Region 'Fields


#Region "Methods"

            Public Overrides Function TextIsValid(ByVal c As TextBoxCell, ByRef errMsg As String) As Boolean
                ' The edited cell's row indexes into the grid's IList data source to find the
                ' reference being renamed.
                Dim reference As IReference = DirectCast(Me.DataGridView.DataSource, IList)(c.RowIndex)
                Dim dictionary As IReferenceDictionary = reference.Owner
                Dim editedName As String = c.EditedFormattedValue
                ' Keeping the current name is always accepted, even if the dictionary would reject
                ' it as already taken.
                If reference.Name = editedName Then Return True

                ' NameIsValid supplies errMsg when it rejects the edited name.
                If dictionary.NameIsValid(editedName, errMsg) Then Return True

                Return False

            End Function

            Public Sub New(ByVal parent As NameTextBox, ByVal name As String, ByVal propertyName As String,
                           Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False)
                MyBase.New(name, propertyName, toolTipText, [readOnly], Nothing, Nothing)
                Me.parent = parent
            End Sub

#End Region 'Methods

        End Class

#Region "Properties"

        Public Overrides ReadOnly Property DataGridViewColumn As System.Windows.Forms.DataGridViewColumn
            Get
                ' Each read builds a new NameColumn carrying this box's label, property name,
                ' tooltip and read-only setting.
                Return New NameColumn(Me, Me.LabelText, Me.PropertyName, Me.ToolTipText, Me.ReadOnly)
            End Get
        End Property

        Public Overrides Property InputControlValue As Object
            Get
                Return MyBase.InputControlValue
            End Get
            Set(ByVal value As Object)
                MyBase.InputControlValue = value
            End Set
        End Property

#End Region 'Properties


#Region "Methods"

        Public Sub New(parentEditor As Container, labelText As String, propertyName As String, Optional toolTipText As String = "", Optional [readOnly] As Boolean = False, Optional buttonCallback As ButtonClickEventHandler = Nothing, Optional buttonImage As Image = Nothing, Optional multipleValueCallback As MultipleValueHandler = Nothing)
            MyBase.New(parentEditor, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback, Nothing)

        End Sub


        Protected Overrides Sub textBox_Validating(sender As Object, e As ValidatingEventArgs)
            ' Skipped while the control is being set in code, so only user edits are validated.
            If IgnoreInputControlChange Then Exit Sub
            ' Checks only when enabled with exactly one bound item; a disabled box means multiple
            ' values are shown.
            If textBox.Enabled AndAlso PropertyEditor.BoundItemCount = 1 Then
                Dim item As IReference = PropertyEditor.BoundItems(0)
                Dim reference = item.Owner
                ' Cancels unless the text equals the current name or the owner accepts it;
                ' e.Message receives the owner's error text.
                e.Cancel = Not (e.NewValue = item.Name OrElse reference.NameIsValid(e.NewValue, e.Message))
            End If
        End Sub


        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' Disabled before the base shows the multiple-value state;
            ' SetInputControlValueInternal turns it back on when a single value arrives.
            textBox.Enabled = False
            MyBase.SetInputControlForMultipleValuesInternal()
        End Sub

        Protected Overrides Sub SetInputControlValueInternal(value As Object)
            MyBase.SetInputControlValueInternal(value)
            ' Re-enabled after the base sets the value, pairing with
            ' SetInputControlForMultipleValuesInternal.
            textBox.Enabled = True
        End Sub

#End Region
    End Class

    ''' <summary>
    ''' Numeric box whose units and format come from the CadPanel for a given display descriptor. It
    ''' rebinds when length units change, and also when an optional format source raises Changed.
    ''' </summary>
    Public Class NumericTextBoxWithUnits
        Inherits MainClassLibrary.PropertyEditor.NumericTextBoxWithUnits

#Region "Fields"

        Private cadPanel As CadPanel
        ''' <summary>
        ''' Only the first constructor sets this. The string-format constructor leaves it Nothing,
        ''' so that box never re-reads units or format from the panel.
        ''' </summary>
        Private dimenstionFormat As IRaisesObjectChangedEvent
        Private displayUnitsDescriptor As Integer

#End Region 'Fields


#Region "Methods"

        Private Sub CadPanel_UnitsOrFormatChanged(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
            If e.ChangedPropertyName = "LengthUnits" Then
                ClearPropertyInfo()
                ' DefaultUnits is cleared to Nothing before rebinding on a length-unit change.
                TextBox.DefaultUnits = Nothing
                If PropertyEditor.BoundItemCount > 0 Then Me.UpdateBinding()
            End If
        End Sub


        Private Sub DimensionFormat_Changed(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
            ' The stored descriptor selects which panel units and format to apply.
            TextBox.DefaultUnits = cadPanel.GetUnits(displayUnitsDescriptor)
            TextBox.Format = cadPanel.GetFormat(displayUnitsDescriptor)
            If PropertyEditor.BoundItemCount > 0 Then Me.UpdateBinding()
        End Sub


        Public Sub New(ByVal cp As CadPanel, ByVal parentEditor As Container, ByVal labelText As String, ByVal propertyName As String,
                        ByVal dimensionFormat As IRaisesObjectChangedEvent, ByVal displayUnitsDescriptor As Integer,
                        Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False,
                        Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing, Optional ByVal buttonImage As Image = Nothing,
                        Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing)

            ' Format and units are read from the panel for the descriptor at construction time.
            MyBase.New(parentEditor, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback, cp.GetFormat(displayUnitsDescriptor),
                       cp.GetUnits(displayUnitsDescriptor), cp.GetUnits(displayUnitsDescriptor), Nothing)
            cadPanel = cp
            Me.dimenstionFormat = dimensionFormat
            Me.displayUnitsDescriptor = displayUnitsDescriptor

        End Sub
        Public Sub New(ByVal cp As CadPanel, ByVal parentEditor As Container, ByVal labelText As String, ByVal propertyName As String, ByVal dimensionFormat As String, ByVal displayUnitsDescriptor As Integer,
                        Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False,
                        Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing, Optional ByVal buttonImage As Image = Nothing,
                        Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing)

            MyBase.New(parentEditor, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback, cp.GetFormat(displayUnitsDescriptor),
                       cp.GetUnits(displayUnitsDescriptor), cp.GetUnits(displayUnitsDescriptor), Nothing)
            cadPanel = cp
            ' The fixed format string replaces the panel format passed to the base.
            TextBox.Format = dimensionFormat
            Me.displayUnitsDescriptor = displayUnitsDescriptor

        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            If Parent Is Nothing Then
                ' The Nothing check is needed because the string-format constructor never sets
                ' dimenstionFormat; the CadPanel subscription applies to both.
                If dimenstionFormat IsNot Nothing Then RemoveHandler dimenstionFormat.Changed, AddressOf DimensionFormat_Changed
                RemoveHandler cadPanel.UnitsOrFormatChanged, AddressOf CadPanel_UnitsOrFormatChanged
            Else
                If dimenstionFormat IsNot Nothing Then AddHandler dimenstionFormat.Changed, AddressOf DimensionFormat_Changed
                AddHandler cadPanel.UnitsOrFormatChanged, AddressOf CadPanel_UnitsOrFormatChanged
            End If
        End Sub

#End Region 'Methods

    End Class

    ''' <summary>
    ''' Vector box whose units and format come from the CadPanel for a display descriptor. It
    ''' rebinds on length-unit changes and whenever the supplied format source changes.
    ''' </summary>
    Public Class VectorTextBox
        Inherits MainClassLibrary.PropertyEditor.VectorTextBox

#Region "Fields"

        Private cadPanel As CadPanel
        Private dimenstionFormat As IRaisesObjectChangedEvent
        Private displayUnitsDescriptor As Integer

#End Region 'Fields


#Region "Methods"

        Private Sub CadPanel_UnitsOrFormatChanged(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
            ' Rebinds only with items bound; unlike NumericTextBoxWithUnits it leaves DefaultUnits
            ' as they are.
            If e.ChangedPropertyName = "LengthUnits" AndAlso PropertyEditor.BoundItemCount > 0 Then
                ClearPropertyInfo()
                UpdateBinding()
            End If
        End Sub

        Private Sub DimensionFormat_Changed(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
            ' Re-reads units and format for the stored descriptor, then rebinds if anything is
            ' bound.
            textBox.DefaultUnits = cadPanel.GetUnits(displayUnitsDescriptor)
            textBox.Format = cadPanel.GetFormat(displayUnitsDescriptor)
            If PropertyEditor.BoundItemCount > 0 Then UpdateBinding()
        End Sub

        Public Sub New(ByVal cp As CadPanel, ByVal parentEditor As Container, ByVal labelText As String, ByVal propertyName As String, ByVal dimensionFormat As IRaisesObjectChangedEvent, ByVal displayUnitsDescriptor As Integer,
                        Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False,
                       Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing, Optional ByVal buttonImage As Image = Nothing,
                       Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing)

            MyBase.New(parentEditor, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback, cp.GetFormat(displayUnitsDescriptor),
                           cp.GetUnits(displayUnitsDescriptor), Nothing)
            cadPanel = cp
            Me.dimenstionFormat = dimensionFormat
            Me.displayUnitsDescriptor = displayUnitsDescriptor

        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            If Parent Is Nothing Then
                ' Subscriptions last while the box is parented; here the format source is used
                ' without a Nothing check, since the only constructor takes it.
                RemoveHandler dimenstionFormat.Changed, AddressOf DimensionFormat_Changed
                RemoveHandler cadPanel.UnitsOrFormatChanged, AddressOf CadPanel_UnitsOrFormatChanged
            Else
                AddHandler dimenstionFormat.Changed, AddressOf DimensionFormat_Changed
                AddHandler cadPanel.UnitsOrFormatChanged, AddressOf CadPanel_UnitsOrFormatChanged
            End If
        End Sub


        Protected Overrides Sub SetInputControlForMultipleValuesInternal()
            ' The text is set to null before the base shows the multiple-value state, so no stale
            ' single value remains.
            textBox.SetTextToNull()
            MyBase.SetInputControlForMultipleValuesInternal()
        End Sub

#End Region 'Methods

    End Class

#End Region 'Classes

End Class
