' Represents one side of a triangle as an undirected pair of vertices that knows the at most two
' triangles bordering it. Shared helpers take the edge as their first argument. SetVertices
' registers the edge in both vertices' edge lists, which is how Vertex.FormsEdge finds it later.
' AddElement and RemoveElement maintain the two adjacency slots, and RemoveElement unlinks a
' non-boundary edge from its vertices once both slots are empty. Boundary edges also record the
' shapes they belong to, and their encroachment tests decide when refinement splits them.
Imports MainClassLibrary

Namespace Meshing
    Partial Public Class Mesh

        Friend Class Edge
            Implements IEquatable(Of Edge)

#Region "Fields (7)"

            ''' <summary>
            ''' Adjacent triangles. Slot 0 is filled before slot 1, a slot holds Nothing while that
            ''' side is open, and lElementCount counts the occupied slots.
            ''' </summary>
            Friend lElements(1) As Element3

            ''' <summary>
            ''' The two endpoints in the order given to SetVertices. GetInsideElement and
            ''' DivideVertices treat that order as the edge's direction, from vertex 0 to vertex 1.
            ''' </summary>
            Friend lVertices(1) As Vertex
            Private lParentShapes As New List(Of Shape)({})
            Private lElementCount As Integer
            ''' <summary>
            ''' Sequence number taken from the shared handleNext counter, which FindMeshInternal
            ''' resets to zero at the start of every run; ToString uses it as a label.
            ''' </summary>
            Friend handle As Long
            Friend Shared handleNext As Long
            Private lIsBoundary As Boolean
            Private lKey As Integer
            Private lLength As Double
            Private lMidpoint As Vector2d
            Private lParentMesh As Mesh

            ''' <summary>
            ''' Equality is object identity, so two distinct Edge objects joining the same vertices
            ''' are never equal. List lookups such as Contains in Vertex.AttachedToEdge therefore
            ''' match only the exact edge object.
            ''' </summary>
            Public Overloads Function Equals(ByVal other As Edge) As Boolean Implements IEquatable(Of Edge).Equals
                Return Me Is other
            End Function

#End Region

#Region "Constructors (1)"

#End Region

#Region "Properties (6)"
            Public Property ParentMesh() As Mesh
                Get
                    Return lParentMesh
                End Get
                Set(ByVal value As Mesh)
                    lParentMesh = value
                End Set
            End Property

            Public Property Key() As Integer
                Get
                    Return lKey
                End Get
                Set(ByVal value As Integer)
                    lKey = value
                End Set
            End Property

            Public ReadOnly Property ElementCount() As Integer
                Get
                    Return lElementCount
                End Get
            End Property

            Public Property IsBoundary() As Boolean
                Get
                    Return lIsBoundary
                End Get
                Set(ByVal value As Boolean)
                    lIsBoundary = value
                End Set
            End Property

            ''' <summary>
            ''' True when either adjacent triangle reports this very edge as its EncroachedEdge;
            ''' open slots are skipped.
            ''' </summary>
            Public ReadOnly Property IsEncroached() As Boolean
                Get
                    Dim i As Integer = 0
                    'Test if any triangle has a vertex inside the circumcircle
                    Do While i <= 1
                        If Not lElements(i) Is Nothing AndAlso lElements(i).EncroachedEdge Is Me Then Return True
                        i += 1
                    Loop
                    Return False
                End Get
            End Property

            ''' <summary>
            ''' Default property, so ed(v) tests whether v lies strictly inside the circle whose
            ''' diameter is this edge. By Pythagoras, the angle at v exceeds 90 degrees exactly when
            ''' d1² + d2² &lt; L². Example: for edge (0,0)-(2,0) and v = (1,0.5), 1.25 + 1.25 = 2.5
            ''' &lt; 4, so v encroaches; for v = (1,1.5), 3.25 + 3.25 = 6.5, so it does not. A point
            ''' exactly on the circle does not count.
            ''' </summary>
            Default Public ReadOnly Property IsEncroachedBy(ByVal v As Vertex) As Boolean
                Get
                    Dim dist1, dist2, distT As Double
                    dist1 = Vector2d.Distance(lVertices(0), v)
                    dist2 = Vector2d.Distance(lVertices(1), v)
                    distT = Length
                    Return dist1 ^ 2 + dist2 ^ 2 < distT ^ 2
                End Get
            End Property

            ''' <summary>
            ''' Computed on first read and cached. A zero result counts as not yet computed, so a
            ''' zero-length edge is measured again on every read.
            ''' </summary>
            Public ReadOnly Property Length As Double
                Get
                    If lLength = 0 Then
                        lLength = Vector2d.Distance(lVertices(1), lVertices(0))
                    End If
                    Return lLength
                End Get
            End Property

            ''' <summary>
            ''' Point halfway between the endpoints, computed on first read and cached;
            ''' RefineEncroachedEdges places the splitting vertex here.
            ''' </summary>
            Public ReadOnly Property Midpoint As Vector2d
                Get
                    If lMidpoint Is Nothing Then
                        lMidpoint = Vector2d.InterpolatedPoint(lVertices(0), lVertices(1), 0.5)
                    End If
                    Return lMidpoint
                End Get
            End Property

            ''' <summary>
            ''' Tells whether s was registered through AddParentShape.
            ''' </summary>
            Public ReadOnly Property ParentShapeIs(ByVal s As Shape) As Boolean
                Get
                    Return lParentShapes.Contains(s)
                End Get
            End Property
#End Region

#Region "Methods (11)"
            ''' <summary>
            ''' Fills the first empty slot and counts it. When both slots are taken it returns False
            ''' and changes nothing, because an edge borders at most two triangles.
            ''' </summary>
            Public Shared Function AddElement(ByVal ed As Edge, ByRef e As Element3) As Boolean
                'Returns true if addition was successfull

                If ed.lElements(0) Is Nothing Then
                    ed.lElements(0) = e
                    ed.lElementCount += 1
                ElseIf ed.lElements(1) Is Nothing Then
                    ed.lElements(1) = e
                    ed.lElementCount += 1
                Else
                    Return False
                End If
                Return True
            End Function

            ''' <summary>
            ''' Records a shape whose boundary runs along this edge; ConstrainMeshToBoundaries calls
            ''' this for each recovered boundary segment.
            ''' </summary>
            Public Shared Sub AddParentShape(ByVal ed As Edge, ByRef s As Shape)

                ed.lParentShapes.Add(s, True)
            End Sub
            ''' <summary>
            ''' Sorts verticesIn by the sign of the 2D cross product of the edge direction (ve1 to
            ''' ve2) and the vector from ve1 to each vertex. A positive sign sends the vertex to
            ''' leftVerts; zero or negative sends it to rightVerts, so points on the line land on
            ''' the right. Example: for edge (0,0)-(1,0), vertex (0.5,2) gives 1*2 - 0*0.5 = 2, so
            ''' it goes left; vertex (3,0) gives 0, so it goes right.
            ''' </summary>
            Public Shared Sub DivideVertices(ByVal ed As Edge, ByVal verticesIn As List(Of Vertex), ByVal leftVerts As List(Of Vertex), ByVal rightVerts As List(Of Vertex))
                Dim ve1 As Vertex = ed.lVertices(0)
                Dim ve2 As Vertex = ed.lVertices(1)
                Dim interpEdge As Vector2d = ve2 - ve1
                Dim interpVertex As Vertex
                Dim ve3 As Vertex
                For Each ve3 In verticesIn
                    interpVertex = ve3 - ve1
                    If (interpEdge(0) * interpVertex(1) - interpEdge(1) * interpVertex(0)) > 0 Then
                        leftVerts.Add(ve3, True)
                    Else
                        rightVerts.Add(ve3, True)
                    End If
                Next
            End Sub
            ''' <summary>
            ''' Only indices 0 and 1 are accepted; any other value throws IndexOutOfRangeException
            ''' before the array is touched.
            ''' </summary>
            Public Shared Function GetElement(ByVal ed As Edge, ByVal Index As Integer) As Element3
                If Index = 0 Or Index = 1 Then
                    Return ed.lElements(Index)
                Else
                    Throw New System.IndexOutOfRangeException
                End If
            End Function
            ''' <summary>
            ''' Returns the triangle on the other side of e. If e occupies neither slot, the result
            ''' is Nothing. If e is Nothing, the first empty slot counts as a match and the opposite
            ''' slot is returned.
            ''' </summary>
            Public Shared Function GetElementNot(ByVal ed As Edge, ByVal e As Element3) As Element3
                Dim check As Boolean = True
                If check = (ed.lElements(0) Is e) Then Return ed.lElements(1)
                If check = (ed.lElements(1) Is e) Then Return ed.lElements(0)
                Return Nothing
            End Function
            ''' <summary>
            ''' Finds the adjacent triangle in which ve1 is immediately followed by ve2 in vertex
            ''' order and whose third vertex lies left of ve1→ve2 (positive cross product). That is
            ''' the triangle inside a counter-clockwise boundary. Open slots are skipped. If neither
            ''' slot qualifies, an exception is thrown, so callers receive either a triangle or an
            ''' exception.
            ''' </summary>
            Public Shared Function GetInsideElement(ByVal ed As Edge, ByVal ve1 As Vertex, ByVal ve2 As Vertex) As Element3
                'Assume counter-clockwise parent shape


                Dim i As Integer = 0
                Dim j As Integer
                Dim e1 As Element3
                Dim ve3, ve4, ve5 As Vertex
                Dim vecBound, vecThird As Vector2d
                Dim foundEdge As Boolean
                Dim mem As Boolean
                Do While Not mem
                    e1 = ed.lElements(i)
                    j = 0
                    Do While e1 IsNot Nothing AndAlso (j <= e1.VertexBound And Not foundEdge)
                        ve4 = e1.Vertices(j)
                        ve5 = e1.Vertices((j + 1) Mod 3)
                        If ve1 Is ve4 And ve2 Is ve5 Then
                            ve3 = e1.Vertices((j + 2) Mod 3)
                            vecBound = ve5 - ve4
                            vecThird = ve3 - ve4
                            If (vecBound(0) * vecThird(1) - vecBound(1) * vecThird(0)) > 0 Then Return e1
                        End If
                        j += 1
                    Loop
                    i += 1
                    ' Both slots have been examined without a match.
                    If i > 1 Then
                        Throw New Exception("Edge.GetInsideElement: No element found.")
                    End If
                Loop
                Return Nothing
            End Function
            Public Shared Function GetVertex(ByVal ed As Edge, ByVal index As Integer) As Vertex
                Return ed.lVertices(index)
            End Function
            Public Sub New()
                handle = handleNext
                handleNext += 1
            End Sub
            ''' <summary>
            ''' Clears whichever slot holds e, checking slot 0 first, and decrements the count;
            ''' throws if e is attached on neither side.
            ''' </summary>
            Public Shared Sub RemoveElement(ByVal ed As Edge, ByRef e As Element3)
                Dim check As Boolean = True

                If check = (ed.lElements(0) Is e) Then
                    ed.lElements(0) = Nothing
                    ed.lElementCount -= 1
                ElseIf check = (ed.lElements(1) Is e) Then
                    ed.lElements(1) = Nothing
                    ed.lElementCount -= 1
                Else
                    Throw New Exception("Element not attached to edge.")
                End If

                ' Once both sides are gone, an interior edge is unlinked from its vertices so
                ' Vertex.FormsEdge stops returning it. A boundary edge stays registered, so the
                ' boundary survives while its triangles are rebuilt.
                If ed.lElements(0) Is Nothing And ed.lElements(1) Is Nothing And
                        Not ed.lIsBoundary Then
                    'The edge has to be removed from the mesh
                    Vertex.RemoveEdge(ed.lVertices(0), ed)
                    Vertex.RemoveEdge(ed.lVertices(1), ed)
                End If
            End Sub
            ''' <summary>
            ''' Stores the endpoints and registers the edge with each vertex. This registration is
            ''' what lets Vertex.FormsEdge later return the edge for this pair of vertices.
            ''' </summary>
            Public Shared Sub SetVertices(ByVal ed As Edge, ByRef v1 As Vertex, ByRef v2 As Vertex)
                ed.lVertices(0) = v1
                Vertex.AddEdge(v1, ed)

                ed.lVertices(1) = v2
                Vertex.AddEdge(v2, ed)
            End Sub
            Public Overrides Function ToString() As String
                Return "ed(" & handle.ToString & ")"
            End Function



#End Region

#Region "Events (0)"
#End Region

#Region "EventArgs (0)"
#End Region

        End Class
    End Class
End Namespace
