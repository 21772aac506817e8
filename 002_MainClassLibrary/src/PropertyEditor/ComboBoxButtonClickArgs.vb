' Carries the control and the item chosen in a ComboBoxButton to its callback, with a Handled flag
' the callback may set.
Namespace PropertyEditor
Public Class ComboBoxButtonClickArgs
	Inherits EventArgs

	'-------------------------------------------------------------------------------
	Private lControl As Control
	Private lHandled As Boolean
	Private lSelectedItem As Object

	'-------------------------------------------------------------------------------
	Public ReadOnly Property Control() As Control
		Get
			Return lControl
		End Get
	End Property

	''' <summary>
	''' Settable by the handler; false until assigned.
	''' </summary>
	Public Property Handled() As Boolean
		Get
			Return lHandled
		End Get
		Set(ByVal value As Boolean)
			lHandled = value
		End Set
	End Property

	Public ReadOnly Property SelectedItem() As Object
		Get
			Return lSelectedItem
		End Get
	End Property


	'-------------------------------------------------------------------------------
	Public Sub New(ByVal control As Control, ByVal selectedItem As Object)
		lControl = control
		lSelectedItem = selectedItem
	End Sub
End Class
End Namespace
