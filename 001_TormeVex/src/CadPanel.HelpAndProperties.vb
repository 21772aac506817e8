' Supplies the panel's searchable help, mouse-wheel zoom, hover help, entity hiding and its public
' settings. InitHelp fills one topic list with fixed keyboard topics and then one topic per
' distinct registered command, and Search reads that list, so InitHelp must run first or Search
' throws. The hover timer hands control back through TryInvoke to TryDisplayHoverHelp, which shows
' help for the first matching entity under the cursor. Most property setters store a backing field
' and then raise OnGlobalSettingChanged or OnDocumentSettingChanged with the property's name, so
' listeners can tell which setting changed. The CurrentLayout setter flushes transactions, clears
' undo and selection, and moves the list event handlers to the new layout.
Option Explicit On
Option Infer Off

Imports System.Runtime
Imports System.ComponentModel
Imports System.Drawing.Imaging

Imports MainClassLibrary
Imports MainClassLibrary.IO1
Imports Stopwatch1

Partial Public Class CadPanel
	Inherits Panel

#Region "Methods"

#Region "Help"

#If True Then
	Public Sub InitHelp()

		' Guard so the topic list is built only once; later calls keep the existing topics.
		If lIsHelpInit Then Return

		helpTopics = New List(Of HelpTopic)

		' The fixed keyboard and snap topics come first, so they are listed ahead of the command
		' topics when Search walks the list in order.
		helpTopics.Add(New HelpTopic("F1: Help",
																 "Search for help.",
																 My.Resources.Icon16_QuestionMark), False)

		helpTopics.Add(New HelpTopic("F2: Edit annotations",
																 "Edit an annotation.",
																 My.Resources.Icon_EditText), False)

		helpTopics.Add(New HelpTopic("F3: Toggle snapping",
																 "Toggle snapping."), False)

		helpTopics.Add(New HelpTopic("F4: Alternate colors, F4",
																 "Switch to alternate (print preview) mode."), False)

		helpTopics.Add(New HelpTopic("F7: Toggle rounding tracking distance",
																 "Toggles whether or not the tracking distances when drawing is rounded to a specified distance."), False)

		helpTopics.Add(New HelpTopic("F8: Toggle angle constraint",
																 "Toggles whether or not the angle constraint is active."), False)

		helpTopics.Add(New HelpTopic("Snap settings",
																 "While a command is active, Shift + RightClick to bring up snap settings and angle constraint dialog."), False)

		helpTopics.Add(New HelpTopic("Angle constraint interval",
																 "While a command is active, Shift + RightClick to bring up snap settings and angle constraint dialog."), False)

		Dim body As String
		Dim command As String

		' One command can be stored under several registry keys, so its value can repeat; the
		' Contains check keeps one topic per command object.
		Dim commands As New List(Of ItCommand)
		With lCommandRegistry
			For Each cmd As ItCommand In .Values
				If Not commands.Contains(cmd) Then
					commands.Add(cmd, False)
				End If
			Next
		End With

		For Each cmd As ItCommand In commands
			' The body has three labelled sections (name, tip text, command-line aliases),
			' separated by blank lines.
			body = "\bCad command:\b " & cmd.Name & vbLf & vbLf &
		 "\bDecription:\b " & cmd.TipText & vbLf & vbLf &
		 "\bCommand-line:\b "

			For Each command In cmd.Commands
				body &= command & ", "
			Next
			' Drops the trailing comma and space left after the last alias, e.g. aliases L and
			' LINE give "L, LINE, " and become "L, LINE".
			body = body.Substring(0, body.Length - 2)

			helpTopics.Add(New HelpTopic(cmd.Name & " (CAD command)",
																	 body,
																	 cmd.Icon), False)

		Next
		' Set only after every topic is added, so an exception part way through leaves the flag
		' False and a later call rebuilds from a new list.
		lIsHelpInit = True

	End Sub

#End If

#End Region


	''' <summary>
	''' Measures against the graphics of buffer0 with the panel's measuring format and a width of 0.
	''' </summary>
	Public Function MeasureString(text As String,
																font As Font) As SizeF
		Dim g As Graphics = buffer0.Graphics
		Return g.MeasureString(text, font, 0, stringFormatForMeasuring)
	End Function

	Public Function MeasureString(text As String,
																font As Font,
																width As Single,
																stringFormat As StringFormat) As SizeF
		Dim g As Graphics = buffer0.Graphics
		' CInt rounds the width to the nearest integer, e.g. 120.6 becomes 121, before it is
		' passed on as the layout width.
		Return g.MeasureString(text, font, CInt(width), stringFormat)
	End Function


	Private Sub mouseHoverTimer_Elapsed(sender As Object, e As EventArgs)
		' The hover lookup and display run through TryInvoke rather than directly in the timer
		' callback.
		Me.TryInvoke(New MainClassLibrary.IO1.GenericDelegate(AddressOf TryDisplayHoverHelp))
	End Sub

	Public Sub Open()

		' A second call while already open does nothing, so Opened is raised once per open.
		If lIsOpen Then Return

		' Console input is ignored before the flag is set and Opened is raised, so handlers
		' already see that state.
		lConsole.IgnoreInput = True

		lIsOpen = True
		RaiseEvent Opened(Me, New EventArgs)

	End Sub

	Public Sub ProcessMouseWheel(e As MouseEventArgs)

		Dim ebpe As New BeforeMouseEventArgs(e)
		' Subscribers can veto the zoom by setting Cancel; nothing then changes.
		RaiseEvent BeforeMouseWheel(Me, ebpe)
		If ebpe.Cancel Then Return

		' Each 120-unit wheel notch changes the scale by a factor of 1.5. A forward notch (Delta
		' 120) gives 1.5^-1 ≈ 0.667 and a backward notch (Delta -120) gives 1.5. A forward Delta
		' of 240 gives ≈ 0.444.
		Dim ratio As Double = (1.5) ^ (-e.Delta / 120)

		' A step that would leave the layout's scale range is refused as a whole rather than
		' clamped, so the view stays as it was.
		If lWCS_PCSScaleFactor * ratio < CurrentLayout.MinViewScale Then Return
		If lWCS_PCSScaleFactor * ratio > CurrentLayout.MaxViewScale Then Return

		' The cursor is converted to world coordinates before the scale factor changes, so the
		' point reflects the mapping the user is looking at.
		Dim locWCS As Vector2d = Me.FromPCS(CSng(e.X), CSng(e.Y)) 'locWCS is the insertion point befor articulation.

		Me.WCS_PCSScaleFactor *= ratio

		' The view box is scaled about the cursor so the world point under it does not move. For
		' example, with location (0,0), width 100, cursor (10,10) and ratio 0.5: delta is
		' (-10,-10), and the new location is (10,10) + (-5,-5) = (5,5) with width 50. The cursor
		' stays 10% across the box.
		Dim delta As Vector2d = lCurrentViewLimit.Location - locWCS

		lCurrentViewLimit.SetValues(locWCS + delta * ratio, lCurrentViewLimit.Width * ratio, lCurrentViewLimit.Height * ratio)

		Regen(True)

	End Sub

#Region "Help"

	Public Sub Search(args As HelpSearchArgs) Implements IHelpProvider.Search

		' Search depends on InitHelp having filled helpTopics.
		If Not lIsHelpInit Then Throw New Exception("Must call InitHelp before searching help.")

		For Each h As HelpTopic In helpTopics
			' Topics are tested in list order and each match is reported at once; cancellation is
			' checked after each topic, so a cancel stops at the next topic boundary.
			If args.TryMatch(h) Then args.NotifyMatch(h)
			If args.ProcessState.IsCanceled Then Exit Sub
		Next

	End Sub

#End Region

	Public Sub SetDiagnosticsLabel(txt As String, Optional append As Boolean = False)

		' With append the text is added to what the label already shows; otherwise it replaces it.
		If append Then
			labelDiagnostics.Text &= txt
		Else
			labelDiagnostics.Text = txt
		End If

	End Sub

#If True Then
	''' <summary>
	''' Sort the selected entities according to the specified comparer.
	''' </summary>
	Public Sub SortSelected(cmp As IComparer(Of eEntity))
		' Sorts the stored selection in place, so later reads of SelectedEntities see the new
		' order.
		lSelectedEntities.Sort(cmp)
	End Sub

	''' <summary>
	''' Hides the entity .
	''' </summary>
	''' <param name="hide">Specify True for hide; False for unhide</param>
	Public Sub ToggleEntitiyVisibility(e As eEntity, hide As Boolean)

		If hide Then
			' A selected entity is deselected before being hidden, so the selection never holds a
			' hidden entity. Unhiding does not reselect it.
			If e.IsSelected Then DeselectEntity(e)
			e.IsHidden = True
		Else
			e.IsHidden = False
		End If

	End Sub

	''' <summary>
	''' Hides the entities.
	''' </summary>
	''' <param name="entities">The entities to be hide or unhidden.</param>
	''' <param name="hide">Specify True for hide; False for unhide</param>
	Public Sub ToggleEntitiyVisibility(entities As IEnumerable(Of eEntity), hide As Boolean)

		If hide Then
			Dim deSelect As New List(Of eEntity)
			Dim es As New List(Of eEntity)
			' The input is copied to a list first, so it is enumerated only once.
			es.AddRange(entities)
			For Each e As eEntity In es
				If e.IsSelected Then
					' Selected entities are collected during the loop and deselected together
					' afterwards in one call.
					deSelect.Add(e, False)
				End If
				e.IsHidden = True
			Next
			' DeselectEntities is skipped when no hidden entity was selected.
			If deSelect.Count > 0 Then
				DeselectEntities(deSelect, False)
			End If
		Else
			For Each e As eEntity In entities
				e.IsHidden = False
			Next

		End If

	End Sub
#End If

	''' <summary>
	''' We use this method to display help .
	''' </summary>
	Private Sub TryDisplayHoverHelp()

		' Hover help is shown only while the main transactor is active and nothing has been typed
		' in the console.
		If lMainTransactor.IsActive AndAlso
			 lConsole.Text = "" Then
			Dim list As List(Of eEntity) = Nothing
			Dim result As Boolean = False
			' Looks for entities in the pick radius around the cursor that pass FilterIeHoverHelp,
			' and shows help for the first one found. The cast relies on that filter.
			If Me.GetSelectionPreview(CurrentEntityList, CursorCP.LocationWCS, CursorCP.PickZoneRadiusWCS, True, AddressOf FilterIeHoverHelp, list, result) Then
				HoverHelpControl.ShowHelp(Me, CType(list(0), IeHoverHelp))

			End If
		End If

	End Sub


#End Region

#Region "Properties"


	Public Property DownAndDragMode As Boolean
		Get
			Return lDownAndDragMode
		End Get
		Set(ByVal value As Boolean)
			lDownAndDragMode = value
			' The notification is raised on every assignment, including one that repeats the
			' current value.
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "DownAndDragMode"))
		End Set
	End Property


	Public ReadOnly Property AngleFormatDimensionDefault As AngleFormat
		Get
			Return lAngleFormatDimensionDefault
		End Get
	End Property

	Public ReadOnly Property AngleFormatTracking As AngleFormat
		Get
			Return lAngleFormatTracking
		End Get
	End Property

	''' <summary>
	''' The AnnotationSpacing applies to hatches, and annotate.
	''' </summary>
	<NumericValidationAttributes(UseRangeEnum.Minimum, 0.0R, 1.0R, False, False, False)>
	Public Property AnnotationSpacing As Double
		Get
			Return lAnnotationSpacing
		End Get
		Set(ByVal value As Double)
			' Assigning the current value returns early, so no notification is raised.
			If lAnnotationSpacing = value Then Return
			lAnnotationSpacing = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "AnnotationSpacing"))
		End Set
	End Property

	<Browsable(False)>
	<[ReadOnly](True)>
	Public ReadOnly Property AnnotationStyle As AnnotationStyle
		Get
			Return lAnnotationStyle
		End Get
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0.0R, 1.0R, True, False, False)>
	Public Property ArrowMoveFactor As Double
		Get
			Return lArrowMoveFactor
		End Get
		Set(ByVal value As Double)
			lArrowMoveFactor = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "ArrowMoveFactor"))
		End Set
	End Property

	<Browsable(False)>
	<[ReadOnly](True)>
	Public ReadOnly Property BlockDictionary As BlockDictionary
		Get
			Return lBlockDictionary
		End Get
	End Property

	Public Property ClipBitmap As Boolean
		Get
			Return lClipBitmap
		End Get
		Set(ByVal value As Boolean)
			lClipBitmap = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "ClipBitmap"))
		End Set
	End Property

	Public Property ClipMetafile As Boolean
		Get
			Return lClipMetafile
		End Get
		Set(ByVal value As Boolean)
			lClipMetafile = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "ClipMetafile"))
		End Set
	End Property

	Friend ReadOnly Property CommandRegistry As Dictionary(Of String, ItCommand)
		Get
			Return lCommandRegistry
		End Get
	End Property

	Public ReadOnly Property Console As TextBoxConsole
		Get
			Return lConsole
		End Get
	End Property

	<Browsable(False)>
	<[ReadOnly](True)>
	Public Property ConsolePrompt As String
		Get
			Return lConsole.Prompt
		End Get
		Set(ByVal value As String)
			lConsole.Prompt = value
		End Set
	End Property

	Default Public ReadOnly Property CrossSectionProviders(id As Integer) As CrossSectionProvider
		Get
			' An unknown id yields Nothing instead of a KeyNotFoundException.
			If lCrossSectionProviders.ContainsKey(id) Then
				Return lCrossSectionProviders(id)
			End If
			Return Nothing

		End Get
	End Property

	Public ReadOnly Property CurrentEntityList As Layout.LayoutEntityList
		Get
			Return lCurrentEntityList
		End Get
	End Property

	Public Property CurrentEntityUIState As EntityUIState
		Get
			Return lCurrentEntityUIState
		End Get
		Set(ByVal value As EntityUIState)
			lCurrentEntityUIState = value
		End Set
	End Property

	<Browsable(False)>
	<[ReadOnly](True)>
	Public Property CurrentLayer As Layer
		Get
			Return lCurrentLayer
		End Get
		Set(ByVal value As Layer)

			' Reassigning the same layer object does nothing.
			If value Is lCurrentLayer Then Return

			' The layer is looked up by name, so a layer whose name is not in LayerDictionary
			' leaves the current layer unchanged. The notification below is still raised.
			If Me.LayerDictionary.ContainsKey(value.Name) Then
				lCurrentLayer = value
			End If

			OnDocumentSettingChanged(New ObjectChangedEventArgs(Me, "CurrentLayer"))

		End Set
	End Property

	Public Property CurrentLayout As Layout
		Get
			Return lCurrentLayout
		End Get
		Set(value As Layout)

			' Reassigning the same layout returns before any transactions, undo history or
			' selection are touched.
			If Object.ReferenceEquals(lCurrentLayout, value) Then Return

			' Only layouts held in LayoutDictionary can become current.
			If Not lLayoutDictionary.Contains(value) Then Throw New ArgumentException("Specified value is not a member of the LayoutDictionary")

			' Pending work is flushed when the main transactor is frozen or another transactor is
			' current, so no command keeps running against the old layout.
			If frozenMainTransactor IsNot Nothing OrElse Not Object.ReferenceEquals(lCurrentTransactor, lMainTransactor) Then FlushAllTransactions()

			Dim evt As New EntityListChangedEventArgs(lCurrentLayout, value)
			' Undo history is dropped, so undo never crosses into another layout.
			lUndoStack.Clear()

			' Selection and grips belong to the old layout's entities, so both are cleared before
			' the switch.
			DeselectEntities(False)
			SelectedGrips.Clear()

			' Handlers are detached from the old list so its events no longer reach this panel;
			' they are attached to the new list below.
			If lCurrentLayout IsNot Nothing Then
				RemoveHandler lCurrentEntityList.Closed, AddressOf CurrentEntityList_Closed
				RemoveHandler lCurrentEntityList.AnnotationScaleChanged, AddressOf CurrentLayout_AnnotationScaleChanged
				RemoveHandler lCurrentLayout.EntityList.ListChanged, AddressOf CurrentLayout_EntityListChanged
				lCurrentViewLimit = Nothing
				lCurrentEntityList = Nothing
			End If

			lCurrentLayout = value

			If lCurrentLayout IsNot Nothing Then
				lCurrentEntityList = lCurrentLayout.EntityList

				lCurrentViewLimit = lCurrentLayout.ViewLimit
				' The new layout's stored view box becomes the panel's view and is applied right
				' away.
				SetViewLimit(lCurrentViewLimit, True)
				AddHandler lCurrentEntityList.Closed, AddressOf CurrentEntityList_Closed
				AddHandler lCurrentEntityList.AnnotationScaleChanged, AddressOf CurrentLayout_AnnotationScaleChanged
				AddHandler lCurrentLayout.EntityList.ListChanged, AddressOf CurrentLayout_EntityListChanged

			End If

			' Raised only after loading, so the layout assigned during setup does not raise a
			' change notification.
			If isLoaded Then OnDocumentSettingChanged(New ObjectChangedEventArgs(Me, "CurrentLayout"))

		End Set
	End Property

	<Browsable(False)>
	<[ReadOnly](True)>
	Public Property CurrentTextStyle As TextStyle
		Get
			Return lCurrentTextStyle
		End Get
		Set(ByVal value As TextStyle)

			' Same rules as CurrentLayer: an unchanged reference is ignored, an unknown name keeps
			' the current style, and the notification is still raised.
			If value Is lCurrentTextStyle Then Return

			If Me.TextStyleDictionary.ContainsKey(value.Name) Then
				lCurrentTextStyle = value
			End If

			OnDocumentSettingChanged(New ObjectChangedEventArgs(Me, "CurrentTextStyle"))

		End Set

	End Property

	Public ReadOnly Property CurrentTransactor As tTransactor
		Get
			Return lCurrentTransactor
		End Get
	End Property
	''' <summary>
	''' The viewing window.
	''' </summary>
	Public ReadOnly Property CurrentViewLimit As BoxAligned
		Get
			Return lCurrentViewLimit
		End Get
	End Property

	<Browsable(False), [ReadOnly](True)>
	Public ReadOnly Property CursorCP As CadPanelCursor
		Get
			Return lCursorCP
		End Get
	End Property

	Public ReadOnly Property CustomPropertySets(name As String) As CustomPropertySet
		Get
			Return lCustomPropertySets(name)
		End Get
	End Property

	Public ReadOnly Property DefaultLayout As Layout
		Get
			Return LayoutDictionary.DefaultItem
		End Get
	End Property

	Public Property DisplayAlternateColors As Boolean
		Get
			Return lDisplayAlternateColors
		End Get
		Set(ByVal value As Boolean)
			lDisplayAlternateColors = value

			' Picks the back and fore color pair from the color set that matches the mode.
			If lDisplayAlternateColors Then
				Me.BackColor = lDisplayColors.BackColorAlternate
				Me.ForeColor = lDisplayColors.ForeColorAlternate
			Else
				Me.BackColor = lDisplayColors.BackColor
				Me.ForeColor = lDisplayColors.ForeColor
			End If

			OnDocumentSettingChanged(New ObjectChangedEventArgs(Me, "DisplayAlternateColors"))

		End Set
	End Property

	Public Property DisplayColors As ColorSet
		Get
			Return lDisplayColors
		End Get
		Set(ByVal value As ColorSet)

			lDisplayColors = value

			' The new color set is applied at once in whichever mode is active, and then both the
			' dedicated event and the global notification are raised.
			If lDisplayAlternateColors Then
				Me.BackColor = lDisplayColors.BackColorAlternate
				Me.ForeColor = lDisplayColors.ForeColorAlternate
			Else
				Me.BackColor = lDisplayColors.BackColor
				Me.ForeColor = lDisplayColors.ForeColor
			End If

			RaiseEvent DisplayColorsChanged(Me, New EventArgs)

			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "DisplayColors"))

		End Set
	End Property

	Public Property EMFType As Imaging.EmfType
		Get
			Return lEMFType
		End Get
		Set(value As Imaging.EmfType)
			lEMFType = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "EMFType"))
		End Set
	End Property

	Public ReadOnly Property EntityUIStateDictionary As EntityUIStateDictionary
		Get
			Return lEntityUIStateDictionary
		End Get
	End Property

	Public Property ExportImageBackColor As Color
		Get
			Return lExportImageBackColor
		End Get
		Set(ByVal value As Color)

			' Returns early when the color equals the current one by Color1.Equal, so no
			' notification is raised.
			If Color1.Equal(value, lExportImageBackColor) Then Return

			lExportImageBackColor = value
			' Records whether the export color matched the panel's back color at the moment of
			' assignment.
			exportImageBackColorIsSyncronized = (lExportImageBackColor = BackColor)
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "ExportImageBackColor"))

		End Set
	End Property

	Public Property ExportImageUsingAlternateColors As Boolean
		Get
			Return lExportImageUsingAlternateColors
		End Get
		Set(value As Boolean)
			lExportImageUsingAlternateColors = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "ExportImageUsingAlternateColors"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Both, 48, 2400, False, False, False)>
	Public Property ExportImageResolution As Integer
		Get
			Return lExportImageResolution
		End Get
		Set(ByVal value As Integer)

			If value = lExportImageResolution Then Return

			' Both ends are allowed: 48 and 2400 are accepted, while 47 or 2401 throws. An
			' unchanged value returns before this check.
			If value < 48 OrElse value > 2400 Then Throw New ArgumentOutOfRangeException("Value must be between 48 and 2400.")

			lExportImageResolution = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "ExportImageResolution"))
		End Set
	End Property

	Public ReadOnly Property Graphics As Graphics
		Get
			' Drawing uses buffer1, while MeasureString measures against buffer0.
			Return buffer1.Graphics
		End Get
	End Property

	Public ReadOnly Property GripStyle() As GripStyleClass
		Get
			Return lGripStyle
		End Get
	End Property

	Public ReadOnly Property HasCustomPropertySet(name As String) As Boolean
		Get
			Return lCustomPropertySets.ContainsKey(name)
		End Get
	End Property

	''' <summary>
	''' Leave this false to allow cancelation of commands that contain an entity selection phase.
	''' </summary>
	Public Property IgnoreSelectionChanged As Boolean
		Get
			Return lIgnoreSelectionChanged
		End Get
		Set(ByVal value As Boolean)
			lIgnoreSelectionChanged = value
		End Set
	End Property

	''' <summary>
	''' Represents the UI thread queue which if empty indicates a period of quiescence.
	''' http://stackoverflow.com/questions/4194791/any-way-to-invoke-something-in-the-main-gui-thread
	''' </summary>
	Public ReadOnly Property InvocationQueue As InvocationQueue
		Get
			Return lInvocationQueue
		End Get
	End Property

	Public ReadOnly Property IsFlushingAllTransactors As Boolean
		Get
			Return lIsFlushingAllTransactors
		End Get
	End Property

	Public ReadOnly Property IsHelpInit As Boolean
		Get
			Return lIsHelpInit
		End Get
	End Property

	Public ReadOnly Property IsPanning As Boolean
		Get
			Return lIsPanning
		End Get
	End Property

	Public ReadOnly Property IsQuiescent() As Boolean
		Get
			' Quiescent only when no file is being read, no flush is running, the main transactor
			' is current, active, not frozen and not tracking. Any one of these conditions returns
			' False.
			If isReading OrElse lIsFlushingAllTransactors OrElse frozenMainTransactor IsNot Nothing OrElse (Not Object.ReferenceEquals(lCurrentTransactor, lMainTransactor)) _
			OrElse Not lMainTransactor.IsActive OrElse lMainTransactor.IsTracking Then Return False
			Return True
		End Get
	End Property

	Public ReadOnly Property IsOpen As Boolean
		Get
			Return lIsOpen
		End Get
	End Property

	Friend ReadOnly Property LabelTracking As TextObject
		Get
			Return lLabelTracking
		End Get
	End Property

	Public ReadOnly Property LabelStatus As TextObject
		Get
			Return lLabelStatus
		End Get
	End Property

	<Browsable(False), [ReadOnly](True)>
	Public ReadOnly Property LayerDictionary As LayerDictionary
		Get
			Return lLayerDictionary
		End Get
	End Property

	Public Property LayoutDictionary() As LayoutDictionary
		Get
			Return lLayoutDictionary
		End Get
		Protected Set(ByVal value As LayoutDictionary)

			' The Closed handler moves from the old dictionary to the new one.
			If lLayoutDictionary IsNot Nothing Then
				RemoveHandler lLayoutDictionary.Closed, AddressOf Dictionary_Closed
			End If

			lLayoutDictionary = value
			If lLayoutDictionary IsNot Nothing Then
				AddHandler lLayoutDictionary.Closed, AddressOf Dictionary_Closed
				' Assigning a dictionary also switches to its default layout, which runs the full
				' CurrentLayout switch (flush, undo clear, deselect). Assigning Nothing leaves the
				' current layout as it is.
				CurrentLayout = lLayoutDictionary.DefaultItem
			End If
		End Set
	End Property

	Public ReadOnly Property LengthFormatDimensionDefault As LengthFormat
		Get
			Return lLengthFormatDimensionDefault
		End Get
	End Property

	Public ReadOnly Property LengthFormatTracking As LengthFormat
		Get
			Return lLengthFormatTracking
		End Get
	End Property

	<Browsable(False), [ReadOnly](True)>
	Public Property LengthUnits As Units
		Get
			Return lLengthUnits
		End Get
		Set(ByVal value As Units)

			If value = lLengthUnits Then Return

			' The old units are kept so the conversion factor runs from old to new, and all text
			' style fonts are rescaled by it before listeners are told.
			Dim s As Units = lLengthUnits

			lLengthUnits = value
			lTextStyleDictionary.ScaleFonts(Units.GetConversionConstant(s, value))
			OnUnitsOrFormatChanged(New ObjectChangedEventArgs(Me, "LengthUnits"))

		End Set
	End Property

	Friend ReadOnly Property MainTransactor As tMain
		Get
			Return lMainTransactor
		End Get
	End Property

	<NumericValidationAttributes(UseRangeEnum.Both, 0, 100, False, False, False)>
	Public Property MaskTransparency As Integer
		Get
			Return lMaskTransparency
		End Get
		Set(value As Integer)
			lMaskTransparency = value
			OnDocumentSettingChanged(New ObjectChangedEventArgs(Me, "MaskTransparency"))
		End Set
	End Property

	<NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1.0, True, False, False)>
	Public Property PasteImageScale As Double
		Get
			Return lPasteImageScale
		End Get
		Set(ByVal value As Double)
			lPasteImageScale = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "PasteImageScale"))
		End Set
	End Property


	Public Property PasteOverwriteBlockDefinitions As Boolean
		Get
			Return lPasteOverwriteBlockDefinitions
		End Get
		Set(ByVal value As Boolean)
			lPasteOverwriteBlockDefinitions = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "PasteOverwriteBlockDefinitions"))
		End Set
	End Property

	Public Property PasteOverwriteLayerDefinitions As Boolean
		Get
			Return lPasteOverwriteLayerDefinitions
		End Get
		Set(ByVal value As Boolean)
			lPasteOverwriteLayerDefinitions = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "PasteOverwriteLayerDefinitions"))
		End Set
	End Property
	''' <summary>
	''' This property is only exposed to the UI via the document settings.
	''' </summary>
	Public ReadOnly Property PasteOverwrite(dict As IReferenceDictionary) As Boolean
		Get

			' Matches by reference: only the panel's own block or layer dictionary, with its flag
			' set, returns True. Any other dictionary returns False.
			If Object.ReferenceEquals(dict, lBlockDictionary) AndAlso lPasteOverwriteBlockDefinitions Then Return True
			If Object.ReferenceEquals(dict, lLayerDictionary) AndAlso lPasteOverwriteLayerDefinitions Then Return True

			Return False

		End Get
	End Property

	Public ReadOnly Property PreviouslySelectedEntities() As ReadOnlyList(Of eEntity)
		Get
			With lPreviouslySelectedEntities
				Dim idx As Integer
				Dim e As eEntity
				' Prunes in place entities that are no longer in the current entity list. idx
				' starts at 0 and advances only when an item is kept, because RemoveAt shifts the
				' next item into idx. For example, in [A, B, C] with B gone, C moves to index 1
				' and is checked next.
				While idx < lPreviouslySelectedEntities.Count
					e = .Item(idx)
					If lCurrentEntityList.Contains(e) Then
						idx += 1
					Else
						.RemoveAt(idx)
					End If
				End While
			End With
			Return lPreviouslySelectedEntities.ReadOnlyList()
		End Get
	End Property

	Public ReadOnly Property PreviouslySelectedGrips() As ReadOnlyList(Of Grip)
		Get
			With lPreviouslySelectedGrips
				Dim idx As Integer
				Dim e As eEntity
				' Same pruning as PreviouslySelectedEntities, judged by each grip's owning entity.
				While idx < lPreviouslySelectedGrips.Count
					e = .Item(idx).Entity
					If lCurrentEntityList.Contains(e) Then
						idx += 1
					Else
						.RemoveAt(idx)
					End If
				End While
			End With
			Return lPreviouslySelectedGrips.ReadOnlyList()
		End Get
	End Property

	Public Property PrintBackColor As Color
		Get
			Return lPrintBackColor
		End Get
		Set(ByVal value As Color)
			lPrintBackColor = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "PrintBackColor"))
		End Set
	End Property

	Public Property PrintUsingAlternateColors As Boolean
		Get
			Return lPrintUsingAlternateColors
		End Get
		Set(value As Boolean)
			lPrintUsingAlternateColors = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "PrintUsingAlternateColors"))
		End Set
	End Property


	Public Property RenderTextPlainUI As Boolean
		Get
			Return lRenderTextPlainUI
		End Get
		Set(ByVal value As Boolean)
			If value = lRenderTextPlainUI Then Return
			lRenderTextPlainUI = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "RenderTextPlainUI"))
		End Set
	End Property

	Public Shared ReadOnly Property RadianUnits As Units
		Get
			Return lRadianUnits
		End Get
	End Property

	<UnitsProvider(UnitsEnum.Length), NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1.0, True, False, False)>
	Public Property RoundingDistance As Double
		Get
			Return lRoundingDistance
		End Get
		Set(value As Double)
			If value = lRoundingDistance Then Return
			' Zero or negative values throw. The equality check runs first, so reassigning the
			' current value never throws.
			If value <= 0 Then Throw New Exception("Value must be greater than zero.")
			lRoundingDistance = value
			OnDocumentSettingChanged(New ObjectChangedEventArgs(Me, "RoundingDistance"))
		End Set
	End Property

	Public ReadOnly Property SelectedEntities() As ReadOnlyList(Of eEntity)
		Get
			Return lSelectedEntities.ReadOnlyList
		End Get
	End Property

	<[ReadOnly](True)>
	Public ReadOnly Property SelectedEntities(ByVal index As Integer) As eEntity
		Get
			Return lSelectedEntities(index)
		End Get
	End Property

	''' <summary>
	''' The number of entities currently selected.
	''' </summary>
	''' <value>Integer</value>
	''' <remarks>The selected objects in AutoCAD are denoted as "pick set" that
	''' can be accessed with the ssget command or the AllSelectedObjects property.</remarks>
	Public ReadOnly Property SelectedEntityCount As Integer
		Get
			Return lSelectedEntities.Count
		End Get
	End Property

	Public ReadOnly Property SelectedGrips() As GripSelection
		Get
			Return lSelectedGrips
		End Get
	End Property

	<[ReadOnly](True), Browsable(False)>
	Public ReadOnly Property Selector() As tSelector
		Get
			Return lSelector
		End Get
	End Property

	''' <summary>
	''' Whether to display a '+' at the origin.
	''' </summary>
	Public Property ShowOrigin() As Boolean

		Get
			Return lShowOrigin
		End Get
		Set(ByVal value As Boolean)
			lShowOrigin = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "ShowOrigin"))
		End Set
	End Property

	Public Property StatusMessage As String
		Get
			Return lLabelStatus.Text
		End Get
		Set(ByVal value As String)
			lLabelStatus.Text = value
			' Refresh repaints right away so the new message shows without waiting for the next
			' paint.
			Refresh()
		End Set
	End Property

	<[ReadOnly](True), Browsable(False)>
	Public Property SuppressUndo As Boolean
		Get
			Return lSuppressUndo
		End Get
		Set(ByVal value As Boolean)
			lSuppressUndo = value
		End Set
	End Property

	<Browsable(False), [ReadOnly](True)>
	Public ReadOnly Property TextStyleDictionary As TextStyleDictionary
		Get
			Return lTextStyleDictionary
		End Get
	End Property

	Public Property ThinLines() As Boolean

		Get
			Return lThinLines
		End Get
		Set(ByVal value As Boolean)
			lThinLines = value
			OnGlobalSettingChanged(New ObjectChangedEventArgs(Me, "ThinLines"))
		End Set
	End Property

	Public ReadOnly Property ToolStrip As ToolStrip
		Get
			Return lToolStrip
		End Get
	End Property


	Public Property UndoStack As UndoStack
		Get
			Return lUndoStack
		End Get
		Friend Set(ByVal value As UndoStack)
			lUndoStack = value
		End Set
	End Property

	''' <summary>
	''' The amount in radians that the view is tilted about the Z Axis.
	''' </summary>
	<UnitsAttribute("rad")>
	Public Property ViewAngle As Double
		Get
			Return lViewAngle
		End Get
		Set(ByVal value As Double)
			If lViewAngle = value Then Return
			lViewAngle = value
			OnDocumentSettingChanged(New ObjectChangedEventArgs(Me, "ViewAngle"))
		End Set
	End Property

	<[ReadOnly](True), Browsable(False)>
	Friend Property WCS_PCSScaleFactor As Double
		Get
			Return lWCS_PCSScaleFactor
		End Get
		Private Set(value As Double)
			' Only this class can change the scale factor, as ProcessMouseWheel does when zooming.
			lWCS_PCSScaleFactor = value
		End Set
	End Property

#Region "Redim Scratch board"

	Private ReadOnly Property AllowRefresh As Boolean
		Get
			' Refresh is blocked only while RegenMonitor is monitoring and lAllowRefresh is False;
			' in every other case it is allowed.
			If RegenMonitor.IsMonitoring AndAlso Not lAllowRefresh Then Return False
			Return True
		End Get
	End Property

	Public ReadOnly Property RegenMonitor As RegenMonitorClass
		Get
			Return lRegenMonitor
		End Get
	End Property

	Public Property SuppressDraw As Boolean
		Get
			Return lSuppressDraw
		End Get
		Set(value As Boolean)
			lSuppressDraw = value
		End Set
	End Property

#End Region

#End Region
End Class
