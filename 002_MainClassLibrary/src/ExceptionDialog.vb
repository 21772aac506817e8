' Shows an exception in a modal dialog and returns the dialog's result as an AnswerOptionEnum. The
' shared Show overloads create a dialog, run the matching ShowDialog overload and dispose the form
' when it returns. Each ShowDialog fills the caption, message, exception and stack boxes through
' SetTexts before showing. The copy button puts those boxes on the clipboard and reports the
' outcome in a status label that a timer later hides.
Imports MainClassLibrary.ApplicationFramework

Public Class ExceptionDialog

#Region "Private Methods"

    Private Sub bCopyClip_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bCopyClip.Click

        Dim str As String

        ' The report mirrors the dialog's layout: a heading, the custom message, then each label
        ' followed by its box, with blank lines between sections.
        str = "Unexpected Error" & vbLf
        str += rtbMessage.Text & vbLf & vbLf
        str += lblExcection.Text & vbLf
        str += rtbException.Text & vbLf & vbLf
        str += lblStack.Text & vbLf
        str += rtbStack.Text & vbLf & vbLf

        ' Clipboard access can fail, for instance while another process holds the clipboard, so
        ' the failure is shown in the status label instead of escaping the click handler.
        Try
            My.Computer.Clipboard.SetText(str)
            lblStatus.Text = "Error information has been copied to the clipboard."
        Catch ex As Exception
            lblStatus.Text = "Could not send information to the clipboard."
        End Try

        lblStatus.Visible = True
        ' Label_Hide stops the timer on its first tick, so the label is hidden once per showing
        ' rather than on every interval.
        statusTimer.Start()

    End Sub

    Private Sub bOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bOK.Click

        ' Hiding a modal form ends ShowDialog with OK. The form is not disposed here; the Using
        ' block in Show disposes it.
        MyBase.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()

    End Sub

    Private Sub Label_Hide(sender As Object, e As EventArgs)

        statusTimer.Stop()
        lblStatus.Visible = False

    End Sub

#End Region

#Region " Private Members "

    Private doc As DocumentForm
    Private statusTimer As New Timer()

#End Region

#Region " Private Types "

    ' Delegate for cross thread call to ShowDialog.
    Private Delegate Function ShowHandler(owner As IWin32Window, ex As Exception, customMessage As String, caption As String) As AnswerOptionEnum

#End Region

#Region " Public Methods "

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        statusTimer.Interval = 8000
        ' The timer is created in code, so its tick handler and its disposal with the form are
        ' wired here.
        AddHandler statusTimer.Tick, AddressOf Label_Hide
        AddHandler Me.Disposed, Sub() statusTimer.Dispose()

    End Sub

    Public Shared Function Show(ex As Exception, Optional customMessage As String = "An unexpected error occurred.", Optional caption As String = "Unexpected Error") As AnswerOptionEnum

        Using ErrFrm As New ExceptionDialog()
            Return ErrFrm.ShowDialog(ex, customMessage, caption)
        End Using

    End Function

    Public Shared Function Show(owner As IWin32Window, ex As Exception, Optional customMessage As String = "An unexpected error occurred.", Optional caption As String = "Unexpected Error") As AnswerOptionEnum

        Using ErrFrm As New ExceptionDialog()
            Return ErrFrm.ShowDialog(owner, ex, customMessage, caption)
        End Using

    End Function

    Public Overloads Function ShowDialog(owner As IWin32Window, ex As Exception, Optional customMessage As String = "An unexpected error occurred.", Optional caption As String = "Unexpected Error") As AnswerOptionEnum

        SetTexts(ex, customMessage, caption)
        ' The DialogResult is converted to AnswerOptionEnum by its numeric value; closing the
        ' window by other means gives Cancel.
        Return CType(MyBase.ShowDialog(owner), AnswerOptionEnum)

    End Function

    Public Overloads Function ShowDialog(ex As Exception, Optional customMessage As String = "An unexpected error occurred.", Optional caption As String = "Unexpected Error") As AnswerOptionEnum

        SetTexts(ex, customMessage, caption)
        Return CType(MyBase.ShowDialog(), AnswerOptionEnum)

    End Function

    Private Sub SetTexts(ex As Exception, customMessage As String, caption As String)

        Me.Text = caption

        rtbMessage.Text = customMessage

        ' ex must not be Nothing, or reading InnerException throws. Only one level of inner
        ' exception is shown.
        If ex.InnerException Is Nothing Then

            rtbException.Text = "Exception type = " & ex.[GetType]().ToString() & ControlChars.Lf
            rtbException.Text += ex.Message
            rtbStack.Text = ex.StackTrace

        Else

            rtbException.Text = "Main exception" & ControlChars.Lf
            rtbException.Text += "Exception type = " & ex.[GetType]().ToString() & ControlChars.Lf
            rtbException.Text += ex.Message & ControlChars.Lf & ControlChars.Lf
            rtbException.Text += "Inner exception" & ControlChars.Lf
            rtbException.Text += "Exception type = " & ex.InnerException.[GetType]().ToString() & ControlChars.Lf
            rtbException.Text += ex.InnerException.Message & ControlChars.Lf & ControlChars.Lf

            ' Stack traces use the same main-then-inner order as the exception text.
            rtbStack.Text = "Main exception" & ControlChars.Lf & ex.StackTrace & ControlChars.Lf
            rtbStack.Text += "Inner exception" & ControlChars.Lf & ex.InnerException.StackTrace

        End If

    End Sub

#End Region

End Class
