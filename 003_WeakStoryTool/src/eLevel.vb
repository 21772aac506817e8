' Defines a closed polygon entity for a level outline. The polygon's area, perimeter, centroid,
' second moments and winding direction are computed whenever the entity is closed while valid.
' Vertices live in one list whose last entry repeats the first, and every edit method keeps that
' closing entry in place. Each edit must run between Open and Close and ends with OnPointAdded,
' which resizes the drawing buffer and rebuilds the grips. The nested class object handles
' drawing, snapping, selection, offsetting, copying and text read/write for these entities.
Imports TormeVex
Imports MainClassLibrary

Public Class eLevel
    Inherits eEntity

#Region "Properies and Fields"

    ''' <summary>
    ''' Area, centroid, moments, perimeter and winding direction are filled only by
    ''' CalculateProperties, so they keep their old values while the shape is invalid.
    ''' </summary>
    Protected lArea As Double
    Protected lCentroid As New Vector2d

    Protected lIsHole As Boolean
    Protected lIx As Double
    Protected lIy As Double
    Protected lIz As Double
    Private lLevel As LevelBase
    ''' <summary>
    ''' Drawing buffer holding the vertices in screen (PCS) coordinates. OnPointAdded sizes it to
    ''' the vertex count, and DrawClassSpecific fills it by index.
    ''' </summary>
    Friend lPCSPoints() As Drawing.PointF
    Protected lPerimeter As Double
    ''' <summary>
    ''' Closed ring of vertices: for n distinct vertices it holds n + 1 entries, with the last one
    ''' repeating the first. For example, a triangle A, B, C is stored as A, B, C, A.
    ''' </summary>
    Private lPoints As New List(Of Vector2d)
    ''' <summary>
    ''' Set by CalculateProperties from the sign of the signed area. Contains and GetOffsetClone
    ''' depend on it, so it is meaningful only after a valid Close.
    ''' </summary>
    Private lPointsCounterClockwise As Boolean

    Public ReadOnly Property Area() As Double
        Get
            Return lArea
        End Get
    End Property
    Public ReadOnly Property Centroid() As Vector2d
        Get
            Return lCentroid
        End Get
    End Property
    Public Property IsHole() As Boolean
        Get
            Return lIsHole
        End Get
        Set(ByVal value As Boolean)
            ' Edits are allowed only between Open and Close.
            If Not IsOpen Then Throw New System.Exception("Not open for editing; use Open method first.")
            lIsHole = value
        End Set
    End Property
    Public Overrides ReadOnly Property IsSelectable() As Boolean
        Get
            ' Selectability depends on the document's active level, not on this entity's own
            ' Level: nothing can be picked while that active level is missing or is the bottom
            ' level.
            Dim cp As CadPanel = CadPanel
            If Not MyBase.IsSelectable OrElse cp.Document.ActiveLevel Is Nothing OrElse _
                cp.Document.ActiveLevel.LevelType = LevelTypeEnum.Bottom Then Return False
            Return True
        End Get
    End Property
    Public ReadOnly Property Perimeter() As Double
        Get
            Return lPerimeter
        End Get
    End Property
    Public ReadOnly Property Ix() As Double
        Get
            Return lIx
        End Get
    End Property
    Public ReadOnly Property Iy() As Double
        Get
            Return lIy
        End Get
    End Property
    Public ReadOnly Property Iz() As Double
        Get
            Return lIz
        End Get
    End Property
    Public Property Level() As LevelBase
        Get
            Return lLevel
        End Get
        Friend Set(ByVal value As LevelBase)
            ' The setter is Friend and also requires the entity to be open.
            If Not IsOpen Then Throw New System.Exception("Not open for editing; use Open method first.")
            lLevel = value
        End Set
    End Property
    Default Public ReadOnly Property Item(ByVal index As Integer) As Vector2d
        Get
            Return lPoints(index)
        End Get
    End Property
    ''' <summary>
    ''' Callers get read-only access, so vertices can be changed only through the shared methods
    ''' below, which keep the closing entry.
    ''' </summary>
    Public ReadOnly Property Points() As ReadOnlyList(Of Vector2d)
        Get
            Return lPoints.ReadOnlyList
        End Get
    End Property
    Public ReadOnly Property PointsCounterClockwise() As Boolean
        Get
            Return lPointsCounterClockwise
        End Get
    End Property

#End Region

#Region "Constructor and Overrides"

    ''' <summary>
    ''' A shape on a bottom level always counts as valid, whatever its points. Any other shape needs
    ''' at least three distinct vertices and no crossing or zero-length edges.
    ''' </summary>
    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        If Not lLevel Is Nothing AndAlso lLevel.LevelType = LevelTypeEnum.Bottom Then
            Return True
        End If
        ' With the closing entry, three distinct vertices make four entries. A count of three or
        ' fewer therefore means at most two distinct vertices.
        If lPoints.Count <= 3 Then
            msg = "Level must have at least three points."
            Return False
        End If
        If EdgesIntersect(Me) Then
            msg = "Edges of shape cannot intersect, and shape must have segments of nonzero length."
            Return False
        End If
        msg = ""
        Return True
    End Function
    ''' <summary>
    ''' Adds one grip per distinct vertex and none for the closing entry. An empty list gives a loop
    ''' upper bound of -2, so no grips are made.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
        lGrips.Clear()
        Dim i As Integer
        For i = 0 To lPoints.Count - 2
            lGrips.Add(New Grip(Me, i, lPoints(i)))
        Next i

        OnGripsCreated(New System.EventArgs)
    End Sub
    ''' <summary>
    ''' The entity class object is looked up from the panel by the nested cLevel type.
    ''' </summary>
    Public Sub New(ByVal eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cLevel)))
    End Sub
    ''' <summary>
    ''' Properties are recomputed only when validation passes, so an invalid shape keeps its
    ''' previous area and centroid.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As MainClassLibrary.ObjectChangedEventArgs)
        If Me.IsValid Then
            CalculateProperties(Me)
        End If
        MyBase.OnClosed(e)
    End Sub
    ''' <summary>
    ''' Every change to the vertex list ends here. It keeps lPCSPoints the same length as lPoints,
    ''' which the draw loop needs, and rebuilds the grips. An empty list yields an empty array.
    ''' </summary>
    Protected Sub OnPointAdded()
        ReDim lPCSPoints(lPoints.Count - 1)
        CreateGrips()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' The first point is stored twice, as vertex and as closing entry. Each later point goes just
    ''' before the closing entry, so it becomes the new last vertex.
    ''' </summary>
    Public Shared Function AddPoint(ByVal s As eLevel, ByVal point As Vector2d) As Boolean
        If Not s.IsOpen Then Throw New System.Exception("Not open for editing; use Open method first.")
        Dim d0 As Integer = s.lPoints.Count
        If (s.lPoints.Count = 0) Then
            s.lPoints.Add(point, False)
            s.lPoints.Add(point, False)
        ElseIf Not s.lPoints.Insert(s.lPoints.Count - 1, point, True) Then
            Return False
        End If
        s.EntityClass.AddValidationHandlers(s, point)
        s.OnPointAdded()
        Return True
    End Function
    ''' <summary>
    ''' An empty or Nothing range is rejected. Otherwise the range is added the same way as in
    ''' AddPoint: on an empty list, points(0) is appended as the closing entry.
    ''' </summary>
    Public Shared Function AddPointRange(ByVal s As eLevel, ByVal points As IList(Of Vector2d)) As Boolean
        If Not s.IsOpen Then Throw New System.Exception("Not open for editing; use Open method first.")
        If (points Is Nothing) OrElse points.Count = 0 Then Return False
        Dim n As Integer = s.lPoints.Count
        If n = 0 Then
            s.lPoints.AddRange(points)
            s.lPoints.Add(points(0), False)
        Else
            ' On a list that already has points, the range goes in ahead of the closing entry at
            ' index n - 1.
            s.lPoints.InsertRange(True, n - 1, points)
        End If
        s.EntityClass.AddValidationHandlers(s, points)
        s.OnPointAdded()
        Return True
    End Function
    ''' <summary>
    ''' Breaks the polygon into one strip per edge: the rectangle from the x-axis up to y0 (Btmp)
    ''' plus the triangle over it (Ctmp). It then sums signed areas, first moments and second
    ''' moments about the axes. For the unit square (0,0),(1,0),(1,1),(0,1),(0,0), only edge (1,1)
    ''' to (0,1) adds anything, giving dt = 1, centroid (0.5,0.5), Ix = Iy = 1/3 - 0.25 = 1/12, Iz =
    ''' 1/6 and perimeter 4.
    ''' </summary>
    Friend Shared Sub CalculateProperties(ByVal s As eLevel, Optional ByRef ErrMsg As String = "")
        If s.lPoints.Count < 3 Then Exit Sub
        Dim Atmp, Btmp, Ctmp As Double
        Dim xSum, ySum As Double
        Dim dt, xc, yc As Double
        Dim p1 As Integer
        Dim sumIx, dx, Ixc1, Ixc2 As Double
        Dim sumIy, dy, Iyc1, Iyc2 As Double
        Dim sumLen As Double

        ' Goes over every edge, including the closing one, because the last entry repeats the
        ' first.
        For p1 = 0 To s.lPoints.Count - 2
            Dim v0 As Vector2d = s.lPoints(p1)
            Dim v1 As Vector2d = s.lPoints(p1 + 1)
            Dim x0 As Double = v0(0)
            Dim x1 As Double = v1(0)
            Dim y0 As Double = v0(1)
            Dim y1 As Double = v1(1)
            'areas
            dx = (x0 - x1)
            ' Because dx is x0 - x1, counterclockwise edges along the top give positive strips.
            ' That makes the total signed area dt positive for counterclockwise order.
            dy = (y1 - y0)
            Btmp = y0 * dx
            Ctmp = dx * dy / 2
            Atmp = Btmp + Ctmp
            'length
            sumLen += Math.Sqrt((x0 - x1) ^ 2 + (y0 - y1) ^ 2)
            'Ix
            Ixc1 = dx * y0 ^ 3 / 3
            ' Second moment about the x-axis for the triangle part: its own moment about its
            ' centroid plus the parallel-axis term.
            Ixc2 = dx * dy ^ 3 / 12 + Ctmp * (2 * y0 * (y0 + dy / 3) - y0 ^ 2)
            sumIx = sumIx + Ixc1 + Ixc2
            'Iy
            Iyc1 = y0 * dx ^ 3 / 12 + Btmp * (x0 - dx / 2) ^ 2
            ' Iyc1 and Iyc2 add the moments about the y-axis for the rectangle and the triangle in
            ' the same way.
            Iyc2 = dy * dx ^ 3 / 4 + Ctmp * (2 * x0 * (x0 - 2 * dx / 3) - x0 ^ 2)
            sumIy = sumIy + Iyc1 + Iyc2
            'centroids
            xc = (x0 + x1) / 2
            ' xc and yc are reused here. This yc is the triangle's x centroid, (x0 + 2x1)/3, and
            ' the later xc is its y centroid, (2y0 + y1)/3.
            yc = (2 * x1 + x0) / 3
            xSum = xSum + xc * Btmp + yc * Ctmp
            yc = y0 / 2
            xc = (y1 + 2 * y0) / 3
            ySum = ySum + yc * Btmp + xc * Ctmp
            dt = Atmp + dt
        Next p1

        ' A zero signed area would divide by zero below. The method exits early with ErrMsg set
        ' and leaves all stored properties untouched.
        If dt = 0 Then 'Area = 0
            ErrMsg = "Zero Area"
            Exit Sub
        End If

        ' Dividing the first moments by the area gives the centroid coordinates.
        xSum = xSum / dt
        ySum = ySum / dt
        ' Parallel-axis shift moves the moments from the global axes to the centroidal axes.
        sumIx = sumIx - (dt * ySum ^ 2)
        sumIy = sumIy - (dt * xSum ^ 2)

        'Delta is negative if points are clockwise
        If dt < 0 Then
            ' For clockwise input, every sum carries a negative sign, so area and moments are
            ' negated to come out positive.
            s.lArea = -dt
            s.lIx = -sumIx
            s.lIy = -sumIy
            s.lPointsCounterClockwise = False
        Else
            s.lArea = dt
            s.lIx = sumIx
            s.lIy = sumIy
            s.lPointsCounterClockwise = True
        End If

        ' Polar moment about the centroid, taken as the sum of the two centroidal moments.
        s.lIz = s.lIx + s.lIy
        s.lPerimeter = sumLen
        s.lCentroid.SetValues(xSum, ySum)
    End Sub
    Public Shared Sub ClearPoints(ByVal s As eLevel)
        If Not s.IsOpen Then Throw New System.Exception("Not open for editing; use Open method first.")
        ' Validation handlers are detached for every entry before the list is emptied.
        For Each pt As Vector2d In s.lPoints
            s.EntityClass.RemoveValidationHandlers(s, pt)
        Next pt
        s.lPoints.Clear()
        s.OnPointAdded()
    End Sub
    ''' <summary>
    ''' Winding-angle test: it adds the signed angle each edge subtends at the point. A full turn of
    ''' 2π in the winding direction means the point is inside. The fuzz value serves both as the
    ''' on-edge distance and as the angle tolerance.
    ''' </summary>
    Public Shared Function Contains(ByVal s As eLevel, ByVal point As Vector2d, Optional ByVal includeOnEdge As Boolean = True, Optional ByVal fuzz As Double = 0.000000000001) As Boolean
        Dim theta, r As Double
        Dim i, g As Integer
        ' g turns the sum into the positive direction for either winding, so the result depends on
        ' PointsCounterClockwise being current.
        If s.lPointsCounterClockwise Then g = 1 Else g = -1
        For i = 0 To s.lPoints.Count - 2
            Dim v1 As Vector2d = s.lPoints(i) - point
            Dim v2 As Vector2d = s.lPoints(i + 1) - point
            ' When includeOnEdge is set, a point lying on any edge counts as inside right away.
            If includeOnEdge AndAlso Vector2d.OnSegment(point, s.lPoints(i), s.lPoints(i + 1), fuzz) Then Return True
            r = Vector2d.Angle(v1, v2)
            ' Angles above π are folded to negative values, so each term is a signed turn and
            ' turns back and forth cancel out.
            If r > Math.PI Then
                r = r - 2 * Math.PI
            End If
            theta += r
        Next i
        If Math.Abs(g * theta - 2 * Math.PI) < fuzz Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Reports True if two consecutive vertices coincide, or if two edges cross somewhere other
    ''' than their ends. Setting considerLastSegment to False leaves the closing edge out through d
    ''' = 1.
    ''' </summary>
    Public Shared Function EdgesIntersect(ByVal s As eLevel, Optional ByVal considerLastSegment As Boolean = True) As Boolean
        Dim i, j, d As Integer
        If considerLastSegment Then d = 0 Else d = 1
        ' With fewer than four entries (under three distinct vertices) the check reports no
        ' intersection.
        If s.lPoints.Count < 4 Then Return False
        Dim p0 As Vector2d = s.lPoints(0)
        For i = 1 To s.lPoints.Count - 2 - d
            Dim p1 As Vector2d = s.lPoints(i)
            ' Exact equality with tolerance 0 finds a zero-length edge between point i - 1 and
            ' point i.
            If VectorBase.Eq(p0, p1, 0) Then Return True

            Dim p2 As Vector2d = p1
            ' Compares edge (i-1, i) with each later edge (j-1, j). Because ends are excluded,
            ' adjacent edges that only share a vertex do not count.
            For j = i + 1 To s.lPoints.Count - 1 - d
                Dim p3 As Vector2d = s.lPoints(j)
                Dim vi As Vector2d = Nothing
                If Vector2d.Intersection(p0, p1, OnSegmentOptionEnum.ExcludingEnds, p2, p3, OnSegmentOptionEnum.ExcludingEnds, vi, 0.000001) = IntersectionResult.Point Then Return True
                p2 = p3
            Next j
            p0 = p1
        Next i
        Return False
    End Function
    ''' <summary>
    ''' Returns the index of the edge nearest to point and passes back the nearest point on that
    ''' edge through returnPoint. Ties keep the lower index.
    ''' </summary>
    Public Shared Function GetClosestSegment(ByVal s As eLevel, ByVal point As Vector2d, ByRef returnPoint As Vector2d) As Integer
        Dim d, minDist As Double
        Dim minIndex As Integer
        Dim p As Vector2d
        For i As Integer = 0 To s.Points.Count - 2
            p = Vector2d.Nearest(point, s(i), s(i + 1), OnSegmentOptionEnum.IncludingEnds)
            d = Vector2d.Distance(point, p)
            ' The i = 0 test seeds minDist with the first edge's distance, so no initial value is
            ' needed.
            If i = 0 OrElse d < minDist Then
                minDist = d
                minIndex = i
                returnPoint = p
            End If
        Next i
        Return minIndex
    End Function
    Public Shared Function InsertPoint(ByVal s As eLevel, ByVal point As Vector2d, ByVal index As Integer) As Boolean
        If Not s.IsOpen Then Throw New System.Exception("Not open for editing; use Open method first.")
        ' A point already in the ring is refused, which keeps vertices distinct.
        If s.lPoints.Contains(point) Then Return False
        ' On an empty ring only index 0 is accepted, and the point is stored as both vertex and
        ' closing entry.
        If (s.lPoints.Count = 0) Then
            If index <> 0 Then Return False
            s.lPoints.Add(point, False)
            s.lPoints.Add(point, False)
        ElseIf index = 0 Then
            ' Inserting at the front changes the first vertex, so the closing entry must change
            ' too. For example, A,B,C,A becomes B,C,A... no: A,B,C,A becomes A,B,C, then P,A,B,C,
            ' then P,A,B,C,P.
            s.lPoints.RemoveAt(s.lPoints.Count - 1)
            s.lPoints.Insert(0, point, True)
            s.lPoints.Add(point, False)
        Else
            s.lPoints.Insert(index, point, True)
        End If
        s.EntityClass.AddValidationHandlers(s, point)
        s.OnPointAdded()
        Return True
    End Function
    Public Shared Function RemovePoint(ByVal s As eLevel, ByVal pointt As Vector2d) As Boolean
        If Not s.IsOpen Then Throw New System.Exception("Not open for editing; use Open method first.")
        ' IndexOf returns the first match, so removing the first vertex finds index 0 and not the
        ' closing entry.
        Dim index0 = s.lPoints.IndexOf(pointt)
        Select Case index0
            Case Is = -1
                Return False
            ' Removing the first vertex also drops the closing entry at the other end. The new
            ' first vertex is then appended as the closing entry, so the ring stays closed.
            Case Is = 0
                s.lPoints.Dequeue()
                s.lPoints.Pop()
                s.lPoints.Add(s.lPoints(0), False)
            Case Else
                s.lPoints.RemoveAt(index0)
        End Select
        s.EntityClass.RemoveValidationHandlers(s, pointt)
        s.OnPointAdded()
        Return True
    End Function
#End Region

#Region "Nested Classes"

    ''' <summary>
    ''' Class object shared by all level entities. It draws them, hit-tests and snaps against them,
    ''' copies them, offsets them and reads and writes their points.
    ''' </summary>
    Public Class cLevel
        Inherits eEntity.cEntity
        Implements IcOffset

        Private Shared centroidHalfMarkerSize As Drawing.SizeF
        Private Shared cosHalfMarkerSize As Single
        ''' <summary>
        ''' Shared scratch values reused by each draw call instead of being allocated for each
        ''' entity.
        ''' </summary>
        Private Shared PCSLayoutRectangle As Drawing.RectangleF
        Private Shared PCSPoint As Drawing.PointF
        Private Shared PCSFont As Font
        Friend textStyle As TormeVex.TextStyle

        Public Overrides ReadOnly Property DrawOrderPriority() As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Fill
            End Get
        End Property
        Public Overrides ReadOnly Property eType() As System.Type
            Get
                Return GetType(eLevel)
            End Get
        End Property
        ''' <summary>
        ''' Copies the distinct vertices as clones and adds the first clone again as the closing
        ''' entry. The Level reference is shared with the source, not cloned.
        ''' </summary>
        Protected Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
            Dim sLevel As eLevel = source
            Dim dLevel As eLevel = dest
            Dim pts As ReadOnlyList(Of Vector2d) = sLevel.Points

            ' When the source has no points, the destination's points are left as they were.
            If pts.Count > 0 Then
                Dim p As Vector2d
                Dim nPts As New List(Of Vector2d)
                For i As Integer = 0 To pts.Count - 2
                    p = pts(i).Clone
                    nPts.Add(p, False)
                Next i
                nPts.Add(nPts(0), False) 'closing point
                dLevel.lPoints.Clear()
                dLevel.lPoints.AddRange(nPts)
                dLevel.OnPointAdded()
            End If

            dLevel.lLevel = sLevel.lLevel

        End Sub
        Protected Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)
            Dim lvl As eLevel = e
            MainClassLibrary.BoundingBox.CalculateExtents(lvl.BoundingBox, lvl.Points)
        End Sub
        Public Overrides Sub DrawClassSpecific(ByVal entity As IeEntity, ByVal args As DrawArgs)
            Dim lvl As eLevel = entity
            Dim pts As ReadOnlyList(Of Vector2d) = lvl.Points
            Dim msg As String = ""
            Dim cp As CadPanel = lvl.CadPanel

            'transform to PCS coordinate
            Dim i As Integer
            For i = 0 To pts.Count - 1
                lvl.lPCSPoints(i) = args.TransformPCS.ToPCS(pts(i))
            Next i
            ' The annotation font is sized from the current transform and the list's annotation
            ' scale.
            PCSFont = textStyle.GetFont(args.TransformPCS, entity.EntityList.AnnotationScale)

            'draw the shape
            Dim p0 As Drawing.Pen = args.LinePen
            Dim sb As New Drawing.SolidBrush(Drawing.Color.FromArgb(25, 100, 100, 100))
            ' The shared line pen is widened for the outline and set back to width 1 before the
            ' markers are drawn.
            p0.Width = 3
            Dim l As LevelBase = lvl.Level
            If Not l Is Nothing Then
                p0.Color = Color1.GetColorSchemeColor(l.ColorScheme, LuminescenceEnum.Dark, 255)
                sb.Color = Color1.GetColorSchemeColor(l.ColorScheme, LuminescenceEnum.Lighter, 30)
            End If
            'hide the level shape on bottom
            If l Is Nothing OrElse l.LevelType <> LevelTypeEnum.Bottom Then
                ' lPCSPoints already includes the closing entry, so DrawLines draws the closed
                ' outline.
                args.Graphics.FillPolygon(sb, lvl.lPCSPoints)
                args.Graphics.DrawLines(p0, lvl.lPCSPoints)
            End If

            If lvl.IsOpen Then Exit Sub 'do not draw points if open for editing
            If l Is Nothing Then Exit Sub 'do not draw points for levels that are not activated
            ' Markers are skipped when the annotation scale maps to fewer than 2 screen units.
            If args.TransformPCS.ToPCS(lvl.EntityList.AnnotationScale) < 2 Then Exit Sub

            p0.Width = 1
            ' Every marker is a circle with an X, 10 screen units across, centred on the point.
            cosHalfMarkerSize = 5

            ' The centroid marker is drawn only for levels other than the bottom level.
            If l.LevelType <> LevelTypeEnum.Bottom Then
                'draw centroid
                p0.Color = Color1.GetColorSchemeColor(l.ColorScheme, LuminescenceEnum.Dark, 255)
                PCSPoint = args.TransformPCS.ToPCS(lvl.Centroid)
                PCSLayoutRectangle.X = PCSPoint.X - cosHalfMarkerSize
                PCSLayoutRectangle.Y = PCSPoint.Y - cosHalfMarkerSize
                PCSLayoutRectangle.Width = 2 * cosHalfMarkerSize
                PCSLayoutRectangle.Height = 2 * cosHalfMarkerSize
                args.Graphics.DrawEllipse(p0, PCSLayoutRectangle)
                args.Graphics.DrawLine(p0, PCSPoint.X - cosHalfMarkerSize, PCSPoint.Y - cosHalfMarkerSize, PCSPoint.X + cosHalfMarkerSize, PCSPoint.Y + cosHalfMarkerSize)
                args.Graphics.DrawLine(p0, PCSPoint.X - cosHalfMarkerSize, PCSPoint.Y + cosHalfMarkerSize, PCSPoint.X + cosHalfMarkerSize, PCSPoint.Y - cosHalfMarkerSize)
                args.Graphics.DrawString("C.O.M.", PCSFont, p0.Brush, PCSPoint.X + cosHalfMarkerSize, PCSPoint.Y + cosHalfMarkerSize)
            End If

            PCSLayoutRectangle.Width = 2 * cosHalfMarkerSize
            PCSLayoutRectangle.Height = 2 * cosHalfMarkerSize

            'draw strength center
            If l.HasCenterOfStrength Then
                ' The width and height set above are reused, so only the position is updated for
                ' this marker.
                PCSPoint = args.TransformPCS.ToPCS(l.CenterOfStrength)
                PCSLayoutRectangle.X = PCSPoint.X - cosHalfMarkerSize
                PCSLayoutRectangle.Y = PCSPoint.Y - cosHalfMarkerSize
                args.Graphics.DrawEllipse(p0, PCSLayoutRectangle)
                args.Graphics.DrawLine(p0, PCSPoint.X - cosHalfMarkerSize, PCSPoint.Y - cosHalfMarkerSize, PCSPoint.X + cosHalfMarkerSize, PCSPoint.Y + cosHalfMarkerSize)
                args.Graphics.DrawLine(p0, PCSPoint.X - cosHalfMarkerSize, PCSPoint.Y + cosHalfMarkerSize, PCSPoint.X + cosHalfMarkerSize, PCSPoint.Y - cosHalfMarkerSize)
                args.Graphics.DrawString("C.O.S.", PCSFont, p0.Brush, PCSPoint.X + cosHalfMarkerSize, PCSPoint.Y + cosHalfMarkerSize)
            End If
            ' Levels other than the top also show the center of strength of the level above in
            ' that level's colour. Its label uses far line alignment, so it sits above the lower
            ' label line instead of hanging below it.
            If l.LevelType <> LevelTypeEnum.Top Then
                Dim lAbove As LevelBase = l.LevelAbove
                If lAbove.HasCenterOfStrength Then
                    msg = "C.O.S. (Above)"
                    p0.Color = Color1.GetColorSchemeColor(lAbove.ColorScheme, LuminescenceEnum.Dark, 255)
                    PCSPoint = args.TransformPCS.ToPCS(lAbove.CenterOfStrength)
                    PCSLayoutRectangle.X = PCSPoint.X - cosHalfMarkerSize
                    PCSLayoutRectangle.Y = PCSPoint.Y - cosHalfMarkerSize
                    args.Graphics.DrawEllipse(p0, PCSLayoutRectangle)
                    args.Graphics.DrawLine(p0, PCSPoint.X - cosHalfMarkerSize, PCSPoint.Y - cosHalfMarkerSize, PCSPoint.X + cosHalfMarkerSize, PCSPoint.Y + cosHalfMarkerSize)
                    args.Graphics.DrawLine(p0, PCSPoint.X - cosHalfMarkerSize, PCSPoint.Y + cosHalfMarkerSize, PCSPoint.X + cosHalfMarkerSize, PCSPoint.Y - cosHalfMarkerSize)
                    Dim sf As New Drawing.StringFormat
                    sf.LineAlignment = Drawing.StringAlignment.Far
                    sf.Alignment = Drawing.StringAlignment.Near
                    args.Graphics.DrawString(msg, PCSFont, p0.Brush, PCSPoint.X + cosHalfMarkerSize, PCSPoint.Y + cosHalfMarkerSize, sf)
                End If
            End If
        End Sub
        Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity
            Return New eLevel(eLst)
        End Function
        ''' <summary>
        ''' Builds an offset copy. Each vertex moves along the bisector of its two edges by distance
        ''' divided by the sine of the half-angle, so every edge shifts by exactly distance. Loops
        ''' made where offset edges cross are then cut away.
        ''' </summary>
        Public Function GetOffsetClone(ByVal e As eEntity, ByVal point As Vector2d, ByVal distance As Double) As eEntity Implements IcOffset.GetOffsetClone
            ' Zero or negative distances are rejected with an exception.
            If distance <= 0 Then Throw New System.Exception("distance must be > 0")
            Dim angleBetween, rad As Double
            Dim i, j As Integer
            Dim lvl As eLevel = e
            Dim lvlPts As ReadOnlyList(Of Vector2d) = lvl.Points
            Dim v0 As Vector2d, v1 As Vector2d, v2 As Vector2d
            Dim vi As Vector2d, UVa As Vector2d, UVb As Vector2d
            Dim newPoints As New List(Of Vector2d)

            Dim sgn As Short
            ' sgn combines the winding direction with whether the pick point lies inside. The same
            ' pick side therefore gives the same offset side for either winding.
            If lvl.PointsCounterClockwise = eLevel.Contains(lvl, point) Then
                sgn = 1
            Else
                sgn = -1
            End If
            ' Worked index: with m = 5 (four vertices plus the closing entry), i = 0 gives (3 mod
            ' 4) = 3, the last distinct vertex, and i = 1 gives (4 mod 4) = 0.
            Dim m As Integer = lvlPts.Count
            For i = 0 To lvlPts.Count - 2 'only traverse n-1 points, because first and last points are the same
                v0 = lvlPts((m + i - 2) Mod (m - 1)) 'get the previos point, note that i=0 is the same point as i=m-1 (zero based)
                v1 = lvlPts(i)
                v2 = lvlPts(i + 1)
                UVa = Vector2d.UnitVector(v0 - v1)
                UVb = Vector2d.UnitVector(v2 - v1)
                ' Dot product of the two unit edge vectors, which is the cosine of the angle at
                ' the vertex.
                angleBetween = VectorBase.Dot(UVa, UVb)
                ' When the edges are collinear the bisector is undefined, so the offset goes along
                ' the edge normal by distance instead.
                If Math.Abs(angleBetween) = 1 Then 'parallel
                    vi = Vector2d.GetRotated(UVa, Math.PI / 2) 'rotate vector 90 degrees
                    rad = -distance
                Else
                    vi = Vector2d.UnitVector(UVa + UVb)
                    ' The z component of the cross product of the bisector with the edge equals
                    ' the sine of the half-angle, so dividing by it scales the move to keep the
                    ' edges distance apart.
                    rad = distance / Vector2d.Cross(vi, UVa)(2)
                End If
                newPoints.Add(v1 + sgn * rad * vi, False)
            Next

            ' newPoints holds no closing entry, so crossing checks run on the open chain of offset
            ' vertices.
            Dim er As Boolean = False
            v0 = Nothing
            v1 = newPoints(0)
            i = 1
            While i < newPoints.Count - 1
                v2 = newPoints(i)
                Dim s1 As Vector2d = v2
                j = i + 1
                er = False
                ' Looks for the first later segment that crosses segment (v1, v2), stopping at the
                ' first hit.
                While j < newPoints.Count And Not er
                    Dim s2 As Vector2d = newPoints(j)
                    If Vector2d.Intersection(v1, v2, OnSegmentOptionEnum.ExcludingEnds, s1, s2, OnSegmentOptionEnum.ExcludingEnds, v0, 0.000001) = IntersectionResult.Point Then
                        ' The vertices between the two crossing segments make a loop. They are
                        ' replaced by the single crossing point.
                        newPoints.RemoveRange(i, j - i)
                        newPoints.Insert(i, v0, False)
                        v2 = v0 'the next segment starts at the crossing point
                        er = True
                    End If
                    s1 = s2
                    j += 1
                End While
                v1 = v2
                i += 1
            End While

            ' The result goes into the panel's current entity list with the source's layer.
            ' AddPointRange restores the closing entry.
            Dim p As New eLevel(lvl.CadPanel.CurrentEntityList())
            p.Open()
            p.Layer = lvl.Layer
            AddPointRange(p, newPoints)
            p.Close()
            ' Close has run validation and property calculation, so an invalid result returns
            ' Nothing.
            If p.IsValid Then Return p
            Return Nothing
        End Function
        Protected Overrides Function Indexes(ByVal e As IeEntity, ByVal b As IBox) As Boolean
            Dim lvl As eLevel = e

            'segregate shapes using structure bounding boxes
            If Box.Contains(lvl.BoundingBox, b, True) Then Return True
            ' An entity belongs to an index box when either box contains the other.
            If Box.Contains(b, lvl.BoundingBox, True) Then Return True

            Return False
        End Function
        Public Sub New(ByVal cp As CadPanel)
            MyBase.New(cp, "Level")
        End Sub
        ''' <summary>
        ''' A point selects the level when it lies within radius of any edge, closing edge included.
        ''' The fill area is not tested.
        ''' </summary>
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As Boolean
            Dim lvl As eLevel = e
            Dim pOut As Vector2d = Nothing
            Dim pts As ReadOnlyList(Of Vector2d) = lvl.Points
            Dim i As Integer
            For i = 0 To pts.Count - 2
                If Vector2d.OnSegment(point, pts(i), pts(i + 1), pOut, radius) Then Return True
            Next i
            Return False
        End Function
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean
            Dim lvl As eLevel = e
            ' The crossing flag is passed on to Box.Contains with the vertex list.
            Return Box.Contains(b, lvl.Points, crossing)
        End Function
        ''' <summary>
        ''' Returns True when the segment from point0 to point1 crosses any edge away from the edge
        ''' ends.
        ''' </summary>
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
            Dim lvl As eLevel = e
            Dim pts As ReadOnlyList(Of Vector2d) = lvl.Points
            Dim i As Integer
            For i = 0 To pts.Count - 2
                Dim iv As Vector2d = Nothing
                If Vector2d.Intersection(pts(i), pts(i + 1), OnSegmentOptionEnum.ExcludingEnds, point0, point1, OnSegmentOptionEnum.ExcludingEnds, iv, 0.000001) = IntersectionResult.Point Then Return True
            Next
            Return False
        End Function
        ''' <summary>
        ''' Finds the first edge within pick radius. Its index i is left set after the loop and used
        ''' by the edge-based snap kinds. Results are reported through sc.SnapSets, and the function
        ''' always returns True.
        ''' </summary>
        Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
            Dim lvl As eLevel = e
            Dim pt As Vector2d
            Dim iv As Vector2d = Nothing
            Dim vArr() As Vector2d = Nothing
            Dim onseg As Boolean
            Dim i As Integer
            Dim flg As SnapFlagsEnum
            Dim uLevelAbove As UpperLevel

            Dim nPt As ReadOnlyList(Of Vector2d) = lvl.Points
            Dim ubnd As Integer
            If lvl.IsOpen Then
                ubnd = nPt.Count - 4 'the -4 selects the snap point before the first point before the grip point that is being edited
            Else
                ubnd = nPt.Count - 2
            End If
            ' If no edge is within the radius, onseg stays False and only the Center snap is
            ' tried.
            For i = 0 To ubnd 'set onseg for closest point
                If Vector2d.OnSegment(sc.PointToConstrain, nPt(i), nPt(i + 1), iv, sc.PickRadius) Then
                    onseg = True
                    Exit For
                End If
            Next i

            For Each flg In sc.FlagsList
                pt = sc.PointToConstrain.Clone
                If flg = SnapFlagsEnum.Center OrElse onseg Then
                    Select Case flg
                        Case Is = SnapFlagsEnum.EndPoint
                            ' Snaps to whichever end of the found edge is closer to the point
                            ' being constrained.
                            Vector2d.Assign(Vector2d.Closest(pt, New Vector2d() {nPt(i), nPt(i + 1)}), pt)
                            sc.SnapSets.Add(New SnapSet(sc, flg, pt, lvl))
                        Case Is = SnapFlagsEnum.Center
                            ' Center snaps are tried in order: this shape's centroid, its level's
                            ' center of strength, then the center of strength of the level above.
                            ' At most one is added.
                            If Vector2d.Distance(lvl.Centroid, sc.PointToConstrain) < sc.PickRadius Then
                                sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Center, lvl.Centroid, e))
                            ElseIf Not lvl.Level Is Nothing Then
                                If lvl.Level.HasCenterOfStrength AndAlso Vector2d.Distance(lvl.Level.CenterOfStrength, sc.PointToConstrain) < sc.PickRadius Then
                                    sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Center, lvl.Level.CenterOfStrength, e))
                                ElseIf lvl.Level.LevelType <> LevelTypeEnum.Top Then
                                    uLevelAbove = lvl.Level.LevelAbove
                                    If uLevelAbove.HasCenterOfStrength Then
                                        If Vector2d.Distance(uLevelAbove.CenterOfStrength, sc.PointToConstrain) < sc.PickRadius Then
                                            sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Center, uLevelAbove.CenterOfStrength, e))
                                        End If
                                    End If
                                End If
                            End If
                        Case Is = SnapFlagsEnum.Midpoint
                            Vector2d.Assign(Vector2d.InterpolatedPoint(nPt(i), nPt(i + 1), 0.5), pt)
                            sc.SnapSets.Add(New SnapSet(sc, flg, pt, lvl))
                        Case Is = SnapFlagsEnum.Nearest
                            ' iv was filled by the OnSegment call that found the edge, so it is
                            ' the nearest point on that edge.
                            Vector2d.Assign(iv, pt)
                            sc.SnapSets.Add(New SnapSet(sc, flg, pt, lvl))
                        Case Is = SnapFlagsEnum.Perpendicular
                            ' A perpendicular snap needs a base point. It is skipped when the foot
                            ' of the perpendicular falls on the base point itself.
                            If Not sc.BasePoint Is Nothing Then
                                iv = Vector2d.Nearest(sc.BasePoint, nPt(i), nPt(i + 1), OnSegmentOptionEnum.IncludingEnds) 'get the tangent for each segment
                                If Not VectorBase.Eq(iv, sc.BasePoint, 0) Then
                                    Vector2d.Assign(iv, pt)
                                    sc.SnapSets.Add(New SnapSet(sc, flg, pt, lvl))
                                End If
                            End If
                        Case Is = SnapFlagsEnum.Intersection
                            ' With no first segment recorded yet, this edge is stored as the first
                            ' one. Once a line or circle has been stored, the intersection with
                            ' this edge is snapped.
                            Select Case sc.IntersectionArgs.SegmentType
                                Case Is = IntersectionArgs.SegmentTypeEnum.None
                                    sc.IntersectionArgs.SetLineArgs(sc, lvl, iv, nPt(i), nPt(i + 1), OnSegmentOptionEnum.IncludingEnds)
                                Case Is = IntersectionArgs.SegmentTypeEnum.Line
                                    If Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption, nPt(i), nPt(i + 1), OnSegmentOptionEnum.IncludingEnds, iv, 0.000001) = IntersectionResult.Point Then
                                        Vector2d.Assign(iv, pt)
                                        sc.SnapSets.Add(New SnapSet(sc, flg, pt, lvl))
                                    End If
                                Case Is = IntersectionArgs.SegmentTypeEnum.Arc
                                Case Is = IntersectionArgs.SegmentTypeEnum.Circle
                                    'Line-circle intersection
                                    If Vector2d.Intersection(nPt(i), nPt(i + 1), sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, OnSegmentOptionEnum.IncludingEnds, vArr, 0.000001) = IntersectionResult.Point Then
                                        ' Of all the line-circle intersection points, the one
                                        ' closest to the constrained point is chosen.
                                        Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, vArr), pt)
                                        sc.SnapSets.Add(New SnapSet(sc, flg, pt, lvl))
                                    End If
                            End Select
                    End Select
                End If
            Next

            Return True

        End Function
        Protected Overrides Sub PreTransform(ByVal transformType As eEntity.TransformTypeEnum, ByVal child As IeEntity, Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)

        End Sub
        Protected Overrides Sub PostTransform(ByVal transformType As eEntity.TransformTypeEnum, ByVal child As IeEntity, Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)

        End Sub
        Protected Overrides ReadOnly Property IOPropertyNames() As String()
            Get
                Return Nothing
            End Get
        End Property
        Protected Overrides Sub GetClassSpecificDependecies(ByVal e As IeEntity, ByRef dependencyList As DependencyList)
        End Sub
        ''' <summary>
        ''' Expects a "PointCount = n" line followed by n vertex lines, without a closing entry.
        ''' Integer.Parse accepts the space after the equals sign. The entity must already be open,
        ''' because AddPointRange throws otherwise.
        ''' </summary>
        Protected Overrides Function ReadClassSpecificData(ByVal e As IeEntity, ByVal tr As MainClassLibrary.IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef errLog As String) As Boolean
            Dim lvl As eLevel = e

            'Read point data
            Dim j As String = tr.ReadLine
            Dim np As Integer
            Dim vArr() As Vector2d
            Dim i As Integer
            np = Integer.Parse(j.Split("="c)(1))
            ReDim vArr(np - 1)
            For i = 0 To np - 1
                vArr(i) = Vector2d.Parse(tr.ReadLine)
            Next i
            ' AddPointRange appends the first vertex again as the closing entry, so a written
            ' triangle of 3 lines is read back as 4 entries.
            AddPointRange(lvl, vArr)
            ' The entity is placed on the panel's current layer instead of a layer stored in the
            ' file.
            e.Layer = e.CadPanel.CurrentLayer

            Return True

        End Function
        Protected Overrides Sub WriteClassSpecificData(ByVal e As IeEntity, ByVal tw As System.IO.TextWriter, ByVal ioContext As IOContextEnum)
            Dim lvl As eLevel = e
            Dim i As Integer

            'Write Points
            Dim pNum As Integer = lvl.Points.Count - 1
            ' The closing entry is not written: a triangle stored as 4 entries writes "PointCount
            ' = 3" and three point lines.
            tw.WriteLine("PointCount = " & pNum.ToString)
            For i = 0 To lvl.Points.Count - 2
                tw.WriteLine(lvl.Points(i).ToString)
            Next i

        End Sub

    End Class

#End Region

End Class
