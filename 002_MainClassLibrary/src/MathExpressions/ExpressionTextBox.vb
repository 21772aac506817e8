' A base text box for editing math expressions; subclasses supply the function, preview and
' suggestion panels. Each cursor move runs the same chain: SetCursorIndexInternal finds the
' bracket pair around the cursor, then UpdateSuggestions asks the MathExpression for editing
' suggestions. That chain copies the suggested word span into the highlight fields, recomputes
' HasFunction and HasSuggestion, lets the subclass refresh its panels, and repaints.
' PreProcessMessage routes keys: key-downs aimed at other windows are redirected into this box,
' Tab inserts the selected suggestion, Escape hides panels, arrows go to the panels, Ctrl+P
' switches render mode and Ctrl+V reshapes pasted text.
Imports System.Math
Imports MainClassLibrary.MathExpressions
Imports System.ComponentModel

Namespace MathExpressions
Public MustInherit Class ExpressionTextBox
    Inherits TeBo

    ''' <summary>
    ''' Translucent orange (alpha 50 of 255); OnDrawTemp fills it over the cell of each highlighted
    ''' bracket.
    ''' </summary>
    Private bracketBrush As New SolidBrush(Color.FromArgb(50, Color.Orange))
    Private lCurrentSuggestionArgs As SuggestionsFoundArgs
    Private lHasFunction As Boolean
    Private lHasSuggestion As Boolean
    Private highlightBrush As SolidBrush
    ''' <summary>
    ''' Text indices of the open and close bracket of the highlighted pair; both are -1 when no pair
    ''' is highlighted, and OnDrawTemp tests only element 0.
    ''' </summary>
    Private highlightedBracketIndices As Integer() = New Integer() {-1, -1}
    ''' <summary>
    ''' The three word fields are copied from the current suggestion args, and -1 means no word.
    ''' InsertSuggestion uses them to pick the span to replace, and a double-click selects start
    ''' plus length.
    ''' </summary>
    Friend highlightedWordLength As Integer = -1
    Friend highlightedWordSelectionLength As Integer = -1
    Friend highlightedWordStart As Integer = -1
    ''' <summary>
    ''' Only round and square brackets take part; bracketsMatch pairs them by kind.
    ''' </summary>
    Private Const leftBrackets As String = "(["
    Private Const rightBrackets As String = ")]"
    Private lSuppressSuggestions As Boolean

    ''' <summary>
    ''' HidePanels, PreProcessMessage and UpdateSuggestions use these panels without checking for
    ''' Nothing, so subclasses must return instances.
    ''' </summary>
    Public MustOverride ReadOnly Property FunctionPanel As IFunctionPanel
    Public MustOverride ReadOnly Property PreviewPanel As IPreviewPanel
    Public MustOverride ReadOnly Property SuggestionListBox As ISuggestionListBox
    ''' <summary>
    ''' Called by UpdateSuggestionPanels only after HasFunction and HasSuggestion are recomputed, so
    ''' overrides can read those flags to decide which panels to show.
    ''' </summary>
    Protected MustOverride Sub UpdateSuggestionPanelsInternal()

    Public ReadOnly Property CurrentSuggestionArgs As SuggestionsFoundArgs
        Get
            Return lCurrentSuggestionArgs
        End Get
    End Property

    Public ReadOnly Property HasFunction As Boolean
        Get
            Return lHasFunction
        End Get
    End Property
    Public ReadOnly Property HasFunctionOrSuggestion As Boolean
        Get
            Return lHasSuggestion OrElse lHasFunction
        End Get
    End Property
    Public ReadOnly Property HasSuggestion As Boolean
        Get
            Return lHasSuggestion
        End Get
    End Property

    ''' <summary>
    ''' Before the swap, the old expression is detached: editing is turned off and its expression
    ''' system is cleared. A new non-Nothing expression is marked as being edited, its layout is
    ''' invalidated and it is redrawn; assigning Nothing only detaches the old one.
    ''' </summary>
    Public Property MathExpression As MathExpression
        Get
            Return textRenderer.MathExpression
        End Get
        Set(value As MathExpression)
            If textRenderer.MathExpression IsNot Nothing Then
                textRenderer.MathExpression.IsUserEditing = False
                textRenderer.MathExpression.SetExpressionSystem(Nothing, ExpressionSystemMemberTypeEnum.None)
            End If

            textRenderer.MathExpression = value
            If textRenderer.MathExpression IsNot Nothing Then
                textRenderer.MathExpression.IsUserEditing = True
                TextRenderer.InvalidateLayout(textRenderer)
                Me.DrawInternal(True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Values other than the two math-expression modes are ignored, and assigning the current mode
    ''' does nothing.
    ''' </summary>
    Public Overrides Property RenderMode As TextRenderer.RenderModeEnum
        Get
            Return MyBase.RenderMode
        End Get
        Set(ByVal value As TextRenderer.RenderModeEnum)
            If value = RenderMode Then Return
            If value = TextRenderer.RenderModeEnum.AsMathExpression OrElse value = TextRenderer.RenderModeEnum.AsMathExpressionPlain Then
                MyBase.RenderMode = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Reading can return True even after False is assigned: that happens when there is no
    ''' expression or its runtime type is not assignable to MathExpression. The setter stores only
    ''' the explicit flag.
    ''' </summary>
    Public Property SuppressSuggestions As Boolean
        Get
            If lSuppressSuggestions Then Return True
            If textRenderer.MathExpression Is Nothing Then Return True
            If Not GetType(MathExpression).IsAssignableFrom(textRenderer.MathExpression.GetType) Then Return True
            Return False
        End Get
        Set(value As Boolean)
            lSuppressSuggestions = value
        End Set
    End Property

    ''' <summary>
    ''' "(" pairs only with ")" and "[" only with "]"; for example, "(" with "]" gives False.
    ''' </summary>
    Private Shared Function bracketsMatch(ByVal left As Char, ByVal right As Char) As Boolean
        If CStr(left) = "(" Then
            Return CStr(right) = ")"
        Else
            Return CStr(left) = "[" AndAlso CStr(right) = "]"
        End If
    End Function

    ''' <summary>
    ''' Clears only the word highlight; the bracket pair stays until the next cursor move.
    ''' </summary>
    Public Sub ClearHighlight()
        highlightedWordStart = -1
        highlightedWordSelectionLength = -1
        highlightedWordLength = -1
        Me.Refresh()
    End Sub

    Protected Overloads Overrides Sub Dispose(disposing As Boolean)
        bracketBrush.Dispose()
        highlightBrush.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Chooses the bracket character next to the cursor and scans for its partner, counting
    ''' nesting. The result goes into highlightedBracketIndices, or both entries stay -1.
    ''' </summary>
    Private Sub FindHighlightedBrackets()
        Dim lOldHighlightedBrackets As Integer() = highlightedBracketIndices.Clone
        Dim lChar As Char
        Dim lBracketCount As Byte

        ' Reset first so that every early return below leaves no bracket highlighted.
        highlightedBracketIndices(0) = -1
        highlightedBracketIndices(1) = -1

        If Text = "" Then Return
        ' Only works with no selection or a single selected character.
        If SelectionLength <> 0 AndAlso
           SelectionLength <> 1 Then Return
        If SelectedText = vbLf Then Return

        Dim lCharIndex As Integer
        ' With the cursor after the last character, the character to its left is tested.
        If CursorIndex = TextLength Then
            lCharIndex = CursorIndex - 1
        Else
            lCharIndex = CursorIndex
            lChar = Text(lCharIndex)
            ' If the character under the cursor is not a bracket, the one on its left is used
            ' instead, so a bracket the cursor has just passed is still matched. At index 0 the
            ' index stays put.
            If Not leftBrackets.Contains(lChar) AndAlso
               Not rightBrackets.Contains(lChar) Then
                If lCharIndex - 1 >= 0 Then
                    lCharIndex = lCharIndex - 1
                End If
            End If
        End If

        If TextRenderer.IsHiddenChar(textRenderer, lCharIndex) Then Return

        lChar = Text(lCharIndex)
        Dim lTextLength As Integer = TextLength

        ' Forward scan: each later opener of the same kind raises the depth, and each matching
        ' closer either ends the scan at depth 0 or lowers it. For "(a(b))" with the cursor at 0,
        ' the "(" at 2 gives depth 1, the ")" at 4 gives 0, and the ")" at 5 completes the pair
        ' {0, 5}.
        If leftBrackets.Contains(lChar) Then
            For I As Integer = lCharIndex + 1 To lTextLength - 1
                Dim lChar2 = Text(I)
                If lChar2 = lChar Then
                    lBracketCount += 1
                End If
                If rightBrackets.Contains(lChar2) AndAlso
                    bracketsMatch(lChar, lChar2) Then
                    If lBracketCount = 0 Then
                        highlightedBracketIndices(0) = lCharIndex
                        highlightedBracketIndices(1) = I
                        Exit For
                    Else : lBracketCount = lBracketCount - 1
                    End If
                End If
            Next
        ElseIf rightBrackets.Contains(lChar) Then
            ' Mirror of the forward scan: walks left from a closer, counting later closers of the
            ' same kind as nesting.
            For I As Integer = lCharIndex - 1 To 0 Step -1
                Dim lChar2 = Text(I)
                If lChar2 = lChar Then
                    lBracketCount += 1
                End If
                If leftBrackets.Contains(lChar2) AndAlso
                    bracketsMatch(lChar2, lChar) Then
                    If lBracketCount = 0 Then
                        highlightedBracketIndices(0) = I
                        highlightedBracketIndices(1) = lCharIndex
                        Exit For
                    Else : lBracketCount = lBracketCount - 1
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' When there are no args, the previous highlight values are kept.
    ''' </summary>
    Private Sub FindHighlightedSuggestions()
        If lCurrentSuggestionArgs IsNot Nothing Then
            highlightedWordStart = lCurrentSuggestionArgs.EditingWordStart
            highlightedWordSelectionLength = lCurrentSuggestionArgs.EditingWordSelectionLength
            highlightedWordLength = lCurrentSuggestionArgs.EditingWordLength
        End If
    End Sub

    ''' <summary>
    ''' Recomputes suggestions when the function panel changes its current function, unless
    ''' suggestions are suppressed.
    ''' </summary>
    Private Sub FunctionPanel_CurrentFunctionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not SuppressSuggestions Then
            UpdateSuggestions()
        End If
    End Sub

    ''' <summary>
    ''' The preview panel is hidden only in plain render mode; the other two are hidden only if they
    ''' are visible.
    ''' </summary>
    Public Overloads Sub HidePanels()
        If RenderMode = TextRenderer.RenderModeEnum.AsMathExpressionPlain Then
            PreviewPanel.Hide()
        End If
        If FunctionPanel.Visible Then
            FunctionPanel.Hide()
        End If
        If SuggestionListBox.Visible Then
            SuggestionListBox.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Shared by both constructors. It needs textRenderer to already hold an expression, because it
    ''' marks that expression as being edited.
    ''' </summary>
    Protected Overridable Overloads Sub Init(ByVal renderPlain As Boolean)
        Font = New Font("Times New Roman", 10, FontStyle.Regular, GraphicsUnit.Point)
        highlightBrush = New SolidBrush(Color.FromArgb(50, Color.Goldenrod))

        If renderPlain Then
            textRenderer.RenderMode = TextRenderer.RenderModeEnum.AsMathExpressionPlain
        Else
            textRenderer.RenderMode = TextRenderer.RenderModeEnum.AsMathExpression
        End If
        textRenderer.MathExpression.IsUserEditing = True
        Multiline = True
        WrapText = True
        AutoSize = True
        LayoutMargin = 10
        textObject.AddMarginXY = False
    End Sub
    ''' <summary>
    ''' Does nothing unless a word is highlighted, suggestions exist and args are present; the
    ''' selected suggestion's text then replaces the computed span.
    ''' </summary>
    Public Sub InsertSuggestion()
        If highlightedWordStart <> -1 Then
            If lHasSuggestion = False Then Return
            If lCurrentSuggestionArgs Is Nothing Then Return

            Dim lText As String

            Dim selectedSuggestion As EditingSuggestion = SuggestionListBox.SelectedSuggestion
            Dim wordStart As Integer
            Dim wordLength As Integer
            Dim lInsert As String = selectedSuggestion.Text
            Dim lRemove As String = ""
            Dim ls As String = ""
            lText = Text

            ' With empty text, wordStart and wordLength stay 0, so the suggestion is inserted at
            ' the start.
            If lText <> "" Then
                If lCurrentSuggestionArgs.ReplaceEditingWord Then
                    wordStart = highlightedWordStart
                    ' With a short selected part (3 or fewer characters), the span runs from the
                    ' word start to the larger of that length and the selection end. For example,
                    ' start 4, selection length 2 and SelectionEnd 7 give a length of max(2, 3) =
                    ' 3. Otherwise the whole word is replaced, clipped to the end of the text.
                    If highlightedWordSelectionLength <= 3 Then
                        wordLength = Max(highlightedWordSelectionLength,
                                         SelectionEnd - highlightedWordStart)
                    Else
                        wordLength = Min(highlightedWordLength,
                                         TextLength - highlightedWordStart)
                    End If
                Else
                    ' In this case nothing is replaced: the suggestion is inserted just after the
                    ' part of the word already typed.
                    wordStart = highlightedWordStart + highlightedWordSelectionLength
                    wordLength = 0
                End If
            End If

            ' Function suggestions get "(" appended, and a "(" already following the span is
            ' absorbed. For example, replacing "sin" in "sin(x)" with "sin(" also takes the old
            ' "(", leaving "sin(x)" rather than "sin((x)".
            If selectedSuggestion.SuggestionType = SuggestionTypeEnum.Function Then
                lInsert &= "("
                If wordStart + wordLength < TextLength AndAlso
                    CStr(lText(wordStart + wordLength)) = "(" Then
                    wordLength += 1
                End If
            End If

            ReplaceText(lInsert, wordStart, wordLength)

            ' Re-reads the highlight, repaints and takes focus, since Tab can arrive here through
            ' a key redirected from another window.
            FindHighlightedSuggestions()
            Me.Refresh()
            If Not Me.Focused Then Me.Focus()
        End If
    End Sub

    Public Sub New()
        Init(False)
    End Sub

    Public Sub New(ByVal renderPlain As Boolean)
        Init(renderPlain)
    End Sub

    ''' <summary>
    ''' Bracket cells are painted only on the AfterBuffer0 pass, with a saved layout and while
    ''' focused. Each index inside the text gets its layout rectangle filled. The word fields enter
    ''' the test, but only brackets are painted here, and the base is always called.
    ''' </summary>
    Protected Overrides Sub OnDrawTemp(ByVal e As PanelOwnerDrawDoubleBuffered.DrawTempEventArgs)
        If e.DrawEventItem <> PanelOwnerDrawDoubleBuffered.DrawEventItemEnum.AfterBuffer0 OrElse
            Not textRenderer.IsLayoutSaved OrElse
            Not Me.Focused Then
        Else
            If highlightedBracketIndices(0) >= 0 OrElse highlightedWordStart >= 0 OrElse highlightedWordLength >= 0 OrElse highlightedWordSelectionLength >= 0 Then
                If e.DrawEventItem = PanelOwnerDrawDoubleBuffered.DrawEventItemEnum.AfterBuffer0 Then
                    Dim g As Graphics = e.Graphics
                    If highlightedBracketIndices(0) >= 0 Then
                        Dim lChar As Char
                        For Each lCharIndex As Integer In highlightedBracketIndices
                            If lCharIndex < Text.Length Then
                                lChar = Text(lCharIndex)
                                Dim CharArea As RectangleF = GetCharLayoutArea(lCharIndex)
                                g.FillRectangle(bracketBrush, CharArea)
                            End If
                        Next
                    End If

                End If
            End If
        End If
        MyBase.OnDrawTemp(e)
    End Sub

    Protected Overrides Sub OnFontChanged(e As System.EventArgs)
        ' For example, a 10 pt font gives an AutoSizeWidth of 300.
        AutoSizeWidth = Font.SizeInPoints * 30
        MyBase.OnFontChanged(e)
    End Sub

    ''' <summary>
    ''' Every cursor move first updates the bracket match, then the suggestions and panels.
    ''' </summary>
    Protected Overrides Sub SetCursorIndexInternal(ByVal index As Integer)
        MyBase.SetCursorIndexInternal(index)
        FindHighlightedBrackets()
        If Not SuppressSuggestions Then
            UpdateSuggestions()
        End If
    End Sub

    Public Overrides Overloads Function PreProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return False
        Dim msg As WM_MessageEnum = CType(m.Msg, WM_MessageEnum)
        ' A key-down sent to another window, such as a panel, is handled here. Tab inserts the
        ' suggestion; any other key is copied with this box's handle, focus is taken, and the key
        ' is processed as if typed here. Returning False lets the original message continue.
        If m.HWnd <> Me.Handle AndAlso msg = WM_MessageEnum.KeyDown Then
            Dim lKey As Keys = CInt(m.WParam)

            If lHasSuggestion AndAlso SuggestionListBox.Visible Then
                If lKey = Keys.Tab Then
                    InsertSuggestion()
                    Return True
                End If
            End If

            Dim KeyMsg As New Message
            KeyMsg.HWnd = CType(Me.Handle.ToInt64, IntPtr)
            KeyMsg.Msg = m.Msg
            KeyMsg.LParam = m.LParam
            KeyMsg.WParam = m.WParam
            If Not Me.Focused Then
                Me.Focus()
            End If
            If PreProcessMessage(KeyMsg) Then Return True
            WndProc(KeyMsg)
            Return False
        End If

        If msg = WM_MessageEnum.KeyDown Then
            Dim lKey As Keys = CInt(m.WParam)

            Select Case lKey
                Case Keys.ShiftKey, Keys.ControlKey
                'do nothing
                Case Keys.Escape
                    If SuggestionListBox.Visible Then
                        SuggestionListBox.Hide()
                        Return True
                    ElseIf FunctionPanel.Visible Then
                        FunctionPanel.Hide()
                        Return True
                    End If
                ' While a list or panel is visible it gets first chance at the arrows, so they
                ' move through the entries instead of moving the cursor.
                Case Keys.Down, Keys.Up
                    If SuggestionListBox.Visible Then
                        If SuggestionListBox.PreProcessMessage(m) Then
                            Return True
                        End If
                    End If
                    If FunctionPanel.Visible Then
                        If FunctionPanel.PreProcessMessage(m) Then
                            Return True
                        End If
                    End If
                    Return MyBase.PreProcessMessage(m)
                Case Keys.Tab
                    If lHasSuggestion AndAlso SuggestionListBox.Visible Then
                        InsertSuggestion()
                        Return True
                    End If
                Case Keys.P
                    ' Ctrl+P toggles between the two math render modes.
                    If ModifierKeys And Keys.Control Then
                        If RenderMode = TextRenderer.RenderModeEnum.AsMathExpression Then
                            RenderMode = TextRenderer.RenderModeEnum.AsMathExpressionPlain
                        Else
                            RenderMode = TextRenderer.RenderModeEnum.AsMathExpression
                        End If
                        Return True
                    End If
                Case Keys.V
                    If ModifierKeys And Keys.Control Then
                        If Clipboard.ContainsText Then
                            Dim lIsMatrix As Boolean
                            Dim lText As String = Clipboard.GetText.Trim
                            ' Text is a matrix if it splits into more than one piece on tab, LF,
                            ' or CR/LF; vbCrLf.ToCharArray splits on CR or LF alone.
                            If lText.Split(vbTab.ToCharArray, StringSplitOptions.RemoveEmptyEntries).Length > 1 Then lIsMatrix = True
                            If lText.Split(vbLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries).Length > 1 Then lIsMatrix = True
                            If lText.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries).Length > 1 Then lIsMatrix = True

                            If lIsMatrix Then
                                ' In a matrix, commas are dropped, tabs become column separators
                                ' and line breaks become row separators, so "1<Tab>2<LF>3<Tab>4"
                                ' becomes "[1,2;3,4]".
                                lText = lText.Replace(",", "").Replace(vbTab, ",").Replace(vbCrLf, ";").Replace(vbLf, ";")
                                lText = "[" & lText & "]"
                            Else
                                ' A single value has line breaks and tabs stripped. If it contains
                                ' a comma and still parses as a Double under the current culture,
                                ' the commas are removed; "1,234" becomes "1234" where the comma
                                ' is a group separator.
                                lText = lText.Replace(vbCrLf, "").Replace(vbLf, "").Replace(vbTab, "")
                                Dim lVal As Double
                                If lText.Contains(",") AndAlso Double.TryParse(lText, lVal) Then
                                    lText = lText.Replace(",", "")
                                End If
                            End If
                            uiAddOrReplaceText(lText)
                            Return True
                        End If
                    End If
            End Select

            If MyBase.PreProcessMessage(m) Then
                Return True
            End If
        End If

        Return MyBase.PreProcessMessage(m)

    End Function

    ''' <summary>
    ''' Asks the expression for suggestions at the cursor for the function panel's current function,
    ''' stores the args, then updates the highlight, the panels and the display in that order.
    ''' </summary>
    Protected Sub UpdateSuggestions()
        Dim lOldMe As MathExpression = textRenderer.MathExpression
        lCurrentSuggestionArgs = lOldMe.RequestEditingSuggestions(CursorIndex, FunctionPanel.CurrentFunction)
        If lOldMe Is Nothing Then Return
        FindHighlightedSuggestions()

        UpdateSuggestionPanels()
        Me.Refresh()
    End Sub
    Public Sub UpdateSuggestionPanels()
        ' Without a parent, the flags are not recomputed and keep their previous values.
        If Parent Is Nothing Then Return
        ' A function is present when FunctionName is non-empty, and a suggestion when the
        ' Suggestions array has any entries.
        lHasFunction = (lCurrentSuggestionArgs IsNot Nothing AndAlso lCurrentSuggestionArgs.FunctionName <> "")
        lHasSuggestion = (lCurrentSuggestionArgs IsNot Nothing AndAlso lCurrentSuggestionArgs.Suggestions.Length > 0)
        UpdateSuggestionPanelsInternal()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim msg As WM_MessageEnum = CType(m.Msg, WM_MessageEnum)

        Select Case msg
            Case WM_MessageEnum.LeftButtonDoubleClick
                ' If a word is highlighted, a double-click selects that whole word, and the base
                ' handling is skipped.
                If highlightedWordStart = -1 OrElse highlightedWordLength = -1 Then
                    MyBase.WndProc(m)
                Else
                    SetSelectionInternal(highlightedWordStart, highlightedWordLength)
                End If

            Case WM_MessageEnum.KillFocus
                MyBase.WndProc(m)

            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub
End Class
End Namespace
