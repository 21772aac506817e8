' Four editors, one each for text, angular dimensions, linear dimensions and leaders, build the
' property panel that a CadPanel shows for that entity type. Each class returns its entity class,
' a title prefix and the edited type, then fills the panel in InitilizePropertyEditorControls.
' Each control binds to an entity property through a path string such as "LengthFormat.Precision".
' The linear-dimension editor keeps its unit, format and precision combo boxes in fields so it can
' rebuild them when the units change. The leader editor enables the "Text" control from the "Has
' text" check box, both when the user toggles it and after every binding update.
Imports MainClassLibrary

Public Class EntityEditorText
	Inherits TormeVex.EntityEditorClassSpecific

#Region " Constructors "
	Public Sub New(cp As CadPanel)
		MyBase.New(cp)
	End Sub
#End Region

#Region " Overrides "
	''' <summary>
	''' The entity class is looked up through the CadPanel by the nested cText type, whereas
	''' TypeEdited reports the outer eText type.
	''' </summary>
	Public Overrides ReadOnly Property EntityClass As eEntity.cEntity
		Get
			Return CadPanel.GetEntityClass(GetType(eText.cText))
		End Get
	End Property

	Public Overrides ReadOnly Property TitlePrefix As String
		Get
			Return "Text"
		End Get
	End Property

	Public Overrides ReadOnly Property TypeEdited As System.Type
		Get
			Return GetType(eText)
		End Get
	End Property

	Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
		' The shared annotation controls go in before the Geometry group, so they appear above it
		' in the panel.
		AddIeAnnotationControls()

		' Geometry group.
		Dim controls As New List(Of PropertyEditor.Control)
		controls.Clear()

		' Location, angle and width each get a button callback that lets the value be picked in
		' the drawing instead of typed.
		controls.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Location", 0, "Enter location.", False, AddressOf GetGripLocation_ButtonClick))
		controls.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, "Angle", "Angle", CadPanel.AngleFormatTracking, 1, "Enter orientation angle.", False, AddressOf GetAngle_ButtonClick))
		controls.Add(New PropertyEditor.AlignmentPicker(propertyEditor, "Alignment", "Alignment", "Select alignement.", False))
		' Width uses the fixed "0.0####" pattern rather than the panel's tracked length format, so
		' it does not follow changes to the drawing's length settings.
		controls.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, "Width", "Width", "0.0####", 3, "Enter width.", False, AddressOf GetDistance_ButtonClick))
		controls.Add(New PropertyEditor.ComboBoxEnum(propertyEditor, "Render Option", "RenderMode", GetType(TextRenderer.RenderModeEnum), "Determines how text will be rendered."))

		pe.AddGroup("Geometry", controls)
	End Sub

#End Region

End Class

Public Class EntityEditorDimensionAngular
	Inherits TormeVex.EntityEditorClassSpecific

#Region " Constructors "
	Public Sub New(cp As CadPanel)
		MyBase.New(cp)
	End Sub
#End Region

#Region " Overrides "

	Public Overrides ReadOnly Property EntityClass As eEntity.cEntity
		Get
			Return CadPanel.GetEntityClass(GetType(eDimensionAngular.cDimensionAngular))
		End Get
	End Property

	Public Overrides ReadOnly Property TitlePrefix As String
		Get
			Return "Angular dimension"
		End Get
	End Property

	Public Overrides ReadOnly Property TypeEdited As System.Type
		Get
			Return GetType(eDimensionAngular)
		End Get
	End Property

	Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
		AddIeAnnotationControls()

		' Geometry.
		Dim controls As New List(Of PropertyEditor.Control)
		controls.Clear()
		' Measurement, center and radius pass True and get no pick callback, unlike the two span
		' points below, which pass False and can be picked with GetGripLocation_ButtonClick.
		controls.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, "Measured angle", "Measurement", CadPanel.AngleFormatTracking, 1, "", True))
		' The integer after each label numbers the point: 0 for the center, 1 and 2 for the span
		' points.
		controls.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Center", 0, "Location of center.", True))
		controls.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "First point", 1, "Enter location of first point defining the span of the angle.", False, AddressOf GetGripLocation_ButtonClick))
		controls.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Second point", 2, "Enter location of second point defining the span of the angle.", False, AddressOf GetGripLocation_ButtonClick))
		controls.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, "Radius", "Radius", CadPanel.LengthFormatTracking, 3, "Distance between the center and the span points.", True))
		controls.Add(New PropertyEditor.TrackBar(propertyEditor, "Arrow scale", "ArrowScale", "Enter size of arrows.", False, AddressOf GetUnityValue_ButtonClick))
		' With no arguments this combo box edits the default arrow style, which applies to both
		' ends unless "Different Arrows" is checked.
		controls.Add(GetArrowStyleComboBox())

		Dim arrowStyleDifferentCheckBox As New PropertyEditor.CheckBox(propertyEditor, "Different Arrows", "ArrowStyleDifferent", "Determines whether the arrow style is the same on each end.")
		controls.Add(arrowStyleDifferentCheckBox, False)

		Dim arrowStyle1ComboBox As PropertyEditor.ComboBoxEnum = GetArrowStyleComboBox("Arrow style (right)", "ArrowStyle1")
		' The second arrow-style combo box stays disabled until the "Different Arrows" check box
		' is ticked, so a single style cannot be edited twice by accident.
		arrowStyle1ComboBox.BindEnabledToCheckBox(arrowStyleDifferentCheckBox)
		controls.Add(arrowStyle1ComboBox)

		pe.AddGroup("Geometry", controls)

		' Format group.
		controls.Clear()
		' The Format controls bind to members of the entity's AngleFormat object through dotted
		' property paths.
		controls.Add(New PropertyEditor.CheckBox(propertyEditor, "Show units", "AngleFormat.ShowUnits", "Determines whether units will be displayed in dimension annotations."))

		controls.Add(New PropertyEditor.ComboBoxEnum(propertyEditor, "Angle units", "AngleFormat.UnitsType", GetType(AngleFormat.UnitsTypeEnum), "Select the units of angle values."))

		' Precision.
		Dim cobPrecision As New PropertyEditor.ComboBox(propertyEditor, "Precision", "AngleFormat.Precision", "Enter the precision of angle values.")
		' Angle precision is a fixed list of eleven choices, 0 through 10, whatever the units; the
		' linear editor instead rebuilds its list from the selected units.
		For i = 0 To 10
			cobPrecision.ComboBox.Items.Add(i)
		Next

		controls.Add(cobPrecision)

		' The Format group is added with an "Override default formats" check box bound to
		' OverrideFormat as an extra argument, next to the group's controls.
		propertyEditor.AddGroup("Format", controls, New PropertyEditor.CheckBox(propertyEditor, "Override default formats", "OverrideFormat", "Determines whether the default formats are overridden."))
	End Sub

#End Region

End Class

Public Class EntityEditorDimensionLinear
	Inherits TormeVex.EntityEditorClassSpecific

#Region " Private Variables & Controls "
	''' <summary>
	''' These three combo boxes are kept as fields because UpdateUnitsComboBoxes reads and rebuilds
	''' them long after InitilizePropertyEditorControls has returned.
	''' </summary>
	Private cobFormats As PropertyEditor.ComboBoxEnum
	Private cobPrecisions As PropertyEditor.ComboBox
	Private cobUnits As PropertyEditor.ComboBoxEnum
#End Region

#Region " Constructors "
	Public Sub New(cp As CadPanel)
		MyBase.New(cp)

		' This call relies on cobUnits, cobFormats and cobPrecisions having been assigned by
		' InitilizePropertyEditorControls during base construction; the binding refresh is skipped
		' because the editor is still being built.
		UpdateUnitsComboBoxes(True)

		' The cast to the WinForms ComboBox exposes SelectedIndexChanged, so each change of length
		' units rebuilds the dependent combo boxes.
		AddHandler (DirectCast(cobUnits.ComboBox, System.Windows.Forms.ComboBox)).SelectedIndexChanged, AddressOf cobLengthUnits_SelectedIndexChanged
	End Sub
#End Region

#Region " Private Event Handlers "
	Private Sub cobLengthUnits_SelectedIndexChanged(sender As Object, e As System.EventArgs)
		UpdateUnitsComboBoxes(False)
	End Sub

	''' <summary>
	''' Reads the selected length units, enables or disables the format choice for them, and refills
	''' the precision list with the values LengthFormat allows for those units.
	''' </summary>
	Private Sub UpdateUnitsComboBoxes(suppressBindingUpdate As Boolean)
		Dim units As LengthFormat.UnitsTypeEnum = cobUnits.ComboBox.SelectedEnumValue

		' For example, ft_in sets cobFormats.Enabled to False; any other unit type turns it back
		' on.
		cobFormats.Enabled = units <> LengthFormat.UnitsTypeEnum.ft_in

		' Set the items of the precision ComboBox depending of the units selected.
		Dim validPrecisions As Integer() = LengthFormat.ValidPrecisions(units).ToArray
		' The old items are cleared first so that precisions valid only for the previous units do
		' not remain selectable.
		cobPrecisions.ComboBox.Items.Clear()
		For i As Integer = 0 To validPrecisions.Length - 1
			cobPrecisions.ComboBox.Items.Add(validPrecisions(i))
		Next

		' After a user change the editor re-binds so the precision combo box reflects the entity's
		' value against the new item list; during construction this step is skipped.
		If Not suppressBindingUpdate Then
			propertyEditor.UpdateBinding()
		End If
	End Sub
#End Region

#Region " Overrides "
	Public Overrides ReadOnly Property EntityClass As eEntity.cEntity
		Get
			Return CadPanel.GetEntityClass(GetType(eDimensionLinear.cDimensionLinear))
		End Get
	End Property

	Public Overrides ReadOnly Property TitlePrefix As String
		Get
			Return "Linear dimension"
		End Get
	End Property

	Public Overrides ReadOnly Property TypeEdited As System.Type
		Get
			Return GetType(eDimensionLinear)
		End Get
	End Property

	Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
		AddIeAnnotationControls()

		' Geometry.
		Dim controls As New List(Of PropertyEditor.Control)
		controls.Clear()

		controls.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, "Measured distance", "Measurement", CadPanel.LengthFormatTracking, 3, "", True))
		controls.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "First point", 0, "Enter location of first point defining the extent of the dimension.", False, AddressOf GetGripLocation_ButtonClick))
		controls.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Second point", 1, "Enter location of second point defining the extent of the dimension.", False, AddressOf GetGripLocation_ButtonClick))
		controls.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, "Angle", "Angle", CadPanel.AngleFormatTracking, 1, "Enter orientation angle of dimension.", False))
		controls.Add(New PropertyEditor.CheckBox(propertyEditor, "Best fit", "BestFit", "Determines whether the text is set to the default location."))
		controls.Add(New PropertyEditor.TrackBar(propertyEditor, "Arrow scale", "ArrowScale", "Enter size of arrows.", False, AddressOf GetUnityValue_ButtonClick))
		controls.Add(GetArrowStyleComboBox())

		Dim arrowStyleDifferentCheckBox As New PropertyEditor.CheckBox(propertyEditor, "Different Arrows", "ArrowStyleDifferent", "Determines whether the arrow style is the same on each end.")
		controls.Add(arrowStyleDifferentCheckBox, False)

		Dim arrowStyle1ComboBox As PropertyEditor.ComboBoxEnum = GetArrowStyleComboBox("Arrow style (right)", "ArrowStyle1")
		arrowStyle1ComboBox.BindEnabledToCheckBox(arrowStyleDifferentCheckBox)
		controls.Add(arrowStyle1ComboBox)

		pe.AddGroup("Geometry", controls)

		' Format group.
		controls.Clear()
		controls.Add(New PropertyEditor.CheckBox(propertyEditor, "Show units", "LengthFormat.ShowUnits", "Determines whether units will be displayed in dimension annotations."))
		' The format, units and precision controls are created here and stored in fields, not just
		' added to the list, because the unit handler needs them later.
		cobFormats = New PropertyEditor.ComboBoxEnum(propertyEditor, "Format", "LengthFormat.FormatType", GetType(LengthFormat.FormatTypeEnum), "Select the format of length values.")
		cobUnits = New PropertyEditor.ComboBoxEnum(propertyEditor, "Length units", "LengthFormat.UnitsType", GetType(LengthFormat.UnitsTypeEnum), "Select the units of length values.")

		' Precision.
		cobPrecisions = New PropertyEditor.ComboBox(propertyEditor, "Precision", "LengthFormat.Precision", "Select the precision of length values.")

		' Units come first, so the format and precision controls that depend on them appear below.
		controls.Add(cobUnits)
		controls.Add(cobFormats)
		controls.Add(cobPrecisions)
		propertyEditor.AddGroup("Format", controls, New PropertyEditor.CheckBox(propertyEditor, "Override default formats", "OverrideFormat", "Determines whether the default formats are overridden."))
	End Sub

#End Region

End Class

Public Class EntityEditorLeader
	Inherits TormeVex.EntityEditorClassSpecific

#Region " Constructors "
	Public Sub New(cp As CadPanel)
		MyBase.New(cp)
	End Sub
#End Region

#Region " Private Event Handlers "
	''' <summary>Occurs when the "Has text"-option is changed.</summary>
	Private Sub HasText_Changed(sender As Object, e As EventArgs)
		' sender is read late-bound through its InputControl member, which must be a WinForms
		' CheckBox or the assignment fails.
		Dim inputCheckBox As System.Windows.Forms.CheckBox = sender.InputControl
		' Only Checked enables the "Text" control; Unchecked and Indeterminate both disable it.
		propertyEditor.PropertyEditorControls("Text").Enabled = inputCheckBox.CheckState = CheckState.Checked
	End Sub
#End Region

#Region " Implementation of PropertyEditor - Overrides "
	Public Overrides ReadOnly Property EntityClass As eEntity.cEntity
		Get
			Return CadPanel.GetEntityClass(GetType(eLeader.cLeader))
		End Get
	End Property

	Public Overrides ReadOnly Property TitlePrefix As String
		Get
			Return "Leader"
		End Get
	End Property

	Public Overrides ReadOnly Property TypeEdited As System.Type
		Get
			Return GetType(eLeader)
		End Get
	End Property

	Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
		AddIeAnnotationControls()

		Dim controls As New List(Of PropertyEditor.Control)
		Dim hasTextCheckBox As New PropertyEditor.CheckBox(propertyEditor, "Has text", "HasText", "Determines whether text is shown at the tail of the leader.")
		' The "Has text" check box goes directly into the container, outside any group, so it
		' stays usable while the groups it controls are disabled.
		pe.Add(hasTextCheckBox)

		' Text.
		controls.Clear()
		controls.Add(New PropertyEditor.CheckBox(propertyEditor, "Has landing", "HasLanding", "Determines whether a line segment is added at the tail of the leader."))
		controls.Add(New PropertyEditor.ComboBoxEnum(propertyEditor, "Render Option", "RenderMode", GetType(TextRenderer.RenderModeEnum), "Determines how text will be rendered."))

		' The handler covers the "Text" control, while BindEnabledToCheckBox below covers the
		' "Text Options" group, so both follow the same check box.
		AddHandler hasTextCheckBox.Input_ValueChanged, AddressOf HasText_Changed
		Dim groupP As PropertyEditor.Container.GroupBox
		groupP = propertyEditor.AddGroup("Text Options", controls)
		groupP.BindEnabledToCheckBox(hasTextCheckBox)

		' Geometry.
		AddPointsListPropertyControls()

		controls.Clear()
		' Geometry holds line style, thickness, arrow scale and the single arrow style; thickness
		' uses the same fixed "0.0####" pattern as the text width.
		controls.Add(New PropertyEditor.ComboBoxEnum(propertyEditor, "Line style", "LineStyle", GetType(eLeader.LineStyleEnum), "Select line style."))
		controls.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, "Thickness", "Thickness", "0.0####", 3, "Enter thickness.", False, AddressOf GetDistance_ButtonClick))
		controls.Add(New PropertyEditor.TrackBar(propertyEditor, "Arrow scale", "ArrowScale", "Enter size of arrows.", False, AddressOf GetUnityValue_ButtonClick))
		controls.Add(GetArrowStyleComboBox())
		pe.AddGroup("Geometry", controls)
	End Sub

	''' <summary>Handles after-update things.</summary>
	Protected Overrides Sub PropertyEditor_BindingUpdated(sender As Object, e As System.EventArgs)
		' The base update runs first, so the check box already shows the newly bound entity's
		' value when it is read below.
		MyBase.PropertyEditor_BindingUpdated(sender, e)

		' Returns early when no "HasText" control is registered, such as when this runs before the
		' controls exist.
		If Not propertyEditor.ContainsKey("HasText") Then Return

		Dim inputCheckBox As System.Windows.Forms.CheckBox = propertyEditor.PropertyEditorControls("HasText").InputControl
		' Re-syncs the "Text" control after each rebinding, because loading another entity changes
		' the check box without the user toggling it.
		propertyEditor.PropertyEditorControls("Text").Enabled = inputCheckBox.CheckState = CheckState.Checked
	End Sub
#End Region

End Class
