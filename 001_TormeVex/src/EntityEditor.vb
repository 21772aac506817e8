' Groups the entities selected on a CadPanel into descriptors and lists them in a combo box. There
' is one descriptor per entity class, and, where they apply, an all-entities group, an annotation
' group and a linear group. The chosen group's entities are bound to the matching class-specific
' property editor. UpdateForCadPanelSelection and UpdateForEntitySelection rebuild the shared
' selection dictionary, the combo items, selectedItem and selectedEditor from scratch, then call
' the combo's commit handler to install the editor. CadPanel events are hooked only while the
' control's parent is a CadPanel, and rebuilding is deferred while the current transactor is not a
' tMain, with a flag recording that a rebuild is owed.
Imports MainClassLibrary

Public Class EntityEditor

#Region "Private classes"
	''' <summary>
	''' Adapts BoundingBoxComparer to IComparer(Of Object) so the comparer that sorts the CadPanel
	''' selection can also sort the property editor's bound items.
	''' </summary>
	Private Class BoundingBoxComparerObj
		Implements IComparer(Of Object)

		Private cmpr As BoundingBoxComparer

		Public Function Compare(x As Object, y As Object) As Integer Implements IComparer(Of Object).Compare
			Return cmpr.Compare(x, y)
		End Function

		Public Sub New(cmpr As BoundingBoxComparer)
			Me.cmpr = cmpr
		End Sub
	End Class

	''' <summary>
	''' Stored in the Tag of the filter button's menu items and read back by
	''' FilterButtonMenuItem_Clicked; a menu item with no Tag performs no action.
	''' </summary>
	Private Enum FilterButtonActionEnum
		SortHoriz = 1
		SortVert = 2
		EveryOther0 = 3
		EveryOther1 = 4
	End Enum

	''' <summary>
	''' One combo box entry: a kind of grouping plus the entities that fall in it. ToString supplies
	''' the combo text, and CompareTo orders class groups by their singular name when the update
	''' methods sort them.
	''' </summary>
	Private Class SelectionDescriptor
		Implements IComparable(Of SelectionDescriptor)

#Region "Private Fields"
		Private cadPanel As CadPanel

		Private lClassType As Type
		''' <summary>
		''' Type of class
		''' </summary>
		Public ReadOnly Property ClassType() As Type
			Get
				Return lClassType
			End Get
		End Property

		''' <summary>
		''' EntityClass groups entities by their entity class object. The other three kinds come
		''' from the CadPanel constructor and group by assignability: Generic holds every selected
		''' entity, while IeAnnotation and IeLinear hold those implementing that type.
		''' </summary>
		Enum DescriptorTypeEnum
			Generic = 0
			EntityClass = 1
			IeLinear = 2
			IeAnnotation = 3
		End Enum

		Private lDescriptorType As DescriptorTypeEnum

		Public ReadOnly Property DescriptorType() As DescriptorTypeEnum
			Get
				Return lDescriptorType
			End Get
		End Property

		Private lEntityClass As eEntity.cEntity
		''' <summary>
		''' If this selection describes entities of a certain class, the class.
		''' </summary>
		Public ReadOnly Property EntityClass() As eEntity.cEntity
			Get
				Return lEntityClass
			End Get
		End Property

		''' <summary>
		''' Filled by the update methods; this list is what the property editor is bound to and what
		''' the sort action reorders.
		''' </summary>
		Private lSelectedEntities As New List(Of eEntity)({})

		Public ReadOnly Property SelectedEntities() As List(Of eEntity)
			Get
				Return lSelectedEntities
			End Get
		End Property
#End Region

		Public Function CompareTo(other As SelectionDescriptor) As Integer Implements IComparable(Of SelectionDescriptor).CompareTo
			Return ClassNameSingular.CompareTo(other.ClassNameSingular)
		End Function

#Region "Constructors"
		''' <summary>
		''' A class group needs no CadPanel because GetEditor takes the editor from the entity class
		''' itself. ClassType is the class object's runtime type, which is also this descriptor's
		''' key in the selection dictionary.
		''' </summary>
		Public Sub New(entityClass As eEntity.cEntity)
			cadPanel = Nothing
			lDescriptorType = DescriptorTypeEnum.EntityClass
			lEntityClass = entityClass
			lClassType = entityClass.GetType
		End Sub

		''' <summary>
		''' The ClassType set here matches the key under which the update methods store this kind of
		''' group, so a rebuild can find the previously chosen group again.
		''' </summary>
		Public Sub New(cp As CadPanel, descriptorType As DescriptorTypeEnum)
			cadPanel = cp
			lDescriptorType = descriptorType

			Select Case descriptorType
				Case DescriptorTypeEnum.Generic
					lClassType = GetType(eEntity.cEntity)
				Case DescriptorTypeEnum.IeAnnotation
					lClassType = GetType(IeAnnotation)
				Case DescriptorTypeEnum.IeLinear
					lClassType = GetType(IeLinear)
			End Select
		End Sub
#End Region

		''' <summary>
		''' For class groups the editor comes from the entity class's Editor property; every other
		''' kind gets a new editor built on the CadPanel on each call.
		''' </summary>
		Public Function GetEditor() As EntityEditorClassSpecific
			Select Case lDescriptorType
				Case DescriptorTypeEnum.Generic
					Return New EntityEditorClassSpecific(cadPanel)
				Case DescriptorTypeEnum.EntityClass
					Return lEntityClass.Editor
				Case DescriptorTypeEnum.IeAnnotation
					Return New EntityEditorIeAnnotation(cadPanel)
				Case DescriptorTypeEnum.IeLinear
					Return New EntityEditorIeLinear(cadPanel)
				Case Else
					Return New EntityEditorClassSpecific(cadPanel)
			End Select
		End Function

		''' <summary>
		''' Expanded class name in singular e.g. 'Line'
		''' </summary>
		Public ReadOnly Property ClassNameSingular() As String
			Get
				Select Case lDescriptorType
					Case DescriptorTypeEnum.Generic
						Return "Entity"
					Case DescriptorTypeEnum.EntityClass
						Return lEntityClass.Name
					Case DescriptorTypeEnum.IeAnnotation
						Return "Annotation"
					Case DescriptorTypeEnum.IeLinear
						Return "Linear entity"
					Case Else
						Return "Entity"
				End Select
			End Get
		End Property

		''' <summary>
		''' Expanded class name in plural e.g. 'Lines'
		''' </summary>
		Public ReadOnly Property ClassNamePlural() As String
			Get
				Select Case lDescriptorType
					Case DescriptorTypeEnum.Generic
						Return "Entities"
					Case DescriptorTypeEnum.EntityClass
						Return lEntityClass.NamePlural
					Case DescriptorTypeEnum.IeAnnotation
						Return "Annotations"
					Case DescriptorTypeEnum.IeLinear
						Return "Linear entities"
					Case Else
						Return "Entities"
				End Select
			End Get
		End Property

		''' <summary>
		''' Example: an IeLinear group with one entity shows "Linear entity (1)" and a Generic group
		''' with three shows "Entities (3)"; an empty list also takes the plural.
		''' </summary>
		Public Overrides Function ToString() As String
			Dim count As Integer = lSelectedEntities.Count
			If count = 1 Then
				Return ClassNameSingular & " (" & count.ToString & ")"
			Else
				Return ClassNamePlural & " (" & count.ToString & ")"
			End If
		End Function
	End Class
#End Region

	Friend ReadOnly Property GeometricalPropertiesCombiner() As GeometricalPropertiesCombiner
		Get
			Return lGeometricalPropertiesCombiner
		End Get
	End Property
	Private lGeometricalPropertiesCombiner As GeometricalPropertiesCombiner

	''' <summary>
	''' Returns the selected entities of the selected class.
	''' </summary>
	''' <remarks>No unwanted entity filtering.</remarks>
	Public ReadOnly Property SelectedEntities() As ReadOnlyList(Of eEntity)
		Get
			' Nothing when no group is chosen, for example after a rebuild that found no selected
			' entities.
			If selectedItem Is Nothing Then Return Nothing
			Return selectedItem.SelectedEntities.ReadOnlyList
		End Get
	End Property

	Private Sub bIsolate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bFilter.Click
		If selectedItem Is Nothing Then Exit Sub

		' With Shift, the union is taken over every other combo entry, which can include the
		' Generic, IeAnnotation and IeLinear groups; one entity can sit in several of these, such
		' as its class group and the Generic group.
		If Control.ModifierKeys = Keys.Shift Then
			'Shift key is held down.
			'Select the entities of all classes other than the selected one.
			Dim lNewEntitiesToSelect As New UniqueList(Of eEntity)
			For Each sd As SelectionDescriptor In selection.Values
				If Not sd Is selectedItem Then
					lNewEntitiesToSelect.AddRange(sd.SelectedEntities)
				End If
			Next

			CadPanel.DeselectEntities(True)
			CadPanel.SelectEntities(lNewEntitiesToSelect, True, Nothing, False, Nothing)
		Else
			'Keep only the entities of the selected class.
			Dim newEntitiesToSelect As New List(Of eEntity)(Me.SelectedEntities)
			CadPanel.DeselectEntities(True)
			CadPanel.SelectEntities(newEntitiesToSelect, True, Nothing, False, Nothing)
		End If
	End Sub

	''' <summary>
	''' Keeps track of ENTITIES ONLY (not layers, cels, axes...) selected/deselected on the CadPanel.
	''' </summary>
	Private selection As New Dictionary(Of Type, SelectionDescriptor)

	''' <summary>
	''' Rebuilds only while the control is visible and maximized; otherwise the event is dropped
	''' without setting selectionChangedWhileIgnoring.
	''' </summary>
	Private Sub CadPanel_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
		If Me.Visible AndAlso Me.IsMaximized Then
			UpdateForCadPanelSelection()
		End If
	End Sub

	''' <summary>
	''' Rebuilding is allowed only while the current transactor is a tMain or derived from it.
	''' Switching to any other transactor starts ignoring selection events and freezes the property
	''' editor. Switching back lifts the freeze and either rebuilds, if a selection change was
	''' missed, or just refreshes the editor's binding.
	''' </summary>
	Private Sub CadPanel_CurrentTransactorChanged(sender As Object, e As TransactionArgs)
		If GetType(tMain).IsAssignableFrom(Me.CadPanel.CurrentTransactor.GetType) Then
			ignoreCadPanelSelectionChanged = False

			' The suppression flags are cleared on the current editor first, since for a class
			' group the rebuild can get the same editor instance back through the entity class's
			' Editor property.
			If selectionChangedWhileIgnoring Then
				'Selection changed while the control was ignoring the selection events.
				Dim oldEditor As EntityEditorClassSpecific = selectedEditor
				If oldEditor IsNot Nothing Then
					oldEditor.propertyEditor.SuppressBindingUpdate = False
					oldEditor.propertyEditor.SuppressItemChangeEvents = False
				End If
				UpdateForCadPanelSelection()
			Else
				Dim cEditor As EntityEditorClassSpecific = selectedEditor
				If cEditor IsNot Nothing Then
					cEditor.propertyEditor.SuppressBindingUpdate = False
					cEditor.propertyEditor.SuppressItemChangeEvents = False
					cEditor.propertyEditor.UpdateBinding()
				End If
			End If
		Else
			' The pending flag is reset only on the switch from listening to ignoring, so a change
			' missed under one non-tMain transactor is still pending after a switch to another
			' non-tMain transactor.
			If Not ignoreCadPanelSelectionChanged Then selectionChangedWhileIgnoring = False
			ignoreCadPanelSelectionChanged = True

			Dim cEditor As EntityEditorClassSpecific = selectedEditor
			If cEditor IsNot Nothing Then
				cEditor.propertyEditor.SuppressBindingUpdate = True
				cEditor.propertyEditor.SuppressItemChangeEvents = True
			End If
		End If
	End Sub

	''' <summary>
	''' The editor shown in pnlClassSpecific and the group it is bound to; both are Nothing during a
	''' rebuild until the commit handler runs, and stay Nothing when nothing is selected.
	''' </summary>
	Friend selectedEditor As EntityEditorClassSpecific
	Private selectedItem As SelectionDescriptor
	''' <summary>
	''' The user selected a class of entities here.
	''' </summary>
	Private Sub cobSelectedEntityTypes_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cobSelectedEntityTypes.SelectionChangeCommitted
		' Also called directly at the end of each rebuild, because setting SelectedItem or
		' SelectedIndex from code does not raise SelectionChangeCommitted.
		selectedItem = cobSelectedEntityTypes.SelectedItem
		' Redraw is suspended so that removing the old editor, adding the new one and binding the
		' entities appear as one repaint.
		Me.pnlClassSpecific.SuspendRedraw()
		Me.pnlClassSpecific.ClearControls
		selectedEditor = selectedItem.GetEditor
		Me.pnlClassSpecific.Controls.Add(selectedEditor)
		selectedEditor.propertyEditor.SetBoundItems(selectedItem.SelectedEntities)
		Me.pnlClassSpecific.ResumeRedraw(True)
	End Sub

	''' <summary>
	''' Shared by the context menu's ItemClicked and the "Sort selection" submenu's
	''' DropDownItemClicked. A click on the "Sort selection" parent arrives here with no Tag and is
	''' ignored, and items that are not menu items fail the type check.
	''' </summary>
	Private Sub FilterButtonMenuItem_Clicked(sender As Object, e As ToolStripItemClickedEventArgs)
		If Not GetType(ToolStripMenuItem).IsAssignableFrom(e.ClickedItem.GetType) Then
			Exit Sub
		End If
		Dim clickedItem As ToolStripMenuItem = e.ClickedItem
		If clickedItem.Tag Is Nothing Then Exit Sub
		' Tag holds the boxed enum value; CInt converts it back to the action.
		Dim action As FilterButtonActionEnum = CInt(clickedItem.Tag)

		Select Case action
			' Deselects by position in the CadPanel's selection order. Example with five selected:
			' EveryOther0 deselects indexes 0, 2 and 4 (1st, 3rd, 5th), leaving the 2nd and 4th;
			' EveryOther1 deselects indexes 1 and 3.
			Case FilterButtonActionEnum.EveryOther0, FilterButtonActionEnum.EveryOther1
				Dim start As Integer
				If action = FilterButtonActionEnum.EveryOther0 Then
					start = 0
				Else
					start = 1
				End If
				' Entities are collected first and deselected in one call, so every index refers
				' to the selection as it was before any deselection.
				Dim toDeselect As New List(Of eEntity)({})
				Dim selectedEnts As ReadOnlyList(Of eEntity) = CadPanel.SelectedEntities
				While start < selectedEnts.Count
					toDeselect.Add(selectedEnts(start), False)
					start += 2
				End While

				CadPanel.DeselectEntities(toDeselect, False)

			Case FilterButtonActionEnum.SortHoriz, FilterButtonActionEnum.SortVert
				'Sort entities.
				Dim sortMode As BoundingBoxComparer.SortModeEnum
				If action = FilterButtonActionEnum.SortHoriz Then
					sortMode = BoundingBoxComparer.SortModeEnum.Horizontal
				Else
					sortMode = BoundingBoxComparer.SortModeEnum.Vertical
				End If

				' One comparer orders the CadPanel selection, each group's cached list and the
				' current editor's rows alike, so the every-other actions and the editor list
				' follow the same order.
				Dim cmpr As New BoundingBoxComparer(sortMode)
				CadPanel.SortSelected(cmpr)

				'Sort selection cache per class.
				For Each sd In selection.Values
					sd.SelectedEntities.SortStacked(cmpr)
				Next

				'Sort visual list.
				If selectedEditor IsNot Nothing Then
					selectedEditor.propertyEditor.SortBoundItems(New BoundingBoxComparerObj(cmpr))
				End If
		End Select
	End Sub

	''' <summary>
	''' Designer use only.
	''' </summary>
	Public Sub New()
		' This call is required by the designer.
		InitializeComponent()
	End Sub

	''' <summary>
	''' Runtime constructor; the parameterless one passes no CadPanel to the base and builds no
	''' filter menu.
	''' </summary>
	Friend Sub New(cp As CadPanel)
		MyBase.New(cp)
		' This call is required by the designer.
		InitializeComponent()

		'Setup filter and sort buttons.
		lGeometricalPropertiesCombiner = New GeometricalPropertiesCombiner(cp)

		' The filter button's context menu holds a "Sort selection" submenu with horizontal and
		' vertical items, then the two every-other deselection items; each actionable item carries
		' its FilterButtonActionEnum in Tag.
		Dim cmnu As New ContextMenuStrip
		Dim mi As ToolStripMenuItem

		'Sorting
		mi = New ToolStripMenuItem
		mi.Text = "Sort selection"
		Dim smi As ToolStripMenuItem = New ToolStripMenuItem("Horizontally")
		smi.Tag = FilterButtonActionEnum.SortHoriz
		mi.DropDownItems.Add(smi)
		smi = New ToolStripMenuItem("Vertically")
		smi.Tag = FilterButtonActionEnum.SortVert
		mi.DropDownItems.Add(smi)
		' Submenu clicks raise DropDownItemClicked on their parent item rather than ItemClicked on
		' cmnu, so both events are routed to the same handler.
		AddHandler mi.DropDownItemClicked, AddressOf FilterButtonMenuItem_Clicked
		cmnu.Items.Add(mi)

		'Filtering
		mi = New ToolStripMenuItem("Deselect every other: 1st, 3rd, 5th...")
		mi.Tag = FilterButtonActionEnum.EveryOther0
		cmnu.Items.Add(mi)
		mi = New ToolStripMenuItem("Deselect every other: 2nd, 4th, 6th...")
		mi.Tag = FilterButtonActionEnum.EveryOther1
		cmnu.Items.Add(mi)

		AddHandler cmnu.ItemClicked, AddressOf FilterButtonMenuItem_Clicked

		Me.bFilter.ContextMenuStrip = cmnu
	End Sub

	''' <summary>
	''' Handlers are attached when the control's parent is a CadPanel and detached when it is
	''' removed or placed under another kind of parent. If visible and maximized, the control
	''' rebuilds at once after attaching.
	''' </summary>
	Protected Overrides Sub OnParentChanged(e As EventArgs)
		MyBase.OnParentChanged(e)

		'Is editor added to the control hierarchy?
		If Me.Parent Is Nothing OrElse Not GetType(CadPanel).IsAssignableFrom(Me.Parent.GetType) Then
			If Me.CadPanel IsNot Nothing Then
				RemoveHandler CadPanel.SelectionChanged, AddressOf CadPanel_SelectionChanged
				RemoveHandler CadPanel.CurrentTransactorChanged, AddressOf CadPanel_CurrentTransactorChanged
			End If
			Exit Sub
		End If

		AddHandler CadPanel.SelectionChanged, AddressOf CadPanel_SelectionChanged
		AddHandler CadPanel.CurrentTransactorChanged, AddressOf CadPanel_CurrentTransactorChanged

		If Me.Visible AndAlso Me.IsMaximized Then
			UpdateForCadPanelSelection()
		End If
	End Sub

	''' <summary>
	''' If True, the Update() call is skipped and a flag "selectionChangedWhileIgnoring" turned to True.
	''' When the control is reactivated, if the flag is True, Update() will be called.
	''' </summary>
	Private ignoreCadPanelSelectionChanged As Boolean

	Private selectionChangedWhileIgnoring As Boolean
	''' <summary>
	''' Updates the control when the ignore property is turned False.
	''' </summary>
	Private Sub UpdateForCadPanelSelection()
		' While ignoring, this only records that a rebuild is owed;
		' CadPanel_CurrentTransactorChanged performs it once a tMain transactor is current again.
		If ignoreCadPanelSelectionChanged Then
			selectionChangedWhileIgnoring = True
			Exit Sub
		End If

		'Temporarily holds a selection descriptor when the type of the current selectionDescriptor is matched to another in the collection.
		Dim descriptorType As Type = Nothing
		' The old chosen key and group count decide reselection later. Example: three groups
		' before and after with the old key still present keeps that entry chosen; going from
		' three groups to one falls back to index 0.
		Dim lSelectionCount As Integer = selection.Count 'The number of classes with selected entities.
		If selectedItem IsNot Nothing Then
			selectedItem.SelectedEntities.Clear()
			descriptorType = selectedItem.ClassType
		End If

		Me.pnlClassSpecific.ClearControls

		selectedEditor = Nothing
		selectedItem = Nothing
		selection.Clear()
		cobSelectedEntityTypes.Items.Clear()

		Dim entityTypeCurrent As Type = Nothing
		' First pass: one descriptor per entity class, keyed by the class object's runtime type,
		' with each entity added to exactly one of them.
		For Each ent In Me.CadPanel.SelectedEntities
			'First check whether this is a generic type of entity.
			Dim entClass = ent.EntityClass
			entityTypeCurrent = entClass.GetType

			If Not selection.ContainsKey(entityTypeCurrent) Then
				selection.Add(entityTypeCurrent, New SelectionDescriptor(entClass))
			End If
			selection(entityTypeCurrent).SelectedEntities.Add(ent, False)
		Next

		' With nothing selected the method stops here, leaving the combo and panel empty and
		' selectedItem Nothing.
		If selection.Count = 0 Then Exit Sub

		'Add all types of the current selection to the redone list.
		'Common types first.
		Dim sdnew As New List(Of SelectionDescriptor)({})

		' With a single class, entityTypeCurrent still holds that class's key from the loop. No
		' Generic group is added; a Linear group holding all the entities follows if the first
		' entity implements IeLinear.
		If selection.Count = 1 Then
			sdnew.Add(selection(entityTypeCurrent), False)
			If GetType(IeLinear).IsAssignableFrom(Me.CadPanel.SelectedEntities(0).GetType) Then
				entityTypeCurrent = GetType(IeLinear)
				If Not selection.ContainsKey(entityTypeCurrent) Then
					selection.Add(entityTypeCurrent, New SelectionDescriptor(Me.CadPanel, SelectionDescriptor.DescriptorTypeEnum.IeLinear))
				End If
				selection(entityTypeCurrent).SelectedEntities.AddRange(Me.CadPanel.SelectedEntities)

				sdnew.Add(selection(entityTypeCurrent), False)
			End If
		Else
			' With several classes the combo order is: the Generic group first, the class groups
			' sorted by singular name, then the Annotation and Linear groups in the order first
			' met. For example, two classes with one IeLinear entity give four entries.
			For Each sdExisting As SelectionDescriptor In selection.Values
				sdnew.Add(sdExisting, False)
			Next

			' Sorting happens before the interface groups are appended, so only the class groups
			' are ordered by name.
			sdnew.Sort()

			For Each ent In Me.CadPanel.SelectedEntities
				' An entity that is both IeAnnotation and IeLinear is added to both groups.
				If GetType(IeAnnotation).IsAssignableFrom(ent.GetType) Then
					entityTypeCurrent = GetType(IeAnnotation)
					If Not selection.ContainsKey(entityTypeCurrent) Then
						selection.Add(entityTypeCurrent, New SelectionDescriptor(Me.CadPanel, SelectionDescriptor.DescriptorTypeEnum.IeAnnotation))
						sdnew.Add(selection(entityTypeCurrent), False)
					End If
					selection(entityTypeCurrent).SelectedEntities.Add(ent, False)
				End If
				If GetType(IeLinear).IsAssignableFrom(ent.GetType) Then
					entityTypeCurrent = GetType(IeLinear)
					If Not selection.ContainsKey(entityTypeCurrent) Then
						selection.Add(entityTypeCurrent, New SelectionDescriptor(Me.CadPanel, SelectionDescriptor.DescriptorTypeEnum.IeLinear))
						sdnew.Add(selection(entityTypeCurrent), False)
					End If
					selection(entityTypeCurrent).SelectedEntities.Add(ent, False)
				End If
			Next

			Dim sd As New SelectionDescriptor(Me.CadPanel, SelectionDescriptor.DescriptorTypeEnum.Generic)
			sd.SelectedEntities.AddRange(Me.CadPanel.SelectedEntities)
			' Stored under eEntity.cEntity, the same type as a Generic descriptor's ClassType, so
			' reselection after a later rebuild can find it.
			selection.Add(GetType(eEntity.cEntity), sd)

			sdnew.Insert(0, sd, False)
		End If

		'Add the specialized classes to the dropdown.
		For Each sd In sdnew
			cobSelectedEntityTypes.Items.Add(sd)
		Next

		If descriptorType IsNot Nothing AndAlso lSelectionCount = selection.Count AndAlso selection.ContainsKey(descriptorType) Then
			'Select an item which matches descriptorType if possible.
			cobSelectedEntityTypes.SelectedItem = (selection(descriptorType))
		Else
			cobSelectedEntityTypes.SelectedIndex = 0
		End If

		cobSelectedEntityTypes_SelectionChangeCommitted(Me, New System.EventArgs)
	End Sub

	''' <summary>
	''' Allows external data sources to update the control.
	''' </summary>
	''' <param name="selectedEnts">The hardly selected entities.</param>
	Public Sub UpdateForEntitySelection(selectedEnts As eEntity())
		' Performs the same rebuild as UpdateForCadPanelSelection, but from the given array
		' instead of the CadPanel's current selection. The CadPanel selection itself is not
		' changed, and an empty array leaves the combo empty.
		If ignoreCadPanelSelectionChanged Then
			selectionChangedWhileIgnoring = True
			Exit Sub
		End If

		'Temporarily holds a selection descriptor when the type of the current selectionDescriptor is matched to another in the collection.
		Dim descriptorType As Type = Nothing
		Dim lSelectionCount As Integer = selection.Count 'The number of classes with selected entities.
		If selectedItem IsNot Nothing Then
			selectedItem.SelectedEntities.Clear()
			descriptorType = selectedItem.ClassType
		End If

		Me.pnlClassSpecific.ClearControls

		selectedEditor = Nothing
		selectedItem = Nothing
		selection.Clear()
		cobSelectedEntityTypes.Items.Clear()

		Dim entityTypeCurrent As Type = Nothing
		For Each ent In selectedEnts
			'First check whether this is a generic type of entity.
			Dim entClass = ent.EntityClass
			entityTypeCurrent = entClass.GetType

			If Not selection.ContainsKey(entityTypeCurrent) Then
				selection.Add(entityTypeCurrent, New SelectionDescriptor(entClass))
			End If
			selection(entityTypeCurrent).SelectedEntities.Add(ent, False)
		Next

		If selection.Count = 0 Then Exit Sub

		'Add all types of the current selection to the redone list.
		'Common types first.
		Dim sdnew As New List(Of SelectionDescriptor)({})

		If selection.Count = 1 Then
			sdnew.Add(selection(entityTypeCurrent), False)
			' In this version the IeLinear test looks at the array's first element rather than the
			' CadPanel's selection.
			If GetType(IeLinear).IsAssignableFrom(selectedEnts(0).GetType) Then
				entityTypeCurrent = GetType(IeLinear)
				If Not selection.ContainsKey(entityTypeCurrent) Then
					selection.Add(entityTypeCurrent, New SelectionDescriptor(Me.CadPanel, SelectionDescriptor.DescriptorTypeEnum.IeLinear))
				End If
				selection(entityTypeCurrent).SelectedEntities.AddRange(selectedEnts)

				sdnew.Add(selection(entityTypeCurrent), False)
			End If
		Else
			For Each sdExisting As SelectionDescriptor In selection.Values
				sdnew.Add(sdExisting, False)
			Next

			sdnew.Sort()

			For Each ent In selectedEnts
				If GetType(IeAnnotation).IsAssignableFrom(ent.GetType) Then
					entityTypeCurrent = GetType(IeAnnotation)
					If Not selection.ContainsKey(entityTypeCurrent) Then
						selection.Add(entityTypeCurrent, New SelectionDescriptor(Me.CadPanel, SelectionDescriptor.DescriptorTypeEnum.IeAnnotation))
						sdnew.Add(selection(entityTypeCurrent), False)
					End If
					selection(entityTypeCurrent).SelectedEntities.Add(ent, False)
				End If
				If GetType(IeLinear).IsAssignableFrom(ent.GetType) Then
					entityTypeCurrent = GetType(IeLinear)
					If Not selection.ContainsKey(entityTypeCurrent) Then
						selection.Add(entityTypeCurrent, New SelectionDescriptor(Me.CadPanel, SelectionDescriptor.DescriptorTypeEnum.IeLinear))
						sdnew.Add(selection(entityTypeCurrent), False)
					End If
					selection(entityTypeCurrent).SelectedEntities.Add(ent, False)
				End If
			Next

			Dim sd As New SelectionDescriptor(Me.CadPanel, SelectionDescriptor.DescriptorTypeEnum.Generic)
			sd.SelectedEntities.AddRange(selectedEnts)
			selection.Add(GetType(eEntity.cEntity), sd)

			sdnew.Insert(0, sd, False)
		End If

		'Add the specialized classes to the dropdown.
		For Each sd In sdnew
			cobSelectedEntityTypes.Items.Add(sd)
		Next

		If descriptorType IsNot Nothing AndAlso lSelectionCount = selection.Count AndAlso selection.ContainsKey(descriptorType) Then
			'Select an item which matches descriptorType if possible.
			cobSelectedEntityTypes.SelectedItem = (selection(descriptorType))
		Else
			cobSelectedEntityTypes.SelectedIndex = 0
		End If

		cobSelectedEntityTypes_SelectionChangeCommitted(Me, New System.EventArgs)
	End Sub
End Class
