' Models a polyline entity whose vertices may carry arc data. A point that is a key in arcDataDict
' is the grip (middle point) of a three-point arc running from the point before it to the point
' after it. The segment walks in this file therefore advance i by an extra step whenever pts(i +
' 1) is a grip. The outer class owns the point list and the arc dictionary; it refits arcs when
' points are validated, inserted or removed, rebuilds grips after point-list changes, and flattens
' arcs into fence points when the entity closes. The nested cPolyline class holds the operations
' applied to an instance from outside: drawing, selection, snapping, break, cut, trim, offset,
' fillet, explode, file input and output, and transforms. The point-editing methods throw unless
' the entity is open, and geometric properties read the fence points built at the last close.
Imports MainClassLibrary
Imports System.Math

''' <summary>
''' SetArcSegment refuses grips at either end or next to another grip, and ResetArcSegment drops an
''' arc whose grip ends up at an end. Arcs made through those paths therefore have one point on each
''' side of their grip.
''' </summary>
Public Class ePolyline
    Inherits eLinearEntity
    Implements IeArcData, IeFencePointList

    ''' <summary>
    ''' Maps a grip point, as held in lPoints, to its arc. Lookups here pass points taken from the
    ''' point list. The dictionary is emptied by ClearPoints and rebuilt from scratch by Assign.
    ''' </summary>
    Protected arcDataDict As New Dictionary(Of Vector2d, ArcData)
    ''' <summary>
    ''' Nothing until the first close runs UpdateFencePoints. With no arcs it is the very same list
    ''' object as lPoints; otherwise it is a separate list in which each arc grip is replaced by
    ''' points along the arc.
    ''' </summary>
    Private lFencePoints As List(Of Vector2d)
    ''' <summary>
    ''' Add and Insert on this list report refusal through their Boolean result, which AddPoint and
    ''' InsertPoint pass back to the caller.
    ''' </summary>
    Private lPoints As New UniqueList(Of Vector2d)
    ''' <summary>
    ''' True between PreTransform and PostTransform of cPolyline, so validation of each moved point
    ''' does not refit arcs midway through a transform.
    ''' </summary>
    Private lSkipArcDataSync As Boolean

#Region "  Constructors  "
    Public Sub New(ByVal eLst As EntityList)
        ' Hands the base the panel's class object for cPolyline, looked up by type, so the cast in
        ' EntityClass succeeds.
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cPolyline)))
    End Sub
    ''' <summary>
    ''' Lets derived entities pass their own class object. It must derive from cPolyline, or the
    ''' cast in EntityClass throws.
    ''' </summary>
    Protected Sub New(ByVal eLst As EntityList, ByVal ci As eEntity.cEntity)
        MyBase.New(eLst, ci)
    End Sub
#End Region
#Region "  Shared Properties  "
    ''' <summary>
    ''' Shadows the base property with a typed view, so callers reach cPolyline members such as
    ''' SetArcSegment without casting.
    ''' </summary>
    Public Shadows ReadOnly Property EntityClass() As cPolyline
        Get
            Return CType(MyBase.EntityClass, cPolyline)
        End Get
    End Property
#End Region
#Region "  Instance Properties  "
    Public ReadOnly Property FencePoints() As ReadOnlyList(Of Vector2d) _
    Implements IeFencePointList.FencePoints
        Get
            ' Before the first close there are no fence points, and this returns Nothing rather
            ' than an empty list.
            If lFencePoints Is Nothing Then
                Return Nothing
            Else
                Return lFencePoints.ReadOnlyList
            End If
        End Get
    End Property
    Public ReadOnly Property FencePointCount() As Integer Implements IeFencePointList.FencePointCount
        Get
            Return lFencePoints.Count
        End Get
    End Property
    Public ReadOnly Property PointCount() As Integer Implements IePointList.PointCount
        Get
            Return lPoints.Count
        End Get
    End Property
    ''' <summary>
    ''' Default indexer, which is what pl(i) calls in the nested class. The index must lie from 0 to
    ''' PointCount - 1.
    ''' </summary>
    <UnitsProvider("CadPanel", 2)> _
    Default Public ReadOnly Property Point(ByVal index As Integer) As Vector2d
        Get
            Return lPoints(index)
        End Get
    End Property
    Public ReadOnly Property Points() As ReadOnlyList(Of Vector2d) Implements IePointList.Points
        Get
            Return lPoints.ReadOnlyList
        End Get
    End Property
    Protected Property SkipArcDataSync() As Boolean
        Get
            Return lSkipArcDataSync
        End Get
        Set(ByVal value As Boolean)
            lSkipArcDataSync = value
            ' Turning the flag off refits every arc once, catching up on point moves that
            ' Item_Validated skipped while the flag was on.
            If Not value Then
                ' force arc data update
                For Each ad As ArcData In arcDataDict.Values
                    ArcData.Update(ad)
                Next
            End If
        End Set
    End Property
#End Region
#Region "  Shared Methods  "
    ' end up with: [line segment] [arc segment] vertex [arc segment] [line segment]
    ' the calling method, i.e. SetArcSegment must ensure there are segments on either side of point with points on arc.
    Private Shared Sub ResetArcSegment(ByVal e As ePolyline, ByVal ad As ArcData, ByVal gripIndex As Integer)
        ' IndexOf gives -1 for a grip no longer in the list, which also lands here. An arc needs a
        ' point on each side, so a grip at index 0, at the last index, or gone loses its arc.
        ' Example: with four points and the grip now at index 3, the arc is removed.
        If gripIndex <= 0 OrElse gripIndex = e.lPoints.Count - 1 Then
            e.arcDataDict.Remove(ad.Grip)
        Else
            Dim p0 As Vector2d = e.lPoints(gripIndex - 1)
            Dim p2 As Vector2d = e.lPoints(gripIndex + 1)
            ' Refits the same ArcData instance through the grip's current neighbours, so the
            ' dictionary entry keyed by the grip stays in place.
            ad.SetPoints(p0, ad.Grip, p2)
        End If
    End Sub
    ''' <summary>
    ''' Builds the outline used for properties, fiber distances and label placement. Each plain
    ''' point is kept, and each arc grip is replaced by points generated along the arc.
    ''' </summary>
    Private Shared Sub UpdateFencePoints(ByVal pl As ePolyline)
        If pl.arcDataDict.Count = 0 Then
            ' Shares the list object rather than copying it, so points added or moved later show
            ' up in the fence points without a rebuild.
            pl.lFencePoints = pl.lPoints
        Else
            Dim fps As New List(Of Vector2d)({})
            ' Need to add a point at line/arc intersections.
            Dim lst2 As List(Of Vector2d) = pl.lPoints
            Dim ad As ArcData = Nothing
            ' Trace with points A, G, B, C and an arc at G: i = 0 adds A and the arc points and
            ' bumps i to 1; Next makes i = 2, which adds B; the loop ends, and C is added after
            ' it.
            For i As Integer = 0 To lst2.Count - 2
                fps.Add(lst2(i), False)
                If pl.arcDataDict.ContainsKey(lst2(i + 1)) Then
                    ad = pl.GetArcData(lst2(i + 1))
                    ' Arc data whose three points are collinear is kept as a straight run through
                    ' the grip.
                    If ad.IsLine Then
                        fps.Add(ad.Grip, False)
                    Else
                        ' maxArcAngle caps the angle between generated points, so a longer sweep
                        ' yields more points.
                        fps.AddRange(Vector2d.GetFencePoints(ad.Center, ad.Radius, ad.StartAngle, _
                            ad.SweepAngle, 3, cPolyline.maxArcAngle, False, False))
                    End If
                    ' Skips the grip, so the next pass adds the arc's end point as lst2(i).
                    i += 1
                End If
            Next
            ' The loop only adds points up to index Count - 2, so the end point is appended here.
            fps.Add(lst2.Last, False)
            pl.lFencePoints = fps
        End If
    End Sub
#End Region
#Region "  Instance Methods  "

    ''' <summary>
    ''' Dictionary.Add throws if p already has an arc. Unlike SetArcSegment, this makes no check
    ''' that p is interior or apart from other grips.
    ''' </summary>
    Friend Sub AddArcData(ByVal p As Vector2d, ByVal ad As ArcData) Implements IeArcData.AddArcData
        arcDataDict.Add(p, ad)
        OnArcDataChanged()
    End Sub
    ''' <summary>
    ''' Adds a point at the end of the point list.
    ''' </summary>
    ''' <param name="point">Point to be added.</param>
    ''' <returns>True iff the point is added to the point list.</returns>
    ''' <remarks>
    ''' Adds Validated event handlers.
    ''' </remarks>
    Public Function AddPoint(ByRef point As Vector2d) As Boolean Implements IePointList.AddPoint
        ' Throws a plain Exception while the entity is closed. Callers open the entity first;
        ' closing it afterwards rebuilds the fence points.
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        ' When the list refuses the point, no handler is attached and the grips are not rebuilt.
        If Not lPoints.Add(point) Then Return False
        ' Add Validated event handler for point.
        EntityClass.AddValidationHandlers(Me, point)
        OnPointListChanged()
        Return True
    End Function
    ''' <summary>
    ''' Adds points from the point collection to this entity's point list.
    ''' </summary>
    ''' <param name="points">Point collection.</param>
    ''' <returns>True iff the points in the point collection were added to the point list.</returns>
    ''' <remarks>
    ''' Adds Validated event handlers.
    ''' </remarks>
    Public Function AddPointRange(ByVal points As IList(Of Vector2d)) As Boolean Implements IePointList.AddPointRange
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        ' OrElse stops at the first true test, so AddRange only runs for a non-empty collection. A
        ' range from which nothing was added also returns False.
        If points Is Nothing OrElse points.Count = 0 OrElse lPoints.AddRange(points).Count = 0 Then Return False
        ' Add Validated event handler for each point in points.
        EntityClass.AddValidationHandlers(Me, points)
        OnPointListChanged()
        Return True
    End Function
    Protected Overrides Sub CalculateGeometricalPropertiesInternal()
        ' Fills the centroid, length, area and the other section fields from the fence points and
        ' thickness. Arcs count through their flattened points, and results follow the outline as
        ' of the last close.
        Vector2d.CalculateGeometricalProperties(lFencePoints, lThickness, _
            lCentroid, lLength, lArea, lIx, lIy, lIz, lSx, lSy)
        Vector2d.CalculatePlasticSectionModuli(lFencePoints, lThickness, lCentroidPlastic, _
            lZx, lZy, 100, 0.0001)
    End Sub
    Protected Overrides Sub CalculateSplitAreaProperties(ByVal axisIndex As Integer, _
    ByVal axisOrdinate As Double, ByRef retAreas() As Double, ByRef retCentroids() As Double)
        ' Split-area results come from the same fence points, so they share the state of the last
        ' close.
        Vector2d.CalculateSplitAreaProperties(lFencePoints, lThickness, _
            axisIndex, axisOrdinate, retAreas, retCentroids)
    End Sub
    ''' <summary>
    ''' Calls, for example, from CadPanel.UnitsChanged.
    ''' </summary>
    ''' <remarks>
    ''' Root entity.
    ''' </remarks>
    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        ' Check for at least two points.
        If lPoints.Count < 2 Then
            msg = "Not enough points."
            Return False
        End If
        Dim point0, point1 As Vector2d
        ' Walks each adjacent pair, so n points give n - 1 checks, and stops at the first
        ' zero-length segment.
        For i As Integer = 0 To lPoints.Count - 2
            point0 = lPoints(i)
            point1 = lPoints(i + 1)
            ' The tolerance scales with the entity list's annotation scale. At a scale of 50, two
            ' points within 0.005 of each other count as the same.
            If VectorBase.Eq(point0, point1, EntityList.AnnotationScale / 10000) Then
                msg = "Zero length segment in polyline at " & CadPanel.LengthFormatTracking.GetFormattedString(point0) & "."
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Clears all points from the point list and notifies the arc data dictionary.
    ''' </summary>
    Public Sub ClearPoints() Implements IePointList.ClearPoints
        ' Handlers are removed before the list empties, so discarded points stop calling back into
        ' this entity. Arcs are dropped because their grips go with the points.
        If Not IsOpen Then Throw New Exception("Not open for editing.")

        ' Remove Validated event handler for each point in lPoints.
        For Each v As Vector2d In lPoints
            EntityClass.RemoveValidationHandlers(Me, v)
        Next
        arcDataDict.Clear()
        lPoints.Clear()
        OnPointListChanged()
    End Sub
    Protected Overrides Sub CreateGrips()
        ' Each Grip carries its point index, which insertions and removals shift, so the whole set
        ' is rebuilt rather than patched.
        lGrips.Clear()
        For i As Integer = 0 To lPoints.Count - 1
            lGrips.Add(New Grip(Me, i, lPoints(i)))
        Next
        OnGripsCreated(New EventArgs)
    End Sub
    Protected Overrides Sub FindMaxFiberDistance(ByVal referencePoint As Vector2d, _
    ByRef x As Double, ByRef y As Double, ByRef r As Double)
        ' Uses the fence points, so arcs count through their flattened points.
        Vector2d.FindMaxFiberDistance(lFencePoints, referencePoint, x, y, r)
    End Sub
    Public Function GetArcData(ByVal point As Vector2d) As ArcData
        ' Returns Nothing rather than throwing when point is not a grip.
        If arcDataDict.ContainsKey(point) Then
            Return arcDataDict(point)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Considers only straight lines between consecutive points, so an arc counts as its two chords
    ''' through the grip. Returns the index of the first point of the nearest line.
    ''' </summary>
    Public Function GetClosestSegment(ByVal point As Vector2d) As Integer Implements IePointList.GetClosestSegment
        Dim d, lastd As Double
        Dim retIndex As Integer
        Dim npt As Vector2d
        For i As Integer = 0 To lPoints.Count - 2
            npt = Vector2d.Nearest(point, Me(i), Me(i + 1), OnSegmentOptionEnum.IncludingEnds)
            d = Vector2d.Distance(point, npt)
            ' i = 0 seeds lastd. The strict < keeps the earlier segment on ties, so a point
            ' exactly on a shared vertex returns the lower index. With fewer than two points the
            ' loop does not run and 0 is returned.
            If i = 0 OrElse d < lastd Then
                lastd = d
                retIndex = i
            End If
        Next
        Return retIndex
    End Function
    ''' <summary>
    ''' Inserts a point into the point list.
    ''' </summary>
    ''' <param name="point">Point to be added to the point list.</param>
    ''' <param name="index">Index at which to add the point.</param>
    ''' <returns>True iff the point was added to the point list.</returns>
    ''' <remarks>
    ''' Re-evaluates arc data; adds Validated event handler for point.
    ''' </remarks>
    Public Function InsertPoint(ByRef point As Vector2d, ByRef index As Integer) As Boolean Implements IePointList.InsertPoint
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        ' The point goes in first because CheckForArcDataAtAdjacentPoint looks up its index, and
        ' ResetArcSegment reads neighbours from the updated list.
        If Not lPoints.Insert(index, point) Then Return False
        ' Add Validated event handler for point.
        EntityClass.AddValidationHandlers(Me, point)
        ' ad and gripIndex are filled in pairs: gripIndex(i) is the list index of the grip of
        ' ad(i).
        Dim ad() As ArcData = Nothing
        Dim gripIndex() As Integer = Nothing
        ' If the new point sits next to an arc grip, that arc is refitted through the new point. A
        ' point inserted at either end has no grip beside it.
        If EntityClass.CheckForArcDataAtAdjacentPoint(Me, point, ad, gripIndex) Then
            Dim i As Integer
            For i = 0 To ad.Length - 1
                ResetArcSegment(Me, ad(i), gripIndex(i))
            Next
        End If
        OnPointListChanged()
        Return True
    End Function
    Protected Overrides Sub Item_Validated(ByVal sender As Object, ByVal e As ValidatingEventArgs)
        ' Refits every arc, not only arcs next to the sender, since the sender may be any point in
        ' the list.
        MyBase.Item_Validated(sender, e)
        If Not lSkipArcDataSync Then
            ' force arc data update
            For Each ad As ArcData In arcDataDict.Values
                ArcData.Update(ad)
            Next
        End If
    End Sub
    Public Function IsArcVertex(ByVal point As Vector2d) As Boolean Implements IeArcData.IsArcVertex
        Return arcDataDict.ContainsKey(point)
    End Function
    ''' <summary>
    ''' Empty hook for derived entities. AddArcData and SetArcSegment call it after changing the
    ''' dictionary.
    ''' </summary>
    Protected Overridable Sub OnArcDataChanged()

    End Sub
    Protected Friend Overrides Sub OnClosing()
        ' Fence points are rebuilt before the base close runs, so each close reflects the points
        ' and arcs as they stand.
        UpdateFencePoints(Me)
        MyBase.OnClosing()
    End Sub
    Protected Overridable Sub OnPointListChanged()
        ' Grips are rebuilt after point-list changes so that grip indices match point indices.
        CreateGrips()
    End Sub
    ''' <summary>
    ''' Removes a point from the point list; sets Arc Data backreferences, if necessary.
    ''' </summary>
    ''' <remarks>
    ''' Re-evaluates arc data; removes Validated event handler for point.
    ''' </remarks>
    Public Function RemovePoint(ByVal point As Vector2d) As Boolean Implements IePointList.RemovePoint
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        ' Affected arcs are found while the point is still in the list. After removal each grip is
        ' looked up again, so a removed grip (index -1) drops its arc and others are refitted.
        ' point may be end of line segment and adjacent to an arc segment.
        Dim ad() As ArcData = Nothing
        Dim gripIndex() As Integer = Nothing
        Dim hasArcs As Boolean = EntityClass.CheckForArcDataAtAdjacentPoint(Me, point, ad, gripIndex)
        lPoints.Remove(point)
        ' Remove Validated event handler for point.
        EntityClass.RemoveValidationHandlers(Me, point)
        If hasArcs Then
            Dim i As Integer
            For i = 0 To ad.Length - 1
                ResetArcSegment(Me, ad(i), Points.IndexOf(ad(i).Grip))
            Next
        End If
        OnPointListChanged()
        Return True
    End Function
#End Region

#Region "nested class cPolyline"

    ''' <summary>
    ''' The class object for polylines. Its methods take the polyline to act on as a parameter and
    ''' work on that instance's private lists directly.
    ''' </summary>
    Public Class cPolyline
        Inherits eEntity.cEntity
        Implements IcAddToPath
        Implements IcArcData
        Implements IcBoundary
        Implements IcBreak
        Implements IcCloseShape
        Implements IcCleanShape
        Implements IcCut
        Implements IcExplode
        Implements IcExtend
        Implements IcFillet
        Implements IcOffset
        Implements IcReversePoints
        Implements IcTrim

        ''' <summary>
        ''' π/20 radians, which is 9 degrees. UpdateFencePoints passes it as the angle limit between
        ''' flattened arc points.
        ''' </summary>
        Public Const maxArcAngle As Double = PI / 20

        Private Shared lIOPropertyNames() As String = {"Thickness", _
            "AutoCalcProperties", "DisplayCentroid", "DisplayCentroidPlastic", "DisplayProperties"}

        Public Sub New(ByVal cp As CadPanel)
            MyBase.New(cp, "Polyline")
        End Sub
        Protected Sub New(ByVal cp As CadPanel, ByVal name As String)
            MyBase.New(cp, name)
        End Sub

        Public ReadOnly Property CanFilletWithItself() As Boolean Implements IcFillet.CanFilletWithItself
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property CanFilletWithOthers() As Boolean Implements IcFillet.CanFilletWithOthers
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property DrawOrderPriority() As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Line
            End Get
        End Property
        Public Overrides ReadOnly Property Editor() As EntityEditorClassSpecific
            Get
                ' A new editor is created on each read of the property.
                Return New EntityEditorPolyline(Me.CadPanel)
            End Get
        End Property
        Public Overrides ReadOnly Property eType() As Type
            Get
                Return GetType(ePolyline)
            End Get
        End Property

        ''' <summary>
        ''' Appends the polyline to gp in panel coordinates. t converts each line end, and
        ''' ArcData.AddToPath adds an arc as one piece.
        ''' </summary>
        Public Sub AddToPath(ByVal e As eEntity, ByVal gp As Drawing2D.GraphicsPath, _
        ByVal t As ITransformPCS) Implements IcAddToPath.AddToPath

            Dim pl As ePolyline = CType(e, ePolyline)
            ' add segments to plath path
            Dim i As Integer
            Dim ps As ReadOnlyList(Of Vector2d) = pl.Points
            Dim ad As ArcData
            For i = 0 To ps.Count - 2
                ' An arc covers pts(i) through pts(i + 2). i += 1 skips its grip, so the For step
                ' lands on the arc's end point.
                If pl.arcDataDict.ContainsKey(ps(i + 1)) Then
                    ad = pl.arcDataDict(ps(i + 1))
                    ArcData.AddToPath(ad, gp, t)
                    i += 1
                Else
                    gp.AddLine(t.ToPCS(ps(i)), t.ToPCS(ps(i + 1)))
                End If
            Next
        End Sub
        ''' <summary>
        ''' Copies geometry from source into dest: first the point values, then a fresh set of arcs
        ''' keyed by dest's own point instances, so the two polylines share no ArcData objects.
        ''' </summary>
        Protected Friend Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
            Dim ps As ReadOnlyList(Of Vector2d)
            Dim v As Vector2d
            Dim coll1 As List(Of Vector2d)
            Dim ad As ArcData
            Dim i, j As Integer
            Dim pl2 As ePolyline = CType(source, ePolyline)
            Dim pl As ePolyline = CType(dest, ePolyline)

            ' Base linear-entity fields are copied first.
            eLinearEntity.Assign(pl2, pl)
            ps = pl2.Points
            ' With equal counts, the existing dest points are overwritten in place, keeping their
            ' identity, their grips and their validation handlers.
            If ps.Count = pl.lPoints.Count Then
                For i = 0 To ps.Count - 1
                    v = pl.lPoints(i)
                    ' Validation is switched off around each assignment, so no Validated event
                    ' fires per point and no arc refits against half-copied points.
                    v.CausesValidation = False
                    Vector2d.Assign(ps(i), v)
                    v.CausesValidation = True
                Next
            Else
                ' With different counts, dest receives clones. Handlers move from the old points
                ' to the clones before the list is replaced, and the grips are rebuilt.
                coll1 = New List(Of Vector2d)({})
                For i = 0 To ps.Count - 1
                    v = ps(i).Clone
                    coll1.Add(v, False)
                Next
                pl.EntityClass.RemoveValidationHandlers(pl, pl.lPoints)
                pl.EntityClass.AddValidationHandlers(pl, coll1)
                pl.lPoints.Clear()
                pl.lPoints.AddRange(coll1)
                pl.OnPointListChanged()
            End If
            ' Old arcs are dropped in both branches, since their keys may be dest points whose
            ' grip role no longer matches the source.
            pl.arcDataDict.Clear()

            ' create a new arc data instance
            For Each ad2 As ArcData In pl2.arcDataDict.Values
                ' ArcData.Grip (v) is in source point list.
                ' use respective point v in dest point list to create new arcdata instance. 
                j = ps.IndexOf(ad2.Grip)
                ' j is the grip's index in source. Dest now has the same count, so the dest point
                ' at j becomes the key and its neighbours define the arc.
                ad = New ArcData
                v = pl.lPoints(j)
                ad.SetPoints(pl.lPoints(j - 1), v, pl.lPoints(j + 1))
                pl.arcDataDict.Add(v, ad)
            Next
        End Sub
        ''' <summary>
        ''' Splits a polyline entity into two halves.
        ''' </summary>
        ''' <param name="point">Point used to determine where to break the polyline.</param>
        ''' <param name="pickRadius">Distance from the curve that effectively includes the point for the purpose of this method.</param>
        ''' <param name="retEntities">List of entity instances to which the new polylines are added.</param>
        ''' <returns>True iff break success.</returns>
        Public Function Break(ByVal e As eEntity, ByVal point As Vector2d, ByVal pickRadius As Double, _
        ByRef retEntities As List(Of eEntity)) As Boolean Implements IcBreak.Break

            Dim ad As ArcData = Nothing
            Dim segIndex As Integer
            Dim tangent As Vector2d = Nothing
            ' Finds the nearest point on the polyline. segIndex is the index of the first point of
            ' the segment holding it, and ad is Nothing when that segment is straight.
            Dim p As Vector2d = GetClosestPointOnCurve(CType(e, ePolyline), point, segIndex, ad, tangent)
            ' A pick farther than pickRadius from the curve breaks nothing. Cut and Trim pass
            ' 0.000001, so for them only points on the curve qualify.
            If Vector2d.Distance(point, p) > pickRadius Then Return False

            Dim pl As ePolyline = CType(e, ePolyline)
            ' A break at the first point, or at the last point read through the True form of the
            ' indexer, would leave an empty piece, so it returns False.
            If pl.Points(0) = p OrElse pl.Points(0, True) = p Then Return False
            Dim pts As ReadOnlyList(Of Vector2d) = pl.Points
            Dim ptsels As New List(Of Vector2d)({})
            Dim newp As Vector2d
            ' Each piece starts as a clone so that non-geometric settings carry over; its points
            ' are then cleared and refilled.
            Dim nuarc As ArcData, eAd As ePolyline = CType(pl.Clone, ePolyline)

            ' for the first new entity...
            eAd.Open()
            AssignPartial(e, eAd)
            ' ClearPoints also empties the clone's arc dictionary, so arcs must be added to eAd
            ' after this call.
            eAd.ClearPoints()

            Dim i As Integer
            ' Copies pts(0) through pts(segIndex). The last of these is the start of the segment
            ' that holds p.
            For i = 0 To segIndex
                newp = pts(i).Clone()
                ptsels.Add(newp, False)
                ' A grip within the kept part brings its end point along too, and a new ArcData is
                ' made through the cloned points. i += 1 then skips that end point in the loop.
                If pl.arcDataDict.ContainsKey(pts(i)) Then
                    ' Need next point p1 to create a new arc with p0, newp and p1
                    Dim p0 As Vector2d = ptsels(1, True)
                    ' p0, read with the True form of the indexer, is the point before newp and so
                    ' the arc's start. p1 is a fresh clone of the arc's end.
                    Dim p1 As Vector2d = pts(i + 1).Clone
                    ptsels.Add(p1, False)
                    nuarc = New ArcData
                    nuarc.SetPoints(p0, newp, p1)
                    eAd.arcDataDict.Add(newp, nuarc)
                    i += 1
                End If
            Next
            ' newp is a fresh copy of p for the first piece; the second piece gets its own copy.
            newp = p.Clone
            If ad Is Nothing Then
                ' Point is on a line segment.
                If ptsels.Last <> p Then
                    ' On a straight segment, p is appended unless it equals the last copied point,
                    ' so no zero-length segment is made.
                    ptsels.Add(newp, False)
                End If
            Else
                ' Point is on an arc.  p0 to p1 is the line segment between pts(i-1) and pts(i+1).
                ' newp is p projected onto the arc.
                nuarc = New ArcData
                ' The partial arc runs from the original arc's start p0 to newp.
                Dim p0 As Vector2d = ptsels.Last
                ' sa is the angle from p0 to newp about the centre, measured in the arc's own
                ' sweep direction.
                Dim sa As Double = Vector2d.Angle(p0 - ad.Center, newp - ad.Center, ad.SweepAngle > 0)
                ' The new grip is p0 turned by half that angle about the centre, which is the
                ' midpoint of the partial arc. Example: centre (0,0), p0 = (1,0) and sa = 90
                ' degrees toward (0,1) give midarcp = (0.7071, 0.7071).
                Dim midarcp As Vector2d = Vector2d.GetRotated(p0, ad.Center, sa / 2)
                nuarc.SetPoints(p0, midarcp, newp)
                ' Keyed by midarcp, the same instance that goes into ptsels, so the key is in the
                ' point list once AddPointRange runs.
                eAd.arcDataDict.Add(midarcp, nuarc)
                ptsels.Add(midarcp, False)
                ptsels.Add(newp, False)
            End If

            eAd.AddPointRange(ptsels)
            eAd.Close()
            ' The first piece is added to retEntities whatever Close returns.
            retEntities.Add(eAd, False)

            ' for the second new entity...
            eAd = CType(pl.Clone, ePolyline)
            eAd.Open()
            AssignPartial(e, eAd)
            eAd.ClearPoints()
            ptsels.Clear()
            newp = p.Clone
            ' l starts at the end point of the segment that holds p.
            Dim l As Integer = segIndex + 1
            If ad Is Nothing Then
                ' A pick on an interior vertex makes pts(l) equal p, so p is not added twice.
                If pts(l) <> p Then
                    ptsels.Add(newp, False)
                End If
            Else
                ptsels.Add(newp, False)
                ' l moves to the old grip, which is dropped, and then below to the arc's end point
                ' p1.
                l += 1
                Dim p1 As Vector2d = pts(l).Clone
                ' Need next point p1 to create a new arc with p0, newp and p1
                nuarc = New ArcData
                ' Same half-angle construction as for the first piece, now running from newp to
                ' the arc's end.
                Dim sa As Double = Vector2d.Angle(newp - ad.Center, p1 - ad.Center, ad.SweepAngle > 0)
                Dim midarcp As Vector2d = Vector2d.GetRotated(newp, ad.Center, sa / 2)
                nuarc.SetPoints(newp, midarcp, p1)
                eAd.arcDataDict.Add(midarcp, nuarc)
                ptsels.Add(midarcp, False)
                ptsels.Add(p1, False)
                ' l now points past the arc's end, which is already in ptsels.
                l += 1
            End If

            ' Copies the rest of the polyline, rebuilding any further arcs as the first loop does.
            For i = l To pts.Count - 1
                newp = pts(i).Clone
                ptsels.Add(newp, False)
                If pl.arcDataDict.ContainsKey(pts(i)) Then
                    ' Need next point p1 to create a new arc with p0, newp and p1
                    Dim p0 As Vector2d = ptsels(1, True)
                    Dim p1 As Vector2d = pts(i + 1).Clone
                    ptsels.Add(p1, False)
                    nuarc = New ArcData
                    nuarc.SetPoints(p0, newp, p1)
                    eAd.arcDataDict.Add(newp, nuarc)
                    i += 1
                End If
            Next

            eAd.AddPointRange(ptsels)
            ' The second piece is kept only if it closes; the method still returns True.
            If eAd.Close() Then retEntities.Add(eAd, False)

            Return True

        End Function
        ''' <summary>
        ''' Bounds from the points alone miss an arc's bulge, so each arc adds its quadrant points
        ''' for its sweep plus its two ends. Example: an arc from (1,0) through (0.7071,0.7071) to
        ''' (-1,0) reaches y = 1 at (0,1), above every listed point.
        ''' </summary>
        Protected Friend Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)
            Dim pl As ePolyline = CType(e, ePolyline)
            Dim pts As New List(Of Vector2d)({})
            For Each ar As ArcData In pl.arcDataDict.Values
                pts.AddRange(Vector2d.GetQuadrants(ar.Center, ar.Radius, ar.StartAngle, ar.SweepAngle))
                pts.Add(ar.Point0, False)
                pts.Add(ar.Point1, False)
            Next
            BoundingBox.CalculateExtents(pl.BoundingBox, pl.Points, pts)
        End Sub
        ''' <summary>
        ''' Remove colinear, duplicate-point or below fuzz-length points from polyline.
        ''' </summary>
        ''' <param name="entToClean"></param>
        ''' <param name="fuzz">Minimum length of an acceptable segment.</param>
        ''' <returns>True iff colinear, duplicate-point or below fuzz-length points were removed from polyline.</returns>
        Public Function CleanShape(ByVal entToClean As eEntity, ByVal fuzz As Double) As Boolean Implements IcCleanShape.CleanShape

            Dim ps As ePolyline = CType(entToClean, ePolyline)
            Dim ptList As List(Of Vector2d) = Nothing
            ' A two-point polyline is already minimal and is left alone.
            If ps.lPoints.Count = 2 Then Return False
            ' Vector2d.CleanShape fills ptList with the points it finds removable. The polyline is
            ' changed only if it reports any.
            If Vector2d.CleanShape(ps.lPoints, ptList, fuzz) Then

                ' Refuses when removal would leave fewer than two points. Example: 5 points with 4
                ' removable gives 4 > 3, so nothing is removed.
                If ptList.Count > ps.lPoints.Count - 2 Then Return False
                Dim wasOpen As Boolean = ps.IsOpen
                ' RemovePoint throws on a closed entity, so the entity is opened here and closed
                ' again afterwards, which rebuilds the fence points.
                If Not wasOpen Then ps.Open()
                For Each p As Vector2d In ptList
                    ' RemovePoint also refits or drops arcs next to each removed point.
                    ps.RemovePoint(p)
                    ' Stops once two points remain, even if ptList has more entries.
                    If ps.lPoints.Count = 2 Then Exit For
                Next
                If Not wasOpen Then ps.Close()
                Return True
            End If
            Return False

        End Function
        ''' <summary>
        ''' Creates a closed shape with the points and arc segments of the polyline.
        ''' </summary>
        Public Overloads Function CloseShape( _
        ByVal e As eEntity, _
        ByRef retShape As IeShape, _
        ByRef errorMsg As String) As Boolean _
        Implements IcCloseShape.CloseShape
            Dim i As Integer
            Dim iLast As Integer
            Dim pl As ePolyline = CType(e, ePolyline)

            ' Create a shape with all the points.
            Dim shx = New eShape(CType(CadPanel.CurrentEntityList, EntityList))
            shx.Open()
            eEntity.AssignPartial(e, shx)

            Dim ptsNew As New List(Of Vector2d)({})
            Dim arcPts As New List(Of Vector2d)({})
            Dim ptClone As Vector2d
            Dim p As Vector2d
            Dim pts As ReadOnlyList(Of Vector2d) = pl.Points

            ' A polyline whose first and last points are equal already meets itself, so the
            ' duplicate last point is left out. Example: 5 points with pts(0) = pts(4) copy
            ' indices 0 to 3.
            If pts(0) = pts.Last Then
                iLast = pts.Count - 2
            Else
                iLast = pts.Count - 1
            End If
            For i = 0 To iLast
                ' All points in polyline will be points in new shape.
                p = pts(i)
                ' Clones keep the shape independent of the polyline's point objects.
                ptClone = p.Clone()

                ptsNew.Add(ptClone, False)
                ' If p is an arc vertex, then ptClone is an arc segment.
                If pl.IsArcVertex(p) Then
                    ' arcPts holds the clones that stand for grips, so arcs can be set on the
                    ' shape's own points.
                    arcPts.Add(ptClone, False)
                End If
            Next

            ' Add points to shape and create arc segments.
            shx.AddPointRange(ptsNew)
            ' Arcs are set only after all points are in the shape, one per grip clone.
            For Each p In arcPts
                shx.EntityClass.SetArcSegment(shx, p)
            Next
            Dim msg As String = ""
            ' A failed close returns False with the shape's message appended to errorMsg. retShape
            ' is then left as it was.
            If shx.Close(msg) Then
                retShape = shx
                Return True
            Else
                errorMsg = "Could not close polyline: " & msg
                Return False
            End If

        End Function
        ''' <summary>
        ''' Splits the polyline at the intersections with the boundaries and returns the pieces in
        ''' retEntities. Returns False, leaving retEntities unchanged, when nothing intersects.
        ''' </summary>
        Public Function Cut(ByVal e As eEntity, ByVal boundaries As List(Of BoundarySegment), _
        ByRef retEntities As List(Of eEntity)) As Boolean _
        Implements IcCut.Cut

            Dim pl As ePolyline = CType(e, ePolyline)
            Dim pl1 As ePolyline
            Dim pts As ReadOnlyList(Of Vector2d) = pl.Points
            Dim p2 As Vector2d = Nothing
            Dim ips As Vector2d() = Nothing
            Dim i As Integer

            ' Make a list of all possible cut points...
            ' then make a polyline entity for each piece of the original

            Dim cps As New List(Of Vector2d)({})
            ' coll2 gathers one segment's intersections and is sorted before being appended, so
            ' cps runs along the polyline from its start.
            Dim coll2 As New List(Of Vector2d)({})
            Dim apc As New Vector2d.ArcPositionComparer
            Dim lc As New Vector2d.LinearComparer

            ' Get intersections with boundaries and polyline
            For i = 0 To pts.Count - 2
                ' An arc segment is intersected as a single arc, and i += 1 below skips its grip.
                If pl.arcDataDict.ContainsKey(pts(i + 1)) Then
                    Dim ad As ArcData = pl.arcDataDict(pts(i + 1))
                    Dim b As BoundarySegment
                    For Each b In boundaries
                        Select Case b.SegmentType
                            Case BoundarySegment.TypeEnum.Arc
                                If Vector2d.Intersection(ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, _
                                    OnSegmentOptionEnum.IncludingEnds, b.Point0, b.Radius, b.StartAngle, b.SweepAngle, _
                                    OnSegmentOptionEnum.IncludingEnds, ips, 0.000001, 0.000001) = IntersectionResult.Point Then
                                    coll2.AddRange(ips)
                                End If
                            Case BoundarySegment.TypeEnum.Circle
                                If Vector2d.Intersection(b.Point0, b.Radius, ad.Center, ad.Radius, _
                                    ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds, ips, _
                                    0.000001, 0.000001) = IntersectionResult.Point Then
                                    coll2.AddRange(ips)
                                End If
                            Case BoundarySegment.TypeEnum.Line
                                If Vector2d.Intersection(b.Point0, b.Point1, OnSegmentOptionEnum.IncludingEnds, _
                                    ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, _
                                    OnSegmentOptionEnum.IncludingEnds, ips, 0.000001, 0.000001) = IntersectionResult.Point Then

                                    coll2.AddRange(ips)
                                End If
                        End Select
                    Next
                    If coll2.Count > 0 Then
                        ' Orders the points by position along the arc's sweep from its start
                        ' angle.
                        apc.SetProperties(ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle)
                        coll2.SortStacked(apc)
                    End If
                    i += 1
                Else
                    Dim b As BoundarySegment
                    For Each b In boundaries
                        Select Case b.SegmentType
                            Case BoundarySegment.TypeEnum.Arc
                                If Vector2d.Intersection(pts(i), pts(i + 1), OnSegmentOptionEnum.IncludingEnds, _
                                    b.Point0, b.Radius, b.StartAngle, b.SweepAngle, _
                                    OnSegmentOptionEnum.IncludingEnds, ips, 0.000001, 0.000001) = IntersectionResult.Point Then

                                    coll2.AddRange(ips)
                                End If
                            Case BoundarySegment.TypeEnum.Circle
                                If Vector2d.Intersection(pts(i), pts(i + 1), b.Point0, b.Radius, _
                                    OnSegmentOptionEnum.IncludingEnds, ips, 0.000001) = IntersectionResult.Point Then
                                    coll2.AddRange(ips)
                                End If
                            Case BoundarySegment.TypeEnum.Line
                                If Vector2d.Intersection(pts(i), pts(i + 1), _
                                    OnSegmentOptionEnum.IncludingEnds, _
                                    b.Point0, b.Point1, _
                                    OnSegmentOptionEnum.IncludingEnds, p2, 0.000001) = IntersectionResult.Point Then

                                    coll2.Add(p2, False)
                                End If
                        End Select
                    Next
                    If coll2.Count > 0 Then
                        ' Orders the points along the line starting from pts(i).
                        lc.Reset(pts(i), pts(i + 1))
                        coll2.SortStacked(lc)
                    End If
                End If
                cps.AddRange(coll2)
                coll2.Clear()
            Next

            ' No intersections: the polyline is not cut and retEntities is untouched.
            If cps.Count = 0 Then Return False
            ' The original goes in first. Each successful Break appends its pieces to the end of
            ' retEntities, and the broken entity is then removed.
            retEntities.Add(pl, False)

            Dim cp As Vector2d
            Dim j As Integer = 0
            Do While j < cps.Count
                cp = cps(j)
                i = 0
                Do While i < retEntities.Count
                    pl1 = CType(retEntities(i), ePolyline)
                    ' With a pick radius of 0.000001, only an entity passing through cp breaks.
                    ' After a success, the next cut point is tried on the entities that follow.
                    If Break(pl1, cp, 0.000001, retEntities) Then
                        retEntities.RemoveAt(i)
                        j += 1
                        If j >= cps.Count Then Exit Do
                        cp = cps(j)
                    End If
                    i += 1
                Loop
                j += 1
            Loop
            Return True

        End Function
        Public Overrides Sub DrawClassSpecific(ByVal e As IeEntity, ByVal args As DrawArgs)

            Dim pl As ePolyline = CType(e, ePolyline)

            ' filter for abilty to draw in this context
            If (args.GraphicsContext And GraphicsContextEnum.Vector) <> 0 Then
                ' create new path
                Dim gp As New Drawing2D.GraphicsPath()

                ' add all the entities to the graphics path
                AddToPath(CType(e, eEntity), gp, args.TransformPCS)

                ' draw the path to image
                Dim tpen As Pen = CType(args.LinePen.Clone(), Pen)

                ' The pen is a clone, so widening it leaves args.LinePen untouched. Its width is
                ' at least the thickness converted to panel units.
                TormeVex.Layer.SetPenWidth(tpen, Math.Max(tpen.Width, args.TransformPCS.ToPCS((CType(e, ePolyline).Thickness))))
                args.Graphics.DrawPath(tpen, gp)
                tpen.Dispose()
                gp.Dispose()
                ' Labels are placed along the first fence segment, which needs two fence points;
                ' before the first close there are none.
                If pl.lFencePoints IsNot Nothing AndAlso pl.lFencePoints.Count > 1 Then
                    If e.DisplayHandle Then
                        TextStyle.DrawText(pl, "h" & pl.Handle.ToString(), _
                            Me.CadPanel.TextStyleDictionary.GeometricalProperties, _
                            pl.lFencePoints(0), pl.lFencePoints(1), args, TextRenderer.RenderModeEnum.IgnoreSpecialChars)
                    End If
                    If e.CustomTag <> "" Then
                        TextStyle.DrawText(e, e.CustomTag, _
                           Me.CadPanel.TextStyleDictionary.GeometricalProperties, _
                           pl.lFencePoints(0), pl.lFencePoints(1), args, TextRenderer.RenderModeEnum.Default)
                    End If
                End If
                eLinearEntity.DrawDisplayedItems(CType(e, IeLinear), args)
            End If

        End Sub
        ''' <summary>
        ''' Explodes an eEntity into its component eEntity's.
        ''' </summary>
        ''' <param name="entity">The polyline entity to be exploded.</param>
        ''' <param name="retEntities">List to contain the exploded eEntity objects.</param>
        ''' <remarks>
        ''' New eLine and eArc entities are created for the segments.
        ''' Result objects are added to retEntities.
        ''' </remarks>
        Public Overridable Function Explode(ByVal entity As eEntity, ByRef retEntities As List(Of eEntity)) As Boolean _
        Implements IcExplode.Explode

            Dim pl As ePolyline = CType(entity, ePolyline)
            Dim pts As ReadOnlyList(Of Vector2d) = pl.Points
            Dim gp As New Drawing2D.GraphicsPath
            Dim i As Integer
            ' Each arc becomes one eArc built from its start, grip and end, and each plain segment
            ' becomes one eLine. Pieces are created in the current entity list and receive the
            ' polyline's settings through AssignPartial.
            For i = 0 To pts.Count - 2
                If pl.arcDataDict.ContainsKey(pts(i + 1)) Then
                    Dim ad As ArcData = pl.arcDataDict(pts(i + 1))
                    Dim ea As New eArc(CType(CadPanel.CurrentEntityList, EntityList))
                    ea.Open()
                    AssignPartial(entity, ea)
                    Vector2d.Assign(ad.Point0, ea.Point0)
                    Vector2d.Assign(ad.Grip, ea.Grip)
                    Vector2d.Assign(ad.Point1, ea.Point1)
                    ea.Close()
                    retEntities.Add(ea, False)
                    i += 1
                Else
                    Dim ed As eLine
                    ed = New eLine(CType(CadPanel.CurrentEntityList, EntityList))
                    ed.Open()
                    AssignPartial(entity, ed)
                    Vector2d.Assign(pts(i), ed.Point0)
                    Vector2d.Assign(pts(i + 1), ed.Point1)
                    ed.Close()
                    retEntities.Add(ed, False)
                End If
            Next
            ' Returns True even for fewer than two points, when nothing is added.
            Return True
        End Function
        ''' <summary>
        ''' Returns the nearest point on any segment, together with that segment's first-point
        ''' index, its ArcData (or Nothing) and the unit tangent there. With fewer than two points
        ''' it returns Nothing and leaves the ByRef values as they were.
        ''' </summary>
        Public Function GetClosestPointOnCurve(ByVal pl As ePolyline, ByVal point As Vector2d, _
        ByRef returnSegmentIndex As Integer, ByRef returnSegmentArcData As ArcData, ByRef returnTangent As Vector2d) As Vector2d

            Dim p As Vector2d
            Dim t1 As Double
            Dim ad As ArcData = Nothing
            Dim rad As Double
            Dim pts As ReadOnlyList(Of Vector2d) = pl.Points
            Dim rp As Vector2d = Nothing
            Dim i As Integer
            Dim t As Vector2d
            Dim first As Boolean = True

            For i = 0 To pts.Count - 2
                If pl.arcDataDict.ContainsKey(pts(i + 1)) Then
                    ad = pl.arcDataDict(pts(i + 1))
                    p = Vector2d.Nearest(point, ad.Center, ad.Radius, ad.StartAngle, _
                        ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds)
                    If ad.IsLine Then
                        t = Vector2d.UnitVector(ad.Point1 - ad.Point0)
                    Else
                        ' Arc tangent: the unit radius toward p turned a quarter turn, with the
                        ' direction chosen by the sign of the sweep.
                        t = Vector2d.UnitVector(p - ad.Center)
                        Vector2d.Rotate90(t, ad.SweepAngle < 0)
                    End If
                    ' i now indexes the grip. The recorded index is stepped back by one below, so
                    ' callers get the arc's start index.
                    i += 1
                Else
                    ad = Nothing
                    p = Vector2d.Nearest(point, pts(i), pts(i + 1), OnSegmentOptionEnum.IncludingEnds)
                    t = Vector2d.UnitVector(pts(i + 1) - pts(i))
                End If
                rad = Vector2d.Distance(p, point)
                ' first seeds the minimum. The strict < keeps the earlier segment on ties, so a
                ' pick on a shared vertex reports the segment that ends there.
                If first OrElse rad < t1 Then
                    t1 = rad
                    returnSegmentIndex = i
                    returnSegmentArcData = ad
                    returnTangent = t
                    If ad IsNot Nothing Then returnSegmentIndex -= 1
                    rp = p
                    first = False
                End If
            Next
            Return rp
        End Function
        ''' <summary>
        ''' Turns each segment into one boundary segment including its ends: one arc segment per arc
        ''' and one line segment per plain pair of points.
        ''' </summary>
        Public Overridable Function GetAllBoundaries(ByVal e As eEntity, _
        ByVal sc As SelectionContext) As List(Of BoundarySegment) _
        Implements IcBoundary.GetAllBoundaries

            Dim p0 As ePolyline = CType(e, ePolyline)
            Dim retval As New List(Of BoundarySegment)({})
            ' add segments to plath path
            Dim i As Integer
            Dim ad As ArcData = Nothing
            Dim pts As ReadOnlyList(Of Vector2d) = p0.Points

            For i = 0 To pts.Count - 2
                If p0.arcDataDict.ContainsKey(pts(i + 1)) Then
                    ' add the arc
                    ad = p0.arcDataDict(pts(i + 1))
                    retval.Add(BoundarySegment.NewArcSegment(e, ad.Center, ad.Radius, _
                        ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds), False)
                    i += 1
                Else
                    ' add the line segment 
                    retval.Add(BoundarySegment.NewLineSegment(e, pts(i), _
                        pts(i + 1), OnSegmentOptionEnum.IncludingEnds), False)
                End If
            Next
            Return retval
        End Function
        ''' <summary>
        ''' Offers only the first and last segments for extension; interior segments are never
        ''' offered. At least two points are needed, since pts(1) is read.
        ''' </summary>
        Public Sub GetExtendableSegments(ByVal e As eEntity, _
        ByVal segments As List(Of ExtentableSegment)) _
        Implements IcExtend.GetExtendableSegments

            Dim ad As ArcData = Nothing
            Dim segtyp As ExtentableSegment.ExtendAllowedEnum
            Dim j, k As Integer
            Dim eAd As ePolyline = CType(e, ePolyline)
            Dim pts As ReadOnlyList(Of Vector2d) = eAd.Points

            ' first (0) point 
            j = 1
            k = 0
            ' The first segment is an arc when pts(1) is a grip. With exactly three points that
            ' arc is the whole polyline and is offered BothWays; otherwise it is offered OneWay.
            If eAd.arcDataDict.ContainsKey(pts(j)) Then

                ad = eAd.arcDataDict(pts(j))
                If pts.Count = 3 Then
                    segtyp = ExtentableSegment.ExtendAllowedEnum.BothWays
                Else
                    segtyp = ExtentableSegment.ExtendAllowedEnum.OneWay
                End If
                segments.Add(ExtentableSegment.NewArcSegment(eAd, ad.Point0, ad.Grip, ad.Point1, segtyp), False)

            Else
                ' Segment is not an arc one.
                If pts.Count = 2 Then
                    ' A two-point polyline is one line, offered BothWays.
                    segtyp = ExtentableSegment.ExtendAllowedEnum.BothWays
                Else
                    segtyp = ExtentableSegment.ExtendAllowedEnum.OneWay
                End If
                ' The points go in as pts(1), pts(0), the reverse of polyline order.
                segments.Add(ExtentableSegment.NewLineSegment(eAd, pts(j), pts(k), segtyp), False)
            End If

            ' last (Count-1) point
            j = pts.Count - 2
            k = pts.Count - 1
            ' The last segment is an arc when the point before the end is a grip.
            If eAd.arcDataDict.ContainsKey(pts(j)) Then

                ad = eAd.arcDataDict(pts(j))
                ' Skipped at three points, where the first block already added this arc as the
                ' whole polyline.
                If pts.Count > 3 Then
                    segments.Add(ExtentableSegment.NewArcSegment(eAd, ad.Point1, ad.Grip, ad.Point0, _
                        ExtentableSegment.ExtendAllowedEnum.OneWay), False)
                End If

            Else
                ' Segment is not an arc one.
                If pts.Count > 2 Then
                    ' Only reached for more than two points. At two points the whole line was
                    ' offered above, so a single segment is not offered twice.
                    segments.Add(ExtentableSegment.NewLineSegment(eAd, pts(j), pts(k), _
                        ExtentableSegment.ExtendAllowedEnum.OneWay), False)
                End If
            End If

        End Sub
        Public Function GetFilletSegment(ByVal e As eEntity, ByVal atPoint As Vector2d, ByVal fuzz As Double, _
        ByRef segment As eEntity.CornerJoinerClass.Segment) As Boolean Implements IcFillet.GetFilletSegment

            Dim ad As ArcData = Nothing
            Dim pl As ePolyline = CType(e, ePolyline)
            Dim pts As ReadOnlyList(Of Vector2d) = pl.Points
            Dim onCrv As Vector2d = Nothing
            Dim i As Integer

            ' need a line/arc or arc/arc pair of segments containing p
            For i = 0 To pts.Count - 2
                ' Returns the first segment, in polyline order, that passes within fuzz of
                ' atPoint, with its first-point index i and the point found on it.
                If pl.arcDataDict.ContainsKey(pts(i + 1)) Then
                    ad = pl.arcDataDict(pts(i + 1))
                    ' Collinear arc data is tested as a straight run from Point0 to Point1.
                    If ad.IsLine AndAlso Vector2d.OnSegment(atPoint, ad.Point0, ad.Point1, onCrv, fuzz) Then
                        segment = eEntity.CornerJoinerClass.Segment.NewLineSegment(e, pts(i), pts(i + 1), i, onCrv)
                        Return True
                    ElseIf Vector2d.OnArc(atPoint, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, _
                        False, onCrv, fuzz, 0.000001) Then
                        ' An arc segment passes its start, grip and end points.
                        segment = eEntity.CornerJoinerClass.Segment.NewArcSegment( _
                            e, pts(i), pts(i + 1), pts(i + 2), i, onCrv)
                        Return True
                    End If
                    i += 1
                ElseIf Vector2d.OnSegment(atPoint, pts(i), pts(i + 1), onCrv, fuzz) Then
                    segment = eEntity.CornerJoinerClass.Segment.NewLineSegment(e, pts(i), pts(i + 1), i, onCrv)
                    Return True
                End If
            Next
            Return False

        End Function
        ''' <summary>
        ''' Collects cloned points from the polyline end up to the filleted segment, in read order,
        ''' and reports which clones are arc grips. An indexLimit of -1 means reading starts at the
        ''' polyline end.
        ''' </summary>
        Public Sub GetFilletStub( _
        ByVal segment As eEntity.CornerJoinerClass.Segment, _
        ByVal indexLimit As Integer, _
        ByRef points As List(Of Vector2d), _
        ByRef arcGrips As List(Of Vector2d)) _
        Implements IcFillet.GetFilletStub

            Dim stp1, stp2 As Integer
            Dim p, newp As Vector2d
            Dim step2 As Integer
            Dim pl As ePolyline = CType(segment.Entity, ePolyline)

            If segment.ReadInReverse Then

                If indexLimit = -1 Then
                    stp1 = pl.Points.Count - 1
                Else
                    stp1 = indexLimit
                End If
                ' Backward reading stops at the segment's far end: SegmentIndex + 1, or + 2 for an
                ' arc so that its grip is left out. Example: 6 points, line segment 2 and
                ' indexLimit -1 give 5, 4, 3.
                stp2 = segment.SegmentIndex + 1
                If segment.SegmentType = eEntity.CornerJoinerClass.Segment.TypeEnum.Arc Then stp2 += 1
                step2 = -1

            Else

                If indexLimit = -1 Then
                    stp1 = 0
                Else
                    ' Forward reading that starts after indexLimit skips one more point when the
                    ' segment is an arc.
                    stp1 = indexLimit + 1
                    If segment.SegmentType = eEntity.CornerJoinerClass.Segment.TypeEnum.Arc Then stp1 += 1
                End If
                ' Forward reading ends at the segment's first point. Example: 6 points, segment 2
                ' and indexLimit -1 give 0, 1, 2.
                stp2 = segment.SegmentIndex
                step2 = 1

            End If

            For stp As Integer = stp1 To stp2 Step step2
                p = pl.Point(stp)
                newp = p.Clone
                points.Add(newp, False)
                ' Grip membership is tested on the original point but the clone is recorded, so
                ' callers can rebuild arcs on the new points.
                If pl.arcDataDict.ContainsKey(p) Then arcGrips.Add(newp, False)
            Next

        End Sub
        Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity
            Return New ePolyline(eLst)
        End Function
        ''' <summary>
        ''' Builds a parallel polyline at the given distance on the side of point. Each segment is
        ''' offset, neighbours are trimmed or extended to meet, small loops between non-neighbours
        ''' are cut out, and points and arcs are rebuilt from the segment ends and arc midpoints.
        ''' Returns Nothing when an offset or a neighbour intersection fails, or when the result
        ''' does not close.
        ''' </summary>
        Public Function GetOffsetClone(ByVal e As eEntity, ByVal point As Vector2d, ByVal distance As Double) As eEntity _
        Implements IcOffset.GetOffsetClone

            If distance <= 0 Then Throw New Exception("distance must be > 0")

            Dim angleToIntSeg1, angleToIntSeg2 As Double
            Dim fracSweep1, fracSweep2 As Double
            Dim seg As BoundarySegment
            Dim priorSeg As BoundarySegment
            Dim i, j As Integer
            Dim found As Boolean
            Dim ad As ArcData
            Dim pl As ePolyline = CType(e, ePolyline)
            Dim pts As ReadOnlyList(Of Vector2d) = pl.Points
            Dim retpl As ePolyline
            Dim newpts As List(Of Vector2d)
            Dim intpts() As Vector2d = Nothing
            Dim intp As Vector2d = Nothing

            priorSeg = Nothing

            ' The array of offset segments.
            Dim offs As New List(Of BoundarySegment)({})
            ' Get the offset side and segments
            Dim pt As Vector2d
            ad = Nothing
            Dim tv As Vector2d = Nothing
            ' The nearest point and tangent decide the side; i is overwritten by the loop below.
            Dim pt0 As Vector2d = GetClosestPointOnCurve(pl, point, i, ad, tv)
            Dim pv As Vector2d
            Dim pickToCurveVec As Vector2d = point - pt0
            ' The sign of the cross product of the pick-to-curve vector and the tangent picks the
            ' side, so picks on opposite sides of the curve give opposite offsets.
            Dim offsetLeft As Boolean = Vector2d.GetCross(pickToCurveVec, tv) > 0

            ' First set of offset segments and vectors
            For i = 0 To pts.Count - 2
                ' Each arc becomes one boundary segment and its grip is skipped, so offs holds one
                ' entry per polyline segment.
                If pl.arcDataDict.ContainsKey(pts(i + 1)) Then
                    seg = BoundarySegment.NewArcSegment( _
                        e, pl.arcDataDict(pts(i + 1)), OnSegmentOptionEnum.Extend)
                    i += 1
                Else
                    ' Segments use OnSegmentOptionEnum.Extend, so intersections may lie on their
                    ' extensions. This lets neighbouring offset segments that no longer touch
                    ' still be joined.
                    seg = BoundarySegment.NewLineSegment( _
                        e, pts(i), pts(i + 1), OnSegmentOptionEnum.Extend)
                End If
                ' A single segment that cannot be offset aborts the whole offset.
                If Not BoundarySegment.OffsetSegment(seg, offsetLeft, distance) Then Return Nothing
                offs.Add(seg, False)
            Next
            ' Find the intersections of adjacent offset segments.
            For i = 0 To offs.Count - 2
                ' seg is offs(i) and priorSeg is the entry after it; despite its name, priorSeg is
                ' the later segment.
                seg = offs(i)
                priorSeg = offs(i + 1)
                ' Adjacent offsets that do not meet, even on their extensions, abort the offset.
                If Not BoundarySegment.Intersect(seg, priorSeg, intpts, 0.000001) Then Return Nothing
                ' With two candidate points, the one nearest seg's current end is used.
                If intpts.Length = 1 Then
                    intp = intpts(0)
                ElseIf seg.SegmentType = BoundarySegment.TypeEnum.Arc Then
                    intp = Vector2d.Closest(BoundarySegment.GetArcEndPoint(seg), intpts)
                Else
                    intp = Vector2d.Closest(seg.Point1, intpts)
                End If
                ' seg is cut or extended to intp: an arc by changing its sweep so that it ends
                ' there, a line by moving Point1. pickToCurveVec is reused here as the vector from
                ' the centre to the arc's start.
                If seg.SegmentType = BoundarySegment.TypeEnum.Arc Then
                    pickToCurveVec = BoundarySegment.GetArcStartPoint(seg) - seg.Point0
                    pv = intp - seg.Point0
                    seg.SweepAngle = Vector2d.Angle(pickToCurveVec, pv, seg.SweepAngle > 0)
                Else
                    Vector2d.Assign(intp, seg.Point1)
                End If
                ' priorSeg is made to start at intp: an arc gets a start angle pointing at intp
                ' and a sweep that reaches its old end, and a line moves Point0.
                If priorSeg.SegmentType = BoundarySegment.TypeEnum.Arc Then
                    pickToCurveVec = intp - priorSeg.Point0
                    pv = BoundarySegment.GetArcEndPoint(priorSeg) - priorSeg.Point0
                    priorSeg.StartAngle = Vector2d.Angle(pickToCurveVec)
                    priorSeg.SweepAngle = Vector2d.Angle(pickToCurveVec, pv, priorSeg.SweepAngle > 0)
                Else
                    Vector2d.Assign(intp, priorSeg.Point0)
                End If
                ' Once neighbours are trimmed to each other, their ends are excluded, so later
                ' intersection tests ignore the shared joints.
                seg.OnSegmentOption = OnSegmentOptionEnum.ExcludingEnds
            Next
            ' The last segment is never seg in that loop, so it is marked here.
            If priorSeg IsNot Nothing Then priorSeg.OnSegmentOption = OnSegmentOptionEnum.ExcludingEnds

            i = 0
            ' Second pass: for each seg, looks for a later non-neighbour (j at least i + 2) that
            ' crosses it, which marks a loop formed by the segments in between.
            Do While i < offs.Count - 2
                seg = offs(i)
                seg.OnSegmentOption = OnSegmentOptionEnum.ExcludingEnds
                j = i + 2
                found = False
                Do While j < offs.Count AndAlso Not found
                    priorSeg = offs(j)
                    priorSeg.OnSegmentOption = OnSegmentOptionEnum.ExcludingEnds
                    If BoundarySegment.Intersect(seg, priorSeg, intpts, 0.000001) Then
                        ' Found a pair of long offset segments with intersection.
                        ' If these pass the other tests, then delete the intervening offset segments.
                        If intpts.Length = 1 Then
                            intp = intpts(0)
                        ElseIf seg.SegmentType = BoundarySegment.TypeEnum.Arc Then
                            intp = Vector2d.Closest(BoundarySegment.GetArcEndPoint(seg), intpts)
                        Else
                            intp = Vector2d.Closest(seg.Point1, intpts)
                        End If
                        If seg.SegmentType = BoundarySegment.TypeEnum.Arc Then
                            pickToCurveVec = BoundarySegment.GetArcStartPoint(seg) - seg.Point0
                            pv = intp - seg.Point0
                            angleToIntSeg1 = Vector2d.Angle(pickToCurveVec, pv, seg.SweepAngle > 0)
                            ' how much of the sweep is in front of the intersection.
                            fracSweep1 = angleToIntSeg1 / seg.SweepAngle
                        Else
                            pickToCurveVec = intp - seg.Point0
                            pv = Vector2d.UnitVector(seg.Point1 - seg.Point0)
                            ' For a line, the fraction is the projection of intp onto the segment
                            ' divided by its length. Example: (0,0) to (10,0) with intp at (8,0)
                            ' gives 8 / 10 = 0.8.
                            fracSweep1 = VectorBase.Dot(pickToCurveVec, pv) / Vector2d.Distance(seg.Point1, seg.Point0)
                        End If
                        If priorSeg.SegmentType = BoundarySegment.TypeEnum.Arc Then
                            pickToCurveVec = intp - priorSeg.Point0
                            pv = BoundarySegment.GetArcEndPoint(priorSeg) - priorSeg.Point0
                            priorSeg.StartAngle = Vector2d.Angle(pickToCurveVec)
                            angleToIntSeg2 = Vector2d.Angle(pickToCurveVec, pv, priorSeg.SweepAngle > 0)
                            fracSweep2 = angleToIntSeg2 / priorSeg.SweepAngle
                        Else
                            pickToCurveVec = intp - priorSeg.Point0
                            pv = Vector2d.UnitVector(priorSeg.Point1 - priorSeg.Point0)
                            fracSweep2 = VectorBase.Dot(pickToCurveVec, pv) / Vector2d.Distance(priorSeg.Point1, priorSeg.Point0)
                        End If

                        ' A crossing is accepted only when it lies late on seg (past 70 percent)
                        ' and early on priorSeg (before 30 percent), the shape of a small loop
                        ' between them; other crossings are ignored.
                        If fracSweep1 > 0.7 AndAlso fracSweep2 < 0.3 Then
                            found = True
                            ' Removes the segments strictly between i and j. Example: i = 2 and j
                            ' = 5 remove entries 3 and 4.
                            offs.RemoveRange(i + 1, j - i - 1)
                            ' Both segments are then trimmed to intp as in the first pass, reusing
                            ' the angles computed above.
                            If seg.SegmentType = BoundarySegment.TypeEnum.Arc Then
                                pickToCurveVec = BoundarySegment.GetArcStartPoint(seg) - seg.Point0
                                pv = intp - seg.Point0
                                seg.SweepAngle = angleToIntSeg1
                            Else
                                Vector2d.Assign(intp, seg.Point1)
                            End If
                            If priorSeg.SegmentType = BoundarySegment.TypeEnum.Arc Then
                                pickToCurveVec = intp - priorSeg.Point0
                                pv = BoundarySegment.GetArcEndPoint(priorSeg) - priorSeg.Point0
                                priorSeg.StartAngle = Vector2d.Angle(pickToCurveVec)
                                priorSeg.SweepAngle = angleToIntSeg2
                            Else
                                Vector2d.Assign(intp, priorSeg.Point0)
                            End If
                        End If
                    End If
                    j += 1
                Loop
                i += 1
            Loop

            ' Start the new polyline.
            ' Compile the points for the parallel polyline entity
            newpts = New List(Of Vector2d)({}) ' the points at the end of the line
            Dim arcPts As New List(Of Vector2d)({}) ' the grip points for arc segments.

            ' Each segment contributes its start point. An arc also adds its midpoint, which is
            ' recorded in arcPts as a grip.
            For Each seg In offs
                If seg.SegmentType = BoundarySegment.TypeEnum.Arc Then
                    pt = BoundarySegment.GetArcStartPoint(seg)
                    newpts.Add(pt, False)
                    ' Turning the start point by half the sweep about the centre gives the arc's
                    ' midpoint.
                    pt = Vector2d.GetRotated(pt, seg.Point0, seg.SweepAngle / 2)
                    newpts.Add(pt, False)
                    arcPts.Add(pt, False)
                Else
                    newpts.Add(seg.Point0, False)
                End If
            Next
            ' Only the last segment's end is added, since every other end equals the next
            ' segment's start after trimming.
            seg = offs.Last
            If seg.SegmentType = BoundarySegment.TypeEnum.Arc Then
                newpts.Add(BoundarySegment.GetArcEndPoint(seg), False)
            Else
                newpts.Add(seg.Point1, False)
            End If

            ' Create and populate the parallel entity.
            retpl = CType(Me.GetNew(pl.EntityList), ePolyline)
            retpl.Open()
            AssignPartial(pl, retpl)
            ' Points must be in the new polyline before SetArcSegment, which finds each grip by
            ' IndexOf and reads its neighbours.
            retpl.AddPointRange(newpts)
            For Each pt In arcPts
                Me.SetArcSegment(retpl, pt)
            Next
            If retpl.Close Then Return retpl

            Return Nothing
        End Function
        ''' <summary>
        ''' Finds the first segment containing pointOnCurve within 0.000001 and returns its unit
        ''' tangent there. Returns False, with no tangent set, when no segment contains the point.
        ''' </summary>
        Public Function GetTangentAtPoint(ByVal pl As ePolyline, ByVal pointOnCurve As Vector2d, _
        ByRef returnTangent As Vector2d) As Boolean

            Dim ad As ArcData
            Dim pts As ReadOnlyList(Of Vector2d) = pl.Points
            Dim i As Integer
            For i = 0 To pts.Count - 2
                If pl.arcDataDict.ContainsKey(pts(i + 1)) Then
                    ad = pl.arcDataDict(pts(i + 1))
                    If Vector2d.OnArc(pointOnCurve, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, _
                        False, Nothing, 0.000001, 0.000001) Then
                        If ad.IsLine Then
                            returnTangent = Vector2d.UnitVector(ad.Point1 - ad.Point0)
                        Else
                            returnTangent = Vector2d.UnitVector(pointOnCurve - ad.Center)
                            Vector2d.Rotate90(returnTangent, ad.SweepAngle < 0)
                        End If
                        Return True
                    End If
                    i += 1
                Else
                    If Vector2d.OnSegment(pointOnCurve, pts(i), pts(i + 1), 0.000001) Then
                        returnTangent = Vector2d.UnitVector(pts(i + 1) - pts(i))
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Reverses the order of the points in the point list.
        ''' </summary>
        ''' <param name="e"></param>
        Public Sub ReversePoints(ByVal e As eEntity) Implements IcReversePoints.ReversePoints
            Dim wasOpen As Boolean
            Dim pl As ePolyline = CType(e, ePolyline)
            wasOpen = e.IsOpen
            ' Opening and closing around the change rebuilds the fence points when the entity was
            ' closed; an entity that was open stays open.
            If Not wasOpen Then e.Open()
            ' Arcs are keyed by point, so each arc stays on its grip, which still sits between the
            ' same two neighbours.
            pl.lPoints.Reverse()
            If Not wasOpen Then e.Close()
        End Sub
        ''' <summary>
        ''' If the LineString crosses the lines defined by p0 and p1, then the entity is in the selection window.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <param name="point0"></param>
        ''' <param name="point1"></param>
        Public Overloads Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
            Dim ad As ArcData = Nothing
            Dim pl As ePolyline = CType(e, ePolyline)
            Dim pts As ReadOnlyList(Of Vector2d) = pl.Points
            Dim i As Integer
            ' Returns True as soon as any segment touches the segment from point0 to point1. Arcs
            ' use ArcData.Selects, and lines use an intersection test that includes ends.
            For i = 0 To pts.Count - 2
                If pl.arcDataDict.ContainsKey(pts(i + 1)) Then
                    ad = pl.arcDataDict(pts(i + 1))
                    If ArcData.Selects(ad, point0, point1) Then Return True
                    i += 1
                    ' End if is arc segment
                Else
                    If Vector2d.Intersection(pts(i), pts(i + 1), _
                    OnSegmentOptionEnum.IncludingEnds, point0, point1, OnSegmentOptionEnum.IncludingEnds, _
                    Nothing, 0.000001) = IntersectionResult.Point Then Return True
                End If
            Next
            Return False
        End Function
        Public Overloads Overrides Function Selects(ByVal e As IeEntity, _
        ByVal point As Vector2d, ByVal radius As Double) As Boolean
            Dim ad As ArcData = Nothing
            Dim pl As ePolyline = CType(e, ePolyline)
            Dim pts As ReadOnlyList(Of Vector2d) = pl.Points
            Dim i As Integer

            For i = 0 To pts.Count - 2
                If pl.arcDataDict.ContainsKey(pts(i + 1)) Then
                    ad = pl.arcDataDict(pts(i + 1))
                    If ArcData.Selects(ad, point, radius) Then Return True
                    i += 1
                    ' End if is arc segment
                Else
                    ' Plain segments count as hit within radius, with the polyline thickness
                    ' passed to the test.
                    If Vector2d.OnSegment(point, pts(i), pts(i + 1), _
                    pl.lThickness, Nothing, Nothing, radius) Then Return True
                End If
            Next
            Return False
        End Function
        Public Overloads Overrides Function Selects(ByVal e As IeEntity, _
        ByVal b As IBox, ByVal crossing As Boolean) As Boolean
            ' If NOT crossing then Not OnBox of all DirectCast(e, eLineEnt).boxes
            Dim ad As ArcData = Nothing
            Dim i, j As Integer
            Dim pl As ePolyline = CType(e, ePolyline)
            Dim pts As ReadOnlyList(Of Vector2d) = pl.Points

            ' Crossing needs one segment meeting the box. A window needs every segment to pass, so
            ' the first failure returns False.
            If crossing Then
                ' If one of the box sides crosses a segment then true
                For i = 0 To pts.Count - 2
                    If pl.arcDataDict.ContainsKey(pts(i + 1)) Then
                        ad = pl.arcDataDict(pts(i + 1))
                        If ArcData.Selects(ad, b, crossing) Then Return True
                        i += 1
                    Else
                        If Box.Contains(b, True, pts(i), pts(i + 1)) Then Return True
                    End If
                Next
                Return False

            Else

                ' If all of the box sides do not cross or touch any segment then false
                For j = 0 To pts.Count - 2
                    If pl.arcDataDict.ContainsKey(pts(j + 1)) Then
                        ad = pl.arcDataDict(pts(j + 1))
                        If Not ArcData.Selects(ad, b, crossing) Then Return False
                        j += 1
                    Else
                        If Not Box.Contains(b, False, pts(j), pts(j + 1)) Then Return False
                    End If
                Next
                Return True
            End If
        End Function
        ''' <summary>
        ''' If point is on a side, create, return and make highlighted all potential snaps - grips, centroid and midpoint
        ''' </summary>
        ''' <param name="e"></param>
        ''' <param name="sc"></param>
        ''' <returns>True iff point is on any segment or arc.</returns>
        Public Overloads Overrides Function Snap( _
        ByVal e As IeEntity, _
        ByVal sc As SnapConstraint) As Boolean

            Dim pl As ePolyline = CType(e, ePolyline)
            Dim ps As ReadOnlyList(Of Vector2d)
            Dim ad As ArcData
            Dim p As Vector2d
            Dim pc As Vector2d
            Dim flag As Boolean
            Dim i As Integer
            Dim pinc As Vector2d = Nothing
            Dim x() As Vector2d = Nothing
            Dim ptCount As Integer

            ps = pl.Points
            ' While the entity is open, the last segment is left out of the search; otherwise all
            ' segments are searched.
            If pl.IsOpen Then
                ptCount = ps.Count - 3
            Else
                ptCount = ps.Count - 2
            End If
            ad = Nothing

            For i = 0 To ptCount
                ' Find the segment the point is on
                If pl.arcDataDict.ContainsKey(ps(i + 1)) Then

                    ad = pl.arcDataDict(ps(i + 1))
                    ' An arc handles its own snaps; with Insertion requested, the polyline
                    ' centroid is offered as well.
                    If ArcData.Snap(e, ad, sc) Then
                        If sc.FlagsList.Contains(SnapFlagsEnum.Insertion) Then
                            sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Insertion, pl.Centroid.Clone, pl))
                        End If
                        Return True

                    End If
                    i += 1
                ElseIf Vector2d.OnSegment(sc.PointToConstrain, ps(i), ps(i + 1), pinc, _
                sc.PickRadius + pl.lThickness / 2) Then
                    ' flag marks the line segment within the pick radius plus half the thickness.
                    ' i stays at that segment, and pinc holds the nearest point on it.
                    flag = True
                    Exit For
                End If
            Next
            ' Returns False when no line segment was hit and no arc snapped.
            If Not flag Then Return False


            ' Each requested flag adds its own snap set, all based on the found segment ps(i) to
            ' ps(i + 1).
            For Each iSnpTyp As SnapFlagsEnum In sc.FlagsList
                p = sc.PointToConstrain.Clone

                Select Case iSnpTyp

                    ' A straight segment has no centre, so nothing is added.
                    Case SnapFlagsEnum.Center
                        ' The center of circular arc.

                    Case SnapFlagsEnum.EndPoint
                        ' constrain to the nearest point in ps(i), ps(i + 1) to itself.
                        Vector2d.Assign(Vector2d.Closest(p, {ps(i), ps(i + 1)}), p)
                        ' p now holds whichever segment end is nearer the pointer.
                        sc.SnapSets.Add(New SnapSet(sc, iSnpTyp, p, pl))

                    Case SnapFlagsEnum.Insertion
                        ' Centroids are offered only when properties are computed. With both
                        ' centroids displayed the nearer one is used; otherwise the displayed one
                        ' is used, falling back to Centroid.
                        If pl.AutoCalcProperties Then
                            If pl.DisplayCentroidPlastic AndAlso pl.DisplayCentroid Then
                                pc = Vector2d.Closest(sc.PointToConstrain, {pl.Centroid, pl.CentroidPlastic})
                            ElseIf pl.DisplayCentroidPlastic Then
                                pc = pl.CentroidPlastic
                            Else
                                pc = pl.Centroid
                            End If
                            Vector2d.Assign(pc, p)
                            sc.SnapSets.Add(New SnapSet(sc, iSnpTyp, p, pl))
                        End If

                    Case SnapFlagsEnum.Midpoint
                        ' The midpoint of the line.
                        Vector2d.Assign(Vector2d.InterpolatedPoint(ps(i), ps(i + 1), 0.5), p)
                        sc.SnapSets.Add(New SnapSet(sc, iSnpTyp, p, pl))

                    Case SnapFlagsEnum.Nearest
                        ' Nearest point on surface to the icon center
                        Vector2d.Assign(pinc, p)
                        sc.SnapSets.Add(New SnapSet(sc, iSnpTyp, p, pl))

                    Case SnapFlagsEnum.Perpendicular
                        If sc.BasePoint IsNot Nothing Then
                            ' Foot of the perpendicular from the base point on the segment's
                            ' extended line. It is skipped when it coincides with the base point.
                            p = Vector2d.Nearest(sc.BasePoint, ps(i), ps(i + 1), OnSegmentOptionEnum.Extend)
                            If Not VectorBase.Eq(p, sc.BasePoint, 0) Then
                                sc.SnapSets.Add(New SnapSet(sc, iSnpTyp, p, pl))
                            End If
                        End If

                    Case SnapFlagsEnum.Intersection
                        ' The first segment picked for an intersection snap is stored. A later
                        ' pick intersects against it, using this segment extended.
                        If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
                            'IntersectionArgs is now set to this current line segment.
                            sc.IntersectionArgs.SetLineArgs(sc, pl, pinc, ps(i), ps(i + 1), OnSegmentOptionEnum.Extend)
                        Else

                            Select Case sc.IntersectionArgs.SegmentType

                                Case IntersectionArgs.SegmentTypeEnum.Arc
                                    ' Generates up to two intersections.
                                    If Vector2d.Intersection(ps(i), ps(i + 1), OnSegmentOptionEnum.Extend, _
                                    sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, _
                                    sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle, _
                                    sc.IntersectionArgs.OnSegmentOption, x, 0.000001, 0.000001) = IntersectionResult.Point Then
                                        ' Of up to two crossings, the one nearest the pointer is
                                        ' used.
                                        Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, x), p)
                                        sc.SnapSets.Add(New SnapSet(sc, iSnpTyp, p, pl))
                                    End If

                                Case IntersectionArgs.SegmentTypeEnum.Circle
                                    If Vector2d.Intersection(ps(i), ps(i + 1), sc.IntersectionArgs.Point0, _
                                    sc.IntersectionArgs.Radius, OnSegmentOptionEnum.Extend, x, 0.000001) = IntersectionResult.Point Then
                                        Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, x), p)
                                        sc.SnapSets.Add(New SnapSet(sc, iSnpTyp, p, pl))
                                    End If

                                Case IntersectionArgs.SegmentTypeEnum.Line
                                    If Vector2d.Intersection(sc.IntersectionArgs.Point0, _
                                    sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption, _
                                    ps(i), ps(i + 1), OnSegmentOptionEnum.Extend, p, 0.000001) = IntersectionResult.Point Then
                                        sc.SnapSets.Add(New SnapSet(sc, iSnpTyp, p, pl))
                                    End If
                            End Select
                        End If

                End Select
            Next
            Return True

        End Function
        ''' <summary>
        ''' Removes the parts of this Entity in S outside of the boundary defined by BoundarySegments
        ''' </summary>
        Public Function Trim( _
        ByVal e As eEntity, _
        ByVal boundaries As List(Of BoundarySegment), _
        ByVal s As sSelector, _
        ByRef retEntities As List(Of eEntity)) _
        As Boolean _
        Implements IcTrim.Trim

            Dim cpMeBegins As Boolean = False
            Dim oneP As sPickPoint
            Dim oneL As sCrossingLine
            Dim pl As ePolyline = CType(e, ePolyline)
            Dim pts As ReadOnlyList(Of Vector2d) = pl.Points
            Dim p As Vector2d = Nothing
            Dim ips() As Vector2d = Nothing
            Dim ptsFilManual As New List(Of Vector2d)({})
            Dim coll As New List(Of Vector2d)({})
            Dim ptsfin As New List(Of Vector2d)({})
            Dim ptsParA As New List(Of Vector2d)({})
            Dim apc As New Vector2d.ArcPositionComparer
            Dim lc As New Vector2d.LinearComparer
            Dim cptManual As TrimControlPoint
            Dim oneW As sWindowBox
            Dim ad As ArcData
            Dim bs As BoundarySegment

            ' Get Intersections of b and p; Add to ptsParA
            Dim i As Integer
            ' First pass: for each segment, collects control points coded Boundary where a
            ' boundary crosses it and Selection where the selector touches it. These are sorted
            ' along the segment and appended to coll, so coll runs from the polyline's start to
            ' its end.
            For i = 0 To pts.Count - 2
                If pl.arcDataDict.ContainsKey(pts(i + 1)) Then

                    ad = pl.arcDataDict(pts(i + 1))
                    For Each bs In boundaries
                        Select Case bs.SegmentType
                            Case BoundarySegment.TypeEnum.Arc
                                If Vector2d.Intersection(ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds, _
                                    bs.Point0, bs.Radius, bs.StartAngle, bs.SweepAngle, OnSegmentOptionEnum.IncludingEnds, ips, 0.000001, 0.000001) = IntersectionResult.Point Then
                                    TrimControlPoint.AddNewToList(ips, TrimControlPoint.CodeEnum.Boundary, ptsParA)
                                End If
                            Case BoundarySegment.TypeEnum.Circle
                                If Vector2d.Intersection(bs.Point0, bs.Radius, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds, ips, 0.000001, 0.000001) = IntersectionResult.Point Then
                                    TrimControlPoint.AddNewToList(ips, TrimControlPoint.CodeEnum.Boundary, ptsParA)
                                End If
                            Case BoundarySegment.TypeEnum.Line
                                If Vector2d.Intersection(bs.Point0, bs.Point1, OnSegmentOptionEnum.IncludingEnds, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds, ips, 0.000001, 0.000001) = IntersectionResult.Point Then

                                    TrimControlPoint.AddNewToList(ips, TrimControlPoint.CodeEnum.Boundary, ptsParA)
                                End If
                        End Select
                    Next
                    ' add intersections with the selector
                    Select Case s.SelectorType
                        Case SelectorTypeEnum.Box
                            oneW = CType(s, sWindowBox)
                            ' A window box contributes the points where its sides cross the arc.
                            If Box.Intersects(oneW, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, ptsFilManual, 0.000001, False) Then
                                TrimControlPoint.AddNewToList(ptsFilManual, TrimControlPoint.CodeEnum.Selection, ptsParA)
                                ptsFilManual.Clear()
                            End If
                        Case SelectorTypeEnum.Line
                            oneL = CType(s, sCrossingLine)
                            If Vector2d.Intersection(oneL.Point0, oneL.Point1, OnSegmentOptionEnum.IncludingEnds, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, OnSegmentOptionEnum.IncludingEnds, ips, 0.000001, 0.000001) = IntersectionResult.Point Then

                                TrimControlPoint.AddNewToList(ips, TrimControlPoint.CodeEnum.Selection, ptsParA)
                            End If
                        Case SelectorTypeEnum.Point
                            oneP = CType(s, sPickPoint)
                            ' A pick point contributes its projection onto the arc when it lies
                            ' within the cursor's pick zone.
                            If Vector2d.OnArc(oneP.PointWCS, ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle, _
                                False, p, Me.CadPanel.CursorCP.PickZoneRadiusWCS, 0.000001) Then
                                TrimControlPoint.AddNewToList(p, TrimControlPoint.CodeEnum.Selection, ptsParA)
                            End If
                    End Select

                    ' sort address by centerpoint, radius and startangle
                    If ptsParA.Count > 0 Then
                        apc.SetProperties(ad.Center, ad.Radius, ad.StartAngle, ad.SweepAngle)
                        ptsParA.SortStacked(apc)
                        coll.AddRange(ptsParA)
                        ptsParA.Clear()
                    End If
                    i += 1
                Else
                    For Each bs In boundaries
                        Select Case bs.SegmentType
                            Case BoundarySegment.TypeEnum.Arc
                                If Vector2d.Intersection(pts(i), pts(i + 1), OnSegmentOptionEnum.IncludingEnds, bs.Point0, bs.Radius, bs.StartAngle, bs.SweepAngle, OnSegmentOptionEnum.IncludingEnds, ips, 0.000001, 0.000001) = IntersectionResult.Point Then
                                    TrimControlPoint.AddNewToList(ips, TrimControlPoint.CodeEnum.Boundary, ptsParA)
                                End If
                            Case BoundarySegment.TypeEnum.Circle
                                If Vector2d.Intersection(pts(i), pts(i + 1), bs.Point0, bs.Radius, OnSegmentOptionEnum.IncludingEnds, ips, 0.000001) = IntersectionResult.Point Then
                                    TrimControlPoint.AddNewToList(ips, TrimControlPoint.CodeEnum.Boundary, ptsParA)
                                End If
                            Case BoundarySegment.TypeEnum.Line
                                If Vector2d.Intersection(pts(i), pts(i + 1), OnSegmentOptionEnum.IncludingEnds, bs.Point0, bs.Point1, OnSegmentOptionEnum.IncludingEnds, p, 0.000001) = IntersectionResult.Point Then

                                    TrimControlPoint.AddNewToList(p, TrimControlPoint.CodeEnum.Boundary, ptsParA)
                                End If
                        End Select
                    Next
                    Select Case s.SelectorType
                        Case SelectorTypeEnum.Box
                            oneW = CType(s, sWindowBox)
                            If Box.Intersects(oneW, pts(i), pts(i + 1), ptsFilManual, 0.000001, False) Then
                                TrimControlPoint.AddNewToList(ptsFilManual, TrimControlPoint.CodeEnum.Selection, ptsParA)
                                ptsFilManual.Clear()
                            End If
                        Case SelectorTypeEnum.Line
                            oneL = CType(s, sCrossingLine)
                            If Vector2d.Intersection(oneL.Point0, oneL.Point1, OnSegmentOptionEnum.IncludingEnds, pts(i), pts(i + 1), OnSegmentOptionEnum.IncludingEnds, p, 0.000001) = IntersectionResult.Point Then
                                TrimControlPoint.AddNewToList(p, TrimControlPoint.CodeEnum.Selection, ptsParA)
                            End If
                        Case SelectorTypeEnum.Point
                            oneP = CType(s, sPickPoint)
                            If Vector2d.OnSegment(oneP.PointWCS, pts(i), pts(i + 1), p, Me.CadPanel.CursorCP.PickZoneRadiusWCS) Then
                                TrimControlPoint.AddNewToList(p, TrimControlPoint.CodeEnum.Selection, ptsParA)
                            End If
                    End Select
                    If ptsParA.Count > 0 Then
                        lc.Reset(pts(i), pts(i + 1))
                        ptsParA.SortStacked(lc)
                        coll.AddRange(ptsParA)
                        ptsParA.Clear()
                    End If

                End If
            Next

            ' No control points means there is nothing to trim.
            If coll.Count = 0 Then Return False

            cptManual = Nothing

            ' Keeps the boundary point just before each selection and the one just after it. Trace
            ' B1, B2, S, B3, B4: B1 and then B2 are held as cptManual, S adds B2, B3 follows a
            ' selection and is added, and B4 is held and dropped, giving ptsfin = B2, B3.
            For Each tcp As TrimControlPoint In coll
                If tcp.Code = TrimControlPoint.CodeEnum.Boundary Then
                    If cpMeBegins Then
                        ptsfin.Add(tcp.Clone, False)
                    Else
                        cptManual = tcp
                    End If
                    cpMeBegins = False
                ElseIf tcp.Code = TrimControlPoint.CodeEnum.Selection Then
                    If (cptManual IsNot Nothing) Then
                        ptsfin.Add(cptManual.Clone, False)
                        cptManual = Nothing
                    End If
                    cpMeBegins = True
                End If
            Next

            ' No boundary point brackets a selection, so nothing is trimmed.
            If ptsfin.Count = 0 Then Return False

            Dim p0 As Vector2d
            Dim ent As eEntity
            Dim j As Integer = 0
            ' Breaks at each kept point as Cut does, starting from the original polyline.
            retEntities.Add(pl, False)

            Do While j < ptsfin.Count
                p0 = ptsfin(j)
                i = 0
                Do While i < retEntities.Count
                    ent = retEntities(i)
                    If Break(ent, p0, 0.000001, retEntities) Then
                        retEntities.RemoveAt(i)
                        j += 1
                        If j >= ptsfin.Count Then Exit Do
                        p0 = ptsfin(j)
                    End If
                    i += 1
                Loop
                j += 1
            Loop
            i = 0
            ' Pieces that the selector touches are the trimmed parts and are removed; i only
            ' advances past pieces that stay.
            Do While i < retEntities.Count
                ent = retEntities(i)
                Select Case s.SelectorType
                    Case SelectorTypeEnum.Box
                        oneW = CType(s, sWindowBox)
                        If Selects(ent, oneW, True) Then
                            retEntities.RemoveAt(i)
                        Else
                            i += 1
                        End If
                    Case SelectorTypeEnum.Line
                        oneL = CType(s, sCrossingLine)
                        If Selects(ent, oneL.Point0, oneL.Point1) Then
                            retEntities.RemoveAt(i)
                        Else
                            i += 1
                        End If
                    Case SelectorTypeEnum.Point
                        oneP = CType(s, sPickPoint)
                        If Selects(ent, oneP.PointWCS, Me.CadPanel.CursorCP.PickZoneRadiusWCS) Then
                            retEntities.RemoveAt(i)
                        Else
                            i += 1
                        End If
                End Select
            Loop
            Return True
        End Function
        Public Function CanSetArcData(ByVal e As eEntity, ByVal point As Vector2d, _
        Optional ByRef msg As String = "") As Boolean Implements IcArcData.CanSetArcData

            Dim index As Integer
            Dim pp, np As Vector2d
            Dim pl As ePolyline = CType(e, ePolyline)

            ' IndexOf gives -1 for a point not in the list, which fails the same test as the two
            ' ends. Example: with 5 points, only indices 1 to 3 pass.
            index = pl.Points.IndexOf(point)
            If index <= 0 OrElse index = pl.Points.Count - 1 Then
                msg = "Index of point out of range; it must be greater than zero and less than Pount Count minus one (" & (pl.Points.Count - 1).ToString & ")."
                Return False
            End If
            pp = pl(index - 1)
            np = pl(index + 1)
            ' A neighbour that is itself a grip would make two arcs overlap on a shared span, so
            ' it is refused.
            If pl.arcDataDict.ContainsKey(pp) OrElse pl.arcDataDict.ContainsKey(np) Then
                msg = "Index invalid; it cannot be adjacent to another vertex with Arc Data."
                Return False
            Else
                Return True
            End If

        End Function
        ''' <summary>
        ''' Reports the arcs that a change at currentPoint affects. Each arc is paired with its
        ''' grip's list index in the matching element of affectedIndices.
        ''' </summary>
        Public Function CheckForArcDataAtAdjacentPoint(ByVal e As eEntity, _
        ByVal currentPoint As Vector2d, ByRef arcData() As ArcData, _
        ByRef affectedIndices As Integer()) As Boolean

            Dim index As Integer
            Dim p0, p1 As Vector2d
            Dim pl As ePolyline = CType(e, ePolyline)

            index = pl.Points.IndexOf(currentPoint)
            ' When the point is itself a grip, only its own arc is returned and the neighbours are
            ' not examined.
            If pl.arcDataDict.ContainsKey(currentPoint) Then
                arcData = {pl.arcDataDict(currentPoint)}
                affectedIndices = {index}
                Return True
            End If
            ' At an end the missing neighbour falls on the point itself, which is no grip here.
            If index >= 0 Then
                ' Math.Max and Math.Min clamp the neighbour indices at the two ends.
                p0 = pl(Math.Max(index - 1, 0))
                p1 = pl(Math.Min(index + 1, pl.Points.Count - 1))
                Dim arcDatas As New List(Of ArcData)({})
                Dim gripIndcs As New List(Of Integer)({})
                If pl.arcDataDict.ContainsKey(p0) Then
                    gripIndcs.Add(index - 1, False)
                    arcDatas.Add(pl.arcDataDict(p0), False)
                End If
                If pl.arcDataDict.ContainsKey(p1) Then
                    gripIndcs.Add(index + 1, False)
                    arcDatas.Add(pl.arcDataDict(p1), False)
                End If
                ' Returns one or two arcs. When none is found, both arrays are left as passed in.
                If gripIndcs.Count > 0 Then
                    affectedIndices = gripIndcs.ToArray
                    arcData = arcDatas.ToArray
                    Return True
                End If
            End If
            Return False
        End Function
        Public Function CheckForArcDataAtNextPoint(ByVal e As eEntity, _
        ByVal currentPoint As Vector2d, Optional ByRef retArcData As ArcData = Nothing, _
        Optional ByRef gripIndex As Integer = -1) As Boolean
            Dim pl As ePolyline = CType(e, ePolyline)
            ' gripIndex is set even on failure; a point not in the list gives 0 and fails the
            ' range test.
            gripIndex = pl.Points.IndexOf(currentPoint) + 1
            ' The next point must be interior to be a grip.
            If gripIndex > 0 AndAlso gripIndex < pl.Points.Count - 1 Then
                Dim p As Vector2d = pl(gripIndex)
                If pl.arcDataDict.ContainsKey(p) Then
                    retArcData = pl.arcDataDict(p)
                    Return True
                End If
            End If
            retArcData = Nothing
            Return False
        End Function
        ''' <summary>
        ''' Toggles arc data at point: an existing arc is removed, otherwise a new one is fitted
        ''' through the point and its neighbours. Returns False with msg set when the point is an
        ''' end, absent, or next to another grip.
        ''' </summary>
        Public Function SetArcSegment(ByVal e As eEntity, ByVal point As Vector2d, _
        Optional ByRef msg As String = "") As Boolean Implements IcArcData.SetArcSegment

            Dim index As Integer
            Dim pp, np As Vector2d
            Dim pl As ePolyline = CType(e, ePolyline)

            If Not pl.IsOpen Then Throw New Exception("Not open for editing.")

            index = pl.Points.IndexOf(point)
            If index <= 0 OrElse index = pl.Points.Count - 1 Then
                msg = "Index of point out of range; it must be greater than zero and less than Pount Count minus one (" & (pl.Points.Count - 1).ToString & ")."
                Return False
            End If
            pp = pl(index - 1)
            np = pl(index + 1)
            ' The adjacency test runs before the toggle, so it applies to removing an arc as well.
            If pl.arcDataDict.ContainsKey(pp) OrElse pl.arcDataDict.ContainsKey(np) Then
                msg = "Index invalid; it cannot be adjacent to another vertex with Arc Data."
                Return False
            End If
            Dim ad As ArcData
            If pl.arcDataDict.ContainsKey(point) Then
                pl.arcDataDict.Remove(point)
            Else
                ad = New ArcData
                ' The arc is added to the dictionary under point before its points are set.
                pl.arcDataDict.Add(point, ad)
                ad.SetPoints(pp, point, np)
            End If
            pl.OnArcDataChanged()
            Return True

        End Function
        Protected Friend Overrides ReadOnly Property IOPropertyNames() As String()
            Get
                Return cPolyline.lIOPropertyNames
            End Get
        End Property
        ''' <summary>
        ''' No class-specific dependencies are reported.
        ''' </summary>
        Protected Friend Overrides Sub GetClassSpecificDependecies( _
        ByVal e As IeEntity, _
        ByRef dependencyList As DependencyList)

        End Sub
        Protected Friend Overrides Function ReadClassSpecificData( _
        ByVal e As IeEntity, _
        ByVal tr As IO1.Rdr, _
        ByVal fileVersion As Version, _
        ByVal ioContext As IOContextEnum, _
        ByRef errorLog As String) As Boolean

            Dim i, numPts As Integer
            Dim s() As String
            Dim pl As ePolyline = CType(e, ePolyline)

            ' The first line's value is the point count, written by WriteClassSpecificData as
            ' PointCount = n.
            numPts = Integer.Parse(Reflection.ParseAssignmentString(tr.ReadLine))

            Dim pts(numPts - 1) As Vector2d
            For i = 0 To numPts - 1
                pts(i) = Vector2d.Parse(tr.ReadLine)
            Next
            ' AddPointRange throws unless pl is open, so the caller must open it first. Handlers
            ' and grips come along with the points.
            pl.AddPointRange(pts)

            ' The next line holds comma-separated grip indices, or -1 for none. Integer.Parse
            ' accepts the space after each comma. Example: ArcData indices = 2, 5 yields arcs at
            ' points 2 and 5.
            s = Reflection.ParseAssignmentString(tr.ReadLine).Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            ' Only the first entry is compared with -1, which is how the writer marks a polyline
            ' without arcs.
            If CDbl(s(0)) > -1 Then
                Dim ad As ArcData
                For Each ss As String In s
                    ad = New ArcData
                    i = Integer.Parse(ss)
                    ad.SetPoints(pl(i - 1), pl(i), pl(i + 1))
                    ' Arcs go straight into the dictionary, without SetArcSegment's range and
                    ' adjacency checks.
                    pl.arcDataDict.Add(pl(i), ad)
                Next
            End If

            Return True
        End Function
        Protected Friend Overrides Sub WriteClassSpecificData(ByVal e As IeEntity, ByVal tw As System.IO.TextWriter, ByVal ioContext As IOContextEnum)

            Dim pl As ePolyline = CType(e, ePolyline)
            tw.WriteLine("PointCount = " & pl.Points.Count.ToString)
            For Each p As Vector2d In pl.Points
                tw.WriteLine(p.ToString)
            Next
            Dim s As String = ""
            For Each ad As ArcData In pl.arcDataDict.Values
                ' Each grip is written as its index in the point list, which the reader maps back
                ' through pl(i). The order follows the dictionary.
                s &= pl.Points.IndexOf(ad.Grip).ToString & ", "
            Next
            If s = "" Then
                ' default for arcseg is line.
                s = "ArcData indices = -1"
            Else
                ' Trims the trailing comma and space. Example: grips at 2 and 5 give ArcData
                ' indices = 2, 5.
                s = "ArcData indices = " & s.Substring(0, s.Length - 2)
            End If
            tw.WriteLine(s)
        End Sub
        Protected Friend Overrides Sub PreTransform( _
        ByVal transformType As eEntity.TransformTypeEnum, _
        ByVal child As IeEntity, _
        Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)

            ' Arc refits are suspended while the base transform runs.
            CType(child, ePolyline).SkipArcDataSync = True
            MyBase.PreTransform(transformType, child, selectedParentGrips)
        End Sub
        Protected Friend Overrides Sub PostTransform( _
        ByVal transformType As eEntity.TransformTypeEnum, _
        ByVal child As IeEntity, _
        Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)

            MyBase.PostTransform(transformType, child, selectedParentGrips)
            ' Re-enabling after the base has finished refits every arc once, against the final
            ' point positions.
            CType(child, ePolyline).SkipArcDataSync = False
        End Sub
        Public Overrides Sub Transform(ByVal e As IeEntity, ByVal tp As TransformProvider, ByVal inverse As Boolean, ByVal annoMetaScale As Double)
            MyBase.Transform(e, tp, inverse, annoMetaScale)
            ' Thickness follows the transform's scale, and inverse divides by it. Example: a scale
            ' of 2 turns 0.5 into 1.0, or into 0.25 when inverse.
            If inverse Then
                CType(e, ePolyline).lThickness /= tp.Scale
            Else
                CType(e, ePolyline).lThickness *= tp.Scale
            End If
        End Sub

    End Class
#End Region

End Class
