' Turns a single-line TextBox into a command console: a prompt string stays at the start of the
' box, and whatever is typed after it is tracked as the response. Key messages are intercepted in
' PreProcessMessage, ProcessKeyMessage and WndProc. Raw key and focus messages are first offered
' to listeners through ProcessingMessage. Command keys (Enter, Space, Escape, Tab, function keys,
' Ctrl chords) become ConsoleEventArgs raised through CommandIssued. The flags ignoreNextCharMsg
' and isProcessingMsg carry state from a consumed KeyDown to the Char message that follows it, and
' block re-entry while handlers run; handled commands go onto a stack that WriteLog drains.
Imports System
Imports System.Drawing
Imports System.Windows.Forms

Imports MainClassLibrary


Public Class TextBoxConsole
    Inherits TextBox

    Private lIgnoreInput As Boolean
    ''' <summary>
    ''' Set when a KeyDown has been consumed, so that WndProc swallows the Char message Windows
    ''' generates for it and the key (for example the Space that issued a command) is not inserted
    ''' into the text.
    ''' </summary>
    Private ignoreNextCharMsg As Boolean
    ''' <summary>
    ''' True while ProcessingMessage handlers run from WndProc; key messages arriving in that window
    ''' are dropped.
    ''' </summary>
    Private isProcessingMsg As Boolean
    ''' <summary>
    ''' Thirty is only the initial capacity; the stack grows as needed, and WriteLog pops it newest
    ''' first.
    ''' </summary>
    Private log As New Stack(Of String)(30)
    Private lPrompt As String = ""
    ''' <summary>
    ''' Kept in step with the visible text by OnTextChanged.
    ''' </summary>
    Private lResponse As String


    Public Event CommandIssued(ByVal sender As Object, ByVal e As ConsoleEventArgs)
    Public Event ProcessingMessage(ByVal sender As Object, ByVal e As ConsoleMessageEventArgs)

    Public Property IgnoreInput() As Boolean
        Get
            Return lIgnoreInput
        End Get
        Set(ByVal Value As Boolean)
            lIgnoreInput = Value
        End Set
    End Property

    ''' <summary>
    ''' Always reports False, and any attempt to set it throws NotSupportedException; it hides the
    ''' base property only when accessed through this type.
    ''' </summary>
    Public Overloads Property Multiline() As Boolean
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
            Throw New NotSupportedException()
        End Set
    End Property

    ''' <summary>
    ''' Setting the prompt rewrites the box through RefreshPrompt, which discards any typed
    ''' response.
    ''' </summary>
    Public Property Prompt() As String
        Get
            Return lPrompt
        End Get
        Set(ByVal Value As String)
            lPrompt = Value
            RefreshPrompt()
        End Set
    End Property

    ''' <summary>
    ''' The setter changes only the field, not the visible text; ProcessWM_KeyDown writes it for
    ''' Ctrl chords before raising the command.
    ''' </summary>
    Public Property Response() As String
        Get
            Return lResponse
        End Get
        Set(ByVal Value As String)
            lResponse = Value
        End Set
    End Property

    ''' <summary>
    ''' Callers holding this type cannot assign Text; the class itself writes MyBase.Text so that
    ''' the prompt stays under its control.
    ''' </summary>
    Public Overloads ReadOnly Property Text() As String
        Get
            Return MyBase.Text
        End Get
    End Property

    ''' <summary>
    ''' Resets prompt, response and box together, and is what RefreshPrompt uses when the prompt is
    ''' empty.
    ''' </summary>
    Private Sub Clear()
        lResponse = ""
        lPrompt = ""
        MyBase.Text = ""
    End Sub

    ''' <summary>
    ''' Navigation keys are declined so that they are not handled as input, while Tab and Shift+Tab
    ''' are claimed so they reach ProcessWM_KeyDown instead of moving focus.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Down, Keys.Up, Keys.PageDown, Keys.PageUp
                Return False
            Case Keys.Tab
                Return True
            Case Keys.Shift Or Keys.Tab
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function


    Public Sub New(cp As CadPanel)
        ' Built-in shortcuts are turned off so that Ctrl+C and Ctrl+V are handled only by the code
        ' in PreProcessMessage.
        Me.ShortcutsEnabled = False
    End Sub


#Region "console"

    Protected Sub OnCommandIssued(ByVal e As ConsoleEventArgs)
        RaiseEvent CommandIssued(Me, e)
    End Sub

#End Region


    ''' <summary>
    ''' Response is the text after the prompt, which relies on the text never being shorter than the
    ''' prompt. For example, prompt "Line: " (6 chars) with text "Line: 10,20" gives "10,20".
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        If MyBase.Text.Length = lPrompt.Length Then
            lResponse = ""
        Else
            lResponse = MyBase.Text.Substring(lPrompt.Length)
        End If
        MyBase.OnTextChanged(e)
    End Sub

    Public Overrides Function PreProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean
        Dim msg As WM_MessageEnum = CType(m.Msg, WM_MessageEnum)

        ' Key messages aimed at another window are redirected here. Up, Down and Page keys are
        ' left alone. Shift, Ctrl and Escape are tried on the base preprocessing first. Any other
        ' key, or one the base did not consume, makes the box take focus and run a copy carrying
        ' its own handle through WndProc. Every key branch returns True.
        If Not m.HWnd = Me.Handle Then
            Select Case msg
                Case WM_MessageEnum.KeyDown, WM_MessageEnum.KeyUp, WM_MessageEnum.Char
                    Dim key As Keys = CType(m.WParam, Keys)

                    Dim skipCore As Boolean

                    Select Case key
                        Case Keys.Up, Keys.Down, Keys.PageDown, Keys.PageUp
                            Return False
                        Case Keys.ShiftKey, Keys.ControlKey, Keys.Escape
                            skipCore = Not MyBase.PreProcessMessage(m)
                        Case Else
                            skipCore = True
                    End Select

                    If skipCore Then
                        If Not Me.Focused Then
                            Me.Focus()
                        End If

                        Dim m2 As New Message()
                        m2.HWnd = Me.Handle.ToInt64
                        m2.Msg = m.Msg
                        m2.LParam = m.LParam
                        m2.WParam = m.WParam

                        Me.WndProc(m2)

                        Return True
                    End If

                    Return True
            End Select
        End If

        ' Ctrl chords are tried in order: listeners, the parent's shortcut handling, command
        ' processing, then copy and paste. ProcessWM_KeyDown turns any Ctrl chord into a command,
        ' so C and V are reached only when no handler marked that command Handled.
        If msg = WM_MessageEnum.KeyDown AndAlso Me.Focused Then
            Dim key As Keys = CType(m.WParam, Keys)
            If My.Computer.Keyboard.CtrlKeyDown Then
                If Not key = Keys.ControlKey Then
                    Dim eventArgs As New ConsoleMessageEventArgs(Me, m)
                    RaiseEvent ProcessingMessage(Me, eventArgs)
                    If eventArgs.Handled Then
                        Return True
                    End If

                    If Me.Parent.PreProcessMessage(m) Then
                        Return True
                    End If

                    If ProcessWM_KeyDown(m) Then
                        Me.ignoreNextCharMsg = False
                        Return True
                    End If

                    If key = Keys.C AndAlso Me.SelectionLength <> 0 Then
                        My.Computer.Clipboard.SetText(Me.SelectedText)
                        Return True
                    End If

                    If key = Keys.V AndAlso My.Computer.Clipboard.ContainsText AndAlso Me.SelectionStart <> -1 Then
                        ' A selection starting inside the prompt is clipped to begin at the prompt
                        ' end. With a 6-char prompt, a selection of start 2 and length 6 becomes
                        ' start 6, length max(0, 2+6-6)=2.
                        If Me.SelectionStart <= Me.lPrompt.Length Then
                            Me.SelectionLength = Math.Max(0, Me.SelectionStart + Me.SelectionLength - lPrompt.Length)
                            Me.SelectionStart = lPrompt.Length
                        End If

                        Dim selEnd As Integer = Me.SelectionStart + Me.SelectionLength
                        ' The selection is replaced with the clipboard text by rebuilding the
                        ' whole string; the caret is not repositioned afterwards.
                        MyBase.Text = Me.Text.Substring(0, Me.SelectionStart) + My.Computer.Clipboard.GetText + Me.Text.Substring(selEnd)
                        Return True
                    End If
                End If
            Else
                ' Without Ctrl, navigation keys skip preprocessing and go on to normal dispatch.
                Select Case key
                    Case Keys.Up, Keys.Down, Keys.PageDown, Keys.PageUp
                        Return False
                End Select
            End If
        ElseIf msg = WM_MessageEnum.SysKeyDown AndAlso Me.Focused Then
            Dim eventArgs As New ConsoleMessageEventArgs(Me, m)
            RaiseEvent ProcessingMessage(Me, eventArgs)
            If eventArgs.Handled Then
                Return True
            End If

            If ProcessWM_KeyDown(m) Then
                Me.ignoreNextCharMsg = False
                Return True
            End If
        ElseIf msg = WM_MessageEnum.SysKeyUp AndAlso Me.Focused Then
            Dim eventArgs As New ConsoleMessageEventArgs(Me, m)
            RaiseEvent ProcessingMessage(Me, eventArgs)
            If eventArgs.Handled Then
                Return True
            End If
        End If

        Return MyBase.PreProcessMessage(m)

    End Function


    ''' <summary>
    ''' Maps a key to a ConsoleControlEnum command and raises CommandIssued. Keys with no mapping,
    ''' and commands no handler marks Handled, fall back to base key processing. Delete counts only
    ''' when both prompt and text are empty.
    ''' </summary>
    Friend Function ProcessWM_KeyDown(ByRef m As Message) As Boolean
        Dim key As Keys = CType(m.WParam, Keys)

        Dim ctrlDown As Boolean = My.Computer.Keyboard.CtrlKeyDown
        Dim processKey As Boolean
        Dim shiftDown As Boolean = My.Computer.Keyboard.ShiftKeyDown

        Dim eventArgs As ConsoleEventArgs = Nothing

        If key = Keys.Escape Then
            eventArgs = New ConsoleEventArgs(Me.lPrompt, "", ConsoleControlEnum.Escape, key)
            processKey = True
            Me.ignoreNextCharMsg = True
        ElseIf (key >= Keys.F1) And (key <= Keys.F24) Then
            eventArgs = New ConsoleEventArgs(Me.lPrompt, "", ConsoleControlEnum.Function, key)
        ElseIf key = Keys.Tab Then
            eventArgs = New ConsoleEventArgs(Me.lPrompt, "", ConsoleControlEnum.Tab, key)
            Me.ignoreNextCharMsg = True
        ElseIf key = Keys.Delete AndAlso Me.lPrompt = "" AndAlso MyBase.Text = "" Then
            eventArgs = New ConsoleEventArgs(Me.lPrompt, "", ConsoleControlEnum.Delete, key)
        ElseIf key = Keys.Enter OrElse key = Keys.Return OrElse key = Keys.Space OrElse (ctrlDown AndAlso Not (key = Keys.ControlKey OrElse key = Keys.ShiftKey)) Then
            If ctrlDown Then
                If shiftDown Then
                    Response = "Shift+Control+" + key.ToString
                Else
                    Response = "Control+" + key.ToString
                End If
            End If
            eventArgs = New ConsoleEventArgs(Me.lPrompt, Response, ConsoleControlEnum.Enter, key)
            processKey = True
            Me.ignoreNextCharMsg = True
        End If

        If eventArgs Is Nothing Then
            Return MyBase.ProcessKeyMessage(m)
        End If

        OnCommandIssued(eventArgs)

        ' Only handled commands are logged. Escape and Enter-type commands then reset the box to
        ' the current prompt, which a handler may already have changed; Tab and function keys
        ' leave typed text in place.
        If eventArgs.Handled Then
            ' add command issued to log
            log.Push(eventArgs.ToString)

            If processKey Then
                RefreshPrompt()
            End If
            Return True
        End If

        Return MyBase.ProcessKeyMessage(m)
    End Function

    ''' <summary>
    ''' KeyDown is routed through command processing; every other key message gets default handling.
    ''' </summary>
    Protected Overrides Function ProcessKeyMessage(ByRef m As System.Windows.Forms.Message) As Boolean
        Dim msg As WM_MessageEnum = CType(m.Msg, WM_MessageEnum)

        Select Case msg
            Case WM_MessageEnum.KeyDown
                Return ProcessWM_KeyDown(m)
            Case Else
                Return MyBase.ProcessKeyMessage(m)
        End Select
    End Function

    ''' <summary>
    ''' Writing MyBase.Text raises OnTextChanged, which also recomputes the response as empty. The
    ''' caret is then placed right after the prompt.
    ''' </summary>
    Private Sub RefreshPrompt()
        If lPrompt = "" Then
            Me.Clear()
        Else
            lResponse = ""
            MyBase.Text = lPrompt
            MyBase.SelectionLength = 0
            Me.SelectionStart = lPrompt.Length
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim msg As WM_MessageEnum = CType(m.Msg, WM_MessageEnum)

        Select Case msg
            ' Paint and focus-loss messages pass straight through. SetFocus is offered to
            ' listeners first, and a handler can suppress the focus change by setting Handled.
            Case WM_MessageEnum.Paint, WM_MessageEnum.NCPaint, WM_MessageEnum.EraseBkgnd
                MyBase.WndProc(m)
            Case WM_MessageEnum.SetFocus
                Dim eventArgs As New ConsoleMessageEventArgs(Me, m)
                Me.isProcessingMsg = True
                RaiseEvent ProcessingMessage(Me, eventArgs)
                Me.isProcessingMsg = False
                If Not eventArgs.Handled Then
                    MyBase.WndProc(m)
                End If
            Case WM_MessageEnum.KillFocus
                MyBase.WndProc(m)
            Case WM_MessageEnum.KeyDown, WM_MessageEnum.KeyFirst, WM_MessageEnum.UniChar, WM_MessageEnum.KeyUp, WM_MessageEnum.Char
                ' Key messages are dropped while IgnoreInput is set, while a handler is running,
                ' or when they are the Char following a consumed KeyDown.
                If MyClass.lIgnoreInput Then Return

                If Me.isProcessingMsg Then Return

                If msg = WM_MessageEnum.Char AndAlso Me.ignoreNextCharMsg Then
                    Me.ignoreNextCharMsg = False
                    Return
                End If

                Dim eventArgs As New ConsoleMessageEventArgs(Me, m)
                Me.isProcessingMsg = True
                RaiseEvent ProcessingMessage(Me, eventArgs)
                Me.isProcessingMsg = False
                If Not eventArgs.Handled Then
                    Dim key As Keys = CType(m.WParam, Keys)
                    Dim skipMessage As Boolean
                    ' Protects the prompt on KeyDown. Home is replaced by moving the caret to the
                    ' prompt end; at or before the prompt end, Backspace and Left are blocked;
                    ' inside the prompt, everything except End and Right is blocked. For example,
                    ' with a 6-char prompt and the caret at 3, typing "a" moves the caret to 6.
                    ' The Char is not suppressed, so "a" is inserted there.
                    If msg = WM_MessageEnum.KeyDown Then
                        If key = Keys.Home Then
                            skipMessage = True
                            Me.ignoreNextCharMsg = True
                        End If
                        If Not skipMessage AndAlso Me.SelectionStart <= Me.lPrompt.Length Then
                            skipMessage = (key = Keys.Back OrElse key = Keys.Left)
                            Me.ignoreNextCharMsg = skipMessage
                        End If
                        If Not skipMessage AndAlso Me.SelectionStart < Me.lPrompt.Length Then
                            skipMessage = Not (key = Keys.End OrElse key = Keys.Right)
                            Me.ignoreNextCharMsg = False
                        End If
                        If skipMessage Then
                            Me.SelectionLength = 0
                            Me.SelectionStart = lPrompt.Length
                        Else
                            MyBase.WndProc(m)
                        End If
                    Else
                        MyBase.WndProc(m)
                    End If
                End If
                ' A listener can request that the next Char be swallowed even when it leaves the
                ' KeyDown unhandled.
                If eventArgs.IgnoreNextChar AndAlso msg = WM_MessageEnum.KeyDown Then
                    Me.ignoreNextCharMsg = True
                End If
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub


    ''' <summary>
    ''' Writes a header, then entries newest first. The log is empty afterwards, so a second call
    ''' writes only the header.
    ''' </summary>
    Public Sub WriteLog(sw As IO.StreamWriter)
        sw.WriteLine("Console log:")
        Do While log.Count > 0
            sw.WriteLine(log.Pop())
        Loop
    End Sub


End Class


''' <summary>
''' Carries one console command to CommandIssued handlers. Setting Handled decides whether the
''' console logs the command and resets the prompt.
''' </summary>
Public Class ConsoleEventArgs
    Inherits EventArgs

    Private lControl As ConsoleControlEnum
    Private lHandled As Boolean
    Private lCurrentPrompt As String
    Private lErrMsg As String
    Private lKeyData As Keys
    Private lResponse As String


    Public Property Control() As ConsoleControlEnum
        Get
            Return lControl
        End Get
        Set(ByVal Value As ConsoleControlEnum)
            lControl = Value
        End Set
    End Property

    Public Property ErrMsg() As String
        Get
            Return lErrMsg
        End Get
        Set(ByVal Value As String)
            lErrMsg = Value
        End Set
    End Property

    Public Property Handled() As Boolean
        Get
            Return lHandled
        End Get
        Set(ByVal Value As Boolean)
            lHandled = Value
        End Set
    End Property

    Public ReadOnly Property KeyData() As Keys
        Get
            Return lKeyData
        End Get
    End Property

    Public ReadOnly Property CurrentPrompt() As String
        Get
            Return lCurrentPrompt
        End Get
    End Property

    Public Sub New(ByVal currentprompt As String, ByVal response As String, ByVal command As ConsoleControlEnum, ByVal keydata As Keys)
        lCurrentPrompt = currentprompt
        lResponse = response
        lControl = command
        lKeyData = keydata
    End Sub

    Public Overloads Property Response() As String
        Get
            Return lResponse
        End Get
        Set(ByVal Value As String)
            lResponse = Value
        End Set
    End Property

    ''' <summary>
    ''' Produces the line pushed onto the console log, for example "Control: Enter CurrentPrompt:
    ''' Line:  Response: 10,20 ".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim retval As String = ""
        retval &= "Control: " & lControl.ToString & " "
        retval &= "CurrentPrompt: " & lCurrentPrompt.ToString & " "
        retval &= "Response: " & lResponse & " "
        Return retval
    End Function


End Class


''' <summary>
''' Lets ProcessingMessage handlers see a raw window message and answer through Handled and
''' IgnoreNextChar. Message is a structure, so handlers get a copy and changes to it do not reach
''' the console.
''' </summary>
Public Class ConsoleMessageEventArgs
    Inherits EventArgs

    Private lConsole As TextBoxConsole
    Private lHandled As Boolean
    Private lIgnoreNextChar As Boolean
    Private lMessage As Message


    Public ReadOnly Property Console() As TextBoxConsole
        Get
            Return lConsole
        End Get
    End Property

    Public Property Handled() As Boolean
        Get
            Return lHandled
        End Get
        Set(ByVal Value As Boolean)
            lHandled = Value
        End Set
    End Property

    Public Property IgnoreNextChar() As Boolean
        Get
            Return lIgnoreNextChar
        End Get
        Set(ByVal Value As Boolean)
            lIgnoreNextChar = Value
        End Set
    End Property

    Public ReadOnly Property Message() As Message
        Get
            Return lMessage
        End Get
    End Property

    Public Sub New(ByVal c As TextBoxConsole, ByVal m As Message)
        lConsole = c
        lMessage = m
    End Sub


End Class
