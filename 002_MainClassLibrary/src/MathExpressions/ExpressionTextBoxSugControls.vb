' Adds the floating suggestion controls to the expression editor: a list of completions, a panel
' that describes the function whose arguments are being typed, and a preview that draws the text
' as a rendered math expression. The three controls are children of a separate host control, not
' of the text box, so each one converts the text box's screen position into the host's coordinates
' and places itself above or below it. The outer class builds them in Init, adds them to the host
' in its constructors, shows or hides them when the suggestion state changes, and moves them when
' the text box moves. Keys that reach a popup are mostly sent back to the text box's
' PreProcessMessage, so typing keeps working whichever control has focus.
Namespace MathExpressions
Public Class ExpressionTextBoxSugControls

    Inherits ExpressionTextBox

    ''' <summary>
    ''' Panel listing the overloads of the function being typed, with prev/next buttons and up/down
    ''' keys to step through them. It shows the chosen overload's description for the current
    ''' argument index and tells the editor when the user picks another one.
    ''' </summary>
    Class FunctionPanelClass

        Inherits Panel

        Implements IFunctionPanel

        ''' <summary>
        ''' Button whose keyboard messages go to the editor first, so keys pressed while a cycle
        ''' button has focus still act on the text.
        ''' </summary>
        Private Class Button
            Inherits MainClassLibrary.Button
            Private tb As ExpressionTextBoxSugControls
            Sub New(tb As ExpressionTextBoxSugControls)
                MyBase.New()
                Me.tb = tb
            End Sub
            ''' <summary>
            ''' Key down, key up, char and KeyLast messages are offered to the editor; the button's
            ''' own handling runs only if the editor does not take them.
            ''' </summary>
            Public Overrides Function PreProcessMessage(ByRef m As Message) As Boolean
                Select Case CType(m.Msg, WM_MessageEnum)
                    Case WM_MessageEnum.KeyDown, WM_MessageEnum.KeyUp, WM_MessageEnum.Char, WM_MessageEnum.KeyLast
                        If tb.PreProcessMessage(m) Then Return True
                        Return MyBase.PreProcessMessage(m)
                    Case Else
                        Return MyBase.PreProcessMessage(m)
                End Select
            End Function
        End Class

        ''' <summary>
        ''' Auto-sized multiline renderer for the function description. Every pre-processed message
        ''' goes to the editor.
        ''' </summary>
        Private Class FuncRenderer
            Inherits TextRendererMultilineControl
            Private tb As ExpressionTextBoxSugControls
            Sub New(tb As ExpressionTextBoxSugControls)
                MyBase.New()
                Me.tb = tb
            End Sub
            Public Overrides Function PreProcessMessage(ByRef msg As Message) As Boolean
                Return tb.PreProcessMessage(msg)
            End Function
            ''' <summary>
            ''' Makes the protected CreateHandle callable from UpdatePosition, which needs the
            ''' handle before it reads the renderer's height.
            ''' </summary>
            Public Sub RequestCreateHandle()
                Me.CreateHandle()
            End Sub
        End Class

        Private bNext As System.Windows.Forms.Button
        Private bPrev As System.Windows.Forms.Button
        Private lCurrentFunction As FunctionMetadata
        ''' <summary>
        ''' Argument position used to build the description, stored by SetFunction so that cycling
        ''' keeps the same argument.
        ''' </summary>
        Private currentFunctionArgIndex As Integer
        ''' <summary>
        ''' Index into currentFunctionList; UpdateCurrentFunction reads it, so it must stay within
        ''' the list's range.
        ''' </summary>
        Private currentFunctionIndex As Integer
        ''' <summary>
        ''' Starts as an empty list; SetFunction fills it from the overloads.
        ''' </summary>
        Private currentFunctionList As List(Of FunctionMetadata) = New List(Of FunctionMetadata)(New FunctionMetadata() {})
        ''' <summary>
        ''' Set only while CurrentFunctionChanged is being raised, so that a SetFunction call coming
        ''' back from the handlers leaves the user's choice alone.
        ''' </summary>
        Private ignoreSetFunction As Boolean
        Private lblFunction As System.Windows.Forms.Label
        Private tb As ExpressionTextBoxSugControls
        Private tbFunc As FuncRenderer

        Public Event CurrentFunctionChanged As EventHandler Implements IFunctionPanel.CurrentFunctionChanged

        Private Sub bNext_Click(sender As Object, e As System.EventArgs)
            Cycle(False)
        End Sub

        Private Sub bPrev_Click(sender As Object, e As System.EventArgs)
            Cycle(True)
        End Sub

        ''' <summary>
        ''' Moves through the overloads and wraps at both ends: with 3 overloads, up from index 0
        ''' goes to 2 and down from index 2 goes to 0. The display is updated before the event is
        ''' raised, so handlers already see the new CurrentFunction.
        ''' </summary>
        Private Sub Cycle(up As Boolean)
            If up Then
                If currentFunctionIndex - 1 >= 0 Then
                    currentFunctionIndex -= 1
                Else
                    currentFunctionIndex = currentFunctionList.Count - 1
                End If
            Else
                If currentFunctionIndex + 1 < currentFunctionList.Count Then
                    currentFunctionIndex += 1
                Else
                    currentFunctionIndex = 0
                End If
            End If
            UpdateCurrentFunction()
            ' The editor's handler runs UpdateSuggestions, which can lead back to SetFunction.
            ' Without this flag that call would reset the index to the preferred or first
            ' overload.
            ignoreSetFunction = True
            RaiseEvent CurrentFunctionChanged(Me, New EventArgs())
            ignoreSetFunction = False
        End Sub

        Public ReadOnly Property CurrentFunction As FunctionMetadata Implements IFunctionPanel.CurrentFunction
            Get
                Return lCurrentFunction
            End Get
        End Property

        ''' <summary>
        ''' Overloads re-expose the base members so they can satisfy IFunctionPanel.
        ''' </summary>
        Public Overloads Property Visible As Boolean Implements IFunctionPanel.Visible
            Get
                Return MyBase.Visible
            End Get
            Set(value As Boolean)
                MyBase.Visible = value
            End Set
        End Property

        Public Overloads Sub Hide() Implements IFunctionPanel.Hide
            MyBase.Hide()
        End Sub

        Private Sub InitializeComponent()
            Me.bNext = New Button(tb)
            Me.bPrev = New Button(tb)
            Me.lblFunction = New System.Windows.Forms.Label()
            '
            'bNext
            '
            Me.bNext.Anchor = CType((AnchorStyles.Bottom Or AnchorStyles.Right),AnchorStyles)
            Me.bNext.Enabled = false
            Me.bNext.Image = My.Resources.Resources.Icon08_SortDescending
            Me.bNext.Location = New System.Drawing.Point(280, 130)
            Me.bNext.Name = "bNext"
            Me.bNext.Size = New System.Drawing.Size(16, 16)
            Me.bNext.TabIndex = 0
            '
            'bPrev
            '
            Me.bPrev.Anchor = CType((AnchorStyles.Bottom Or AnchorStyles.Right),AnchorStyles)
            Me.bPrev.Enabled = false
            Me.bPrev.Image = My.Resources.Resources.Icon08_SortAscending
            Me.bPrev.Location = New System.Drawing.Point(263, 130)
            Me.bPrev.Name = "bPrev"
            Me.bPrev.Size = New System.Drawing.Size(16, 16)
            Me.bPrev.TabIndex = 1
            '
            'lblFunction
            '
            Me.lblFunction.Anchor = CType(((AnchorStyles.Bottom Or AnchorStyles.Left) _
            Or AnchorStyles.Right),AnchorStyles)
            Me.lblFunction.Location = New System.Drawing.Point(12, 130)
            Me.lblFunction.Name = "lblFunction"
            Me.lblFunction.Size = New System.Drawing.Size(245, 16)
            Me.lblFunction.TabIndex = 2
            Me.lblFunction.Text = "Function 1 of 1"
            Me.lblFunction.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            '
            'FunctionPanel
            '
            Me.ClientSize = New System.Drawing.Size(300, 150)
            Me.Controls.Add(Me.lblFunction)
            Me.Controls.Add(Me.bPrev)
            Me.Controls.Add(Me.bNext)
            Me.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
        End Sub

        ''' <summary>
        ''' tb must be stored before InitializeComponent, because the buttons created there get this
        ''' reference.
        ''' </summary>
        Sub New(tb As ExpressionTextBoxSugControls)
            MyBase.New()
            Me.tb = tb
            InitializeComponent()

            tbFunc = New FuncRenderer(Me.tb)
            tbFunc.Font = New Font("Courier New", 11)
            tbFunc.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            tbFunc.Location = New Point(2, 2)
            tbFunc.AutoSize = True
            ' Wraps the description 10 pixels short of the panel's width.
            tbFunc.AutoSizeWidth = Me.Width - 10
            Me.Controls.Add(tbFunc)

            AddHandler bNext.Click, AddressOf bNext_Click
            AddHandler bPrev.Click, AddressOf bPrev_Click
        End Sub

        ''' <summary>
        ''' Draws a dark gray frame one pixel inside the client area, within the FixedSingle border.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)
            Dim clientArea = Rectangle.Inflate(Me.ClientRectangle, -1, -1)
            e.Graphics.DrawRectangle(Pens.DarkGray, New Rectangle() With {
                                              .X = clientArea.X,
                                              .Y = clientArea.Y,
                                              .Height = clientArea.Height,
                                              .Width = clientArea.Width
                                              })
        End Sub

        ''' <summary>
        ''' Key downs coming from another window, usually the editor, can step through the
        ''' overloads. Up/Down are taken only when there are at least two overloads. With one
        ''' overload False is returned, so the key goes on, for example to the suggestion list.
        ''' Messages that are not key downs, or that come from the panel itself, go to the editor.
        ''' </summary>
        Public Overrides Function PreProcessMessage(ByRef m As Windows.Forms.Message) As Boolean Implements IFunctionPanel.PreProcessMessage
            Dim msg = CType(m.Msg, WM_MessageEnum)
            If m.HWnd <> Me.Handle AndAlso msg = WM_MessageEnum.KeyDown Then
                Dim key = CType(CInt(m.WParam), Keys)
                Select Case key
                    Case Keys.Up, Keys.Down
                        If currentFunctionList.Count > 1 Then
                            Cycle(key = Keys.Up)
                            Return True
                        Else
                            Return False
                        End If
                    Case Keys.Right
                        Return MyBase.PreProcessMessage(m)
                    Case Else
                        Return MyBase.PreProcessMessage(m)
                End Select
            End If
            Return tb.PreProcessMessage(m)
        End Function

        ''' <summary>
        ''' Loads the overloads that match the name and argument count, then selects the preferred
        ''' overload if the list contains it and the first one otherwise. Skipped while Cycle is
        ''' raising its event.
        ''' </summary>
        Public Sub SetFunction(args As SuggestionsFoundArgs) Implements IFunctionPanel.SetFunction
            If Not ignoreSetFunction Then
                FunctionManager.FunctionCollection.GetOverloads(args.FunctionName, args.FunctionArgCount, currentFunctionList)
                currentFunctionArgIndex = args.FunctionArgIndex
                If args.PreferredFunc Is Nothing OrElse Not currentFunctionList.Contains(args.PreferredFunc) Then
                    currentFunctionIndex = 0
                Else
                    currentFunctionIndex = currentFunctionList.IndexOf(args.PreferredFunc)
                End If
                UpdateCurrentFunction()
            End If
        End Sub

        ''' <summary>
        ''' Expects a list with at least one item. With index 1 of 3 the label reads "function
        ''' version: 2 of 3", and both buttons are enabled only when there is more than one
        ''' overload.
        ''' </summary>
        Private Sub UpdateCurrentFunction()
            lCurrentFunction = currentFunctionList(currentFunctionIndex)
            tbFunc.Text = lCurrentFunction.GetDescription(currentFunctionArgIndex)

            bNext.Enabled = currentFunctionList.Count > 1
            bPrev.Enabled = currentFunctionList.Count > 1
            lblFunction.Text = "function version: " & (currentFunctionIndex+1).ToString & " of " & currentFunctionList.Count.ToString
            UpdatePosition()
        End Sub

        ''' <summary>
        ''' Puts the panel's bottom edge at the top of the text box, with its left edge under the
        ''' highlighted word. The word start is capped at TextLength so the index stays valid. When
        ''' the preview is visible, X moves to the preview's right edge so the two do not overlap.
        ''' Example: a 40 pixel description gives a 64 pixel panel placed 64 pixels above the text
        ''' box.
        ''' </summary>
        Public Sub UpdatePosition() Implements IFunctionPanel.UpdatePosition
            With tb.GetCharLayoutArea(Math.Min(tb.highlightedWordStart, tb.TextLength))
                If Not tbFunc.IsHandleCreated Then tbFunc.RequestCreateHandle()
                ' The extra 24 pixels leave room below the description for the label and buttons,
                ' which are anchored to the bottom.
                Dim newHeight As Single = tbFunc.Height + 24
                Dim loc = tb.suggestionHost.PointToClient(tb.PointToScreen(New Point(.X, 0)))
                If tb.PreviewPanel.Visible Then
                    loc.X = tb.PreviewPanel.Right
                End If
                loc.Y -= newHeight
                Me.Invalidate()
                Me.SetBounds(loc.X, loc.Y, Me.Width, newHeight)
                Me.Refresh()
            End With
        End Sub

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            Select Case CType(m.Msg, WM_MessageEnum)
                ' If ControlExtensions.PreProcessMouseWheelMsg returns True the wheel message
                ' stops here. Otherwise the panel takes focus first and then handles the wheel
                ' itself.
                Case WM_MessageEnum.MouseWheel
                    If Not ControlExtensions.PreProcessMouseWheelMsg(Me, m) Then
                        Me.Focus()
                        MyBase.WndProc(m)
                    End If
                Case Else
                    MyBase.WndProc(m)
            End Select
        End Sub

    End Class

    ''' <summary>
    ''' Shows the editor's text drawn as a math expression, placed directly above the text box.
    ''' </summary>
    Public Class ExpressionPreviewPanel

        Inherits PanelOwnerDraw

        Implements IPreviewPanel

        Private tb As ExpressionTextBoxSugControls

        Public Overloads ReadOnly Property Right As Integer Implements IPreviewPanel.Right
            Get
                Return MyBase.Right
            End Get
        End Property

        Public Overloads Property Visible As Boolean Implements IPreviewPanel.Visible
            Get
                Return MyBase.Visible
            End Get
            Set(value As Boolean)
                MyBase.Visible = value
            End Set
        End Property

        Public Overloads Sub Hide() Implements IPreviewPanel.Hide
            MyBase.Hide()
        End Sub

        Public Sub New(tb As ExpressionTextBoxSugControls)
            MyBase.New()
            Me.tb = tb
            Me.ClientSize = New Size(300, 150)
            Me.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
        End Sub

        ''' <summary>
        ''' Sends every pre-processed message to the editor, so focus on the preview does not take
        ''' keys away from it.
        ''' </summary>
        Public Overrides Function PreProcessMessage(ByRef m As Windows.Forms.Message) As Boolean Implements IPreviewPanel.PreProcessMessage
            Return tb.PreProcessMessage(m)
        End Function

        ''' <summary>
        ''' Lays out the expression in the editor's font, sizes the panel to fit with at least 10 by
        ''' 10 pixels, and aligns its bottom edge with the top of the text box. It then clears the
        ''' panel to the editor's background and draws the expression with the editor's text
        ''' rendering hint. Example: an expression of 120 by 8 gives a panel of 120 by 10.
        ''' </summary>
        Public Sub UpdatePosition() Implements IPreviewPanel.UpdatePosition

            ' Creates the handle before the panel's Graphics is used for layout and drawing.
            If Not Me.IsHandleCreated Then Me.CreateHandle()
            tb.MathExpression.SetFont(tb.Font.FontFamily, tb.Font.Size)
            tb.MathExpression.Layout(Me.Graphics)
            Dim s = tb.MathExpression.Size
            s.Width = Math.Max(s.Width, 10)
            s.Height = Math.Max(s.Height, 10)

            Dim loc = tb.suggestionHost.PointToClient(tb.PointToScreen(New Point(0, 0)))
            loc.Y = loc.Y - s.Height

            Me.SetBounds(loc.X, loc.Y, s.Width, s.Height)

            Me.Graphics.Clear(tb.BackColor)
            Me.Graphics.TextRenderingHint = tb.Graphics.TextRenderingHint
            ' Drawn at the ascent so the baseline sits that far below the panel's top edge.
            tb.MathExpression.Draw(Me.Graphics, New PointF(0, tb.MathExpression.Ascent), tb.ForeColor)
            Render()
        End Sub

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            Select Case CType(m.Msg, WM_MessageEnum)
                ' Render runs before the default handling of paint and erase messages, so the
                ' drawn expression is put back after an invalidation.
                Case WM_MessageEnum.Paint, WM_MessageEnum.EraseBkgnd
                    Render()
                    MyBase.WndProc(m)
                Case WM_MessageEnum.MouseWheel
                    If Not ControlExtensions.PreProcessMouseWheelMsg(Me, m) Then
                        Me.Focus()
                        MyBase.WndProc(m)
                    End If
                Case Else
                    MyBase.WndProc(m)
            End Select
        End Sub

    End Class

    ''' <summary>
    ''' Owner-drawn completion list placed below the text box. Each row shows a suggestion's text
    ''' and icon, and a double-click inserts the selected suggestion.
    ''' </summary>
    Class SuggestionListBoxClass

        Inherits System.Windows.Forms.ListBox

        Implements ISuggestionListBox


        Friend stringFormat As StringFormat
        Private tb As ExpressionTextBoxSugControls

        ''' <summary>
        ''' Relies on every item being an EditingSuggestion, which SetSuggestions ensures.
        ''' </summary>
        Public ReadOnly Property SelectedSuggestion As EditingSuggestion Implements ISuggestionListBox.SelectedSuggestion
            Get
                Return SelectedItem
            End Get
        End Property

        Public Overloads Property Visible As Boolean Implements ISuggestionListBox.Visible
            Get
                Return MyBase.Visible
            End Get
            Set(value As Boolean)
                MyBase.Visible = value
            End Set
        End Property

        Public Overloads Sub Clear() Implements ISuggestionListBox.Clear
            Me.Items.Clear()
        End Sub

        Public Overloads Sub Hide() Implements ISuggestionListBox.Hide
            MyBase.Hide()
        End Sub

        ''' <summary>
        ''' Treats Tab as an input key so the list receives it instead of focus moving to the next
        ''' control.
        ''' </summary>
        Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
            If keyData = Keys.Tab Then
                Return True
            End If
            Return MyBase.IsInputKey(keyData)
        End Function

        Public Sub New(tb As ExpressionTextBoxSugControls)
            MyBase.New()
            Me.tb = tb
            stringFormat = New StringFormat()
            With stringFormat
                .FormatFlags = StringFormatFlags.NoWrap
                .Alignment = StringAlignment.Near
                .LineAlignment = StringAlignment.Center
                .Trimming = StringTrimming.EllipsisCharacter
            End With
            Me.Font = New Font("Microsoft Sans Serif", 9.75, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            Me.IntegralHeight = False
            Me.Width = 200
            Me.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
            Me.Cursor = System.Windows.Forms.Cursors.Arrow
            ' Rows are 24 pixels high; OnDrawItem and UpdatePosition both depend on this value.
            Me.ItemHeight = 24
        End Sub

        ''' <summary>
        ''' Selected rows are filled with the back color brightened by 20. The text is drawn on one
        ''' line, left aligned, centered vertically and cut off with an ellipsis. The icon sits 20
        ''' pixels from the right edge and is centered vertically: a 16 pixel icon in a 24 pixel row
        ''' gets an offset of 4.
        ''' </summary>
        Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
            If (e.State And DrawItemState.Selected) <> 0 Then
                Using b = New SolidBrush(e.BackColor.ShiftLuminescence(20))
                    e.Graphics.FillRectangle(b, e.Bounds)
                End Using
            Else
                e.DrawBackground()
            End If
            If (e.State And DrawItemState.Focus) <> 0 Then
                e.DrawFocusRectangle()
            End If
            If (e.Index <> -1) Then
                ' The draw can arrive for an index that no longer exists after the items were
                ' replaced.
                If e.Index > Items.Count - 1 Then Exit Sub
                Dim f = CType(Items(e.Index), EditingSuggestion)
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                Using textBrush = New SolidBrush(e.ForeColor)
                    e.Graphics.DrawString(f.Text, e.Font, textBrush, e.Bounds, stringFormat)
                End Using
                Dim drawPos = e.Bounds.Location
                drawPos.X = e.Bounds.Right - 20
                drawPos.Y += (e.Bounds.Height - f.Icon.Height) / 2
                e.Graphics.DrawImage(f.Icon, drawPos)
            End If
        End Sub

        Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
            tb.InsertSuggestion()
            MyBase.OnMouseDoubleClick(e)
        End Sub

        ''' <summary>
        ''' For key downs from another window, Up/Down move the selection in the list while the
        ''' caret stays in the editor. At the first or last item the key is consumed and nothing
        ''' moves. Otherwise the list takes focus and a copy of the message, with the list's handle,
        ''' goes to its own WndProc, so it moves the same way as native navigation. All other
        ''' messages go to the editor.
        ''' </summary>
        Public Overrides Function PreProcessMessage(ByRef m As Windows.Forms.Message) As Boolean Implements ISuggestionListBox.PreProcessMessage
            Dim msg = CType(m.Msg, WM_MessageEnum)
            If m.HWnd <> Me.Handle AndAlso msg = WM_MessageEnum.KeyDown Then
                Dim key = CType(CInt(m.WParam), Keys)
                Select Case key
                    Case Keys.Up, Keys.Down
                        If (key = Keys.Up AndAlso SelectedIndex = 0) OrElse (key = Keys.Down AndAlso SelectedIndex = Items.Count - 1) Then Return True
                        If Not Me.Focused Then Me.Focus()
                        Dim m2 As New Message
                        m2.HWnd = New IntPtr(Me.Handle.ToInt64)
                        m2.Msg = m.Msg
                        m2.LParam = m.LParam
                        m2.WParam = m.WParam
                        WndProc(m2)
                        Return True
                    Case Keys.Right
                        Return tb.PreProcessMessage(m)
                End Select
                Return tb.PreProcessMessage(m)
            End If
            Return tb.PreProcessMessage(m)
        End Function

        ''' <summary>
        ''' Replaces the items, selects the first one and moves the list. Needs at least one
        ''' suggestion, because ListBox throws when index 0 is selected in an empty list.
        ''' </summary>
        Public Sub SetSuggestions(suggestions() As EditingSuggestion) Implements ISuggestionListBox.SetSuggestions
            Items.Clear()
            Items.AddRange(suggestions)
            SelectedIndex = 0
            UpdatePosition()
        End Sub

        ''' <summary>
        ''' Places the list just below the text box, under the start of the highlighted word. The
        ''' height allows for one row more than the item count and is capped at 300: 5 items give 24
        ''' × 6 = 144, and 20 items would give 504, cut to 300.
        ''' </summary>
        Public Sub UpdatePosition() Implements ISuggestionListBox.UpdatePosition
            With tb.GetCharLayoutArea(Math.Min(tb.highlightedWordStart, tb.TextLength))
                Dim loc = tb.suggestionHost.PointToClient(tb.PointToScreen(New Point(.Left, tb.Height)))
                Me.Invalidate()
                Me.SetBounds(loc.X, loc.Y, Me.Width, Math.Min(ItemHeight * (Items.Count + 1), 300))
                Me.Refresh()
            End With
        End Sub

        ''' <summary>
        ''' Handles key downs while the list has focus. Left/Right hand focus back to the editor and
        ''' are not passed to the ListBox. Up on the first item and Down on the last are offered to
        ''' the editor, and the list handles them only if the editor does not. Any other key goes to
        ''' the editor first.
        ''' </summary>
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

            Select Case CType(m.Msg, WM_MessageEnum)
                Case WM_MessageEnum.KeyDown
                    Select Case CType(CInt(m.WParam), Keys)
                        Case Keys.Left, Keys.Right
                            tb.Focus()
                        Case Keys.Up
                            If SelectedIndex = 0 AndAlso tb.PreProcessMessage(m) Then Exit Sub
                            MyBase.WndProc(m)
                        Case Keys.Down
                            If SelectedIndex = Items.Count - 1 AndAlso tb.PreProcessMessage(m) Then Exit Sub
                            MyBase.WndProc(m)
                        Case Else
                            If Not tb.PreProcessMessage(m) Then MyBase.WndProc(m)
                    End Select
                Case Else
                    MyBase.WndProc(m)
            End Select

        End Sub

    End Class

    Private lFunctionPanel As FunctionPanelClass
    Private hasFocus As Boolean
    ''' <summary>
    ''' Screen location at the last repositioning; Refresh compares against it to tell whether the
    ''' editor has moved.
    ''' </summary>
    Private oldScreenLoc As PointF
    Private lPreviewPanel As ExpressionPreviewPanel
    ''' <summary>
    ''' Container that holds the three popups. All their positions are worked out in its client
    ''' coordinates.
    ''' </summary>
    Private suggestionHost As Control
    Private lSuggestionListBox As SuggestionListBoxClass

    Public Overrides ReadOnly Property FunctionPanel As IFunctionPanel
        Get
            Return lFunctionPanel
        End Get
    End Property

    Public Overrides ReadOnly Property PreviewPanel As IPreviewPanel
        Get
            Return lPreviewPanel
        End Get
    End Property

    ''' <summary>
    ''' The preview appears only in AsMathExpressionPlain mode and only when there is text. The
    ''' other popups are placed again afterwards because the function panel's X depends on whether
    ''' the preview is visible.
    ''' </summary>
    Public Overrides Property RenderMode As TextRenderer.RenderModeEnum
        Get
            Return MyBase.RenderMode
        End Get
        Set(value As TextRenderer.RenderModeEnum)
            MyBase.RenderMode = value
            If RenderMode = TextRenderer.RenderModeEnum.AsMathExpressionPlain Then
                If TextLength > 0 Then
                    lPreviewPanel.UpdatePosition()
                    lPreviewPanel.Show()
                End If
            Else
                lPreviewPanel.Hide()
            End If
            If lFunctionPanel.Visible Then lFunctionPanel.UpdatePosition()
            If lSuggestionListBox.Visible Then lSuggestionListBox.UpdatePosition()
        End Set
    End Property

    Public Overrides ReadOnly Property SuggestionListBox As ISuggestionListBox
        Get
            Return lSuggestionListBox
        End Get
    End Property

    ''' <summary>
    ''' The popups are children of suggestionHost, not of this control, so they are removed from it
    ''' and disposed here.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        suggestionHost.Controls.Remove(lSuggestionListBox)
        suggestionHost.Controls.Remove(lFunctionPanel)
        suggestionHost.Controls.Remove(lPreviewPanel)
        lPreviewPanel.Dispose()
        lSuggestionListBox.Dispose()
        lFunctionPanel.Dispose()
        RemoveHandler lFunctionPanel.CurrentFunctionChanged, AddressOf FunctionPanel_CurrentFunctionChanged
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Switching overloads can change which suggestions fit, so the suggestions are refreshed
    ''' unless they are suppressed.
    ''' </summary>
    Private Sub FunctionPanel_CurrentFunctionChanged(sender As Object, e As EventArgs)
        If Not SuppressSuggestions Then UpdateSuggestions()
    End Sub

    ''' <summary>
    ''' Creates the three popups hidden, each holding a reference back to this editor, and
    ''' subscribes to changes of the selected overload.
    ''' </summary>
    Protected Overrides Sub Init(renderPlain As Boolean)
        MyBase.Init(renderPlain)

        lSuggestionListBox = New SuggestionListBoxClass(Me)

        lSuggestionListBox.Font = New Font("Microsoft Sans Serif", 9.75, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        lSuggestionListBox.Name = "SuggestionListBox"
        lSuggestionListBox.Visible = False

        lFunctionPanel = New FunctionPanelClass(Me)
        lFunctionPanel.Name = "FunctionPanel"
        lFunctionPanel.Visible = False

        lPreviewPanel = New ExpressionPreviewPanel(Me)
        lPreviewPanel.Visible = False

        AddHandler lFunctionPanel.CurrentFunctionChanged, AddressOf FunctionPanel_CurrentFunctionChanged
    End Sub

    ''' <summary>
    ''' Expects Init to have created the three popups before they are added to the host here.
    ''' </summary>
    Sub New(suggestionHost As Control)
        MyBase.New(False)
        Me.suggestionHost = suggestionHost
        Me.suggestionHost.Controls.Add(lSuggestionListBox)
        Me.suggestionHost.Controls.Add(lFunctionPanel)
        Me.suggestionHost.Controls.Add(lPreviewPanel)
    End Sub

    Sub New(suggestionHost As Control, renderPlain As Boolean)
        MyBase.New(renderPlain)
        Me.suggestionHost = suggestionHost
        Me.suggestionHost.Controls.Add(lSuggestionListBox)
        Me.suggestionHost.Controls.Add(lFunctionPanel)
        Me.suggestionHost.Controls.Add(lPreviewPanel)
    End Sub

    ''' <summary>
    ''' On focus, shows the preview if the mode and text call for it and it is not already showing.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(e As System.EventArgs)
        MyBase.OnGotFocus(e)
        If RenderMode = TextRenderer.RenderModeEnum.AsMathExpressionPlain Then
            If TextLength > 0 Then
                If Not lPreviewPanel.Visible Then
                    lPreviewPanel.UpdatePosition()
                    lPreviewPanel.Show()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the preview in step with typing while focused: it is hidden when the text becomes
    ''' empty and redrawn otherwise. When it first appears, focus goes back to the editor and the
    ''' preview is laid out again now that it is visible.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(e As TextChangeEventArgs)
        MyBase.OnTextChanged(e)

        If Me.Focused AndAlso RenderMode = TextRenderer.RenderModeEnum.AsMathExpressionPlain Then
            If TextLength = 0 Then
                If lPreviewPanel.Visible Then lPreviewPanel.Hide()
            Else
                lPreviewPanel.UpdatePosition()

                If Not lPreviewPanel.Visible Then
                    lPreviewPanel.Show()
                    Me.Focus()
                    lPreviewPanel.UpdatePosition()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Moves the visible popups only when the squared distance from the last recorded screen
    ''' position is above 0.1, so a one pixel move (1 &gt; 0.1) triggers it but an unmoved control
    ''' does not.
    ''' </summary>
    Public Overrides Sub Refresh()
        MyBase.Refresh()
        Dim scloc = Me.PointToScreen(Me.Location)
        If (scloc.X - oldScreenLoc.X) ^ 2 + (scloc.Y - oldScreenLoc.Y) ^ 2 > 0.1 Then
            If lPreviewPanel.Visible Then lPreviewPanel.UpdatePosition()
            If lFunctionPanel.Visible Then lFunctionPanel.UpdatePosition()
            If lSuggestionListBox.Visible Then lSuggestionListBox.UpdatePosition()
            oldScreenLoc = scloc
        End If
    End Sub

    ''' <summary>
    ''' The function panel and the suggestion list are shown or hidden independently, each according
    ''' to its own flag. When there is neither a function nor a suggestion, both are hidden but the
    ''' list's items are kept.
    ''' </summary>
    Protected Overrides Sub UpdateSuggestionPanelsInternal()
        If HasFunctionOrSuggestion Then
            If HasFunction Then
                lFunctionPanel.SetFunction(CurrentSuggestionArgs)
                If Not lFunctionPanel.Visible Then lFunctionPanel.Show()
            Else
                If lFunctionPanel.Visible Then lFunctionPanel.Hide()
            End If
            If HasSuggestion Then
                lSuggestionListBox.SetSuggestions(CurrentSuggestionArgs.Suggestions)
                If Not lSuggestionListBox.Visible Then lSuggestionListBox.Show()
            Else
                If lSuggestionListBox.Visible Then lSuggestionListBox.Hide()
                lSuggestionListBox.Clear()
            End If
        Else
            If lFunctionPanel.Visible Then lFunctionPanel.Hide()
            If lSuggestionListBox.Visible Then lSuggestionListBox.Hide()
        End If
    End Sub

    ''' <summary>
    ''' A double-click selects the highlighted word when there is one. A start or length of -1 means
    ''' there is none, and the default double-click handling runs instead.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case CType(m.Msg, WM_MessageEnum)
            Case WM_MessageEnum.LeftButtonDoubleClick
                If Me.highlightedWordStart = -1 OrElse Me.highlightedWordLength = -1 Then
                    MyBase.WndProc(m)
                Else
                    SetSelectionInternal(Me.highlightedWordStart, Me.highlightedWordLength)
                End If
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    End Class

End Namespace
