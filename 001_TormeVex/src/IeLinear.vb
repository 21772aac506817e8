Imports MainClassLibrary
''' <summary>
''' Call after changing geometry so that dependent values match the new bounding box.
''' </summary>
Public Interface IeLinear
    Inherits IeEntity

    ReadOnly Property Area As Double
    Property AutoCalcProperties As Boolean
    ReadOnly Property Centroid As Vector2d
    ReadOnly Property CentroidPlastic As Vector2d
    Property DisplayCentroid As Boolean
    Property DisplayCentroidPlastic As Boolean
    Property DisplayProperties As eLinearEntity.PropertyEnum
    ReadOnly Property Ix As Double
    ReadOnly Property Iy As Double
    ReadOnly Property Iz As Double
    ReadOnly Property Length As Double
    ReadOnly Property Sx As Double
    ReadOnly Property Sy As Double
    Property Thickness As Double
    ReadOnly Property Zx As Double
    ReadOnly Property Zy As Double

    ''' <summary>
    ''' Areas and centroid distances of the parts on each side of the line where coordinate
    ''' axisIndex equals axisOrdinate, as Vector2d.CalculateSplitAreaProperties returns them.
    ''' </summary>
    Sub CalculateSplitAreaProperties(axisIndex As Integer, axisOrdinate As Double, ByRef retAreas() As Double, ByRef retCentroids() As Double)

    ''' <summary>
    ''' The largest distances in x, y and radially from referencePoint to the entity.
    ''' </summary>
    Sub FindMaxFiberDistance(referencePoint As Vector2d, ByRef x As Double, ByRef y As Double, ByRef r As Double)

    ''' <summary>
    ''' Method recalculates and resets any private properties dependent on shape BoundingBox etc.
    ''' </summary>
    Sub CalculateGeometricalProperties()

End Interface
