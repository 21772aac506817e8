Public Class ReleaseNotesForm
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Sets the file and window title for the requested item, then shows this form modeless.
    ''' </summary>
    Public Sub ShowReleaseNotes(ByVal owner As IWin32Window, item As ItemTypeEnum)
        Dim filename As String = ""

        Select Case item
            Case ItemTypeEnum.ReleaseNotes
                filename = "softwareproduct.txt"
                Me.Text = "Weak Story Tool - Release Notes"
            Case ItemTypeEnum.AppenixA
                filename = "FEMA-P807 AppA WST Guide.txt"
                Me.Text = "FEMA-P807 Appendix A Guide to the Weak Story Tool"
            Case ItemTypeEnum.FAQ
                filename = "FEMA-P807 WST FAQ.txt"
                Me.Text = "Weak Story Tool - FAQ"
        End Select

        ' Files are read from the Resources folder beside the executable, so each named file must
        ' ship there under exactly this name.
        Me.WebBrowser1.LoadFile(IO.Path.Combine(Application.StartupPath, "Resources", filename), RichTextBoxStreamType.PlainText)

        Me.Show(owner) 'use the current document as owner so that this dialog will appear on the same monitor
    End Sub


    Public Enum ItemTypeEnum
        ReleaseNotes
        FAQ
        AppenixA
    End Enum

End Class
