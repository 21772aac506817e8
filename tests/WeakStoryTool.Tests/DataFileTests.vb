Imports System.Windows.Forms
Imports WeakStoryTool

''' <summary>
''' The embedded data files read through the program's own readers.
''' </summary>
Public Class DataFileTests

    ''' <summary>
    ''' The Sms lookup reads SsByZip.bin when first shown, then finds a zip code typed without its
    ''' leading zero, reports one that is not in the file and disables OK for it.
    ''' </summary>
    <Fact>
    Public Sub SmsLookupFindsZipInFileAndReportsUnknownOne()
        Using f As New SmsLookupForm
            f.Show()
            Application.DoEvents()
            Dim zip As Control = f.Controls.Find("tbZipCode", True)(0)
            Dim result As Control = f.Controls.Find("tbResult", True)(0)

            zip.Text = "2134"
            f.ValidateChildren()
            Assert.Contains("Zip code found: 02134", result.Text)
            Assert.Contains("State: MA", result.Text)
            ' Site class D, Ss = 0.22 g: Fa = 1.6, Sms = 0.352.
            Assert.Contains("Sms = 0.352", result.Text)
            Assert.True(f.Controls.Find("OK_Button", True)(0).Enabled)

            zip.Text = "12345"
            f.ValidateChildren()
            Assert.Contains("Zip code not found: 12345", result.Text)
            Assert.False(f.Controls.Find("OK_Button", True)(0).Enabled)
        End Using
    End Sub

End Class
