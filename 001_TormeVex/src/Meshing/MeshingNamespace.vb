' Runs the meshing pipeline on a Mesh. FindMesh chooses a host (debug dialog, status dialog or
' none) and ends in FindMeshInternal. That method clears the previous result, scales tolerances
' from TargetSize, moves far-off geometry near the origin and validates and coarsens the shapes.
' It then builds a Delaunay triangulation of shape points, regularizing points and shape
' crossings, forces the shape boundaries into it, deletes triangles outside shapes or in holes,
' refines encroached edges and poor triangles, optionally forms quads and moves everything back.
' Every stage reports through SetStatus and polls lStatus, so a cancel or error stops at the next
' check.
Imports MainClassLibrary

Namespace Meshing
    Partial Public Class Mesh

#Region "Fields (144)"

        Private lAreaMeshed As Double
        Private lBoundingBox As New BoundingBox
        Private lDuration As Integer
        ''' <summary>
        ''' Half of TargetSize. Regularizing points closer than this to an existing point or to a
        ''' shape segment are dropped.
        ''' </summary>
        Private edgeClearance As Double

        ''' <summary>
        ''' Elements exposed after Done; until then, the working triangles live in lElements3.
        ''' </summary>
        Private lElementsFinal As New List(Of Element)({})
        Private lElements3 As New List(Of Element3)({})
        ''' <summary>
        ''' Boundary edges waiting to be split at their midpoint; RefineEncroachedEdges takes them
        ''' off with Dequeue until none remain.
        ''' </summary>
        Private encroachedEdges As New List(Of Edge)({})
        ''' <summary>
        ''' Set per run in FindMeshInternal as TargetSize × factorEPS, as EPSMergeToShape is set as
        ''' TargetSize × factorMergeToShape. With TargetSize 2 they are 2e-8 and 0.02.
        ''' </summary>
        Private EPS As Double
        Private Const EPSAngle As Double = 0.000001
        Private EPSMergeToShape As Double
        Private lErrorMessage As String
        Private lInvalidShapes As List(Of Mesh.InvalidShape)
        Private Const factorEPS As Double = 0.00000001
        Private Const factorMergeToShape As Double = 0.01
        ''' <summary>
        ''' Upper limit on triangles during refinement, set in FindMeshInternal from the meshed area
        ''' and the smallest initial element.
        ''' </summary>
        Private maxElements As Long
        Private minEdgeLength As Double
        Private minElementArea As Double

        ''' <summary>
        ''' Triangles queued by QueueIfMisshaped for circumcentre insertion in
        ''' RefineMisshapedElements.
        ''' </summary>
        Private misshapedElements As New Queue(Of Element3)
        ''' <summary>
        ''' Spacing of regularizing points along shape edges in NearPoints mode: TargetSize ×
        ''' NearnessFactor.
        ''' </summary>
        Private nearnessCriterion As Double

        Private operation As String

        Private lStatus As StatusEnum
        Private lStatusText As String
        Private lTargetArea As Double
        ''' <summary>
        ''' Every vertex created from input and shape points. In NearPoints mode, oversized
        ''' triangles are split only when they lie close to one of these.
        ''' </summary>
        Private verticesIn As New List(Of Vertex)({})
        ''' <summary>
        ''' Set when a run reaches Done; from then on, Vertex.OnValidating cancels edits to vertex
        ''' coordinates.
        ''' </summary>
        Private lVerticesLocked As Boolean
#End Region

#Region "Constructors (1)"
#End Region

#Region "Properties (42)"
        ''' <summary>
        ''' Gets the mesh area.
        ''' </summary>
        Public ReadOnly Property AreaMeshed As Double
            Get
                Return lAreaMeshed
            End Get
        End Property

        ''' <summary>
        ''' Gets the mesh boundaries.
        ''' </summary>
        Public ReadOnly Property BoundingBox As BoundingBox
            Get
                Return lBoundingBox
            End Get
        End Property

        ''' <summary>
        ''' Gets the length of the meshing process, in milliseconds.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Duration As Integer
            Get
                Return lDuration
            End Get
        End Property

        ''' <summary>
        ''' Counts final elements after Done and working triangles before it; the same switch
        ''' governs both Elements properties.
        ''' </summary>
        Public ReadOnly Property ElementCount As Integer
            Get
                If lStatus = StatusEnum.Done Then
                    Return lElementsFinal.Count
                Else
                    Return lElements3.Count
                End If
            End Get
        End Property

        Public ReadOnly Property Elements(index As Integer) As Element
            Get
                If lStatus = StatusEnum.Done Then
                    Return lElementsFinal(index)
                Else
                    Return lElements3(index)
                End If
            End Get
        End Property

        ''' <summary>
        ''' During CreatingFourNodeElements this returns a fresh list joining lElementsFinal and
        ''' lElements3, so a caller sees both lists' contents at once. Other phases return a
        ''' read-only view of a single list.
        ''' </summary>
        Public ReadOnly Property Elements As IEnumerable(Of Element)
            Get
                If lStatus = StatusEnum.Done Then
                    Return lElementsFinal.ReadOnlyList
                ElseIf lStatus = StatusEnum.CreatingFourNodeElements Then
                    Dim retVal As New List(Of Element)(lElementsFinal)
                    retVal.AddRange(lElements3)
                    Return retVal.ReadOnlyList
                Else
                    Return lElements3.ReadOnlyList
                End If
            End Get
        End Property

        Public ReadOnly Property ErrorMessage As String
            Get
                Return lErrorMessage
            End Get
        End Property

        ''' <summary>
        ''' Gets a list of InvalidShape objects. If this list contains any objects, it means Status = -1 and meshing was not completed.
        ''' </summary>
        Public ReadOnly Property InvalidShapes As ReadOnlyList(Of Mesh.InvalidShape)
            Get
                ' Nothing until a validation pass finds problems; Clear resets it to Nothing.
                If lInvalidShapes Is Nothing Then Return Nothing
                Return lInvalidShapes.ReadOnlyList
            End Get
        End Property

        Public ReadOnly Property Status As StatusEnum
            Get
                Return lStatus
            End Get
        End Property

        Public ReadOnly Property StatusText As String
            Get
                Return lStatusText
            End Get
        End Property


        ''' <summary>
        ''' Gets the target area.
        ''' </summary>
        Public ReadOnly Property TargetArea As Double
            Get
                Return lTargetArea
            End Get
        End Property
        ''' <summary>
        ''' Gets a flag indicating whether vertices are prevented from being changed.
        ''' </summary>
        Public ReadOnly Property VerticesLocked As Boolean
            Get
                Return lVerticesLocked
            End Get

        End Property
#End Region

#Region "Methods (80)"

        ''' <summary>
        ''' Checks whether a candidate point can enter the point list. Contains compares p with each
        ''' shape's Points using EPSMergeToShape as tolerance. The first shape that reports
        ''' OnSegment decides the outcome, and p itself is then never added to pointList.
        ''' </summary>
        Private Shared Sub AddPointIfValid(ByVal msh As Mesh, ByVal p As Vector2d,
         ByVal pointList As List(Of Vector2d), ByVal minEdgeClearance As Double, ByVal isInputPoint As Boolean)
            Dim edgeIndex As Integer
            Dim isVertex As Boolean
            Dim touchingPoint As Vector2d = Nothing

            ' Each shape is tested in turn. An OnSegment result returns at once, while Inside only
            ' sets a flag, so a later shape can still claim the point as lying on its boundary.
            For Each s As Shape In msh.lInputShapes
                Dim containment As Vector2d.ShapePointRelationship = Vector2d.Contains(s.Points, p, touchingPoint, edgeIndex, msh.EPSMergeToShape)

                If containment = Vector2d.ShapePointRelationship.OnSegment Then
                    ' The touching point coincides with an existing shape point within
                    ' EPSMergeToShape. For an input point, Assign copies p onto that shape point
                    ' (Assign takes source first and target second, as used elsewhere in this
                    ' file). Either way, no new point is added.
                    For i = 0 To s.Points.Count - 1
                        If Vector2d.Distance(touchingPoint, s.Points(i)) < msh.EPSMergeToShape Then
                            If isInputPoint Then
                                Vector2d.Assign(p, s.Points(i))
                            End If
                            Return
                        End If
                    Next i
                    ' Otherwise the shape gains touchingPoint right after the segment's start
                    ' index, so the boundary passes through it and it later becomes a boundary
                    ' vertex. Regularizing points that reach this line are inserted the same way.
                    s.InsertPoint(edgeIndex + 1, touchingPoint)
                    Return
                ElseIf containment = Vector2d.ShapePointRelationship.Inside Then
                    isVertex = True
                End If
            Next
            ' Reached only when no shape reported OnSegment. A point that no shape reports
            ' Inside is dropped silently.
            If isVertex Then
                ' A clone is stored, so the caller's p is never the object held in pointList.
                touchingPoint = p.Clone

                If isInputPoint Then
                    pointList.Add(touchingPoint, False)
                    Return
                Else
                    ' Regularizing points must also stay at least minEdgeClearance from every
                    ' shape segment, measured to the nearest point of the segment. A point
                    ' closer than that to any segment of any shape is dropped.
                    For Each s As Shape In msh.lInputShapes
                        Dim spts = s.Points

                        Dim validTriangle As Boolean = True
                        For i = 0 To spts.Count - 2

                            If Vector2d.Distance(touchingPoint, spts(i), spts(i + 1), OnSegmentOptionEnum.IncludingEnds, Nothing) < minEdgeClearance Then
                                Return
                            End If

                        Next i
                    Next

                    pointList.Add(touchingPoint, False)
                    Return
                End If
            End If
        End Sub

        ''' <summary>
        ''' Fills pointList with the user's input points and, when Regularize is set, extra points
        ''' that even out element sizes. Input points go through AddPointIfValid as input points, so
        ''' a point on a shape boundary is merged into that shape instead of being listed. A
        ''' regularizing candidate is first dropped if it lies within edgeClearance of anything
        ''' already in pointList. The rest go to AddPointIfValid, which also requires them to lie
        ''' inside a shape and clear of every segment.
        ''' </summary>
        Private Shared Sub AddRegularizingPoints(ByVal msh As Mesh, ByRef pointList As List(Of Vector2d))

            Dim fencePoints As New List(Of Vector2d)({})
            ' Initialize points from msh.
            SetStatus(msh, 0, StatusEnum.RegularizingPoints)
            Dim i As Integer
            For Each p As Vector2d In msh.lInputPoints
                AddPointIfValid(msh, p, pointList, msh.edgeClearance, True)
                If msh.Status = StatusEnum.Canceled Then Return
                ' i still holds the index of the point just processed, so progress runs from 0 up
                ' to (n - 1)/n.
                SetStatus(msh, CSng(i) / CSng(msh.lInputPoints.Count), StatusEnum.RegularizingPoints)
                i += 1
            Next
            For Each s As Shape In msh.lInputShapes
                fencePoints.AddRange(s.Points)
            Next

            If msh.lRegularize Then
                ' NearPoints: points are spread along every shape segment, each paired with an
                ' offset copy, instead of over the whole bounding box.
                If msh.lRefinementMode = RefinementModeEnum.NearPoints Then
                    Dim regularSpacingPoints As New List(Of Vector2d)({})
                    Dim stepVector, normalVector As Vector2d
                    Dim l As Double 'length of polyline
                    Dim intervals As Integer, k As Integer

                    SetStatus(msh, 0, StatusEnum.RegularizingPoints)
                    i = 0
                    'Construct regularizing points - here we do not skip any points
                    For Each s As Shape In msh.lInputShapes
                        Dim vrts = s.Points
                        For j = 0 To vrts.Count - 2
                            stepVector = vrts(j + 1) - vrts(j)
                            l = VectorBase.Magnitude(stepVector)
                            ' CInt rounds to the nearest integer, with halves going to even.
                            ' Example: for a segment of length 35 and nearnessCriterion 10,
                            ' intervals = CInt(3.5) = 4 and the step is 8.75, so k = 1 to 3 yields
                            ' three points on the segment plus three offset ones. A segment
                            ' shorter than half the criterion gets 0 intervals and no points.
                            intervals = CInt(l / msh.nearnessCriterion)
                            l /= intervals
                            Vector2d.ConvertToUnitVector(stepVector)

                            ' stepVector now has unit length, so normalVector is a unit offset
                            ' perpendicular to the segment, on the side chosen from the shape's
                            ' winding.
                            normalVector = Vector2d.GetRotated90(stepVector, Not s.PointsCounterClockwise)
                            Dim vertexIter As Vector2d = vrts(j).Clone
                            For k = 1 To intervals - 1
                                vertexIter(0) += stepVector(0) * l
                                vertexIter(1) += stepVector(1) * l
                                regularSpacingPoints.Add(vertexIter.Clone, False)
                                ' Each subdivision point is added twice: on the segment, and
                                ' shifted by the unit normal.
                                regularSpacingPoints.Add(vertexIter + normalVector, False)
                                If msh.Status = StatusEnum.Canceled Then Return
                            Next
                        Next
                        i += 1
                        SetStatus(msh, CSng(i) / CSng(msh.lInputShapes.Count), StatusEnum.RegularizingPoints)
                    Next
                    ' Check which points are closer than criterion from existing points and remove them.
                    Dim intoList As Boolean
                    Dim candidate, regPoint As Vector2d
                    i = 0
                    SetStatus(msh, 0, StatusEnum.RegularizingPoints)
                    For Each candidate In regularSpacingPoints
                        intoList = True
                        For Each regPoint In pointList
                            ' The distance scan keeps running after a hit; only the final value of
                            ' intoList matters.
                            If Vector2d.Distance(candidate, regPoint) < msh.edgeClearance Then intoList = False
                            If msh.Status = StatusEnum.Canceled Then Return
                        Next
                        If intoList Then AddPointIfValid(msh, candidate, pointList, msh.edgeClearance, False)
                        If msh.Status = StatusEnum.Canceled Then Return
                        i += 1
                        SetStatus(msh, CSng(i) / regularSpacingPoints.Count, StatusEnum.RegularizingPoints)
                    Next
                Else
                    ' Grid over the bounding box, used whenever Regularize is set outside
                    ' NearPoints mode. Example: for height 10 and TargetSize 2, ny = floor(5) + 1
                    ' = 6 and dy = 10/6 ≈ 1.667, and j = 0 to 6 gives seven rows.
                    Dim intoList As Boolean
                    Dim ny As Integer
                    Dim dx, dy As Double
                    Dim point As Vector2d
                    Dim regGridPoint As Vector2d
                    Dim startPoint As Vector2d
                    Dim nx As Integer
                    ny = CInt(Math.Floor(msh.lBoundingBox.Height / msh.lTargetSize) + 1)
                    dy = msh.lBoundingBox.Height / ny
                    nx = CInt(Math.Floor(msh.lBoundingBox.Width / msh.lTargetSize) + 1)
                    dx = msh.lBoundingBox.Width / nx
                    point = msh.lBoundingBox.Location.Clone
                    startPoint = msh.lBoundingBox.Location.Clone

                    SetStatus(msh, 0, StatusEnum.RegularizingPoints)
                    For j = 0 To ny
                        point(0) = startPoint(0)
                        ' The last row and the last column are set exactly to the box's top and
                        ' right edges, so rounding accumulated in dy and dx cannot leave them
                        ' short.
                        If j = ny Then point(1) = msh.lBoundingBox.Top
                        For k = 0 To nx
                            If k = nx Then point(0) = msh.lBoundingBox.Right
                            intoList = True
                            For Each regGridPoint In pointList
                                If Vector2d.Distance(point, regGridPoint) < msh.edgeClearance Then intoList = False
                                If msh.Status = StatusEnum.Canceled Then Return
                            Next
                            If intoList Then AddPointIfValid(msh, point, pointList, msh.edgeClearance, False)
                            point(0) += dx
                            If msh.Status = StatusEnum.Canceled Then Return
                        Next
                        point(1) += dy
                        If msh.Status = StatusEnum.Canceled Then Return
                        SetStatus(msh, CSng(j) / CSng(ny), StatusEnum.RegularizingPoints)
                    Next
                End If
            End If
        End Sub


        ''' <summary>
        ''' Only a run in progress can be cancelled. The message is set before SetStatus, so it is
        ''' already in place when loops see Canceled at their next check.
        ''' </summary>
        Public Sub CancelUI()
            If lStatus <> StatusEnum.Done AndAlso lStatus <> StatusEnum.NotBegun AndAlso lStatus <> StatusEnum.Canceled Then
                lErrorMessage = "Meshing canceled by user."
                SetStatus(Me, 0, StatusEnum.Canceled)
            End If
        End Sub

        ''' <summary>
        ''' Accepts a candidate triangle only if its circumcircle was found empty, no cocircular
        ''' neighbour's edge crosses it, and Element3.Confirm succeeds. From RefiningBoundaries on
        ''' (status above Constraining), each accepted triangle is also offered to QueueIfMisshaped.
        ''' Its encroached edge is queued when that edge is a boundary edge longer than
        ''' minEdgeLength. This is how refinement keeps finding new work as triangles are created.
        ''' </summary>
        Private Shared Sub CheckAndConfirmElement(ByVal msh As Mesh, ByVal emptyCircle As Boolean, ByVal e As Element3, ByVal parentShape As Shape)
            If emptyCircle AndAlso Not ElementsIntersecting(e) AndAlso Element3.Confirm(e) Then
                Element3.UpdatePointsOnCircle(e)
                e.ParentShape = parentShape
                If msh.lStatus > StatusEnum.Constraining Then
                    QueueIfMisshaped(msh, e)

                    ' Check if the new element forms an encroached edge.
                    ' If so, add the edge to encroachedEdges.

                    If Not e.EncroachedEdge Is Nothing Then
                        If e.EncroachedEdge.IsBoundary AndAlso e.EncroachedEdge.Length > msh.minEdgeLength Then
                            msh.encroachedEdges.Add(e.EncroachedEdge, True)
                        End If
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Resets results and run state; inputs and settings are left as they are.
        ''' </summary>
        Friend Sub Clear()
            lAreaMeshed = 0
            lVerticesLocked = False
            lStatus = StatusEnum.NotBegun
            lElements3.Clear()
            lElementsFinal.Clear()
            encroachedEdges.Clear()
            misshapedElements.Clear()
            verticesIn.Clear()
            lErrorMessage = ""
            lInvalidShapes = Nothing
        End Sub

        ''' <summary>
        ''' Makes each shape's boundary segments into edges of the triangulation, then assigns
        ''' triangles to shapes and deletes the rest. A missing segment is recovered by removing
        ''' every triangle it crosses and retriangulating the vertices on each side separately. The
        ''' recovered edge is marked as boundary and, if encroached, queued for splitting.
        ''' Afterwards, triangles reached from the inside of each shape's first boundary edge take
        ''' that shape, and triangles no shape reached are removed.
        ''' </summary>
        Private Shared Sub ConstrainMeshToBoundaries(ByVal msh As Mesh)

            Dim e As Element3 = Nothing

            For i As Integer = 0 To msh.lInputShapes.Count - 1
                SetStatus(msh, CDbl(i) / CDbl(msh.lInputShapes.Count), msh.lStatus)

                Dim s As Shape = msh.lInputShapes(i)
                If msh.lShowMeshingDialog Then
                    msh.debugDialog.RefreshElements(Nothing, Nothing, Nothing, s, Nothing, "Constrain - shape " & i.ToString)
                End If

                Dim ve1, ve2 As Vertex
                Dim ed As Edge
                Dim boundaryVertices = s.BoundaryVertices
                ' FindInitialMesh builds BoundaryVertices from a closed outline, so it ends with
                ' its first vertex again and Count - 2 pairs cover the whole boundary.
                For j As Integer = 0 To boundaryVertices.Count - 2
                    ve1 = boundaryVertices(j)
                    ve2 = boundaryVertices(j + 1)
                    If msh.lShowMeshingDialog Then
                        msh.debugDialog.IsMeshingPaused = True
                        msh.debugDialog.RefreshElements(Nothing, New Mesh.Vertex() {ve1, ve2}, Nothing, s, Nothing, "Constrain - shape " & i.ToString & ", point " & j.ToString)
                    End If

                    ' An existing edge between the two vertices means this segment is already part
                    ' of the triangulation.
                    ed = Vertex.FormsEdge(ve1, ve2)

                    If ed Is Nothing Then
                        ' The edge does not exist in the mesh - split

                        Dim unboundedLeft As New List(Of Vertex)({})
                        Dim unboundedRight As New List(Of Vertex)({})
                        ' Both sides start with the segment's endpoints, so each retriangulated
                        ' side contains the new edge.
                        unboundedLeft.Add(ve1, False)
                        unboundedLeft.Add(ve2, False)
                        unboundedRight.Add(ve1, False)
                        unboundedRight.Add(ve2, False)

                        Dim constraintVector As Vector2d
                        constraintVector = ve2 - ve1

                        Dim intersectingElementFound As Boolean = False

                        ' Find an element the new edge intersects with
                        For k As Integer = 0 To ve1.Elements.Count - 1
                            ' The search starts from ve1's triangles; the first one that segment
                            ' ve1→ve2 crosses seeds the recursive removal.
                            e = ve1.Elements(k)
                            If Element3.EdgeIntersects(e, ve1, ve2) Then
                                If msh.lShowMeshingDialog Then
                                    msh.debugDialog.IsMeshingPaused = True
                                    msh.debugDialog.RefreshElements(e, New Mesh.Vertex() {ve1, ve2}, Nothing, s, Nothing, "Constrain - shape " & i.ToString & ", point " & j.ToString)
                                End If
                                intersectingElementFound = True
                                Exit For
                            End If
                        Next

                        ' Removes the crossed triangles and sorts their vertices into the left and
                        ' right lists relative to constraintVector.
                        Element3.DisassociateIntersectingRecursive(e, ve1, ve2, constraintVector, unboundedLeft, unboundedRight)

                        ' Triangulation3 tries every triple and rejects triangles that would cross
                        ' existing edges, so it copes with the non-convex regions left here. Fewer
                        ' than three vertices cannot form a triangle.
                        If unboundedLeft.Count >= 3 Then Triangulation3(msh, unboundedLeft, e.ParentShape)
                        If unboundedRight.Count >= 3 Then Triangulation3(msh, unboundedRight, e.ParentShape)

                        ' Looked up again: the edge exists now if retriangulation restored it.
                        ed = Vertex.FormsEdge(ve1, ve2)
                    End If
                    ' There's an edge in the mesh
                    Edge.AddParentShape(ed, s)

                    ' Marking it as boundary keeps it registered when its triangles are later
                    ' removed (see Edge.RemoveElement) and makes it a candidate for splitting.
                    ed.IsBoundary = True
                    If ed.IsEncroached AndAlso ed.Length > msh.minEdgeLength Then
                        msh.encroachedEdges.Add(ed, True)
                    End If
                Next

                ' OK, here things get obscurer. If one of the shape's boundary edges is interior to another shape, 
                ' the two separate triangulations will form an invalid mesh. Hence, starting from the initial (?) element,
                ' remove all unwanted elements.

                ve1 = boundaryVertices(0)
                ve2 = boundaryVertices(1)
                ed = Vertex.FormsEdge(ve1, ve2)
                ' Boundary vertices are stored counter-clockwise, which GetInsideElement relies on
                ' when it picks the triangle to the left of the first edge.
                e = Edge.GetInsideElement(ed, ve1, ve2)
                Element3.AssignParentShapeRecursive(e, s)
            Next i

            Dim k1 As Integer
            Dim k2 As Integer = 0
            Dim e1 As Element3
            ' The index advances only for kept triangles, so after a removal the same position is
            ' examined again.
            Do While k1 < msh.lElements3.Count
                e1 = msh.lElements3(k1)
                If e1.ParentShape Is Nothing Then
                    Element3.Disassociate(e1, Nothing)
                Else
                    k1 += 1
                End If
                k2 += 1
            Loop

        End Sub
        ''' <summary>
        ''' Merges adjacent triangles into quads in two sweeps: first allowing angles up to 2π/3
        ''' (120°), then up to 5π/6 (150°), so stricter pairings are tried before looser ones. The
        ''' triangles are sorted before the first sweep. After a successful combination the index
        ''' stays put, so the element now at that position is tried next.
        ''' </summary>
        Private Shared Sub Create4NodeElements(ByVal msh As Mesh)
            With msh
                'Combine triangles to quads

                .lElements3.Sort()

                Dim i As Integer

                i = 0
                Do While i < .lElements3.Count
                    If Element3.TryCombine(.lElements3(i), Math.PI * 2 / 3) Then
                        If msh.lShowMeshingDialog Then
                            msh.debugDialog.RefreshElements()
                        End If
                    Else
                        i += 1
                    End If
                Loop

                i = 0
                Do While i < .lElements3.Count
                    If Element3.TryCombine(.lElements3(i), Math.PI * 5 / 6) Then
                        If msh.lShowMeshingDialog Then
                            msh.debugDialog.RefreshElements()
                        End If
                    Else
                        i += 1
                    End If
                Loop
            End With
        End Sub
        ''' <summary>
        ''' For each vertex of e, tests the edges of every triangle whose circumcircle passes
        ''' through that vertex against e. When several points share one circle, more than one
        ''' triangle through them passes the empty-circle test, and this check stops a second,
        ''' overlapping triangle from being confirmed.
        ''' </summary>
        Private Shared Function ElementsIntersecting(ByRef e As Element3) As Boolean

            For i As Integer = 0 To e.VertexBound
                With e.Vertices(i)
                    For Each z As Element3 In .OnElementsCircle
                        For k As Integer = 0 To z.VertexBound
                            If Element3.EdgeIntersects(e, z.Vertices(k Mod 3), z.Vertices((k + 1) Mod 3)) Then
                                Return True
                            End If
                        Next
                    Next
                End With
            Next
            Return False
        End Function
        ''' <summary>
        ''' Builds the first Delaunay triangulation. With shapes, the points are the regularizing
        ''' points, every shape point and every crossing between segments of different shapes;
        ''' duplicates are removed and the bounding box corners lead the list. Each shape's boundary
        ''' vertices are then collected in counter-clockwise order before Triangulation1 runs.
        ''' Without shapes, only the input points are triangulated inside an enlarged box, whose
        ''' corner triangles are removed afterwards. A triangulation exception becomes an error
        ''' message and Canceled.
        ''' </summary>
        Private Shared Sub FindInitialMesh(ByVal msh As Mesh)
            'Root mesh

            Dim intersection As Vector2d
            Dim inputVertices As New List(Of Vertex)({})

            If msh.lInputShapes.Count > 0 Then

                Dim rootMeshLowerLeft As Vector2d
                Dim rootMeshTopRight As Vector2d

                Dim rootMesh(3) As Vector2d
                Dim rootMeshVertexIndices(3) As Integer
                For i As Integer = 0 To 3
                    rootMeshVertexIndices(i) = -1
                Next

                Dim ve1 As Vertex
                Dim allPoints As New List(Of Vector2d)({})
                Dim vertexMap As New SortedDictionary(Of Double, Vertex)
                For i As Integer = 0 To 3
                    rootMesh(i) = New Vector2d
                Next

                With msh.lBoundingBox
                    rootMeshLowerLeft = .Location
                    rootMeshTopRight = .GetTopRight
                End With

                ' Corner slots: 0 lower-left, 1 top-right, 2 top-left, 3 bottom-right. Assign
                ' copies its first argument into its second.
                Vector2d.Assign(rootMeshLowerLeft, rootMesh(0))
                Vector2d.Assign(rootMeshTopRight, rootMesh(1))

                rootMesh(2).SetValues(rootMeshLowerLeft(0), rootMeshTopRight(1))
                rootMesh(3).SetValues(rootMeshTopRight(0), rootMeshLowerLeft(1))


                AddRegularizingPoints(msh, allPoints)
                If msh.lStatus = StatusEnum.Canceled Then Return
                SetStatus(msh, 0, StatusEnum.InitialMesh)
                For i = 0 To msh.lInputShapes.Count - 1
                    SetStatus(msh, CDbl(i) / CDbl(msh.lInputShapes.Count), msh.lStatus)
                    Dim s1 As Shape = msh.lInputShapes(i)
                    If msh.lShowMeshingDialog Then
                        msh.debugDialog.RefreshElements(Nothing, Nothing, Nothing, Nothing, Nothing, "looking for shape intersections, shape " & i.ToString & "/" & msh.lInputShapes.Count.ToString & "...")
                    End If

                    allPoints.AddRange(s1.Points)
                    Dim bx1p1, bx1p2, bx2p1, bx2p2 As Vector2d


                    'Here, take into account also the trivial case of shapes touching at a point.
                    For k = i + 1 To msh.lInputShapes.Count - 1
                        Dim s2 As Shape = msh.lInputShapes(k)
                        For j = 0 To s1.Points.Count - 2
                            bx1p1 = s1.Points(j)
                            bx1p2 = s1.Points(j + 1)
                            For l = 0 To s2.Points.Count - 2
                                bx2p1 = s2.Points(l)
                                bx2p2 = s2.Points(l + 1)

                                intersection = New Vector2d
                                ' A crossing of two shapes becomes a point, so both boundaries
                                ' share a vertex there. The tolerance is EPS, and only a
                                ' single-point result counts.
                                If Vector2d.Intersection(bx1p1, bx1p2, OnSegmentOptionEnum.IncludingEnds, bx2p1, bx2p2, OnSegmentOptionEnum.IncludingEnds, intersection, msh.EPS) = IntersectionResult.Point Then
                                    allPoints.Add(intersection, False)
                                End If

                                If msh.lStatus = StatusEnum.Canceled Then Return
                            Next l
                        Next j
                    Next k
                Next i

                SetStatus(msh, 0.12, msh.lStatus)
                ' Sorting with a tolerance comparer brings nearly equal points next to each other,
                ' so the duplicate removal below only needs to compare neighbours.
                allPoints.SortStacked(New VectorComparer(msh.EPS))

                'Find root mesh corner points in allPoints - corner points may be already within
                'the point list and we do not want to introduce duplicate points.

                Dim pointIndex As Integer = 0
                Do While pointIndex < allPoints.Count
                    For i = 0 To 3
                        If Vector2d.Eq(allPoints(pointIndex), rootMesh(i), msh.EPSMergeToShape) Then
                            rootMeshVertexIndices(i) = pointIndex
                        End If
                        If msh.lStatus = StatusEnum.Canceled Then Return
                    Next i
                    ' Example: with TargetSize 2, EPSMergeToShape is 0.02, so a point 0.005 from
                    ' its predecessor in sorted order is deleted. The same tolerance detects which
                    ' listed point stands for a root corner.
                    Do While pointIndex + 1 < allPoints.Count AndAlso
                     Vector2d.Eq(allPoints(pointIndex), allPoints(pointIndex + 1), msh.EPSMergeToShape)
                        allPoints.RemoveAt(pointIndex + 1) 'To avoid duplicate points that lead to very small triangles
                    Loop
                    pointIndex += 1
                Loop

                For i = 0 To 3
                    If rootMeshVertexIndices(i) <> -1 Then 'Point exists in the point list (i.e. on a shape boundary).
                        rootMesh(i) = allPoints(rootMeshVertexIndices(i))
                    End If
                Next i

                ' The list copy of a found corner is taken out, so reinserting all four corners at
                ' the head does not duplicate it.
                For i = 0 To 3
                    If rootMeshVertexIndices(i) <> -1 Then
                        allPoints.Remove(rootMesh(i))
                    End If
                Next i

                For i = 0 To 3
                    ' Inserted at the head of the list, so the four corners are the first vertices
                    ' Triangulation1 dequeues, and every later point falls inside the box they
                    ' span.
                    allPoints.Insert(0, rootMesh(i), False)
                Next i

                ' Every point becomes a Vertex; the same list feeds Triangulation1 and verticesIn.
                For i = 0 To allPoints.Count - 1
                    ve1 = New Vertex(msh)
                    Vector2d.Assign(allPoints(i), ve1)
                    inputVertices.Add(ve1, False)
                    If msh.lStatus = StatusEnum.Canceled Then Return
                Next

                msh.verticesIn.AddRange(inputVertices)

                'Find boundary vertices for each shape
                SetStatus(msh, 0.25, msh.lStatus)
                Dim p1, p2, di As Integer
                Dim segmentPos As Double

                For i = 0 To msh.lInputShapes.Count - 1
                    SetStatus(msh, CDbl(i) / CDbl(msh.lInputShapes.Count), msh.lStatus)
                    Dim s1 As Shape = msh.lInputShapes(i)
                    s1.BoundaryVertices.Clear()
                    ' A clockwise shape is walked from its last point backwards, so its boundary
                    ' vertices always come out counter-clockwise.
                    If s1.PointsCounterClockwise Then
                        p1 = 0
                        p2 = s1.Points.Count - 2
                        di = 1
                    Else
                        p1 = s1.Points.Count - 1
                        p2 = 1
                        di = -1
                    End If

                    Dim isFirstPoint As Boolean = True
                    For j = p1 To p2 Step di
                        vertexMap.Clear()
                        Dim p1Next, p2Next As Vector2d
                        p1Next = s1.Points(j)
                        p2Next = s1.Points(j + di)


                        'First find boundary points on the current shape's boundary
                        For Each vert As Vertex In inputVertices
                            ' vertexMap is keyed by position along the segment, so its values come
                            ' out ordered from p1Next to p2Next. Each vertex found is also tagged
                            ' with the shape.
                            If Vector2d.OnSegment(vert, p1Next, p2Next, segmentPos, msh.EPS) Then
                                vertexMap.Add(segmentPos, vert)
                                Vertex.AddParentShape(vert, s1)
                            End If
                            If msh.lStatus = StatusEnum.Canceled Then Return
                        Next

                        'Test if we need to remove the first or the last element from the list
                        If isFirstPoint Then
                            isFirstPoint = False
                        Else
                            vertexMap.Remove(0)
                        End If

                        s1.BoundaryVertices.AddRange(vertexMap.Values)
                    Next
                    If msh.lStatus = StatusEnum.Canceled Then Return
                Next

                SetStatus(msh, 0.5, msh.lStatus)
                Try
                    Triangulation1(msh, inputVertices)
                Catch ex As Exception
                    msh.lErrorMessage = "An error occured during initial triangulation. Message: " & ex.Message
                    SetStatus(msh, 1, StatusEnum.Canceled)
                End Try
            Else 'msh.lInputShapes.Count = 0

                ' With no shapes, a box grown by 5% of its diagonal encloses all input points.
                ' Example: a 30 × 40 box has diagonal 50, so each side moves out by 2.5.
                Dim tempVerts As New List(Of Vertex)({})
                Dim bx1 As BoundingBox = msh.lBoundingBox.Clone
                Box.Inflate(bx1, bx1.Diagonal * 0.05)
                For Each pnt As Vector2d In CType(bx1, BoxAligned).GetPoints(False)
                    Dim v As New Vertex(msh)
                    Vector2d.Assign(pnt, v)
                    inputVertices.Add(v, False)
                    tempVerts.Add(v, False)
                Next

                For Each pnt As Vector2d In msh.lInputPoints
                    Dim v As New Vertex(msh)
                    Vector2d.Assign(pnt, v)
                    inputVertices.Add(v, False)
                    If msh.lStatus = StatusEnum.Canceled Then Return
                Next
                msh.verticesIn.AddRange(inputVertices)

                SetStatus(msh, 0.5, msh.lStatus)
                Try
                    Triangulation1(msh, inputVertices)
                    If msh.lStatus = StatusEnum.Canceled Then Return

                    ' Every triangle touching a temporary corner is removed; the inner loop
                    ' repeats until that corner has no triangles left.
                    For Each v As Vertex In tempVerts
                        Dim elemSet = v.Elements
                        Do While elemSet.Count > 0
                            Element3.Disassociate(elemSet(0), Nothing)
                            If msh.lStatus = StatusEnum.Canceled Then Return
                        Loop
                    Next

                    ' The temporary corners leave verticesIn, so only the input points remain
                    ' there.
                    msh.verticesIn.RemoveRange(tempVerts)

                Catch ex As Exception
                    msh.lErrorMessage = "An error occured during initial triangulation. Message: " & ex.Message
                    SetStatus(msh, 1, StatusEnum.Canceled)

                End Try
            End If
        End Sub
        ''' <summary>
        ''' Entry point. With ShowMeshingDialog set, the debug dialog hosts the run through the
        ''' private FindMesh overload. Otherwise the status dialog hosts it, with its button wired
        ''' to CancelUI only while the dialog is shown. If the status dialog is suppressed,
        ''' FindMeshInternal runs directly and its exceptions are not caught here.
        ''' </summary>
        Public Shared Sub FindMesh(ByVal msh As Mesh)
            If msh.lShowMeshingDialog Then
                msh.debugDialog = New MeshingDebugDialog
                msh.debugDialog.ShowDialog(msh.lDialogOwner, msh, AddressOf FindMesh, New Object() {msh})
            Else
                If Not msh.lSupressStatusDialog Then
                    msh.statusDlg = New StatusDialog
                    AddHandler msh.statusDlg.ButtonClick, AddressOf msh.StatusMonitor_CancelButtonClick
                    msh.statusDlg.ShowDialog(msh.lDialogOwner, AddressOf FindMesh, New Object() {msh})
                    RemoveHandler msh.statusDlg.ButtonClick, AddressOf msh.StatusMonitor_CancelButtonClick
                Else
                    FindMeshInternal(msh)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Dialog callback. It runs the pipeline and turns any exception into Canceled. With a
        ''' debugger attached, the details go to the debug dialog, which is opened first if needed;
        ''' otherwise only a generic message is stored. lStatus is set directly, bypassing
        ''' SetStatus.
        ''' </summary>
        Private Shared Sub FindMesh(ByVal ss As MeshingDebugDialog, ByVal args As Object)
            Dim msh As Mesh = args(0)
            Dim msg As String
            Try
                FindMeshInternal(msh)
            Catch ex As System.Exception
                If System.Diagnostics.Debugger.IsAttached Then
                    msg = "An error occurred" & vbLf &
                     "Exception Message: " & ex.Message & vbLf & vbLf &
                     "Stack Trace" & vbLf & ex.StackTrace
                    If msh.lShowMeshingDialog Then
                        msh.debugDialog.Pause(msg)
                    Else
                        msh.debugDialog = New MeshingDebugDialog
                        msh.debugDialog.Show(msh.lDialogOwner, msh)
                        msh.debugDialog.IsMeshingPaused = True
                        msh.debugDialog.RefreshElements(Nothing, Nothing, Nothing, Nothing, Nothing, msg)
                    End If
                Else
                    msh.lErrorMessage = "An error occurred during meshing that caused the operation to crash. This is usually the result of trying to create too fine a mesh."
                End If
                msh.lStatus = StatusEnum.Canceled
            End Try
        End Sub
        ''' <summary>
        ''' The same exception handling for runs hosted by the status dialog.
        ''' </summary>
        Private Shared Sub FindMesh(ByVal ss As StatusDialog, ByVal args As Object)
            Dim msh As Mesh = args(0)
            Dim msg As String
            Try
                FindMeshInternal(msh)
            Catch ex As System.Exception
                If System.Diagnostics.Debugger.IsAttached Then
                    msg = "An error occurred" & vbLf &
                     "Exception Message: " & ex.Message & vbLf & vbLf &
                     "Stack Trace" & vbLf & ex.StackTrace
                    If msh.lShowMeshingDialog Then
                        msh.debugDialog.Pause(msg)
                    Else
                        msh.debugDialog = New MeshingDebugDialog
                        msh.debugDialog.Show(msh.lDialogOwner, msh)
                        msh.debugDialog.IsMeshingPaused = True
                        msh.debugDialog.RefreshElements(Nothing, Nothing, Nothing, Nothing, Nothing, msg)
                    End If
                Else
                    msh.lErrorMessage = "An error occurred during meshing that caused the operation to crash. This is usually the result of trying to create too fine a mesh."
                End If
                msh.lStatus = StatusEnum.Canceled
            End Try
        End Sub
        ''' <summary>
        ''' Runs the stages in order. Any stage can leave lStatus at Canceled, and each such exit
        ''' jumps to RestoreTranslation, so shapes, points and the bounding box are moved back by
        ''' exactly the amount they were moved.
        ''' </summary>
        Private Shared Sub FindMeshInternal(ByVal msh As Mesh)

            'Initialize
            Dim startTime As DateTime = DateTime.Now

            msh.Clear()

            SetStatus(msh, 0, StatusEnum.Initializing)

            If msh.lInputShapes.Count > 0 Then
                BoundingBox.CalculateExtents(msh.lBoundingBox, False, msh.lInputShapes)
            End If

            If msh.lInputPoints.Count > 0 Then
                BoundingBox.CalculateExtents(msh.lBoundingBox, msh.lInputShapes.Count > 0, msh.lInputPoints)
            End If

            ' Tolerances scale with TargetSize. Example: TargetSize 2 gives EPS 2e-8,
            ' EPSMergeToShape 0.02 and minEdgeLength 0.2; with a target area of 2, minElementArea
            ' is 0.2.
            msh.EPS = msh.lTargetSize * factorEPS
            msh.EPSMergeToShape = msh.lTargetSize * factorMergeToShape
            msh.minEdgeLength = 0.1 * msh.lTargetSize
            msh.minElementArea = 0.1 * msh.lTargetArea

            Dim boundsCenterInv As Vector2d = -CType(msh.lBoundingBox, BoxAligned).GetCenter
            ' Geometry moves to the origin when the box centre lies more than 1000 target sizes
            ' away, keeping coordinates small next to tolerances scaled from TargetSize. Example:
            ' with TargetSize 2 and centre (5000, 0), 5000 exceeds 2000, so everything shifts by
            ' (-5000, 0).
            Dim translationReqd As Boolean = VectorBase.Magnitude(boundsCenterInv) > (1000 * msh.lTargetSize)

            Dim translationNeededForShapes As Boolean
            Dim translationNeededForPoints As Boolean
            Dim coarseningNeeded As Boolean

            If translationReqd Then
                'translate bounding box
                Vector2d.Translate(msh.lBoundingBox.Location, boundsCenterInv)
                translationNeededForShapes = True
            End If

            'reinitialize static members of shape
            Edge.handleNext = 0
            Element.handleNext = 0
            Vertex.handleNext = 0

            If msh.lInputShapes.Count > 0 Then
                'Check input shape geometry
                ValidateInputShapes(msh)
                ' boundsCenterInv is negated before jumping, so RestoreTranslation moves back by
                ' the box centre. Shapes have not been shifted yet, and coarseningNeeded is still
                ' False.
                If msh.lStatus = StatusEnum.Canceled Then boundsCenterInv *= -1 : GoTo RestoreTranslation

                'translate input shapes
                For Each s As Shape In msh.lInputShapes
                    ' CoarsenPoints rebuilds each shape's working points and applies the shift
                    ' when translationReqd is set.
                    s.CoarsenPoints(boundsCenterInv, translationReqd)
                Next

                ' Records that shape points were shifted, so RestoreTranslation must shift them
                ' back.
                coarseningNeeded = translationReqd
                'Check coarsened shapes geometry
                ValidateCoarsenedShapes(msh)
                If msh.lStatus = StatusEnum.Canceled Then boundsCenterInv *= -1 : GoTo RestoreTranslation
            End If


            If translationReqd AndAlso msh.lInputPoints.Count > 0 Then
                'translate input points
                For Each p1 As Vector2d In msh.lInputPoints
                    Vector2d.Translate(p1, boundsCenterInv)
                Next

                translationNeededForPoints = True
            End If
            ' From here on, boundsCenterInv is the box centre, the vector that undoes the shift.
            boundsCenterInv *= -1


            FindInitialMesh(msh)



            If msh.lInputShapes.Count > 0 Then

                If msh.lStatus = StatusEnum.Canceled Then GoTo RestoreTranslation

                SetStatus(msh, 0, StatusEnum.Constraining)
                If msh.lShowMeshingDialog Then
                    msh.debugDialog.IsMeshingPaused = True
                    msh.debugDialog.RefreshElements(Nothing, Nothing, Nothing, Nothing, Nothing, "About to constrain.")
                End If

                ConstrainMeshToBoundaries(msh)


                ' Go through the element vector and delete elements arising from holes
                ' (i.e. internal region not belonging to any shape and not being a hole)
                Dim i As Integer = 0
                Dim outsideElementsPrevious As Long
                Dim parentShapeIsHole As Boolean
                If msh.lShowMeshingDialog Then
                    msh.debugDialog.IsMeshingPaused = True
                    msh.debugDialog.RefreshElements(Nothing, Nothing, Nothing, Nothing, Nothing, "About to remove holes.")
                End If

                ' Every remaining triangle has a parent shape, since ConstrainMeshToBoundaries
                ' removed the rest. Triangles whose shape is a hole are removed, and the index
                ' advances only past kept ones.
                Do While i < msh.lElements3.Count
                    Dim e As Element3 = msh.lElements3(i)
                    outsideElementsPrevious = msh.lElements3.Count
                    parentShapeIsHole = e.ParentShape.IsHole
                    If msh.lShowMeshingDialog AndAlso parentShapeIsHole Then msh.debugDialog.RefreshElements(e, Nothing, Nothing, Nothing, Nothing, "Parent shape is hole.")
                    If e.ParentShape.IsHole Then
                        Element3.Disassociate(e, Nothing)
                    Else
                        i += 1
                    End If
                    If msh.lShowMeshingDialog AndAlso parentShapeIsHole Then
                        If outsideElementsPrevious - msh.lElements3.Count > 100 Then msh.debugDialog.IsMeshingPaused = True
                        msh.debugDialog.RefreshElements(Nothing, Nothing, Nothing, Nothing, Nothing, "Elements deleted.")
                    End If


                Loop



            End If

            ' minFaceArea starts at the target area, so the smallest area used is at most that.
            ' Example: meshed area 100 and smallest element 0.5 give maxElements = CLng(200) × 5 =
            ' 1000.
            Dim minFaceArea As Double = msh.lTargetArea
            For Each e As Element3 In msh.lElements3
                msh.lAreaMeshed += e.Area
                minFaceArea = Math.Min(minFaceArea, e.Area)
            Next
            msh.maxElements = CLng(msh.lAreaMeshed / minFaceArea) * 5

            If msh.lStatus <> StatusEnum.Canceled Then

                'Perform refinement 
                If msh.lInputShapes.Count > 0 AndAlso msh.lRefinementMode <> RefinementModeEnum.None Then
                    'Perform refinement for shape boundaries (Delaunay triangulation)
                    SetStatus(msh, 0, StatusEnum.RefiningBoundaries)
                    ' Boundary edges queued while constraining are split before interior quality
                    ' refinement starts.
                    RefineEncroachedEdges(msh)
                    If msh.lStatus = StatusEnum.Canceled Then GoTo RestoreTranslation


                    'Perform refinement for shape interiors (Ruppert triangulation)
                    SetStatus(msh, 0, StatusEnum.RefiningInterior)
                    ' Queues every current triangle that breaks the quality or size rules;
                    ' triangles created later are checked as they are confirmed.
                    FindMisshapedElements(msh)
                    If msh.lStatus = StatusEnum.Canceled Then GoTo RestoreTranslation
                    RefineMisshapedElements(msh)
                    If msh.lStatus = StatusEnum.Canceled Then GoTo RestoreTranslation

                End If

                'Create four-node elements
                If msh.lCreateFourNodeElements Then
                    ' Runs with or without refinement, whenever CreateFourNodeElements is set.
                    SetStatus(msh, 0, StatusEnum.CreatingFourNodeElements)
                    Create4NodeElements(msh)
                    If msh.lStatus = StatusEnum.Canceled Then GoTo RestoreTranslation
                End If

                ' Remaining triangles are appended to lElementsFinal and the working list is
                ' cleared; from Done on, the element properties read lElementsFinal.
                For Each el As Element3 In msh.lElements3
                    msh.lElementsFinal.Add(el, False)
                Next
                msh.lElements3.Clear()

                If translationReqd Then
                    ' Element.Translate shifts each shared vertex once, thanks to its isTranslated
                    ' flag.
                    For Each el As Element In msh.lElementsFinal
                        Element.Translate(el, boundsCenterInv)
                    Next
                End If

                SetStatus(msh, 0, StatusEnum.Done)
                ' Locking the vertices makes Vertex.OnValidating cancel later coordinate edits.
                msh.lVerticesLocked = True
            End If

RestoreTranslation:
            ' Undoes whatever was shifted; each flag tells which group moved, so a run cancelled
            ' early restores only what it changed.
            If translationReqd Then
                'reset the bounding box
                If translationNeededForShapes Then Vector2d.Translate(msh.lBoundingBox.Location, boundsCenterInv)

                If coarseningNeeded Then
                    For Each s As Shape In msh.lInputShapes
                        s.TranslatePoints(boundsCenterInv)
                    Next
                End If

                If translationNeededForPoints Then
                    For Each p1 As Vector2d In msh.lInputPoints
                        Vector2d.Translate(p1, boundsCenterInv)
                    Next
                End If
            End If

            ' Duration covers the whole run, whether it finished or was cancelled.
            msh.lDuration = CInt((DateTime.Now - startTime).TotalMilliseconds)

        End Sub
        Private Shared Sub FindMisshapedElements(ByVal msh As Mesh)
            For Each e As Element3 In msh.lElements3
                QueueIfMisshaped(msh, e)
                If msh.lStatus = StatusEnum.Canceled Then Exit Sub
            Next
        End Sub
        Private Shared Function IsVertexWithinMesh(ByVal msh As Mesh, ByVal v As Vertex) As Boolean
            For Each el As Element3 In msh.lElements3
                If Element3.ContainsVertex(el, v) Then
                    Return True
                End If
            Next
            Return False
        End Function
        ''' <summary>
        ''' Decides whether triangle e needs a vertex at its circumcentre, queues it if so, and
        ''' returns whether it was queued. Beyond maxElements it stops queuing without cancelling. A
        ''' triangle larger than the whole meshed area cancels the run, and triangles under
        ''' minElementArea are never queued. Otherwise, the smaller the minimum angle, the smaller a
        ''' triangle can be and still count as bad: MinAngle &lt; 0.15 above 1% of the target area,
        ''' &lt; 0.3 above 5%, &lt; 0.4 above 10%.
        ''' </summary>
        Private Shared Function QueueIfMisshaped(ByVal msh As Mesh, ByVal e As Element3) As Boolean
            If msh.lElements3.Count > msh.maxElements Then
                msh.lErrorMessage = "Meshing refinement discontinued because the element count (" & msh.lElements3.Count.ToString & ") exceeded the limit (" & msh.maxElements.ToString & ")." & vbLf
                Return False
            End If
            If e.Area > msh.lAreaMeshed Then
                msh.lErrorMessage = "Meshing failed because the specified meshing parameters led to an error in the algorithm. Single element area (" & e.Area.ToString(Math1.NumberFormat(e.Area)) & ") > mesh total area (" & msh.lAreaMeshed.ToString(Math1.NumberFormat(msh.lAreaMeshed)) & ")." & vbLf
                SetStatus(msh, 1, StatusEnum.Canceled)
                Return False
            End If
            If e.Area < msh.minElementArea Then
                msh.lErrorMessage = "Small element(s) not refined." & vbLf
                Return False
            End If
            If (e.MinAngle < 0.15) AndAlso e.Area > factorMergeToShape * msh.lTargetArea Then 'bad triangle
                msh.misshapedElements.Enqueue(e)
                Return True
            End If
            If (e.MinAngle < 0.3) AndAlso e.Area > 0.05 * msh.lTargetArea Then 'bad triangle
                msh.misshapedElements.Enqueue(e)
                Return True
            End If
            If (e.MinAngle < 0.4) AndAlso e.Area > 0.1 * msh.lTargetArea Then 'bad triangle
                msh.misshapedElements.Enqueue(e)
                Return True
            End If

            ' Finally, a triangle larger than the target area is queued; in NearPoints mode only
            ' if it is close to an input vertex. Example: with target area 2 (minElementArea 0.2),
            ' a triangle of area 0.5 and MinAngle 0.35 fails the first two angle rules but meets
            ' the third, 0.35 < 0.4 with 0.5 > 0.2, so it is queued.
            If (e.Area > msh.lTargetArea) AndAlso
               (msh.lRefinementMode <> RefinementModeEnum.NearPoints OrElse Element3.IsCloseTo(e, msh.verticesIn)) Then
                msh.misshapedElements.Enqueue(e)
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Splits queued boundary edges at their midpoint until the queue is empty. Two new
        ''' boundary edges join each endpoint to the midpoint vertex, and the triangles disturbed on
        ''' each adjacent side are removed and rebuilt around the midpoint. Triangles confirmed
        ''' meanwhile can queue more edges through CheckAndConfirmElement, so one call can cascade.
        ''' An edge with no adjacent triangle is dropped without change.
        ''' </summary>
        Private Shared Sub RefineEncroachedEdges(ByVal msh As Mesh)

            Dim e1, e2, e3 As Element3
            Dim ed1, ed2 As Edge
            Dim unboundedLeft As New List(Of Vertex)({})
            Dim unboundedRight As New List(Of Vertex)({})
            Dim boundedLeft As New List(Of Vertex)({})
            Dim parentShape2 As Shape
            Dim v1, v2 As Vertex

            Do While msh.encroachedEdges.Count > 0
                ed1 = msh.encroachedEdges.Dequeue

                If Not ed1.IsBoundary Then Throw New Exception("Only boundary edges are allowed to be refined if encroached.")

                If msh.lShowMeshingDialog Then
                    msh.debugDialog.RefreshElements(Nothing, Nothing, Nothing, Nothing, ed1, "Refine Edge: " & ed1.ToString & " - 0")
                End If

                e1 = Edge.GetElement(ed1, 0)
                e2 = Edge.GetElement(ed1, 1)

                If Not (e1 Is Nothing AndAlso e2 Is Nothing) Then
                    v1 = Edge.GetVertex(ed1, 0)
                    v2 = Edge.GetVertex(ed1, 1)
                    Dim midPointVertex As New Vertex(msh)

                    Vector2d.Assign(ed1.Midpoint, midPointVertex)

                    ' Clearing the flag lets Edge.RemoveElement unlink the old edge once both of
                    ' its triangles are gone.
                    ed1.IsBoundary = False

                    ed2 = New Edge
                    ed2.IsBoundary = True
                    ed2.ParentMesh = msh
                    Edge.SetVertices(ed2, v1, midPointVertex)

                    ed2 = New Edge
                    ed2.IsBoundary = True
                    ed2.ParentMesh = msh
                    Edge.SetVertices(ed2, v2, midPointVertex)

                    If Not e1 Is Nothing AndAlso Not e2 Is Nothing Then
                        ' Same shape on both sides: the vertices freed on both sides go into one
                        ' list, and a single Triangulation3 call fills the combined region.
                        If e1.ParentShape Is e2.ParentShape Then

                            ' Regardless which edge is actually encroached, the element with the shortest
                            ' edge gets precedence when the inserted vertex is re-triangulated. 

                            parentShape2 = e1.ParentShape

                            unboundedLeft.Clear()
                            unboundedLeft.Add(midPointVertex, False)

                            If msh.lShowMeshingDialog Then
                                msh.debugDialog.RefreshElements(e1, unboundedLeft, Nothing, parentShape2, ed1, "Refine Edge: " & ed1.ToString & " - 1")
                            End If

                            Element3.DisassociateContainedVertexRecursive(e1, midPointVertex, unboundedLeft, True, parentShape2)

                            If msh.lShowMeshingDialog Then
                                msh.debugDialog.RefreshElements(e2, unboundedLeft, Nothing, parentShape2, ed1, "Refine Edge: " & ed1.ToString & " - 2")
                            End If

                            Element3.DisassociateContainedVertexRecursive(e2, midPointVertex, unboundedLeft, True, parentShape2)

                            If msh.lShowMeshingDialog Then
                                msh.debugDialog.RefreshElements(Nothing, unboundedLeft, Nothing, parentShape2, ed1, "Refine Edge: " & ed1.ToString & " - 3")
                            End If

                            Triangulation3(msh, unboundedLeft, parentShape2)

                        Else
                            ' Different shapes on the two sides: each side is rebuilt on its own
                            ' around the midpoint and tagged with its own shape.
                            For k As Integer = 0 To 1

                                e3 = Edge.GetElement(ed1, k)
                                parentShape2 = e3.ParentShape

                                unboundedLeft.Clear()
                                unboundedLeft.Add(midPointVertex, False)

                                If msh.lShowMeshingDialog Then
                                    msh.debugDialog.RefreshElements(e3, unboundedLeft, Nothing, parentShape2, ed1, "Refine Edge: " & ed1.ToString & " - 4")
                                End If


                                Element3.DisassociateContainedVertexRecursive(e3, midPointVertex, unboundedLeft, True, parentShape2)

                                If msh.lShowMeshingDialog Then
                                    msh.debugDialog.RefreshElements(Nothing, unboundedLeft, Nothing, parentShape2, ed1, "Refine Edge: " & ed1.ToString & " - 5")
                                End If

                                Triangulation2(msh, midPointVertex, unboundedLeft, parentShape2)

                            Next k
                        End If
                    Else
                        ' Only one side has a triangle, so only that side is rebuilt.
                        If e1 Is Nothing Then
                            e3 = e2
                        Else
                            e3 = e1
                        End If

                        parentShape2 = e3.ParentShape

                        unboundedLeft.Clear()
                        unboundedLeft.Add(midPointVertex, False)

                        If msh.lShowMeshingDialog Then
                            msh.debugDialog.RefreshElements(e3, unboundedLeft, Nothing, parentShape2, ed1, "Refine Edge: " & ed1.ToString & " - 6")
                        End If


                        Element3.DisassociateContainedVertexRecursive(e3, midPointVertex, unboundedLeft, True, parentShape2)

                        If msh.lShowMeshingDialog Then
                            msh.debugDialog.RefreshElements(Nothing, unboundedLeft, Nothing, parentShape2, ed1, "Refine Edge: " & ed1.ToString & " - 7")
                        End If

                        Triangulation2(msh, midPointVertex, unboundedLeft, parentShape2)
                    End If

                End If

                If msh.lStatus = StatusEnum.Canceled Then Exit Sub
            Loop
        End Sub
        ''' <summary>
        ''' Works through the quality queue. Triangles that are no longer valid are skipped, since
        ''' earlier insertions can remove them. For each valid triangle, the circumcentre becomes a
        ''' candidate vertex. If it encroaches a boundary edge of that triangle longer than
        ''' minEdgeLength, those edges are split instead and the candidate is discarded. Otherwise
        ''' the candidate is inserted, its surroundings are retriangulated, and edges encroached by
        ''' the new triangles are split.
        ''' </summary>
        Private Shared Sub RefineMisshapedElements(ByVal msh As Mesh)
            Dim enqueue As Boolean
            Dim n As Integer = 0
            Do While msh.misshapedElements.Count > 0
                ' Progress is the share of triangles not waiting in the queue. Example: 400
                ' triangles with 100 queued give 0.75.
                SetStatus(msh, Math.Max(msh.lElements3.Count - msh.misshapedElements.Count, 0) / msh.lElements3.Count, msh.lStatus)
                Dim e As Element3 = msh.misshapedElements.Dequeue()

                If e.IsValid Then

                    Dim parentShape As Shape = e.ParentShape
                    Dim p As New Vertex(msh)
                    Vector2d.Assign(e.CenterCircumcircle, p)
                    If msh.lShowMeshingDialog Then
                        msh.debugDialog.RefreshElements(e, New Vertex() {p}, Nothing, parentShape, Nothing, "Refine element: " & e.ToString & " - 0")
                    End If

                    Dim ed As Edge
                    Dim i As Integer = 0
                    enqueue = False
                    Do While i <= e.VertexBound
                        ed = e.Edges(i)
                        ' ed(p) is Edge's default property: whether p lies inside the circle on
                        ' that edge as diameter.
                        If ed.IsBoundary AndAlso ed(p) AndAlso ed.Length > msh.minEdgeLength Then
                            enqueue = True
                            msh.encroachedEdges.Add(ed, True)
                        End If
                        i += 1
                    Loop

                    If enqueue Then
                        RefineEncroachedEdges(msh)
                    Else
                        Dim unboundedRight As New List(Of Vertex)({p})
                        If msh.lShowMeshingDialog Then
                            msh.debugDialog.RefreshElements(e, New Vertex() {p}, Nothing, parentShape, Nothing, "Refine element: " & e.ToString & " - 1")
                        End If

                        Element3.DisassociateContainedVertexRecursive(e, p, unboundedRight, True, parentShape)

                        If msh.lShowMeshingDialog Then
                            msh.debugDialog.RefreshElements(Nothing, New Vertex() {p}, unboundedRight, parentShape, Nothing, "Refine element: " & e.ToString & " - 2")
                        End If

                        Triangulation2(msh, p, unboundedRight, parentShape)

                        If msh.encroachedEdges.Count > 0 Then
                            RefineEncroachedEdges(msh)
                        End If
                    End If
                End If
                n += 1
                If msh.lStatus = StatusEnum.Canceled Then Exit Sub
            Loop
        End Sub
        ''' <summary>
        ''' Updates progress within the current phase, or moves to a new phase and sets its text.
        ''' Once the status is Canceled, phase changes are ignored, so no later stage can undo a
        ''' cancel; progress updates still reach the status dialog.
        ''' </summary>
        Private Shared Sub SetStatus(ByVal msh As Mesh, ByVal fractionComplete As Double, ByVal p As StatusEnum)
            If p = msh.lStatus Then
                If Not msh.statusDlg Is Nothing Then msh.statusDlg.SetProgress(fractionComplete)
            Else
                If msh.lStatus = StatusEnum.Canceled Then Return 'Meshing phase will always advance. If user cancels, don't change phase string.
                Dim oldPhase As StatusEnum = msh.lStatus
                msh.lStatus = p

                Select Case msh.lStatus
                    Case StatusEnum.Canceled
                        msh.lStatusText = "Canceling meshing operation..."
                    Case StatusEnum.NotBegun
                        msh.lStatusText = "Meshing has not begun"
                    Case StatusEnum.Initializing
                        msh.lStatusText = "Initializing mesh"
                    Case StatusEnum.ValidatingShapes
                        msh.lStatusText = "Validating shapes"
                    Case StatusEnum.RegularizingPoints
                        msh.lStatusText = "Adding regularizing points"
                    Case StatusEnum.InitialMesh
                        msh.lStatusText = "Finding initial mesh"
                    Case StatusEnum.Constraining
                        msh.lStatusText = "Constraining mesh to shape boundaries"
                    Case StatusEnum.RefiningBoundaries
                        msh.lStatusText = "Refining mesh boundaries"
                    Case StatusEnum.RefiningInterior
                        msh.lStatusText = "Refining mesh interior"
                    Case StatusEnum.CreatingFourNodeElements
                        msh.lStatusText = "Creating four-node elements"
                    Case StatusEnum.Done
                        msh.lStatusText = "Mesh done"
                    Case Else
                        msh.lStatusText = ""
                End Select

                If msh.lShowMeshingDialog AndAlso msh.lStatus <> StatusEnum.Canceled Then
                    ' The debug dialog pauses at the start of a run, and when the phase being left
                    ' matches its SkipStatus; the status dialog instead restarts its progress bar
                    ' with the new text.
                    If p = StatusEnum.Initializing OrElse msh.debugDialog.SkipStatus = oldPhase Then msh.debugDialog.IsMeshingPaused = True
                    msh.debugDialog.RefreshElements()
                Else
                    If Not msh.statusDlg Is Nothing Then
                        msh.statusDlg.StartProgress(msh.lStatusText, 1, "Cancel", Nothing)
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Insertion sort on one coordinate (Index 0 for x, 1 for y). It empties the input and
        ''' returns a new list through the ByRef parameter. Each vertex is placed before the first
        ''' one whose coordinate is not smaller, so ties come out in reverse arrival order. Example:
        ''' x values arriving as 3, 1, 2 come out as 1, 2, 3.
        ''' </summary>
        Private Shared Sub SortVertices(ByVal msh As Mesh, ByRef Vertices As List(Of Vertex), Optional ByRef Index As Integer = 0)

            Dim mem As Boolean
            Dim i As Integer
            Dim vert As Vertex
            Dim bufferVertices As New List(Of Vertex)({})
            Dim vert1 As Vertex

            Do While Vertices.Count > 0
                vert = Vertices.Dequeue
                If bufferVertices.Count = 0 Then
                    bufferVertices.Add(vert, False)
                Else
                    i = 0
                    mem = False
                    Do While i < bufferVertices.Count AndAlso Not mem
                        vert1 = bufferVertices(i)
                        If vert(Index) <= vert1(Index) Then
                            bufferVertices.Insert(i, vert, False)
                            mem = True
                        End If
                        i += 1
                    Loop
                    If Not mem Then 'if vert is the bigest vertex
                        bufferVertices.Add(vert, False)
                    End If
                End If
            Loop
            Vertices = bufferVertices
        End Sub

        Private Sub StatusMonitor_CancelButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
            CancelUI()
        End Sub
        ''' <summary>
        ''' Incremental Delaunay triangulation that consumes inputVertices until it is empty. For
        ''' each vertex, triangles are scanned from newest to oldest. The first one whose
        ''' circumcircle contains the vertex starts a recursive removal, after which Triangulation2
        ''' joins the vertex to the surrounding vertices. Triangles whose circle passes exactly
        ''' through the vertex record it as a cocircular point.
        ''' </summary>
        Private Shared Sub Triangulation1(ByVal msh As Mesh, ByRef inputVertices As List(Of Vertex))

            Dim tempVerts As New List(Of Vertex)({})

            Dim e1 As Element3
            Dim circleContainment As Element3.CircleContainsVertexEnum
            Dim emptyCircle1, keepFirstCircleInheritance As Boolean

            Dim v1, v3, v4 As Vertex


            SetStatus(msh, 0, StatusEnum.InitialMesh)
            Dim tot3 As Integer = inputVertices.Count
            Dim i As Integer = 0
            Do While inputVertices.Count > 0
                Dim v5 As Vertex = inputVertices.Dequeue
                Dim j As Integer = msh.lElements3.Count - 1

                'Set the empty circle flag and keep heredity flag to true
                emptyCircle1 = True
                keepFirstCircleInheritance = True

                'Test the new vertex against all circles in the mesh (in the inverse order for better performance)
                Dim vertsOnCircle As New List(Of Vertex)({})
                Do While j >= 0
                    e1 = msh.lElements3(j)
                    circleContainment = Element3.CircleContainsVertex(e1, v5)

                    If circleContainment = Element3.CircleContainsVertexEnum.InsideCircle Then
                        Element3.DisassociateContainedVertexRecursive(e1, v5, vertsOnCircle, keepFirstCircleInheritance, Nothing)

                        emptyCircle1 = False
                        ' Setting j to 0 ends the scan after the decrement below; one hit is
                        ' enough because the removal spreads recursively.
                        j = 0
                    ElseIf circleContainment = Element3.CircleContainsVertexEnum.OnCircle Then
                        Element3.AddPointOnCircle(e1, v5)
                        Vertex.AddOnElementsCircle(v5, e1)
                    End If
                    j -= 1
                Loop

                ' No circle contains the vertex, as with the first points. Every triangle it can
                ' form with two processed vertices is tried and kept only if no other processed
                ' vertex lies inside its circumcircle. This costs the cube of the processed count,
                ' but runs only while no existing circle contains the new vertex.
                If emptyCircle1 Then
                    For j1 As Integer = 0 To tempVerts.Count - 2
                        v3 = tempVerts(j1)
                        For k1 As Integer = j1 + 1 To tempVerts.Count - 1
                            e1 = New Element3
                            v4 = tempVerts(k1)
                            If Element3.ValidatePoints(e1, v5, v3, v4, msh) Then
                                emptyCircle1 = True
                                'The element fits the smallest point criterio
                                For i1 As Integer = 0 To tempVerts.Count - 1
                                    'Check if the current vertex falls within the new element circumcircle
                                    If j1 <> i1 AndAlso k1 <> i1 Then
                                        v1 = tempVerts(i1)
                                        circleContainment = Element3.CircleContainsVertex(e1, v1)

                                        If circleContainment = Element3.CircleContainsVertexEnum.InsideCircle Then
                                            emptyCircle1 = False
                                            Exit For
                                        ElseIf circleContainment = Element3.CircleContainsVertexEnum.OnCircle Then
                                            Element3.AddPointOnCircle(e1, v1)
                                        End If
                                    End If
                                Next i1

                                CheckAndConfirmElement(msh, emptyCircle1, e1, Nothing)

                            End If
                            If msh.lStatus = StatusEnum.Canceled Then Return
                        Next k1
                        If msh.lStatus = StatusEnum.Canceled Then Return
                    Next j1
                Else
                    'The vertex falls within a circumcircle. Thus, add it to all elements formed by that vertex and
                    'all other input vertices forming elements whose circumcircle does not intersect the new vertex.
                    'All other vertices are queued for the next iteration.

                    If msh.lShowMeshingDialog Then
                        msh.debugDialog.RefreshElements(Nothing, New Vertex() {v5}, vertsOnCircle, Nothing, Nothing, "Tri1: before Tri2")
                    End If

                    ' The flag, passed to the removal call above, decides whether Triangulation2
                    ' considers every processed vertex or only the vertices collected from the
                    ' removed triangles.
                    If keepFirstCircleInheritance Then
                        Triangulation2(msh, v5, tempVerts, Nothing)
                    Else
                        Triangulation2(msh, v5, vertsOnCircle, Nothing)
                    End If

                    If msh.lShowMeshingDialog Then
                        msh.debugDialog.RefreshElements(Nothing, New Vertex() {v5}, vertsOnCircle, Nothing, Nothing, "Tri1: after Tri2")
                    End If

                End If
                ' The vertex joins the processed set only after it has been triangulated, so it is
                ' never its own candidate partner.
                tempVerts.Add(v5, False)
                If msh.lStatus = StatusEnum.Canceled Then Return
                ' Progress in this phase runs from 0.5 to 1. Example: 100 vertices with 50 left
                ' give 0.5 × (2 - 0.5) = 0.75.
                SetStatus(msh, 0.5 * (2 - CSng(inputVertices.Count) / CSng(tot3)), StatusEnum.InitialMesh)
                i += 1
            Loop
        End Sub
        ''' <summary>
        ''' Forms triangles from the fixed vertex v0 and every pair of candidate vertices. A
        ''' triangle is kept if it passes ValidatePoints, has no other candidate inside its
        ''' circumcircle and passes CheckAndConfirmElement. Candidates are first sorted with
        ''' BasePointComparer relative to v0. Each pair scans every candidate, so cost grows with
        ''' the cube of the list length, and callers pass only the vertices around one insertion.
        ''' </summary>
        Private Shared Sub Triangulation2(ByVal msh As Mesh, ByVal v0 As Vertex, ByVal inputVertices As List(Of Vertex), ByVal parentShape As Shape)

            'This is the 2nd order algorithm.

            Dim comparer As New Vector2d.BasePointComparer
            comparer.BasePoint = v0
            inputVertices.SortStacked(comparer)

            Dim e1 As Element3
            Dim circleContainment As Element3.CircleContainsVertexEnum
            Dim emptyCircle1 As Boolean
            Dim v2, v3, v4 As Vertex
            Dim k2 As Integer

            For j1 As Integer = 0 To inputVertices.Count - 2
                v2 = inputVertices(j1)
                For k1 As Integer = j1 + 1 To inputVertices.Count - 1
                    e1 = New Element3
                    v3 = inputVertices(k1)

                    'Check if the two points form a valid element with the base vertex
                    If Element3.ValidatePoints(e1, v0, v2, v3, msh) Then

                        'Set the empty circle flag to true
                        emptyCircle1 = True

                        'The element fits the smallest point criterio

                        For k2 = 0 To inputVertices.Count - 1
                            'Check if the current vertex falls within the new element circumcircle
                            v4 = inputVertices(k2)
                            ' The pair's own vertices are skipped. A point exactly on the circle
                            ' is recorded rather than rejecting the triangle.
                            If v2 IsNot v4 AndAlso v3 IsNot v4 Then

                                circleContainment = Element3.CircleContainsVertex(e1, v4)
                                If circleContainment = Element3.CircleContainsVertexEnum.InsideCircle Then
                                    'The vertex is inside the circumcircle, thus make the new element invalid 
                                    emptyCircle1 = False
                                    Exit For 'Exit loop because the element is invalid
                                ElseIf circleContainment = Element3.CircleContainsVertexEnum.OnCircle Then
                                    Element3.AddPointOnCircle(e1, v4)
                                End If
                            End If
                        Next k2

                        CheckAndConfirmElement(msh, emptyCircle1, e1, parentShape)

                        If msh.lShowMeshingDialog AndAlso e1.IsConfirmed Then
                            msh.debugDialog.RefreshElements(e1, New Vertex() {v0}, inputVertices, Nothing, Nothing, "Tri2")
                        End If

                    End If
                    If msh.lStatus = StatusEnum.Canceled Then Return

                Next k1
                If msh.lStatus = StatusEnum.Canceled Then Return
            Next j1
        End Sub
        ''' <summary>
        ''' Tries every triple of the given vertices as a triangle, for regions that need not be
        ''' convex, such as each side of a recovered boundary segment. A triangle with an empty
        ''' circumcircle is confirmed only if none of its edges crosses an edge of a triangle
        ''' already attached to that edge's end vertex. That test keeps new triangles from
        ''' overlapping the mesh around the region.
        ''' </summary>
        Private Shared Sub Triangulation3(ByVal msh As Mesh, ByVal vertices As List(Of Vertex), ByVal parentShape As Shape)

            'This is the 3rd order algorithm.


            Dim vertProcessed1, vertProcessed2, vertProcessed3, vertProcessed4 As Vertex
            Dim e1 As Element3
            Dim circleContainment As Element3.CircleContainsVertexEnum
            Dim emptyCircle1, intersectsEdge As Boolean
            Dim k2 As Integer

            For j1 As Integer = 0 To vertices.Count - 3
                vertProcessed1 = vertices(j1)
                For k1 As Integer = j1 + 1 To vertices.Count - 2
                    vertProcessed2 = vertices(k1)
                    For l1 As Integer = k1 + 1 To vertices.Count - 1
                        e1 = New Element3
                        vertProcessed3 = vertices(l1)

                        'Check if three points form a valid element, that is if the element has reasonable angles
                        'and area


                        If Element3.ValidatePoints(e1, vertProcessed1, vertProcessed2, vertProcessed3, msh) Then
                            'Set the empty circle flag to true
                            emptyCircle1 = True

                            'The element fits the smallest point criterio

                            For k2 = 0 To vertices.Count - 1
                                'Check if the current vertex falls within the new element circumcircle
                                vertProcessed4 = vertices(k2)
                                ' The triple's own vertices are excluded from the empty-circle
                                ' test by index.
                                If j1 <> k2 AndAlso k1 <> k2 AndAlso l1 <> k2 Then

                                    circleContainment = Element3.CircleContainsVertex(e1, vertProcessed4)
                                    If circleContainment = Element3.CircleContainsVertexEnum.InsideCircle Then
                                        'The vertex is inside the circumcircle, thus make the new element invalid 
                                        emptyCircle1 = False
                                        Exit For 'Exit loop because the element is invalid
                                    ElseIf circleContainment = Element3.CircleContainsVertexEnum.OnCircle Then
                                        Element3.AddPointOnCircle(e1, vertProcessed4)
                                    End If
                                End If
                            Next k2

                            If emptyCircle1 Then

                                intersectsEdge = False
                                For i2 As Integer = 0 To e1.VertexBound
                                    'Check whether new element's edges are intersected by other mesh segments
                                    vertProcessed3 = e1.Vertices(i2)
                                    ' Edge i runs from vertex i to the next vertex, wrapping from
                                    ' the last vertex back to vertex 0.
                                    vertProcessed4 = e1.Vertices((i2 + 1) Mod (e1.VertexBound + 1))

                                    Dim el4 As Element3
                                    For j2 As Integer = 0 To vertProcessed4.Elements.Count - 1
                                        el4 = vertProcessed4.Elements(j2)
                                        intersectsEdge = Element3.EdgeIntersects(el4, vertProcessed3, vertProcessed4)
                                        If intersectsEdge Then Exit For 'The new element intersects with an existing element's edge
                                    Next j2
                                    If intersectsEdge Then Exit For 'The new element intersects with an existing element's edge
                                Next i2
                                If Not intersectsEdge Then
                                    'The new element intersects no elements, i.e. it's valid
                                    CheckAndConfirmElement(msh, emptyCircle1, e1, parentShape)
                                End If
                            End If
                        End If

                    Next l1

                Next k1

            Next j1
        End Sub
        ''' <summary>
        ''' Repeats the input validation on the coarsened Points, because dropping points can create
        ''' crossings, sharp corners or overlaps that the original outline did not have. Any finding
        ''' fills lInvalidShapes, sets the error message and cancels the run.
        ''' </summary>
        Private Shared Sub ValidateCoarsenedShapes(ByVal msh As Mesh)
            SetStatus(msh, 0, StatusEnum.ValidatingShapes)

            Dim i, numOfShapes As Integer
            Dim angleBetweenSegments As Double
            Dim invalidList As New List(Of InvalidShape)({})


            numOfShapes = msh.lInputShapes.Count
            For i0 As Integer = 0 To numOfShapes - 1
                SetStatus(msh, CSng(i0) / CSng(numOfShapes) * 0.5, StatusEnum.ValidatingShapes)
                Dim s As Shape = msh.lInputShapes(i0)
                With s
                    Dim vrts = .Points


                    If msh.lShowMeshingDialog Then
                        msh.debugDialog.RefreshElements(Nothing, Nothing, Nothing, Nothing, Nothing, "validating shape (after coarsening) " & i0.ToString & "/" & numOfShapes.ToString & "...")
                    End If

                    Dim p1, p2, p3, p4 As Vector2d
                    ' Checks pairs of non-adjacent segments. For the first segment, the last
                    ' segment is excluded because the two meet at the shared closing point.
                    ' Example: with 6 points (5 segments, last point equal to the first), segment
                    ' 0 is checked against segments 2 and 3, segment 1 against 3 and 4, and
                    ' segment 2 against 4.
                    For j0 As Integer = 0 To vrts.Count - 4
                        p1 = vrts(j0)
                        p2 = vrts(j0 + 1)

                        If j0 = 0 Then
                            i = vrts.Count - 3
                        Else
                            i = vrts.Count - 2
                        End If

                        For j1 As Integer = j0 + 2 To i
                            p3 = vrts(j1)
                            p4 = vrts(j1 + 1)

                            Dim v As Vector2d = Nothing
                            If Vector2d.Intersection(p1, p2, OnSegmentOptionEnum.IncludingEnds, p3, p4, OnSegmentOptionEnum.IncludingEnds, v, msh.EPS) = IntersectionResult.Point Then


                                invalidList.Add(New InvalidShape(s, InvalidShape.ErrorTypeEnum.IntersectingEdges, "After coarsening, a shape has intersecting edges.", New Vector2d() {p1, p2}, Nothing), False)
                                .isInvalid = True
                                Exit For
                            End If
                        Next  'j1 Each pair of non-adjascent points
                        If msh.lStatus = StatusEnum.Canceled Then Return
                    Next  'j0 Each pair of non-adjascent points

                    For j0 As Integer = 0 To vrts.Count - 2
                        p1 = vrts(j0)
                        p2 = vrts(j0 + 1)
                        ' The corner at the closing point pairs the last segment with the first,
                        ' using point 1 as the far end because the last point repeats point 0.
                        If j0 = vrts.Count - 2 Then
                            p3 = vrts(1)
                        Else
                            p3 = vrts(j0 + 2)
                        End If
                        angleBetweenSegments = Math.Abs(Vector2d.Angle(p1 - p2, p3 - p2))
                        ' Angles are in radians, as the conversion in the message shows, so 0.1 is
                        ' about 5.73°. Only one sharp corner is reported per shape.
                        If angleBetweenSegments < 0.1 Then
                            invalidList.Add(New InvalidShape(s, InvalidShape.ErrorTypeEnum.SmallAngle, "After coarsening, invalid angle (" & (angleBetweenSegments * 180 / Math.PI).ToString("0.00") & "°).", New Vector2d() {p1, p2, p3}, Nothing), False)
                            .isInvalid = True
                            Exit For
                        End If
                        If msh.lStatus = StatusEnum.Canceled Then Return
                    Next  'j0 Each pair of non-adjacent points

                End With 'Current shape


            Next  'i0 Each shape

            Dim v2 As Shape

            ' Pairs of still-valid shapes with equal priority are compared only when one bounding
            ' box contains the other. The first problem found for shape s ends its comparisons
            ' through SecondLoopEnd, and both shapes of the pair are marked invalid and reported.
            For i0 As Integer = 0 To numOfShapes - 2
                SetStatus(msh, CSng(i0) / CSng(numOfShapes) + 0.5, StatusEnum.ValidatingShapes)

                Dim s As Shape = msh.lInputShapes(i0)
                If msh.lShowMeshingDialog Then
                    msh.debugDialog.RefreshElements(Nothing, Nothing, Nothing, Nothing, Nothing, "validating shape(after coarsening) " & i0.ToString & "/" & numOfShapes.ToString & "...")
                End If

                If Not s.isInvalid Then
                    Dim sPts As ReadOnlyList(Of Vector2d) = s.Points

                    For j0 As Integer = i0 + 1 To numOfShapes - 1
                        v2 = msh.lInputShapes(j0)
                        If Not v2.isInvalid AndAlso s.Priority = v2.Priority Then

                            If Box.Contains(s.BoundingBox, v2.BoundingBox, True) OrElse Box.Contains(v2.BoundingBox, s.BoundingBox, True) Then
                                Dim v2Pts = v2.Points


                                If Vector2d.OverlappingShapes(sPts, v2Pts, msh.EPS) Then
                                    invalidList.Add(New InvalidShape(s, InvalidShape.ErrorTypeEnum.OverlappingShape, "After coarsening, overlaps completely the next shape.", sPts.ToArray(), v2), False)
                                    invalidList.Add(New InvalidShape(v2, InvalidShape.ErrorTypeEnum.OverlappingShape, "After coarsening, overlaps completely the previous shape.", v2Pts.ToArray(), s), False)
                                    s.isInvalid = True
                                    v2.isInvalid = True
                                    Exit For
                                End If

                                For j1 As Integer = 0 To sPts.Count - 2 'Check all edges for overlaps and all vertices
                                    For k1 As Integer = 0 To v2Pts.Count - 2
                                        If Vector2d.Intersection(sPts(j1), sPts(j1 + 1),
                                         OnSegmentOptionEnum.IncludingEnds, v2Pts(k1), v2Pts(k1 + 1), OnSegmentOptionEnum.IncludingEnds, Nothing, msh.EPS) = IntersectionResult.Point Then
                                            angleBetweenSegments = Math.Abs(Vector2d.Angle(sPts(j1 + 1) - sPts(j1), v2Pts(k1 + 1) - v2Pts(k1)))
                                            ' Folds the angle between the segment directions to at
                                            ' most π/2, so nearly opposite directions also count
                                            ' as sharp. Example: 3.1 becomes π - 3.1 ≈ 0.042,
                                            ' which is below 0.1.
                                            If angleBetweenSegments > Math.PI / 2 Then angleBetweenSegments = Math.PI - angleBetweenSegments
                                            If angleBetweenSegments < 0.1 Then
                                                invalidList.Add(New InvalidShape(s, InvalidShape.ErrorTypeEnum.SmallIntersectionAngle,
                                                 "After coarsening, intersects next shape at too sharp an angle (" &
                                                 (angleBetweenSegments * 180 / Math.PI).ToString("0.00") & "°)." _
                                                 , New Vector2d() {sPts(j1), sPts(j1 + 1)}, v2), False)
                                                invalidList.Add(New InvalidShape(v2, InvalidShape.ErrorTypeEnum.SmallIntersectionAngle,
                                                 "After coarsening, intersects previous shape at too sharp an angle (" &
                                                 (angleBetweenSegments * 180 / Math.PI).ToString("0.00") & "°)." _
                                                 , New Vector2d() {v2Pts(k1), v2Pts(k1 + 1)}, s), False)
                                                s.isInvalid = True
                                                v2.isInvalid = True
                                                GoTo SecondLoopEnd
                                            End If
                                        End If
                                        If msh.lStatus = StatusEnum.Canceled Then Return
                                    Next
                                Next

                                ' Overlapping edges count as an error only when
                                ' TreatOverlappingEdgeAsError is set.
                                If msh.lTreatOverlappingEdgeAsError Then
                                    For j1 As Integer = 0 To sPts.Count - 2 'Check all edges for overlaps and all vertices
                                        For k1 As Integer = 0 To v2Pts.Count - 2
                                            If Vector2d.Overlap(sPts(j1), sPts(j1 + 1), v2Pts(k1), v2Pts(k1 + 1), msh.EPS) Then

                                                invalidList.Add(New InvalidShape(s, InvalidShape.ErrorTypeEnum.OverlappingEdge,
                                                 "After coarsening, edge overlaps with the edge of the next shape." _
                                                 , New Vector2d() {sPts(j1), sPts(j1 + 1)}, v2), False)
                                                invalidList.Add(New InvalidShape(v2, InvalidShape.ErrorTypeEnum.OverlappingEdge,
                                                 "After coarsening, edge overlaps with the edge of the previous shape." _
                                                 , New Vector2d() {v2Pts(k1), v2Pts(k1 + 1)}, s), False)
                                                s.isInvalid = True
                                                v2.isInvalid = True
                                                GoTo SecondLoopEnd
                                            End If 'End Vector2d.Overlap(
                                            If msh.lStatus = StatusEnum.Canceled Then Return
                                        Next
                                    Next
                                End If

                            End If 'Overlap
                        End If
                    Next  'j0,
                End If
SecondLoopEnd:
            Next

            If invalidList.Count > 0 Then
                msh.lInvalidShapes = invalidList
                msh.lErrorMessage = "(" & invalidList.Count.ToString & ") invalid shapes."
                SetStatus(msh, 1, StatusEnum.Canceled)
                Exit Sub
            End If
        End Sub
        ''' <summary>
        ''' Checks the original fence points before coarsening, with the same rules as
        ''' ValidateCoarsenedShapes. There must be no crossing between non-adjacent segments and no
        ''' corner sharper than 0.1 rad. For nested shapes of equal priority there must be no
        ''' complete overlap, no crossing at under 0.1 rad and, optionally, no overlapping edge.
        ''' Findings are listed per shape, and any finding cancels the run.
        ''' </summary>
        Private Shared Sub ValidateInputShapes(ByVal msh As Mesh)
            SetStatus(msh, 0, StatusEnum.ValidatingShapes)

            Dim i, numOfShapes As Integer
            Dim angleBetweenSegments As Double
            Dim invalidList As New List(Of InvalidShape)({})


            numOfShapes = msh.lInputShapes.Count
            For i0 As Integer = 0 To numOfShapes - 1
                SetStatus(msh, CSng(i0) / CSng(numOfShapes) * 0.5, StatusEnum.ValidatingShapes)
                Dim s As Shape = msh.lInputShapes(i0)
                With s
                    Dim pts As Vector2d() = .inputFencePoints

                    If msh.lShowMeshingDialog Then
                        msh.debugDialog.RefreshElements(Nothing, Nothing, Nothing, Nothing, Nothing, "validating shape " & i0.ToString & "/" & numOfShapes.ToString & "...")
                    End If


                    For j0 As Integer = 0 To pts.Length - 4
                        Dim p1 As Vector2d = pts(j0)
                        Dim p2 As Vector2d = pts(j0 + 1)
                        Dim p3, p4 As Vector2d

                        Dim v As Vector2d = Nothing
                        If j0 = 0 Then
                            i = pts.Length - 3
                        Else
                            i = pts.Length - 2
                        End If

                        For j1 As Integer = j0 + 2 To i
                            p3 = pts(j1)
                            p4 = pts(j1 + 1)
                            v = Nothing
                            If Vector2d.Intersection(p1, p2, OnSegmentOptionEnum.IncludingEnds, p3, p4, OnSegmentOptionEnum.IncludingEnds, v, msh.EPS) = IntersectionResult.Point Then
                                invalidList.Add(New InvalidShape(s, InvalidShape.ErrorTypeEnum.IntersectingEdges, "A shape has intersecting edges.", New Vector2d() {p1, p2}, Nothing), False)
                                .isInvalid = True
                                Exit For
                            End If
                        Next  'j1 Each pair of non-adjascent points
                        If msh.lStatus = StatusEnum.Canceled Then
                            Return
                        End If
                    Next  'j0 Each pair of non-adjascent points


                    For j0 As Integer = 0 To pts.Length - 2
                        Dim p1 As Vector2d = pts(j0)
                        Dim p2 As Vector2d = pts(j0 + 1)
                        Dim p3 As Vector2d
                        If j0 = pts.Length - 2 Then
                            p3 = pts(1)
                        Else
                            p3 = pts(j0 + 2)
                        End If
                        angleBetweenSegments = Math.Abs(Vector2d.Angle(p1 - p2, p3 - p2))
                        If angleBetweenSegments < 0.1 Then
                            invalidList.Add(New InvalidShape(s, InvalidShape.ErrorTypeEnum.SmallAngle, "Invalid angle (" & (angleBetweenSegments * 180 / Math.PI).ToString("0.00") & "°).", New Vector2d() {p1, p2, p3}, Nothing), False)
                            .isInvalid = True
                            Exit For
                        End If
                        If msh.lStatus = StatusEnum.Canceled Then Return
                    Next  'j0 Each pair of non-adjacent points

                End With 'Current shape


            Next  'i0 Each shape

            Dim v2 As Shape

            For i0 As Integer = 0 To numOfShapes - 2
                SetStatus(msh, CSng(i0) / CSng(numOfShapes) + 0.5, StatusEnum.ValidatingShapes)

                Dim s As Shape = msh.lInputShapes(i0)
                If msh.lShowMeshingDialog Then
                    msh.debugDialog.RefreshElements(Nothing, Nothing, Nothing, Nothing, Nothing, "validating shape " & i0.ToString & "/" & numOfShapes.ToString & "...")
                End If

                If Not s.isInvalid Then
                    Dim sPts As Vector2d() = s.inputFencePoints

                    For j0 As Integer = i0 + 1 To numOfShapes - 1
                        v2 = msh.lInputShapes(j0)
                        If Not v2.isInvalid AndAlso s.Priority = v2.Priority Then
                            Dim bx2 As BoundingBox = v2.BoundingBox
                            If Box.Contains(s.BoundingBox, bx2, True) OrElse Box.Contains(bx2, s.BoundingBox, True) Then
                                Dim v2Pts As Vector2d() = v2.inputFencePoints


                                If Vector2d.OverlappingShapes(sPts, v2Pts, msh.EPS) Then
                                    invalidList.Add(New InvalidShape(s, InvalidShape.ErrorTypeEnum.OverlappingShape, "Overlaps completely the next shape.", sPts, v2), False)
                                    invalidList.Add(New InvalidShape(v2, InvalidShape.ErrorTypeEnum.OverlappingShape, "Overlaps completely the previous shape.", v2Pts, s), False)
                                    s.isInvalid = True
                                    v2.isInvalid = True
                                    Exit For
                                End If

                                For j1 As Integer = 0 To sPts.Length - 2 'Check all edges for overlaps and all vertices
                                    For k1 As Integer = 0 To v2Pts.Length - 2
                                        If Vector2d.Intersection(sPts(j1), sPts(j1 + 1),
                                         OnSegmentOptionEnum.IncludingEnds, v2Pts(k1), v2Pts(k1 + 1), OnSegmentOptionEnum.IncludingEnds, Nothing, msh.EPS) = IntersectionResult.Point Then
                                            angleBetweenSegments = Math.Abs(Vector2d.Angle(sPts(j1 + 1) - sPts(j1), v2Pts(k1 + 1) - v2Pts(k1)))
                                            If angleBetweenSegments > Math.PI / 2 Then angleBetweenSegments = Math.PI - angleBetweenSegments

                                            If angleBetweenSegments < 0.1 Then
                                                invalidList.Add(New InvalidShape(s, InvalidShape.ErrorTypeEnum.SmallIntersectionAngle,
                                                 "Intersects next shape at too sharp an angle (" &
                                                 (angleBetweenSegments * 180 / Math.PI).ToString("0.00") & "°)." _
                                                 , New Vector2d() {sPts(j1), sPts(j1 + 1)}, v2), False)
                                                invalidList.Add(New InvalidShape(v2, InvalidShape.ErrorTypeEnum.SmallIntersectionAngle,
                                                 "Intersects previous shape at too sharp an angle (" &
                                                 (angleBetweenSegments * 180 / Math.PI).ToString("0.00") & "°)." _
                                                 , New Vector2d() {v2Pts(k1), v2Pts(k1 + 1)}, s), False)
                                                s.isInvalid = True
                                                v2.isInvalid = True
                                                GoTo SecondLoopEnd
                                            End If
                                        End If
                                        If msh.lStatus = StatusEnum.Canceled Then Return
                                    Next
                                Next

                                If msh.lTreatOverlappingEdgeAsError Then
                                    For j1 As Integer = 0 To sPts.Length - 2 'Check all edges for overlaps
                                        For k1 As Integer = 0 To v2Pts.Length - 2
                                            If Vector2d.Overlap(sPts(j1), sPts(j1 + 1), v2Pts(k1), v2Pts(k1 + 1), msh.EPS) Then
                                                invalidList.Add(New InvalidShape(s, InvalidShape.ErrorTypeEnum.OverlappingEdge,
                                                 "Edge overlaps with the edge of the next shape." _
                                                 , New Vector2d() {sPts(j1), sPts(j1 + 1)}, v2), False)
                                                invalidList.Add(New InvalidShape(v2, InvalidShape.ErrorTypeEnum.OverlappingEdge,
                                                 "Edge overlaps with the edge of the previous shape." _
                                                 , New Vector2d() {v2Pts(k1), v2Pts(k1 + 1)}, s), False)
                                                s.isInvalid = True
                                                v2.isInvalid = True
                                                GoTo SecondLoopEnd
                                            End If
                                            If msh.lStatus = StatusEnum.Canceled Then Return
                                        Next
                                    Next
                                End If

                            End If
                        End If
                    Next  'j0,

                End If
SecondLoopEnd:
            Next

            If invalidList.Count > 0 Then
                msh.lInvalidShapes = invalidList
                msh.lErrorMessage = "(" & invalidList.Count.ToString & ") invalid shapes."
                SetStatus(msh, 1, StatusEnum.Canceled)
                Exit Sub
            End If
        End Sub

        ''' <summary>
        ''' Writes elements.txt and nodes.txt, tab-separated and overwriting existing files, for a
        ''' finished mesh; nothing is written when there are no final elements. Vertices are
        ''' numbered in the order they first appear in the element list. The element header always
        ''' names four node columns, so triangle rows carry three.
        ''' </summary>
        Public Shared Sub WriteConnectivityFiles(ByVal msh As Mesh, ByVal directoryPath As String)
            If msh.lElementsFinal.Count = 0 Then Exit Sub
            Dim j, digs As Integer
            Dim eFormat As String
            Dim elementsProcessed As Integer
            Dim nFormat As String
            Dim el As Element
            Dim NodeIndex, ElementIndex As Integer
            Dim elementList As System.IO.StreamWriter
            Dim nodeList As System.IO.StreamWriter
            Dim vertices As New List(Of Vertex)({})
            Dim vrt1 As Vertex

            ' connectivityName moves to "x" (collected) and then to "n…" (numbered), so each shared
            ' vertex is listed once.
            For Each el In msh.lElementsFinal
                For j = 0 To el.VertexBound
                    vrt1 = el.Vertices(j)
                    If vrt1.connectivityName <> "x" Then
                        vrt1.connectivityName = "x"
                        vertices.Add(vrt1, False)
                    End If
                Next
            Next

            'Get the number of digits to pad with zeros
            elementsProcessed = msh.lElementsFinal.Count
            ' Zero-padding width is the digit count of the total. Example: 250 elements give
            ' floor(log10 250) + 1 = 3 digits, format 000, names e001 to e250.
            digs = CInt(Math.Floor(Math.Log10(elementsProcessed)) + 1)
            eFormat = "0".PadLeft(digs, CChar("0"))
            elementsProcessed = vertices.Count
            digs = CInt(Math.Floor(Math.Log10(elementsProcessed)) + 1)
            nFormat = "0".PadLeft(digs, CChar("0"))

            elementList = New System.IO.StreamWriter(System.IO.Path.Combine(directoryPath, "elements.txt"), False)
            nodeList = New System.IO.StreamWriter(System.IO.Path.Combine(directoryPath, "nodes.txt"), False)
            nodeList.WriteLine("Node" & vbTab & "x" & vbTab & "y")
            elementList.Write("Element" & vbTab & "Node1" & vbTab & "Node2" & vbTab & "Node3" & vbTab & "Node4" & vbLf)

            NodeIndex = 1
            ElementIndex = 1

            For Each el In msh.lElementsFinal
                el.connectivityName = "e" & ElementIndex.ToString(eFormat)
                elementList.Write(el.connectivityName & vbTab)
                For j = 0 To el.VertexBound
                    vrt1 = el.Vertices(j)
                    If vrt1.connectivityName = "x" Then
                        vrt1.connectivityName = "n" & NodeIndex.ToString(nFormat)
                        ' Coordinates are written in scientific notation with an explicit sign.
                        nodeList.WriteLine(vrt1.connectivityName & vbTab &
                         vrt1(0).ToString("+0.0000000000000000E+000;-0.0000000000000000E+000") & vbTab &
                         vrt1(1).ToString("+0.0000000000000000E+000;-0.0000000000000000E+000"))
                        NodeIndex += 1
                    End If
                    elementList.Write(vrt1.connectivityName)
                    If j = el.VertexBound Then
                        elementList.Write(vbLf)
                    Else
                        elementList.Write(vbTab)
                    End If
                Next
                ElementIndex += 1
            Next
            elementList.Close()
            nodeList.Close()
        End Sub

#End Region

#Region "Events (0)"
#End Region

#Region "EventArgs (0)"
#End Region

#Region "Delegates (0)"
#End Region

    End Class
End Namespace
