' Formats an array of chart series in one pass. The first and last series style schemes are held
' in two fields. The dialog's controls and preview swatches are kept in step with those fields.
' ApplyAutoFormat reads the selected tag of each radio group and sets line dash, width and marker
' scale on every series from the controls. Colors are interpolated in HSL from the first scheme to
' the last, stepped in hue from the first, or copied unchanged, while marker styles may cycle
' through Series.defaultMarkerStyles. The click, value and paint handlers replace or adjust the
' two schemes and repaint the swatches through DrawSwatch, which draws with the shared pen and
' brush fields, so those fields must be set before any swatch paints.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Charting
''' <summary> Assign formatting attributes to selected Series </summary>
''' <remarks> Controls dialog box for selected and selectable format values </remarks>
Public Class SeriesAutoFormatDialog
  ' Methods
  Public Sub ApplyAutoFormat(ByVal ss As Series())
    ' The two tags choose the branch below: the color tag picks gradient, hue stepping or constant
    ' colors, and the marker tag decides whether and when marker styles cycle.
    Dim colorAttr As Byte = gbColor.GetRbTrueTag()
    Dim markerAttr As Byte = gbMarker.GetRbTrueTag()

    Select Case colorAttr
      Case 0 ' interpolate between first and last colors
        ' Each row is one color (line, marker edge, marker fill) and each column one HSL
        ' component, so each matrix holds 3x3 values.
        Dim delts(,) As Single = New Single(2, 2) {}
        Dim baseSeriesHSL(,) As Integer = New Integer(2, 2) {}
        Dim lastSeriesHSL(,) As Integer = New Integer(2, 2) {}

        GetHSL(seriesStyle1.LineColor, baseSeriesHSL(0, 0), baseSeriesHSL(0, 1), baseSeriesHSL(0, 2))
        GetHSL(seriesStyle1.MarkerEdgeColor, baseSeriesHSL(1, 0), baseSeriesHSL(1, 1), baseSeriesHSL(1, 2))
        GetHSL(seriesStyle1.MarkerFillColor, baseSeriesHSL(2, 0), baseSeriesHSL(2, 1), baseSeriesHSL(2, 2))

        GetHSL(seriesStyle2.LineColor, lastSeriesHSL(0, 0), lastSeriesHSL(0, 1), lastSeriesHSL(0, 2))
        GetHSL(seriesStyle2.MarkerEdgeColor, lastSeriesHSL(1, 0), lastSeriesHSL(1, 1), lastSeriesHSL(1, 2))
        GetHSL(seriesStyle2.MarkerFillColor, lastSeriesHSL(2, 0), lastSeriesHSL(2, 1), lastSeriesHSL(2, 2))

        ' Marker tags 0 and 2 behave the same here, and every series keeps the first scheme's
        ' marker. Tag 1 cycles markers and moves the color only once per full marker cycle.
        Select Case markerAttr
          Case 0, 2 ' interpolate between first and last colors
            ' Dividing by n-1 makes the first series get the first scheme's colors and the nth
            ' series the last scheme's. For example, 5 series with hue 0 to 200 step by 50, giving
            ' 0, 50, 100, 150 and 200. The floor of 1 prevents division by zero when only one
            ' series is given.
            Dim frac As Single = Math.Max(ss.Length - 1, 1)
            For j As Integer = 0 To 2
              For k As Integer = 0 To 2
                delts(j, k) = (lastSeriesHSL(j, k) - baseSeriesHSL(j, k)) / frac
              Next
            Next

            For Each s As Series In ss
              s.LineStyle.DashStyle = cobDashStyle.SelectedEnumValue
              s.LineStyle.Width = tbLineWidth.Value

              ' Alpha is always taken from the first scheme and is never interpolated.
              s.LineStyle.Color = FromHSL(baseSeriesHSL(0, 0), baseSeriesHSL(0, 1), baseSeriesHSL(0, 2), seriesStyle1.LineColor.A)
              s.MarkerStyle = seriesStyle1.MarkerStyle
              s.MarkerScale = tbMarkerSize.Value
              s.MarkerColor = FromHSL(baseSeriesHSL(1, 0), baseSeriesHSL(1, 1), baseSeriesHSL(1, 2), seriesStyle1.MarkerEdgeColor.A)
              s.MarkerFillColor = FromHSL(baseSeriesHSL(2, 0), baseSeriesHSL(2, 1), baseSeriesHSL(2, 2), seriesStyle1.MarkerFillColor.A)

              For j As Integer = 0 To 2
                For k As Integer = 0 To 2
                  ' Each step is rounded back to a whole HSL value before the next series uses it.
                  baseSeriesHSL(j, k) = CInt(Math.Round(baseSeriesHSL(j, k) + delts(j, k)))
                Next
              Next
            Next

          Case 1
            Dim baseMarkerType As Series.MarkerStyleEnum() = Series.defaultMarkerStyles
            ' This is the number of color steps, counted as full marker cycles minus one. For
            ' example, 8 series and 4 styles give 8/4-1 = 1, so series 0 to 3 get the first colors
            ' and series 4 to 7 the last. Below two full cycles it is 0, delts stays zero, and all
            ' series share the first colors.
            Dim numRepeats As Integer = Math.Floor(CSng(ss.Length) / baseMarkerType.Length) - 1
            ' If the first scheme's marker is not in the default list, IndexOf returns -1, and the
            ' second series starts at the list's first style.
            Dim baseMarkerIndx As Integer = Array.IndexOf(baseMarkerType, seriesStyle1.MarkerStyle)
            Dim markerType As Series.MarkerStyleEnum = seriesStyle1.MarkerStyle

            If numRepeats > 0 Then
              For j As Integer = 0 To 2
                For k As Integer = 0 To 2
                  delts(j, k) = (lastSeriesHSL(j, k) - baseSeriesHSL(j, k)) / numRepeats
                Next
              Next
            End If

            For Each s As Series In ss
              s.LineStyle.DashStyle = cobDashStyle.SelectedEnumValue
              s.LineStyle.Width = tbLineWidth.Value
              s.LineStyle.Color = FromHSL(baseSeriesHSL(0, 0), baseSeriesHSL(0, 1), baseSeriesHSL(0, 2), seriesStyle1.LineColor.A)

              s.MarkerStyle = markerType
              s.MarkerScale = tbMarkerSize.Value
              s.MarkerColor = FromHSL(baseSeriesHSL(1, 0), baseSeriesHSL(1, 1), baseSeriesHSL(1, 2), seriesStyle1.MarkerEdgeColor.A)
              s.MarkerFillColor = FromHSL(baseSeriesHSL(2, 0), baseSeriesHSL(2, 1), baseSeriesHSL(2, 2), seriesStyle1.MarkerFillColor.A)

              If baseMarkerIndx = baseMarkerType.Length - 1 Then
                baseMarkerIndx = 0
              Else
                baseMarkerIndx = baseMarkerIndx + 1
              End If

              markerType = baseMarkerType(baseMarkerIndx)
              ' The color advances only when the marker cycle returns to the first scheme's style,
              ' that is, once per full cycle.
              If (numRepeats > 0) AndAlso (markerType = seriesStyle1.MarkerStyle) Then
                For j As Integer = 0 To 2
                  For k As Integer = 0 To 2
                    baseSeriesHSL(j, k) = baseSeriesHSL(j, k) + delts(j, k)
                  Next
                Next
              End If
            Next

        End Select
      Case 1 ' increment Hue
        Dim baseSeriesHSL(,) As Integer = New Integer(2, 2) {}
        GetHSL(seriesStyle1.LineColor, baseSeriesHSL(0, 0), baseSeriesHSL(0, 1), baseSeriesHSL(0, 2))
        GetHSL(seriesStyle1.MarkerEdgeColor, baseSeriesHSL(1, 0), baseSeriesHSL(1, 1), baseSeriesHSL(1, 2))
        GetHSL(seriesStyle1.MarkerFillColor, baseSeriesHSL(2, 0), baseSeriesHSL(2, 1), baseSeriesHSL(2, 2))

        ' Only the line color's starting hue is remembered, and it decides when a full hue turn
        ' has finished.
        Dim origHue As Integer = baseSeriesHSL(0, 0)

        Dim baseMarkerTypes As Series.MarkerStyleEnum() = Series.defaultMarkerStyles
        Dim markerType As Series.MarkerStyleEnum = seriesStyle1.MarkerStyle
        Dim markerTypeIndex As Integer = Array.IndexOf(baseMarkerTypes, markerType)

        ' Because 50-degree steps wrap modulo 360, the hue first returns to its start after 36
        ' steps (1800 degrees).
        Dim deltHue As Integer = 50

        For Each s As Series In ss
          s.LineStyle.DashStyle = cobDashStyle.SelectedEnumValue
          s.LineStyle.Width = tbLineWidth.Value
          s.LineStyle.Color = FromHSL(baseSeriesHSL(0, 0), baseSeriesHSL(0, 1), baseSeriesHSL(0, 2), seriesStyle1.LineColor.A)

          s.MarkerStyle = markerType
          s.MarkerScale = tbMarkerSize.Value
          s.MarkerColor = FromHSL(baseSeriesHSL(1, 0), baseSeriesHSL(1, 1), baseSeriesHSL(1, 2), seriesStyle1.MarkerEdgeColor.A)
          s.MarkerFillColor = FromHSL(baseSeriesHSL(2, 0), baseSeriesHSL(2, 1), baseSeriesHSL(2, 2), seriesStyle1.MarkerFillColor.A)

          Select Case markerAttr
            Case 0 ' increment hue and marker style
              For j As Integer = 0 To 2
                baseSeriesHSL(j, 0) = baseSeriesHSL(j, 0) + deltHue
                ' The wrap subtracts when the hue reaches 360, so a hue of exactly 360 becomes 0.
                If baseSeriesHSL(j, 0) >= 360 Then
                  baseSeriesHSL(j, 0) = baseSeriesHSL(j, 0) - 360
                End If
              Next

              ' In this mode the marker style changes only after the hue has made a full turn,
              ' which takes 36 series.
              If baseSeriesHSL(0, 0) = origHue Then
                If markerTypeIndex = baseMarkerTypes.Length - 1 Then
                  markerTypeIndex = 0
                Else
                  markerTypeIndex = markerTypeIndex + 1
                End If
                markerType = baseMarkerTypes(markerTypeIndex)
              End If
            Case 1
              ' Here the marker changes on every series, and the hue moves 50 degrees each time
              ' the cycle returns to the first scheme's marker. With 4 styles, series 0 to 3 share
              ' one hue and series 4 to 7 the next.
              If markerTypeIndex = baseMarkerTypes.Length - 1 Then
                markerTypeIndex = 0
              Else
                markerTypeIndex = markerTypeIndex + 1
              End If
              markerType = baseMarkerTypes(markerTypeIndex)
              If markerType = seriesStyle1.MarkerStyle Then
                For j As Integer = 0 To 2
                  baseSeriesHSL(j, 0) = baseSeriesHSL(j, 0) + deltHue
                  ' Unlike the wrap in the first marker mode, a hue of exactly 360 is kept here
                  ' and wraps on the following step.
                  If baseSeriesHSL(j, 0) > 360 Then
                    baseSeriesHSL(j, 0) = baseSeriesHSL(j, 0) - 360
                  End If
                Next
              End If
            Case 2 ' increment hue only
              For j As Integer = 0 To 2
                baseSeriesHSL(j, 0) = baseSeriesHSL(j, 0) + deltHue
                If baseSeriesHSL(j, 0) > 360 Then
                  baseSeriesHSL(j, 0) = baseSeriesHSL(j, 0) - 360
                End If
              Next
          End Select
        Next

      ' Every series gets the first scheme's colors unchanged, and only the marker style can vary.
      Case 2 ' constant colors
        Dim baseMarkerTypes As Series.MarkerStyleEnum() = Series.defaultMarkerStyles
        Dim markerType As Series.MarkerStyleEnum = seriesStyle1.MarkerStyle
        Dim markerTypeIndex As Integer = Array.IndexOf(baseMarkerTypes, markerType)

        For Each s As Series In ss
          s.LineStyle.DashStyle = cobDashStyle.SelectedEnumValue
          s.LineStyle.Width = tbLineWidth.Value
          s.LineStyle.Color = seriesStyle1.LineColor

          s.MarkerStyle = markerType
          s.MarkerScale = tbMarkerSize.Value
          s.MarkerColor = seriesStyle1.MarkerEdgeColor
          s.MarkerFillColor = seriesStyle1.MarkerFillColor

          ' Marker tag 2 keeps the first scheme's marker on every series. The other tags advance
          ' it cyclically per series.
          If markerAttr <> 2 Then
            If markerTypeIndex = baseMarkerTypes.Length - 1 Then
              markerTypeIndex = 0
            Else
              markerTypeIndex = markerTypeIndex + 1
            End If
            markerType = baseMarkerTypes(markerTypeIndex)
          End If
        Next

    End Select
  End Sub

  ''' <summary>
  ''' The handler fires for the radio button being unchecked as well as the one being checked. The
  ''' last-series group is shown only for the gradient mode, since only that mode reads the second
  ''' scheme, and its swatches are repainted so they reflect the current schemes.
  ''' </summary>
  Private Sub rb_CheckedChanged(sender As Object, e As EventArgs) Handles rbColorConst.CheckedChanged, rbColorGradient.CheckedChanged, rbColorConstSL.CheckedChanged
    Dim boolChoice As Boolean = True

    If boolChoice = rbColorGradient.Checked Then
      gbLastSeries.Visible = True
      pnlSwatch1.Refresh()
      pnlSwatch2.Refresh()
    ElseIf boolChoice = rbColorConstSL.Checked Then
      gbLastSeries.Visible = False
      Return
    ElseIf boolChoice = rbColorConst.Checked Then
      gbLastSeries.Visible = False
      Return
    End If
  End Sub

  Private Sub bOK_Click(sender As Object, e As EventArgs) Handles bOK.Click
    ' Setting DialogResult before closing lets the caller of ShowDialog see OK, since the shown
    ' code never applies the formatting itself.
    Me.DialogResult = DialogResult.OK
    Me.Close()
  End Sub

#Region " Form Display "
  Private Sub DrawSwatch(g As Graphics, bounds As Rectangle, schm As SeriesStyleScheme)
    ' The graphics state is saved and restored so that the quality settings changed here do not
    ' carry over to the rest of the paint event.
    Dim initState As GraphicsState = g.Save()

    g.InterpolationMode = InterpolationMode.HighQualityBicubic
    g.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality

    g.FillRectangle(backBrush, bounds)

    linePen.Color = schm.LineColor
    ' The marker outline scales with both marker scale and line width. For example, scale 4 and
    ' pen width 2 give 4*2*0.25 = 2.
    markerPen.Width = (schm.MarkerScale * linePen.Width) * 0.25
    markerPen.Color = schm.MarkerEdgeColor
    markerFill.Color = schm.MarkerFillColor

    ' A horizontal line is drawn through the vertical center, inset 2 pixels from each side, and
    ' the marker is centered on it.
    g.DrawLine(linePen, CType(bounds.Left + 2, Single), CType((bounds.Y + (CType(bounds.Height, Single) / 2)), Single), CType((bounds.Right - 2), Single), CType((bounds.Y + (CType(bounds.Height, Single) / 2)), Single))
    Series.DrawMarker(g, schm.MarkerStyle, New Point(CType((CType(bounds.X, Double) + (CType(bounds.Width, Double) / 2)), Integer), CType((CType(bounds.Y, Double) + (CType(bounds.Height, Double) / 2)), Integer)), markerPen, markerFill, schm.MarkerScale, 2.0!)

    g.Restore(initState)
  End Sub

  ''' <summary>
  ''' Each swatch panel paints its own scheme through the shared DrawSwatch routine.
  ''' </summary>
  Private Sub pnlSwatch1_Paint(sender As Object, e As PaintEventArgs) Handles pnlSwatch1.Paint
    Dim displayRect As Rectangle = pnlSwatch1.DisplayRectangle
    Dim schm As SeriesStyleScheme = seriesStyle1

    DrawSwatch(e.Graphics, displayRect, schm)
  End Sub

  Private Sub pnlSwatch2_Paint(sender As Object, e As PaintEventArgs) Handles pnlSwatch2.Paint
    Dim displayRect As Rectangle = pnlSwatch2.DisplayRectangle
    Dim schm As SeriesStyleScheme = seriesStyle2

    DrawSwatch(e.Graphics, displayRect, schm)
  End Sub

  Private Sub trbMarkerSize_ValueChanged(sender As Object, e As EventArgs) Handles tbMarkerSize.ValueChanged
    ' Both schemes always share one marker scale. The second swatch is repainted only while its
    ' group is visible.
    seriesStyle1.MarkerScale = CType(tbMarkerSize.Value, Single)
    seriesStyle2.MarkerScale = CType(tbMarkerSize.Value, Single)
    pnlSwatch1.Refresh()
    If gbLastSeries.Visible Then
      pnlSwatch2.Refresh()
    End If
  End Sub

  Private Sub bColor1_Click(sender As Object, e As EventArgs) Handles bColor1.Click
    Using dlg As New SeriesColorSchemeDialog
      dlg.SeriesColorSchemeControl.MatchTo(seriesStyle1)
      If dlg.ShowDialog(Me.Owner) = DialogResult.OK Then
        ' On OK the first scheme is replaced, and its scale, width and dash are copied to the
        ' second, so the two ends differ mainly in color.
        seriesStyle1 = dlg.SeriesColorSchemeControl.SelectedStyleScheme
        seriesStyle2.MarkerScale = seriesStyle1.MarkerScale
        seriesStyle2.LineWidth = seriesStyle1.LineWidth
        seriesStyle2.DashStyle = seriesStyle1.DashStyle

        ' Pushing values into the controls can raise their change events. The marker-size event
        ' re-syncs both schemes' scales and repaints.
        cobMarker.SelectedEnumValue = seriesStyle1.MarkerStyle
        cobDashStyle.SelectedEnumValue = seriesStyle1.DashStyle
        tbLineWidth.Value = seriesStyle1.LineWidth
        tbMarkerSize.Value = seriesStyle1.MarkerScale
      End If
    End Using

    pnlSwatch1.Refresh()
  End Sub

  Private Sub bColor2_Click(sender As Object, e As EventArgs) Handles bColor2.Click
    Using dlg As New SeriesColorSchemeDialog
      dlg.SeriesColorSchemeControl.MatchTo(seriesStyle2)
      If dlg.ShowDialog(Me.Owner) = DialogResult.OK Then
        seriesStyle2 = dlg.SeriesColorSchemeControl.SelectedStyleScheme
        seriesStyle1.MarkerScale = seriesStyle2.MarkerScale
        seriesStyle1.LineWidth = seriesStyle2.LineWidth
        seriesStyle1.DashStyle = seriesStyle2.DashStyle
        ' Unlike the first button, this also copies the marker style back, so the first scheme,
        ' which drives marker choice in ApplyAutoFormat, matches the user's pick.
        seriesStyle1.MarkerStyle = seriesStyle2.MarkerStyle

        cobMarker.SelectedEnumValue = seriesStyle2.MarkerStyle
        cobDashStyle.SelectedEnumValue = seriesStyle2.DashStyle
        tbLineWidth.Value = seriesStyle2.LineWidth
        tbMarkerSize.Value = seriesStyle2.MarkerScale
      End If
    End Using

    pnlSwatch2.Refresh()
  End Sub

  Private Sub cobMarker1_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cobMarker.SelectionChangeCommitted
    ' A committed marker choice applies to both schemes at once so the two swatches stay
    ' consistent.
    seriesStyle1.MarkerStyle = cobMarker.SelectedEnumValue
    seriesStyle2.MarkerStyle = cobMarker.SelectedEnumValue
    pnlSwatch1.Refresh()
    pnlSwatch2.Refresh()
  End Sub
#End Region

  ''' <summary>
  ''' The brush and pens below are reused by every DrawSwatch call, which overwrites their colors
  ''' and widths each time.
  ''' </summary>
  Private backBrush As SolidBrush
  Private drawItemHandler As DrawSeriesItemHandler
  Private linePen As Pen
  Private markerFill As SolidBrush
  Private markerPen As Pen
  Private selectedSeries As Series()
  ''' <summary>
  ''' The first series' scheme is read by every color mode of ApplyAutoFormat.
  ''' </summary>
  Private seriesStyle1 As SeriesStyleScheme
  ''' <summary>
  ''' The last series' scheme is read only by the gradient color mode.
  ''' </summary>
  Private seriesStyle2 As SeriesStyleScheme
End Class
End Namespace
