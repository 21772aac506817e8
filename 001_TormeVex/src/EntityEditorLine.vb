' Specialises the class-specific entity editor for line entities. It builds controls for both end
' points, three display flags and the shared linear-property controls. It also adds a button that
' copies the selection's end points to the clipboard as text.
Imports MainClassLibrary
Imports MainClassLibrary.PropertyEditor

Public Class EntityEditorLine : Inherits EntityEditorClassSpecific

#Region " Properties "
  Public Overrides ReadOnly Property EntityClass() As eEntity.cEntity
    Get
      EntityClass = CadPanel.GetEntityClass(GetType(eLine.cLine))
    End Get
  End Property
  Public Overrides ReadOnly Property TitlePrefix() As String
    Get
      Return "Line"
    End Get
  End Property
  Public Overrides ReadOnly Property TypeEdited() As System.Type
    Get
      Return GetType(eLine)
    End Get
  End Property

#End Region

#Region " Event Handling "
  Private Sub bCopyEndPoints_Click(sender As Object, e As MainClassLibrary.PropertyEditor.ButtonClickArgs)
    ' When the bound items are Nothing or empty, the handler leaves the clipboard untouched and
    ' posts no message.
    If propertyEditor.BoundItems IsNot Nothing Then
      If propertyEditor.BoundItemCount = 0 Then Exit Sub
      Dim str As String = ""
      For Each el As eLine In propertyEditor.BoundItems
        ' Each line becomes one text row: first point, a tab, second point, newline. The format
        ' string, read as a .NET numeric format, gives an explicit sign and sixteen decimals in
        ' exponent form, so 1.5 would appear as +1.5000000000000000E+000.
        str &= el.Point0.ToString("+0.0000000000000000E+000;-0.0000000000000000E+000") &
               vbTab &
               el.Point1.ToString("+0.0000000000000000E+000;-0.0000000000000000E+000") &
               vbLf
      Next
      ' At least one item has added a newline by now, so str is never empty here.
      Clipboard.SetText(str)
      ParentEditor.StatusStrip.PostMessage("Line end-points added to the clipboard.", StatusMessageTypeEnum.Information)
    End If
  End Sub

  ''' <summary>
  ''' Loads this editor with the appropriate controls to edit the entity selected.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overrides Sub InitilizePropertyEditorControls(ByRef pe As PropertyEditor.Container)
    ' The integer after the label (0 here, 1 for the second box) picks which grip of the line the
    ' box edits; both boxes share GetGripLocation_ButtonClick.
    pe.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "First point", 0, _
                        "Enter first point.", False, _
                        New MainClassLibrary.PropertyEditor.ButtonClickEventHandler(AddressOf GetGripLocation_ButtonClick)))
    pe.Add(New EditorBase.GripLocationTextBox(CadPanel, propertyEditor, "Second point", 1, _
                        "Enter second point.", False, _
                        New MainClassLibrary.PropertyEditor.ButtonClickEventHandler(AddressOf GetGripLocation_ButtonClick)))
    pe.Add(New PropertyEditor.CheckBox(propertyEditor, "Display Vector Components", "DisplayVectorComponents", _
                    "Determines whether the vector components are displayed.", False))
    pe.Add(New PropertyEditor.CheckBox(propertyEditor, "Draw as Rectangle", "DrawAsRectangle", _
                    "Determines whether the line thickness is drawn as a shaded rectangle.", False))
    pe.Add(New PropertyEditor.CheckBox(propertyEditor, "Indicate Ends", "IndicateEnds", _
                    "Determines whether the line is drawn to indicate ends.", False))
    ' Adds the common linear-property controls for the Lines selection between the display flags
    ' and the clipboard button.
    GetIeLinearPropertyControls(pe, IeLinearSelectionEnum.Lines)
    pe.Add(New PropertyEditor.Button(propertyEditor, "Clip End-Points", _
                    New ButtonClickEventHandler(AddressOf bCopyEndPoints_Click), _
                    "Click to put the end-points of the selected lines in the clipboard."))
  End Sub

#End Region

#Region " Construction "
  Public Sub New(ByVal cp As CadPanel)
    MyBase.New(cp)
  End Sub

#End Region
End Class
