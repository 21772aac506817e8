' Models a page outline as an axis-aligned box sized to the layout's printable paper size. The box
' hangs below its location: its smallest-X, largest-Y corner sits at lLocation. layoutBox and
' boundaryPoints are shared state that must stay in step, so every path that changes the box
' rebuilds the points with GetPoints(True). The constructor and OnHandleChanged wire up events
' that keep the box following the location and the print settings. The nested cPage supplies
' copying, bounding box, screen-only drawing, selection against the box and snapping to its edges.
Imports MainClassLibrary
Imports MainClassLibrary.VectorExtensions
Imports System.Math

Public Class ePage
    Inherits eEntity


    ''' <summary>
    ''' Corner points of layoutBox. Snap walks them as consecutive segments pts(i) to pts(i+1), so
    ''' they must be regenerated whenever layoutBox changes.
    ''' </summary>
    Private boundaryPoints() As Vector2d
    ''' <summary>
    ''' Sized to the printable paper size. Its own Location is placed at (lLocation.X, lLocation.Y -
    ''' Height), so the page extends downward from lLocation.
    ''' </summary>
    Private layoutBox As New BoxAligned
    ''' <summary>
    ''' The property below exposes this same vector read-only, but the vector itself is mutable. Its
    ''' Validated event is what repositions layoutBox.
    ''' </summary>
    Private lLocation As New Vector2d

    <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Length)>
    Public ReadOnly Property Location() As Vector2d
        Get
            Return lLocation
        End Get
    End Property

    Protected Overrides Function CheckIfValid(ByRef Optional msg As String = "") As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The page has one grip, index 0, placed at its Location.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
        lGrips.Clear()
        lGrips.Add(New Grip(Me, 0, Me.Location))
        OnGripsCreated(New EventArgs)
    End Sub

    ''' <summary>
    ''' Only a "PrintSettings" change matters here; other layout property changes are ignored. The
    ''' box is resized to the new paper size and re-anchored so its upper edge stays at lLocation.Y.
    ''' The bounding box and redraw are then refreshed. Example: location (10, 50) with paper 21 x
    ''' 29.7 gives a box at (10, 20.3) of size 21 x 29.7.
    ''' </summary>
    Private Sub Layout_Changed(sender As Object, e As ObjectChangedEventArgs)
        If e.ChangedPropertyName = "PrintSettings" Then
            layoutBox.SetDimensions(Me.Layout.PrintablePaperSizeWCS(0), Me.Layout.PrintablePaperSizeWCS(1))
            layoutBox.SetValues(lLocation(0), lLocation(1) - Me.Layout.PrintablePaperSizeWCS(1), Me.Layout.PrintablePaperSizeWCS(0),
                                Me.Layout.PrintablePaperSizeWCS(1))
            boundaryPoints = layoutBox.GetPoints(True)
            ' cPage.CalculateBoundingBox copies layoutBox into BoundingBox and rebuilds
            ' boundaryPoints.
            EntityClass.CalculateBoundingBox(Me)
            Me.EntityList.Invalidate(Me)
        End If
    End Sub

    ''' <summary>
    ''' Runs after lLocation passes validation. It keeps the current height and moves the box so its
    ''' top stays level with the new location, then rebuilds the corner points.
    ''' </summary>
    Private Sub Location_Validated(sender As Object, e As EventArgs)
        layoutBox.Location.SetValues(lLocation(0), lLocation(1) - layoutBox.Height)
        boundaryPoints = layoutBox.GetPoints(True)
    End Sub

    ''' <summary>
    ''' Order matters here. The validation handlers are registered first, then the box is sized and
    ''' its points built before CreateGrips. The box is only positioned later, by Location_Validated
    ''' or Layout_Changed.
    ''' </summary>
    Public Sub New(ByVal eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cPage)))

        EntityClass.AddValidationHandlers(Me, lLocation)
        layoutBox.SetDimensions(Me.Layout.PrintablePaperSizeWCS(0), Me.Layout.PrintablePaperSizeWCS(1))
        boundaryPoints = layoutBox.GetPoints(True)
        AddHandler lLocation.Validated, AddressOf Location_Validated
        CreateGrips()
    End Sub


    ''' <summary>
    ''' The Layout.Changed handler is added only on a change from handle 0 to a nonzero handle, and
    ''' removed only on a change back to 0. This avoids stacking duplicate subscriptions when the
    ''' handle moves between nonzero values.
    ''' </summary>
    Protected Overrides Sub OnHandleChanged(ByVal e As HandleChangedEventArgs)
        If Handle = 0 Then
            If e.OldHandle <> 0 Then
                RemoveHandler Me.Layout.Changed, AddressOf Layout_Changed
            End If
        Else
            If e.OldHandle = 0 Then
                AddHandler Me.Layout.Changed, AddressOf Layout_Changed

            End If
        End If

        MyBase.OnHandleChanged(e)

    End Sub

    ''' <summary>
    ''' Class-level behaviour shared by all ePage instances.
    ''' </summary>
    Public Class cPage
        Inherits eEntity.cEntity

        ''' <summary>
        ''' Pages cannot be placed inside blocks.
        ''' </summary>
        Public Overrides ReadOnly Property AllowAddToBlock() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Annotation
            End Get
        End Property

        Public Overrides ReadOnly Property eType() As Type
            Get
                Return GetType(ePage)
            End Get
        End Property

        ''' <summary>
        ''' Validation on the destination location is switched off during the copy, so
        ''' Location_Validated does not move the destination box midway. The box is then copied
        ''' directly and its corner points rebuilt from the copy.
        ''' </summary>
        Protected Friend Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
            Dim src As ePage = CType(source, ePage)
            Dim dst As ePage = CType(dest, ePage)
            dst.lLocation.CausesValidation = False
            Vector2d.Assign(src.lLocation, dst.lLocation)
            dst.lLocation.CausesValidation = True
            Box.Assign(src.layoutBox, dst.layoutBox)
            dst.boundaryPoints = dst.layoutBox.GetPoints(True)
        End Sub

        ''' <summary>
        ''' The bounding box is exactly the layout box. The corner points are rebuilt here as well,
        ''' so a recalculation also keeps Snap's segments current.
        ''' </summary>
        Protected Friend Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)
            Dim ent As ePage = e

            Box.Assign(ent.layoutBox, ent.BoundingBox)
            ent.boundaryPoints = ent.layoutBox.GetPoints(True)
        End Sub

        Public Overrides Sub DrawClassSpecific(ByVal e As IeEntity, ByVal args As DrawArgs)
            ' A bitwise test against the Print flag means the outline appears on screen but never
            ' in printed output.
            If args.Context And DrawContextEnum.Print Then Exit Sub

            Dim ent As ePage = CType(e, ePage)
            With args
                Dim tr As ITransformPCS = .TransformPCS
                Dim b As BoxAligned = ent.layoutBox
                Dim pr As RectangleF, pip As PointF, ar As Single
                ' Converts the world box to a paper-coordinate rectangle. Only pr is used
                ' afterwards.
                tr.ToPCS(b, pr, pip, ar)

                .Graphics.DrawRectangle(.LinePen, pr.X, pr.Y, pr.Width, pr.Height)
            End With
        End Sub

        Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity
            Return New ePage(eLst)
        End Function

        Public Sub New(ByVal cp As CadPanel)
            MyBase.New(cp, "Page")
        End Sub

        Protected Friend Overrides Sub PostTransform(ByVal transformType As TransformTypeEnum, ByVal child As IeEntity,
                                                     ByVal Optional selectedParentGrips As IList(Of Grip) = Nothing)

        End Sub

        Protected Friend Overrides Sub PreTransform(ByVal transformType As TransformTypeEnum, ByVal child As IeEntity,
                                                    ByVal Optional selectedParentGrips As IList(Of Grip) = Nothing)
        End Sub

        ''' <summary>
        ''' Returns True when segment p0-p1 crosses the box within 1e-6. Otherwise the function ends
        ''' without an explicit Return, giving VB's default False.
        ''' </summary>
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
            Dim ent As ePage = e

            Dim clsBnd As BoxAligned = ent.layoutBox
            Dim p0 As Vector2d = point0
            Dim p1 As Vector2d = point1
            Dim intersections As MainClassLibrary.List(Of Vector2d) = Nothing

            If Box.Intersects(clsBnd, p0, p1, intersections, 0.000001, False) Then Return True
        End Function

        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As Boolean
            Dim ent As ePage = e

            ' Hit when the point lies within radius of the box outline, not merely inside it.
            If Box.OnSegment(ent.layoutBox, point, radius) Then Return True

        End Function

        Public Overrides Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean
            Dim ent As ePage = e

            ' Window and crossing selection are both delegated to Box.Contains, using the crossing
            ' flag.
            If Box.Contains(b, ent.layoutBox, crossing) Then Return True

        End Function

        ''' <summary>
        ''' Refuses to snap while the entity is open for editing. It finds the first boundary
        ''' segment within PickRadius of the cursor, then turns each requested snap flag into a
        ''' candidate on that segment. It returns True whenever a segment was hit, even if no flag
        ''' added a SnapSet.
        ''' </summary>
        Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
            If e.IsOpen Then Return False

            Dim pt As Vector2d
            Dim pts() As Vector2d, closest As Vector2d = Nothing
            Dim ent As ePage = e

            Dim pnts() As Vector2d = Nothing
            pts = ent.boundaryPoints
            Dim idx As Integer, selected As Boolean
            ' Exit For leaves idx pointing at the hit segment, and closest holding the nearest
            ' point on it; the cases below rely on both.
            For idx = 0 To pts.Length - 2
                If Vector2d.OnSegment(sc.PointToConstrain, pts(idx), pts(idx + 1), closest, sc.PickRadius) Then
                    selected = True
                    Exit For
                End If
            Next

            If Not selected Then Return False

            If selected Then
                For Each sn As SnapFlagsEnum In sc.FlagsList
                    ' Each flag starts from a fresh clone, so every SnapSet owns its own point.
                    pt = sc.PointToConstrain.Clone
                    Select Case sn
                        Case SnapFlagsEnum.EndPoint
                            ' EndPoint picks whichever end of the hit segment is nearer the
                            ' cursor.
                            Vector2d.Assign(Vector2d.Closest(pt, {pts(idx), pts(idx + 1)}), pt)
                            sc.SnapSets.Add(New SnapSet(sc, sn, pt, ent))
                        Case SnapFlagsEnum.Insertion
                            Vector2d.Assign(ent.lLocation, pt)
                            sc.SnapSets.Add(New SnapSet(sc, sn, pt, ent))
                        Case SnapFlagsEnum.Midpoint
                            Vector2d.Assign(Vector2d.InterpolatedPoint(pts(idx), pts(idx + 1), 0.5), pt)
                            sc.SnapSets.Add(New SnapSet(sc, sn, pt, ent))
                        Case SnapFlagsEnum.Nearest
                            Vector2d.Assign(closest, pt)
                            sc.SnapSets.Add(New SnapSet(sc, sn, pt, ent))
                        Case SnapFlagsEnum.Perpendicular
                            ' Perpendicular needs a base point. It projects the base point onto
                            ' the segment's extended line and is skipped when the foot coincides
                            ' exactly (tolerance 0) with the base point.
                            If sc.BasePoint IsNot Nothing Then
                                pt = Vector2d.Nearest(sc.BasePoint, pts(idx), pts(idx + 1), OnSegmentOptionEnum.Extend)
                                If Not Vector2d.Eq(pt, sc.BasePoint, 0) Then
                                    sc.SnapSets.Add(New SnapSet(sc, sn, pt, ent))
                                End If
                            End If

                        Case SnapFlagsEnum.Intersection
                            ' The first entity to handle the Intersection flag stores this segment
                            ' as line arguments. A later entity then intersects its own segment,
                            ' extended, against that stored arc, circle or line.
                            If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
                                sc.IntersectionArgs.SetLineArgs(sc, ent, closest, pts(idx), pts(idx + 1), OnSegmentOptionEnum.Extend)
                            Else
                                With sc.IntersectionArgs
                                    Select Case .SegmentType
                                        Case IntersectionArgs.SegmentTypeEnum.Arc
                                            ' Only a result count of exactly 1 produces a
                                            ' candidate; the intersection point nearest the cursor
                                            ' is used.
                                            If (Vector2d.Intersection(pts(idx), pts(idx + 1), OnSegmentOptionEnum.Extend, .Point0, .Radius, .StartAngle,
                                                                     .SweepAngle, .OnSegmentOption, pnts, 0.000001, 0.000001) = 1) Then
                                                Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, pnts), pt)
                                                sc.SnapSets.Add(New SnapSet(sc, sn, pt, ent))
                                            End If
                                        Case IntersectionArgs.SegmentTypeEnum.Circle
                                            If (Vector2d.Intersection(pts(idx), pts(idx + 1), .Point0, .Radius, OnSegmentOptionEnum.Extend, pnts, 0.000001) = 1) Then
                                                Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, pnts), pt)
                                                sc.SnapSets.Add(New SnapSet(sc, sn, pt, ent))
                                            End If
                                        Case IntersectionArgs.SegmentTypeEnum.Line
                                            If (Vector2d.Intersection(.Point0, .Point1, .OnSegmentOption,
                                                                      pts(idx), pts(idx + 1), OnSegmentOptionEnum.Extend, pt, 0.000001) = 1) Then
                                                sc.SnapSets.Add(New SnapSet(sc, sn, pt, ent))
                                            End If
                                    End Select
                                End With
                            End If

                    End Select
                Next

                Return True
            End If
        End Function

        Protected Friend Overrides ReadOnly Property IOPropertyNames() As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property
        ''' <summary>
        ''' Location is the only property listed here; the class-specific read and write below add
        ''' nothing further.
        ''' </summary>
        Private lIOPropertyNames() As String = {NameOf(Location)}

        Protected Friend Overrides Sub GetClassSpecificDependecies(ByVal e As IeEntity, ByRef dependencyList As DependencyList)
        End Sub

        Protected Friend Overrides Function ReadClassSpecificData(ByVal e As IeEntity, ByVal tr As IO1.Rdr, ByVal fileVersion As Version,
                                                  ByVal ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            Return True
        End Function

        Protected Friend Overrides Sub WriteClassSpecificData(ByVal e As IeEntity, ByVal tw As IO.TextWriter,
                                                           ByVal ioContext As IOContextEnum)
        End Sub

    End Class
End Class
