' Edits an assembly spec: a "+"-separated list of sheathing layer names, each optionally prefixed
' by a count in parentheses. Callers open it through the ShowDialog overload, which supplies the
' project whose layers fill the list and which validation reads. Adding a layer starts the spec,
' merges its quantity into an existing entry for that name, or appends a new entry. Every text
' change re-validates and colours the status label.
Imports MainClassLibrary

Public Class EditAssemblySpecDialog
    Private lProject As DocumentForm

    Private lReturnString As String
    Public ReadOnly Property ReturnString As String
        Get
            Return lReturnString
        End Get
    End Property

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        lReturnString = tbAssemblySpec.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        ' ReturnString is also set on Cancel, so callers must check the returned DialogResult
        ' before using it.
        lReturnString = tbAssemblySpec.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Public Overloads Function ShowDialog(owner As System.Windows.Forms.IWin32Window, specString As String, proj As DocumentForm) As System.Windows.Forms.DialogResult
        lProject = proj
        ' lProject is assigned before the text is set, because setting the text raises
        ' TextChanged, and validation reads the project.
        lbSheathingLayers.DataSource = proj.SheathingLayers

        tbAssemblySpec.Text = specString

        Return MyBase.ShowDialog(owner)
    End Function

    Private Sub bAdd_Click(sender As Object, e As EventArgs) Handles bAdd.Click
        Dim layer As SheathingLayer = lbSheathingLayers.SelectedItem
        If layer Is Nothing Then Exit Sub

        If tbAssemblySpec.Text = "" Then
            ' A quantity of 1 writes the bare name with no "(n)" prefix.
            If tbQuanity.Number = 1 Then
                tbAssemblySpec.Text = layer.Name
            Else
                tbAssemblySpec.Text = "(" & Convert.ToInt16(tbQuanity.Number).ToString & ")" & layer.Name
            End If
        Else
            Dim currentText As String = tbAssemblySpec.Text
            ' Matches the name only as a whole entry, bounded by the start or "+" and by "+" or
            ' the end, with optional whitespace, and captures any "(qty)" prefix. For example,
            ' adding 3 of Gyp to "Ply+(2)Gyp" gives "Ply+(5)Gyp".
            Dim nameRegex As String = "(?<=(^|\+)\s*)(\((?<qty>[^()]*)\))?" & System.Text.RegularExpressions.Regex.Escape(layer.Name) & "(?=\s*(\+|$))"
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(currentText, nameRegex)
            If m.Success Then 'do checks to quantities
                If m.Groups("qty").Success Then 'has does it have a number
                    Dim r As String = m.Result("${qty}")
                    Dim rI As Integer
                    Try
                        ' A non-integer count is shown in a message box, and the spec is left
                        ' unchanged.
                        rI = Integer.Parse(r)
                    Catch ex As Exception
                        MsgBox(r)
                        Exit Sub
                    End Try
                    currentText = currentText.Remove(m.Index, m.Length).Insert(m.Index, "(" & (rI + tbQuanity.Number).ToString & ")" & layer.Name)
                Else
                    ' An unprefixed entry counts as 1, so adding 2 turns "Name" into "(3)Name".
                    currentText = currentText.Remove(m.Index, m.Length).Insert(m.Index, "(" & (1 + tbQuanity.Number).ToString & ")" & layer.Name)  'must double at [1+] to [2+] 
                End If
                tbAssemblySpec.Text = currentText
            Else 'append
                If tbQuanity.Number = 1 Then
                    tbAssemblySpec.Text &= "+" & layer.Name
                Else
                    tbAssemblySpec.Text = tbAssemblySpec.Text & "+(" & Convert.ToInt16(tbQuanity.Number).ToString & ")" & layer.Name
                End If
            End If
        End If
    End Sub

    Private Sub tbAssemblySpec_TextChanged(sender As Object, e As EventArgs) Handles tbAssemblySpec.TextChanged
        If SheathingAssembly.CheckIfAssemblySpecValid(tbAssemblySpec.Text, lProject, lblStatus.Text) Then
            lblStatus.ForeColor = System.Drawing.Color.Gray
        Else
            lblStatus.ForeColor = System.Drawing.Color.Red
        End If
    End Sub

    Private Sub lbSheathingLayers_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lbSheathingLayers.MouseDoubleClick
        ' A double-click adds the selected layer exactly as the Add button does.
        bAdd_Click(bAdd, New EventArgs)
    End Sub

End Class
