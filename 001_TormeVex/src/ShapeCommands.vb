' Three drawing commands that build an eShape on the current entity list from console and cursor
' input. tRectangle1 collects two distances through chained tGetDistance sub-transactions. It then
' places a rectangle of that fixed size by a base point, with alignment and quarter-turn rotation
' driven from a Rectangle1Control editor or from keys. tRoundedRectangle extends tRectangle: it
' replaces the pending entity's points with twelve, three per corner with the middle one marked as
' an arc, and recomputes them as the tracking point moves. tShape appends one vertex per entered
' point behind a trailing tracking point and closes the shape on Enter, committing it only if the
' closed entity reports IsValid.
Imports MainClassLibrary

''' <summary>
''' Moves through three modes: Init while the two dimensions are requested, FirstPoint once the
''' editor is shown and a base point is awaited, and SecondPoint while the rectangle follows the
''' cursor and waits for confirmation.
''' </summary>
Public Class tRectangle1
	Inherits tTransactorConstrained
	Implements ItCommand,ItCreator,ItEditor

	Private Enum ModeEnum
		Init
		FirstPoint
		SecondPoint
	End Enum

	''' <summary>
	''' Index into Alignment.Combinations. The A command and Shift+Return step it from 0 through 8
	''' and then wrap back to 0, so nine combinations are cycled.
	''' </summary>
	Private alignmentIndex As Integer = 0
	''' <summary>
	''' Extra rotation in radians, added to the cursor angle and kept in [0, 2π) by
	''' editor_RotateClick.
	''' </summary>
	Private angle As Double
	Private dim1 As Double
	Private dim2 As Double
	Private editor As Rectangle1Control
	Private getDist1 As tGetDistance
	Private getDist2 As tGetDistance
	Private mode As ModeEnum = ModeEnum.Init
	''' <summary>
	''' The four corners of the pending rectangle. They are created in FirstPoint, rewritten in
	''' place by TrackingPoint_Validated, and set to Nothing on undo and at the end.
	''' </summary>
	Private points(3) As Vector2d
	Private lCommands As String()
	Private lEnabled As Boolean = True

	Public ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
		Get
			Return New eEntity.cEntity() {CadPanel.GetEntityClass(GetType(eShape.cShape))}
		End Get
	End Property

	''' <summary>
	''' Char commands are claimed only in SecondPoint, so A, R and U reach HandleCharCommandInternal
	''' only after the base point is placed and the editor exists.
	''' </summary>
	Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
		Get
			If mode = ModeEnum.SecondPoint Then
				Select Case cmd
				Case "A"c, "R"c, "U"c
					Return True
				End Select
			End If
			Return False
		End Get
	End Property

	Private Shadows ReadOnly Property PendingEntity As eShape
		Get
			Return CType(MyBase.PendingEntity, eShape)
		End Get
	End Property

	Public Overrides ReadOnly Property SnapToPendingEntity As Boolean
		Get
			Return False
		End Get
	End Property

	''' <summary>
	''' Refuses to start on a locked layer. Otherwise it suspends this transactor and hands input to
	''' getDist1, whose callback continues the chain.
	''' </summary>
	Public Overrides Sub BeginTransaction(e As TransactionArgs)
		MyBase.BeginTransaction(e)
		If CadPanel.CurrentLayer.IsLocked Then
			EndTransaction(TransactorResultEnum.Failed,"Current layer is read-only.")
			Return
		End If
		Suspend()
		SetConsolePrompt("Enter first dimension: ")
		getDist1.BeginTransaction(New TransactionArgs(Me,New TransactorCallBack(AddressOf getDist1_TransactionEnded),Nothing))
	End Sub

	''' <summary>
	''' Re-runs the corner calculation at once, so an alignment change shows without moving the
	''' cursor.
	''' </summary>
	Private Sub editor_AlignmentChanged(sender As Object,e As EventArgs)
		If HasTrackingPoint Then
			TrackingPoint_Validated(TrackingPoint,New EventArgs)
		End If
		CadPanel.Refresh
	End Sub

	''' <summary>
	''' Each click adds a quarter turn. For example, at 3π/2 one more click gives 2π, which wraps to
	''' 0.
	''' </summary>
	Private Sub editor_RotateClick(sender As Object,e As EventArgs)
		angle += Math.PI / 2
		If angle >= 2 * Math.PI Then angle -= 2 * Math.PI
		If HasTrackingPoint Then
			TrackingPoint_Validated(TrackingPoint,New EventArgs)
		End If
		CadPanel.Refresh
	End Sub

	''' <summary>
	''' Escape cancels. Return rotates by a quarter turn, or with Shift held steps the alignment the
	''' same way the A command does.
	''' </summary>
	Public Function EditorProcessKeyDown(ByVal m As System.Windows.Forms.Message) As Boolean Implements ItEditor.EditorProcessKeyDown
		Dim key As System.Windows.Forms.Keys = CType(CInt(m.WParam), System.Windows.Forms.Keys)
		If key = System.Windows.Forms.Keys.Escape Then EndTransaction(TransactorResultEnum.Canceled,"canceled.")
		If key = System.Windows.Forms.Keys.Return Then
			If My.Computer.Keyboard.ShiftKeyDown Then
				If alignmentIndex = 8 Then alignmentIndex = 0 Else alignmentIndex += 1
				editor.basePointPicker.Alignment = Alignment.Combinations(alignmentIndex)
			Else
				editor_RotateClick(editor.bRotate,New EventArgs)
			End If
		End If
	End Function

	''' <summary>
	''' Handlers are detached before the editor is disposed. The editor exists exactly when mode is
	''' not Init, because it is created in the same step that leaves Init. PendingEntity is passed
	''' on to NewEntity whatever the result.
	''' </summary>
	Protected Overrides Sub EndTransaction(result As TransactorResultEnum,returnMessage As String)
		If HasTrackingPoint Then RemoveHandler TrackingPoint.Validated,AddressOf TrackingPoint_Validated
		If mode <> ModeEnum.Init Then 
			RemoveHandler editor.basePointPicker.AlignmentChanged,AddressOf editor_AlignmentChanged
			RemoveHandler editor.bRotate.Click,AddressOf editor_RotateClick
			editor.Dispose
			editor = Nothing
		End If
		NewEntity = PendingEntity
		MyBase.PendingEntity = Nothing
		mode = ModeEnum.Init
		For i As Integer = 0 To 3
			points(i) = Nothing
		Next
		MyBase.EndTransaction(result,returnMessage)
	End Sub

	''' <summary>
	''' Callback for the first distance. It resumes this transactor, then on success stores dim1 and
	''' starts getDist2 the same way; cancel or failure ends the whole command.
	''' </summary>
	Private Sub getDist1_TransactionEnded(e As TransactionArgs)
		[Resume](False,False)
		Select Case e.Result
		Case TransactorResultEnum.Canceled
			EndTransaction(TransactorResultEnum.Canceled,"canceled.")
		Case TransactorResultEnum.Failed
			EndTransaction(TransactorResultEnum.Failed,"failed; " & e.ReturnMessage)
		Case TransactorResultEnum.Successful
			dim1 = getDist1.ReturnValue
			Suspend()
			SetConsolePrompt("Enter second dimension: ")
			getDist2.BeginTransaction(New TransactionArgs(Me,New TransactorCallBack(AddressOf getDist2_TransactionEnded),Nothing))
		End Select
	End Sub

	''' <summary>
	''' A successful second distance completes setup: the editor is shown and wired, and mode moves
	''' to FirstPoint so the next entered point becomes the base point.
	''' </summary>
	Private Sub getDist2_TransactionEnded(e As TransactionArgs)
		[Resume](False,False)
		Select Case e.Result
		Case TransactorResultEnum.Canceled
			EndTransaction(TransactorResultEnum.Canceled,"canceled.")
		Case TransactorResultEnum.Failed
			EndTransaction(TransactorResultEnum.Failed,"failed; " & e.ReturnMessage)
		Case TransactorResultEnum.Successful
			dim2 = getDist2.ReturnValue
			editor = New Rectangle1Control
			editor.Show(CadPanel,Me)
			AddHandler editor.basePointPicker.AlignmentChanged,AddressOf editor_AlignmentChanged
			AddHandler editor.bRotate.Click,AddressOf editor_RotateClick
			mode = ModeEnum.FirstPoint
			SetConsolePrompt("Select or enter base point: (dimensions set at " & CadPanel.LengthFormatTracking.GetFormattedString(dim1) & "x" & CadPanel.LengthFormatTracking.GetFormattedString(dim2) & ") ")
		End Select
	End Sub

	''' <summary>
	''' U returns to FirstPoint and drops the pending entity and its points, so the next entry
	''' builds a fresh rectangle. dim1 and dim2 are kept.
	''' </summary>
	Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)
		Select Case cmd
		Case "A"c
			If alignmentIndex = 8 Then alignmentIndex = 0 Else alignmentIndex += 1
			editor.basePointPicker.Alignment = Alignment.Combinations(alignmentIndex)
		Case "R"c
			editor_RotateClick(editor.bRotate,New EventArgs)
		Case "U"c
			mode = ModeEnum.FirstPoint
			RemoveHandler TrackingPoint.Validated,AddressOf TrackingPoint_Validated
			For i As Integer = 0 To 3
				points(i) = Nothing
			Next
			MyBase.PendingEntity = Nothing
			BasePoint = Nothing
			TrackingPoint = Nothing
			SetConsolePrompt("Select or enter base point: (dimensions set at " & CadPanel.LengthFormatTracking.GetFormattedString(dim1) & "x" & CadPanel.LengthFormatTracking.GetFormattedString(dim2) & ") ")
		End Select
	End Sub

	Protected Friend Overrides Sub HandleEnteredData()
		Select Case mode
		' The new entity receives the four corner vectors, and they are computed once before the
		' Validated handler is attached. After that, tracking-point changes recompute them.
		Case ModeEnum.FirstPoint			'Locate first point
			MyBase.PendingEntity = New eShape(CadPanel.CurrentEntityList)
			MyBase.PendingEntity.Open
			MyBase.PendingEntity.GripsVisible = True
			TrackingPoint = CadPanel.CursorCP.ReturnLocation
			BasePoint = TrackingPoint.Clone
			For i As Integer = 0 To 3
				points(i) = New Vector2d
			Next
			PendingEntity.AddPointRange(points)
			TrackingPoint_Validated(TrackingPoint,New EventArgs)
			AddHandler TrackingPoint.Validated,AddressOf TrackingPoint_Validated
			mode = ModeEnum.SecondPoint
			SetConsolePrompt("Select or enter next point or enter A to toggle alignment, R to rotate, or U to undo: ")
		Case ModeEnum.SecondPoint
			' The second entry confirms the rectangle: it is closed and added inside an Open/Close
			' pair on the entity list. An invalid shape ends the command as failed.
			Dim message As String = ""
			Suspend()
			MyBase.PendingEntity.Close(message)
			If MyBase.PendingEntity.IsValid Then
				CadPanel.CurrentEntityList.Open
				MyBase.PendingEntity.GripsVisible = False
				CadPanel.CurrentEntityList.Add(MyBase.PendingEntity)
				CadPanel.CurrentEntityList.Close
				EndTransaction(TransactorResultEnum.Successful,"shape added.")
			Else
				EndTransaction(TransactorResultEnum.Failed,"canceled.")
			End If
		End Select
	End Sub

	Public Sub New(cp As CadPanel)
		MyBase.New(cp,"Rectangle1")
		lCommands = New String(){"Rectangle1","rec1"}
		lStatusMessage = "Draw rectangle: "
		' Both distance prompts default to 1.
		getDist1 = New tGetDistance(cp)
		getDist1.DefaultValue = 1
		getDist2 = New tGetDistance(cp)
		getDist2.DefaultValue = 1
	End Sub

	''' <summary>
	''' Builds the corners at the origin and shifts them so BasePoint sits at the chosen alignment
	''' anchor. It then rotates them about BasePoint by the cursor angle plus angle. Example:
	''' dim1=4, dim2=2, centered both ways, BasePoint (10,5) gives p=(8,4), so before rotation the
	''' corners are (8,4),(12,4),(12,6),(8,6) around (10,5).
	''' </summary>
	Private Sub TrackingPoint_Validated(sender As Object,e As EventArgs)
		Dim angle2 As Double = CadPanel.CursorCP.ReturnAngle + angle
		' Validation on the corners is switched off while they are rewritten, and back on once all
		' four hold their final positions.
		For i As Integer = 0 To 3
			points(i).CausesValidation = False
		Next
		points(0).SetValues(0,0)
		points(1).SetValues(dim1,0)
		points(2).SetValues(dim1,dim2)
		points(3).SetValues(0,dim2)
		Dim m As Matrix = Matrix.Identity(2)
		Dim p As Vector2d = BasePoint.Clone
		' Left and Bottom need no shift, because the corner at the origin already is that anchor.
		Select Case editor.basePointPicker.Alignment.H
		Case HorizontalAlignmentEnum.Center
			p(0) -= dim1 / 2
		Case HorizontalAlignmentEnum.Left
		Case HorizontalAlignmentEnum.Right
			p(0) -= dim1
		End Select
		Select Case editor.basePointPicker.Alignment.V
		Case VerticalAlignmentEnum.Center
			p(1) -= dim2 / 2
		Case VerticalAlignmentEnum.Bottom
		Case VerticalAlignmentEnum.Top
			p(1) -= dim2
		End Select
		Vector2d.Translate(m,p)
		Vector2d.Rotate(m,BasePoint,angle2)
		For i As Integer = 0 To 3
			Vector2d.Transform(points(i),m)
		Next
		For i As Integer = 0 To 3
			points(i).CausesValidation = True
		Next
	End Sub

	Public Event EnabledChanged As EventHandler Implements _
				ItCommand.EnabledChanged

	Public ReadOnly  Property Category As Integer Implements ItCommand.Category
		Get
			Return 5
		End Get
	End Property
	Public ReadOnly  Property Commands As String() Implements ItCommand.Commands
		Get
			Return lCommands
		End Get
	End Property
	''' <summary>
	''' The setter raises EnabledChanged on every assignment, even when the value is unchanged.
	''' </summary>
	Public Property Enabled As Boolean Implements ItCommand.Enabled
		Get
			Return lEnabled
		End Get
		Set
			lEnabled = Value
			RaiseEvent EnabledChanged(Me,New EventArgs)
		End Set
	End Property 
	Public ReadOnly  Property Icon As Bitmap Implements ItCommand.Icon
		Get
			Return My.Resources.Icon_Rectangle1
		End Get
	End Property
	Public ReadOnly  Property TipText As String Implements ItCommand.TipText
		Get
			Return "Draw rectangle."
		End Get
	End Property

End Class
	
''' <summary>
''' Uses mode, baseOrientation, sideOrientation and angleInDegrees from tRectangle. The corner
''' radius is capped by the drawn size.
''' </summary>
Public Class tRoundedRectangle
	Inherits tRectangle

	Private angle As Double
	Private radius As Double

	Public Overrides Sub BeginTransaction(e As TransactionArgs)
		' The default radius is a tenth of the layout's annotation scale, so scale 10 gives 1. It
		' is set before the base begins the transaction.
		radius = CadPanel.CurrentLayout.AnnotationScale / 10
		MyBase.BeginTransaction(e)
	End Sub

	Protected Friend Overrides Sub HandleEnteredData()
		' After the base creates the entity, its points are replaced with twelve. Index i goes
		' into basePoints when (i-1) Mod 3 = 0, which is 1, 4, 7 and 10, because VB's Mod gives -1
		' for i=0. That marks the middle point of each corner triple as an arc segment.
		If mode = ModeEnum.FirstPoint Then
			MyBase.HandleEnteredData()
			Dim entity As eShape = PendingEntity
			entity.GripsVisible = False
			Dim points As New List(Of Vector2d)(New Vector2d() {})
			Dim basePoints As New List(Of Vector2d)(New Vector2d() {})
			For i As Integer = 0 To 11
				points.Add(New Vector2d,False)
				If (i - 1) Mod 3 = 0 Then basePoints.Add(points.Last,False)
			Next
			entity.ClearPoints()
			entity.AddPointRange(points)
			For Each p As Vector2d In basePoints
				entity.EntityClass.SetArcSegment(entity,p,"")
			Next
			UpdatePoints
		Else
			MyBase.HandleEnteredData()
		End If
	End Sub

	Public Sub New(cp As CadPanel)
		MyBase.New(cp,"RoundedRectangle","Draw rounded rectangle: ")
		lCommands = New String(){"RoundedRectangle","rrec"}
	End Sub

	''' <summary>
	''' With Ctrl held, the rectangle's axes are realigned to the BasePoint-to-TrackingPoint
	''' direction, and sideOrientation is that unit vector turned +90°. The magnitude check keeps a
	''' zero-length vector out of UnitVector.
	''' </summary>
	Protected Overrides Sub TrackingPoint_Validated(sender As Object,e As EventArgs)
		If My.Computer.Keyboard.CtrlKeyDown AndAlso VectorBase.Magnitude(TrackingPoint - BasePoint) > 0 Then
			Dim v As Vector2d = TrackingPoint - BasePoint
			Vector2d.Assign(Vector2d.UnitVector(v),baseOrientation)
			sideOrientation.SetValues(-baseOrientation(1),baseOrientation(0))
			angle = Vector2d.Angle(baseOrientation)
			angleInDegrees = angle * 180 / Math.PI
			SetConsolePrompt("Select or enter next point or enter U to undo or enter orientation angle (" & Units.GetFormattedString(angleInDegrees,"°","#0.##") & "): ")
		End If
		UpdatePoints
	End Sub

	Private Sub UpdatePoints()
		Dim p As ReadOnlyList(Of Vector2d) = PendingEntity.Points
		' Needs the twelve points set up in HandleEnteredData; with fewer, nothing is updated.
		If p.Count < 12 Then Exit Sub
		Dim q1 As Vector2d = BasePoint
		Dim q2 As Vector2d = TrackingPoint
		Dim dq As Vector2d = q2 - q1
		Dim l As Double = Vector2d.Dot(dq,baseOrientation)
		Dim w As Double = Vector2d.Dot(dq,sideOrientation)
		' Normalizes the two points so q1 is the corner lowest along both axes and l, w come out
		' non-negative. Example with axes (1,0),(0,1): q1=(0,0) and q2=(6,-3) give l=6, w=-3. The
		' second branch moves q1 to (0,-3) and q2 to (6,0), and the recomputed values are l=6,
		' w=3.
		Dim reversed As Boolean = True
		If l < 0 AndAlso w < 0 Then
			Dim t As Vector2d = q1
			q1 = q2
			q2 = t
		ElseIf l > 0 AndAlso w < 0 Then
			q1 += w * sideOrientation
			q2 -= w * sideOrientation
		ElseIf l < 0 AndAlso w > 0 Then
			q1 += l * baseOrientation
			q2 -= l * baseOrientation
		Else
			reversed = False
		End If
		If reversed Then
			dq = q2 - q1
			l = Vector2d.Dot(dq,baseOrientation)
			w = Vector2d.Dot(dq,sideOrientation)
		End If

		' The radius is limited to a third of each side, so the arcs on adjacent corners never
		' meet. In the example, min(radius,2,1) caps r at 1.
		Dim r As Double = Math1.Min(New Double(){radius,l / 3,w / 3})
		' Corners are visited in the order q1, q3 (along the base axis), q2 (opposite) and q4
		' (along the side axis). Each gets an edge point at distance r, a middle point 0.4·r along
		' the bisector, and a point at distance r on the other edge. Rotate90 turns the bisector
		' between corners to face the next one.
		Dim q3 As Vector2d = q1 + l * baseOrientation
		Dim q4 As Vector2d = q1 + w * sideOrientation
		Dim bisectingVector As Vector2d = Vector2d.BisectingVector(baseOrientation,sideOrientation)

		Vector2d.Assign(q1 + r * sideOrientation,p(0))
		Vector2d.Assign(q1 + 0.4 * r * bisectingVector,p(1))
		Vector2d.Assign(q1 + r * baseOrientation,p(2))
		Vector2d.Rotate90(bisectingVector,False)
		Vector2d.Assign(q3 - r * baseOrientation,p(3))
		Vector2d.Assign(q3 + 0.4 * r* bisectingVector,p(4))
		Vector2d.Assign(q3 + r * sideOrientation, p(5))
		Vector2d.Rotate90(bisectingVector,False)
		Vector2d.Assign(q2 - r * sideOrientation,p(6))
		Vector2d.Assign(q2 + 0.4 * r * bisectingVector,p(7))
		Vector2d.Assign(q2 - r * baseOrientation,p(8))
		Vector2d.Rotate90(bisectingVector,False)
		Vector2d.Assign(q4 + r* baseOrientation,p(9))
		Vector2d.Assign(q4 + 0.4 * r * bisectingVector,p(10))
		Vector2d.Assign(q4 - r * sideOrientation,p(11))
	End Sub

	Private lCommands As String()
	Public Overrides ReadOnly  Property Commands As String()
		Get
			Return lCommands
		End Get
	End Property
	Public Overrides ReadOnly  Property Icon As Bitmap
		Get
			Return My.Resources.Icon_RoundedRectangle
		End Get
	End Property
	Public Overrides ReadOnly  Property TipText As String
		Get
			Return "Draw rounded rectangle."
		End Get
	End Property

End Class
	
''' <summary>
''' Each entry fixes the previous tracking point as a vertex and appends a new tracking point at the
''' cursor. The last point of the shape therefore follows the cursor while drawing.
''' </summary>
Public Class tShape
	Inherits tTransactorConstrained
	Implements ItCreator,ItCommand

	''' <summary>
	''' Number of point entries made; 0 means no pending shape exists yet.
	''' </summary>
	Private lPointCount As Integer

	Public ReadOnly Property EntityClassesCreated As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
		Get
			Return New eEntity.cEntity() {CadPanel.GetEntityClass(GetType(eShape.cShape))}
		End Get
	End Property

	Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(cmd As Char) As Boolean
		Get
			' U is offered only once at least one point has been entered.
			If lPointCount <= 0 OrElse cmd <> "U"c Then
				Return False
			End If
			Return True
		End Get
	End Property

	Public Overrides Sub BeginTransaction(e As TransactionArgs)
		MyBase.BeginTransaction(e)
		If CadPanel.CurrentLayer.IsLocked Then 
			EndTransaction(TransactorResultEnum.Failed,"Current layer is read-only.")
			Exit Sub
		End If
		lPointCount = 0
		SetConsolePrompt("Select or enter first point: ")
	End Sub

	''' <summary>
	''' Passes the pending shape on as NewEntity whatever the result.
	''' </summary>
	Protected Overrides Sub EndTransaction(result As TransactorResultEnum,returnMessage As String)
		NewEntity = PendingEntity
		MyBase.EndTransaction(result,returnMessage)
	End Sub

	Private ReadOnly Property Shape As eShape
		Get
			Return CType(PendingEntity, eShape)
		End Get
	End Property

	''' <summary>
	''' Enter with no pending shape cancels. Otherwise one point is removed before the shape is
	''' closed, and the shape is committed only if IsValid, with Close's message reported on
	''' failure.
	''' </summary>
	Protected Friend Overrides Sub HandleControlCommand(e As ConsoleEventArgs)
		Select Case e.Control
		Case ConsoleControlEnum.Enter
			If Shape Is Nothing Then
				EndTransaction(TransactorResultEnum.Canceled,"canceled.")
				Exit Sub
			End If
			Dim points As ReadOnlyList(Of Vector2d) = Shape.Points
			Shape.RemovePoint(points(1,True))
			Dim message As String = ""
			Suspend()
			Shape.Close(message)
			If Shape.IsValid Then
				CadPanel.CurrentEntityList.Open
				Shape.GripsVisible = False
				CadPanel.CurrentEntityList.Add(Shape)
				CadPanel.CurrentEntityList.Close
				EndTransaction(TransactorResultEnum.Successful,"shape added.")
			Else
				EndTransaction(TransactorResultEnum.Failed,"failed. " & message)
			End If
		Case ConsoleControlEnum.Escape
			EndTransaction(TransactorResultEnum.Canceled,"canceled.")
		End Select
	End Sub

	Protected Friend Overrides Sub HandleCharCommandInternal(cmd As Char)
		' With a single entry, undo discards the whole pending shape and restarts at the first
		' point. Otherwise the most recent fixed vertex (second to last) is removed. Base and
		' tracking points are then re-taken from the list, and the tracking point is moved to the
		' cursor's constrained location.
		If cmd="U"c Then
			If lPointCount = 1 Then
				PendingEntity = Nothing
				BasePoint = Nothing
				TrackingPoint = Nothing
				SetConsolePrompt("Select or enter first point: ")
			Else
				Dim point As Vector2d
				Dim points As ReadOnlyList(Of Vector2d) = Shape.Points
				point = points(points.Count - 2)
				Shape.RemovePoint(point)
				BasePoint = points(points.Count - 3)
				TrackingPoint = points(points.Count - 2)
				Vector2d.Assign(CadPanel.CursorCP.ConstrainedLocation,TrackingPoint)
				SetConsolePrompt("Select or enter next point or enter U to undo: ")
			End If
			lPointCount -= 1
		End If
	End Sub

	''' <summary>
	''' The first entry creates and opens the shape with grips shown and adds the start point. Each
	''' entry then appends a tracking point at the cursor. Example: after two entries the shape
	''' holds the start, one fixed vertex and the tracking point.
	''' </summary>
	Protected Friend Overrides Sub HandleEnteredData()
		Dim point As Vector2d
		If lPointCount = 0 Then
			PendingEntity = New eShape(CadPanel.CurrentEntityList)
			Shape.Open
			Shape.GripsVisible = True
			BasePoint = CadPanel.CursorCP.ReturnLocation
			point = BasePoint
			Shape.AddPoint(point)
			BasePoint = point
			SetConsolePrompt("Select or enter next point or enter U to undo: ")
		Else
			BasePoint = TrackingPoint
			SetConsolePrompt("Select or enter next point or enter U to undo: ")
		End If
		TrackingPoint = CadPanel.CursorCP.ReturnLocation
		point = TrackingPoint
		Shape.AddPoint(point)
		TrackingPoint = point
		lPointCount += 1
	End Sub

	Public Sub New(cp As CadPanel)
		MyBase.New(cp,"Shape")
		lCommands = New String(){"Shape","sh"}
		lStatusMessage = "Draw shape: "
	End Sub

	Public Event EnabledChanged As EventHandler Implements _
			ItCommand.EnabledChanged

	Private lCommands As String()
	Private lEnabled As Boolean = True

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
	''' <summary>
	''' The setter raises EnabledChanged on every assignment, even when the value is unchanged.
	''' </summary>
	Public Property Enabled As Boolean Implements ItCommand.Enabled
		Get
			Return lEnabled
		End Get
		Set
			lEnabled = Value
			RaiseEvent EnabledChanged(Me,New EventArgs)
		End Set
	End Property
	Public ReadOnly Property Icon As Bitmap Implements ItCommand.Icon
		Get
			Return My.Resources.Icon_Shape
		End Get
	End Property
	Public ReadOnly Property TipText As String Implements ItCommand.TipText
		Get
			Return "Draw shape"
		End Get
	End Property

End Class
