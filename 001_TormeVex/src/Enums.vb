Imports System.Drawing
Imports MainClassLibrary

Public Enum AnnotativeDescriptorEnum As Integer
    None
    Pure
    Mixed
End Enum
Public Enum ArrowStyleEnum As Integer
    None                                    ' No arrowhead
    Arch                                    ' An arch arrowhead.
    CircleEmpty                             ' A hollow circle arrowhead.
    CircleFilled                            ' A circle arrowhead.
    SquareEmpty                             ' A hollow square arrowhead.
    SquareFilled                            ' A square arrowhead.
    Tick                                    ' A tick arrowhead.
    RightTriangleClosedEmpty                ' A closed hollow triangle arrowhead
    RightTriangleClosedFilled               ' A closed triangle arrowhead.
    RightTriangleOpen                       ' An open triangle arrowhead
    RightTriangleClosedEmptyFlip            ' Exactly like RightTriangleClosedEmpty, but flipped.
    RightTriangleClosedFilledFlip           ' Exactly like RightTriangleClosedFilled, but flipped.
    RightTriangleOpenFlip                   ' Exactly like RightTriangleOpen, but flipped.
    TriangleClosedEmpty                     ' A closed hollow triangle arrowhead.
    TriangleClosedFilled                    ' A closed triangle arrowhead.
    TriangleOpen                            ' An open triangle arrowhead
End Enum
''' <summary>
''' Numbering starts at 1, so 0, the default of an unset field, matches no member.
''' </summary>
Public Enum ConsoleControlEnum As Integer
    Delete = 1
    Escape = 2
    Enter = 3
    [Function] = 4
    Tab = 5
    Other = 6
End Enum

Public Enum DependencyType As Integer
    LayerRef = 0
    TextStyleRef = 1
    BlockDefinitionRef = 2
End Enum

''' <summary>
''' The values double each time: Unselected=1, Highlight=2, Selected=4, SelectedPreview=8,
''' SelectedTemp=16, Snap=32, Export=64, Metafile=128, Print=256. Normal is 0, so HasFlag(Normal) is
''' always True.
''' </summary>
<Flags()> Public Enum DrawContextEnum As Integer

    Normal = 0            ' as expected, both hatchAndFill and lineweight are visible
    Unselected = 1
    Highlight = Unselected * 2
    Selected = Highlight * 2
    SelectedPreview = Selected * 2
    SelectedTemp = SelectedPreview * 2   'used to draw the temp geometry for other selected entities that is created while
    'moving the main entities
    Snap = SelectedTemp * 2
    Export = Snap * 2
    Metafile = Export * 2
    Print = Metafile * 2
End Enum

''' <summary>
''' This is not a flags enum. Bitmap evaluates to 10 and Hatch to 20. Page shares 100 with
''' Annotation, so converting 100 to a name can return either.
''' </summary>
Public Enum DrawOrderPriorityEnum As Integer
    None = 0        ' draw these last
    Viewport = 1
    Bitmap = Viewport * 10      ' bitmap or wmf
    Hatch = Bitmap * 2
    Fill = 30
    Metafile = 40
    [Block] = 50
    Line = 60
    Point = 70
    Annotation = 100     ' text,aldim, leader etc. but not clines
    Page = Annotation
End Enum
<Flags()> Public Enum GraphicsContextEnum As Integer
    None = 0
    Vector = 1
    Bitmap = 2
End Enum
Public Enum GripAppearanceEnum As Integer
    Normal
    HorizRectangle
    LeftArrow
    RightArrow
End Enum
''' <summary>
''' The explicit values have gaps (2-5, 18-99), so code must not assume consecutive members when
''' converting numbers.
''' </summary>
Public Enum HatchPatternEnum As Integer
    GradientRadial = -4
    GradientLinear = -3
    None = -2
    Solid = -1
    Lines = 0
    Cross = 1
    Percent05 = 6
    Percent10 = 7
    Percent20 = 8
    Percent25 = 9
    Percent30 = 10
    Percent40 = 11
    Percent50 = 12
    Percent60 = 13
    Percent70 = 14
    Percent75 = 15
    Percent80 = 16
    Percent90 = 17
    Concrete = 100
    Earth = 101
    Gravel = 102
    Sand = 103
    Steel = 104
    Wood = 105
    Zigzag = 106
End Enum

<Flags()> Public Enum IOOptionsEnum As Integer
    ''' <summary>
    ''' 2^6 - 1 = 63, which sets exactly bits 2^0 through 2^5. A new flag at 2^6 needs All raised to
    ''' (2 ^ 7) - 1.
    ''' </summary>
    All = (2 ^ 6) - 1   'this must exclude undo/revert and print dictionaries
    None = 0

    ' includes viewUIStateUIStates, viewPortUIStates , but not currentViewID or workingSheetID
    EnityUIStateDictionary = 2 ^ 0
    LayerDictionary = 2 ^ 1
    TextStyleDictionary = 2 ^ 2
    BlockDictionary = 2 ^ 3
    LayoutDictionary = 2 ^ 4    'includes UnnamedLayout and any named Layout

    Settings = 2 ^ 5    'including WorkingEntityColor, WorkingFillColor, WorkingTextColor
End Enum
Public Enum IOContextEnum As Integer

    ''' <summary>
    ''' As the first member, None has value 0 and is the default.
    ''' </summary>
    None    'as in currentWorkingPage or enclosing block
    File
    Clipboard
End Enum
