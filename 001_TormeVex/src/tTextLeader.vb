' Draws a leader entity point by point and then opens it in EditAnnotation for its text. The first
' entered point creates the leader, adds that point and adds a trailing tracking point at the
' cursor. Each later entry fixes the tracking point and appends a new one, and lPointCount counts
' the entries. U removes the last point and Enter finishes once enough points exist.
' EndTransaction then closes the leader, adds it to the current entity list, selects it and starts
' EditAnnotation.
Imports MainClassLibrary

Public Class tTextLeader
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator

    ''' <summary>
    ''' Number of points the user has entered; while drawing, the leader holds one more point, the
    ''' trailing tracking point.
    ''' </summary>
    Private lPointCount As Integer
    Private lCommands As String()
    Private lEnabled As Boolean

    ''' <summary>
    ''' Raised when lEnabled property is changed
    ''' </summary>
    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged
    Public Overridable ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Return {CadPanel.GetEntityClass(GetType(eLeader.cLeader))}
        End Get
    End Property
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            ' U is claimed only once at least one point exists, so undo is not offered before the
            ' leader has been created.
            If cmd <> "U"c OrElse lPointCount <= 0 Then Return False
            Return True
        End Get
    End Property
    Private ReadOnly Property Leader As eLeader
        Get
            Return CType(PendingEntity, eLeader)
        End Get
    End Property
    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        Layer.ShowUnlockMakeCurrent(GetNewEntityLayer, True, True, False)
        lPointCount = 0
        SetConsolePrompt("Select or enter first point: ")
    End Sub
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        BasePoint = Nothing
        TrackingPoint = Nothing
        If result = TransactorResultEnum.Successful Then
            NewEntity = PendingEntity
            If result = TransactorResultEnum.Successful Then
                Dim errMsg As String = ""
                ' The leader is closed before it is added; if Close reports an error, nothing is
                ' added and the base ends the transaction as Failed with that message.
                If NewEntity.Close(errMsg) Then
                    CadPanel.CurrentEntityList.Open()
                    CadPanel.CurrentEntityList.Add(NewEntity)
                    CadPanel.CurrentEntityList.Close()
                    CadPanel.DeselectEntities(False)
                    'canceled & failed handled in base EndTransaction, 
                    'successful handled here since 
                    'text entity is now being edited
                    MyBase.EndTransaction(result, returnMessage)
                    'showgrips must happen after base EndTransaction 
                    'which de-highlights and removes grips from previousEntities
                    CadPanel.SelectEntities({NewEntity}, True, Nothing, True, Nothing)
                    ' EditAnnotation is started through the panel only after the new leader has
                    ' been added and selected.
                    CadPanel.BeginTransaction(CadPanel.GetCommandTransactor("EditAnnotation"))
                Else
                    MyBase.EndTransaction(TransactorResultEnum.Failed, errMsg)
                End If
            End If
        Else
            NewEntity = Nothing
            MyBase.EndTransaction(result, returnMessage)
        End If
    End Sub

    Protected Overridable Function GetNewEntity() As eEntity
        Return New eLeader(CadPanel.CurrentEntityList)
    End Function
    Protected Overridable Function GetNewEntityLayer() As Layer
        Return CadPanel.LayerDictionary.AnnotationsLayer
    End Function
    Protected Friend Overrides Sub HandleControlCommand(e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                ' PointCount includes the trailing tracking point, so three means at least two
                ' entered points. Example: two clicks give P1, P2 plus cursor point P3; Enter
                ' removes P3 and finishes with P1 and P2.
                If Leader Is Nothing OrElse Leader.PointCount < 3 Then
                    AppendStatusMessage("Leader needs more points (at least three).")
                    Exit Sub
                End If
                Dim rol As ReadOnlyList(Of Vector2d) = Leader.Points
                Leader.RemovePoint(rol.Last)
                EndTransaction(TransactorResultEnum.Successful, "")
            Case ConsoleControlEnum.Escape
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End Select
    End Sub
    Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)
        Select Case cmd
            Case "U"c
                Dim rol As ReadOnlyList(Of Vector2d)
                ' With only the first point entered, undo drops the whole leader and returns to
                ' the first-point prompt; lPointCount then falls to 0, so the next entry creates a
                ' fresh leader.
                If lPointCount = 1 Then
                    PendingEntity = Nothing
                    BasePoint = Nothing
                    TrackingPoint = Nothing
                    SetConsolePrompt("Select or enter first point: ")
                Else
                    ' Removes the trailing point, then takes the base from index PointCount - 2 of
                    ' the shortened leader and the tracking point from the list's last entry.
                    rol = Leader.Points
                    Leader.RemovePoint(rol.Last)
                    BasePoint = rol.Item(Leader.PointCount - 2)
                    TrackingPoint = rol.Last
                    ' Moves the new tracking point to the constrained cursor location so it
                    ' follows the cursor again at once.
                    Vector2d.Assign(CadPanel.CursorCP.ConstrainedLocation, TrackingPoint)
                    SetConsolePrompt("Select or enter next point or enter U to undo: ")
                End If
                lPointCount -= 1
        End Select
    End Sub
    Protected Friend Overrides Sub HandleEnteredData()
        ' The first entry creates and opens the leader with text enabled, and adds the clicked
        ' point as its fixed first point.
        If lPointCount = 0 Then
            PendingEntity = GetNewEntity()
            Leader.Open()
            Leader.GripsVisible = True
            Leader.HasText = True
            BasePoint = CadPanel.CursorCP.ReturnLocation
            Leader.AddPoint(BasePoint)
            SetConsolePrompt("Select or enter next point or enter U to undo: ")
        Else
            BasePoint = TrackingPoint
            SetConsolePrompt("Select or enter next point or enter U to undo: ")
        End If
        ' Each entry appends a new tracking point at the cursor's return location; this is the
        ' point that Enter or undo removes.
        TrackingPoint = CadPanel.CursorCP.ReturnLocation
        Leader.AddPoint(TrackingPoint)
        lPointCount += 1
    End Sub

    ''' <summary>
    ''' Constructor for subclasses, which pass their own name; it does not set a status message.
    ''' </summary>
    Protected Sub New(cp As CadPanel, name As String)
        MyBase.New(cp, name)
        lCommands = {"TextLeader", "tl"}
        lEnabled = True
    End Sub
    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "TextLeader")
        lCommands = {"TextLeader", "tl"}
        lEnabled = True
        lStatusMessage = "Draw leader with text: "
    End Sub

    Public Overridable ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 1
        End Get
    End Property

    Public Overridable ReadOnly Property Commands As String() Implements ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Overridable ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_TextLeader
        End Get
    End Property

    Public Overridable ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Draw Leader with Text"
        End Get
    End Property
End Class
