' Text-style entity that reports whether it is spaceable and can move its fitted rotated layout
' box.
Imports MainClassLibrary
Public Interface IeSpaceable
    Inherits IeTextStyle

    ReadOnly Property IsSpaceable As Boolean
    ReadOnly Property LayoutBoxFitted As BoxRotated

    Sub MoveLayoutBoxFitted(newLocation As Vector2d)


End Interface
