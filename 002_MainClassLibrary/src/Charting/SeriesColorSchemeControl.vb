' Lets the user pick a series style (color, alpha, dash style, line width, marker style and size,
' and lightness offsets for marker edge and fill) and keeps a SeriesStyleScheme in step with it.
' Hue from HueGrid, alpha from cbAlpha and the style controls are pushed by UpdateGrid into the
' nested MarkerGridControl. That control draws a 9 by 11 grid of sample line-and-marker cells,
' where rows step lightness and columns step saturation. Picking a cell sets the line color, and
' OnSelectedColorSchemeChanged then derives the marker edge and fill colors and raises
' BaseColorChanged. The shared ignoreChange flag mutes handlers while BaseColor or MatchTo load
' values in code, so the event is raised at the end of a load rather than by each handler.
Imports System.Drawing.Drawing2D

Namespace Charting
''' <summary>
''' Displays a grid with selectable color values.
''' </summary>
Public Class SeriesColorSchemeControl
    Implements IBaseColorProvider

#Region "Fields"
    ''' <summary>
    ''' Delegate field kept for cell drawing; nothing in this class assigns or calls it.
    ''' </summary>
    Private drawItemHandler As DrawSeriesItemHandler
    ''' <summary>
    ''' True while values are being set from code; handlers that see it skip their grid refresh and
    ''' event so one load does not cascade into many updates.
    ''' </summary>
    Private ignoreChange As Boolean
    ''' <summary>
    ''' Cached lightness and saturation of BaseColor, refreshed in OnSelectedColorSchemeChanged and
    ''' exposed through the interface properties.
    ''' </summary>
    Private lLuminescence As Integer
    Private lReferenceBackColor As Color
    Private lSaturation As Integer
    ''' <summary>
    ''' The scheme being edited; MatchTo replaces it with the caller's instance, so later edits
    ''' change that object directly.
    ''' </summary>
    Private lSelectedStyleScheme As SeriesStyleScheme
#End Region

#Region "Private Methods"
    Private Sub cbAlpha_SelectedIndexChanged(ByVal sender As System.Object, _
                                              ByVal e As System.EventArgs) Handles cbAlpha.SelectedIndexChanged
        If ignoreChange Then Return
        UpdateGrid()
        OnSelectedColorSchemeChanged(New System.EventArgs)
    End Sub


    ''' <summary>
    ''' SelectionChangeCommitted fires only for user picks, so setting cobMarker from code in
    ''' MatchTo does not come here.
    ''' </summary>
    Private Sub cobMarker_SelectionChangeCommitted(ByVal sender As System.Object, _
                                                   ByVal e As System.EventArgs) Handles cobMarker.SelectionChangeCommitted
        lSelectedStyleScheme.MarkerStyle = CType(cobMarker.SelectedEnumValue, Series.MarkerStyleEnum)

        ' A scheme with no markers must still draw a line, so the dash style is forced to
        ' Continuous in both the combo and the scheme.
        If lSelectedStyleScheme.MarkerStyle = Series.MarkerStyleEnum.None Then
            cobDashStyle.SelectedEnumValue = LineStyle.DashStyleEnum.Continuous
            lSelectedStyleScheme.DashStyle = LineStyle.DashStyleEnum.Continuous
        End If
        UpdateGrid()
    End Sub


    Private Sub cobDashStyle_SelectionChangeCommitted(ByVal sender As System.Object, _
                                                      ByVal e As System.EventArgs) Handles cobDashStyle.SelectionChangeCommitted
        lSelectedStyleScheme.DashStyle = CType(cobDashStyle.SelectedEnumValue, LineStyle.DashStyleEnum)
        If lSelectedStyleScheme.DashStyle = LineStyle.DashStyleEnum.None Then
            ' käyrää ei piirretä, niin merkit täytyy aina näyttää
            cobMarker.SelectedEnumValue = Series.MarkerStyleEnum.Circle
            lSelectedStyleScheme.MarkerStyle = Series.MarkerStyleEnum.Circle
        End If
        UpdateGrid()
    End Sub


    Private Sub HueGrid_SelectedIndexChanged(ByVal sender As System.Object, _
                                             ByVal e As System.EventArgs) Handles HueGrid.SelectedIndexChanged
        If ignoreChange Then Return
        UpdateGrid()
        OnSelectedColorSchemeChanged(New System.EventArgs)
    End Sub


    ''' <summary>
    ''' Stores the picked cell color before the ignoreChange check, so the scheme's line color stays
    ''' current even during programmatic loads; only user picks echo saturation and lightness into
    ''' the text boxes.
    ''' </summary>
    Private Sub MarkerGrid_SelectedIndexChanged(ByVal sender As System.Object, _
                                                ByVal e As System.EventArgs)
        lSelectedStyleScheme.LineColor = MarkerGrid.SelectedColor
        If ignoreChange Then Return
        tbS.SetNumberWithoutValidation(MarkerGrid.SelectedS)
        tbL.SetNumberWithoutValidation(MarkerGrid.SelectedL)
        OnSelectedColorSchemeChanged(New System.EventArgs)
    End Sub


    ''' <summary>
    ''' Runs on Validated, not on every keystroke; the width is written to the scheme even while
    ''' ignoreChange is set.
    ''' </summary>
    Private Sub tbLineWidth_ValueChanged(ByVal sender As System.Object, _
                                             ByVal e As System.EventArgs) Handles tbLineWidth.Validated
        lSelectedStyleScheme.LineWidth = CType(tbLineWidth.Number, Single)
        If ignoreChange Then Return
        UpdateGrid()
    End Sub


    Private Sub tbMarkerEdge_ValueChanged(ByVal sender As System.Object, _
                                          ByVal e As System.EventArgs) Handles tbMarkerEdge.ValueChanged
        If ignoreChange Then Return
        UpdateGrid()
    End Sub


    Private Sub tbMarkerFill_ValueChanged(ByVal sender As System.Object, _
                                          ByVal e As System.EventArgs) Handles tbMarkerFill.ValueChanged
        If ignoreChange Then Return
        UpdateGrid()
    End Sub


    ''' <summary>
    ''' Like the line width, the marker scale reaches the scheme before the ignoreChange check,
    ''' which keeps it right when MatchTo sets the track bar.
    ''' </summary>
    Private Sub tbMarkerSize_ValueChanged(ByVal sender As System.Object, _
                                         ByVal e As System.EventArgs) Handles tbMarkerSize.ValueChanged
        lSelectedStyleScheme.MarkerScale = CType(tbMarkerSize.Value, Single)
        If ignoreChange Then Return
        UpdateGrid()
    End Sub


    ''' <summary>
    ''' Moving the grid selection raises the grid's own change, so ignoreChange is held around it to
    ''' keep that change from writing back into tbS and tbL; the scheme event is then raised once
    ''' here.
    ''' </summary>
    Private Sub tbS_Validated(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles tbS.Validated
        If ignoreChange Then Return
        ignoreChange = True
        MarkerGrid.SelectedS = CType(tbS.Number, Integer)
        ignoreChange = False
        OnSelectedColorSchemeChanged(New System.EventArgs)
    End Sub


    Private Sub tbL_Validated(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles tbL.Validated
        If ignoreChange Then Return
        ignoreChange = True
        MarkerGrid.SelectedL = CType(tbL.Number, Integer)
        ignoreChange = False
        OnSelectedColorSchemeChanged(New System.EventArgs)

    End Sub


    ''' <summary>
    ''' The alpha byte is the cbAlpha index itself, matching the BaseColor setter, which sets the
    ''' index from Color.A. Marker style and scale come from the scheme, while dash style and width
    ''' come from the controls.
    ''' </summary>
    Private Sub UpdateGrid()
        MarkerGrid.SetParams(CType(cbAlpha.SelectedIndex, Byte), HueGrid.SelectedHue, _
                             CType(cobDashStyle.SelectedEnumValue, LineStyle.DashStyleEnum), _
                             CType(tbLineWidth.Number, Single), _
                             lSelectedStyleScheme.MarkerStyle, lSelectedStyleScheme.MarkerScale, _
                             CType(tbMarkerEdge.Value, Integer), CType(tbMarkerFill.Value, Integer))
    End Sub
#End Region

#Region "IBaseColorProvider Members"
    ''' <summary>
    ''' Declared Private, but it implements the interface event, so outside code subscribes through
    ''' IBaseColorProvider.
    ''' </summary>
    Private Event SelectedColorSchemeChanged As System.EventHandler Implements IBaseColorProvider.BaseColorChanged

    ''' <summary>
    ''' The control always has some color, so it never reports a null base color.
    ''' </summary>
    Public ReadOnly Property BaseColorIsNull As Boolean Implements IBaseColorProvider.BaseColorIsNull
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property Hue() As Integer Implements IBaseColorProvider.Hue
        Get
            Return HueGrid.SelectedHue
        End Get
    End Property


    Private ReadOnly Property Luminescence() As Integer Implements IBaseColorProvider.Luminescence
        Get
            Return lLuminescence
        End Get
    End Property


    ''' <summary>
    ''' Stored here and passed on to the grid, which fills every cell background with it.
    ''' </summary>
    Public Property ReferenceBackColor() As System.Drawing.Color
        Get
            Return lReferenceBackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            lReferenceBackColor = value
            MarkerGrid.ReferenceBackColor = value
        End Set
    End Property


    Private ReadOnly Property Saturation() As Integer Implements IBaseColorProvider.Saturation
        Get
            Return lSaturation
        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' The getter returns the scheme's line color, which follows the selected grid cell.
    ''' </summary>
    Public Property BaseColor As Color Implements IBaseColorProvider.BaseColor
        Get
            Return SelectedStyleScheme.LineColor
        End Get
        Set(value As Color)

            ' With ignoreChange set, the cbAlpha and HueGrid handlers return early instead of each
            ' raising the event.
            ignoreChange = True
            Dim hueValue, sat, lum As Integer
            Color1.GetHSL(value, hueValue, sat, lum)
            cbAlpha.SelectedIndex = value.A
            HueGrid.SelectedHue = hueValue
            ' The grid takes the new hue and alpha before the selection is placed, so the selected
            ' cell's color is computed from them.
            UpdateGrid()
            tbS.SetNumberWithoutValidation(sat)
            tbL.SetNumberWithoutValidation(lum)
            ' Saturation and lightness are turned into a column and row; for example sat 80 and
            ' lum 60 select column 2, row 3.
            MarkerGrid.SetSelectedIndices(sat, lum)
            ignoreChange = False
            OnSelectedColorSchemeChanged(New EventArgs)
        End Set
    End Property


    Public ReadOnly Property SelectedStyleScheme() As SeriesStyleScheme
        Get
            Return lSelectedStyleScheme
        End Get
    End Property


    ''' <summary>
    ''' Loads every control from stl with handlers muted. ignoreChange is cleared before BaseColor
    ''' is assigned so that setter ends with one change event.
    ''' </summary>
    Public Sub MatchTo(ByVal stl As SeriesStyleScheme)
        ignoreChange = True
        lSelectedStyleScheme = stl
        Dim selColor As Color = stl.LineColor
        Dim hueValue, markerEdgeHue, markerFillHue, sat, markerEdgeSat, markerFillSat, lum, markerEdgeLum, markerFillLum As Integer

        ' With no line drawn, the marker edge color stands in as the base color, and the edge and
        ' fill offsets keep their current track bar values.
        If stl.DashStyle = LineStyle.DashStyleEnum.None Then
            selColor = stl.MarkerEdgeColor
        Else
            selColor = stl.LineColor
            Color1.GetHSL(selColor, hueValue, sat, lum)
            Color1.GetHSL(stl.MarkerEdgeColor, markerEdgeHue, markerEdgeSat, markerEdgeLum)
            ' Offsets are lightness differences from the line color, limited to -50..50; for
            ' example line lightness 40 with edge lightness 70 gives 30, and edge lightness 100
            ' gives 60, limited to 50.
            tbMarkerEdge.Value = Math1.Bounded(markerEdgeLum - lum, -50, 50)
            Color1.GetHSL(stl.MarkerFillColor, markerFillHue, markerFillSat, markerFillLum)
            tbMarkerFill.Value = Math1.Bounded(markerFillLum - lum, -50, 50)
        End If
        cobMarker.SelectedEnumValue = stl.MarkerStyle
        tbMarkerSize.Value = stl.MarkerScale
        cobDashStyle.SelectedEnumValue = stl.DashStyle
        tbLineWidth.SetNumberWithoutValidation(stl.LineWidth)
        ignoreChange = False
        BaseColor = selColor
    End Sub
    Public Sub MatchTo(ByVal ser As Series)
        MatchTo(New SeriesStyleScheme(ser))
    End Sub


    ''' <summary>
    ''' Hue is a read-only property, so VB passes a temporary copy and only saturation and
    ''' luminescence are stored. Edge and fill colors are then rebuilt from BaseColor with the track
    ''' bar offsets.
    ''' </summary>
    Protected Overridable Sub OnSelectedColorSchemeChanged(ByVal e As EventArgs)
        Color1.GetHSL(BaseColor, Hue, lSaturation, lLuminescence)
        lSelectedStyleScheme.MarkerEdgeColor = Color1.ShiftLuminescence(BaseColor, CType(tbMarkerEdge.Value, Integer), -1)
        lSelectedStyleScheme.MarkerFillColor = Color1.ShiftLuminescence(BaseColor, CType(tbMarkerFill.Value, Integer), -1)

        RaiseEvent SelectedColorSchemeChanged(Me, New System.EventArgs)

    End Sub
#End Region


    ''' <summary>
    ''' Button grid whose rows give lightness 90 down to 10 and columns give saturation 100 down to
    ''' 0 at the current hue and alpha. Each cell is drawn as a sample series.
    ''' </summary>
    Private Class MarkerGridControl
        Inherits ButtonGrid
#Region "Fields"
        Private lAlpha As Byte
        Private backBrush As SolidBrush = New SolidBrush(Me.BackColor)
        Private lHue As Integer
        ''' <summary>
        ''' Nothing when the dash style is None, which DrawCell reads as markers only; SetParams
        ''' replaces it on every parameter change.
        ''' </summary>
        Private linePen As Pen = New Pen(Brushes.Red, 2)
        Private markerFill As SolidBrush = New SolidBrush(Color.Red)
        Private markerScale As Single
        Private markerStyle As Series.MarkerStyleEnum = Series.MarkerStyleEnum.Circle
        Private lMarkerEdgeShift As Integer
        Private lMarkerFillShift As Integer
        Private markerPen As Pen = New Pen(Brushes.Red, 2)
        Private lReferenceBackColor As Color
        Private lSelectedColor As Color
#End Region

#Region "Properties"
        Public Property ReferenceBackColor() As Color
            Get
                Return lReferenceBackColor
            End Get
            Set(ByVal value As Color)
                lReferenceBackColor = value
                backBrush.Color = lReferenceBackColor
                UpdateGrid()
            End Set
        End Property


        Public ReadOnly Property SelectedColor() As Color
            Get
                Return lSelectedColor
            End Get
        End Property

        ''' <summary>
        ''' Row 0 is lightness 90 and each row is 10 lower, so row 3 gives 60. The setter keeps the
        ''' current column and moves only the row, limited to 0..8.
        ''' </summary>
        Public Property SelectedL As Integer
            Get
                Return 90 - SelectedRowIndex * 10
            End Get
            Set(value As Integer)

                Dim L As Integer = Math1.Bounded((90 - value) / 10, 0, 8)
                Dim S As Integer = SelectedColumnIndex
                MyBase.SetSelectedIndices(L, S)

            End Set
        End Property
        ''' <summary>
        ''' Column 0 is saturation 100 and each column is 10 lower, so column 2 gives 80. The setter
        ''' keeps the current row, limited to columns 0..10.
        ''' </summary>
        Public Property SelectedS As Integer
            Get
                Return 100 - SelectedColumnIndex * 10
            End Get
            Set(value As Integer)

                Dim L As Integer = SelectedRowIndex
                Dim S As Integer = Math1.Bounded((100 - value) / 10, 0, 10)
                MyBase.SetSelectedIndices(L, S)

            End Set
        End Property
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' The graphics state is saved and restored so the quality settings do not carry over to
        ''' the caller's drawing.
        ''' </summary>
        Protected Overrides Sub DrawCell(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal g As Graphics, ByVal bounds As Rectangle)
            Dim state As GraphicsState = g.Save()
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.FillRectangle(backBrush, bounds)
            ' Without a line, the marker edge is the cell color itself at width 1, and only the
            ' fill takes the fill offset.
            If linePen Is Nothing Then
                markerPen.Width = 1
                markerPen.Color = GetColor(rowIndex, columnIndex)
                markerFill.Color = Color1.ShiftLuminescence(markerPen.Color, lMarkerFillShift, -1)
            Else
                linePen.Color = GetColor(rowIndex, columnIndex)
                ' säädetään reuna oheneemmaksi
                markerPen.Width = CType(markerScale * linePen.Width * 0.25, Single)
                markerPen.Color = Color1.ShiftLuminescence(linePen.Color, lMarkerEdgeShift, -1)
                markerFill.Color = Color1.ShiftLuminescence(linePen.Color, lMarkerFillShift, -1)
                ' Horizontal sample line through the cell's vertical center, inset 2 pixels from
                ' each side.
                g.DrawLine(linePen, bounds.Left + 2, bounds.Y + bounds.Height \ 2, bounds.Right - 2, bounds.Y + bounds.Height \ 2)
            End If

            Series.DrawMarker(g, markerStyle, New Point(bounds.X + bounds.Width / 2, bounds.Y + bounds.Height / 2), markerPen, markerFill, markerScale, 2.0F)
            g.Restore(state)
        End Sub


        ''' <summary>
        ''' Maps a cell to HSL; row 3, column 2 gives saturation 80 and lightness 60 at the current
        ''' hue and alpha.
        ''' </summary>
        Private Function GetColor(ByVal rowIndex As Integer, ByVal columnIndex As Integer) As Color
            Return Color1.FromHSL(lHue, 100 - columnIndex * 10, 90 - rowIndex * 10, lAlpha)
        End Function


        Public Sub New()
            MyBase.New()
            ' Nine rows and eleven columns match the 10-step lightness range 90..10 and saturation
            ' range 100..0.
            rowCount = 9
            columnCount = 11
        End Sub


        Protected Overrides Sub OnSelectedIndexChanged(ByVal e As System.EventArgs)
            ' An index of -1 means no selection, and the selected color becomes the default Color
            ' value.
            If SelectedColumnIndex = -1 OrElse SelectedRowIndex = -1 Then
                lSelectedColor = Nothing
            Else
                lSelectedColor = GetColor(SelectedRowIndex, SelectedColumnIndex)
            End If
            MyBase.OnSelectedIndexChanged(e)
        End Sub


        ''' <summary>
        ''' The old line pen is disposed before it is replaced. The black brush is only a
        ''' placeholder, since DrawCell sets the pen color per cell.
        ''' </summary>
        Public Sub SetParams(ByVal alpha As Byte, ByVal hue As Integer, ByVal dashStyle As LineStyle.DashStyleEnum, ByVal lineWidth As Single, ByVal markerStyle As Series.MarkerStyleEnum, ByVal markerScale As Single, ByVal markerEdgeShift As Integer, ByVal markerFillShift As Integer)
            lAlpha = alpha
            lHue = hue
            If linePen IsNot Nothing Then linePen.Dispose()
            If dashStyle = LineStyle.DashStyleEnum.None Then
                linePen = Nothing
            Else
                linePen = New Pen(Brushes.Black, lineWidth)
                If dashStyle <> LineStyle.DashStyleEnum.Continuous Then
                    LineStyle.SetPenDashPattern(linePen, dashStyle, 1)
                End If
            End If
            Me.markerStyle = markerStyle
            Me.markerScale = markerScale
            lMarkerEdgeShift = markerEdgeShift
            lMarkerFillShift = markerFillShift
            UpdateGrid()
            Me.Refresh()
            ' The selection has not moved, but its color depends on hue and alpha, so the selected
            ' color is recomputed and the base change is raised again.
            OnSelectedIndexChanged(New System.EventArgs)
        End Sub


        ''' <summary>
        ''' Takes saturation first and lightness second and turns them into row and column;
        ''' lightness 60 and saturation 80 give row 3, column 2.
        ''' </summary>
        Public Sub SetSelectedIndices(ByVal S As Integer, ByVal L As Integer)
            Dim row As Integer = Math1.Bounded((90 - L) / 10, 0, 8)
            Dim col As Integer = Math1.Bounded((100 - S) / 10, 0, 10)
            MyBase.SetSelectedIndices(row, col)
        End Sub


        ''' <summary>
        ''' The line pen may be Nothing when the dash style is None, so only it is checked before
        ''' disposal.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                backBrush.Dispose()
                If linePen IsNot Nothing Then linePen.Dispose()
                markerFill.Dispose()
                markerPen.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub


#End Region

    End Class

End Class
End Namespace
