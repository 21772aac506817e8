' Re-runs one regex match whenever any of the three text boxes changes, showing the first match
' expanded through the replacement pattern, or a fixed message when nothing matches or the pattern
' throws.
Imports System.Text.RegularExpressions
Public Class RegExTester
    Private Sub DoTest()
        Try
            Dim m As Match = Regex.Match(tbInput.Text, tbPattern.Text)
            If m.Success Then
                ' Result replaces group references such as ${e} with what that match captured.
                tbResult.Text = m.Result(tbReplacementPattern.Text)
            Else
                tbResult.Text = "No Success"
            End If
        Catch ex As Exception
            tbResult.Text = "Error"
        End Try
    End Sub
    Private Sub tbInput_TextChanged(sender As Object, e As EventArgs) Handles tbInput.TextChanged
        DoTest()
    End Sub
    Private Sub tbPattern_TextChanged(sender As Object, e As EventArgs) Handles tbPattern.TextChanged
        DoTest()
    End Sub
    Private Sub tbReplacementPattern_TextChanged(sender As Object, e As EventArgs) Handles tbReplacementPattern.TextChanged
        DoTest()
    End Sub
    Private Sub bReset_Click(sender As Object, e As EventArgs) Handles bReset.Click
        ' Sample: on input m2 the leading class consumes m and group e captures 2, so the result
        ' box shows 2.
        tbPattern.Text = "[^\.0123456789]*(?<e>[\.0123456789]*)"
        tbInput.Text = "m2"
        tbReplacementPattern.Text = "${e}"
        DoTest()
    End Sub

End Class
