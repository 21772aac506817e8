' Hosts the find-and-replace panel. The criteria control and the search-mode radio buttons feed a
' FindTextArgsCollection, whose FoundChanged event rebuilds the results list, and each button runs
' a find or replace and copies the search log into tbLog. The collection exists only when the
' panel is built with a CadPanel; with the designer constructor it stays Nothing, which is why
' several handlers test it first. History is read when the panel is parented to a CadPanel and
' written on Hide, and the collection is switched on or off to match that parent.
Option Explicit On

Imports MainClassLibrary

Public Class FindReplaceEditor
    Inherits EditorBase

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Friend Sub New(ByVal cp As CadPanel)
        MyBase.New(cp)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Subscribing here means every later find or replace refreshes the count label and the
        ' list through ftac_FoundChanged.
        ftac = New FindTextArgsCollection(cp)
        AddHandler ftac.FoundChanged, AddressOf ftac_FoundChanged
    End Sub


    Private ftac As FindTextArgsCollection

    Private Sub bFindAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bFindAll.Click
        ftac.FindAll()
        SyncLbFoundIndex()
        tbLog.Text = ftac.SearchLog
    End Sub

    Private Sub bFindNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bFindNext.Click
        ftac.FindNext()
        SyncLbFoundIndex()
        tbLog.Text = ftac.SearchLog
    End Sub

    Private Sub bRegex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim p As New Process
        p.StartInfo.FileName = "http://gskinner.com/RegExr/"
        p.Start()
    End Sub

    Private Sub bReplace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bReplace.Click
        ' Stale results are refreshed before replacing, with zoom suppressed so the view does not
        ' jump during this implicit search.
        If Not ftac.FoundUpdated Then
            ftac.SuppressZoom = True
            ftac.FindAll()
            ftac.SuppressZoom = False
        End If
        If ftac.Count = 0 Then Exit Sub
        ' ignoreChange stops ftac_FoundChanged from rebuilding the whole list, so only the
        ' replaced entry is removed and the other items stay in place.
        ignoreChange = True
        ftac.ReplaceCurrent()
        lbFound.Items.RemoveAt(lbFound.SelectedIndex)
        ignoreChange = False
        SyncLbFoundIndex()
        tbLog.Text = ftac.SearchLog
        ' Each replace places its own undo mark, so a single replace or a whole replace-all is
        ' undone as one unit.
        CadPanel.UndoStack.PlaceUndoMark("Find/Replace")
    End Sub

    Private Sub bReplaceAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bReplaceAll.Click
        ftac.ReplaceAll()
        SyncLbFoundIndex()
        tbLog.Text = ftac.SearchLog
        CadPanel.UndoStack.PlaceUndoMark("Find/Replace")
    End Sub

    Private ignoreChange As Boolean

    Private Sub ftac_FoundChanged(ByVal sender As Object, ByVal e As FindTextArgsCollection.FoundEventArgs)
        lblSearchResults.Text = "Search results: (" & ftac.Count.ToString & ") found"
        ' The count label is updated before this check so it stays correct even while the list is
        ' being edited by hand.
        If ignoreChange Then Exit Sub
        lbFound.Items.Clear()
        If ftac.Count > 0 Then
            For Each fta In ftac.Found
                lbFound.Items.Add(fta.ToString)
            Next
            lbFound.SelectedIndex = 0
        End If
        If e.ChangeType = FindTextArgsCollection.FoundChangeType.FoundAll Then
            ' Only a FoundAll change records the current criteria in the history.
            FindReplaceControl1.AddCurrentToHistory()
        End If
    End Sub

    Public Overrides Sub Hide()
        FindReplaceControl1.WriteHistory()
        MyBase.Hide()
    End Sub

    Private Sub lbFound_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbFound.SelectedIndexChanged
        If ftac Is Nothing OrElse lbFound.SelectedIndex < 0 Then Exit Sub
        ftac.CurrentArgsIndex = lbFound.SelectedIndex
        tbLog.Text = ftac.SearchLog
    End Sub

    Private Sub Misc_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbAll.CheckedChanged, rbSelected.CheckedChanged, FindReplaceControl1.FindReplaceCriteriaChanged
        If ftac Is Nothing Then Exit Sub
        If ignoreChange Then Exit Sub
        ftac.FindReplaceCriteria.MatchTo(FindReplaceControl1.FindReplaceCriteria)
        ' The checked radio button's tag holds the SearchModeEnum value, so rbAll and rbSelected
        ' must carry matching tags.
        ftac.SearchMode = CType(gbSearchMode.GetRbTrueTag, FindTextArgsCollection.SearchModeEnum)
        SyncLbFoundIndex()
        tbLog.Text = ftac.SearchLog
    End Sub


    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        MyBase.OnParentChanged(e)
        If Parent Is Nothing OrElse Not GetType(CadPanel).IsAssignableFrom(Parent.GetType) Then
            If ftac IsNot Nothing Then ftac.SetState(False)
        Else
            FindReplaceControl1.ReadHistory()
            If ftac IsNot Nothing Then ftac.SetState(True)
        End If
    End Sub

    'Runs when a key is pressed
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case keyData
            ' Enter runs Find All from anywhere in the panel and is reported as handled, so it
            ' does not reach the focused control.
            Case Keys.Enter
                bFindAll_Click(Nothing, Nothing)
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub SyncLbFoundIndex()
        If ftac.Count = 0 Then
            lbFound.Items.Clear()
        Else
            ' Setting SelectedIndex raises lbFound_SelectedIndexChanged, which writes the same
            ' index back to ftac and refreshes the log.
            lbFound.SelectedIndex = ftac.CurrentArgsIndex
        End If
    End Sub

End Class
