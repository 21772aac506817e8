' Copies the selected unlocked entities repeatedly along one direction, each copy a further
' entered distance beyond the last. After selection, shadows of the selected entities and grips
' preview the next copy. The first point starts the chain and the second fixes the direction. Each
' entered distance is added to a running total, commits a copy at that total and rebuilds the
' shadows. Per-step distances and committed entities are stacked so "U" can take back the last
' step. Enter or Escape ends the command as successful when at least one copy was made.
Imports MainClassLibrary

Public Class tCopyAdd
    Inherits tTransactorConstrained
    Implements ItCommand

    ''' <summary>
    ''' Holds the entities committed in one step, so an undo removes exactly those.
    ''' </summary>
    Public Class UndoArgs
        Public EntityChildren As IEnumerable(Of eEntity)
        Public Sub New(ByVal children As IEnumerable(Of eEntity))
            EntityChildren = children
        End Sub
    End Class

    ''' <summary>
    ''' The sum of all committed distances, which is the offset of the last copy from the originals.
    ''' </summary>
    Private currentDist As Double
    ''' <summary>
    ''' One entry per committed copy, pushed and popped together with undoArgsList.
    ''' </summary>
    Private dists As New List(Of Double)
    ''' <summary>
    ''' Unit direction, set by the first copy and reused for every later one.
    ''' </summary>
    Private dir As Vector2d
    Private entityShadows As EntityShadows
    Private hasPostSelected As Boolean
    Private undoArgsList As New Stack(Of UndoArgs)
    Private updateValid As Boolean

    Private lCommands() As String = {"CopyAdd", "coa", "cpa"}
    Private lEnabled As Boolean = True

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "CopyAdd")
        entityShadows = New EntityShadows(cp)
        lMonitorSelected = True
        lStatusMessage = "Copy entities by adding increments of distance:"
    End Sub

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)

        MyBase.CadPanel.DeselectByFilterCurrentSelection(New EntityFilter(AddressOf CadPanel.FilterEntityUnlocked), False)
        If MyBase.CadPanel.SelectedEntityCount = 0 Then
            Suspend()

            Dim t As tSelector = MyBase.CadPanel.Selector
            hasPostSelected = True
            t.EntityFilter = New EntityFilter(AddressOf CadPanel.FilterEntityUnlocked)
            t.BeginTransaction(New TransactionArgs(Me, AddressOf Selector_TransactionEnded, Nothing))
        Else
            Me.CadPanel.Refresh()
            hasPostSelected = False
            Selector_TransactionEnded(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Emancipate hands the shadows' child entities over as real entities. They are recorded for
    ''' undo, then added to the entity list in one open/close.
    ''' </summary>
    Protected Shared Sub CommitCopiedEntities(ByVal t As tCopyAdd)
        Dim entityList As IEnumerable(Of eEntity) = t.entityShadows.Emancipate(EntityShadows.MatchTypeEnum.Children)
        t.undoArgsList.Push(New UndoArgs(entityList))

        t.CadPanel.CurrentEntityList.Open()
        t.CadPanel.CurrentEntityList.AddRange(entityList)
        t.CadPanel.CurrentEntityList.Close()
    End Sub

    Protected Friend Overrides Sub DrawTemp(ByVal g As Graphics)
        MyBase.DrawTemp(g)

        If HasBasePoint Then entityShadows.DrawChildren(g, CadPanel)
    End Sub

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        If HasTrackingPoint Then RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        entityShadows.Clear()
        dists.Clear()
        currentDist = 0
        dir = Nothing
        undoArgsList.Clear()

        MyBase.CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.None
        If hasPostSelected Then MyBase.CadPanel.DeselectEntities(True)
        hasPostSelected = False

        MyBase.EndTransaction(result, returnMessage)
    End Sub

    ''' <summary>
    ''' True only for entities that are both selected and unlocked.
    ''' </summary>
    Private Function FilterPreviouslySelectedEntities(ByVal e As eEntity) As Boolean
        If Not e.IsSelected OrElse Not CadPanel.FilterEntityUnlocked(e) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Shadows are rebuilt from the current selection at the originals' places, so every
    ''' translation later applied to them is a total offset from the originals.
    ''' </summary>
    Protected Shared Sub GetClones(ByVal t As tCopyAdd)
        t.entityShadows.Clear()
        t.entityShadows.AddGrips(t.CadPanel.SelectedGrips)
        t.entityShadows.AddEntities(t.CadPanel.SelectedEntities)
    End Sub

    ''' <summary>
    ''' Enter and Escape behave alike: any committed copy makes the result successful, and none
    ''' makes it canceled.
    ''' </summary>
    Protected Friend Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Escape
                If undoArgsList.Count > 0 Then
                    EndTransaction(TransactorResultEnum.Successful, "successful.")
                Else
                    EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                End If
            Case ConsoleControlEnum.Enter
                If undoArgsList.Count > 0 Then
                    EndTransaction(TransactorResultEnum.Successful, "successful.")
                Else
                    EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Undo steps back one copy: it removes that copy's entities, subtracts its distance, moves the
    ''' base and tracking points back by it, then refreshes the preview. With nothing to undo, it
    ''' drops the points and asks for the first point again.
    ''' </summary>
    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        Select Case cmd
            Case "U"c
                If undoArgsList.Count > 0 Then
                    Dim undoArgs As UndoArgs = undoArgsList.Pop

                    CadPanel.CurrentEntityList.Open()
                    CadPanel.CurrentEntityList.RemoveRange(undoArgs.EntityChildren)
                    CadPanel.CurrentEntityList.Close()

                    Dim lastDist As Double = dists.Pop
                    currentDist -= lastDist
                    Vector2d.Assign(BasePoint - dir * lastDist, BasePoint)
                    Vector2d.Assign(BasePoint, TrackingPoint)

                    TrackingPoint_Validated(TrackingPoint, Nothing)
                    CadPanel.Regen()
                Else
                    RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                    TrackingPoint = Nothing
                    BasePoint = Nothing

                    CadPanel.Refresh()
                    SetConsolePrompt("Enter first point: ")
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Example: first point (0,0), cursor toward +x and 5 entered. This gives dir (1,0), total 5, a
    ''' copy at +5, and the base moves to (5,0). Entering 3 next gives total 8, a copy at +8, and
    ''' base (8,0).
    ''' </summary>
    Protected Friend Overrides Sub HandleEnteredData()
        If HasBasePoint Then
            If dir Is Nothing Then
                dir = TrackingPoint - BasePoint
                Vector2d.ConvertToUnitVector(dir)
            End If

            dists.Add(CadPanel.CursorCP.ReturnDistance, False)
            currentDist += CadPanel.CursorCP.ReturnDistance
            entityShadows.Translate(dir * currentDist, False)

            CommitCopiedEntities(Me)

            GetClones(Me)
            Vector2d.Assign(dir * CadPanel.CursorCP.ReturnDistance + BasePoint, BasePoint)
            Vector2d.Assign(BasePoint, TrackingPoint)
        Else
            SetConsolePrompt("Enter next point: ")
            TrackingPoint = CadPanel.CursorCP.ReturnLocation
            BasePoint = TrackingPoint.Clone

            ' In this mode, later entries are read through ReturnDistance.
            CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Distance
            AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        End If
    End Sub

    Protected Overridable Sub Selector_TransactionEnded(ByVal e As TransactionArgs)
        If MyBase.CadPanel.SelectedEntityCount = 0 Then
            EndTransaction(TransactorResultEnum.Failed, "failed; no entities selected.")
        Else
            ' Resume runs only when the selector was actually run; with a preselection this is
            ' called with Nothing.
            If e IsNot Nothing Then [Resume](False, True)

            GetClones(Me)
            SetConsolePrompt("Enter first point: ")
        End If
    End Sub

    Protected Sub TrackingPoint_Validated(ByVal sender As Object, ByVal e As ValidatingEventArgs)
        ' Skips shadows whose children were already handed to the entity list.
        If entityShadows.IsEmancipated Then Exit Sub
        updateValid = True

        Dim translation As Vector2d
        ' Before the direction is fixed, the preview follows the cursor freely. Afterwards it
        ' stays on the direction line, at the cursor's distance beyond the running total.
        If dir Is Nothing Then
            translation = TrackingPoint - BasePoint
        Else
            translation = dir * (Vector2d.Distance(TrackingPoint, BasePoint) + currentDist)
        End If
        entityShadows.Translate(translation, False)
    End Sub

    Public ReadOnly Property Category() As Integer Implements ItCommand.Category
        Get
            Return CadPanel.CommandCategoryEnum.Copy
        End Get
    End Property

    Public ReadOnly Property Commands() As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled() As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Icon() As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Copy
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Copy entities by adding increments of distance."
        End Get
    End Property

    ''' <summary>
    ''' The previous point is offered only before the first copy is committed.
    ''' </summary>
    Public Overrides ReadOnly Property AllowPreviousPoint() As Boolean
        Get
            Return dists.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' Claims "U" only while a committed distance exists to take back.
    ''' </summary>
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            Select Case cmd
                Case "U"c : If dists.Count > 0 Then Return True
            End Select
            Return False
        End Get
    End Property
End Class
