Imports MainClassLibrary
''' <summary>
''' Call after changing geometry so that dependent values match the new bounding box.
''' </summary>
Public Interface IeLinear
    Inherits IeEntity

    ''' <summary>
    ''' Method recalculates and resets any private properties dependent on shape BoundingBox etc.
    ''' </summary>
    Sub CalculateGeometricalProperties()

End Interface
