' Draws a rectangle from two opposite corners, optionally turned to an orientation set with the
' Control key. The first entered point creates a four-vertex pending shape, with vertex 0 as the
' base point and vertex 2 as the tracking point. It also hooks the tracking point's Validated
' event so that TrackingPoint_Validated rebuilds the other two corners by projecting the diagonal
' onto the two orientation axes. The second entered point commits the shape to the current entity
' list. While Control is held, DrawTemp also draws an angle guide from the reference direction to
' the cursor.
Imports MainClassLibrary

Public Class tRectangle
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator

    ''' <summary>
    ''' Neither BeginTransaction nor EndTransaction resets the orientation fields, so an orientation
    ''' set with Control carries over into the next rectangle drawn by the same instance.
    ''' </summary>
    Protected angleInDegrees As Double
    Protected baseOrientation As New Vector2d(1, 0)
    ''' <summary>
    ''' Kept perpendicular to baseOrientation: an axis (x, y) gives (-y, x).
    ''' </summary>
    Protected sideOrientation As New Vector2d(0, 1)
    Protected mode As ModeEnum

    Public ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Dim classes(0) As eEntity.cEntity
            classes(0) = CadPanel.GetEntityClass(GetType(eShape.cShape))
            Return classes
        End Get
    End Property

    Protected Friend Overloads Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
        Get
            If mode = ModeEnum.SecondPoint AndAlso cmd = "U"c Then
                Return True
            End If
            Return False
        End Get
    End Property
    Protected ReadOnly Property PendingEntity As eShape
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

        mode = ModeEnum.FirstPoint
        SetConsolePrompt("Select or enter first point: ")
    End Sub


    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        ' Without a tracking point no handler was added, as when the layer check fails before the
        ' first point.
        If Me.HasTrackingPoint Then
            RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        End If
        NewEntity = PendingEntity
        MyBase.PendingEntity = Nothing
        MyBase.EndTransaction(result, returnMessage)
    End Sub

    Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics)
        ' The angle guide is drawn only with Control down and a base point set, the same condition
        ' under which TrackingPoint_Validated reorients the rectangle.
        If My.Computer.Keyboard.CtrlKeyDown AndAlso HasBasePoint Then
            Dim cursorPoint As Vector2d
            Dim distance As Double
            Dim vector As Vector2d
            Dim angle As Double
            Dim rect As RectangleF
            Dim startAngle As Single
            Dim sweepAngle As Single
            Dim pMid As PointF
            Dim pBase As PointF
            Dim pTracking As PointF
            Dim orientation As Vector2d

            cursorPoint = CadPanel.CursorCP.ReturnLocation
            vector = cursorPoint - BasePoint
            distance = VectorBase.Magnitude(vector)
            If distance > 0 Then
                angle = CadPanel.CursorCP.ReturnAngle
                ' The arc radius is a quarter of the cursor distance, and the marker circle below
                ' sits at that same quarter point along the line to the cursor.
                CadPanel.ToPCS(BasePoint, distance * 0.25, ReferenceAngle, angle, rect, startAngle, sweepAngle)
                ' Graphics.DrawArc takes degrees, so sweeps of half a degree or less draw no guide
                ' at all.
                If Math.Abs(sweepAngle) > 0.5 Then
                    orientation = New Vector2d(Math.Cos(ReferenceAngle), Math.Sin(ReferenceAngle))
                    pBase = CadPanel.ToPCS(BasePoint)
                    pTracking = CadPanel.ToPCS(BasePoint + orientation * distance)
                    g.DrawLine(CadPanel.CursorCP.TrackingPen, pBase, pTracking)
                    g.DrawArc(CadPanel.CursorCP.TrackingPen, rect, startAngle, sweepAngle)
                    pMid = CadPanel.ToPCS(Vector2d.InterpolatedPoint(BasePoint, cursorPoint, 0.25))
                    g.DrawEllipse(CadPanel.CursorCP.TrackingPen, pMid.X - 2, pMid.Y - 2, 4, 4)
                End If
            End If

        End If

        ' The base drawing always runs, whether or not the guide was drawn.
        MyBase.DrawTemp(g)

    End Sub

    Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)
        If cmd = "U"c Then
            ' Undo discards the pending shape and the tracking link but keeps the orientation for
            ' the next attempt.
            mode = ModeEnum.FirstPoint
            RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
            MyBase.PendingEntity = Nothing
            BasePoint = Nothing
            TrackingPoint = Nothing
            SetConsolePrompt("Select or enter first point: ")
        End If
    End Sub

    Protected Friend Overrides Sub HandleEnteredData()
        Select Case mode
            Case ModeEnum.FirstPoint
                MyBase.PendingEntity = New eShape(CadPanel.CurrentEntityList)
                PendingEntity.Open()
                PendingEntity.GripsVisible = True
                TrackingPoint = CadPanel.CursorCP.ReturnLocation
                BasePoint = TrackingPoint.Clone
                ' Vertices 1 and 3 start as placeholders; TrackingPoint_Validated computes them
                ' from the diagonal.
                PendingEntity.AddPointRange(New Vector2d() {BasePoint, New Vector2d, TrackingPoint, New Vector2d})
                ' Called once so the corners are set before the first Validated event.
                TrackingPoint_Validated(TrackingPoint, New EventArgs)
                AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                mode = ModeEnum.SecondPoint
                SetConsolePrompt("Select or enter next point or enter U to undo or hold Control key to change orientation angle (" & Units.GetFormattedString(angleInDegrees, "°", "#0.##") & "): ")
            Case ModeEnum.SecondPoint
                Dim msg As String = ""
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
        MyBase.New(cp, "Rectangle")
        lStatusMessage = "Draw rectangle: "
        SuppressTrackingLine = True
    End Sub
    ''' <summary>
    ''' Lets a subclass supply its own command name and status text while keeping the tracking line
    ''' suppressed.
    ''' </summary>
    Public Sub New(ByVal cp As CadPanel, ByVal name As String, ByVal statusMsg As String)
        MyBase.New(cp, name)
        lStatusMessage = statusMsg
        SuppressTrackingLine = True
    End Sub
    Protected Overridable Sub TrackingPoint_Validated(ByVal sender As Object, ByVal e As System.EventArgs)
        ' p1 is the diagonal from the base point to the tracking point.
        Dim p1 As Vector2d = TrackingPoint - BasePoint

        ' Holding Control aligns baseOrientation with the diagonal itself; a zero-length diagonal
        ' is skipped because it has no direction.
        If My.Computer.Keyboard.CtrlKeyDown AndAlso VectorBase.Magnitude(p1) > 0 Then
            Vector2d.Assign(Vector2d.UnitVector(p1), baseOrientation)
            sideOrientation.SetValues(-baseOrientation(1), baseOrientation(0))
            ' Multiplying by 180/π turns the radian angle into the degrees shown in the prompt.
            angleInDegrees = Vector2d.Angle(baseOrientation) * 180 / Math.PI
            SetConsolePrompt("Select or enter next point or enter U to undo or enter orientation angle (" & Units.GetFormattedString(angleInDegrees, "°", "#0.##") & "): ")
        End If

        Dim p2 As Vector2d = PendingEntity(1)
        Dim p3 As Vector2d = PendingEntity(3)
        ' Validation is held off while each corner is assigned, then restored.
        p2.CausesValidation = False
        ' Corner 1 is the diagonal's projection onto baseOrientation, and corner 3 is its
        ' projection onto sideOrientation. With base (0,0), tracking (4,3) and the default axes,
        ' corner 1 is (4,0) and corner 3 is (0,3). While Control is held, the base axis equals the
        ' diagonal's direction, so corner 1 lands on the tracking point and corner 3 on the base
        ' point.
        Vector2d.Assign(BasePoint + (VectorBase.Dot(p1, baseOrientation) * baseOrientation), p2)
        p2.CausesValidation = True
        p3.CausesValidation = False
        Vector2d.Assign(BasePoint + (VectorBase.Dot(p1, sideOrientation) * sideOrientation), p3)
        p3.CausesValidation = True
    End Sub

    Protected Enum ModeEnum
        FirstPoint
        SecondPoint
    End Enum

#Region "Implementation"
    Private lCommands() As String = {"Rectangle", "rec"}
    Private lEnabled As Boolean = True

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 5
        End Get
    End Property

    Public Overridable ReadOnly Property Commands() As String() Implements ItCommand.Commands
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

    Public Overridable ReadOnly Property Icon As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Rectangle
        End Get
    End Property

    Public Overridable ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Draw rectangle."
        End Get
    End Property

#End Region
End Class
