Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel
Imports MainClassLibrary
Imports MainClassLibrary.Constants
Imports MainClassLibrary.IO1
Imports MainClassLibrary.Registration

''' <summary>
''' A closed spline shape. lPoints holds the distinct control points followed by a repeat of the
''' first, and every distinct point has a SplineNode in lNodes. The curve is approximated by
''' lFencePoints, which every area, drawing and selection routine uses.
''' </summary>
Public Class eSplineShape
    Inherits eShapeEntity
    Implements IeAngle, IeFencePointList, IeMeshableShape

#Region "Class Definitions"

    Public Class cSplineShape
        Inherits cEntity
        Implements IcBoundary
        Implements IcBreak
        Implements IcExplode
        Implements IcAssignPartialHomogeneous
        Implements IcOffset
        Implements IcShape

        Private Shared lIOPropertyNames As String() = {"HatchAngle", "HatchPattern", "HatchScale", "Tension", "Thickness", "IsHollowShape", "AutoCalcProperties", "DisplayCentroid", "DisplayCentroidPlastic", "DisplayProperties"}

        Sub New(ByVal cp As CadPanel)
            MyBase.New(cp, "SplineShape")
        End Sub

        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Fill
            End Get
        End Property

        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                Return New EntityEditorSplineShape(Me.CadPanel)
            End Get
        End Property

        Public Overrides ReadOnly Property eType As System.Type
            Get
                Return GetType(eSplineShape)
            End Get
        End Property

        ''' <summary>
        ''' Adds the closed curve through the fence points of the spline shape to the specified path.
        ''' </summary>
        Public Sub AddToPath(ByVal e As IeShape, ByVal t As ITransformPCS, ByVal path As System.Drawing.Drawing2D.GraphicsPath) Implements IcShape.AddToPath

            Dim spl As eSplineShape = CType(e, eSplineShape)
            Dim points As ReadOnlyList(Of Vector2d) = spl.FencePoints
            ' The last fence point repeats the first, so it is left out. AddClosedCurve closes
            ' the figure itself.
            Dim pcsPoints(points.Count - 2) As PointF

            For i As Integer = 0 To points.Count - 2
                pcsPoints(i) = t.ToPCS(points(i))
            Next

            path.AddClosedCurve(pcsPoints)

        End Sub

        Protected Friend Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)

            Dim src As eSplineShape = CType(source, eSplineShape)
            Dim dst As eSplineShape = CType(dest, eSplineShape)
            Dim srcPoint, dstPoint As Vector2d
            Dim srcNode, dstNode As SplineNode

            eShapeEntity.Assign(src, dst)
            dst.lTension = src.lTension

            ' When the point counts match, points and tangents are updated in place, with
            ' validation off. This avoids a reparameterization per point; the single
            ' Parameterize call after the loop replaces them.
            If src.Points.Count = dst.lPoints.Count Then
                'The point lists correspond one to one, so update the existing points and nodes:
                For i As Integer = 0 To src.lPoints.Count - 2
                    srcPoint = src.lPoints(i)
                    srcNode = src.lNodes(srcPoint)
                    dstPoint = dst.lPoints(i)
                    dstNode = dst.lNodes(dstPoint)
                    dstPoint.CausesValidation = False
                    Vector2d.Assign(srcPoint, dstPoint)
                    dstPoint.CausesValidation = True
                    dstNode.IsTangentCustom = srcNode.IsTangentCustom
                    Vector2d.Assign(srcNode.Tangent, dstNode.Tangent)
                    Dim tangentPoint As Vector2d = dstNode.TangentPoint
                    tangentPoint.CausesValidation = False
                    Vector2d.Assign(srcNode.TangentPoint, tangentPoint)
                    tangentPoint.CausesValidation = True
                Next
                eSplineShape.Parameterize(dst)
            Else
                'Rebuild the point list and nodes from the source:
                dst.EntityClass.RemoveValidationHandlers(dst, dst.lPoints)
                dst.lPoints.Clear()
                dst.lNodes.Clear()
                For i As Integer = 0 To src.lPoints.Count - 2
                    srcPoint = src.lPoints(i)
                    srcNode = src.lNodes(srcPoint)
                    dstPoint = srcPoint.Clone
                    dstNode = New SplineNode(dst, dstPoint)
                    dst.lPoints.Add(dstPoint, False)
                    dst.lNodes.Add(dstPoint, dstNode)
                    dstNode.IsTangentCustom = srcNode.IsTangentCustom
                    Vector2d.Assign(srcNode.Tangent, dstNode.Tangent)
                    Vector2d.Assign(srcNode.TangentPoint, dstNode.TangentPoint)
                Next
                dst.EntityClass.AddValidationHandlers(dst, dst.lPoints)
                ' The closing entry is appended after the handlers are attached. It is the
                ' same object as the first point, so handlers go only onto the distinct
                ' points.
                dst.lPoints.Add(dst.lPoints(0), False)
                dst.OnPointListChanged()
            End If

        End Sub

        Public Overrides Sub AddValidationHandlers(ByVal e As eEntity, ByVal item As IValidation)

            Dim spl As eSplineShape = CType(e, eSplineShape)
            Dim point As Vector2d = CType(item, Vector2d)
            Dim node As SplineNode = spl.Nodes(point)

            MyBase.AddValidationHandlers(e, point)
            MyBase.AddValidationHandlers(e, node.TangentPoint)
            AddHandler point.Validated, AddressOf spl.Point_Validated
            AddHandler node.TangentPoint.Validated, AddressOf spl.TangentPoint_Validated

        End Sub

        Public Overrides Sub RemoveValidationHandlers(ByVal e As eEntity, ByVal item As IValidation)

            MyBase.RemoveValidationHandlers(e, item)

            Dim spl As eSplineShape = CType(e, eSplineShape)
            Dim point As Vector2d = CType(item, Vector2d)
            Dim node As SplineNode = spl.Nodes(point)

            MyBase.RemoveValidationHandlers(e, node.TangentPoint)
            RemoveHandler point.Validated, AddressOf spl.Point_Validated
            RemoveHandler node.TangentPoint.Validated, AddressOf spl.TangentPoint_Validated

        End Sub

#Region "cBoundary Interface"

        ''' <summary>
        ''' Returns all BoundarySegments that define a SplineShape object.
        ''' </summary>
        Public Function GetAllBoundaries(ByVal e As eEntity, ByVal sc As SelectionContext) As List(Of BoundarySegment) Implements IcBoundary.GetAllBoundaries

            Dim retList As New List(Of BoundarySegment)
            Dim points As ReadOnlyList(Of Vector2d) = CType(e, eSplineShape).FencePoints

            For i As Integer = 0 To points.Count - 2
                retList.Add(BoundarySegment.NewLineSegment(e, points(i), points(i + 1), OnSegmentOptionEnum.IncludingEnds), False)
            Next

            Return retList

        End Function

#End Region

        Public Function Break(ByVal e As eEntity, ByVal point As Vector2d, ByVal pickRadius As Double, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcBreak.Break

            Dim splineShape As eSplineShape = CType(e, eSplineShape)

            'Get the closest segment of the shape and get resulting points on the curve:
            Dim fenceSegmentIndex, spineSegmentIndex As Integer
            Dim pu As Vector2d = GetClosestPointOnCurve(splineShape, point, fenceSegmentIndex, spineSegmentIndex)
            Dim distance As Double = Vector2d.Distance(point, pu)
            If distance > pickRadius Then Return False
            Dim fencePoints As ReadOnlyList(Of Vector2d) = splineShape.Points
            Dim newNodes As New List(Of SplineNode)

            'Get the tangent at the point to break:
            Dim t As Vector2d = eSplineShape.GetTangent(splineShape, fenceSegmentIndex)

            'Create a SplineShape of the breaking object:
            Dim ims As eSplineShape = New eSplineShape(CadPanel.CurrentEntityList)
            ' The new shape must be open because AddNodes throws otherwise. It is closed again
            ' before being returned.
            ims.Open()
            eEntity.AssignPartial(e, ims)
            Dim origNode, newNode As SplineNode
            For i As Integer = 0 To fencePoints.Count - 2
                origNode = splineShape.Nodes(fencePoints(i))
                newNode = New SplineNode(ims, CType(fencePoints(i), Vector2d).Clone)
                Vector2d.Assign(origNode.Tangent, newNode.Tangent)
                Vector2d.Assign(origNode.TangentPoint, newNode.TangentPoint)
                newNode.IsTangentCustom = origNode.IsTangentCustom
                newNodes.Add(newNode, False)
            Next

            ' The nodes are rotated spineSegmentIndex + 1 times, so the node after the broken
            ' segment comes first. Example: with five nodes and spine segment 2, the order
            ' becomes 3, 4, 0, 1, 2, and the break lies between the last node and the first.
            For i As Integer = 0 To spineSegmentIndex
                newNodes.Add(newNodes(0), False)
                newNodes.RemoveAt(0)
            Next
            newNode = newNodes(0)
            ' A node is added at the break point unless one already sits there, so the new
            ' shape starts at pu. The same check at the end makes it finish at pu.
            If newNode.Point <> pu Then
                newNode = New SplineNode(ims, CType(pu, Vector2d).Clone)
                newNodes.Insert(0, newNode, False)
            End If
            ' Both end nodes take the curve tangent at the break so the pieces keep the
            ' original direction there. Their tangent points follow the same point + tangent *
            ' factor rule that Parameterize uses.
            newNode.IsTangentCustom = True
            Vector2d.Assign(t, newNode.Tangent)
            Vector2d.Assign(newNode.Point + newNode.Tangent * eSplineShape.lTangentLengthFactor, newNode.TangentPoint)

            newNode = newNodes.Last
            If newNode.Point <> pu Then
                newNode = New SplineNode(ims, CType(pu, Vector2d).Clone)
                newNodes.Add(newNode, False)
            End If
            newNode.IsTangentCustom = True
            Vector2d.Assign(t, newNode.Tangent)
            Vector2d.Assign(newNode.Point + newNode.Tangent * eSplineShape.lTangentLengthFactor, newNode.TangentPoint)

            ims.AddNodes(newNodes)
            ims.Close()
            retEntities.Add(ims, False)
            Return True

        End Function

        Protected Friend Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)
            Dim spl As eSplineShape = CType(e, eSplineShape)
            MainClassLibrary.BoundingBox.CalculateExtents(spl.BoundingBox, spl.lBoundingPoints)
        End Sub

        ''' <summary>
        ''' Draws SplineShape to Viewport.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <param name="args"></param>
        ''' <remarks></remarks>
        Public Overrides Sub DrawClassSpecific(ByVal e As IeEntity, ByVal args As DrawArgs)

            Dim spl As eSplineShape = CType(e, eSplineShape)

            'Store points in a local variable:
            Dim points As ReadOnlyList(Of Vector2d) = CType(e, eSplineShape).Points

            Dim tPen As Pen = CType(args.LinePen.Clone, Pen)
            ' With fewer than three distinct points, only the line between the first two
            ' points is drawn, with no fill, handles or labels.
            If points.Count < 4 Then
                TormeVex.Layer.SetPenWidth(args.LinePen, Math.Max(args.LinePen.Width, args.TransformPCS.ToPCS(spl.Thickness)))
                Dim p0 As PointF = args.TransformPCS.ToPCS(points(0))
                Dim p1 As PointF = args.TransformPCS.ToPCS(points(1))
                args.Graphics.DrawLine(tPen, p0, p1)
                tPen.Dispose()
                Return
            End If

            Dim i As Integer
            If args.ShouldDrawSelected(e) Then
                ' TangentOpacity runs from 0 to 10 and is mapped onto alpha 0 to 255. The
                ' default of 1 gives CInt(25.5), which is 26.
                tPen.Color = Color.FromArgb(CInt(lTangentOpacity / 10 * 255), tPen.Color)
                For i = 0 To points.Count - 2
                    Dim point As PointF = args.TransformPCS.ToPCS(points(i))
                    Dim tangentPoint As PointF = args.TransformPCS.ToPCS(spl.Nodes(points(i)).TangentPoint)
                    args.Graphics.DrawLine(tPen, point, tangentPoint)
                Next
            End If
            tPen.Dispose()

            'Define local reference to the fence point list:
            points = CType(e, eSplineShape).FencePoints

            'Get the point coordinates in PCS. These are required by the HatchBrush class, among other classes:
            For i = 0 To points.Count - 2
                ' The fence points are transformed into PCSPoints, which must already be sized
                ' by Parameterize. The hatch fill and the outline both read them.
                spl.PCSPoints(i) = args.TransformPCS.ToPCS(points(i))
            Next

            If HatchBrush.DrawInContext(spl.lHatchPattern, args) Then
                HatchBrush.FillPolygon(e, args, spl.PCSPoints)
            End If

            If (args.GraphicsContext And GraphicsContextEnum.Vector) Then

                TormeVex.Layer.SetPenWidth(args.LinePen, Math.Max(args.LinePen.Width, args.TransformPCS.ToPCS(spl.Thickness)))

                'Draw the closed curve:
                args.Graphics.DrawPolygon(args.LinePen, spl.PCSPoints)

                If Not spl.lFencePoints Is Nothing AndAlso spl.lFencePoints.Count > 1 Then
                    If e.DisplayHandle Then
                        TextStyle.DrawText(spl, "h" & spl.Handle.ToString,
                                           CadPanel.TextStyleDictionary.GeometricalProperties,
                                           spl.lFencePoints(0), spl.lFencePoints(1), args,
                                           MainClassLibrary.TextRenderer.RenderModeEnum.IgnoreSpecialChars)
                    End If
                    If e.CustomTag <> "" Then
                        TextStyle.DrawText(e, e.CustomTag,
                                           CadPanel.TextStyleDictionary.GeometricalProperties,
                                           spl.lFencePoints(0), spl.lFencePoints(1), args,
                                           MainClassLibrary.TextRenderer.RenderModeEnum.Default)
                    End If
                End If

                'Process all the settings in the entity's optional display list:
                eLinearEntity.DrawDisplayedItems(e, args)

            End If

        End Sub


        Public Function Explode(entity As eEntity, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcExplode.Explode

            Dim sp As eSplineShape = CType(entity, eSplineShape)
            Dim p As ReadOnlyList(Of Vector2d) = sp.FencePoints
            Dim s As New eShape(CType(CadPanel.CurrentEntityList, EntityList))
            s.Open()
            eEntity.AssignPartial(entity, s)
            s.AddPointRange(sp.FencePoints)
            If s.Close Then
                retEntities.Add(s, False)
                Return True
            End If

            Return False

        End Function

        ''' <summary>
        ''' Returns the point U = F(Gu) where Gu is the parameter that defines the point on a spline object contained within
        ''' this entity that is closest to the test point P.  The spline is evaluated by the function F based on the spline
        ''' parameter G.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <param name="point"></param>
        ''' <param name="fenceSegmentIndex"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetClosestPointOnCurve(ByVal e As eEntity, ByVal point As Vector2d, ByRef fenceSegmentIndex As Integer, ByRef spineSegmentIndex As Integer) As Vector2d

            'The closest point is found on the fence points, which are the same points that are used by
            'DrawClassSpecific to draw the curve.

            Dim sp As eSplineShape = CType(e, eSplineShape)
            Dim p As Vector2d, dMin As Double, d As Double
            Dim fence As ReadOnlyList(Of Vector2d) = sp.FencePoints
            Dim retPoint As Vector2d = Nothing
            Dim first As Boolean = True

            For i As Integer = 0 To fence.Count - 2
                p = Vector2d.Nearest(point, fence(i), fence(i + 1), OnSegmentOptionEnum.IncludingEnds)
                d = Vector2d.Distance(p, point)
                ' If there are fewer than two fence points, Nothing is returned and the index
                ' arguments are left unchanged.
                If first OrElse d < dMin Then
                    dMin = d
                    fenceSegmentIndex = i
                    retPoint = p
                    first = False
                End If
            Next

            spineSegmentIndex = eSplineShape.GetSegmentIndex(sp, fenceSegmentIndex)

            Return retPoint

        End Function

        Public Overloads Overrides Function GetNew(ByVal eLst As EntityList) As eEntity

            Return New eSplineShape(eLst)

        End Function

        Public Function GetOffsetClone(ByVal e As eEntity, ByVal point As Vector2d, ByVal distance As Double) As eEntity Implements IcOffset.GetOffsetClone

            If distance <= 0 Then Throw New Exception("distance must be > 0")

            Dim s As eSplineShape = CType(e, eSplineShape)
            Dim fencepoints As ReadOnlyList(Of Vector2d) = s.Points

            Dim a As Double
            Dim v As Vector2d, p0, p1, p2, m, n, pt As Vector2d
            Dim k As Integer
            Dim newPoints As New List(Of Vector2d)
            Dim os As eSplineShape
            Dim direction As Short 'Specifies if the new point is to be added or subtracted --this is necessary for offset calculation.

            ' The offset goes outward or inward depending on whether the pick point is inside
            ' the shape, combined with the winding order of the points. The sign flips when
            ' exactly one of the two is true.
            If s.PointsCounterClockwise = s.Contains(point, True, 1.0E-12) Then
                direction = 1
            Else
                direction = -1
            End If
            Dim i As Integer
            Dim l As Integer = fencepoints.Count
            For i = 0 To fencepoints.Count - 2
                ' This is the previous distinct point with wrap-around. The list holds l - 1
                ' distinct points plus the closing copy. With l = 5, i = 0 gives index 3 (the
                ' last distinct point) and i = 2 gives index 1.
                p0 = fencepoints((l + i - 2) Mod (l - 1))
                p1 = fencepoints(i)
                p2 = fencepoints(i + 1)
                m = Vector2d.UnitVector(p0 - p1)
                n = Vector2d.UnitVector(p2 - p1)
                a = Vector2d.Dot(m, n)
                'Check if m and n are collinear:
                If Math.Abs(a) = 1 Then
                    'Handle the case where m and n are collinear:
                    v = Vector2d.GetRotated90(m, False)
                    a = -distance
                Else
                    'Handle general case where m and n are not collinear:
                    v = Vector2d.UnitVector(m + n)
                    ' The corner moves along the bisector v by a distance chosen so that it
                    ' ends up the offset distance from both adjacent edges. Example: m = (1,0)
                    ' and n = (0,1) give v = (0.7071, 0.7071) and a z cross component of
                    ' -0.7071. For distance 1, a = -1.414, which moves the corner by (1,1).
                    a = distance / Vector2d.Cross(v, m)(2)
                End If
                pt = p1 + direction * a * v
                newPoints.Add(pt, False)
            Next i

            'Need to ensure that none of the segments intersect.  The best way to do this
            'is to run collision detection on each segment and define a parameterization
            'for each segment.  Each vector segment can be parameterized by defining a specific
            'equation to parameterize it based on the s and t vectors. Where the stare reversed
            'wthin interesecting segment, then the intersection with the lowest parameter
            'should be used.

            'Perform this check, but just using a simpler approach --eliminating the point for
            'now:
            Dim v0, v1 As Vector2d
            Dim uMin As Vector2d = Nothing
            Dim parStop As Boolean
            p0 = newPoints(0)
            i = 1
            While i < newPoints.Count - 1
                v0 = newPoints(i)
                v1 = v0
                k = i + 1
                parStop = False
                While k < newPoints.Count And Not parStop
                    v = newPoints(k)
                    'Find the intersection between line segment (p0,v0) and (v1,v)
                    If Vector2d.Intersection(p0, v0, OnSegmentOptionEnum.ExcludingEnds, _
                                              v1, v, OnSegmentOptionEnum.ExcludingEnds, _
                                              uMin) = IntersectionResult.Point Then
                        ' Edge (p0, v0) is tested against every later edge, with shared
                        ' endpoints excluded. On the first crossing, points i to k - 1 are
                        ' replaced by the crossing point, which cuts away the loop that the
                        ' offset formed.
                        newPoints.RemoveRange(i, k - i)
                        newPoints.Insert(i, uMin, False)
                        parStop = True
                    End If
                    v1 = v
                    k += 1
                End While
                p0 = v0
                i += 1
            End While

            os = New eSplineShape(s.EntityList)
            os.Open()
            eEntity.AssignPartial(s, os)
            os.AddPointRange(newPoints)
            os.Close()
            ' The offset points become spline control points. If the result has under three
            ' points or crossing edges, Nothing is returned instead of a shape.
            If os.IsValid Then
                Return os
            Else
                Return Nothing
            End If

        End Function

        Protected Friend Overrides Function Indexes(ByVal e As IeEntity, ByVal b As IBox) As Boolean

            Dim sp As eSplineShape = CType(e, eSplineShape)

            ' The cheap bounding-box test comes first. The fence points are tested only when
            ' it fails.
            If Box.Contains(b, sp.BoundingBox, True) Then Return True

            Return Box.Contains(b, sp.FencePoints.ToArray, True)

        End Function

        Public Overrides Function PrintInContext(ByVal e As eEntity, ByVal args As DrawArgs) As Boolean
            If (args.GraphicsContext And GraphicsContextEnum.Vector) > 0 Then
                Return True
            ElseIf (args.GraphicsContext And GraphicsContextEnum.Bitmap) > 0 Then
                Return HatchBrush.DrawInContext(CType(e, IeHatch).HatchPattern, args)
            Else
                ' Any graphics context other than vector, PDF fill or PDF hatch throws.
                Throw New Exception("DrawArgs.GraphicsContext '" & args.GraphicsContext.ToString & "' not expected.")
            End If
        End Function

        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean

            Dim sp As eSplineShape = CType(e, eSplineShape)

            Dim ref As ReadOnlyList(Of Vector2d) = sp.FencePoints

            For i As Integer = 0 To ref.Count - 2
                If Vector2d.Intersection(ref(i), ref(i + 1), OnSegmentOptionEnum.IncludingEnds,
                                         point0, point1, OnSegmentOptionEnum.IncludingEnds) = IntersectionResult.Point Then Return True
            Next

            Return False

        End Function

        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As Boolean

            Dim sp As eSplineShape = CType(e, eSplineShape)

            Dim ref As ReadOnlyList(Of Vector2d) = sp.FencePoints
            Dim dummy As Vector2d = Nothing

            For i As Integer = 0 To ref.Count - 2
                ' The shape's thickness widens the pick band around each fence segment.
                If Vector2d.OnSegment(point, ref(i), ref(i + 1), sp.lThickness, 0, dummy, radius) Then Return True
            Next

            Return False

        End Function

        Public Overrides Function Selects(ByVal e As IeEntity, ByVal b As MainClassLibrary.IBox, ByVal crossing As Boolean) As Boolean
            Dim sp As eSplineShape = CType(e, eSplineShape)
            Return Box.Contains(b, sp.FencePoints.ToArray, crossing)
        End Function

        ''' <summary>
        ''' Returns a polar point that represents the nearest point to the viewports CursorLocation on this shape object. The returned point includes both the cartesian and polar coordinates.
        ''' </summary>
        Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean

            Dim sp As eSplineShape = CType(e, eSplineShape)

            'Local variables used for editing when a point is constrained to a Shape object:
            Dim d, dMin As Double
            Dim iMin As Integer

            'The user requests a list of locations or points of interest to be returned. As long
            'as one of these points is within a predefined distance rho from the cursor location, it
            'can be snapped to.

            'Find the closest point on the shape to the point to be constrained (PTBC), if it exists:
            Dim index As Integer

            'Declare a local reference to the points array:
            Dim nu As Vector2d = Nothing
            Dim h_points() As Vector2d = Nothing
            Dim points As ReadOnlyList(Of Vector2d) = sp.FencePoints

            Dim lastSegmentIndex As Integer
            Dim u_nu As Vector2d = Nothing

            'This variable is used to determine the last index of the closest segment.
            'This variable is different for when the SplineShape is open or closed.
            If sp.IsOpen Then
                ' While the shape is open for editing, snapping stops at FencePointLimit and
                ' does not run to the closing point.
                lastSegmentIndex = sp.FencePointLimit
            Else
                lastSegmentIndex = points.Count - 2
            End If
            If lastSegmentIndex < 0 Then Return False

            For i As Integer = 0 To lastSegmentIndex
                d = Vector2d.Distance(sc.PointToConstrain, points(i), points(i + 1), OnSegmentOptionEnum.IncludingEnds, nu)
                If i = 0 OrElse d < dMin Then
                    dMin = d
                    iMin = i
                    u_nu = nu.Clone
                End If
            Next
            Dim snapped_to_segment As Boolean = dMin <= sc.PickRadius
            If Not snapped_to_segment Then Return False


            Dim p As Vector2d
            index = iMin
            nu = u_nu
            For Each constraint As SnapFlagsEnum In sc.FlagsList

                p = sc.PointToConstrain.Clone

                Select Case constraint

                    Case SnapFlagsEnum.EndPoint

                    Case SnapFlagsEnum.Midpoint

                    Case SnapFlagsEnum.Center

                    Case SnapFlagsEnum.Insertion

                        ' Insertion snaps only when properties are calculated automatically.
                        ' If both centroids are displayed, the one nearer the cursor is used.
                        If sp.AutoCalcProperties Then
                            Dim pi As Vector2d
                            If sp.DisplayCentroidPlastic AndAlso sp.DisplayCentroid Then
                                pi = Vector2d.Closest(sc.PointToConstrain, {sp.Centroid, sp.CentroidPlastic})
                            ElseIf sp.DisplayCentroidPlastic Then
                                pi = sp.CentroidPlastic
                            Else
                                pi = sp.Centroid
                            End If
                            Vector2d.Assign(pi, p)
                            sc.SnapSets.Add(New SnapSet(sc, constraint, p, sp))
                        End If

                    Case SnapFlagsEnum.Nearest

                        Vector2d.Assign(nu, p)
                        sc.SnapSets.Add(New SnapSet(sc, constraint, p, sp))

                    Case SnapFlagsEnum.Perpendicular

                        'Perpendicular points to this shape are only searched for if BasePoint is specified:
                        If Not sc.BasePoint Is Nothing Then

                            Dim d0, d1, d2 As Double
                            For i As Integer = 0 To lastSegmentIndex
                                If i = 0 Then
                                    p = points(1)
                                    d0 = Vector2d.Distance(sc.BasePoint, points(0))
                                    d1 = Vector2d.Distance(sc.BasePoint, points(1))
                                    d2 = Vector2d.Distance(sc.BasePoint, points(2))
                                End If
                                ' A fence vertex is a perpendicular candidate when its
                                ' distance to BasePoint is a local extreme, meaning strictly
                                ' above or strictly below both neighbours. Distances 5, 3 and
                                ' 4 give (3 - 5) * (3 - 4) = 2 > 0. This needs at least three
                                ' fence points.
                                If (d1 - d0) * (d1 - d2) > 0 AndAlso Not Vector2d.Eq(p, sc.BasePoint, 0) Then
                                    sc.SnapSets.Add(New SnapSet(sc, constraint, p, sp))
                                End If
                                d0 = d1
                                d1 = d2
                                ' Indices past lastSegmentIndex wrap to the start of the list,
                                ' so the vertices around the closing point are tested too.
                                d2 = If(i + 2 >= lastSegmentIndex, _
                                    Vector2d.Distance(sc.BasePoint, points(i + 2 - lastSegmentIndex)), _
                                    Vector2d.Distance(sc.BasePoint, points(i + 3)))
                                p = If(i + 1 >= lastSegmentIndex, points(i + 1 - lastSegmentIndex), points(i + 2))
                            Next

                        End If

                    Case SnapFlagsEnum.Intersection

                        If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
                            sc.IntersectionArgs.SetLineArgs(sc, sp, nu, points(index), points(index + 1), OnSegmentOptionEnum.IncludingEnds)
                        Else

                            For i As Integer = 0 To lastSegmentIndex
                                Select Case sc.IntersectionArgs.SegmentType
                                    Case IntersectionArgs.SegmentTypeEnum.Arc
                                        If Vector2d.Intersection(points(i), points(i + 1), OnSegmentOptionEnum.IncludingEnds,
                                                                 sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius,
                                                                 sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle, sc.IntersectionArgs.OnSegmentOption, h_points) = IntersectionResult.Point Then
                                            Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, h_points), p)
                                            sc.SnapSets.Add(New SnapSet(sc, constraint, p, sp))
                                        End If
                                    Case IntersectionArgs.SegmentTypeEnum.Circle
                                        If Vector2d.Intersection(points(i), points(i + 1), sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, OnSegmentOptionEnum.IncludingEnds, h_points) = IntersectionResult.Point Then
                                            Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, h_points), p)
                                            sc.SnapSets.Add(New SnapSet(sc, constraint, p, sp))
                                        End If
                                    Case IntersectionArgs.SegmentTypeEnum.Line
                                        ' Segments that share a point object with the line
                                        ' being intersected are skipped. This keeps an edge
                                        ' from reporting an intersection with itself or at a
                                        ' shared endpoint.
                                        If (sc.IntersectionArgs.Point0 IsNot points(i)) AndAlso
                                           (sc.IntersectionArgs.Point0 IsNot points(i + 1)) AndAlso
                                           (sc.IntersectionArgs.Point1 IsNot points(i)) AndAlso
                                           (sc.IntersectionArgs.Point1 IsNot points(i + 1)) AndAlso
                                           Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption, _
                                                                 points(i), points(i + 1), OnSegmentOptionEnum.IncludingEnds, p) = IntersectionResult.Point Then
                                            sc.SnapSets.Add(New SnapSet(sc, constraint, p, sp))
                                        End If
                                End Select

                            Next

                        End If

                End Select

            Next

            Return True

        End Function

#Region "    IcAssignPartialHomogeneous Interface"
        Public Sub AssignPartialHomogeneous(ByVal source As eEntity, ByVal dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
            Dim src As eSplineShape = CType(source, eSplineShape)
            Dim dst As eSplineShape = CType(dest, eSplineShape)
            dst.Tension = src.Tension
        End Sub

        Protected Friend Overrides ReadOnly Property IOPropertyNames() As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property

        Protected Friend Overrides Sub GetClassSpecificDependecies(ByVal e As IeEntity, ByRef dependencyList As DependencyList)
        End Sub

        Protected Friend Overrides Function ReadClassSpecificData(e As IeEntity, tr As Rdr, fileVersion As System.Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean

            Dim spl As eSplineShape = CType(e, eSplineShape)
            Dim vals As String()
            Dim nodeCnt As Integer = Integer.Parse(MainClassLibrary.Reflection.ParseAssignmentString(tr.ReadLine))
            tr.ReadBlankLines()

            Dim nodes As New List(Of SplineNode)

            For i As Integer = 0 To nodeCnt - 1
                vals = tr.ReadLine.Split(New Char() {";"c})
                Dim node As New SplineNode(e, Vector2d.Parse(vals(0)))
                node.IsTangentCustom = Boolean.Parse(vals(1))
                Vector2d.Assign(CType(VectorBase.ConvertFrom(vals(2).Trim), VectorBase), node.Tangent)
                ' Tangent points are not stored; they are rebuilt as point + tangent *
                ' TangentLengthFactor. A different factor at load time moves the handles but
                ' not the curve.
                Vector2d.Assign(eSplineShape.lTangentLengthFactor * node.Tangent + node.Point, node.TangentPoint)
                nodes.Add(node, False)
            Next

            spl.AddNodes(nodes)
            Return True

        End Function

        Protected Friend Overrides Sub WriteClassSpecificData(ByVal e As IeEntity, tw As System.IO.TextWriter, ioContext As IOContextEnum)

            Dim node As SplineNode
            Dim spl As eSplineShape = CType(e, eSplineShape)

            ' The count written is the number of distinct points, since the closing entry is
            ' not saved. Each following line holds a point, IsTangentCustom and the tangent,
            ' separated by semicolons.
            tw.WriteLine("PointCount = " & CStr(spl.Points.Count - 1))

            tw.WriteLine("Point; IsTangentCustom; Tangent")
            For i As Integer = 0 To spl.Points.Count - 2
                node = spl.Nodes(spl.Points(i))
                tw.WriteLine(spl.Points(i).ToString & "; " & node.IsTangentCustom.ToString & "; " & node.Tangent.ToString)
            Next

        End Sub
#End Region

#Region "    IcTransformable interface"

        Protected Friend Overrides Sub PreTransform(ByVal transformType As eEntity.TransformTypeEnum, ByVal child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)
            ' PostTransform clears this flag, which triggers one parameterization after the
            ' whole transform.
            CType(child, eSplineShape).SkipParameterization = True
        End Sub

        Protected Friend Overrides Sub PostTransform(ByVal transformType As eEntity.TransformTypeEnum, ByVal child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)
            CType(child, eSplineShape).SkipParameterization = False
        End Sub

        ''' <summary>
        ''' Transforms the specified eSplineShape entity that is cast as an IeEntity, by the specified TransformProvider.  The transform
        ''' provider can reflect a translation and uniform scale only.
        ''' </summary>
        Public Overrides Sub Transform(ByVal e As IeEntity, ByVal tp As TransformProvider, ByVal inverse As Boolean, ByVal annoMetaScale As Double)

            Dim spl As eSplineShape = CType(e, eSplineShape)

            ' Grip validation is switched off so each moved point does not trigger its own
            ' handlers. The custom tangents are then rebuilt from the moved tangent points
            ' before parameterization runs again.
            spl.SkipParameterization = True

            'Do not calculate any VectorBaseChanged events until all of the transformations have been processed.
            For Each g As Grip In e.Grips
                g.GrippedPoint.CausesValidation = False
            Next

            'Apply the tranform:
            If inverse Then
                Grip.Transform(e.Grips, tp.MatrixInv)
                spl.lThickness /= tp.Scale
            Else
                Grip.Transform(e.Grips, tp.Matrix)
                spl.lThickness *= tp.Scale
            End If


            For Each g As Grip In e.Grips
                g.GrippedPoint.CausesValidation = True
            Next


            'Update the custom tangents from the transformed tangent points:
            For Each n As SplineNode In spl.lNodes.Values
                If n.IsTangentCustom Then
                    Vector2d.Assign((CType(n.TangentPoint, Vector2d) - n.Point) / eSplineShape.TangentLengthFactor, n.Tangent)
                End If
            Next

            ' Setting this to False calls Parameterize, so the fence points are rebuilt once
            ' from the transformed nodes.
            spl.SkipParameterization = False

        End Sub

        Public Overrides Sub Translate(ByVal e As IeEntity, ByVal v As Vector2d)

            Dim sp As eSplineShape = CType(e, eSplineShape)
            Dim g As LinkedGrip
            For Each g In sp.Grips
                g.GrippedPoint.CausesValidation = False
            Next

            MyBase.Translate(e, v)

            For Each g In sp.Grips
                g.GrippedPoint.CausesValidation = True
            Next

        End Sub

#End Region

    End Class

#End Region

    Friend lBoundingPoints As New List(Of Vector2d)({})

    Private lFencePointLimit As Integer 'This variable is used to define the last index fence point on the last segment of an Open Spline object.
    Private lFencePoints As New List(Of Vector2d)({})

    Private fenceSegmentMap As New Dictionary(Of Integer, Integer) 'Maps the index of spline points to the index of fence points.

    Private lNodes As New Dictionary(Of Vector2d, SplineNode)
    Friend PCSPoints() As PointF
    ''' <summary>
    ''' Backing field for points
    ''' </summary>
    Private lPoints As New List(Of Vector2d)({})
    Protected lPointsCounterClockwise As Boolean
    Private lSkipParameterization As Boolean
    Private lTension As Double = 0.5

    Private Shared lDiscretezationTolerance As Double = 0.001
    Private Shared lTangentLengthFactor As Double = 0.2
    Private Shared lTangentOpacity As Double = 1

    <NumericValidationAttributes(UseRangeEnum.Both, 0, 0.1, True, False, False)>
    Public Shared Property DiscretezationTolerance As Double
        Get
            Return lDiscretezationTolerance
        End Get
        Set(value As Double)
            lDiscretezationTolerance = value
        End Set
    End Property

    Public Shadows ReadOnly Property EntityClass As cSplineShape
        Get
            Return CType(MyBase.EntityClass, cSplineShape)
        End Get
    End Property

    Public ReadOnly Property FencePointCount As Integer Implements IeFencePointList.FencePointCount, IeMeshableShape.FencePointCount
        Get
            Return lFencePoints.Count
        End Get
    End Property

    Private ReadOnly Property FencePointLimit As Integer
        Get
            Return lFencePointLimit
        End Get
    End Property

    Public ReadOnly Property FencePoints As ReadOnlyList(Of Vector2d) Implements IeFencePointList.FencePoints, IeMeshableShape.FencePoints
        Get
            Return lFencePoints.ReadOnlyList
        End Get
    End Property

    Default Friend ReadOnly Property Nodes(ByVal point As Vector2d) As SplineNode
        Get
            ' Returns Nothing for a point that is not a node of this spline.
            If lNodes.ContainsKey(point) Then
                Return lNodes(point)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property PointCount As Integer Implements IePointList.PointCount
        Get
            Return lPoints.Count
        End Get
    End Property

    Public ReadOnly Property Points As ReadOnlyList(Of Vector2d) Implements IePointList.Points
        Get
            Return lPoints.ReadOnlyList
        End Get
    End Property

    Public ReadOnly Property PointsCounterClockwise As Boolean Implements IeMeshableShape.PointsCounterClockwise
        Get
            Return lPointsCounterClockwise
        End Get
    End Property

    Friend Property SkipParameterization As Boolean
        Get
            Return lSkipParameterization
        End Get
        Set(value As Boolean)
            lSkipParameterization = value
            ' Clearing the flag always reparameterizes, even if it was already False.
            If Not value Then Parameterize(Me)
        End Set
    End Property

    <NumericValidationAttributes(UseRangeEnum.Both, 0, 1, True, False, False)>
    Public Shared Property TangentLengthFactor As Double
        Get
            Return lTangentLengthFactor
        End Get
        Set(value As Double)
            lTangentLengthFactor = value
        End Set
    End Property

    <NumericValidationAttributes(UseRangeEnum.Both, 0, 10, False, False, False)>
    Public Shared Property TangentOpacity As Double
        Get
            Return lTangentOpacity
        End Get
        Set(value As Double)
            lTangentOpacity = value
        End Set
    End Property

    <NumericValidationAttributes(UseRangeEnum.Both, 0.1, 0.9, False, False, False)>
    Public Property Tension As Double
        Get
            Return lTension
        End Get
        Set(value As Double)
            If Not IsOpen Then Throw New Exception("Entity not valid for editing; call 'Open' method first.")
            ' Setting the same value returns before reparameterization. The validation range
            ' of 0.1 to 0.9 keeps (1 - tension) between 0.1 and 0.9.
            If value = lTension Then Return
            lTension = value
            If Not lSkipParameterization Then Parameterize(Me)
        End Set
    End Property

    Public Sub New(ByVal eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cSplineShape)))
    End Sub

    ''' <summary>
    ''' Adds the nodes to the spline. When the spline is empty, the first point is also added at the end of
    ''' the point list so that the spline is closed.
    ''' </summary>
    ''' <param name="nodes"></param>
    Friend Sub AddNodes(ByVal nodes As List(Of SplineNode))

        If Not IsOpen Then Throw New Exception("Not open for editing.")

        If nodes Is Nothing OrElse nodes.Count = 0 Then Return

        Dim index As Integer = lPoints.Count

        If index = 0 Then
            For Each node As SplineNode In nodes
                lPoints.Add(node.Point, False)
                lNodes.Add(node.Point, node)
                EntityClass.AddValidationHandlers(Me, node.Point)
            Next
            'The first point is defined at the beginning and end of the points list:
            If nodes(0).Point IsNot nodes.Last.Point Then
                ' An empty spline is closed by repeating the first point, unless the caller's
                ' last node already uses that point.
                lPoints.Add(nodes(0).Point, False)
            End If
        Else
            For Each node As SplineNode In nodes
                lPoints.Insert(index - 1, node.Point, False)
                index += 1
                lNodes.Add(node.Point, node)
                EntityClass.AddValidationHandlers(Me, node.Point)
            Next
        End If

        OnPointListChanged()

    End Sub

    ''' <summary>
    ''' Adds a VectorBase object to the collection of PointD points.  Returns false if the number of points
    ''' in the collection is equal to one and the VectorBase translated to a copy of the first PointD.
    ''' All of the points in the PointCollection object have the same Z value which is either zero or the
    ''' Z value of the first VectorBase in the collection if the collection is empty.
    ''' </summary>
    Public Function AddPoint(ByRef point As Vector2d) As Boolean Implements IePointList.AddPoint

        If Not IsOpen Then Throw New Exception("Not open for editing.")
        'If the list is empty or the first element in the collection is different from the first element to be added,
        'then add the point to the list:

        Dim index As Integer = lPoints.Count

        ' An empty list receives the point twice, once as the first entry and once as the
        ' closing entry. Later points go in before the closing entry, and a refused insertion
        ' adds no node or handler.
        If lPoints.Count = 0 Then
            lPoints.Add(point, False)
            lPoints.Add(point, False)
        ElseIf Not lPoints.Insert(lPoints.Count - 1, point, True) Then
            Return False
        End If

        lNodes.Add(point, New SplineNode(Me, point))
        EntityClass.AddValidationHandlers(Me, point)

        OnPointListChanged()

        Return True

    End Function

    'Used primarily by the save and load operations, and by this class:
    ''' <summary>
    ''' Adds a range of Vector object to the collection of Vector points.  Returns false if the collection
    ''' is empty initially and only has one point, or if all of the points in the VectorCollection do not
    ''' have the same Z value.
    ''' </summary>
    Public Function AddPointRange(ByVal points As IList(Of Vector2d)) As Boolean Implements IePointList.AddPointRange

        If Not IsOpen Then Throw New Exception("Not open for editing.")
        If points Is Nothing OrElse points.Count = 0 Then Return False

        'If the list is empty or the first element in the collection is different from the first element to be added,
        'then add the point to the list:
        Dim index As Integer = lPoints.Count

        If index = 0 Then
            lPoints.AddRange(points)
            If lPoints(0) IsNot lPoints.Last Then
                lPoints.Add(points(0), False)
            End If
        ElseIf Not lPoints.InsertRange(True, index - 1, points) Then
            Return False
        End If

        For Each p As Vector2d In points
            lNodes.Add(p, New SplineNode(Me, p))
        Next

        EntityClass.AddValidationHandlers(Me, points)

        OnPointListChanged()

        Return True

    End Function


    Protected Overrides Sub CalculateGeometricalPropertiesInternal()

        If IsHollowShape Then
            Vector2d.CalculateGeometricalProperties(lFencePoints, lThickness, lCentroid, lLength, lArea, lIx, lIy, lIz, lSx, lSy)
            Vector2d.CalculatePlasticSectionModuli(lFencePoints, lThickness, lCentroidPlastic, lZx, lZy, 100, 0.0001)
        Else
            Vector2d.CalculateGeometricalProperties(lFencePoints, lCentroid, lLength, lArea, lIx, lIy, lIz, lSx, lSy, lPointsCounterClockwise)
            Vector2d.CalculatePlasticSectionModuli(lFencePoints, lCentroidPlastic, lZx, lZy, 10, 0.0001)
        End If

    End Sub

    Protected Overrides Sub CalculateSplitAreaProperties(ByVal axisIndex As Integer, ByVal axisOrdinate As Double, ByRef retAreas() As Double, ByRef retCentroids() As Double)
        If IsHollowShape Then
            Vector2d.CalculateSplitAreaProperties(lFencePoints, lThickness, axisIndex, axisOrdinate, retAreas, retCentroids)
        Else
            Vector2d.CalculateSplitAreaProperties(lFencePoints, axisIndex, axisOrdinate, retAreas, retCentroids)
        End If
    End Sub


    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean

        ' The count includes the closing entry, so 4 means three distinct points.
        If lPoints.Count <= 3 Then
            msg = "Shape must have at least three points."
            Return False
        ElseIf EdgesIntersect(Me) Then
            msg = "Edges of shape cannot intersect, and shape must have segments of nonzero length."
            Return False
        End If

        msg = ""
        Return True

    End Function

    ''' <summary>
    ''' Removes all points and nodes from the spline.
    ''' </summary>
    Public Sub ClearPoints() Implements IePointList.ClearPoints

        If Not IsOpen Then Throw New Exception("Not open for editing.")

        ' Handlers are removed before the lists are cleared so that none remain on the
        ' discarded points.
        EntityClass.RemoveValidationHandlers(Me, lPoints)
        lPoints.Clear()
        lNodes.Clear()
        OnPointListChanged()

    End Sub


    ''' <summary>
    ''' Determines whether or not a vector lies within the polygon defined by the fence points.  Points on the boundary are
    ''' considered contained if includeOnEdge is true.
    ''' </summary>
    Public Overrides Function Contains(ByVal point As Vector2d, Optional ByVal includeOnEdge As Boolean = True, Optional ByVal fuzz As Double = 1.0E-12) As Boolean

        Return Vector2d.Contains(lFencePoints, point, includeOnEdge, fuzz)

    End Function


    ''' <summary>
    ''' Determines if a point is on an edge of a polygonal section.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function ContainsOnEdge(ByVal point As Vector2d, Optional ByVal fuzz As Double = 1.0E-12) As Boolean

        Return Vector2d.ContainsOnEdge(lFencePoints, point, fuzz)

    End Function

    Protected Overrides Sub CreateGrips()

        lGrips.Clear()
        Dim g As LinkedGrip

        'Define the grips:
        Dim gripCount As Integer = 0
        For i As Integer = 0 To lPoints.Count - 2
            g = New LinkedGrip(Me, gripCount, lPoints(i))
            lGrips.Add(g)
            gripCount += 1
        Next

        ' Tangent grips exist only for three or more distinct points. Tangent grip k + i is
        ' linked to point grip i, where k is the number of distinct points.
        If lPoints.Count >= 4 Then
            Dim sg As LinkedGrip, n0 As SplineNode
            For i As Integer = 0 To lPoints.Count - 2
                n0 = lNodes(lPoints(i))
                sg = New LinearGrip(Me, gripCount, n0.TangentPoint, Me)
                sg.Appearance = GripAppearanceEnum.RightArrow
                lGrips.Add(sg)
                g = CType(lGrips(i), LinkedGrip)
                sg.ConstrainingGrips.Add(g)
                g.ConstrainedGrips.Add(sg)
                gripCount += 1
            Next
        End If

        OnGripsCreated(New EventArgs())

    End Sub

    ''' <summary>
    ''' Returns the maximum fiber distance of the fence point polygon from the specified point.
    ''' </summary>
    ''' <param name="referencePoint">The point from which the fiber distances are measured.</param>
    ''' <param name="x">Returns the x-component associated with the maximum fiber distance from the specified point.</param>
    ''' <param name="y">Returns the y-component associated with the maximum fiber distance from the specified point.</param>
    ''' <param name="r">Returns the maximum fiber distance from the specified point.</param>
    Protected Overrides Sub FindMaxFiberDistance(ByVal referencePoint As Vector2d, ByRef x As Double, ByRef y As Double, ByRef r As Double)
        Vector2d.FindMaxFiberDistance(lFencePoints, referencePoint, x, y, r)
    End Sub

    Public Function GetAngle(ByVal g As LinearGrip) As Double Implements IeAngle.GetAngle
        'Returns the angle g.GrippedPoint-LinkedGrip.

        Return Vector2d.Angle(g.GrippedPoint - g.ConstrainingGrips.Item(0).GrippedPoint)

    End Function

    Public Function GetClosestSegment(ByVal point As Vector2d) As Integer Implements IePointList.GetClosestSegment
        'Returns the index associated with the line segment in points that is the
        'closest to the test vector point.  If no segments exist, then a value of 0 is returned.

        Dim p As Vector2d, d, dMin As Double
        Dim iMin As Integer = 0

        For i As Integer = 0 To Points.Count - 2
            p = Vector2d.Nearest(point, Points(i), Points(i + 1), OnSegmentOptionEnum.IncludingEnds)
            d = Vector2d.Distance(point, p)
            If i = 0 OrElse d < dMin Then
                dMin = d
                iMin = i
            End If
        Next

        Return iMin

    End Function

    Public Shared Function EdgesIntersect(ByVal s As eSplineShape, Optional ByVal considerLastSegment As Boolean = True) As Boolean
        'Returns True if any two edges of the spine intersect one another or if an edge has zero length.

        Dim i, j, offset As Integer
        ' Passing False leaves the closing segment out of the test.
        If considerLastSegment Then
            offset = 0
        Else
            offset = 1
        End If

        If s.lPoints.Count < 4 Then Return False

        Dim pi0, pi1, pj0, pj1 As Vector2d

        pi0 = s.lPoints.Item(0)
        For i = 1 To s.lPoints.Count - 2 - offset
            pi1 = s.lPoints.Item(i)
            ' A zero-length edge counts as an intersection. Edges are compared with their
            ' endpoints excluded, so neighbours that share a vertex do not count as crossing.
            If Vector2d.Eq(pi0, pi1, 0) Then Return True
            pj0 = pi1
            For j = i + 1 To s.lPoints.Count - 1 - offset
                pj1 = s.lPoints.Item(j)
                'Test whether lines 1 and 2 intersect one another
                If Vector2d.Intersection(pi0, pi1, OnSegmentOptionEnum.ExcludingEnds, _
                                         pj0, pj1, OnSegmentOptionEnum.ExcludingEnds) = IntersectionResult.Point Then
                    Return True
                End If
                pj0 = pj1
            Next j
            pi0 = pi1
        Next i

        Return False

    End Function

    Public Shared Function GetClosestSegment(ByVal s As eShape, ByVal point As Vector2d, ByRef returnPoint As Vector2d) As Integer
        'Returns the point and index associated with the line segment in list that is the
        'closest to the test vector point.  If no segments exist, then a value of 0 is returned.

        Dim i, iMin As Integer
        Dim p As Vector2d
        Dim d, dMin As Double

        For i = 0 To s.Points.Count - 2
            p = Vector2d.Nearest(point, s(i), s(i + 1), OnSegmentOptionEnum.IncludingEnds)
            d = Vector2d.Distance(point, p)
            If i = 0 OrElse d < dMin Then
                dMin = d
                iMin = i
                returnPoint = p
            End If
        Next

        Return iMin

    End Function

    Public Shared Function GetTangent(ByVal spl As eSplineShape, ByVal fenceSegmentIndex As Integer) As Vector2d

        Dim spineIndex As Integer = GetSegmentIndex(spl, fenceSegmentIndex)
        Dim d As Double = Vector2d.Distance(spl.lPoints(spineIndex), spl.lPoints(spineIndex + 1))
        ' The tangent has the fence segment's direction and a length of tension times the
        ' spine segment length. Example: tension 0.5, a spine segment 10 long and a fence
        ' direction of (1,0) give (5,0).
        Return spl.lTension * d * Vector2d.UnitVector(spl.lFencePoints(fenceSegmentIndex + 1) - spl.lFencePoints(fenceSegmentIndex))

    End Function

    Public Shared Function GetSegmentIndex(ByVal spl As eSplineShape, ByVal fenceSegmentIndex As Integer) As Integer

        ' The scan relies on the keys coming back in the ascending order in which Parameterize
        ' added them. It returns -1 when no mapped index exceeds fenceSegmentIndex, and also
        ' when the map is empty.
        For Each k As Integer In spl.fenceSegmentMap.Keys
            If spl.fenceSegmentMap(k) > fenceSegmentIndex Then Return k - 1
        Next

        Return -1

    End Function

    Public Function InsertPoint(ByRef point As Vector2d, ByRef index As Integer) As Boolean Implements IePointList.InsertPoint

        If Not IsOpen Then Throw New Exception("Not open for editing.")

        If lPoints.Contains(point) Then Return False

        If lPoints.Count = 0 Then
            If index <> 0 Then Return False
            'End point is always defined at the beginning and end of the points list:
            lPoints.Add(point, False)
            lPoints.Add(point, False)
        Else
            ' Inserting at index 0 makes the new point both the first entry and the closing
            ' entry, replacing the old closing copy.
            If index = 0 Then
                'End point is always defined at the beginning and end of the points list:
                lPoints.RemoveAt(lPoints.Count - 1)
                lPoints.Insert(0, point, True)
                lPoints.Add(point, False)
            Else
                lPoints.Insert(index, point, True)
            End If
        End If

        lNodes.Add(point, New SplineNode(Me, point))
        EntityClass.AddValidationHandlers(Me, point)
        OnPointListChanged()

        Return True

    End Function

    Protected Overrides Function IsSameShapeAsInternal(e As IeShape) As Boolean
        'Two splines are the same shape if their tension and all of their nodes are equal.
        Dim spl As eSplineShape = CType(e, eSplineShape)

        If spl.lTension <> lTension Then Return False
        If spl.lNodes.Count <> lNodes.Count Then Return False

        'Determine if any node of this shape is not equal to the corresponding node of the test shape.
        Dim nodes1() As SplineNode = lNodes.ToArrayValues
        Dim nodes2() As SplineNode = spl.lNodes.ToArrayValues
        ' Nodes are paired by their position in each dictionary's values. Equal shapes built
        ' in a different order are reported as different.
        For i As Integer = 0 To nodes1.Length - 1
            If Not SplineNode.Equal(nodes1(i), nodes2(i)) Then Return False
        Next

        Return True
    End Function

    Protected Overrides Sub Item_Validated(sender As Object, e As ValidatingEventArgs)
        MyBase.Item_Validated(sender, e)
        If Not lSkipParameterization Then Parameterize(Me)
    End Sub

    ''' <summary>
    ''' Calculates the tangents of the nodes that are not custom, the bounding points, and the fence points
    ''' that approximate the spline curve.
    ''' </summary>
    ''' <param name="spl"></param>
    ''' <remarks></remarks>
    Private Shared Sub Parameterize(ByVal spl As eSplineShape)
        'The unit condition (for sharing a parameter value between splines) requires that
        'N segments have N+1 point and 2N degrees of freedom because it is an open spline.
        'If it is closed spline, then there are N+3 points and 2N degrees of freedom.

        Dim n As Integer, i, j As Integer
        Dim a, b, c, d, g, h, m As Double
        Dim ux, uy As Double
        Dim n0, n1 As SplineNode
        Dim x0, y0, x1, y1, s0, t0, s1, t1 As Double 'These are the input parameters.
        Dim pt0, pt1, pc As Vector2d
        Dim nearest As Vector2d
        Dim lst As List(Of Double) = Nothing
        Dim p As Double, p0_, p1_ As Double
        Dim r0, r1 As Double
        Dim flag As Boolean

        n = spl.Points.Count
        ' The limit stays -1 when the method exits early below, and Snap then returns False.
        ' With fewer than three distinct points, the fence points, bounding points and segment
        ' map from the previous run are left as they were.
        spl.lFencePointLimit = -1 'Set the value to -1 so that no fence points can be added until the parameterization variables are set

        'The first spine segment must have a length greater than zero or a divide by zero error will occur.
        'Similarly, the spine point indexed by n - 1 and n - 2 cannot be coincident.

        If n < 4 Then Exit Sub

        Dim nu, tu As Double
        tu = DiscretezationTolerance
        'Calculate the ratio of the tangent between points to the distance between points
        'when the tangent is of unit length:
        nu = 1 - spl.lTension
        m = TangentLengthFactor

        ' Only tangents that are not custom are recomputed. The tangent is the chord between
        ' the neighbours times (1 - tension). With the default tension 0.5, neighbours at
        ' (0,0) and (4,2) give the tangent (2,1).
        For i = 0 To n - 2
            n0 = spl.lNodes.Item(spl.lPoints.Item(i))
            If Not n0.IsTangentCustom Then
                If i = 0 Then
                    'The first node uses the last spine point before the closing point:
                    Vector2d.Assign((spl.Points.Item(1) - spl.Points.Item(n - 2)) * nu, n0.Tangent)
                Else
                    Vector2d.Assign((spl.Points.Item(i + 1) - spl.Points.Item(i - 1)) * nu, n0.Tangent)
                End If
                ' Validation is suspended so that moving the tangent point does not raise
                ' TangentPoint_Validated, which would mark the tangent custom.
                n0.TangentPoint.CausesValidation = False
                Vector2d.Assign(spl.lPoints.Item(i) + n0.Tangent * m, n0.TangentPoint)
                n0.TangentPoint.CausesValidation = True
            End If
        Next i

        ' The bounding points start as the spine points, and each segment's x and y extremes
        ' are appended further down.
        spl.lBoundingPoints.Clear()
        spl.lBoundingPoints.AddRange(spl.Points)

        'Define the primary properties of the spline that are used to calculate spline parameters:
        spl.lFencePoints.Clear()
        spl.fenceSegmentMap.Clear()

        lst = New List(Of Double)({})
        For i = 0 To n - 2
            ' For spine point i, this stores the index it receives in the fence list,
            ' which is 0 for point 0. Example: if segment 0 produced fence points 0 to 3,
            ' point 1 maps to 4 and is added as fence point 4.
            spl.fenceSegmentMap.Add(i, spl.lFencePoints.Count)
            If i = n - 3 Then
                ' This records the fence count reached when spine segment n - 3 begins. Snap
                ' uses it as the last segment index while the shape is open for editing.
                spl.lFencePointLimit = spl.lFencePoints.Count - 1
            End If

            lst.Clear()

            n0 = spl.lNodes.Item(spl.lPoints.Item(i))
            n1 = spl.lNodes.Item(spl.lPoints.Item(i + 1))
            x0 = CType(spl.lPoints.Item(i), Vector2d)(0)
            y0 = CType(spl.lPoints.Item(i), Vector2d)(1)
            x1 = CType(spl.lPoints.Item(i + 1), Vector2d)(0)
            y1 = CType(spl.lPoints.Item(i + 1), Vector2d)(1)
            s0 = CType(n0.Tangent, Vector2d)(0)
            t0 = CType(n0.Tangent, Vector2d)(1)
            s1 = CType(n1.Tangent, Vector2d)(0)
            t1 = CType(n1.Tangent, Vector2d)(1)
            spl.lFencePoints.Add(spl.Points.Item(i), False)

            'Determine the discretization tolerance using the length of the spine segment.
            'This is the maximum distance that the curve may deviate from the fence segments.
            m = Math.Sqrt((x0 - x1) ^ 2 + (y0 - y1) ^ 2)
            ' Tolerance h scales with the spine segment length, with AnnotationScale / 10 as
            ' the floor. Example: tolerance 0.001, segment length 50 and annotation scale 100
            ' give h = 0.001 * Max(10, 50) = 0.05.
            h = tu * Math.Max(spl.EntityList.AnnotationScale / 10, m)
            ' Each spine segment is the cubic Hermite curve from (x0,y0) to (x1,y1) with end
            ' tangents (s0,t0) and (s1,t1). Every a, b and c below is a coefficient of its
            ' derivative, a quadratic in p. Only roots strictly inside 0 < p < 1 are kept,
            ' because p = 0 and p = 1 are the spine points themselves.
            ux = (x1 - x0) / m
            uy = (y1 - y0) / m

            '1. Find where the derivative of the curve is parallel to the spine segment:
            a = -(3 * s0 + 6 * x0 - 6 * x1 + 3 * s1) * uy _
                + (3 * t0 + 6 * y0 - 6 * y1 + 3 * t1) * ux
            b = -(-6 * x0 + 6 * x1 - 4 * s0 - 2 * s1) * uy _
                + (-6 * y0 + 6 * y1 - 4 * t0 - 2 * t1) * ux
            c = -s0 * uy + t0 * ux
            d = (b ^ 2 - 4 * a * c)

            ' Here a, b and c are the derivative crossed with the unit spine direction (ux,
            ' uy). A root is where the curve runs parallel to the spine segment, which is
            ' where it bulges farthest from it. These parameters seed lst, so they always
            ' become fence points. When a is near zero the equation is treated as linear; when
            ' the discriminant is near zero the double root is used; a negative discriminant
            ' adds nothing.
            If Math.Abs(a) < 1.0E-12 OrElse Math.Abs(d) < 1.0E-12 Then
                If Math.Abs(a) < 1.0E-12 Then
                    p = -c / b
                Else
                    p = -b / 2 / a
                End If
                If p > 0 AndAlso p < 1 Then lst.Add(p, False)
            ElseIf d > 0 Then
                d = Math.Sqrt(d)
                p = (-b - d) / 2 / a
                If p > 0 AndAlso p < 1 Then lst.Add(p, False)
                p = (-b + d) / 2 / a
                If p > 0 AndAlso p < 1 Then lst.Add(p, False)
            End If

            '2. Find where the x-component of the derivative is equal to zero:
            'a = 3*s0 + 3*s1 + 6*x0 - 6*x1
            'b = -4*s0 - 2*s1 - 6*x0 + 6*x1
            'c = s0
            a = 3 * s0 + 3 * s1 + 6 * x0 - 6 * x1
            b = -4 * s0 - 2 * s1 - 6 * x0 + 6 * x1
            c = s0
            d = b ^ 2 - 4 * a * c

            ' A root of x'(p) = 0 is an x extreme of the segment. A cubic's extremes lie at
            ' its ends or at such roots, so adding these curve points to lBoundingPoints makes
            ' CalculateBoundingBox enclose the curve and not just the spine points.
            If Math.Abs(a) < 1.0E-12 OrElse Math.Abs(d) < 1.0E-12 Then
                If Math.Abs(a) < 1.0E-12 Then
                    p = -c / b
                Else
                    p = -b / 2 / a
                End If
                If p > 0 AndAlso p < 1 Then
                    spl.lBoundingPoints.Add(eSpline.GetPointOnCurve(x0, y0, s0, t0, x1, y1, s1, t1, p), False)
                End If
            ElseIf d > 0 Then
                d = Math.Sqrt(d)
                p = (-b - d) / 2 / a
                If p > 0 AndAlso p < 1 Then
                    spl.lBoundingPoints.Add(eSpline.GetPointOnCurve(x0, y0, s0, t0, x1, y1, s1, t1, p), False)
                End If
                p = (-b + d) / 2 / a
                If p > 0 AndAlso p < 1 Then
                    spl.lBoundingPoints.Add(eSpline.GetPointOnCurve(x0, y0, s0, t0, x1, y1, s1, t1, p), False)
                End If
            End If

            '3. Find where the y-component of the derivative is equal to zero:
            'a = 3*t0 + 3*t1 + 6*y0 - 6*y1
            'b = -4*t0 - 2*t1 - 6*y0 + 6*y1
            'c = t0
            a = 3 * t0 + 3 * t1 + 6 * y0 - 6 * y1
            b = -4 * t0 - 2 * t1 - 6 * y0 + 6 * y1
            c = t0
            d = (b ^ 2 - 4 * a * c)
            ' These are the y extremes, handled the same way as the x extremes above.
            If Math.Abs(a) < 1.0E-12 OrElse Math.Abs(d) < 1.0E-12 Then
                If Math.Abs(a) < 1.0E-12 Then
                    p = -c / b
                Else
                    p = -b / 2 / a
                End If
                If p > 0 AndAlso p < 1 Then
                    spl.lBoundingPoints.Add(eSpline.GetPointOnCurve(x0, y0, s0, t0, x1, y1, s1, t1, p), False)
                End If
            ElseIf d > 0 Then
                d = Math.Sqrt(d)
                p = (-b - d) / 2 / a
                If p > 0 AndAlso p < 1 Then
                    spl.lBoundingPoints.Add(eSpline.GetPointOnCurve(x0, y0, s0, t0, x1, y1, s1, t1, p), False)
                End If
                p = (-b + d) / 2 / a
                If p > 0 AndAlso p < 1 Then
                    spl.lBoundingPoints.Add(eSpline.GetPointOnCurve(x0, y0, s0, t0, x1, y1, s1, t1, p), False)
                End If
            End If

            'Subdivide the segment wherever the curve deviates from the chord between the current
            'parameter limits by more than the tolerance:
            lst.Sort()
            ' Adaptive subdivision. lst holds the sorted parameters already chosen, and j
            ' points at the current upper limit. The interval p0_ to p1_ is split until the
            ' curve stays within h of every chord; the split point goes in at index j and
            ' becomes the new upper limit.
            j = 0 'Specifies the lower limit
            p0_ = 0
            flag = False
            While Not flag
                flag = True
                If j = lst.Count Then
                    p1_ = 1
                Else
                    p1_ = lst(j)
                End If
                pt0 = eSpline.GetPointOnCurve(x0, y0, s0, t0, x1, y1, s1, t1, p0_)
                pt1 = eSpline.GetPointOnCurve(x0, y0, s0, t0, x1, y1, s1, t1, p1_)
                'Calculate the unit vector of the chord between the parameter limits:
                m = Math.Sqrt((pt1(0) - pt0(0)) ^ 2 + (pt1(1) - pt0(1)) ^ 2)
                ux = (pt1(0) - pt0(0)) / m
                uy = (pt1(1) - pt0(1)) / m
                'Find where the derivative of the curve is parallel to the chord:
                a = -(3 * s0 + 6 * x0 - 6 * x1 + 3 * s1) * uy _
                    + (3 * t0 + 6 * y0 - 6 * y1 + 3 * t1) * ux
                b = -(-6 * x0 + 6 * x1 - 4 * s0 - 2 * s1) * uy _
                    + (-6 * y0 + 6 * y1 - 4 * t0 - 2 * t1) * ux
                c = -s0 * uy + t0 * ux
                d = (b ^ 2 - 4 * a * c)
                If Math.Abs(a) < 1.0E-12 OrElse Math.Abs(d) < 1.0E-12 Then
                    If Math.Abs(a) < 1.0E-12 Then
                        p = -c / b
                    Else
                        p = -b / 2 / a
                    End If
                    'The spline is always calculated with the parameter p from 0 to 1, but the
                    'fence points are calculated only within the domain p0_ < p < p1_:
                    If p > p0_ AndAlso p < p1_ Then
                        pc = eSpline.GetPointOnCurve(x0, y0, s0, t0, x1, y1, s1, t1, p)
                        nearest = Nothing
                        ' This measures the distance to the line through pt0 and pt1, not to
                        ' the bounded chord. Only a point farther than h splits the interval,
                        ' so a segment that is already flat enough adds no fence points.
                        g = Vector2d.Distance(pc, pt0, pt1, OnSegmentOptionEnum.Extend, nearest)
                        If g > h Then
                            lst.Insert(j, p, False)
                            flag = False
                        End If
                    End If
                ElseIf d > 0 Then
                    d = Math.Sqrt(d)
                    r0 = (-b - d) / 2 / a
                    r1 = (-b + d) / 2 / a
                    ' The larger root is put first. Both roots are inserted at the same index
                    ' j, so the smaller one lands in front of the larger and lst stays sorted
                    ' without another Sort.
                    If r0 < r1 Then
                        p = r0
                        r0 = r1
                        r1 = p
                    End If
                    For Each p In New Double() {r0, r1}
                        If p > p0_ AndAlso p < p1_ Then
                            pc = eSpline.GetPointOnCurve(x0, y0, s0, t0, x1, y1, s1, t1, p)
                            nearest = Nothing
                            g = Vector2d.Distance(pc, pt0, pt1, OnSegmentOptionEnum.Extend, nearest)
                            If g > h Then
                                lst.Insert(j, p, False)
                                flag = False
                            End If
                        End If
                    Next
                End If
                ' No split happened, so the interval is accepted and the next one starts at
                ' p1_. Once j equals lst.Count, the last interval runs up to p = 1; the loop
                ' ends when that interval also passes.
                If flag AndAlso j < lst.Count Then
                    j += 1
                    flag = False
                    p0_ = p1_
                End If
            End While

            ' Fence points are curve points at every accepted parameter. The segment's own end
            ' is added as the first fence point of the next segment.
            For Each p In lst
                spl.lFencePoints.Add(eSpline.GetPointOnCurve(x0, y0, s0, t0, x1, y1, s1, t1, p), False)
            Next

        Next i
        ' After the loop, i equals n - 1, the closing entry, which is the same object as the
        ' first point. The fence list therefore ends where it starts.
        spl.lFencePoints.Add(spl.Points.Item(i), False)
        ' This entry is added after the closing point, so it holds the closing point's own
        ' index, like the earlier entries.
        spl.fenceSegmentMap.Add(i, spl.lFencePoints.Count - 1)
        ' PCSPoints leaves out the repeated closing fence point. DrawClassSpecific fills it by
        ' fence index, so it must be resized every time the fence list is rebuilt.
        ReDim spl.PCSPoints(spl.lFencePoints.Count - 2)

    End Sub

    Protected Overridable Sub OnPointListChanged()

        Parameterize(Me)
        CreateGrips()

    End Sub

    Friend Sub Point_Validated(ByVal sender As Object, ByVal e As ValidatingEventArgs)

        If Not IsOpen Then Throw New Exception("Not open for editing.")

        Dim p As Vector2d = CType(sender, Vector2d)
        Dim node As SplineNode = lNodes(p)
        Dim t As Vector2d = node.TangentPoint
        ' The tangent point is moved with its node, keeping the offset tangent * factor.
        ' Validation is off so that TangentPoint_Validated does not mark the tangent custom.
        t.CausesValidation = False
        Vector2d.Assign(p + node.Tangent * TangentLengthFactor, t)
        t.CausesValidation = True

    End Sub

    ''' <summary>
    ''' Removes the VectorBase that is passed if it is contained by the collection.
    ''' </summary>
    Public Function RemovePoint(ByVal point As Vector2d) As Boolean Implements IePointList.RemovePoint

        If Not IsOpen Then Throw New Exception("Not open for editing.")

        Select Case lPoints.IndexOf(point)
            Case -1
                Return False
            ' The first point is also the closing entry, so both ends are dropped and the new
            ' first point is appended as the closing entry.
            Case 0
                lPoints.Dequeue()
                lPoints.Pop()
                lPoints.Add(lPoints(0), False)
            Case Else
                lPoints.RemoveAt(lPoints.IndexOf(point))
        End Select

        EntityClass.RemoveValidationHandlers(Me, point)
        lNodes.Remove(point)
        OnPointListChanged()
        Return True

    End Function

    Friend Sub TangentPoint_Validated(sender As Object, e As ValidatingEventArgs)

        If Not IsOpen Then Throw New Exception("Not open for editing.")
        Dim p As LinkedVector2d = CType(sender, LinkedVector2d)
        Dim node As SplineNode = lNodes(p.LinkedVector)
        Dim v As Vector2d = node.Point
        Dim index As Integer = lPoints.IndexOf(node.Point)
        Dim d As Double = Vector2d.Distance(p, v)

        ' Dragging a tangent point onto its node switches the tangent back to automatic, using
        ' the same formula as Parameterize. Any other position makes the tangent custom.
        If d = 0 Then
            Dim nu As Double = 1 - lTension
            Dim n As Integer = lPoints.Count
            node.IsTangentCustom = False
            If index = 0 OrElse index = n - 1 Then
                'Maintains compatibility with Parameterize.
                Vector2d.Assign((Points(1) - Points(n - 2)) * nu, node.Tangent)
            Else
                Vector2d.Assign((Points(index + 1) - Points(index - 1)) * nu, node.Tangent)
            End If
        Else
            node.IsTangentCustom = True
            'Maintain compatibility with Node constructor and class properties:
            Vector2d.Assign((CType(p, Vector2d) - v) / TangentLengthFactor, node.Tangent)
        End If

    End Sub

End Class
