Imports MainClassLibrary
''' <summary>
''' Implementers append figures to the GraphicsPath the caller supplies rather than returning a new
''' one. The caller also chooses t, so the same shape can be emitted in different coordinate
''' systems.
''' </summary>
Public Interface IcShape
    ''' <summary>
    ''' Adds to graphics path the current shape in both shape/linear coordinates
    ''' </summary>
    ''' <param name="e">The entity to start with.  This is not necessarily the owner of the Me object so you
    ''' cannot rely on Me.CurentSCSEntity to get current entity.</param>
    ''' <param name="t">The calling method defines the transformation that transforms passed linear coordinates to target.  
    ''' SCS means that cSpace coordinates are converted to passed coordinates.  
    ''' PCS means that passed coordinates are converted to target.
    ''' LCS means that passed coordinates are converted to shape coordinates.</param>
    Sub AddToPath(e As IeShape, t As ITransformPCS, path As System.Drawing.Drawing2D.GraphicsPath)
End Interface
