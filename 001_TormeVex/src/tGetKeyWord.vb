' Runs a command step that asks the user to pick one entry from a keyword list and exposes the
' chosen entry's Object through ReturnValue. A caller loads entireList with a SetKeyWords
' overload, often using one of the shared builders for blocks, hatches, layers, text styles or
' dialog results. BeginTransaction then either returns a lone entry at once or opens
' GetKeyWordControl above the status label. Every console text change re-filters that popup.
' Enter, a click on an item or Escape ends the transaction, and EndTransaction disposes the popup
' and unhooks the console handler. With ProcessSelection set, mouse movement also previews
' entities under the cursor, and a left click returns them instead.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Rebar
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports MainClassLibrary
Imports MainClassLibrary.ListBoxButtons
Imports MainClassLibrary.ListItemRenderer
Imports MainClassLibrary.ListItemRenderer.StateEnum
Partial Public Class tGetKeyWord : Inherits tTransactorFree
    Implements ItEditor

#Region "Init"
    ''' <summary>
    ''' Popup that hosts the filtered list. Its list and console event handlers are attached only
    ''' between Show and Hide, so they never run while it is hidden.
    ''' </summary>
    Private Class GetKeyWordControl : Inherits TransctionEditorBase

#Region "Private Constants"
        ''' <summary>
        ''' Gap in pixels between the popup edge, the list and the rows, used in every size
        ''' calculation in FilterObjects.
        ''' </summary>
        Private buttonSpacing As Integer = 3
#End Region
#Region "Private Fields"
        ''' <summary>
        ''' First entry of the current filter result, which Enter picks when nothing is selected. It
        ''' is Nothing when no entry matches and after Hide.
        ''' </summary>
        Private lDefaultKeyWord As tGetKeyWord.KeyWordArgs
        Private filteredList As New List(Of tGetKeyWord.KeyWordArgs)

        Friend keyWordListBox As tGetKeyWord.KeyWordListBox
        Private main As tGetKeyWord
#End Region
#Region "Properties"

#Region "Public Properties"
        Public Property DefaultKeyWord As KeyWordArgs
            Get
                Return lDefaultKeyWord
            End Get
            Set(value As KeyWordArgs)
                lDefaultKeyWord = value
            End Set
        End Property

#End Region
#Region "Overridden Properties"
        Public Overrides ReadOnly Property ConsolePreProcessKeyMessages As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#End Region
#Region "Methods"

#Region "Private Methods"
        ''' <summary>
        ''' Gives the list box first refusal on console key messages that no earlier handler took.
        ''' Arrow and page keys then move the list selection instead of editing the console text.
        ''' </summary>
        Private Sub Console_ProcessingKeyMessage(sender As Object, e As ConsoleMessageEventArgs)
            If Not e.Handled Then
                e.Handled = keyWordListBox.PreProcessMessage(e.Message)
            End If
        End Sub

#End Region
#Region "Friend Methods"
        ''' <summary>
        ''' Empty text shows the whole list in its stored order. Otherwise the text is upper-cased
        ''' into a Like pattern and tested against each upper-cased label, so matching ignores case.
        ''' For example, "ab" with UseFilterStartsWith False becomes "*AB*" and matches both "SLAB"
        ''' and "ABOVE"; with it True the pattern is "AB*" and only "ABOVE" matches.
        ''' </summary>
        Public Sub FilterObjects(text As String)
            filteredList.Clear()
            If text = "" Then
                filteredList.AddRange(main.entireList)
            Else
                Dim filterString As String = text.ToUpper & "*"
                If Not main.lUseFilterStartsWith Then
                    filterString = "*" & filterString
                End If
                ' Spaces and the Like metacharacters [ ] ? # ! are stripped, so typed text cannot
                ' form pattern syntax, and "a b" filters as "AB". The "*" character is kept, so
                ' one typed by the user, or inserted by Tab, acts as a wildcard.
                Dim illegalCharacters As String = " []?#!"
                For Each c As Char In illegalCharacters
                    filterString = filterString.Replace(c, "")
                Next
                For Each kwa As KeyWordArgs In main.entireList
                    If kwa.Label.ToUpper Like filterString AndAlso Not filteredList.Contains(kwa) Then filteredList.Add(kwa, False)
                Next
                ' Sorting happens only when the filter narrowed the list. A full match keeps
                ' entireList order, which ProcessEditorResponse keeps most-recent-first. Sorting
                ' uses KeyWordArgs.CompareTo.
                If filteredList.Count > 0 AndAlso filteredList.Count < main.entireList.Count Then
                    filteredList.Sort()
                End If
            End If

            ' With no matches, the list is emptied, sized for one row and hidden, and the popup is
            ' shrunk around it. OnPaint then shows the no-match message, and the cleared default
            ' makes Enter fail.
            If filteredList.Count = 0 Then
                keyWordListBox.Items.Clear()
                keyWordListBox.ItemHeight = main.buttonHeight
                ' The height is capped at three quarters of the panel height. With a 23-pixel item
                ' height, the one-row height is 3 + 1 × (23 + 3) = 29.
                keyWordListBox.Height = CInt(Math.Min(main.CadPanel.Height * 0.75, buttonSpacing + 1 * (keyWordListBox.ItemHeight + buttonSpacing)))
                keyWordListBox.Top = buttonSpacing
                keyWordListBox.Left = buttonSpacing
                Me.Width = keyWordListBox.Width + 2 * buttonSpacing
                Me.Height = keyWordListBox.Height + 2 * buttonSpacing
                ' The popup's bottom edge sits on the status label's Y, against the left edge of
                ' the panel.
                Me.Top = cadPanel.LabelStatus.Y - Me.Height
                Me.Left = 0
                lDefaultKeyWord = Nothing
                keyWordListBox.Visible = False
            Else
                Dim longestWord As String = ""
                Dim longestX As Integer = buttonSpacing
                Dim maxWidth As Integer = main.buttonWidth
                Dim ix As Integer = 0
                For Each kwa As KeyWordArgs In filteredList
                    ' Each row needs its text width plus 4 spacings, 25 pixels and the image
                    ' width, and the widest row wins, with a minimum of buttonWidth. For example,
                    ' a label 80 wide with no image needs 80 + 12 + 25 = 117. Adding the scroll
                    ' allowance gives 127, the list is then 133 wide and the popup 139.
                    maxWidth = Math.Max(maxWidth, System.Windows.Forms.TextRenderer.MeasureText(kwa.Label, Font).Width + 4 * buttonSpacing + 25 + main.entireList.ImageSize.Width)
                    ix += 1
                Next
                maxWidth += vScrollWidth
                keyWordListBox.Width = maxWidth + 2 * buttonSpacing
                keyWordListBox.ItemHeight = main.buttonHeight
                ' The height grows by one item height plus one spacing per match. For example, 5
                ' matches at item height 23 give 3 + 5 × 26 = 133. On a panel 150 high, the cap is
                ' 112.5, which CInt rounds to 112.
                keyWordListBox.Height = CInt(Math.Min(main.CadPanel.Height * 0.75, buttonSpacing + filteredList.Count * (keyWordListBox.ItemHeight + buttonSpacing)))
                keyWordListBox.Top = buttonSpacing
                keyWordListBox.Left = buttonSpacing
                Me.Width = keyWordListBox.Width + 2 * buttonSpacing
                Me.Height = keyWordListBox.Height + 2 * buttonSpacing
                Me.Top = cadPanel.LabelStatus.Y - Me.Height
                Me.Left = 0
                keyWordListBox.Items.Clear()
                keyWordListBox.Items.AddRange(filteredList.ToArray)
                ' The best-ranked match becomes the Enter default.
                lDefaultKeyWord = filteredList(0)
                keyWordListBox.Visible = True
            End If
        End Sub

#End Region
#Region "Overridden Methods"
        ''' <summary>
        ''' The same three handlers attached in Show are detached here, so a later Show does not
        ''' subscribe them twice. Selection and default are also cleared, so a stale pick cannot
        ''' survive into the next showing.
        ''' </summary>
        Public Overrides Sub Hide()
            RemoveHandler keyWordListBox.ButtonClicked, AddressOf keyWordListBox_ButtonClicked
            RemoveHandler keyWordListBox.SelectedIndexChanged, AddressOf keyWordListBox_SelectedIndexChanged
            RemoveHandler cadPanel.Console.ProcessingMessage, AddressOf Console_ProcessingKeyMessage
            keyWordListBox.ClearSelected()
            lDefaultKeyWord = Nothing
            MyBase.Hide()
        End Sub

#End Region
#Region "Private Methods"
        ''' <summary>
        ''' A click commits at once. ProcessEditorResponse ends the whole transaction, and Hide then
        ''' detaches this popup's handlers.
        ''' </summary>
        Private Sub keyWordListBox_ButtonClicked(sender As Object, e As MainClassLibrary.ListBoxButtons.ButtonClickedEventArgs)
            Dim kwa As KeyWordArgs = e.ClickedItem
            If kwa IsNot Nothing Then
                main.ProcessEditorResponse(kwa)
                Hide()
            End If
        End Sub

        ''' <summary>
        ''' The highlighted entry's label is mirrored into the console response, so the input line
        ''' shows what Enter would pick.
        ''' </summary>
        Private Sub keyWordListBox_SelectedIndexChanged(sender As Object, e As EventArgs)
            If keyWordListBox.SelectedIndex >= 0 Then
                Dim kwa As KeyWordArgs = keyWordListBox.SelectedItem
                cadPanel.Console.Response = kwa.Label
            End If
        End Sub
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Only the controls are built here. Event wiring is left to Show, because the list box and
        ''' console handlers must be attached only while the popup is visible.
        ''' </summary>
        Public Sub New(t As tGetKeyWord)
            Me.Name = "GetKeyWordControl"
            main = t
            cadPanel = t.CadPanel
            Me.BorderStyle = Windows.Forms.BorderStyle.None
            keyWordListBox = New KeyWordListBox
            keyWordListBox.Name = "keyWordListBox"
            keyWordListBox.ItemHeight = 30
            keyWordListBox.BackColor = Color.FromArgb(240, 240, 240)
            Me.Controls.Add(keyWordListBox)
        End Sub

#End Region
#End Region
#Region "Protected Methods"
        ''' <summary>
        ''' Extra width reserved in FilterObjects for the list's vertical scroll bar.
        ''' </summary>
        Private vScrollWidth As Integer = 10
        ''' <summary>
        ''' The placeholder is painted only when the filter is empty and the list box is hidden, so
        ''' it never overlaps list rows.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If filteredList.Count = 0 Then
                e.Graphics.SmoothingMode = SmoothingMode.HighQuality
                e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
                e.Graphics.DrawImage(My.Resources.Icon16_QuestionMark, New Rectangle(4, 4, 16, 16))
                Using textBrush As New SolidBrush(ForeColor)
                    e.Graphics.DrawString("(No matches found)", Font, textBrush, 24, 4)
                End Using
            End If
        End Sub

#End Region
#Region "Overrides"
        Public Overrides Sub Show(cp As CadPanel, owner As ItEditor)
            MyBase.Show(cp, owner)
            AddHandler keyWordListBox.ButtonClicked, AddressOf keyWordListBox_ButtonClicked
            AddHandler keyWordListBox.SelectedIndexChanged, AddressOf keyWordListBox_SelectedIndexChanged
            AddHandler cadPanel.Console.ProcessingMessage, AddressOf Console_ProcessingKeyMessage
        End Sub

#End Region
    End Class
#End Region

#Region "Private Constants"


    ''' <summary>
    ''' Default row height and minimum row width, which are replaced by each SetKeyWords overload
    ''' from the list's ImageSize.
    ''' </summary>
    Private buttonHeight As Integer = 23
    Private buttonWidth As Integer = 60

#End Region
#Region "Private Fields"
    ''' <summary>
    ''' When True, a list with exactly one entry is returned by BeginTransaction without showing the
    ''' popup.
    ''' </summary>
    Private lAutoSelectSingle As Boolean = True
    Private editor As GetKeyWordControl
    Private entireList As KeyWordCollection
    Private lProcessSelection As Boolean
    ''' <summary>
    ''' Holds the chosen KeyWordArgs.Object, or a clone of selectedEntities when the transaction is
    ''' ended by a left click.
    ''' </summary>
    Private lReturnValue As Object
    ''' <summary>
    ''' Refilled on each mouse move while ProcessSelection is on, and drawn as a highlight by
    ''' DrawTemp.
    ''' </summary>
    Private selectedEntities As New List(Of eEntity)
    Private lSelectSingle As Boolean
    Private lSelectionFilter As EntityFilter
    Private lUseAlphaNumericComparer As Boolean
    Private lUseFilterStartsWith As Boolean
#End Region
#Region "Properties"

#Region "Public Properties"
    Public Property AutoSelectSingle As Boolean
        Get
            Return lAutoSelectSingle
        End Get
        Set(value As Boolean)
            lAutoSelectSingle = value
        End Set
    End Property

    Public Property ProcessSelection As Boolean
        Get
            Return lProcessSelection
        End Get
        Set(value As Boolean)
            lProcessSelection = value
        End Set
    End Property

    Public ReadOnly Property ReturnValue As Object
        Get
            Return lReturnValue
        End Get
    End Property

    Public Property SelectionFilter As EntityFilter
        Get
            Return lSelectionFilter
        End Get
        Set(value As EntityFilter)
            lSelectionFilter = value
        End Set
    End Property

    Public Property SelectSingle As Boolean
        Get
            Return lSelectSingle
        End Get
        Set(value As Boolean)
            lSelectSingle = value
        End Set
    End Property

    Public Property UseAlphaNumericComparer As Boolean
        Get
            Return lUseAlphaNumericComparer
        End Get
        Set(value As Boolean)
            lUseAlphaNumericComparer = value
        End Set
    End Property

    Public Property UseFilterStartsWith As Boolean
        Get
            Return lUseFilterStartsWith
        End Get
        Set(value As Boolean)
            lUseFilterStartsWith = value
        End Set
    End Property

#End Region
#Region "Overridden Properties"

#End Region

#End Region
#Region "Methods"

#Region "Public Shared Methods"
    ''' <summary>
    ''' Fills the passed collection, which must already exist because its ImageSize is set first,
    ''' with one 110×110 thumbnail per block definition. A single thumbnail provider is pointed at
    ''' each definition in turn to produce its image.
    ''' </summary>
    Public Shared Sub GetBlockDefKeyWordArgs(cp As CadPanel, ByRef lst As KeyWordCollection)
        lst.ImageSize = New Size(110, 110)
        Dim thumbnailProvider As New BlockThumbnailProvider(Nothing, lst.ImageSize)
        For Each bd As BlockDefinition In cp.BlockDictionary
            Dim blkRef As New eBlockReference(cp.CurrentEntityList)
            blkRef.Open()
            blkRef.BlockDefinition = bd
            blkRef.Close()
            thumbnailProvider.BlockDefinition = bd
            lst.Add(New KeyWordArgs(bd.Name, bd, thumbnailProvider.Thumbnail))
        Next
    End Sub

    ''' <summary>
    ''' Maps each button set to its DialogResult values in button order. Each value is used both as
    ''' the label, through its name, and as the returned Object.
    ''' </summary>
    Public Shared Function GetDialogResultArgs(buttons As MessageBoxButtons) As KeyWordCollection
        Dim options As DialogResult() = Nothing
        Select Case buttons
            Case MessageBoxButtons.AbortRetryIgnore
                options = {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
            Case MessageBoxButtons.OK
                options = {DialogResult.OK}
            Case MessageBoxButtons.OKCancel
                options = {DialogResult.OK, DialogResult.Cancel}
            Case MessageBoxButtons.RetryCancel
                options = {DialogResult.Retry, DialogResult.Cancel}
            Case MessageBoxButtons.YesNo
                options = {DialogResult.Yes, DialogResult.No}
            Case MessageBoxButtons.YesNoCancel
                options = {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
        End Select
        Dim lst As New KeyWordCollection
        For Each dlgRslt As DialogResult In options
            lst.Add(New KeyWordArgs(dlgRslt.ToString, dlgRslt, Nothing))
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Enum names are sorted alphabetically before they are parsed, so the hatch entries appear in
    ''' name order. The two gradient patterns are left out, and every other pattern gets a swatch at
    ''' the new collection's ImageSize.
    ''' </summary>
    Public Shared Function GetHatchKeyWordArgs(cp As CadPanel) As KeyWordCollection
        Dim lst As New KeyWordCollection
        Dim enumType As Type = GetType(HatchPatternEnum)
        Dim names As String() = System.[Enum].GetNames(enumType)
        Array.Sort(names)
        Dim values As HatchPatternEnum() = New HatchPatternEnum(names.Length - 1) {}
        Dim hpeList As New List(Of HatchPatternEnum)
        Dim strList As New List(Of String)
        For i As Integer = 0 To names.Length - 1
            Dim hpe As HatchPatternEnum = values(i)
            Dim patternName As String = names(i)
            hpe = CType([Enum].Parse(enumType, patternName), HatchPatternEnum)
            If (hpe <> HatchPatternEnum.GradientLinear AndAlso hpe <> HatchPatternEnum.GradientRadial) Then
                lst.Add(New KeyWordArgs(patternName, hpe, HatchBrush.GetSwatch(hpe, lst.ImageSize)))
            End If
        Next
        Return lst
    End Function

    Public Shared Function GetLayerKeyWordArgs(cp As CadPanel) As KeyWordCollection
        Dim lst As New KeyWordCollection
        Dim r As Rectangle = New Rectangle(Point.Empty, lst.ImageSize)
        For Each lyr As Layer In cp.LayerDictionary
            ' The bitmap is larger than the rectangle because DrawRectangle outlines one pixel
            ' beyond its width and height. The extra space keeps the right and bottom edges of the
            ' border visible.
            Dim b As New Bitmap(lst.ImageSize.Width + 5, lst.ImageSize.Height + 1)
            Using g As Graphics = Graphics.FromImage(b)
                Dim p As Pen = Nothing
                Dim lBrush As Brush = Nothing
                Layer.GetPenSparse(lyr, cp.DisplayAlternateColors, p, lBrush)
                g.FillRectangle(lBrush, r) 'background fill.
                g.DrawRectangle(p, r)
            End Using
            lst.Add(New KeyWordArgs(lyr.Name, lyr, b))
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Each text style is shown as a sample "ABC" in its own font family and style at size 11,
    ''' drawn in the panel's fore color.
    ''' </summary>
    Public Shared Function GetTextStyleKeyWordArgs(cp As CadPanel) As KeyWordCollection
        Dim lst As New KeyWordCollection
        Dim r As Rectangle = New Rectangle(Point.Empty, lst.ImageSize)
        Dim sb As New SolidBrush(cp.ForeColor)
        For Each ts As TextStyle In cp.TextStyleDictionary
            Dim bmap As New Bitmap(lst.ImageSize.Width + 5, lst.ImageSize.Height + 1)
            Using f As Font = New Font(ts.FontFamily, 11, ts.FontStyle)
                Using g As Graphics = Graphics.FromImage(bmap)
                    g.DrawString("ABC", f, sb, r)
                End Using
            End Using
            lst.Add(New KeyWordArgs(ts.Name, ts, bmap))
        Next
        Return lst
    End Function

#End Region
#Region "Public Methods"
    Public Sub New(cp As CadPanel)
        MyBase.New(cp, "GetKeyWord")
    End Sub

    ''' <summary>
    ''' Ordered list of entries whose ImageSize sets both the thumbnail size used by the builders
    ''' and the row sizing applied in SetKeyWords.
    ''' </summary>
    Public Class KeyWordCollection : Implements IEnumerable(Of KeyWordArgs)
        Private lList As New List(Of KeyWordArgs)

        Public ReadOnly Property Count As Integer
            Get
                Return lList.Count
            End Get
        End Property

        Public Property ImageSize As Size

        Default Public ReadOnly Property Item(index As Integer) As KeyWordArgs
            Get
                Return lList(index)
            End Get
        End Property

        Public Sub Add(kw As tGetKeyWord.KeyWordArgs)
            lList.Add(kw, False)
        End Sub

        Public Sub Clear()
            lList.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of KeyWordArgs) Implements IEnumerable(Of KeyWordArgs).GetEnumerator
            Return lList.GetEnumerator
        End Function

        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return lList.GetEnumerator
        End Function

        ''' <summary>
        ''' Used by ProcessEditorResponse to bring the chosen entry to index 0.
        ''' </summary>
        Public Sub Move(args As tGetKeyWord.KeyWordArgs, index As Integer)
            lList.Move(args, index)
        End Sub

    End Class

    ''' <summary>
    ''' One choice in the list. Label is what is drawn, typed against and sorted by, Object is what
    ''' ReturnValue gives back, and Thumbnail is optional.
    ''' </summary>
    Public Class KeyWordArgs : Implements IComparable(Of KeyWordArgs)
        Friend alphaNumericComaparable As AlphaNumericComparable
        Private lLabel As String
        Private lObject As Object
        Private lThumbnail As Image
        Public ReadOnly Property Label As String
            Get
                Return lLabel
            End Get
        End Property

        Public ReadOnly Property [Object] As Object
            Get
                Return lObject
            End Get
        End Property

        Public ReadOnly Property Thumbnail As Image
            Get
                Return lThumbnail
            End Get
        End Property

        Public Sub New(label As String, obj As Object, thumbnail As Image)
            lLabel = label
            lObject = obj
            lThumbnail = thumbnail
        End Sub

        Public Overrides Function ToString() As String
            Return lLabel
        End Function

        ''' <summary>
        ''' Uses plain string comparison unless an alphanumeric comparable was created, and in that
        ''' case compares the comparables of both entries. The SetKeyWords overloads create
        ''' comparables for every entry or for none. Under plain comparison, "Item10" sorts before
        ''' "Item2".
        ''' </summary>
        Public Function CompareTo(other As KeyWordArgs) As Integer Implements System.IComparable(Of KeyWordArgs).CompareTo
            If alphaNumericComaparable Is Nothing Then
                Return lLabel.CompareTo(other.lLabel)
            Else
                Return alphaNumericComaparable.CompareTo(other.alphaNumericComaparable)
            End If

        End Function

        Friend Shared Sub CreateAlphaNumericComparable(kwa As KeyWordArgs)
            kwa.alphaNumericComaparable = New AlphaNumericComparable(kwa.lLabel, True)
        End Sub
    End Class

#End Region
#Region "Overridable Methods"

    ''' <summary>
    ''' A keyword list must be set before this runs, because entireList is read at once. Otherwise
    ''' the popup opens showing the full list, and the console's TextChanged is hooked so every
    ''' keystroke re-filters it.
    ''' </summary>
    Public Overrides Sub BeginTransaction(e As TransactionArgs)
        MyBase.BeginTransaction(e)
        If entireList.Count = 1 AndAlso lAutoSelectSingle Then
            lReturnValue = entireList(0).Object
            EndTransaction(TransactorResultEnum.Successful, "")
        Else
            editor = New GetKeyWordControl(Me)
            editor.FilterObjects("")
            editor.Show(CadPanel, Me)
            AddHandler CadPanel.Console.TextChanged, AddressOf CadPanel_ConsoleTextChanged
        End If
    End Sub

#End Region
#Region "Protected Methods"

    ''' <summary>
    ''' Enter commits the highlighted entry first, then the first filtered match. Without either, it
    ''' fails with a message that tells an empty entry apart from unmatched text.
    ''' </summary>
    Protected Overrides Sub CadPanelConsole_CommandIssued(sender As Object, e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                If editor.keyWordListBox.SelectedItem Is Nothing Then
                    If editor.DefaultKeyWord Is Nothing Then
                        If e.Response = "" Then
                            EndTransaction(TransactorResultEnum.Failed, "nothing entered.")
                        Else
                            EndTransaction(TransactorResultEnum.Failed, "entry not found: " & e.Response)
                        End If
                    Else
                        ProcessEditorResponse(editor.DefaultKeyWord)
                    End If
                Else
                    ProcessEditorResponse(editor.keyWordListBox.SelectedItem)
                End If
            Case ConsoleControlEnum.Escape
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
            Case Else
                MyBase.CadPanelConsole_CommandIssued(sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' Tab puts a "*" at the caret, or in place of selected console text, and suppresses the tab
    ''' character. FilterObjects keeps the "*", so "a*c" with starts-with filtering becomes "A*C*".
    ''' </summary>
    Protected Overrides Sub CadPanelConsole_ProcessingMessage(sender As Object, e As ConsoleMessageEventArgs)
        Select Case CType(e.Message.Msg, WM_MessageEnum)
            Case WM_MessageEnum.KeyDown
                Dim pressedKey As Keys = CInt(e.Message.WParam)
                If pressedKey = Keys.Tab Then
                    CadPanel.Console.SelectedText = "*"
                    e.Handled = True
                    e.IgnoreNextChar = True
                    Return
                End If
        End Select
        MyBase.CadPanelConsole_ProcessingMessage(sender, e)
    End Sub

    ''' <summary>
    ''' The popup is hidden first, so its list and console handlers are detached before the base
    ''' class flushes the transactor.
    ''' </summary>
    Protected Overrides Sub CadPanel_FlushAllTransactors(sender As Object, e As EventArgs)
        editor.Hide()
        MyBase.CadPanel_FlushAllTransactors(sender, e)
    End Sub

    ''' <summary>
    ''' A left click returns the previewed entities only when there are some. Otherwise it tells the
    ''' user that keyboard input is expected and leaves the transaction running.
    ''' </summary>
    Protected Overrides Sub CadPanel_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If selectedEntities.Count > 0 Then
                lReturnValue = selectedEntities.Clone
                EndTransaction(TransactorResultEnum.Successful, "")
            Else
                CadPanel.StatusMessage = lStatusMessage & "Expects keyboard input only"
            End If
        End If
    End Sub

    ''' <summary>
    ''' The preview is rebuilt at every move, using the cursor's location and pick radius with the
    ''' single-select and filter settings. The refresh runs even without ProcessSelection.
    ''' </summary>
    Protected Overrides Sub CadPanel_MouseMove(sender As Object, e As MouseEventArgs)
        If ProcessSelection Then
            If selectedEntities.Count > 0 Then selectedEntities.Clear()
            CadPanel.GetSelectionPreview(CadPanel.CurrentEntityList, CadPanel.CursorCP.LocationWCS, CadPanel.CursorCP.PickZoneRadiusWCS, lSelectSingle, lSelectionFilter, selectedEntities, False)
        End If
        CadPanel.Refresh()
    End Sub

    Protected Friend Overrides Sub DrawTemp(g As Graphics)
        If selectedEntities.Count > 0 Then
            Dim dArgs As New DrawArgs(CadPanel.CurrentEntityList, g, CadPanel, CadPanel, DrawContextEnum.Highlight Or DrawContextEnum.SelectedPreview, CadPanel.DisplayAlternateColors, CadPanel.BackColor)
            For Each se As eEntity In selectedEntities
                eEntity.Draw(se, dArgs)
            Next
        End If
        MyBase.DrawTemp(g)
    End Sub

    Private Sub CadPanel_ConsoleTextChanged(sender As Object, e As EventArgs)
        editor.FilterObjects(CadPanel.Console.Response)
    End Sub

#End Region
#Region "Friend Interface Implementations"

    ''' <summary>
    ''' Always reports the key as not handled, so key processing is left to the console and popup
    ''' paths above.
    ''' </summary>
    Public Function EditorProcessKeyDown(m As Message) As Boolean Implements ItEditor.EditorProcessKeyDown
        Return False
    End Function

#End Region
#Region "Overrides"

    ''' <summary>
    ''' The editor is Nothing when BeginTransaction took the single-entry path, so disposing it and
    ''' unhooking TextChanged are guarded. The preview is cleared so DrawTemp stops highlighting.
    ''' </summary>
    Protected Overrides Sub EndTransaction(result As TransactorResultEnum, returnMessage As String)
        selectedEntities.Clear()
        If editor IsNot Nothing Then
            editor.Dispose()
            editor = Nothing
            RemoveHandler CadPanel.Console.TextChanged, AddressOf CadPanel_ConsoleTextChanged
        End If
        MyBase.EndTransaction(result, returnMessage)
    End Sub

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' The chosen entry moves to the front of entireList. If the same collection is passed to
    ''' SetKeyWords again, an unfiltered popup lists the last choice first.
    ''' </summary>
    Friend Sub ProcessEditorResponse(returnValue As KeyWordArgs)
        lReturnValue = returnValue.Object
        entireList.Move(returnValue, 0)
        EndTransaction(TransactorResultEnum.Successful, "")
    End Sub

    ''' <summary>
    ''' Names and values are paired by index. A new collection keeps its default ImageSize, so row
    ''' sizes come from that plus 25 and 15. UseAlphaNumericComparer must already be set when this
    ''' runs, because comparables are created only here.
    ''' </summary>
    Public Sub SetKeyWords(enumType As Type)
        Dim names() As String = [Enum].GetNames(enumType)
        Dim values As Array = [Enum].GetValues(enumType)
        Dim lst As New KeyWordCollection()
        For ix As Integer = 0 To names.Length - 1
            lst.Add(New KeyWordArgs(names(ix), values(ix), Nothing))
        Next
        entireList = lst
        buttonWidth = lst.ImageSize.Width + 25
        buttonHeight = lst.ImageSize.Height + 15
        If lUseAlphaNumericComparer Then
            For Each kwa As KeyWordArgs In entireList
                KeyWordArgs.CreateAlphaNumericComparable(kwa)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Without tags, each label is also its returned Object. With tags, tags(ix) is paired with
    ''' labels(ix), so tags needs at least as many elements as labels.
    ''' </summary>
    Public Sub SetKeyWords(labels() As String, Optional tags() As Object = Nothing)
        Dim lst As New KeyWordCollection()
        If tags Is Nothing Then
            For Each ix As String In labels
                lst.Add(New KeyWordArgs(ix, ix, Nothing))
            Next
        Else
            For ix As Integer = 0 To labels.Length - 1
                lst.Add(New KeyWordArgs(labels(ix), tags(ix), Nothing))
            Next
        End If
        entireList = lst
        buttonWidth = lst.ImageSize.Width + 25
        buttonHeight = lst.ImageSize.Height + 15
        If lUseAlphaNumericComparer Then
            For Each kwa As KeyWordArgs In entireList
                KeyWordArgs.CreateAlphaNumericComparable(kwa)
            Next
        End If
    End Sub

    Public Sub SetKeyWords(lst As KeyWordCollection)
        ' The given collection is kept as is, so ProcessEditorResponse reorders this same
        ' instance.
        entireList = lst
        buttonWidth = lst.ImageSize.Width + 25
        buttonHeight = lst.ImageSize.Height + 15
        If lUseAlphaNumericComparer Then
            For Each kwa As KeyWordArgs In entireList
                KeyWordArgs.CreateAlphaNumericComparable(kwa)
            Next
        End If
    End Sub

#End Region
#End Region
End Class
