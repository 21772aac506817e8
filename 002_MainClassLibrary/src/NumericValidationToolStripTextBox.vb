' A ToolStrip text box that accepts numbers, checks typed text against NumericValidationRules and
' any Validating subscriber, and shows failures with a colour change, a tooltip and an icon.
' lOldText is the last accepted text, and every validation path compares against it, so unchanged
' text is never re-checked. Validation runs from the Text setter, from Enter and from losing
' focus. On success OnValidated commits the text. On failure the Text setter and lost focus both
' restore the old text, while Enter leaves the text and its error showing.
' SetNumberWithoutValidation writes formatted text and marks it accepted directly.
Imports System.ComponentModel

Public Class NumericValidationToolStripTextBox : Inherits ToolStripTextBox

    Public Event Validating As ValidatingEventHandler
    'KeyDown event
    Public Event KeyDown(sender As Object, e As KeyEventArgs)

    ''' <summary>
    ''' Colour and tooltip to restore when the error clears.
    ''' </summary>
    Private lDefaultForeColor As Color
    Private lDefaultToolTipText As String = ""
    Private lErrorForeColor As Color
    Private lErrorText As String = ""
    Private lFormat As String = ""

    ''' <summary>
    ''' Set when the current text has been accepted, and reset by every text change, so OnLostFocus
    ''' only validates text not yet checked.
    ''' </summary>
    Private validationUpdated As Boolean
    Protected lValidationRules As NumericValidationRules
    Protected lOldText As String

    <Category("Custom"), Description("Determines whether blank is allowed.")>
    Public Property AllowBlank As Boolean
        Get
            Return lValidationRules.AllowBlank
        End Get
        Set(value As Boolean)
            lValidationRules.AllowBlank = value
        End Set
    End Property

    <Category("Custom"), Description("True requires Text Value < Maximum; False, Text Value <= Maximum.")>
    Public Property ExclusiveMax As Boolean
        Get
            Return lValidationRules.ExclusiveMax
        End Get
        Set(value As Boolean)
            lValidationRules.ExclusiveMax = value
        End Set
    End Property

    <Category("Custom"), Description("True requires Text Value > Minimum; False, Text Value >= Minimum.")>
    Public Property ExclusiveMin As Boolean
        Get
            Return lValidationRules.ExclusiveMin
        End Get
        Set(value As Boolean)
            lValidationRules.ExclusiveMin = value
        End Set
    End Property

    Public Overloads Property ForeColor As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(value As Color)
            MyBase.ForeColor = value
            lDefaultForeColor = value
            ' The error colour is red unless red is already the normal colour, so an error always
            ' changes the colour.
            If lDefaultForeColor = Color.Red Then
                Me.lErrorForeColor = Color.Green
            Else
                Me.lErrorForeColor = Color.Red
            End If
        End Set
    End Property

    Public Property Format As String
        Get
            Return lFormat
        End Get
        Set(value As String)
            lFormat = value
        End Set
    End Property

    <Category("Custom"), Description("Maximum value allowed."), Bindable(True)>
    Public Property Maximum As Double
        Get
            Return lValidationRules.Maximum
        End Get
        Set(value As Double)
            lValidationRules.Maximum = value
            ' Keeps the number inside the new bound without raising validation, e.g. Number 15 and
            ' Maximum set to 10 gives Number 10 and text "10" when Format is empty.
            If Number > value Then SetNumberWithoutValidation(CDbl(value.ToString))
        End Set
    End Property

    <Category("Custom"), Description("Minimum value allowed."), Bindable(True)>
    Public Property Minimum As Double
        Get
            Return lValidationRules.Minimum
        End Get
        Set(value As Double)
            lValidationRules.Minimum = value
            If Number < value Then SetNumberWithoutValidation(CDbl(value.ToString))
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property Number As Double
        Get
            Return lValidationRules.Number
        End Get
    End Property

    ''' <summary>
    ''' Runs the same rules check as OnValidating but passes False instead of True, so callers can
    ''' test text before assigning it.
    ''' </summary>
    Public Function PreviewTextValidation(txt As String, Optional ByRef errMsg As String = "") As Boolean
        Return lValidationRules.ValidateText(txt, False, Nothing, errMsg)
    End Function

    Public Overloads Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            ' Assigning the current text again does nothing.
            If value = MyBase.Text Then Exit Property
            MyBase.Text = value
            If MyBase.Text = lOldText Then
                If lErrorText <> "" Then SetError("")
            Else
                ' With validation on, a rejected text is rolled back through OnNotValidated. With
                ' validation off, the text becomes the accepted text without any check.
                If CausesValidation() Then
                    Dim e As New CancelEventArgs
                    Me.OnValidating(e)
                    If e.Cancel Then
                        Me.OnNotValidated(e)
                    Else
                        Me.OnValidated(e)
                    End If
                Else
                    Me.lOldText = MyBase.Text
                End If
            End If
        End Set
    End Property

    Public Overloads Property ToolTipText As String
        Get
            Return MyBase.ToolTipText
        End Get
        Set(value As String)
            MyBase.ToolTipText = value
            lDefaultToolTipText = value
        End Set
    End Property

    <Category("Custom"), Description("Determines whether maximum and minimum range will be used.")>
    Public Property UseRange As UseRangeEnum
        Get
            Return lValidationRules.UseRange
        End Get
        Set(value As UseRangeEnum)
            lValidationRules.UseRange = value
        End Set
    End Property

    Protected Overridable Function GetFormattedText() As String
        If Format = "" Then
            Return Number.ToString
        ElseIf Format = "auto" Then
            ' "auto" takes its format string from Math1.NumberFormat for the current number.
            Return Number.ToString(Math1.NumberFormat(Number))
        Else
            Return Number.ToString(Format)
        End If
    End Function

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData
            ' Claiming Enter and Escape as input keys makes them reach OnKeyDown instead of being
            ' handled by the host first.
            Case Keys.Enter, Keys.Escape
                Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    Public Sub New()
        MyBase.New()
        lValidationRules = New NumericValidationRules
        lErrorForeColor = Color.Red
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Subscribers see every key before Enter handling, including Enter presses that return
        ' early.
        RaiseEvent KeyDown(Me, e)
        Select Case e.KeyCode
            Case Keys.Enter
                If Me.Multiline = False Then
                    ' Suppressing the key press keeps Enter from producing a character.
                    e.SuppressKeyPress = True
                    If MyBase.Text = Me.lOldText Then
                        If lErrorText <> "" Then Me.SetError("")
                        Exit Sub
                    Else
                        Dim v As New CancelEventArgs
                        Me.OnValidating(v)
                        ' A rejected Enter leaves the typed text and its error in place, unlike
                        ' OnLostFocus, which reverts.
                        If Not v.Cancel Then Me.OnValidated(e)
                    End If
                End If
        End Select
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overridable Sub OnNotValidated(e As EventArgs)
        MyBase.Text = Me.lOldText
        ' Resyncs Number with the restored text. If it does not parse, TryParse sets Number to 0.
        Double.TryParse(MyBase.Text, lValidationRules.Number)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If lErrorText <> "" Then
            ' The icon square sits at the right edge with side Height-2, e.g. Width 100 and Height
            ' 22 give x 76, y 1, 20 by 20.
            Dim r As New RectangleF(Me.Width - Me.Height - 2, 1, Me.Height - 2, Me.Height - 2)
            e.Graphics.DrawImage(My.Resources.Icon16_Error, r)
        End If
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        Me.validationUpdated = False
        MyBase.OnTextChanged(e)
    End Sub

    Protected Overrides Sub OnValidated(e As EventArgs)
        SetError("")
        ' Unchanged text clears the error but raises no Validated event.
        If MyBase.Text = lOldText Then Exit Sub
        lOldText = MyBase.Text
        Me.validationUpdated = True
        MyBase.OnValidated(e)
    End Sub

    Protected Overrides Sub OnValidating(e As CancelEventArgs)
        ' Unchanged text leaves e.Cancel False, so callers treat it as valid.
        If MyBase.Text = lOldText Then Exit Sub
        Dim msg As String = ""
        e.Cancel = Not lValidationRules.ValidateText(MyBase.Text, True, Nothing, msg)
        If Not e.Cancel Then
            ' The rules run first. The Validating event is raised only when they pass, and it
            ' gives the subscriber the old and new text plus a way to cancel with its own message.
            Dim ev As New ValidatingEventArgs(lOldText, MyBase.Text)
            RaiseEvent Validating(Me, ev)
            e.Cancel = ev.Cancel
            If e.Cancel Then
                Me.SetError(ev.Message)
            End If
        Else
            SetError(msg)
        End If
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        If Not Me.validationUpdated Then
            Dim v As New CancelEventArgs
            Me.OnValidating(v)
            If v.Cancel Then
                ' Focus loss rejects bad text quietly: the old text comes back and the error is
                ' cleared.
                MyBase.Text = Me.lOldText
                SetError("")
            Else
                Me.OnValidated(v)
            End If
        End If
        MyBase.OnLostFocus(e)
    End Sub

    Private Sub SetError(msg As String)
        If msg = "" Then
            lErrorText = ""
            MyBase.ToolTipText = lDefaultToolTipText
            MyBase.ForeColor = lDefaultForeColor
        Else
            lErrorText = msg
            MyBase.ForeColor = lErrorForeColor
            MyBase.ToolTipText = lErrorText
            ' Raising the hover event shows the error tooltip at once, without waiting for the
            ' mouse.
            MyBase.OnMouseHover(New EventArgs())
        End If
    End Sub

    Public Overridable Sub SetNumberWithoutValidation(number As Double)
        lValidationRules.Number = number
        Dim txt = GetFormattedText()
        MyBase.Text = txt
        ' Recording the text as accepted makes the next validation see no change.
        lOldText = txt
    End Sub

End Class
