''' <summary>
''' Property editor for arc entities. It supplies the title and entity-class lookup that its
''' EntityEditorClassSpecific base works with. It fills the editor container with three grip-point
''' boxes, radius and center fields, and the shared line-property controls. All behaviour lives in
''' overrides of base members; the constructor only forwards the panel.
''' </summary>
Public Class EntityEditorArc
	Inherits EntityEditorClassSpecific

       Public Overrides ReadOnly Property EntityClass As eEntity.cEntity
           Get
               ' The entity class is looked up by the nested cArc type, while TypeEdited reports
               ' the outer eArc type, so the two properties deliberately name different types.
               Return CadPanel.GetEntityClass(GetType(eArc.cArc))
           End Get
       End Property

       Public Overrides ReadOnly Property TitlePrefix As String
           Get
               Return "Arc"
           End Get
       End Property

	Public Overrides ReadOnly Property TypeEdited() As System.Type
		Get
			Return GetType(eArc)
		End Get
	End Property

	Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As MainClassLibrary.PropertyEditor.Container)
		' First point
		pe.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "First point", 1, _
			"Enter location of first point.", False, AddressOf GetGripLocation_ButtonClick, Nothing, Nothing))

		' Second point
		pe.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Second point", 0, _
			"Enter location of second point.", False, AddressOf GetGripLocation_ButtonClick, Nothing, Nothing))

		' Third point
		pe.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Third point", 2, _
			"Enter location of third point.", False, AddressOf GetGripLocation_ButtonClick, Nothing, Nothing))

		' Radius
		pe.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, _
			"Radius", "Radius", CadPanel.LengthFormatTracking, 3, "Enter radius.", False, _
               AddressOf GetDistance_ButtonClick, Nothing, Nothing))

		' Center
		pe.Add(New EditorBase.VectorTextBox(CadPanel, propertyEditor, "Center", "Center", _
			CadPanel.LengthFormatTracking, 3, "Location of center.", True, Nothing, Nothing, Nothing))

		' Lines
		GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Lines)
	End Sub

	Public Sub New(ByVal cp As CadPanel)
		MyBase.New(cp)
	End Sub
End Class
