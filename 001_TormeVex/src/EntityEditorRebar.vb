''' <summary>
''' Configures the property editor for rebar entities. It reports the entity class, edited type and
''' title prefix, then fills the container with rebar-specific controls. Each control is bound to a
''' property by a name string such as "IsStirrup", "Size" or "Termination0", so renaming a property
''' on the rebar type means changing the matching string here. The two termination combo boxes get
''' separate draw handlers, built with True and False, one for each bar end. The shared point-list
''' controls are appended after the rebar ones.
''' </summary>
Public Class EntityEditorRebar
    Inherits EntityEditorClassSpecific
    Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
        Get
            Return CadPanel.GetEntityClass(GetType(eRebar.cRebar))
        End Get
    End Property

    Public Overrides ReadOnly Property TitlePrefix() As String
        Get
            Return "Rebar"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEdited() As System.Type
        Get
            Return GetType(eRebar)
        End Get
    End Property

    '-------------------------------------------------------------------------------------
    'Property Editor stuff
    '-------------------------------------------------------------------------------------

    Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As MainClassLibrary.PropertyEditor.Container)
        pe.Add(New MainClassLibrary.PropertyEditor.CheckBox(pe, "Stirrup", "IsStirrup", "Determines whether the rebar is a stirrup (affects bend radius and hook extension).", False, Nothing, Nothing, Nothing, Nothing, Nothing))
        ' Bar size offers only the eleven values in this array, so a size outside it cannot be
        ' picked from the list.
        pe.Add(New MainClassLibrary.PropertyEditor.ComboBox(pe, "Bar size", "Size", "Select bar size.", False, Nothing, Nothing, Nothing, _
             New Object() {3, 4, 5, 6, 7, 8, 9, 10, 11, 14, 18}, Nothing, Nothing, 13))
        pe.Add(New MainClassLibrary.PropertyEditor.CheckBox(pe, "Draw outline", "Outline", "Determines whether the rebar is drawn solid or as an outline.", False, Nothing, Nothing, Nothing, Nothing, Nothing))
        ' Each handler is passed by AddressOf into one termination combo box below, so drawItem0
        ' draws the items for end 0 and drawItem1 those for end 1.
        Dim drawItem0 = New RebarTerminationDrawItemHandler(True)
        Dim drawItem1 = New RebarTerminationDrawItemHandler(False)
        pe.Add(New MainClassLibrary.PropertyEditor.ComboBoxEnum(pe, "Offset", "Offset", GetType(eRebar.OffsetEnum), "Select offset.", _
                         False, Nothing, Nothing, Nothing, Nothing, 13))
        pe.Add(New MainClassLibrary.PropertyEditor.ComboBoxEnum(pe, "Termination 0", "Termination0", GetType(eRebar.TerminationTypeEnum), _
                                         "Select termination for end 0.", False, Nothing, Nothing, Nothing, AddressOf drawItem0.DrawItem, 36))
        pe.Add(New MainClassLibrary.PropertyEditor.ComboBoxEnum(pe, "Termination 1", "Termination1", GetType(eRebar.TerminationTypeEnum), _
                                        "Select termination for end 1.", False, Nothing, Nothing, Nothing, AddressOf drawItem1.DrawItem, 36))
        pe.Add(New MainClassLibrary.PropertyEditor.TextBoxSumMultiple(pe, "Weight", "Weight", "", True, Nothing, Nothing, _
                               Nothing, "auto", MainClassLibrary.Units.GetUnits("lbs"), Nothing, Nothing))
        AddPointsListPropertyControls()
    End Sub

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
    End Sub
End Class
