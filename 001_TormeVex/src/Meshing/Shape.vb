' Describes one closed outline to be meshed. It holds the fence points given at construction,
' their winding, whether the outline is a hole, and a priority: only shapes with equal priority
' are checked against each other. It also holds the working Points that CoarsenPoints derives on
' each run. FindInitialMesh fills BoundaryVertices with the mesh vertices along the outline, and
' the constraint step reads them. ShapeFP is built from bare points, while ShapeCP also keeps the
' CAD entity it came from, for error reports.
Imports MainClassLibrary

Namespace Meshing
    Partial Public Class Mesh

        Public MustInherit Class Shape
            Implements IBoundingBox

#Region "Fields (9)"
            Private lAllowOverlap As Boolean

            Protected lBoundingBox As New BoundingBox

            Private lBoundaryVertices As New List(Of Vertex)({})
            ''' <summary>
            ''' Original outline, read by ValidateInputShapes and used as the source for
            ''' CoarsenPoints; Points holds the coarsened copy.
            ''' </summary>
            Protected Friend inputFencePoints As Vector2d()
            Private lIsHole As Boolean
            ''' <summary>
            ''' Set by validation when a problem is found; invalid shapes are skipped in later
            ''' pairwise checks.
            ''' </summary>
            Friend isInvalid As Boolean
            Private parentMesh As Mesh
            ''' <summary>
            ''' Coarsened outline. Its last entry is the same object as its first, which is why
            ''' TranslatePoints skips it.
            ''' </summary>
            Private lPoints As New List(Of Vector2d)({})
            Protected lPointsCounterClockwise As Boolean
            Private lPriority As Integer

            Public ReadOnly Property BoundingBox As BoundingBox Implements IBoundingBox.BoundingBox
                Get
                    Return lBoundingBox
                End Get
            End Property
#End Region

#Region "Constructors (1)"

#End Region

#Region "Properties (6)"
            Public Property AllowOverlap() As Boolean
                Get
                    Return lAllowOverlap
                End Get
                Set
                    lAllowOverlap = value
                End Set
            End Property

            Friend ReadOnly Property BoundaryVertices() As List(Of Vertex)
                Get
                    Return lBoundaryVertices
                End Get
            End Property

            Public Property IsHole() As Boolean
                Get
                    Return lIsHole
                End Get
                Set
                    lIsHole = value
                End Set
            End Property


            Public ReadOnly Property Points As ReadOnlyList(Of Vector2d)
                Get
                    Return lPoints.ReadOnlyList
                End Get
            End Property
            Public ReadOnly Property PointsCounterClockwise() As Boolean
                Get
                    Return lPointsCounterClockwise
                End Get
            End Property
            Public Property Priority() As Integer
                Get
                    Return lPriority
                End Get
                Set
                    lPriority = value
                End Set
            End Property

#End Region

#Region "Methods (4)"

            ''' <summary>
            ''' Builds the working outline. A fence point is kept only if the triangle it forms with
            ''' the last kept point and the next fence point has an area above TargetArea ×
            ''' ShapeCoarseningFactor, so nearly collinear points are dropped. Example: with target
            ''' area 2 and factor 0.01, the limit is 0.02, so a point 0.01 off a straight run
            ''' between neighbours 2 apart (area 0.01) is dropped.
            ''' </summary>
            Friend Sub CoarsenPoints(ByVal translation As Vector2d, ByVal translateReqd As Boolean)
                Dim areaPrevious As Vector2d
                Dim areaLimit As Double
                Dim i As Integer

                Dim fenceCoarsePoints = inputFencePoints

                areaLimit = parentMesh.lTargetArea * parentMesh.ShapeCoarseningFactor

                areaPrevious = fenceCoarsePoints(0) 'This will force the inclusion of the second point in the pts list

                lPoints.Add(fenceCoarsePoints(0).Clone(), False)

                ' The loop stops before the last fence point; the outline is closed by appending
                ' lPoints(0) itself.
                For i = 0 To fenceCoarsePoints.Length - 3

                    If FindArea(areaPrevious, fenceCoarsePoints(i + 1), fenceCoarsePoints(i + 2)) > areaLimit Then
                        lPoints.Add(fenceCoarsePoints(i + 1).Clone(), False)
                        areaPrevious = fenceCoarsePoints(i + 1)
                    End If
                Next i

                lPoints.Add(lPoints(0), False)

                ' Fewer than four entries means at most two corners plus the closing point, so
                ' coarsening is undone and every fence point except the last is used.
                If lPoints.Count < 4 Then 'Reset regular spacing
                    lPoints.Clear()
                    lPoints.Add(fenceCoarsePoints(0).Clone(), False)
                    For i = 0 To fenceCoarsePoints.Length - 3
                        lPoints.Add(fenceCoarsePoints(i + 1).Clone(), False)
                        areaPrevious = fenceCoarsePoints(i + 1)
                    Next i
                    lPoints.Add(lPoints(0), False)
                End If
                ' The shift is applied after coarsening, and the bounding box is recomputed from
                ' the final points.
                If translateReqd Then TranslatePoints(translation)
                BoundingBox.CalculateExtents(lBoundingBox, False, Me.lPoints)
            End Sub

            ''' <summary>
            ''' Used by AddPointIfValid to place a point that lies on a segment into the outline.
            ''' </summary>
            Friend Sub InsertPoint(ByVal index As Integer, ByVal p As Vector2d)
                lPoints.Insert(index, p, False)
            End Sub
            ''' <summary>
            ''' Absolute area of triangle p1 p2 p3, summed per edge as (x1 - x2)(y1 + y2)/2.
            ''' Example: for (0,0), (1,0), (0,1), the edge contributions are 0, 0.5 and 0, giving
            ''' area 0.5.
            ''' </summary>
            Private Shared Function FindArea(ByVal p1 As Vector2d, ByVal p2 As Vector2d, ByVal p3 As Vector2d) As Double
                Dim areaY, areaX1, areaX2, areaX, DX, DY As Double
                Dim i As Integer
                areaX = 0
                Dim v3(2) As Vector2d
                v3(0) = p1
                v3(1) = p2
                v3(2) = p3
                Dim v1, v2 As Vector2d
                Dim verts() As Vector2d = v3
                Dim x1, x2, y1, y2 As Double
                areaY = 0
                areaX1 = 0
                areaX2 = 0
                areaY = 0

                For i = 0 To 2
                    v1 = verts(i Mod 3)
                    v2 = verts((i + 1) Mod 3)

                    With v1
                        x1 = v1(0)
                        x2 = v2(0)
                        y1 = v1(1)
                        y2 = v2(1)

                        DX = x1 - x2
                        DY = y2 - y1

                        areaX1 = y1 * DX
                        areaX2 = DX * DY / 2
                        areaX = areaX1 + areaX2

                        areaY += areaX
                    End With
                Next i
                Return Math.Abs(areaY)
            End Function

            Public Sub New(ByVal mesh As Mesh)
                parentMesh = mesh
            End Sub
            ''' <summary>
            ''' Swaps one boundary vertex for another and, only if oldVertex was present, tags
            ''' newVertex with this shape.
            ''' </summary>
            Public Sub ReplaceBoundaryVertex(ByRef oldVertex As Vertex, ByRef newVertex As Vertex)
                If lBoundaryVertices.Replace(oldVertex, newVertex, False) Then
                    Vertex.AddParentShape(newVertex, Me)
                End If
            End Sub
            ''' <summary>
            ''' Skips the last point because it is the same object as the first, which would
            ''' otherwise move twice.
            ''' </summary>
            Friend Sub TranslatePoints(ByVal translation As Vector2d)
                For i As Integer = 0 To lPoints.Count - 2
                    Vector2d.Translate(lPoints(i), translation)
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


        Public Class ShapeFP
            Inherits Shape

            Public Sub New(ByVal fencePoints() As Vector2d, ByVal pointsCounterClockwise As Boolean, ByVal mesh As Mesh)
                MyBase.New(mesh)
                Me.inputFencePoints = fencePoints
                lPointsCounterClockwise = pointsCounterClockwise
                BoundingBox.CalculateExtents(lBoundingBox, False, inputFencePoints)
            End Sub
        End Class


        Public Class ShapeCP
            Inherits Shape

#Region "Constructors (1)"
            Private lCadShape As eEntity

#End Region

#Region "Properties (1)"

            Public ReadOnly Property CadShape As eEntity
                Get
                    Return lCadShape
                End Get
            End Property

            Public Sub New(ByVal cadShape As eEntity, ByVal fencePoints() As Vector2d, ByVal pointsCounterClockwise As Boolean, ByVal mesh As Mesh)
                MyBase.New(mesh)

                Me.lCadShape = cadShape
                Me.inputFencePoints = fencePoints
                lPointsCounterClockwise = pointsCounterClockwise

                BoundingBox.CalculateExtents(lBoundingBox, False, inputFencePoints)
            End Sub
            ''' <summary>
            ''' Reads the fence points from the CAD shape and makes it compute its geometric
            ''' properties if it does not do so automatically. Only then is its winding read.
            ''' </summary>
            Public Sub New(ByVal cadShape As IeMeshableShape, ByVal mesh As Mesh)
                MyBase.New(mesh)

                Me.lCadShape = cadShape
                Me.inputFencePoints = cadShape.FencePoints.ToArray
                BoundingBox.CalculateExtents(lBoundingBox, False, inputFencePoints)

                If Not CType(cadShape, IeLinear).AutoCalcProperties Then CType(cadShape, IeLinear).CalculateGeometricalProperties()

                lPointsCounterClockwise = cadShape.PointsCounterClockwise
            End Sub


#End Region

#Region "Methods (1)"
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
