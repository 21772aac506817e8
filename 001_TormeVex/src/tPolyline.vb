' Builds a polyline from successive picks. The first entry creates the pending ePolyline with two
' vertices, a fixed start and a trailing tracking point. Each later entry makes the tracking point
' the new base and appends a fresh tracking vertex, so while drawing the polyline holds
' lPointCount + 1 points. U removes the last fixed point, and T suspends the command to read
' thickeness through tGetDistance. Enter drops the trailing vertex and commits the polyline if
' Close leaves it valid. EndTransaction resets lPointCount but keeps thickeness, so the next
' polyline reuses it.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Math
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Windows.Forms.PaintEventArgs

Imports MainClassLibrary
Imports MainClassLibrary.Geometry2d
Imports MainClassLibrary.Geometry3d

''' <summary>creates polyline from picked points</summary>
Public Class tPolyline
	Inherits tTransactorConstrained
	Implements ItCommand, ItCreator

	' implement icommand
	Public Event EnabledChanged As System.EventHandler Implements ItCommand.EnabledChanged
	' implement itcreator
	Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
		Get
			Return {CadPanel.GetEntityClass(GetType(ePolyline.cPolyline))}
		End Get
	End Property
	'
	Protected Friend Overrides Default ReadOnly Property HandlesCharCommandInternal(ByVal cmd As Char) As Boolean
		Get
			' Claims U only once at least one point exists and claims T at any time; every other
			' character is declined.
			If lPointCount > 0 AndAlso cmd = "U"c Then
			ElseIf cmd = "T"c Then
			Else
				Return False
			End If
			Return True
		End Get
	End Property
	' own
	Private ReadOnly Property PLine() As ePolyline
		Get
			Return DirectCast(PendingEntity, ePolyline)
		End Get
	End Property

	Private lCommands() As String = {"Polyline", "pl"}
	Private lEnabled As Boolean = True

	'
	Private lPointCount As Integer ' number of Add commands executed
	Private thickeness As Double ' thickness of previously drawn polyline; this member not necessarily = pendingpolyline.thickeness

	Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

		' base code
		MyBase.BeginTransaction(e)

		If CadPanel.CurrentLayer.IsLocked Then
			EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
			Exit Sub
		End If

		If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
			Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
		End If

		' The prompt shows the thickness the next polyline will get, formatted with the panel's
		' tracking length format.
		SetConsolePrompt("Select or enter first point or enter 'T' to set thickness (currently " & CadPanel.LengthFormatTracking.GetFormattedString(thickeness) & "): ")

	End Sub

	Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
		' Resetting the count makes the next run start a new polyline in HandleEnteredData.
		NewEntity = PendingEntity
		lPointCount = 0
		MyBase.EndTransaction(result, returnMessage)
	End Sub

	''' <summary>
	''' Cancel or failure of the distance prompt keeps the old thickness. Success stores the value
	''' and applies it to the polyline in progress, if there is one.
	''' </summary>
	Private Sub GetThickness_TransactionEnded(ByVal e As TransactionArgs)
		Me.Resume(False, False)
		Select Case e.Result
			Case TransactorResultEnum.Canceled

			Case TransactorResultEnum.Failed

			Case TransactorResultEnum.Successful
				Dim tgd As tGetDistance = DirectCast(e.Transactor, tGetDistance)
				thickeness = tgd.ReturnValue
				If Not PLine Is Nothing Then
					PLine.Thickness = thickeness
				End If
				SetConsolePrompt("Select or enter first point or enter 'T' to set thickness (currently " & CadPanel.LengthFormatTracking.GetFormattedString(thickeness) & "): ")
		End Select
	End Sub

	Protected Friend Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)

		Select Case e.Control
			Case ConsoleControlEnum.Enter
				' Enter before any point has been entered cancels rather than fails.
				If PLine Is Nothing Then
					' no polyline to finish
					EndTransaction(TransactorResultEnum.Canceled, "canceled.")
					' there is a polyline
				Else
					' remove the last (tracking) point
					Dim pts As ReadOnlyList(Of Vector2d) = PLine.Points
					' Drops the trailing tracking vertex. For example, after three entries the
					' polyline has four points, and three remain to be committed.
					PLine.RemovePoint(pts(pts.Count - 1))
					Dim message As String = ""
					Suspend()
					PLine.Close(message)
					' Whether the polyline is usable is decided by Close; if it is invalid, the
					' message from Close is reported and nothing is added.
					If PLine.IsValid Then
						CadPanel.CurrentEntityList.Open()
						PLine.GripsVisible = False
						CadPanel.CurrentEntityList.Add(PLine)
						CadPanel.CurrentEntityList.Close()
						EndTransaction(TransactorResultEnum.Successful, "polyline added.")
					Else
						EndTransaction(TransactorResultEnum.Failed, "failed. " & message)
					End If

				End If

			Case ConsoleControlEnum.Escape
				EndTransaction(TransactorResultEnum.Canceled, "canceled.")
		End Select


	End Sub

	Protected Friend Overrides Sub HandleCharCommandInternal(ByVal cmd As Char)

		Select Case cmd
			Case "U"c

				' undo last point added
				If lPointCount = 1 Then
					' just uninitialize tracking points and reset the console prompt
					' handlecommand will restore their original state when it returns
					PendingEntity = Nothing
					BasePoint = Nothing
					TrackingPoint = Nothing
					SetConsolePrompt("Select or enter first point: ")
				Else
					' remove last point
					Dim pts As ReadOnlyList(Of Vector2d) = PLine.Points
					' Removing the trailing vertex makes the last fixed point the new tracking
					' point, so the lPointCount + 1 rule still holds. For example, with a count of
					' 2, three points become two and the count drops to 1.
					PLine.RemovePoint(pts.Last)

					' either reinitialize tracking points base on last point, or just 
					' reset the console prompt
					BasePoint = pts(1, True)
					Dim fromPt As Vector2d = pts(pts.Count - 1)
					TrackingPoint = fromPt
					' The new tracking point is then moved to the current constrained cursor
					' location.
					Vector2d.Assign(CadPanel.CursorCP.ConstrainedLocation, TrackingPoint)
					SetConsolePrompt("Select or enter next point or enter U to undo: ")

				End If

				' decrement point count
				lPointCount -= 1

			Case "T"c

				' The command stays suspended until GetThickness_TransactionEnded resumes it.
				Me.Suspend()

				' create get distance transactor to define thickness temporarily
				Dim getDistance As New tGetDistance(CadPanel)
				getDistance.BeginTransaction(New TransactionArgs(Me, AddressOf GetThickness_TransactionEnded, Nothing, False, False))

		End Select

	End Sub

	Protected Friend Overrides Sub HandleEnteredData()

		' The first entry adds the start point here and the tracking point below, so one pick
		' yields two vertices.
		If lPointCount = 0 Then
			' start new polyline
			' initialize new polyline
			PendingEntity = New ePolyline(CadPanel.CurrentEntityList)
			PLine.Open()
			PLine.Thickness = thickeness
			PLine.GripsVisible = True
			' initialize point variables
			BasePoint = CadPanel.CursorCP.ReturnLocation
			PLine.AddPoint(BasePoint)
			SetConsolePrompt("Select or enter next point or enter U to undo or 'T' to set thickness (currently " & CadPanel.LengthFormatTracking.GetFormattedString(thickeness) & ")")
		Else
			' On later entries the previous tracking point becomes fixed as the new base.
			BasePoint = TrackingPoint
			SetConsolePrompt("Select or enter next point or enter U to undo or 'T' to set thickness (currently " & CadPanel.LengthFormatTracking.GetFormattedString(thickeness) & "): ")
		End If

		' reset tracking point
		TrackingPoint = CadPanel.CursorCP.ReturnLocation
		PLine.AddPoint(TrackingPoint)

		' increase point count
		lPointCount += 1

	End Sub

	''' <summary>constructor </summary>
	Public Sub New(ByVal cp As CadPanel)
		MyBase.New(cp, "Polyline")
		MyBase.lStatusMessage = "Draw polyline: "
	End Sub
	''' <summary>
	''' Lets a caller give this polyline behaviour a different command name.
	''' </summary>
	Public Sub New(ByVal cp As CadPanel, ByVal name As String)
		MyBase.New(cp, name)
		MyBase.lStatusMessage = "Draw polyline: "
	End Sub

	' implement icommand
	Public ReadOnly Property Category() As Integer Implements ItCommand.Category
		Get
			Return 5 ' paint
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
			Return My.Resources.Icon_Polyline
		End Get
	End Property
	Public ReadOnly Property TipText() As String Implements ItCommand.TipText
		Get
			Return "Draw polyline."
		End Get
	End Property

End Class
