''' <summary>
''' Reads the CheckBox and RadioButton children of the panel and returns the Tag values of the
''' checked ones. Matching uses the exact runtime type, so controls of derived classes are skipped.
''' </summary>
Public Class FlowLayoutPanel : Inherits System.Windows.Forms.FlowLayoutPanel

  Public Function GetChkbTrueTags() As List(Of Object)
    Dim ctrl As Control
    Dim chkb As New CheckBox
    Dim result As New List(Of Object)

    For Each ctrl In Controls
      If ctrl.GetType Is chkb.GetType Then
        chkb = DirectCast(ctrl, CheckBox)
        If chkb.Checked Then result.Add(chkb.Tag, False)
      End If
    Next
    Return result
  End Function

  Public Function GetRbTrueTag() As Object
    Dim ctrl As Control
    Dim rb As New RadioButton

    For Each ctrl In Controls
      If ctrl.GetType Is rb.GetType Then
        rb = DirectCast(ctrl, RadioButton)
        If rb.Checked Then Return rb.Tag
      End If
    Next
    Return Nothing
  End Function

End Class
