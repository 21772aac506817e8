' Lets the user insert new vertices into one unlocked point-list entity by pointing at it, one
' point after another, with undo and a segment lock. Once an entity is chosen (preselected, taken
' from the current selection, or picked through the selector), SetPoint makes a committed clone
' and an open working clone of it and starts a tGetPoint loop. Each cursor move rebuilds the
' working clone from the last committed clone, with the point inserted after the closest segment.
' Each accepted point closes the working clone, pushes it on the undo stack and restarts
' tGetPoint. Enter, Escape or a cancel writes the last committed clone back into the original
' entity, and EndTransaction resets all shared state.
Imports MainClassLibrary

Public Class tAddPoint
    Inherits tTransactor
    Implements ItCommand

    ''' <summary>
    ''' Open working clone that holds the tentative point; this is what DrawTemp paints.
    ''' </summary>
    Private currentEntity As IePointList
    ''' <summary>
    ''' Undo history of committed states. SetPoint pushes the original and its first clone, and each
    ''' accepted point pushes one more, so more than two entries means there is an added point to
    ''' undo.
    ''' </summary>
    Private entityStack As New Stack(Of IePointList)
    ''' <summary>
    ''' The entity being edited; it is changed only when the command finishes, by assigning
    ''' LastEntity into it.
    ''' </summary>
    Private firstEntity As IePointList
    Private getPoint As tGetPoint
    ''' <summary>
    ''' True when the entity was picked through the selector, so EndTransaction deselects it again.
    ''' </summary>
    Private hasPostSelected As Boolean
    ''' <summary>
    ''' Set by HandleControlCommand while it cancels tGetPoint, so the Canceled branch of
    ''' GetPoint_TransactionEnded does not write back and end a second time.
    ''' </summary>
    Private ignoreCancel As Boolean
    ''' <summary>
    ''' When set, and a point has already been inserted for the current state, cursor moves keep the
    ''' insertion segment instead of looking for the closest one.
    ''' </summary>
    Private isLocked As Boolean
    ''' <summary>
    ''' Most recent committed state; every tentative insertion starts from a fresh assignment of it.
    ''' </summary>
    Private lastEntity As IePointList
    Friend preSelEnt As IePointList
    ''' <summary>
    ''' Vertex index at which the tentative point was inserted into CurrentEntity, or -1 when no
    ''' point has been inserted for the current state.
    ''' </summary>
    Private segmentIndex As Integer = -1
    ''' <summary>
    ''' Location of the tentative point; this same object is passed to InsertPoint.
    ''' </summary>
    Private trackingPoint As Vector2d
    Private lCommands As String() = New String() {"AddPoint", "ap"}
    Private lEnabled As Boolean = True

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "AddPoint")
        Me.lStatusMessage = "Add point: "
        ' KeepPoints and the PointChanged handler let the working clone follow the cursor while
        ' tGetPoint runs.
        Me.GetPoint = New tGetPoint(cp)
        Me.GetPoint.KeepPoints = True
        Me.GetPoint.ConsolePrompt = "Select point or enter L to toggle locking on segment: "
        AddHandler Me.GetPoint.PointChanged, AddressOf GetPoint_PointChanged
    End Sub

    Default Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            Select Case cmd
                Case "L"c, "U"c
                    ' AndAlso binds tighter than OrElse, so L is always accepted and U only while
                    ' EntityStack has more than two entries. After Pop, the original and its first
                    ' clone therefore always remain for Peek.
                    If cmd = "L"c OrElse cmd = "U"c AndAlso Me.EntityStack.Count > 2 Then Return True
            End Select
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Without a preselected entity, the current selection is reduced to eligible point-list
    ''' entities. If any remain, SetPoint uses the first one; otherwise the selector asks for a
    ''' single entity and the flow continues in Selector_TransactionEnded.
    ''' </summary>
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        If Me.PreSelEnt Is Nothing Then
            Me.CadPanel.DeselectByFilterCurrentSelection(AddressOf FilterEntities, False)
            If Me.CadPanel.SelectedEntityCount = 0 Then
                ' The current selection does not include any pointlist entities. Ask the user to select an entity.
                Me.HasPostSelected = True
                ' Pairs with the Resume in Selector_TransactionEnded.
                Me.Suspend()
                With Me.CadPanel.Selector
                    .EntityFilter = AddressOf FilterEntities
                    .SelectionMode = tSelector.SelectionModeEnum.SingleEntity
                    .BeginTransaction(New TransactionArgs(Me,
                                                          AddressOf Selector_TransactionEnded,
                                                          Nothing))
                End With
            Else
                ' At least one pointlist entity is selected. Select which one to manipulate.
                Me.HasPostSelected = False
                SetPoint()
            End If
        Else
            Me.HasPostSelected = False
            ' The preselected entity is selected and the panel regenerated so it shows as the
            ' target.
            Me.PreSelEnt.Select(True, Nothing)
            Me.CadPanel.Regen()
            SetPoint()
        End If
    End Sub
    Protected Friend Overrides Sub DrawTemp(ByVal g As Graphics)
        If Me.CurrentEntity IsNot Nothing Then
            eEntity.Draw(Me.CurrentEntity,
                         New DrawArgs(Me.CurrentEntity.EntityList,
                                      g,
                                      Me.CadPanel,
                                      Me.CadPanel,
                                      DrawContextEnum.Normal,
                                      Me.CadPanel.DisplayAlternateColors,
                                      Me.CadPanel.BackColor))
        End If
        MyBase.DrawTemp(g)
    End Sub
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        ' Every shared field is reset so the next run starts with an empty stack and no insertion
        ' index.
        Me.IsLocked = False
        If Me.PreSelEnt IsNot Nothing Then
            Me.PreSelEnt.Deselect()
            Me.PreSelEnt = Nothing
        End If
        Me.CurrentEntity = Nothing
        Me.SegmentIndex = -1
        Me.FirstEntity = Nothing
        Me.EntityStack.Clear()
        If Me.HasPostSelected Then
            Me.CadPanel.DeselectEntities(True)
        End If
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    ''' <summary>
    ''' Accepts unlocked IePointList entities whose closest segment to the cursor has an index of 0
    ''' or more, so only entities a point can be inserted into are picked.
    ''' </summary>
    Private Function FilterEntities(ByVal e As eEntity) As Boolean
        If e.IsLocked = False AndAlso GetType(IePointList).IsAssignableFrom(e.GetType) Then
            Return CType(e, IePointList).GetClosestSegment(Me.CadPanel.CursorCP.LocationWCS) >= 0
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Runs on each tGetPoint move with the tracked point as sender, and directly after an undo.
    ''' </summary>
    Private Sub GetPoint_PointChanged(sender As Object, e As EventArgs)
        Dim gp As Vector2d = CType(sender, Vector2d)
        Dim closestSI As Integer
        ' The lock only matters once SegmentIndex holds an insertion; with -1 the else branch runs
        ' even when locked.
        If Me.SegmentIndex <> -1 AndAlso Me.IsLocked Then
            ' locked and no intersection: don't proceed any more
            Vector2d.Assign(gp, TrackingPoint)
        Else
            ' unlocked or locked and intersection: continue
            closestSI = Me.LastEntity.GetClosestSegment(gp) + 1
            ' GetClosestSegment + 1 is the index just after the start vertex of the closest
            ' segment: closest segment 2 gives index 3. If that index is unchanged, only
            ' TrackingPoint is updated. Otherwise CurrentEntity is reset from LastEntity, which
            ' drops the earlier tentative point, and the point is inserted at the new index.
            If closestSI = Me.SegmentIndex Then
                Vector2d.Assign(gp, Me.TrackingPoint)
            Else
                Me.TrackingPoint = gp.Clone
                eEntity.Assign(Me.LastEntity, Me.CurrentEntity)
                Me.CurrentEntity.InsertPoint(Me.TrackingPoint, closestSI)
                Me.SegmentIndex = closestSI
                Me.CadPanel.Refresh()
                Me.IsLocked = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' The three branches are: Canceled writes back and ends, Failed ends, and Successful commits
    ''' the point and restarts tGetPoint, which forms the point loop.
    ''' </summary>
    Private Sub GetPoint_TransactionEnded(ByVal e As TransactionArgs)
        Dim returnMessage As String
        Select Case e.Result
            Case TransactorResultEnum.Canceled
                ' Skipped when HandleControlCommand caused the cancel, because that method writes
                ' back itself.
                If Me.IgnoreCancel = False Then
                    Me.CadPanel.CurrentEntityList.Open()
                    eEntity.Assign(Me.LastEntity, Me.FirstEntity)
                    Me.CadPanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, "successful.")
                End If
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                ' add point and begin another transaction to recurse this call
                returnMessage = ""
                ' Pairs with the Suspend in SetPoint or in the previous pass of this branch.
                Me.Resume(False, False)
                ' Close validates the working clone. Only on success is it pushed, made
                ' LastEntity, and replaced by a fresh open clone with no insertion. On failure the
                ' working clone and SegmentIndex stay as they were.
                If Me.CurrentEntity.Close(returnMessage) Then
                    Me.EntityStack.Push(Me.CurrentEntity)
                    Me.LastEntity = Me.CurrentEntity
                    Me.CurrentEntity = CType(Me.CurrentEntity.Clone, IePointList)
                    Me.CurrentEntity.Open()
                    Me.SegmentIndex = -1
                End If
                Me.IsLocked = False
                Me.Suspend()
                ' The accepted point becomes the base point for the next pick.
                Me.GetPoint.BasePoint = Me.GetPoint.ReturnValue
                Me.GetPoint.BeginTransaction(New TransactionArgs(Me,
                                                                 AddressOf GetPoint_TransactionEnded,
                                                                 Nothing, True, True))
        End Select
    End Sub
    Protected Friend Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter, ConsoleControlEnum.Escape
                ' The flag is raised only for the duration of CancelTransaction, so only a
                ' Canceled callback raised during that call is skipped; the write-back below
                ' replaces it.
                Me.IgnoreCancel = True
                Me.GetPoint.CancelTransaction()
                Me.IgnoreCancel = False
                Me.CadPanel.CurrentEntityList.Open()
                eEntity.Assign(Me.LastEntity, Me.FirstEntity)
                Me.CadPanel.CurrentEntityList.Close()
                Me.EndTransaction(TransactorResultEnum.Successful, "successful.")
        End Select
    End Sub
    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        Select Case cmd
            Case "U"c
                ' Pop returns the latest committed state, and the entry below it becomes
                ' LastEntity. With SegmentIndex -1, the direct call to GetPoint_PointChanged
                ' rebuilds CurrentEntity from LastEntity and reinserts the tentative point at the
                ' cursor. Example: after two accepted points the stack holds 4 entries, and U
                ' leaves 3, with LastEntity being the state after the first point.
                Me.CurrentEntity = Me.EntityStack.Pop
                Me.CurrentEntity.Open()
                Me.LastEntity = Me.EntityStack.Peek
                Me.SegmentIndex = -1
                GetPoint_PointChanged(Me.GetPoint.TrackingPoint, New EventArgs)
                Me.CadPanel.Refresh()
            Case "L"c
                ' The lock lasts until the next accepted point or the next insertion at a new
                ' segment, both of which clear it.
                Me.IsLocked = Not Me.IsLocked
                If Me.IsLocked Then
                    Me.AppendStatusMessage("Locked on current segment.")
                Else
                    Me.AppendStatusMessage("Unlocked from current segment.")
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Ends with failure if the selector returned nothing; otherwise SetPoint takes the first
    ''' selected entity.
    ''' </summary>
    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TormeVex.TransactionArgs)
        Me.Resume(False, False)
        If Me.CadPanel.SelectedEntityCount = 0 Then
            Me.EndTransaction(TransactorResultEnum.Failed, "failed; nothing selected.")
        Else
            ' At least one eEntity is selected. 
            Me.SetPoint()
        End If
    End Sub
    ''' <summary>
    ''' Only one entity is edited: the preselected one, or else index 0 of the selection.
    ''' </summary>
    Private Sub SetPoint()
        Me.Suspend()
        If Me.PreSelEnt Is Nothing Then
            Me.FirstEntity = CType(Me.CadPanel.SelectedEntities(0), IePointList)
        Else
            Me.FirstEntity = Me.PreSelEnt
        End If
        Me.LastEntity = CType(Me.FirstEntity.Clone, IePointList)
        Me.CurrentEntity = CType(Me.FirstEntity.Clone, IePointList)
        Me.CurrentEntity.Open()
        Me.EntityStack.Push(Me.FirstEntity)
        Me.EntityStack.Push(Me.LastEntity)
        Me.GetPoint.BeginTransaction(New TransactionArgs(Me,
                                                         AddressOf GetPoint_TransactionEnded,
                                                         Nothing, True, True))
    End Sub
    ''' <summary>
    ''' Empty override: no panel events are subscribed.
    ''' </summary>
    Protected Overrides Sub SetHandlers(ByVal handleEvents As Boolean)
        ' no events from cad panel to handle
    End Sub

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 6
        End Get
    End Property
    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property
    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            ' EnabledChanged is raised on every assignment, even when the value does not change.
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_AddPoint
        End Get
    End Property
    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Add points to an entity, e.g. a shape or polyline."
        End Get
    End Property
End Class
