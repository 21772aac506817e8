Imports MainClassLibrary
''' <summary>
''' IcTrim implements the ability for an entity to be trimmed to a specified boundary.
''' </summary>
Public Interface IcTrim
    Inherits IcEntity

    ''' <summary>
    ''' Entity receives a specified boundary and trims boundaries to selection criterion.  Returns single entity
    ''' if e are entity classes that allow multiples.
    ''' </summary>
    ''' <param name="e">The entity to be trimmed.</param>
    ''' <param name="boundaries">A list of BoundarySegments representing the trimming boundary.</param>
    ''' <param name="s">The sSelection of the entity being trimmed.</param>
    ''' <param name="retEntities">A List of (eEntity) containing the results of the trimming.</param>
    ''' <returns>A boolean that tells whether trimming occured.</returns>
    Function Trim(e As eEntity, boundaries As List(Of BoundarySegment), s As sSelector, ByRef retEntities As List(Of eEntity)) As Boolean
End Interface
