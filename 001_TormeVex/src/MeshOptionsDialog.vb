' Modal dialog whose OK and Cancel buttons set the result the caller reads; it hands the form to
' ControlExtensions when built and again whenever closing begins.
Imports MainClassLibrary

Public Class MeshOptionsDialog

    Private Sub OK_Button_Click(ByVal sender As System.Object, _
                       ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The caller reads this value once ShowDialog returns.
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, _
                           ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ControlExtensions.ReadSettings(Me)

    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)

        ' This runs before the base call raises FormClosing, so it happens even if a handler then
        ' cancels the close.
        ControlExtensions.WriteSettings(Me)

        MyBase.OnFormClosing(e)

    End Sub

End Class
