Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Adds type-ahead search, closes the drop-down on Escape, and redirects key messages aimed at
''' child windows to this control.
''' </summary>
Public Class ComboBox
    Inherits System.Windows.Forms.ComboBox

#Region "Variables"
    Private keyHistory As String
    Private keySaved As DateTime
#End Region

#Region "Properties"
    ''' <summary>
    ''' Applies the height to owner-drawn rows only. Windows sizes normally drawn rows from the font
    ''' and ignores ItemHeight; Mono would use it, and a row lower than the font shows no text.
    ''' </summary>
    Public Shadows Property ItemHeight() As Integer
        Get
            Return MyBase.ItemHeight
        End Get
        Set(ByVal value As Integer)
            If Me.DrawMode <> DrawMode.Normal Then MyBase.ItemHeight = value
        End Set
    End Property
#End Region

#Region "Event methods"
    Public Overrides Function PreProcessMessage(ByRef m As System.Windows.Forms.Message) As Boolean
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then
            Return False
        End If
        Select Case CType(m.Msg, WM_MessageEnum)
            Case WM_MessageEnum.KeyDown, WM_MessageEnum.KeyUp, WM_MessageEnum.Char
                ' Key messages addressed to another window, such as the edit child, are re-sent
                ' through this control's WndProc so that type-ahead applies to them. Returning
                ' True marks them as handled.
                If (m.HWnd <> Me.Handle) Then
                    Dim key As Keys = CType(CInt(m.WParam), Keys)
                    ' Shift, Ctrl and Escape are left to normal processing and are not re-sent.
                    If ((key = Keys.ShiftKey) OrElse (key = Keys.ControlKey) OrElse (key = Keys.Escape)) Then
                        Return MyBase.PreProcessMessage(m)
                    End If
                    If (Not Me.Focused) Then
                        Me.Focus()
                    End If
                    Dim new_msg As New Message With {
                        .HWnd = Me.Handle,
                        .Msg = m.Msg,
                        .LParam = m.LParam,
                        .WParam = m.WParam
                    }
                    Me.WndProc(new_msg)
                    Return True
                End If
        End Select
        Return MyBase.PreProcessMessage(m)
    End Function

    ''' <summary>
    ''' Raises the SelectionChangeCommitted() event through the overridable OnSelectionChangeCommitted() method, so that overrides such as ComboBoxBinding's are applied.
    ''' </summary>
    Friend Sub RaiseSelectionChangeCommitted(ByVal e As EventArgs)
        Me.OnSelectionChangeCommitted(e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case CType(m.Msg, WM_MessageEnum)
            Case WM_MessageEnum.Char
                Dim keySaved_ As DateTime = DateTime.Now
                Dim timeBetween As TimeSpan = (keySaved_ - Me.keySaved)
                Me.keySaved = keySaved_
                Dim localchar As Char = ChrW(CInt(m.WParam))
                ' Characters arriving within 500 ms of each other build up one search string.
                ' Example: "a" then "b" 200 ms later searches for "ab"; after a longer pause the
                ' search restarts at "b".
                If (timeBetween.TotalMilliseconds < 500) Then
                    Me.keyHistory &= localchar
                Else
                    Me.keyHistory = localchar
                End If
                Dim int As Integer = Me.FindString(Me.keyHistory)
                If (int >= 0) Then
                    Me.SelectedIndex = int
                    If (Not Me.DroppedDown) Then
                        ' The call goes through the overridable method, so a derived override such as
                        ' ComboBoxBinding's is run here. It fires only while the list is
                        ' closed.
                        Me.OnSelectionChangeCommitted(New System.EventArgs)
                    End If
                Else
                    ' With no match, the character gets the default handling.
                    MyBase.WndProc(m)
                End If

            Case WM_MessageEnum.KeyDown, WM_MessageEnum.KeyUp
                Dim key As Keys = CType(CInt(m.WParam), Keys)
                ' With the list open, Escape's KeyDown closes it and both KeyDown and KeyUp are
                ' kept from the base class.
                If (Me.DroppedDown AndAlso (key = Keys.Escape)) Then
                    If (CType(m.Msg, WM_MessageEnum) = WM_MessageEnum.KeyDown) Then
                        Me.DroppedDown = False
                    End If
                Else
                    MyBase.WndProc(m)
                End If

            Case WM_MessageEnum.MouseWheel
                If Not ControlExtensions.PreProcessMouseWheelMsg(Me, m) Then
                    MyBase.WndProc(m)
                End If

            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub
#End Region
End Class
