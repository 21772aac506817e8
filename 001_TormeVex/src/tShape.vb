' Interactive drawing commands for a star-shaped shape, an arc and a circle, each a constrained
' transactor that also acts as a command and an entity creator. Each class keeps a private mode
' that advances with every HandleEnteredData call. The first entry creates and opens a pending
' entity with visible grips and sets BasePoint and TrackingPoint. Later entries fix further
' points, and the last one suspends actions, closes the entity and, if it is valid, adds it to the
' current entity list between Open and Close before ending the transaction. A typed "U" steps the
' mode back through HandleCharCommandInternal, for letters that HandlesCharCommandInternal claims.
' EndTransaction hands the pending entity to NewEntity and resets the mode so the same object can
' run again.
Imports MainClassLibrary

'***************************************************************************************************
Public Class tStar
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator
    '***********************************************************************************************
    Private delta As Double
    ''' <summary>
    ''' Sub-transactor that reads the point count; its range is set in the constructor and its
    ''' result is read in getNumber_TransactionEnded.
    ''' </summary>
    Private getNumber As tGetNumber
    ''' <summary>
    ''' Init until the point count is accepted; FirstPoint, SecondPoint and ThirdPoint then track
    ''' which pick comes next.
    ''' </summary>
    Private mode As ModeEnum = ModeEnum.Init
    ''' <summary>
    ''' Vertex count of the shape, twice the number entered, so the vertices can alternate between
    ''' two radii.
    ''' </summary>
    Private numberOfPoints As Integer
    ''' <summary>
    ''' Vertex objects passed to the shape through AddPointRange and repositioned in
    ''' TrackingPoint_Validated; cleared on undo and at the end of each transaction so the next
    ''' center pick starts from an empty list.
    ''' </summary>
    Private points As New MainClassLibrary.List(Of Vector2d)(New Vector2d() {})
    ''' <summary>
    ''' Distance from the center to the first radius pick; the second radius layout places alternate
    ''' vertices at this distance.
    ''' </summary>
    Private radius1 As Double
    Private lCommands As String()
    Private lEnabled As Boolean
    '***********************************************************************************************
    Private Enum ModeEnum
        ''' <summary>
        ''' Waiting for the count from getNumber; HandleEnteredData has no case for this mode, so
        ''' entries are ignored until the count arrives.
        ''' </summary>
        Init
        FirstPoint
        SecondPoint
        ThirdPoint
    End Enum
    '***********************************************************************************************
    Private Shadows ReadOnly Property PendingEntity As eShape
        Get
            ' Typed eShape view of the base pending entity; assignments in this class still go
            ' through MyBase.PendingEntity.
            Return MyBase.PendingEntity
        End Get
    End Property
    '***********************************************************************************************
    Public Overrides ReadOnly Property SnapToPendingEntity As Boolean
        Get
            Return False
        End Get
    End Property
    '***********************************************************************************************
    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' A locked current layer ends the transaction as Failed before any prompt is shown.
        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
        Else
            ' This transactor stays suspended while getNumber collects the count;
            ' getNumber_TransactionEnded resumes it.
            Suspend()
            SetConsolePrompt("Enter number of points: ")
            ' The callback runs when getNumber ends, whatever its result, and moves mode out of
            ' Init on success.
            getNumber.BeginTransaction(New TransactionArgs(Me, New TransactorCallBack(AddressOf getNumber_TransactionEnded), Nothing))
        End If
    End Sub
    '***********************************************************************************************
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        ' The handler is only attached once a center has been picked, so it is detached only when
        ' a tracking point exists.
        If HasTrackingPoint Then RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
        ' The shape, whether finished or abandoned, is passed out through NewEntity before the
        ' pending reference is cleared.
        NewEntity = PendingEntity
        MyBase.PendingEntity = Nothing
        ' mode and points are reset so the next BeginTransaction starts again from the count
        ' prompt.
        mode = ModeEnum.Init
        points.Clear()
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    '***********************************************************************************************
    Private Sub getNumber_TransactionEnded(e As TransactionArgs)
        ' Resumes this transactor whatever getNumber returned, before the result is acted on.
        [Resume](False, False)
        Select Case e.Result
            Case TransactorResultEnum.Canceled
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case TransactorResultEnum.Failed
                EndTransaction(TransactorResultEnum.Failed, "failed; " + e.ReturnMessage)
            Case TransactorResultEnum.Successful
                ' Each entered point gives an outer and an inner vertex: entering 5 gives 10
                ' vertices and delta = 2π/10, so neighbours are 36 degrees apart. With the
                ' constructor's limits of 3 to 1000 the count lies between 6 and 2000.
                numberOfPoints = CInt(getNumber.ReturnValue * 2)
                delta = (2 * Math.PI) / numberOfPoints
                mode = ModeEnum.FirstPoint
                SetConsolePrompt("Select or enter center point: ")
        End Select
    End Sub
    '***********************************************************************************************
    Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)
        If cmd = "U"c Then
            ' Undo during the first radius pick discards the whole pending shape and its vertices
            ' and returns to the center prompt.
            If mode = ModeEnum.SecondPoint Then
                mode = ModeEnum.FirstPoint
                ' Detached while TrackingPoint still refers to the point the handler was attached
                ' to, before that reference is cleared.
                RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                MyBase.PendingEntity = Nothing
                BasePoint = Nothing
                TrackingPoint = Nothing
                points.Clear()
                SetConsolePrompt("Select or enter center point: ")
            Else
                ' Undo during the second radius pick only steps back to SecondPoint; the handler
                ' stays attached, so the next validation lays the vertices out as a regular
                ' polygon again and the next pick measures radius1 anew.
                mode = ModeEnum.SecondPoint
                SetConsolePrompt("Select or enter point on first radius: ")
            End If
        End If
    End Sub
    '***********************************************************************************************
    Protected Friend Overrides Sub HandleEnteredData()
        Select Case mode
            Case ModeEnum.FirstPoint    ' Get center point.
                ' One vertex object per vertex; the list is empty here because EndTransaction and
                ' undo both clear it.
                For j As Integer = 1 To numberOfPoints
                    points.Add(New Vector2d(), False)
                Next
                MyBase.PendingEntity = New eShape(CadPanel.CurrentEntityList)
                MyBase.PendingEntity.Open()
                MyBase.PendingEntity.GripsVisible = True
                ' The tracking point comes from the cursor's return location, and BasePoint is
                ' cloned from it so the center stays put while the tracking point moves.
                TrackingPoint = CadPanel.CursorCP.ReturnLocation
                BasePoint = TrackingPoint.Clone()
                PendingEntity.AddPointRange(points)
                ' Called once directly so the vertices are laid out before the first cursor move,
                ' then subscribed so every later validation relays them.
                TrackingPoint_Validated(TrackingPoint, New EventArgs)
                AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
                mode = ModeEnum.SecondPoint
                SetConsolePrompt("Select or enter point on first radius or enter U to undo: ")
            Case ModeEnum.SecondPoint
                ' The first radius is the center-to-cursor distance at this pick; the vertices
                ' keep their polygon layout until the next validation, which uses the two-radius
                ' layout because mode is then ThirdPoint.
                radius1 = Vector2d.Distance(BasePoint, TrackingPoint)
                SetConsolePrompt("Select or enter point on second radius or enter U to undo: ")
                mode = ModeEnum.ThirdPoint
            Case ModeEnum.ThirdPoint
                ' Suspend actions because errors will be thrown (by Layr.Add method) if actions are enabled
                ' when invoking Layer.Add method.
                Dim reason As String = ""
                Suspend()
                MyBase.PendingEntity.Close(reason)
                ' Only a valid shape is added, inside an Open/Close pair on the current entity
                ' list, with grips hidden before it is stored.
                If MyBase.PendingEntity.IsValid Then
                    CadPanel.CurrentEntityList.Open()
                    MyBase.PendingEntity.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(MyBase.PendingEntity)
                    CadPanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, "shape added.")
                Else
                    ' An invalid shape ends the transaction as Failed, and EndTransaction still
                    ' passes it to NewEntity.
                    EndTransaction(TransactorResultEnum.Failed, "canceled.")
                End If
        End Select
    End Sub
    '***********************************************************************************************
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Star")
        lCommands = New String() {"Star"}
        lEnabled = True
        ' The count prompt accepts values from 3 to 1000, checked at both ends.
        getNumber = New tGetNumber(cp)
        getNumber.ValidationRules.Maximum = 1000
        getNumber.ValidationRules.Minimum = 3
        getNumber.ValidationRules.UseRange = UseRangeEnum.Both
        lStatusMessage = "Draw star: "
    End Sub
    '***********************************************************************************************
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            ' Undo is claimed while either radius is being picked.
            Return (mode = ModeEnum.SecondPoint OrElse mode = ModeEnum.ThirdPoint) AndAlso cmd = "U"c
        End Get
    End Property
    '***********************************************************************************************
    Private Sub TrackingPoint_Validated(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Rotation angle of the current vertex, stepping by delta from 0 so the vertices go once
        ' around the center.
        Dim angle As Double = 0
        ' While the first radius is picked, every vertex is the cursor point rotated about the
        ' center by its index times delta, giving a regular polygon with one vertex under the
        ' cursor.
        If mode = ModeEnum.SecondPoint Then
            ' We are building a star-shaped polygon.
            For Each p As Vector2d In points
                ' Validation is off while a vertex is moved, so Assign and Rotate change it
                ' without raising validation, and it is switched back on afterwards.
                p.CausesValidation = False
                Vector2d.Assign(TrackingPoint, p)
                Vector2d.Rotate(p, BasePoint, angle)
                p.CausesValidation = True
                angle += delta
            Next p
        Else
            ' We are building a star-shaped polyline with 2 radii.
            Dim d2 As Double = Vector2d.Distance(TrackingPoint, BasePoint)
            If d2 = 0 Then Exit Sub  ' In case points are degenerate.
            ' Interpolates from the center toward the cursor with fraction radius1 / d2: with
            ' radius1 = 10 and the cursor 4 away, the fraction is 2.5 and the point lies 10 from
            ' the center on the same ray.
            Dim secondPoint As Vector2d = Vector2d.InterpolatedPoint(BasePoint, TrackingPoint, radius1 / d2)
            ' Vertices alternate, with the cursor radius at index 0 and every even index, and the
            ' first radius at every odd index, each rotated by its own multiple of delta.
            Dim firstPointOfSecondSide As Boolean = False
            For Each p As Vector2d In points
                p.CausesValidation = False
                If firstPointOfSecondSide Then
                    Vector2d.Assign(secondPoint, p)    ' Radius 1.
                Else
                    Vector2d.Assign(TrackingPoint, p)  ' Radius 2.
                End If
                Vector2d.Rotate(p, BasePoint, angle)
                p.CausesValidation = True
                firstPointOfSecondSide = Not firstPointOfSecondSide
                angle += delta
            Next p
        End If
    End Sub
    '***********************************************************************************************
    Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            ' This transactor creates entities Shape.
            Return New eEntity.cEntity() {CadPanel.GetEntityClass(GetType(eShape.cShape))}
        End Get
    End Property
    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged
    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            ' Same category value as the other two commands in this file.
            Return 5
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
            ' EnabledChanged is raised on every set, even when the value does not change.
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property
    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Star
        End Get
    End Property
    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Draw polygon."
        End Get
    End Property
    '***********************************************************************************************
End Class
'***************************************************************************************************
Public Class tArc
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator
    '***********************************************************************************************
    Private mode As ModeEnum
    Private lCommands As String()
    Private lEnabled As Boolean
    '***********************************************************************************************
    Private Enum ModeEnum
        ''' <summary>
        ''' FirstPoint starts the arc, SecondPoint fixes the point stored in Grip, and ThirdPoint
        ''' takes the last pick, during which Point1 follows the cursor.
        ''' </summary>
        FirstPoint
        SecondPoint
        ThirdPoint
    End Enum
    '***********************************************************************************************
    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' A locked layer fails at once; an off or frozen layer is instead passed to
        ' Layer.ShowUnlockMakeCurrent so drawing can go on.
        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
        Else
            ' Check if current layer is "off" or "frozen".
            If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
                ' Current layer is "off" or "frozen".
                ' Make it "on", "thaw" and "unlock" it, and make it the current layer.
                Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
            End If
            ' Clears any tracking point left from an earlier use before the first pick.
            TrackingPoint = Nothing
            SetConsolePrompt("Select or enter first point: ")
        End If
    End Sub
    '***********************************************************************************************
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        ' Any pending arc, valid or not, is handed to NewEntity, and mode returns to FirstPoint
        ' for the next use.
        NewEntity = PendingEntity
        mode = ModeEnum.FirstPoint
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    '***********************************************************************************************
    Private ReadOnly Property Arc As eArc
        Get
            ' Typed view of the pending entity as an eArc.
            Return PendingEntity
        End Get
    End Property
    '***********************************************************************************************
    Private Sub Grip_Validating(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Set original endpoint to location of current endpoint.
        ' This is necessary because tracking point may be snapped to the grip at the start of
        ' the arc. Therefore, this event handler is needed to "unsnap" the tracking point.
        ' Otherwise, when the user moves the mouse, this event handler will change the "snappable"
        ' location of the tracking point.
        Arc.Point1.CausesValidation = False
        ' Copies the location of Grip into Point1 with the validation of Point1 off, so while the
        ' second point is picked the end of the arc sits on the grip.
        Vector2d.Assign(Arc.Grip, Arc.Point1)
        Arc.Point1.CausesValidation = True
    End Sub
    '***********************************************************************************************
    Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)
        If cmd = "U"c Then
            ' Undo during the second pick drops the whole arc; the handler is removed while Arc
            ' still refers to the pending arc, before PendingEntity is cleared.
            If mode = ModeEnum.SecondPoint Then
                mode = ModeEnum.FirstPoint
                RemoveHandler Arc.Grip.Validating, AddressOf Grip_Validating
                PendingEntity = Nothing
                BasePoint = Nothing
                TrackingPoint = Nothing
                SetConsolePrompt("Select or enter first point: ")
            ElseIf mode = ModeEnum.ThirdPoint Then
                ' Undo during the third pick goes back to tracking Grip from Point0 and reattaches
                ' the handler, so Point1 again follows the grip.
                mode = ModeEnum.SecondPoint
                BasePoint = Arc.Point0
                TrackingPoint = Arc.Grip
                AddHandler Arc.Grip.Validating, AddressOf Grip_Validating
                SetConsolePrompt("Select or enter next point: ")
            End If
        End If
    End Sub
    '***********************************************************************************************
    Protected Friend Overrides Sub HandleEnteredData()
        Select Case mode
            Case ModeEnum.FirstPoint
                PendingEntity = New eArc(CadPanel.CurrentEntityList)
                Arc.Open()
                Arc.GripsVisible = True
                ' All three points start at the picked location, so the arc is degenerate until
                ' the cursor moves.
                Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Arc.Point0)
                Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Arc.Grip)
                Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Arc.Point1)
                ' The rubber band runs from Point0 to Grip, and Grip_Validating keeps Point1 on
                ' top of Grip during this stage.
                BasePoint = Arc.Point0
                TrackingPoint = Arc.Grip
                AddHandler Arc.Grip.Validating, AddressOf Grip_Validating
                mode = ModeEnum.SecondPoint
                SetConsolePrompt("Select or enter next point or enter U to undo: ")
            Case ModeEnum.SecondPoint
                ' Make second point final endpoint. Endpoint will never be validated again.
                Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Arc.Grip)
                Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Arc.Point1)
                ' Detached so later changes to Grip no longer move Point1; from here Point1 is the
                ' tracking point and Grip stays fixed.
                RemoveHandler Arc.Grip.Validating, AddressOf Grip_Validating
                ' Update rubber ball begin- and end-points.
                BasePoint = Arc.Grip
                TrackingPoint = Arc.Point1
                mode = ModeEnum.ThirdPoint
                SetConsolePrompt("Select or enter next point or enter U to undo: ")
            Case ModeEnum.ThirdPoint
                ' Suspend actions because errors will be thrown (by Layr.Add method) if actions are enabled
                ' when invoking Layer.Add method.
                Dim reason As String = ""
                Suspend()
                Arc.Close(reason)
                ' A valid arc is added inside an Open/Close pair with grips hidden; otherwise the
                ' failure message carries the reason Close reported.
                If Arc.IsValid Then
                    CadPanel.CurrentEntityList.Open()
                    Arc.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(Arc)
                    CadPanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, "arc added.")
                Else
                    EndTransaction(TransactorResultEnum.Failed, "failed. " + reason)
                End If
        End Select
    End Sub
    '***********************************************************************************************
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Arc")
        ' Both "Arc" and "a" start this command.
        lCommands = New String() {"Arc", "a"}
        lEnabled = True
        lStatusMessage = "Draw arc: "
    End Sub
    '***********************************************************************************************
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            ' Undo is claimed in SecondPoint and ThirdPoint modes.
            Return (mode = ModeEnum.SecondPoint OrElse mode = ModeEnum.ThirdPoint) AndAlso cmd = "U"c
        End Get
    End Property
    '***********************************************************************************************
    Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            ' This creator creates entities eArc.
            Return New eEntity.cEntity() {CadPanel.GetEntityClass(GetType(eArc.cArc))}
        End Get
    End Property

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 5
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
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Arc
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Draw arc."
        End Get
    End Property
    '***********************************************************************************************
End Class
'***************************************************************************************************
Public Class tCircle
    Inherits tTransactorConstrained
    Implements ItCommand, ItCreator
    '***********************************************************************************************
    Private mode As ModeEnum

    ' Set up commands that I handle.
    Private lCommands As String()
    Private lEnabled As Boolean
    ''' <summary>
    ''' FirstPoint waits for the center; SecondPoint takes a point on the circle; Diameter, Radius
    ''' and Area also accept a typed distance that is turned into a radius.
    ''' </summary>
    Private Enum ModeEnum
        FirstPoint
        SecondPoint
        Diameter
        Radius
        Area
    End Enum
    '***********************************************************************************************
    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        ' A locked layer fails at once; an off or frozen layer is passed to
        ' Layer.ShowUnlockMakeCurrent before the center prompt.
        If CadPanel.CurrentLayer.IsLocked Then
            EndTransaction(TransactorResultEnum.Failed, "Entities on current layer are read-only.")
        Else
            ' Check if current layer is "off" or "frozen".
            If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
                ' Current layer is "off".
                ' Make it "on" or unfreeze it.
                Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
            End If
            SetConsolePrompt("Select or enter center point: ")
        End If
    End Sub
    '***********************************************************************************************
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        NewEntity = PendingEntity
        mode = ModeEnum.FirstPoint
        ' Puts the cursor back to no special interpretation, undoing the Distance mode that the D,
        ' R and A letters switch on.
        CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.None
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    '***********************************************************************************************
    Private ReadOnly Property Circle As eCircle
        Get
            Return PendingEntity
        End Get
    End Property
    '***********************************************************************************************
    Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)
        Select Case cmd
            Case "A"c
                ' Repeating the letter of the mode already in force does nothing; switching
                ' between D, R and A changes only how the next typed distance is read.
                If mode <> ModeEnum.Area Then
                    mode = ModeEnum.Area
                    ' Distance interpretation lets the next entry be a typed number as well as a
                    ' point.
                    CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Distance
                    SetConsolePrompt("Enter area, or select or enter point on circle, or enter U to undo: ")
                End If
            Case "U"c
                ' Undo from any later mode discards the pending circle and returns to the center
                ' prompt in one step.
                mode = ModeEnum.FirstPoint
                PendingEntity = Nothing
                BasePoint = Nothing
                TrackingPoint = Nothing
                CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.None
                SetConsolePrompt("Select or enter center point: ")
            Case "D"c
                ' If we are in diameter mode already, entering "D" again does nothing.
                If mode <> ModeEnum.Diameter Then
                    mode = ModeEnum.Diameter
                    CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Distance
                    SetConsolePrompt("Enter diameter, or select or enter point on circle, or enter U to undo: ")
                End If
            Case "R"c
                If mode <> ModeEnum.Radius Then
                    mode = ModeEnum.Radius
                    CadPanel.CursorCP.InterpretMode = CadPanelCursor.InterpretModeEnum.Distance
                    SetConsolePrompt("Enter radius, or select or enter point on circle, or enter U to undo: ")
                End If
        End Select
    End Sub
    '***********************************************************************************************
    Protected Friend Overrides Sub HandleEnteredData()
        Select Case mode
            Case ModeEnum.FirstPoint   ' Get center point.
                PendingEntity = New eCircle(CadPanel.CurrentEntityList)
                Circle.Open()
                Circle.GripsVisible = True
                ' Center and grip both start at the picked location; the grip then serves as the
                ' tracking point from the fixed center.
                Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Circle.Center)
                Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Circle.Grip)
                BasePoint = Circle.Center
                TrackingPoint = Circle.Grip
                mode = ModeEnum.SecondPoint
                SetConsolePrompt("Select or enter point on circle, enter D for diameter, R for radius, A for area, or U to undo: ")
            Case ModeEnum.SecondPoint, ModeEnum.Diameter, ModeEnum.Radius, ModeEnum.Area
                ' Suspend actions because errors will be thrown (by Layr.Add method) if actions are enabled
                ' when invoking Layer.Add method.
                Suspend()
                ' In plain SecondPoint mode the radius is left as the grip point gives it.
                If mode <> ModeEnum.SecondPoint Then
                    ' If a distance has been entered, set radius according to distance.
                    If CadPanel.CursorCP.ResponseType = CadPanelCursor.ResponseTypeEnum.Distance Then
                        Dim dist As Double = CadPanel.CursorCP.ReturnDistance
                        Select Case mode
                            Case ModeEnum.Area
                                ' Radius from area is sqrt(A/π), so an area of 314.159 gives about
                                ' 10; in Diameter mode an entry of 8 gives a radius of 4.
                                Circle.Radius = Math.Sqrt(dist / Math.PI)
                            Case ModeEnum.Diameter
                                Circle.Radius = dist / 2
                            Case ModeEnum.Radius
                                Circle.Radius = dist
                        End Select
                    End If
                End If
                Dim reason As String = ""
                Circle.Close(reason)
                ' A valid circle is added inside an Open/Close pair with grips hidden; otherwise
                ' the reason from Close goes into the failure message.
                If Circle.IsValid Then
                    CadPanel.CurrentEntityList.Open()
                    Circle.GripsVisible = False
                    CadPanel.CurrentEntityList.Add(Circle)
                    CadPanel.CurrentEntityList.Close()
                    EndTransaction(TransactorResultEnum.Successful, "new circle added.")
                Else
                    EndTransaction(TransactorResultEnum.Failed, "failed. " + reason)
                End If
        End Select
    End Sub
    '***********************************************************************************************
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "Circle")
        ' Both "Circle" and "c" start this command.
        lCommands = New String() {"Circle", "c"}
        lEnabled = True
        lStatusMessage = "Draw Circle: "
    End Sub
    '***********************************************************************************************
    Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
        Get
            ' Letter commands are claimed once the center point has been picked.
            If mode <> ModeEnum.FirstPoint AndAlso (cmd = "D"c OrElse cmd = "R"c OrElse cmd = "A"c) _
            OrElse (mode <> ModeEnum.FirstPoint AndAlso cmd = "U"c) Then Return True
            Return False
        End Get
    End Property
    '***********************************************************************************************
    Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
        Get
            ' This transactor creates entities eCircle.
            Return New eEntity.cEntity() {CadPanel.GetEntityClass(GetType(eCircle.cCircle))}
        End Get
    End Property

    Public Event EnabledChanged As EventHandler Implements ItCommand.EnabledChanged

    Public ReadOnly Property Category As Integer Implements ItCommand.Category
        Get
            Return 5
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
            ' EnabledChanged is raised on every set, even when the value does not change.
            RaiseEvent EnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
        Get
            Return My.Resources.Icon_Circle
        End Get
    End Property

    Public ReadOnly Property TipText() As String Implements ItCommand.TipText
        Get
            Return "Draw Circle"
        End Get
    End Property
    '***********************************************************************************************
End Class
'***************************************************************************************************
