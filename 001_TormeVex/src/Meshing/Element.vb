' Abstract base for mesh elements. It gives each element a per-run sequence number, a lazily built
' bounding box and shared helpers that reach the corners only through VertexBound and the default
' Vertices indexer. Subclasses supply Area and Centroid. Translate moves an element and its
' vertices by a vector and flags each vertex, so a vertex shared by several elements moves once.
' GetCadShape turns a valid element into a closed CAD polygon.
Imports MainClassLibrary

Namespace Meshing
    Partial Public Class Mesh

        Public MustInherit Class Element
            Implements IBoundingBox

#Region "Fields (8)"

            ''' <summary>
            ''' Protected so subclass validation can fill it; Element4.Validate sets lArea and
            ''' lCentroid, and Translate shifts lCentroid when it is set.
            ''' </summary>
            Protected lArea As Double
            Private lBoundingBox As BoundingBox
            Protected lCentroid As Vector2d
            ''' <summary>
            ''' Label assigned by WriteConnectivityFiles, such as e001.
            ''' </summary>
            Friend connectivityName As String = ""
            Friend handle As Long
            Friend Shared handleNext As Long

            Protected lIsValid As Boolean
            Protected lParentMesh As Mesh
            Protected lParentShape As Shape

#End Region

#Region "Constructors (1)"
            Public Sub New()
                handle = handleNext
                handleNext += 1
            End Sub
#End Region

#Region "Properties (10)"
            Public MustOverride ReadOnly Property Area() As Double
            Public MustOverride ReadOnly Property Centroid() As Vector2d

            ''' <summary>
            ''' Built on first read from the current vertices and then cached; after that, only
            ''' Translate moves it.
            ''' </summary>
            Public ReadOnly Property BoundingBox As BoundingBox Implements IBoundingBox.BoundingBox
                Get
                    If lBoundingBox Is Nothing Then
                        Dim vts(Me.VertexBound) As Vector2d
                        For i As Integer = 0 To Me.VertexBound
                            vts(i) = Vertices(i)
                        Next
                        lBoundingBox = New BoundingBox(vts)
                    End If
                    Return lBoundingBox
                End Get
            End Property

            Public MustOverride ReadOnly Property VertexBound() As Integer
            Default Public MustOverride ReadOnly Property Vertices(ByVal index As Integer) As Vertex
            Public ReadOnly Property IsValid() As Boolean
                Get
                    Return lIsValid
                End Get
            End Property

            Public Property ParentMesh() As Mesh
                Get
                    Return lParentMesh
                End Get
                Set(ByVal value As Mesh)
                    lParentMesh = value
                End Set
            End Property

            Public Property ParentShape() As Shape
                Get
                    Return lParentShape
                End Get
                Set(ByVal value As Shape)
                    lParentShape = value
                End Set
            End Property

#End Region

#Region "Methods (2)"
            ''' <summary>
            ''' Throws unless the element is valid. It then copies clones of the vertices into a new
            ''' eShape on eLst between Open and Close and returns what Close reports. retShape is
            ''' assigned even when Close returns False.
            ''' </summary>
            Public Shared Function GetCadShape(ByVal e As Element, ByVal eLst As EntityList, ByRef retShape As eShape) As Boolean

                Dim i As Byte

                If Not e.IsValid Then Throw New Exception("supposed to be valid")

                retShape = New eShape(eLst)

                Dim vrts(e.VertexBound) As Vector2d
                For i = 0 To CByte(e.VertexBound)
                    vrts(i) = e.Vertices(i).Clone
                Next i

                retShape.Open()
                retShape.AddPointRange(vrts)
                Return retShape.Close("")


            End Function

            ''' <summary>
            ''' A valid element prints its vertex list separated by commas; an invalid one falls
            ''' back to el(handle).
            ''' </summary>
            Public Overloads Overrides Function ToString() As String
                If IsValid Then
                    Dim txt As String = ""
                    For index As Integer = 0 To VertexBound
                        txt += Vertices(index).ToString & If(index < VertexBound, ", ", "")
                    Next
                    Return txt
                End If
                Return "el(" & handle.ToString & ")"
            End Function
            ''' <summary>
            ''' Moves cached geometry along with the vertices. A bounding box or centroid that has
            ''' not been computed yet is left alone, and is later derived from the already moved
            ''' vertices.
            ''' </summary>
            Public Shared Sub Translate(ByVal el As Element, ByVal translation As Vector2d)
                If Not el.lBoundingBox Is Nothing Then
                    Vector2d.Translate(el.lBoundingBox.Location, translation)
                End If
                If Not el.lCentroid Is Nothing Then
                    Vector2d.Translate(el.lCentroid, translation)
                End If
                Dim v As Vertex
                For i As Integer = 0 To el.VertexBound
                    v = el.Vertices(i)
                    ' Vertices are shared by neighbouring elements, so the flag makes each one
                    ' move only once when FindMeshInternal translates every final element. Nothing
                    ' in this method resets the flag.
                    If Not v.isTranslated Then
                        Vector2d.Translate(v, translation)
                        v.isTranslated = True

                    End If
                Next
            End Sub
#End Region

#Region "Events (0)"
#End Region

#Region "EventArgs (0)"
#End Region

#Region "Delegates (0)"
#End Region

        End Class
    End Class
End Namespace
