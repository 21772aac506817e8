' Draws a spline-shape point by point. HandleEnteredData builds a pending eSplineShape that always
' ends in a live tracking point, which is appended after the committed points. lPointCount counts
' the committed points and decides whether U is accepted and how undo behaves. Enter finishes the
' entity: the last point is dropped, the shape is closed, and it is added to the current entity
' list if it is valid. Escape cancels. EndTransaction always hands the pending entity to NewEntity
' and resets the count, so each run starts again from zero.
Imports System.ComponentModel
Imports MainClassLibrary
Imports TormeVex.eSplineShape
Imports TormeVex.eEntity
Imports TormeVex.eEntity.cEntity

Public Class tSplineShape
	Inherits tTransactorConstrained
	Implements ItCommand, ItCreator

#Region "Implements ItCreator"
	Public ReadOnly Property EntityClassesCreated As cEntity() Implements ItCreator.EntityClassesCreated
		Get
			Dim lEntityClasses(0) As cEntity
			lEntityClasses(0) = CadPanel.GetEntityClass(GetType(cSplineShape))
			Return lEntityClasses
		End Get
	End Property
#End Region

	''' <summary>
	''' Number of committed points, which does not include the trailing tracking point.
	''' </summary>
	Private lPointCount As Integer

#Region "Implements ItCommand"
	Private lCommands() As String = {"SplineShape", "sps"}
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
			Return My.Resources.Icon_SplineShape
		End Get
	End Property

	Public ReadOnly Property TipText As String Implements ItCommand.TipText
		Get
			Return "Draw spline-shape"
		End Get
	End Property
#End Region

	Protected Friend Overrides ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char ) As Boolean
		Get
			' Undo is only offered after at least one point has been entered.
			If lPointCount > 0 AndAlso cmd = "U"c Then Return True
			Return False
		End Get
	End Property

	Private ReadOnly Property SplineShape As eSplineShape
		Get
			Return DirectCast(PendingEntity, eSplineShape)
		End Get
	End Property

	Public Overrides Sub BeginTransaction(e As TransactionArgs)
		MyBase.BeginTransaction(e)

		' A locked layer stops the command at once. An off or frozen layer only asks the user to
		' unlock it, and drawing continues either way.
		If CadPanel.CurrentLayer.IsLocked Then
			EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
			Exit Sub
		End If

		If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
			Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
		End If

		SetConsolePrompt("Select or enter first point: ")
	End Sub

	Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
		' This runs on success, failure and cancel alike, and the reset stops a stale count from
		' leaking into the next run.
		NewEntity = PendingEntity
		lPointCount = 0
		MyBase.EndTransaction(result, returnMessage)
	End Sub

	Protected Friend Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)
		Select Case e.Control
			Case ConsoleControlEnum.Enter
				Dim message As String

				' Pressing Enter before any point exists cancels the command instead of creating
				' an empty shape.
				If SplineShape Is Nothing Then
					EndTransaction(TransactorResultEnum.Canceled, "canceled.")
					Exit Sub
				End If

				Dim pn As ReadOnlyList(Of Vector2d) = SplineShape.Points
				' This removes one point, selected by the indexer with its second argument set,
				' before the shape is closed.
				SplineShape.RemovePoint(pn(1, True))

				message = ""

				' The transaction is suspended before Close, whose outcome decides how the command
				' ends.
				Suspend()

				' Close writes any reason for failure into message, which then becomes part of the
				' failure text.
				SplineShape.Close(message)

				If SplineShape.IsValid Then
					' The add is wrapped in Open and Close on the entity list. Grips are hidden
					' first, so the stored entity does not show edit handles.
					CadPanel.CurrentEntityList.Open()
					SplineShape.GripsVisible = False
					CadPanel.CurrentEntityList.Add(SplineShape)
					CadPanel.CurrentEntityList.Close()

					EndTransaction(TransactorResultEnum.Successful, "spline-shape added.")
				Else
					EndTransaction(TransactorResultEnum.Failed, "failed. " & message)
				End If
			Case ConsoleControlEnum.Escape
				EndTransaction(TransactorResultEnum.Canceled, "canceled.")
		End Select
	End Sub

	Protected Friend Overrides Sub HandleCharCommandInternal (ByVal cmd As Char )
		If cmd <> "U"c Then Exit Sub

		' Undoing the only committed point throws away the whole pending shape and returns the
		' tool to first-point input.
		If lPointCount = 1 Then
			PendingEntity = Nothing
			BasePoint = Nothing
			TrackingPoint = Nothing
			SetConsolePrompt("Select or enter first point: ")
		Else
			Dim pn As ReadOnlyList(Of Vector2d) = SplineShape.Points
			' The second-to-last point is the last committed one, because the final point is the
			' tracking point.
			Dim point As Vector2d = pn(pn.Count - 2)
			SplineShape.RemovePoint(point)

			BasePoint = pn(pn.Count - 3)
			TrackingPoint = pn(pn.Count - 2)
			' The cursor's constrained location is copied into the new tracking point so that it
			' sits at the cursor again.
			Vector2d.Assign(CadPanel.CursorCP.ConstrainedLocation, TrackingPoint)

			SetConsolePrompt("Select or enter next point or enter U to undo: ")
		End If

		' The count is decreased in both branches. After undoing the first point it is zero, and
		' the next entry creates a fresh shape.
		lPointCount -= 1
	End Sub


	Protected Friend Overrides Sub HandleEnteredData()
		' The first entry creates and opens the shape and adds the base point. Later entries
		' promote the previous tracking point to base point, so it stays in the shape as a
		' committed vertex.
		If lPointCount = 0 Then
			SetConsolePrompt("Select or enter next point or enter U to undo: ")

			PendingEntity = New eSplineShape(CadPanel.CurrentEntityList)
			SplineShape.Open()
			SplineShape.GripsVisible = True

			BasePoint = CadPanel.CursorCP.ReturnLocation
			SplineShape.AddPoint(BasePoint)
		Else
			BasePoint = TrackingPoint
			SetConsolePrompt("Select or enter next point or enter U to undo: ")
		End If

		' Every entry appends a new tracking point, which keeps exactly one live point at the end
		' of the list.
		TrackingPoint = CadPanel.CursorCP.ReturnLocation
		SplineShape.AddPoint(TrackingPoint)

		lPointCount += 1
	End Sub

	Public Sub New ( ByVal cp As CadPanel )
		MyBase.New(cp, "SplineShape")
		lStatusMessage = "Draw spline-shape: "
		' Tracking lines are suppressed because the pending shape itself shows the rubber-band
		' segment.
		SuppressTrackingLine = True
	End Sub

End Class
