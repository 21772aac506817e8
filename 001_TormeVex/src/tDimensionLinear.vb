' Drives an interactive linear-dimension command in three steps: the first point, the second
' point, then the placement of the dimension line. HandleEnteredData moves the mode field forward
' on each entered point. TrackingPoint_Validated, hooked to the current tracking point, copies the
' cursor into Point0, Point1 or Span1 as the user moves, so the pending dimension follows the
' mouse. During the second step, holding Ctrl turns the dimension toward the cursor and makes
' DrawTemp draw an angle guide. Whenever the tracking point is replaced, cleared or the command
' ends, the handler is first removed from the old point. U steps back one mode.
Imports System.Drawing
Imports System.Windows.Forms
Imports MainClassLibrary

Public Class tDimensionLinear
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator

#Region " Private Fields"

    ''' <summary>
    ''' Orthogonal state passed to eDimensionLinear.RotateOrtho during placement. It is reset to
    ''' False each time the second point is entered.
    ''' </summary>
    Private isOrtho As Boolean
    ''' <summary>
    ''' Unit vector from Point0 to Point1, fixed when the second point is entered. During placement
    ''' it is compared with the dimension's Ux and Uy to decide whether to rotate.
    ''' </summary>
    Private Uextents As Vector2d
    Private Enum ModeEnum
        FirstPoint
        SecondPoint
        ThirdPoint
    End Enum
    ''' <summary>
    ''' Selects which point HandleEnteredData fixes next and which point TrackingPoint_Validated
    ''' moves.
    ''' </summary>
    Private mode As ModeEnum
    Private lCommands() As String = {"DimensionLinear", "d"}

#End Region 'Private Fields

#Region "Interface Implementation"

    Private lEnabled As Boolean = True
    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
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
    ''' <summary>
    ''' The setter raises EnabledChanged on every assignment, even when the value does not change.
    ''' </summary>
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
            Return My.Resources.Icon_DimensionLinear
        End Get
    End Property
    Public Overridable ReadOnly Property TipText As String Implements ItCommand.TipText
        Get
            Return "Draw linear dimension."
        End Get
    End Property

#End Region 'Interface Implementation

#Region " Public Nested Class Methods"

    ' PUBLIC NESTED CLASSES METHODS ================================================
    '   Public Functions and Properties.

#Region "Public Overridable Properties"

    ''' <summary>
    ''' A one-element array holding the entity class that CadPanel registers for cDimensionLinear.
    ''' </summary>
    Public Overridable ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            Dim creates(0) As eEntity.cEntity
            creates(0) = CadPanel.GetEntityClass(GetType(eDimensionLinear.cDimensionLinear))
            Return creates
        End Get
    End Property

#End Region 'Public Overridable Properties

#Region "Public Overrides Functions"

    ''' <summary>
    ''' The base is set up first. The mode is then reset so that a reused instance starts again at
    ''' the first point. The layer from GetNewEntityLayer, which a subclass may override, is
    ''' prepared before prompting.
    ''' </summary>
    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        mode = ModeEnum.FirstPoint
        With CadPanel
            Layer.ShowUnlockMakeCurrent(GetNewEntityLayer, True, True, False)
        End With
        SetConsolePrompt("Select or enter first point: ")
    End Sub

#End Region 'Public Overrides Functions

#End Region 'Public Nested Class Methods

#Region " Private Nested Class Methods"

    ' PRIVATE NESTED CLASS METHODS ==================================================

#Region "Draw Temp"

    ''' <summary>
    ''' Draw temporary graphics.
    ''' </summary>
    ''' <param name="g">Graphics to draw on.</param>
    Protected Friend Overrides Sub DrawTemp(g As Graphics)
        ' The guide is drawn under the same conditions in which TrackingPoint_Validated turns the
        ' dimension to the cursor: the second step, Ctrl held down and an existing base point.
        If mode = ModeEnum.SecondPoint AndAlso
          My.Computer.Keyboard.CtrlKeyDown AndAlso HasBasePoint() Then
            Dim mouseLoc As Vector2d = CadPanel.CursorCP.ReturnLocation
            Dim vec = mouseLoc - BasePoint
            Dim dist = Vector2d.Magnitude(vec)
            ' This is skipped when the cursor lies on the base point, since no direction can be
            ' taken from a zero-length vector.
            If dist > 0 Then
                Dim rectf As RectangleF
                Dim startAngleCircle As Single
                Dim sweepAngleCircle As Single
                Dim angle = CadPanel.CursorCP.ReturnAngle
                ' Fills the arc rectangle and its start and sweep angles for a circle of a quarter
                ' of the cursor distance, running from ReferenceAngle to the cursor angle. For
                ' example, a cursor 40 units away gives a radius of 10.
                CadPanel.ToPCS(BasePoint, dist * 0.25, ReferenceAngle, angle,
                                   rectf, startAngleCircle, sweepAngleCircle)
                ' Drops arcs too small to see: the sweep must be over 0.5 and the rectangle wider
                ' than 2.
                If Math.Abs(sweepAngleCircle) > 0.5 AndAlso rectf.Width > 2 Then
                    Dim pt As PointF
                    Dim uRef = New Vector2d(Math.Cos(ReferenceAngle), Math.Sin(ReferenceAngle))
                    pt = CadPanel.ToPCS(BasePoint)
                    ' The reference ray runs from the base point along ReferenceAngle and is as
                    ' long as the cursor distance.
                    Dim ptp = CadPanel.ToPCS(BasePoint + uRef * dist)
                    g.DrawLine(CadPanel.CursorCP.TrackingPen, pt, ptp)
                    g.DrawArc(CadPanel.CursorCP.TrackingPen,
                                  rectf, startAngleCircle, sweepAngleCircle)
                    ' Marks the point a quarter of the way toward the cursor with a circle 4
                    ' across. The rectangle is offset by 2 each way so the circle is centred on
                    ' that point.
                    pt = CadPanel.ToPCS(Vector2d.InterpolatedPoint(BasePoint, mouseLoc, 0.25))
                    g.DrawEllipse(CadPanel.CursorCP.TrackingPen, pt.X - 2, pt.Y - 2, 4, 4)
                End If
            End If
        End If
        ' Base drawing runs in every case, after any guide.
        MyBase.DrawTemp(g)
    End Sub

#End Region 'Draw Temp

#Region "End Transaction"

    ''' <summary>
    ''' End transaction.
    ''' </summary>
    ''' <param name="result">Successful or failed.</param>
    ''' <param name="returnMessage">This message will be sent to the console when the transaction is terminated.</param>
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        ' Unhooked first so the cursor stops writing into the dimension once the command ends.
        If Me.HasTrackingPoint Then
            RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        End If
        If result = TransactorResultEnum.Successful Then
            ' On success, Point1 is copied into the cursor's previous point.
            Vector2d.Assign(Dimension.Point1, CadPanel.CursorCP.PreviousPoint)
        End If
        ' Note that base transactor end transaction clears the pendingentity,
        ' so the newentity has to be assigned first!
        NewEntity = PendingEntity
        MyBase.EndTransaction(result, returnMessage)
    End Sub

#End Region 'End Transaction

#Region "Get New Entity"

    ''' <summary>
    ''' Get a new entity.
    ''' </summary>
    ''' <returns>The new entity.</returns>
    Protected Overridable Function GetNewEntity() As eEntity
        ' Whatever an override returns must convert to eDimensionLinear, because the Dimension
        ' property reads PendingEntity as that type.
        Return New eDimensionLinear(CadPanel.CurrentEntityList)
    End Function

#End Region 'Get New Entity

#Region "Get New Entity's Layer"

    ''' <returns>The layer to place the new entity on.</returns>
    Protected Overridable Function GetNewEntityLayer() As Layer
        Return CadPanel.LayerDictionary.DimensionsLayer
    End Function

#End Region 'Get New Entity's Layer

#Region "Handle Character Command"

    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            ' AndAlso binds tighter than OrElse. So this is True only for U while the second or
            ' third point is awaited.
            If mode <> ModeEnum.SecondPoint AndAlso mode <> ModeEnum.ThirdPoint OrElse cmd <> "U"c Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Handle a character command from the console.
    ''' </summary>
    ''' <param name="cmd">The character command.</param>
    Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)
        If cmd = "U"c Then
            ' Undo from the second step drops the pending dimension and goes back to picking the
            ' first point.
            If mode = ModeEnum.SecondPoint Then
                mode = ModeEnum.FirstPoint
                PendingEntity = Nothing
                BasePoint = Nothing
                ' The handler must be removed before the tracking point is cleared, while the
                ' object it was added to is still reachable.
                If Me.HasTrackingPoint Then
                    RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                End If
                TrackingPoint = Nothing
                SetConsolePrompt("Select or enter first point: ")
            ElseIf mode = ModeEnum.ThirdPoint Then
                ' Undo from the placement step returns to picking Point1. The base is reset to
                ' Point0, and a fresh tracking point is taken from the cursor.
                mode = ModeEnum.SecondPoint
                BasePoint = Dimension.Point0
                If Me.HasTrackingPoint Then
                    RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                End If
                TrackingPoint = CadPanel.CursorCP.ReturnLocation
                AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                SetConsolePrompt("Select or enter second point: ")
            End If
        End If
    End Sub

#End Region 'Handle Character Command

#Region "Handle Entered Data"

    ''' <summary>
    ''' Handle entered data.
    ''' </summary>
    Protected Friend Overrides Sub HandleEnteredData()
        Select Case mode
            Case ModeEnum.FirstPoint
                PendingEntity = GetNewEntity()
                PendingEntity.Open()
                ' The dimension starts out at the view angle. During the second step, Ctrl can
                ' turn it toward the cursor.
                Dimension.Angle = CadPanel.ViewAngle
                PendingEntity.GripsVisible = True
                ' Give whatever initial values to the entity.
                Dim loc As Vector2d = CadPanel.CursorCP.ReturnLocation
                ' Placeholder geometry: both end points sit at the cursor and both spans sit 10
                ' units above it. A click at (5,5) puts Span0 and Span1 at (5,15) until the cursor
                ' moves them.
                Dim v = New Vector2d(loc(0), loc(1) + 10)
                Vector2d.Assign(loc, Dimension.Point0)
                Vector2d.Assign(loc, Dimension.Point1)
                Vector2d.Assign(v, Dimension.Span0)
                Vector2d.Assign(v, Dimension.Span1)
                BasePoint = Dimension.Point0
                ' A fresh tracking point is taken from the cursor. Once its handler is attached,
                ' later cursor moves set Point0 or Point1 through TrackingPoint_Validated.
                TrackingPoint = CadPanel.CursorCP.ReturnLocation
                AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                mode = ModeEnum.SecondPoint
                SetConsolePrompt("Select or enter next point or enter U to undo: ")
            Case ModeEnum.SecondPoint
                ' The base moves to Point1 for the placement step.
                BasePoint = Dimension.Point1
                isOrtho = False
                ' For example, Point0 (0,0) and Point1 (3,4) give Uextents of (0.6,0.8) after
                ' conversion to a unit vector.
                Uextents = Dimension.Point1 - Dimension.Point0
                Vector2d.ConvertToUnitVector(Uextents)
                ' The old tracking point is unhooked before a new one is taken. This keeps only
                ' one point writing into the dimension.
                If HasTrackingPoint Then
                    RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                End If
                TrackingPoint = CadPanel.CursorCP.ReturnLocation
                AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                mode = ModeEnum.ThirdPoint
            Case ModeEnum.ThirdPoint
                Dim errmsg As String = ""
                ' Important! Suspend this transaction (so the tracking and
                ' base points aren't reset) while committing the pending dimension.
                Suspend()
                ' Close puts any error text into errmsg. IsValid then decides between adding the
                ' dimension and ending with that message.
                PendingEntity.Close(errmsg)
                If PendingEntity.IsValid Then
                    ' The entity list is opened only for the Add and closed right after it.
                    CadPanel.CurrentEntityList.Open()
                    PendingEntity.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(PendingEntity)
                    CadPanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, "dimension added.")
                Else
                    EndTransaction(TransactorResultEnum.Failed, "failed. " & errmsg)
                End If
        End Select
    End Sub

#End Region 'Handle Entered Data

#End Region 'Private Nested Class Methods

#Region "Constructors"

    ' CONSTRUCTORS ==============================================================
    ''' <summary>
    ''' Create new instance.
    ''' </summary>
    Protected Sub New(cp As CadPanel, name As String)
        ' Lets a subclass give its own command name while keeping this behaviour.
        MyBase.New(cp, name)
    End Sub
    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "DimensionLinear")
        ' Status text for this command.
        lStatusMessage = "Draw dimension: "
    End Sub

#End Region 'Constructors

#Region " Private Event Handlers"

    ' PRIVATE EVENT HANDLERS ========================================================
#Region "Tracking Point Event Handlers"

    ''' <summary>
    ''' Handle tracking point updated event from point such as when cursor moved.
    ''' </summary>
    ''' <param name="sender">The cursor point.</param>
    ''' <param name="e">Event data.</param>
    Private Sub TrackingPoint_Validated(sender As Object, e As ValidatingEventArgs)
        ' Runs on each validated tracking-point move. The current mode decides which part of the
        ' dimension follows the cursor.
        Select Case mode
            Case ModeEnum.FirstPoint
                Vector2d.Assign(TrackingPoint, Dimension.Point0)
            Case ModeEnum.SecondPoint
                ' With Ctrl held, the dimension angle becomes the direction from Point0 to the
                ' cursor.
                If My.Computer.Keyboard.CtrlKeyDown Then
                    Dimension.Angle = Vector2d.Angle(CadPanel.CursorCP.ReturnLocation _
                        - Dimension.Point0)
                End If
                Vector2d.Assign(TrackingPoint, Dimension.Point1)
            Case ModeEnum.ThirdPoint
                ' During placement the cursor sets Span1. The tests below then decide whether to
                ' call RotateOrtho.
                Vector2d.Assign(TrackingPoint, Dimension.Span1)
                ' If the extents are within 1e-6 of perpendicular to Ux, RotateOrtho is applied
                ' with the current isOrtho, without toggling it.
                If Math.Abs(Vector2d.Dot(Uextents, Dimension.Ux)) < 0.000001 Then
                    eDimensionLinear.RotateOrtho(Dimension, isOrtho)
                ElseIf Math.Abs(Vector2d.Dot(Uextents, Dimension.Uy)) > 0.000001 Then
                    Dim cLoc As Vector2d = CadPanel.CursorCP.LocationWCS()
                    Dim TrackingWCS As Vector2d = cLoc
                    Dim ctp As Vector2d = cLoc
                    ' vseg is the unit direction toward the cursor from whichever of Point0 and
                    ' Point1 Vector2d.Closest returns for the cursor.
                    Dim vseg As Vector2d = Vector2d.UnitVector(TrackingWCS -
                        Vector2d.Closest(ctp, {Dimension.Point0, Dimension.Point1}))
                    Dim dtx As Double = Vector2d.Dot(vseg, Dimension.Ux)
                    Dim dty As Double = Vector2d.Dot(vseg, Dimension.Uy)
                    ' Toggles when the cursor direction lies more along Ux than 1.5 times along
                    ' Uy. For example, vseg (0.9,0.436) gives 0.9 > 0.654, so it toggles. Every
                    ' event that passes this test flips isOrtho again.
                    If Math.Abs(dtx) > 1.5 * Math.Abs(dty) Then
                        isOrtho = Not isOrtho
                        eDimensionLinear.RotateOrtho(Dimension, isOrtho)
                    End If
                End If
        End Select
    End Sub

#End Region 'Tracking Point Event Handlers

#End Region 'Private Event Handlers

#Region " Private Methods "

    ' PRIVATE METHODS ===============================================================
    Private ReadOnly Property Dimension As eDimensionLinear
        Get
            ' All dimension reads and writes above go through this view of PendingEntity as an
            ' eDimensionLinear.
            Return PendingEntity
        End Get
    End Property

#End Region 'Private Methods

End Class
