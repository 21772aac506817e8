Public Class TextEnumeratorDialog
    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        ' The OK button was pressed -- set our result
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        ' Close (hide) the form
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        ' The cancel button was pressed -- set our result
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

        ' Close (hide) the form
        Me.Close()
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Attached after InitializeComponent so the control exists; OK starts disabled and only
        ' this handler enables it.
        AddHandler TextEnumeratorControl1.HasValidInputsChanged, AddressOf TextEnumeratorControl1_HasValidInputsChanged
        ' Runs after the handler is attached, so restored inputs can enable OK.
        Me.ReadSettings
    End Sub

    Protected Overrides Sub OnFormClosing(e As System.Windows.Forms.FormClosingEventArgs)
        ' Saves on every close, Cancel included, even if a FormClosing handler then cancels it.
        Me.WriteSettings
        MyBase.OnFormClosing(e)
    End Sub
    
    Private Sub TextEnumeratorControl1_HasValidInputsChanged(ByVal sender As Object, ByVal e As EventArgs)
        OK_Button.Enabled = TextEnumeratorControl1.HasValidInputs
    End Sub
End Class
