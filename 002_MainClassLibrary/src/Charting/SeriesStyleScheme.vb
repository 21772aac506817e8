Namespace Charting

    ''' <summary>
    ''' The marker and line settings of a series, kept apart from any series so that they can be
    ''' edited and applied to several series.
    ''' </summary>
    Public Class SeriesStyleScheme

        Public Property DashStyle As LineStyle.DashStyleEnum
        Public Property LineColor As Color
        Public Property LineWidth As Single
        Public Property MarkerEdgeColor As Color
        Public Property MarkerFillColor As Color
        Public Property MarkerScale As Single
        Public Property MarkerStyle As Series.MarkerStyleEnum

        ''' <summary>
        ''' Takes the settings of the series ser.
        ''' </summary>
        Public Sub New(ByVal ser As Series)
            DashStyle = ser.LineStyle.DashStyle
            LineColor = ser.LineStyle.Color
            LineWidth = ser.LineStyle.Width
            MarkerEdgeColor = ser.MarkerColor
            MarkerFillColor = ser.MarkerFillColor
            MarkerScale = ser.MarkerScale
            MarkerStyle = ser.MarkerStyle
        End Sub

    End Class

End Namespace
