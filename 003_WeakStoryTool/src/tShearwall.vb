''' <summary>
''' Implements the "shearwall"/"sw" drawing command as a two-step transaction tracked by lMode.
''' Entering the first point creates a pending eShearwall for the current entity list, gives it the
''' document's active assembly and places both endpoints at the cursor. Entering the second point
''' closes the wall; if it is valid, the wall is added to the entity list and the transaction ends
''' successfully, otherwise it ends as failed. "U" during the second step discards the pending wall
''' and restarts, and Escape cancels. EndTransaction hands the pending wall to NewEntity and clears
''' the tracking state for every outcome.
''' </summary>
Public Class tShearwall
    Inherits TormeVex.tTransactorConstrained
    Implements TormeVex.ItCommand

#Region " Public Properties "

    Public ReadOnly Property Category As Integer Implements TormeVex.ItCommand.Category
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Commands As String() Implements TormeVex.ItCommand.Commands
        Get
            Return lCommands
        End Get
    End Property

    Public Property Enabled As Boolean Implements TormeVex.ItCommand.Enabled
        Get
            Return lEnabled
        End Get
        Set(value As Boolean)
            lEnabled = value
            ' EnabledChanged is raised on every set, even when the value does not change.
            RaiseEvent EnabledChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon As Bitmap Implements TormeVex.ItCommand.Icon
        Get
            Return My.Resources.Icon16_NewShearwall
        End Get
    End Property

    Public ReadOnly Property TipText As String Implements TormeVex.ItCommand.TipText
        Get
            Return "Draw shearwall"
        End Get
    End Property

#End Region

#Region " Public Methods "

    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "Shearwall")
        lStatusMessage = "Draw Shearwall: "
    End Sub

    Public Overrides Sub BeginTransaction(e As TormeVex.TransactionArgs)

        MyBase.BeginTransaction(e)
        ' Each new transaction starts in first-point mode with no pending wall.
        SetConsolePrompt("Select or enter first point: ")
        lMode = ModeEnum.FirstPoint
        PendingEntity = Nothing
        BasePoint = Nothing
        TrackingPoint = Nothing
        Return

    End Sub

#End Region

#Region " Protected methods "

    Protected Overrides Default ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            ' Only "U" during the second step is claimed, so it is not handled before a first
            ' point exists.
            If lMode = ModeEnum.SecondPoint AndAlso cmd = "U"c Then
                Return True
            End If
            Return False
        End Get
    End Property

    Protected Overrides Sub EndTransaction(result As TormeVex.TransactorResultEnum, returnMessage As String)
        ' NewEntity takes the pending wall before it is cleared, whatever the result. After a
        ' cancel or failure it therefore holds the uncommitted wall, or Nothing.
        NewEntity = PendingEntity
        PendingEntity = Nothing
        BasePoint = Nothing
        TrackingPoint = Nothing
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    Protected Overrides Sub HandleCharCommandInternal(cmd As Char)
        Select Case cmd
            Case "U"c
                ' Discards the pending wall, which was never added to the list, and goes back to
                ' waiting for a first point.
                SetConsolePrompt("Select or enter first point: ")
                lMode = ModeEnum.FirstPoint
                PendingEntity = Nothing
                BasePoint = Nothing
                TrackingPoint = Nothing

        End Select
    End Sub

    Protected Overrides Sub HandleControlCommand(e As TormeVex.ConsoleEventArgs)
        Select Case e.Control
            Case TormeVex.ConsoleControlEnum.Escape
                EndTransaction(TormeVex.TransactorResultEnum.Canceled, "Shearwall operation canceled.")
        End Select

    End Sub

    Protected Overrides Sub HandleEnteredData()

        Select Case lMode

            Case ModeEnum.FirstPoint
                SetConsolePrompt("Select or enter next point or enter U to undo: ")
                PendingEntity = New eShearwall(CadPanel.CurrentEntityList)
                Shearwall.Open()
                Shearwall.SheathingAssembly = CType(CadPanel, CadPanel).Document.ActiveAssembly
                Shearwall.GripsVisible = True
                ' Both endpoints take the cursor's return location, so the wall has zero length
                ' until the second point is entered.
                MainClassLibrary.Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Shearwall.Point0)
                MainClassLibrary.Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Shearwall.Point1)

                BasePoint = Shearwall.Point0
                TrackingPoint = Shearwall.Point1
                lMode = ModeEnum.SecondPoint

            Case ModeEnum.SecondPoint
                Dim msg As String = ""

                Suspend()
                ' Close fills msg, which becomes part of the failure message.
                Shearwall.Close(msg)
                If Shearwall.IsValid Then
                    ' The entity list is opened and closed around the Add.
                    CadPanel.CurrentEntityList.Open()
                    Shearwall.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(Shearwall)
                    CadPanel.CurrentEntityList.Close()
                    EndTransaction(TormeVex.TransactorResultEnum.Successful, "New line added.")
                Else
                    EndTransaction(TormeVex.TransactorResultEnum.Failed, "Shearwall not valid. " + msg + " Transaction failed.")
                End If

        End Select

    End Sub

#End Region

#Region " Private Fields "

    Private lMode As ModeEnum

    Private lCommands As String() = {"shearwall", "sw"}

    Private lEnabled As Boolean = True

    Public Shadows Event EnabledChanged As EventHandler Implements TormeVex.ItCommand.EnabledChanged

#End Region

#Region " Private Properties "

    ''' <summary>
    ''' A typed view of PendingEntity; it is Nothing when no wall is being drawn.
    ''' </summary>
    Private ReadOnly Property Shearwall As eShearwall
        Get
            Return CType(PendingEntity, eShearwall)
        End Get
    End Property

#End Region

    Private Enum ModeEnum
        FirstPoint
        SecondPoint
    End Enum

End Class
