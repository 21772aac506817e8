' Provides a single-line text box that keeps the last accepted text in lOldText and either accepts
' or reverts each change. A change made through Text, ForceValidate, the Enter key or the
' framework's focus validation runs OnValidating, which raises the Validating event with the old
' and new text. On a cancel, an error icon and a pink background appear and OnNotValidated may
' restore lOldText; otherwise OnValidated stores the new text and clears the error. Escape reverts
' unaccepted text, and SetTextWithoutValidation replaces both the text and lOldText without
' validating. Subclasses override the On methods to parse and reformat the text.
Imports System.ComponentModel

''' <summary>
''' Creates a textbox that automatically offers revert capability and throws events
''' when the entry has been updated.
''' </summary>
''' <remarks></remarks>
Public Class ValidatingTextBox
    Inherits MainClassLibrary.TeBo

    ''' <summary>
    ''' Owned by this box and disposed with it. SetError and ClearError drive its icon together with
    ''' the background colour.
    ''' </summary>
    Private errorProvider As New System.Windows.Forms.ErrorProvider

    Private ignoreNextChar As Boolean

    ''' <summary>
    ''' Set by PreProcessMessage when Enter is rejected, and cleared by the next Enter in WndProc.
    ''' </summary>
    Private enterRejected As Boolean

    ''' <summary>
    ''' The last accepted text. The comparisons that decide whether to validate, revert or clear the
    ''' error are made against it.
    ''' </summary>
    Protected lOldText As String
    ''' <summary>
    ''' Raised when error occurrs resulting in a revert operation.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event NotValidated As EventHandler
    Public Event Validating As ValidatingEventHandler

    Public Property ErrorBlinkRate() As Integer
        Get
            Return errorProvider.BlinkRate
        End Get
        Set(ByVal value As Integer)
            errorProvider.BlinkRate = value
        End Set
    End Property

    Public Property ErrorBlinkStyle() As ErrorBlinkStyle
        Get
            Return errorProvider.BlinkStyle
        End Get
        Set(ByVal value As ErrorBlinkStyle)
            errorProvider.BlinkStyle = value
        End Set
    End Property

    ''' <summary>
    ''' Retrieves or sets the text of the control.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks> Offers validation and revert options. </remarks>
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            ' Assigning the text already shown does nothing, not even clearing an error.
            If value = MyBase.Text Then Exit Property
            MyBase.Text = value
            ' Returning to the accepted text needs no validation, and any error shown for an
            ' earlier entry is cleared.
            If MyBase.Text = lOldText Then
                ClearError()
                Exit Property
            End If
            If CausesValidation Then
                Dim e As New CancelEventArgs()
                OnValidating(e)
                If e.Cancel Then
                    OnNotValidated(e)
                Else
                    OnValidated(e)
                End If
            Else
                ' With validation off, each assignment is accepted at once.
                lOldText = MyBase.Text
            End If
        End Set
    End Property

    Protected Sub ClearError()
        errorProvider.Clear()
        Me.BackColor = Color.White
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
        errorProvider.Dispose()
    End Sub

    ''' <summary>
    ''' Runs the same accept-or-revert sequence as the Text setter on the text already in the box,
    ''' such as text typed but not yet validated.
    ''' </summary>
    Public Sub ForceValidate()
        If Text = lOldText Then
            ClearError()
            Exit Sub
        End If
        If CausesValidation Then
            Dim e As New CancelEventArgs()
            OnValidating(e)
            If e.Cancel Then
                OnNotValidated(e)
            Else
                OnValidated(e)
            End If
        Else
            lOldText = MyBase.Text
        End If


    End Sub

    Public Sub New()
        Multiline = False
        WrapText = False
        LayoutMargin = 1
        ' The box is one line high (font height plus 8), so the text gets no top margin.
        textObject.AddMarginY = False
        Font = New System.Drawing.Font("Courier New", 8.5F)
    End Sub
    ''' <summary>
    ''' Called when the text is reverted.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnNotValidated(ByVal e As EventArgs)
        ' MyBase.Text bypasses the overridden setter, so restoring the old text does not start
        ' another validation.
        MyBase.Text = lOldText
        RaiseEvent NotValidated(Me, e)
    End Sub

    Protected Overrides Sub OnParentChanged(e As EventArgs)

        MyBase.OnParentChanged(e)
    End Sub

    Protected Overrides Sub OnValidated(ByVal e As EventArgs)
        ClearError()
        Me.BackColor = Color.White
        ' The base OnValidated, and with it the Validated event, runs only when the text actually
        ' changed.
        If Text <> lOldText Then
            lOldText = Text
        Else
            Exit Sub
        End If
        MyBase.OnValidated(e)
    End Sub


    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        ' The base OnValidating is not called, so the outcome is decided only by handlers of the
        ' Validating event declared in this class.
        RaiseValidatingEvent(e)
    End Sub

    Public Overrides Function PreProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean
        If CausesValidation = False Then Return MyBase.PreProcessMessage(m)
        Dim messageType As WM_MessageEnum = m.Msg
        Select Case messageType
            Case WM_MessageEnum.KeyDown
                Dim keyPressed As Keys = m.WParam
                Select Case keyPressed
                    Case Keys.Escape
                        ' Escape reverts only unaccepted text and then reports the key as handled.
                        ' When nothing is pending, the key goes on to the base processing.
                        If Text <> lOldText Then
                            OnNotValidated(New EventArgs)
                            ClearError()
                            Return True
                        End If
                    Case Keys.Enter
                        ' WndProc also handles Enter; once this pass accepts the text it equals
                        ' lOldText, so a later pass only clears the error. A rejected entry is
                        ' flagged so WndProc does not validate the same keystroke again.
                        Dim e As New CancelEventArgs()
                        OnValidating(e)
                        If Not e.Cancel Then OnValidated(e)
                        enterRejected = e.Cancel
                        Return MyBase.PreProcessMessage(m)
                End Select
        End Select
        Return MyBase.PreProcessMessage(m)
    End Function

    Protected Sub RaiseValidatingEvent(ByVal e As System.ComponentModel.CancelEventArgs)
        ' Unchanged text raises nothing and leaves Cancel as it was.
        If Text = lOldText Then Exit Sub
        Dim args As New ValidatingEventArgs(lOldText, Text)
        RaiseEvent Validating(Me, args)
        ' Handlers reject by setting Cancel. Their Message becomes the error text, and an empty
        ' one is shown as "Invalid entry.".
        e.Cancel = args.Cancel
        If args.Cancel Then SetError(args.Message)
    End Sub
    ''' <summary>
    ''' Sets the text of the control without raising events or creating reversion data.
    ''' </summary>
    ''' <param name="text"></param>
    ''' <remarks></remarks>
    Public Overridable Sub SetTextWithoutValidation(ByVal text As String)
        MyBase.Text = text
        ' Updating lOldText too makes the new text count as accepted, so later comparisons do not
        ' treat it as a pending change.
        lOldText = text
        Me.ClearError()
    End Sub

    Protected Sub SetError(ByVal msg As String)
        If msg = "" Then msg = "Invalid entry."
        errorProvider.SetIconAlignment(Me, ErrorIconAlignment.MiddleLeft)
        errorProvider.SetError(Me, msg)
        Me.BackColor = Color.FromArgb(255, 246, 218, 218)
    End Sub

    Public Function ValidationPreview(ByVal txt As String, Optional ByRef msg As String = "") As Boolean
        ' Asks the Validating handlers about txt, with the current text as the old value, without
        ' changing the text, lOldText or the error display. Unlike RaiseValidatingEvent, it does
        ' not skip unchanged text.
        Dim args As New ValidatingEventArgs(Text, txt)
        RaiseEvent Validating(Me, args)
        If args.Cancel Then
            msg = args.Message
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary> Receives and interprets windows messages. </summary>
    ''' <param name="m"> The Windows <see cref="System.Windows.Forms.Message" /> to process.</param>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim messageType As WM_MessageEnum = m.Msg
        Select Case messageType
            Case WM_MessageEnum.KeyDown
                Dim keyPressed As Keys = m.WParam
                Select Case keyPressed
                    Case Keys.Enter
                        Dim alreadyRejected As Boolean = enterRejected
                        enterRejected = False
                        ' Exit Select leaves only the key Select, so Enter still reaches the base
                        ' WndProc below, whether it was validated or not.
                        If Multiline OrElse alreadyRejected Then Exit Select
                        If Text = lOldText Then
                            ClearError()
                        Else
                            Dim cancelEventArgs As New System.ComponentModel.CancelEventArgs()
                            OnValidating(cancelEventArgs)
                            If Not cancelEventArgs.Cancel Then OnValidated(cancelEventArgs)
                        End If
                        Exit Select
                End Select
                MyBase.WndProc(m)
            Case WM_MessageEnum.Char
                If Not ignoreNextChar Then
                    Debug.Print("ignore not chars, char processed")
                    MyBase.WndProc(m)
                End If
                ignoreNextChar = False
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
