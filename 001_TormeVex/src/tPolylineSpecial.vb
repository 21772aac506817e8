' Builds a polyline of a subclass-chosen type point by point from console input, and also serves
' as a command. The first entered point creates the pending entity through GetNewEntity, opens it
' and its constrained polyline, and adds a fixed base point plus a tracking point. Each later
' point fixes the current tracking point and appends a new one. lPointCount counts fixed points
' and gates the U undo. Enter drops the trailing tracking point, closes both polylines and, if the
' result is valid, adds it to the current entity list. OnNewPLCreated lets subclasses keep the
' transaction open afterwards.
Imports MainClassLibrary

''' <summary>
''' base class for transactors to construct special types of polylines,
''' with virtual methods to construct new instances of the polyline
''' and to construct the status message.
''' This class also implements ItCommand so that
''' inheritors also create commands.
''' </summary>
Public MustInherit Class tPolylineSpecial
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator

    ''' <summary>
    ''' Called once per construction, on the first entered point, to supply the concrete polyline
    ''' instance.
    ''' </summary>
    Protected MustOverride Function GetNewEntity(ByVal eLst As EntityList) As ePolylineSpecial

    Public ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            ' Reports the base polyline class, whatever subtype GetNewEntity returns.
            Dim lArr(0) As eEntity.cEntity
            lArr(0) = CadPanel.GetEntityClass(GetType(ePolyline.cPolyline))
            Return lArr
        End Get
    End Property

    ''' <summary>
    ''' Number of points fixed so far. Zero means no pending entity exists, and EndTransaction
    ''' resets it to zero.
    ''' </summary>
    Private lPointCount As Integer

    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            Return (lPointCount > 0) AndAlso (cmd = "U"c)
        End Get
    End Property

    Protected ReadOnly Property PLine As ePolylineSpecial
        Get
            Return DirectCast(PendingEntity, ePolylineSpecial)
        End Get
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' A locked layer fails the transaction before any prompt is shown.
        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
            Exit Sub
        End If
        SetConsolePrompt("Select or enter first point: ")
    End Sub

    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum,
                                           ByVal returnMessage As String)
        ' NewEntity receives the pending entity on success, failure or cancel alike, so it may be
        ' Nothing.
        NewEntity = PendingEntity
        lPointCount = 0
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    Protected Friend Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                If PLine Is Nothing Then
                    EndTransaction(TransactorResultEnum.Canceled, "canceled.")
                    Exit Sub
                End If
                Dim lPts As ReadOnlyList(Of Vector2d) = PLine.Points
                ' The last point is the cursor-following tracking point, not a confirmed one. For
                ' example, after three clicks the list holds four points and the fourth is removed
                ' here.
                PLine.RemovePoint(lPts.Item(lPts.Count - 1))
                Dim ErrorMessage As String = ""
                Suspend()
                ' Both close calls share ErrorMessage, and the constrained polyline is closed
                ' first.
                PLine.ConstrainedPolyline.Close(ErrorMessage)
                PLine.Close(ErrorMessage)
                If PLine.IsValid Then
                    CadPanel.CurrentEntityList.Open()
                    PLine.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(PLine)
                    CadPanel.CurrentEntityList.Close()

                    ' A subclass returning True keeps the transaction running after the polyline
                    ' has been added.
                    If Not OnNewPLCreated() Then
                        EndTransaction(TransactorResultEnum.Successful, "polyline added.")
                    End If
                Else
                    EndTransaction(TransactorResultEnum.Failed, "failed. " & ErrorMessage)
                End If
            Case ConsoleControlEnum.Escape
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End Select
    End Sub

    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        Select Case cmd
            Case "U"c
                Dim lPts As ReadOnlyList(Of Vector2d)

                ' Undoing the only fixed point discards the whole pending entity and returns to
                ' the first-point prompt, leaving the counter at zero.
                If lPointCount = 1 Then
                    PendingEntity = Nothing
                    BasePoint = Nothing
                    TrackingPoint = Nothing
                    SetConsolePrompt("Select or enter first point: ")
                Else
                    ' Otherwise the tracking point is removed and the last remaining point becomes
                    ' the tracking point again. For example, A, B, C(tracking) with count 2
                    ' becomes A, B with B tracking and count 1.
                    lPts = PLine.Points
                    PLine.RemovePoint(lPts.Last)
                    BasePoint = lPts(1, True)
                    TrackingPoint = lPts.Item(lPts.Count - 1)
                    Vector2d.Assign(CadPanel.CursorCP.ConstrainedLocation, TrackingPoint)
                    SetConsolePrompt("Select or enter next point or enter U to undo: ")
                End If
                lPointCount = lPointCount - 1
        End Select
    End Sub

    Protected Friend Overrides Sub HandleEnteredData()
        ' On the first point, ReturnLocation is added twice, as base and as tracking point, so a
        ' count of 1 means two points in the list.
        If lPointCount = 0 Then
            PendingEntity = GetNewEntity(CadPanel.CurrentEntityList)
            PLine.Open()
            PLine.ConstrainedPolyline.Open()
            PLine.GripsVisible = True
            BasePoint = CadPanel.CursorCP.ReturnLocation
            PLine.AddPoint(BasePoint)
            SetConsolePrompt("Select or enter next point or enter U to undo: ")
        Else
            ' On later points, the previous tracking point becomes the fixed base, and a new
            ' tracking point is appended below.
            BasePoint = TrackingPoint
            SetConsolePrompt("Select or enter next point or enter U to undo: ")
        End If
        TrackingPoint = CadPanel.CursorCP.ReturnLocation
        PLine.AddPoint(TrackingPoint)
        lPointCount = lPointCount + 1
    End Sub

    Public Sub New(ByVal cp As CadPanel, ByVal name As String)
        MyBase.New(cp, name)
        ' GetStatusMessage runs before the derived constructor's body, so overrides must not rely
        ' on fields set there.
        lStatusMessage = GetStatusMessage()
    End Sub

    ''' <summary>
    ''' By default this returns False, so the caller ends the transaction as successful.
    ''' </summary>
    Protected Overridable Function OnNewPLCreated() As Boolean
        Return False
    End Function

#Region " Command Implementation"
    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 5
        End Get
    End Property

    Protected MustOverride Function GetStatusMessage() As String

    Public MustOverride ReadOnly Property Commands As String() Implements ItCommand.Commands

    Public MustOverride ReadOnly Property Icon As Bitmap Implements ItCommand.Icon

    Private lEnabled As Boolean = True
    Public Property Enabled As Boolean Implements ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(ByVal value As Boolean)
            ' EnabledChanged is raised on every set, even when the value does not change.
            lEnabled = value
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public MustOverride ReadOnly Property TipText As String Implements ItCommand.TipText
#End Region

End Class
