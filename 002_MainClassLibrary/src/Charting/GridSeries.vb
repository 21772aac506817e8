' Draws a straight line across the whole axis range at one fixed value, as a two-point Series.
' UpdatePoints writes both points from the current axis limits. It runs whenever OrientX or Value
' changes and again at every Layout, so the line keeps spanning the axis after the range changes.
Imports System.Drawing.Drawing2D

Namespace Charting
Public Class GridSeries
    Inherits Series

    Private lOrientX As Boolean
    Private lValue As Double

    ''' <summary>
    ''' Orientation of grid: X-values are constant if True, else Y-values are constant.
    ''' </summary>
    Public Property OrientX As Boolean
        Get
            Return lOrientX
        End Get
        Set(value As Boolean)
            lOrientX = value
            UpdatePoints(Me)
            lChart.InvalidateLayout()
        End Set
    End Property

    Public Property Value As Double
        Get
            Return lValue
        End Get
        Set(Value As Double)
            ' The value is stored even when it is rejected; NaN or infinite values set the series
            ' error, and UpdatePoints then leaves the old points in place.
            lValue = Value

            If Double.IsNaN(Value) Then
                SetError(Me, "Value is NaN.")
            ElseIf Double.IsInfinity(Value) Then
                SetError(Me, "Value is infinite.")
            Else
                ClearError(Me)
            End If

            UpdatePoints(Me)
            lChart.InvalidateLayout()
        End Set
    End Property

    Protected Friend Overrides Function Layout(ByRef isTransparent As Boolean) As Boolean
        UpdatePoints(Me)
        Return MyBase.Layout(isTransparent)
    End Function

    Public Sub New(chart As ChartRenderer,
                   name As String)
        MyBase.New(chart, name)
        IgnoreForAutoExtents = True
        ' Exactly two slots per axis, holding the start and the end of the line.
        valuesInternalX = New Double(1) {}
        valuesInternalY = New Double(1) {}
    End Sub

    ''' <summary>
    ''' Updates the points to be drawn for a GridSeries.
    ''' </summary>
    ''' <param name="gs">The controlling <see cref="GridSeries">GridSeries</see> instance
    ''' to consider when updating the points.</param>
    Private Shared Sub UpdatePoints(gs As GridSeries)
        If gs.HasError Then Return

        ' With OrientX True both Y values equal Value and X runs from AxisX.MinValue to
        ' AxisX.MaxValue, giving a horizontal line. Otherwise the line is vertical; for example,
        ' Value 3 with AxisY from 0 to 10 gives the points (3, 0) and (3, 10).
        If gs.lOrientX Then
            gs.valuesInternalX(0) = gs.lChart.AxisX.MinValue
            gs.valuesInternalX(1) = gs.lChart.AxisX.MaxValue
            gs.valuesInternalY(0) = gs.lValue
            gs.valuesInternalY(1) = gs.lValue
        Else
            gs.valuesInternalX(0) = gs.lValue
            gs.valuesInternalX(1) = gs.lValue
            gs.valuesInternalY(0) = gs.lChart.AxisY.MinValue
            gs.valuesInternalY(1) = gs.lChart.AxisY.MaxValue
        End If

    End Sub

End Class
End Namespace
