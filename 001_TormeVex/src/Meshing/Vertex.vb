' A mesh point that extends Vector2d with the topology the triangulation needs: its triangles, the
' triangles whose circumcircle passes through it, its edges and the shapes whose boundary it lies
' on. Mesh code changes these lists through the shared Add and Remove helpers. FormsEdge finds the
' edge joining two vertices by checking one vertex's edges against the other's. Equality is by
' identity, and once the mesh locks its vertices after a finished run, coordinate edits are
' cancelled in OnValidating. VertexComparer orders vertices by x, then y.
Imports MainClassLibrary

Namespace Meshing
    Partial Public Class Mesh

        Public Class Vertex
            Inherits Vector2d
            Implements IEquatable(Of Vertex), IComparer(Of Vertex)

#Region "Fields (12)"

            ''' <summary>
            ''' Set to x and then to a node label by WriteConnectivityFiles.
            ''' </summary>
            Friend connectivityName As String = ""
            Private lElements As New List(Of Element3)({})
            ''' <summary>
            ''' Triangles whose circumcircle passes through this vertex without having it as a
            ''' corner; ElementsIntersecting checks new triangles against their edges.
            ''' </summary>
            Private lOnElementsCircle As New List(Of Element3)({})
            Private lEdges As New List(Of Edge)({})
            Private lMesh As Mesh
            Private lParentShapes As New List(Of Shape)({})

            Friend handle As Long
            ''' <summary>
            ''' Set by Element.Translate so that a vertex shared by several elements is shifted only
            ''' once.
            ''' </summary>
            Friend isTranslated As Boolean
            Friend Shared handleNext As Long

            ''' <summary>
            ''' Identity comparison: two vertices at the same coordinates are still different
            ''' vertices, so list lookups and Remove act only on the exact object.
            ''' </summary>
            Public Overloads Function Equals(ByVal other As Vertex) As Boolean Implements IEquatable(Of Vertex).Equals
                Return Me Is other
            End Function

#End Region

#Region "Constructors (2)"
            'Constructor
            Public Sub New(ByVal mesh As Mesh)
                MyBase.New(False)
                ' Handles restart at 0 on each run, because FindMeshInternal resets handleNext.
                handle = handleNext
                handleNext += 1
                lMesh = mesh
            End Sub
#End Region

#Region "Properties (5)"
            Friend ReadOnly Property Elements As ReadOnlyList(Of Element3)
                Get
                    Return lElements.ReadOnlyList
                End Get
            End Property

            Public ReadOnly Property Mesh() As Mesh
                Get
                    Return lMesh
                End Get
            End Property


            Friend ReadOnly Property OnElementsCircle As List(Of Element3)
                Get
                    Return lOnElementsCircle
                End Get
            End Property


#End Region

#Region "Methods (13)"

            Friend Shared Sub AddEdge(ByVal v As Vertex, ByRef e As Edge)
                v.lEdges.Add(e, True)
            End Sub
            Friend Shared Sub AddElement(ByVal v As Vertex, ByRef e As Element3)
                v.lElements.Add(e, True)
            End Sub
            Friend Shared Sub AddOnElementsCircle(ByVal v As Vertex, ByRef e As Element3)
                ' A vertex that is already a corner of e is not recorded as lying on e's circle.
                If Not v.lElements.Contains(e) Then v.lOnElementsCircle.Add(e, True)
            End Sub
            Friend Shared Sub AddParentShape(ByVal v As Vertex, ByRef s As Shape)
                v.lParentShapes.Add(s, True)
            End Sub
            Friend Shared Function AttachedToEdge(ByVal v As Vertex, ByVal ed As Edge) As Boolean
                Return v.lEdges.Contains(ed)
            End Function
            ''' <summary>
            ''' Orders by x, then by y.
            ''' </summary>
            Public Function Compare(ByVal x As Vertex, ByVal y As Vertex) As Integer Implements IComparer(Of Vertex).Compare
                ' x is compared exactly, and only equal x falls through to y. Example: (1,5)
                ' precedes (2,0), and (1,2) precedes (1,5).
                If x(0) = y(0) Then
                    Return x(1).CompareTo(y(1))
                Else
                    Return x(0).CompareTo(y(0))
                End If
            End Function
            ' Returns the edge shared by the two vertices, if any
            Friend Shared Function FormsEdge(ByRef v0 As Vertex, ByRef v1 As Vertex) As Edge
                ' Cost is linear in the number of edges at v0, and each step scans v1's edges.
                For Each ed As Edge In v0.lEdges
                    If AttachedToEdge(v1, ed) Then Return ed
                Next
                Return Nothing
            End Function
            Friend Shared Sub RemoveEdge(ByVal v As Vertex, ByVal e As Edge)
                v.lEdges.Remove(e)
            End Sub
            Friend Shared Sub RemoveElement(ByVal v As Vertex, ByVal e As Element3)
                v.lElements.Remove(e)
            End Sub
            Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)
                ' Once the mesh has locked its vertices after a finished run, the validation is
                ' cancelled, refusing the change.
                e.Cancel = lMesh.VerticesLocked
                MyBase.OnValidating(e)
            End Sub
            Public Overloads Overrides Function ToString() As String
                Return MyBase.ToString("auto")
            End Function
#End Region

        End Class

        ''' <summary>
        ''' Same ordering as Vertex.Compare.
        ''' </summary>
        Public Class VertexComparer
            Implements IComparer(Of Vertex)

            Public Function Compare(ByVal x As Vertex, ByVal y As Vertex) As Integer Implements IComparer(Of Vertex).Compare
                If x(0) = y(0) Then
                    Return x(1).CompareTo(y(1))
                Else
                    Return x(0).CompareTo(y(0))
                End If
            End Function
        End Class
    End Class
End Namespace
