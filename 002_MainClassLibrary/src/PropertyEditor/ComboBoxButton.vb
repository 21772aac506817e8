' Shows a drop-down list of fixed items that acts as a command rather than an editor for a
' property: choosing an item calls a callback with that item. The constructor passes the items as
' the Init argument and an empty property name to the base, and Init fills the list and hooks the
' commit event. The value-related overrides do nothing, and InputControlValue cannot be set.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace PropertyEditor
''' <summary>
''' Similar to a combo box with a button control.  Except that the following attributes are hard-coded:
'''   c.DropDownStyle = ComboBoxStyle.DropDownList
'''   Committing a selection fires the callback with the selected item.
''' </summary>
<ToolboxItem(False)> _
Public Class ComboBoxButton
	Inherits Control

	'-------------------------------------------------------------------------------
	Private lComboBox As MainClassLibrary.ComboBox
	Private lButtonCallback As ComboBoxButtonClickEventHandler

	'-------------------------------------------------------------------------------
	Private Sub ComboBox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
		' A committed change can leave no selection (index -1); the callback runs only when an
		' item is actually chosen.
		If lComboBox.SelectedIndex >= 0 Then
			lButtonCallback.Invoke(Me, New ComboBoxButtonClickArgs(Me, lComboBox.SelectedItem))
		End If
	End Sub

	'-------------------------------------------------------------------------------
	Public Overrides Property InputControlValue() As Object
		Get
			Return Nothing
		End Get
		Set(ByVal lItems As Object)
			' The control holds no value of its own, so assigning one throws
			' NotSupportedException.
			Throw New NotSupportedException
		End Set
	End Property

	'-------------------------------------------------------------------------------
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' Detaches the handler that Init attached before the base disposal.
		RemoveHandler lComboBox.SelectionChangeCommitted, AddressOf ComboBox_SelectionChangeCommitted
		MyBase.Dispose(disposing)
	End Sub

	'-------------------------------------------------------------------------------
	Protected Overrides Sub Init(ByVal args As Object)
		MyBase.Init(args)
		lComboBox = New MainClassLibrary.ComboBox

		lComboBox.DropDownStyle = ComboBoxStyle.DropDownList
		' The items argument must be an Object array or Nothing; Nothing leaves the list empty.
		If args IsNot Nothing Then lComboBox.Items.AddRange(CType(args, Object()))
		InputControl = lComboBox
		AddHandler lComboBox.SelectionChangeCommitted, AddressOf ComboBox_SelectionChangeCommitted
	End Sub

	'-------------------------------------------------------------------------------
	Public Sub New(ByVal parentEditor As Container, ByVal labelText As String, ByVal items As Object,
	               ByVal buttonCallback As ComboBoxButtonClickEventHandler,
	               Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False)
		MyBase.New(parentEditor, items, labelText, "", toolTipText, [readOnly], Nothing, Nothing, Nothing)
		Me.ControlUnderLabel = True
		' The callback is stored after the base constructor returns; it is only used on a user
		' commit, so it is set before it can be called.
		lButtonCallback = buttonCallback
	End Sub

	'-------------------------------------------------------------------------------
	Protected Overrides Sub SetInputControlForMultipleValuesInternal()
	End Sub

	'-------------------------------------------------------------------------------
	Protected Overrides Sub SetInputControlValueInternal(ByVal value As Object)
	End Sub

	'-------------------------------------------------------------------------------
	Protected Overrides Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean
	End Function
End Class
End Namespace
