Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    ''' <summary>
    ''' Finds the smallest closed area around point that the boundaries enclose inside the view
    ''' limit, and the islands in it as holes (holeAreas stays Nothing when there are none). hbf is
    ''' set first, so the caller can cancel the search while it runs. Returns False with errMsg when
    ''' the point lies on a boundary (tooClose), when the search is canceled, or when no boundary
    ''' encloses the point.
    ''' </summary>
    Public Shared Function FindHatchBoundary(ByVal eLst As EntityList, ByVal viewLimit As BoxAligned, ByVal point As Vector2d,
                                             ByVal bdys As List(Of BoundarySegment), ByRef filledArea As IeShape,
                                             ByRef holeAreas() As IeShape, ByRef errMsg As String, ByRef tooClose As Boolean,
                                             ByRef hbf As HatchBoundaryFinder) As Boolean

        Dim fuzz As Double = 0.000001
        hbf = New HatchBoundaryFinder
        hbf.eLst = eLst
        hbf.cadPanel = eLst.CadPanel
        hbf.viewLimit = viewLimit
        hbf.internalPoint = point
        hbf.boundariesIn = bdys
        hbf.fuzz = fuzz
        hbf.timeStarted = Date.Now

        tooClose = False
        For Each b As BoundarySegment In bdys
            If BoundarySegment.Distance(point, b) <= hbf.fuzz Then
                tooClose = True
                errMsg = "point is on a boundary."
                Return False
            End If
        Next

        AddHandler hbf.cadPanel.DrawTemp, AddressOf hbf.CadPanel_DrawTemp
        AddHandler hbf.cadPanel.Console.ProcessingMessage, AddressOf hbf.CadPanelConsole_ProcessingKeyMessage

        ' Each step leaves the lists in the state the next one needs; a cancel skips the rest.
        FindBoundaryIntersections(hbf)
        If Not hbf.canceled Then RemoveInvalidBoundaries(hbf)
        If Not hbf.canceled Then ProcessCircles(hbf)
        If Not hbf.canceled Then SortPointsAlongBoundaries(hbf)
        If Not hbf.canceled Then CreateSegments(hbf)
        If Not hbf.canceled Then CloseStubs(hbf)
        If Not hbf.canceled Then CreateShapeEnts(hbf)

        RemoveHandler hbf.cadPanel.DrawTemp, AddressOf hbf.CadPanel_DrawTemp
        RemoveHandler hbf.cadPanel.Console.ProcessingMessage, AddressOf hbf.CadPanelConsole_ProcessingKeyMessage

        If hbf.canceled Then
            errMsg = "canceled."
            Return False
        End If

        Dim fill As IeShape = Nothing
        For Each shp As IeShape In hbf.shapeEnts
            If shp.Contains(point, False, hbf.fuzz) AndAlso (fill Is Nothing OrElse shp.Area < fill.Area) Then fill = shp
        Next
        If fill Is Nothing Then
            errMsg = "no closed boundary found around the point."
            Return False
        End If

        ' Holes are the shapes wholly inside the fill that no other such shape covers, so an
        ' island inside an island is not a second hole.
        Dim inner As New List(Of IeShape)
        For Each shp As IeShape In hbf.shapeEnts
            If IsInside(shp, fill, False, hbf.fuzz) Then inner.Add(shp)
        Next
        Dim holes As New List(Of IeShape)
        For Each shp As IeShape In inner
            If Not inner.Exists(Function(other) other IsNot shp AndAlso IsInside(shp, other, True, fuzz)) Then holes.Add(shp)
        Next

        filledArea = fill
        If holes.Count > 0 Then holeAreas = holes.ToArray
        Return True

    End Function

    ''' <summary>
    ''' Tests the vertices of a shape, or the center of a circle, which meets no other boundary.
    ''' </summary>
    Private Shared Function IsInside(ByVal shp As IeShape, ByVal outer As IeShape, ByVal includeOnEdge As Boolean, ByVal fuzz As Double) As Boolean
        Dim pts As IEnumerable(Of Vector2d)
        If TypeOf shp Is eCircle Then
            pts = {DirectCast(shp, eCircle).Center}
        Else
            pts = DirectCast(shp, eShape).Points
        End If
        For Each v As Vector2d In pts
            If Not outer.Contains(v, includeOnEdge, fuzz) Then Return False
        Next
        Return True
    End Function

End Class
