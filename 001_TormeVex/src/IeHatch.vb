''' <summary>
''' An entity whose area can be filled with a hatch pattern.
''' </summary>
Public Interface IeHatch
    Inherits IeEntity

    Property HatchAngle As Double
    Property HatchPattern As HatchPatternEnum
    Property HatchScale As Double

End Interface
