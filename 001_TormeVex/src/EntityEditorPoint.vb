' Specialises the class-specific entity editor for point entities. It adds a location grip box, a
' size track bar and a location-text flag. A button copies each selected point's location to the
' clipboard, one per row.
Imports MainClassLibrary
Imports MainClassLibrary.PropertyEditor

Public Class EntityEditorPoint : Inherits EntityEditorClassSpecific

#Region " Properties "
  Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
    Get
      EntityClass = CadPanel.GetEntityClass(GetType(ePoint.cPoint))
    End Get
  End Property
  Public Overrides ReadOnly Property TitlePrefix() As String
    Get
      Return "Point"
    End Get
  End Property
  Public Overrides ReadOnly Property TypeEdited() As System.Type
    Get
      Return GetType(ePoint)
    End Get
  End Property

#End Region

#Region " Event Handling "
  Private Sub bCopyPoints_Click(sender As Object, e As MainClassLibrary.PropertyEditor.ButtonClickArgs)
    ' With no bound items the handler returns without touching the clipboard or posting a message.
    If propertyEditor.BoundItems IsNot Nothing Then
      If propertyEditor.BoundItemCount = 0 Then Exit Sub
      Dim str As String = ""
      For Each el As ePoint In propertyEditor.BoundItems
        ' Uses the same signed, sixteen-decimal exponent format as the line end points, one
        ' location per row with no tab.
        str &= el.Location.ToString("+0.0000000000000000E+000;-0.0000000000000000E+000") & vbLf
      Next
      Clipboard.SetText(str)
      ParentEditor.StatusStrip.PostMessage("Points added to the clipboard.", StatusMessageTypeEnum.Information)
    End If
  End Sub

  ''' <summary>
  ''' Loads this editor with the appropriate controls to edit the entity selected.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
    ' Grip index 0 binds this box to the point's location grip, with GetGripLocation_ButtonClick
    ' handling its button.
    pe.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Location", 0, _
                        "Enter location.", False, _
                        New MainClassLibrary.PropertyEditor.ButtonClickEventHandler(AddressOf GetGripLocation_ButtonClick)))
    ' The size track bar spans 0 to 1 and has a reset button handled by GetUnityValue_ButtonClick.
    pe.Add(New PropertyEditor.TrackBar(propertyEditor, "Size", "Size", "Enter size.", False, _
                 New ButtonClickEventHandler(AddressOf GetUnityValue_ButtonClick), , _
                 , 0, 1, False, False, 50))
    pe.Add(New PropertyEditor.CheckBox(pe, "Display Location Text", "DisplayLocationText", _
            "Determines whether the point location text is displayed.", False))
    pe.Add(New PropertyEditor.Button(propertyEditor, "Clip Points", _
                    New ButtonClickEventHandler(AddressOf bCopyPoints_Click), _
                    "Click to put the point locations in the clipboard."))
  End Sub

#End Region

#Region " Construction "
  Public Sub New(ByVal cp As CadPanel)
    MyBase.New(cp)
  End Sub

#End Region

End Class
