Imports TormeVex.EditorBase
Imports MainClassLibrary.CadObjects.Entities
Imports MainClassLibrary.PropertyEditor

''' <summary>
''' Lays out the editor for ellipse entities: three grip-location boxes for grips 0 to 2 and two
''' length fields bound to Radius0 and Radius1. The shared hatch controls and the Shapes variant of
''' the linear-property controls follow from the base class. The identity members give the entity
''' class, edited type and title prefix the base uses.
''' </summary>
Public Class EntityEditorEllipse
    Inherits EntityEditorClassSpecific

#Region " Constructors "

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property EntityClass As eEntity.cEntity
        Get
            Return Me.CadPanel.GetEntityClass(GetType(eEllipse.cEllipse))
        End Get
    End Property

    Public Overrides ReadOnly Property TitlePrefix() As String
        Get
            Return "Ellipse"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEdited As System.Type
        Get
            Return GetType(eEllipse)
        End Get
    End Property

#End Region

    Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As Container)
        ' Grip 0 is the center, while grips 1 and 2 are the first and second grip points edited
        ' through the shared GetGripLocation_ButtonClick.
        pe.Add(New GripLocationTextBox(Me.CadPanel, Me.PropertyEditor, "Center", 0, "Enter location of center point.", False, AddressOf Me.GetGripLocation_ButtonClick))

        pe.Add(New GripLocationTextBox(Me.CadPanel, Me.PropertyEditor, "First grip point", 1, "Enter location of first grip point.", False, AddressOf Me.GetGripLocation_ButtonClick))

        pe.Add(New GripLocationTextBox(Me.CadPanel, Me.PropertyEditor, "Second grip point", 2, "Enter location of second grip point.", False, AddressOf Me.GetGripLocation_ButtonClick))

        ' Both radius fields use the panel's length format, and their buttons route to
        ' GetDistance_ButtonClick.
        pe.Add(New EditorBase.NumericTextBoxWithUnits(Me.CadPanel, PropertyEditor, "First radius", "Radius0", Me.CadPanel.LengthFormatTracking, 3, "Enter first radius.", False, AddressOf Me.GetDistance_ButtonClick))

        pe.Add(New EditorBase.NumericTextBoxWithUnits(Me.CadPanel, PropertyEditor, "Second radius", "Radius1", Me.CadPanel.LengthFormatTracking, 3, "Enter second radius.", False, AddressOf Me.GetDistance_ButtonClick))

        MyBase.AddIeHatchControls(True)

        ' Uses the Shapes selection, as the hatch editor does; the cross-section and linear
        ' editors pass other values.
        MyBase.GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Shapes)

    End Sub

End Class
