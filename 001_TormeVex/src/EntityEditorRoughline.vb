''' <summary>
''' Configures the property editor for roughline entities. It names the entity class, edited type
''' and title prefix, then adds an "Amplitude" field, the shared point-list controls and the
''' linear-entity controls limited to lines. The amplitude box follows the panel's tracked length
''' format and wires its button to GetDistance_ButtonClick.
''' </summary>
Public Class EntityEditorRoughline
    Inherits EntityEditorClassSpecific
    Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
        Get
            Return CadPanel.GetEntityClass(GetType(eRoughLine.cRoughLine))
        End Get
    End Property

    Public Overrides ReadOnly Property TitlePrefix() As String
        Get
            Return "Roughline"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEdited() As System.Type
        Get
            Return GetType(eRoughLine)
        End Get
    End Property

    '-------------------------------------------------------------------------------------
    'Property Editor stuff
    '-------------------------------------------------------------------------------------

    Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As MainClassLibrary.PropertyEditor.Container)
        pe.Add(New EditorBase.NumericTextBoxWithUnits(CadPanel, propertyEditor, "Amplitude", "Amplitude", CadPanel.LengthFormatTracking, _
                                         3, "Enter amplitude.", False, AddressOf GetDistance_ButtonClick, Nothing, Nothing))
        AddPointsListPropertyControls()
        GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Lines)
    End Sub

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
    End Sub
End Class
