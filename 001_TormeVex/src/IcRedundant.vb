''' <summary>
''' Argument order matters: redundantEnt is tested against baseEnt, within fuzz.
''' </summary>
Public Interface IcRedundant
    Inherits IcEntity

    ''' <summary>
    ''' Returns a bool telling whether redundantEnt is redundant with baseEnt.
    ''' </summary>
    Function IsRedundant(baseEnt As eEntity, redundantEnt As eEntity, fuzz As Double) As Boolean

End Interface
