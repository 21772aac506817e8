''' <summary>
''' A Windows Forms control that keeps a minimum, a maximum, a current value and a Progress or
''' Marquee style, each in its own backing field. The setters only store what they are given. They
''' check no range, so Value may lie outside Minimum to Maximum, and they do not invalidate the
''' control. Painting goes straight to the base Control's OnPaint, so the stored values do not
''' change what is drawn.
''' </summary>
Public Class ProgressBarUnderConstruction
    Inherits System.Windows.Forms.Control

    Private marqueeTimer As System.Timers.Timer '// used to animate the marquee style progress bar

    Public Property Maximum As Integer
        Get
            Return Me.lMaximum

        End Get
        Set(ByVal value As Integer)
            lMaximum = value

        End Set

    End Property

    Private lMaximum As Integer
    Public Property Minimum As Integer
        Get
            Return Me.lMinimum

        End Get
        Set(ByVal value As Integer)
            lMinimum = value

        End Set

    End Property

    Private lMinimum As Integer
    Public Property Style As ProgressBarUnderConstruction.StyleEnum
        Get
            Return Me.lStyle

        End Get
        Set(ByVal value As ProgressBarUnderConstruction.StyleEnum)
            lStyle = value

        End Set

    End Property

    Private lStyle As ProgressBarUnderConstruction.StyleEnum

    Public Property Value As Integer
        Get
            Return Me.lValue

        End Get
        Set(ByVal value As Integer)
            lValue = value
        End Set

    End Property

    Private lValue As Integer
    Public Enum StyleEnum
        Progress
        Marquee

    End Enum

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

    End Sub


End Class
