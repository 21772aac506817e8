' Draws a regular polygon in three stages: a number prompt for the side count, a click for the
' center, then a tracking point that fixes one vertex. BeginTransaction suspends this command
' while a tGetNumber transaction runs, and its callback resumes it and stores the side count and
' step angle. The first entered point creates the pending shape with one vertex per side and
' subscribes to the tracking point's Validated event, so each change re-lays every vertex around
' the center. The second entered point commits the shape, and EndTransaction unhooks the handler
' and resets mode and the vertex list.
Imports MainClassLibrary

Public Class tPolygon
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator

    ''' <summary>
    ''' Step angle in radians between adjacent vertices, 2π divided by sides.
    ''' </summary>
    Private delta As Double
    Private getNumber As tGetNumber
    Private mode As ModeEnum = ModeEnum.Init
    Private points As New List(Of Vector2d)
    Private sides As Integer

    Public ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Dim classes(0) As eEntity.cEntity
            classes(0) = CadPanel.GetEntityClass(GetType(eShape.cShape))
            Return classes
        End Get
    End Property

    ''' <summary>
    ''' U is claimed only while the second point is awaited, which is when a pending shape exists to
    ''' undo.
    ''' </summary>
    Protected Friend Overloads Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            If mode = ModeEnum.SecondPoint AndAlso cmd = "U"c Then
                Return True
            End If
            Return False
        End Get
    End Property
    Private ReadOnly Property PendingEntity As eShape
        Get
            Return CType(MyBase.PendingEntity, eShape)
        End Get
    End Property

    Public Overrides ReadOnly Property SnapToPendingEntity As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
            Exit Sub
        End If

        ' This command waits while getNumber collects the side count; getNumber_TransactionEnded
        ' resumes it.
        Suspend()
        SetConsolePrompt("Enter number of sides: ")
        getNumber.BeginTransaction(New TransactionArgs(Me, AddressOf getNumber_TransactionEnded, Nothing))
    End Sub


    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        ' A tracking point exists only after a center was entered, so a locked layer or a canceled
        ' number prompt ends here without removing a handler.
        If Me.HasTrackingPoint Then
            RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        End If
        ' The pending shape, or Nothing if none was made, is handed over as the new entity before
        ' the reference is cleared.
        NewEntity = PendingEntity
        MyBase.PendingEntity = Nothing
        mode = ModeEnum.Init
        points.Clear()
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    Private Sub getNumber_TransactionEnded(ByVal e As TransactionArgs)
        Me.Resume(False, False)
        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; " & e.ReturnMessage)
            Case TransactorResultEnum.Successful
                sides = CInt(getNumber.ReturnValue)
                ' With the validation range set in the constructor, sides is between 3 and 1000;
                ' for 6 sides delta is about 1.047 radians, or 60 degrees.
                delta = Math.PI * 2 / sides
                mode = ModeEnum.FirstPoint
                SetConsolePrompt("Select or enter center point: ")
        End Select
    End Sub

    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        ' Undo drops the pending shape and the tracking link and returns to center entry, keeping
        ' the side count already entered.
        If cmd = "U"c Then
            mode = ModeEnum.FirstPoint
            RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
            MyBase.PendingEntity = Nothing
            BasePoint = Nothing
            TrackingPoint = Nothing
            points.Clear()
            SetConsolePrompt("Select or enter center point: ")
        End If
    End Sub

    Protected Friend Overrides Sub HandleEnteredData()
        Select Case mode
            Case ModeEnum.FirstPoint
                ' One placeholder vertex per side; TrackingPoint_Validated fills in their
                ' positions.
                For i As Integer = 1 To sides
                    points.Add(New Vector2d)
                Next
                MyBase.PendingEntity = New eShape(CadPanel.CurrentEntityList)
                PendingEntity.Open()
                PendingEntity.GripsVisible = True
                TrackingPoint = CadPanel.CursorCP.ReturnLocation
                ' BasePoint keeps the clicked location as the polygon's center, while
                ' TrackingPoint, whose Validated event drives the vertices, marks the first
                ' vertex.
                BasePoint = TrackingPoint.Clone
                PendingEntity.AddPointRange(points)
                ' Called once directly so the vertices are placed before any Validated event is
                ' raised.
                TrackingPoint_Validated(TrackingPoint, New EventArgs)
                AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                mode = ModeEnum.SecondPoint
                SetConsolePrompt("Select or enter next point or enter U to undo: ")
            Case ModeEnum.SecondPoint
                Dim msg As String = ""
                ' The command is suspended during the commit, and the shape enters the entity list
                ' only if it reports itself valid after Close.
                Suspend()
                PendingEntity.Close(msg)
                If PendingEntity.IsValid Then
                    CadPanel.CurrentEntityList.Open()
                    PendingEntity.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(PendingEntity)
                    CadPanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, "shape added.")
                Else
                    EndTransaction(TransactorResultEnum.Failed, "canceled.")
                End If
        End Select
    End Sub
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Polygon")
        getNumber = New TormeVex.tGetNumber(cp)
        ' The number prompt's validation rules limit the side count to 3 through 1000.
        getNumber.ValidationRules.Maximum = 1000
        getNumber.ValidationRules.Minimum = 3
        getNumber.ValidationRules.UseRange = UseRangeEnum.Both
        lStatusMessage = "Draw polygon: "
    End Sub
    Private Sub TrackingPoint_Validated(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Vertex k is TrackingPoint rotated about the center by k times delta. The first vertex
        ' therefore sits on the tracking point, and the rest follow at equal angle steps and the
        ' same radius; for 4 sides the angles are 0, π/2, π and 3π/2.
        Dim angle As Double = 0

        For Each point As Vector2d In points
            ' Validation is switched off while a vertex is written in two steps, assign then
            ' rotate, and switched back on after.
            point.CausesValidation = False
            Vector2d.Assign(TrackingPoint, point)
            Vector2d.Rotate(point, BasePoint, angle)
            point.CausesValidation = True
            angle += delta
        Next
    End Sub

    Private Enum ModeEnum
        Init
        FirstPoint
        SecondPoint
    End Enum

#Region "Implementation"
    Private lCommands() As String = {"Polygon", "poly"}
    Private lEnabled As Boolean = True

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 5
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

    Public ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Polygon
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Draw polygon."
        End Get
    End Property


#End Region
End Class
