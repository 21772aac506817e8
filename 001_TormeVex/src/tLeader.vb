' Draws a leader without text point by point on the annotations layer. HandleEnteredData creates
' the pending eLeader on the first entry and appends a point on each later one, keeping BasePoint
' and TrackingPoint on the last two points. Typing U removes the last point, or discards the
' leader when only one point was entered. Enter removes the trailing point, closes the leader and,
' if it is valid, adds it to the entity list. Escape cancels.
Imports MainClassLibrary
Imports MainClassLibrary.TypeInterfacer

''' <summary>Represents a leader transactor.</summary>
Public Class tLeader
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator

    ''' <summary>
    ''' Number of points the user has entered; the leader holds one more, because the first entry
    ''' adds two.
    ''' </summary>
    Private lPointCount As Integer

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "Leader")
        lStatusMessage = "Draw leader: "
    End Sub

    Public ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Return {CadPanel.GetEntityClass(GetType(eLeader.cLeader))}
        End Get
    End Property

    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            ' U is accepted only after at least one point exists, so there is always something to
            ' undo.
            Return lPointCount > 0 AndAlso cmd = "U"c
        End Get
    End Property

    Private ReadOnly Property Leader As eLeader
        Get
            Return DirectCast(PendingEntity, eLeader)
        End Get
    End Property

    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        Layer.ShowUnlockMakeCurrent(CadPanel.LayerDictionary.AnnotationsLayer, True, True, False)
        lPointCount = 0
        SetConsolePrompt("Select or enter first point: ")
    End Sub

    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        ' The pending leader is handed to NewEntity on every result, including cancel and failure;
        ' it is Nothing if the only point was undone.
        NewEntity = PendingEntity
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    Protected Friend Overrides Sub HandleControlCommand(e As ConsoleEventArgs)

        Select Case e.Control
            Case ConsoleControlEnum.Enter

                ' At least three points are needed because the last one is removed just below,
                ' which leaves two or more.
                If Leader Is Nothing OrElse Leader.PointCount < 3 Then
                    AppendStatusMessage("Leader needs more points (at least three).")
                    Exit Sub
                End If

                Leader.RemovePoint(Leader.Points.Last)
                Dim r As String = ""
                Suspend()
                ' r is passed to Close and then included in the failure message when the leader is
                ' not valid.
                Leader.Close(r)

                If Leader.IsValid Then
                    CadPanel.CurrentEntityList.Open()
                    ' Grips that were shown while drawing are turned off before the leader is
                    ' stored.
                    Leader.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(Leader)
                    CadPanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, "leader added.")
                Else
                    EndTransaction(TransactorResultEnum.Failed, "failed. " & r)
                End If

            Case ConsoleControlEnum.Escape
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")

        End Select

    End Sub

    Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)

        If cmd = "U"c Then
            ' Undoing the only entered point discards the pending leader entirely and returns to
            ' the first-point prompt.
            If lPointCount = 1 Then
                PendingEntity = Nothing
                BasePoint = Nothing
                TrackingPoint = Nothing
                SetConsolePrompt("Select or enter first point: ")
            Else
                ' Otherwise the last point is removed, and the base and tracking points are read
                ' from the last two entries of p after the removal.
                Dim p As ReadOnlyList(Of Vector2d) = Leader.Points
                Dim v As Vector2d = p(p.Count - 1)
                Leader.RemovePoint(v)
                BasePoint = p(p.Count - 2)
                TrackingPoint = p(p.Count - 1)
                Vector2d.Assign(CadPanel.CursorCP.ConstrainedLocation, TrackingPoint)
                SetConsolePrompt("Select or enter next point or enter U to undo: ")
            End If

            ' Runs in both branches, so lPointCount returns to 0 after the first point is undone.
            lPointCount -= 1
        End If

    End Sub

    Protected Friend Overrides Sub HandleEnteredData()
        Dim u As Vector2d, v As Vector2d = Vector2d.ConvertFrom(CadPanel.CursorCP.ReturnLocation)

        ' On the first entry the leader gets two points at the same spot: u is a clone and stays
        ' fixed, while v is the same object that becomes TrackingPoint.
        If lPointCount = 0 Then
            u = v.Clone
            PendingEntity = New eLeader(CadPanel.CurrentEntityList)
            Leader.Open()
            Leader.GripsVisible = True
            Leader.HasText = False
            Leader.AddPoint(u)
            Leader.AddPoint(v)
            BasePoint = u
            TrackingPoint = v
            SetConsolePrompt("Select or enter next point or enter U to undo: ")
        Else
            ' Each later entry appends v, and the previous tracking point becomes the new base.
            u = TrackingPoint
            Leader.AddPoint(v)
            SetConsolePrompt("Select or enter next point or enter U to undo: ")
        End If

        BasePoint = u
        TrackingPoint = v
        lPointCount += 1
    End Sub

#Region "ItCommand"

    Public Event EnabledChanged(sender As Object, e As EventArgs) Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements ItCommand.Commands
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
            RaiseEvent EnabledChanged(Me, New EventArgs())
        End Set
    End Property

    Private lCommands As String() = {"Leader", "le"}
    Private lEnabled As Boolean = True

    Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Leader
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Draw Leader"
        End Get
    End Property

#End Region   'ItCommand

End Class
