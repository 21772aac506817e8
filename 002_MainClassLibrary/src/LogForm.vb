''' <summary>
''' A window that shows a read-only text (a log, a list or a message) beside an icon, opened through
''' the shared Show (modeless) or ShowDialog (modal). wordWrap False keeps long lines whole, with a
''' horizontal scroll bar.
''' </summary>
Public Class LogForm : Inherits Form

    ''' <summary>
    ''' The constructor is private, so a window is only built through the shared Show and ShowDialog
    ''' below.
    ''' </summary>
    Private Sub New(ByVal title As String, ByVal text As String, ByVal icon As MessageBoxIcon, ByVal wordWrap As Boolean)
        Dim tb As New TextBox, pb As New System.Windows.Forms.PictureBox, bOK As New System.Windows.Forms.Button
        Me.Text = title
        ClientSize = New Size(560, 380)
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        ShowInTaskbar = False
        pb.Image = GetIconImage(icon)
        pb.Dock = DockStyle.Left
        pb.Width = 48
        pb.SizeMode = PictureBoxSizeMode.CenterImage
        tb.Multiline = True
        tb.ReadOnly = True
        tb.WordWrap = wordWrap
        tb.ScrollBars = If(wordWrap, ScrollBars.Vertical, ScrollBars.Both)
        tb.Dock = DockStyle.Fill
        ' Line endings are made uniform: CRLF becomes LF, then every LF becomes CRLF, so
        ' "a\nb\r\nc" turns into "a\r\nb\r\nc" and bare LF text shows as separate lines.
        tb.Text = text.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        bOK.Text = "OK"
        bOK.Dock = DockStyle.Bottom
        ' Enter and Escape both click OK, which closes the window.
        AcceptButton = bOK
        CancelButton = bOK
        AddHandler bOK.Click, Sub() Close()
        ' The fill text box comes first in the collection, so it is docked last and takes what the
        ' icon strip and OK button leave.
        Controls.AddRange(New Control() {tb, pb, bOK})
    End Sub

    Private Shared Function GetIconImage(ByVal icon As MessageBoxIcon) As Image
        ' With no icon the picture is empty, but the 48-pixel strip still shows.
        If icon = MessageBoxIcon.None Then Return Nothing
        Return ImageInfo.GetSystemIcon(icon).ToBitmap
    End Function

    Public Shared Shadows Sub Show(ByVal owner As IWin32Window, ByVal title As String, ByVal text As String, ByVal icon As MessageBoxIcon,
                                   Optional ByVal wordWrap As Boolean = True)
        CType(New LogForm(title, text, icon, wordWrap), Form).Show(owner)
    End Sub

    Public Shared Shadows Sub ShowDialog(ByVal owner As IWin32Window, ByVal title As String, ByVal text As String, ByVal icon As MessageBoxIcon,
                                         Optional ByVal wordWrap As Boolean = True)
        ' Using disposes the form, because a form closed after ShowDialog is only hidden.
        Using frm As New LogForm(title, text, icon, wordWrap)
            CType(frm, Form).ShowDialog(owner)
        End Using
    End Sub

End Class
