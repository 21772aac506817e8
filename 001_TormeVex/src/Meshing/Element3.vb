Imports MainClassLibrary
Namespace Meshing
Partial Public Class Mesh
    Friend Class Element3
        Inherits Element
        Implements IComparable(Of Element3)
        Private lAngles(2) As Double
        Private lArea As Double
        Private lBeingModified As Boolean
        Private isDisassociated As Boolean
        Private isDisassociating As Boolean
        Private previouslyAssignedShape As Shape
        Private lCentroid As Vector2d
        Private lCenterOfCircumcircle As Vector2d
        Private lCircleRadius As Double
        Private lEncroachedEdge As Edge
        Private lEdges(2) As Edge
        Private lIsConfirmed As Boolean
        Private lMaxAngle As Double
        Private lMaxAngleIndex As Integer
        Private lMaxSide As Double
        Private lMinSide As Double
        Private lMinAngle As Double
        Private lPointsOnCircle As New List(Of Vertex)
        Private lSideLengths(2) As Double
        Private lVertices(2) As Vertex
        Public Overrides ReadOnly Property Area As Double
            Get
                If lIsConfirmed Then Return lArea
                Throw New Exception
            End Get
        End Property
        Default Public ReadOnly Property Angle(index As Integer) As Double
            Get
                If Not IsValid Then Throw New Exception
                Return lAngles(index)
            End Get
        End Property
        Public Overrides ReadOnly Property Centroid As Vector2d
            Get
                If IsConfirmed Then
                    ' The centroid is computed on first request. FindAreaCentroid also rewrites
                    ' lArea, with the same value ValidatePoints stored.
                    If lCentroid Is Nothing Then FindAreaCentroid(Me)
                    Return lCentroid
                Else
                    Throw New Exception("Not supposed to request Centroid without being confirmed.")
                End If
            End Get
        End Property
        Public ReadOnly Property CenterCircumcircle As Vector2d
            Get
                'returns center of circumcircle.

                If IsConfirmed Then
                    Return lCenterOfCircumcircle
                Else
                    Throw New Exception("Not supposed to request CenterCircumcircle without being confirmed.")
                End If
            End Get
        End Property
        Public ReadOnly Property CircleRadius As Double
            Get
                If IsConfirmed Then Return lCircleRadius
                Throw New Exception
            End Get
        End Property
        Public Overloads Function Equals(other As Element3) As Boolean
            'coded simple.
            If Me Is other Then
                Return True
            Else
                Return False
            End If
        End Function
        Public ReadOnly Property EncroachedEdge As Edge
            Get
                If IsConfirmed Then Return lEncroachedEdge
                Throw New Exception(Me.ToString & ". EncroachedEdge property not available until element IsConfirmed property is True.")
            End Get
        End Property
        Public ReadOnly Property Edges(index As Integer) As Edge
            Get
                If IsConfirmed Then Return lEdges(index)
                Throw New Exception("Not supposed to request Edges without being confirmed.")
            End Get
        End Property
        Public ReadOnly Property IsConfirmed As Boolean
            Get
                Return lIsConfirmed
            End Get
        End Property
        ''' <summary>
        ''' Obtain length of longest element side.
        ''' </summary>
        Public ReadOnly Property MaxSideLength As Double
            Get
                Return lMaxSide
            End Get
        End Property
        ''' <summary>
        ''' Obtain length of shortest element side.
        ''' </summary>
        Public ReadOnly Property MinSideLength As Double
            Get
                Return lMinSide
            End Get
        End Property
        Public ReadOnly Property MaxAngle As Double
            Get
                Return lMaxAngle
            End Get
        End Property
        Public ReadOnly Property MaxAngleIndex As Integer
            Get
                Return lMaxAngleIndex
            End Get
        End Property
        Public ReadOnly Property MinAngle As Double
            Get
                Return lMinAngle
            End Get
        End Property
        Public ReadOnly Property PointsOnCircle As List(Of Vertex)
            Get
                Return lPointsOnCircle
            End Get
        End Property
        Public ReadOnly Property SideLengths(index As Integer) As Double
            Get
                If Not IsValid Then Throw New Exception
                Return lSideLengths(index)
            End Get
        End Property
        Public Overrides ReadOnly Property VertexBound As Integer
            Get
                ' This is the upper array index, used as an inclusive loop bound, not the vertex
                ' count.
                Return 2
            End Get
        End Property
        Public Overrides ReadOnly Property Vertices(index As Integer) As Vertex
            Get
                If Not IsValid Then Throw New Exception("Not supposed to request Vertices without being valid.")
                Return lVertices(index)
            End Get
        End Property
        Public Shared Sub AddPointOnCircle(ByVal e As Element3, ByRef v As Vertex)
            'If point is a vertex of element, exclude from 
            'list of points on circle.
            If e.lVertices(0) Is v OrElse
                e.lVertices(1) Is v OrElse
                e.lVertices(2) Is v Then
                Exit Sub
            End If

            e.lPointsOnCircle.Add(v, True)
        End Sub
        Private Shared Sub AssignParentShape(ByVal e As Element3, ByRef s As Shape, ByVal adjoiningElements As List(Of Element3))
            'Add to collection of elements with an edge contained by ValidEdges

            If s Is e.previouslyAssignedShape Then Exit Sub
            'Important to include condition to avoid infinite looping.
            'When tested, issue arose with "Pipe" routine in which planar polygons with shape properties each had an edge on the same element3.

            e.previouslyAssignedShape = s

            ' Neighbours are queued only across edges whose parent shape is not s, so propagation
            ' stops at the shape's own edges.
            For Each ed In e.lEdges
                'for each edge in element not in valid edges
                If Not ed.ParentShapeIs(s) Then

                    Dim nextElement As Element3 = Edge.GetElementNot(ed, e)

                    If nextElement IsNot Nothing Then
                        adjoiningElements.Add(nextElement, False)
                    End If
                End If
            Next
            ' A shape replaces the current one only if its Priority is strictly higher, so with
            ' equal priorities the first assignment stays.
            If e.ParentShape Is Nothing Then
                e.lParentShape = s
            ElseIf e.ParentShape.Priority < s.Priority Then
                e.lParentShape = s
            End If

        End Sub
        Public Shared Sub AssignParentShapeRecursive(ByVal e As Element3, ByRef s As Shape)
            'Purpose. Designed as a process that will find the shape that determines the final mesh
            'resolution, through assigning shapes to elements that are either wholly or 
            'partly contained within the tentative shape.
            'Note. The order in which elements are assigned a parent shape is not the most
            ' significant contributor to achieving maximum possible uniformity of lengths of element sides.
            'Instead, assume e is an element with one edge being within a shape. If within the tesselation
            'all edges have an angle of 0 and/or 180 degrees, then in general the adjoining element will 
            'ultimately be assigned a lower priority shape than 3. To force the highest priority shape,
            'topologically closest to an edge or element corner, longest sides of elements that intersect 
            'the collection of valid edges should be split before other elements are addressed.

            ' The strategy is to keep the initial path-searching procedure straightforward. Then,
            'after the preliminary shape is found, subsequent encroached edges are iteratively
            'addressed. The result is that the computational effort found to be associated with the theory
            'of mesh elements typically braching out in expanding circles is avoided.

            Dim adjoiningElements As New List(Of Element3)(New Element3() {e})
            ' A work list replaces recursion, so a large mesh does not deepen the call stack.
            Do While adjoiningElements.Count > 0
                AssignParentShape(adjoiningElements.Pop, s, adjoiningElements)
            Loop
        End Sub
        Public Enum CircleContainsVertexEnum
            InsideCircle
            OnCircle
            OutsideCircle
        End Enum
        Public Shared Function CircleContainsVertex(ByVal e As Element3, ByRef checkVertex As Vertex) As CircleContainsVertexEnum
            'Return True if checkVertex is strictly within Circle.
            'Do not return true if distance from checkvertex to center is only equal
            'by rounding error from radius.

            Dim relDist As Double = e.lCircleRadius - Vector2d.Distance(e.lCenterOfCircumcircle, checkVertex)

            ' A distance within EPS of the radius is OnCircle, so Inside and Outside apply only
            ' beyond that tolerance.
            Select Case System.Math.Abs(relDist) < e.ParentMesh.EPS
                Case True
                    Return CircleContainsVertexEnum.OnCircle
            End Select

            Select Case relDist < 0

                Case True
                    Return CircleContainsVertexEnum.OutsideCircle
            End Select

            Select Case relDist > 0


                Case True
                    Return CircleContainsVertexEnum.InsideCircle
            End Select

        End Function
        Public Overloads Function CompareTo(other As Element3) As Integer Implements IComparable(Of Element3).CompareTo
            ' Elements are ordered by centroid, so both must be confirmed or Centroid throws.
            Return Centroid.CompareTo(other.Centroid)
        End Function
        Public Shared Function Confirm(ByVal e As Element3) As Boolean
            'Declares this element is a final element.

            If e.lIsValid AndAlso FindEdges(e) Then
                'make current element an "Element3" (keeps records of elements organized).
                e.ParentMesh.lElements3.Add(e, False)

                'now the element becomes a final element3.
                e.lIsConfirmed = True
                Return True
            End If
            Return False
        End Function
        Public Shared Function ContainsVertex(ByVal e As Element3, ByRef v As Vector2d) As Boolean
            'Returns true if point is within or on the element3.

            Dim i As Integer = 0
            Dim vectEdge As Vector2d = CType(e.lVertices(i), Vector2d) - v
            Do While i <= 2
                Dim vectEctn As Vector2d = Vector2d.UnitVector(e.lVertices((i + 1) Mod 3) - v)

                ' For counter-clockwise vertices, a point inside or on the triangle gives a
                ' non-negative cross product of (vertex i − v) and (vertex i+1 − v) for every
                ' side. The sqrt(EPS) margin keeps points lying on a side counted as contained.
                Select Case (CType(vectEdge, Vector2d)(0) * vectEctn(1)) - (vectEdge(1) * vectEctn(0)) < -Math.Sqrt(e.lParentMesh.EPS)
                    Case True
                        Return False
                End Select
                i += 1
                vectEdge = vectEctn
            Loop
            Return True
        End Function
        Public Shared Sub Disassociate(ByVal e As Element3, Optional ByRef verticesCollection As List(Of Vertex) = Nothing)
            'Note. When this routine is called, no element within Element3s collection
            'may have maximum side length greater than e.ParentMesh.MaxSide.

            e.isDisassociating = True
            'NOTE for a Mesh with 200 elements, this block of code was
            'run 5012 times at about the half-way point of execution
            'of the tesselation process. Time to run 5012 times,
            'was several times longer than the total time to run 
            'FindTesselation.

            'Disassociate element from vertices within element and on element's circle.

            For i As Integer = 0 To 2
                ' Only slots that hold an edge are cleared. An element that was validated but
                ' never confirmed has no edges, so its vertex slots are left as they are.
                If e.lEdges(i) IsNot Nothing Then

                    Edge.RemoveElement(e.lEdges(i), e)

                    'temporarily confirmed element collection storage.
                    If verticesCollection IsNot Nothing Then
                        verticesCollection.Add(e.lVertices(i), True)

                    End If

                    Vertex.RemoveElement(e.lVertices(i), e)
                    e.lEdges(i) = Nothing
                    e.lVertices(i) = Nothing
                End If
            Next

            ' Emptying the list removes e from each vertex's OnElementsCircle, undoing
            ' UpdatePointsOnCircle.
            Do While e.PointsOnCircle.Count > 0
                Dim v = e.PointsOnCircle.Dequeue()
                v.OnElementsCircle.Remove(e)
            Loop


            e.lEncroachedEdge = Nothing
            e.lIsValid = False
            e.lIsConfirmed = False
            e.ParentMesh.lElements3.Remove(e)
            e.isDisassociating = False
            e.isDisassociated = True
        End Sub
        Public Shared Sub DisassociateContainedVertexRecursive(ByVal e As Element3, ByRef v As Vertex, ByRef vertices As List(Of Vertex), Optional ByRef isEmptyElement As Boolean = True, Optional ByRef ps As Shape = Nothing)
            'Disassociate element and recurse to all associated elements whose circle contain the vertex.

            If e.lBeingModified Then Exit Sub
            e.lBeingModified = True

            ' Neighbours are visited before e is disassociated. Disassociate clears lEdges and
            ' detaches e from its edges, after which GetElementNot could no longer find them.
            For Each ed In e.lEdges
                If ed Is Nothing Then Continue For

                Dim ne = Edge.GetElementNot(ed, e)
                If ne Is Nothing Then Continue For

                'The next tests block elements from disassociation
                'if there is a different parent shape for e
                'and ne than ps.
                If ps Is Nothing OrElse ne.ParentShape Is ps Then
                    If CircleContainsVertex(ne, v) = CircleContainsVertexEnum.InsideCircle Then DisassociateContainedVertexRecursive(ne, v, vertices, isEmptyElement, ps)
                End If
            Next

            'Disassociate e.

            Select Case ps Is Nothing Or e.ParentShape Is ps
                Case True


                    'check if e is empty element (contains no vertices).

                    If isEmptyElement Then
                        ' isEmptyElement is passed ByRef through every level. It ends False once
                        ' any disassociated element holds v inside or on it.
                        If ContainsVertex(e, v) Then isEmptyElement = False
                    End If

                    Disassociate(e, vertices)
            End Select
        End Sub
        Public Shared Sub DisassociateIntersectingRecursive(ByVal e As Element3, ByRef ve1 As Vertex, ByRef ve2 As Vertex, _
            ByRef directionVector As Vector2d, ByRef leftVerts As List(Of Vertex), ByRef rightVerts As List(Of Vertex))

            If e.lBeingModified Then Exit Sub
            e.lBeingModified = True

            For Each ed In e.lEdges
                Dim ne = Edge.GetElementNot(ed, e)

                'If there is an element associated with the edge and the edge
                'is intersected by the polygon, then recurse to the element associated with the edge.
                If ne IsNot Nothing AndAlso Element3.EdgeIntersects(ne, ve1, ve2) Then DisassociateIntersectingRecursive(ne, ve1, ve2, directionVector, leftVerts, rightVerts)
            Next

            'Disassociate e.

            Dim vList As New List(Of Vertex)
            Disassociate(e, vList)

            Dim vect As Vector2d
            For Each v In vList
                vect = CType(v, Vector2d) - ve1

                ' A positive cross product of directionVector with v − ve1 puts v on the left;
                ' zero, meaning on the line, goes right. Direction (1,0) with offset (0,1) gives
                ' 1, so that vertex goes left.
                Select Case (directionVector(0) * vect(1)) - (directionVector(1) * vect(0)) > 0
                    Case True
                        leftVerts.Add(v, True)
                    Case False
                        rightVerts.Add(v, True)
                End Select
            Next
            e.lBeingModified = False
        End Sub
        Public Shared Function EdgeIntersects(ByVal e As Element3, ByRef v1 As Vertex, ByRef v2 As Vertex) As Boolean
            'Return true if active element is intersected by edges ve1-ve2, disregarding the common edge if it exists.

            If Not e.IsValid Then Throw New Exception("Element.EdgeIntersects: Element is supposed to be valid.")

            Dim ed As Edge = Vertex.FormsEdge(v1, v2)

            Dim p As Integer
            Do While p < 3
                Dim vt1 As Vertex = e.lVertices(p Mod 3)
                Dim vt2 As Vertex = e.lVertices((p + 1) Mod 3)

                ' When v1-v2 is already a mesh edge, sides of e that share a vertex with it are
                ' skipped. Touching at those shared vertices therefore does not count as
                ' intersecting.
                If ed Is Nothing OrElse (ed.lVertices(0) IsNot vt1 AndAlso _
                    ed.lVertices(0) IsNot vt2 AndAlso ed.lVertices(1) IsNot vt1 AndAlso ed.lVertices(1) IsNot vt2) Then

                    ' End points are excluded, so a side that v1-v2 merely touches does not count as an
                    ' intersection.
                    If Vector2d.Intersection(v1, v2, OnSegmentOptionEnum.ExcludingEnds, _
                        vt1, vt2, OnSegmentOptionEnum.ExcludingEnds, Nothing, e.ParentMesh.EPS) = IntersectionResult.Point Then

                        Return True
                    End If
                End If

                p += 1
            Loop
            Return False
        End Function
        Private Shared Sub FindAreaCentroid(ByVal e As Element3)
            'Confirmation of positive triangle area deferred to seperate routine.

            Dim triangleArea, segmentArea, crossProduct As Double
            Dim totalArea As Double = 0
            Dim alphaGeoCentroidX As Double
            Dim alpha As Double = 0
            Dim alphaCentroidX As Double
            Dim beta As Double = 0
            Dim betaGeoCentroidY As Double
            Dim betaCentroidY As Double
            Dim Vert0X, Vert1X, Vert0Y, Vert1Y As Double
            Dim e1, e2 As Double

            For i As Integer = 0 To 2
                Dim V0 As Vector2d = e.lVertices(i Mod 3)
                Dim V1 As Vector2d = e.lVertices((i + 1) Mod 3)
                Vert0X = V0(0)
                Vert1X = V1(0)

                Vert0Y = V0(1)
                Vert1Y = V1(1)

                e2 = Vert0X - Vert1X
                e1 = Vert1Y - Vert0Y

                ' segmentArea is the rectangle between the side and y = 0, and crossProduct is the
                ' triangle above or below it. Their sum is the signed area under the side, (x0 −
                ' x1)(y0 + y1)/2.
                segmentArea = Vert0Y * e2
                crossProduct = e2 * e1 / 2
                triangleArea = segmentArea + crossProduct
                alphaGeoCentroidX = (Vert0X + Vert1X) / 2
                alphaCentroidX = ((2 * Vert1X) + Vert0X) / 3
                betaGeoCentroidY = Vert0Y / 2
                betaCentroidY = (Vert1Y + (2 * Vert0Y)) / 3

                alpha += (alphaGeoCentroidX * segmentArea) + (alphaCentroidX * crossProduct)
                beta += (betaGeoCentroidY * segmentArea) + (betaCentroidY * crossProduct)
                totalArea += triangleArea
            Next
            ' totalArea is the signed shoelace sum, positive for counter-clockwise vertices. alpha
            ' and beta are area-weighted first moments, so dividing by the area gives the
            ' centroid. (0,0),(1,0),(0,1) gives area 0.5 and centroid (1/3, 1/3).
            alpha /= totalArea
            beta /= totalArea

            'confirm a positive triangle area.
            If totalArea < 0 Then
                Throw New Exception("Element negative area. This is supposed to be avoided by 'ValidatePoints'.")
            Else
                e.lArea = totalArea
                e.lCentroid = New Vector2d(alpha, beta)
            End If

        End Sub
        Private Shared Sub FindCircumcircle(ByVal e As Element3)
            'CenterCircumcircle solved by elimination of ceX and ceY from two, two variable equations.

            Dim CenterCircumcircle As New Vector2d
            Dim v1 As Vector2d = e.lVertices(0)
            Dim v2 As Vector2d = e.lVertices(1)
            Dim v3 As Vector2d = e.lVertices(2)
            Dim ceX As Double
            ' ceX scales the perpendicular (-dy, dx) of side v1 to v2, measured from that side's
            ' midpoint, to reach the circumcentre. The denominator is twice the signed area, which
            ' ValidatePoints keeps away from zero. For (0,0),(2,0),(0,2): ceX = 2/4 = 0.5, so the
            ' centre is (1,1) and the radius is √2.
            ceX = 0.5 * ((v3(0) ^ 2) - (v2(0) * v3(0)) - (v1(0) * v3(0)) + (v2(0) * v1(0)) - (v2(1) * v3(1)) + (v3(1) ^ 2) + (v2(1) * v1(1)) - (v1(1) * v3(1))) / (-(v3(0) * v2(1)) + (v3(0) * v1(1)) + (v1(0) * v2(1)) + (v2(0) * v3(1)) - (v2(0) * v1(1)) - (v1(0) * v3(1)))
            Dim v21 As Vector2d = (v2 - v1)
            CenterCircumcircle(0) = v1(0) + (0.5 * v21(0)) - (ceX * v21(1))
            CenterCircumcircle(1) = v1(1) + (0.5 * v21(1)) + (ceX * v21(0))

            e.lCenterOfCircumcircle = CenterCircumcircle
            e.lCircleRadius = VectorBase.Magnitude(CenterCircumcircle - v1)
        End Sub
        Private Shared Function FindEdges(ByVal e As Element3) As Boolean

            ' find edges connecting the vertices.

            e.lEncroachedEdge = Nothing
            Dim vectCtEdge As Vector2d = CType(e.lVertices(2), Vector2d) - e.lVertices(0)

            Dim ed As Edge
            For i As Integer = 0 To e.VertexBound
                Dim vectEdge = CType(e.lVertices((i + 1) Mod 3), Vector2d) - e.lVertices(i Mod 3)

                ' The angle is taken between the two sides that meet at vertex i, so lAngles(i) is
                ' the angle at lVertices(i).
                e.lAngles(i) = Math.Abs(Vector2d.Angle(vectCtEdge, vectEdge))

                If i = 0 Then
                    e.lMaxAngle = e.lAngles(i)
                    e.lMinAngle = e.lAngles(i)
                    e.lMaxAngleIndex = i
                Else
                    If e.lMaxAngle < e.lAngles(i) Then
                        e.lMaxAngle = e.lAngles(i)
                        e.lMaxAngleIndex = i
                    End If
                    If e.lMinAngle > e.lAngles(i) Then
                        e.lMinAngle = e.lAngles(i)
                    End If
                End If

                vectCtEdge = -vectEdge

                ' The edge stored at index i joins the other two vertices, so edge k always lies
                ' opposite vertex k. TryCombine relies on this pairing.
                Dim v1 As Vertex = e.lVertices((i + 1) Mod 3)
                Dim v2 As Vertex = e.lVertices((i + 2) Mod 3)
                ed = Vertex.FormsEdge(v1, v2)
                If ed Is Nothing Then
                    'Edge doesn't exist so now bring it to life.
                    ed = New Edge
                    ed.ParentMesh = e.ParentMesh
                    Edge.SetVertices(ed, v1, v2)
                End If
                ' AddElement fails when the edge already has two elements. The loop below undoes
                ' the edge and vertex links made in earlier iterations before the element is
                ' rejected.
                If Not Edge.AddElement(ed, e) Then
                    'Edge collection has more than two elements.

                    For j As Integer = 0 To 2
                        If e.lEdges(j) IsNot Nothing Then
                            Edge.RemoveElement(e.lEdges(j), e)
                            Vertex.RemoveElement(e.lVertices(j), e)
                            e.lEdges(j) = Nothing
                            e.lVertices(j) = Nothing
                        End If
                    Next

                    Return False 'not proper orientation of nodes for valid element (error 4).
                End If

                e.lEdges(i) = ed

                ' An angle over 90 degrees puts the circumcentre beyond the opposite side. A
                ' triangle has at most one such angle, so this records that side or leaves
                ' Nothing.
                If e.lEncroachedEdge Is Nothing AndAlso e.lAngles(i) > (Math.PI / 2) Then
                    e.lEncroachedEdge = ed
                End If

                ' The vertex link is made in the same pass that sets lEdges(i). So a non-Nothing
                ' lEdges(i) means vertex i is linked, and both the rollback above and Disassociate
                ' rely on that.
                Vertex.AddElement(e.lVertices(i), e)
            Next
            Return True
        End Function
        Private Shared Function FindEncroachedEdges(ByVal e As Element3, ByRef v As Vertex, ByRef encroachedEdges As List(Of Edge), ByRef excludeEdges As List(Of Edge)) As Boolean
            'Find side of element directed towards the new vertex.

            Dim i As Integer
            Dim LValue As Boolean 'return value
            Do While i <= 2
                ' And evaluates both tests. An edge is recorded only when it passes the Edge test
                ' for v and is not in excludeEdges.
                If e.lEdges(i)(v) And Not excludeEdges.Contains(e.lEdges(i)) Then
                    LValue = True
                    encroachedEdges.Add(e.lEdges(i), True)
                End If
                i += 1
            Loop
            Return LValue
        End Function
        Public Shared Sub FindEncroachedEdgesRecursive(ByVal e As Element3, ByRef v As Vertex, ByRef encroachedEdges As List(Of Edge), ByRef excludeEdges As List(Of Edge))
            If e.lBeingModified Then Exit Sub
            e.lBeingModified = True

            For Each ed In e.lEdges
                Dim ne = Edge.GetElementNot(ed, e)
                ' Recursion goes only into neighbours that contributed an edge, so the search
                ' spreads no further than the encroached region.
                If ne IsNot Nothing AndAlso FindEncroachedEdges(ne, v, encroachedEdges, excludeEdges) Then FindEncroachedEdgesRecursive(ne, v, encroachedEdges, excludeEdges)
            Next
        End Sub
        Public Shared Function IsCloseTo(ByVal e As Element3, ByVal points As IEnumerable(Of Vector2d)) As Boolean
            'assign a parent shape to element3s (when a shape is first built)
            'if no parent shape is assigned within MaxSide distance to an element with
            'length greater than myElement.MaxSide.
            '   1. consider process assigning parent shapes to be called "PropagateMaxSide".
            '   2. point being initially interrogated is vertex of element with
            'longest length.

            Dim criticalNeighbourhoodRadius = e.lParentMesh.nearnessCriterion

            For Each p In points
                For Each v As Vector2d In e.lVertices
                    'tests if vertice v is within criticalNeighbourhoodRadius of p.

                    If Vector2d.Distance(p, v) < criticalNeighbourhoodRadius Then Return True
                Next
            Next

            Return False
        End Function
        Public Shared Function TryCombine(ByVal e As Element3, ByVal angleLimit As Double) As Boolean
            'Description. Summary of steps. Each element is assigned a previously assigned shape
            'at least once and so the resulting tesselation satisfies the uniformity constraints
            'imposed by the contained shapes generating the tesselation.
            '
            'In some cases, most notably in the case of three-dimensional shapes, the shape 
            'on which element e is defined could be hollowed out by several shapes.
            'Surely, elements in each shape other than the intended shape could be removed. But a
            'problem that arises is that coarse elements must generally be created to insure
            'sufficient uniformity in the final mesh.
            'When using shape hollowing, after eliminating all coarse elements not properly
            'within the flow domain, most likely the remaining coarse elements will have 
            'element length smaller (due to the mesh uniformity constraints) than necessary
            'within the flow domain. In the case of solid mechanics hollowed bodies (such
            'as may occur around a hole in a structural component) the coarse elements created
            'may also be detrimental to an optimal solution.

            Dim ne As Element3 = Nothing
            Dim e2 As Element4 = Nothing
            Dim ee As Edge = Nothing
            Dim i As Integer
            Dim IProceed As Boolean
            Dim vtc(3) As Vertex
            Do While i < 3
                ee = e.lEdges(i)
                ne = Edge.GetElementNot(ee, e)
                If ne IsNot Nothing Then
                    'can modify here to insure new element angle
                    'is 180 or 360 degree augmented.
                    If e.lParentShape Is ne.lParentShape Then
                        'use both elements to find outer two nodes 
                        '....then use both elements to find opposite nodes.
                        vtc(0) = e.lVertices(Array.IndexOf(e.lEdges, ee))
                        ' vtc runs e's opposite vertex, a shared vertex, ne's opposite vertex,
                        ' then the other shared vertex. The four points therefore go round the
                        ' quadrilateral, with the shared edge as its diagonal.
                        vtc(1) = Edge.GetVertex(ee, 0)
                        vtc(2) = ne.lVertices(Array.IndexOf(ne.lEdges, ee))
                        vtc(3) = Edge.GetVertex(ee, 1)

                        IProceed = Element4.Validate(vtc, e.lParentShape, angleLimit, e2)
                        ' The first neighbour that Validate accepts wins. Exit Do keeps ne and e2
                        ' for that edge.
                        If IProceed Then Exit Do
                    End If
                End If
                i += 1
            Loop

            'if there are two elements that can be combined, reset the data structure
            'to combine the two elements3 into element4.

            If IProceed Then

                ' Both triangles are detached from their edges, vertices and lElements3 before the
                ' quadrilateral enters lElementsFinal.
                Disassociate(e)
                Disassociate(ne)

                'accept e4 by transferring e4 to final element collection.
                e.lParentMesh.lElementsFinal.Add(e2, False)

                Return True
            Else
                Return False
            End If

        End Function
        Public Shared Sub UpdatePointsOnCircle(ByVal e As Element3)
            'Records point on element3's circle within each vertex's OnElementsCircle property.

            For Each v In e.lPointsOnCircle
                ' This writes the back-references that Disassociate later removes.
                Vertex.AddOnElementsCircle(v, e)
            Next
        End Sub
        Public Shared Function ValidatePoints(ByVal e As Element3, ByRef ve0 As Vertex, ByRef ve1 As Vertex, ByRef ve2 As Vertex, ByVal pm As Mesh) As Boolean
            'evaluates three points into a candidate element, rejecting improper orientation of element nodes.
            'ValidatePoints returns True if an Element3 has successfully been created from the three points.

            e.ParentMesh = pm
            'an unconfirmed element3
            Dim areaABC As Double
            Dim vect01 As Vector2d = CType(ve1, Vector2d) - ve0
            Dim vect02 As Vector2d = CType(ve2, Vector2d) - ve0
            ' areaABC is the z component of the cross product, which is twice the signed area. It
            ' is positive when ve0, ve1, ve2 run counter-clockwise. For (0,0),(1,0),(0,1) it is 1,
            ' giving an area of 0.5.
            areaABC = (vect01(0) * vect02(1)) - (vect01(1) * vect02(0))
            ' ^ same as crossproduct vector (the vectors from the other diraction).
            Dim areaSqrd = (VectorBase.Magnitude(vect01) * VectorBase.Magnitude(vect02))

            'Element3 evaluates next test as false (a glorified tolerance),
            'when found to have vertices nearer
            'than tolerance at which the mesh boundary is built from another
            'side of the boundary. If element areas are smaller than this standard, then the resulting
            'mesh seems too fine. If element area is smaller than this standard, then smallest element
            'side will be comparable to curvature (in which case the mesh may be excessively fine).

            If (Math.Sqrt(areaSqrd) < pm.EPS) OrElse (Math.Abs(areaABC / areaSqrd) < EPSAngle) Then
                e.lIsValid = False
                Return False

                've0-ve1-ve2 is positively oriented triangle
            ElseIf areaABC > 0 Then
                e.lVertices(0) = ve0
                e.lVertices(1) = ve1
                e.lVertices(2) = ve2
                e.lArea = areaABC / 2
                e.lIsValid = True
                've0-ve1-ve2 is negatively oriented triangle
            Else
                e.lVertices(0) = ve0
                e.lVertices(1) = ve2
                e.lVertices(2) = ve1
                e.lArea = -areaABC / 2
                e.lIsValid = True
            End If

            If e.lIsValid Then
                'find circumcircle.
                FindCircumcircle(e)
            End If
            Return e.lIsValid
        End Function
    End Class
End Class
End Namespace
