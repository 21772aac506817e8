Imports MainClassLibrary

''' <summary>
''' An entity that shows editable text.
''' </summary>
Public Interface IeText
    Inherits IeEntity
    Property Text As String
End Interface

''' <summary>
''' An entity drawn with a TextStyle.
''' </summary>
Public Interface IeTextStyle
    Inherits IeEntity
    Property TextStyle As TextStyle
End Interface

''' <summary>
''' An entity that can mask (blank out) what lies behind it.
''' </summary>
Public Interface IeMask
    Inherits IeEntity
    Property Mask As Boolean
End Interface

''' <summary>
''' Text laid out in a box: text entities, leaders and dimensions. LayoutBox is the box the text
''' is laid out in, LayoutBoxFitted the part of it the text fills.
''' </summary>
Public Interface IeAnnotation
    Inherits IeText, IeTextStyle, IeMask

    ReadOnly Property HorizontalAlignment As HorizontalAlignmentEnum
    Property IsEditing As Boolean
    ReadOnly Property IsWidthVariable As Boolean
    ReadOnly Property LayoutBox As BoxRotated
    ReadOnly Property LayoutBoxFitted As BoxRotated
    Property MetaScale As Double
    ReadOnly Property SubBoxes As IEnumerable(Of BoxRotated)
    ReadOnly Property TextLocation As Vector2d
    ReadOnly Property TextRenderer As TextRenderer
    Property TextWidth As Double

End Interface
