Imports System.Windows.Forms

Public NotInheritable Class AboutForm
    Private Sub bClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bClose.Click
        Close()
    End Sub

    Private Sub bClose_VisibleChanged(sender As Object, e As EventArgs) Handles bClose.VisibleChanged
        ' Borderless form, so this height reaches the Close button, link and label rows (530 to 553
        ' at design size, scaled with the font); showing or hiding the button always brings them
        ' into view.
        Height = bClose.Bottom + 14
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Height = 520
        lblVersion.Text = ""
    End Sub
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' The application's main form must be a MainForm, or this cast throws.
        Dim mF As MainForm = CType(My.Application.ApplicationContext.MainForm, MainForm)
        Dim ver As String
        ' An empty ClickOnce version falls back to the product version.
        If mF.ApplicationClickOnceVersion = "" Then
            ver = "Version: " + mF.ApplicationProductVersion + vbLf
        Else
            ver = "ClickOnce version: " + mF.ApplicationClickOnceVersion + vbLf
        End If

        lblVersion.Text = ver

    End Sub

    Private Sub linkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Dim myProcess As New Process
        myProcess.StartInfo.FileName = "mailto:" & _
                                        Me.LinkLabel1.Text & _
                                        "?subject=" & "Weak Story Tool Bug Report" & _
                                        "&body=" & "Write about the bug here:"
        ' Any launch failure, such as no handler for mailto, is caught; the address goes to the
        ' clipboard so the user can still report.
        Try
            myProcess.Start()
        Catch
            Clipboard.SetText(Me.LinkLabel1.Text)
            Dim msg As String = "Sorry, your default email client could not be launched." & vbLf & _
                                "You must launch your email application manually." & vbLf & _
                                "The email address '" & Me.LinkLabel1.Text & _
                                "' has been placed on the clipboard."
            MessageBox.Show(Me, msg, "No default email client", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

    End Sub

End Class
