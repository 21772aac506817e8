' Stores a named, reusable group of drawing entities and serves every placed block reference that
' points to it. The reference passes itself in, and the definition maps the caller's coordinates
' into its own local space through the reference's Transform before drawing, selecting, snapping
' or boundary queries. Its entities and their spatial index are held in entityList. Edits need an
' Open/Close bracket: Name throws while closed, and Close recomputes validity and flushes the
' spatial index queue that the Indexes query relies on. Each nested block reference's definition
' is checked recursively, both to reject circular nesting and to walk selections into inner
' blocks.
Imports MainClassLibrary

Public Class BlockDefinition
    Implements IComparable, IComparable(Of BlockDefinition), IEnumerable(Of eEntity), IReference

    ''' <summary>
    ''' Cached at construction from the panel's layer dictionary; entities on this layer are exempt
    ''' from hidden-state filtering because they take their appearance from the referencing block.
    ''' </summary>
    Private byBlockLayer As Layer

    Public Event Closed As ObjectChangedEventHandler
    Public Event Changed As ObjectChangedEventHandler Implements IRaisesObjectChangedEvent.Changed

    Private lCadPanel As CadPanel
    ''' <summary>
    ''' Owns the entities and their spatial index; Friend so MatchTo and ReplaceEntities can reach
    ''' another instance's list directly.
    ''' </summary>
    Friend entityList As EntityList

    Public Event NameValidating As ValidatingEventHandler Implements IReference.NameValidating
    Public Event NameValidated As ValidatingEventHandler Implements IReference.NameValidated
    Public Event NameNotValidated(sender As Object, e As ValidatingEventArgs)

    Public Event Opened As EventHandler Implements IReference.Opened

    Private lIOIndex As Integer
    Private lIsOpen As Boolean
    Private lIsValid As Boolean
    Private lName As String = ""
    ''' <summary>
    ''' The dictionary that created this definition; its IgnoreValidation flag short-circuits both
    ''' IsValid and CheckIfValid.
    ''' </summary>
    Private lOwner As IReferenceDictionary
    <NumericValidationAttributes(UseRangeEnum.Minimum, 0.0, 1.0, True, False, False)>
    Public Property AnnotationScale() As Double
        Get
            ' The value is stored on entityList, so it travels with MatchTo and is seeded from the
            ' panel's current entity list by the constructor.
            Return entityList.AnnotationScale
        End Get
        Set(value As Double)
            entityList.AnnotationScale = value
        End Set
    End Property
    Public ReadOnly Property CadPanel() As CadPanel
        Get
            Return lCadPanel
        End Get
    End Property

    ''' <summary>
    ''' The number of entities in the entity list.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return entityList.Count
        End Get
    End Property

    Public Function GetExtentsWCS(ByVal br As eBlockReference) As BoundingBox
        ' Takes the local extents as an aligned box, maps its corner points through the
        ' reference's transform, and re-bounds them, so a rotated reference yields the
        ' axis-aligned box that encloses its rotated corners in world coordinates.
        Dim bExt As New BoundingBox(TransformProvider.FromLocal(br.Transform, CType(entityList.Extents, BoxAligned).GetPoints(True)))
        Return bExt
    End Function

    Public Property IOIndex() As Integer Implements IReference.IOIndex
        Get
            Return lIOIndex
        End Get
        Set(value As Integer)
            lIOIndex = value
        End Set
    End Property

    Public ReadOnly Property IsOpen() As Boolean Implements IReference.IsOpen
        Get
            Return lIsOpen
        End Get
    End Property

    Public ReadOnly Property IsValid() As Boolean Implements IReference.IsValid
        Get
            ' While the owner ignores validation every definition reports valid; otherwise the
            ' flag computed at the last Close is used, and it stays False until the first Close.
            If lOwner.IgnoreValidation = False Then
                If lIsValid = False Then
                    Return False
                End If
            End If
            Return True
        End Get
    End Property

    Public Property Name() As String Implements IReference.Name
        Get

            Return lName

        End Get
        Set(value As String)

            ' Renames are only allowed inside an Open/Close bracket.
            If lIsOpen = False Then
                Throw New Exception("Block definition not open for changes.")
            End If

            ' Leading and trailing spaces are dropped before validation, so " Door " is validated
            ' and stored as "Door".
            value = value.Trim

            Dim ve As New ValidatingEventArgs(lName, value)

            ' The new name is assigned before NameValidating is raised, so handlers inspecting
            ' this object already see it; a cancel restores the OldValue captured in the event
            ' args.
            lName = value
            OnNameValidating(ve)

            If ve.Cancel = True Then
                lName = CStr(ve.OldValue)
                OnNameNotValidated(ve)
            Else
                ' The entity list's name is only updated on acceptance, keeping it in step with
                ' lName.
                entityList.Name = value
                OnNameValidated(ve)
                OnChanged(New ObjectChangedEventArgs(Me, "Name"))
            End If

        End Set
    End Property

    Public ReadOnly Property Owner() As IReferenceDictionary Implements IReference.Owner
        Get
            Return lOwner
        End Get
    End Property

    ''' <summary>
    ''' Copies the given entities into this block as clones, so the caller keeps its originals.
    ''' Returns False with errMsg set on the first block reference whose definition would nest this
    ''' block inside itself; clones added before that point stay in the list.
    ''' </summary>
    Public Function AddEntities(ByVal entities As IEnumerable(Of eEntity), Optional ByVal basePoint As Vector2d = Nothing, Optional ByRef errMsg As String = "") As Boolean
        If basePoint Is Nothing Then
            For Each e As eEntity In entities
                ' A reference is rejected when its definition is this block or reaches it through
                ' nesting, tested by asking that definition whether it leads to this block's name.
                If GetType(eBlockReference).IsAssignableFrom(e.GetType) Then
                    Dim br As eBlockReference = e
                    If br.BlockDefinition.CheckForCircularReference(lName) = True Then
                        errMsg = "circular reference"
                        Return False
                    End If
                End If
                e = e.Clone
                Me.entityList.Add(e)

            Next
        Else
            ' With a base point, each clone is shifted by its negation so the base point becomes
            ' the block's local origin; for base point (10,5), an entity at (12,5) ends up at
            ' (2,0).
            Dim offset As Vector2d = -basePoint
            For Each e As eEntity In entities
                If GetType(eBlockReference).IsAssignableFrom(e.GetType) Then
                    Dim br As eBlockReference = e
                    If br.BlockDefinition.CheckForCircularReference(lName) = True Then
                        errMsg = "circular reference"
                        Return False
                    End If
                End If
                e = e.Clone
                Me.entityList.Add(e)
                ' The clone is opened around the translate call and closed again afterwards.
                e.Open()
                e.EntityClass.Translate(e, offset)
                e.Close()
            Next
        End If
        Return True
    End Function

    Public Function CanAddEntity(ByVal e As eEntity) As Boolean
        ' Entity classes may refuse membership in blocks outright, before any nesting check.
        If e.EntityClass.AllowAddToBlock = False Then Return False
        If GetType(eBlockReference).IsAssignableFrom(e.GetType) Then
            Dim br As eBlockReference = e
            If br.BlockDefinition.CheckForCircularReference(lName) = True Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the given name is this definition's own or is reached through any nested
    ''' reference, searching depth-first. Example: A holds a reference to B;
    ''' A.CheckForCircularReference("B") finds that reference and B matches its own name, so B may
    ''' not receive a reference to A.
    ''' </summary>
    Public Function CheckForCircularReference(ByVal name As String) As Boolean
        If name = lName Then Return True
        For Each e As eEntity In Me.entityList
            If GetType(eBlockReference).IsAssignableFrom(e.GetType) Then
                Dim blRef As eBlockReference = e
                If blRef.BlockDefinition.CheckForCircularReference(name) = True Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Same test, but walks the supplied entities instead of this definition's own list, letting a
    ''' prospective entity set be checked before it is stored; the own-name comparison still
    ''' applies.
    ''' </summary>
    Public Function CheckForCircularReference(ByVal name As String, entityList As IEnumerable(Of eEntity)) As Boolean
        If name = lName Then Return True
        For Each e As eEntity In entityList
            If GetType(eBlockReference).IsAssignableFrom(e.GetType) Then
                Dim blRef As eBlockReference = e
                If blRef.BlockDefinition.CheckForCircularReference(name) = True Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Under active validation an empty definition is invalid; Close stores this result for
    ''' IsValid.
    ''' </summary>
    Private Function CheckIfValid() As Boolean
        If lOwner.IgnoreValidation = False Then
            If entityList.Count <= 0 Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a new definition in the same owner with the same name and copies entities and
    ''' annotation scale through MatchTo.
    ''' </summary>
    Public Function Clone() As IReference Implements [IReference].Clone
        Dim c As New BlockDefinition(lOwner, lName)
        c.MatchTo(Me)
        Return c
    End Function
    Public Sub Close() Implements IReference.Close

        ' Repeated closes are ignored, so Closed fires once per Open/Close bracket.
        If lIsOpen = False Then Exit Sub

        lIsOpen = False
        ' Validity is recomputed here rather than on every edit, so IsValid reflects the state as
        ' of the last Close.
        lIsValid = CheckIfValid()

        'close all entities in the block definition
        Me.entityList.Close()

        ' Pending spatial index updates are processed now so later queries and Indexes, which
        ' refuses to run on a stale index, see the final geometry.
        If Me.entityList.spacialIndex.IsUpdated = False Then
            Me.entityList.spacialIndex.ProcessQueue()
        End If

        OnClosed(New ObjectChangedEventArgs(Me))

    End Sub

    Public Function CompareTo(ByVal other As BlockDefinition) As Integer Implements IComparable(Of BlockDefinition).CompareTo
        ' Orders definitions by name, using String.CompareTo.
        Return lName.CompareTo(other.Name)
    End Function

    Public Function CompareTo1(obj As Object) As Integer Implements [IComparable].CompareTo
        ' Non-definition objects compare as equal (0) instead of throwing.
        If GetType(BlockDefinition).IsAssignableFrom(obj.GetType) Then
            Return lName.CompareTo(DirectCast(obj, BlockDefinition).Name)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Draws the contents for one placement. Called per block reference, and recursively through
    ''' nested references, with args carrying the outer transform and overrides.
    ''' </summary>
    Friend Sub Draw(ByVal br As eBlockReference, ByVal args As DrawArgs)

        Dim rmc As CadPanel.RegenMonitorClass = br.CadPanel.RegenMonitor
        ' The regen monitor lets a long redraw be abandoned; it is checked before starting and
        ' after every entity.
        If rmc.IsMonitoring = True AndAlso rmc.CheckIfCanceled = True Then Exit Sub

        ' Composes the outer paper-space transform with this reference's transform so entities can
        ' be drawn from their local coordinates.
        Dim tp As BlockTransformProvider = New BlockTransformProvider(args.TransformPCS, br.Transform)

        Dim drawArgs As New DrawArgs(args)
        drawArgs.TransformPCS = tp
        drawArgs.TransformPCSPenWidth = args.TransformPCSPenWidth
        ' Only the outermost reference that overrides child layers sets the color override; nested
        ' draws receive a non-null value and keep it.
        If drawArgs.LayerColorOverride Is Nothing AndAlso br.OverrideChildLayers = True Then
            drawArgs.LayerColorOverride = br
        End If
        Dim byBlock As Layer = Me.CadPanel.LayerDictionary.ByBlockLayer
        ' A reference becomes the ByBlock provider unless a provider already exists and the
        ' reference itself sits on the ByBlock layer, in which case ByBlock entities keep
        ' resolving to the outer provider.
        If drawArgs.LayerByBlockProvider Is Nothing OrElse br.Layer IsNot byBlock Then
            drawArgs.LayerByBlockProvider = br
        End If

        Dim filter As New PrintEntityFilter(Me, args)

        Dim entities As IEnumerable(Of eEntity)
        ' Without a view window every entity is drawn; with one, the window is mapped into local
        ' space and only nearby visible entities are fetched from the spatial index.
        If args.ViewLimit Is Nothing OrElse args.ViewTarget Is Nothing Then
            entities = Me.entityList
        Else
            drawArgs.ViewLimit = TransformProvider.ToLocal(br.Transform, args.ViewLimit)
            drawArgs.ViewTarget = TransformProvider.ToLocal(br.Transform, args.ViewTarget)
            entities = Me.entityList.spacialIndex.GetNearbyEntities(drawArgs.ViewLimit, drawArgs.ViewTarget, True, rmc, AddressOf filter.FilterEntityVisible)
        End If

        For Each e As eEntity In entities
            ' ByBlock entities are drawn with the inherited provider and skip the hidden filter;
            ' other entities must pass the layout-aware visibility test and supply their own
            ' appearance.
            If e.Layer Is byBlock Then
                eEntity.Draw(e, drawArgs, drawArgs.LayerByBlockProvider, br.EntityUIState)
            ElseIf filter.FilterEntityVisible(e) = True Then
                eEntity.Draw(e, drawArgs, e, br.EntityUIState)
            End If
            If rmc.IsMonitoring = True AndAlso rmc.CheckIfCanceled = True Then Exit Sub
        Next

    End Sub
    ''' <summary>
    ''' Visibility test used by selection and snapping; unlike PrintEntityFilter it calls IsHidden
    ''' without a layout.
    ''' </summary>
    Public Function EntityVisible(ByVal e As eEntity) As Boolean
        If e.Layer IsNot byBlockLayer AndAlso e.IsHidden = True Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Walks down through nested block references under the selection: each hit reference is
    ''' appended to retBlockRefs, then its own definition is searched with the selection mapped into
    ''' this reference's local space, giving outer-to-inner order in the list.
    ''' </summary>
    Public Function ExtractNestedBlockEnt(ByVal br As eBlockReference, ByVal sc As SelectionContext, ByRef retBlockRefs As List(Of eBlockReference)) As Boolean

        Dim selectedEntities As UniqueList(Of eEntity) = New UniqueList(Of eEntity)

        If Me.Selects(br, sc, selectedEntities) = True Then
            Dim t As Type = GetType(eBlockReference)
            Dim newBr As eBlockReference
            For Each e As eEntity In selectedEntities
                If t.IsAssignableFrom(e.GetType) = True Then
                    newBr = e
                    retBlockRefs.Add(newBr, False)
                    If newBr.BlockDefinition.ExtractNestedBlockEnt(newBr, SelectionContext.GetTransformedToLocal(sc, br.Transform), retBlockRefs) Then
                        Return True
                    End If
                End If
            Next
        End If
        Return False

    End Function

    ''' <summary>
    ''' Collects boundary segments from selected entities whose entity class implements IcBoundary.
    ''' Segments are produced in local space and then transformed by the reference's transform, so
    ''' the returned list is in the caller's coordinates; an empty list means no selection or no
    ''' boundary-capable entities.
    ''' </summary>
    Public Function GetAllBoundaries(ByVal br As eBlockReference, ByVal sc As SelectionContext) As List(Of BoundarySegment)

        Dim selectedEntities As UniqueList(Of eEntity) = New UniqueList(Of eEntity)
        Dim retList As New List(Of BoundarySegment)

        If Me.Selects(br, sc, selectedEntities) = True Then
            Dim t As Type = GetType(IcBoundary)
            Dim bSegs As List(Of BoundarySegment)
            For Each e As eEntity In selectedEntities
                If t.IsAssignableFrom(e.EntityClass.GetType) = True Then
                    bSegs = CType(e.EntityClass, IcBoundary).GetAllBoundaries(e, SelectionContext.GetTransformedToLocal(sc, br.Transform))
                    For i As Integer = 0 To bSegs.Count - 1
                        bSegs(i).Transform(br.Transform, True)
                    Next
                    retList.AddRange(bSegs)
                End If
            Next
        End If

        Return retList

    End Function

    Public Function GetEnumerator() As IEnumerator(Of eEntity) Implements IEnumerable(Of eEntity).GetEnumerator
        Return Me.entityList.GetEnumerator
    End Function
    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.entityList.GetEnumerator
    End Function

    ''' <summary>
    ''' Finds the layer of the picked entity inside this block. ByBlock entities report the
    ''' reference's layer, and entity classes implementing IcNestedLayer may replace retLayer with a
    ''' deeper answer and end the search. Otherwise the result is True if anything was selected,
    ''' with retLayer left at the last selected entity's layer.
    ''' </summary>
    Public Function GetNestedEntLayer(br As eBlockReference, sc As SelectionContext, ByRef retLayer As Layer) As Boolean
        Dim selectedEntities As UniqueList(Of eEntity) = New UniqueList(Of eEntity)
        If Me.Selects(br, sc, selectedEntities) = True Then
            Dim icnLayhType As Type = GetType(IcNestedLayer)
            For Each ent As eEntity In selectedEntities
                retLayer = ent.Layer
                If ent.Layer Is byBlockLayer Then retLayer = br.Layer
                If icnLayhType.IsAssignableFrom(ent.EntityClass.GetType) Then
                    If CType(ent.EntityClass, IcNestedLayer).GetNestedEntLayer(ent, SelectionContext.GetTransformedToLocal(sc, br.Transform), retLayer) = True Then
                        Return True
                    End If
                End If
            Next
            Return selectedEntities.Count > 0
        End If
        Return False
    End Function

    ''' <summary>
    ''' Answers False while the definition is open or its spatial index still has queued updates, so
    ''' callers only get hits against settled geometry.
    ''' </summary>
    Public Function Indexes(br As eBlockReference, b As IBox) As Boolean

        If lIsOpen = True OrElse Me.entityList.spacialIndex.IsUpdated = False Then Return False

        ' The query box becomes a rotated box in local space; its axis-aligned bounds drive the
        ' coarse spatial lookup, and each entity class then tests against the exact rotated box.
        Dim b1 As BoxRotated = TransformProvider.ToLocal(br.Transform, b)
        Dim bExt As BoundingBox = New BoundingBox(b1.GetPoints(False))
        For Each e As eEntity In Me.entityList.spacialIndex.GetNearbyEntities(bExt, Nothing, False)
            If e.EntityClass.Indexes(e, b1) = True Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Source must be a BlockDefinition, since it is cast directly. Copies the annotation scale and
    ''' replaces all entities with clones of the source's.
    ''' </summary>
    Public Sub MatchTo(ByVal source As IReference) Implements [IReference].MatchTo


        Dim sBD As BlockDefinition = source

        'Set property values.
        Me.entityList.AnnotationScale = sBD.entityList.AnnotationScale

        'Capture the entities.
        Dim entList As New List(Of eEntity)
        ' Clones are taken into a separate list before clearing, so matching a definition to
        ' itself keeps its entities instead of emptying them.
        For Each e As eEntity In sBD
            entList.Add(e.Clone, False)
        Next

        Dim wasOpen As Boolean = lIsOpen
        ' The definition is opened only if needed and closed again afterwards, so its open state
        ' is unchanged and Close refreshes validity and the spatial index.
        If Not wasOpen Then Me.Open()

        'Clear and sublist.
        Me.entityList.Clear()
        For Each e As eEntity In entList
            Me.entityList.Add(e)
        Next

        If Not wasOpen Then Me.Close()
    End Sub

    ''' <summary>
    ''' Binds the definition to its dictionary's panel, starts its annotation scale from the panel's
    ''' current entity list, and caches the ByBlock layer used by the visibility filters.
    ''' </summary>
    Public Sub New(ByVal dict As BlockDictionary)

        lOwner = dict
        lCadPanel = dict.CadPanel
        entityList = New EntityList(dict.CadPanel)
        Me.entityList.AnnotationScale = lCadPanel.CurrentEntityList.AnnotationScale
        byBlockLayer = lCadPanel.LayerDictionary.ByBlockLayer

    End Sub
    ''' <summary>
    ''' The name is stored without trimming or validation events, unlike the Name setter, and needs
    ''' no Open.
    ''' </summary>
    Public Sub New(ByVal dict As BlockDictionary, ByVal name As String)
        Me.New(dict)
        lName = name
        entityList.Name = name
    End Sub

    Protected Sub OnClosed(ByVal e As ObjectChangedEventArgs)
        RaiseEvent Closed(Me, e)
    End Sub

    Protected Sub OnChanged(ByVal e As ObjectChangedEventArgs)
        RaiseEvent Changed(Me, e)
    End Sub

    Protected Sub OnNameNotValidated(e As ValidatingEventArgs)
        RaiseEvent NameNotValidated(Me, e)
    End Sub

    Protected Sub OnNameValidated(e As ValidatingEventArgs)
        RaiseEvent NameValidated(Me, e)
    End Sub

    Protected Sub OnNameValidating(e As ValidatingEventArgs)
        RaiseEvent NameValidating(Me, e)
    End Sub

    Protected Sub OnOpened(ByVal e As EventArgs)
        RaiseEvent Opened(Me, e)
    End Sub

    Public Sub Open() Implements IReference.Open
        If lIsOpen = True Then Exit Sub
        lIsOpen = True
        Me.entityList.Open()
        OnOpened(New EventArgs)
    End Sub

    Public Sub Remove(ByVal entities As IEnumerable(Of eEntity))
        For Each e As eEntity In entities
            ' Each entity's link to its list is reset before the range is removed from entityList.
            eEntity.SetEntityList(e, Nothing, 0&)
        Next
        Me.entityList.RemoveRange(entities)
    End Sub

    Public Sub RemoveAll()
        Me.entityList.Clear()
    End Sub

    ''' <summary>
    ''' Routes a generic selector to the matching geometric overload and stops at the first hit;
    ''' selector types other than the three listed fall through the Select Case.
    ''' </summary>
    Public Function Selects(br As eBlockReference, s As sSelector) As Boolean
        Select Case s.SelectorType
            Case SelectorTypeEnum.Box
                Dim ss As sWindowBox = s
                Return Selects(br, ss, ss.Crossing)
            Case SelectorTypeEnum.Line
                Dim sw As sCrossingLine = s
                Return Selects(br, sw.Point0, sw.Point1)
            Case SelectorTypeEnum.Point
                Dim ss As sPickPoint = s
                Return Selects(br, ss.PointWCS, ss.RadiusWCS)
        End Select
    End Function
    ''' <summary>
    ''' Same dispatch, but every hit is collected and the result is whether the collection is
    ''' non-empty afterwards; entities already in the list also count.
    ''' </summary>
    Public Function Selects(br As eBlockReference, s As sSelector, ByRef selectedSubEntities As UniqueList(Of eEntity)) As Boolean
        Select Case s.SelectorType
            Case SelectorTypeEnum.Box
                Dim ss As sWindowBox = s
                Selects(br, ss, ss.Crossing, selectedSubEntities)
            Case SelectorTypeEnum.Line
                Dim sw As sCrossingLine = s
                Selects(br, sw.Point0, sw.Point1, selectedSubEntities)
            Case SelectorTypeEnum.Point
                Dim ss As sPickPoint = s
                Selects(br, ss.PointWCS, ss.RadiusWCS, selectedSubEntities)
        End Select
        Return selectedSubEntities.Count > 0
    End Function

    ''' <summary>
    ''' Dispatch driven by a SelectionContext, used by the nested walks above; the point case reuses
    ''' Point0 as the pick point.
    ''' </summary>
    Public Function Selects(br As eBlockReference, sc As SelectionContext, ByRef selectedSubEntities As UniqueList(Of eEntity)) As Boolean
        Select Case sc.SelectorType
            Case SelectionContext.SelectorTypeEnum.Box
                Selects(br, sc.Box, sc.Crossing, selectedSubEntities)
            Case SelectionContext.SelectorTypeEnum.Line
                Selects(br, sc.Point0, sc.Point1, selectedSubEntities)
            Case SelectionContext.SelectorTypeEnum.Point
                Selects(br, sc.Point0, sc.PickPointRadius, selectedSubEntities)
        End Select
        Return selectedSubEntities.Count > 0
    End Function
    ''' <summary>
    ''' Crossing-line test: both endpoints are mapped into local space, nearby visible entities are
    ''' fetched, and each entity class decides the hit. Without a result list the loop stops at the
    ''' first hit.
    ''' </summary>
    Public Function Selects(ByVal br As eBlockReference, ByVal point0 As Vector2d, ByVal point1 As Vector2d, Optional ByRef selectedSubEntities As UniqueList(Of eEntity) = Nothing) As Boolean

        Dim sPoint0 As Vector2d = New Vector2d
        Dim sPoint1 As Vector2d = New Vector2d
        Vector2d.Assign(TransformProvider.ToLocal(br.Transform, point0), sPoint0)
        Vector2d.Assign(TransformProvider.ToLocal(br.Transform, point1), sPoint1)

        Dim retVal As Boolean
        Dim i As Integer = 0
        For Each e As eEntity In Me.entityList.spacialIndex.GetNearbyEntities(sPoint0, sPoint1, False, New EntityFilter(AddressOf EntityVisible), False)
            If e.EntityClass.Selects(e, sPoint0, sPoint1) = True Then
                retVal = True
                If selectedSubEntities Is Nothing Then
                    Exit For
                Else
                    selectedSubEntities.Add(e)
                End If
            End If
        Next
        Return retVal

    End Function

    Public Function Selects(ByVal br As eBlockReference, ByVal point As Vector2d, ByVal radius As Double, Optional ByRef selectedSubEntities As UniqueList(Of eEntity) = Nothing) As Boolean

        Dim sPoint As Vector2d = TransformProvider.ToLocal(br.Transform, point)
        ' The radius is mapped as well, so a scaled reference shrinks or grows the pick tolerance;
        ' with a scale of 2, a radius of 4 becomes 2 locally.
        Dim sRadius As Double = TransformProvider.ToLocal(br.Transform, radius)

        Dim retVal As Boolean
        Dim i As Integer = 0
        For Each e As eEntity In Me.entityList.spacialIndex.GetNearbyEntities(sPoint, sRadius, False, New EntityFilter(AddressOf EntityVisible), False)
            If e.EntityClass.Selects(e, sPoint, sRadius) = True Then
                retVal = True
                If selectedSubEntities Is Nothing Then
                    Exit For
                Else
                    selectedSubEntities.Add(e)
                End If
            End If
        Next
        Return retVal

    End Function

    ''' <summary>
    ''' Window selection. Crossing mode succeeds if any nearby visible entity is touched; window
    ''' mode succeeds only if every nearby visible entity is selected.
    ''' </summary>
    Public Function Selects(ByVal br As eBlockReference, ByVal b As IBox, ByVal crossing As Boolean, Optional ByRef selectedSubEntities As UniqueList(Of eEntity) = Nothing) As Boolean

        Dim sWindow As BoxRotated = TransformProvider.ToLocal(br.Transform, b)
        Dim bExt As BoundingBox = New BoundingBox(sWindow.GetPoints(False))
        If crossing = True Then
            Dim bFound As Boolean
            Dim i As Integer = 0
            For Each e As eEntity In Me.entityList.spacialIndex.GetNearbyEntities(bExt, New EntityFilter(AddressOf EntityVisible))
                If e.EntityClass.Selects(e, sWindow, crossing) = True Then
                    bFound = True
                    If selectedSubEntities Is Nothing Then
                        Exit For
                    Else
                        selectedSubEntities.Add(e)
                    End If
                End If
            Next

            Return bFound
        Else
            ' In window mode bFound starts as "there is at least one candidate" and any failing
            ' entity clears it; bAllMarked only turns True once the loop runs. With 3 candidates
            ' of which 2 pass, the result is False, and with no candidates it is also False.
            Dim bFound As Boolean = Me.entityList.spacialIndex.GetNearbyEntities(bExt, New EntityFilter(AddressOf EntityVisible)).Count > 0
            Dim bAllMarked As Boolean
            Dim i As Integer = 0
            For Each e As eEntity In Me.entityList.spacialIndex.GetNearbyEntities(bExt, New EntityFilter(AddressOf EntityVisible))
                bAllMarked = True
                If e.EntityClass.Selects(e, sWindow, crossing) = True Then
                    If selectedSubEntities IsNot Nothing Then
                        selectedSubEntities.Add(e)
                    End If
                Else
                    bFound = False
                    ' With no result list, one failure already decides the outcome, so the loop
                    ' stops.
                    If selectedSubEntities Is Nothing Then
                        Exit For
                    End If
                End If
            Next

            If bAllMarked = False OrElse bFound = False Then
                Return False
            End If

            Return True

        End If

    End Function

    ''' <summary>
    ''' Moves every entity out of bd into this definition. The list is snapshotted first because
    ''' bd's collection is emptied before the entities are added here.
    ''' </summary>
    Friend Sub ReplaceEntities(ByVal bd As BlockDefinition)

        Dim l As New List(Of eEntity)(bd.entityList)
        bd.entityList.Open()
        bd.entityList.RemoveRange(l)
        bd.entityList.Close()

        ' Opening both the definition and its entity list around the swap makes the final Close
        ' recompute validity and refresh the spatial index.
        Me.Open()
        Me.entityList.Open()
        Me.entityList.Clear()
        Me.entityList.AddRange(l)
        Me.entityList.Close()
        Me.Close()

    End Sub

    ''' <summary>
    ''' Offers snap points from entities near the pick point. The reference is pushed onto the
    ''' constraint so nested entities can map their points through the stack, and it is popped
    ''' before an insertion point is considered.
    ''' </summary>
    Public Function Snap(br As eBlockReference, sc As SnapConstraint) As Boolean

        'send the block reference parent to the snap constraint
        sc.StackBlockReference(br)

        Dim retVal As Boolean
        ' All nearby visible entities are tried, without stopping at the first, so each can add
        ' its own snap sets.
        For Each ent As eEntity In Me.entityList.spacialIndex.GetNearbyEntities(sc.PointToConstrain, sc.PickRadius, True, New EntityFilter(AddressOf EntityVisible), False)
            If ent.EntityClass.Snap(ent, sc) = True Then
                retVal = True
            End If
        Next
        sc.PopBlockReference()
        'Add the insertion point of the block reference if the block reference is lower 
        'in the stack to the family. Nested deeper in a tree so set at the InsertionPoint.
        If retVal = True Then
            ' When something in the block snapped and insertion snapping is requested, the
            ' reference's translation vector is added as an insertion snap for this reference.
            If sc.FlagsList.Contains(SnapFlagsEnum.Insertion) Then
                sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Insertion, br.Transform.TranslationVector, br))
            End If
        End If

        Return retVal

    End Function

    Public Overrides Function ToString() As String
        Return Me.lName
    End Function

    Private Class PrintEntityFilter

        Private blockDef As BlockDefinition
        Private lDrawArgs As DrawArgs
        ReadOnly Property DrawArgs As DrawArgs
            Get
                Return lDrawArgs
            End Get
        End Property

        Public Function FilterEntityVisible(ByVal e As eEntity) As Boolean
            If e.Layer IsNot blockDef.byBlockLayer AndAlso e.IsHidden(lDrawArgs.Layout) = True Then Return False
            Return True
        End Function

        Public Sub New(ByVal bd As BlockDefinition, drawArgs As DrawArgs)
            Me.blockDef = bd
            lDrawArgs = drawArgs
        End Sub

    End Class
#Region "Read/Write"
    ''' <summary>
    ''' Exposed through OwnerSave for the IReference contract.
    ''' </summary>
    Private lOwnerSave As Boolean 'used to pass info about the need to save the parent (this object)
    Public Property OwnerSave() As Boolean Implements IReference.OwnerSave
        Get
            Return lOwnerSave
        End Get
        Set(value As Boolean)
            lOwnerSave = value
        End Set
    End Property

    Public Sub ReadClassSpecific(ByVal sr As IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, cp As CadPanel, ByRef header As String, ByRef errLog As String) Implements [IReference].ReadClassSpecific
        Select Case fileVersion
            Case Is < New Version(1, 0, 1, 0)
                Select Case fileVersion.Revision

                    Case Is < 4
                        ReadClassSpecific_1_0_0_0(sr, fileVersion, ioContext, header, lCadPanel)
                    Case Is < 20
                        ReadClassSpecific_1_0_0_4(sr, fileVersion, ioContext, header, lCadPanel)
                    Case Else
                        ReadClassSpecific_1_0_0_20(sr, fileVersion, ioContext, header, lCadPanel)
                End Select
            Case Else
                ReadClassSpecific_1_0_0_20(sr, fileVersion, ioContext, header, lCadPanel)
        End Select
    End Sub
    ''' <summary>
    ''' Reads the block written by WriteClassSpecific. The opening tag embeds lName, so the name
    ''' must already be set before this runs.
    ''' </summary>
    Public Sub ReadClassSpecific_1_0_0_20(sr As IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef header As String, cp As CadPanel)
        '<<10:Name  'this is a ios construct
        sr.ReadUntilTag("<<" & CShort(CadPanel.PersistObjectEnum.BlockDefinition).ToString & ":" & Me.lName)

        Me.entityList.Name = Me.lName

        Dim errLog As String = ""
        ' Existing entities are discarded so reading replaces the contents rather than appending
        ' to them.
        If Me.entityList.Count > 0 Then
            Me.entityList.Clear()
        End If

        Me.entityList.Read(fileVersion, sr, ioContext, header, errLog)

        '>>10:Name
        header = ">>" & CShort(CadPanel.PersistObjectEnum.BlockDefinition).ToString & ":" & lName
        sr.ReadUntilTag(header)

    End Sub
    ''' <summary>
    ''' Older format with text Begin/End tags around the same entity payload; like the newer reader,
    ''' it relies on lName being set already.
    ''' </summary>
    Public Sub ReadClassSpecific_1_0_0_4(sr As IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef header As String, cp As CadPanel)
        '<<Begin BlockDefinition: "Name"
        sr.ReadUntilTag("<<Begin BlockDefinition: " & Me.lName)

        Me.entityList.Name = Me.lName

        Dim errLog As String = ""
        If Me.entityList.Count > 0 Then
            Me.entityList.Clear()
        End If

        Me.entityList.Read(fileVersion, sr, ioContext, header, errLog)

        '>>EndBlockDefinition: "Name"
        header = ">>End BlockDefinition: " & Me.lName
        sr.ReadUntilTag(header)

    End Sub
    ''' <summary>
    ''' The oldest format names the block inside the data: the first line after the class-specific
    ''' tag is parsed as an assignment to obtain lName.
    ''' </summary>
    Public Sub ReadClassSpecific_1_0_0_0(ByVal sr As IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef header As String, cp As CadPanel)

        '<<Begin Class-Specific Data
        If header <> "<<Begin Class-Specific Data" Then
            sr.ReadUntilTag("<<Begin Class-Specific Data")
        End If

        header = sr.ReadLine
        Dim errLog As String = ""
        lName = MainClassLibrary.Reflection.ParseAssignmentString(header)

        Me.entityList.Name = Me.lName
        Me.entityList.Read(fileVersion, sr, ioContext, header, errLog)

        '>>End Class-Specific Data
        header = ">>End Class-Specific Data"
        sr.ReadUntilTag(header)
    End Sub

    ''' <summary>
    ''' Writes the opening tag with the persisted object type code and name, the entity list, the
    ''' matching closing tag, then a blank separator line; ReadClassSpecific_1_0_0_20 expects
    ''' exactly these tags.
    ''' </summary>
    Public Sub WriteClassSpecific(ByVal sw As System.IO.TextWriter, ByVal ioContext As IOContextEnum) Implements [IReference].WriteClassSpecific
        '<<10: Name
        sw.WriteLine("<<" & CShort(CadPanel.PersistObjectEnum.BlockDefinition).ToString & ":" & Me.lName)

        'Write the entities
        Me.entityList.Write(sw, ioContext, Nothing)

        '>>10: name
        sw.WriteLine(">>" & CShort(CadPanel.PersistObjectEnum.BlockDefinition).ToString & ":" & Me.lName)
        sw.WriteLine()
    End Sub

#End Region

End Class
