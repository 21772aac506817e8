' Sets up the panel's default commands and entity classes, and tracks which entities and grips are
' selected. Entity classes live in three registries keyed by runtime type, Name and eType, and the
' register and unregister methods update all three together. The deselect methods remove entities
' through DeselectEntityWithoutEvent, gather them into one SelectionChangedEventArgs, and call
' Regen and OnSelectionChanged only when something changed. The GetSelectionPreview overloads get
' candidates from the entity list's spatial index and ask each candidate's entity class for an
' exact hit test without changing the selection, while SelectEntities adds entities to it.
Imports MainClassLibrary

Partial Public Class CadPanel
    Inherits Panel
    Implements IHelpProvider
    Implements IRaisesObjectChangedEvent
    Implements IRaisesStatusEvents
    Implements ITransformPCS
    Implements IUnitsProvider

    ''' <summary>
    ''' Builds every default command object with this panel as its argument and passes each one to
    ''' RegisterCommand as an ItCommand. The eight arrays are registered in the order written, group
    ''' by group and element by element, so RegisterCommand receives the commands in that order.
    ''' CType throws InvalidCastException at run time for any element whose class does not implement
    ''' ItCommand.
    ''' </summary>
    Public Sub RegisterDefaultCommands()
        Dim tls1() As tTransactor = {New tPoint(Me), New tLine(Me), New tRayHorizontal(Me), New tRayVertical(Me), New tCircle(Me), New tEllipse(Me), New tArc(Me),
                           New tPolyline(Me), New tSketch(Me), New tSpline(Me), New tShape(Me), New tPolygon(Me), New tRectangle(Me), New tRoundedRectangle(Me),
                           New tBox(Me), New tRectangle1(Me), New tStar(Me), New tSplineShape(Me), New tHatchByBoundary(Me), New tHatchByPoint(Me), New tImage(Me),
                           New tMesh(Me), New tBreakline(Me), New tCloud(Me), New tPipe(Me), New tRoughline(Me), New tCurlyBracket(Me), New tRebar(Me), New tRebarRect(Me),
                           New tRebarSect(Me), New tCrossSectionSteel(Me), New tCrossSectionWood(Me), New tViewport(Me)}
        ' Every loop body is identical, so adding a command to an existing array is enough to
        ' register it.
        For Each tl In tls1
            RegisterCommand(CType(tl, ItCommand))
        Next
        Dim tls2() As tTransactor = {New tTextStyle(Me),
                                          New tChangeTextStyle(Me),
                                          New tText(Me),
                                          New tEditAnnotation(Me),
                                          New tEditAnnotation1(Me),
                                          New tLeader(Me),
                                          New tTextLeader(Me),
                                          New tDimensionAngular(Me),
                                          New tDimensionLinear(Me),
                                          New tDimensionLinearContinue(Me),
                                          New tSpaceAnnotations(Me),
                                          New tFindReplace(Me),
                                          New tSpellCheck(Me),
                                          New tMatchText(Me),
                                          New tMask(Me),
                                          New tEnum(Me),
                                          New tPrefix(Me),
                                          New tSuffix(Me),
                                          New tTribMesh(Me)}
        For Each tl In tls2
            RegisterCommand(CType(tl, ItCommand))
        Next
        Dim tls3() As tTransactor = {New tDefineBlock(Me),
                                          New tInsertBlock(Me),
                                          New tBlockDictionaryEditor(Me),
                                          New tBlockDefinitionEdit(Me),
                                          New tChangeBlock(Me),
                                          New tBlockAddEntities(Me),
                                          New tBlockExtractEntities(Me)}
        For Each tl In tls3
            RegisterCommand(CType(tl, ItCommand))
        Next
        Dim tls4() As tTransactor = {New tCopy(Me),
                                          New tCopyAdd(Me),
                                          New tMirrorCopy(Me),
                                          New tArrayLinear(Me),
                                          New tArrayRectangular(Me),
                                          New tArrayPolar(Me),
                                          New tOffset(Me),
                                          New tOffsetSegment(Me)}
        For Each tl In tls4
            RegisterCommand(CType(tl, ItCommand))
        Next
        Dim tls5() As tTransactor = {New tModifyProperties(Me),
                                          New tMatchProps(Me),
                                          New tMove(Me),
                                          New tRotate(Me),
                                          New tMirror(Me),
                                          New tScale(Me),
                                          New tStretch(Me),
                                          New tErase(Me),
                                          New tEraseHatch(Me),
                                          New tEraseRedundant(Me),
                                          New tAddPoint(Me),
                                          New tRemovePoints(Me),
                                          New tReversePoints(Me),
                                          New tAddShapes(Me),
                                          New tRemoveShapes(Me),
                                          New tSetArcSegment(Me),
                                          New tBreak(Me),
                                          New tCut(Me),
                                          New tDivide(Me),
                                          New tDivideL(Me),
                                          New tTrim(Me),
                                          New tAlign(Me),
                                          New tExtend(Me),
                                          New tCloseShape(Me),
                                          New tCleanShape(Me),
                                          New tConvert(Me),
                                          New tJoin(Me),
                                          New tCornerJoin(Me),
                                          New tExplode(Me),
                                          New tHatchPattern(Me),
                                          New tImageTransform(Me),
                                          New tRebarTermination(Me),
                                          New tViewportPanZoom(Me),
                                          New tViewportSetView(Me),
                                          New tViewportEdit(Me)}
        For Each tl In tls5
            RegisterCommand(CType(tl, ItCommand))
        Next
        Dim tls6() As tTransactor = {New tLayer(Me),
                                          New tLayerSetCurrent(Me),
                                          New tChangeLayer(Me),
                                          New tMoveToCurrentLayer(Me),
                                          New tCopyToCurrentLayer(Me),
                                          New tLayerNew(Me),
                                          New tLayerIsolate(Me),
                                          New tLayerOff(Me),
                                          New tLayerOn(Me),
                                          New tLayerFreeze(Me),
                                          New tLayerThaw(Me),
                                          New tLayerLock(Me),
                                          New tLayerLockAll(Me),
                                          New tLayerUnlock(Me),
                                          New tLayerUnlockAll(Me),
                                          New tOverrideLayers(Me),
                                          New tOverrideLayoutLayers(Me)}
        For Each tl In tls6
            RegisterCommand(CType(tl, ItCommand))
        Next
        Dim tls7() As tTransactor = {New tSaveImage(Me),
                                          New tDrawOrder(Me),
                                          New tDrawOrderAllLayouts(Me),
                                          New tCutClip(Me),
                                          New tCutClipBase(Me),
                                          New tCopyClip(Me),
                                          New tCopyClipBase(Me),
                                          New tPasteClip(Me),
                                          New tCopyToLayout(Me),
                                          New tGeomProps(Me),
                                          New tCentroidArea(Me),
                                          New tConnectivity(Me),
                                          New tLayout(Me),
                                          New tHandle(Me),
                                          New tRegen(Me),
                                          New tUndo(Me),
                                          New tRedo(Me),
                                          New tViewAngle(Me),
                                          New tBrowseEntities(Me),
                                          New tPan(Me),
                                          New tZoom(Me),
                                          New tZoomAll(Me),
                                          New tThinLines(Me),
                                          New tCreateIcon(Me),
                                          New tCadPanelOptions(Me)}
        For Each tl In tls7
            RegisterCommand(CType(tl, ItCommand))
        Next
        Dim tls8() As tTransactor = {New tPrintAreaSet(Me),
                                          New tPrintAreaToggleVisibility(Me),
                                          New tDrawPage(Me)}
        For Each tl In tls8
            RegisterCommand(CType(tl, ItCommand))
        Next
    End Sub

    ''' <summary>
    ''' Registers one instance of each built-in entity class, each built with this panel. Every call
    ''' goes through RegisterEntityClass, so a second call to this method throws on the first class,
    ''' because its type is already registered.
    ''' </summary>
    Private Sub RegisterDefaultEntityClasses()
        Dim eci As eEntity.cEntity
        eci = New eBlockReference.cBlockReference(Me)
        RegisterEntityClass(eci)
        eci = New eCircle.cCircle(Me)
        RegisterEntityClass(eci)
        eci = New eEllipse.cEllipse(Me)
        RegisterEntityClass(eci)
        eci = New eArc.cArc(Me)
        RegisterEntityClass(eci)
        eci = New eLine.cLine(Me)
        RegisterEntityClass(eci)
        eci = New eLeader.cLeader(Me)
        RegisterEntityClass(eci)
        eci = New eDimensionAngular.cDimensionAngular(Me)
        RegisterEntityClass(eci)
        eci = New eDimensionLinear.cDimensionLinear(Me)
        RegisterEntityClass(eci)
        eci = New ePage.cPage(Me)
        RegisterEntityClass(eci)
        eci = New ePoint.cPoint(Me)
        RegisterEntityClass(eci)
        eci = New ePolyline.cPolyline(Me)
        RegisterEntityClass(eci)
        eci = New eSpline.cSpline(Me)
        RegisterEntityClass(eci)
        eci = New eSplineShape.cSplineShape(Me)
        RegisterEntityClass(eci)
        eci = New eShape.cShape(Me)
        RegisterEntityClass(eci)
        eci = New eHatch.cHatch(Me)
        RegisterEntityClass(eci)
        eci = New eText.cText(Me)
        RegisterEntityClass(eci)
        eci = New eBitmap.cBitmap(Me)
        RegisterEntityClass(eci)
        eci = New eMetafile.cMetafile(Me)
        RegisterEntityClass(eci)
        eci = New eRebar.cRebar(Me)
        RegisterEntityClass(eci)
        eci = New eBreakLine.cBreakline(Me)
        RegisterEntityClass(eci)
        eci = New eCloud.cCloud(Me)
        RegisterEntityClass(eci)
        eci = New ePipe.cPipe(Me)
        RegisterEntityClass(eci)
        eci = New eRoughLine.cRoughLine(Me)
        RegisterEntityClass(eci)
        eci = New eCurlyBracket.cCurlyBracket(Me)
        RegisterEntityClass(eci)
        eci = New eRebarSect.cRebarSect(Me)
        RegisterEntityClass(eci)
        eci = New eCrossSection.cCrossSection(Me)
        RegisterEntityClass(eci)
        eci = New eViewport.cViewport(Me)
        RegisterEntityClass(eci)
    End Sub

    ''' <summary>
    ''' Adds the class instance to the three registries under its runtime type, its Name and its
    ''' eType, so a lookup by any of those keys returns the same object. Only the type key is
    ''' checked up front; whether a repeated Name or eType is rejected depends on the Add of those
    ''' collections.
    ''' </summary>
    Public Sub RegisterEntityClass(ci As eEntity.cEntity)
        Dim [cType] As Type = ci.GetType
        ' GetType gives the runtime type, so a subclass of a registered class counts as a
        ' different type and passes this check.
        If entityClassRegistryBycType.ContainsKey([cType]) Then Throw New Exception("A class of type, " & [cType].ToString & ", is already registered.")
        entityClassRegistryByName.Add(ci.Name, ci)
        entityClassRegistryBycType.Add([cType], ci)
        entityClassRegistryByeType.Add(ci.eType, ci)
    End Sub

    ''' <summary>
    ''' Clears the override only on affected classes that still hold this exact instance, compared
    ''' with Is, so a class that has since been given another override keeps it. The override is
    ''' then dropped from layerOverrides, and Regen runs before LayerOverridesChanged is raised, so
    ''' handlers see the panel after Regen has run.
    ''' </summary>
    Public Sub RemoveLayerOverride(lor As ILayerColorOverride)
        Dim lcClasses As IEnumerable(Of eEntity.cEntity) = lor.GetAffectedClasses
        For Each ci As eEntity.cEntity In lcClasses
            If ci.LayerOverride Is lor Then ci.LayerOverride = Nothing
        Next
        layerOverrides.Remove(lor)
        Regen()
        RaiseEvent LayerOverridesChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Looks the command up by its upper-cased name, so the registry keys are upper case and the
    ''' caller's casing does not matter. With removeAllCommands, every name in it.Commands is
    ''' removed; otherwise only cmd is removed, and any other names still point at the same object.
    ''' In both cases the toolbar button stored under the transactor's Name is removed, even when
    ''' some names stay registered.
    ''' </summary>
    Public Sub UnregisterCommand(cmd As String, removeAllCommands As Boolean)
        Dim it As ItCommand = lCommandRegistry.Item(cmd.ToUpper)
        ' DirectCast requires the registered object to be a tTransactor; it is needed here only
        ' for its Name, which is the toolbar key.
        Dim tr As tTransactor = DirectCast(it, tTransactor)
        If removeAllCommands Then
            For Each commandName In it.Commands
                lCommandRegistry.Remove(commandName.ToUpper)
            Next
        Else
            lCommandRegistry.Remove(cmd.ToUpper)
        End If
        If Me.lToolStrip.Items.ContainsKey(tr.Name) Then
            ' DirectCast throws if the item stored under that key is not a ToolStripButton.
            Dim tsb As ToolStripButton = DirectCast(Me.lToolStrip.Items(tr.Name), ToolStripButton)
            RemoveHandler tsb.Click, AddressOf Me.ToolStrip_MouseDown
            ' The EnabledChanged handler is detached only inside this branch, so a command without
            ' a toolbar button keeps that handler attached.
            RemoveHandler it.EnabledChanged, AddressOf Me.CommandTransactor_EnabledChanged
            Me.lToolStrip.Items.Remove(tsb)
        End If
    End Sub

    ''' <summary>
    ''' Throws when the type was never registered. Otherwise it reads the stored instance first,
    ''' because its Name and eType are the keys needed to remove it from the other two registries.
    ''' </summary>
    Public Sub UnregisterEntityClass(tp As Type)
        If Not entityClassRegistryBycType.ContainsKey(tp) Then Throw New Exception("Class of type, " & tp.ToString & ", not registered.")
        Dim ci As eEntity.cEntity = entityClassRegistryBycType.Item(tp)
        entityClassRegistryBycType.Remove(tp)
        entityClassRegistryByName.Remove(ci.Name)
        entityClassRegistryByeType.Remove(ci.eType)
    End Sub

    ''' <summary>
    ''' Clears the whole selection. It returns at once when no entities and no grips are selected,
    ''' so an empty selection raises no event. Otherwise the current entities and grips are added to
    ''' the previously-selected lists, replacing their old contents, and the event args are built
    ''' from lSelectedEntities before that list is cleared.
    ''' </summary>
    Public Sub DeselectEntities(Optional suppressRegen As Boolean = False)
        If lSelectedEntities.Count = 0 AndAlso lSelectedGrips.Count = 0 Then Exit Sub
        lPreviouslySelectedEntities.Clear()
        lPreviouslySelectedGrips.Clear()
        lPreviouslySelectedEntities.AddRange(lSelectedEntities)
        lPreviouslySelectedGrips.AddRange(lSelectedGrips)
        Dim lSelectionChanged As New SelectionChangedEventArgs(lSelectedEntities)
        ' Entities are deselected one at a time, but both lists are emptied only once afterwards,
        ' so lSelectedEntities is not changed while this loop walks it.
        For Each e As eEntity In lSelectedEntities
            e.Deselect()
        Next
        lSelectedGrips.Clear()
        lSelectedEntities.Clear()
        ' Regen runs before OnSelectionChanged unless suppressRegen is set.
        If Not suppressRegen Then Regen()
        Me.OnSelectionChanged(lSelectionChanged)
    End Sub

    ''' <summary>
    ''' Deselects every selected entity except exceptEntity. Unlike the parameterless overload, it
    ''' leaves the previously-selected lists untouched. When only grips are selected, nothing is
    ''' removed and no event is raised.
    ''' </summary>
    Public Sub DeselectEntities(exceptEntity As eEntity, Optional suppressRegen As Boolean = False)
        If lSelectedEntities.Count = 0 AndAlso lSelectedGrips.Count = 0 Then Exit Sub
        Dim lSelectionChanged As New SelectionChangedEventArgs
        Dim sEntity As eEntity
        Dim i As Integer = 0
        ' The index moves forward only past the kept entity, because each deselection removes the
        ' item at i and shifts the rest down. Example: with A, B, C selected and B excepted, i=0
        ' removes A, leaving B, C; i=0 keeps B and moves to 1; i=1 removes C, leaving only B.
        While i < lSelectedEntities.Count
            sEntity = lSelectedEntities.Item(i)
            If sEntity Is exceptEntity Then
                i += 1
                GoTo skip1
            End If
            DeselectEntityWithoutEvent(sEntity)
            lSelectionChanged.Add(sEntity)
skip1:
        End While
        If lSelectionChanged.Count > 0 Then
            If Not suppressRegen Then Regen()
            Me.OnSelectionChanged(lSelectionChanged)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the entities for which filter returns True and deselects the rest, which is the
    ''' reverse of DeselectEntities(filter). There is no early exit; with nothing selected the loop
    ''' does not run and no event is raised.
    ''' </summary>
    Public Sub DeselectByFilterCurrentSelection(filter As EntityFilter, Optional suppressRegen As Boolean = False)
        Dim lSelectionChanged As New SelectionChangedEventArgs
        Dim sEntity As eEntity
        Dim i As Integer = 0
        ' Same index walk as above: i grows only when an entity passes the filter and stays, since
        ' a removal shifts the next entity into slot i.
        While i < lSelectedEntities.Count
            sEntity = lSelectedEntities.Item(i)
            If filter.Invoke(sEntity) Then
                i += 1
                GoTo skip1
            End If
            DeselectEntityWithoutEvent(sEntity)
            lSelectionChanged.Add(sEntity)
skip1:
        End While
        If lSelectionChanged.Count > 0 Then
            If Not suppressRegen Then Regen()
            Me.OnSelectionChanged(lSelectionChanged)
        End If
    End Sub

    ''' <summary>
    ''' Deselects the entities for which filter returns True and keeps the rest. The filter is
    ''' called exactly once per selected entity, and when nothing is deselected, neither Regen nor
    ''' the event runs.
    ''' </summary>
    Public Sub DeselectEntities(filter As EntityFilter, Optional suppressRegen As Boolean = False)
        Dim lSelectionChanged As New SelectionChangedEventArgs
        Dim sEntity As eEntity
        Dim i As Integer = 0
        While i < lSelectedEntities.Count
            sEntity = lSelectedEntities.Item(i)
            ' A match is added to the event args and removed from the list, and i stays put so the
            ' entity shifted into slot i is tested next. Example: with A, B, C selected and A and
            ' B matching, A is removed, then B, then C is kept at i=0, and i=1 ends the loop.
            If filter.Invoke(sEntity) Then
                lSelectionChanged.Add(sEntity)
                DeselectEntityWithoutEvent(sEntity)
                GoTo skip
            End If
            i += 1
skip:
        End While
        If lSelectionChanged.Count > 0 Then
            If Not suppressRegen Then Regen()
            Me.OnSelectionChanged(lSelectionChanged)
        End If
    End Sub

    ''' <summary>
    ''' Deselects one entity and always raises the event with it, even if it was not selected. It
    ''' never calls Regen, so redrawing is left to the caller.
    ''' </summary>
    Public Sub DeselectEntity(e As eEntity)
        DeselectEntityWithoutEvent(e)
        Dim lSelectionChanged As New SelectionChangedEventArgs
        lSelectionChanged.Add(e)
        OnSelectionChanged(lSelectionChanged)
    End Sub

    ''' <summary>
    ''' Only entities that report IsSelected are deselected and reported. Here OnSelectionChanged
    ''' runs before Regen, the reverse of the other multi-entity overloads.
    ''' </summary>
    Public Sub DeselectEntities(entities As IEnumerable(Of eEntity), Optional suppressRegen As Boolean = False)
        Dim lSelectionChanged As New SelectionChangedEventArgs
        For Each e As eEntity In entities
            If e.IsSelected Then
                DeselectEntityWithoutEvent(e)
                lSelectionChanged.Add(e)
            End If
        Next
        If lSelectionChanged.Count > 0 Then
            OnSelectionChanged(lSelectionChanged)
            If Not suppressRegen Then Regen()
        End If
    End Sub

    ''' <summary>
    ''' Works like the generic overload but takes an untyped collection. For Each converts each
    ''' element to eEntity, so an element of any other type throws InvalidCastException.
    ''' </summary>
    Public Sub DeselectEntities(entities As IEnumerable, Optional suppressRegen As Boolean = False)
        Dim lSelectionChanged As New SelectionChangedEventArgs
        For Each e As eEntity In entities
            If e.IsSelected Then
                DeselectEntityWithoutEvent(e)
                lSelectionChanged.Add(e)
            End If
        Next
        If lSelectionChanged.Count > 0 Then
            OnSelectionChanged(lSelectionChanged)
            If Not suppressRegen Then Regen()
        End If
    End Sub

    ''' <summary>
    ''' Undoes one selection without Regen or an event: the entity clears its own state, its grips
    ''' leave lSelectedGrips, and it leaves lSelectedEntities. The public deselect methods batch
    ''' these calls and then raise a single event.
    ''' </summary>
    Friend Sub DeselectEntityWithoutEvent(e As eEntity)
        e.Deselect()
        lSelectedGrips.RemoveRange(e.Grips)
        lSelectedEntities.Remove(e)
    End Sub

    ''' <summary>
    ''' Bulk form with no event and no Regen; the caller raises the event if one is wanted.
    ''' </summary>
    Friend Sub DeselectEntitiesWithoutEvent(entities As IEnumerable(Of eEntity))
        For Each e As eEntity In entities
            DeselectEntityWithoutEvent(e)
        Next
    End Sub

    ''' <summary>
    ''' Scans the current entity list in order, skipping entities whose grips are hidden, and
    ''' returns the first grip whose gripped point lies within radius, edge included; it returns
    ''' Nothing when none does. Example: with point (0,0) and radius 5, a grip at (3,4) is at
    ''' distance 5 and is returned. Where grips overlap, the one earliest in list order wins.
    ''' </summary>
    Public Function GetGripAt(point As Vector2d, radius As Double) As Grip
        For Each e As eEntity In Me.lCurrentEntityList
            If Not e.GripsVisible Then Continue For
            For Each gp As Grip In e.Grips
                If Vector2d.Distance(gp.GrippedPoint, point) <= radius Then
                    Return gp
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses the overload by SelectorType and casts the selector to the matching class, so a
    ''' selector whose class does not match its SelectorType throws InvalidCastException. A
    ''' SelectorType with no Case falls through and returns False without assigning entities. It
    ''' always searches the current entity list.
    ''' </summary>
    Public Function GetSelectionPreview(s As sSelector, [single] As Boolean, Optional filter As EntityFilter = Nothing, Optional ByRef entities As MainClassLibrary.List(Of eEntity) = Nothing, Optional ByRef filteredSomeOut As Boolean = False) As Boolean
        Dim eLst As EntityList = Me.lCurrentEntityList
        Select Case s.SelectorType
            Case SelectorTypeEnum.Box
                Dim s0 = DirectCast(s, sWindowBox)
                Return GetSelectionPreview(eLst, s0, s0.Crossing, [single], filter, entities, filteredSomeOut)
            Case SelectorTypeEnum.Line
                Dim s0 = DirectCast(s, sCrossingLine)
                Return GetSelectionPreview(eLst, s0, [single], filter, entities, filteredSomeOut)
            Case SelectorTypeEnum.Point
                Dim s0 = DirectCast(s, sPickPoint)
                Return GetSelectionPreview(eLst, s0.PointWCS, s0.RadiusWCS, [single], filter, entities, filteredSomeOut)
        End Select
    End Function

    ''' <summary>
    ''' Point pick: the spatial index narrows the candidates near point within radius, applying
    ''' filter, and then each candidate's class makes the exact Selects test. entities is always
    ''' replaced by a new empty list, so anything the caller passed in is discarded. Returns True
    ''' when at least one entity is hit.
    ''' </summary>
    Public Shared Function GetSelectionPreview(eLst As EntityList, point As Vector2d, radius As Double, [single] As Boolean, Optional filter As EntityFilter = Nothing, Optional ByRef entities As MainClassLibrary.List(Of eEntity) = Nothing, Optional ByRef filteredSomeOut As Boolean = False) As Boolean
        entities = New MainClassLibrary.List(Of eEntity)(New eEntity() {})
        Dim nlst As ReadOnlyList(Of eEntity) = eLst.spacialIndex.GetNearbyEntities(point, radius, [single], filter, filteredSomeOut)
        ' Walks the candidates from last to first, so with single set, the match closest to the
        ' end of nlst is the one returned. Unselectable entities are skipped without a Selects
        ' test.
        For n = nlst.Count - 1 To 0 Step -1
            Dim eNear As eEntity = nlst(n)
            If Not eNear.IsSelectable Then Continue For
            If eNear.EntityClass.Selects(eNear, point, radius) Then
                entities.Add(eNear, False)
                If [single] Then Return True
            End If
        Next
        Return entities.Count > 0
    End Function

    ''' <summary>
    ''' Existence check only: returns True at the first selectable candidate whose class confirms
    ''' the hit, builds no list, and passes False to the index for both single and the last
    ''' argument.
    ''' </summary>
    Public Shared Function GetSelectionPreview(eLst As EntityList, box As IBox, crossing As Boolean, Optional filter As EntityFilter = Nothing) As Boolean
        Dim nlst As ReadOnlyList(Of eEntity) = eLst.spacialIndex.GetNearbyEntities(box, False, filter, False)
        For n = nlst.Count - 1 To 0 Step -1
            Dim eNear As eEntity = nlst(n)
            If Not eNear.IsSelectable Then Continue For
            If eNear.EntityClass.Selects(eNear, box, crossing) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Box pick into a list. The index is queried with single set to False, so here single only
    ''' stops the Selects loop at the first confirmed hit, scanning from the end of the candidate
    ''' list. crossing is passed through to each class's Selects test.
    ''' </summary>
    Public Shared Function GetSelectionPreview(eLst As EntityList, box As IBox, crossing As Boolean, [single] As Boolean, Optional filter As EntityFilter = Nothing, Optional ByRef entities As MainClassLibrary.List(Of eEntity) = Nothing, Optional ByRef filteredSomeOut As Boolean = False) As Boolean
        entities = New MainClassLibrary.List(Of eEntity)(New eEntity() {})
        Dim nlst As ReadOnlyList(Of eEntity) = eLst.spacialIndex.GetNearbyEntities(box, False, filter, filteredSomeOut)
        For n = nlst.Count - 1 To 0 Step -1
            Dim eNear As eEntity = nlst(n)
            If Not eNear.IsSelectable Then Continue For
            If eNear.EntityClass.Selects(eNear, box, crossing) Then
                entities.Add(eNear, False)
                If [single] Then Return True
            End If
        Next
        Return entities.Count > 0
    End Function

    ''' <summary>
    ''' Instance shortcut for a pick point on the current entity list, using the selector's
    ''' world-space point and radius.
    ''' </summary>
    Public Function GetSelectionPreview(pps As sPickPoint, [single] As Boolean, Optional filter As EntityFilter = Nothing, Optional ByRef entities As MainClassLibrary.List(Of eEntity) = Nothing, Optional ByRef filteredSomeOut As Boolean = False) As Boolean
        Return GetSelectionPreview(Me.lCurrentEntityList, pps.PointWCS, pps.RadiusWCS, [single], filter, entities, filteredSomeOut)
    End Function

    ''' <summary>
    ''' Passes the window box itself as the box, together with its Crossing flag, and searches the
    ''' current entity list.
    ''' </summary>
    Public Function GetSelectionPreview(wbs As sWindowBoxUI, [single] As Boolean, Optional filter As EntityFilter = Nothing, Optional ByRef entities As MainClassLibrary.List(Of eEntity) = Nothing, Optional ByRef filteredSomeOut As Boolean = False) As Boolean
        Return GetSelectionPreview(Me.lCurrentEntityList, wbs, wbs.Crossing, [single], filter, entities, filteredSomeOut)
    End Function

    ''' <summary>
    ''' Unpacks the crossing line into its two end points and delegates to the two-point overload.
    ''' </summary>
    Public Shared Function GetSelectionPreview(eLst As EntityList, cl As sCrossingLine, [single] As Boolean, Optional filter As EntityFilter = Nothing, Optional ByRef entities As MainClassLibrary.List(Of eEntity) = Nothing, Optional ByRef filteredSomeOut As Boolean = False) As Boolean
        Return GetSelectionPreview(eLst, cl.Point0, cl.Point1, [single], filter, entities, filteredSomeOut)
    End Function

    ''' <summary>
    ''' Line pick: candidates come from the index query between point0 and point1, and each class's
    ''' Selects is called with the two points. As in the other list overloads, entities is replaced,
    ''' candidates are scanned from the end, and single stops at the first hit.
    ''' </summary>
    Public Shared Function GetSelectionPreview(eLst As EntityList, point0 As Vector2d, point1 As Vector2d, [single] As Boolean, Optional filter As EntityFilter = Nothing, Optional ByRef entities As MainClassLibrary.List(Of eEntity) = Nothing, Optional ByRef filteredSomeOut As Boolean = False) As Boolean
        entities = New MainClassLibrary.List(Of eEntity)(New eEntity() {})
        Dim nlst As ReadOnlyList(Of eEntity) = eLst.spacialIndex.GetNearbyEntities(point0, point1, [single], filter, filteredSomeOut)
        For n = nlst.Count - 1 To 0 Step -1
            Dim eNear As eEntity = nlst(n)
            If Not eNear.IsSelectable Then Continue For
            If eNear.EntityClass.Selects(eNear, point0, point1) Then
                entities.Add(eNear, False)
                If [single] Then Return True
            End If
        Next
        Return entities.Count > 0
    End Function

    ''' <summary>
    ''' Offers every entity in the current entity list to SelectEntities and discards its result.
    ''' </summary>
    Public Sub SelectEntities(showGrips As Boolean, context As SelectionContext, Optional suppressRegen As Boolean = False, Optional filter As EntityFilter = Nothing)
        SelectEntities(lCurrentEntityList, showGrips, context, suppressRegen, filter)
    End Sub

    ''' <summary>
    ''' Adds only entities that are selectable and not yet selected, so already selected ones are
    ''' neither added twice nor reported again. Returns True, and runs Regen and then
    ''' OnSelectionChanged, only when at least one entity was added.
    ''' </summary>
    Public Function SelectEntities(entities As IEnumerable(Of eEntity), showGrips As Boolean, context As SelectionContext, Optional suppressRegen As Boolean = False, Optional filter As EntityFilter = Nothing) As Boolean
        Dim lSelectionChanged As New SelectionChangedEventArgs
        If filter Is Nothing Then
            For Each e As eEntity In entities
                If e.IsSelectable AndAlso Not e.IsSelected Then
                    e.Select(showGrips, context)
                    lSelectedEntities.Add(e)
                    lSelectionChanged.Add(e)
                End If
            Next
        Else
            For Each e As eEntity In entities
                ' With a filter, an entity must also pass it, and grips are shown only for
                ' unlocked entities. Without a filter, locked entities get grips too whenever
                ' showGrips is set.
                If e.IsSelectable AndAlso Not e.IsSelected AndAlso filter.Invoke(e) Then
                    e.Select(showGrips AndAlso Not e.IsLocked, context)
                    lSelectedEntities.Add(e)
                    lSelectionChanged.Add(e)
                End If
            Next
        End If
        If lSelectionChanged.Count > 0 Then
            If Not suppressRegen Then Regen()
            Me.OnSelectionChanged(lSelectionChanged)
            Return True
        End If
        Return False
    End Function

End Class
