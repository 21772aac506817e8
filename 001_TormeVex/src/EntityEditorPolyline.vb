' Specialises the class-specific entity editor for polylines. Its controls are the point-list
' editor followed by the shared linear-property controls for the Lines selection.
Imports MainClassLibrary

Public Class EntityEditorPolyline : Inherits EntityEditorClassSpecific

#Region " Properties "
  Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
    Get
      EntityClass = CadPanel.GetEntityClass(GetType(ePolyline.cPolyline))
    End Get
  End Property
  Public Overrides ReadOnly Property TitlePrefix() As String
    Get
      Return "Polyline"
    End Get
  End Property
  Public Overrides ReadOnly Property TypeEdited() As System.Type
    Get
      Return GetType(ePolyline)
    End Get
  End Property

#End Region

#Region " Event Handling "
  ''' <summary>
  ''' Loads this editor with the appropriate controls to edit the entity selected.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
    ' The point-list controls are added first; the linear-property controls that follow are given
    ' the container pe explicitly.
    AddPointsListPropertyControls()
    GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Lines)
  End Sub

#End Region

#Region " Construction "
  Public Sub New(ByVal cp As CadPanel)
    MyBase.New(cp)
  End Sub

#End Region
End Class
