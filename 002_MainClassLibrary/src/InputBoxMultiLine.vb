Public Class InputBoxMultiline

    Public ReadOnly Property Response() As String
        Get
            Return tbResponse.Text
        End Get
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Passing Nothing leaves the Validating event without an added handler.
    ''' </summary>
    Public Overloads Function ShowDialog(ByVal owner As System.Windows.Forms.IWin32Window, ByVal promptText As String, _
                                         ByVal defaultResponse As String, ByVal captionText As String) As DialogResult
        Return ShowDialog(owner, promptText, defaultResponse, captionText, Nothing)
    End Function

    Public Overloads Function ShowDialog(ByVal owner As System.Windows.Forms.IWin32Window, ByVal promptText As String, _
                                         ByVal defaultResponse As String, ByVal captionText As String, ByVal validationCallback As System.ComponentModel.CancelEventHandler) As DialogResult

        lbPrompt.Text = promptText

        tbResponse.Text = defaultResponse
        ' The callback is added for this call only and removed when the dialog closes.
        ' Because AutoValidate is EnableAllowFocusChange, cancelling does not keep
        ' the focus in the box.
        If Not validationCallback Is Nothing Then AddHandler tbResponse.Validating, validationCallback
        tbResponse.CausesValidation = True

        Try
            Return MyBase.ShowDialog(owner)
        Finally
            If Not validationCallback Is Nothing Then RemoveHandler tbResponse.Validating, validationCallback
        End Try
    End Function

    Public Overloads Sub Show()
        Throw New NotSupportedException("Sub Show is not supported. Use ShowDialog instead.")
    End Sub

End Class
