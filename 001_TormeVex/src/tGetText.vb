' Keyboard-only transactor that returns one line of console text as ReturnValue. Any non-empty
' input is accepted as typed. An empty Enter uses the default if one exists and fails otherwise,
' and Escape cancels. A successful result becomes the next default, which the prompt shows in
' brackets.
Imports MainClassLibrary

Public Class tGetText
    Inherits tTransactorFree

    Private lDefaultValue As String
    Private hasDefault As Boolean

    Private lReturnValue As String

    Public Property DefaultValue As String
        Get
            Return lDefaultValue
        End Get
        Set(ByVal value As String)
            lDefaultValue = value
            ' A default only counts when it contains a character other than a space. For example,
            ' "   " is stored but hasDefault stays False, so a later empty Enter fails. Only
            ' spaces are stripped for this test.
            hasDefault = (value IsNot Nothing) AndAlso (value <> "") AndAlso
                (value.Replace(" ", "") <> "")
        End Set
    End Property
    Public ReadOnly Property ReturnValue As String
        Get
            Return lReturnValue
        End Get
    End Property

    Public Overrides Sub BeginTransaction(ByVal e As TransactionArgs)
        MyBase.BeginTransaction(e)
    End Sub
    Protected Overrides Sub CadPanelConsole_CommandIssued(ByVal sender As Object, ByVal e As ConsoleEventArgs)
        Select Case e.Control
            Case ConsoleControlEnum.Enter
                If e.Response = "" Then
                    If hasDefault Then
                        lReturnValue = lDefaultValue
                        EndTransaction(TransactorResultEnum.Successful, "")
                    Else
                        EndTransaction(TransactorResultEnum.Failed, "failed; no text was entered.")
                    End If
                Else
                    ' No validation is applied, so any non-empty response succeeds, even one made
                    ' only of spaces.
                    lReturnValue = e.Response
                    EndTransaction(TransactorResultEnum.Successful, "")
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
        lDefaultValue = ""
        hasDefault = False
    End Sub
    Private Function DefaultStringPrompt() As String
        If hasDefault Then
            Return " [" & lDefaultValue.ToString() & "] "
        Else
            Return ""
        End If
    End Function
    Protected Overrides Sub EndTransaction(ByVal result As TransactorResultEnum, ByVal returnMessage As String)
        If result = TransactorResultEnum.Successful Then
            ' The result goes through the DefaultValue setter, so a spaces-only result is stored
            ' but not offered as a default.
            DefaultValue = ReturnValue
        End If
        MyBase.EndTransaction(result, returnMessage)
    End Sub
    Public Sub New(ByVal cp As CadPanel)
        MyBase.New(cp, "GetString")
    End Sub
    Protected Overrides Sub SetConsolePrompt()
        If Owner Is Nothing Then
            CadPanel.ConsolePrompt = lConsolePrompt & DefaultStringPrompt()
        Else
            ' When nested, the owner's prompt is placed in front so the user sees which command is
            ' asking.
            CadPanel.ConsolePrompt = Owner.ConsolePrompt & lConsolePrompt & DefaultStringPrompt()
        End If
    End Sub

End Class
