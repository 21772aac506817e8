''' <summary>
''' Adds Tag-based queries over the radio buttons and check boxes in a group box. These report which
''' tag is checked, or whether a tagged button is checked.
''' </summary>
<ToolboxBitmap(GetType(Windows.Forms.GroupBox))> _
Public Class GroupBox : Inherits System.Windows.Forms.GroupBox

  Public Function CheckRbTag(tag As String) As Object
    Dim ctrl As Control
    Dim rb As New RadioButton

    For Each ctrl In Controls
      If ctrl.GetType Is rb.GetType Then
        rb = DirectCast(ctrl, RadioButton)
        ' Returns on the first radio button whose Tag matches, even when that button is unchecked.
        If rb.Tag = tag Then Return rb.Checked
      End If
    Next
    Return Nothing
  End Function

  Public Function GetChkbTrueTags() As List(Of Object)
    Dim ctrl As Control
    Dim chkb As New CheckBox
    Dim result As New List(Of Object)

    For Each ctrl In Controls
      If ctrl.GetType Is chkb.GetType Then
        chkb = DirectCast(ctrl, CheckBox)
        ' Only controls whose exact type matches chkb are collected. Subclasses fall through.
        If chkb.Checked Then result.Add(chkb.Tag, False)
      End If
    Next
    Return result
  End Function

  Public Function GetRbTrueTag() As Object
    Dim ctrl As Control
    For Each ctrl In Controls
      ' IsAssignableFrom also accepts classes derived from RadioButton, unlike the exact-type
      ' checks in the other two methods.
      If GetType(Windows.Forms.RadioButton).IsAssignableFrom(ctrl.GetType) Then
        Dim rb As Windows.Forms.RadioButton = DirectCast(ctrl, Windows.Forms.RadioButton)
        If rb.Checked Then Return rb.Tag
      End If
    Next
    Return Nothing
  End Function

End Class
