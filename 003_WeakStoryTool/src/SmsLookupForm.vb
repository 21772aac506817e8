' Dialog that looks up a ground-motion value Ss by five-digit zip code, scales it by a site factor
' Fa taken from the chosen site class, and exposes the product through ReturnSms. On the first
' show it fills the site-class combo box and loads an embedded binary table into two dictionaries
' keyed by the zero-padded zip code. Until that load finishes, isLoaded keeps validation and
' UpdateResults idle. Committing a combo choice or a validated zip entry reruns UpdateResults,
' which writes the report, posts a status message and enables OK only for a valid result.
' WriteSsFile builds that binary table from a text listing and dumps it back to text.
Imports System.IO
Imports MainClassLibrary

Public Class SmsLookupForm


    Private isLoaded As Boolean
    ''' <summary>
    ''' Holds the last Sms from a valid lookup. An invalid lookup leaves the previous value in
    ''' place, so read it only after OK, which is disabled while the result is invalid.
    ''' </summary>
    Private lReturnSms As Single
    ''' <summary>
    ''' Both dictionaries share the same keys: five-character zip strings padded with leading zeros,
    ''' so 501 is stored as "00501".
    ''' </summary>
    Private SsDict As New Dictionary(Of String, Single)
    Private stateDict As New Dictionary(Of String, String)

    ''' <summary>
    ''' Declaration order matters, because GetValues and GetNames fill the combo box in this order;
    ''' class D is selected by default.
    ''' </summary>
    Friend Enum SiteClassEnum
        A
        B
        C
        D
        E
        F
    End Enum

    ReadOnly Property ReturnSms() As Single
        Get
            Return lReturnSms
        End Get
    End Property


    'Events
    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        DialogResult = System.Windows.Forms.DialogResult.OK
        ' Hide rather than Close keeps the form and its loaded tables alive, so the caller can
        ' read ReturnSms and show the form again without rereading the file.
        Me.Hide()
    End Sub
    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Hide()
    End Sub

    Private Sub cobSiteClass_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cobSiteClass.SelectionChangeCommitted
        Call UpdateResults()
    End Sub


    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        ' The tables are loaded on the first show only; later shows of the hidden form reuse them.
        If Not isLoaded Then
            'Set combobox values
            cobSiteClass.SetUINames(System.Enum.GetValues(GetType(SiteClassEnum)), System.Enum.GetNames(GetType(SiteClassEnum)))
            cobSiteClass.SelectedEnumValue = SiteClassEnum.D
            Call ReadSsFile()
            isLoaded = True
        End If
        MyBase.OnShown(e)
    End Sub

    ''' <summary>
    ''' Each record is 10 bytes: an Int32 zip, two one-byte chars for the state and a Single Ss,
    ''' matching what WriteSsFile writes. Dictionary.Add throws if a zip appears twice in the
    ''' resource.
    ''' </summary>
    Private Sub ReadSsFile()
        Dim input As Stream = IO1.GetEmbeddedResource("SsByZip.bin")
        Dim reader As New BinaryReader(input)
        Dim ssCode As String
        Dim state As String
        Dim Ss As Single

        ' Progress is measured in bytes, as the stream position against its length.
        StatusStrip1.StartProgress("Reading data file of Ss values...", reader.BaseStream.Length, "", Nothing)
        While reader.BaseStream.Position < reader.BaseStream.Length
            ssCode = reader.ReadInt32.ToString.PadLeft(5, "0")
            state = reader.ReadChars(2)
            Ss = reader.ReadSingle()
            SsDict.Add(ssCode, Ss)
            stateDict.Add(ssCode, state)
            StatusStrip1.SetProgress(reader.BaseStream.Position)
        End While
        reader.Close()
        StatusStrip1.EndProgress()
    End Sub

    Private Sub tbZipCode_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbZipCode.Validated
        Call UpdateResults()
    End Sub
    ''' <summary>
    ''' Accepts up to five characters that parse as a positive integer, such as "1234", which
    ''' UpdateResults pads to "01234". Blanks, longer text, zero, negatives and non-numbers cancel
    ''' with a message.
    ''' </summary>
    Private Sub tbZipCode_Validating(ByVal sender As Object, ByVal e As MainClassLibrary.ValidatingEventArgs) Handles tbZipCode.Validating
        If Not isLoaded Then
            Exit Sub
        End If

        Select Case tbZipCode.Text
            Case ""
                e.Cancel = True
                e.Message = "Blank not allowed."
                Exit Sub
            Case Else
                If tbZipCode.Text.Length > 5 Then
                    e.Cancel = True
                    e.Message = "Five-digit zip code expected."
                    Exit Sub
                End If

                Dim i As Integer
                If Integer.TryParse(tbZipCode.Text, i) Then
                    'validate positive number
                    If i <= 0 Then
                        e.Cancel = True
                        e.Message = "Five-digit zip code expected."
                        Exit Sub
                    Else
                        Exit Sub
                    End If
                Else
                    e.Cancel = True
                    e.Message = "Five-digit zip code expected."
                    Exit Sub
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Builds the text report from the current zip and site class. Any failure jumps to
    ''' UpdateDisplay with lValid False, so OK is disabled and lReturnSms is left untouched.
    ''' </summary>
    Private Sub UpdateResults()
        If Not isLoaded Then
            Exit Sub
        End If

        Dim lValid As Boolean = True
        Dim NewSms As Single
        Dim siteCl As SiteClassEnum
        Dim zipCode As String
        Dim ss As Single
        Dim FaReturn As Single
        Dim FaVals As Double()
        ' Ss breakpoints, paired index by index with the seven-entry FaVals row of the chosen
        ' class. The final 100.0 keeps an Ss above 1.25 between two breakpoints, and those two
        ' factors are equal in every row.
        Dim FaValues As Double() = {0.0, 0.25, 0.5, 0.75, 1.0, 1.25, 100.0}
        Dim Message As String

        zipCode = tbZipCode.Text.PadLeft(5, "0")
        Message = ""
        If SsDict.ContainsKey(zipCode) Then
            ss = SsDict(zipCode)
            Message &= "Zip code found: " & zipCode & vbLf
            Message &= "State: " & stateDict(zipCode) & vbLf
            Message &= "Ss: " & ss.ToString("0.000") & "g" & vbLf
        Else
            lValid = False
            Message &= "Zip code not found: " & zipCode
            GoTo UpdateDisplay
        End If


        siteCl = cobSiteClass.SelectedEnumValue
        Select Case siteCl
            Case SiteClassEnum.A
                FaVals = { _
                    0.8, _
                    0.8, _
                    0.8, _
                    0.8, _
                    0.8, _
                    0.8, _
                    0.8 _
                    }
            Case SiteClassEnum.B
                FaVals = { _
                    1.0, _
                    1.0, _
                    1.0, _
                    1.0, _
                    1.0, _
                    1.0, _
                    1.0 _
                    }
            Case SiteClassEnum.C
                FaVals = { _
                    1.2, _
                    1.2, _
                    1.2, _
                    1.1, _
                    1.0, _
                    1.0, _
                    1.0 _
                    }
            Case SiteClassEnum.D
                FaVals = { _
                    1.6, _
                    1.6, _
                    1.4, _
                    1.2, _
                    1.1, _
                    1.0, _
                    1.0 _
                    }
            Case SiteClassEnum.E
                FaVals = { _
                    2.5, _
                    2.5, _
                    1.7, _
                    1.2, _
                    0.9, _
                    0.9, _
                    0.9 _
                    }
            ' Class F has no table row, so FaVals stays unset and the jump skips the
            ' interpolation.
            Case SiteClassEnum.F
                lValid = False
                Message &= "Site class F chosen, values for Fa and Fv must be calculated separately."
                GoTo UpdateDisplay
        End Select

        ' With linear interpolation, ss = 0.6 on class D lies between 0.5 (1.4) and 0.75 (1.2).
        ' That gives Fa = 1.4 - 0.4 * 0.2 = 1.32 and Sms = 1.32 * 0.6 = 0.792.
        FaReturn = Math1.Linterp(ss, FaValues, FaVals)
        Message &= "Site Class " & siteCl.ToString & " chosen; Fa =" & FaReturn.ToString("0.0") & vbLf
        NewSms = FaReturn * ss
        lReturnSms = NewSms
        Message &= vbLf
        Message &= "Sms = " & NewSms.ToString("0.000")

UpdateDisplay:
        If lValid Then
            StatusStrip1.PostMessage("Valid Sms value.", 8000, StatusMessageTypeEnum.Information)
        Else
            StatusStrip1.PostMessage("Invalid input.", 8000, StatusMessageTypeEnum.Error)
        End If
        tbResult.Text = Message
        OK_Button.Enabled = lValid
    End Sub

    ''' <summary>
    ''' Builds SsByZip.bin from a text listing. It skips eight header lines, then splits each row on
    ''' spaces and tabs. The zip comes from field 0, the state from the second and third characters
    ''' of field 1, and Ss from field 5 divided by 100.
    ''' </summary>
    Private Sub WriteSsFile()
        Dim file As New StreamReader("G:\Resources\01-General\Seismic Design\Seismic Design Values by ZIP Code\2003-ZipCode-MCEdata-SsS1.txt")
        Dim output As New BinaryWriter(New FileStream("C:\Documents and Settings\user1\Desktop\SsByZip.bin", FileMode.Create))
        For i = 1 To 8
            file.ReadLine()
        Next

        Dim code As Integer
        Dim state(1) As Char
        Dim values() As String
        Dim Ss As Single

        While Not file.EndOfStream
            values = file.ReadLine.Split((" " & vbTab).ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            code = Integer.Parse(values(0))
            state(0) = values(1)(1)
            state(1) = values(1)(2)
            Ss = Single.Parse(values(5)) / 100
            output.Write(code)
            output.Write(state)
            output.Write(Ss)
        End While
        file.Close()
        output.Close()

        ' Reads the new binary file back in the same 10-byte record order and writes a text
        ' listing, one record per line, with Ss in signed exponential form.
        Dim input As New BinaryReader(New FileStream("C:\Documents and Settings\user1\Desktop\SsByZip.bin", FileMode.Open))
        Dim output2 As New StreamWriter("C:\Documents and Settings\user1\Desktop\SsByZip.txt")
        Try
            While input.BaseStream.Position < input.BaseStream.Length

                output2.Write(input.ReadInt32.ToString.PadLeft(5, "0") & " ")
                output2.Write(input.ReadChars(2) & " ")
                output2.Write(input.ReadSingle.ToString("+0.000000e+00;-0.000000e+00"))
                output2.Write(vbLf)
            End While
        Catch ex As Exception
            MsgBox("Err")
        End Try

        output2.Close()
        input.Close()
    End Sub

End Class
