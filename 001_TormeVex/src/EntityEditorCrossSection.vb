Imports TormeVex.EditorBase
Imports MainClassLibrary
Imports MainClassLibrary.CadObjects.Entities
Imports MainClassLibrary.CadObjects.Entities.ClassSpecific
Imports MainClassLibrary.PropertyEditor
Imports MainClassLibrary.PropertyEditor.PropertyEditor
Imports System.ComponentModel


''' <summary>
''' Builds the property-editor panel for cross-section entities, pairing a provider combo box with a
''' name combo box whose list is rebuilt from the selected provider's CrossSectionNames. The
''' constructor fills the names once and then hooks the provider combo's SelectedIndexChanged, so
''' each new provider choice refills the names and rebinds the editor. That hook dereferences the
''' provider combo, so the combo must already exist when the constructor reaches it.
''' UpdateComboBoxes returns early while either combo is Nothing or no provider is selected. The
''' remaining controls cover hatch, insertion grip, alignment, angle, mirroring, name display and
''' linear properties.
''' </summary>
Public Class EntityEditorCrossSection
    Inherits EntityEditorClassSpecific

#Region " Constructors "

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
        Me.UpdateComboBoxes()

        AddHandler Me.cobCrossSectionProvider.ComboBox.SelectedIndexChanged, AddressOf Me.cobCrossSectionProvider_SelectedIndexChanged
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property EntityClass As eEntity.cEntity
        Get
            Return Me.CadPanel.GetEntityClass(GetType(eCrossSection.cCrossSection))
        End Get
    End Property

    Public Overrides ReadOnly Property TitlePrefix() As String
        Get
            Return "Cross section"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEdited As System.Type
        Get
            Return GetType(eCrossSection)
        End Get
    End Property

#End Region

#Region "EventHandlers"

    Private Sub cobCrossSectionProvider_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.UpdateComboBoxes()
    End Sub

#End Region

    Private Sub UpdateComboBoxes()
        If Me.cobCrossSectionNames Is Nothing Then Exit Sub
        If Me.cobCrossSectionProvider Is Nothing Then Exit Sub

        ' The combo's items are the CrossSectionProvider values supplied when it is built, so the
        ' selected item is read back as a provider.
        Dim cs As CrossSectionProvider = Me.cobCrossSectionProvider.ComboBox.SelectedItem
        ' With no selection, the name list keeps its current items and the binding is not
        ' refreshed.
        If cs Is Nothing Then Exit Sub

        Dim lro As MainClassLibrary.ReadOnlyList(Of String) = cs.CrossSectionNames

        Me.cobCrossSectionNames.ComboBox.Items.Clear()
        For Each sName As String In lro
            Me.cobCrossSectionNames.ComboBox.Items.Add(sName)
        Next
        ' Called after the refill, so the bound CrossSectionName is shown against the new item
        ' list.
        Me.PropertyEditor.UpdateBinding()
    End Sub


    Dim cobCrossSectionNames As PropertyEditor.ComboBox
    Dim cobCrossSectionProvider As PropertyEditor.ComboBox

    Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)

        ' The only two choices are whatever CadPanel's default indexer returns for 0 and 1, typed
        ' as CrossSectionProvider.
        Dim crossSectionProviders As CrossSectionProvider() = {Me.CadPanel(0), Me.CadPanel(1)}

        Me.cobCrossSectionProvider = New PropertyEditor.ComboBox(PropertyEditor, "Cross section type", "CrossSectionProvider", "Select cross section type.", False, Nothing, Nothing, Nothing, crossSectionProviders)
        ' Bound to CrossSectionName and created with no items; UpdateComboBoxes supplies them from
        ' the chosen provider.
        Me.cobCrossSectionNames = New PropertyEditor.ComboBox(PropertyEditor, "Cross section name", "CrossSectionName", "Select cross section.", False, Nothing, Nothing, Nothing, Nothing)

        pe.Add(Me.cobCrossSectionProvider)
        pe.Add(Me.cobCrossSectionNames)

        ' The hatch editor passes False here and uses the returned pattern combo; this editor
        ' ignores the return value.
        MyBase.AddIeHatchControls(True)

        ' Grip index 0 is the insertion point, and its button routes to the shared
        ' GetGripLocation_ButtonClick.
        pe.Add(New GripLocationTextBox(Me.CadPanel, Me.PropertyEditor, "Insertion point", 0, "Enter insertion point.", False, AddressOf Me.GetGripLocation_ButtonClick))
        pe.Add(New AlignmentPicker(PropertyEditor, "Alignment", "Alignment", "Select alignement.", False, Nothing, Nothing, Nothing))
        ' Bound through the nested path Transform.Angle and formatted with the panel's angle
        ' tracking.
        pe.Add(New EditorBase.NumericTextBoxWithUnits(Me.CadPanel, PropertyEditor, "Angle", "Transform.Angle", Me.CadPanel.AngleFormatTracking, 1, "Enter orientation angle.", False, AddressOf Me.GetAngle_ButtonClick))
        pe.Add(New PropertyEditor.CheckBox(PropertyEditor, "Mirror", "Transform.IsMirrored", "Determines whether block is mirrored.", False, Nothing, Nothing, Nothing, Nothing, Nothing))
        pe.Add(New PropertyEditor.CheckBox(PropertyEditor, "Display Name", "DisplayName", "Determines whether the cross-section name is displayed.", False, Nothing, Nothing, Nothing, Nothing, Nothing))
        MyBase.GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.CrossSection)
    End Sub

End Class
