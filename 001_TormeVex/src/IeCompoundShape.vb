Public Interface IeCompoundShape
    Inherits IeEntity
    ''' <summary>
    ''' The parameters are untyped IEnumerable, so element types are not checked at compile time.
    ''' </summary>
    Sub AddFillRange(fills As System.Collections.IEnumerable)
    Sub AddHoleRange(holes As System.Collections.IEnumerable)
    Sub RemoveFillRange(shapes As System.Collections.IEnumerable)
    Sub RemoveHoleRange(shapes As System.Collections.IEnumerable)

End Interface
