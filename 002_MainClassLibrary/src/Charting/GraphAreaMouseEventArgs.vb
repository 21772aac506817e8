' Carries one mouse event on the chart's graph area: the button pressed, the position in control
' pixels and the matching position in graph coordinates.
Namespace Charting
Public Class GraphAreaMouseEventArgs
    Private lButton As MouseButtons
    Private lPointOnControl As Point
    Private lPointOnGraph As Vector2d

    Public ReadOnly Property Button As MouseButtons
        Get
            Return lButton
        End Get
    End Property

    Public ReadOnly Property PointOnControl As System.Drawing.Point
        Get
            Return lPointOnControl
        End Get
    End Property

    Public ReadOnly Property PointOnGraph As MainClassLibrary.Vector2d
        Get
            ' Returns the result of Clone rather than the stored vector.
            Return lPointOnGraph.Clone
        End Get
    End Property

    Public Sub New(button As MouseButtons, pointOnControl As Point, pointOnGraph As Vector2d)
        lButton = button
        lPointOnGraph = pointOnGraph
        lPointOnControl = pointOnControl
    End Sub

End Class
End Namespace
