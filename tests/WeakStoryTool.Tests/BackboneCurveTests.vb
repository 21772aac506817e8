Imports WeakStoryTool

''' <summary>
''' The backbone curve that the custom assembly form builds with "Create from Template" and drapes
''' over the assembly's own curve.
''' </summary>
Public Class BackboneCurveTests

    <Fact>
    Public Sub TemplateCurveMatchedOntoAnotherCurve()
        Dim template As BackboneCurve = BackboneCurve.CreateFromTemplate(100, 50, 2, 60)
        Dim dest As New BackboneCurve()
        Dim liveForces As Double() = dest.Forces

        BackboneCurve.Match(template, dest)

        ' Origin, yield point at Fy / K, ultimate point, then steps of half the yield deformation at Fu.
        Assert.Equal(New Double() {0, 0.5, 2, 2.25, 2.5, 2.75, 3, 3.25, 3.5, 3.75}, dest.Deformations)
        Assert.Equal(New Double() {0, 50, 60, 60, 60, 60, 60, 60, 60, 60}, dest.Forces)
        ' Match copies into the existing arrays, so an array taken earlier sees the values.
        Assert.Same(liveForces, dest.Forces)
        Assert.Equal(0.5, dest(1))
    End Sub
End Class
