''' <summary>
''' Color components defined by additive color model.
''' </summary>
<Flags> _
Public Enum ColorComponentTypeEnum
    ''' <summary>
    ''' Color components are invalid or not specified.
    ''' </summary>
    None = 0
    ''' <summary>
    ''' Color components are Alpha, Red, Green, and Blue.
    ''' </summary>
    ARGB = 1
    ''' <summary>
    ''' Color components are Alpha, Hue, Saturation, and Luminescence.
    ''' </summary>
    AHSL = 2
End Enum

''' <summary>
''' Specifies a color component.
''' </summary>
Public Enum ColorComponentEnum
    ''' <summary>
    ''' The color component is invalid or not specified.
    ''' </summary>
    None
    ''' <summary>
    ''' Specifies the alpha component of a color.
    ''' </summary>
    Alpha
    ''' <summary>
    ''' Specifies the red component of a color.
    ''' </summary>
    Red
    ''' <summary>
    ''' Specifies the green component of a color.
    ''' </summary>
    Green
    ''' <summary>
    ''' Specifies the blue component of a color.
    ''' </summary>
    Blue
    ''' <summary>
    ''' Specifies the hue component of a color.
    ''' </summary>
    Hue
    ''' <summary>
    ''' Specifies the saturation component of a color.
    ''' </summary>
    Saturation
    ''' <summary>
    ''' Specifies the luminescence component of a color.
    ''' </summary>
    Luminescence
End Enum


''' <summary>
''' Twelve hues run 0 to 11. Gray = -1 stands for no hue and matches the [-1, 11] range of
''' IBaseColorProvider.Hue.
''' </summary>
Public Enum HueEnum
    Gray = -1
    Red = 0
    Brown = 1
    Yellow = 2
    Lime = 3
    Green = 4
    Sea = 5
    Cyan = 6
    Teal = 7
    Blue = 8
    Purple = 9
    Magenta = 10
    Pink = 11
End Enum

''' <summary>
''' Specifies the hatch pattern used by a HatchBrush. 
''' </summary>
''' <remarks>See <a href="http://msdn.microsoft.com/en-us/library/system.drawing.drawing2d.hatchstyle.aspx">Hatch Style Enumeration</a></remarks>
Public Enum HatchPatternEnum
    ''' <summary>
    ''' None and Solid are negative so they never collide with a HatchStyle value.
    ''' </summary>
    None = -2
    Solid = -1 ' No pattern is specified.
    ''' <summary>
    ''' Implicit numbering starts again at 0 here. Horizontal through SolidDiamond run 0 to 52
    ''' in the same order as System.Drawing.Drawing2D.HatchStyle, so a direct cast maps one onto
    ''' the other. Inserting or reordering members breaks that mapping.
    ''' </summary>
    Horizontal
    Vertical
    ForwardDiagonal
    BackwardDiagonal
    LargeGrid
    DiagonalCross
    Percent05
    Percent10
    Percent20
    Percent25
    Percent30
    Percent40
    Percent50
    Percent60
    Percent70
    Percent75
    Percent80
    Percent90
    LightDownwardDiagonal
    LightUpwardDiagonal
    DarkDownwardDiagonal
    DarkUpwardDiagonal
    WideDownwardDiagonal
    WideUpwardDiagonal
    LightVertical
    LightHorizontal
    NarrowVertical
    NarrowHorizontal
    DarkVertical
    DarkHorizontal
    DashedDownwardDiagonal
    DashedUpwardDiagonal
    DashedHorizontal
    DashedVertical
    SmallConfetti
    LargeConfetti
    ZigZag
    Wave
    DiagonalBrick
    HorizontalBrick
    Weave
    Plaid
    Divot
    DottedGrid
    DottedDiamond
    Shingle
    Trellis
    Sphere
    SmallGrid
    SmallCheckerBoard
    LargeCheckerBoard
    OutlinedDiamond
    SolidDiamond
End Enum
