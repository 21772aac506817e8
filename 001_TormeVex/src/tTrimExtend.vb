' Implements the trim and extend commands of a CAD panel, with the constructor's name choosing the
' mode and Shift held during a pick swapping to the other operation. Boundaries come either from
' the entities already selected or from an inner boundary-selection transaction that reports to
' SelectBoundaries_TransactionEnded. SetSelector then starts a selector transaction whose end,
' SelectEntitiesToEdit_TransactionEnded, applies one pick and restarts the selector, so picks
' repeat until Enter or cancel. Each pick is marked on a command-local undo stack for U and R,
' while the net added and removed entities build up and are handed to the panel's undo set in
' EndTransaction. The shared Extend function decides which end of a segment to open from where it
' was picked and moves that end to the nearest boundary crossing beyond it.
Imports MainClassLibrary

''' <summary>
''' <para>Base class for trim and extend commands.</para>
''' </summary>
Public MustInherit Class tTrimExtend : Inherits tTransactor : Implements ItCommand

    ''' <summary>
    ''' List of boundaries used to trim or extend selected objects.
    ''' </summary>
    Private boundaries As List(Of BoundarySegment) = _
             New List(Of BoundarySegment)({})

    ''' <summary>
    ''' Set once any pick has changed the drawing; it lets a cancel or Enter still end as
    ''' successful, and EndTransaction resets it.
    ''' </summary>
    Private entityModified As Boolean
    ''' <summary>
    ''' Fixed by the constructor; every Shift test compares the Shift state against this flag, so
    ''' holding Shift swaps trim and extend for that pick.
    ''' </summary>
    Private isInTrimMode As Boolean

    ''' <summary>
    ''' True if we are selecting editable entities, false if selecting boundaries.
    ''' </summary>
    Private isSelectingEditables As Boolean

    ''' <summary>
    ''' Net entities created during this run of the command. A piece that was created and later
    ''' trimmed away again is dropped from here rather than listed as removed, so the panel's undo
    ''' set receives only the net change.
    ''' </summary>
    Private undo_AddedEnts As List(Of eEntity) = _
             New List(Of eEntity)({})
    Private undo_ModEnts As List(Of eEntity) = _
             New List(Of eEntity)({})
    ''' <summary>
    ''' Net original entities removed during this run; handed to the panel's current undo set
    ''' together with undo_AddedEnts in EndTransaction.
    ''' </summary>
    Private undo_RemovedEnts As List(Of eEntity) = _
             New List(Of eEntity)({})

    ''' <summary>
    ''' Command-local undo stack with one mark per pick, so U and R can step through picks while the
    ''' command is still running; it is emptied when the command ends.
    ''' </summary>
    Private undoStack As UndoStack

    Public Sub New(cp As CadPanel, name As String)
        MyBase.New(cp, name)

        ' Any name other than exactly "Trim" gives extend mode.
        Me.isInTrimMode = name = "Trim"

        If Me.isInTrimMode = True Then
            Me.StatusMessage = "Trim entities: "
            ' The lCommands field initializer has already run by this point of the constructor, so
            ' this assignment replaces its extend default.
            Me.lCommands = {"Trim", "tr"}
        Else
            Me.StatusMessage = "Extend entities: "
            Me.lCommands = {"Extend", "ex"}
        End If

        ' Built on the same panel but kept apart from CadPanel.UndoStack; EndTransaction is where
        ' the two meet.
        Me.undoStack = New UndoStack(Me.CadPanel)

    End Sub

    ''' <summary>
    ''' Starts the command: boundaries are taken from the current selection when there are any,
    ''' otherwise an inner selector transaction collects them; either way control reaches
    ''' SetSelector.
    ''' </summary>
    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)

        ' Stays set for the whole command and is cleared in EndTransaction, where the command's
        ' net changes are written to the panel's current undo set.
        Me.CadPanel.SuppressUndo = True

        ' Starting from empty lists means the net change handed over at the end covers this run
        ' alone.
        Me.undo_AddedEnts.Clear()
        Me.undo_RemovedEnts.Clear()
        ' The selection is first passed through the panel's boundary filter; the loop below casts
        ' each remaining selected entity's class to IcBoundary and relies on that step.
        Me.CadPanel.DeselectByFilterCurrentSelection( _
          New EntityFilter(AddressOf CadPanel.FilterBoundaryEntities), False)

        'First, add currently selected boundaries and 
        'set selector to search for editable entities.
        If Me.CadPanel.SelectedEntityCount > 0 Then
            Dim e1 As eEntity

            For Each e1 In Me.CadPanel.SelectedEntities
                ' One selected entity may give several boundary segments, taken in the context in
                ' which it was selected.
                Me.boundaries.AddRange( _
                  CType(e1.EntityClass, IcBoundary).GetAllBoundaries(e1, e1.SelectionContext))
            Next
        End If

        ' Preselected boundaries skip the boundary prompt and go straight to picking entities to
        ' edit.
        If Me.boundaries.Count > 0 Then
            Me.SetSelector()
        Else
            'otherwise, first change selecting boundaries.
            Me.CadPanel.DeselectEntities(False)
            'Again, suspend to allow inner transaction.
            Me.Suspend()

            With Me.CadPanel.Selector
                If Me.isInTrimMode = True Then
                    Me.SetConsolePrompt("Select trimming boundaries: ")
                Else
                    Me.SetConsolePrompt("Select boundaries: ")
                End If

                .SelectionMode = tSelector.SelectionModeEnum.Boundaries
                ' The boundary selection runs as an inner transaction owned by this command, and
                ' its end is reported to SelectBoundaries_TransactionEnded.
                .BeginTransaction( _
                  New TransactionArgs(Me, _
                                      AddressOf Me.SelectBoundaries_TransactionEnded, Nothing))
            End With

        End If

    End Sub

    ''' <summary>
    ''' Highlights the collected boundaries with the selected temporary pen before the base drawing,
    ''' so they stay visible while entities are picked.
    ''' </summary>
    Protected Friend Overrides Sub DrawTemp(g As Graphics)
        If Me.boundaries.Count > 0 Then
            BoundarySegment.Draw(Me.boundaries, g, _
              Layer.SelectedTempPen(Me.CadPanel.DisplayAlternateColors), Me.CadPanel)
        End If

        MyBase.DrawTemp(g)

    End Sub

    ''' <summary>
    ''' Every way out of the command passes through here: the net added and removed entities go to
    ''' the panel's current undo set as one change, then all per-run state is reset. Modified
    ''' entities are not handed over here because the extend branch records them with the panel as
    ''' it goes.
    ''' </summary>
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        Me.boundaries.Clear()
        Me.entityModified = False

        Me.CadPanel.SuppressUndo = False
        Me.isSelectingEditables = False

        Me.CadPanel.UndoStack.CurrentUndoSet.AddAdded(Me.undo_AddedEnts)
        Me.CadPanel.UndoStack.CurrentUndoSet.AddRemoved(Me.undo_RemovedEnts)
        Me.undo_AddedEnts.Clear()
        Me.undo_ModEnts.Clear()
        Me.undo_RemovedEnts.Clear()

        ' The local stack only served U and R inside this run; once its effect is in the panel's
        ' undo set it is emptied.
        Me.undoStack.Clear()

        MyBase.EndTransaction(result, returnMessage)

    End Sub

    ''' <summary>
    ''' Selector filter for entities to edit. Locked entities are never accepted; otherwise the
    ''' entity's class must support the operation that will run. In trim mode without Shift, or
    ''' extend mode with Shift, IcTrim is required; in the other two cases IcExtend is required,
    ''' matching the branch SelectEntitiesToEdit_TransactionEnded will take.
    ''' </summary>
    Private Function FilterEditableEntities(e As eEntity) As Boolean

        If e.IsLocked = True Then
            Return False
        End If

        With Me
            Select Case CBool((Control.ModifierKeys And Keys.Shift))
                ' Case .isInTrimMode matches when the Shift state equals the mode flag.
                Case .isInTrimMode
                    Return GetType(IcExtend).IsAssignableFrom( _
                             e.EntityClass.GetType)
                Case Else
                    Return GetType(IcTrim).IsAssignableFrom( _
                             e.EntityClass.GetType)
            End Select
        End With
    End Function

    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            ' U is offered only while entities to edit are being picked and the local stack holds
            ' a step to undo; R only when it holds a step to redo.
            If Me.isSelectingEditables = True AndAlso cmd = "U" AndAlso Me.undoStack.CountUndo > 0 Then
                Return True
            End If

            If cmd = "R" AndAlso Me.undoStack.CountRedo > 0 Then
                Return True
            End If

            Return False

        End Get
    End Property

    ''' <summary>
    ''' Steps the local undo stack and moves the same entities between the net added and removed
    ''' lists, so the hand-over in EndTransaction reflects what remains after U and R.
    ''' </summary>
    Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)
        If cmd = "U"c Then
            Me.undoStack.Undo("")
            ' After Undo, the stack's current redo set describes the step just reverted, and its
            ' entity lists drive the bookkeeping below.
            Me.undo_AddedEnts.RemoveRange(Me.undoStack.CurrentRedoSet.RemovedEntities)

            Dim e As eEntity

            For Each e In Me.undoStack.CurrentRedoSet.AddedEntities
                ' A piece made earlier in this run comes back into the added list.
                If Me.undo_RemovedEnts.Contains(e) = True Then
                    Me.undo_RemovedEnts.Remove(e)
                Else
                    Me.undo_AddedEnts.Add(e, False)
                End If
            Next
        ElseIf cmd = "R"c Then
            ' The redo set is read before Redo is called, while it still describes the step about
            ' to be reapplied.
            Me.undo_AddedEnts.AddRange(Me.undoStack.CurrentRedoSet.RemovedEntities)

            Dim e As eEntity

            ' Same cancel-out rule as after a trim: an entity already counted as added drops out
            ' of added, otherwise it is listed as removed.
            For Each e In Me.undoStack.CurrentRedoSet.AddedEntities
                If Me.undo_AddedEnts.Contains(e) = False Then
                    Me.undo_RemovedEnts.Add(e, False)
                Else
                    Me.undo_AddedEnts.Remove(e)
                End If
            Next

            Me.undoStack.Redo("")
        End If
    End Sub

    ''' <summary>
    ''' Called when the inner boundary selection ends. With no boundary nothing can be trimmed or
    ''' extended, so the command fails at once; otherwise the boundaries are kept and picking of
    ''' entities to edit begins.
    ''' </summary>
    Protected Overridable Sub SelectBoundaries_TransactionEnded(e As TransactionArgs)
        'Selection is finished so resume modeless transaction.
        Me.Resume(False, False)
        Dim s As tSelector
        s = Me.CadPanel.Selector

        ' Resumed before either branch, since one ends the command and the other suspends it
        ' again.
        If s.SelectedBoundaries.Count = 0 Then
            Me.EndTransaction(TransactorResultEnum.Failed, "failed; no boundaries selected.")
            Exit Sub
        End If

        Me.boundaries.AddRange(s.SelectedBoundaries)
        Me.SetSelector()

    End Sub

    ''' <summary>
    ''' Called after each selector transaction for entities to edit, and drives the main loop.
    ''' Cancel or Enter finish the command; any other successful end applies one pick and restarts
    ''' the selector with this same callback, so picks keep coming until one of those finishing
    ''' cases.
    ''' </summary>
    Protected Overridable Sub SelectEntitiesToEdit_TransactionEnded(e As TransactionArgs)
        Dim s As tSelector
        ' The selector is taken from the arguments because its SelectionPreview and ActiveSelector
        ' describe the pick just made.
        s = CType(e.Transactor, tSelector)

        Me.Resume(False, False)

        Select Case e.Result
            Case TransactorResultEnum.Canceled
                ' Cancel after at least one change still counts as success, because those changes
                ' stay in the drawing and go to the undo set.
                If Me.entityModified = True Then
                    Me.EndTransaction(TransactorResultEnum.Successful, "successful.")
                Else
                    Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                End If

            Case TransactorResultEnum.Failed
                Me.EndTransaction(TransactorResultEnum.Failed, "failed; no entities were changed.")
            Case TransactorResultEnum.Successful
                ' Enter ends picking; it fails only when no pick changed anything.
                If s.ExitedByEnterKey = True Then
                    If Me.entityModified = True Then
                        Me.EndTransaction(TransactorResultEnum.Successful, "successful.")
                    Else
                        Me.EndTransaction(TransactorResultEnum.Failed, "failed; no entities were changed.")
                    End If
                    Exit Sub
                End If

                '*****************************************************************************
                'Get the correct set of entities for the trim or extend operation.
                '*****************************************************************************
                Dim removedEntities As List(Of eEntity)

                ' Same Shift test as FilterEditableEntities: Case Not isInTrimMode matches for
                ' trim mode without Shift and for extend mode with Shift.
                Select Case CBool((Control.ModifierKeys And Keys.Shift))
                    Case Not Me.isInTrimMode
                        '**************************************************************
                        'trim mode
                        '**************************************************************
                        Dim trimmables As List(Of eEntity)
                        Dim trimmables2 As List(Of eEntity)
                        Dim trimmer As IcTrim
                        Dim e1 As eEntity

                        trimmables = New List(Of eEntity)
                        removedEntities = New List(Of eEntity)

                        ' Each previewed entity is trimmed against all boundaries at the pick;
                        ' when Trim reports success, the entity is replaced by the pieces it
                        ' returned in trimmables2.
                        For Each e1 In s.SelectionPreview
                            ' The cast relies on the selector filter having let through only
                            ' IcTrim classes for this Shift state.
                            trimmer = CType(e1.EntityClass, IcTrim)
                            trimmables2 = New List(Of eEntity)

                            If trimmer.Trim(e1, Me.boundaries, _
                                            s.ActiveSelector, trimmables2) = True Then
                                removedEntities.Add(e1, False)
                                trimmables.AddRange(trimmables2)
                            End If

                        Next

                        ' Nothing changes unless at least one piece was made; removal and addition
                        ' are bracketed by one Open and Close of the entity list.
                        If trimmables.Count > 0 Then
                            Me.CadPanel.CurrentEntityList.Open()
                            Me.CadPanel.CurrentEntityList.RemoveRange(removedEntities)
                            Me.CadPanel.CurrentEntityList.AddRange(trimmables)
                            Me.CadPanel.CurrentEntityList.Close()

                            Me.CadPanel.Regen()
                            ' Example: trimming line L into A and B gives added {A, B} and removed
                            ' {L}; trimming A next into C gives added {B, C} and removed {L},
                            ' because A was made in this run and simply drops out of added.
                            Me.undo_AddedEnts.AddRange(trimmables)
                            For Each e1 In removedEntities
                                If Me.undo_AddedEnts.Contains(e1) = False Then
                                    Me.undo_RemovedEnts.Add(e1, False)
                                Else
                                    Me.undo_AddedEnts.Remove(e1)
                                End If
                            Next

                            ' The local stack gets this pick's gross change and a mark named after
                            ' the command, which is the step U and R move across.
                            Me.undoStack.CurrentUndoSet.AddAdded(trimmables)
                            Me.undoStack.CurrentUndoSet.AddRemoved(removedEntities)
                            Me.undoStack.PlaceUndoMark(Me.Name)

                            Me.entityModified = True
                        End If

                    Case Else
                        '**************************************************************
                        'extend mode
                        '**************************************************************
                        Dim xSegment As eEntity.ExtentableSegment
                        Dim extendables As List(Of eEntity.ExtentableSegment)
                        Dim extender As IcExtend
                        Dim e1 As eEntity

                        extendables = New List(Of eEntity.ExtentableSegment)

                        For Each e1 In s.SelectionPreview
                            ' Entities whose class is not IcExtend are skipped; one extender may
                            ' add several segments to the list.
                            extender = TryCast(e1.EntityClass, IcExtend)

                            If extender IsNot Nothing Then
                                extender.GetExtendableSegments(e1, extendables)
                            End If
                        Next

                        Me.CadPanel.CurrentEntityList.Open()

                        'set selected entities as extendables.

                        Dim undoArgs As UndoEntityChangeArgs
                        For Each xSegment In extendables
                            ' Undo arguments are captured before Extend changes the entity, so the
                            ' panel's undo set can restore the state from before this pick.
                            undoArgs = xSegment.Entity.EntityClass.GetUndoArgs(xSegment.Entity)

                            ' Extend also records its own changes on the local undo stack; only
                            ' segments it reports as successful count as a change here.
                            If tTrimExtend.Extend(Me.CadPanel, Me.undoStack, xSegment, Me.boundaries, s.ActiveSelector) = True Then
                                Me.entityModified = True

                                Me.CadPanel.UndoStack.CurrentUndoSet.AddModified(xSegment.Entity, undoArgs)
                            End If
                        Next

                        Me.CadPanel.CurrentEntityList.Close()
                        Me.CadPanel.Regen()
                        ' One mark covers every segment extended by this pick.
                        Me.undoStack.PlaceUndoMark(Me.Name)
                End Select
                '*****************************************************************************

                Me.Suspend()

                ' The same selector is restarted with the same filter, mode and callback, which is
                ' what makes picking repeat until Enter or cancel.
                With s
                    .EntityFilter = New EntityFilter(AddressOf Me.FilterEditableEntities)
                    .SelectionMode = tSelector.SelectionModeEnum.DrawAndPreview

                    .BeginTransaction( _
                      New TransactionArgs(Me, _
                                          AddressOf Me.SelectEntitiesToEdit_TransactionEnded,
                                          Nothing, True, True))
                End With

        End Select
    End Sub

    ''' <summary>
    ''' Shared way into picking entities to edit, reached both from preselected boundaries and after
    ''' boundary selection; setting isSelectingEditables here is what enables the U command.
    ''' </summary>
    Private Sub SetSelector()
        Me.Suspend()

        Dim s As tSelector
        s = Me.CadPanel.Selector

        ' Clears the selection so the boundary selection does not carry over into the picks.
        Me.CadPanel.DeselectEntities(False)

        If Me.isInTrimMode = True Then
            Me.SetConsolePrompt("Select entities to be trimmed: ")
        Else
            Me.SetConsolePrompt("Select entities to be extended: ")
        End If

        s.EntityFilter = New EntityFilter(AddressOf Me.FilterEditableEntities)
        s.SelectionMode = tSelector.SelectionModeEnum.DrawAndPreview
        Me.isSelectingEditables = True

        s.BeginTransaction( _
          New TransactionArgs(Me, _
                              AddressOf Me.SelectEntitiesToEdit_TransactionEnded,
                              Nothing, True, True))
    End Sub

    ''' <summary>
    ''' Moves one or both ends of a segment to the nearest boundary crossing beyond that end. It
    ''' finds where the selector hits the segment, turns those hits into the end or ends to open,
    ''' then collects the crossings of the segment's extension with every boundary and takes the
    ''' nearest one past each open end. Each move is wrapped in Open and Close and recorded on us;
    ''' it returns False when the pick misses, no end opens or no crossing exists.
    ''' </summary>
    Protected Shared Function Extend(cp As CadPanel, us As UndoStack,
                                     xSegment As eEntity.ExtentableSegment, _
                                     boundaries As List(Of BoundarySegment), _
                                     s As sSelector) As Boolean
        '*****************************************************************************
        'extend xEntity to the selected boundaries.
        '*****************************************************************************
        Dim openFrom As Boolean
        Dim openTo As Boolean
        Dim r As Integer
        Dim p1 As Vector2d = Nothing
        Dim onPoints() As Vector2d = Nothing
        Dim pickZone As New List(Of Vector2d)

        Dim crossingPoints As New List(Of Vector2d)
        Dim stackedPs As New List(Of Double)

        '*****************************************************************************
        'first pick points on linear xEntity to be extended.
        '*****************************************************************************
        Dim selPoints As New List(Of Vector2d)

        'Determine if xEntity is close enough to the selection pt.
        Dim r0 As Double = 0.0#
        ' Only a point pick has a tolerance: the pick zone radius, widened by the thickness of
        ' linear entities; box and line selectors keep zero.
        If s.SelectorType = SelectorTypeEnum.Point Then
            r0 = cp.CursorCP.PickZoneRadiusWCS
            If GetType(IeLinear).IsAssignableFrom(xSegment.Entity.GetType) Then
                r0 += CType(xSegment.Entity, IeLinear).Thickness
            End If
        End If

        ' Both start at the midpoint 0.5; for OneWayBySelector, t01 ends as the smallest hit
        ' parameter not above 0.5 and t02 as the largest not below 0.5.
        Dim t01 As Double = 0.5
        Dim t02 As Double = 0.5
        Dim undoArgs As UndoEntityChangeArgs
        Dim cPoint As Vector2d

        If xSegment.SegmentType = eEntity.ExtentableSegment.TypeEnum.Arc Then
            Dim aData As ArcData = xSegment.ArcData

            '*****************************************************************************
            'determine all points on arc that are located in the selection window
            '*****************************************************************************
            ArcData.Update(aData)

            'Find all intersection points and figure out
            'a point where arc will be extended to.

            Select Case s.SelectorType
                Case SelectorTypeEnum.Box
                    With CType(s, sWindowBox)
                        If Box.Intersects _
                          (CType(s, sWindowBox), aData.Center, _
                           aData.Radius, aData.StartAngle, aData.SweepAngle, _
                           pickZone, 0.000001, False) = True Then
                            selPoints.AddRange(pickZone)
                        End If
                    End With
                Case SelectorTypeEnum.Line
                    With CType(s, sCrossingLine)
                        If Vector2d.Intersection(.Point0, .Point1, _
                                                 OnSegmentOptionEnum.IncludingEnds,
                                                 aData.Center, aData.Radius, aData.StartAngle, aData.SweepAngle,
                                                 OnSegmentOptionEnum.IncludingEnds, onPoints, 0.000001, 0.000001) = _
                                                 IntersectionResult.Point Then
                            selPoints.AddRange(onPoints)
                        End If
                    End With
                Case SelectorTypeEnum.Point
                    With CType(s, sPickPoint)
                        If Vector2d.OnArc(.PointWCS, aData.Center, _
                                          aData.Radius, aData.StartAngle, aData.SweepAngle, _
                                          False, p1, cp.CursorCP.PickZoneRadiusWCS, 0.000001) = True Then
                            selPoints.Add(p1, False)
                        End If
                    End With
            End Select

            ' No hit on the arc means the pick did not touch this segment.
            If selPoints.Count = 0 Then Return False
            '*****************************************************************************

            For Each cPoint In selPoints
                Dim t1 As Double
                ' The angle from the start point to the hit, measured in the sweep's direction and
                ' divided by the sweep, puts the start at 0, the end at 1 and the middle at 0.5.
                t1 = Vector2d.Angle(aData.Point0 - aData.Center, _
                                    cPoint - aData.Center, aData.SweepAngle > 0.0#) / aData.SweepAngle

                ' OneWayBySelector only collects the extreme hits. Other modes open the To end for
                ' any hit past the middle, and only BothWays can also open the From end for a hit
                ' before it; a hit at exactly 0.5 opens neither.
                Select Case xSegment.ExtendAllowed
                    Case eEntity.ExtentableSegment.ExtendAllowedEnum.OneWayBySelector
                        t01 = Math.Min(t1, t01)
                        t02 = Math.Max(t1, t02)
                    Case Else
                        'Select closest end of arc and store selection point.
                        If t1 > 0.5 Then openTo = True
                        If xSegment.ExtendAllowed = eEntity.ExtentableSegment.ExtendAllowedEnum.BothWays Then
                            If t1 < 0.5 Then openFrom = True
                        End If

                        ' Stops early once nothing more can be opened: both ends are open, or To
                        ' is open and the mode cannot open From.
                        If openTo = True Then
                            If openFrom = True Then
                                Exit For
                            Else
                                If xSegment.ExtendAllowed <> eEntity.ExtentableSegment.ExtendAllowedEnum.BothWays Then
                                    Exit For
                                End If
                            End If
                        End If
                End Select
            Next

            ' Opens the end nearer the hits. Hits at 0.2 and 0.3 give t01 0.2 and t02 0.5, and 0.2
            ' < 0.5 opens From; a single hit at 0.9 gives t01 0.5 and t02 0.9, and 0.5 < 0.1
            ' fails, so To opens.
            If xSegment.ExtendAllowed = eEntity.ExtentableSegment.ExtendAllowedEnum.OneWayBySelector Then
                If t01 < 1.0# - t02 Then
                    openFrom = True
                Else
                    openTo = True
                End If
            End If

            ' Outside BothWays and OneWayBySelector, hits only before the middle open no end, and
            ' the segment is left as it is.
            If openTo = False AndAlso openFrom = False Then Return False

            '*****************************************************************************
            'find all intersection points to selected arc.
            '*****************************************************************************
            Dim b1 As BoundarySegment
            ' The arc is intersected as extended, while arc and line boundaries count only within
            ' their own ends and circle boundaries count in full.
            For Each b1 In boundaries

                Select Case b1.SegmentType
                    Case BoundarySegment.TypeEnum.Arc
                        If Vector2d.Intersection _
                          (aData.Center, aData.Radius, aData.StartAngle, aData.SweepAngle, OnSegmentOptionEnum.Extend, _
                           b1.Point0, b1.Radius, b1.StartAngle, b1.SweepAngle, OnSegmentOptionEnum.IncludingEnds, onPoints, 0.000001, 0.000001) = IntersectionResult.Point Then
                            crossingPoints.AddRange(onPoints)
                        End If

                    Case BoundarySegment.TypeEnum.Circle
                        If Vector2d.Intersection _
                          (b1.Point0, b1.Radius, _
                           aData.Center, aData.Radius, aData.StartAngle, aData.SweepAngle, OnSegmentOptionEnum.Extend, onPoints, 0.000001, 0.000001) = IntersectionResult.Point Then
                            crossingPoints.AddRange(onPoints)
                        End If

                    Case BoundarySegment.TypeEnum.Line
                        If Vector2d.Intersection _
                          (b1.Point0, b1.Point1, OnSegmentOptionEnum.IncludingEnds, _
                           aData.Center, aData.Radius, aData.StartAngle, aData.SweepAngle, OnSegmentOptionEnum.Extend, onPoints, 0.000001, 0.000001) = IntersectionResult.Point Then
                            crossingPoints.AddRange(onPoints)
                        End If
                End Select
            Next

            'no crossing points were found to trim arc.
            If crossingPoints.Count = 0 Then Return False

            'comparer that computes the position of each
            'crossing point along the arc we are extending.
            Dim comparer As Vector2d.ArcPositionComparer = New Vector2d.ArcPositionComparer(aData.Center, aData.Radius, aData.StartAngle, aData.SweepAngle)
            ' On the arc's scale a parameter below 0 lies before the start and one above 1 past
            ' the end. The lookups below index crossingPoints with the index of stackedPs, so the
            ' two lists must stay in the same order after sorting.
            stackedPs.AddRange(comparer.Parameterize(crossingPoints.ToArray))
            stackedPs.SortStacked(crossingPoints)

            'select transformed point, closest to arc Point1; then extend.
            If openTo = True Then
                p1 = Nothing

                ' Ascending scan: the first parameter above 1 is the nearest crossing past the
                ' end. For -0.4, 0.3, 1.2 and 1.8 this takes 1.2, and crossings inside the arc are
                ' ignored.
                For r = 0 To stackedPs.Count - 1
                    If stackedPs(r) > 1.0# Then
                        p1 = crossingPoints(r)
                        Exit For
                    End If
                Next

                If p1 IsNot Nothing Then
                    undoArgs = xSegment.Entity.EntityClass.GetUndoArgs(xSegment.Entity)

                    ' The end moves only between Open and Close; if Close returns False, the
                    ' captured arguments restore the entity and the second Close ends the edit
                    ' without recording anything.
                    xSegment.Entity.Open()
                    Vector2d.Assign(p1, xSegment.ToPoint)
                    If xSegment.Entity.Close("") = True Then
                        us.CurrentUndoSet.AddModified(xSegment.Entity, undoArgs)
                    Else
                        undoArgs.Undo()
                        xSegment.Entity.Close("")
                    End If
                End If
            End If

            'select transformed point, closest to arc Point0; then extend.
            ArcData.Update(aData)
            ' After the To end may have moved, the arc data is refreshed and the sorted parameters
            ' are rebuilt before the From crossing is chosen.
            stackedPs.Clear()
            stackedPs.AddRange(comparer.Parameterize(crossingPoints.ToArray))
            stackedPs.SortStacked(crossingPoints)

            If crossingPoints.Count > 0 Then
                If openFrom = True Then
                    p1 = Nothing

                    ' Descending scan: the first parameter below 0 is the nearest crossing before
                    ' the start; for -0.9, -0.4 and 1.2 it takes -0.4.
                    For r = stackedPs.Count - 1 To 0 Step -1
                        If stackedPs(r) < 0.0# Then
                            p1 = crossingPoints(r)
                            Exit For
                        End If
                    Next

                    If p1 IsNot Nothing Then
                        undoArgs = xSegment.Entity.EntityClass.GetUndoArgs(xSegment.Entity)

                        xSegment.Entity.Open()
                        Vector2d.Assign(p1, xSegment.FromPoint)

                        If xSegment.Entity.Close("") = True Then
                            us.CurrentUndoSet.AddModified(xSegment.Entity, undoArgs)
                        Else
                            undoArgs.Undo()
                            xSegment.Entity.Close("")
                        End If
                    End If
                End If
            End If

        Else
            '*****************************************************************************
            'determine all points on linear segment that are located in the selection window
            '*****************************************************************************

            'Find all intersection points and figure out
            'a point where linear segment will be extended to.
            Select Case s.SelectorType
                Case SelectorTypeEnum.Box
                    With CType(s, sWindowBox)
                        If Box.Intersects _
                          (CType(s, sWindowBox), xSegment.FromPoint, _
                           xSegment.ToPoint, pickZone, 0.000001, False) = True Then
                            selPoints.AddRange(pickZone)
                            ' The shared pickZone list is emptied once its points are copied.
                            pickZone.Clear()
                        End If
                    End With
                Case SelectorTypeEnum.Line
                    With CType(s, sCrossingLine)
                        If Vector2d.Intersection _
                          (.Point0, .Point1, OnSegmentOptionEnum.IncludingEnds, _
                           xSegment.FromPoint, xSegment.ToPoint, _
                           OnSegmentOptionEnum.IncludingEnds, p1, 0.000001) = IntersectionResult.Point Then
                            selPoints.Add(p1, False)
                        End If
                    End With
                Case SelectorTypeEnum.Point
                    With CType(s, sPickPoint)
                        ' Only the point selector uses r0, so thickness widens point picks alone.
                        If Vector2d.OnSegment _
                          (.PointWCS, xSegment.FromPoint, xSegment.ToPoint, p1, _
                           r0) = True Then
                            selPoints.Add(p1, False)
                        End If
                    End With
            End Select

            If selPoints.Count = 0 Then
                Return False

            Else
                Dim selD As Double
                Dim t1 As Double

                selD = Vector2d.Distance( _
                                  xSegment.FromPoint, xSegment.ToPoint)


                For Each cPoint In selPoints
                    ' The unsigned distance from FromPoint over the segment length puts hits along
                    ' the segment between 0 at FromPoint and 1 at ToPoint; the rules below match
                    ' those of the arc branch.
                    t1 = Vector2d.Distance(xSegment.FromPoint, _
                                           cPoint) / selD

                    Select Case xSegment.ExtendAllowed
                        Case eEntity.ExtentableSegment.ExtendAllowedEnum.OneWayBySelector
                            t01 = Math.Min(t1, t01)
                            t02 = Math.Max(t1, t02)
                        Case Else
                            'Select closest end of segment and store selection point.
                            If t1 > 0.5 Then openTo = True
                            If xSegment.ExtendAllowed = eEntity.ExtentableSegment.ExtendAllowedEnum.BothWays Then
                                If t1 < 0.5 Then openFrom = True
                            End If

                            If openTo = True Then
                                If openFrom = True Then
                                    Exit For
                                Else
                                    If xSegment.ExtendAllowed <> eEntity.ExtentableSegment.ExtendAllowedEnum.BothWays Then
                                        Exit For
                                    End If
                                End If
                            End If
                    End Select
                Next

                If xSegment.ExtendAllowed = eEntity.ExtentableSegment.ExtendAllowedEnum.OneWayBySelector Then
                    ' Same choice as for the arc: the end nearer the extreme hits opens.
                    If t01 < 1.0# - t02 Then
                        openFrom = True
                    Else
                        openTo = True
                    End If
                End If

                If openTo = False AndAlso openFrom = False Then Return False

                '*****************************************************************************
                'find all intersection points to select crossable.
                '*****************************************************************************
                Dim b1 As BoundarySegment

                ' The segment is intersected as an extended line; line and arc boundaries count
                ' only within their ends, circle boundaries in full.
                For Each b1 In boundaries

                    Select Case b1.SegmentType
                        Case BoundarySegment.TypeEnum.Arc
                            If Vector2d.Intersection _
                              (xSegment.FromPoint, xSegment.ToPoint, OnSegmentOptionEnum.Extend, _
                               b1.Point0, b1.Radius, b1.StartAngle, b1.SweepAngle, OnSegmentOptionEnum.IncludingEnds, onPoints, 0.000001, 0.000001) = _
                               IntersectionResult.Point Then
                                crossingPoints.AddRange(onPoints)
                            End If
                        Case BoundarySegment.TypeEnum.Circle
                            If Vector2d.Intersection _
                              (xSegment.FromPoint, xSegment.ToPoint, _
                                b1.Point0, b1.Radius, OnSegmentOptionEnum.Extend, onPoints, 0.000001) = _
                                IntersectionResult.Point Then
                                crossingPoints.AddRange(onPoints)
                            End If
                        Case BoundarySegment.TypeEnum.Line
                            If Vector2d.Intersection _
                              (xSegment.FromPoint, xSegment.ToPoint, OnSegmentOptionEnum.Extend, _
                               b1.Point0, b1.Point1, OnSegmentOptionEnum.IncludingEnds, p1, 0.000001) = _
                               IntersectionResult.Point Then
                                crossingPoints.Add(p1, False)
                            End If
                    End Select
                Next

                'no crossing points were found to extend segment.
                If crossingPoints.Count = 0 Then Return False

                'comparer that computes the distance from starting
                'point to each point on a linear segment we are extending.
                Dim comparer As Vector2d.LinearComparer = New Vector2d.LinearComparer(xSegment.FromPoint, xSegment.ToPoint)

                ' The choice below treats parameters above 1 as past ToPoint and below 0 as before
                ' FromPoint, with crossingPoints kept in the same order as stackedPs.
                stackedPs.AddRange(comparer.Parameterize(crossingPoints.ToArray))
                stackedPs.SortStacked(crossingPoints)

                'select transformed point, closest to segment end point; then extend.
                stackedPs.SortStacked(crossingPoints)

                If openTo = True Then
                    p1 = Nothing

                    ' The first parameter above 1 in ascending order is the nearest crossing past
                    ' ToPoint.
                    For r = 0 To stackedPs.Count - 1
                        If stackedPs(r) > 1.0# Then
                            p1 = crossingPoints(r)
                            Exit For
                        End If
                    Next

                    If p1 IsNot Nothing Then
                        undoArgs = xSegment.Entity.EntityClass.GetUndoArgs(xSegment.Entity)

                        xSegment.Entity.Open()
                        Vector2d.Assign(p1, xSegment.ToPoint)
                        If xSegment.Entity.Close("") = True Then
                            us.CurrentUndoSet.AddModified(xSegment.Entity, undoArgs)
                        Else
                            undoArgs.Undo()
                            xSegment.Entity.Close("")
                        End If
                    End If
                End If

                If openFrom = True Then
                    p1 = Nothing

                    ' Uses the parameters worked out before the To end moved; the first one below
                    ' 0, scanning down, is the nearest crossing before FromPoint.
                    For r = stackedPs.Count - 1 To 0 Step -1
                        If stackedPs(r) < 0.0# Then
                            p1 = crossingPoints(r)
                            Exit For
                        End If
                    Next

                    If p1 IsNot Nothing Then
                        undoArgs = xSegment.Entity.EntityClass.GetUndoArgs(xSegment.Entity)

                        xSegment.Entity.Open()
                        Vector2d.Assign(p1, xSegment.FromPoint)

                        If xSegment.Entity.Close("") = True Then
                            us.CurrentUndoSet.AddModified(xSegment.Entity, undoArgs)
                        Else
                            undoArgs.Undo()
                            xSegment.Entity.Close("")
                        End If
                    End If
                End If
            End If
        End If

        Return True
    End Function

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            ' A fixed category number reported through ItCommand.
            Return 6
        End Get
    End Property

    ''' <summary>
    ''' Default command names; the constructor replaces them to match the mode.
    ''' </summary>
    Private lCommands As String() = {"Extend", "ex"}
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return Me.lCommands
        End Get
    End Property

    Private lEnabled As Boolean = True
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return Me.lEnabled
        End Get
        Set(value As Boolean)
            ' EnabledChanged is raised on every set, even when the value stays the same.
            Me.lEnabled = value
            RaiseEvent EnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon() As Bitmap Implements ItCommand.Icon
        Get
            ' The icon depends on the mode alone, like TipText.
            If Me.isInTrimMode = True Then
                Return My.Resources.Icon_Trim
            End If

            Return My.Resources.Icon_Extend
        End Get
    End Property

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            If Me.isInTrimMode = True Then
                Return "Trim entities using selected boundaries."
            End If

            Return "Extend entities to selected boundaries."
        End Get
    End Property

End Class
