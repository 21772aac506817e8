''' <summary>
''' A list box that adds multi-character type-ahead search and keyboard shortcuts for selecting
''' everything, jumping to either end, extending the selection to either end, and clearing it. Bulk
''' selections are made while ignoreSelectionChange suppresses the selection events. A single pair
''' of events is then raised afterwards. Mouse-wheel messages are first offered to
''' ControlExtensions.PreProcessMouseWheelMsg.
''' </summary>
Public Class ListBox : Inherits System.Windows.Forms.ListBox

  Private ignoreSelectionChange As Boolean
  Private keyHistory As String
  Private keySaved As Date

  Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
    If ignoreSelectionChange Then Exit Sub
    MyBase.OnSelectedIndexChanged(e)
  End Sub

  Protected Overrides Sub OnSelectedValueChanged(e As EventArgs)
    If ignoreSelectionChange Then Exit Sub
    MyBase.OnSelectedValueChanged(e)
  End Sub

  Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
    Select Case CType(m.Msg, WM_MessageEnum)
      Case WM_MessageEnum.Char
        Dim saved As Date = Date.Now
        Dim interval As TimeSpan = saved - keySaved
        keySaved = saved
        Dim ch As Char = ChrW(CInt(m.WParam))
        ' Keys typed less than 500 ms apart build one search string. Typing "a" then "b" 200 ms
        ' later searches for "ab". A pause of 500 ms or more restarts with "b" alone.
        If interval.TotalMilliseconds < 500 Then keyHistory += ch Else keyHistory = ch
        Dim idx As Integer = FindString(keyHistory)
        ' FindString returns the first item starting with the text, or -1. Only when nothing
        ' matches does the default character handling run.
        If idx >= 0 Then SelectedIndex = idx Else MyBase.WndProc(m)
      Case WM_MessageEnum.KeyDown
        Dim key As Keys = CInt(m.WParam)
        ' Modifier flags are added to the key code, so the cases below can match combinations such
        ' as Keys.A + Keys.Control.
        If My.Computer.Keyboard.CtrlKeyDown Then key += Keys.Control
        If My.Computer.Keyboard.ShiftKeyDown Then key += Keys.Shift
        Select Case key
          Case Keys.A + Keys.Control
            If SelectionMode = Windows.Forms.SelectionMode.MultiExtended Then
              ' Suppresses one event per added index. The two calls after the loop report the
              ' whole change once.
              ignoreSelectionChange = True
              For i = 0 To Items.Count - 1
                SelectedIndices.Add(i)
              Next
              ignoreSelectionChange = False
              OnSelectedIndexChanged(New EventArgs)
              OnSelectedValueChanged(New EventArgs)
            End If
          Case Keys.Down + Keys.Control
            SelectedIndex = Items.Count - 1
          Case Keys.Down + Keys.Shift + Keys.Control
            If SelectionMode = Windows.Forms.SelectionMode.MultiExtended Then
              ignoreSelectionChange = True
              ' SelectedIndex is the lowest selected index, so the selection is extended from
              ' there to the last item.
              For i = SelectedIndex To Items.Count - 1
                SelectedIndices.Add(i)
              Next
              ignoreSelectionChange = False
              OnSelectedIndexChanged(New EventArgs)
              OnSelectedValueChanged(New EventArgs)
            End If
          Case Keys.Up + Keys.Control
            If Items.Count > 0 Then SelectedIndex = 0
          Case Keys.Up + Keys.Shift + Keys.Control
            If SelectionMode = Windows.Forms.SelectionMode.MultiExtended Then
              ignoreSelectionChange = True
              ' Walks backwards from the lowest selected index down to the first item.
              For i = SelectedIndex To 0 Step -1
                SelectedIndices.Add(i)
              Next
              ignoreSelectionChange = False
              OnSelectedIndexChanged(New EventArgs)
              OnSelectedValueChanged(New EventArgs)
            End If
          Case Keys.Escape
            SelectedIndices.Clear()
          ' Only unhandled keys reach the default processing. Shortcuts consumed above, including
          ' Ctrl+A outside MultiExtended mode, do not.
          Case Else
            MyBase.WndProc(m)
        End Select
      Case WM_MessageEnum.MouseWheel
        If Not ControlExtensions.PreProcessMouseWheelMsg(Me, m) Then
          ' Focus is taken only when the pre-processor returns False, before the default wheel
          ' handling runs.
          Focus()
          MyBase.WndProc(m)
        End If
      Case Else
        MyBase.WndProc(m)
    End Select
  End Sub

End Class
