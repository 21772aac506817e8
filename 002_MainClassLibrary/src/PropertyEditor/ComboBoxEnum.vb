' Exposes a property editor row whose input is a drop-down list of enum values, each shown with a
' display name. One constructor takes values and names directly and the other derives both from an
' enum type; each packs values, names, draw callback and item height into an object array that
' Init reads by position. The selected value goes through the inner combo's SelectedEnumValue, and
' only user-committed changes are reported to the base editor.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Windows.Forms.DataGridViewCell


Namespace PropertyEditor
<ToolboxItem(False)> _
Public Class ComboBoxEnum
	Inherits Control

	'-------------------------------------------------------------------------------
	Private lComboBox As MainClassLibrary.ComboBoxEnum
	Private lDrawItemCallback As DrawItemEventHandler

	'-------------------------------------------------------------------------------
	Public ReadOnly Property ComboBox() As MainClassLibrary.ComboBoxEnum
		Get
			Return lComboBox
		End Get
	End Property

	Public Overrides ReadOnly Property DataGridViewColumn() As DataGridViewColumn
		Get
			' The grid column gets the same values and names as the combo, so the grid shows the
			' same labels as the editor.
			Return New EnumComboBoxColumn(LabelText, PropertyName, lComboBox.EnumValues, lComboBox.Names, ToolTipText, _
			Me.ReadOnly)
		End Get
	End Property

	Public Property DrawItemCallback() As DrawItemEventHandler
		Get
			Return lDrawItemCallback
		End Get
		Set(ByVal value As DrawItemEventHandler)
			' Unlike the binding variant there is no equality check, but the remove-then-add below
			' still keeps a single handler attached.
			lDrawItemCallback = value

			If lDrawItemCallback Is Nothing Then
				lComboBox.DrawMode = DrawMode.Normal
				RemoveHandler lComboBox.DrawItem, AddressOf ComboBox_DrawItem
			Else
				lComboBox.DrawMode = DrawMode.OwnerDrawFixed
				RemoveHandler lComboBox.DrawItem, AddressOf ComboBox_DrawItem
				AddHandler lComboBox.DrawItem, AddressOf ComboBox_DrawItem
			End If
		End Set
	End Property

	'-------------------------------------------------------------------------------
	Private Sub ComboBox_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
		lDrawItemCallback.Invoke(sender, e)
	End Sub

	Public Overrides Property InputControlValue() As Object
		Get
			Return lComboBox.SelectedEnumValue
		End Get
		Set(ByVal value As Object)
			lComboBox.SelectedEnumValue = value
		End Set
	End Property

	Protected Overrides Sub Init(ByVal args As Object)
		MyBase.Init(args)
		lComboBox = New MainClassLibrary.ComboBoxEnum
		' Names are applied only when values are given; with Nothing at index 0 the combo is left
		' without entries.
		If args(0) IsNot Nothing Then lComboBox.SetUINames(args(0), args(1))
		Me.DrawItemCallback = args(2)


		' Index 3 is the item height; the default is 13, and a value of zero or less keeps the
		' combo's own height.
		Dim itemHeight As Integer = args(3)
		If itemHeight > 0 Then lComboBox.ItemHeight = itemHeight

		InputControl = lComboBox
		' Only user-committed selections reach the base change handler; setting InputControlValue
		' from code does not.
		AddHandler lComboBox.SelectionChangeCommitted, AddressOf InputControl_ValueChanged
	End Sub
	'-------------------------------------------------------------------------------
	''' <summary>
	''' Create a combo box.
	''' </summary>
	''' <param name="labelText">Text for control's label.</param>
	''' <param name="propertyName">Object property name that control's value 
	''' gets, sets, and binds to.</param>
	''' <param name="toolTipText">ToolTip displayed when moust hovers over
	''' control's legel.</param>
	Public Sub New(ByVal parentEditor As Container, ByVal labelText As String, ByVal propertyName As String,
	               ByVal enumValues As Object, ByVal enumNames As String(), Optional ByVal toolTipText As String = "",
	               Optional ByVal [readOnly] As Boolean = False,
	               Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing,
	               Optional ByVal buttonImage As Image = Nothing,
	               Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing,
	               Optional ByVal drawItemCallback As DrawItemEventHandler = Nothing,
	               Optional ByVal itemHeight As Integer = 13)

		MyBase.New(parentEditor, New Object() {enumValues, enumNames, drawItemCallback, itemHeight}, labelText,
		           propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)

	End Sub

	''' <summary>
	''' Create a combo box.
	''' </summary>
	''' <param name="labelText">Text for control's label.</param>
	''' <param name="propertyName">Object property name that control's value 
	''' gets, sets, and binds to.</param>
	''' <param name="toolTipText">ToolTip displayed when moust hovers over
	''' control's legel.</param>
	''' <param name="enumType">The System.Type of the objects enum.</param>
	Public Sub New(ByVal parentEditor As Container, ByVal labelText As String, ByVal propertyName As String,
	               ByVal enumType As System.Type, Optional ByVal toolTipText As String = "",
	               Optional ByVal [readOnly] As Boolean = False,
	               Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing,
	               Optional ByVal buttonImage As Image = Nothing,
	               Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing,
	               Optional ByVal drawItemCallback As DrawItemEventHandler = Nothing,
	               Optional ByVal itemHeight As Integer = 13)
		' Enum.GetValues and Enum.GetNames return entries in the same order, so each value lines
		' up with the name at its position.
		MyBase.New(parentEditor, New Object() {System.Enum.GetValues(enumType), System.Enum.GetNames(enumType), _
		                                       drawItemCallback, itemHeight}, labelText, propertyName, toolTipText, _
		           [readOnly], buttonCallback, buttonImage, multipleValueCallback)
	End Sub


	Protected Overrides Sub SetInputControlForMultipleValuesInternal()
		' Clearing the selection shows no value when the edited objects have different enum
		' values.
		lComboBox.SelectedItem = Nothing
	End Sub

	Protected Overrides Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean
		' Uses Visual Basic late-bound equality, so two boxed values of the same enum match when
		' their underlying numbers are equal.
		Return value1 = value2
	End Function
End Class
End Namespace
