''' <summary>
''' Holds a fill style as one GDI+ brush plus a pattern flag, changing or rebuilding the brush as
''' the pattern and colors are set, and raising Changed after every set. lHatchPattern decides how
''' the brush is cast: Solid means a SolidBrush, and any other value means a Drawing2D.HatchBrush,
''' so the two fields must always change together. Setting the pattern replaces the brush and resets
''' its colors, which is why Clone, Match and the three-argument constructor set the pattern before
''' the colors.
''' </summary>
Public Class HatchStyle

    ''' <summary>
    ''' The default state is Solid with a half-transparent gray, alpha 120 of 255.
    ''' </summary>
    Private lHatchBrush As Brush = New SolidBrush(Color.FromArgb(120, 150, 150, 150))
    Private lHatchPattern As HatchPatternEnum = HatchPatternEnum.Solid

    Public Event Changed As EventHandler

    Public Property BackColor As Color
        Get
            ' A solid pattern has only one color, so BackColor and ForeColor read and write the
            ' same SolidBrush color, and whichever is set last wins.
            If lHatchPattern = HatchPatternEnum.Solid Then
                Dim brush As SolidBrush = lHatchBrush
                Return brush.Color
            Else
                Dim brush As Drawing2D.HatchBrush = lHatchBrush
                Return brush.BackgroundColor
            End If
        End Get
        Set
            If lHatchPattern = HatchPatternEnum.Solid Then
                Dim brush As SolidBrush = lHatchBrush
                brush.Color = value
            Else
                Dim foregroundColor As Color
                Dim brush As Drawing2D.HatchBrush = lHatchBrush
                foregroundColor = brush.ForegroundColor
                Dim brushStyle As Drawing2D.HatchStyle = brush.HatchStyle
                ' HatchBrush colors cannot be changed after creation, so a new brush keeps the old
                ' style and foreground and takes the new background; a solid brush is instead
                ' changed in place.
                lHatchBrush = New Drawing2D.HatchBrush(brushStyle, foregroundColor, value)
                Dim backGroundAlpha As Color = Color1.ShiftLuminescence(value, 50, 255)
            End If
            OnChanged(New EventArgs)
        End Set
    End Property
    Public Property ForeColor As Color
        Get
            If lHatchPattern = HatchPatternEnum.Solid Then
                Dim brush As SolidBrush = lHatchBrush
                Return brush.Color
            Else
                Dim brush As Drawing2D.HatchBrush = lHatchBrush
                Return brush.ForegroundColor
            End If
        End Get
        Set
            If lHatchPattern = HatchPatternEnum.Solid Then
                Dim brush As SolidBrush = lHatchBrush
                brush.Color = value
            Else
                Dim backgroundColor As Color
                Dim brush As Drawing2D.HatchBrush = lHatchBrush
                backgroundColor = brush.BackgroundColor
                Dim brushStyle As Drawing2D.HatchStyle = brush.HatchStyle
                lHatchBrush = New Drawing2D.HatchBrush(brushStyle, value, backgroundColor)
                Dim backGroundAlpha As Color = Color1.ShiftLuminescence(value, 50, 255)
            End If
            OnChanged(New EventArgs)
        End Set
    End Property
    Public ReadOnly Property HatchBrush As Brush
        Get
            ' Returns the live brush rather than a copy, so a hatch brush fetched earlier keeps
            ' its old colors after a later color set, while a solid one follows it.
            Return lHatchBrush
        End Get
    End Property
    Public Property HatchPattern As HatchPatternEnum
        Get
            Return lHatchPattern
        End Get
        Set
            If value = HatchPatternEnum.Solid Then
                ' ForeColor is read here while lHatchPattern still holds the old value, so its
                ' cast matches the old brush; this is why lHatchPattern is assigned only
                ' afterwards. The alpha is forced to 120, so opaque red becomes ARGB(120, 255, 0,
                ' 0).
                lHatchBrush = New SolidBrush(Color.FromArgb(120, ForeColor))
            Else
                Dim brushStyle As Drawing2D.HatchStyle = value
                Dim oppositeForeColor As Color = Color1.ShiftLuminescence(ForeColor, 50, -1)
                ' The enum value is passed straight through as a Drawing2D.HatchStyle, and the
                ' background starts transparent until BackColor is set.
                lHatchBrush = New Drawing2D.HatchBrush(value, ForeColor, Color.Transparent)
            End If
            lHatchPattern = value
            OnChanged(New EventArgs)
        End Set
    End Property
    
    Public Function Clone() As HatchStyle
        Return New HatchStyle(lHatchPattern, ForeColor, BackColor)
    End Function
    Public Shared Sub Match(source As HatchStyle, destination As HatchStyle)
        ' The pattern goes first because its setter rebuilds the brush and would overwrite colors
        ' copied before it.
        destination.HatchPattern = source.HatchPattern
        destination.ForeColor = source.ForeColor
        destination.BackColor = source.BackColor
    End Sub

    Public Sub New()
    End Sub
    Public Sub New(color As Color)
        ForeColor = color
    End Sub
    ''' <summary>
    ''' Example: (Solid, red, blue) first gives the 120-alpha gray brush, then ForeColor makes it
    ''' red, then BackColor makes it blue, which keeps blue's own alpha.
    ''' </summary>
    Public Sub New(hatchPattern As HatchPatternEnum, foreColor As Color, backColor As Color)
        Me.HatchPattern = hatchPattern
        Me.ForeColor = foreColor
        Me.BackColor = backColor
    End Sub
    
    Protected Sub OnChanged(e As EventArgs)
        RaiseEvent Changed(Me, e)
    End Sub
End Class
