''' <summary>
''' Property editor for circles. It binds the center and a second grip point, and exposes radius and
''' diameter as separate length fields that share the distance-pick handler. It then adds hatch
''' controls and the shape variant of the line controls. The entity-class lookup and title come from
''' the overridden properties.
''' </summary>
Public Class EntityEditorCircle
    Inherits EntityEditorClassSpecific

    Public Overrides ReadOnly Property EntityClass As eEntity.cEntity
        Get
            Return CadPanel.GetEntityClass(GetType(eCircle.cCircle))
        End Get
    End Property

    Public Overrides ReadOnly Property TitlePrefix As String
        Get
            Return "Circle"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEdited() As System.Type
        Get
            Return GetType(eCircle)
        End Get
    End Property

    Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As MainClassLibrary.PropertyEditor.Container)
        ' Center
        pe.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Center", 0, _
            "Location of center.", False, AddressOf GetGripLocation_ButtonClick, Nothing, Nothing))

        ' Unlike the arc editor, where center is a read-only vector box with no handler, both grip
        ' boxes here, including the center, take a pick handler.
        pe.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Grip point", 1, _
            "Enter location of grip point.", False, AddressOf GetGripLocation_ButtonClick, Nothing, Nothing))

        ' Radius
        pe.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, _
            "Radius", "Radius", CadPanel.LengthFormatTracking, 3, _
            "Enter radius.", False, AddressOf GetDistance_ButtonClick, Nothing, Nothing))

        ' Diameter
        pe.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, _
             "Diameter", "Diameter", CadPanel.LengthFormatTracking, 3, "Enter diameter.", False, _
            AddressOf GetDistance_ButtonClick, Nothing, Nothing))

        ' Hatch controls are added without passing the container. The call below does take pe, and
        ' it passes the Shapes selection rather than the Lines selection used for arcs.
        AddIeHatchControls(True)

        ' Lines
        GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Shapes)
    End Sub

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
    End Sub
End Class
