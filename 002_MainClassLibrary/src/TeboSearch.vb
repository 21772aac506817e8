' A single-line search box that keeps find criteria (the typed text plus match case, whole word,
' wild card and regex flags) and tests strings against them through IsMatch. Typing updates the
' criteria's FindWhat, and so does toggling a flag from the context menu; both raise
' CriteriaChanged so listeners can filter again. When the box is empty or hovered, a popup lists
' recent searches, which are read lazily from a "Hist" settings file. Validating the box moves its
' text to the front of that list and rewrites the file. The list keeps at most five searches plus
' a trailing "Clear list" entry that is never saved.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Public Class TeboSearch
    Inherits TeBo

    Private btns As New Dictionary(Of FindReplaceCriteria.SearchFlags, ToolStripMenuItem)
    ''' <summary>
    ''' Shared state holding the search text and flag bits: the menu handlers and OnTextChanged
    ''' write it, and IsMatch reads it.
    ''' </summary>
    Private findCriteria As New FindReplaceCriteria
    Private rgxHelpBtn As ToolStripMenuItem
    Public Event CriteriaChanged As EventHandler

    Private Sub ContextMenu_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs)

        Dim item As ToolStripMenuItem = e.ClickedItem

        ' Only tagged items act. A SearchFlags tag marks a toggle, and a String tag marks a named
        ' command.
        If item.Tag Is Nothing Then Return

        If GetType(FindReplaceCriteria.SearchFlags).IsAssignableFrom(item.Tag.GetType) Then
            'toggle bits of option
            findCriteria(CInt(item.Tag)) = Not item.Checked
            RaiseEvent CriteriaChanged(Me, New EventArgs)

        ElseIf GetType(String).IsAssignableFrom(item.Tag.GetType) Then
            Select Case item.Tag
                ' The help item is the only one given this String tag in the constructor.
                Case "rgxHelp"
                    Dim p As New Process
                    p.StartInfo.FileName = "http://gskinner.com/RegExr/"
                    p.Start()
            End Select
        End If

    End Sub

    Private Sub ContextMenu_Opening(sender As Object, e As CancelEventArgs)

        Dim item As ToolStripMenuItem

        ' Runs just before the menu shows, so every flag item's check mark reflects findCriteria
        ' and the toggle in ItemClicked flips the current value.
        For Each item In Me.ContextMenuStrip.Items
            If item.Tag IsNot Nothing _
            AndAlso GetType(FindReplaceCriteria.SearchFlags).IsAssignableFrom(item.Tag.GetType) Then

                item.Checked = findCriteria(CInt(item.Tag))
            End If
        Next
    End Sub

    Public Function IsMatch(txt As String) As Boolean

        ' An empty search matches every string, so a list filtered by this box shows everything
        ' while nothing is typed.
        If findCriteria.FindWhat = "" Then Return True

        Return FindReplaceCriteria.IsMatch(txt, findCriteria, Nothing, Nothing)

    End Function

    Public Sub New()
        TabStop = True
        Multiline = False
        Prompt = "Search"
        ButtonImage = Nothing

        ' Flag items carry a SearchFlags tag and the help item a String tag, so ItemClicked can
        ' tell toggles from commands.
        AddClearTextButton(Me)
        Dim contextMenu As New ContextMenuStrip
        Me.ContextMenuStrip = contextMenu
        Dim item As New ToolStripMenuItem("Match Case")
        item.Tag = FindReplaceCriteria.SearchFlags.MatchCase
        contextMenu.Items.Add(item)

        item = New ToolStripMenuItem("Whole Word")
        item.Tag = FindReplaceCriteria.SearchFlags.WholeWord
        contextMenu.Items.Add(item)

        item = New ToolStripMenuItem("Add Wild Cards")
        item.Tag = FindReplaceCriteria.SearchFlags.AddWildCards
        item.ToolTipText = "Determines whether wild card characters are added to the beginning and end of the search pattern."
        contextMenu.Items.Add(item)

        item = New ToolStripMenuItem("Use Regular Expressions")
        item.Tag = FindReplaceCriteria.SearchFlags.Regex
        contextMenu.Items.Add(item)

        ' Only the four flag items exist at this point, so btns gets exactly those; the help item
        ' is added afterwards.
        For Each item In contextMenu.Items
            If item.Tag IsNot Nothing Then
                btns.Add(CType(item.Tag, FindReplaceCriteria.SearchFlags), item)
            End If
        Next

        item = New ToolStripMenuItem("Regular Expressions Help")
        item.Image = My.Resources.Icon16_QuestionMark

        item.Tag = "rgxHelp"
        contextMenu.Items.Add(item)

        ' Wild cards start enabled, and the menu shows this as checked on first opening because
        ' Opening reads findCriteria.
        findCriteria.AddWildCards = True

        historyPopup.Font = Me.Font
        historyPopup.ListBox.ItemHeight = 24
        historyPopup.ListBox.Sorted = False

        AddHandler contextMenu.ItemClicked, AddressOf ContextMenu_ItemClicked
        AddHandler contextMenu.Opening, AddressOf ContextMenu_Opening
        AddHandler historyPopup.Hidden, AddressOf historyPopup_Hidden
    End Sub

#Region "History"
    ''' <summary>
    ''' Sentinel entry shown at the end of the history popup. Choosing it empties the history, and
    ''' WriteHistory never saves it.
    ''' </summary>
    Const clearListString As String = "Clear list"
    ''' <summary>
    ''' Stays Nothing until ShowPopup or UpdateHistory first needs it and calls ReadHistory.
    ''' </summary>
    Dim history As UniqueList(Of String)
    Dim historyPopup As New FloatingButtonListBox

    Protected Overrides Sub OnButtonMouseClick(e As MouseEventArgs)
        'clear text
        If Me.Text <> "" Then
            Me.Text = ""
            ' The Visible check keeps an already open popup from being shown again.
            If Not historyPopup.Visible Then ShowPopup()
        End If
        MyBase.OnButtonMouseClick(e)
    End Sub

    Protected Overrides Sub OnFontChanged(e As EventArgs)
        If historyPopup IsNot Nothing Then historyPopup.ListBox.Font = Me.Font
        MyBase.OnFontChanged(e)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.Escape AndAlso historyPopup.Visible Then
            historyPopup.Hide()
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnMouseHover(e As EventArgs)
        MyBase.OnMouseHover(e)
        If Not historyPopup.Visible Then
            ShowPopup()
        End If
    End Sub

    ''' <summary>
    ''' Empty text offers the history and any typed text hides it. FindWhat is set before
    ''' CriteriaChanged is raised, so handlers calling IsMatch see the new text.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(e As TextChangeEventArgs)
        If Me.Text = "" Then
            If Not historyPopup.Visible Then ShowPopup()
        ElseIf historyPopup.Visible Then
            historyPopup.Hide()
        End If

        'UpdateCrit
        findCriteria.FindWhat = Me.Text

        MyBase.OnTextChanged(e)
        RaiseEvent CriteriaChanged(Me, New EventArgs)

    End Sub

    ''' <summary>
    ''' History is recorded on validation, when focus leaves, rather than on every keystroke.
    ''' </summary>
    Protected Overrides Sub OnValidated(e As EventArgs)
        MyBase.OnValidated(e)
        UpdateHistory()
    End Sub

    Private Sub historyPopup_Hidden(sender As System.Object, e As System.EventArgs)
        ' Only an OK close counts as a choice; dismissing the popup in any other way leaves the
        ' text and history alone.
        If historyPopup.DialogResult <> DialogResult.OK Then Exit Sub
        Dim selected As String = historyPopup.ListBox.SelectedItem
        If selected = clearListString Then
            history.Clear()
            WriteHistory()
        Else
            Me.Text = selected
        End If
    End Sub

    ''' <summary>
    ''' Reads one entry per line. With no file, history stays an empty list and ShowPopup never
    ''' opens. The sentinel is appended only when at least one entry was read.
    ''' </summary>
    Private Sub ReadHistory()
        history = New UniqueList(Of String)
        Dim filePath As String = ""
        If Me.HasSettingsFile("Hist", filePath) Then
            Dim sr As New IO.StreamReader(filePath)
            While Not sr.EndOfStream
                history.Add(sr.ReadLine)
            End While
            sr.Close()
            If history.Count > 0 Then history.Add(clearListString)
        End If
    End Sub

    Private Sub ShowPopup()
        If history Is Nothing Then ReadHistory()
        If Not historyPopup.Visible AndAlso history IsNot Nothing AndAlso history.Count > 0 Then
            historyPopup.ListBox.Items.Clear()
            Dim bnds As Rectangle
            Dim a(0 To history.Count - 1) As String
            history.CopyTo(a, 0)
            historyPopup.ListBox.Items.AddRange(a)
            ' Places the popup just under the box, 2 px left of it and overlapping its bottom 4
            ' px, then forces the popup to the box's width.
            bnds = historyPopup.GetFittedBounds(Me.PointToScreen(New Point(-2, Me.Height - 4)), 20, HorizontalAlignmentEnum.Left)
            bnds.Width = Me.Width
            historyPopup.Show(Me.FindForm, Me.RectangleToScreen(Me.ClientRectangle), bnds)
        End If
    End Sub

    ''' <summary>
    ''' Moves the current text to the front and trims the list. Example: [a,b,c,d,e,Clear] with text
    ''' "c" becomes [c,a,b,d,e,Clear] after the remove and insert. The loop then drops index 5 (the
    ''' old sentinel), and the sentinel is appended again.
    ''' </summary>
    Private Sub UpdateHistory()
        If history Is Nothing Then ReadHistory()
        If Me.Text <> "" Then
            Dim idx As Integer = history.IndexOf(Me.Text)
            If idx > -1 Then history.RemoveAt(idx)
            history.Insert(0, Me.Text)
            While history.Count > 5
                history.RemoveAt(5)
            End While
            If history.Count > 0 Then history.Add(clearListString)
            WriteHistory()
        End If
    End Sub

    ''' <summary>
    ''' Overwrites the whole file, skipping the sentinel. If no settings path is available, nothing
    ''' is saved.
    ''' </summary>
    Private Sub WriteHistory()
        Dim filePath As String = ""
        If Not Me.GetSettingsFilePath("Hist", filePath) Then Exit Sub
        Dim sw As New System.IO.StreamWriter(filePath)

        For Each item In history
            If item <> clearListString Then
                sw.WriteLine(item)
            End If
        Next
        sw.Close()
    End Sub
#End Region


End Class
