''' <summary>
''' Draws a fixed-size 31 by 17 caption button for a form's control box entirely from image
''' resources, with the image chosen from two values: the button's ControlType and the window State
''' it tracks. Each mouse override (enter, down, leave) and both property setters pick the normal,
''' hover or pressed variant of the icon for that pair. For the two toggle kinds, a click flips
''' State first and only then raises Click, so Click handlers read the new State. Each change only
''' replaces the stored image, which the overridden paint draws at the top-left corner.
''' </summary>
Public Class ControlBoxButton
    Inherits Button
    ''' <summary>
    ''' Starts at Close, the enum's first value, which agrees with the Close image the constructor
    ''' loads.
    ''' </summary>
    Private lControlType As ControlTypeEnum
    ''' <summary>
    ''' Holds the image OnPaint draws; each setter and mouse override replaces it, and the control
    ''' shows it on its next paint.
    ''' </summary>
    Private imageInternal As Image
    Public Property ControlType As ControlTypeEnum
        Get
            Return lControlType
        End Get
        Set(value As ControlTypeEnum)
            lControlType = value
            ' With MinimizeMaximizeToggle, a Maximized state shows the Minimize icon and any other
            ' state shows Maximize; with MaximizeNormalToggle, Maximized shows NormalSize.
            Select Case ControlType
                Case ControlTypeEnum.Close
                    imageInternal = My.Resources.Icon_Close
                Case ControlTypeEnum.Minimize
                    imageInternal = My.Resources.Icon_Minimize
                Case ControlTypeEnum.MinimizeMaximizeToggle
                    If State = FormWindowState.Maximized Then
                        imageInternal = My.Resources.Icon_Minimize
                    Else
                        imageInternal = My.Resources.Icon_Maximize
                    End If
                Case ControlTypeEnum.MaximizeNormalToggle
                    If State = FormWindowState.Maximized Then
                        imageInternal = My.Resources.Icon_NormalSize
                    Else
                        imageInternal = My.Resources.Icon_Maximize
                    End If
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Defaults to Maximized, so a new MaximizeNormalToggle button first shows the NormalSize icon.
    ''' </summary>
    Private lState As FormWindowState = FormWindowState.Maximized
    Public Property State As FormWindowState
        Get
            Return lState
        End Get
        Set(value As FormWindowState)
            lState = value
            ' Repeats the ControlType setter's choice so the normal (non-hover) icon follows each
            ' change of State, including the ones OnClick makes.
            Select Case ControlType
                Case ControlTypeEnum.Close
                    imageInternal = My.Resources.Icon_Close
                Case ControlTypeEnum.Minimize
                    imageInternal = My.Resources.Icon_Minimize
                Case ControlTypeEnum.MinimizeMaximizeToggle
                    If State = FormWindowState.Maximized Then
                        imageInternal = My.Resources.Icon_Minimize
                    Else
                        imageInternal = My.Resources.Icon_Maximize
                    End If
                Case ControlTypeEnum.MaximizeNormalToggle
                    If State = FormWindowState.Maximized Then
                        imageInternal = My.Resources.Icon_NormalSize
                    Else
                        imageInternal = My.Resources.Icon_Maximize
                    End If
            End Select
        End Set
    End Property
    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        ' Any resize is undone by forcing the size back to 31 by 17; the nested SizeChanged these
        ' assignments raise sets the same values again and so does not repeat further.
        Me.Height = 17
        Me.Width = 31
        MyBase.OnSizeChanged(e)
    End Sub
    Public Sub New()
        Me.Height = 17
        Me.Width = 31
        imageInternal = My.Resources.Icon_Close
    End Sub
    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
        ' Replaces the Button's own drawing: only the current image is drawn, with no text or
        ' border.
        pevent.Graphics.DrawImage(imageInternal, 0, 0)
    End Sub
    Protected Overrides Sub OnMouseDown(mevent As MouseEventArgs)
        ' Shows the pressed variant; it remains until a click, a leave or a State change replaces
        ' it.
        Select Case ControlType
            Case ControlTypeEnum.Close
                imageInternal = My.Resources.Icon_CloseDown
            Case ControlTypeEnum.Minimize
                imageInternal = My.Resources.Icon_MinimizeDown
            Case ControlTypeEnum.MinimizeMaximizeToggle
                If State = FormWindowState.Maximized Then
                    imageInternal = My.Resources.Icon_MinimizeDown
                Else
                    imageInternal = My.Resources.Icon_MaximizeDown
                End If
            Case ControlTypeEnum.MaximizeNormalToggle
                If State = FormWindowState.Maximized Then
                    imageInternal = My.Resources.Icon_NormalSizeDown
                Else
                    imageInternal = My.Resources.Icon_MaximizeDown
                End If
        End Select
        MyBase.OnMouseDown(mevent)
    End Sub
    Protected Overrides Sub OnClick(e As EventArgs)
        ' Close and Minimize fall back to their normal image, not the hover one, even while the
        ' pointer is still over the button.
        Select Case ControlType
            Case ControlTypeEnum.Close
                imageInternal = My.Resources.Icon_Close
            Case ControlTypeEnum.Minimize
                imageInternal = My.Resources.Icon_Minimize
            Case ControlTypeEnum.MinimizeMaximizeToggle
                If State = FormWindowState.Maximized Then
                    ' Example: a Maximized MinimizeMaximizeToggle button moves to Minimized, and
                    ' the State setter switches its icon from Minimize to Maximize.
                    State = FormWindowState.Minimized
                Else
                    ' Any state other than Maximized, Normal included, moves to Maximized.
                    State = FormWindowState.Maximized
                End If
            Case ControlTypeEnum.MaximizeNormalToggle
                If State = FormWindowState.Maximized Then
                    State = FormWindowState.Normal
                Else
                    State = FormWindowState.Maximized
                End If
        End Select
        ' Raised after State has been updated, so Click handlers see the new value.
        MyBase.OnClick(e)
    End Sub
    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        ' Hover variants follow the same ControlType and State rules as the normal icons.
        Select Case ControlType
            Case ControlTypeEnum.Close
                imageInternal = My.Resources.Icon_CloseHover
            Case ControlTypeEnum.Minimize
                imageInternal = My.Resources.Icon_MinimizeHover
            Case ControlTypeEnum.MinimizeMaximizeToggle
                If State = FormWindowState.Maximized Then
                    imageInternal = My.Resources.Icon_MinimizeHover
                Else
                    imageInternal = My.Resources.Icon_MaximizeHover
                End If
            Case ControlTypeEnum.MaximizeNormalToggle
                If State = FormWindowState.Maximized Then
                    imageInternal = My.Resources.Icon_NormalSizeHover
                Else
                    imageInternal = My.Resources.Icon_MaximizeHover
                End If
        End Select
        MyBase.OnMouseEnter(e)
    End Sub
    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        ' Restores the normal icon, the same choice the property setters make.
        Select Case ControlType
            Case ControlTypeEnum.Close
                imageInternal = My.Resources.Icon_Close
            Case ControlTypeEnum.Minimize
                imageInternal = My.Resources.Icon_Minimize
            Case ControlTypeEnum.MinimizeMaximizeToggle
                If State = FormWindowState.Maximized Then
                    imageInternal = My.Resources.Icon_Minimize
                Else
                    imageInternal = My.Resources.Icon_Maximize
                End If
            Case ControlTypeEnum.MaximizeNormalToggle
                If State = FormWindowState.Maximized Then
                    imageInternal = My.Resources.Icon_NormalSize
                Else
                    imageInternal = My.Resources.Icon_Maximize
                End If
        End Select
        MyBase.OnMouseLeave(e)
    End Sub
    ''' <summary>
    ''' Close is the default value, 0.
    ''' </summary>
    Public Enum ControlTypeEnum
        Close
        Minimize
        MinimizeMaximizeToggle
        MaximizeNormalToggle
    End Enum
End Class
