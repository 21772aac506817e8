' Orders chart series for sorting, either by name alone or, in automatic mode, by appearance. In
' automatic mode, series that are not Series come first and order by name among themselves. Series
' are ranked by the luminescence of their line color or marker fill, brighter first, with line
' width or marker scale and then name breaking ties. The sort mode is fixed at construction and
' read on every Compare call.
Namespace Charting

    ''' <summary> Class to node-compare series for sorting  </summary>
    Public Class SeriesComparer
        Implements IComparer(Of ISeries)

        ''' <summary> Enumeration of sorting methods </summary>
        Public Enum SortTypeEnum
            Auto = 0
            Name = 1
        End Enum

        ''' <summary>
        ''' Set only by the constructor; Name mode skips every style check.
        ''' </summary>
        Private sortType As SortTypeEnum


        Public Function Compare(ByVal xi As ISeries, ByVal yi As ISeries) As Integer Implements IComparer(Of ISeries).Compare

            ' The same reference returns 0 before any property is read.
            If xi Is yi Then Return 0
            If sortType = SortTypeEnum.Name Then
                Return xi.Name.CompareTo(yi.Name)
            End If

            Dim x As Series = Nothing
            Dim y As Series = Nothing

            ' IsAssignableFrom admits Series and its subclasses; other ISeries implementations
            ' leave x or y Nothing.
            If GetType(Series).IsAssignableFrom(xi.GetType) Then x = CType(xi, Series)
            If GetType(Series).IsAssignableFrom(yi.GetType) Then y = CType(yi, Series)

            If x Is Nothing AndAlso y Is Nothing Then Return xi.Name.CompareTo(yi.Name)
            ' Plain ISeries objects sort ahead of Series.
            If x Is Nothing AndAlso y IsNot Nothing Then Return -1
            If x IsNot Nothing AndAlso y Is Nothing Then Return 1

            'Both series
            Dim cx As Single
            Dim cy As Single

            ' Both are lines, so the brighter color comes first because cy.CompareTo(cx) reverses
            ' the order; equal luminescence falls back to width ascending, then name.
            If x.MarkerStyle = Series.MarkerStyleEnum.None AndAlso y.MarkerStyle = Series.MarkerStyleEnum.None Then
                'Both lines
                cx = Color1.GetLuminescence(x.LineStyle.Color)
                cy = Color1.GetLuminescence(y.LineStyle.Color)

                If cx = cy Then
                    If x.LineStyle.Width = y.LineStyle.Width Then
                        Return x.Name.CompareTo(y.Name)
                    End If

                    Return x.LineStyle.Width.CompareTo(y.LineStyle.Width)
                End If

                Return cy.CompareTo(cx)
            End If

            Dim mx As Single
            Dim my As Single
            Dim m As Single

            ' The line width times 1.5 is compared with the marker scale; for example, width 2
            ' gives 3.0, and a scale of 3.1 differs by 0.1, under 0.25, so the pair orders by
            ' name.
            If x.MarkerStyle = Series.MarkerStyleEnum.None AndAlso y.MarkerStyle <> Series.MarkerStyleEnum.None Then
                'One line, one marker
                If y.LineStyle.DashStyle = LineStyle.DashStyleEnum.None Then
                    cx = Color1.GetLuminescence(x.LineStyle.Color)
                    cy = Color1.GetLuminescence(y.MarkerFillColor)
                    m = CSng(x.LineStyle.Width * 1.5)

                    If Math.Abs(m - y.MarkerScale) < 0.25 Then
                        Return x.Name.CompareTo(y.Name)
                    End If

                    If cx = cy Then
                        Return m.CompareTo(y.MarkerScale)
                    End If

                    Return cy.CompareTo(cx)
                Else
                    ' When the marker series also draws a line, the line-only series goes first.
                    Return -1

                End If

            End If

            ' Mirrors the branch above with x holding the marker, so the results keep the same
            ' direction.
            If x.MarkerStyle <> Series.MarkerStyleEnum.None AndAlso y.MarkerStyle = Series.MarkerStyleEnum.None Then
                'One line, one marker
                If x.LineStyle.DashStyle = LineStyle.DashStyleEnum.None Then
                    mx = Color1.GetLuminescence(x.MarkerFillColor)
                    my = Color1.GetLuminescence(y.LineStyle.Color)
                    m = CSng(y.LineStyle.Width * 1.5)

                    If Math.Abs(m - x.MarkerScale) < 0.25 Then
                        Return x.Name.CompareTo(y.Name)
                    End If

                    If my = mx Then
                        Return x.MarkerScale.CompareTo(m)
                    End If

                    Return my.CompareTo(mx)
                Else
                    Return 1

                End If

            End If

            'Both markers
            mx = Color1.GetLuminescence(x.MarkerFillColor)
            my = Color1.GetLuminescence(y.MarkerFillColor)

            If mx = my Then
                If x.MarkerScale = y.MarkerScale Then
                    Return x.Name.CompareTo(y.Name)
                End If

                Return x.MarkerScale.CompareTo(y.MarkerScale)
            End If

            ' Scales within 0.25 of each other order by name even when the fill luminescence
            ' differs.
            If Math.Abs(x.MarkerScale - y.MarkerScale) < 0.25 Then
                Return x.Name.CompareTo(y.Name)
            End If

            Return my.CompareTo(mx)

        End Function

        ''' <summary>
        ''' The sort mode given here cannot change afterwards.
        ''' </summary>
        Public Sub New(ByVal sortType As SortTypeEnum)

            Me.sortType = sortType

        End Sub

    End Class

End Namespace
