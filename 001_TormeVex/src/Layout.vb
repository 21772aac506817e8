Imports MainClassLibrary
Imports MainClassLibrary.IO1
Imports MainClassLibrary.Printing
Imports System.IO

''' <summary>
''' Represents a layout and its page settings.
''' </summary>
Public Class Layout
    Implements IComparable(Of Layout)
    Implements MainClassLibrary.Printing.IPrintableComponent
    Implements IReference

    Friend Sub New(ByVal owner As LayoutDictionary, ByVal name As String, Optional ByVal sync As Boolean = True)
        ' allow creation of a layout object with a CadPanel reference
        ' until the dictionary has been linked to the panel.
        Me.lOwner = owner
        ' CadPanel is Nothing until the dictionary is linked to a panel. In that case no print
        ' settings are synced and the index is -1.
        Me.lCadPanel = TryCast(owner.CadPanel, CadPanel)

        Me.lName = name
        Me.StringFormat = New StringFormat
        Me.StringFormat.Alignment = StringAlignment.Center
        Me.StringFormat.LineAlignment = StringAlignment.Center

        ' A width and height of zero mark the print area as not yet set.
        Me.lPrintArea = New BoxAligned(New Vector2d, 0, 0)
        lPrintArea.ClearChangeHandlers() ' remove 'ContentModifiedHandler' from the 'AddHandler Change' statement from 'Box' constructor
        AddHandler lPrintArea.Changed, AddressOf PrintArea_Changed

        If Me.CadPanel IsNot Nothing Then
            ' The layout takes the dictionary's current count as its index.
            Me.lIOIndex = owner.Count
        Else
            Me.lIOIndex = -1
        End If

        Me.lEntityList = New LayoutEntityList(Me)
        AddHandler lEntityList.Extents.Changed, AddressOf Entities_ExtentsChanged
        Me.lLayerOverrides = New LayerOverrideList(Me.lCadPanel)
        Me.lMaxViewScale = Me.lEntityList.AnnotationScale * 10
        Me.lMinViewScale = Me.lEntityList.AnnotationScale * 0.0001

        ' Synced last, because the printable size in drawing units needs the annotation scale.
        If Me.lCadPanel IsNot Nothing AndAlso sync Then
            Me.SyncPrintSettings(Me.CadPanel.PrintPageArgs.PrintDocument)
        End If
    End Sub
#Region " Properties, members and methods unique to Layouts "

    ''' <summary>
    ''' Represents a list of entities associated with this layout. Entities cannot be 
    ''' shared between layouts.
    ''' </summary>
    Public Class LayoutEntityList
        Inherits EntityList

        Friend Sub New(ByVal lo As Layout)
            MyBase.New(lo.CadPanel)
            Me.lLayout = lo
        End Sub
        Private lLayout As Layout
        ''' <summary>
        ''' Gets the owner of this list.
        ''' </summary>
        Public ReadOnly Property Layout() As Layout
            Get
                Return Me.lLayout
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the unit of scale between world units and printer units. The default is 1 unless
        ''' the cadpanel EntityList's or the specified layout's annotation scale is not 1.
        ''' </summary>
        <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
        Public Overrides Property AnnotationScale() As Double
            Get
                Return MyBase.AnnotationScale
            End Get
            Set(ByVal value As Double)
                ' Zero or a negative scale is rejected. Setting the current value again returns
                ' before any event, so an unchanged assignment causes no cascade.
                If value <= 0 Then
                    Throw New ArgumentOutOfRangeException("Annotation scale must be greater than zero.")
                ElseIf value = Me.AnnotationScale Then
                    'saves from triggering a cacade of changed events when the actual value does not change.
                    Exit Property
                End If

                Dim args As New AnnotationScaleChangedEventArgs(Me.AnnotationScale, value)
                Dim cp As CadPanel = Me.CadPanel
                Dim dicWasOpen As Boolean = cp.LayoutDictionary.IsOpen : If Not dicWasOpen Then cp.LayoutDictionary.Open()
                Dim loWasOpen As Boolean = Me.lLayout.lIsOpen : If Not loWasOpen Then Me.lLayout.Open()
                Dim wasOpen As Boolean = Me.IsOpen : If Not wasOpen Then Me.Open()

                MyBase.AnnotationScale = value

                ' Both limits follow the annotation scale. For example, a scale of 50 allows view
                ' scales from 0.005 up to 500.
                Me.lLayout.lMaxViewScale = Me.AnnotationScale * 10
                Me.lLayout.lMinViewScale = Me.AnnotationScale * 0.0001
                Me.lLayout.paginationUpdated = False
                ' Repagination here runs only once the spatial index exists. Otherwise pagination
                ' is only marked stale and redone on the next draw.
                If Me.lLayout.EntityList.spacialIndex.IsBuilt Then Me.lLayout.Paginate()
                Me.lLayout.OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "AnnotationScale"))

                ' Same conversion as in Paginate: inches to world units times the scale, divided
                ' by 100, because the paper size is in hundredths of an inch.
                Dim fs As Double = (Units.Convert(1, Units.GetUnits("in"), Me.CadPanel.LengthUnits) _
                    * Me.AnnotationScale) / 100
                Me.lLayout.lPrintablePaperSizeWCS.SetValues(Me.lLayout.lPrintablePaperSize.Width * fs, Me.lLayout.lPrintablePaperSize.Height * fs)
                Me.lLayout.OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "PrintSettings"))

                ' Objects that were closed on entry are closed again, in the reverse of the order
                ' in which they were opened.
                If Not wasOpen Then Me.Close()
                If Not loWasOpen Then Me.lLayout.Close()
                If Not dicWasOpen Then cp.LayoutDictionary.Close()
            End Set
        End Property

        Protected Overrides ReadOnly Property AddExtentsPadding() As Boolean
            Get
                Return True
            End Get
        End Property

        Private watcherQueue As New UniqueList(Of INotifyContainedEntities)

        Private watchForContainedEntities As New MainClassLibrary.Dictionary(Of INotifyContainedEntities, eEntity)

        ''' <summary>
        ''' Gets if the specified notify-container is flagged as a watcher.
        ''' </summary>
        Default Public ReadOnly Property IsWatcher(ByVal np As INotifyContainedEntities) As Boolean
            Get
                Return Me.watchForContainedEntities.ContainsKey(np)
            End Get
        End Property

        ''' <summary>
        ''' Flags a notify-container as a watcher.
        ''' </summary>
        Public Sub AddWatchForContainedEntities(ByVal np As INotifyContainedEntities,
                                                ByVal e As eEntity)
            Me.watchForContainedEntities.Add(np, e)
        End Sub

        ''' <summary>
        ''' Unflags a notify-container as a watcher.
        ''' </summary>
        Public Sub RemoveWatchForContainedEntities(ByVal np As INotifyContainedEntities)
            Me.watchForContainedEntities.Remove(np)
        End Sub

        ''' <summary>
        ''' The ListChanging handlers may cancel before anything is validated or added. In that case
        ''' nothing changes and False is returned.
        ''' </summary>
        Protected Overrides Function AddRangeInternal(ByVal lst As IEnumerable(Of eEntity)) As Boolean
            If Not Me.IsOpen Then
                Throw New Exception("EntityList is not Open; use 'Open' first.")
            End If

            Dim e = ListChangedEventArgs.GetNewAddItemArgs(lst)
            Me.OnListChanging(e)
            If e.Cancel Then Return False

            Me.ValidateEnts(e.ItemsAddedOrRemoved)
            SyncLock Me.lockingObject
                list.AddRange(e.ItemsAddedOrRemoved)
            End SyncLock

            For Each ent As eEntity In e.ItemsAddedOrRemoved
                Me.ManageHandlers(ent, True)

                'assign the z-order
                Me.currentDrawOrderIndex += 1
                ent.lDrawOrderIndex = Me.currentDrawOrderIndex
            Next

            ' Undo recording happens before ListChanged is raised, and is skipped when the panel
            ' suppresses undo.
            If Not Me.CadPanel.SuppressUndo Then Me.CadPanel.UndoStack.CurrentUndoSet.AddAdded(e.ItemsAddedOrRemoved)
            Me.OnListChanged(e)

            Return True
        End Function

        Protected Sub Entity_Closed(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
            Me.OnListChanged(ListChangedEventArgs.GetNewItemChangedArgs(sender, Me.IndexOf(sender), e))
        End Sub

        Protected Overrides Sub Entity_Opened(ByVal sender As Object, ByVal e As EventArgs)
            MyBase.Entity_Opened(sender, e)
            If Not Me.CadPanel.SuppressUndo Then
                Me.CadPanel.UndoStack.CurrentUndoSet.AddModified(CType(sender, eEntity))
            End If
        End Sub

        ''' <summary>
        ''' Gets the entities contained within the specified polygon or box.
        ''' </summary>
        ''' <param name="container">The container; must be a polygon or a box -- boxes are inferred 
        ''' as a polygon since a box is simply an aligned polygon.</param>
        ''' <param name="filter">The filter to apply to the query.</param>
        ''' <returns>Returns an array containing the entities that are entirely 
        ''' contained (i.e. inclusion means full containment).</returns>
        Public Function GetContainedEntities(ByVal container As IeMeshableShape,
                                             ByVal filter As EntityFilter) As eEntity()
            'get entities within the container's bounding box
            Dim list As New MainClassLibrary.List(Of eEntity)(Me.GetNearbyEntities(container.BoundingBox, False, Nothing))
            ' The container is excluded from its own results.
            list.Remove(container)

            Dim contained As IeMeshableShape() = Nothing
            Dim v1 = container.FencePoints
            Dim v2 As ReadOnlyList(Of Vector2d)

            Dim i As Integer = 0
            ' Items are removed in place; the index advances only when an item is kept.
            Do While i < list.Count
                Dim remove As Boolean = False
                ' Entities that fail the filter are always dropped. Shapes are tested by their
                ' fence points, and all other entities by the corners of their bounding box, with
                ' a tolerance of 1e-6.
                If filter(list(i)) Then
                    If GetType(IeMeshableShape).IsAssignableFrom(list(i).GetType) Then
                        'is this entity contained by the container
                        v2 = CType(list(i), IeMeshableShape).FencePoints
                        remove = Not Vector2d.Contains(v1, v2, True, 0.000001)
                    Else
                        remove = Not Vector2d.Contains(v1, CType(list(i).BoundingBox, BoxAligned).GetPoints(False), True, 0.000001)
                    End If
                Else
                    remove = True
                End If

                If remove Then
                    list.RemoveAt(i)
                Else
                    i += 1
                End If
            Loop

            Return list.ToArray
        End Function

        Protected Overrides Sub ManageHandlers(ByVal e As eEntity, ByVal add As Boolean)
            MyBase.ManageHandlers(e, add)
            If add Then
                AddHandler e.Closed, AddressOf Entity_Closed
            Else
                RemoveHandler e.Closed, AddressOf Entity_Closed
            End If
        End Sub

        Protected Overrides Sub NotifySpacialIndexUpdated()
            MyBase.NotifySpacialIndexUpdated()

            ' Watchers are notified only after the spatial index has been rebuilt, so any query
            ' they make sees the new entity positions. The queue is drained from the front until
            ' it is empty.
            Do While Me.watcherQueue.Count > 0
                Me.watcherQueue(0).NotifyContainedEntitiesChanged()
                Me.watcherQueue.RemoveAt(0)
            Loop

            ' A regen happens only for the list currently shown, and only when it is closed and
            ' the view is not being panned.
            If Not Me.IsOpen AndAlso Object.ReferenceEquals(Me.CadPanel.CurrentEntityList, Me) AndAlso
                    Not Me.CadPanel.IsPanning Then
                Me.CadPanel.Regen()
            End If
        End Sub

        ''' <summary>
        ''' A watcher is queued when its own entity's bounding box contains the bounding box of an
        ''' inserted, reset or modified entity. Queued watchers are processed in
        ''' NotifySpacialIndexUpdated.
        ''' </summary>
        Protected Overrides Sub OnListChanged(ByVal e As ListChangedEventArgs)
            Select Case e.ListChangedType
                Case MainClassLibrary.ListChangedType.AddItems, MainClassLibrary.ListChangedType.Reset
                    For Each ent As eEntity In e.ItemsAddedOrRemoved
                        For Each item As KeyValuePair(Of INotifyContainedEntities, eEntity) In Me.watchForContainedEntities
                            If Object.ReferenceEquals(item.Key, e) Then Continue For
                            If Box.Contains(item.Value.BoundingBox, ent.BoundingBox, True) Then
                                Me.watcherQueue.Add(item.Key)
                            End If
                        Next
                    Next
                Case MainClassLibrary.ListChangedType.ItemChanged
                    Dim ent = CType(e.ChangedItem, eEntity)
                    Dim bb = ent.BoundingBox

                    For Each item As KeyValuePair(Of INotifyContainedEntities, eEntity) In Me.watchForContainedEntities
                        If Object.ReferenceEquals(item.Key, e) Then Continue For
                        If Box.Contains(item.Value.BoundingBox, bb, True) Then
                            Me.watcherQueue.Add(item.Key)
                        End If
                    Next
            End Select

            MyBase.OnListChanged(e)
        End Sub

        Protected Overrides Function RemoveRangeInternal(ByVal lst As IEnumerable(Of eEntity)) As Integer
            If Not Me.IsOpen Then
                Throw New Exception("EntityList is not Open; use 'Open' first.")
            End If

            Dim e = ListChangedEventArgs.GetNewRemoveItemArgs(lst)
            Me.OnListChanging(e)
            If e.Cancel Then Return 0

            ' isBeingRemoved stays set only while entities are deselected and their handlers
            ' detached. It is cleared again before the undo record and the ListChanged event.
            For Each ent As eEntity In e.ItemsAddedOrRemoved
                ent.isBeingRemoved = True
            Next
            Me.CadPanel.DeselectEntities(e.ItemsAddedOrRemoved, True)

            SyncLock Me.lockingObject
                list.RemoveRange(e.ItemsAddedOrRemoved)
            End SyncLock

            For Each ent As eEntity In e.ItemsAddedOrRemoved
                Me.ManageHandlers(ent, False)
            Next

            ' A removed entity that was itself watching for contained entities is dropped from
            ' both the watch table and the pending queue, so it is never notified after removal.
            If Me.watchForContainedEntities.Count > 0 Then
                Dim notifyType As Type = GetType(INotifyContainedEntities)

                For Each ent As eEntity In e.ItemsAddedOrRemoved
                    If notifyType.IsAssignableFrom(ent.GetType) AndAlso Me.watchForContainedEntities.ContainsKey(ent) Then
                        If Me.watcherQueue.Contains(ent) Then Me.watcherQueue.Remove(ent)
                        Me.watchForContainedEntities.Remove(ent)
                    End If
                Next
            End If

            For Each ent As eEntity In e.ItemsAddedOrRemoved
                ent.isBeingRemoved = False
            Next

            If Not Me.CadPanel.SuppressUndo Then Me.CadPanel.UndoStack.CurrentUndoSet.AddRemoved(e.ItemsAddedOrRemoved)
            Me.OnListChanged(e)

            Return e.ItemsAddedOrRemoved.Count
        End Function

    End Class
    ''' <summary>
    ''' Represents methods invoked when the Layout.Changed event is called.
    ''' </summary>
    ''' <param name="sender">The <see cref="Layout">Layout</see> causing this event.</param>
    ''' <param name="e">The <see cref="ObjectChangedEventArgs" />.</param>
    Public Event Changed As ObjectChangedEventHandler Implements IReference.Changed
    ''' <summary>
    ''' Raises the 'Changed' event.
    ''' </summary>
    ''' <param name="e">Event information containing the object causing this event and the property that was
    ''' modified.</param>
    Protected Sub OnChanged(ByVal e As MainClassLibrary.ObjectChangedEventArgs)
        RaiseEvent Changed(Me, e)
    End Sub

    ''' <summary>
    ''' Represents methods invoked when the Layout.Closed event is called.
    ''' </summary>
    ''' <param name="sender">The <see cref="Layout">Layout</see> causing this event.</param>
    ''' <param name="e">The <see cref="ObjectChangedEventArgs" />.</param>
    Public Event Closed As ObjectChangedEventHandler
    ''' <summary>
    ''' Raises the 'Closed' event.
    ''' </summary>
    ''' <param name="e">Event information containing the 'Layout' causing this event.</param>
    Protected Sub OnClosed(ByVal e As ObjectChangedEventArgs)
        RaiseEvent Closed(Me, e)
    End Sub

    ''' <summary>
    ''' Represents methods invoked when the Layout.NameValidated event is called.
    ''' </summary>
    ''' <param name="sender">The <see cref="Layout" /> that is causing this event.</param>
    ''' <param name="e">The <see cref="ValidatingEventArgs" />.</param>
    Public Event NameValidated As ValidatingEventHandler Implements IReference.NameValidated
    ''' <summary>
    ''' Raises the 'NameValidated' event.
    ''' </summary>
    ''' <param name="e">Event information containing:
    ''' 'OldValue'      - the object to validate.
    ''' 'NewValue'      - the reference to compare.
    ''' </param>
    Protected Sub OnNameValidated(ByVal e As ValidatingEventArgs)
        RaiseEvent NameValidated(Me, e)
    End Sub

    ''' <summary>
    ''' Represents methods invoked when the Layout.NameValidating event is called.
    ''' </summary>
    ''' <param name="sender">The <see cref="Layout" /> that is causing this event.</param>
    ''' <param name="e">The <see cref="ValidatingEventArgs" />.</param>
    ''' <remarks>
    ''' Setting 'Canceled' to True will stop validation and property assignment.
    ''' </remarks>
    Public Event NameValidating As ValidatingEventHandler Implements IReference.NameValidating
    ''' <summary>
    ''' Raises the 'NameValidating' event.
    ''' </summary>
    ''' <param name="e">Event information containing:
    ''' 'OldValue'      - the object to validate.
    ''' 'NewValue'      - the reference to compare.
    ''' </param>
    Protected Sub OnNameValidating(ByVal e As ValidatingEventArgs)
        RaiseEvent NameValidating(Me, e)
    End Sub

    ''' <summary>
    ''' Represents methods invoked when the Layout.Opened event is called.
    ''' </summary>
    ''' <param name="sender">The <see cref="Layout">Layout</see>.</param>
    ''' <param name="e">The <see cref="EventArgs" />.</param>
    Public Event Opened As EventHandler Implements IReference.Opened
    ''' <summary>
    ''' Raises the 'Opened' event.
    ''' </summary>
    ''' <param name="e">Event information containing the 'Layout' causing this event.</param>
    Protected Sub OnOpened(ByVal e As EventArgs)
        RaiseEvent Opened(Me, e)
    End Sub

    ''' <summary>
    ''' Gets or sets the unit of scale between world units and printer units.
    ''' </summary>
    <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True, False, False)>
    Public Property AnnotationScale() As Double
        Get
            Return Me.lEntityList.AnnotationScale
        End Get
        Set(ByVal value As Double)
            Me.lEntityList.AnnotationScale = value
        End Set
    End Property

    Private lCadPanel As CadPanel
    ''' <summary>
    ''' Gets the owner of this item.
    ''' </summary>
    Public ReadOnly Property CadPanel() As CadPanel
        Get
            Return Me.lCadPanel
        End Get
    End Property

    Private lEntityList As LayoutEntityList
    ''' <summary>
    ''' Returns a list containing the layout entities. For some enities the list is restricted
    ''' to the layout in which it was created.
    ''' </summary>
    Public ReadOnly Property EntityList() As LayoutEntityList
        Get
            Return Me.lEntityList
        End Get
    End Property

    Private lIOIndex As Integer
    ''' <summary>
    ''' Gets or Sets the Layout Index associated with this layout; the 0'th index is reserved for the 
    ''' model ('ModelIndex'). Because the model does not have a dedicated layout item it is assigned a 
    ''' negative layout index of -1 (0'th index in the LayoutDictionary).
    ''' </summary>
    ''' <remarks>
    ''' The layout index is permanently associated with the layout so that any cad entities
    ''' in the system maintain their associated layout. Because this number has to be kept true
    ''' to the LayoutDictionary the setting of this property is restricted to the 'LayoutDictionary' 
    ''' object.
    ''' </remarks>
    Friend Property IOIndex() As Integer Implements IReference.IOIndex
        Get
            Return Me.lIOIndex
        End Get
        Set(ByVal value As Integer)
            Me.lIOIndex = value
        End Set
    End Property

    Private lIsOpen As Boolean

    ''' <summary>
    ''' Gets if the item is open.
    ''' </summary>
    Public ReadOnly Property IsOpen() As Boolean Implements IReference.IsOpen
        Get
            Return Me.lIsOpen
        End Get
    End Property

    ''' <summary>
    ''' Gets if the property values are valid.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean Implements IReference.IsValid
        Get
            ' Always True; a layout has no invalid state.
            Return True
        End Get
    End Property

    Private lLayerOverrides As LayerOverrideList
    ''' <summary>
    ''' Gets a list containing references to layers that specifically applies to this layout. Typically
    ''' items in this list are used to override other layer properties in all views.
    ''' </summary>
    Public ReadOnly Property LayerOverrides() As LayerOverrideList
        Get
            Return Me.lLayerOverrides
        End Get
    End Property

    Private lMaxViewScale As Double
    ''' <summary>
    ''' Gets the maximum 'ScreenScale' relative to the page, that is the highest
    ''' scale setting consistent with the current page settings relative to the printing surface. 
    ''' </summary>
    Public ReadOnly Property MaxViewScale() As Double
        Get
            Return lMaxViewScale
        End Get
    End Property

    Private lMinViewScale As Double
    ''' <summary>
    ''' Gets the minimum 'ScreenScale' relative to the page, that is the lowest
    ''' scale setting consistent with the current page settings relative to the printing surface. 
    ''' </summary>
    Public ReadOnly Property MinViewScale() As Double
        Get
            Return lMinViewScale
        End Get
    End Property


    Private lName As String
    ''' <summary>
    ''' Gets or sets the display name of the layout.
    ''' </summary>
    Public Property Name() As String Implements IReference.Name
        Get
            Return Me.lName
        End Get
        Set(ByVal value As String)
            ' A name of Nothing throws here, because Trim is called on it.
            value = value.Trim

            Dim v As New ValidatingEventArgs(Me.lName, value)
            ' The new name is assigned before NameValidating is raised, so handlers already see
            ' it. A cancel restores the old value, and NameValidated is not raised.
            Me.lName = value
            Me.OnNameValidating(v)
            If v.Cancel Then
                Me.lName = CType(v.OldValue, String)
            Else
                Me.OnNameValidated(v)
            End If

            ' The entity list's name is synchronised whether or not the change was cancelled.
            Me.lEntityList.Name = Me.lName
        End Set
    End Property
    Private lOwner As IReferenceDictionary
    ''' <summary>
    ''' Gets the owner of this item. For layouts the owner is a 'LayoutDictionary'.
    ''' </summary>
    Public ReadOnly Property Owner() As IReferenceDictionary Implements IReference.Owner
        Get
            Return Me.lOwner
        End Get
    End Property

    Private lOwnerSave As Boolean

    ''' <summary>
    ''' Gets or sets the save-state of the owner. It can be overriden at the object level 
    ''' by the owning dictionary.
    ''' </summary>
    Public Property OwnerSave() As Boolean Implements IReference.OwnerSave
        Get
            Return Me.lOwnerSave
        End Get
        Set(ByVal value As Boolean)
            Me.lOwnerSave = value
        End Set
    End Property

    Private lShowSelectionBins As Boolean
    ''' <summary>
    ''' Gets or sets if the associated graphics window is draw with selection bins displaying content.
    ''' </summary>
    Public Property ShowSelectionBins() As Boolean
        Get
            Return Me.lShowSelectionBins
        End Get
        Set(ByVal value As Boolean)
            Me.lShowSelectionBins = value
            Me.lCadPanel.Regen()
        End Set
    End Property

    Private lViewLimit As New BoxAligned
    ''' <summary>
    ''' Gets the last 'ViewLimit' for the layout. See 'CadPanel.ViewLimit'.
    ''' </summary>
    Public ReadOnly Property ViewLimit() As BoxAligned
        Get
            Return Me.lViewLimit
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns a copy of this object.
    ''' </summary>
    Friend Function Clone() As IReference Implements IReference.Clone
        ' The copy has the same owner and name, then takes every setting from this layout through
        ' MatchTo, so it pushes no settings of its own into the document.
        Dim result As New Layout(CType(Me.lOwner, LayoutDictionary), Me.lName, False)
        result.MatchTo(Me)
        Return result
    End Function
    ''' <summary>
    ''' Closes the item.
    ''' </summary>
    Public Sub Close() Implements IReference.Close
        If Not Me.lIsOpen Then Exit Sub
        Me.lIsOpen = False

        Dim e As New ObjectChangedEventArgs(Me)
        Me.OnClosed(e)
    End Sub
    ''' <summary>
    ''' Attempts to compare two instances of 'Layout'. This will succeed if the
    ''' the 'Name' property is valid. The 'Name' property is compared using
    ''' '<see>String.CompareTo</see>'.
    ''' </summary>
    ''' <param name="other">The other <see>Layout</see> to compare.</param>
    Public Function CompareTo(ByVal other As Layout) As Integer Implements IComparable(Of Layout).CompareTo
        ' Compares by Name using String.CompareTo, which is culture-sensitive. A null other
        ' throws.
        Return Me.Name.CompareTo(other.Name)
    End Function
    ''' <summary>
    ''' Synchronizes the properties of this object with the specified like object and
    ''' closes this object. Sets object to the 'modified' state.
    ''' </summary>
    ''' <param name="source">The object to use as the source.</param>
    Friend Sub MatchTo(ByVal source As IReference) Implements IReference.MatchTo
        ' The source must be a Layout; any other type fails this cast.
        Dim m = CType(source, Layout)

        'we sync current regen settings
        Dim wasOpen As Boolean = Me.lIsOpen : If Not wasOpen Then Me.Open()
        Me.pagesForScreen = m.pagesForScreen.Clone
        Box.Assign(m.lPrintArea, Me.lPrintArea)
        Me.stringFormat = CType(m.stringFormat.Clone, StringFormat)
        Me.pageCountError = m.pageCountError

        Me.lShowSelectionBins = m.lShowSelectionBins

        Me.lShowPrintArea = m.lShowPrintArea
        Me.lUseAlternateColors = m.lUseAlternateColors
        Me.lUseCadPanelExtents = m.lUseCadPanelExtents
        LayerOverrideList.Match(m.LayerOverrides, Me.LayerOverrides)
        Me.lFirstPageNumber = m.lFirstPageNumber
        Me.lPrinterName = m.lPrinterName
        Me.lPaperName = m.lPaperName
        Me.lLandscape = m.lLandscape
        Me.lTitleMargin = m.lTitleMargin

        ' Margins are copied field by field into this layout's own Margins object, so the two
        ' layouts never share one instance.
        Dim ml = m.lMargins, tl = Me.lMargins
        tl.Top = ml.Top : tl.Bottom = ml.Bottom : tl.Left = ml.Left : tl.Right = ml.Right
        Me.lPrintablePaperSize.Width = m.lPrintablePaperSize.Width
        Me.lPrintablePaperSize.Height = m.lPrintablePaperSize.Height
        Vector2d.Assign(m.lPrintablePaperSizeWCS, Me.lPrintablePaperSizeWCS)
        MainClassLibrary.Printing.HeaderFooter.Match(m.headerFooter, Me.headerFooter)
        ' The annotation scale is assigned through its setter, which also recomputes the view
        ' scale limits and the world-space paper size.
        If Not Me.AnnotationScale = m.AnnotationScale Then
            Dim loWasOpen As Boolean = Me.lEntityList.IsOpen : If Not loWasOpen Then Me.lEntityList.Open()
            Dim args As New AnnotationScaleChangedEventArgs(Me.AnnotationScale, m.AnnotationScale)

            Me.AnnotationScale = m.AnnotationScale

            If Not loWasOpen Then Me.lEntityList.Close()
        End If

        If Not wasOpen Then Me.Close()
        ' Changed is raised even when no value differed.
        Me.OnChanged(New ObjectChangedEventArgs(Me))
    End Sub

    ''' <summary>
    ''' Opens the item.
    ''' </summary>
    Public Sub Open() Implements IReference.Open
        If Me.lIsOpen Then Exit Sub
        Me.lIsOpen = True
        Me.OnOpened(New EventArgs)
    End Sub

    Public Overrides Function ToString() As String
        Return Me.lName
    End Function

    Public Sub ReadClassSpecific(ByVal sr As Rdr,
                              ByVal fileVersion As Version,
                              ByVal ioContext As IOContextEnum,
                              ByVal cp As CadPanel,
                              ByRef header As String,
                              ByRef errLog As String) Implements IReference.ReadClassSpecific

        Select Case fileVersion
            Case Is < New Version(1, 0, 1, 0)
                Select Case fileVersion.Revision
                    Case Is < 20
                        ReadClassSpecific_1_0_0_19(sr, fileVersion, ioContext, cp, header, errLog)
                    Case Else
                        ReadClassSpecific_1_0_0_20(sr, fileVersion, ioContext, cp, header, errLog)
                End Select
            Case Else
                ReadClassSpecific_1_0_0_20(sr, fileVersion, ioContext, cp, header, errLog)
        End Select

    End Sub

    ''' <summary>
    ''' The reading order must match WriteClassSpecific: the settings block, then layer overrides,
    ''' header/footer and entities.
    ''' </summary>
    Public Sub ReadClassSpecific_1_0_0_20(ByVal sr As Rdr,
                              ByVal fileVersion As Version,
                              ByVal ioContext As IOContextEnum,
                              ByVal cp As CadPanel,
                              ByRef header As String,
                              ByRef errLog As String)

        header = "<<" & 140.ToString
        sr.ReadUntilTag(header)
        header = sr.ReadBlankLines
        Dim tail As String = ">>" & 140.ToString
        ' The settings block ends only at the exact closing tag. A line carrying extra spaces does
        ' not match and is passed on as a property setting.
        Do While Not header = tail
            If header Like "ViewLimit = *" Then
                Box.Assign(Box.Parse(header.Substring(header.IndexOf("=") + 1).Trim), Me.lViewLimit)
            ElseIf header Like "PrintArea = *" Then
                Box.Assign(Box.Parse(header.Substring(header.IndexOf("=") + 1).Trim), Me.lPrintArea)
            Else
                ' Every other line has the form "Name = value" and is assigned through reflection.
                ' The literal text "vbLf" is turned back into line feeds.
                MainClassLibrary.Reflection.SetPropertyValue(Me, header.Replace("vbLf", vbLf))
            End If
            header = sr.ReadBlankLines
        Loop

        Me.lLayerOverrides.Read(sr, fileVersion, ioContext, Me.CadPanel, header, errLog)
        MainClassLibrary.Printing.HeaderFooter.Read(Me.headerFooter, sr)

        ' After reading, the host may supply current page settings. When it does, those settings
        ' and its title margin take precedence and are pushed into that document.
        Dim args As New Layout.PageSettingsRequestEventArgs
        Me.CadPanel.RaiseRequestForPageSettings(args)
        If args.PrintPageEventArgs IsNot Nothing Then
            Me.lTitleMargin = args.TitleMargin
            Me.SyncPrintSettings(args.PrintPageEventArgs.PrintDocument)
        End If

        Me.lEntityList.Read(fileVersion, sr, ioContext, header, errLog)
    End Sub

    Public Sub ReadClassSpecific_1_0_0_19(ByVal sr As Rdr,
                              ByVal fileVersion As Version,
                              ByVal ioContext As IOContextEnum,
                              ByVal cp As CadPanel,
                              ByRef header As String,
                              ByRef errLog As String)

        header = "<<Begin Layout Settings"
        sr.ReadUntilTag(header)
        header = sr.ReadBlankLines
        Do While Not header = ">>End Layout Settings"
            If header Like "ViewLimit = *" Then
                Box.Assign(Box.Parse(header.Substring(header.IndexOf("=") + 1).Trim), Me.lViewLimit)
            ElseIf header Like "PrintArea = *" Then
                Box.Assign(Box.Parse(header.Substring(header.IndexOf("=") + 1).Trim), Me.lPrintArea)
            Else
                MainClassLibrary.Reflection.SetPropertyValue(Me, header.Replace("vbLf", vbLf))
            End If
            header = sr.ReadBlankLines
        Loop
        If fileVersion >= New Version(1, 0, 0, 19) Then
            Me.lLayerOverrides.Read(sr, fileVersion, ioContext, Me.CadPanel, header, errLog)
        End If
        If fileVersion >= New Version(1, 0, 0, 11) Then
            MainClassLibrary.Printing.HeaderFooter.Read(Me.headerFooter, sr)
        End If

        Dim args As New Layout.PageSettingsRequestEventArgs
        Me.CadPanel.RaiseRequestForPageSettings(args)
        If args.PrintPageEventArgs IsNot Nothing Then
            Me.lTitleMargin = args.TitleMargin
            Me.SyncPrintSettings(args.PrintPageEventArgs.PrintDocument)
        End If

        Me.lEntityList.Read(fileVersion, sr, ioContext, header, errLog)
    End Sub

    Public Sub WriteClassSpecific(ByVal sw As TextWriter,
                              ByVal ioContext As IOContextEnum) Implements IReference.WriteClassSpecific

        ' The outer tag carries the layout name and is repeated in the closing tag. The settings
        ' block uses the same numbered tag that ReadClassSpecific_1_0_0_20 searches for.
        sw.WriteLine("<<:" & 130.ToString & ":" & Me.lName)
        sw.WriteLine("<<" & 140.ToString)
        sw.WriteLine("ViewLimit = " & Me.lViewLimit.ToString("0.000"))
        ' In extents mode no PrintArea line is written, so on reading the print area keeps
        ' whatever value it already had.
        If Not Me.lUseCadPanelExtents Then
            sw.WriteLine("PrintArea = " & Me.lPrintArea.ToString("0.000"))
        End If

        sw.WriteLine("PrinterName = " & Me.lPrinterName)
        sw.WriteLine("PaperName = " & Me.lPaperName)
        sw.WriteLine("Landscape = " & Me.lLandscape.ToString)

        sw.WriteLine("Margins.Left = " & Me.lMargins.Left.ToString)
        sw.WriteLine("Margins.Right = " & Me.lMargins.Right.ToString)
        sw.WriteLine("Margins.Top = " & Me.lMargins.Top.ToString)
        sw.WriteLine("Margins.Bottom = " & Me.lMargins.Bottom.ToString)

        sw.WriteLine(">>" & 140.ToString)

        Me.lLayerOverrides.Write(sw, ioContext)
        MainClassLibrary.Printing.HeaderFooter.Write(Me.headerFooter, sw)

        Dim d = CType(Me.lOwner, LayoutDictionary)
        Me.lEntityList.Write(sw, ioContext, d.writeFilter)

        sw.WriteLine(">>:" & 130.ToString & ":" & Me.lName)
    End Sub

#Region " IPrintableComponent implementation "

    Private headerFooter As New MainClassLibrary.Printing.HeaderFooter

    Private lFirstPageNumber As Integer

    ''' <summary>
    ''' When using the 'Document.LimitationEnums.PageNumber' check box, gets or sets the first page 
    ''' number to print.
    ''' </summary>
    Public Property FirstPageNumber() As Integer
        Get
            Return Me.lFirstPageNumber
        End Get
        Set(ByVal value As Integer)
            Me.lFirstPageNumber = value
            Me.OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "FirstPageNumber"))
        End Set
    End Property

    'LandScape
    Private lLandscape As Boolean
    ''' <summary>
    ''' Landscape, PaperName, PrinterName, FirstPageNumber and UseAlternateColors raise Changed even
    ''' when the value is unchanged. ShowPrintArea checks for equality first.
    ''' </summary>
    Public Property Landscape() As Boolean
        Get
            Return Me.lLandscape
        End Get
        Set(ByVal value As Boolean)
            Me.lLandscape = value
            Me.OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "Landscape"))
        End Set
    End Property

    'Margins
    Private lMargins As New System.Drawing.Printing.Margins
    Public ReadOnly Property Margins() As System.Drawing.Printing.Margins
        Get
            Return Me.lMargins
        End Get
    End Property

    Private pagesForScreen As New MainClassLibrary.List(Of PageArgs)
    Private paginationUpdated As Boolean

    Private pageCountError As Boolean
    Private pageCountErrorMsg As String

    'PaperName
    Private lPaperName As String
    ''' <summary>
    ''' Gets or sets the name of the paper type for this page.
    ''' </summary>
    Public Property PaperName() As String
        Get
            Return Me.lPaperName
        End Get
        Set(ByVal value As String)
            Me.lPaperName = value
            Me.OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "PaperName"))
        End Set
    End Property

    Private lPrintablePaperSize As Size
    <UnitsProvider("CadPanel", 2)>
    Public ReadOnly Property PrintablePaperSize() As Size
        Get
            Return Me.lPrintablePaperSize
        End Get
    End Property
    Private lPrintablePaperSizeWCS As New Vector2d
    Public ReadOnly Property PrintablePaperSizeWCS() As Vector2d
        Get
            Return Me.lPrintablePaperSizeWCS
        End Get
    End Property

    Private lPrintArea As BoxAligned
    Public ReadOnly Property PrintArea() As BoxAligned
        Get
            Return Me.lPrintArea
        End Get
    End Property

    Private lPrinterName As String
    Public Property PrinterName() As String
        Get
            Return Me.lPrinterName
        End Get
        Set(ByVal value As String)
            Me.lPrinterName = value
            Me.OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "PrinterName"))
        End Set
    End Property

    Private stringFormat As StringFormat

    Private lShowPrintArea As Boolean
    Public Property ShowPrintArea() As Boolean
        Get
            Return Me.lShowPrintArea
        End Get
        Set(ByVal value As Boolean)
            If value = Me.lShowPrintArea Then Exit Property
            Me.lShowPrintArea = value
            Me.OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "ShowPrintArea"))
        End Set
    End Property

    Private lTitleMargin As Integer
    Public ReadOnly Property TitleMargin() As Integer
        Get
            Return Me.lTitleMargin
        End Get
    End Property

    Private lUseAlternateColors As Boolean
    Public Property UseAlternateColors() As Boolean
        Get
            Return Me.lUseAlternateColors
        End Get
        Set(ByVal value As Boolean)
            Me.lUseAlternateColors = value
            OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "UseAlternateColors"))
        End Set
    End Property

    Private lUseCadPanelExtents As Boolean = True
    ''' <summary>
    ''' Gets or sets if the current extents of the layout are used; otherwise a value of 
    ''' False indicates that the printarea of this layout is used for calculating the pagination
    ''' of the content.
    ''' </summary>
    Public Property UseCadPanelExtents() As Boolean
        Get
            Return Me.lUseCadPanelExtents
        End Get
        Set(ByVal value As Boolean)
            If Me.lUseCadPanelExtents = value Then Exit Property
            Me.lUseCadPanelExtents = value

            If Me.lUseCadPanelExtents Then
                ' Change events are suppressed while the print area follows the extents. Otherwise
                ' PrintArea_Changed would see a non-empty area and switch extents mode back off.
                Me.lPrintArea.SuppressChangeEvent = True
                Me.lPrintArea.SetValues(Me.lCadPanel.CurrentEntityList.Extents)
                Me.lPrintArea.SuppressChangeEvent = False
                Me.paginationUpdated = False
            End If

            OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "UseCadPanelExtents"))
        End Set
    End Property

    ''' <summary>
    ''' The title margin is added on top of the stored top margin. This is the inverse of
    ''' SetPrintSettings, which subtracts it.
    ''' </summary>
    Public Sub AssignPrintSettingsTo(ByVal doc As PrintDocument)
        'sync printsettings if not the same.
        PrintDocument.TrySetPrinterName(doc, Me.lPrinterName)
        PrintDocument.TrySetPaperName(doc, Me.lPaperName)
        doc.DefaultPageSettings.Landscape = Me.lLandscape
        doc.FirstPageNumber = Me.lFirstPageNumber

        'the title margin is added to the top margin.
        Dim dm = doc.DefaultPageSettings.Margins
        dm.Top = Me.lMargins.Top + Me.lTitleMargin
        dm.Bottom = Me.lMargins.Bottom
        dm.Left = Me.lMargins.Left
        dm.Right = Me.lMargins.Right

        MainClassLibrary.Printing.HeaderFooter.Match(headerFooter, doc.HeaderFooter)
        doc.PrintPageEventArgs.UpdatePageAndMarginBounds()
    End Sub

    ''' <exclude/>
    Friend Sub DrawPageExtents(ByVal g As Graphics)
        Paginate()

        g.DrawImage(My.Resources.Icon_PrintArea, Me.CadPanel.ToPCS(Me.lPrintArea.GetTopLeft))

        Dim rect As RectangleF
        Dim viewBack As BoxAligned
        Dim style As FontStyle = FontStyle.Regular
        Dim fontname As String = "Arial Black"

        ' When pagination failed, only the warning and the print area outline are drawn, without
        ' page boxes.
        If Me.pageCountError Then
            g.DrawString("TOO MANY PAGES TO PRINT (" & Me.pagesForScreen.Count.ToString("#,##0") & ")",
                                    Me.CadPanel.Font, Me.CadPanel.CursorCP.TrackingPen.Brush, Me.CadPanel.ToPCS(Me.lPrintArea.GetTopLeft))
        ElseIf Me.pagesForScreen.Count > 0 Then
            ' The font is sized at a quarter of the first page's screen height, with a minimum of
            ' 3 points. Every page has the same size, so the first page stands for all. For
            ' example, a page 200 pixels high gets a 50-point number.
            Dim z As Double = 3 'estimate such that GetFont returns at least 3 points even it is only displayed as 2 points or less on screen.
            Dim ptSize As Integer 'The size of the font in PS points.
            Dim monospace_font As Drawing.Font

            rect = Me.CadPanel.ToPCS(Me.pagesForScreen(0).ViewLimit)
            ptSize = Math.Max(z, rect.Height * 0.25)

            monospace_font = FontManager.GetFont(fontname, ptSize, style, GraphicsUnit.Point)

            For Each pg In Me.pagesForScreen
                viewBack = pg.ViewLimit

                rect = Me.CadPanel.ToPCS(viewBack)
                g.DrawString(pg.PageNumber.ToString, monospace_font, CadPanel.CursorCP.GuidelinePen.Brush,
                             rect.X + rect.Width / 2, rect.Y + rect.Height / 2, Me.stringFormat)
                g.DrawRectangle(Me.CadPanel.CursorCP.TrackingPen, rect.X, rect.Y, rect.Width, rect.Height)
            Next
        End If

        rect = Me.CadPanel.ToPCS(Me.lPrintArea)
        g.DrawRectangle(Me.CadPanel.CursorCP.TrackingPen, rect.X, rect.Y, rect.Width, rect.Height)
    End Sub

    Private Sub Entities_ExtentsChanged(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)
        If Me.lUseCadPanelExtents Then
            ' Same suppression as in UseCadPanelExtents, so that following the extents never turns
            ' off extents mode.
            Me.lPrintArea.SuppressChangeEvent = True
            Me.lPrintArea.SetValues(Me.lCadPanel.CurrentEntityList.Extents)
            Me.lPrintArea.SuppressChangeEvent = False
            Me.paginationUpdated = False
        End If
    End Sub

    ''' <summary>
    ''' Moves the top edge of the margin bounds down by the title margin and shortens the height by
    ''' the same amount.
    ''' </summary>
    Private Function GetDedicatedPageArea(ByVal e As PrintPageEventArgs, ByVal titleMargin As Integer) As Rectangle
        GetDedicatedPageArea.X = e.MarginBounds.X
        GetDedicatedPageArea.Y = e.MarginBounds.Y + titleMargin
        GetDedicatedPageArea.Width = e.MarginBounds.Width
        GetDedicatedPageArea.Height = e.MarginBounds.Height - titleMargin
    End Function

    Friend Sub Paginate()
        Dim page_number As Integer = 1

        ' The screen page list is cached. It is rebuilt only after a print area, annotation scale
        ' or print setting change clears paginationUpdated.
        If Me.paginationUpdated Then Exit Sub
        Me.pagesForScreen.Clear()
        Me.Paginate(Me.pagesForScreen)
        Me.paginationUpdated = True
    End Sub

    Private Sub Paginate(ByVal pageList As MainClassLibrary.List(Of PageArgs))
        ' This factor turns hundredths of an inch of paper into world units. For example, with
        ' millimetre length units and an annotation scale of 50, fs = 25.4 * 50 / 100 = 12.7. A
        ' printable width of 800 (8 in) then covers 10160 mm of the drawing.
        Dim fs As Double = (Units.Convert(1, Units.GetUnits("in"), Me.CadPanel.LengthUnits) * Me.AnnotationScale) / 100
        Dim pw_WCS As Double = Me.lPrintablePaperSize.Width * fs
        If Me.lUseCadPanelExtents Then Entities_ExtentsChanged(Me, Nothing)
        Dim ph_WCS As Double = Me.lPrintablePaperSize.Height * fs

        ' A zero paper size or a zero print area would divide by zero below. Either case sets the
        ' error flag and leaves the page list untouched.
        If pw_WCS = 0 OrElse ph_WCS = 0 Then
            Me.pageCountError = True
            Me.pageCountErrorMsg = "CadPanel paper size is null."
            Exit Sub
        ElseIf Me.lPrintArea.Width = 0 OrElse Me.lPrintArea.Height = 0 Then
            Me.pageCountError = True
            Me.pageCountErrorMsg = "CadPanel print area is null."
            Exit Sub
        End If

        'get the number of pages that can fit on the 'print area'.
        'logic to assign an additional page if the difference is greater than some arbitrary number 
        'less than .5 reduces the possibility of truncating the actual thing we wish to
        'print; for example, the difference could be .4444, which is small enough to say that only
        'two 'instances' of the printable paper size will encompass the print area, but by allowing
        'the extra page we ensure that that the content is not lost by printing only two pages for its
        'display.
        'To account for every drop of content in the 'print area' the print area is rounded to the
        'next printable area size.
        Dim w_rat As Single = Me.lPrintArea.Width / pw_WCS
        Dim h_rat As Single = Me.lPrintArea.Height / ph_WCS
        ' VB rounds to the nearest integer (ties to even) when it stores a Double in an Integer,
        ' so w_cnt can come out one below or one above the true ratio. The next two lines add a
        ' page only when the ratio exceeds the rounded count by more than 0.01. For example, a
        ' print area 25 wide on pages 10 wide gives a ratio of 2.5, which rounds to 2; the 0.5
        ' left over adds a third page. A ratio of 2.6 rounds to 3 and adds nothing. A ratio of
        ' 2.005 stays at 2, and the small excess is absorbed when the pages are stretched below.
        Dim w_cnt As Integer = Me.lPrintArea.Width / pw_WCS
        Dim h_cnt As Integer = Me.lPrintArea.Height / ph_WCS
        If w_rat - w_cnt > 0.01 Then w_cnt += 1
        If h_rat - h_cnt > 0.01 Then h_cnt += 1

        'get the total number of pages needed; each page representing 
        'the print area of the CadPanel.
        Dim totalPages As ULong = w_cnt * h_cnt

        'assure that we can print in less computer time considering the number of pages to generate.
        If totalPages > 1000 Then
            Me.pageCountError = True
            Me.pageCountErrorMsg = "CadPanel has too many argses to print (" _
                & totalPages.ToString("#,##0") & ");" & " check print area, annotation scale and paper size."
            Exit Sub
        Else
            Me.pageCountError = False
            Me.pageCountErrorMsg = ""
        End If

        'to fill the print area with the pages, the page is being rounded up; 
        'this way no content is left out.
        pw_WCS = Me.lPrintArea.Width / w_cnt
        ph_WCS = Me.lPrintArea.Height / h_cnt

        ' World Y grows upward. The first page box therefore starts one page height below the
        ' top-left corner, and each row moves down by ph_WCS.
        Dim UL As Vector2d = Me.lPrintArea.GetTopLeft
        UL(1) -= ph_WCS
        Dim page As New BoxAligned(UL, pw_WCS, ph_WCS)
        Dim layoutSize As New RectangleF(Me.lMargins.Left, Me.lMargins.Top, CSng(pw_WCS / fs), CSng(ph_WCS / fs))
        Dim printPage As BoxAligned, h As Integer, w As Integer

        For h = 1 To h_cnt
            page.X = Me.lPrintArea.X
            For w = 1 To w_cnt
                printPage = page.Clone
                ' Content is tested against the page shrunk by 0.5% of its shorter side (less than
                ' the 1% padding of the extents, so content on the extents is kept). A page
                ' whose only content lies within that border strip is skipped. Page numbers stay
                ' consecutive because each one is taken from the count of pages already kept.
                Box.Inflate(printPage, -Math.Min(printPage.Width, printPage.Height) * 0.005)

                If TormeVex.CadPanel.GetSelectionPreview(Me.EntityList, printPage, True) Then _
                    pageList.Add(New PageArgs(pageList.Count + 1, Me,
                                             Me.lEntityList.spacialIndex.GetNearbyEntities(page, True, Nothing, Nothing),
                                             page.Clone, layoutSize, lCadPanel.PrintUsingAlternateColors, lCadPanel.PrintBackColor),
                                             False)
                page.X += pw_WCS
            Next
            page.Y -= ph_WCS
        Next

    End Sub

    ''' <summary>
    ''' Paginates the content to conform to a topdown, leftright order (Languages such as
    ''' English which progress from the left to the right). Callbacks are allowed for the
    ''' PaginationArgs which are solely used to provide
    ''' feedback during the pagination process.
    ''' </summary>
    Public Sub Paginate(ByVal e As PrintPageEventArgs,
                        ByVal args As PaginationArgs)

        Dim pages As New MainClassLibrary.List(Of PageArgs)

        ' The document's current settings are pulled into this layout before paginating, so the
        ' pages match the paper that will be used.
        SetPrintSettings(e.PrintDocument, Me.lTitleMargin)
        Me.Paginate(pages)

        ' A pagination error cancels the print and passes the error message on.
        If Me.pageCountError Then
            e.ErrorMessage = Me.pageCountErrorMsg
            e.Cancel = True
            Exit Sub
        End If

        Dim i As Integer = 1
        Dim totalPages As Integer = pages.Count

        For Each pg In pages
            ' A new page is started for every layout page except the first, and even the first
            ' gets one unless the pending page cursor is still at its origin.
            If i > 1 OrElse Not e.PendingPage.CursorAtOrigin Then e.AddPage()

            'document content
            e.PendingPage.AddContent(args.ContextProvider, args.ContextArgs, Me, pg)

            'title
            If args.TitleArgs IsNot Nothing Then
                e.PendingPage.AddText(args.TitleArgs.Text, args.TitleArgs.Font, args.TitleArgs.Brush, 0, Nothing)

                Dim monospace_font = args.TitleArgs.Font

                ' The "(i of n)" suffix uses 70% of the title font size, in the same family and
                ' unit as the title font.
                Dim newFont As Font = FontManager.GetFont(monospace_font.FontFamily, CSng(monospace_font.Size * 0.7),
                     FontStyle.Regular, monospace_font.Unit)
                e.PendingPage.AddText(" (" & i.ToString & " of " & totalPages.ToString & ")",
                                newFont, args.TitleArgs.Brush, 0, Nothing)
            End If

            If args.AddContentCallback IsNot Nothing Then
                args.AddContentCallback.Invoke(e, args)
            End If

            i += 1
        Next

        ' After the last page, the cursor is left at the bottom-left margin corner.
        e.PendingPage.CursorX = e.MarginBounds.Left
        e.PendingPage.CursorY = e.MarginBounds.Bottom
    End Sub

    ''' <summary>
    ''' Any direct change to the print area marks the screen pagination as stale. A print area with
    ''' a positive diagonal switches extents mode off; a degenerate one switches it on.
    ''' </summary>
    Private Sub PrintArea_Changed(ByVal sender As Object, ByVal e As MainClassLibrary.ObjectChangedEventArgs)
        Me.paginationUpdated = False
        If Me.lPrintArea.Diagonal > 0 Then
            Me.lUseCadPanelExtents = False
        Else
            Me.lUseCadPanelExtents = True
        End If
        OnChanged(e)
    End Sub

    ''' <summary>
    ''' Prints content based on the specification of this Layout.
    ''' </summary>
    Public Sub PrintPage(ByVal e As PrintPageEventArgs, ByVal customArgs As Object) Implements IPrintableComponent.PrintPage

        Dim pa = CType(customArgs, PageArgs)
        Dim args = pa.DrawArgs
        Dim g As Graphics = e.Graphics
        args.Graphics = g
        args.Layout = pa.Layout
        Dim layoutArea = pa.LayoutArea
        layoutArea.Location = CType(GetDedicatedPageArea(e, Me.lTitleMargin).Location, PointF)

        args.GraphicsContext = GraphicsContextEnum.Bitmap

        Dim bitmapBounds As RectangleF, drect As RectangleF

        Try
            Dim w = g.DpiX 'dpi for printing.
            ' Converts bitmap pixels at the printer resolution into hundredths of an inch, the
            ' units of MarginBounds. For example, at 600 dpi one pixel is 0.1667, so a
            ' 6000-pixel-wide bitmap is placed 1000 units (10 in) wide.
            Dim scaleX As Double = 100 / w
            Dim ptPerUnitScaleX As Double = w / Me.AnnotationScale
            ptPerUnitScaleX = Units.Convert(ptPerUnitScaleX, Me.CadPanel.LengthUnits, Units.GetUnits("in"))

            Dim vr = pa.ViewLimit
            Dim viewarea = vr.Width * ptPerUnitScaleX * vr.Height * ptPerUnitScaleX
            ' Views larger than 100,000,000 pixels are rendered as a grid of tiles, each at most
            ' 10000 pixels on a side. For example, a view of 25000 by 12000 pixels gives 3 columns
            ' and 2 rows.
            Dim maxArea As Double = 100000000 '10000*10000
            If viewarea > maxArea Then
                'split the page into tiles
                maxArea = Math.Sqrt(maxArea)
                Dim cols As Integer = Math.Ceiling(vr.Width * ptPerUnitScaleX / maxArea)
                Dim rows As Integer = Math.Ceiling(vr.Height * ptPerUnitScaleX / maxArea)
                Dim maxh As Double = vr.Height / rows
                ' The first tile is the top-left cell of the view. Tiles then advance right along
                ' a row and downward row by row, while the destination rectangle advances right
                ' and down on the page.
                Dim r As New BoxAligned(vr.X, vr.Top - maxh, vr.Width / cols, maxh)
                Dim i, j As Integer

                drect = layoutArea
                drect.Width /= cols
                drect.Height /= rows

                For i = 1 To rows
                    For j = 1 To cols
                        Using bmp As Bitmap = CadPanelArea.GetBitmap(pa.Layout, pa.Entities, r, w, System.Drawing.Imaging.PixelFormat.Format32bppArgb, args)
                            bitmapBounds = bmp.GetBounds(GraphicsUnit.Pixel)
                            Dim dest As New RectangleF(drect.X, drect.Y, bitmapBounds.Width * scaleX, bitmapBounds.Height * scaleX)
                            g.DrawImage(bmp, dest, bitmapBounds, GraphicsUnit.Pixel)
                        End Using

                        drect.X += drect.Width
                        r.X += r.Width
                    Next

                    drect.X = layoutArea.X
                    r.X = vr.X
                    drect.Y += drect.Height
                    r.Y -= r.Height
                Next

            Else
                Using bmp As Bitmap = CadPanelArea.GetBitmap(pa.Layout, pa.Entities, pa.ViewLimit, w, System.Drawing.Imaging.PixelFormat.Format32bppArgb, args)
                    bitmapBounds = bmp.GetBounds(GraphicsUnit.Pixel)
                    drect = New RectangleF(layoutArea.X, layoutArea.Y, bitmapBounds.Width * scaleX, bitmapBounds.Height * scaleX)
                    g.DrawImage(bmp, drect, bitmapBounds, GraphicsUnit.Pixel)
                End Using
            End If

        Catch ex As Exception
            MessageBox.Show(Me.CadPanel, "Sorry, the graphics could not be printed: " & ex.Message, _
                            "Bitmap Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        'draw the vector graphics over the bitmap.
        args.GraphicsContext = GraphicsContextEnum.Vector
        CadPanelArea.DrawCadPanel(pa.Entities, layoutArea, pa.Layout, pa.ViewLimit, False, args)
        args.GraphicsContext = GraphicsContextEnum.Bitmap Or GraphicsContextEnum.Vector
    End Sub

    Public Sub SetPrintSettings(ByVal doc As PrintDocument, ByVal titleMargin As Integer)
        Dim isChanged As Boolean
        Dim docSettings = doc.PrinterSettings
        Dim docDefaults = doc.DefaultPageSettings
        Dim pmds = docDefaults.Margins
        Dim pms As System.Drawing.Printing.Margins

        isChanged = False

        'sync printsettings if not the same.
        If Me.lFirstPageNumber <> doc.FirstPageNumber Then
            Me.lFirstPageNumber = doc.FirstPageNumber
            isChanged = True
        End If
        If Not Me.lPrinterName = docSettings.PrinterName Then
            Me.lPrinterName = docSettings.PrinterName
            isChanged = True
        End If

        If Not Me.lPaperName = docDefaults.PaperSize.PaperName Then
            Me.lPaperName = docDefaults.PaperSize.PaperName
            isChanged = True
        End If

        If Not Me.lLandscape = docDefaults.Landscape Then
            Me.lLandscape = docDefaults.Landscape
            isChanged = True
        End If

        If Not Me.lTitleMargin = titleMargin Then
            Me.lTitleMargin = titleMargin
            isChanged = True
        End If

        pms = Me.lMargins

        ' The document's top margin includes the title margin, but the stored margin excludes it.
        ' AssignPrintSettingsTo adds it back. For example, a document top of 150 with a title
        ' margin of 50 stores 100, and assigning it back yields 150 again.
        If Not pms.Top = pmds.Top - Me.lTitleMargin Then
            pms.Top = pmds.Top - Me.lTitleMargin : isChanged = True
        End If
        If Not pms.Bottom = pmds.Bottom Then
            pms.Bottom = pmds.Bottom : isChanged = True
        End If
        If Not pms.Left = pmds.Left Then
            pms.Left = pmds.Left : isChanged = True
        End If
        If Not pms.Right = pmds.Right Then
            pms.Right = pmds.Right : isChanged = True
        End If

        ' The paper size is given in portrait orientation, so landscape swaps width and height
        ' before the margins are taken off. For example, Letter is 850 by 1100; with 100 on every
        ' side, landscape gives 900 wide by 650 high.
        If Me.lLandscape Then
            Me.lPrintablePaperSize.Width = docDefaults.PaperSize.Height - Me.lMargins.Left - Me.lMargins.Right
            Me.lPrintablePaperSize.Height = docDefaults.PaperSize.Width - Me.lMargins.Top - Me.lMargins.Bottom
        Else
            Me.lPrintablePaperSize.Width = docDefaults.PaperSize.Width - Me.lMargins.Left - Me.lMargins.Right
            Me.lPrintablePaperSize.Height = docDefaults.PaperSize.Height - Me.lMargins.Top - Me.lMargins.Bottom
        End If

        Dim fs As Double = (Units.Convert(1, Units.GetUnits("in"), Me.CadPanel.LengthUnits) * Me.AnnotationScale) / 100
        Me.lPrintablePaperSizeWCS.SetValues(Me.lPrintablePaperSize.Width * fs, Me.lPrintablePaperSize.Height * fs)

        If doc.HeaderFooter <> Me.headerFooter Then
            isChanged = True
            MainClassLibrary.Printing.HeaderFooter.Match(doc.HeaderFooter, Me.headerFooter)
        End If

        ' Changed is raised only when some setting actually differed. It also clears the cached
        ' screen pagination. The owner and the layout are opened for the event and then returned
        ' to their previous state.
        If isChanged Then
            Me.paginationUpdated = False 'repaginate the screen if it is a cadpanel.

            Dim wasOpen As Boolean = Me.IsOpen
            Dim dicWasOpen As Boolean = Me.lOwner.IsOpen
            If Not dicWasOpen Then Me.lOwner.Open()
            If Not wasOpen Then Me.Open()
            Me.OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "PrintSettings"))
            If Not wasOpen Then Me.Close()
            If Not dicWasOpen Then Me.lOwner.Close()
        End If
    End Sub

    Private Sub SyncPrintSettings(ByVal doc As PrintDocument)
        ' The layout's stored settings are pushed into the document first. The printable size is
        ' then derived from the document's resulting paper size, so a paper name the printer does
        ' not accept leaves the document's own paper in effect. Without an installed printer the
        ' page settings cannot be read, and the layout keeps its own settings.
        If Not doc.PrinterSettings.IsValid Then Return
        Me.AssignPrintSettingsTo(doc)

        Dim docSettings = doc.PrinterSettings
        Dim docDefaults = doc.DefaultPageSettings

        If Me.lLandscape Then
            Me.lPrintablePaperSize.Width = docDefaults.PaperSize.Height - Me.lMargins.Left - Me.lMargins.Right
            Me.lPrintablePaperSize.Height = docDefaults.PaperSize.Width - Me.lMargins.Top - Me.lMargins.Bottom
        Else
            Me.lPrintablePaperSize.Width = docDefaults.PaperSize.Width - Me.lMargins.Left - Me.lMargins.Right
            Me.lPrintablePaperSize.Height = docDefaults.PaperSize.Height - Me.lMargins.Top - Me.lMargins.Bottom
        End If

        Dim pt = Units.Convert(1, Units.GetUnits("in"), Me.CadPanel.LengthUnits) _
            * Me.AnnotationScale / 100
        Me.lPrintablePaperSizeWCS.SetValues(Me.lPrintablePaperSize.Width * pt, Me.lPrintablePaperSize.Height * pt)
        Me.OnChanged(New MainClassLibrary.ObjectChangedEventArgs(Me, "PrintSettings"))
    End Sub

#End Region

    Public Class PageSettingsRequestEventArgs
        Inherits EventArgs

        Private lPrintPageEventArgs As PrintPageEventArgs
        Public Property PrintPageEventArgs() As PrintPageEventArgs
            Get
                Return Me.lPrintPageEventArgs
            End Get
            Set(ByVal value As PrintPageEventArgs)
                Me.lPrintPageEventArgs = value
            End Set
        End Property

        Private lTitleMargin As Integer
        Public Property TitleMargin() As Integer
            Get
                Return Me.lTitleMargin
            End Get
            Set(ByVal value As Integer)
                Me.lTitleMargin = value
            End Set
        End Property

    End Class
    Public Delegate Sub PageSettingsRequestEventHandler(ByVal sender As Object, ByVal e As PageSettingsRequestEventArgs)

    ''' <summary>
    ''' Holds one page: its number, its world-space box, the entities found there, its paper
    ''' rectangle, and the DrawArgs used to print it.
    ''' </summary>
    Private Class PageArgs
        Private lDrawArgs As DrawArgs
        Private lEntities As IEnumerable(Of eEntity)
        Private lLayout As Layout
        Private lLayoutArea As RectangleF
        Private lPageNumber As Integer
        Private lViewLimit As BoxAligned

        Public Sub New(ByVal pageNumber As Integer,
                       ByVal layout As Layout,
                       ByVal entities As IEnumerable(Of eEntity),
                       ByVal viewLimit As BoxAligned,
                       ByVal layoutArea As RectangleF,
                       ByVal useAlternateColors As Boolean,
                       ByVal backColor As Color)

            Me.lLayout = layout
            Me.lEntities = entities
            Me.lViewLimit = viewLimit 'our viewlimit for this page
            Me.lLayoutArea = layoutArea
            Me.lPageNumber = pageNumber
            ' Each page gets its own DrawArgs in print, unselected context, limited to the page
            ' box.
            Me.lDrawArgs = New DrawArgs(layout.EntityList, Nothing, Nothing, Nothing, _
                                        DrawContextEnum.Unselected Or DrawContextEnum.Print, _
                                        useAlternateColors, backColor)
            Me.lDrawArgs.ViewLimit = viewLimit
        End Sub

        Public ReadOnly Property DrawArgs() As DrawArgs
            Get
                Return Me.lDrawArgs
            End Get
        End Property

        Public ReadOnly Property Entities() As IEnumerable(Of eEntity)
            Get
                Return Me.lEntities
            End Get
        End Property

        Public ReadOnly Property Layout() As Layout
            Get
                Return Me.lLayout
            End Get
        End Property

        Public ReadOnly Property LayoutArea() As RectangleF
            Get
                Return Me.lLayoutArea
            End Get
        End Property

        Public ReadOnly Property PageNumber() As Integer
            Get
                Return Me.lPageNumber
            End Get
        End Property

        Public ReadOnly Property ViewLimit() As BoxAligned
            Get
                Return Me.lViewLimit
            End Get
        End Property
    End Class

    Public Delegate Sub AddContentCallbackHandler(ByVal e As PrintPageEventArgs, ByVal args As PaginationArgs)
    Public Class PaginationArgs
        Inherits MainClassLibrary.Printing.PaginationArgs

        Public Sub New(ByVal contextProvider As IPrintContextProvider,
                       ByVal contextArgs As Object,
                       ByVal titleArgs As PrintTitleArgs)

            MyBase.New(contextProvider, contextArgs)

            Me.lTitleArgs = titleArgs
        End Sub

        Public Sub New(ByVal contextProvider As IPrintContextProvider,
                       ByVal contextArgs As Object,
                       ByVal titleArgs As PrintTitleArgs,
                       ByVal addContentCallback As AddContentCallbackHandler)

            MyBase.New(contextProvider, contextArgs)

            Me.lTitleArgs = titleArgs
            Me.lAddContentCallback = addContentCallback
        End Sub

        Private lAddContentCallback As AddContentCallbackHandler
        ''' <summary>
        ''' Gets the callback invoked after the content of each page has been added.
        ''' </summary>
        Public ReadOnly Property AddContentCallback() As AddContentCallbackHandler
            Get
                Return Me.lAddContentCallback
            End Get
        End Property

        Private lTitleArgs As PrintTitleArgs
        Public ReadOnly Property TitleArgs() As PrintTitleArgs
            Get
                Return Me.lTitleArgs
            End Get
        End Property

    End Class
End Class
