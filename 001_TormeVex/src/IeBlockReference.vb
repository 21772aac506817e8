''' <summary>
''' An entity that shows other entities through a transform (block references, viewports).
''' </summary>
Public Interface IeBlockReference
    Inherits IeEntity

    ReadOnly Property Transform As TransformProvider

End Interface
