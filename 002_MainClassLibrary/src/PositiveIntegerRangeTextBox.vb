' A text box holding an integer range typed as "X" or "X-Y" and parsed into Number0 and Number1,
' which must lie within Minimum and Maximum. The Minimum and Maximum setters move the numbers and
' the opposite bound into line, then rewrite the text through SyncText. TextIsValid is the single
' parser: it stores the numbers only when the text passes, and it runs before the base validation,
' after a rollback and after unvalidated text is set, to keep the numbers in step with the text.
Imports System.ComponentModel

Public Class PositiveIntegerRangeTextBox : Inherits ValidatingTextBox

    Private lMaximum, lMinimum As Integer
    Private lNumber0, lNumber1 As Integer

    Public Property Maximum As Integer
        Get
            Return lMaximum
        End Get
        Set(value As Integer)
            lMaximum = value
            Dim changed As Boolean
            ' Clamping order is Number1 first, then Minimum, then Number0, then Number0 against
            ' Number1. For example, with 0..20 and range 5-15, setting Maximum to 3 gives Number1
            ' 3, then Number0 3, and text "3".
            If lNumber1 > lMaximum Then
                lNumber1 = lMaximum
                changed = True
            End If
            If lMaximum < lMinimum Then
                lMinimum = lMaximum
                changed = True
            End If
            If lNumber0 < lMinimum Then
                lNumber0 = lMinimum
                changed = True
            End If
            If lNumber0 > Me.Number1 Then
                lNumber0 = lNumber1
                changed = True
            End If
            If changed Then SyncText()
        End Set
    End Property

    Public Property Minimum As Integer
        Get
            Return lMinimum
        End Get
        Set(value As Integer)
            lMinimum = value
            Dim changed As Boolean
            ' Mirrors the Maximum setter. For example, with 0..20 and range 5-15, setting Minimum
            ' to 18 raises Number0 to 18, then Number1 to 18, giving text "18".
            If lNumber0 < lMinimum Then
                lNumber0 = lMinimum
                changed = True
            End If
            If lMaximum < lMinimum Then
                lMaximum = lMinimum
                changed = True
            End If
            If lNumber1 > lMaximum Then
                lNumber1 = lMaximum
                changed = True
            End If
            If lNumber0 > Me.Number1 Then
                lNumber1 = lNumber0
                changed = True
            End If
            If changed Then SyncText()
        End Set
    End Property

    Public ReadOnly Property Number0 As Integer
        Get
            Return lNumber0
        End Get
    End Property

    Public ReadOnly Property Number1 As Integer
        Get
            Return lNumber1
        End Get
    End Property

    Protected Overrides Sub OnNotValidated(e As System.EventArgs)
        MyBase.OnNotValidated(e)
        Me.TextIsValid()
    End Sub

    Protected Overrides Sub OnValidating(e As CancelEventArgs)
        If MyBase.Text = lOldText Then Exit Sub
        Dim msg As String = ""
        ' Any parse or range message is shown, and only text that passes here reaches the base
        ' class's validation.
        e.Cancel = Not TextIsValid(msg)
        If msg <> "" Then SetError(msg)
        If Not e.Cancel Then MyBase.OnValidating(e)
    End Sub

    Public Overrides Sub SetTextWithoutValidation(text As String)
        MyBase.SetTextWithoutValidation(text)
        Me.TextIsValid()
    End Sub

    Private Sub SyncText()
        ' Equal ends are written as one number, e.g. 4 and 4 give "4" and 2 and 7 give "2-7".
        If lNumber0 = lNumber1 Then
            Me.Text = lNumber0.ToString
        Else
            Me.Text = lNumber0.ToString & "-" & lNumber1.ToString
        End If
    End Sub

    Public Function TextIsValid(Optional ByRef errMsg As String = "") As Boolean
        Dim n0, n1 As Integer
        ' Splitting on '-' means a leading minus leaves an empty first field, so "-3" and empty
        ' text fail parsing.
        Dim f() = Me.Text.Split("-".ToCharArray)
        If f.Length = 1 Then
            'Allow single numbers; assume number0 = number1 in this case.
            If Not Integer.TryParse(f(0), n0) Then
                errMsg = "Text must have the form 'X' or 'X-Y' where 'X' and 'Y' are numbers"
                Return False
            End If
            n1 = n0
        ElseIf f.Length = 2 Then
            If Not Integer.TryParse(f(0), n0) OrElse Not Integer.TryParse(f(1), n1) Then
                errMsg = "Invalid range string; text must have the form 'X-Y'."
                Return False
            End If
        Else
            errMsg = "Text must have the form 'X' or 'X-Y' where 'X' and 'Y' are numbers"
            Return False
        End If
        ' With Minimum 0 and Maximum 10, "3-7" stores 3 and 7, "7-3" fails here, and "3-12" fails
        ' the range check below.
        If n1 < n0 Then
            errMsg = "Invalid range string; text must have the form 'X-Y', where X is less than or equal to Y."
            Return False
        End If
        If n0 < lMinimum OrElse n1 > lMaximum Then
            errMsg = "Invalid range string; numbers must be between " & lMinimum.ToString & " and " & lMaximum.ToString & "."
            Return False
        End If
        ' The numbers change only on success. On success errMsg is left untouched.
        lNumber0 = n0
        lNumber1 = n1
        Return True
    End Function

End Class
