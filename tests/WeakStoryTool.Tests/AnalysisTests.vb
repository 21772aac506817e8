Imports MainClassLibrary
Imports WeakStoryTool

''' <summary>
''' The program's own types as its jobs use them.
''' </summary>
Public Class AnalysisTests

    ''' <summary>
    ''' The custom backbone grid binds its columns to "PropertyValue(Deformations)" and
    ''' "PropertyValue(Forces)" of the wrapper's rows; its cells read and write them by reflection.
    ''' </summary>
    <Fact>
    Public Sub CustomBackboneGridRowsEditTheLiveCurve()
        Dim b As New BackboneCurve()
        Dim w As New ArrayPropertyWrapper(b, "Deformations", "Forces")
        Dim changes As Integer
        AddHandler w.PropertyValueChanged, Sub(s, e) changes += 1

        Assert.Equal(BackboneCurve.PointCount, w.BindableList.Count)
        Assert.True(Reflection.SetPropertyValue(w.BindableList(3), "PropertyValue(Forces)", "12.5"))
        Assert.Equal(12.5, b.Force(3))
        Assert.Equal(1, changes)

        ' A template matched onto the curve shows in the rows.
        BackboneCurve.Match(BackboneCurve.CreateFromTemplate(100, 50, 2, 60), b)
        Assert.Equal(0.5, Reflection.GetPropertyValue(w.BindableList(1), "PropertyValue(Deformations)"))
        Assert.Equal(60.0, Reflection.GetPropertyValue(w.BindableList(3), "PropertyValue(Forces)"))
    End Sub

End Class
