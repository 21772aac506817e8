''' <summary>
''' Property editor for block references. A combo box lists the panel's block dictionary, and its
''' button starts the block dictionary editor command. The other controls bind the insertion point,
''' the angle, scale and mirror flag of the nested Transform object, and the layer-override flag.
''' The title and entity-class lookup come from the overridden properties.
''' </summary>
Public Class EntityEditorBlockReference
	Inherits EntityEditorClassSpecific

       Public Overrides ReadOnly Property EntityClass As eEntity.cEntity
           Get
               Return CadPanel.GetEntityClass(GetType(eBlockReference.cBlockReference))
           End Get
       End Property

       Public Overrides ReadOnly Property TitlePrefix As String
           Get
               Return "Block reference"
           End Get
       End Property

	Public Overrides ReadOnly Property TypeEdited() As System.Type
		Get
			Return GetType(eBlockReference)
		End Get
	End Property

	Protected Sub BlockDefinition_ButtonClick(ByVal sender As Object, ByVal e As MainClassLibrary.PropertyEditor.ButtonClickArgs)
           ' Rather than changing the bound value, the button hands control to whatever transactor
           ' CadPanel returns for the name "BlockDictionaryEditor".
           CadPanel.BeginTransaction(CadPanel.GetCommandTransactor("BlockDictionaryEditor"))
	End Sub

	Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As MainClassLibrary.PropertyEditor.Container)
		' Block definition
           pe.Add(New MainClassLibrary.PropertyEditor.ComboBoxBinding(propertyEditor, "Block", "BlockDefinition", "Select block definition.", False, _
               AddressOf BlockDefinition_ButtonClick, Nothing, Nothing, CType(CadPanel.BlockDictionary, MainClassLibrary.IBindingList), Nothing, 13, Nothing))

		' Insertion Geometry
		pe.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Insertion point", 0, _
			"Enter insertion point.", False, AddressOf GetGripLocation_ButtonClick, Nothing, Nothing))

		' Dotted binding paths such as Transform.Angle reach into the reference's Transform
		' object. Angle uses the angle display format, whereas the radius fields in other editors
		' use the length format.
		pe.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, _
               "Angle", "Transform.Angle", CadPanel.AngleFormatTracking, 1, _
               "Enter orientation angle.", False, AddressOf GetAngle_ButtonClick, Nothing, Nothing))

		' Size
		pe.Add(New MainClassLibrary.PropertyEditor.NumericTextBox(propertyEditor, _
               "Scale", "Transform.Scale", _
               "Enter scale factor.", False, AddressOf GetDistance_ButtonClick, Nothing, Nothing, "auto", Nothing))

		' Mirror
		pe.Add(New MainClassLibrary.PropertyEditor.CheckBox(propertyEditor, "Mirror", "Transform.IsMirrored", "Determines whether block is mirrored.", False, _
			Nothing, Nothing, Nothing, Nothing, Nothing))

		' Override child layers
		pe.Add(New MainClassLibrary.PropertyEditor.CheckBox(propertyEditor, "Override child layers", "OverrideChildLayers", _
			"Determines whether block's layer overrides the layers of entities within the block.", False, _
			Nothing, Nothing, Nothing, Nothing, Nothing))
	End Sub

	Public Sub New(ByVal cp As CadPanel)
		MyBase.New(cp)
	End Sub
End Class
