''' <summary>
''' Lets an entity class reverse the order of the points held by entity e.
''' </summary>
Public Interface IcReversePoints
    Inherits IcEntity

    Sub ReversePoints(e As eEntity)
End Interface
