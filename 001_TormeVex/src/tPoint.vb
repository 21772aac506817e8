' Adds a single point entity at the location entered through the constrained cursor.
' BeginTransaction checks the current layer and sets the prompt. HandleEnteredData, which receives
' the entered location, builds the ePoint, adds it to the current entity list and ends the command
' at once. EndTransaction passes the pending point on as NewEntity before the base class finishes.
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

''' <summary> Creates a point on the drawing surface.</summary>
Public Class tPoint
	Inherits tTransactorConstrained
	Implements ItCommand, ItCreator

	' implement icommand
	Public Event EnabledChanged As System.EventHandler Implements ItCommand.EnabledChanged
	' implement itcreator
	Public ReadOnly Property EntityClassesCreated() As eEntity.cEntity() Implements ItCreator.EntityClassesCreated
		Get
			' The only entity class this command creates is the point class.
			Return {CadPanel.GetEntityClass(GetType(ePoint.cPoint))}
		End Get
	End Property
	' own
	Private ReadOnly Property Point() As ePoint
		Get
			' Typed view of PendingEntity; it is Nothing until HandleEnteredData creates the
			' point.
			Return DirectCast(PendingEntity, ePoint)
		End Get
	End Property
	'
	Private lCommands() As String = {"Point", "po"}
	Private lEnabled As Boolean = True

	Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)

		' base code
		MyBase.BeginTransaction(e)

		' A locked current layer fails the command before any point is taken.
		If CadPanel.CurrentLayer.IsLocked Then
			EndTransaction(TransactorResultEnum.Failed, "Current layer is read-only.")
			Exit Sub
		End If

		If CadPanel.CurrentLayer.IsOff OrElse CadPanel.CurrentLayer.IsFrozen Then
			Layer.ShowUnlockMakeCurrent(CadPanel.CurrentLayer, True, False, False)
		End If

		SetConsolePrompt("Select or enter point: ")

	End Sub

	Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
		' If the command ends before any data is entered, PendingEntity and so NewEntity stay
		' Nothing.
		NewEntity = PendingEntity
		MyBase.EndTransaction(result, returnMessage)
	End Sub

	Protected Friend Overrides Sub HandleEnteredData()

		' just draw and add the point.

		Dim message As String = ""

		PendingEntity = New ePoint(CadPanel.CurrentEntityList)
		' The location is copied from the cursor's return location while the point is open; the
		' message from Close is not checked.
		Point.Open()
		Vector2d.Assign(CadPanel.CursorCP.ReturnLocation, Point.Location)
		Point.Close(message)
		' The point is added inside an Open and Close of the current entity list, as the other
		' commands do.
		CadPanel.CurrentEntityList.Open()
		CadPanel.CurrentEntityList.Add(Point)
		CadPanel.CurrentEntityList.Close()

		EndTransaction(TransactorResultEnum.Successful, "point added.")

	End Sub

	''' <summary>constructor </summary>
	Public Sub New(cp As CadPanel)
		MyBase.New(cp, "Point")
		MyBase.lStatusMessage = "Draw point: "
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
			Return My.Resources.Icon_Point
		End Get
	End Property
	Public ReadOnly Property TipText() As String Implements ItCommand.TipText
		Get
			Return "Draw point"
		End Get
	End Property

End Class
