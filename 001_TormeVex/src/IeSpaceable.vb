Imports MainClassLibrary
''' <summary>
''' Relocation is expressed as a new layout box location, not an offset.
''' </summary>
Public Interface IeSpaceable
    Inherits IeEntity

    Sub MoveLayoutBoxFitted(newLocation As Vector2d)


End Interface
