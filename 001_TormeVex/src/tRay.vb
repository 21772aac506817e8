' Base for commands that place unbounded straight lines through picked points, as eLine entities
' stretched across the view. BeginTransaction opens a pending line at the cursor and has the
' subclass's AssignRayPoints set its ends. Handlers on the view limits and on the tracking point
' rerun AssignRayPoints while the line is open. Each entered point closes and adds the current
' line and opens a new one, so several rays can be placed in one run. Enter or Escape ends the run
' with success, and EndTransaction detaches the handlers. tRayHorizontal supplies a horizontal
' AssignRayPoints.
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

''' <summary>creates infinite line (ray) segment with input of point.</summary>
Public MustInherit Class tRay
	Inherits tTransactorConstrained
	Implements ItCommand, ItCreator

	' implement icommand
	Public Event EnabledChanged As System.EventHandler Implements ItCommand.EnabledChanged
	' implement itcreator
	Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
		Get
			Return {CadPanel.GetEntityClass(GetType(eLine.cLine))}
		End Get
	End Property
	'
	Public Overrides ReadOnly Property AllowPreviousPoint() As Boolean
		Get
			Return False
		End Get
	End Property
	' own
	Protected ReadOnly Property Ray() As eLine
		Get
			Return DirectCast(PendingEntity, eLine)
		End Get
	End Property

	Public MustOverride ReadOnly Property Commands() As String() Implements ItCommand.Commands
	Public MustOverride ReadOnly Property TipText() As String Implements ItCommand.TipText
	Public MustOverride ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon

	Private lEnabled As Boolean = True

	Public Sub New(cp As CadPanel, name As String, statusMessage As String)
		MyBase.New(cp, name)
		MyBase.lStatusMessage = statusMessage
	End Sub

	''' <summary>
	''' Events that arrive while the line is closed, such as between Close and the next Open in
	''' HandleEnteredData, are ignored.
	''' </summary>
	Private Sub AssignRayPoints_Handler(sender As Object, e As EventArgs)
		If Ray.IsOpen Then
			AssignRayPoints()
		End If
	End Sub
	Protected MustOverride Sub AssignRayPoints()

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

		SetConsolePrompt("Select or enter point: ")

		' initialize pending entities
		TrackingPoint = CadPanel.CursorCP.ReturnLocation
		PendingEntity = New eLine(CadPanel.CurrentEntityList)
		Ray.Open()
		AssignRayPoints()
		CadPanel.Refresh()

		' add handler to assign ray points when limits change
		AddHandler CadPanel.CurrentLayout.ViewLimit.Changed, New ObjectChangedEventHandler(AddressOf AssignRayPoints_Handler)
		AddHandler TrackingPoint.Validated, New ValidatingEventHandler(AddressOf AssignRayPoints_Handler)

	End Sub

	Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
		' Removal goes through TrackingPoint, so it is done only when HasTrackingPoint is true.
		If HasTrackingPoint Then
			RemoveHandler TrackingPoint.Validated, AddressOf AssignRayPoints_Handler
			RemoveHandler CadPanel.CurrentLayout.ViewLimit.Changed, AddressOf AssignRayPoints_Handler
		End If
		NewEntity = PendingEntity
		MyBase.EndTransaction(result, returnMessage)
	End Sub

	Protected Friend Overrides Sub HandleControlCommand(ByVal e As ConsoleEventArgs)
		Select Case e.Control
			' Both keys end with success, and the still-open pending line becomes NewEntity.
			Case ConsoleControlEnum.Escape, ConsoleControlEnum.Enter
				EndTransaction(TransactorResultEnum.Successful, "")
			Case Else
				' silent abort; illegal command
		End Select
	End Sub

	Protected Friend Overrides Sub HandleEnteredData()

		' made to be unlimited, single horizontal line

		Dim message As String = ""

		' If Close fails, the entry is ignored and the same line stays open for the next point.
		If Ray.Close(message) Then
			' add to entity list immediately
			CadPanel.CurrentEntityList.Open()
			CadPanel.CurrentEntityList.Add(Ray)
			CadPanel.CurrentEntityList.Close()

			' A fresh open line replaces the added one, ready for the next point.
			PendingEntity = New eLine(CadPanel.CurrentEntityList)
			Ray.Open()
			AssignRayPoints()

			CadPanel.Regen()
		Else
			' ignore data entry
		End If

	End Sub

	' implement icommand
	Public ReadOnly Property Category() As Integer Implements ItCommand.Category
		Get
			Return 5 ' paint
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

End Class

''' <summary>creates infinite horizontal line (ray) segment with input of point.</summary>
Public Class tRayHorizontal
	Inherits tRay

	Private lCommands() As String = {"RayHorizontal", "hr"}

	Public Sub New(cp As CadPanel)
		MyBase.New(cp, "RayHorizontal", "Draw horizontal ray: ")
	End Sub

	''' <summary>
	''' x runs from the smaller left edge to the larger right edge of the view limits and the entity
	''' extents; y comes from the tracking point. For example, a view from -10 to 100 with extents
	''' from -50 to 80 gives ends at x = -50 and x = 100.
	''' </summary>
	Protected Overrides Sub AssignRayPoints()

		Dim la As Layout = CadPanel.CurrentLayout

		' horizontal, unbounded
		Ray.Point0(0) = Min(la.ViewLimit.Left, la.EntityList.Extents.Left)
		Ray.Point0(1) = TrackingPoint(1)
		Ray.Point1(0) = Max(la.ViewLimit.Right, la.EntityList.Extents.Right)
		Ray.Point1(1) = TrackingPoint(1)

	End Sub

	Public Overrides ReadOnly Property Commands() As String()
		Get
			Return lCommands
		End Get
	End Property

	Public Overrides ReadOnly Property Icon() As Bitmap
		Get
			Return My.Resources.Icon_RayHorizontal
		End Get
	End Property

	Public Overrides ReadOnly Property TipText() As String
		Get
			Return "Draw horizontal ray"
		End Get
	End Property

End Class
