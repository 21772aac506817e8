' Supplies the ellipse's class-level behaviour: path building, drawing, bounding box, hit testing,
' snapping, offsetting, copying and geometric transforms. Nearly every operation reads the
' fence-point polygon kept by the ellipse and treats each pair of consecutive points as a straight
' segment. Transforms are bracketed by PreTransform and PostTransform. The pre step sets
' SkipLinearization and the post step clears it, which rebuilds the fence points once. Persisted
' state is named by lIOPropertyNames, and the class-specific read and write hooks do no work.
Imports System.Drawing.Drawing2D
Imports MainClassLibrary
Imports MainClassLibrary.IO1
Partial Public Class eEllipse
    ''' <summary>
    ''' Nested in eEllipse, so it can read and write the entity's private fields such as lCenter,
    ''' lRadius0, orientation0 and quadrants.
    ''' </summary>
    Public Class cEllipse
        Inherits cEntity
        Implements IcBoundary
        Implements IcOffset
        Implements IcShape

        ''' <summary>
        ''' Scratch values written on each DrawClassSpecific call, converted to PCS by
        ''' args.TransformPCS.
        ''' </summary>
        Private lPCSCenter As PointF
        Private lPCSRadius0 As Single
        Private lPCSRadius1 As Single

        ''' <summary>
        ''' The same value SetFencePoints passes to GetFencePoints: π/20, or 9 degrees.
        ''' </summary>
        Public Const maxArcAngle As Double = HALFPI / 10
        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Fill
            End Get
        End Property

        Public Overrides ReadOnly Property eType As Type
            Get
                Return GetType(eEllipse)
            End Get
        End Property

        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                Return New EntityEditorEllipse(CadPanel)
            End Get
        End Property

        ''' <summary>
        ''' Invalid ellipses add nothing. The final fence point is left out and AddClosedCurve
        ''' closes the figure. AddClosedCurve fits a closed cardinal spline through the points, so
        ''' the path is smoothed rather than drawn as the raw polygon.
        ''' </summary>
        Public Sub AddToPath(e As IeShape, t As ITransformPCS, path As GraphicsPath) Implements IcShape.AddToPath
            Dim pCS(-1) As PointF
            Dim i As Integer
            Dim ellipse As eEllipse = CType(e, eEllipse)
            If Not ellipse.CheckIfValid Then Return

            With ellipse.FencePoints
                ReDim pCS(.Count - 2)

                For i = 0 To .Count - 2
                    pCS(i) = t.ToPCS((.Item(i)))
                Next
                path.AddClosedCurve(pCS)
            End With


        End Sub

        ''' <summary>
        ''' Makes dest a copy of source. Validation on dest's points is off during the copy so its
        ''' handlers do not re-derive radii from half-copied data. Radii, angle and orientations are
        ''' then copied directly instead of recomputed.
        ''' </summary>
        Protected Friend Overrides Sub Assign(source As eEntity, dest As eEntity)
            Dim ell1 As eEllipse = CType(source, eEllipse)
            Dim ell2 As eEllipse = CType(dest, eEllipse)
            eShapeEntity.Assign(ell1, ell2)


            ell2.lCenter.CausesValidation = False
            Vector2d.Assign(ell1.lCenter, ell2.lCenter)
            ell2.lCenter.CausesValidation = True


            ell2.lGrip0.CausesValidation = False
            Vector2d.Assign(ell1.Grip0, ell2.lGrip0)
            ell2.lGrip0.CausesValidation = True

            ell2.lGrip1.CausesValidation = False
            Vector2d.Assign(ell1.Grip1, ell2.lGrip1)
            ell2.lGrip1.CausesValidation = True


            ell2.lRadius0 = ell1.lRadius0
            ell2.lRadius1 = ell1.lRadius1
            ell2.angle = ell1.angle

            Vector2d.Assign(ell1.orientation0, ell2.orientation0)
            Vector2d.Assign(ell1.orientation1, ell2.orientation1)
            ' Reuses dest's list when it exists. Each fence point is cloned, so the two ellipses
            ' share no Vector2d objects.
            If ell2.lFencePoints Is Nothing Then
                ell2.lFencePoints = New List(Of Vector2d)
            Else
                ell2.lFencePoints.Clear()
            End If
            Dim p As Vector2d
            For Each p In ell1.lFencePoints
                ell2.lFencePoints.Add(p.Clone, False)
            Next

            Dim i As Integer
            ' Copied by value into dest's existing quadrant vectors.
            For i = 0 To 3
                Vector2d.Assign(ell1.quadrants(i), ell2.quadrants(i))
            Next
        End Sub
        ''' <summary>
        ''' The extents are those of the fence polygon, which touches the true curve at its
        ''' vertices.
        ''' </summary>
        Protected Friend Overrides Sub CalculateBoundingBox(e As IeEntity)

            Dim ell As eEllipse = CType(e, eEllipse)
            Dim eb As BoundingBox = e.BoundingBox
            BoundingBox.CalculateExtents(eb, ell.FencePoints)
        End Sub

        ''' <summary>
        ''' The pen width is at least the shape thickness in PCS units. A selected ellipse also
        ''' shows its two axis lines from center to grips. Custom hatch patterns are filled through
        ''' HatchBrush. The outline and text labels are drawn only in a vector graphics context.
        ''' </summary>
        Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)

            Dim ell As eEllipse = CType(e, eEllipse)
            Dim matrix As New System.Drawing.Drawing2D.Matrix

            Layer.SetPenWidth(args.LinePen, Math.Max(args.LinePen.Width, args.TransformPCS.ToPCS(ell.Thickness)))
            lPCSCenter = args.TransformPCS.ToPCS(ell.Center)
            lPCSRadius0 = args.TransformPCS.ToPCS(ell.Radius0)
            lPCSRadius1 = args.TransformPCS.ToPCS(ell.Radius1)

            If args.ShouldDrawSelected(e) Then

                args.Graphics.DrawLine(args.LinePen, lPCSCenter, args.TransformPCS.ToPCS(ell.Grip0))
                args.Graphics.DrawLine(args.LinePen, lPCSCenter, args.TransformPCS.ToPCS(ell.Grip1))

            End If

            Dim pCShatch(-1) As PointF
            Dim i As Integer
            Dim fp As ReadOnlyList(Of Vector2d) = ell.FencePoints
            ' Takes every fence point, including the last, so DrawLines below gets the whole loop.
            ReDim pCShatch(fp.Count - 1)


            For i = 0 To fp.Count - 1
                pCShatch(i) = args.TransformPCS.ToPCS(fp(i))
            Next
            If ell.lHatchPattern <> HatchPatternEnum.None Then
                If CheckGraphicsContext(args.GraphicsContext, GraphicsContextEnum.Bitmap) AndAlso ell.lHatchPattern = HatchPatternEnum.Solid Then

                ElseIf CheckGraphicsContext(args.GraphicsContext, GraphicsContextEnum.Vector) AndAlso ell.lHatchPattern <> HatchPatternEnum.Solid Then

                End If
            End If
            If ell.lHatchPattern <> HatchPatternEnum.None Then

                ' In either a bitmap or a vector context, a custom hatch pattern is filled with
                ' HatchBrush.FillPolygon over the PCS points.
                If (CheckGraphicsContext(args.GraphicsContext, GraphicsContextEnum.Bitmap) AndAlso HatchBrush.IsCustom(ell.lHatchPattern)) OrElse
                        (CheckGraphicsContext(args.GraphicsContext, GraphicsContextEnum.Vector) AndAlso HatchBrush.IsCustom(ell.lHatchPattern)) Then

                    HatchBrush.FillPolygon(ell, args, pCShatch)

                End If

            End If
            If CheckGraphicsContext(args.GraphicsContext, GraphicsContextEnum.Vector) Then


                args.Graphics.DrawLines(args.LinePen, pCShatch)
                If e.DisplayHandle Then
                    ' Labels are anchored at grip 0 and rotated to angle + HALFPI, the direction
                    ' of the second axis.
                    TextStyle.DrawText(ell, "h" & ell.Handle.ToString, CadPanel.TextStyleDictionary.GeometricalProperties, ell.Grip0, ell.angle + HALFPI, args, TextRenderer.RenderModeEnum.IgnoreSpecialChars)
                End If
                If e.CustomTag <> "" Then
                    TextStyle.DrawText(e, e.CustomTag, CadPanel.TextStyleDictionary.GeometricalProperties, ell.Grip0, ell.angle + HALFPI, args, TextRenderer.RenderModeEnum.Default)
                End If
                eLinearEntity.DrawDisplayedItems(CType(e, IeLinear), args)
            End If

        End Sub
        ''' <summary>
        ''' One line segment per consecutive pair of fence points, so n points give n - 1 segments,
        ''' each including its end points.
        ''' </summary>
        Public Function GetAllBoundaries(e As eEntity, sc As SelectionContext) As List(Of BoundarySegment) Implements IcBoundary.GetAllBoundaries
            Dim ell As eEllipse = CType(e, eEllipse)
            Dim boundaries As New List(Of BoundarySegment)
            Dim fp = ell.FencePoints()
            Dim arc As ArcData = Nothing
            Dim i As Integer
            For i = 0 To fp.Count - 2
                boundaries.Add(BoundarySegment.NewLineSegment(e, fp.Item(i), fp.Item(i + 1), OnSegmentOptionEnum.IncludingEnds))

            Next

            Return boundaries
        End Function
        ''' <summary>
        ''' Picks the nearest of the four axis-end points.
        ''' </summary>
        Public Overloads Shared Function GetClosestQuadrant(el As eEllipse, point As Vector2d) As Vector2d
            Return Vector2d.Closest(point, el.quadrants)
        End Function
        Public Overrides Function GetNew(eLst As EntityList) As eEntity
            Return New eEllipse(eLst)
        End Function
        ''' <summary>
        ''' The direction comes from the given point. A point inside shrinks both radii by distance
        ''' and a point outside grows them. Example: radii 5 and 3, distance 1 give 6 and 4 from
        ''' outside, 4 and 2 from inside. Distance 3 from inside would give 2 and 0, so the method
        ''' returns Nothing. The clone is opened because the radius setters throw unless the entity
        ''' is open.
        ''' </summary>
        Public Function GetOffsetClone(e As eEntity, point As Vector2d, distance As Double) As eEntity Implements IcOffset.GetOffsetClone
            If distance <= 0 Then
                Throw New Exception("distance must be > 0")
            End If
            Dim pOffset As eEllipse
            Dim ellipse As eEllipse = CType(e, eEllipse)
            Dim d As Double = 1
            If ellipse.Contains(point) Then
                d = -1
            End If
            Dim radius0 As Double = ellipse.Radius0 + d * distance
            Dim radius1 As Double = ellipse.Radius1 + d * distance
            If radius0 <= 0 OrElse radius1 <= 0 Then Return Nothing
            pOffset = CType(ellipse.Clone, eEllipse)
            pOffset.Open()
            pOffset.Radius0 = radius0
            pOffset.Radius1 = radius1
            pOffset.Close()


            Return pOffset
        End Function


        Public Sub New(cp As CadPanel)
            MyBase.New(cp, "Ellipse")
        End Sub

        ''' <summary>
        ''' Vector contexts always print. Bitmap contexts defer to the hatch pattern. Any other
        ''' context throws.
        ''' </summary>
        Public Overrides Function PrintInContext(e As eEntity, args As DrawArgs) As Boolean
            If CheckGraphicsContext(args.GraphicsContext, GraphicsContextEnum.Vector) Then
                Return True
            ElseIf CheckGraphicsContext(args.GraphicsContext, GraphicsContextEnum.Bitmap) Then
                Return HatchBrush.DrawInContext(CType(e, IeHatch).HatchPattern, args)
            Else
                Throw New Exception("DrawArgs.GraphicsContext '" & args.GraphicsContext.ToString() & "' not expected.")
            End If


        End Function


        ''' <summary>
        ''' True as soon as any fence segment meets the segment from point0 to point1 within a
        ''' tolerance of 1e-6, ends included.
        ''' </summary>
        Public Overloads Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
            Dim dpLine As IeMeshableShape = CType(e, eEllipse)
            With dpLine.FencePoints
                Dim i As Integer
                For i = 0 To .count - 2
                    If Vector2d.Intersection(.Item(i), .Item(i + 1), OnSegmentOptionEnum.IncludingEnds, point0, point1, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) = IntersectionResult.Point Then

                        Return True
                    End If
                Next
            End With

            Return False
        End Function
        ''' <summary>
        ''' Each fence segment is tested with the entity's thickness and the pick radius. The first
        ''' hit returns True.
        ''' </summary>
        Public Overloads Overrides Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As Boolean
            Dim dpLine As IeMeshableShape = CType(e, eEllipse)
            With dpLine.FencePoints
                Dim i As Integer
                For i = 0 To .Count - 2
                    If Vector2d.OnSegment(point, .Item(i), .Item(i + 1), dpLine.Thickness, 0, Nothing, radius) Then
                        Return True
                    End If
                Next
            End With

            Return False
        End Function
        ''' <summary>
        ''' Hands the whole fence polygon to Box.Contains, which applies the crossing versus window
        ''' rule.
        ''' </summary>
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean
            Dim ell As eEllipse = CType(e, eEllipse)
            If Box.Contains(b, ell.FencePoints, crossing) Then
                Return True
            End If

            Return False
        End Function
        ''' <summary>
        ''' Open entities never snap. The fence segment nearest PointToConstrain is found first. If
        ''' even that one lies beyond PickRadius, nothing is added. Otherwise a snap set is added
        ''' for each requested flag that applies, and True is returned even when no flag added one.
        ''' </summary>
        Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
            If e.IsOpen Then Return False
            Dim d As Double
            Dim e0 As eEllipse = CType(e, eEllipse)
            Dim distToPoint As Double
            Dim i As Integer
            Dim arcData As ArcData = Nothing
            Dim iArr() As Vector2d = Nothing
            Dim istar As Integer
            Dim isPick As Boolean
            With e0.FencePoints
                Dim point As Vector2d = Nothing
                Dim piStar As Vector2d = Nothing
                Dim lastIndex As Integer = .Count - 2
                For i = 0 To lastIndex

                    d = Vector2d.Distance(sc.PointToConstrain, .Item(i), .Item(i + 1), OnSegmentOptionEnum.IncludingEnds, point)


                    ' The first segment seeds the minimum. Later segments replace it only when
                    ' strictly closer, so ties keep the earlier index.
                    If i = 0 OrElse d < distToPoint Then
                        distToPoint = d
                        istar = i
                        piStar = point.Clone
                    End If
                Next

                isPick = distToPoint <= sc.PickRadius


                If Not isPick Then Return False
                i = istar
                point = piStar

                Dim flag As SnapFlagsEnum
                For Each flag In sc.FlagsList

                    Dim p As Vector2d = sc.PointToConstrain.Clone
                    Dim distP1 As Double
                    Dim distP2 As Double
                    Dim distP3 As Double
                    Select Case flag
                        Case SnapFlagsEnum.Center
                            Vector2d.Assign(e0.Center, p)
                            sc.SnapSets.Add(New SnapSet(sc, flag, p, e0))
                        Case SnapFlagsEnum.EndPoint
                        Case SnapFlagsEnum.Insertion
                            If e0.AutoCalcProperties Then
                                Vector2d.Assign(e0.Centroid, p)
                                sc.SnapSets.Add(New SnapSet(sc, flag, p, e0))
                            End If
                        Case SnapFlagsEnum.Midpoint
                        Case SnapFlagsEnum.Nearest
                            Vector2d.Assign(point, p)
                            sc.SnapSets.Add(New SnapSet(sc, flag, p, e0))
                        ' A three-point sliding window of distances from BasePoint. The middle
                        ' point is kept when (d2 - d1) * (d2 - d3) > 0, meaning both neighbours
                        ' are nearer or both are farther, so it is a local extreme of distance.
                        ' Example: 5, 4, 4.5 gives (-1) * (-0.5) = 0.5, a local minimum. Indices
                        ' past lastIndex wrap so that lastIndex + 1 maps to 0, with the first
                        ' fence point treated as the successor of the point at lastIndex.
                        Case SnapFlagsEnum.Perpendicular
                            If sc.BasePoint Is Nothing Then Continue For
                            For i = 0 To lastIndex
                                If i = 0 Then
                                    p = .Item(1)
                                    distP1 = Vector2d.Distance(sc.BasePoint, .Item(0))
                                    distP2 = Vector2d.Distance(sc.BasePoint, .Item(1))
                                    distP3 = Vector2d.Distance(sc.BasePoint, .Item(2))
                                End If
                                If (distP2 - distP1) * (distP2 - distP3) > 0 AndAlso Not Vector2d.Eq(p, sc.BasePoint) Then
                                    sc.SnapSets.Add(New SnapSet(sc, flag, p, e0))
                                End If
                                distP1 = distP2
                                distP2 = distP3
                                If i + 2 >= lastIndex Then
                                    distP3 = Vector2d.Distance(sc.BasePoint, .Item(i + 2 - lastIndex))
                                Else
                                    distP3 = Vector2d.Distance(sc.BasePoint, .Item(i + 3))
                                End If


                                If i + 1 >= lastIndex Then
                                    p = .Item(i + 1 - lastIndex)
                                Else
                                    p = .Item(i + 2)
                                End If

                            Next
                        ' p is still a clone of PointToConstrain here, so the quadrant nearest the
                        ' cursor is chosen.
                        Case SnapFlagsEnum.Quadrant

                            Vector2d.Assign(GetClosestQuadrant(e0, p), p)
                            sc.SnapSets.Add(New SnapSet(sc, flag, p, e0))

                        Case SnapFlagsEnum.Intersection

                            ' With no segment recorded yet, the nearest fence segment and its
                            ' closest point are stored as the first operand of the intersection. A
                            ' later call then intersects every fence segment with the stored arc,
                            ' circle or line.
                            If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then

                                sc.IntersectionArgs.SetLineArgs(sc, e0, point,
                                .Item(istar), .Item(istar + 1), OnSegmentOptionEnum.IncludingEnds)


                            Else
                                For i = 0 To lastIndex

                                    Dim ir As IntersectionResult
                                    Select Case sc.IntersectionArgs.SegmentType
                                        Case IntersectionArgs.SegmentTypeEnum.Arc
                                            ' When an arc meets a segment in more than one point,
                                            ' the intersection closest to the cursor is used.
                                            ir = Vector2d.Intersection(.Item(i), .Item(i + 1), OnSegmentOptionEnum.IncludingEnds,
                                                            sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, sc.IntersectionArgs.StartAngle,
                                                            sc.IntersectionArgs.SweepAngle, sc.IntersectionArgs.OnSegmentOption, iArr, 0.000001, 0.000001)
                                            If ir = IntersectionResult.Point Then


                                                Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, iArr), p)
                                                sc.SnapSets.Add(New SnapSet(sc, flag, p, e0))

                                            End If


                                        Case IntersectionArgs.SegmentTypeEnum.Circle
                                            ir = Vector2d.Intersection(.Item(i), .Item(i + 1),
                                                            sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, OnSegmentOptionEnum.IncludingEnds, iArr, 0.000001)

                                            If ir = IntersectionResult.Point Then

                                                Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, iArr), p)
                                                sc.SnapSets.Add(New SnapSet(sc, flag, p, e0))
                                            End If

                                        Case IntersectionArgs.SegmentTypeEnum.Line

                                            ' These are reference checks. A fence segment that
                                            ' shares a point object with the stored line (the
                                            ' stored segment itself or its neighbours) is skipped,
                                            ' so the ellipse is not intersected with its own
                                            ' segment.
                                            If sc.IntersectionArgs.Point0 IsNot .Item(i) AndAlso sc.IntersectionArgs.Point0 IsNot .Item(i + 1) AndAlso
                                               sc.IntersectionArgs.Point1 IsNot .Item(i) AndAlso sc.IntersectionArgs.Point1 IsNot .Item(i + 1) Then
                                                If Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption,
                                            .Item(i), .Item(i + 1), OnSegmentOptionEnum.IncludingEnds, p, 0.000001) = IntersectionResult.Point Then

                                                    sc.SnapSets.Add(New SnapSet(sc, flag, p, e0))


                                                End If

                                            End If

                                    End Select
                                Next
                            End If
                    End Select
                Next


            End With



            Return True
        End Function

        Protected Friend Overrides ReadOnly Property IOPropertyNames() As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property


        ''' <summary>
        ''' Radii and angle are not listed; they can be derived from Center, Grip0 and Grip1.
        ''' </summary>
        Private ReadOnly lIOPropertyNames() As String = {
        "Center",
        "Grip0",
        "Grip1",
        "Thickness",
        "HatchAngle",
        "HatchPattern",
        "HatchScale",
        "IsHollowShape",
        "AutoCalcProperties",
        "DisplayCentroid",
        "DisplayCentroidPlastic",
        "DisplayProperties"
    }
        Protected Friend Overrides Sub GetClassSpecificDependecies(e As IeEntity, ByRef dependencyList As DependencyList)

        End Sub
        ''' <summary>
        ''' Nothing beyond the listed properties is read, and every file is accepted.
        ''' </summary>
        Protected Friend Overrides Function ReadClassSpecificData(e As IeEntity, tr As Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            Return True

        End Function
        Protected Friend Overloads Overrides Sub WriteClassSpecificData(e As IeEntity, tw As IO.TextWriter, ioContext As IOContextEnum)


        End Sub
        ''' <summary>
        ''' Clearing SkipLinearization rebuilds the fence points. In the whole-entity case (no
        ''' parent grips) center validation is switched back on to match PreTransform.
        ''' </summary>
        Protected Friend Overrides Sub PostTransform(transformType As eEntity.TransformTypeEnum, child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)

            Dim ell As eEllipse = CType(child, eEllipse)

            If selectedParentGrips Is Nothing Then
                ell.SkipLinearization = False
                ell.Center.CausesValidation = True
            Else

                MyBase.PostTransform(transformType, child, selectedParentGrips)
                ell.SkipLinearization = False
            End If


        End Sub

        ''' <summary>
        ''' Suspends linearization so the point moves made during the transform do not rebuild the
        ''' fence points after each one. The whole-entity case also turns off center validation, so
        ''' Center_Validated does not re-place the grips mid-transform.
        ''' </summary>
        Protected Friend Overrides Sub PreTransform(transformType As eEntity.TransformTypeEnum, child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)
            Dim ell As eEllipse = CType(child, eEllipse)
            If selectedParentGrips Is Nothing Then
                ell.SkipLinearization = True
                ell.Center.CausesValidation = False

            Else
                ell.SkipLinearization = True
                MyBase.PreTransform(transformType, child, selectedParentGrips)
            End If
        End Sub
        ''' <summary>
        ''' The inverse matrix divides thickness by Scale instead of multiplying. All three points
        ''' move with validation off, then radii, orientations and angle are re-derived from the
        ''' moved points. Example: a uniform scale by 2 about the origin takes center (1,1) and grip
        ''' 0 (4,1) to (2,2) and (8,2), so radius0 goes from 3 to 6.
        ''' </summary>
        Public Overloads Overrides Sub Transform(ByVal e As IeEntity, ByVal tp As TransformProvider, ByVal inverse As Boolean, ByVal annoMetaScale As Double)
            Dim ell As eEllipse = CType(e, eEllipse)
            Dim matrix As MainClassLibrary.Matrix
            If inverse Then
                matrix = tp.MatrixInv
                ell.lThickness /= tp.Scale
            Else
                matrix = tp.Matrix
                ell.lThickness *= tp.Scale
            End If
            ell.lCenter.CausesValidation = False
            ell.lGrip0.CausesValidation = False
            ell.lGrip1.CausesValidation = False

            Vector2d.Transform(ell.lCenter, matrix)
            Vector2d.Transform(ell.lGrip0, matrix)
            Vector2d.Transform(ell.lGrip1, matrix)
            Dim v As Vector2d = ell.lGrip0 - ell.lCenter
            ell.lRadius0 = VectorBase.Magnitude(v)

            ell.lRadius1 = Vector2d.Distance(ell.lCenter, ell.lGrip1)
            Vector2d.Assign(Vector2d.UnitVector(v), ell.orientation0)
            ' orientation1 is rebuilt as orientation0 turned a quarter turn rather than taken from
            ' grip 1, so the two axes stay perpendicular.
            ell.orientation1.SetValues(-ell.orientation0(1), ell.orientation0(0))
            ell.angle = Vector2d.Angle(ell.orientation0)

            ell.lCenter.CausesValidation = True
            ell.lGrip0.CausesValidation = True
            ell.lGrip1.CausesValidation = True


            ' Runs even when SkipLinearization is set.
            SetFencePoints(ell)

        End Sub
        ''' <summary>
        ''' Grip validation is off during the base translation, so grip changes made there do not
        ''' run Grip0_Validated or Grip1_Validated to recompute radii and orientation.
        ''' </summary>
        Public Overloads Overrides Sub Translate(e As IeEntity, v As Vector2d)
            Dim ell As eEllipse = CType(e, eEllipse)
            ell.lGrip0.CausesValidation = False
            ell.lGrip1.CausesValidation = False
            MyBase.Translate(e, v)
            ell.lGrip0.CausesValidation = True
            ell.lGrip1.CausesValidation = True

        End Sub

    End Class
End Class
