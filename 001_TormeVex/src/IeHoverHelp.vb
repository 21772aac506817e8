''' <summary>
''' Contract for entities that supply a hover help string.
''' </summary>
Public Interface IeHoverHelp
    Inherits IeEntity
    ReadOnly Property HoverHelp As String

End Interface
