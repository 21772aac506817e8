' Draws a viewport as an oriented rectangle from two entered points. The first point creates a
' four-point pending eViewport laid out as base, corner, tracking point and corner. It then
' subscribes TrackingPoint_Validated, which recomputes the two corners whenever the tracking point
' changes. Holding Ctrl aligns the rectangle's axes to the base-to-cursor direction, and DrawTemp
' shows a guide for that angle. The second point fixes layout, scale and translation, closes the
' viewport and adds it if it is valid. The handler must be removed on undo and on end, since it is
' attached to the TrackingPoint object.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports MainClassLibrary
Imports TormeVex.eViewport
Imports TormeVex.eEntity
Imports TormeVex.eEntity.cEntity

Public Class tViewport
	Inherits tTransactorConstrained
	Implements ItCommand, ItCreator

	Protected Enum ModeEnum
		FirstPoint
		SecondPoint
	End Enum

	''' <summary>
	''' The orientation fields persist between transactions because BeginTransaction resets only
	''' mode. A later viewport therefore keeps the last Ctrl-chosen axes, with (1,0) and (0,1) as
	''' the defaults.
	''' </summary>
	Protected angleInDegrees As Double
	Protected baseOrientation As New Vector2d(1, 0)
	Protected sideOrientation As New Vector2d(0, 1)
	Protected mode As ModeEnum

#Region "Implements ItCreator"
	Public Overridable ReadOnly Property EntityClassesCreated As cEntity() Implements ItCreator.EntityClassesCreated
		Get
			Dim lEntityClasses(0) As cEntity
			lEntityClasses(0) = CadPanel.GetEntityClass(GetType(cViewport))
			Return lEntityClasses
		End Get
	End Property
#End Region

#Region "Implements ItCommand"
	Private lCommands() As String = {"Viewport", "vp"}
	Private lEnabled As Boolean = True

	Public Event EnabledChanged(sender As Object, eventargs As EventArgs) Implements ItCommand.EnabledChanged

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

	Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
		Get
			Return My.Resources.Icon_Viewport
		End Get
	End Property

	Public ReadOnly Property TipText As String Implements ItCommand.TipText
		Get
			Return "Draw viewport"
		End Get
	End Property
#End Region

	Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char ) As Boolean
		Get
			' U is only accepted after the first corner is placed.
			If mode = ModeEnum.SecondPoint AndAlso cmd = "U"c Then Return True
			Return False
		End Get
	End Property

	''' <summary>
	''' Gives a typed view of the base pending entity, while writes still go through
	''' MyBase.PendingEntity.
	''' </summary>
	Protected Shadows ReadOnly Property PendingEntity As eViewport
		Get
			Return DirectCast(MyBase.PendingEntity, eViewport)
		End Get
	End Property

	Public Overrides ReadOnly Property SnapToPendingEntity As Boolean
		Get
			' Returning False stops the cursor from snapping to the viewport that is being drawn.
			Return False
		End Get
	End Property

	Public Overrides Sub BeginTransaction(e As TransactionArgs)
		MyBase.BeginTransaction(e)

		If CadPanel.CurrentLayer.IsLocked Then
			EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
			Exit Sub
		End If

		mode = ModeEnum.FirstPoint
		SetConsolePrompt("Select or enter first point: ")
	End Sub

	Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
		' The handler is detached only when a tracking point exists, which is the case only after
		' the first point was entered.
		If HasTrackingPoint Then RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated
		NewEntity = PendingEntity
		MyBase.PendingEntity = Nothing
		MyBase.EndTransaction(result, returnMessage)
	End Sub

	Protected Friend Overrides Sub DrawTemp(ByVal g As System.Drawing.Graphics )
		Dim currentPoint As Vector2d
		Dim deltaPoint As Vector2d

		Dim magnitude As Double
		Dim orientation As Double

		Dim rect As RectangleF ' drawing data for the reference circle
		Dim horizEllipseLine As Single
		Dim horizLength As Single

		' The orientation guide is drawn only while Ctrl is held and a base point exists.
		If My.Computer.Keyboard.CtrlKeyDown = True AndAlso HasBasePoint Then

			currentPoint = CadPanel.CursorCP.ReturnLocation
			deltaPoint = currentPoint - BasePoint
			magnitude = Vector2d.Magnitude(deltaPoint)

			If magnitude > 0 Then
				orientation = CadPanel.CursorCP.ReturnAngle

				' ToPCS fills rect and the start and sweep of an arc with a radius of a quarter of
				' the distance. A cursor 8 units from the base gives an arc radius of 2.
				CadPanel.ToPCS(BasePoint, magnitude * 0.25, ReferenceAngle, orientation, rect, horizEllipseLine, horizLength)

				' The guide is skipped when the sweep is half a unit or less, so a near-zero arc
				' is not drawn.
				If Math.Abs(horizLength) > 0.5 Then
					Dim point1 As PointF
					Dim point2 As PointF
					
					Dim ur1 As New Vector2d(Math.Cos(ReferenceAngle), Math.Sin(ReferenceAngle))

					point1 = CadPanel.ToPCS(BasePoint)
					' The reference line runs from the base along ReferenceAngle and has the same
					' length as the base-to-cursor distance.
					point2 = CadPanel.ToPCS(BasePoint + ur1 * magnitude)
					g.DrawLine(CadPanel.CursorCP.TrackingPen, point1, point2)
					g.DrawArc(CadPanel.CursorCP.TrackingPen, rect, horizEllipseLine, horizLength)

					' A 4-pixel circle marks the point a quarter of the way from the base to the
					' cursor, which lies on the arc's radius.
					point1 = CadPanel.ToPCS((Vector2d.InterpolatedPoint(BasePoint, currentPoint, 0.25)))
					g.DrawEllipse(CadPanel.CursorCP.TrackingPen, point1.X - 2, point1.Y - 2, 4, 4)
				End If
			End If
		End If

		MyBase.DrawTemp(g)
	End Sub

	''' <summary>
	''' Subclasses can override this to supply a different viewport entity.
	''' </summary>
	Protected Overridable Function GetNewViewport() As eViewport
		Return New eViewport(CadPanel.CurrentEntityList)
	End Function

	Protected Friend Overrides Sub HandleCharCommandInternal (ByVal cmd As Char )
		If cmd <> "U"c Then Exit Sub

		mode = ModeEnum.FirstPoint
		' The handler has to be detached before TrackingPoint is cleared, because it is attached
		' to that object.
		RemoveHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated

		MyBase.PendingEntity = Nothing
		BasePoint = Nothing
		TrackingPoint = Nothing
		SetConsolePrompt("Select or enter first point: ")
	End Sub

	Protected Friend Overrides Sub HandleEnteredData()
		Dim message As String

		Select Case mode
			Case ModeEnum.FirstPoint
				MyBase.PendingEntity = GetNewViewport()
				MyBase.PendingEntity.Open()
				MyBase.PendingEntity.GripsVisible = True

				TrackingPoint = CadPanel.CursorCP.ReturnLocation
				' The base point is cloned so that moving the tracking point does not move the
				' base.
				BasePoint = TrackingPoint.Clone

				' The two new Vector2d values are placeholder corners, which the following handler
				' call fills in.
				PendingEntity.AddPointRange( {BasePoint, New Vector2d, TrackingPoint, New Vector2d} )

				' The handler is called once right away so the corners are valid before any
				' tracking update arrives.
				TrackingPoint_Validated(TrackingPoint, New EventArgs)
				AddHandler TrackingPoint.Validated, AddressOf TrackingPoint_Validated

				mode = ModeEnum.SecondPoint
				SetConsolePrompt("Select or enter next point or enter U to undo or hold Shift key to change orientation angle (" & Units.GetFormattedString(angleInDegrees, "°", "#0.##") & "): ")
			Case ModeEnum.SecondPoint
				message = ""

				' The transaction is suspended before the viewport is finalized and closed.
				Suspend()

				PendingEntity.LayoutViewed = CadPanel.CurrentLayout
				' Scale is set to 1 and translation to the zero vector, so the new viewport starts
				' with an identity placement.
				PendingEntity.Transform.Scale = 1
				Vector2d.Assign((New Vector2d), PendingEntity.Transform.TranslationVector)
				MyBase.PendingEntity.Close(message)

				If MyBase.PendingEntity.IsValid Then
					CadPanel.CurrentEntityList.Open()
					MyBase.PendingEntity.GripsVisible = False
					CadPanel.CurrentEntityList.Add(MyBase.PendingEntity)
					CadPanel.CurrentEntityList.Close()

					EndTransaction(TransactorResultEnum.Successful, "viewport added.")
				Else
					' Every invalid close ends as a failure, with no message returned from Close.
					EndTransaction(TransactorResultEnum.Failed, "canceled.")
				End If
		End Select
	End Sub

	Public Sub New ( ByVal cp As CadPanel )
		MyBase.New(cp, "Viewport")
		lStatusMessage = "Draw viewport: "
		SuppressTrackingLine = True
	End Sub

	''' <summary>
	''' Lets subclasses reuse the tool with their own command name and status text.
	''' </summary>
	Public Sub New(cp As CadPanel, name As String, statusMsg As String)
		MyBase.New(cp, name)
		lStatusMessage = statusMsg
		SuppressTrackingLine = True
	End Sub

	Protected Overridable Sub TrackingPoint_Validated(sender As Object, e As EventArgs)
		Dim deltaPoint As Vector2d = TrackingPoint - BasePoint

		' Ctrl sets the axes from the delta. A delta of (1,1) gives base (0.707, 0.707), side
		' (-0.707, 0.707) and 45°.
		If My.Computer.Keyboard.CtrlKeyDown AndAlso VectorBase.Magnitude(deltaPoint) > 0 Then
			Vector2d.Assign(Vector2d.UnitVector(deltaPoint), baseOrientation)
			' The side axis is the base axis rotated 90° counterclockwise, which keeps the two
			' axes perpendicular.
			sideOrientation.SetValues(-baseOrientation(1), baseOrientation(0))

			angleInDegrees = Vector2d.Angle(baseOrientation) * 180 / Math.PI

			SetConsolePrompt("Select or enter next point or enter U to undo or enter orientation angle (" & Units.GetFormattedString(angleInDegrees, "°", "#0.##") & "): ")
		End If

		' Indices 1 and 3 are the corners that follow the base point and the tracking point in the
		' four-point list.
		Dim point1 As Vector2d = PendingEntity(1)
		Dim point2 As Vector2d = PendingEntity(3)

		' Validation is switched off while each corner is written, so the assignment does not
		' raise validation for that point, and it is restored afterwards.
		point1.CausesValidation = False
		' Each corner is the base point plus the projection of the delta onto one axis. With base
		' (0,0), tracking (3,2) and default axes, the corners are (3,0) and (0,2).
		Vector2d.Assign(BasePoint + Vector2d.Dot(deltaPoint, baseOrientation) * baseOrientation, point1)
		point1.CausesValidation = True

		point2.CausesValidation = False
		Vector2d.Assign(BasePoint + Vector2d.Dot(deltaPoint, sideOrientation) * sideOrientation, point2)
		point2.CausesValidation = True
	End Sub
End Class
