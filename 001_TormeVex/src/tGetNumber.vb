' Keyboard-only transactor that reads one number from the console, checks it with
' NumericValidationRules and returns it through ReturnValue. An empty Enter falls back to the
' default if one is set and fails otherwise, while Escape cancels. Each successful result becomes
' the new default. SetConsolePrompt shows that default in brackets and, when nested, puts the
' owner's prompt in front.
Imports MainClassLibrary

Public Class tGetNumber
    Inherits tTransactorFree

    Private lDefaultValue As Double
    ''' <summary>
    ''' hasDefault, not lDefaultValue, decides whether a default exists, so a default of 0 is still
    ''' offered. Setting DefaultValue turns it on and only ClearDefault turns it off.
    ''' </summary>
    Private hasDefault As Boolean

    Private lReturnValue As Double
    Private lValidationRules As New NumericValidationRules

    Public Property DefaultValue As Double
        Get
            Return lDefaultValue
        End Get
        Set(ByVal value As Double)
            lDefaultValue = value
            hasDefault = True
        End Set
    End Property
    Public ReadOnly Property ReturnValue As Double
        Get
            Return lReturnValue
        End Get
    End Property
    Public ReadOnly Property ValidationRules As NumericValidationRules
        Get
            Return lValidationRules
        End Get
    End Property

    Protected Overrides Sub CadPanelConsole_CommandIssued(ByVal sender As Object, ByVal e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                If e.Response = "" Then
                    If hasDefault Then
                        lReturnValue = lDefaultValue
                        EndTransaction(TransactorResultEnum.Successful, "")
                    Else
                        EndTransaction(TransactorResultEnum.Failed, "failed; no number was entered.")
                    End If
                    e.Handled = True
                Else
                    ' For invalid text the event is not marked handled and the transaction stays
                    ' open for another entry. e.ErrMsg is passed to ValidateText for its message.
                    If lValidationRules.ValidateText(e.Response, True, Nothing, e.ErrMsg) Then
                        lReturnValue = lValidationRules.Number
                        EndTransaction(TransactorResultEnum.Successful, "")
                        e.Handled = True
                    End If
                End If
            Case ConsoleControlEnum.Escape
                EndTransaction(TransactorResultEnum.Canceled, "canceled.")
        End Select
    End Sub
    Protected Overrides Sub CadPanel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            CadPanel.StatusMessage = lStatusMessage & "Expects keyboard input only"
        End If
    End Sub
    Public Sub ClearDefault()
        lDefaultValue = 0.0#
        hasDefault = False
    End Sub
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        If result = TransactorResultEnum.Successful Then
            ' Feeding the result back through the DefaultValue setter means the next prompt offers
            ' the last number. For example, entering 2.5 makes the next prompt end with " [2.5] ".
            DefaultValue = lReturnValue
        End If
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "GetNumber")
    End Sub
    Protected Overrides Sub SetConsolePrompt()
        Dim defStr As String
        If hasDefault Then
            defStr = " [" & lDefaultValue.ToString() & "] "
        Else
            defStr = ""
        End If
        If Owner Is Nothing Then
            CadPanel.ConsolePrompt = lConsolePrompt & defStr
        Else
            CadPanel.ConsolePrompt = Owner.ConsolePrompt & lConsolePrompt & defStr
        End If
    End Sub

End Class
