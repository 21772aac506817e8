''' <summary>
''' Runs an interactive Move, Mirror, Rotate or Scale edit on the current selection, with the mode
''' chosen by each subclass. BeginTransaction drops locked entities from the selection; if nothing
''' usable is left, it suspends itself and runs the panel's selector. Either way,
''' Selector_TransactionEnded checks the result and clones the selection into entityShadows. The
''' first entered point fixes the base point and hooks the tracking point, so each validated move
''' reshapes the shadows through UpdateEntities. The next point either applies the shadows to the
''' originals and ends, or in copy mode adds them as new entities, records them for undo and clones
''' afresh for another copy.
''' </summary>
Public Class tEdit

    Inherits tTransactorConstrained
    ''' <summary>
    ''' When set, transforms act on the selected grips rather than on whole entities, a grip
    ''' selection is required to proceed, and grip shadows are drawn. EndTransaction clears it, so
    ''' subclasses must set it again before each start.
    ''' </summary>
    Protected editSelectedGrips As Boolean

    Public Enum EditModeEnum
        Move = 1
        Mirror = 2
        Rotate = 3
        Scale = 4
    End Enum

    ''' <summary>
    ''' Records the entities added by one committed copy, so that U can remove exactly that batch
    ''' again.
    ''' </summary>
    Public Class UndoArgs
        Public EntityChildren As IEnumerable(Of eEntity)

        Public Sub New(ByVal children As IEnumerable(Of eEntity))
            Me.EntityChildren = children
        End Sub
    End Class


    Private editMode As EditModeEnum

    ''' <summary>
    ''' Holds the working clones of the selected entities and grips; transforms are applied to these
    ''' and reach the drawing only when emancipated.
    ''' </summary>
    Private entityShadows As EntityShadows

    Private getRefAngle As tGetAngle
    Private getRefScale As tGetDistance

    ''' <summary>
    ''' True when the selection was made by this command's own selector run, so EndTransaction
    ''' deselects it on exit; a selection the user brought in is left selected.
    ''' </summary>
    Private hasPostSelected As Boolean

    ''' <summary>
    ''' Copy mode: a valid point adds transformed copies and keeps the command running, instead of
    ''' editing the originals and ending.
    ''' </summary>
    Protected multiple As Boolean
    ''' <summary>
    ''' Divisor for the scale factor; it stays 1.0 until R sets a positive reference, so by default
    ''' the factor equals the cursor distance.
    ''' </summary>
    Private refScale As Double = 1.0
    ''' <summary>
    ''' Holds one entry per committed copy batch; its count also decides AllowPreviousPoint, whether
    ''' Escape or Enter reports success, and the "so far" count in the status.
    ''' </summary>
    Private undoArgsList As Stack(Of UndoArgs)
    ''' <summary>
    ''' Set by UpdateEntities; HandleEnteredData commits only when the last update produced a usable
    ''' transform.
    ''' </summary>
    Private updateValid As Boolean

    Public Sub New(ByVal cp As CadPanel,
                   ByVal name As String,
                   ByVal mode As EditModeEnum)


        MyBase.New(cp, name)

        Me.undoArgsList = New Stack(Of tEdit.UndoArgs)()
        Me.entityShadows = New EntityShadows(cp)

        Me.editMode = mode
        Me.lMonitorSelected = True

        ' Only Rotate and Scale create a sub-transactor, so getRefAngle and getRefScale stay
        ' Nothing in the other modes; every use of them is guarded by the mode.
        Select Case mode
            Case EditModeEnum.Rotate
                Me.getRefAngle = New tGetAngle(cp)
            Case EditModeEnum.Scale
                Me.getRefScale = New tGetDistance(cp)
        End Select


    End Sub

    ''' <summary>
    ''' A previous point may be reused only before any copy has been committed.
    ''' </summary>
    Public Overrides ReadOnly Property AllowPreviousPoint() As Boolean
        Get
            Return Me.undoArgsList.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' Accepts C always, U once a base point exists, G only while grips are selected, and R only in
    ''' Rotate or Scale mode.
    ''' </summary>
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            Return cmd = "C"c _
                OrElse (Me.HasBasePoint() AndAlso cmd = "U"c) _
                OrElse (cmd = "G"c AndAlso Me.CadPanel.SelectedGrips.Count > 0) _
                OrElse (Me.editMode = EditModeEnum.Scale AndAlso cmd = "R"c) _
                OrElse (Me.editMode = EditModeEnum.Rotate AndAlso cmd = "R"c)
        End Get
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

        MyBase.BeginTransaction(e)

        ' Count taken before filtering, compared afterwards to report entities that the unlock
        ' filter removed.
        Dim n As Integer = Me.CadPanel.SelectedEntityCount

        'If the entity filter is active then need to deselect
        'prohibited entities.

        Me.CadPanel.DeselectByFilterCurrentSelection(
            New EntityFilter(AddressOf CadPanel.FilterEntityUnlocked), False)

        ' A selector run is needed when nothing usable remains, or when grip editing is on but no
        ' grips are selected.
        If (Me.CadPanel.SelectedEntityCount = 0 _
           OrElse (Me.editSelectedGrips _
               AndAlso Me.CadPanel.SelectedGrips.Count = 0)) Then


            'The entity and grip selector will not pick already
            'selected entities and grips.

            Me.Suspend()

            With Me.CadPanel.Selector

                'Selection mode can be entity and grip.

                .SelectionMode = tSelector.SelectionModeEnum.GripsAndEntities
                Me.hasPostSelected = True

                'Filter are not permitted on grip selections so need
                'to filter on entity selections; this only needs to
                'be done when only entity selection has been enabled
                'but is harmless in the grips and entity case.

                If Me.editSelectedGrips AndAlso
                    Me.CadPanel.SelectedEntityCount > 0 Then
                    .EntityFilter = New EntityFilter(AddressOf Me.FilterPreviouslySelectedEntities)
                Else
                    .EntityFilter = New EntityFilter(AddressOf CadPanel.FilterEntityUnlocked)
                End If

                Me.SetPrompts(True)
                .BeginTransaction(New TransactionArgs(Me,
                                                   AddressOf Me.Selector_TransactionEnded, Nothing))

                ' The selector now owns the status line, so the filtering notice is appended
                ' there.
                If n <> Me.CadPanel.SelectedEntityCount Then
                    .AppendStatusMessage("Some entities were filtered out.")
                    .ResetStatus()
                End If

            End With

        Else

            If Not n = Me.CadPanel.SelectedEntityCount Then
                Me.AppendStatusMessage("Some entities were filtered out.")
            End If

            Me.SetPrompts(False)
            Me.CadPanel.Refresh()

            Me.hasPostSelected = False

            ' Passing Nothing tells Selector_TransactionEnded that no suspend happened, so it
            ' skips Resume.
            Me.Selector_TransactionEnded(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Turns the current shadow children into real entities and pushes them as one undo batch
    ''' before adding them to the open entity list, so U can later remove the same set.
    ''' </summary>
    Protected Shared Sub CommitCopiedEntities(ByVal t As tEdit)

        Dim c As IEnumerable(Of eEntity) = t.entityShadows.Emancipate(EntityShadows.MatchTypeEnum.Children)

        t.undoArgsList.Push(New tEdit.UndoArgs(c))

        With t.CadPanel.CurrentEntityList
            .Open()
            .AddRange(c)
            .Close()
        End With

    End Sub

    Protected Friend Overrides Sub DrawTemp(ByVal g As Graphics)

        MyBase.DrawTemp(g)

        ' Child shadows are drawn only after the base point exists, since no transform has been
        ' applied before that.
        If Me.HasBasePoint() Then
            Me.entityShadows.DrawChildren(g, Me.CadPanel)
        End If

        If Me.editSelectedGrips Then
            Me.entityShadows.DrawGrips(g, Me.CadPanel)
        End If

    End Sub

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)

        ' The handler is removed first, so the tracking point stops driving UpdateEntities once
        ' the command's state is cleared.
        If HasTrackingPoint() Then RemoveHandler Me.TrackingPoint.Validated,
            AddressOf Me.TrackingPoint_Validated

        Me.entityShadows.Clear()
        Me.editSelectedGrips = False
        Me.multiple = False
        Me.undoArgsList.Clear()

        Me.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.None

        ' The reference angle and reference scale return to neutral values, so the next run of the
        ' same command starts fresh.
        Select Case Me.editMode
            Case EditModeEnum.Rotate
                Me.ReferenceAngle = 0.0
                Me.getRefAngle.DefaultValue = 0.0

            Case EditModeEnum.Scale
                Me.refScale = 1.0
                Me.getRefScale.DefaultValue = 0.0

        End Select


        ' Only a selection made inside this command is dropped here.
        If Me.hasPostSelected Then Me.CadPanel.DeselectEntities(True)
        Me.hasPostSelected = False

        MyBase.EndTransaction(result, returnMessage)
    End Sub

    ''' <summary>
    ''' Used as the selector filter in grip mode when entities are already selected: only those
    ''' already-selected, unlocked entities can be picked.
    ''' </summary>
    Private Function FilterPreviouslySelectedEntities(ByVal e As eEntity) As Boolean
        Return e.IsSelected AndAlso CadPanel.FilterEntityUnlocked(e)
    End Function

    ''' <summary>
    ''' Rebuilds the shadows from the panel's selected grips and entities. It is called once the
    ''' selection is confirmed and again after each committed copy, so the next point makes a fresh
    ''' copy.
    ''' </summary>
    Protected Shared Sub GetClones(ByVal t As tEdit)

        t.entityShadows.Clear()

        t.entityShadows.AddGrips(t.CadPanel.SelectedGrips)
        t.entityShadows.AddEntities(t.CadPanel.SelectedEntities)

    End Sub

    ''' <summary>
    ''' On success the picked angle becomes the reference angle; on cancel or failure the old one
    ''' stays. Either way, the Angle cursor mode is restored, the command resumes, and the cursor's
    ''' constrained location is re-synced with the tracking point.
    ''' </summary>
    Private Sub GetRefAngle_TransactionEnded(ByVal e As TransactionArgs)

        If e.Result = TransactorResultEnum.Successful Then
            Me.ReferenceAngle = Me.getRefAngle.ReturnValue

        End If

        Me.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Angle
        Me.Resume(True, True)

        If Me.HasTrackingPoint() Then
            MainClassLibrary.Vector2d.Assign(Me.CadPanel.CursorCP.ConstrainedLocation, Me.TrackingPoint)
        End If

        Me.SetPrompts(False)

    End Sub

    Private Sub GetRefScale_TransactionEnded(ByVal e As TransactionArgs)

        If e.Result = TransactorResultEnum.Successful Then
            ' A zero or negative reference is rejected with a warning and refScale keeps its
            ' previous positive value, which keeps the division in UpdateEntities defined.
            If Me.getRefScale.ReturnValue > 0.0 Then
                Me.refScale = Me.getRefScale.ReturnValue
            Else
                MessageBox.Show(Me.CadPanel, "Invalid: reference distance must be greater than zero.",
                    "Invalid Reference Scale", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        End If

        Me.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Distance
        Me.Resume(True, True)

        If Me.HasTrackingPoint() Then
            MainClassLibrary.Vector2d.Assign(Me.CadPanel.CursorCP.ConstrainedLocation, Me.TrackingPoint)
        End If

        Me.SetPrompts(False)

    End Sub


    ''' <summary>
    ''' Escape and Enter behave the same: if any copy has been committed the command ends as
    ''' successful so those copies are kept, otherwise it ends as canceled.
    ''' </summary>
    Protected Friend Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)

        Select Case e.Control
            Case ConsoleControlEnum.Escape
                If undoArgsList.Count > 0 Then
                    Me.EndTransaction(TransactorResultEnum.Successful, "successful.")
                Else
                    Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                End If

            Case ConsoleControlEnum.Enter
                If undoArgsList.Count > 0 Then
                    Me.EndTransaction(TransactorResultEnum.Successful, "successful.")
                Else
                    Me.EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                End If

        End Select

    End Sub

    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)

        If cmd = "C"c Then
            ' Toggling copy mode only changes how the next valid point is committed; the prompts
            ' are rebuilt to match.
            Me.multiple = Not Me.multiple
            Me.SetPrompts(False)

        ElseIf cmd = "G"c Then
            Me.editSelectedGrips = Not Me.editSelectedGrips
            ' With a base point already set, the shadows are reset and the current transform is
            ' re-applied, so the preview switches between grips and whole entities at once.
            If Me.HasBasePoint() Then
                Me.entityShadows.ResetChildren()
                Me.UpdateEntities()
            End If

            Me.SetPrompts(False)

        ElseIf cmd = "R"c Then
            If Me.editMode = EditModeEnum.Rotate Then
                Me.Suspend()
                MyBase.lConsolePrompt = "Set reference angle: "
                Me.getRefAngle.BeginTransaction(New TransactionArgs(Me,
                                            AddressOf Me.GetRefAngle_TransactionEnded, Nothing))

            ElseIf Me.editMode = EditModeEnum.Scale Then

                Me.Suspend()
                MyBase.lConsolePrompt = "Set reference scale: "
                ' The current reference is offered as the default, so accepting it keeps the value
                ' unchanged.
                Me.getRefScale.DefaultValue = Me.refScale
                Me.getRefScale.BeginTransaction(New TransactionArgs(Me,
                                              AddressOf Me.GetRefScale_TransactionEnded, Nothing))

            End If

        ElseIf cmd = "U"c Then

            ' In copy mode with committed batches, U removes the most recent batch from the
            ' drawing and refreshes the preview. Otherwise it drops the base and tracking points
            ' so the first point can be picked again.
            If Me.multiple AndAlso Me.undoArgsList.Count > 0 Then
                Dim u As UndoArgs = Me.undoArgsList.Pop()

                With Me.CadPanel.CurrentEntityList
                    .Open()
                    .RemoveRange(u.EntityChildren)
                    .Close()
                End With

                Me.UpdateEntities()
                Me.CadPanel.Regen()

            Else

                ' The handler has to be detached before TrackingPoint is set to Nothing, because
                ' it is attached to that object.
                RemoveHandler Me.TrackingPoint.Validated, AddressOf TrackingPoint_Validated

                Me.TrackingPoint = Nothing
                Me.BasePoint = Nothing

                Me.SetPrompts(False)

            End If

        End If

    End Sub

    Protected Friend Overrides Sub HandleEnteredData()

        If Me.HasBasePoint Then

            ' The transform is recomputed for the entered point before updateValid is checked, so
            ' a rejected scale factor leaves the command waiting for another point.
            Me.UpdateEntities()

            If Me.updateValid Then
                If Me.multiple Then
                    Me.Suspend()
                    tEdit.CommitCopiedEntities(Me)
                    Me.Resume(False, False)
                    ' Fresh clones let the next point produce another copy from the original
                    ' selection.
                    tEdit.GetClones(Me)
                Else

                    Me.Suspend()

                    With Me.CadPanel.CurrentEntityList
                        .Open()
                        ' Emancipating the parents applies the shadow state to the original
                        ' entities inside the open entity list, instead of adding copies.
                        Me.entityShadows.Emancipate(EntityShadows.MatchTypeEnum.Parents)
                        .Close()
                    End With

                    Me.EndTransaction(TransactorResultEnum.Successful, "successful.")
                    ' Return skips SetPrompts, since the transaction has already ended.
                    Return
                End If
            End If
        Else
            ' The first point becomes both the tracking point and the base point; the base is a
            ' clone, so moving the tracker leaves the base where it is.
            Me.TrackingPoint = Me.CadPanel.CursorCP.ReturnLocation
            Me.BasePoint = Me.TrackingPoint.Clone

            AddHandler Me.TrackingPoint.Validated, AddressOf TrackingPoint_Validated

            If Me.editMode = EditModeEnum.Rotate Then
                ' Rotate and Scale switch the cursor to report an angle or a distance, which
                ' UpdateEntities reads.
                Me.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Angle

            ElseIf Me.editMode = EditModeEnum.Scale Then
                Me.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Distance

            End If

        End If

        Me.SetPrompts(False)

    End Sub

    ''' <summary>
    ''' Builds the status line and the console prompt from the mode, copy state, undo count and grip
    ''' state; select_ chooses the selection prompt instead of the point prompt. For example, Move
    ''' in copy mode after two commits gives a status that starts with "Copy: " and then " (2) so
    ''' far... ".
    ''' </summary>
    Private Sub SetPrompts(ByVal select_ As Boolean)

        Dim msg1 As String = ""
        Dim msg2 As String = ""
        Dim statMsg As String = Me.editMode.ToString & ": "

        If Me.multiple Then
            If Me.editMode = EditModeEnum.Move Then
                statMsg = "Copy: "
            Else
                statMsg += " a copy: "
            End If

            If Me.undoArgsList.Count > 0 Then
                statMsg += " (" & Me.undoArgsList.Count.ToString & ") so far... "
            End If

        End If

        If Me.editSelectedGrips Then
            statMsg += " selected grips"
        End If

        If select_ Then
            msg1 = "Select entities: "

        Else

            If Me.HasBasePoint() Then
                msg2 = "next"
            Else
                msg2 = "first"
            End If

            Select Case Me.editMode
                Case EditModeEnum.Mirror
                    msg1 = "Enter " & msg2 & " point"

                Case EditModeEnum.Move
                    msg1 = "Enter " & msg2 & " point"

                Case EditModeEnum.Rotate
                    msg1 = "Enter " & msg2 & " point or R for reference angle"

                Case EditModeEnum.Scale
                    msg1 = "Enter " & msg2 & " point or R for reference scale"

            End Select

            ' The C hint appears only while copy mode is off, and the G hint only when grips are
            ' selected and grip mode is off.
            If Not Me.multiple Then
                msg1 += " or C for copy"
            End If

            If Me.editSelectedGrips Then
                msg1 += ": "
            Else
                If Me.CadPanel.SelectedGrips.Count > 0 Then
                    msg1 += " or G for grips: "
                Else
                    msg1 += ": "
                End If

            End If

        End If

        Me.StatusMessage = statMsg

        Me.SetConsolePrompt(msg1)

        Me.ResetStatus()

    End Sub

    ''' <summary>
    ''' Runs after selection, either as the selector's callback or directly from BeginTransaction
    ''' with Nothing. It fails the command if the required grips or entities are missing. Otherwise
    ''' it resumes if the selector ran, sets the cursor mode for Rotate and Scale, and clones the
    ''' selection into the shadows.
    ''' </summary>
    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)

        If Me.editSelectedGrips AndAlso Me.CadPanel.SelectedGrips.Count = 0 Then
            Me.EndTransaction(TransactorResultEnum.Failed, "failed; no grips selected.")
            Return
        End If

        If Me.CadPanel.SelectedEntityCount = 0 Then
            Me.EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
            Return
        End If

        If Not e Is Nothing Then
            'We suspended the transaction.

            Me.Resume(True, False)

        End If

        If Me.editMode = EditModeEnum.Rotate Then
            Me.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Angle

        ElseIf Me.editMode = EditModeEnum.Scale Then
            Me.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Distance

        End If

        Me.SetPrompts(False)
        Me.SetCursor()

        tEdit.GetClones(Me)

    End Sub

    Protected Sub TrackingPoint_Validated(sender As Object, e As MainClassLibrary.ValidatingEventArgs)

        Me.UpdateEntities()

    End Sub

    Protected Sub UpdateEntities()
        'Call from TrackingPoint_Validated() so we need
        'to be careful accessing objects that live on
        'the GUI thread.

        If Me.entityShadows.IsEmancipated() Then Return
        ' Once the shadows are emancipated they belong to the drawing, so the update stops there;
        ' otherwise the update counts as valid unless the scale checks below reject it.
        Me.updateValid = True
        Dim u As MainClassLibrary.Vector2d

        Select Case Me.editMode
            Case EditModeEnum.Mirror
                Me.entityShadows.Mirror(Me.BasePoint, Me.TrackingPoint, Me.editSelectedGrips)
            Case EditModeEnum.Move

                ' Translates by the vector from the base point to the tracking point; for example,
                ' base (1,1) and tracker (4,5) give (3,4).
                u = Me.TrackingPoint - Me.BasePoint
                Me.entityShadows.Translate(u, Me.editSelectedGrips)

            Case EditModeEnum.Rotate

                Dim theta As Double = Me.CadPanel.CursorCP.ReturnAngle

                Me.entityShadows.Rotate(Me.BasePoint, theta, Me.editSelectedGrips)

            Case EditModeEnum.Scale

                ' For example, a reference scale of 2 and a cursor distance of 5 give a factor of
                ' 2.5; with the default reference of 1.0 the factor is the distance itself.
                Dim factor As Double = Me.CadPanel.CursorCP.ReturnDistance / Me.refScale

                ' A zero factor, or one above 100 times the annotation scale, marks the update
                ' invalid and leaves the shadows unscaled, so HandleEnteredData will not commit
                ' it.
                If factor = 0.0 Then

                    Me.updateValid = False

                    Me.AppendStatusMessage("zero scale factor entered.")


                ElseIf factor > 100.0 * Me.CadPanel.CurrentEntityList.AnnotationScale Then
                    Me.updateValid = False
                    Me.AppendStatusMessage("scale factor too big.")

                Else
                    Me.ResetStatus()

                    Me.entityShadows.Scale(Me.BasePoint, factor, Me.editSelectedGrips)

                End If

            Case Else

        End Select

    End Sub

End Class
