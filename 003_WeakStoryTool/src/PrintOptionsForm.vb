''' <summary>
''' Dialog that offers four report sections as flags in FlagsControl1 and closes with an OK or
''' Cancel result set from its two buttons.
''' </summary>
Public Class PrintOptionsForm
    Private Sub bOK_Click(sender As Object, e As EventArgs) Handles bOK.Click
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub bCancel_Click(sender As Object, e As EventArgs) Handles bCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub


    Public Sub New()

        InitializeComponent()

        'add flags to the flags control
        Dim flags() As Object = {DocumentForm.IncludeInReportEnum.WallLayout, DocumentForm.IncludeInReportEnum.WallTable, DocumentForm.IncludeInReportEnum.SheatingAssemblies, DocumentForm.IncludeInReportEnum.Summary}
        ' Each name labels the flag at the same index in flags, so both arrays must stay in the
        ' same order.
        Dim names() As String = {"Wall Layout", "Wall Table", "Assemblies", "Summary"}
        FlagsControl1.SetFlags(flags, names)

    End Sub
End Class
