' A dialog that loads delimited text, either from a file read with a chosen encoding or from a
' string passed by the caller, and shows it one line per item in lbText so the user can clean it
' before importing. ShowDialog reads the saved settings, sets isLoaded, and loads the file through
' ResetFileText. ResetFileText fills rawText, and ResetLines splits it into the list. Each editing
' button rewrites list items in place, either from the selected line (or the first) to the end or
' only on the selected lines, depending on rbEndOfFile. OK joins the chosen lines with LF, adds
' matching lines from any batch files, and exposes the result through TextToImport.
Imports System.ComponentModel
Imports System.Text
Imports System.Windows.Forms

Namespace MathExpressions
Public Class TableImportDataForm

    ''' <summary>
    ''' Maps one to one onto the System.Text.Encoding shared properties in GetEncoding; cobEncoding
    ''' shows these names.
    ''' </summary>
    Private Enum EncodingEnum
        [Default]
        [ASCII]
        [Unicode]
        [BigEndianUnicode]
        [UTF7]
        [UTF8]
        [UTF32]
    End Enum

    '   properties
    Private lHasText As Boolean
    ''' <summary>
    ''' Set by ResetLines to whether the list holds any line; it also drives whether bOK is enabled.
    ''' </summary>
    Public ReadOnly Property HasText As Boolean
        Get
            Return lHasText
        End Get
    End Property
    Private lTextToImport As String
    ''' <summary>
    ''' Cleared whenever the lines are reloaded and filled only by bOK_Click, so it is empty unless
    ''' the user confirmed.
    ''' </summary>
    Public ReadOnly Property TextToImport As String
        Get
            Return lTextToImport
        End Get
    End Property
    '   members
    Private isLoaded As Boolean
    ''' <summary>
    ''' Group 1 is a digit or dot before a lower-case e and group 3 is a sign or digit after it, so
    ''' only the e is swapped and the neighbours are kept.
    ''' </summary>
    Private Const scientificPtrn As String = "([0-9.])(e)([\+\-0-9])"
    ''' <summary>
    ''' Whole text of the current source before splitting; ResetLines rebuilds the list from it, so
    ''' Reset discards all edits.
    ''' </summary>
    Private rawText As String
    '   methods
    Private Sub bcFile_Validated(sender As Object, e As EventArgs) Handles bcFile.Validated
        ' Reloads the file whenever the path box is left, which re-infers the delimiter and resets
        ' the lines.
        Call ResetFileText()
    End Sub
    Private Sub bAutoFormatHdr_Click(sender As Object, e As EventArgs) Handles bAutoFormatHeader.Click
        '   TAGS: headers
        '   forces the first line down to legal C++ variable or JS property names
        If lbText.Items.Count = 0 Then Exit Sub
        Dim txt As String = CType(lbText.Items(0), String)
        ' Only the first character of the delimiter set is used to split and rejoin the header.
        Dim dLim As Char = Table.GetDelimeters(CType(cobDelimiter.SelectedEnumValue, Table.TableDataDelimiterEnum))(0)
        Dim hdrs() As String = txt.Split(dLim)
        txt = ""
        Dim n As Integer
        Dim i As Integer
        Dim naked As String = ""
        Dim newHead As String
        For Each newHead In hdrs
            ' For example "1st Value (m)" loses the space and brackets to become "1stValuem", then
            ' the digit loop below trims it to "stValuem".
            For n = 0 To illegalChars.Length - 1
                newHead = newHead.Replace(illegalChars(n), "")
            Next
            While newHead.Length > 0 AndAlso numberChars.Contains(newHead.Chars(0))
                newHead = newHead.Substring(1)
            End While
            ' i counts columns from 1, so an empty third header becomes "Hdr3".
            i += 1
            If newHead = naked Then newHead = "Hdr" & i.ToString
            txt &= newHead & dLim
        Next
        ' The trailing delimiter added by the loop is trimmed off before the header line is
        ' stored.
        lbText.Items(0) = txt.TrimEnd(dLim)
    End Sub
    Private Sub bAutoFormatSelected_Click(sender As Object, e As EventArgs) Handles bAutoFormatSelected.Click
        If rbEndOfFile.Checked Then
            Dim n As Integer
            ' With no selection the range starts at the first line.
            If lbText.SelectedIndex = -1 Then n = 0 Else n = lbText.SelectedIndex
            Do While n < lbText.Items.Count
                lbText.Items(n) = GetFormattedRow(CType(lbText.Items(n), String))
                n += 1
            Loop
        Else
            For Each n As Integer In lbText.SelectedIndices
                lbText.Items(n) = GetFormattedRow(CType(lbText.Items(n), String))
            Next
        End If
        ' Items assigned by index are not redrawn, so the list is rebuilt to show the new text.
        Call RefreshListBox()
    End Sub
    Private Sub bFindReplace_Click(sender As Object, e As EventArgs) Handles bFindReplace.Click
        If lbText.Items.Count = 0 Then Exit Sub
        Dim errs As Boolean
        Dim n As Integer
        Using frd As New FindReplaceDialog
            ' The dialog previews its pattern on the selected line, or on the first line if none
            ' is selected.
            If lbText.SelectedIndex = -1 Then n = 0 Else n = lbText.SelectedIndex
            With frd.FindReplaceControl
                .SampleText = CType(lbText.Items(n), String)
            End With
            If frd.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                Dim txt As String = ""
                Dim newTxt As String = ""
                Dim errMsg As String = ""
                If rbEndOfFile.Checked Then
                    Do While n < lbText.Items.Count
                        ' Replace returns False when it fails and then leaves a message in newTxt;
                        ' the line is kept unchanged and the messages are gathered and shown
                        ' together after the loop.
                        If frd.FindReplaceControl.Replace(CStr(lbText.Items(n)), txt, newTxt) Then
                            lbText.Items(n) = txt
                        Else
                            errMsg &= newTxt & ControlChars.Lf
                            errs = True
                        End If
                        n += 1
                    Loop
                Else
                    For Each n In lbText.SelectedIndices
                        If frd.FindReplaceControl.Replace(CStr(lbText.Items(n)), txt, newTxt) Then
                            lbText.Items(n) = txt
                        Else
                            errMsg &= newTxt & ControlChars.Lf
                            errs = True
                        End If
                    Next
                End If
                If errs Then LogForm.ShowDialog(Me, "Errors occured", errMsg, MessageBoxIcon.Exclamation)
            End If
        End Using
        Call RefreshListBox()
    End Sub
    Private Sub bRemoveBlankCols_Click(sender As Object, e As EventArgs) Handles bRemoveBlankCols.Click
        '   TAGS: blank, column, line
        '   removes extraneous blank addresses between delimeters in a line
        Dim dLim As Char = Table.GetDelimeters(CType(cobDelimiter.SelectedEnumValue, Table.TableDataDelimiterEnum))(0)
        ' A run of empty fields shows up as two delimiters in a row.
        Dim ptrn As String = dLim & dLim
        Dim n As Integer
        Dim txt As String
        If rbEndOfFile.Checked Then
            If lbText.SelectedIndex = -1 Then n = 0 Else n = lbText.SelectedIndex
            Do While n < lbText.Items.Count
                txt = CStr(lbText.Items(n))
                ' One Replace pass only halves a run, so "a,,,b" becomes "a,,b" and then "a,b";
                ' the loop repeats until no pair is left.
                While txt.Contains(ptrn)
                    txt = txt.Replace(ptrn, dLim)
                End While
                lbText.Items(n) = txt
                n += 1
            Loop
        Else
            For Each n In lbText.SelectedIndices
                txt = CStr(lbText.Items(n))
                While txt.Contains(ptrn)
                    txt = txt.Replace(ptrn, dLim)
                End While
                lbText.Items(n) = txt
            Next
        End If
    End Sub
    Private Sub bRemoveBlankRows_Click(sender As Object, e As EventArgs) Handles bRemoveBlankRows.Click
        '   TAGS: blank, line, row
        '   removes blank rows
        Dim dLim As Char = Table.GetDelimeters(CType(cobDelimiter.SelectedEnumValue, Table.TableDataDelimiterEnum))(0)
        Dim n As Integer
        ' Only the indices are collected during the scan, so removing items does not shift the
        ' lines still being checked.
        Dim removeLn As New List(Of Integer)(0)
        If rbEndOfFile.Checked Then
            If lbText.SelectedIndex = -1 Then n = 0 Else n = lbText.SelectedIndex
            Do While n < lbText.Items.Count
                If IsBlankLine(CStr(lbText.Items(n)), dLim) Then
                    removeLn.Add(n, False)
                End If
                Dim txt As String = CStr(lbText.Items(n))
                lbText.Items(n) = txt
                n += 1
            Loop
        Else
            For Each n In lbText.SelectedIndices
                If IsBlankLine(CStr(lbText.Items(n)), dLim) Then
                    removeLn.Add(n, False)
                End If
            Next
        End If
        ' Sorted ascending, each earlier removal moves later items down by one, so m is
        ' subtracted: indices 2 and 5 remove item 2 and then item 4.
        removeLn.Sort()
        Dim m As Integer
        For m = 0 To removeLn.Count - 1
            n = removeLn(m) - m
            lbText.Items.RemoveAt(n)
        Next
    End Sub
    Private Sub bReset_Click(sender As Object, e As EventArgs) Handles bReset.Click
        ResetLines()
    End Sub
    Private Sub bOK_Click(sender As Object, e As EventArgs) Handles bOK.Click
        Dim n As Integer
        ' The capacity is only a size estimate of about 100 characters per line.
        Dim txt As New StringBuilder(lbText.Items.Count * 100)
        ' Lines are joined with a single LF between them, with no leading or trailing separator.
        Dim starting As Boolean = True
        If rbEndOfFile.Checked Then
            If lbText.SelectedIndex = -1 Then n = 0 Else n = lbText.SelectedIndex
            Do While n < lbText.Items.Count
                If starting Then
                    txt.Append(lbText.Items(n))
                    starting = False
                Else
                    txt.Append(vbLf + lbText.Items(n))
                End If
                n += 1
            Loop
        Else
            ' In selected-lines mode an empty selection aborts, and the dialog stays open.
            If lbText.SelectedIndex = -1 Then
                MessageBox.Show(Me, "No lines are selected to import", _
                                "No Lines Selected", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            For Each n In lbText.SelectedIndices
                If starting Then
                    txt.Append(lbText.Items(n))
                    starting = False
                Else
                    txt.Append(vbLf + lbText.Items(n))
                End If
            Next
        End If
        '   if batch processing was selected
        '   then, for each filename in list, open, read text, and append to text
        If lbBatch.Items.Count > 0 Then
            Dim fp As String
            ' Each batch file is read with the current encoding, split the same way as ResetLines
            ' does, and then the lines at the same indices as the chosen list lines are taken from
            ' it.
            For Each fp In lbBatch.Items
                If IO.File.Exists(fp) Then
                    Dim r As New IO1.Rdr(fp, Me.GetEncoding(CType(cobEncoding.SelectedEnumValue, EncodingEnum)))
                    Dim fileTxt As String = r.ReadToEnd
                    r.Close()
                    Dim fileLines() As String = fileTxt.Trim(ControlChars.CrLf.ToCharArray).Split(ControlChars.Lf)
                    For n = 0 To fileLines.Length - 1
                        fileLines(n) = fileLines(n).Trim(ControlChars.CrLf.ToCharArray)
                    Next
                    If rbEndOfFile.Checked Then
                        If lbText.SelectedIndex = -1 Then n = 0 Else n = lbText.SelectedIndex
                        Do While n < lbText.Items.Count
                            ' A batch file shorter than the chosen range moves on to the next file
                            ' at the first index it lacks.
                            If n >= fileLines.Length Then Continue For
                            txt.Append(ControlChars.Lf & fileLines(n))
                            n += 1
                        Loop
                    Else
                        For Each n In lbText.SelectedIndices
                            If n >= fileLines.Length Then Exit For
                            txt.Append(ControlChars.Lf & fileLines(n))
                        Next
                    End If
                End If
            Next
        End If
        lTextToImport = txt.ToString
        ' Setting DialogResult before Close lets the caller of ShowDialog tell import from cancel.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Call Me.Close()
    End Sub
    Private Sub bOpenBatch_Click(sender As Object, e As EventArgs) Handles bOpenBatch.Click
        Using ofd As New OpenFileDialog
            With ofd
                ' Starts the file picker at the current single-file path.
                .FileName = bcFile.SelectedPath
                .Multiselect = True
                .Title = "Select files to batch process:"
                If .ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                    Dim fnm As String
                    For Each fnm In .FileNames
                        lbBatch.Items.Add(fnm)
                    Next
                    ' Reloads the main file so the list is back in its untouched state after the
                    ' batch list changes.
                    Call ResetFileText()
                End If
            End With
        End Using
    End Sub
    Private Sub bCancel_Click(sender As Object, e As EventArgs) Handles bCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Call Me.Close()
    End Sub
    Private Sub chkbFirstRowIsHeader_CheckedChanged(sender As Object, e As EventArgs) Handles chkbFirstRowIsHeader.CheckedChanged
        ' The header button only works while the first row is marked as a header.
        bAutoFormatHeader.Enabled = chkbFirstRowIsHeader.Checked
    End Sub
    Private Sub cobEncoding_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cobEncoding.SelectionChangeCommitted
        ' The same bytes can decode to different text, so the file is read again.
        Call ResetFileText()
    End Sub
    Private Function GetEncoding(ce As EncodingEnum) As System.Text.Encoding
        Select Case ce
            Case EncodingEnum.Default
                Return System.Text.Encoding.Default
            Case EncodingEnum.ASCII
                Return System.Text.Encoding.ASCII
            Case EncodingEnum.BigEndianUnicode
                Return System.Text.Encoding.BigEndianUnicode
            Case EncodingEnum.Unicode
                Return System.Text.Encoding.Unicode
            Case EncodingEnum.UTF32
                Return System.Text.Encoding.UTF32
            Case EncodingEnum.UTF7
                Return System.Text.Encoding.UTF7
            Case EncodingEnum.UTF8
                Return System.Text.Encoding.UTF8
        End Select
        ' Reached only if the value matches no case; falls back to the system default.
        Return System.Text.Encoding.Default
    End Function
    Private Function GetFormattedRow(ByVal rowLine As String) As String
        '   TAGS: e-notation, e, lexical format
        '   converts scientific E values to R values
        '       1e+06 -> 1E6
        '       1e-06 -> 1E-6
        '       1e6 -> 1E6
        '   converts ANY parentheses into a square brackets
        If rowLine.Contains("e") Then
            ' Like "#" matches one digit, so the regex runs only when some digit, e and digit or
            ' sign sequence exists, and otherwise the row skips straight to the bracket step.
            If Not (rowLine Like "*#e#*" OrElse rowLine Like "*#e+#*") AndAlso Not rowLine Like "*#e-#*" Then GoTo nextCheck
            Dim scient As New System.Text.RegularExpressions.Regex(scientificPtrn)
            ' For example "3.1e-04" becomes "3.1E-04", and the sign and digits stay as they are.
            rowLine = scient.Replace(rowLine, "$1E$3")
        End If
nextCheck:
        ' Every round and curly bracket becomes a square bracket, not only those inside numbers.
        rowLine = rowLine.Replace("(", "[").Replace(")", "]")
        rowLine = rowLine.Replace("{", "[").Replace("}", "]")
        Return rowLine
    End Function
    Private Sub InferDelim()
        If rawText = "" Then Exit Sub
        '   TAGS: delimiter
        '   tests import text to see if selected delimiter actually exists in text
        '   if NOT, selects the first delimiter found in text
        '   if NO delimiters found, delimiter remains as selected
        Dim dLim As Char = Table.GetDelimeter(CType(cobDelimiter.SelectedEnumValue, Table.TableDataDelimiterEnum))
        ' Members are tried in the order the enum declares them, and the first delimiter that
        ' appears in the text is selected.
        If Not rawText.Contains(dLim) Then
            Dim delVal As Table.TableDataDelimiterEnum
            For Each ievEnum As Integer In System.Enum.GetValues(GetType(Table.TableDataDelimiterEnum))
                delVal = CType(ievEnum, Table.TableDataDelimiterEnum)
                dLim = Table.GetDelimeter(delVal)
                If rawText.Contains(dLim) Then
                    cobDelimiter.SelectedEnumValue = CType(delVal, Table.TableDataDelimiterEnum)
                    Exit Sub
                End If
            Next
        End If
    End Sub
    Private Shared Function IsBlankLine(ByVal txt As String, ByVal dLim As Char) As Boolean
        ' Spaces and line-break characters are removed first, so a line counts as blank when only
        ' delimiters, spaces, CR or LF are left.
        txt = txt.Replace(" ", "").Replace(ControlChars.CrLf, "") _
            .Replace(ControlChars.Lf, "").Replace(ControlChars.Cr, "") _
            .Replace(ControlChars.CrLf, "")
        If txt = "" Then Return True
        txt = txt.Replace(dLim, "")
        If txt = "" Then Return True
        Return txt = ""
    End Function
    Private Sub lbBatch_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles lbBatch.KeyDown
        If e.KeyCode = Keys.Delete AndAlso lbBatch.SelectedItems.Count > 0 Then
            ' Selected items are copied first, because removing from Items while walking
            ' SelectedItems would change that collection mid-loop.
            Dim items(lbBatch.SelectedItems.Count - 1) As Object
            lbBatch.SelectedItems.CopyTo(items, 0)
            Dim lbbi As Object
            For Each lbbi In items
                lbBatch.Items.Remove(lbbi)
            Next
        End If
    End Sub
    Private Sub lbText_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbText.SelectedIndexChanged
        ' Picking more than one line switches the operations to selected-lines mode.
        If lbText.SelectedIndices.Count > 1 Then rbSelectedLines.Checked = True
    End Sub
    Public Sub New()
        InitializeComponent()
        ' Fills both combos from their enums and sets Tab and Default as the starting values until
        ' ReadSettings runs in ShowDialog.
        Call cobDelimiter.SetUINames(GetType(Table.TableDataDelimiterEnum))
        cobDelimiter.SelectedEnumValue = Table.TableDataDelimiterEnum.Tab
        Call cobEncoding.SetUINames(GetType(EncodingEnum))
        cobEncoding.SelectedEnumValue = EncodingEnum.Default
    End Sub
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Stores the delimiter and encoding choices for the next time ReadSettings runs.
        Call Me.WriteSettings(cobDelimiter, cobEncoding)
        MyBase.OnFormClosing(e)
    End Sub
    Private Sub RefreshListBox()
        '   TAGS: display
        '   each time listbox items are changed by direct access,
        '   they listbox does not refresh itself
        '   it must be manually refreshed
        Dim itms(lbText.Items.Count - 1) As Object
        ' Copies, clears and re-adds the items, which forces the list box to redraw text that was
        ' assigned by index.
        lbText.Items.CopyTo(itms, 0)
        lbText.Items.Clear()
        lbText.Items.AddRange(itms)
    End Sub
    Private Sub ResetFileText()
        ' Events raised while the form is built or settings are read do nothing until ShowDialog
        ' sets isLoaded.
        If Not isLoaded Then Exit Sub
        ' OK stays disabled while loading and is re-enabled only if ResetLines produced lines.
        bOK.Enabled = False
        If IO.File.Exists(bcFile.SelectedPath) Then
            Dim r As New IO1.Rdr(bcFile.SelectedPath, GetEncoding(CType(cobEncoding.SelectedEnumValue, EncodingEnum)))
            rawText = r.ReadToEnd
            r.Close()
            InferDelim()
        Else
            ' A missing path empties the source, so ResetLines leaves the list empty.
            rawText = ""
        End If
        Call ResetLines()
        bOK.Enabled = lHasText
    End Sub
    Private Sub ResetLines()
        '   sets the lines to the file text ruled by the current settings
        lTextToImport = ""
        lbText.ClearSelected()
        lbText.Items.Clear()
        lHasText = False
        If rawText = "" Then Exit Sub
        InferDelim()
        ' Trims CR and LF from both ends so no empty first or last line appears, then splits on LF
        ' and trims each line, so CRLF and LF files give the same lines.
        Dim lns() As String = rawText.Trim(ControlChars.CrLf.ToCharArray).Split(ControlChars.Lf)
        Dim txt As String
        For Each txt In lns
            lbText.Items.Add(txt.Trim(ControlChars.CrLf.ToCharArray))
        Next
        lHasText = (lbText.Items.Count > 0)
        bOK.Enabled = lHasText
    End Sub
    Overloads Function ShowDialog(owner As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult
        ' Settings are read before isLoaded is set, so changing the combos does not trigger a
        ' reload.
        Call Me.ReadSettings()
        isLoaded = True
        ' Calls the handler directly to load the remembered file once before the form is shown.
        Call bcFile_Validated(Nothing, Nothing)
        Return MyBase.ShowDialog(owner)
    End Function
    Overloads Function ShowDialog(owner As System.Windows.Forms.IWin32Window, textIn As String) As System.Windows.Forms.DialogResult
        '   Use this overload to display the form using the text specified
        If textIn = "" Then Throw New ArgumentNullException
        Call Me.ReadSettings()
        ' The text comes from the caller, so the file, encoding and batch controls are disabled.
        bcFile.Enabled = False
        cobEncoding.Enabled = False : lblEncoding.Enabled = False
        lbBatch.Enabled = False : lblBatch.Enabled = False
        bOpenBatch.Enabled = False
        lbText.ClearSelected()
        lbText.Items.Clear()
        lHasText = False
        ' rawText holds the caller's string, so Reset restores it just as it would a file.
        rawText = textIn
        Call ResetLines()
        bOK.Enabled = lHasText
        isLoaded = True
        Return MyBase.ShowDialog(owner)
    End Function
    '   members const
    Const illegalChars As String = ". ()[]{}/*-+\=,"
    Const numberChars As String = "0123456789"

End Class
End Namespace
