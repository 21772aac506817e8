' Handles keys typed into the CAD console while the search runs: Escape requests cancellation, and
' S toggles the drawing of intermediate work.
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    Private Sub CadPanelConsole_ProcessingKeyMessage(ByVal sender As Object, ByVal e As ConsoleMessageEventArgs)

        Dim WM As WM_MessageEnum = e.Message.Msg
        Select Case WM

            Case WM_MessageEnum.KeyDown
                Dim key As Keys = e.Message.WParam
                Select Case key
                    Case Keys.Escape
                        canceled = True
                        e.Handled = True

                    Case Keys.S
                        showWork = Not showWork
                        e.Handled = True
                        ' Swallows the character message that the S key would produce, so it does
                        ' not reach the console text.
                        e.IgnoreNextChar = True
                        cadPanel.Refresh()

                End Select
        End Select

    End Sub

End Class
