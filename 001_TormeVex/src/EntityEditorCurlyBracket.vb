Imports TormeVex.EditorBase
Imports MainClassLibrary
Imports MainClassLibrary.CadObjects.Entities
Imports MainClassLibrary.PropertyEditor

''' <summary>
''' Supplies the property-editor layout for curly-bracket entities: two grip-location boxes for grip
''' indices 0 and 1 and a check box bound to Mask. The identity members tell the shared editor base
''' which entity class and type it handles and which title prefix to show. Everything else comes
''' from EntityEditorClassSpecific.
''' </summary>
Public Class EntityEditorCurlyBracket
    Inherits EntityEditorClassSpecific

#Region " Constructors "

    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property EntityClass As eEntity.cEntity
        Get
            Return Me.CadPanel.GetEntityClass(GetType(eCurlyBracket.cCurlyBracket))
        End Get
    End Property

    Public Overrides ReadOnly Property TitlePrefix() As String
        Get
            Return "Curly Bracket"
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEdited As System.Type
        Get
            Return GetType(eCurlyBracket)
        End Get
    End Property

#End Region

    Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As Container)
        ' Grip indices 0 and 1 are the bracket's first and second points. Both buttons route to
        ' the shared GetGripLocation_ButtonClick.
        pe.Add(New GripLocationTextBox(Me.CadPanel, Me.PropertyEditor, "First point", 0, "Enter first point.", False, AddressOf Me.GetGripLocation_ButtonClick))

        pe.Add(New GripLocationTextBox(Me.CadPanel, Me.PropertyEditor, "Second point", 1, "Enter second point.", False, AddressOf Me.GetGripLocation_ButtonClick))

        ' Unlike the shape editors, no hatch or linear-property controls are added, so this panel
        ' shows only these three controls.
        pe.Add(New PropertyEditor.CheckBox(PropertyEditor, "Mask", "Mask", "Determines whether a background mask is drawn under the curly bracket.", False, Nothing, Nothing, Nothing, Nothing, Nothing))

    End Sub

End Class
