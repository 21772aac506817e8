''' <summary>
''' A font-style picker with Bold, Italic, Strikeout and Underline check boxes, each tagged with its
''' style. SelectedFontStyle pushes a style into the boxes. Clicking a box rebuilds the style from
''' all the checked boxes. The ignoreChange flag stops each of these paths from re-entering the
''' other, so only one FontStyleChanged is raised for each update.
''' </summary>
Public Class FontStyleControl
  Private ignoreChange As Boolean
  Private checkBoxes As New Dictionary(Of FontStyle, CheckBox)
  Private lFontStyle As FontStyle = FontStyle.Regular
  Private styles As FontStyle() = {FontStyle.Bold, FontStyle.Italic, FontStyle.Strikeout, FontStyle.Regular}
  Public Event FontStyleChanged As EventHandler

  Private Class CheckBox : Inherits Windows.Forms.CheckBox
    Private lFontStyle As FontStyle
    Public Property FontStyle As FontStyle
      Get
        Return lFontStyle
      End Get
      Set(value As FontStyle)
        lFontStyle = value
      End Set
    End Property
  End Class

  Public Property SelectedFontStyle() As FontStyle
    Get
      Return lFontStyle
    End Get
    Set(value As FontStyle)
      lFontStyle = value
      ignoreChange = True
      For Each chk As CheckBox In checkBoxes.Values
        ' With Bold Or Italic (1+2=3), Bold gives 1 And 3 = 1 and is checked, while Strikeout
        ' gives 8 And 3 = 0 and is cleared.
        chk.Checked = (chk.FontStyle And lFontStyle) > 0
      Next

      ignoreChange = False
      ' Raised even when the new value equals the old one.
      OnFontStyleChanged(New EventArgs)
    End Set
  End Property

  Private Sub bRegular_Click(sender As Object, e As EventArgs) Handles bRegular.Click
    ' Regular is 0, so every box is cleared.
    SelectedFontStyle = FontStyle.Regular
  End Sub

  Private Sub CheckBox_CheckedChanged(sender As Object, e As EventArgs)
    If ignoreChange Then Exit Sub
    ignoreChange = True
    lFontStyle = FontStyle.Regular
    For Each chk As CheckBox In checkBoxes.Values
      ' Each style is a single distinct bit, so adding matches Or. Bold plus Underline gives 1+4 =
      ' 5.
      If chk.Checked Then lFontStyle += chk.FontStyle
    Next
    ignoreChange = False
    OnFontStyleChanged(New EventArgs)
  End Sub

  Public Sub New()
    InitializeComponent()
    checkBoxes.Add(FontStyle.Bold, chkbBold)
    checkBoxes.Add(FontStyle.Italic, chkbItalic)
    checkBoxes.Add(FontStyle.Strikeout, chkbStrikeout)
    checkBoxes.Add(FontStyle.Underline, chkbUnderline)
    For Each n As FontStyle In checkBoxes.Keys
      With checkBoxes(n)
        .FontStyle = n
        AddHandler .CheckedChanged, AddressOf CheckBox_CheckedChanged
      End With

    Next

  End Sub

  Protected Overridable Sub OnFontStyleChanged(e As EventArgs)
    RaiseEvent FontStyleChanged(Me, e)
  End Sub

End Class
