' Quadrilateral element built from four vertices and created only through the shared Validate
' function. Validate checks a candidate outline and fills area, centroid and validity before
' handing the element back. In one pass it computes signed area and centroid, normalises the
' vertex order to counter-clockwise, and rejects the quad if any corner angle exceeds a limit
' chosen by the caller. The constructor is private, so every Element4 in use has passed Validate.
Imports MainClassLibrary

Namespace Meshing
    Partial Public Class Mesh

        Friend Class Element4
            Inherits Element

#Region "Fields (4)"

            Private lVertices(3) As Vertex

#End Region


#Region "Constructors (1)"
#End Region

#Region "Properties (4)"

            ''' <summary>
            ''' Area and Centroid are assigned only by Validate.
            ''' </summary>
            Public Overrides ReadOnly Property Area() As Double
                Get
                    Return lArea
                End Get
            End Property

            Public Overrides ReadOnly Property Centroid() As Vector2d
                Get
                    Return lCentroid
                End Get
            End Property

            Public Overrides ReadOnly Property VertexBound As Integer
                Get
                    Return 3
                End Get
            End Property

            Default Public Overrides ReadOnly Property Vertices(ByVal index As Integer) As Vertex
                Get
                    Return lVertices(index)
                End Get
            End Property
#End Region

#Region "Methods (1)"
            ''' <summary>
            ''' Array.Clone copies the array, not the vertices, so the quad shares its Vertex
            ''' objects with the triangles it came from.
            ''' </summary>
            Private Sub New(ByVal vertexArray As Vertex(), ByVal parent As Mesh.Shape)

                'No need to clone vertices, since the checks have been performed on element3's vertices
                Me.lParentShape = parent
                Me.lVertices = CType(vertexArray.Clone, Vertex())

            End Sub
            Public Shared Function Validate(ByVal verts() As Vertex, ByVal parentShape As Shape,
             ByVal angleLimit As Double, ByRef retElement As Element4) As Boolean

                Dim polyArea, areaX As Double
                polyArea = 0
                Dim DX, DY As Double

                Dim Xc, Yc, Xt, Yt As Double
                Xc = 0
                Yc = 0

                Dim areaX1, areaX2, areaY1, areaY2 As Double
                areaX1 = 0
                areaX2 = 0
                areaY1 = 0
                areaY2 = 0

                Dim k As Integer
                Dim v1, v2, v3, v4 As Vector2d

                ' For each edge, adds the trapezoid between the edge and the x axis, (x1 - x2)(y1
                ' + y2)/2, which sums to the shoelace area and is positive for counter-clockwise
                ' order. Each trapezoid is also split into a rectangle (areaX1) and a triangle
                ' (areaX2), whose first moments accumulate in Xc and Yc. Example: for the unit
                ' square (0,0),(1,0),(1,1),(0,1), only the top edge contributes: areaX1 = 1, Xt =
                ' 0.5, y1/2 = 0.5, giving area 1 and centroid (0.5, 0.5).
                For k = 0 To 3
                    v1 = verts(k Mod 4)
                    v2 = verts(CInt(k + 1) Mod 4)

                    With v1
                        Dim x1 As Double = v1(0)
                        Dim x2 As Double = v2(0)
                        Dim y1 As Double = v1(1)
                        Dim y2 As Double = v2(1)

                        DX = x1 - x2
                        DY = y2 - y1

                        areaX1 = y1 * DX
                        areaX2 = DX * DY / 2
                        areaX = areaX1 + areaX2

                        Xt = (x1 + x2) / 2
                        Yt = (2 * x2 + x1) / 3
                        areaY1 = y1 / 2
                        areaY2 = (y2 + 2 * y1) / 3
                        Xc += Xt * areaX1 + Yt * areaX2
                        Yc += areaY1 * areaX1 + areaY2 * areaX2
                        polyArea += areaX
                    End With
                Next k

                ' Dividing before the sign is fixed gives the right centroid: for clockwise input
                ' the moments and the area are both negative, so the quotients are unchanged.
                Xc /= polyArea
                Yc /= polyArea

                ' Clockwise input is reversed by swapping vertices 1 and 3, which keeps vertex 0
                ' and makes the order counter-clockwise. The caller's verts array is changed in
                ' place.
                If polyArea < 0 Then
                    v1 = verts(1)
                    verts(1) = verts(3)
                    verts(3) = v1
                    polyArea *= -1
                End If

                'Check if any angle between consecutive edges is bigger than angleLimit.

                v4 = verts(3) - verts(0)

                ' At each corner i, v4 points back to the previous corner and v3 points to the
                ' next one, so Vector2d.Angle measures that corner's angle. v4 then becomes -v3,
                ' the vector from the next corner back to this one. The first corner over
                ' angleLimit returns False and leaves retElement untouched.
                For i As Integer = 0 To 3
                    v3 = verts((i + 1) Mod 4) - verts(i Mod 4)
                    If Math.Abs(Vector2d.Angle(v4, v3, False)) > angleLimit Then
                        Return False
                    Else
                        v4 = -v3
                    End If
                Next

                retElement = New Element4(verts, parentShape)

                retElement.lArea = polyArea
                retElement.lCentroid = New Vector2d(Xc, Yc)
                retElement.lIsValid = True

                Return True


            End Function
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
