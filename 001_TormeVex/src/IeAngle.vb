''' <summary>
''' Contract for entities that report an angle for a given linear grip.
''' </summary>
Public Interface IeAngle
    Inherits IeEntity

    Function GetAngle(g As LinearGrip) As Double
End Interface
