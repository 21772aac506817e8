Imports MainClassLibrary
''' <summary>
''' Implementers must satisfy both IeHatch and IeLinear. The default fuzz for edge and containment
''' tests is 1e-12 and must be positive. Contains counts edge points as inside unless includeOnEdge
''' is False.
''' </summary>
Public Interface IeShape
    Inherits IeHatch, IeLinear

    Property IsHollowShape As Boolean

    ''' <summary>
    ''' Returns a boolean as to whether e has the same points as this shape.
    ''' </summary>
    Function IsSameShapeAs(e As IeShape) As Boolean

    ''' <summary>
    ''' Returns a bool telling whether the point includes the shape boundary as well.
    ''' </summary>
    ''' <param name="fuzz">A double indicating the distance in following/preceding direction for which radial lines etc. will still be considered
    ''' on the edge.  This value MUST ALWAYS BE +.</param>
    ''' <returns>True if point is considered to be on the shape edge within a 'fuzz' amount.</returns>
    Function ContainsOnEdge(point As Vector2d, Optional fuzz As Double = 0.000000000001) As Boolean

    ''' <summary>
    ''' Returns a bool telling whether the point is contained or not.  Points on the edge count as contained.
    ''' </summary>
    ''' <param name="includeOnEdge">Boolean that indicates that point has to be contained to return true OR if point can be on edge to return true.</param>
    ''' <param name="fuzz">Double indicating the following/preceding distance to apply to line or arc for point calculations.</param>
    Function Contains(point As Vector2d,
                      Optional includeOnEdge As Boolean = True,
                      Optional fuzz As Double = 0.000000000001) As Boolean
End Interface
