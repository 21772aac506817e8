' Fills the region between two existing Series as one hatched polygon, and takes part in the chart
' and legend as its own ISeries. Layout must run before Draw. Layout lays out both bounding
' series, then joins their control-space points into one outline: the first series in order, then
' the second reversed. Draw fills that outline with the hatch brush. Setters that change the
' legend or the auto-extents call the chart's InvalidateLayout. The legend swatch is a plain
' hatched rectangle sized by CalculateLegendLayoutSize.
Imports System.Drawing.Drawing2D

Namespace Charting
Public Class AreaSeries
    Implements ISeries

    Protected lChart As ChartRenderer ' The chart with which the Series is associated
    Private lErrorMessage As String ' Error message.
    Private lBoundingBox As New BoundingBox
    Private lHasError As Boolean ' Set to True if an error occurs within this class.
    Private lHatchStyle As New HatchStyle(Color.FromArgb(100, 0, 0, 0)) ' Hatching info e.g. color, style
    Private lLegendImageSize As SizeF ' The size to use when drawing the legend swatch. 
    Private lIsValidLayout As Boolean ' Has layout been calculated since last invalidation? (Read only)
    Private lLegendLayoutArea As RectangleF ' Where it was most recently drawn on the legend.
    Private lLegendLocation As LegendLocationEnum = LegendLocationEnum.Internal ' Where to draw it (ChatArea, LegendArea, NoLegend)
    Private lName As String
    Private lIgnoreForAutoExtents As Boolean = True ' If this is True then the Extents will NOT be included when doing the auto-Extents function
    ''' <summary>
    ''' Closed outline in control coordinates, built by Layout and filled by Draw; it stays Nothing
    ''' until the first successful Layout.
    ''' </summary>
    Protected lPointsControlCS() As PointF
    Private lRenderTextMode As TextRenderer.RenderModeEnum
    Private lSeries0 As Series
    Private lSeries1 As Series

    Public ReadOnly Property BoundingBox As BoundingBox Implements IBoundingBox.BoundingBox
        Get
            ' Returns the result of Clone rather than the field itself.
            Return lBoundingBox.Clone
        End Get
    End Property

    ReadOnly Property Chart As ChartRenderer Implements ISeries.Chart
        Get
            Return lChart
        End Get
    End Property

    Public ReadOnly Property ErrorMessage As String Implements ISeries.ErrorMessage
        Get
            Return lErrorMessage
        End Get
    End Property

    Public ReadOnly Property HasError As Boolean Implements ISeries.HasError
        Get
            Return lHasError
        End Get
    End Property

    Public ReadOnly Property HatchStyle As HatchStyle
        Get
            Return lHatchStyle
        End Get
    End Property

    Public Property IgnoreForAutoExtents As Boolean Implements ISeries.IgnoreForAutoExtents
        Get
            Return lIgnoreForAutoExtents
        End Get
        Set(value As Boolean)
            lIgnoreForAutoExtents = value
            ' Toggling this changes which series feed the auto-extents, so the chart layout is
            ' invalidated.
            lChart.InvalidateLayout()
        End Set
    End Property

    ''' <summary>
    ''' Fading is not supported: the getter always returns False and the setter discards its value.
    ''' </summary>
    Public Property IsFaded As Boolean Implements ISeries.IsFaded
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public ReadOnly Property IsSelectable As Boolean Implements ISeries.IsSelectable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Selection is not supported either: IsSelectable is False, this getter returns False and the
    ''' setter discards its value.
    ''' </summary>
    Public Property IsSelected As Boolean Implements ISeries.IsSelected
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public ReadOnly Property IsValidLayout As Boolean Implements ISeries.IsValidLayout
        Get
            Return lIsValidLayout
        End Get
    End Property

    Public ReadOnly Property LegendImageSize As SizeF Implements ISeries.LegendImageSize
        Get
            Return lLegendImageSize
        End Get
    End Property

    Public ReadOnly Property LegendLayoutArea As RectangleF Implements ISeries.LegendLayoutArea
        Get
            Return lLegendLayoutArea
        End Get
    End Property

    Public Property LegendLocation As LegendLocationEnum Implements ISeries.LegendLocation
        Get
            Return lLegendLocation
        End Get
        Set(value As LegendLocationEnum)
            lLegendLocation = value
            lChart.InvalidateLayout()
        End Set
    End Property

    Public Property Name As String Implements ISeries.Name
        Get
            Return lName
        End Get
        Set(value As String)
            ' In Visual Basic a Nothing string compares equal to "", so both Nothing and an empty
            ' name are rejected before the chart is invalidated; the constructor does not apply
            ' this check.
            If value = "" Then
                Throw New Exception("Blank names not allowed")
            End If

            lName = value
            lChart.InvalidateLayout()
        End Set
    End Property

    Public Property RenderTextMode As TextRenderer.RenderModeEnum Implements ISeries.RenderTextMode
        Get
            Return lRenderTextMode
        End Get
        Set(value As TextRenderer.RenderModeEnum)
            ' Unlike the other setters, this one does not invalidate the chart layout.
            lRenderTextMode = value
        End Set
    End Property

    Public ReadOnly Property Series0 As Series
        Get
            Return lSeries0
        End Get
    End Property

    Public ReadOnly Property Series1 As Series
        Get
            Return lSeries1
        End Get
    End Property

    ''' <summary>
    ''' An area series has no point labels; the body is empty.
    ''' </summary>
    Public Sub DrawPointLabels(g As Graphics) Implements ISeries.DrawPointLabels

    End Sub

    ''' <summary>
    ''' The swatch is the default 30 by 10 line swatch size, scaled by the layout scale.
    ''' </summary>
    Public Sub CalculateLegendLayoutSize(g As Graphics) Implements ISeries.CalculateLegendLayoutSize
        ' For example, LayoutScale 2 gives a 60 by 20 swatch; the entry size then comes from the
        ' shared legend helper, using the name and this swatch.
        lLegendImageSize = New SizeF(30 * lChart.LayoutScale, 10 * lChart.LayoutScale)
        lLegendLayoutArea.Size = ChartRenderer.LegendClass.GetEntrySize(lChart, g, lName, lLegendImageSize)
    End Sub

    Friend Function Layout(ByRef hasTransparency As Boolean) As Boolean Implements ISeries.Layout
        ' Cleared first so that any early failure return leaves the series marked as not laid out.
        lIsValidLayout = False

        Dim i As Integer
        Dim j As Integer

        Dim tempHasTransparency As Boolean

        Dim points0() As PointF
        Dim points1() As PointF

        Dim s0 = lSeries0
        ' Each child's transparency flag goes into a scratch variable and is discarded; only the
        ' hatch colour decides this series' transparency.
        tempHasTransparency = False
        If Not s0.Layout(tempHasTransparency) Then
            lHasError = True
            ' The child's error text is prefixed so the caller can tell which boundary failed;
            ' Series1 is not laid out when Series0 fails.
            lErrorMessage = "Series0 invalid: " & lSeries0.ErrorMessage
            Return False
        End If

        Dim s1 = lSeries1
        tempHasTransparency = False
        If Not s1.Layout(tempHasTransparency) Then
            lHasError = True
            lErrorMessage = "Series1 invalid: " & lSeries1.ErrorMessage
            Return False
        End If

        ' Any alpha below 255 on the hatch foreground means the fill blends with what lies
        ' beneath; for example, alpha 100 gives True.
        hasTransparency = (lHatchStyle.ForeColor.A <> 255)

        points0 = lSeries0.lPointsCS
        points1 = lSeries1.lPointsCS

        ' The outline runs forward along Series0 and back along Series1, so the two ends of the
        ' curves are joined by the middle edge and the closing edge. Example: 3 points in Series0
        ' and 2 in Series1 give 5 entries: s0[0], s0[1], s0[2], s1[1], s1[0]. FillPolygon then
        ' closes s1[0] back to s0[0].
        ReDim lPointsControlCS(points0.Length + points1.Length - 1)
        For i = 0 To points0.Length - 1
            lPointsControlCS(j) = points0(i)
            j = j + 1
        Next

        For i = points1.Length - 1 To 0 Step -1
            lPointsControlCS(j) = points1(i)
            j = j + 1
        Next
        lErrorMessage = ""
        lHasError = False
        lIsValidLayout = True

        Return True
    End Function

    Protected Friend Overridable Sub Draw(g As Graphics, context As GraphicsContextEnum) Implements ISeries.Draw
        ' Filling happens only when the context includes the Foreground flag; other passes draw
        ' nothing.
        If (context And GraphicsContextEnum.Foreground) > 0 Then
            g.FillPolygon(lHatchStyle.HatchBrush, lPointsControlCS)

        End If
    End Sub

    Public Overridable Sub DrawSwatch(g As Graphics, bounds As RectangleF, scale As Single) Implements ISeries.DrawSwatch
        ' The scale argument is not used; the bounds are filled exactly as given.
        g.FillRectangle(lHatchStyle.HatchBrush, bounds)
    End Sub

    Public Sub New(chart As ChartRenderer,
                   name As String,
                   series0 As Series,
                   series1 As Series)

        ' Only references are stored here; the name is not validated and no layout is done.
        lName = name
        lChart = chart
        lSeries0 = series0
        lSeries1 = series1


    End Sub

    ''' <summary>
    ''' Changes the location of the upper-left corner of the legend.
    ''' </summary>
    ''' <param name="x">x-coordinate of the series' swatch (control coords).
    ''' </param>
    ''' <param name="y">y-coordinate of the series' swatch (control coords).
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    Friend Sub SetLegendLayoutLocation(x As Single, y As Single) Implements ISeries.SetLegendLayoutLocation
        ' Only the position changes; the size set by CalculateLegendLayoutSize is kept.
        lLegendLayoutArea.X = x
        lLegendLayoutArea.Y = y
    End Sub
End Class
End Namespace
