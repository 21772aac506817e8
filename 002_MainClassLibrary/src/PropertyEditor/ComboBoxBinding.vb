' Exposes a property editor row whose input is a drop-down list bound to a data source, with
' optional owner drawing and per-item measuring. The constructor packs the data source, draw
' callback, item height and measure callback into an object array, which Init reads by position to
' build the inner combo box. The callback setters switch the combo's draw mode and hook its
' DrawItem and MeasureItem events to private handlers that forward to the stored delegates.
' Selection is reported to the base editor only on user-committed changes, and values are compared
' by string value or by reference.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace PropertyEditor
<ToolboxItem(False)> _
Public Class ComboBoxBinding
	Inherits Control

	'-------------------------------------------------------------------------------
	Protected comboBox As MainClassLibrary.ComboBoxBinding
	Private lDrawItemCallback As DrawItemEventHandler
	Private lMeasureItemCallback As MeasureItemEventHandler

	'-------------------------------------------------------------------------------
	Public Overrides ReadOnly Property DataGridViewColumn() As DataGridViewColumn
		Get
			' Builds a grid column with the same label, property name, data source, tooltip and
			' read-only state.
			Return New ComboBoxColumn(LabelText, PropertyName, comboBox.DataSource, ToolTipText, Me.ReadOnly)
		End Get
	End Property

	'-------------------------------------------------------------------------------
	Public Property DrawItemCallback() As DrawItemEventHandler
		Get
			Return lDrawItemCallback
		End Get
		Set(ByVal value As DrawItemEventHandler)
			' Returning early on the same delegate stops a repeated assignment from redoing the
			' mode switch and the measuring pass below.
			If (lDrawItemCallback Is value) Then Exit Property
			lDrawItemCallback = value

			If lDrawItemCallback Is Nothing Then
				comboBox.DrawMode = DrawMode.Normal
				RemoveHandler comboBox.DrawItem, AddressOf ComboBox_DrawItem
			Else
				comboBox.DrawMode = DrawMode.OwnerDrawFixed
				' Removing before adding keeps the handler attached exactly once, even when one
				' non-null callback replaces another.
				RemoveHandler comboBox.DrawItem, AddressOf ComboBox_DrawItem
				AddHandler comboBox.DrawItem, AddressOf ComboBox_DrawItem
			End If
		End Set
	End Property

	'-------------------------------------------------------------------------------
	Public Property MeasureItemCallback() As MeasureItemEventHandler
		Get
			Return lMeasureItemCallback
		End Get
		Set(ByVal value As MeasureItemEventHandler)
			If (lMeasureItemCallback Is value) Then Exit Property
			lMeasureItemCallback = value

			If lMeasureItemCallback Is Nothing Then
				If lDrawItemCallback Is Nothing Then
					comboBox.DrawMode = DrawMode.Normal
				Else
					comboBox.DrawMode = DrawMode.OwnerDrawFixed
				End If
				RemoveHandler comboBox.MeasureItem, AddressOf ComboBox_MeasureItem
			Else
				' Measures every item up front and keeps the largest height, starting from the
				' current ItemHeight; for example, with ItemHeight 13 and measured heights 16 and
				' 20, ItemHeight becomes 20. This needs a non-null data source and a combo that
				' already exists, so the setter can only run after Init has created it.
				Dim measureArgs As MeasureItemEventArgs
				Dim height As Single = comboBox.ItemHeight
				Dim items As IBindingList = comboBox.DataSource
				Using g = comboBox.CreateGraphics
					For i As Integer = 0 To items.Count - 1
						measureArgs = New MeasureItemEventArgs(g, i)
						lMeasureItemCallback.Invoke(comboBox, measureArgs)
						height = Math.Max(height, CSng(measureArgs.ItemHeight))
					Next
				End Using
				comboBox.ItemHeight = CInt(height)
				' Setting OwnerDrawVariable after any draw callback overrides the OwnerDrawFixed
				' mode the draw setter chose, so MeasureItem fires per item.
				comboBox.DrawMode = Windows.Forms.DrawMode.OwnerDrawVariable
				RemoveHandler comboBox.MeasureItem, AddressOf ComboBox_MeasureItem
				AddHandler comboBox.MeasureItem, AddressOf ComboBox_MeasureItem
			End If
		End Set
	End Property

	'-------------------------------------------------------------------------------
	Public Overrides Property InputControlValue() As Object
		Get
			Return comboBox.SelectedItem
		End Get
		Set(ByVal value As Object)
			comboBox.SelectedItem = value
		End Set
	End Property

	'-------------------------------------------------------------------------------
	Private Sub ComboBox_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
		lDrawItemCallback.Invoke(sender, e)
	End Sub

	'-------------------------------------------------------------------------------
	Private Sub ComboBox_MeasureItem(ByVal sender As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs)
		lMeasureItemCallback.Invoke(sender, e)
	End Sub

	'-------------------------------------------------------------------------------
	Protected Overrides Sub Init(ByVal args As Object)
		MyBase.Init(args)
		comboBox = New MainClassLibrary.ComboBoxBinding
		comboBox.DropDownStyle = ComboBoxStyle.DropDownList
		' Init expects the array layout the constructor builds: index 0 data source, 1 draw
		' callback, 2 item height, 3 measure callback.
		comboBox.DataSource = args(0)

		Me.DrawItemCallback = args(1)
		Dim itemHeight As Integer = args(2)
		' The height is applied before the measure callback runs so that measuring starts from it;
		' zero or negative leaves the combo's own height.
		If itemHeight > 0 Then comboBox.ItemHeight = itemHeight
		Me.MeasureItemCallback = args(3)

		InputControl = comboBox
		' SelectionChangeCommitted fires for user choices but not for programmatic SelectedItem
		' assignments, so setting InputControlValue does not report a change back.
		AddHandler comboBox.SelectionChangeCommitted, AddressOf InputControl_ValueChanged
	End Sub

	'-------------------------------------------------------------------------------
	''' <summary>
	''' Create a binding combo box.
	''' </summary>
	Public Sub New(ByVal parentEditor As Container, ByVal labelText As String, ByVal propertyName As String,
	               Optional ByVal toolTipText As String = "", Optional ByVal [readOnly] As Boolean = False,
	               Optional ByVal buttonCallback As ButtonClickEventHandler = Nothing,
	               Optional ByVal buttonImage As Image = Nothing,
	               Optional ByVal multipleValueCallback As MultipleValueHandler = Nothing, _
	               Optional ByVal dataSource As IBindingList = Nothing,
	               Optional ByVal drawItemCallback As DrawItemEventHandler = Nothing,
	               Optional ByVal itemHeight As Integer = 13,
	               Optional ByVal measureItemCallback As MeasureItemEventHandler = Nothing)
		MyBase.New(parentEditor, New Object() {dataSource, drawItemCallback, itemHeight, measureItemCallback}, labelText, propertyName, toolTipText, [readOnly], buttonCallback, buttonImage, multipleValueCallback)
		Me.ControlUnderLabel = True
	End Sub

	'-------------------------------------------------------------------------------
	Protected Overrides Sub SetInputControlForMultipleValuesInternal()
		' Clearing the selection shows no single value when the edited objects disagree.
		comboBox.SelectedItem = Nothing
	End Sub

	'-------------------------------------------------------------------------------
	Protected Overrides Function ValuesMatch(ByVal value1 As Object, ByVal value2 As Object) As Boolean
		If value1 Is Nothing AndAlso value2 Is Nothing Then
			Return True
		ElseIf value1 Is Nothing AndAlso value2 IsNot Nothing Then
			Return False
		ElseIf value1 IsNot Nothing AndAlso value2 Is Nothing Then
			Return False
		ElseIf value1.GetType() Is GetType(String) Then
			Dim v1 As String = CStr(value1)
			Dim v2 As String = CStr(value2)
			Return value1 = value2
		Else
			Return CBool(value1 Is value2)
		End If
	End Function
End Class
End Namespace
