''' <summary>
''' A snapshot of four quality settings, taken when constructed. Later changes to the Graphics are
''' not reflected, so it can restore settings after drawing.
''' </summary>
Public Structure GraphicsProperties
    Private lInterpolationMode As Drawing2D.InterpolationMode
    Private lPixelOffsetMode As Drawing2D.PixelOffsetMode
    Private lSmoothingMode As Drawing2D.SmoothingMode
    Private lTextRenderingHint As Drawing.Text.TextRenderingHint

    Public ReadOnly Property InterpolationMode As Drawing2D.InterpolationMode
        Get
            Return Me.lInterpolationMode
        End Get
    End Property

    Public ReadOnly Property PixelOffsetMode As Drawing2D.PixelOffsetMode
        Get
            Return Me.lPixelOffsetMode
        End Get
    End Property

    Public ReadOnly Property SmoothingMode As Drawing2D.SmoothingMode
        Get
            Return Me.lSmoothingMode
        End Get
    End Property

    Public ReadOnly Property TextRenderingHint As Drawing.Text.TextRenderingHint
        Get
            Return Me.lTextRenderingHint
        End Get
    End Property

    ''' <summary>
    ''' Reads the current values; write them back with Assign.
    ''' </summary>
    Public Sub New(g As Graphics)
        Me.lPixelOffsetMode = g.PixelOffsetMode
        Me.lInterpolationMode = g.InterpolationMode
        Me.lSmoothingMode = g.SmoothingMode
        Me.lTextRenderingHint = g.TextRenderingHint
    End Sub

    ''' <summary>
    ''' Set the PixelOffsetMode, InterpolationMode, SmoothingMode and TextRenderingHint properties of g to the values in gp
    ''' </summary>
    ''' <param name="g"></param>
    Public Shared Sub Assign(gp As GraphicsProperties, g As Graphics)
        ' Only these four settings are written; any other state of g is left as it is.
        g.PixelOffsetMode = gp.lPixelOffsetMode
        g.InterpolationMode = gp.lInterpolationMode
        g.SmoothingMode = gp.lSmoothingMode
        g.TextRenderingHint = gp.lTextRenderingHint
    End Sub

    ''' <summary>
    ''' Compare the values of PixelOffsetMode, InterpolationMode, SmoothingMode and TextRenderingHint of gp and g.
    ''' </summary>
    ''' <param name="g"></param>
    ''' <returns>true if equal and false if not</returns>
    Public Shared Function Equal(gp As GraphicsProperties, g As Graphics) As Boolean
        ' The first difference found returns False, and the remaining settings are not read.
        If gp.lPixelOffsetMode <> g.PixelOffsetMode OrElse
            gp.lInterpolationMode <> g.InterpolationMode OrElse
            gp.lSmoothingMode <> g.SmoothingMode OrElse
            gp.lTextRenderingHint <> g.TextRenderingHint Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Compare the values of PixelOffsetMode, InterpolationMode, SmoothingMode and TextRenderingHint of gp1 and gp2.
    ''' </summary>
    ''' <param name="gp2"></param>
    ''' <returns>true if equal and false if not</returns>
    Public Shared Function Equal(gp1 As GraphicsProperties, gp2 As GraphicsProperties) As Boolean
        If gp1.lPixelOffsetMode <> gp2.lPixelOffsetMode OrElse
           gp1.lInterpolationMode <> gp2.lInterpolationMode OrElse
           gp1.lSmoothingMode <> gp2.lSmoothingMode OrElse
           gp1.lTextRenderingHint <> gp2.lTextRenderingHint Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Compare the values of PixelOffsetMode, InterpolationMode, SmoothingMode and TextRenderingHint of gp and g.
    ''' </summary>
    ''' <returns>An "equal" string or a list of unequal values (ex: PixelOffsetMode, TextRenderingHint)</returns>
    Public Shared Function GetComparisonInfo(gp As GraphicsProperties, g As Graphics) As String
        Dim s As String = ""
        If gp.lPixelOffsetMode <> g.PixelOffsetMode Then s = s & "PixelOffsetMode, "
        If gp.lInterpolationMode <> g.InterpolationMode Then s = s & "InterpolationMode, "
        If gp.lSmoothingMode <> g.SmoothingMode Then s = s & "SmoothingMode, "
        ' Only TextRenderingHint has no trailing separator, e.g. a difference in SmoothingMode
        ' alone returns "SmoothingMode, ".
        If gp.lTextRenderingHint <> g.TextRenderingHint Then s = s & "TextRenderingHint"

        ' An empty result means all four match and is reported as "equal" rather than as an empty
        ' string.
        If s = "" Then Return "equal"
        Return s

    End Function

    ''' <summary>
    ''' Same output format as the Graphics overload, but comparing two snapshots.
    ''' </summary>
    Public Shared Function GetComparisonInfo(gp1 As GraphicsProperties, gp2 As GraphicsProperties) As String
        Dim s As String = ""
        If gp1.lPixelOffsetMode <> gp2.lPixelOffsetMode Then s = s & "PixelOffsetMode, "
        If gp1.lInterpolationMode <> gp2.lInterpolationMode Then s = s & "InterpolationMode, "
        If gp1.lSmoothingMode <> gp2.lSmoothingMode Then s = s & "SmoothingMode, "
        If gp1.lTextRenderingHint <> gp2.lTextRenderingHint Then s = s & "TextRenderingHint"

        If s = "" Then Return "equal"
        Return s
    End Function

End Structure
