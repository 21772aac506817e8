' Builds a property-editor panel for the entities selected in a CadPanel and keeps the panel and
' the drawing in step. The constructor links the nested PropertyEditorClass back to this control,
' creates the shadow helper and the angle, distance and point pickers, and adds the filter box and
' Layer combo. It then calls the overridable InitilizePropertyEditorControls, where derived
' editors add their groups through the Add… and GetIeLinearPropertyControls helpers. Each edit
' made in the editor is bracketed: ItemsChanging opens the current entity list and the bound
' items, and ItemsChanged closes them, recalculates the geometrical-properties combiner, posts a
' status message, places an undo mark and regenerates. Picker buttons start a CadPanel transaction
' whose end callback writes the picked value back into the clicked control, and panel and editor
' handlers are attached or detached as the control gains or loses a parent.
Imports MainClassLibrary
Imports MainClassLibrary.PropertyEditor
Imports MainClassLibrary.PropertyEditor.Container

''' <summary>
''' Base user control for entity editors. Derived editors override TypeEdited, EntityClass,
''' TitlePrefix and InitilizePropertyEditorControls to specialise it, while this class owns the
''' open/close bracketing around edits, the picker transactions and the clipboard exports.
''' </summary>
Public Class EntityEditorClassSpecific
    Inherits UserControl

    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '   PROPERTY EDITOR CLASS
    '
    '   The specific property editor that has further additions to the base property editor class for entities in the CadPanel.
    '
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Protected Friend Class PropertyEditorClass
        Inherits MainClassLibrary.PropertyEditor.Container

        ''' <summary>
        ''' Parameterless, so GetPropertyEditor can create it. parentEntityEditor is set later by
        ''' the outer constructor, and it must be set before a table-view caption or title is
        ''' requested, because both read TitlePrefix through it.
        ''' </summary>
        Public Sub New()
        End Sub

        Private lTableViewDialog As TableViewDialog
        ''' <summary>
        ''' Exposes the table-view dialog. CadPanel_DrawTemp reads its grid only while
        ''' IsTableViewShowing is True.
        ''' </summary>
        Public ReadOnly Property TableViewDialog As TableViewDialog
            Get
                Return lTableViewDialog
            End Get
        End Property

        Private lIsTableViewShowing As Boolean
        ''' <summary>
        ''' Guards every access to TableViewDialog in CadPanel_DrawTemp; when it is False the grid
        ''' is not touched.
        ''' </summary>
        Public ReadOnly Property IsTableViewShowing As Boolean
            Get
                Return lIsTableViewShowing
            End Get
        End Property

        ''' <summary>
        ''' Back-reference to the owning editor control, assigned right after InitializeComponent in
        ''' the outer constructor. The caption, title and grid-selection code all dereference it.
        ''' </summary>
        Friend parentEntityEditor As EntityEditorClassSpecific

#Region "Properties"

        ''' <summary>
        ''' Builds the table-view caption from the owner's TitlePrefix and BoundItemCount. With the
        ''' default prefix "Various", one bound item gives "Various entity" and three give "Various
        ''' entities, (3) selected.". A count of zero also takes the plural branch.
        ''' </summary>
        Protected Overrides Function GetTableViewCaption() As String
            If BoundItemCount = 1 Then
                Return parentEntityEditor.TitlePrefix & " entity"
            Else
                Return parentEntityEditor.TitlePrefix & " entities, (" & BoundItemCount.ToString & ") selected."
            End If
        End Function

        ''' <summary>
        ''' Window-title counterpart of the caption. It is singular only for exactly one bound item,
        ''' e.g. "Table View: Various Entity"; any other count gives "Table View: Various Entities".
        ''' </summary>
        Protected Overrides Function GetTableViewTitle() As String
            If BoundItemCount = 1 Then
                Return "Table View: " & parentEntityEditor.TitlePrefix & " Entity"
            Else
                Return "Table View: " & parentEntityEditor.TitlePrefix & " Entities"
            End If
        End Function

        ''' <summary>
        ''' Passes straight through to the base implementation. Both arguments are ByRef, so the
        ''' base fills the item sequence and the highlight flag in place for the caller.
        ''' </summary>
        Protected Overrides Sub GetTableViewItems(ByRef itms As IEnumerable, ByRef highlightLastRow As Boolean)
            MyBase.GetTableViewItems(itms, highlightLastRow)
        End Sub

        ''' <summary>
        ''' Repaints the owner's CadPanel when the grid selection changes, so the temporary drawing
        ''' can pick up the new selection on the next paint.
        ''' </summary>
        Private Sub DataGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            Me.parentEntityEditor.lCadPanel.Refresh()
        End Sub

#End Region

    End Class

#Region "Members"

    ''' <summary>
    ''' Cleared in ItemsChanging and set again at the end of ItemsChanged. While it is True,
    ''' EntityList_Opened and EntityList_Closed mute the editor's item-change events for the length
    ''' of an outside Open/Close of the entity list, then refresh the binding. The editor's own
    ''' Open/Close happen while it is False, so they do not toggle suppression.
    ''' </summary>
    Private allowPESuppressItemChangeEvents As Boolean

    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '   CADPANEL
    '
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Protected lCadPanel As CadPanel
    ''' <summary>
    ''' Panel passed to the constructor. Every picker, handler and control factory in this class
    ''' works against it.
    ''' </summary>
    Public ReadOnly Property CadPanel As CadPanel
        Get
            Return Me.lCadPanel
        End Get
    End Property

    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '   ENTITYSHADOWS
    '
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private entShadows As EntityShadows

    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '   GEOMETRICAL PROPERTIES
    '
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private gbGeometricalProperties As MainClassLibrary.PropertyEditor.Container.GroupBox

    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '   COMMAND CLASSES
    '
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Private getAngle As tGetAngle
    ''' <summary>
    ''' Distance picker run as a CadPanel transaction by GetDistance_ButtonClick;
    ''' GetDistance_TransactionEnded reads its ReturnValue.
    ''' </summary>
    Private getDistance As tGetDistance
    ''' <summary>
    ''' Point picker shared by grip-location editing and the points list. Its BasePoint and
    ''' TrackingPoint drive the shadow translation in getPoint_PointChanged.
    ''' </summary>
    Private getPoint As tGetPoint

    ''' <summary>
    ''' The panel's EntityEditor, captured in the constructor. It supplies SelectedEntities, the
    ''' StatusStrip and the GeometricalPropertiesCombiner used throughout this class.
    ''' </summary>
    Protected lParentEditor As EntityEditor

    ''' <summary>
    ''' Filter box created by AddFilterTextBox. CadPanel_ConsoleTextChanged copies console text into
    ''' it.
    ''' </summary>
    Private tbFilter As TeboSearch

#End Region

    ''' <summary>
    ''' The panel's entity editor is the parent. Every editor starts with the property filter box
    ''' and the layer; the derived editor adds its controls through InitilizePropertyEditorControls.
    ''' </summary>
    Public Sub New(ByVal cp As CadPanel)
        ' The panel is stored before anything else, because the later steps and any derived
        ' InitilizePropertyEditorControls override reach it through CadPanel.
        lCadPanel = cp
        lParentEditor = cp.EntityEditor
        InitializeComponent()
        ' Placed after InitializeComponent. The nested editor needs this back-reference before it
        ' can build any table-view caption or title.
        propertyEditor.parentEntityEditor = Me
        ' The shadows hold the preview copies that are moved while a grip or point is being
        ' picked.
        entShadows = New EntityShadows(cp)
        getAngle = New tGetAngle(cp)
        getDistance = New tGetDistance(cp)
        getPoint = New tGetPoint(cp)
        ' The filter box and Layer combo are added before the derived controls, so every editor
        ' starts with them.
        tbFilter = propertyEditor.AddFilterTextBox()
        propertyEditor.Add(New LayerComboBox(propertyEditor, cp, "Layer", "Layer"))
        ' Overridable hook. The base version adds nothing, so a plain instance shows only the
        ' filter box and the layer combo.
        InitilizePropertyEditorControls(propertyEditor)
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Gets the type of eEntity that the editor is designated to change.
    ''' </summary>
    Public Overridable ReadOnly Property TypeEdited() As Type
        Get
            ' Base editors target eEntity; derived editors override this to name the entity type
            ' they change.
            Return GetType(eEntity)
        End Get
    End Property

#Region " METHODS: Property Editor Controls "

    ''' <summary>
    ''' Adds a "Text" group holding a rich-text box, a Mask checkbox, a text-style combo and a
    ''' MetaScale box. The extra True passed to AddGroup sets an option on that group, which the
    ''' Hatch and Points groups do not pass.
    ''' </summary>
    Protected Sub AddIeAnnotationControls()
        Dim ctrs As List(Of PropertyEditor.Control)

        ctrs = New List(Of PropertyEditor.Control)
        ctrs.Add(New PropertyEditor.RichTextBox(propertyEditor, "Text", "Text", "Enter text.", False, Nothing, Nothing, Nothing, 70, True, True), False)
        ctrs.Add(New PropertyEditor.CheckBox(propertyEditor, "Mask", "Mask", "Determines whether a background mask is drawn under the text.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)

        ' One handler object supplies both the DrawItem and the MeasureItem callbacks below, so
        ' the style list is drawn and measured against the same panel.
        Dim tdrawI As TextStyleDrawItemHandler = New TextStyleDrawItemHandler(Me.CadPanel)
        ' The combo lists the panel's TextStyleDictionary, and its button runs bTextStyle_Click to
        ' start the TextStyle command.
        ctrs.Add(New PropertyEditor.ComboBoxBinding(propertyEditor, "Text style", "TextStyle", "Select text style.", False, AddressOf bTextStyle_Click, Nothing, Nothing, Me.CadPanel.TextStyleDictionary, New DrawItemEventHandler(AddressOf tdrawI.DrawItem), 20, New MeasureItemEventHandler(AddressOf tdrawI.MeasureItem)), False)
        ctrs.Add(New PropertyEditor.NumericTextBox(propertyEditor, "MetaScale", "MetaScale", "Enter metascale.", False, Nothing, Nothing, Nothing, "auto", Nothing), False)
        propertyEditor.AddGroup("Text", ctrs, True)

    End Sub

    ''' <summary>
    ''' Adds a "Hatch" group with a pattern combo, an angle box with a pick button, and a scale box.
    ''' It returns the pattern combo so the caller can keep a reference to it. When excludeGradient
    ''' is True, both gradient patterns are left out and the combo label becomes "Hatch pattern"
    ''' instead of "Pattern".
    ''' </summary>
    Public Function AddIeHatchControls(excludeGradient As Boolean) As PropertyEditor.ComboBoxEnum

        Dim enumType As Type = GetType(HatchPatternEnum)
        Dim names() As String = System.Enum.GetNames(enumType)
        Dim i As Integer
        Dim ctrs As List(Of PropertyEditor.Control) = New List(Of PropertyEditor.Control)()
        Dim hatchPatterns As List(Of HatchPatternEnum), hatchStrings As List(Of String), hatchString As String, xhatchPattern As HatchPatternEnum
        Dim cobHatchPattern As PropertyEditor.ComboBoxEnum
        ' Sorting the names first fixes the display order, so the combo lists patterns
        ' alphabetically rather than in enum-value order.
        Array.Sort(names)


        ' Both branches pair values and labels by index. The filtered branch builds two lists in
        ' step, and the full branch builds a value array the same length as names.
        If (excludeGradient) Then

            hatchPatterns = New List(Of HatchPatternEnum)
            hatchStrings = New List(Of String)

            i = 0
            While i < names.Length
                hatchString = names(i)
                ' Each value is parsed back from its sorted name, so the value at each index
                ' always matches the label at the same index. If two names shared one value, both
                ' would still be listed.
                xhatchPattern = CType([System].Enum.Parse(enumType, hatchString), HatchPatternEnum)
                ' Only the two gradient values are dropped. Every other name is appended to
                ' hatchPatterns and hatchStrings together, so the two arrays passed to the combo
                ' always have equal length.
                If xhatchPattern <> HatchPatternEnum.GradientLinear AndAlso xhatchPattern <> HatchPatternEnum.GradientRadial Then
                    hatchPatterns.Add(xhatchPattern, False)
                    hatchStrings.Add(hatchString, False)
                End If

                i = i + 1
            End While

            cobHatchPattern = New PropertyEditor.ComboBoxEnum(propertyEditor, "Hatch pattern", "HatchPattern", hatchPatterns.ToArray, hatchStrings.ToArray, "Select hatch style.", False,
                                                      Nothing, Nothing, Nothing, New DrawItemEventHandler(AddressOf HatchBrush.cobHatchPattern_DrawItem), 24)

        Else

            ' Sized to names.Length, so slot i holds the value parsed from names(i), and the same
            ' names array serves directly as the label list.
            Dim hathPatterns(names.Length - 1) As HatchPatternEnum

            i = 0
            While i < names.Length
                hathPatterns(i) = CType([System].Enum.Parse(enumType, names(i)), HatchPatternEnum)
                i = i + 1
            End While

            cobHatchPattern = New PropertyEditor.ComboBoxEnum(propertyEditor, "Pattern", "HatchPattern", hathPatterns, names, "Select hatch style.", False,
                                                                Nothing, Nothing, Nothing, New DrawItemEventHandler(AddressOf HatchBrush.cobHatchPattern_DrawItem), 24)
        End If

        ctrs.Add(cobHatchPattern, False)

        ' The angle box formats with the panel's AngleFormatTracking. Its button runs
        ' GetAngle_ButtonClick, so the user can pick an angle in the drawing instead of typing it.
        ctrs.Add(New EditorBase.NumericTextBoxWithUnits(Me.CadPanel, propertyEditor, "Angle", "HatchAngle", Me.CadPanel.AngleFormatTracking, 1, "Enter hatch angle.", False,
                                   New PropertyEditor.ButtonClickEventHandler(AddressOf GetAngle_ButtonClick), Nothing, Nothing), False)
        ctrs.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Scale", "HatchScale", "Enter hatch scale.", False, Nothing, Nothing, Nothing, "auto", Nothing), False)

        ' The Hatch group is added without the extra flag that the Text group passes.
        propertyEditor.AddGroup("Hatch", ctrs)

        Return cobHatchPattern

    End Function

    ''' <summary>
    ''' Adds a "Points" group: a count bound to Points.Count, a grip list whose button starts
    ''' picking for the selected grip, and two buttons that copy the fence points of every bound
    ''' item to the clipboard in different layouts.
    ''' </summary>
    Protected Sub AddPointsListPropertyControls()

        Dim ctrs As List(Of PropertyEditor.Control) = New List(Of PropertyEditor.Control)()
        ctrs.Add(New PropertyEditor.NumericTextBox(propertyEditor, "Point count", "Points.Count", "", True, Nothing, Nothing, Nothing, "0", Nothing), False)
        ctrs.Add(New EditorBase.GripLocationListBox(propertyEditor, "Points list", "Grips", New PropertyEditor.ButtonClickEventHandler(AddressOf GetPointForPointsList_ButtonClick)), False)
        ctrs.Add(New PropertyEditor.Button(propertyEditor, "Clip Points", New PropertyEditor.ButtonClickEventHandler(AddressOf bCopyEndPoints_Click), "Click to put the end-points of the selected lines in the clipboard.", False, Nothing), False)
        ctrs.Add(New PropertyEditor.Button(propertyEditor, "Clip Points (one entity per line)", New PropertyEditor.ButtonClickEventHandler(AddressOf bCopyEndPoints1_Click), "Click to put the end-points of the selected lines in the clipboard.", False, Nothing), False)
        propertyEditor.AddGroup("Points", ctrs)

    End Sub

#End Region

#Region "EXECUTION"

    #Region "Property Editor execution"

    ''' <summary>
    ''' Copies geometrical-property text to the clipboard. For one selected entity the text comes
    ''' from eLinearEntity.GetPropertiesText; for several it comes from the combiner. An empty
    ''' result posts a warning and returns before the clipboard is touched.
    ''' </summary>
    Private Sub bClipGeometricalProperties_Click(sender As Object, e As PropertyEditor.ButtonClickArgs)

        Dim s As String = ""

        If Me.ParentEditor.SelectedEntities.Count = 1 Then
            ' The single selection is cast to IeLinear, so this button assumes the selected entity
            ' implements it. An empty string is treated as nothing to display.
            s = eLinearEntity.GetPropertiesText(CType(Me.ParentEditor.SelectedEntities(0), IeLinear))
            If s = "" Then
                Me.ParentEditor.StatusStrip.PostMessage("The selected entity has no displayed properites.", StatusMessageTypeEnum.Exclamation)
                Return
            End If

        ElseIf Me.ParentEditor.SelectedEntities.Count > 1 Then
            ' For more than one entity, the combiner supplies the aggregate text. ItemsChanged
            ' recalculates it after each edit whenever the geometrical group has been built.
            s = lParentEditor.GeometricalPropertiesCombiner.GetText
            If s = "" Then
                Me.ParentEditor.StatusStrip.PostMessage("The selected entities have no displayed properites.", StatusMessageTypeEnum.Exclamation)
                Return
            End If
        End If

        System.Windows.Forms.Clipboard.SetText(s)
        Me.ParentEditor.StatusStrip.PostMessage("Geometrical properites placed in clipboard.", StatusMessageTypeEnum.Information)

    End Sub

    ''' <summary>
    ''' Same flow as bClipGeometricalProperties_Click, but uses the weigh-up format. The True
    ''' argument is the one that the "no header" variant sets to False.
    ''' </summary>
    Private Sub bClipGeometricalPropertiesWeighUp_Click(sender As Object, e As PropertyEditor.ButtonClickArgs)

        Dim s As String = ""

        If Me.ParentEditor.SelectedEntities.Count = 1 Then
            s = eLinearEntity.GetPropertiesTextWeighFormat(CType(Me.ParentEditor.SelectedEntities(0), IeLinear), True)
            If s = "" Then
                Me.ParentEditor.StatusStrip.PostMessage("The selected entity has no displayed properites.", StatusMessageTypeEnum.Exclamation)
                Return
            End If

        ElseIf Me.ParentEditor.SelectedEntities.Count > 1 Then
            s = lParentEditor.GeometricalPropertiesCombiner.GetPropertiesTextWeighFormat(True)
            If s = "" Then
                Me.ParentEditor.StatusStrip.PostMessage("The selected entities have no displayed properites.", StatusMessageTypeEnum.Exclamation)
                Return
            End If
        End If

        System.Windows.Forms.Clipboard.SetText(s)
        Me.ParentEditor.StatusStrip.PostMessage("Geometrical properites placed in clipboard.", StatusMessageTypeEnum.Information)

    End Sub

    ''' <summary>
    ''' Identical to the weigh-up handler except that the format flag is False, matching the button
    ''' labelled as having no header.
    ''' </summary>
    Private Sub bClipGeometricalPropertiesWeighUpNoHdr_Click(sender As Object, e As PropertyEditor.ButtonClickArgs)

        Dim s As String = ""

        If Me.ParentEditor.SelectedEntities.Count = 1 Then
            s = eLinearEntity.GetPropertiesTextWeighFormat(CType(Me.ParentEditor.SelectedEntities(0), IeLinear), False)
            If s = "" Then
                Me.ParentEditor.StatusStrip.PostMessage("The selected entity has no displayed properites.", StatusMessageTypeEnum.Exclamation)
                Return
            End If

        ElseIf Me.ParentEditor.SelectedEntities.Count > 1 Then
            s = lParentEditor.GeometricalPropertiesCombiner.GetPropertiesTextWeighFormat(False)
            If s = "" Then
                Me.ParentEditor.StatusStrip.PostMessage("The selected entities have no displayed properites.", StatusMessageTypeEnum.Exclamation)
                Return
            End If
        End If

        System.Windows.Forms.Clipboard.SetText(s)
        Me.ParentEditor.StatusStrip.PostMessage("Geometrical properites placed in clipboard.", StatusMessageTypeEnum.Information)

    End Sub

    ''' <summary>
    ''' Writes every fence point of each bound item to the clipboard, one point per line, with a
    ''' blank line after each item. Each value uses a signed scientific pattern: 1.5 prints as
    ''' +1.5000000000000000E+000 and -2 as -2.0000000000000000E+000. VectorBase.BracketTrimChars are
    ''' then trimmed from both ends of each vector's text.
    ''' </summary>
    Private Sub bCopyEndPoints_Click(ByVal sender As Object, ByVal e As PropertyEditor.ButtonClickArgs)

        ' Two guards: BoundItems can be Nothing, or present with a count of zero. In either case
        ' the method returns without changing the clipboard or posting a message.
        If Me.propertyEditor.BoundItems Is Nothing Then Exit Sub
        If Me.propertyEditor.BoundItemCount = 0 Then Exit Sub

        Dim seg As IeFencePointList, vec As Vector2d
        Dim st As String = ""

        For Each xSeg In Me.propertyEditor.BoundItems
            ' Each bound item must implement IeFencePointList for this cast to succeed.
            seg = CType(xSeg, IeFencePointList)
            For Each vec In seg.FencePoints
                st = st & vec.ToString("+0.0000000000000000E+000;-0.0000000000000000E+000").Trim(VectorBase.BracketTrimChars) & vbLf
            Next
            ' The extra line feed separates items. Two items of two points each give the lines p,
            ' p, blank, p, p, blank.
            st = st & vbLf
        Next

        System.Windows.Forms.Clipboard.SetText(st)
        Me.ParentEditor.StatusStrip.PostMessage("End-points added to the clipboard.", StatusMessageTypeEnum.Information)

    End Sub

    ''' <summary>
    ''' Variant that puts each bound item on a single line, with its points joined by ", ", using
    ''' the same number format and bracket trimming.
    ''' </summary>
    Private Sub bCopyEndPoints1_Click(ByVal sender As Object, ByVal e As PropertyEditor.ButtonClickArgs)

        If Me.propertyEditor.BoundItems Is Nothing Then Exit Sub
        If Me.propertyEditor.BoundItemCount = 0 Then Exit Sub

        Dim vec As Vector2d
        Dim st As String = ""
        Dim xst As String

        For Each xSeg In Me.propertyEditor.BoundItems
            xst = ""
            For Each vec In CType(xSeg, IeFencePointList).FencePoints
                xst = xst & vec.ToString("+0.0000000000000000E+000;-0.0000000000000000E+000").Trim(VectorBase.BracketTrimChars) & ", "
            Next
            ' Substring removes the ", " appended after the last point. Two points build "p1, p2,
            ' " of length n, and the first n-2 characters, "p1, p2", are kept before the line
            ' feed.
            st = st & xst.Substring(0, xst.Length - 2) & vbLf
        Next

        System.Windows.Forms.Clipboard.SetText(st)
        Me.ParentEditor.StatusStrip.PostMessage("End-points added to the clipboard.", StatusMessageTypeEnum.Information)

    End Sub

    ''' <summary>
    ''' Starts the panel's TextStyle command as a transaction, reached through the text-style
    ''' combo's button.
    ''' </summary>
    Protected Sub bTextStyle_Click(sender As Object, e As PropertyEditor.ButtonClickArgs)
        Me.CadPanel.BeginTransaction(Me.CadPanel.GetCommandTransactor("TextStyle"))
    End Sub

    Private Sub CadPanel_BackColorChanged(sender As Object, e As System.EventArgs)
        ' Only the Layer control is refreshed when the panel's back colour changes. If no control
        ' is registered under "Layer", nothing happens.
        Dim ctr As PropertyEditor.Control = propertyEditor.PropertyEditorControls("Layer")
        If ctr IsNot Nothing Then ctr.Refresh()
    End Sub

    Private Sub CadPanel_ConsoleTextChanged(sender As Object, e As EventArgs)
        ' Copies console text into the filter box only when the box is enabled and does not have
        ' focus. This way typing in one input never overwrites what the user is typing in the
        ' other.
        If Me.tbFilter.Enabled AndAlso (Not Me.tbFilter.Focused) Then Me.tbFilter.Text = Me.CadPanel.Console.Text
    End Sub

    ''' <summary>
    ''' Paints the temporary overlay. Shadow entities are drawn first. Then, while the table view is
    ''' open, every entity selected in its grid is highlighted. The picker handlers attach this
    ''' method to DrawTemp for the length of a pick and detach it in
    ''' GetGripLocation_TransactionEnded.
    ''' </summary>
    Private Sub CadPanel_DrawTemp(sender As Object, e As EventArgs, g As System.Drawing.Graphics)

        Me.entShadows.DrawChildren(g, Me.CadPanel)

        Dim dlg As TableViewDialog, dgv As MainClassLibrary.DataGridView
        Dim ents As List(Of eEntity), ent As eEntity

        If Me.propertyEditor.IsTableViewShowing Then
            dlg = Me.propertyEditor.TableViewDialog
            dgv = dlg.DataGridView
            ents = New List(Of eEntity)
            ' Each object in SelectedObjects is taken as an eEntity and collected.
            For Each ent In dgv.SelectedObjects
                ents.Add(ent, False)
            Next
            ' An empty grid selection skips Highlight entirely. Otherwise the Highlight and
            ' SelectedTemp contexts are combined into one flag value.
            If ents.Count > 0 Then Me.lCadPanel.Highlight(ents, DrawContextEnum.Highlight Or DrawContextEnum.SelectedTemp)
        End If

    End Sub

    ''' <summary>
    ''' Creates a new ePoint at the vector shown in the clicked box, such as a centroid, and adds it
    ''' to the current entity list. The list is opened before the point is built and closed last,
    ''' and the point is opened around the location assignment. It is added to the list only after
    ''' it has been closed.
    ''' </summary>
    Protected Sub CreatePoint_ButtonClick(ByVal sender As Object, ByVal e As PropertyEditor.ButtonClickArgs)
        Dim loc As Vector = CType(e.Control.InputControlValue, Vector)
        Dim gp As ePoint
        Me.CadPanel.CurrentEntityList.Open()
        gp = New ePoint(Me.CadPanel.CurrentEntityList)
        gp.Open()
        Vector2d.Assign(loc, gp.Location)
        gp.Close()
        Me.CadPanel.CurrentEntityList.Add(gp)
        Me.CadPanel.CurrentEntityList.Close()
    End Sub

    Private Sub EntityList_Closed(ByVal sender As Object, ByVal e As EventArgs)
        ' When an outside Open/Close of the list ends, change events are re-enabled and the
        ' binding is refreshed, so the editor shows values changed elsewhere.
        If Me.allowPESuppressItemChangeEvents Then Me.propertyEditor.SuppressItemChangeEvents = False : Me.propertyEditor.UpdateBinding()
    End Sub

    Private Sub EntityList_Opened(ByVal sender As Object, ByVal e As EventArgs)
        ' Mutes the editor only when the flag allows it. During the editor's own edit the flag is
        ' False, so its own Open leaves events enabled.
        If Me.allowPESuppressItemChangeEvents Then Me.propertyEditor.SuppressItemChangeEvents = True
    End Sub

    ''' <summary>
    ''' Supplies the value shown when several entities are bound. It reads the property of the same
    ''' name from the combiner by reflection, so each PropertyName used with this handler, such as
    ''' "Area" or "Ix", must exist on the combiner.
    ''' </summary>
    Protected Sub GeometricalPropertiesMultipleValueHandler(ByVal e As PropertyEditor.Control.MultipleValueArgs)
        e.ValueToRepresentMultiple = Reflection.GetPropertyValue(lParentEditor.GeometricalPropertiesCombiner, e.Control.PropertyName)
    End Sub

    ''' <summary>
    ''' Runs the angle picker as a transaction. The original click arguments travel inside
    ''' TransactionArgs, so the end callback knows which control to fill.
    ''' </summary>
    Protected Overridable Sub GetAngle_ButtonClick(sender As Object, e As PropertyEditor.ButtonClickArgs)
        Me.CadPanel.BeginTransaction(Me.getAngle, New TransactionArgs(AddressOf GetAngle_TransactionEnded, e))
    End Sub

    ''' <summary>
    ''' Reports a cancel or a failure on the status line. On success it writes the picked angle into
    ''' the clicked control; if the control rejects the value, the message the control returns is
    ''' reported instead.
    ''' </summary>
    Protected Overridable Sub GetAngle_TransactionEnded(e As TransactionArgs)

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                Me.CadPanel.StatusMessage = "Getting angle canceled."

            Case TransactorResultEnum.Failed
                Me.CadPanel.StatusMessage = "Getting angle failed: " & e.ReturnMessage

            Case TransactorResultEnum.Successful
                Dim args As PropertyEditor.ButtonClickArgs = CType(e.Args, PropertyEditor.ButtonClickArgs)
                Dim msg As String = ""
                If Not args.Control.TrySetInputControlValue(Me.getAngle.ReturnValue, msg) Then
                    Me.CadPanel.StatusMessage = "Setting angle failed: " & msg
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Runs the distance picker the same way as the angle picker, carrying the click arguments
    ''' through the transaction.
    ''' </summary>
    Protected Sub GetDistance_ButtonClick(ByVal sender As Object, ByVal e As PropertyEditor.ButtonClickArgs)
        Me.CadPanel.BeginTransaction(Me.getDistance, New TransactionArgs(AddressOf GetDistance_TransactionEnded, e))
    End Sub

    ''' <summary>
    ''' Mirrors GetAngle_TransactionEnded: cancel and failure go to the status line, and on success
    ''' the picked distance goes into the control that started the pick.
    ''' </summary>
    Private Sub GetDistance_TransactionEnded(ByVal e As TransactionArgs)
        Select Case e.Result
            Case TransactorResultEnum.Canceled
                Me.CadPanel.StatusMessage = "Getting distance canceled."
            Case TransactorResultEnum.Failed
                Me.CadPanel.StatusMessage = "Getting distance failed: " & e.ReturnMessage
            Case TransactorResultEnum.Successful
                Dim args As PropertyEditor.ButtonClickArgs = CType(e.Args, PropertyEditor.ButtonClickArgs)
                Dim msg As String = ""
                If Not args.Control.TrySetInputControlValue(Me.getDistance.ReturnValue, msg) Then
                    Me.CadPanel.StatusMessage = "Setting distance failed: " & msg
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Starts dragging one grip across all bound entities. The grip at the text box's GripIndex is
    ''' taken from each entity and shadowed. The picker's base point is set from the first of those
    ''' grips, and the point-changed and DrawTemp handlers stay attached until
    ''' GetGripLocation_TransactionEnded removes them.
    ''' </summary>
    Protected Sub GetGripLocation_ButtonClick(ByVal sender As Object, ByVal e As PropertyEditor.ButtonClickArgs)

        Me.entShadows.AddEntities(Me.propertyEditor.BoundItems)

        Me.getPoint.BasePoint = Vector2d.ConvertFrom(e.Control.InputControlValue)

        Dim tb As EditorBase.GripLocationTextBox = CType(e.Control, EditorBase.GripLocationTextBox), gripIndex As Integer = tb.GripIndex
        Dim gps As New List(Of Grip)
        For Each ent As eEntity In Me.propertyEditor.BoundItems
            ' Every bound entity needs a grip at gripIndex. gps(0) below needs at least one bound
            ' entity.
            gps.Add(ent.Grips(gripIndex), False)
        Next

        Me.entShadows.AddGrips(gps)

        ' This assignment sets the final base point: a clone of the first bound entity's grip.
        ' getPoint_PointChanged measures every shadow offset from it.
        Me.getPoint.BasePoint = gps(0).GrippedPoint.Clone()

        ' The click arguments are carried through the transaction, and the handlers attached after
        ' it are removed in the shared end callback.
        Me.CadPanel.BeginTransaction(Me.getPoint, New TransactionArgs(AddressOf GetGripLocation_TransactionEnded, e))
        AddHandler Me.getPoint.PointChanged, AddressOf getPoint_PointChanged
        AddHandler Me.CadPanel.DrawTemp, AddressOf Me.CadPanel_DrawTemp

    End Sub

    ''' <summary>
    ''' Factory for the nested editor. It is overridable, so a derived editor can return its own
    ''' subclass of the container.
    ''' </summary>
    Protected Overridable Function GetPropertyEditor() As PropertyEditor.Container
        Return New PropertyEditorClass()
    End Function

    ''' <summary>
    ''' Returns an arrow-style combo listing ArrowStyleEnum. The label and the bound property can be
    ''' changed for an editor that has more than one arrow setting.
    ''' </summary>
    Protected Function GetArrowStyleComboBox(Optional ByVal labelText As String = "Arrow style", Optional ByVal propertyName As String = "ArrowStyle") As PropertyEditor.ComboBoxEnum
        Return New PropertyEditor.ComboBoxEnum(propertyEditor, labelText, propertyName, GetType(ArrowStyleEnum), "Select arrow style.")
    End Function

    ''' <summary>
    ''' Button helper that sets the clicked control's value to 1. GetOneQuarterValue_ButtonClick and
    ''' GetOneHalfValue_ButtonClick do the same with 0.25 and 0.5.
    ''' </summary>
    Protected Sub GetUnityValue_ButtonClick(ByVal sender As Object, ByVal e As PropertyEditor.ButtonClickArgs)
        e.Control.InputControlValue = 1
    End Sub

    ''' <summary>
    ''' Hook for derived editors, called as the constructor's last step after the filter box and
    ''' Layer combo. The container passed in is the same propertyEditor instance.
    ''' </summary>
    Protected Overridable Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
    End Sub

    #End Region

    ''' <summary>
    ''' Attaches the editor and panel handlers when the control is placed in a parent and detaches
    ''' them when it is removed, so a detached editor stops reacting to panel and entity-list
    ''' events. On removal, the group-box states are written after the handlers are gone.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(e As System.EventArgs)

        MyBase.OnParentChanged(e)

        ' Uses the stored panel rather than the new parent, because the handlers belong to the
        ' panel's own objects and its current entity list.
        Dim xCadPanel As CadPanel = Me.CadPanel

        If Me.Parent Is Nothing Then

            RemoveHandler propertyEditor.ItemsChanged, AddressOf PropertyEditor_ItemsChanged
            RemoveHandler propertyEditor.ItemsChanging, AddressOf PropertyEditor_ItemsChanging
            RemoveHandler propertyEditor.BindingUpdated, AddressOf PropertyEditor_BindingUpdated
            RemoveHandler propertyEditor.BindingUpdating, AddressOf PropertyEditor_BindingUpdating
            RemoveHandler xCadPanel.BackColorChanged, AddressOf CadPanel_BackColorChanged
            RemoveHandler xCadPanel.CurrentEntityList.Opened, AddressOf EntityList_Opened
            RemoveHandler xCadPanel.CurrentEntityList.Closed, AddressOf EntityList_Closed
            RemoveHandler xCadPanel.Console.TextChanged, AddressOf CadPanel_ConsoleTextChanged

            ' Persists the container's group-box states through the shared WriteGBMxStates each
            ' time the editor loses its parent.
            MainClassLibrary.PropertyEditor.Container.WriteGBMxStates(propertyEditor)

        Else

            AddHandler propertyEditor.ItemsChanged, AddressOf PropertyEditor_ItemsChanged
            AddHandler propertyEditor.ItemsChanging, AddressOf PropertyEditor_ItemsChanging
            AddHandler propertyEditor.BindingUpdated, AddressOf PropertyEditor_BindingUpdated
            AddHandler propertyEditor.BindingUpdating, AddressOf PropertyEditor_BindingUpdating
            ' Wrapping the handler in an explicit EventHandler still matches the RemoveHandler
            ' above, because VB compares delegates by target and method.
            AddHandler xCadPanel.BackColorChanged, New System.EventHandler(AddressOf CadPanel_BackColorChanged)
            AddHandler xCadPanel.CurrentEntityList.Opened, AddressOf EntityList_Opened
            AddHandler xCadPanel.CurrentEntityList.Closed, AddressOf EntityList_Closed
            AddHandler xCadPanel.Console.TextChanged, AddressOf CadPanel_ConsoleTextChanged

        End If

    End Sub

    ''' <summary>
    ''' Executes when the the entities associated with the property editor have been changed (operation completed).
    ''' </summary>
    Protected Overridable Sub PropertyEditor_BindingUpdated(sender As System.Object, e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Executes eventhandling before the the entities associated with the property editor have been changed.
    ''' </summary>
    Protected Overridable Sub PropertyEditor_BindingUpdating(sender As System.Object, e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Ends an edit begun in PropertyEditor_ItemsChanging. It closes either the combiner or each
    ''' bound entity, then the current entity list, in the reverse of the opening order. Afterwards
    ''' it recalculates the combiner if the geometrical group exists, re-allows list-driven
    ''' suppression, reports the count, places an undo mark and regenerates.
    ''' </summary>
    Protected Overridable Sub PropertyEditor_ItemsChanged(sender As Object, e As EventArgs)

        ' With no parent editor, the combiner cannot be compared, so nothing is closed, reported
        ' or regenerated.
        If lParentEditor Is Nothing Then Exit Sub

        Dim e1 As eEntity

        ' When the combiner is the only bound item, only the combiner is closed; otherwise every
        ' bound entity is closed.
        If Me.propertyEditor.BoundItemCount = 1 AndAlso Me.propertyEditor.BoundItems(0) Is Me.lParentEditor.GeometricalPropertiesCombiner Then
            Me.lParentEditor.GeometricalPropertiesCombiner.Close()
        Else
            For Each e1 In Me.propertyEditor.BoundItems
                e1.Close()
            Next
        End If

        ' The list is closed after its members, the reverse of ItemsChanging, which opens the list
        ' first.
        Me.CadPanel.CurrentEntityList.Close()

        ' gbGeometricalProperties is assigned only by GetIeLinearPropertyControls, so editors
        ' without that group skip the recalculation.
        If Me.gbGeometricalProperties IsNot Nothing Then lParentEditor.GeometricalPropertiesCombiner.Calculate(Me.ParentEditor.SelectedEntities)

        ' Set only after the list has been closed, so the Closed event raised by this very edit
        ' does not toggle suppression or rebind.
        Me.allowPESuppressItemChangeEvents = True

        ' One item gives "(1) entity modified."; four give "(4) entities modified.".
        If Me.propertyEditor.BoundItemCount = 1 Then
            Me.CadPanel.StatusMessage = "(1) entity modified."
        Else
            Me.CadPanel.StatusMessage = "(" & Me.propertyEditor.BoundItemCount.ToString & ") entities modified."
        End If

        ' The undo mark is placed once per edit, after everything has been closed, and the drawing
        ' is regenerated afterwards.
        Me.CadPanel.UndoStack.PlaceUndoMark("entity modifier")
        Me.CadPanel.Regen()

    End Sub

    ''' <summary>
    ''' Begins an edit. It clears the flag first, so this editor's own Open does not suppress its
    ''' change events. It then opens the entity list before opening the combiner or the bound
    ''' entities.
    ''' </summary>
    Protected Overridable Sub PropertyEditor_ItemsChanging(sender As Object, e As PropertyEditor.ItemsChangingEventArgs)

        Me.allowPESuppressItemChangeEvents = False

        Me.CadPanel.CurrentEntityList.Open()

        ' The same choice as in ItemsChanged: a lone combiner is opened by itself; otherwise each
        ' bound entity is opened.
        If Me.propertyEditor.BoundItemCount = 1 AndAlso Me.propertyEditor.BoundItems(0) Is Me.lParentEditor.GeometricalPropertiesCombiner Then
            Me.lParentEditor.GeometricalPropertiesCombiner.Open()
        Else
            Dim e1 As eEntity
            For Each e1 In Me.propertyEditor.BoundItems : e1.Open() : Next
        End If

    End Sub

#End Region

#End Region

    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '   PROPERTY: LPARENTEDITOR -> PARENTEDITOR
    '
    '
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property ParentEditor As EntityEditor
        Get
            ' Returns the EntityEditor captured from the panel in the constructor.
            Return lParentEditor
        End Get
    End Property

    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '   PROPERTY: GETENTITYCLASS
    '
    '
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Public Overridable ReadOnly Property EntityClass As eEntity.cEntity
        Get
            ' The base returns Nothing. Derived editors that stand for a specific entity class
            ' override it.
            Return Nothing
        End Get
    End Property

    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '   PROPERTY: TITLEPREFIX
    '
    '
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------------------------------
    Public Overridable ReadOnly Property TitlePrefix As String
        Get
            ' Feeds the table-view caption and title. It reads "Various" unless a derived editor
            ' overrides it.
            Return "Various"
        End Get
    End Property

    ''' <summary>
    ''' Chooses which geometrical controls GetIeLinearPropertyControls builds. The values 0, 1 and 2
    ''' in that method's doc comment follow this declaration order.
    ''' </summary>
    Public Enum IeLinearSelectionEnum
        Lines
        Shapes
        CrossSection
    End Enum

#Region "GROUPS"

    ''' <summary>
    ''' Adds the ieLinear property control to the property editor.
    ''' </summary>
    ''' <param name="pe">Property editor container.</param>
    ''' <param name="selectionType">Type of selection: 0=lines, 1=shapes, 2=crossection</param>
    Protected Sub GetIeLinearPropertyControls(ByRef pe As PropertyEditor.Container, selectionType As IeLinearSelectionEnum)

        ' Lines get a thickness box and the full property set, with descriptions that account for
        ' thickness. Shapes get the thickness box, a hollow-shape option and a length box.
        ' CrossSection gets neither thickness nor length. All three types share the display
        ' toggles, the AutoCalcProperties header and the clipboard group.
        Dim ctrs As List(Of PropertyEditor.Control) = New List(Of PropertyEditor.Control)()

        'Thickness
        If selectionType = IeLinearSelectionEnum.Shapes OrElse selectionType = IeLinearSelectionEnum.Lines Then
            ' Thickness is added straight to the container through pe.Add, outside the geometrical
            ' group, and is skipped for CrossSection. Its button runs GetDistance_ButtonClick to
            ' pick the value in the drawing.
            pe.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Thickness", "Thickness", "0.0####", 3, "Enter thickness.", False,
                       New PropertyEditor.ButtonClickEventHandler(AddressOf GetDistance_ButtonClick), Nothing, Nothing))
        End If


        'Centroid
        If selectionType = IeLinearSelectionEnum.Lines Then
            ' Computed values pass True and use GeometricalPropertiesMultipleValueHandler, so a
            ' multi-selection shows the combiner's value. The centroid buttons run
            ' CreatePoint_ButtonClick to drop a point at the shown location.
            ctrs.Add(New EditorBase.VectorTextBox(lCadPanel, propertyEditor, "Centroid", "Centroid", Me.CadPanel.LengthFormatTracking, 3, "Location of combinedcentroid.", True,
                       New PropertyEditor.ButtonClickEventHandler(AddressOf CreatePoint_ButtonClick), My.Resources.Icon_Point, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)


            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Length", "Length", Me.CadPanel.LengthFormatTracking, 3, "Length (perimeter) of entities.", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Area", "Area", Me.CadPanel.LengthFormatTracking, 5, "Area of entities (lengths times thickness).", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Ix", "Ix", Me.CadPanel.LengthFormatTracking, 9, "Moment of inertia about x-axis (considering thicknesses).", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Iy", "Iy", Me.CadPanel.LengthFormatTracking, 9, "Combined moment of inertia about y-axis (considering thicknesses).", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Iz", "Iz", Me.CadPanel.LengthFormatTracking, 9, "Torsional moment of inertia (considering thicknesses).", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Sx", "Sx", Me.CadPanel.LengthFormatTracking, 7, "Section modulus about x-axis.", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Sy", "Sy", Me.CadPanel.LengthFormatTracking, 7, "Section modulus about y-axis.", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.VectorTextBox(lCadPanel, propertyEditor, "Plastic centroid", "CentroidPlastic", Me.CadPanel.LengthFormatTracking, 3, "Location of plastic centroid.", True,
                       New PropertyEditor.ButtonClickEventHandler(AddressOf CreatePoint_ButtonClick), My.Resources.Icon_Point, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Zx", "Zx", Me.CadPanel.LengthFormatTracking, 7, "Plastic section modulus about x-axis.", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Zy", "Zy", Me.CadPanel.LengthFormatTracking, 7, "Plastic section modulus about y-axis.", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

        ElseIf selectionType = IeLinearSelectionEnum.Shapes OrElse selectionType = IeLinearSelectionEnum.CrossSection Then

            ' The hollow-shape option applies only to Shapes; CrossSection skips it.
            If selectionType = IeLinearSelectionEnum.Shapes Then
                ctrs.Add(New PropertyEditor.CheckBox(propertyEditor, "Hollow shape", "IsHollowShape", "Determines whether properties of closed shapes are considered hollow boundaries.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
            End If

            ctrs.Add(New EditorBase.VectorTextBox(lCadPanel, propertyEditor, "Centroid", "Centroid", Me.CadPanel.LengthFormatTracking, 3, "Location of combined  centroid.", True,
                       New PropertyEditor.ButtonClickEventHandler(AddressOf CreatePoint_ButtonClick), My.Resources.Icon_Point, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ' Length is listed only for Shapes in this branch; CrossSection shows area and the
            ' section properties without it.
            If selectionType = IeLinearSelectionEnum.Shapes Then
                ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Length", "Length", Me.CadPanel.LengthFormatTracking, 3, "Length (perimeter) of entities.", True,
                           Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)
            End If

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Area", "Area", Me.CadPanel.LengthFormatTracking, 5, "Area of entities.", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Ix", "Ix", Me.CadPanel.LengthFormatTracking, 9, "Moment of inertia about x-axis.", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Iy", "Iy", Me.CadPanel.LengthFormatTracking, 9, "Moment  of inertia about y-axis.", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Iz", "Iz", Me.CadPanel.LengthFormatTracking, 9, "Torsional moment of inertia.", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Sx", "Sx", Me.CadPanel.LengthFormatTracking, 7, "Section modulus about x-axis.", True,
                      Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Sy", "Sy", Me.CadPanel.LengthFormatTracking, 7, "Section modulus about y-axis.", True,
                      Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.VectorTextBox(lCadPanel, propertyEditor, "Plastic centroid", "CentroidPlastic", Me.CadPanel.LengthFormatTracking, 3, "Location of plastic centroid.", True,
                       New PropertyEditor.ButtonClickEventHandler(AddressOf CreatePoint_ButtonClick), My.Resources.Icon_Point, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Zx", "Zx", Me.CadPanel.LengthFormatTracking, 7, "Plastic section modulus about x-axis.", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

            ctrs.Add(New EditorBase.NumericTextBoxWithUnits(lCadPanel, propertyEditor, "Zy", "Zy", Me.CadPanel.LengthFormatTracking, 7, "Plastic section modulus about y-axis.", True,
                       Nothing, Nothing, New PropertyEditor.Control.MultipleValueHandler(AddressOf GeometricalPropertiesMultipleValueHandler)), False)

        End If

        ' The display toggles and the properties flags control are added for every selection type,
        ' after the type-specific controls.
        ctrs.Add(New PropertyEditor.CheckBox(pe, "Display Centroid", "DisplayCentroid", "Determines whether the centroid of the entity is displayed.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        ctrs.Add(New PropertyEditor.CheckBox(pe, "Display Plastic Centroid", "DisplayCentroidPlastic", "Determines whether the plastic centroid of the entity is displayed.", False, Nothing, Nothing, Nothing, Nothing, Nothing), False)
        ctrs.Add(New PropertyEditor.FlagsControl(pe, "Display properties", "DisplayProperties", GetType(eLinearEntity.PropertyEnum), "Determines whether the geometrical properties of the entity are displayed.", False, Nothing, Nothing, Nothing), False)

        ' The group gets a header checkbox bound to AutoCalcProperties. The group box it returns
        ' is kept, and ItemsChanged tests it to decide whether to recalculate the combiner.
        gbGeometricalProperties = pe.AddGroup("Geometrical properties", ctrs, New PropertyEditor.CheckBox(pe, "Calculate geometrical properties", "AutoCalcProperties", "Determines whether the geometrical properties of the entity are calculated each time the entity changed (unchecking increases performance).", False, Nothing, Nothing, Nothing, Nothing, Nothing))

        'CLIPBOARD GROUP
        ctrs.Clear()

        ' The three clipboard buttons share the same selection logic and differ only in the text
        ' format they produce.
        ctrs.Add(New PropertyEditor.Button(propertyEditor, "To clipboard", New PropertyEditor.ButtonClickEventHandler(AddressOf bClipGeometricalProperties_Click), "Click to copy properties to clipboard.", False, My.Resources.Icon_PasteClip), False)
        ctrs.Add(New PropertyEditor.Button(propertyEditor, "To clipboard (weigh-up)", New PropertyEditor.ButtonClickEventHandler(AddressOf bClipGeometricalPropertiesWeighUp_Click), "Click to copy properties to clipboard formatted for the weigh-up spreadsheet.", False, My.Resources.Icon_PasteClip), False)
        ctrs.Add(New PropertyEditor.Button(propertyEditor, "To clipboard (weigh-up no header)", New PropertyEditor.ButtonClickEventHandler(AddressOf bClipGeometricalPropertiesWeighUpNoHdr_Click), "Click to copy properties to clipboard formatted for the weigh-up spreadsheet without a header.", False, My.Resources.Icon_PasteClip), False)
        pe.AddGroup("Clip Properties", ctrs)

    End Sub

#End Region

#Region "GetPoint1 EVENTS"

    ''' <summary>
    ''' Moves the shadows by the offset from the base point to the current tracking point. A base of
    ''' (10,5) and tracking of (12,8) translate by (2,3). The offset is always measured from the
    ''' fixed base, not from the previous tracking point.
    ''' </summary>
    Private Sub getPoint_PointChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.entShadows.Translate(Me.getPoint.TrackingPoint - Me.getPoint.BasePoint, True)
    End Sub

    ''' <summary>
    ''' Detaches both temporary handlers first, so no further previews are drawn. On success,
    ''' Emancipate runs while the entity list is open. The shadows are cleared whatever the result.
    ''' </summary>
    Private Sub GetGripLocation_TransactionEnded(ByVal e As TransactionArgs)

        RemoveHandler Me.getPoint.PointChanged, AddressOf getPoint_PointChanged
        RemoveHandler Me.CadPanel.DrawTemp, AddressOf Me.CadPanel_DrawTemp

        Select Case e.Result

            Case TransactorResultEnum.Canceled
                Me.CadPanel.StatusMessage = "Getting point canceled."

            Case TransactorResultEnum.Failed
                Me.CadPanel.StatusMessage = "Getting point failed: " & e.ReturnMessage

            Case TransactorResultEnum.Successful

                Me.CadPanel.CurrentEntityList.Open()
                ' Opening the list around Emancipate puts any changes it makes inside one
                ' Open/Close pair. EntityList_Opened and EntityList_Closed use that pair to mute
                ' the editor and then refresh it.
                Me.entShadows.Emancipate(EntityShadows.MatchTypeEnum.Parents)
                Me.CadPanel.CurrentEntityList.Close()

        End Select

        ' Runs for cancelled, failed and successful picks alike, so no shadow stays in the overlay
        ' after the transaction.
        Me.entShadows.Clear()

    End Sub

    ''' <summary>
    ''' Sets the clicked control's value to 0.25.
    ''' </summary>
    Protected Sub GetOneQuarterValue_ButtonClick(ByVal sender As Object, ByVal e As PropertyEditor.ButtonClickArgs)
        e.Control.InputControlValue = 0.25
    End Sub

    ''' <summary>
    ''' Sets the clicked control's value to 0.5.
    ''' </summary>
    Protected Sub GetOneHalfValue_ButtonClick(ByVal sender As Object, ByVal e As PropertyEditor.ButtonClickArgs)
        e.Control.InputControlValue = 0.5
    End Sub

    ''' <summary>
    ''' Executes when the "get point" button is pressed on the point list box.
    ''' </summary>
    Protected Sub GetPointForPointsList_ButtonClick(ByVal sender As Object, ByVal e As PropertyEditor.ButtonClickArgs)

        ' Does nothing when no grip is selected in the list. Only the selected grip is shadowed
        ' and moved.
        Dim lst As PropertyEditor.ListBox = CType(e.Control, PropertyEditor.ListBox)
        Dim gp As Grip = CType(lst.SelectedItem, Grip)
        If gp Is Nothing Then Exit Sub
        Me.entShadows.AddGrips(gp)
        ' The base point is this grip's own gripped point, so the shadow offset is measured from
        ' the grip being moved.
        Me.getPoint.BasePoint = gp.GrippedPoint.Clone()

        ' Reuses GetGripLocation_TransactionEnded, so completion, cancellation, handler removal
        ' and shadow cleanup behave exactly as they do for grip-location edits.
        Me.CadPanel.BeginTransaction(Me.getPoint, New TransactionArgs(AddressOf GetGripLocation_TransactionEnded, e))
        AddHandler Me.getPoint.PointChanged, AddressOf getPoint_PointChanged
        AddHandler Me.CadPanel.DrawTemp, AddressOf Me.CadPanel_DrawTemp

    End Sub

#End Region

End Class
