Option Explicit On
Option Strict On

''' <summary>
''' Holds one force-deformation curve as two parallel arrays of PointCount (10) entries, where the
''' same index pairs a deformation with its force.
''' </summary>
Public Class BackboneCurve
    ''' <summary>
    ''' Deformation values of the curve
    ''' </summary>
    Private lDeformations() As Double
    ''' <summary>
    ''' Force values of the curve
    ''' </summary>
    Private lForces() As Double
    ''' <summary>
    ''' The number of points in a force-deformation curve within WeakStoryTool.
    ''' </summary>
    Public Const PointCount As Integer = 10

    ''' <summary>
    ''' This is the default indexer, so curve(i) returns the deformation at point i, not the force.
    ''' </summary>
    Default Public Property Deformation(ByVal index As Integer) As Double
        Get
            Return lDeformations(index)
        End Get
        Set(ByVal value As Double)
            lDeformations(index) = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the live array, so writing into it changes this curve.
    ''' </summary>
    Public ReadOnly Property Deformations() As Double()
        Get
            Return lDeformations
        End Get
    End Property
    Public Property Force(ByVal index As Integer) As Double
        Get
            Return lForces(index)
        End Get
        Set(ByVal value As Double)
            lForces(index) = value
        End Set
    End Property
    Public ReadOnly Property Forces() As Double()
        Get
            Return lForces
        End Get
    End Property

    ''' <summary>
    ''' Shared by every curve, and only assigned through this setter.
    ''' </summary>
    Public Shared Property StandardDeformations() As Double()
        Get
            Return lStandardDeformations
        End Get
        Set(ByVal value As Double())
            lStandardDeformations = value
        End Set
    End Property
    Private Shared lStandardDeformations() As Double
    ''' <summary>
    ''' Creates a deep copy of this backbone curve.
    ''' </summary>
    ''' <returns>A copy of this backbone curve.</returns>
    Public Function Clone() As BackboneCurve
        Dim lNewBackboneCurve As New BackboneCurve
        ' The arrays are cloned so the copy and the original never share storage.
        lNewBackboneCurve.lDeformations = DirectCast(lDeformations.Clone(), Double())
        lNewBackboneCurve.lForces = DirectCast(lForces.Clone(), Double())
        Return lNewBackboneCurve
    End Function

    ''' <summary>
    ''' Convenience function to create a standardized CFS backbone curve from basic parameters
    ''' </summary>
    ''' <param name="K">Initial stiffness</param>
    ''' <param name="FY">yield strength</param>
    ''' <param name="DU">ultimate deformation</param>
    ''' <param name="FU">ultimate strength</param>
    ''' <returns>An instance of backbone curve</returns>
    ''' <remarks>The idea here is that you can start out with K, Fy, dU, and Fu and pass these to this function to get a default backbone curve.</remarks>
    Public Shared Function CreateFromTemplate(ByVal K As Double, ByVal FY As Double, ByVal DU As Double, ByVal FU As Double) As BackboneCurve
        Dim lDefaultBackbone As New BackboneCurve

        ' Yield deformation is FY / K. With K = 100 and FY = 50, this gives 0.5. Because this is
        ' Double division, K = 0 yields infinity or NaN rather than an exception.
        Dim lDeformation As Double = FY / K
        Dim lIndex As Integer
        lDefaultBackbone.lDeformations(lIndex) = 0
        lDefaultBackbone.lForces(lIndex) = 0
        lIndex += 1
        lDefaultBackbone.lDeformations(lIndex) = lDeformation
        lDefaultBackbone.lForces(lIndex) = FY
        lIndex += 1
        lDefaultBackbone.lDeformations(lIndex) = DU
        lDefaultBackbone.lForces(lIndex) = FU
        lIndex += 1
        ' Points 3 to 9 extend past the ultimate point by half the yield deformation each, at
        ' force FU. With DU = 2 and a yield deformation of 0.5, they run 2.25, 2.5 and so on up to
        ' 3.75.
        For lIndex = 3 To 9
            lDefaultBackbone.lDeformations(lIndex) = lDefaultBackbone.lDeformations(lIndex - 1) + (0.5 * lDeformation)
            lDefaultBackbone.lForces(lIndex) = FU
        Next

        Return lDefaultBackbone
    End Function
    ''' <summary>
    ''' Sets the deformation and force values in the destination backbone to match the values in the source backbone.  It basically drapes the destination backbone over the source backbone.
    ''' </summary>
    Public Shared Sub Match(ByVal source As BackboneCurve, ByVal dest As BackboneCurve)
        ' Copies values into dest's existing arrays, so array references already taken from dest
        ' see the new values.
        For lIndex As Integer = 0 To 9
            dest.lDeformations(lIndex) = source.lDeformations(lIndex)
            dest.lForces(lIndex) = source.lForces(lIndex)
        Next lIndex
    End Sub

    Public Sub New()
        ReDim lDeformations(9), lForces(9)
    End Sub
End Class
