Imports MainClassLibrary.Printing

Namespace Charting

    ''' <summary>
    ''' A panel that shows a chart and prints it on the pages of a print document.
    ''' </summary>
    Public Class ChartPanel
        Inherits Panel
        Implements IPrintableComponent

        Private WithEvents lChart As New ChartRenderer
        Private lPrintAsBitmap As Boolean
        Private lSuppressRedraw As Boolean

#Region "Properties"

        Public ReadOnly Property AxisX() As ChartRenderer.AxisClass
            Get
                Return lChart.AxisX
            End Get
        End Property

        Public ReadOnly Property AxisY() As ChartRenderer.AxisClass
            Get
                Return lChart.AxisY
            End Get
        End Property

        ''' <summary>
        ''' Gets the chart drawn by the panel.
        ''' </summary>
        Public ReadOnly Property Chart() As ChartRenderer
            Get
                Return lChart
            End Get
        End Property

        Public Property EqualScales() As Boolean
            Get
                Return lChart.EqualScales
            End Get
            Set(ByVal value As Boolean)
                lChart.EqualScales = value
            End Set
        End Property

        Public ReadOnly Property Legend() As ChartRenderer.LegendClass
            Get
                Return lChart.Legend
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets a value of true to print the chart as a bitmap image rather than as
        ''' drawing commands.
        ''' </summary>
        Public Property PrintAsBitmap() As Boolean
            Get
                Return lPrintAsBitmap
            End Get
            Set(ByVal value As Boolean)
                lPrintAsBitmap = value
            End Set
        End Property

        Public Property ShowLegend() As Boolean
            Get
                Return lChart.ShowLegend
            End Get
            Set(ByVal value As Boolean)
                lChart.ShowLegend = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value of true to keep the panel from repainting while the series change.
        ''' </summary>
        Public Property SuppressRedraw() As Boolean
            Get
                Return lSuppressRedraw
            End Get
            Set(ByVal value As Boolean)
                lSuppressRedraw = value
            End Set
        End Property

        Public ReadOnly Property Title() As TextObject
            Get
                Return lChart.Title
            End Get
        End Property

#End Region

#Region "Methods"

        Public Sub AddSeries(ByVal ser As ISeries)
            lChart.SeriesCollection.Add(ser)
        End Sub

        Public Sub AddSeriesRange(ByVal items As IEnumerable(Of ISeries))
            lChart.SeriesCollection.AddRange(items)
        End Sub

        ''' <summary>
        ''' Returns a new grid series of this chart; it is shown once added.
        ''' </summary>
        Public Function GetNewGridSeries(ByVal name As String) As GridSeries
            Return New GridSeries(lChart, name)
        End Function

        ''' <summary>
        ''' Returns a new series of this chart; it is shown once added.
        ''' </summary>
        Public Function GetNewSeries(ByVal name As String) As Series
            Return New Series(lChart, name)
        End Function

        ''' <summary>
        ''' Adds the chart to the pending page of e, to be drawn in rect after the context
        ''' provider is set up with contextArgs.
        ''' </summary>
        Public Sub Paginate(ByVal e As PrintPageEventArgs, ByVal rect As RectangleF, ByVal contextProvider As IPrintContextProvider, ByVal contextArgs As Object)
            e.PendingPage.AddContent(contextProvider, contextArgs, Me, rect)
        End Sub

        Public Sub PrintPage(ByVal e As PrintPageEventArgs, ByVal customArgs As Object) Implements IPrintableComponent.PrintPage
            Dim rect As RectangleF = CType(customArgs, RectangleF)
            If Not lPrintAsBitmap Then
                lChart.Draw(e.Graphics, rect)
                Return
            End If
            ' The page is in hundredths of an inch, so a factor of 3 gives a 300 dpi image.
            Const k As Single = 3
            Using bmp As New Bitmap(CInt(rect.Width * k), CInt(rect.Height * k)), g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.ScaleTransform(k, k)
                lChart.Draw(g, New RectangleF(0, 0, rect.Width, rect.Height))
                e.Graphics.DrawImage(bmp, rect)
            End Using
        End Sub

        ''' <summary>
        ''' Lays the chart out again and repaints it.
        ''' </summary>
        Public Sub RedrawChart()
            lChart.InvalidateLayout()
            Invalidate()
        End Sub

        Public Sub RemoveAllSeries()
            lChart.SeriesCollection.Clear()
        End Sub

        Private Sub lChart_Invalidated(ByVal sender As Object, ByVal e As EventArgs) Handles lChart.Invalidated
            If Not lSuppressRedraw Then Invalidate()
        End Sub

        Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
            MyBase.OnBackColorChanged(e)
            lChart.brushes(ItemTypeEnum.ChartArea).Color = BackColor
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            lChart.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            lChart.Draw(e.Graphics, ClientRectangle)
        End Sub

        Public Sub New()
            DoubleBuffered = True
            ResizeRedraw = True
        End Sub

#End Region

    End Class

End Namespace
