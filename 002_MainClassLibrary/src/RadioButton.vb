Imports System.Windows.Forms

''' <summary>
''' A radio button that fixes the Windows mouse wheel bug
''' </summary>
Public Class RadioButton
    Inherits System.Windows.Forms.RadioButton

    ''' <summary>
    ''' Override to fix windows mouse wheel bug
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim wmMessageEnum = CType(m.Msg, WM_MessageEnum)
        Select Case wmMessageEnum
            Case WM_MessageEnum.MouseWheel
                ' A True result means the wheel message was dealt with and is dropped. Otherwise
                ' the button takes focus before default handling.
                If Not ControlExtensions.PreProcessMouseWheelMsg(Me, m) Then
                    'Works for keyboard, but not mousewheel
                    Me.Focus()
                    MyBase.WndProc(m)

                End If
            Case Else
                MyBase.WndProc(m)

        End Select

    End Sub
End Class
