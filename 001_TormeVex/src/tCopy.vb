' Provides the Copy command as a preset of the shared edit tool. It runs tEdit in Move mode and,
' before starting each transaction, sets multiple so the base edit logic handles the command as a
' copy instead of a single move.
Imports MainClassLibrary

Public Class tCopy
	Inherits tEdit
	Implements ItCommand

#Region "Implements ItCommand"
	''' <summary>
	''' Any of these strings typed at the console starts the command.
	''' </summary>
	Private lCommands() As String = {"Copy", "co", "cp", "cc"}
	Private lEnabled As Boolean = True

	Public Event EnabledChanged(sender As Object, eventargs As EventArgs) Implements ItCommand.EnabledChanged

	Public ReadOnly Property Category As Integer Implements ItCommand.Category
		Get
			Return 4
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
			' The event is raised on every assignment, even when the value does not change.
			RaiseEvent EnabledChanged(Me, New EventArgs)
		End Set
	End Property

	Public ReadOnly Property Icon() As System.Drawing.Bitmap Implements ItCommand.Icon
		Get
			Return My.Resources.Icon_Copy
		End Get
	End Property

	Public ReadOnly Property TipText As String Implements ItCommand.TipText
		Get
			Return "Copy entities."
		End Get
	End Property
#End Region

	Public Overrides Sub BeginTransaction(e As TransactionArgs)
		' This has to be set before the base call, which reads it as the transaction starts.
		multiple = True
		MyBase.BeginTransaction(e)
	End Sub

	Public Sub New (ByVal cp As CadPanel)
		MyBase.New(cp, "Copy", tEdit.EditModeEnum.Move)
	End Sub
End Class
