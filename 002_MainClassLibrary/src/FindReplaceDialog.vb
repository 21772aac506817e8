' Dialog wrapping FindReplaceControl. The constructor loads the form's settings and the control's
' history. OK records the current entry in that history before closing, and every close, Cancel
' included, saves settings and history in OnFormClosing. Once shown, focus moves to the find-what
' field.
Partial Public Class FindReplaceDialog

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.FindReplaceControl.AddCurrentToHistory()
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.ReadSettings()
        Me.FindReplaceControl.ReadHistory()
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        Me.WriteSettings()
        Me.FindReplaceControl.WriteHistory()
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        MyBase.OnShown(e)
        Me.FindReplaceControl.FocusFindWhat()
    End Sub

End Class
