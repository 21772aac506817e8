''' <summary>
''' Command that reports which entity classes it creates.
''' </summary>
Public Interface ItCreator
    Inherits ItCommand
    ReadOnly Property EntityClassesCreated As eEntity.cEntity()

End Interface
