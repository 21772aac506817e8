' Transactor that returns a 2D vector, either entered directly or as the difference between two
' picked points. Without a base point it shows the first prompt. A pick there stores a base point,
' subscribes to TrackingPoint's Validated event and switches to the next prompt. From then on each
' cursor update recomputes ReturnValue as TrackingPoint minus BasePoint and raises
' DistanceChanged. A second pick ends with that difference, and "U" drops the base point to start
' over. Enter alone reuses the default, and each success stores the result as the new default.
Imports MainClassLibrary

Public Class tGetVector
    Inherits tTransactorConstrained

    Private lDefaultValue As New Vector2d
    Protected lFirstPrompt As String
    Private hasDefault As Boolean

    Private lReturnValue As New Vector2d

    Protected lNextPrompt As String

    Public Event DistanceChanged(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Reuse of the previous point is offered only while there is neither a base point nor a
    ''' default.
    ''' </summary>
    Public Overrides ReadOnly Property AllowPreviousPoint As Boolean
        Get
            If HasBasePoint OrElse hasDefault Then
                Return False
            End If
            Return True
        End Get
    End Property
    Public Property DefaultValue As Vector2d
        Get
            Return lDefaultValue
        End Get
        Set(ByVal value As Vector2d)
            Vector2d.Assign(value, lDefaultValue)
            hasDefault = True
        End Set
    End Property
    Public Property FirstPrompt As String
        Get
            Return lFirstPrompt
        End Get
        Set(ByVal value As String)
            lFirstPrompt = value
        End Set
    End Property
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            If HasBasePoint AndAlso cmd = "U"c Then
                Return True
            End If
            Return False
        End Get
    End Property
    Public Property NextPrompt As String
        Get
            Return lNextPrompt
        End Get
        Set(ByVal value As String)
            lNextPrompt = value
        End Set
    End Property
    Public ReadOnly Property ReturnValue As Vector2d
        Get
            ' A clone is returned, so callers cannot change the stored result.
            Return lReturnValue.Clone
        End Get
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' A base point supplied by the caller skips the first pick: tracking starts at once and
        ' ReturnValue already holds cursor minus base. For example, base (1,1) and cursor (4,5)
        ' give (3,4).
        If BasePoint Is Nothing Then
            SetConsolePrompt(lFirstPrompt & DefaultVectorString)
        Else
            TrackingPoint = CadPanel.CursorCP.LocationWCS
            AddHandler CType(TrackingPoint, Vector2d).Validated, AddressOf TrackingPoint_Validated
            Vector2d.Assign(TrackingPoint - BasePoint, lReturnValue)
            SetConsolePrompt(lNextPrompt & DefaultVectorString)
            OnDistanceChanged(New EventArgs())
        End If
    End Sub
    Public Sub ClearDefault()
        lDefaultValue.SetValues(0.0#, 0.0#)
        hasDefault = False
    End Sub
    Private Function DefaultVectorString() As String
        If hasDefault Then
            Return Units.GetFormattedString(lDefaultValue, CadPanel.LengthUnits,
                CadPanel.LengthUnits, CadPanel.LengthFormatTracking.Format) & " "
        Else
            Return ""
        End If
    End Function
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        If HasTrackingPoint Then
            RemoveHandler CType(TrackingPoint, Vector2d).Validated, AddressOf TrackingPoint_Validated
        End If
        If result = TransactorResultEnum.Successful Then
            DefaultValue = lReturnValue
        End If
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    Protected Friend Overrides Sub HandleEnteredData()
        If HasBasePoint Then
            ' With a base point set, the second pick takes the vector from TrackingPoint, not from
            ' ReturnLocation.
            Vector2d.Assign(TrackingPoint - BasePoint, lReturnValue)
            EndTransaction(TransactorResultEnum.Successful, "")
        ElseIf CadPanel.CursorCP.ResponseType = CadPanelCursor.ResponseTypeEnum.PointPicked Then
            TrackingPoint = CadPanel.CursorCP.ReturnLocation
            AddHandler CType(TrackingPoint, Vector2d).Validated, AddressOf TrackingPoint_Validated
            BasePoint = TrackingPoint.Clone
            SetConsolePrompt(lNextPrompt & DefaultVectorString)
        Else
            ' Any response other than a picked point is taken as the vector itself.
            Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, lReturnValue)
            EndTransaction(TransactorResultEnum.Successful, "")
        End If
    End Sub
    Protected Friend Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                ' Enter with no input succeeds only when a default exists.
                If hasDefault Then
                    Vector2d.Assign(lDefaultValue, lReturnValue)
                    EndTransaction(TransactorResultEnum.Successful, "")
                Else
                    EndTransaction(TransactorResultEnum.Failed, "failed; no vector was entered.")
                End If
            Case ConsoleControlEnum.Escape
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End Select
    End Sub
    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        If cmd = "U"c Then
            ' The handler is removed before TrackingPoint is cleared, so the old point no longer
            ' raises DistanceChanged. The first prompt is then shown again.
            RemoveHandler CType(TrackingPoint, Vector2d).Validated, AddressOf TrackingPoint_Validated
            BasePoint = Nothing
            TrackingPoint = Nothing
            SetConsolePrompt(lFirstPrompt & DefaultVectorString)
        End If
    End Sub
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "GetVector")
        lFirstPrompt = "Enter vector or first point: "
        lNextPrompt = "Enter next point: "
    End Sub
    Protected Sub OnDistanceChanged(ByVal e As EventArgs)
        RaiseEvent DistanceChanged(Me, e)
    End Sub
    Private Sub TrackingPoint_Validated(ByVal sender As Object, ByVal e As MainClassLibrary.ValidatingEventArgs)
        ' ReturnValue follows the cursor, so DistanceChanged listeners can read the current vector
        ' before it is confirmed.
        Vector2d.Assign(TrackingPoint - BasePoint, lReturnValue)
        OnDistanceChanged(New EventArgs())
    End Sub

End Class
