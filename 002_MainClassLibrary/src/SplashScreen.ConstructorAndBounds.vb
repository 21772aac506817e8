Partial Public Class SplashScreen

    ''' <summary>
    ''' A borderless white window: the progress circle on the left, the text to its right and the
    ''' cancel X in the top right corner.
    ''' </summary>
    Public Sub New()
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        Me.BackColor = Color.White
        Me.ClientSize = New Size(420, circleSize + 20)
        circleRect = New Rectangle(10, 10, circleSize, circleSize)
        bufferRect = Me.ClientRectangle
        bufferRect1 = bufferRect
        textRect = New Rectangle(circleRect.Right + 10, 10, Me.ClientSize.Width - circleRect.Right - 40, circleSize)
        penGray = New Pen(Color.LightGray, 8)
        penBlend = New Pen(Color.Blue, 8)
        buttonPen = New Pen(Color.Gray, 2)
    End Sub

    ''' <summary>
    ''' Centers the window on its owner (on the screen when the owner is minimized or hidden) and
    ''' places the cancel button, which exists only when Show asked for it.
    ''' </summary>
    Private Sub SetBoundsFromOwner()
        Dim area As Rectangle
        If ownerForm IsNot Nothing AndAlso ownerForm.Visible AndAlso ownerForm.WindowState <> FormWindowState.Minimized Then
            area = ownerForm.Bounds
        Else
            area = Screen.PrimaryScreen.WorkingArea
        End If
        Me.Location = New Point(area.X + (area.Width - Me.Width) \ 2, area.Y + (area.Height - Me.Height) \ 2)
        If hasBtn Then
            btnArea = New Rectangle(Me.ClientSize.Width - 20, 4, 16, 16)
            buttonPen.Color = Color.Gray
        Else
            btnArea = Rectangle.Empty
            buttonPen.Color = Me.BackColor
        End If
    End Sub

End Class
