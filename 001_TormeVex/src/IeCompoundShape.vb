' Compound shape built from fill shapes and hole shapes; both lists are read-only and change only
' through the range add and remove methods.
Imports MainClassLibrary
Public Interface IeCompoundShape
    Inherits IeEntity
    ReadOnly Property Fills As ReadOnlyList(Of IeShape)
    ReadOnly Property Holes As ReadOnlyList(Of IeShape)
    Sub AddFillRange(fills As System.Collections.IEnumerable)
    Sub AddHoleRange(holes As System.Collections.IEnumerable)
    Sub RemoveFillRange(shapes As System.Collections.IEnumerable)
    Sub RemoveHoleRange(shapes As System.Collections.IEnumerable)

End Interface
