' Pumps window messages at most once per timeOutMilliseconds, so key presses reach their handler,
' then reports canceled.
Partial Public Class HatchBoundaryFinder

    Private Shared Function CheckIfCanceled(ByVal hbf As HatchBoundaryFinder) As Boolean

        If (Date.Now - hbf.timeStarted).TotalMilliseconds > timeOutMilliseconds Then
            hbf.timeStarted = Date.Now
            Application.DoEvents()
        End If

        Return hbf.canceled

    End Function

End Class
