' A user control that edits one live find/replace criteria object through check boxes and text
' boxes, previews its effect on sample text and keeps a history drop-down. Control changes pass
' through Misc_Changed into UpdateCriteria, which copies the control state into the shared
' criteria and refreshes the preview, and then FindReplaceCriteriaChanged is raised. SyncWith
' pushes criteria back into the controls while ignoreChange keeps the change handler quiet.
' ReadHistory and WriteHistory load and save the history list through a settings file.
Option Explicit On

Imports System.Text.RegularExpressions
Imports IO1

Public Class FindReplaceControl
#Region "Data"
    ''' <summary>
    ''' The single live criteria instance, handed out by the FindReplaceCriteria property and
    ''' changed in place, so holders of that reference see later edits.
    ''' </summary>
    Dim lFindReplaceCriteria As New FindReplaceCriteria
    ''' <summary>
    ''' True only inside SyncWith, so that setting the check boxes from code does not re-enter
    ''' Misc_Changed and raise the change event once per control.
    ''' </summary>
    Dim ignoreChange As Boolean
#End Region
#Region "Misc"
    ''' <summary>
    ''' The text boxes commit on Validated, when focus leaves them, not on each keystroke, so the
    ''' criteria and preview lag typing until then.
    ''' </summary>
    Private Sub Misc_Changed(sender As Object, e As EventArgs) Handles chkbMatchCase.CheckedChanged, chkbUseRegex.CheckedChanged, chkbWholeWord.CheckedChanged, tbFindWhat.Validated, tbReplaceWith.Validated
        If ignoreChange Then
            Return
        End If
        ' Escaping special characters only applies in regex mode, so the button follows the regex
        ' check box.
        bEscapeSpecialChars.Enabled = chkbUseRegex.Checked
        UpdateCriteria()
        RaiseEvent FindReplaceCriteriaChanged(Me, New EventArgs)
    End Sub
#End Region
#Region "Public properties"
    Public ReadOnly Property FindReplaceCriteria As FindReplaceCriteria
        Get
            Return lFindReplaceCriteria
        End Get
    End Property
    Public Property SampleText As String
        Get
            Return tbSample.Text
        End Get
        Set(v As String)
            tbSample.Text = v
        End Set
    End Property
#End Region
#Region "Public methods"
    ''' <summary>
    ''' Returns the success flag; on failure errorMsg holds the text that UpdateSample shows.
    ''' </summary>
    Public Function Replace(ByVal text As String, ByRef retText As String, ByRef errorMsg As String) As Boolean
        Return FindReplaceCriteria.Replace(text, MyClass.FindReplaceCriteria, retText, errorMsg)
    End Function

    Public Sub FocusFindWhat()
        tbFindWhat.Focus()
        UpdateSample()
    End Sub

    Public Sub AddCurrentToHistory()
        Dim Idx As Integer
        ' Idx only advances when nothing is removed, because RemoveAt shifts the next item into
        ' the same index. For example, with two equal entries at 1 and 2, both are removed while
        ' Idx stays 1.
        Do While Idx < cobHistory.Items.Count
            Dim c As FindReplaceCriteria = DirectCast(cobHistory.Items(Idx), FindReplaceCriteria)
            If c = lFindReplaceCriteria Then
                cobHistory.Items.RemoveAt(Idx)
            Else
                Idx += 1
            End If
        Loop
        ' A clone goes in so that later edits to the live criteria do not change the stored entry;
        ' index 0 keeps the newest first.
        cobHistory.Items.Insert(0, lFindReplaceCriteria.Clone)
        cobHistory.SelectedIndex = 0
    End Sub

    Public Sub SyncWith(ByVal c As FindReplaceCriteria)
        ignoreChange = True
        chkbMatchCase.Checked = c.MatchCase
        chkbUseRegex.Checked = c.UseRegex
        chkbWholeWord.Checked = c.WholeWord
        tbFindWhat.Text = c.FindWhat
        tbReplaceWith.Text = c.ReplaceWith
        ' Copies the controls back into the live criteria and refreshes the preview, but raises no
        ' event; callers decide that.
        UpdateCriteria()
        ignoreChange = False
    End Sub

    Public Sub AssignTo(ByVal c As FindReplaceCriteria)
        c.MatchCase = chkbMatchCase.Checked
        c.UseRegex = chkbUseRegex.Checked
        c.WholeWord = chkbWholeWord.Checked
        c.FindWhat = tbFindWhat.Text
        c.ReplaceWith = tbReplaceWith.Text
    End Sub
#End Region
#Region "TextControl"
    Private Sub tbSample_TextChanged(sender As Object, e As EventArgs) Handles tbSample.TextChanged
        UpdateSample()
    End Sub

#End Region
#Region "Controls"
    Private Sub bEscapeSpecialChars_Click(sender As Object, e As EventArgs) Handles bEscapeSpecialChars.Click
        ' Setting Text does not raise Validated, so the live criteria pick up the escaped text
        ' only when the box is next validated.
        tbFindWhat.Text = Regex.Escape(tbFindWhat.Text)
    End Sub
    Private Sub bFlip_Click(sender As Object, e As EventArgs) Handles bFlip.Click
        Dim tmp As String = tbFindWhat.Text
        tbFindWhat.Text = tbReplaceWith.Text
        tbReplaceWith.Text = tmp
    End Sub

    Private Sub bRegex_Click(sender As Object, e As EventArgs) Handles bRegex.Click
        Dim browser As New Process

        browser.StartInfo.FileName = "http://gskinner.com/RegExr/"
        browser.Start()
    End Sub

    Private Sub cobHistory_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cobHistory.SelectionChangeCommitted
        Dim c As FindReplaceCriteria = DirectCast(cobHistory.SelectedItem, FindReplaceCriteria)
        lFindReplaceCriteria.MatchTo(c)
        ' SyncWith ends in UpdateCriteria, so the live criteria are finally rebuilt from the
        ' controls.
        SyncWith(c)
        RaiseEvent FindReplaceCriteriaChanged(Me, e)
    End Sub
#End Region
#Region "Utilities"
    Private Sub UpdateCriteria()
        lFindReplaceCriteria.MatchCase = chkbMatchCase.Checked
        lFindReplaceCriteria.UseRegex = chkbUseRegex.Checked
        lFindReplaceCriteria.WholeWord = chkbWholeWord.Checked
        lFindReplaceCriteria.FindWhat = tbFindWhat.Text
        lFindReplaceCriteria.ReplaceWith = tbReplaceWith.Text
        UpdateSample()
    End Sub

    Private Sub UpdateSample()
        Dim errMsg As String = ""
        Dim value As String = ""
        ' An empty sample clears the preview instead of running a replace on nothing.
        If SampleText = "" Then
            tbSampleEffect.Text = ""
        ElseIf FindReplaceCriteria.Replace(SampleText, lFindReplaceCriteria, value, errMsg) Then
            tbSampleEffect.Text = "Sample becomes: " & vbLf & value
        Else
            tbSampleEffect.Text = "Error: " & errMsg
        End If
    End Sub
    Public Event FindReplaceCriteriaChanged As EventHandler
#End Region

#Region "I/O"
    Public Sub ReadHistory()
        Dim s As String = ""
        ' The list is cleared only when a history settings file is found; otherwise the existing
        ' items stay.
        If Me.HasSettingsFile("History", s) Then
            Dim r As New Rdr(s)
            Dim criteria As FindReplaceCriteria() = Nothing
            cobHistory.Items.Clear()
            If FindReplaceCriteria.Read(r, criteria) Then
                For i As Integer = 0 To criteria.Length - 1
                    cobHistory.Items.Add(criteria(i))
                Next
            End If
            r.Close()

            ' Selecting index 0 shows the most recent entry.
            If cobHistory.Items.Count > 0 Then
                cobHistory.SelectedIndex = 0
            End If
        End If
    End Sub

    Public Sub WriteHistory()
        ' An empty history writes nothing, which leaves any existing file as it was.
        If cobHistory.Items.Count = 0 Then
            Return
        End If
        Dim s As String = ""
        If Me.GetSettingsFilePath("History", s) Then
            Dim wtr As New System.IO.StreamWriter(s)
            Dim criteria As New List(Of FindReplaceCriteria)({})
            ' At most the 20 newest entries are written; with 35 items, Math.Min(20, 35) gives
            ' indices 0 to 19.
            For i As Integer = 0 To Math.Min(20, cobHistory.Items.Count) - 1
                criteria.Add(DirectCast(cobHistory.Items(i), FindReplaceCriteria), False)
            Next
            FindReplaceCriteria.Write(wtr, criteria)
            wtr.Close()
        End If
    End Sub
#End Region
End Class
