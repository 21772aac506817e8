' Grip editor that stretches, moves, rotates, scales or mirrors the selected entities and grips by
' dragging from the gripped point. All work is done on shadow clones in EntityShadows. Each
' Validated event of TrackingPoint reapplies the current mode's transform from BasePoint, and
' DrawTemp paints the clones. A pick either commits the edit to the originals and ends, or, in
' copy mode, adds the clones as new entities, records them for undo and takes fresh clones. Enter
' cycles the mode. Child transactors for a base point, reference angle or reference scale run
' while the editor is suspended.
Imports MainClassLibrary

Public Class tGripEditor
    Inherits tTransactorConstrained

    ''' <summary>
    ''' These are bit flags: one transform mode is set at a time, and Copy can be ORed on top. Tests
    ''' use And, so Copy does not hide the mode; for example, Rotate Or Copy is 68 and still matches
    ''' Rotate.
    ''' </summary>
    Private Enum EditModeEnum
        Stretch = 1 ' BasePoint to TrackingPoint is a new translation vector
        Move = 2    ' BasePoint to TrackingPoint is a new translation vector
        Rotate = 4
        Scale = 8
        Mirror = 16 ' BasePoint to TrackingPoint is new mirror line
        RefAngle = 32
        Copy = 64
    End Enum
    Private editMode As EditModeEnum = EditModeEnum.Stretch
    Private entShadows As EntityShadows
    Private getPoint As tGetPoint
    Private getRefAngle As tGetAngle
    Private getRefScale As tGetDistance
    ''' <summary>
    ''' These are the command letters reported as handled. "R" is checked separately because it only
    ''' applies in rotate or scale mode.
    ''' </summary>
    Private handledCommands As New MainClassLibrary.List(Of Char)(New Char() {})
    ''' <summary>
    ''' In scale mode the cursor distance is divided by this reference distance.
    ''' GetRefScale_TransactionEnded only accepts values above zero.
    ''' </summary>
    Private refScale As Double = 1.0#
    Private lTrackingGrip As Grip
    ''' <summary>
    ''' Each entry holds the entities added by one copy commit, newest on top, so "U" removes the
    ''' most recent batch first.
    ''' </summary>
    Private undoArgsList As New Stack(Of UndoArgs)
    Private updateMessage As String
    ''' <summary>
    ''' Set by UpdateEntities. A pick commits only when the last update gave a valid transform;
    ''' otherwise updateMessage holds the reason.
    ''' </summary>
    Private updateValid As Boolean

    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            If cmd = "R"c Then
                If (editMode And EditModeEnum.Rotate) > 0 OrElse (editMode And EditModeEnum.Scale) > 0 Then
                    Return True
                End If
                Return False
            End If
            Return handledCommands.Contains(cmd)
        End Get
    End Property
    Public Property TrackingGrip As Grip
        Get
            Return lTrackingGrip
        End Get
        Set(ByVal value As Grip)
            lTrackingGrip = value
        End Set
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

        MyBase.BeginTransaction(e)
        CadPanel.CursorCP.MouseIsDown = True
        ' Locked entities are dropped from the selection before cloning, so only unlocked ones are
        ' shadowed and edited.
        CadPanel.DeselectByFilterCurrentSelection(New EntityFilter(AddressOf CadPanel.FilterEntityUnlocked), False)
        SetPrompt()
        GetClones()
        BasePoint = lTrackingGrip.GrippedPoint.Clone
        ' TrackingPoint starts as a copy of the base point, so the first stretch or move vector is
        ' zero.
        TrackingPoint = BasePoint.Clone
        AddHandler CType(TrackingPoint, Vector2d).Validated, New ValidatingEventHandler(AddressOf TrackingPoint_Validated)

    End Sub
    Private Sub CommitCopiedEntities()
        ' In a copy commit, the shadow children become real entities, are recorded for undo and
        ' are added between Open and Close of the current entity list.
        Dim shadowChildren As IEnumerable(Of eEntity) = entShadows.Emancipate(EntityShadows.MatchTypeEnum.Children)
        undoArgsList.Push(New UndoArgs(shadowChildren))
        CadPanel.CurrentEntityList.Open()
        CadPanel.CurrentEntityList.AddRange(shadowChildren)
        CadPanel.CurrentEntityList.Close()
    End Sub
    Private Sub CommitModfiedEntities()

        CadPanel.CurrentEntityList.Open()
        ' In a modify commit, the shadows are emancipated onto the parent entities between Open
        ' and Close, and then the transaction ends successfully.
        entShadows.Emancipate(EntityShadows.MatchTypeEnum.Parents)
        CadPanel.CurrentEntityList.Close()
        EndTransaction(TransactorResultEnum.Successful, "")

    End Sub
    Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics)
        MyBase.DrawTemp(g)
        entShadows.DrawChildren(g, CadPanel)
        If (editMode And EditModeEnum.Stretch) Then
            entShadows.DrawGrips(g, CadPanel)
        End If
    End Sub
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)

        ' Cleanup resets the mode, reference angle and scale, the child defaults, the shadows and
        ' the undo stack, so the same instance starts fresh for the next grip edit.
        RemoveHandler CType(TrackingPoint, Vector2d).Validated, New ValidatingEventHandler(AddressOf TrackingPoint_Validated)
        CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.None
        refScale = 1.0#
        ReferenceAngle = 0.0#
        getRefAngle.DefaultValue = 0.0#
        getRefScale.DefaultValue = 1.0#
        editMode = EditModeEnum.Stretch
        lTrackingGrip = Nothing
        entShadows.Clear()
        undoArgsList.Clear()
        If result = TransactorResultEnum.Successful Then
            ' Only a successful edit clears the selection; a cancel leaves it in place.
            CadPanel.DeselectEntities(True)
        End If
        MyBase.EndTransaction(result, returnMessage)

    End Sub
    Private Sub GetRefAngle_TransactionEnded(ByVal e As TransactionArgs)

        ' The editor resumes before reading the child's result. It then restores angle
        ' interpretation and re-syncs TrackingPoint with the cursor's constrained location before
        ' the prompt is rebuilt.
        Me.Resume(False, False)
        If e.Result = TransactorResultEnum.Successful Then
            ReferenceAngle = getRefAngle.ReturnValue
        End If
        CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Angle
        Vector2d.Assign(CadPanel.CursorCP.ConstrainedLocation, TrackingPoint)
        SetPrompt()

    End Sub
    Private Sub GetRefScale_TransactionEnded(ByVal e As TransactionArgs)

        If e.Result = TransactorResultEnum.Successful Then
            ' A zero reference would divide by zero and a negative one would flip the scale's
            ' sign, so such a value is rejected with a warning and the previous refScale stays.
            If getRefScale.ReturnValue > 0.0# Then
                refScale = getRefScale.ReturnValue
            Else
                MessageBox.Show(CadPanel, "Invalid: reference distance must be greater than zero.",
                    "Invalid Reference Scale", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
        CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Distance
        Me.Resume(True, True)
        Vector2d.Assign(CadPanel.CursorCP.ConstrainedLocation, TrackingPoint)
        SetPrompt()

    End Sub
    Private Sub GetClones()
        entShadows.Clear()
        entShadows.AddGrips(CadPanel.SelectedGrips)
        entShadows.AddEntities(CadPanel.SelectedEntities)
    End Sub
    Private Sub GetPoint_TransactionEnded(ByVal e As TransactionArgs)

        If e.Result = TransactorResultEnum.Successful Then
            BasePoint = getPoint.ReturnValue
        End If
        ' A failed or cancelled base-point pick leaves BasePoint unchanged.
        Me.Resume(True, True)
        Vector2d.Assign(CadPanel.CursorCP.ConstrainedLocation, TrackingPoint)
        CadPanel.Refresh()

    End Sub
    Protected Friend Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)

        Select Case e.Control
            Case ConsoleControlEnum.Escape
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case ConsoleControlEnum.Enter
                ' In copy mode, Enter finishes the command and keeps the copies already committed.
                ' Otherwise it advances the mode.
                If editMode And EditModeEnum.Copy Then
                    EndTransaction(TransactorResultEnum.Successful, "")
                Else
                    ' The cycle runs Stretch, Move, Rotate, Scale, Mirror and back to Stretch.
                    ' Entering Rotate switches the cursor to angle input, and leaving it switches
                    ' back to none.
                    If editMode And EditModeEnum.Stretch Then
                        editMode -= EditModeEnum.Stretch
                        editMode += EditModeEnum.Move
                    ElseIf editMode And EditModeEnum.Move Then
                        editMode -= EditModeEnum.Move
                        editMode += EditModeEnum.Rotate
                        CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Angle
                    ElseIf editMode And EditModeEnum.Rotate Then
                        editMode -= EditModeEnum.Rotate
                        editMode += EditModeEnum.Scale
                        CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.None
                    ElseIf editMode And EditModeEnum.Scale Then
                        editMode -= EditModeEnum.Scale
                        editMode += EditModeEnum.Mirror
                    ElseIf editMode And EditModeEnum.Mirror Then
                        editMode -= EditModeEnum.Mirror
                        editMode += EditModeEnum.Stretch
                    End If
                    SetPrompt()
                    ' The shadows are reset, and UpdateEntities then applies the new mode's
                    ' transform straight away from the current cursor.
                    entShadows.ResetChildren()
                    UpdateEntities()
                End If
        End Select

    End Sub
    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        Select Case cmd
            Case "F"c
                Suspend()
                ' "F" suspends the editor to ask for a new base point, and
                ' GetPoint_TransactionEnded applies it.
                getPoint.BasePoint = BasePoint
                getPoint.BeginTransaction(New TransactionArgs(Me, AddressOf GetPoint_TransactionEnded, Nothing))

            Case "C"c
                editMode = editMode Or EditModeEnum.Copy
                SetPrompt()

            Case "R"c
                If editMode And EditModeEnum.Rotate Then
                    Suspend()
                    ' In rotate mode, "R" runs the reference-angle child with the current
                    ' reference as its default. In scale mode it runs the reference-scale child.
                    ' In other modes it does nothing, which matches HandlesCharCommandInternal.
                    getRefAngle.DefaultValue = ReferenceAngle
                    lConsolePrompt = "Set reference angle: "
                    getRefAngle.BeginTransaction(New TransactionArgs(Me, AddressOf GetRefAngle_TransactionEnded, Nothing))
                ElseIf editMode And EditModeEnum.Scale Then
                    Suspend()
                    lConsolePrompt = "Set reference scale: "
                    getRefScale.BeginTransaction(New TransactionArgs(Me, AddressOf GetRefScale_TransactionEnded, Nothing))
                End If

            Case "U"c
                ' "U" removes the last batch of copies, if any, and reapplies the current
                ' transform to the shadows.
                Undo()
                UpdateEntities()
                SetPrompt()
                CadPanel.Regen()

            Case "X"c
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End Select
    End Sub
    Protected Friend Overrides Sub HandleEnteredData()
        Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, TrackingPoint)
        lStatusMessage = "Grip Editor: "
        If updateValid Then
            ResetStatus()
            ' In copy mode the editor stays active: after committing, it resumes and clones the
            ' selection again for another copy.
            If editMode And EditModeEnum.Copy Then
                Suspend()
                CommitCopiedEntities()
                Me.Resume(False, False)
                GetClones()
            Else
                Suspend()
                CommitModfiedEntities()
            End If
        Else
            ' An invalid transform, such as a zero scale factor, only reports updateMessage in the
            ' status and keeps the transaction open.
            lStatusMessage &= " Error: " & updateMessage
            ResetStatus()
        End If
    End Sub
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "GripEditor")
        entShadows = New EntityShadows(cp)
        lMonitorSelected = True
        lStatusMessage = "Grip editor: "
        getPoint = New tGetPoint(cp)
        getPoint.ConsolePrompt = "Enter new base point: "
        getRefAngle = New tGetAngle(cp)
        getRefScale = New tGetDistance(cp)
        getRefScale.DefaultValue = 1.0#
        handledCommands.Add("F"c, False)
        handledCommands.Add("C"c, False)
        handledCommands.Add("U"c, False)
        handledCommands.Add("R"c, False)
        handledCommands.Add("X"c, False)
    End Sub
    Private Sub SetPrompt()
        Dim prompt As String = ""
        Dim promptB As String = ""
        Dim status As String = "Grip Editor, "
        ' Copy changes only the status text, not the prompt. For example, Move with Copy gives
        ' "Grip Editor, move a copy: ".
        If editMode And EditModeEnum.Rotate Then
            status &= "rotate"
            prompt = "Specify rotation angle or [From point/Copy/Reference/Undo/eXit]: "
        ElseIf editMode And EditModeEnum.Scale Then
            status &= "scale"
            prompt = "Specify scale factor or [From point/Copy/Reference/Undo/eXit]: "
        Else
            prompt = "Specify point"
            If editMode And EditModeEnum.Stretch Then
                status &= "stretch"
            ElseIf editMode And EditModeEnum.Move Then
                status &= "move"
            Else
                status &= "mirror"
            End If
            prompt &= " or [From point/Copy/Undo/eXit]: "
        End If
        If editMode And EditModeEnum.Copy Then
            status &= " a copy"
        End If
        status &= ": "
        StatusMessage = status
        SetConsolePrompt(prompt)
        ResetStatus()
    End Sub
    Private Sub TrackingPoint_Validated(ByVal sender As Object, ByVal e As ValidatingEventArgs)
        UpdateEntities()
    End Sub
    Private Function Undo() As Boolean
        If undoArgsList.Count = 0 Then
            Return False
        End If
        Dim undoArgs As UndoArgs = undoArgsList.Pop()
        CadPanel.CurrentEntityList.Open()
        CadPanel.CurrentEntityList.RemoveRange(undoArgs.EntityChildren)
        CadPanel.CurrentEntityList.Close()
        Return True
    End Function
    Private Sub UpdateEntities()
        ' Once the shadows have been emancipated by a commit, later cursor updates are ignored.
        If entShadows.IsEmancipated Then
            Exit Sub
        End If
        updateValid = True
        updateMessage = ""
        If editMode And EditModeEnum.Stretch Then
            Dim trandV As Vector2d = TrackingPoint - BasePoint
            entShadows.Translate(trandV, True)
        ElseIf editMode And EditModeEnum.Move Then
            Dim trandV As Vector2d = TrackingPoint - BasePoint
            entShadows.Translate(trandV, False)
        ElseIf editMode And EditModeEnum.Rotate Then
            Dim radians As Double = CadPanel.CursorCP.ReturnAngle
            entShadows.Rotate(BasePoint, radians, False)
        ElseIf editMode And EditModeEnum.Scale Then
            ' The scale factor is the cursor distance over the reference distance; for example,
            ' distance 5 with refScale 2.5 gives 2. With AnnotationScale 1, any factor above 100
            ' is rejected.
            Dim scaleFactor As Double = CadPanel.CursorCP.ReturnDistance / refScale
            If scaleFactor = 0.0# Then
                updateValid = False
                updateMessage = "zero scale factor entered."
                AppendStatusMessage("zero scale factor entered.")
            ElseIf scaleFactor > 100.0# * CadPanel.CurrentEntityList.AnnotationScale Then
                updateValid = False
                updateMessage = "scale factor too big."
                AppendStatusMessage("scale factor too big.")
            Else
                ResetStatus()
                entShadows.Scale(BasePoint, scaleFactor, False)
            End If
        ElseIf editMode And EditModeEnum.Mirror Then
            entShadows.Mirror(BasePoint, TrackingPoint, False)
        End If
    End Sub
    ''' <summary>
    ''' Holds the entities created by one copy commit, so Undo can remove exactly those from the
    ''' current entity list.
    ''' </summary>
    Private Class UndoArgs
        Public EntityChildren As IEnumerable(Of eEntity)
        Public Sub New(ByVal children As IEnumerable(Of eEntity))
            EntityChildren = children
        End Sub
    End Class
End Class
