' Plots backbone curves (force in kips against drift in percent) for the shear walls of the active
' level. Each wall's forces are scaled by the absolute cosine between its orientation and a chosen
' angle. RefreshChart does all the work. The checkbox, radio-button, angle-box and parent-change
' handlers each call it. Selected walls are highlighted and placed after faded unselected walls.
' An optional black "Sum" series adds up each counted wall's force, interpolated at the standard
' deformations. Walls are filtered by the panel's view mode, so before-retrofit and after-retrofit
' views plot different walls.
Imports TormeVex
Imports MainClassLibrary
Imports MainClassLibrary.Charting

Public Class BackboneChartControl
#Region " Fields "
    Friend levelsControl As LevelsControl
#End Region

#Region "Ctor"
    Public Sub New()
        Me.InitializeComponent()
    End Sub
#End Region


#Region "Control Events"

    Private Sub bClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bClose.Click
        Me.levelsControl.DisposeControl( LevelsControl.ControlTypeEnum.backboneChartControl )
    End Sub

    Private Sub chkbAddCurves_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkbAddCurves.CheckedChanged
        Me.RefreshChart( false )
    End Sub

    Private Sub chkbShowLegend_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles chkbShowLegend.CheckedChanged
        Me.RefreshChart( false )
    End Sub

    Private Sub CadPanel_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.RefreshChart( false )
    End Sub

    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        MyBase.OnParentChanged( e )
        ' With no Document, axis setup and the refresh are skipped; they run when the control gets
        ' a parent that supplies one.
        If Me.Document Is Nothing Then Return

        Dim pan As CadPanel = Me.Parent

        Me.Chart.AxisX.Title.TextStyle.FontSize = 10
        Me.Chart.AxisY.Title.TextStyle.FontSize = 10
        Me.Chart.BackColor = Color.White

        Me.Chart.AxisX.Title.Text = "Drift, %"
        Me.Chart.AxisY.Title.Text = "Force, kips"

        Me.RefreshChart( False )
    End Sub

    Private Sub rbX_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbX.CheckedChanged
        If Me.rbX.Checked Then
            ' Choosing X sets the projection angle to 0 degrees, so forces are taken along the X
            ' direction.
            Me.tbAngle.Text = 0
            Me.RefreshChart( false )
        End If
    End Sub

    Private Sub rbY_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbY.CheckedChanged
        If Me.rbY.Checked Then
            ' Choosing Y sets 90 degrees, so forces are taken along the Y direction.
            Me.tbAngle.Text = 90
            Me.RefreshChart( false )
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds every series from scratch. Passing True leaves the final RedrawChart call to the
    ''' caller. The method returns early, leaving the chart untouched, when the control is hidden or
    ''' there is no active level.
    ''' </summary>
    Friend Sub RefreshChart( ByVal suppressRedraw As Boolean )
        If Not Me.Visible Then Return

        If Document Is Nothing Then Return
        If Document.ActiveLevel Is Nothing Then Return

        Dim mainChart As ChartPanel = Me.Chart
        Dim level As LevelBase = Document.ActiveLevel
        Dim pan As CadPanel = Document.CadPanel

        ' Redraw stays off while the series are removed and rebuilt; it is switched back on at the
        ' end, even when there are no walls.
        mainChart.SuppressRedraw = True
        mainChart.RemoveAllSeries()

        Dim xDeform As Double()

        Dim shWalls As ShearwallDictionary = CType (level.Shearwalls, ShearwallDictionary)
        If shWalls.Count <> 0 Then

            Dim selShWalls As List(Of eEntity) = eEntity.FilteredClassList( pan.SelectedEntities, "Shearwall" )

            Dim ser As Charting.Series

            Dim selectedSeries As New List(Of Series)()
            Dim nonSelectedSeries As New List(Of Series)()

            Dim drawAllLines As Boolean
            ' When none or all of the walls are selected, every plotted wall is drawn highlighted.
            If selShWalls.Count = shWalls.Count OrElse selShWalls.Count = 0 Then drawAllLines = True

            Dim counter As Integer

            ' For example, 90 degrees gives dirVec (0,1), so a wall oriented along X gets a cosine
            ' of 0 and plots as zero force.
            Dim angle As Double = Me.tbAngle.Number * Math.PI / 180
            Dim dirVec As Vector2d = New Vector2d(Math.Cos(angle), Math.Sin(angle))

            Dim selectedCounter As Integer = 0
            Dim nonSelCounter As Integer = 0

            Dim dispData As Double()

            ' Holds ten projected force values; the copy loop requires each wall's Backbone.Forces
            ' to have at least ten entries.
            xDeform = New Double(9) {}

            For Each sw In CType (level.Shearwalls, ShearwallDictionary)

                If sw.SheathingAssembly Is Nothing Then
                    Continue For
                End If

                ' Outside the after-retrofit view, walls with a retrofit assembly are skipped. In
                ' that view, a wall is skipped when its assembly type lacks bit 1 and the wall is
                ' removed during retrofit.
                If Not pan.ViewMode = ViewModeEnum.AfterRetrofit Then
                    If (sw.SheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) <> 0 Then
                        Continue For
                    End If
                Else
                    If (CInt(sw.SheathingAssembly.AssemblyType) And 1) <= 0 AndAlso sw.IsRemovedDuringRetrofit Then
                        Continue For
                    End If
                End If

                ' Abs makes opposite-pointing orientations project the same way, so forces never
                ' flip sign.
                Dim cos As Double = Math.Abs( VectorBase.Dot( dirVec, sw.Orientation ) )

                dispData = sw.Backbone.Forces
                For i As Integer = 0 To xDeform.Length - 1
                    xDeform(i) = dispData(i) * cos
                Next

                ser = mainChart.GetNewSeries( sw.Name )
                ser.SetPoints( sw.Backbone.Deformations, xDeform )


                ' counter rises for every plotted wall, so a highlighted series gets its default
                ' style from its position among all plotted walls.
                If drawAllLines OrElse selShWalls.Contains( sw ) Then
                    Charting.Series.SetDefaultProperties( ser, counter, true )
                    ser.LineStyle.Width = 2

                    selectedSeries.Add( ser, False )

                    selectedCounter += 1
                Else
                    ser.MarkerStyle = Series.MarkerStyleEnum.None
                    ' Alpha 25 draws unselected walls as faint blue lines, and they are kept out
                    ' of the legend.
                    ser.LineStyle.Color = Color.FromArgb(25, 0, 0, 100)
                    ser.LineStyle.Width = 2

                    ser.LegendLocation = LegendLocationEnum.None

                    nonSelectedSeries.Add(ser, False)

                    nonSelCounter += 1
                End If

                counter += 1

            Next
            ' Unselected series are added first, so selected ones come after them in the chart's
            ' series list.
            mainChart.AddSeriesRange( nonSelectedSeries )
            mainChart.AddSeriesRange( selectedSeries )

            If Me.chkbAddCurves.Checked Then
                ' The sum covers the selected walls when any are selected, otherwise all walls,
                ' under the same view-mode filter.
                If selShWalls.Count > 0 OrElse shWalls.Count > 0 Then

                    Dim collection As IList

                    If selShWalls.Count = 0 Then
                        collection = shWalls
                        ser = mainChart.GetNewSeries( "Sum" )

                    Else
                        collection = selShWalls
                        ser = mainChart.GetNewSeries( "Sum" )
                    End If

                    ' Clears the buffer, which still holds the last wall's projected forces.
                    For i As Integer = 0 To xDeform.Length - 1
                        xDeform( i ) = 0
                    Next

                    For Each sw As eShearwall In collection
                        If sw.SheathingAssembly Is Nothing Then
                            Continue For
                        End If

                        If Not pan.ViewMode = ViewModeEnum.AfterRetrofit Then
                            If (sw.SheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) <> 0 Then
                                Continue For
                            End If
                        Else
                            If (CInt(sw.SheathingAssembly.AssemblyType) And 1) <= 0 AndAlso sw.IsRemovedDuringRetrofit Then
                                Continue For
                            End If
                        End If

                        Dim cos As Double = Math.Abs(VectorBase.Dot(dirVec, sw.Orientation))

                        For i As Integer = 0 To 9
                            ' Interpolating at shared standard deformations lets walls with
                            ' different deformation points be added together. For example, 3 and 5
                            ' kips at the same point, both with cosine 1, sum to 8.
                            xDeform( i ) += Math1.Linterp( BackboneCurve.StandardDeformations( i ), sw.Backbone.Deformations, sw.Backbone.Forces, True ) * cos
                        Next
                    Next

                    ser.SetPoints( BackboneCurve.StandardDeformations, xDeform )

                    ser.MarkerStyle = Series.MarkerStyleEnum.Square

                    ser.MarkerColor = Color.Black
                    ser.MarkerFillColor = Color.Black

                    ser.LineStyle.Color = Color.Black
                    ser.LineStyle.Width = 4

                    ' The dash scale follows the line width.
                    ser.LineStyle.DashScale = ser.LineStyle.Width

                    mainChart.AddSeries( ser )
                End If
            End If
        End If

        mainChart.ShowLegend = chkbShowLegend.Checked

        mainChart.SuppressRedraw = False

        If Not suppressRedraw Then
            mainChart.RedrawChart()
        End If
    End Sub
#End Region

    Private Sub tbAngle_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbAngle.Validated
        Me.RefreshChart( False )
    End Sub

    ''' <summary>
    ''' Entering the angle box clears both radio buttons, since a typed angle need not match X or Y.
    ''' </summary>
    Private Sub tbAngle_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbAngle.Enter

        Me.rbX.Checked = False
        Me.rbY.Checked = False
    End Sub
End Class
