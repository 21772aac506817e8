' Defines a region built from cloned boundary shapes: fills that are painted and holes that are
' cut out of them. It also defines cHatch, the class object that draws, hit-tests, snaps,
' transforms and serializes such regions. The entity owns its child shapes, opens and closes them
' with itself, and pushes layer, UI state and auto-calc settings down to them. Area properties,
' containment and the bounding box are all derived from the fills and holes. CreateGrips flattens
' the children's grips and vertices into one numbered sequence with a segment-to-shape map, which
' the point-list methods use to route edits back to the owning child. Two gradient points drive
' linear and radial gradient brushes; they are placed from the bounding box when a gradient
' pattern is chosen or the hatch first receives shapes, and most edits require the entity to be
' open.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports MainClassLibrary
Imports System.IO

''' <summary>
''' A compound shape entity that keeps fills and holes in separate lists and also exposes all their
''' vertices as one read-only point list, so grip and point editing on the hatch reach the
''' underlying child shapes.
''' </summary>
Public Class eHatch
    Inherits eShapeEntity
    Implements IeCompoundShape
    Implements IePointList

    ''' <summary>
    ''' Painted boundary shapes, each a clone made in AddShapeRangeInternal and owned by this hatch.
    ''' Their order matters for IsSameShapeAsInternal, for the parent/child pairing in the
    ''' transforms, and for grip and segment numbering.
    ''' </summary>
    Private lFills As New List(Of IeShape)
    ''' <summary>
    ''' Set when shapes are added to an empty hatch, or when a reset found a zero-size box; the next
    ''' CalculateBoundingBox then places the gradient points once real extents exist. Assign and
    ''' ReadClassSpecificData clear it so copied or loaded gradient points are kept.
    ''' </summary>
    Friend gradientNeedsReset As Boolean
    ''' <summary>
    ''' Shapes excluded from the fills by clipping when drawing and by the early return in Contains;
    ''' they are numbered after the fills in grips and segments.
    ''' </summary>
    Private lHoles As New List(Of IeShape)
    ''' <summary>
    ''' Flattened copy of the vertices of every child that is an IePointList, fills first and then
    ''' holes. Only CreateGrips rebuilds it, so it trails a child edit until the next grip rebuild.
    ''' </summary>
    Private lPoints As New List(Of Vector2d)
    ''' <summary>
    ''' Maps the first combined segment index of each point-list child to that child, plus a final
    ''' sentinel key with no shape; InsertPoint walks these keys to find which child owns a combined
    ''' index.
    ''' </summary>
    Private segmentShapeIndex As New Dictionary(Of Integer, IePointList)
    Private lShowBoundaries As Boolean
    Private lGradientBlend As GradientBlendEnum = GradientBlendEnum.Monotonic
    ''' <summary>
    ''' Both factors are limited to 0..1 by the attributes on their properties. At 0.5 and 0.5 the
    ''' monotonic blend reaches half the color change at half the distance, which is a plain linear
    ''' ramp.
    ''' </summary>
    Private lGradientBlendColorFactor As Double = 0.5
    Private lGradientBlendDistanceFactor As Double = 0.5
    Private lGradientFlipColors As Boolean
    ''' <summary>
    ''' Gradient start (linear) or center (radial), and end (linear) or rim point (radial), in model
    ''' coordinates. The constructors attach Validating handlers to guard direct edits, while
    ''' internal code switches CausesValidation off around its own assignments.
    ''' </summary>
    Private lGradientPoint0 As New Vector2d
    Private lGradientPoint1 As New Vector2d
    ''' <summary>
    ''' Starts at WrapMode.Tile, the enum's zero value; the setter refuses Clamp.
    ''' </summary>
    Private lGradientWrapMode As WrapMode

    Public Overrides Property AutoCalcProperties As Boolean
        Get
            Return MyBase.AutoCalcProperties
        End Get
        Set(ByVal value As Boolean)
            ' Editing must be open. The comparison reads the base field, so an unchanged value
            ' skips the loops; otherwise the value is copied to each child, which must implement
            ' IeLinear for the cast to succeed.
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            If lAutoCalcProperties = value Then Exit Property
            MyBase.AutoCalcProperties = value
            For Each shp As IeShape In lFills
                CType(shp, IeLinear).AutoCalcProperties = AutoCalcProperties
            Next
            For Each shp As IeShape In lHoles
                CType(shp, IeLinear).AutoCalcProperties = AutoCalcProperties
            Next
        End Set
    End Property
    Public Overrides Property EntityUIState As EntityUIState
        Get
            Return MyBase.EntityUIState
        End Get
        Set(ByVal value As EntityUIState)
            ' Propagated to every child without an open check, so the children display in the same
            ' UI state as the hatch.
            MyBase.EntityUIState = value
            For Each shp As IeShape In lFills
                shp.EntityUIState = Me.EntityUIState
            Next
            For Each shp As IeShape In lHoles
                shp.EntityUIState = Me.EntityUIState
            Next
        End Set
    End Property
    ''' <summary>
    ''' Read-only views; shapes go in and out through the add and remove methods so that cloning,
    ''' event handlers and grips stay consistent.
    ''' </summary>
    Public ReadOnly Property Fills As ReadOnlyList(Of IeShape) Implements IeCompoundShape.Fills
        Get
            Return lFills.ReadOnlyList
        End Get
    End Property
    Public Property HatchPattern As HatchPatternEnum
        Get
            Return lHatchPattern
        End Get
        Set(ByVal value As HatchPatternEnum)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            If value = lHatchPattern Then Exit Property
            ' The gradient status before and after the change decides two follow-ups. Entering a
            ' gradient pattern, or moving between linear and radial, repositions the gradient
            ' points from the bounding box. Crossing between gradient and non-gradient rebuilds
            ' grips, because CreateGrips adds the two gradient grips only for gradient patterns.
            ' Example: Lines to GradientRadial does both; GradientLinear to GradientRadial only
            ' resets the points.
            Dim wasGradient As Boolean = (lHatchPattern = HatchPatternEnum.GradientLinear OrElse lHatchPattern = HatchPatternEnum.GradientRadial)
            lHatchPattern = value
            Dim isGradient As Boolean = (lHatchPattern = HatchPatternEnum.GradientLinear OrElse lHatchPattern = HatchPatternEnum.GradientRadial)
            If isGradient Then cHatch.ResetGradientPoints(Me)
            If wasGradient <> isGradient Then CreateGrips()
        End Set
    End Property
    Public ReadOnly Property Holes As ReadOnlyList(Of IeShape) Implements IeCompoundShape.Holes
        Get
            Return lHoles.ReadOnlyList
        End Get
    End Property
    Public Overrides Property Layer As Layer
        Get
            Return MyBase.Layer
        End Get
        Set(ByVal value As Layer)
            ' Children follow the hatch's layer; unlike most setters here, this one has no open
            ' check.
            MyBase.Layer = value
            For Each shp As IeShape In lFills
                shp.Layer = Me.Layer
            Next
            For Each shp As IeShape In lHoles
                shp.Layer = Me.Layer
            Next
        End Set
    End Property
    Public Property ShowBoundaries As Boolean
        Get
            Return lShowBoundaries
        End Get
        Set(ByVal value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            ' DrawClassSpecific and PrintInContext read this flag to outline fills and holes even
            ' when the entity is not selected.
            lShowBoundaries = value
        End Set
    End Property
    Protected Overrides ReadOnly Property SupportsGradientFill As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Reports zero and discards assignments. DrawClassSpecific reads it when sizing the outline
    ''' pen, and each added child has its own thickness set to zero.
    ''' </summary>
    Public Property Thickness As Double
        Get
            Return 0
        End Get
        Set(ByVal value As Double)
        End Set
    End Property

    ''' <summary>
    ''' Both public add methods rebuild grips once after the whole range. Assign calls the internal
    ''' method directly with createGrips False and does its own single rebuild at the end.
    ''' </summary>
    Public Sub AddFillRange(ByVal fills As IEnumerable) Implements IeCompoundShape.AddFillRange
        AddShapeRangeInternal(fills, False, True)
    End Sub
    Public Sub AddHoleRange(ByVal holes As IEnumerable) Implements IeCompoundShape.AddHoleRange
        AddShapeRangeInternal(holes, True, True)
    End Sub
    Private Sub AddShapeRangeInternal(ByVal shapes As IEnumerable, ByVal isHole As Boolean, ByVal createGrips As Boolean)
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        ' True only when the hatch held no shapes before this call, so the first shapes added
        ' trigger a gradient reset in the next CalculateBoundingBox. Adding to a non-empty hatch
        ' clears the flag.
        gradientNeedsReset = (lFills.Count + lHoles.Count = 0)
        For Each shp As IeShape In shapes
            ' A hatch passed in is flattened. Its fills are cloned into this hatch's fills and its
            ' holes into the holes, whatever isHole says. The outer loop visits the fills list
            ' first with addAsHole False and flips the flag after each list, so the second pass
            ' lands in lHoles.
            If GetType(eHatch).IsAssignableFrom(shp.GetType) Then
                Dim htch As eHatch = CType(shp, eHatch)
                Dim lst As New List(Of IeShape)
                Dim addAsHole As Boolean = False
                For Each lst In New List(Of IeShape)() {htch.lFills, htch.lHoles}
                    For Each subShp As IeShape In lst
                        ' Children are cloned and never shared, so later edits here leave the
                        ' caller's shapes and any source hatch untouched.
                        Dim newShp As IeShape = CType(subShp.Clone, IeShape)
                        If addAsHole Then
                            lHoles.Add(newShp, False)
                        Else
                            lFills.Add(newShp, False)
                        End If
                        ' The clone is opened to match the hatch, which keeps its children open
                        ' while it is being edited. It is then made solid and moved to the hatch's
                        ' layer, and it takes zero thickness, the hatch's UI state and its
                        ' auto-calc flag.
                        newShp.Open()
                        newShp.IsHollowShape = False
                        newShp.Layer = Me.Layer
                        CType(newShp, IeLinear).Thickness = 0
                        newShp.EntityUIState = Me.EntityUIState
                        CType(newShp, IeLinear).AutoCalcProperties = lAutoCalcProperties
                        ' A grip rebuild in any child re-runs CreateGrips on the hatch, which
                        ' keeps the combined grip, point and segment data in step with the
                        ' children.
                        AddHandler newShp.GripsCreated, AddressOf Shape_GripsCreated
                    Next
                    addAsHole = Not addAsHole
                Next
            Else
                ' Other shapes go into the list chosen by isHole and get the same setup as
                ' flattened hatch children.
                Dim newShp As IeShape = CType(shp.Clone, IeShape)
                If isHole Then
                    lHoles.Add(newShp, False)
                Else
                    lFills.Add(newShp, False)
                End If
                newShp.Open()
                newShp.IsHollowShape = False
                newShp.Layer = Me.Layer
                CType(newShp, IeLinear).Thickness = 0
                newShp.EntityUIState = Me.EntityUIState
                CType(newShp, IeLinear).AutoCalcProperties = lAutoCalcProperties
                AddHandler newShp.GripsCreated, AddressOf Shape_GripsCreated
            End If
        Next
        ' Grips are rebuilt once after all shapes are in, not once per shape.
        If createGrips Then Me.CreateGrips()
    End Sub
    Protected Overrides Sub CalculateGeometricalPropertiesInternal()
        ' Area, centroid, moments, section moduli and plastic centroid come from the shared
        ' linear-entity routine. It takes fills and holes as separate lists and writes into the
        ' base-class fields passed by reference.
        eLinearEntity.CalculateGeometricalProperties(lFills, lHoles, lCentroid, lLength, lArea, lIx, lIy, lIz, lSx, lSy, lCentroidPlastic, lZx, lZy)
    End Sub
    Protected Overrides Sub CalculateSplitAreaProperties(ByVal axisIndex As Integer, ByVal axisOrdinate As Double, ByRef retAreas() As Double, ByRef retCentroids() As Double)
        ' Areas and centroids on each side of a cut at axisOrdinate along the chosen axis are
        ' computed from both lists and returned through the ByRef arrays.
        eLinearEntity.CalculateSplitAreaProperties(lFills, lHoles, axisIndex, axisOrdinate, retAreas, retCentroids)
    End Sub
    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        ' A hatch with no children is invalid. Otherwise the first invalid child decides, with
        ' fills checked before holes, and msg says which kind failed.
        If lFills.Count = 0 AndAlso lHoles.Count = 0 Then
            msg = "No fills or holes defined."
            Return False
        End If
        For Each shp As IeShape In lFills
            If Not shp.IsValid Then
                msg = "Fill not valid."
                Return False
            End If
        Next
        For Each shp As IeShape In lHoles
            If Not shp.IsValid Then
                msg = "Hole not valid."
                Return False
            End If
        Next
        Return True
    End Function
    Protected Friend Overrides Sub OnClosing()
        ' The base closes first and then each child, mirroring Open, which opens the base and then
        ' the children.
        MyBase.OnClosing()
        For Each shp As IeShape In lFills
            shp.Close()
        Next
        For Each shp As IeShape In lHoles
            shp.Close()
        Next
    End Sub
    Public Overrides Function Contains(ByVal point As Vector2d, Optional ByVal includeOnEdge As Boolean = True, Optional ByVal fuzz As Double = 1.0E-12) As Boolean
        ' Holes are tested first, so a point inside any hole counts as outside even if a fill
        ' covers it. Example: a square fill with a circular hole returns False at the circle's
        ' center and True at a point inside the square but outside the circle. With includeOnEdge
        ' True, a point on a hole's edge also returns False.
        For Each shp As IeShape In lHoles
            If shp.Contains(point, includeOnEdge, fuzz) Then Return False
        Next
        For Each shp As IeShape In lFills
            If shp.Contains(point, includeOnEdge, fuzz) Then Return True
        Next
        Return False
    End Function
    Public Overrides Function ContainsOnEdge(ByVal point As Vector2d, Optional ByVal fuzz As Double = 1.0E-12) As Boolean
        ' Only fill edges count here; cHatch.Selects tests hole edges separately.
        For Each shp As IeShape In lFills
            If shp.ContainsOnEdge(point, fuzz) Then Return True
        Next
        Return False
    End Function
    Protected Overrides Sub CreateGrips()
        ' All three combined structures are rebuilt from scratch. Each child's grips are
        ' renumbered so that indexes run continuously over fills and then holes. Example: a fill
        ' with 4 grips and a hole with 3 get indexes 0-3 and 4-6, and a gradient pattern adds 7
        ' and 8.
        lGrips.Clear()
        lPoints.Clear()
        segmentShapeIndex.Clear()
        Dim gripIndex As Integer
        Dim segIndex As Integer
        For Each shp As IeShape In lFills
            For Each grp As Grip In shp.Grips
                ' After this call each child grip reports the hatch as its owner, with its
                ' combined index.
                grp.SetEntityAndIndex(Me, gripIndex)
                lGrips.Add(grp)
                gripIndex += 1
            Next
            If GetType(IePointList).IsAssignableFrom(shp.GetType) Then
                Dim pl As IePointList = CType(shp, IePointList)
                ' The key is the combined index of this child's first segment, and a child with n
                ' points contributes n-1 segments. A child that is not a point list adds grips but
                ' no points or segments.
                segmentShapeIndex.Add(segIndex, CType(shp, IePointList))
                segIndex += pl.Points.Count - 1
                For Each pt As Vector2d In pl.Points
                    lPoints.Add(pt, False)
                Next
            End If
        Next
        For Each shp As IeShape In lHoles
            For Each grp As Grip In shp.Grips
                grp.SetEntityAndIndex(Me, gripIndex)
                lGrips.Add(grp)
                gripIndex += 1
            Next
            If GetType(IePointList).IsAssignableFrom(shp.GetType) Then
                Dim pl As IePointList = CType(shp, IePointList)
                segmentShapeIndex.Add(segIndex, CType(shp, IePointList))
                segIndex += pl.Points.Count - 1
                For Each pt As Vector2d In pl.Points
                    lPoints.Add(pt, False)
                Next
            End If
        Next
        ' A sentinel key equal to the total point count closes the key sequence for InsertPoint.
        ' Example: a 5-point fill and a 4-point hole give keys 0, 4 and 9.
        segmentShapeIndex.Add(lPoints.Count, Nothing)
        ' The gradient grips are built on the stored gradient point objects and come after all
        ' child grips, so their indexes are the last two.
        If lHatchPattern = HatchPatternEnum.GradientLinear OrElse lHatchPattern = HatchPatternEnum.GradientRadial Then
            lGrips.Add(New Grip(Me, gripIndex, lGradientPoint0))
            gripIndex += 1
            lGrips.Add(New Grip(Me, gripIndex, lGradientPoint1))
            gripIndex += 1
        End If
        ' Listeners are notified only after the combined lists and the segment map are complete.
        OnGripsCreated(New EventArgs)
    End Sub
    Protected Overrides Sub FindMaxFiberDistance(ByVal referencePoint As Vector2d, ByRef x As Double, ByRef y As Double, ByRef r As Double)
        eLinearEntity.FindMaxFiberDistance(lFills, referencePoint, x, y, r)
    End Sub
    Protected Overrides Function IsSameShapeAsInternal(ByVal e As IeShape) As Boolean
        ' e is taken to be an eHatch. Children are compared pairwise by position, so the same
        ' shapes in a different order compare as different.
        Dim other As eHatch = CType(e, eHatch)
        If other.lFills.Count <> lFills.Count Then Return False
        If other.lHoles.Count <> lHoles.Count Then Return False
        For i As Integer = 0 To lFills.Count - 1
            If Not lFills(i).IsSameShapeAs(other.lFills(i)) Then Return False
        Next
        For i As Integer = 0 To lHoles.Count - 1
            If Not lHoles(i).IsSameShapeAs(other.lHoles(i)) Then Return False
        Next
        Return True
    End Function
    Public Sub New(ByVal eLst As EntityList, ByVal ci As eEntity.cEntity)
        MyBase.New(eLst, ci)
        ' New hatches start with the Lines pattern. The two handlers refuse user edits that would
        ' make the gradient points coincide.
        lHatchPattern = HatchPatternEnum.Lines
        AddHandler lGradientPoint0.Validating, AddressOf GradienPoint_Validating
        AddHandler lGradientPoint1.Validating, AddressOf GradienPoint_Validating
    End Sub
    Public Sub New(ByVal eLst As EntityList)
        ' Looks up the panel's registered cHatch class object instead of taking one from the
        ' caller.
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cHatch)))
        lHatchPattern = HatchPatternEnum.Lines
        AddHandler lGradientPoint0.Validating, AddressOf GradienPoint_Validating
        AddHandler lGradientPoint1.Validating, AddressOf GradienPoint_Validating
    End Sub
    Public Overrides Sub Open()
        ' Opens the hatch and then each child, so child setters can be used while the hatch is
        ' open.
        MyBase.Open()
        For Each shp As IeShape In lFills
            shp.Open()
        Next
        For Each shp As IeShape In lHoles
            shp.Open()
        Next
    End Sub
    Public Sub RemoveFillRange(ByVal shapes As IEnumerable) Implements IeCompoundShape.RemoveFillRange
        RemoveShapeRangeInternal(shapes, False, True)
    End Sub
    Public Sub RemoveHoleRange(ByVal shapes As IEnumerable) Implements IeCompoundShape.RemoveHoleRange
        RemoveShapeRangeInternal(shapes, True, True)
    End Sub
    ''' <summary>
    ''' Both remove methods rebuild grips afterward unless called with createGrips False. The
    ''' handler is detached before the refresh, so the removed shape's own grip refresh no longer
    ''' reaches Shape_GripsCreated.
    ''' </summary>
    Private Sub RemoveShapeRangeInternal(ByVal shapes As IEnumerable, ByVal isHole As Boolean, ByVal createGrips As Boolean)
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        For Each shp As IeShape In shapes
            RemoveHandler shp.GripsCreated, AddressOf Shape_GripsCreated
            If isHole Then
                lHoles.Remove(shp)
            Else
                lFills.Remove(shp)
            End If
            ' Gives the detached shape its own grips back, since CreateGrips had reassigned them
            ' to the hatch.
            eEntity.RefreshGrips(CType(shp, eEntity))
        Next
        If createGrips Then Me.CreateGrips()
    End Sub
    Private Sub Shape_GripsCreated(ByVal sender As Object, ByVal e As EventArgs)
        ' Any child grip rebuild redoes the whole combined rebuild, including the points and the
        ' segment map.
        CreateGrips()
    End Sub
    Public Property GradientBlend As GradientBlendEnum
        Get
            Return lGradientBlend
        End Get
        Set(ByVal value As GradientBlendEnum)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lGradientBlend = value
        End Set
    End Property
    ''' <summary>
    ''' The fraction of the color change reached at the distance factor in the monotonic blend; bell
    ''' and triangular blends use it as their scale argument.
    ''' </summary>
    <NumericValidationAttributes(UseRangeEnum.Both, 0, 1, True, True, False)>
    Public Property GradientBlendColorFactor As Double
        Get
            Return lGradientBlendColorFactor
        End Get
        Set(ByVal value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lGradientBlendColorFactor = value
        End Set
    End Property
    ''' <summary>
    ''' The fraction of the gradient distance at which the color factor is reached; bell and
    ''' triangular blends use it as their focus.
    ''' </summary>
    <NumericValidationAttributes(UseRangeEnum.Both, 0, 1, True, True, False)>
    Public Property GradientBlendDistanceFactor As Double
        Get
            Return lGradientBlendDistanceFactor
        End Get
        Set(ByVal value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lGradientBlendDistanceFactor = value
        End Set
    End Property
    ''' <summary>
    ''' When set, DrawClassSpecific swaps which of the line color and fill color sits at the
    ''' gradient start or center.
    ''' </summary>
    Public Property GradientFlipColors As Boolean
        Get
            Return lGradientFlipColors
        End Get
        Set(ByVal value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lGradientFlipColors = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored point object itself; ResetGradientPoints relies on this to write into it
    ''' through Vector2d.Assign.
    ''' </summary>
    Public ReadOnly Property GradientPoint0 As Vector2d
        Get
            Return lGradientPoint0
        End Get
    End Property
    Public ReadOnly Property GradientPoint1 As Vector2d
        Get
            Return lGradientPoint1
        End Get
    End Property
    ''' <summary>
    ''' Runs on direct edits of either gradient point. It throws when the hatch is not open and
    ''' cancels when the two points are equal, since the radial radius is their distance and a
    ''' zero-length gradient line has no direction.
    ''' </summary>
    Private Sub GradienPoint_Validating(ByVal sender As Object, ByVal e As ValidatingEventArgs)
        If Not IsOpen Then Throw New Exception("Not open for editing.")
        e.Cancel = (lGradientPoint0 = lGradientPoint1)
    End Sub
    Public Property GradientWrapMode As WrapMode
        Get
            Return lGradientWrapMode
        End Get
        Set(ByVal value As WrapMode)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            ' LinearGradientBrush throws when given WrapMode.Clamp, so the value is refused here
            ' rather than failing at draw time.
            If value = WrapMode.Clamp Then Throw New NotSupportedException
            lGradientWrapMode = value
        End Set
    End Property
    Public ReadOnly Property PointCount As Integer Implements IePointList.PointCount
        Get
            Return lPoints.Count
        End Get
    End Property
    ''' <summary>
    ''' A read-only view of the flattened vertices. Edits go through InsertPoint and RemovePoint,
    ''' which forward them to the owning child.
    ''' </summary>
    Public ReadOnly Property Points As ReadOnlyList(Of Vector2d) Implements IePointList.Points
        Get
            Return lPoints.ReadOnlyList
        End Get
    End Property
    ''' <summary>
    ''' Points belong to the child shapes, so the combined list cannot be built up or cleared
    ''' directly; these members throw.
    ''' </summary>
    Public Function AddPoint(ByRef point As Vector2d) As Boolean Implements IePointList.AddPoint
        Throw New NotSupportedException
    End Function
    Public Function AddPointRange(ByVal points As IList(Of Vector2d)) As Boolean Implements IePointList.AddPointRange
        Throw New NotSupportedException
    End Function
    Public Sub ClearPoints() Implements IePointList.ClearPoints
        Throw New NotSupportedException
    End Sub
    Public Function GetClosestSegment(ByVal point As Vector2d) As Integer Implements IePointList.GetClosestSegment
        ' Segments are numbered as in CreateGrips: across point-list children, fills then holes,
        ' n-1 per child with n points. The segment whose nearest point is closest to the query
        ' wins, and ties keep the earlier segment because only a strictly smaller distance
        ' replaces it. Returns -1 when no child has two points.
        Dim dist As Double
        Dim minDist As Double
        Dim first As Boolean = True
        Dim closest As Integer = -1
        Dim segIndex As Integer
        Dim nearest As Vector2d
        For Each shp As IeShape In lFills
            If GetType(IePointList).IsAssignableFrom(shp.GetType) Then
                Dim pl As IePointList = CType(shp, IePointList)
                ' A child with fewer than two points contributes no segments, because this loop
                ' body does not run.
                For i As Integer = 0 To pl.Points.Count - 2
                    nearest = Vector2d.Nearest(point, pl.Points(i), pl.Points(i + 1), OnSegmentOptionEnum.IncludingEnds)
                    dist = Vector2d.Distance(point, nearest)
                    If first OrElse dist < minDist Then
                        minDist = dist
                        closest = segIndex
                        first = False
                    End If
                    segIndex += 1
                Next
            End If
        Next
        For Each shp As IeShape In lHoles
            If GetType(IePointList).IsAssignableFrom(shp.GetType) Then
                Dim pl As IePointList = CType(shp, IePointList)
                For i As Integer = 0 To pl.Points.Count - 2
                    nearest = Vector2d.Nearest(point, pl.Points(i), pl.Points(i + 1), OnSegmentOptionEnum.IncludingEnds)
                    dist = Vector2d.Distance(point, nearest)
                    If first OrElse dist < minDist Then
                        minDist = dist
                        closest = segIndex
                        first = False
                    End If
                    segIndex += 1
                Next
            End If
        Next
        Return closest
    End Function
    ''' <summary>
    ''' Maps a combined index back to one child through segmentShapeIndex. It compares index-1 with
    ''' each key and uses the previous key's shape, so an index of segment+1 from GetClosestSegment
    ''' lands in that segment's child. Example with keys 0, 4, 9: index 6 stops at key 9 and goes to
    ''' the shape at key 4 with local index 2; index 4 stops at key 4 and goes to the fill at key 0
    ''' with local index 4.
    ''' </summary>
    Public Function InsertPoint(ByRef point As Vector2d, ByRef index As Integer) As Boolean Implements IePointList.InsertPoint
        Dim prevKey As Integer
        ' -1 is the "no segment" result of GetClosestSegment.
        If index = -1 Then Return False
        For Each key As Integer In segmentShapeIndex.Keys
            If index - 1 < key Then
                Dim pl As IePointList = segmentShapeIndex(prevKey)
                Dim localIndex As Integer = index - prevKey
                Return pl.InsertPoint(point, localIndex)
            End If
            prevKey = key
        Next
        ' Reached only when index-1 is at least the sentinel key, which lies beyond every child.
        Return False
    End Function
    Public Function RemovePoint(ByVal point As Vector2d) As Boolean Implements IePointList.RemovePoint
        ' The first child holding an equal point removes it, fills before holes. A point shared by
        ' two children is removed from the first one only.
        For Each shp As IeShape In lFills
            If GetType(IePointList).IsAssignableFrom(shp.GetType) Then
                Dim pl As IePointList = CType(shp, IePointList)
                If pl.Points.Contains(point) Then Return pl.RemovePoint(point)
            End If
        Next
        For Each shp As IeShape In lHoles
            If GetType(IePointList).IsAssignableFrom(shp.GetType) Then
                Dim pl As IePointList = CType(shp, IePointList)
                If pl.Points.Contains(point) Then Return pl.RemovePoint(point)
            End If
        Next
        Return False
    End Function

#Region " Structure "
    ''' <summary>
    ''' DrawClassSpecific maps these choices as follows: Monotonic to a three-point Blend,
    ''' Triangular to SetBlendTriangularShape, Bell to SetSigmaBellShape.
    ''' </summary>
    Public Enum GradientBlendEnum
        Monotonic
        Triangular
        Bell
    End Enum

    ''' <summary>
    ''' Class object for hatches, holding the drawing, hit-testing, snapping, transform and file
    ''' logic that operates on an eHatch instance passed in.
    ''' </summary>
    Public Class cHatch
        Inherits eEntity.cEntity
        Implements IcExplode
        Implements IcArcData
        Implements IcAssignPartialHomogeneous

        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Hatch
            End Get
        End Property
        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                ' Each read returns a new editor object.
                Return New EntityEditorHatch(Me.CadPanel)
            End Get
        End Property
        Public Overrides ReadOnly Property eType As Type
            Get
                Return GetType(eHatch)
            End Get
        End Property

        Protected Friend Overrides Sub Assign(ByVal source As eEntity, ByVal dest As eEntity)
            ' Copies settings straight into fields, which bypasses the open checks and setter side
            ' effects, then rebuilds grips once at the end.
            Dim src As eHatch = CType(source, eHatch)
            Dim dest_ As eHatch = CType(dest, eHatch)
            dest_.lHatchPattern = src.lHatchPattern
            dest_.lHatchScale = src.lHatchScale
            dest_.lHatchAngle = src.lHatchAngle
            dest_.lShowBoundaries = src.lShowBoundaries
            dest_.lAutoCalcProperties = src.lAutoCalcProperties
            ' With equal counts the destination keeps its child objects and each is assigned from
            ' the source child at the same index. Otherwise every destination child is dropped and
            ' the source children are cloned in, which also flattens nested hatches. ToArray takes
            ' a snapshot because the removal edits the list being walked.
            If dest_.lFills.Count = src.lFills.Count Then
                For i As Integer = 0 To dest_.lFills.Count - 1
                    dest_.lFills(i).EntityClass.Assign(src.lFills(i), dest_.lFills(i))
                Next
            Else
                dest_.RemoveShapeRangeInternal(dest_.lFills.ToArray, False, False)
                dest_.AddShapeRangeInternal(src.lFills, False, False)
            End If
            If dest_.lHoles.Count = src.lHoles.Count Then
                For i As Integer = 0 To dest_.lHoles.Count - 1
                    dest_.lHoles(i).EntityClass.Assign(src.lHoles(i), dest_.lHoles(i))
                Next
            Else
                dest_.RemoveShapeRangeInternal(dest_.lHoles.ToArray, True, False)
                dest_.AddShapeRangeInternal(src.lHoles, True, False)
            End If
            ' Validation is off around the copy, so neither the open check nor the equal-points
            ' cancel in GradienPoint_Validating can block it.
            dest_.lGradientPoint0.CausesValidation = False
            Vector2d.Assign(src.lGradientPoint0, dest_.lGradientPoint0)
            dest_.lGradientPoint0.CausesValidation = True
            dest_.lGradientPoint1.CausesValidation = False
            Vector2d.Assign(src.lGradientPoint1, dest_.lGradientPoint1)
            dest_.lGradientPoint1.CausesValidation = True
            dest_.lGradientBlend = src.lGradientBlend
            dest_.lGradientBlendColorFactor = src.lGradientBlendColorFactor
            dest_.lGradientBlendDistanceFactor = src.lGradientBlendDistanceFactor
            dest_.lGradientFlipColors = src.lGradientFlipColors
            dest_.lGradientWrapMode = src.lGradientWrapMode
            ' The copied gradient points are final, so a reset left pending by the add step is
            ' cancelled.
            dest_.gradientNeedsReset = False
            dest_.CreateGrips()
        End Sub
        Protected Sub AssignPartialHomogeneous(ByVal source As eEntity, ByVal dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
            'NOTES: object is empty.
            Dim dest_openThePrimitive As Boolean = dest.IsOpen
            ' The public setters throw when the entity is closed, so a closed destination is
            ' opened for the copy and closed again afterwards. Setting HatchPattern also resets
            ' gradient points and rebuilds grips when the pattern changes. Children and gradient
            ' points are not copied.
            If Not dest_openThePrimitive Then dest.Open()
            Dim src As eHatch = CType(source, eHatch)
            Dim dest_ As eHatch = CType(dest, eHatch)
            dest_.HatchPattern = src.HatchPattern
            dest_.lHatchScale = src.lHatchScale
            dest_.lHatchAngle = src.lHatchAngle
            dest_.GradientBlend = src.GradientBlend
            dest_.GradientBlendColorFactor = src.GradientBlendColorFactor
            dest_.GradientBlendDistanceFactor = src.GradientBlendDistanceFactor
            dest_.GradientFlipColors = src.GradientFlipColors
            dest_.ShowBoundaries = src.ShowBoundaries

            ' This setter throws NotSupportedException if the source holds Clamp, a value the
            ' source's own setter refuses.
            dest_.GradientWrapMode = src.GradientWrapMode
            dest_.lGradientFlipColors = src.lGradientFlipColors
            If Not dest_openThePrimitive Then dest.Close() 'NOTES: by CALLING the dest.Close, CalculateGeometricalProperties_ and SetAutoCalcSpatialProperties are NOT called doing the job.
        End Sub
        Protected Friend Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)
            Dim e_ As eHatch = DirectCast(e, eHatch)

            'bounding box 
            Dim ok As Boolean = True
            ' The first fill seeds the box and later fills enlarge it. Holes enlarge it too; with
            ' no fills they are enveloped into whatever box the hatch already had.
            For Each shp As IeShape In e_.lFills
                shp.EntityClass.CalculateBoundingBox(shp)
                If ok Then
                    Box.Assign(shp.BoundingBox, e_.BoundingBox)
                    ok = False
                Else
                    MainClassLibrary.BoundingBox.Envelope(e_.BoundingBox, shp.BoundingBox)
                End If
            Next
            For Each shp As IeShape In e_.lHoles
                shp.EntityClass.CalculateBoundingBox(shp)
                MainClassLibrary.BoundingBox.Envelope(e_.BoundingBox, shp.BoundingBox)
            Next
            ' Comes after the box is computed so that a deferred reset uses the new extents.
            If e_.gradientNeedsReset Then ResetGradientPoints(e_)
        End Sub
        Public Overrides Sub DrawClassSpecific(ByVal e As IeEntity, ByVal args As DrawArgs)
            Dim eH As eHatch = CType(e, eHatch)

            ' ****************************************
            ' * Create traits path.
            ' ****************************************
            Dim pth_holes As New GraphicsPath
            Dim pth_fills As New GraphicsPath
            ' While the entity is open the box is recomputed on each draw, so a pending gradient
            ' reset happens against the current extents.
            If e.IsOpen Then CalculateBoundingBox(e)
            ' Each child adds its outline in panel coordinates. Closing the figure after each one
            ' keeps the children as separate closed figures in one path.
            For Each shp As IeShape In eH.lFills
                Dim iSp As IcShape = shp.EntityClass
                iSp.AddToPath(shp, args.TransformPCS, pth_fills)
                pth_fills.CloseFigure()
            Next
            For Each shp As IeShape In eH.lHoles
                Dim iSp As IcShape = shp.EntityClass
                iSp.AddToPath(shp, args.TransformPCS, pth_holes)
                pth_holes.CloseFigure()
            Next

            ' ****************************************
            ' * drawing
            ' ****************************************
            Dim displaySelected As Boolean = args.ShouldDrawSelected(e)
            ' The outline pen is widened to the hatch thickness in panel units whenever that is
            ' larger than its current width.
            TormeVex.Layer.SetPenWidth(args.LinePen, Math.Max(args.LinePen.Width, args.TransformPCS.ToPCS(eH.Thickness)))

            ' The saved state lets Restore undo the clip below, so the later outlines and text are
            ' not clipped.
            Dim state As System.Drawing.Drawing2D.GraphicsState = args.Graphics.Save
            ' Holes are cut out by clipping rather than by path subtraction, so any area inside a
            ' hole stays unpainted whatever fill overlaps it.
            ' libgdiplus (Mono) runs out of memory excluding a path from an unbounded clip; bound it by the fills first.
            args.Graphics.SetClip(pth_fills, System.Drawing.Drawing2D.CombineMode.Intersect)
            args.Graphics.SetClip(pth_holes, System.Drawing.Drawing2D.CombineMode.Exclude)
            ' HatchBrush.DrawInContext decides whether the pattern is painted in this graphics
            ' context; the outlines further down do not depend on it.
            If HatchBrush.DrawInContext(eH.lHatchPattern, args) Then
                If eH.HatchPattern = HatchPatternEnum.Solid Then
                    ' The clip already removes the holes, so painting the whole fills path is
                    ' enough.
                    args.Graphics.FillPath(New SolidBrush(args.FillBrush.Color), pth_fills)

                ElseIf eH.HatchPattern = HatchPatternEnum.GradientLinear Then
                    ' The linear gradient runs between the two gradient points mapped to panel
                    ' coordinates. Its colors come from the line pen at the start and the fill
                    ' brush at the end, swapped when GradientFlipColors is set.
                    Dim pBeg, pEnd As PointF
                    pBeg = args.TransformPCS.ToPCS(eH.GradientPoint0)
                    pEnd = args.TransformPCS.ToPCS(eH.GradientPoint1)
                    Dim clr0, clr1 As System.Drawing.Color
                    If eH.GradientFlipColors Then
                        clr1 = args.LinePen.Color
                        clr0 = args.FillBrush.Color
                    Else
                        clr0 = args.LinePen.Color
                        clr1 = args.FillBrush.Color
                    End If
                    Dim brush As New LinearGradientBrush(pBeg, pEnd, clr0, clr1)
                    Select Case eH.GradientBlend
                        Case GradientBlendEnum.Bell
                            ' Bell and triangular shapes take the distance factor as focus and the
                            ' color factor as scale.
                            brush.SetSigmaBellShape(eH.GradientBlendDistanceFactor, eH.GradientBlendColorFactor)
                        Case GradientBlendEnum.Monotonic
                            ' Monotonic: the color is GradientBlendColorFactor of the way to the
                            ' end color at GradientBlendDistanceFactor of the distance. Example:
                            ' color 0.8 at distance 0.2 gives a fast change near the start and a
                            ' slow finish over the remaining 80%.
                            Dim blend As New Blend(3)
                            blend.Factors = New Single() {0.0, eH.GradientBlendColorFactor, 1.0}
                            blend.Positions = New Single() {0.0, eH.GradientBlendDistanceFactor, 1.0}
                            brush.Blend = blend
                        Case GradientBlendEnum.Triangular
                            brush.SetBlendTriangularShape(eH.GradientBlendDistanceFactor, eH.GradientBlendColorFactor)
                    End Select
                    ' The wrap mode is applied only in this linear branch; the radial brush keeps
                    ' its default.
                    brush.WrapMode = eH.GradientWrapMode
                    args.Graphics.FillPath(brush, pth_fills)
                    brush.Dispose()
                    ' display gradient line
                    If displaySelected Then
                        Dim pnLine As Pen = CType(args.LinePen.Clone, Pen)
                        pnLine.Color = Color.FromArgb(100, pnLine.Color)
                        args.Graphics.DrawLine(pnLine, pBeg, pEnd)
                        pnLine.Dispose()
                    End If
                ElseIf eH.HatchPattern = HatchPatternEnum.GradientRadial Then
                    Dim clr0, clr1 As System.Drawing.Color
                    If eH.GradientFlipColors Then
                        clr1 = args.LinePen.Color
                        clr0 = args.FillBrush.Color
                    Else
                        clr0 = args.LinePen.Color
                        clr1 = args.FillBrush.Color
                    End If
                    ' The radial gradient is a circle centered on GradientPoint0 whose radius is
                    ' the model distance to GradientPoint1, converted to panel units. Example:
                    ' points (0,0) and (3,4) give a model radius of 5. The start color sits at the
                    ' center and the end color at the rim.
                    Dim pth As New GraphicsPath
                    Dim center As PointF = args.TransformPCS.ToPCS(eH.GradientPoint0)
                    Dim radius As Single = args.TransformPCS.ToPCS(Vector2d.Distance(eH.GradientPoint0, eH.GradientPoint1))
                    Dim eRect As New RectangleF(center.X - radius, center.Y - radius, 2 * radius, 2 * radius)
                    pth.AddEllipse(eRect)
                    Dim brush As New PathGradientBrush(pth)
                    brush.CenterColor = clr0
                    brush.SurroundColors = New Color() {clr1}
                    brush.CenterPoint = center
                    Select Case eH.GradientBlend
                        Case GradientBlendEnum.Bell
                            brush.SetSigmaBellShape(eH.GradientBlendDistanceFactor, eH.GradientBlendColorFactor)
                        Case GradientBlendEnum.Monotonic
                            Dim blend As New Blend(3)
                            blend.Factors = New Single() {0.0, eH.GradientBlendColorFactor, 1.0}
                            blend.Positions = New Single() {0.0, eH.GradientBlendDistanceFactor, 1.0}
                            brush.Blend = blend
                        Case GradientBlendEnum.Triangular
                            brush.SetBlendTriangularShape(eH.GradientBlendDistanceFactor, eH.GradientBlendColorFactor)
                    End Select
                    ' The brush is shaped by the circle but fills the hatch path, and the clip
                    ' still limits the paint to fills minus holes.
                    args.Graphics.FillPath(brush, pth_fills)
                    brush.Dispose()
                    pth.Dispose()
                    ' display gradient line
                    If displaySelected Then
                        Dim pnGrad As Pen = CType(args.LinePen.Clone, Pen)
                        pnGrad.Color = Color.FromArgb(100, pnGrad.Color)
                        args.Graphics.DrawLine(pnGrad, center, args.TransformPCS.ToPCS(eH.GradientPoint1))
                        args.Graphics.DrawEllipse(pnGrad, eRect)
                        pnGrad.Dispose()
                    End If
                Else
                    ' All other patterns go to the shared hatch brush helper for the fills path.
                    HatchBrush.FillPath(e, args, pth_fills)
                End If
            End If
            args.Graphics.Restore(state)

            ' Bit 1 of the graphics context gates outlines, handle and tag text and displayed
            ' properties; PrintInContext uses the same test.
            If (CInt(args.GraphicsContext) And 1) > 0 Then
                ' Outlines of fills and holes appear when ShowBoundaries is set or the hatch is
                ' drawn as selected.
                If eH.lShowBoundaries OrElse displaySelected Then
                    args.Graphics.DrawPath(args.LinePen, pth_fills)
                    args.Graphics.DrawPath(args.LinePen, pth_holes)
                End If
                ' The handle label and the custom tag are both anchored at the centroid.
                If e.DisplayHandle Then TextStyle.DrawText(eH, "h" & eH.Handle.ToString, Me.CadPanel.TextStyleDictionary.GeometricalProperties, eH.Centroid, 0, args, TextRenderer.RenderModeEnum.IgnoreSpecialChars)
                If e.CustomTag <> "" Then TextStyle.DrawText(e, e.CustomTag, Me.CadPanel.TextStyleDictionary.GeometricalProperties, eH.Centroid, 0, args, TextRenderer.RenderModeEnum.Default)
                eLinearEntity.DrawDisplayedItems(e, args)
            End If
            ' Both paths were used for the clip as well as the drawing and are disposed only once
            ' drawing is complete.
            pth_holes.Dispose()
            pth_fills.Dispose()
        End Sub
        Public Function Explode(ByVal entity As eEntity, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcExplode.Explode
            Dim eSolid As eHatch = CType(entity, eHatch)
            ' Returns standalone clones of each fill and hole. The hatch itself is not changed,
            ' and the gradient settings are not carried over to the pieces.
            For Each shp As IeShape In eSolid.lFills
                retEntities.Add(shp.Clone)
            Next
            For Each shp As IeShape In eSolid.lHoles
                retEntities.Add(shp.Clone)
            Next
            Return True
        End Function
        Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity
            Return New eHatch(eLst)
        End Function
        Public Sub New(ByVal cp As CadPanel, ByVal name As String)
            MyBase.New(cp, name)
        End Sub
        Public Sub New(ByVal cp As CadPanel)
            MyBase.New(cp, "Hatch")
        End Sub
        Public Overrides Function PrintInContext(ByVal e As eEntity, ByVal args As DrawArgs) As Boolean
            Dim eH As eHatch = CType(e, eHatch)
            Dim patn As HatchPatternEnum = eH.lHatchPattern
            ' For context bit 1 the hatch prints if boundaries or displayed properties would draw,
            ' else only if its pattern draws; for bit 2 only the pattern matters. Bit 1 is tested
            ' first, so a context with both bits follows the first rule, and a context with
            ' neither bit throws.
            If (CInt(args.GraphicsContext) And 1) > 0 Then
                If eH.lShowBoundaries Then Return True
                If eH.DisplayProperties <> eLinearEntity.PropertyEnum.None Then Return True
                Return HatchBrush.DrawInContext(patn, args)
            ElseIf (CInt(args.GraphicsContext) And 2) > 0 Then
                Return HatchBrush.DrawInContext(patn, args)
            End If
            Throw New Exception("DrawArgs.GraphicsContext '" & args.GraphicsContext.ToString & "' not expected.")
        End Function
        Friend Shared Sub ResetGradientPoints(ByVal htch As eHatch)
            Dim boundingBox As BoundingBox = htch.BoundingBox
            ' Spreads the gradient along the bounding box diagonal, from bottom-left to top-right;
            ' a box from (0,0) to (10,5) gives points (0,0) and (10,5). A zero-diagonal box cannot
            ' give two distinct points, so the reset is deferred through the flag to the next
            ' CalculateBoundingBox.
            If boundingBox.Diagonal = 0 Then
                htch.gradientNeedsReset = True
                Exit Sub
            End If
            Dim bottomLeft As Vector2d = boundingBox.GetBottomLeft
            Dim topRight As Vector2d = boundingBox.GetTopRight
            ' Validation is off so the open check and the equal-points cancel do not interfere
            ' with this internal reposition.
            htch.GradientPoint0.CausesValidation = False
            Vector2d.Assign(bottomLeft, htch.GradientPoint0)
            htch.GradientPoint0.CausesValidation = True
            htch.GradientPoint1.CausesValidation = False
            Vector2d.Assign(topRight, htch.GradientPoint1)
            htch.GradientPoint1.CausesValidation = True
            htch.gradientNeedsReset = False
        End Sub
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As Boolean
            Dim eh As eHatch = CType(e, eHatch)
            ' An edge hit uses three times the pick radius and checks fill edges only. Each hole's
            ' own class then tests the hole with the plain radius.
            If eh.ContainsOnEdge(point, (3 * radius)) Then Return True
            For Each shp As IeShape In eh.lHoles
                Dim eCls As eEntity.cEntity = shp.EntityClass
                If eCls.Selects(shp, point, radius) Then Return True
            Next
            Return False
        End Function
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean
            Dim eh As eHatch = CType(e, eHatch)
            ' Crossing selection: any child touched by the box selects the hatch. Window
            ' selection: every fill must be selected, and holes are not checked.
            If crossing Then
                For Each shp As IeShape In eh.lFills
                    Dim eCls As eEntity.cEntity = shp.EntityClass
                    If eCls.Selects(shp, b, crossing) Then Return True
                Next
                For Each shp As IeShape In eh.lHoles
                    Dim eCls As eEntity.cEntity = shp.EntityClass
                    If eCls.Selects(shp, b, crossing) Then Return True
                Next
                Return False
            Else
                For Each shp As IeShape In eh.lFills
                    Dim eCls As eEntity.cEntity = shp.EntityClass
                    If Not eCls.Selects(shp, b, crossing) Then Return False
                Next
                Return True
            End If
        End Function
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
            Dim eh As eHatch = CType(e, eHatch)
            ' A fence line from point0 to point1 selects the hatch if it selects any fill or hole.
            For Each shp As IeShape In eh.lFills
                Dim eCls As eEntity.cEntity = shp.EntityClass
                If eCls.Selects(shp, point0, point1) Then Return True
            Next
            For Each shp As IeShape In eh.lHoles
                Dim eCls As eEntity.cEntity = shp.EntityClass
                If eCls.Selects(shp, point0, point1) Then Return True
            Next
            Return False
        End Function
        Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
            Dim eh As eHatch = CType(e, eHatch)
            Dim snapped As Boolean
            ' Every child is offered the snap, not just the first, and the hatch reports a snap
            ' only if at least one child snapped.
            For Each shp As IeShape In eh.lFills
                Dim eCls As eEntity.cEntity = shp.EntityClass
                If eCls.Snap(shp, sc) Then snapped = True
            Next
            For Each shp As IeShape In eh.lHoles
                Dim eCls As eEntity.cEntity = shp.EntityClass
                If eCls.Snap(shp, sc) Then snapped = True
            Next
            If Not snapped Then Return False

            ' ****************************************
            ' * snap to properties
            ' ****************************************
            Dim i As Integer = 0
            ' Removes the Insertion snap sets the children added. The index advances only when
            ' nothing is removed, because the list shrinks during the loop.
            While i < sc.SnapSets.Count
                Dim s As SnapSet = sc.SnapSets(i)
                If s.SnapFlag = SnapFlagsEnum.Insertion Then
                    sc.SnapSets.Remove(s)
                Else
                    i += 1
                End If
            End While
            ' With properties calculated, a single Insertion snap at a centroid replaces them: the
            ' closer of the two centroids when both are displayed, the plastic one when only it is
            ' displayed, else the centroid.
            If eh.AutoCalcProperties Then
                Dim pt As Vector2d
                '  if snap to properties is required add the related grips
                'NOTES: snap to Centroid & CentroidPlastic
                If eh.DisplayCentroidPlastic AndAlso eh.DisplayCentroid Then
                    pt = Vector2d.Closest(sc.PointToConstrain, eh.Centroid, eh.CentroidPlastic)
                ElseIf eh.DisplayCentroidPlastic Then
                    pt = eh.CentroidPlastic
                Else
                    pt = eh.Centroid
                End If
                sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Insertion, pt, eh))
            End If
            Return True
        End Function
        Public Function CanSetArcData(ByVal e As eEntity, ByVal point As Vector2d, Optional ByRef msg As String = "") As Boolean Implements IcArcData.CanSetArcData
            Dim eH As eHatch = CType(e, eHatch)
            ' Delegates to the first child, fills before holes, that has the point among its
            ' vertices, using that child's own class; returns False when no child owns the point.
            ' msg is not passed on.
            For Each shp As IeShape In eH.lFills
                If GetType(IePointList).IsAssignableFrom(shp.GetType) AndAlso GetType(IcArcData).IsAssignableFrom(e.EntityClass.GetType) Then
                    Dim pl As IePointList = CType(shp, IePointList)
                    If pl.Points.Contains(point) Then
                        Dim ad As IcArcData = CType(pl.EntityClass, IcArcData)
                        Return ad.CanSetArcData(CType(pl, eEntity), point)
                    End If
                End If
            Next
            For Each shp As IeShape In eH.lHoles
                If GetType(IePointList).IsAssignableFrom(shp.GetType) AndAlso GetType(IcArcData).IsAssignableFrom(e.EntityClass.GetType) Then
                    Dim pl As IePointList = CType(shp, IePointList)
                    If pl.Points.Contains(point) Then
                        Dim ad As IcArcData = CType(pl.EntityClass, IcArcData)
                        Return ad.CanSetArcData(CType(pl, eEntity), point)
                    End If
                End If
            Next
            Return False
        End Function
        Public Function SetArcSegment(ByVal e As eEntity, ByVal point As Vector2d, Optional ByRef msg As String = "") As Boolean Implements IcArcData.SetArcSegment
            Dim eH As eHatch = CType(e, eHatch)
            ' Uses the same lookup as CanSetArcData, then asks that child's class to set the arc
            ' segment at the point.
            For Each shp As IeShape In eH.lFills
                If GetType(IePointList).IsAssignableFrom(shp.GetType) AndAlso GetType(IcArcData).IsAssignableFrom(e.EntityClass.GetType) Then
                    Dim pl As IePointList = CType(shp, IePointList)
                    If pl.Points.Contains(point) Then
                        Dim ad As IcArcData = CType(pl.EntityClass, IcArcData)
                        Return ad.SetArcSegment(CType(pl, eEntity), point)
                    End If
                End If
            Next
            For Each shp As IeShape In eH.lHoles
                If GetType(IePointList).IsAssignableFrom(shp.GetType) AndAlso GetType(IcArcData).IsAssignableFrom(e.EntityClass.GetType) Then
                    Dim pl As IePointList = CType(shp, IePointList)
                    If pl.Points.Contains(point) Then
                        Dim ad As IcArcData = CType(pl.EntityClass, IcArcData)
                        Return ad.SetArcSegment(CType(pl, eEntity), point)
                    End If
                End If
            Next
            Return False
        End Function

#Region " Intersection "
        Public Overridable Function Intersect(ByVal e0 As IeShape, ByVal e1 As IeShape) As Boolean
            ' Double dispatch on runtime types across four families: eCircle, eShape, eEllipse,
            ' and a final branch that casts anything else to eSplineShape. Mixed pairs are
            ' reordered to the overload that exists; for example eShape with eCircle calls
            ' Intersect(circle, shape). The circle test runs first, so a type assignable to
            ' eCircle is handled as a circle.
            Dim t1 As Type = e0.GetType
            Dim t2 As Type = e1.GetType
            If GetType(eCircle).IsAssignableFrom(t1) Then
                Dim c0 As eCircle = CType(e0, eCircle)
                If GetType(eCircle).IsAssignableFrom(t2) Then
                    Dim c1 As eCircle = CType(e1, eCircle)
                    Return Intersect(c0, c1)
                ElseIf GetType(eShape).IsAssignableFrom(t2) Then
                    Dim s1 As eShape = CType(e1, eShape)
                    Return Intersect(c0, s1)
                ElseIf GetType(eEllipse).IsAssignableFrom(t2) Then
                    Dim e As eEllipse = CType(e1, eEllipse)
                    Return Intersect(c0, e)
                Else
                    Dim spl As eSplineShape = CType(e1, eSplineShape)
                    Return Intersect(c0, spl)
                End If
            ElseIf GetType(eShape).IsAssignableFrom(t1) Then
                Dim s0 As eShape = CType(e0, eShape)
                If GetType(eCircle).IsAssignableFrom(t2) Then
                    Dim c1 As eCircle = CType(e1, eCircle)
                    Return Intersect(c1, s0)
                ElseIf GetType(eShape).IsAssignableFrom(t2) Then
                    Dim s1 As eShape = CType(e1, eShape)
                    Return Intersect(s0, s1)
                ElseIf GetType(eEllipse).IsAssignableFrom(t2) Then
                    Dim eE As eEllipse = CType(e1, eEllipse)
                    Return Intersect(s0, eE)
                Else
                    Dim eS As eSplineShape = CType(e1, eSplineShape)
                    Return Intersect(s0, eS)
                End If
            ElseIf GetType(eEllipse).IsAssignableFrom(t1) Then
                Dim eE0 As eEllipse = CType(e0, eEllipse)
                If GetType(eCircle).IsAssignableFrom(t2) Then
                    Dim c1 As eCircle = CType(e1, eCircle)
                    Return Intersect(c1, eE0)
                ElseIf GetType(eShape).IsAssignableFrom(t2) Then
                    Dim s1 As eShape = CType(e1, eShape)
                    Return Intersect(s1, eE0)
                ElseIf GetType(eEllipse).IsAssignableFrom(t2) Then
                    Dim eE1 As eEllipse = CType(e1, eEllipse)
                    Return Intersect(eE0, eE1)
                Else
                    Dim eS1 As eSplineShape = CType(e1, eSplineShape)
                    Return Intersect(eS1, eE0)
                End If
            Else
                Dim eS0 As eSplineShape = CType(e0, eSplineShape)
                If GetType(eCircle).IsAssignableFrom(t2) Then
                    Dim c1 As eCircle = CType(e1, eCircle)
                    Return Intersect(c1, eS0)
                ElseIf GetType(eShape).IsAssignableFrom(t2) Then
                    Dim s1 As eShape = CType(e1, eShape)
                    Return Intersect(s1, eS0)
                ElseIf GetType(eEllipse).IsAssignableFrom(t2) Then
                    Dim eE1 As eEllipse = CType(e1, eEllipse)
                    Return Intersect(eS0, eE1)
                Else
                    Dim eS1 As eSplineShape = CType(e1, eSplineShape)
                    Return Intersect(eS0, eS1)
                End If
            End If
        End Function

        Public Function Intersect(ByVal o0 As eCircle, ByVal o1 As eCircle) As Boolean
            Dim c0 As Vector2d = o0.Center
            Dim r0 As Double = o0.Radius
            Dim c1 As Vector2d = o1.Center
            Dim r1 As Double = o1.Radius
            Dim pts2d() As Vector2d = Nothing
            ' Any circle-circle result other than None counts as an intersection; the intersection
            ' points themselves are discarded.
            Dim and_ As Integer = Vector2d.Intersection(c0, r0, c1, r1, pts2d)
            Return and_ <> CInt(IntersectionResult.None)
        End Function
        Public Function Intersect(ByVal o0 As eCircle, ByVal o1 As eShape) As Boolean
            ' Walks o1 segment by segment. When a segment ends at an arc vertex, it is tested as
            ' the arc from GetArcData, and the loop index takes an extra step that skips the next
            ' point. If the first point is an arc vertex, the walk starts at 1. The first hit
            ' within 1e-6 tolerance returns True.
            Dim i_p0 As Integer
            If o1.IsArcVertex(o1.Point(0)) Then i_p0 = 1
            For i_p As Integer = i_p0 To o1.Points.Count - 2
                Dim pt1 As Vector2d = o1.Point(i_p + 1)
                If o1.IsArcVertex(pt1) Then 'NOTES: it's assumed that it's an arcvertex <-> no-arcsegment
                    Dim arcData As ArcData = o1.GetArcData(pt1)
                    If Vector2d.Intersection(o0.Center, o0.Radius, arcData.Center, arcData.Radius, arcData.StartAngle, arcData.SweepAngle, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001, 0.000001) <> 0 Then Return True
                    i_p += 1
                Else
                    Dim pt0 As Vector2d = o1.Point(i_p)
                    If Vector2d.Intersection(pt0, pt1, o0.Center, o0.Radius, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) <> 0 Then Return True
                End If
            Next
            Return False
        End Function
        Public Function Intersect(ByVal o0 As eCircle, ByVal o1 As eSplineShape) As Boolean
            ' Ellipses and splines are tested through their fence points, a polyline, so the
            ' result follows that approximation rather than the exact curve.
            For i As Integer = 0 To o1.FencePoints.Count - 2
                Dim p0 As Vector2d = o1.FencePoints(i)
                Dim p1 As Vector2d = o1.FencePoints(i + 1)
                If Vector2d.Intersection(p0, p1, o0.Center, o0.Radius, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) <> 0 Then Return True
            Next
            Return False
        End Function
        Public Function Intersect(ByVal o0 As eCircle, ByVal o1 As eEllipse) As Boolean
            For i As Integer = 0 To o1.FencePoints.Count - 2
                Dim p0 As Vector2d = o1.FencePoints(i)
                Dim p1 As Vector2d = o1.FencePoints(i + 1)
                If Vector2d.Intersection(p0, p1, o0.Center, o0.Radius, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) <> 0 Then Return True
            Next
            Return False
        End Function
        Public Function Intersect(ByVal o0 As eShape, ByVal o1 As eShape) As Boolean
            ' A nested walk over both outlines with the same arc-vertex skipping on each side.
            ' Pairs are tested as arc against arc, arc against line, line against arc or line
            ' against line, and the inner start index is recomputed for every outer segment.
            Dim i_p1 As Integer
            If o0.IsArcVertex(o0.Point(0)) Then i_p1 = 1
            For i_p As Integer = i_p1 To o0.Points.Count - 2
                Dim pt1 As Vector2d = o0.Point(i_p + 1)
                If o0.IsArcVertex(pt1) Then 'NOTES: it's assumed that it's an arcvertex <-> no-arcsegment
                    Dim arcData As ArcData = o0.GetArcData(pt1)

                    Dim i_p0 As Integer
                    If o1.IsArcVertex(o1.Point(0)) Then i_p0 = 1
                    For i_e As Integer = i_p0 To o1.Points.Count - 2
                        Dim pt1_ As Vector2d = o1.Point(i_e + 1)
                        If o1.IsArcVertex(pt1_) Then 'NOTES: it's assumed that it's an arcvertex <-> no-arcsegment
                            Dim arcData_ As ArcData = o1.GetArcData(pt1_)
                            If Vector2d.Intersection(arcData.Center, arcData.Radius, arcData.StartAngle, arcData.SweepAngle, OnSegmentOptionEnum.IncludingEnds, arcData_.Center, arcData_.Radius, arcData_.StartAngle, arcData_.SweepAngle, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001, 0.000001) <> 0 Then Return True

                            i_e += 1
                        Else
                            Dim pt0_ As Vector2d = o1.Point(i_e)
                            If Vector2d.Intersection(pt0_, pt1_, OnSegmentOptionEnum.IncludingEnds, arcData.Center, arcData.Radius, arcData.StartAngle, arcData.SweepAngle, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001, 0.000001) <> 0 Then Return True

                        End If
                    Next
                    i_p += 1
                Else
                    Dim pt0 As Vector2d = o0.Point(i_p)
                    Dim i_p0 As Integer
                    If o1.IsArcVertex(o1.Point(0)) Then i_p0 = 1
                    For i_e As Integer = i_p0 To o1.Points.Count - 2
                        Dim pt1_ As Vector2d = o1.Point(i_e + 1)
                        If o1.IsArcVertex(pt1_) Then 'NOTES: it's assumed that it's an arcvertex <-> no-arcsegment
                            Dim arcData_ As ArcData = o1.GetArcData(pt1_)
                            If Vector2d.Intersection(pt0, pt1, OnSegmentOptionEnum.IncludingEnds, arcData_.Center, arcData_.Radius, arcData_.StartAngle, arcData_.SweepAngle, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001, 0.000001) <> 0 Then Return True

                            i_e += 1
                        Else
                            Dim pt0_ As Vector2d = o1.Point(i_e)
                            If Vector2d.Intersection(pt0, pt1, OnSegmentOptionEnum.IncludingEnds, pt0_, pt1_, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) <> 0 Then Return True
                        End If
                    Next
                End If
            Next
            Return False
        End Function
        Public Function Intersect(ByVal o0 As eShape, ByVal o1 As eSplineShape) As Boolean
            ' The eShape side uses arc-vertex skipping; the spline side is its fence polyline.
            Dim i_p0 As Integer
            If o0.IsArcVertex(o0.Point(0)) Then i_p0 = 1
            For i_p As Integer = i_p0 To o0.Points.Count - 2
                Dim pt1 As Vector2d = o0.Point(i_p + 1)
                If o0.IsArcVertex(pt1) Then 'NOTES: it's assumed that it's an arcvertex <-> no-arcsegment
                    Dim arcData As ArcData = o0.GetArcData(pt1)
                    For i_e As Integer = 0 To o1.FencePoints.Count - 2
                        Dim pt0_ As Vector2d = o1.FencePoints(i_e)
                        Dim pt1_ As Vector2d = o1.FencePoints(i_e + 1)
                        If Vector2d.Intersection(pt0_, pt1_, OnSegmentOptionEnum.IncludingEnds, arcData.Center, arcData.Radius, arcData.StartAngle, arcData.SweepAngle, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001, 0.000001) <> 0 Then Return True
                    Next
                    i_p += 1
                Else
                    Dim pt0 As Vector2d = o0.Point(i_p)
                    For i_e As Integer = 0 To o1.FencePoints.Count - 2
                        Dim pt0_ As Vector2d = o1.FencePoints(i_e)
                        Dim pt1_ As Vector2d = o1.FencePoints(i_e + 1)
                        If Vector2d.Intersection(pt0, pt1, OnSegmentOptionEnum.IncludingEnds, pt0_, pt1_, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) <> 0 Then Return True
                    Next
                End If
            Next
            Return False
        End Function
        Public Function Intersect(ByVal o0 As eShape, ByVal o1 As eEllipse) As Boolean
            ' Same walk as the spline overload, with the ellipse's fence polyline on the other
            ' side.
            Dim i_p0 As Integer
            If o0.IsArcVertex(o0.Point(0)) Then i_p0 = 1
            For i_p As Integer = i_p0 To o0.Points.Count - 2
                Dim pt1 As Vector2d = o0.Point(i_p + 1)
                If o0.IsArcVertex(pt1) Then 'NOTES: it's assumed that it's an arcvertex <-> no-arcsegment
                    Dim arcData As ArcData = o0.GetArcData(pt1)
                    For i_e As Integer = 0 To o1.FencePoints.Count - 2
                        Dim pt0_ As Vector2d = o1.FencePoints(i_e)
                        Dim pt1_ As Vector2d = o1.FencePoints(i_e + 1)
                        If Vector2d.Intersection(pt0_, pt1_, OnSegmentOptionEnum.IncludingEnds, arcData.Center, arcData.Radius, arcData.StartAngle, arcData.SweepAngle, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001, 0.000001) <> 0 Then Return True
                    Next
                    i_p += 1
                Else
                    Dim pt0 As Vector2d = o0.Point(i_p)
                    For i_e As Integer = 0 To o1.FencePoints.Count - 2
                        Dim pt0_ As Vector2d = o1.FencePoints(i_e)
                        Dim pt1_ As Vector2d = o1.FencePoints(i_e + 1)
                        If Vector2d.Intersection(pt0, pt1, OnSegmentOptionEnum.IncludingEnds, pt0_, pt1_, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) <> 0 Then Return True
                    Next
                End If
            Next
            Return False
        End Function
        Public Function Intersect(ByVal o0 As eSplineShape, ByVal o1 As eSplineShape) As Boolean
            ' Every fence segment of one curve is tested against every fence segment of the other,
            ' so the cost grows with the product of the two fence point counts.
            For i_e0 As Integer = 0 To o0.FencePoints.Count - 2
                Dim pt0_0 As Vector2d = o0.FencePoints(i_e0)
                Dim pt0_1 As Vector2d = o0.FencePoints(i_e0 + 1)
                For i_e1 As Integer = 0 To o1.FencePoints.Count - 2
                    Dim pt1_0 As Vector2d = o1.FencePoints(i_e1)
                    Dim pt1_1 As Vector2d = o1.FencePoints(i_e1 + 1)
                    If Vector2d.Intersection(pt0_0, pt0_1, OnSegmentOptionEnum.IncludingEnds, pt1_0, pt1_1, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) <> 0 Then Return True
                Next
            Next
            Return False
        End Function
        Public Function Intersect(ByVal o0 As eSplineShape, ByVal o1 As eEllipse) As Boolean
            For i_e0 As Integer = 0 To o0.FencePoints.Count - 2
                Dim pt0_0 As Vector2d = o0.FencePoints(i_e0)
                Dim pt0_1 As Vector2d = o0.FencePoints(i_e0 + 1)
                For i_e1 As Integer = 0 To o1.FencePoints.Count - 2
                    Dim pt1_0 As Vector2d = o1.FencePoints(i_e1)
                    Dim pt1_1 As Vector2d = o1.FencePoints(i_e1 + 1)
                    If Vector2d.Intersection(pt0_0, pt0_1, OnSegmentOptionEnum.IncludingEnds, pt1_0, pt1_1, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) <> 0 Then Return True
                Next
            Next
            Return False
        End Function
        Public Function Intersect(ByVal o0 As eEllipse, ByVal o1 As eEllipse) As Boolean
            For i_e0 As Integer = 0 To o0.FencePoints.Count - 2
                Dim pt0_0 As Vector2d = o0.FencePoints(i_e0)
                Dim pt0_1 As Vector2d = o0.FencePoints(i_e0 + 1)
                For i_e1 As Integer = 0 To o1.FencePoints.Count - 2
                    Dim pt1_0 As Vector2d = o1.FencePoints(i_e1)
                    Dim pt1_1 As Vector2d = o1.FencePoints(i_e1 + 1)
                    If Vector2d.Intersection(pt0_0, pt0_1, OnSegmentOptionEnum.IncludingEnds, pt1_0, pt1_1, OnSegmentOptionEnum.IncludingEnds, Nothing, 0.000001) <> 0 Then Return True
                Next
            Next
            Return False
        End Function
#End Region
#Region " Contains "
        Public Overridable Function Contains(ByVal e0 As IeShape, ByVal e1 As IeShape, Optional ByVal presumeNoIntersection As Boolean = True) As Boolean
            ' Whether e1 lies inside e0 is decided from one point of e1: the circle grip, the
            ' first vertex, the ellipse center or the first spline point. One point settles it
            ' only when the outlines do not cross. With presumeNoIntersection False, a crossing is
            ' tested first and gives False. Example: a small square fully inside a larger one has
            ' its first vertex inside, so the result is True.
            If Not presumeNoIntersection AndAlso Intersect(e0, e1) Then Return False
            Dim t1 As Type = e0.GetType
            Dim t2 As Type = e1.GetType
            If GetType(eCircle).IsAssignableFrom(t1) Then
                Dim c0 As eCircle = CType(e0, eCircle)
                If GetType(eCircle).IsAssignableFrom(t2) Then
                    Dim c1 As eCircle = CType(e1, eCircle)
                    Return c0.Contains(c1.Grip)
                ElseIf GetType(eShape).IsAssignableFrom(t2) Then
                    Dim s1 As eShape = CType(e1, eShape)
                    Return c0.Contains(s1.Point(0))
                ElseIf GetType(eEllipse).IsAssignableFrom(t2) Then
                    Dim e As eEllipse = CType(e1, eEllipse)
                    Return c0.Contains(e.Center)
                Else
                    Dim spl As eSplineShape = CType(e1, eSplineShape)
                    Return c0.Contains(spl.Points(0))
                End If
            ElseIf GetType(eShape).IsAssignableFrom(t1) Then
                Dim s0 As eShape = CType(e0, eShape)
                If GetType(eCircle).IsAssignableFrom(t2) Then
                    Dim c1 As eCircle = CType(e1, eCircle)
                    Return s0.Contains(c1.Grip)
                ElseIf GetType(eShape).IsAssignableFrom(t2) Then
                    Dim s1 As eShape = CType(e1, eShape)
                    Return s0.Contains(s1.Point(0))
                ElseIf GetType(eEllipse).IsAssignableFrom(t2) Then
                    Dim eE As eEllipse = CType(e1, eEllipse)
                    Return s0.Contains(eE.Center)
                Else
                    Dim eS As eSplineShape = CType(e1, eSplineShape)
                    Return s0.Contains(eS.Points(0))
                End If
            ElseIf GetType(eEllipse).IsAssignableFrom(t1) Then
                Dim eE0 As eEllipse = CType(e0, eEllipse)
                If GetType(eCircle).IsAssignableFrom(t2) Then
                    Dim c1 As eCircle = CType(e1, eCircle)
                    Return eE0.Contains(c1.Grip)
                ElseIf GetType(eShape).IsAssignableFrom(t2) Then
                    Dim s1 As eShape = CType(e1, eShape)
                    Return eE0.Contains(s1.Point(0))
                ElseIf GetType(eEllipse).IsAssignableFrom(t2) Then
                    Dim eE1 As eEllipse = CType(e1, eEllipse)
                    Return eE0.Contains(eE1.Center)
                Else
                    Dim eS1 As eSplineShape = CType(e1, eSplineShape)
                    Return eE0.Contains(eS1.Points(0))
                End If
            Else
                Dim eS0 As eSplineShape = CType(e0, eSplineShape)
                If GetType(eCircle).IsAssignableFrom(t2) Then
                    Dim c1 As eCircle = CType(e1, eCircle)
                    Return eS0.Contains(c1.Grip)
                ElseIf GetType(eShape).IsAssignableFrom(t2) Then
                    Dim s1 As eShape = CType(e1, eShape)
                    Return eS0.Contains(s1.Point(0))
                ElseIf GetType(eEllipse).IsAssignableFrom(t2) Then
                    Dim eE1 As eEllipse = CType(e1, eEllipse)
                    Return eS0.Contains(eE1.Center)
                Else
                    Dim eS1 As eSplineShape = CType(e1, eSplineShape)
                    Return eS0.Contains(eS1.Points(0))
                End If
            End If
        End Function
#End Region

#Region " Geometric transformations "

        Protected Friend Overrides Sub PostTransform(ByVal transformType As TransformTypeEnum, ByVal child As IeEntity, Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)
            ' Forwards to each child's class, holes first and then fills, with the same grip
            ' selection.
            Dim eHpar As eHatch = DirectCast(child, eHatch)
            For Each s As IeShape In eHpar.lHoles
                s.EntityClass.PostTransform(transformType, s, selectedParentGrips)
            Next
            For Each s As IeShape In eHpar.lFills
                s.EntityClass.PostTransform(transformType, s, selectedParentGrips)
            Next
        End Sub
        Protected Friend Overrides Sub PreTransform(ByVal transformType As TransformTypeEnum, ByVal child As IeEntity, Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)
            Dim eHpar As eHatch = DirectCast(child, eHatch)
            For Each s As IeShape In eHpar.lHoles
                s.EntityClass.PreTransform(transformType, s, selectedParentGrips)
            Next
            For Each s As IeShape In eHpar.lFills
                s.EntityClass.PreTransform(transformType, s, selectedParentGrips)
            Next
        End Sub
        Public Overrides Sub Mirror(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d)
            ' Parent and child hatches are paired by list index, so both must hold the same
            ' numbers of holes and fills in the same order. The gradient points are mirrored too,
            ' with validation off so the open check and equal-points cancel do not apply.
            Dim eHpar As eHatch = DirectCast(parent, eHatch)
            Dim eHchld As eHatch = DirectCast(child, eHatch)
            For i As Integer = 0 To eHpar.lHoles.Count - 1
                Dim eSpar As IeShape = eHpar.lHoles(i)
                Dim eSchld As IeShape = eHchld.lHoles(i)
                eSchld.EntityClass.Mirror(eSpar, eSchld, point0, point1)
            Next
            For i As Integer = 0 To eHpar.lFills.Count - 1
                Dim eSpar As IeShape = eHpar.lFills(i)
                Dim eSchld As IeShape = eHchld.lFills(i)
                eSchld.EntityClass.Mirror(eSpar, eSchld, point0, point1)
            Next
            eHchld.lGradientPoint0.CausesValidation = False
            eHchld.lGradientPoint1.CausesValidation = False
            Vector2d.Assign(Vector2d.GetMirrored(eHpar.lGradientPoint0, point0, point1), eHchld.lGradientPoint0)
            Vector2d.Assign(Vector2d.GetMirrored(eHpar.lGradientPoint1, point0, point1), eHchld.lGradientPoint1)
            eHchld.lGradientPoint0.CausesValidation = True
            eHchld.lGradientPoint1.CausesValidation = True
        End Sub
        Public Overrides Sub Rotate(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal centerPoint As Vector2d, ByVal angle As Double)
            ' Uses the same index pairing as Mirror; the gradient points rotate about the same
            ' center by the same angle.
            Dim eHpar As eHatch = DirectCast(parent, eHatch)
            Dim eHchld As eHatch = DirectCast(child, eHatch)
            For i As Integer = 0 To eHpar.lHoles.Count - 1
                Dim eSpar As IeShape = eHpar.lHoles(i)
                Dim eSchld As IeShape = eHchld.lHoles(i)
                eSchld.EntityClass.Rotate(eSpar, eSchld, centerPoint, angle)
            Next
            For i As Integer = 0 To eHpar.lFills.Count - 1
                Dim eSpar As IeShape = eHpar.lFills(i)
                Dim eSchld As IeShape = eHchld.lFills(i)
                eSchld.EntityClass.Rotate(eSpar, eSchld, centerPoint, angle)
            Next
            eHchld.lGradientPoint0.CausesValidation = False
            eHchld.lGradientPoint1.CausesValidation = False
            Vector2d.Assign(Vector2d.GetRotated(eHpar.lGradientPoint0, centerPoint, angle), eHchld.lGradientPoint0)
            Vector2d.Assign(Vector2d.GetRotated(eHpar.lGradientPoint1, centerPoint, angle), eHchld.lGradientPoint1)
            eHchld.lGradientPoint0.CausesValidation = True
            eHchld.lGradientPoint1.CausesValidation = True
        End Sub
        Public Overrides Sub Scale(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal basePoint As Vector2d, ByVal scaleFactor As Double)
            ' Uses the same index pairing as Mirror; the gradient points are scaled about
            ' basePoint by the same factor as the children.
            Dim eHpar As eHatch = DirectCast(parent, eHatch)
            Dim eHchld As eHatch = DirectCast(child, eHatch)
            For i As Integer = 0 To eHpar.lHoles.Count - 1
                Dim eSpar As IeShape = eHpar.lHoles(i)
                Dim eSchld As IeShape = eHchld.lHoles(i)
                eSchld.EntityClass.Scale(eSpar, eSchld, basePoint, scaleFactor)
            Next
            For i As Integer = 0 To eHpar.lFills.Count - 1
                Dim eSpar As IeShape = eHpar.lFills(i)
                Dim eSchld As IeShape = eHchld.lFills(i)
                eSchld.EntityClass.Scale(eSpar, eSchld, basePoint, scaleFactor)
            Next
            eHchld.lGradientPoint0.CausesValidation = False
            eHchld.lGradientPoint1.CausesValidation = False
            Vector2d.Assign(Vector2d.GetScaled(eHpar.lGradientPoint0, basePoint, scaleFactor), eHchld.lGradientPoint0)
            Vector2d.Assign(Vector2d.GetScaled(eHpar.lGradientPoint1, basePoint, scaleFactor), eHchld.lGradientPoint1)
            eHchld.lGradientPoint0.CausesValidation = True
            eHchld.lGradientPoint1.CausesValidation = True
        End Sub
        Public Overrides Sub Translate(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal v As Vector2d)
            ' Uses the same index pairing as Mirror; the child's gradient points become the
            ' parent's points moved by v.
            Dim eHpar As eHatch = DirectCast(parent, eHatch)
            Dim eHchld As eHatch = DirectCast(child, eHatch)
            For i As Integer = 0 To eHpar.lHoles.Count - 1
                Dim eSpar As IeShape = eHpar.lHoles(i)
                Dim eSchld As IeShape = eHchld.lHoles(i)
                eSchld.EntityClass.Translate(eSpar, eSchld, v)
            Next
            For i As Integer = 0 To eHpar.lFills.Count - 1
                Dim eSpar As IeShape = eHpar.lFills(i)
                Dim eSchld As IeShape = eHchld.lFills(i)
                eSchld.EntityClass.Translate(eSpar, eSchld, v)
            Next
            eHchld.lGradientPoint0.CausesValidation = False
            eHchld.lGradientPoint1.CausesValidation = False
            Vector2d.Assign(eHpar.lGradientPoint0 + v, eHchld.lGradientPoint0)
            Vector2d.Assign(eHpar.lGradientPoint1 + v, eHchld.lGradientPoint1)
            eHchld.lGradientPoint0.CausesValidation = True
            eHchld.lGradientPoint1.CausesValidation = True
        End Sub
        Public Overrides Sub Translate(ByVal e As IeEntity, ByVal v As Vector2d)
            ' Moves this hatch in place: every child and both gradient points shift by v.
            Dim ePar As eHatch = DirectCast(e, eHatch)
            For Each s As IeShape In ePar.lHoles
                s.EntityClass.Translate(s, v)
            Next
            For Each s As IeShape In ePar.lFills
                s.EntityClass.Translate(s, v)
            Next
            ePar.lGradientPoint0.CausesValidation = False
            ePar.lGradientPoint1.CausesValidation = False
            Vector2d.Assign(ePar.lGradientPoint0 + v, ePar.lGradientPoint0)
            Vector2d.Assign(ePar.lGradientPoint1 + v, ePar.lGradientPoint1)
            ePar.lGradientPoint0.CausesValidation = True
            ePar.lGradientPoint1.CausesValidation = True
        End Sub
        Public Overrides Sub Transform(ByVal e As IeEntity, ByVal tp As TransformProvider, ByVal inverse As Boolean, ByVal annoMetaScale As Double)
            ' The gradient points use the inverse matrix when inverse is set, the same direction
            ' the children are given.
            Dim ePar As eHatch = DirectCast(e, eHatch)
            For Each s As IeShape In ePar.lHoles
                s.EntityClass.Transform(s, tp, inverse, annoMetaScale)
            Next
            For Each s As IeShape In ePar.lFills
                s.EntityClass.Transform(s, tp, inverse, annoMetaScale)
            Next
            ePar.lGradientPoint0.CausesValidation = False
            ePar.lGradientPoint1.CausesValidation = False
            If inverse Then
                Vector2d.Transform(ePar.lGradientPoint0, tp.MatrixInv)
                Vector2d.Transform(ePar.lGradientPoint1, tp.MatrixInv)
            Else
                Vector2d.Transform(ePar.lGradientPoint0, tp.Matrix)
                Vector2d.Transform(ePar.lGradientPoint1, tp.Matrix)
            End If
            ePar.lGradientPoint0.CausesValidation = True
            ePar.lGradientPoint1.CausesValidation = True
        End Sub
#End Region

#Region " Serialize "
        Protected Friend Overrides ReadOnly Property IOPropertyNames() As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property
        ''' <summary>
        ''' These names go to the base serializer. They include both gradient points but not
        ''' GradientWrapMode, and the children are written separately by WriteClassSpecificData.
        ''' </summary>
        Private Shared lIOPropertyNames() As String = {
            "HatchAngle",
            "HatchPattern",
            "HatchScale",
            "ShowBoundaries",
            "GradientBlend",
            "GradientBlendColorFactor",
            "GradientBlendDistanceFactor",
            "GradientFlipColors",
            "GradientPoint0",
            "GradientPoint1",
            "AutoCalcProperties",
            "DisplayCentroid",
            "DisplayCentroidPlastic",
            "DisplayProperties"
            }
        Protected Friend Overrides Sub GetClassSpecificDependecies(ByVal e As IeEntity, ByRef dependencyList As DependencyList)
        End Sub
        Protected Friend Overrides Function ReadClassSpecificData(ByVal e As IeEntity, ByVal tr As IO1.Rdr, ByVal fileVersion As Version, ByVal ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            Dim eHdest As eHatch = DirectCast(e, eHatch)

            Dim tmp As String = "" 'NOTES: it could be useful to trace the values of the property "Tag".

            ' The first line is the "FillCount = n" line written by WriteClassSpecificData,
            ' followed by n child entities. Children that read as Nothing are skipped, so fewer
            ' than n fills may be added.
            Dim cnt As Integer = CInt(MainClassLibrary.Reflection.ParseAssignmentString(tr.ReadBlankLines))
            ' str_input holds a line read ahead, which is passed to eEntity.Read with each child.
            Dim str_input As String = tr.ReadBlankLines
            Dim eL As New List(Of IeShape)
            For i As Integer = 0 To cnt - 1
                Dim eSh As eEntity = eEntity.Read(tr, fileVersion, ioContext, str_input, e.EntityList, tmp)
                If eSh IsNot Nothing Then eL.Add(CType(eSh, IeShape))
            Next
            ' AddFillRange clones the read shapes and throws unless the hatch is open, so the
            ' hatch must be open while it loads.
            eHdest.AddFillRange(eL)
            eL.Clear()


            ' With no fills, the line read ahead is already the HoleCount line; otherwise the next
            ' line is read to get it.
            If cnt > 0 Then str_input = tr.ReadBlankLines
            cnt = CInt(MainClassLibrary.Reflection.ParseAssignmentString(str_input))
            For i As Integer = 0 To cnt - 1
                Dim eSh As eEntity = eEntity.Read(tr, fileVersion, ioContext, str_input, e.EntityList, tmp)
                If eSh IsNot Nothing Then eL.Add(CType(eSh, IeShape))
            Next
            eHdest.AddHoleRange(eL)
            ' Adding to an empty hatch set the reset flag. Clearing it keeps the gradient points
            ' as given by the listed properties instead of recomputing them from the box.
            eHdest.gradientNeedsReset = False
            Return True
        End Function
        Protected Friend Overrides Sub WriteClassSpecificData(ByVal e As IeEntity, ByVal tw As TextWriter, ByVal ioContext As IOContextEnum)
            Dim eHorig As eHatch = DirectCast(e, eHatch)
            ' The layout is a "FillCount = n" line, n fill entities, a "HoleCount = m" line and m
            ' hole entities; ReadClassSpecificData parses them in the same order.
            tw.WriteLine("FillCount = " & eHorig.lFills.Count.ToString)
            For Each sh As IeShape In eHorig.lFills
                eEntity.Write(sh, tw, ioContext)
            Next

            tw.WriteLine("HoleCount = " & eHorig.lHoles.Count.ToString)
            For Each sh As IeShape In eHorig.lHoles
                eEntity.Write(sh, tw, ioContext)
            Next
        End Sub
#End Region

    End Class


#End Region

End Class
