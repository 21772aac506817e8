' Models a circle CAD entity defined by a center point and a grip point on the circle; the radius,
' orientation and angle are derived from those two points. Validated handlers on the center and
' grip keep them in step. Moving the center carries the grip along the stored orientation, and
' moving the grip recomputes radius, orientation and angle. Code that writes these points directly
' sets CausesValidation to False around the write so those handlers do not react to it. The nested
' cCircle class receives an eCircle as an argument and supplies drawing, picking, snapping,
' cutting, trimming, offsetting, copying and transforming. Fence points for meshing are cached on
' first use and dropped when the entity closes.
Option Explicit On
Option Strict On
Option Infer Off

Imports TormeVex.DrawArgs
Imports MainClassLibrary
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO

Public Class eCircle
  Inherits eShapeEntity
  Implements IeAngle
  Implements IeMeshableShape

#Region " Private Fields"

  ''' <summary>
  ''' Direction of the grip from the center, in radians. Grip_Validated sets it, GetAngle returns
  ''' it, and drawn labels are turned to angle + π/2.
  ''' </summary>
  Private angle As Double
  Private lCenter As New Vector2d
  ''' <summary>
  ''' Lazily built cache. It is filled on the first read of FencePoints and cleared only in
  ''' OnClosed.
  ''' </summary>
  Private lFencePoints As List(Of Vector2d)
  ''' <summary>
  ''' Radial grip point. The code keeps it at lCenter + lRadius * orientation.
  ''' </summary>
  Private lGrip As New Vector2d
  ''' <summary>
  ''' Unit vector from the center toward the grip. It starts as (1, 0), so the radial grip direction
  ''' initially points along +x.
  ''' </summary>
  Private orientation As New Vector2d(1, 0)
  ''' <summary>
  ''' Defaults to 1, so a new circle already passes CheckIfValid, which rejects a radius of zero or
  ''' less.
  ''' </summary>
  Private lRadius As Double = 1

#End Region 'Private Fields

#Region " Public Properties"

  <UnitsProvider("CadPanel", 2)>
  Public ReadOnly Property Center As Vector2d
    Get
      Return lCenter
    End Get
  End Property

  ''' <summary>
  ''' Derived from the radius. Setting it goes through Radius, so the same open check and grip
  ''' update apply; for example, setting 10 gives a radius of 5.
  ''' </summary>
  <UnitsProvider("CadPanel", 2)>
  Public Property Diameter As Double
    Get
      Return 2 * lRadius
    End Get
    Set(ByVal newDiameter As Double)
      Radius = newDiameter / 2
    End Set
  End Property

  Public ReadOnly Property FencePointCount As Integer Implements IeMeshableShape.FencePointCount
    Get
      Return FencePoints.Count
    End Get
  End Property

  ''' <summary>
  ''' Samples the circle over the angular range 0 to 2π on first access. Later reads reuse the
  ''' cached list until OnClosed discards it, so a center or radius change made while open shows up
  ''' after the entity is closed.
  ''' </summary>
  Public ReadOnly Property FencePoints As ReadOnlyList(Of Vector2d) Implements IeMeshableShape.FencePoints
    Get
      If lFencePoints Is Nothing Then
        lFencePoints = Vector2d.GetFencePoints(Center, lRadius, 0, 2 * Math.PI, 3, Math.PI / 20, True, True)
      End If
      Return lFencePoints.ReadOnlyList
    End Get
  End Property

  <UnitsProvider("CadPanel", 2)>
  Public ReadOnly Property Grip As Vector2d
    Get
      Return lGrip
    End Get
  End Property

  Public ReadOnly Property PointsCounterClockwise As Boolean Implements IeMeshableShape.PointsCounterClockwise
    Get
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Setting the radius keeps the grip's direction and moves the grip to match. For example, center
  ''' (2, 3), orientation (0, 1) and radius 4 put the grip at (2, 7).
  ''' </summary>
  <UnitsProvider("CadPanel", 2)>
  Public Property Radius As Double
    Get
      Return lRadius
    End Get
    Set(ByVal newRadius As Double)
      If IsOpen Then
        lRadius = newRadius
        ' Validation is switched off so that Grip_Validated does not re-derive radius and
        ' orientation from the grip while it is being placed.
        lGrip.CausesValidation = False
        Vector2d.Assign(lCenter + lRadius * orientation, lGrip)
        lGrip.CausesValidation = True
      Else
        Throw New Exception("Not open for editing.")
      End If
    End Set
  End Property

#End Region 'Public Properties

#Region " Public Methods"

  ''' <summary>
  ''' Section properties are computed only for a valid circle. A hollow circle passes lThickness as
  ''' the wall. The shape is symmetric about any axis through its center, so the y-axis results are
  ''' copied from the x-axis ones and the centroid is the center itself.
  ''' </summary>
  Protected Overrides Sub CalculateGeometricalPropertiesInternal()
    If IsValid Then
      If IsHollowShape Then
        Vector2d.CalculateGeometricalProperties(lCenter, lRadius, lThickness, _
         lLength, lArea, lIx, lIz, lSx)
        Vector2d.CalculatePlasticSectionModuli(lCenter, lRadius, lThickness, lCentroidPlastic, lZx)
      Else
        Vector2d.CalculateGeometricalProperties(lCenter, lRadius, _
         lLength, lArea, lIx, lIz, lSx)
        Vector2d.CalculatePlasticSectionModuli(lCenter, lRadius, lCentroidPlastic, lZx)
      End If
      Vector2d.Assign(lCenter, lCentroid)
      lIy = lIx
      lSy = lSx
      lZy = lZx
    End If
  End Sub

  ''' <summary>
  ''' Hands the cut to Vector2d, choosing the ring or the solid disc form according to
  ''' IsHollowShape, just as the section property calculation does.
  ''' </summary>
  Protected Overrides Sub CalculateSplitAreaProperties(axisIndex As Integer, axisOrdinate As Double, ByRef retAreas As Double(), ByRef retCentroids As Double())
    If IsHollowShape Then
      Vector2d.CalculateSplitAreaProperties(lCenter, lRadius, lThickness, axisIndex,
      axisOrdinate, retAreas, retCentroids)
    Else
      Vector2d.CalculateSplitAreaProperties(lCenter, lRadius, axisIndex, axisOrdinate, retAreas, retCentroids)
    End If
  End Sub

  ''' <summary>
  ''' Runs after the center moves and re-places the grip at the same radius and direction. For
  ''' example, moving the center from (0, 0) to (5, 0) with radius 2 and orientation (1, 0) puts the
  ''' grip at (7, 0).
  ''' </summary>
  Private Sub Center_Validated(sender As Object, e As ValidatingEventArgs)
    lGrip.CausesValidation = False
    Vector2d.Assign(lCenter + lRadius * orientation, lGrip)
    lGrip.CausesValidation = True
  End Sub

  ''' <summary>
  ''' The radius is the only check. Zero or a negative radius fails, and the reason is returned
  ''' through msg.
  ''' </summary>
  Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
    If lRadius <= 0 Then
      msg = "Radius must be greater than zero."
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' Example with radius 5: a point at distance exactly 5 returns True when includeOnEdge is set,
  ''' and False otherwise, because 5 &lt; 5 − fuzz is false.
  ''' </summary>
  Public Overrides Function Contains(point As Vector2d, Optional includeOnEdge As Boolean = True, Optional fuzz As Double = 0.000000000001) As Boolean
    ' Points on the circle, within fuzz, count as contained only when includeOnEdge is set.
    Dim dis As Double = Vector2d.Distance(point, lCenter)
    If includeOnEdge Then Return dis <= lRadius + fuzz
    Return dis < lRadius - fuzz
  End Function

  Public Overrides Function ContainsOnEdge(point As Vector2d, Optional Fuzz As Double = 0.000000000001) As Boolean
    Dim dis As Double = Vector2d.Distance(point, lCenter)
    ' The edge band lies on both sides of the radius: from r − Fuzz up to r + Fuzz.
    If lRadius - Fuzz <= dis AndAlso dis <= lRadius + Fuzz Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Grip 0 sits on the center and grip 1 on the radial grip point. Linking them as constraining
  ''' and constrained means dragging the center carries the radial grip along. The circle is also
  ''' passed as the grip's last argument, and as an IeAngle it supplies the angle through GetAngle.
  ''' </summary>
  Protected Overrides Sub CreateGrips()
    lGrips.Clear()

    Dim gc1 As New LinkedGrip(Me, 0, lCenter)
    lGrips.Add(gc1)

    Dim gc2 As New LinearGrip(Me, 1, lGrip, Me)
    lGrips.Add(gc2)

    gc1.ConstrainedGrips.Add(gc2)
    gc2.ConstrainingGrips.Add(gc1)
    gc2.Appearance = GripAppearanceEnum.RightArrow

    OnGripsCreated(New EventArgs)
  End Sub

  Protected Overrides Sub FindMaxFiberDistance(referencePoint As Vector2d, ByRef x As Double, ByRef y As Double, ByRef r As Double)
    Vector2d.FindMaxFiberDistance(lCenter, lRadius, referencePoint, x, y, r)
  End Sub

  ''' <summary>
  ''' The grip argument is ignored. A circle has one radial grip, so the stored angle is returned
  ''' for it.
  ''' </summary>
  Public Function GetAngle(g As LinearGrip) As Double Implements IeAngle.GetAngle
    Return angle
  End Function

  ''' <summary>
  ''' Runs after the grip moves and re-derives everything from the grip's offset from the center.
  ''' For example, center (0, 0) and grip (0, 3) give radius 3 and orientation (0, 1).
  ''' </summary>
  Private Sub Grip_Validated(sender As Object, e As ValidatingEventArgs)
    Dim v As Vector2d = lGrip - lCenter
    lRadius = Vector2d.Magnitude(v)
    Vector2d.Assign(Vector2d.UnitVector(v), orientation)
    angle = Vector2d.Angle(orientation)
  End Sub

  ''' <summary>
  ''' Compares center and radius exactly, with no tolerance; IsRedundant is the fuzzy counterpart.
  ''' The DirectCast throws if e is not an eCircle.
  ''' </summary>
  Protected Overrides Function IsSameShapeAsInternal(e As IeShape) As Boolean
    Dim ee As eCircle = DirectCast(e, eCircle)
    If ee.lCenter = lCenter AndAlso ee.lRadius = lRadius Then
      Return True
    End If
    Return False
  End Function

#End Region 'Public Methods

#Region " Constructors"

  ''' <summary>
  ''' The entity class is looked up through the CadPanel by the cCircle type. Validation handlers
  ''' are registered on both points before the linking handlers. CreateGrips runs last, because the
  ''' grips refer to lCenter and lGrip.
  ''' </summary>
  Public Sub New(eLst As EntityList)
    MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cCircle)))

    'validation handlers
    EntityClass.AddValidationHandlers(Me, lCenter)
    EntityClass.AddValidationHandlers(Me, lGrip)

    'linked values
    AddHandler lCenter.Validated, AddressOf Center_Validated
    'link between radius and lGrip
    AddHandler lGrip.Validated, AddressOf Grip_Validated

    CreateGrips()

  End Sub

#End Region 'Constructors

  ''' <summary>
  ''' The fence cache is dropped before base processing, so the next read regenerates it from the
  ''' final center and radius.
  ''' </summary>
  Protected Overrides Sub OnClosed(e As Global.MainClassLibrary.ObjectChangedEventArgs)
    lFencePoints = Nothing
    MyBase.OnClosed(e)
  End Sub

#Region " Public Classes"

  ''' <summary>
  ''' Per-type behaviour object. Each member takes the entity as an argument and casts it to
  ''' eCircle, so one instance serves every circle handed to it.
  ''' </summary>
  Public Class cCircle
    Inherits eEntity.cEntity
    Implements IcBoundary
    Implements IcCut
    Implements IcOffset
    Implements IcRedundant
    Implements IcShape
    Implements IcTrim

    Public Sub New(cp As CadPanel)
      MyBase.New(cp, "Circle")
    End Sub

    Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
      Get
        Return DrawOrderPriorityEnum.Fill
      End Get
    End Property

    ''' <summary>
    ''' A new editor instance is returned on every read.
    ''' </summary>
    Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
      Get
        Return New EntityEditorCircle(CadPanel)
      End Get
    End Property

    Public Overrides ReadOnly Property eType As Type
      Get
        Return GetType(eCircle)
      End Get
    End Property

    'note the ShallowCoppy and Clone methods from Entity Class 
    Public Sub AddToPath(e As IeShape, t As ITransformPCS, path As GraphicsPath) Implements IcShape.AddToPath
      Dim ee As eCircle = DirectCast(e, eCircle)
      Dim spoint As PointF = t.ToPCS(ee.Center)
      Dim sr As Single = t.ToPCS(ee.Radius)
      path.AddEllipse(spoint.X - sr, spoint.Y - sr, 2 * sr, 2 * sr)
    End Sub

    ''' <summary>
    ''' Base shape fields are copied first, then the points. Validation is off while the center is
    ''' copied; otherwise Center_Validated would move the destination grip using the destination's
    ''' old radius and orientation. The radius, angle and orientation are then copied directly
    ''' rather than derived.
    ''' </summary>
    Protected Friend Overrides Sub Assign(source As eEntity, dest As eEntity)
      Dim ee As eCircle = DirectCast(dest, eCircle)
      Dim se As eCircle = DirectCast(source, eCircle)

      eShapeEntity.Assign(se, ee)

      ee.lCenter.CausesValidation = False
      Vector2d.Assign(se.lCenter, ee.lCenter)
      ee.lCenter.CausesValidation = True

      ee.lGrip.CausesValidation = False
      Vector2d.Assign(se.Grip, ee.lGrip)
      ee.lGrip.CausesValidation = True

      ee.lRadius = se.lRadius
      ee.angle = se.angle
      Vector2d.Assign(se.orientation, ee.orientation)

    End Sub

    ''' <summary>
    ''' The axis-aligned square around the circle. For example, center (1, 2) and radius 3 give
    ''' extents (−2, −1) to (4, 5).
    ''' </summary>
    Protected Friend Overrides Sub CalculateBoundingBox(e As IeEntity)
      Dim c As eCircle = DirectCast(e, eCircle)
      BoundingBox.CalculateExtents(e.BoundingBox, c.Center(0) - c.Radius, c.Center(1) - c.Radius, c.Center(0) + c.Radius, c.Center(1) + c.Radius, False)
    End Sub

    ''' <summary>
    ''' Collects the points where the circle meets each line, arc or circle boundary, with a
    ''' tolerance of 1e-6. With fewer than two points there is nothing to cut, so it returns False.
    ''' </summary>
    Public Function Cut(e As eEntity, boundaries As List(Of BoundarySegment), ByRef retEntities As List(Of eEntity)) As Boolean Implements IcCut.Cut
      Dim ec As eCircle = DirectCast(e, eCircle)
      Dim cps As List(Of Vector2d) = New List(Of Vector2d)()
      Dim points As Vector2d() = Nothing
      For Each bs As BoundarySegment In boundaries
        Select Case bs.SegmentType
          Case BoundarySegment.TypeEnum.Line
            If Vector2d.Intersection(bs.Point0, bs.Point1, ec.Center, ec.Radius, OnSegmentOptionEnum.IncludingEnds,
            points, 0.000001) = IntersectionResult.Point Then  'intersects circle

              cps.AddRange(points)
            End If
          Case BoundarySegment.TypeEnum.Arc
            If Vector2d.Intersection(ec.Center, ec.Radius, bs.Point0, bs.Radius, bs.StartAngle, bs.SweepAngle, OnSegmentOptionEnum.IncludingEnds, points, 0.000001, 0.000001) =
             IntersectionResult.Point Then  'intersects circle

              cps.AddRange(points)
            End If
          Case BoundarySegment.TypeEnum.Circle
            If Vector2d.Intersection(bs.Point0, bs.Radius, ec.Center, ec.Radius,
            points, 0.000001) = IntersectionResult.Point Then  'intersects circle

              cps.AddRange(points)
            End If
        End Select
      Next

      If cps.Count < 2 Then
        Return False
      End If

      ' Sorting the points by position around the center lets consecutive pairs, with the last
      ' wrapping to the first, become arcs. So n points give n arcs that together cover the whole
      ' circle.
      Dim c As New Vector2d.ArcPositionComparer(ec.Center, ec.Radius, 0, 2 * Math.PI)
      cps.SortStacked(c)
      For i As Integer = 0 To cps.Count - 1
        Dim p0 As Vector2d = cps.Item(i).Clone
        Dim p2 As Vector2d
        If i = cps.Count - 1 Then
          p2 = cps.Item(0).Clone
        Else
          p2 = cps.Item(i + 1).Clone
        End If
        ' Rotating p0 by half the angle between the two ends puts the arc's grip midway along it.
        ' For ends at 0 and π/2 the grip lands at π/4.
        Dim angle As Double = Vector2d.Angle(p0 - ec.Center, p2 - ec.Center, True) / 2
        Dim grip As Vector2d = Vector2d.GetRotated(p0, ec.Center, angle)

        ' Each arc copies the circle's UI state, layer and thickness. Both ends are written with
        ' validation off, and the grip is assigned afterwards with validation left on.
        Dim arc As New eArc(CadPanel.CurrentEntityList)
        arc.Open()
        arc.EntityUIState = ec.EntityUIState
        arc.Layer = ec.Layer
        arc.Thickness = ec.Thickness
        arc.Point0.CausesValidation = False
        Vector2d.Assign(p0, arc.Point0)
        arc.Point0.CausesValidation = True
        arc.Point1.CausesValidation = False
        Vector2d.Assign(p2, arc.Point1)
        arc.Point1.CausesValidation = True
        Vector2d.Assign(grip, arc.Grip)
        arc.Close()
        retEntities.Add(arc, False)

      Next
      Return True
    End Function

    ''' <summary>
    ''' The pen is widened to at least the circle's thickness in panel units. A selected circle also
    ''' shows its radius line from the center to the grip.
    ''' </summary>
    Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)
      Dim c As eCircle = DirectCast(e, eCircle)
      Layer.SetPenWidth(args.LinePen, Math.Max(args.LinePen.Width, args.TransformPCS.ToPCS(c.Thickness)))
      Dim p As PointF = args.TransformPCS.ToPCS(c.Center)
      Dim r As Single = args.TransformPCS.ToPCS(c.Radius)
      If args.ShouldDrawSelected(c) Then args.Graphics.DrawLine(args.LinePen, p, args.TransformPCS.ToPCS(c.Grip))

      ' The hatch is filled only when the current context draws this pattern; the outline and
      ' labels follow only in a vector context.
      If HatchBrush.DrawInContext(c.lHatchPattern, args) Then
        Dim ie As IeHatch = DirectCast(e, IeHatch)
        HatchBrush.FillEllipse(ie, args, New RectangleF(p.X - r, p.Y - r, 2 * r, 2 * r))
      End If

      If (args.GraphicsContext And GraphicsContextEnum.Vector) > 0 Then
        ' Below half a pixel of radius, a short diagonal stroke is drawn instead of an ellipse, so
        ' a tiny circle still leaves a visible mark.
        If r < 0.5 Then
          args.Graphics.DrawLine(args.LinePen, p.X - r, p.Y - r, p.X + r, p.Y + r)
        Else
          args.Graphics.DrawEllipse(args.LinePen, p.X - r, p.Y - r, 2 * r, 2 * r)
        End If
        ' The handle and custom tag are drawn at the grip, turned to angle + π/2.
        If e.DisplayHandle Then
          TextStyle.DrawText(c, ("h" & c.Handle.ToString),
            CadPanel.TextStyleDictionary.GeometricalProperties, c.Grip, c.angle + Math.PI / 2, args, TextRenderer.RenderModeEnum.IgnoreSpecialChars)
        End If
        If e.CustomTag <> "" Then
          TextStyle.DrawText(e, e.CustomTag, CadPanel.TextStyleDictionary.GeometricalProperties,
            c.Grip, c.angle + Math.PI / 2, args, TextRenderer.RenderModeEnum.Default)
        End If
        eLinearEntity.DrawDisplayedItems(CType(e, IeLinear), args)

      End If
    End Sub

    ''' <summary>
    ''' A circle is a single closed boundary, so the list always holds one circle segment; sc is not
    ''' used.
    ''' </summary>
    Public Function GetAllBoundaries(e As eEntity, sc As SelectionContext) As List(Of BoundarySegment) Implements IcBoundary.GetAllBoundaries
      Dim c As eCircle = DirectCast(e, eCircle)
      Dim retList As List(Of BoundarySegment) = New List(Of BoundarySegment)
      retList.Add(BoundarySegment.NewCircleSegment(e, c.Center, c.Radius), False)
      Return retList
    End Function

    Public Shared Function GetClosestQuadrant(c As eCircle, point As Vector2d) As Vector2d
      Return GetClosestQuadrant(c.lCenter, c.lRadius, point)
    End Function

    ''' <summary>
    ''' Picks the quadrant point on the dominant axis of the direction to the point. For example,
    ''' center (0, 0), r = 2 and point (3, 1) give (2, 0). At exactly 45° the &gt;= sends the result
    ''' to the horizontal quadrant. A point at the center returns the right quadrant, which avoids a
    ''' unit vector of a zero-length offset.
    ''' </summary>
    Public Shared Function GetClosestQuadrant(c As Vector2d, r As Double, point As Vector2d) As Vector2d
      If point = c Then Return New Vector2d(c(0) + r, c(1))
      Dim uv As Vector2d = Vector2d.UnitVector(point - c)
      Dim qp As Vector2d
      If Math.Abs(uv(0)) >= Math.Abs(uv(1)) Then
        If uv(0) >= 0 Then
          qp = New Vector2d(c(0) + r, c(1))
        Else
          qp = New Vector2d(c(0) - r, c(1))
        End If

      Else
        If uv(1) >= 0 Then
          qp = New Vector2d(c(0), c(1) + r)
        Else
          qp = New Vector2d(c(0), c(1) - r)
        End If
      End If
      Return qp
    End Function

    Public Overrides Function GetNew(eLst As EntityList) As eEntity
      Return New eCircle(eLst)
    End Function

    ''' <summary>
    ''' A point inside the circle shrinks the copy and a point outside grows it. For example, r = 5,
    ''' a point at distance 2 and distance 3 give r = 2. With distance 5 the result would have no
    ''' positive radius, so Nothing is returned. The clone is opened around the change because the
    ''' Radius setter requires an open entity.
    ''' </summary>
    Public Function GetOffsetClone(e As eEntity, point As Vector2d, distance As Double) As eEntity Implements IcOffset.GetOffsetClone
      If distance <= 0 Then Throw New Exception("distance must be > 0")
      Dim ec As eCircle = CType(e, eCircle)
      Dim newE As eCircle
      Dim dis As Double = Vector2d.Distance(point, ec.Center)
      'note distance is from a point to a point (so it could be outside the radius or inside it.)
      If dis < ec.Radius AndAlso distance >= ec.Radius Then Return Nothing
      newE = DirectCast(ec.Clone, eCircle)
      newE.Open()
      If dis > newE.Radius Then
        newE.Radius += distance
      Else
        newE.Radius -= distance
      End If
      newE.Close()
      Return newE
    End Function

    ''' <summary>
    ''' A hatched circle is filled, so any of the box's points lying inside the circle counts as a
    ''' hit. Otherwise the box test is done in crossing mode.
    ''' </summary>
    Protected Friend Overrides Function Indexes(e As IeEntity, b As IBox) As Boolean
      Dim c As eCircle = DirectCast(e, eCircle)
      'implement the exact center if there is a hatch.
      If c.HatchPattern <> HatchPatternEnum.None Then 'in case it is hatched.

        Dim points As Vector2d() = b.GetPoints(False)
        For Each p As Vector2d In points
          If c.Contains(p) Then Return True
        Next
      End If
      Return Box.Contains(b, c.Center, c.Radius, True)
    End Function

    ''' <summary>
    ''' Centers must match within fuzz (Vector2d.Eq), and the radii must differ by less than fuzz.
    ''' </summary>
    Public Function IsRedundant(baseEnt As eEntity, redundantEnt As eEntity, fuzz As Double) As Boolean Implements IcRedundant.IsRedundant
      Dim be As eCircle = DirectCast(baseEnt, eCircle)
      Dim re As eCircle = DirectCast(redundantEnt, eCircle)
      If Not Vector2d.Eq(be.Center, re.Center, fuzz) Then Return False
      If Not (Math.Abs(be.lRadius - re.lRadius) < fuzz) Then Return False
      Return True
    End Function

    ''' <summary>
    ''' In a vector context the outline always prints. In a bitmap context only a drawable hatch
    ''' prints. Any other context throws.
    ''' </summary>
    Public Overrides Function PrintInContext(e As eEntity, args As DrawArgs) As Boolean

      If (args.GraphicsContext And GraphicsContextEnum.Vector) > 0 Then
        Return True 'is a line

      ElseIf (args.GraphicsContext And GraphicsContextEnum.Bitmap) > 0 Then
        'only fill areas.
        Return HatchBrush.DrawInContext(DirectCast(e, IeHatch).HatchPattern, args)
      Else
        Throw New Exception("DrawArgs.GraphicsContext '" & args.GraphicsContext.ToString & "' not expected.")
      End If
    End Function

    ''' <summary>
    ''' Only an intersection result of Point counts, with segment ends included. A segment that
    ''' meets the circle's outline selects it.
    ''' </summary>
    Public Overrides Function Selects(e As IeEntity, point0 As Vector2d, point1 As Vector2d) As Boolean
      Dim c As eCircle = DirectCast(e, eCircle)
      Dim points As Vector2d() = Nothing
      Return Vector2d.Intersection(point0, point1, c.Center,
          c.Radius, OnSegmentOptionEnum.IncludingEnds, points, 0.000001) = IntersectionResult.Point
    End Function

    ''' <summary>
    ''' The pick tolerance is widened by half the line thickness. For example, a pick radius of 2
    ''' and a thickness of 1 give 2.5.
    ''' </summary>
    Public Overrides Function Selects(e As IeEntity, point As Vector2d, radius As Double) As Boolean
      Dim c As eCircle = DirectCast(e, eCircle)
      Dim p As Vector2d = Nothing
      Return Vector2d.OnCircle(point, c.Center, c.Radius, p, radius + c.lThickness / 2)
    End Function

    Public Overrides Function Selects(e As IeEntity, b As IBox, crossing As Boolean) As Boolean
      Dim c As eCircle = DirectCast(e, eCircle)
      Return Box.Contains(b, c.Center, c.Radius, crossing)
    End Function

    ''' <summary>
    ''' No snaps are offered while the entity is open, or unless the cursor lies within the pick
    ''' radius of the outline. Otherwise candidate snap sets are added for each requested flag, and
    ''' True is returned.
    ''' </summary>
    Public Overrides Function Snap(e As IeEntity, sc As SnapConstraint) As Boolean
      If e.IsOpen Then Return False
      Dim c As eCircle = DirectCast(e, eCircle)
      Dim p As Vector2d = Nothing
      Dim pts As Vector2d() = Nothing
      If Not Vector2d.OnCircle(sc.PointToConstrain, c.Center, c.Radius, p, sc.PickRadius) Then Return False

      Dim v, p1, p2 As Vector2d

      Dim intersectVal As IntersectionResult
      For Each sf As SnapFlagsEnum In sc.FlagsList
        ' v is a fresh copy for each flag, so one case's changes do not reach PointToConstrain or
        ' the next flag.
        v = sc.PointToConstrain.Clone

        Select Case sf

          Case SnapFlagsEnum.Center
            Vector2d.Assign(c.Center, v)
            sc.SnapSets.Add(New SnapSet(sc, sf, v, c))

          ' A circle has no end, insertion or mid point, so these flags add nothing.
          Case SnapFlagsEnum.EndPoint, SnapFlagsEnum.Insertion, SnapFlagsEnum.Midpoint

          Case SnapFlagsEnum.Nearest
            Vector2d.Assign(p, v)
            sc.SnapSets.Add(New SnapSet(sc, sf, v, c))

          ' The nearest and farthest circle points from the base point both lie on the line
          ' through the center. The one closer to the cursor is used. It is skipped when it
          ' coincides exactly with the base point.
          Case SnapFlagsEnum.Perpendicular
            If sc.BasePoint Is Nothing Then Continue For
            p1 = Vector2d.Nearest(sc.BasePoint, c.Center, c.Radius)
            p2 = Vector2d.Farthest(sc.BasePoint, c.Center, c.Radius)
            v = Vector2d.Closest(v, p1, p2)
            If Vector2d.Eq(v, sc.BasePoint, 0) Then Continue For
            sc.SnapSets.Add(New SnapSet(sc, sf, v, c))

          Case SnapFlagsEnum.Quadrant
            Vector2d.Assign(GetClosestQuadrant(c, v), v)
            sc.SnapSets.Add(New SnapSet(sc, sf, v, c))

          ' The first entity offering an intersection only records its circle data. When a later
          ' entity is checked against that record, the crossing closest to the cursor is added.
          Case SnapFlagsEnum.Intersection

            'must wait to stack the intersectArgs to limit the shape to just one intersection.

            If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
              sc.IntersectionArgs.SetCircleArgs(sc, c, p, c.Center, c.Radius)
            Else

              Select Case sc.IntersectionArgs.SegmentType
                Case IntersectionArgs.SegmentTypeEnum.Line
                  intersectVal = Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1,
                           c.Center, c.Radius, sc.IntersectionArgs.OnSegmentOption, pts, 0.000001)
                Case IntersectionArgs.SegmentTypeEnum.Arc
                  intersectVal = Vector2d.Intersection(c.Center, c.Radius, sc.IntersectionArgs.Point0,
                           sc.IntersectionArgs.Radius, sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle,
                           sc.IntersectionArgs.OnSegmentOption, pts, 0.000001, 0.000001)
                Case IntersectionArgs.SegmentTypeEnum.Circle
                  intersectVal = Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, c.Center,
                            c.Radius, pts, 0.000001)
              End Select
              If intersectVal = IntersectionResult.Point Then

                Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, pts), v)
                sc.SnapSets.Add(New SnapSet(sc, sf, v, c))
              End If
            End If
        End Select
      Next
      Return True
    End Function

    ''' <summary>
    ''' Boundary crossings are tagged Boundary and selector crossings Selection, then sorted around
    ''' the center. The span between the two boundary points that bracket a selection is removed.
    ''' </summary>
    Public Function Trim(e As eEntity, boundaries As List(Of BoundarySegment), s As sSelector, ByRef retEntities As List(Of eEntity)) As Boolean Implements IcTrim.Trim
      Dim ec As eCircle = DirectCast(e, eCircle)
      Dim cps As List(Of Vector2d) = New List(Of Vector2d)()
      Dim points As Vector2d() = Nothing
      Dim circlePoints As New List(Of Vector2d)
      Dim testPoint As Vector2d = Nothing

      'circle and boundaries
      For Each bs As BoundarySegment In boundaries
        Select Case bs.SegmentType
          Case BoundarySegment.TypeEnum.Line
            If Vector2d.Intersection(bs.Point0, bs.Point1, ec.Center, ec.Radius, OnSegmentOptionEnum.IncludingEnds,
            points, 0.000001) = IntersectionResult.Point Then  'intersects circle

              eEntity.TrimControlPoint.AddNewToList(points, eEntity.TrimControlPoint.CodeEnum.Boundary, cps)
            End If
          Case BoundarySegment.TypeEnum.Arc
            If Vector2d.Intersection(ec.Center, ec.Radius, bs.Point0, bs.Radius, bs.StartAngle, bs.SweepAngle, OnSegmentOptionEnum.IncludingEnds, points, 0.000001, 0.000001) =
             IntersectionResult.Point Then  'intersects circle

              eEntity.TrimControlPoint.AddNewToList(points, eEntity.TrimControlPoint.CodeEnum.Boundary, cps)
            End If
          Case BoundarySegment.TypeEnum.Circle
            If Vector2d.Intersection(bs.Point0, bs.Radius, ec.Center, ec.Radius,
            points, 0.000001) = IntersectionResult.Point Then  'intersects circle

              eEntity.TrimControlPoint.AddNewToList(points, eEntity.TrimControlPoint.CodeEnum.Boundary, cps)
            End If
        End Select
      Next

      'the circle and the selector
      Select Case s.SelectorType
        Case SelectorTypeEnum.Box
          Dim bs As sWindowBox = CType(s, sWindowBox)
          If Box.Intersects(bs, ec.Center, ec.Radius, circlePoints, 0.000001, False) Then
            eEntity.TrimControlPoint.AddNewToList(circlePoints, eEntity.TrimControlPoint.CodeEnum.Selection, cps)
            circlePoints.Clear()
          End If
        Case SelectorTypeEnum.Line
          Dim ds As sCrossingLine = CType(s, sCrossingLine)
          If Vector2d.Intersection(ds.Point0, ds.Point1, ec.Center, ec.Radius,
          OnSegmentOptionEnum.IncludingEnds, points, 0.000001) = IntersectionResult.Point Then
            eEntity.TrimControlPoint.AddNewToList(points, eEntity.TrimControlPoint.CodeEnum.Selection, cps)
          End If
        Case SelectorTypeEnum.Point
          'now the circle and the pick point pt.
          Dim ps As sPickPoint = CType(s, sPickPoint)
          If Vector2d.OnCircle(ps.PointWCS, ec.Center, ec.Radius, testPoint, CadPanel.CursorCP.PickZoneRadiusWCS) Then
            eEntity.TrimControlPoint.AddNewToList(testPoint, eEntity.TrimControlPoint.CodeEnum.Selection, cps)
          End If
      End Select

      ' With fewer than three points there cannot be two boundary crossings plus a selection, so
      ' nothing is trimmed.
      If cps.Count < 3 Then
        Return False
      End If

      Dim c As New Vector2d.ArcPositionComparer(ec.Center, ec.Radius, 0, 2 * Math.PI)
      cps.SortStacked(c)

      Dim first As eEntity.TrimControlPoint = Nothing
      Dim sp0s As New List(Of Vector2d)
      Dim keep As Boolean

      ' The first point is appended again, so the walk wraps past 2π back to its start.
      cps.Add(cps.Item(0), False)

      ' Each entry is cast to TrimControlPoint, so every item in cps must come from AddNewToList.
      ' Example: B1 at 0, S at π/4, B2 at π/2 and B3 at π give kept points B1 and B2. That
      ' produces two arcs; the one through S is removed below, leaving the arc from π/2 round to
      ' 0.
      For Each tcp As eEntity.TrimControlPoint In cps

        If tcp.Code = eEntity.TrimControlPoint.CodeEnum.Boundary Then
          If keep Then
            sp0s.Add(tcp.Clone, False)
          Else
            first = tcp
          End If
          keep = False
        ElseIf tcp.Code = eEntity.TrimControlPoint.CodeEnum.Selection Then
          If first IsNot Nothing Then
            sp0s.Add(first.Clone, False)
            first = Nothing
          End If
          keep = True
        End If
      Next
      'now the array sp0s is the list of points to keep.

      If sp0s.Count < 2 Then Return False

      For i As Integer = 0 To sp0s.Count - 1
        Dim p0 As Vector2d = sp0s.Item(i).Clone
        Dim p2 As Vector2d
        If i = sp0s.Count - 1 Then
          p2 = sp0s.Item(0).Clone
        Else
          p2 = sp0s.Item(i + 1).Clone
        End If
        Dim angle As Double = Vector2d.Angle(p0 - ec.Center, p2 - ec.Center, True) / 2
        Dim grip As Vector2d = Vector2d.GetRotated(p0, ec.Center, angle)

        Dim arc As New eArc(CadPanel.CurrentEntityList)
        arc.Open()
        arc.EntityUIState = ec.EntityUIState
        eEntity.AssignPartial(ec, arc)
        arc.Point0.CausesValidation = False
        Vector2d.Assign(p0, arc.Point0)
        arc.Point0.CausesValidation = True
        arc.Point1.CausesValidation = False
        Vector2d.Assign(p2, arc.Point1)
        arc.Point1.CausesValidation = True
        Vector2d.Assign(grip, arc.Grip)
        arc.Close()
        retEntities.Add(arc, False)
      Next

      ' Arcs that the selector still hits are the trimmed spans and are removed. The index
      ' advances only when nothing is removed, so no entry is skipped.
      Dim index As Integer = 0
      While index < retEntities.Count
        Dim ar As eArc = CType(retEntities.Item(index), eArc)
        Select Case s.SelectorType
          Case SelectorTypeEnum.Box
            Dim ds As sWindowBox = CType(s, sWindowBox)
            If ar.EntityClass.Selects(ar, ds, True) Then
              retEntities.RemoveAt(index)
            Else
              index += 1
            End If
          Case SelectorTypeEnum.Line
            Dim ds As sCrossingLine = CType(s, sCrossingLine)
            If ar.EntityClass.Selects(ar, ds.Point0, ds.Point1) Then
              retEntities.RemoveAt(index)
            Else
              index += 1
            End If
          Case SelectorTypeEnum.Point
            Dim ps As sPickPoint = CType(s, sPickPoint)
            If ar.EntityClass.Selects(ar, ps.PointWCS, CadPanel.CursorCP.PickZoneRadiusWCS) Then
              retEntities.RemoveAt(index)
            Else
              index += 1
            End If
        End Select
      End While

      Return True
    End Function

#Region " Read and Write "

    ''' <summary>
    ''' Radius is not listed; it is carried by Center and Grip, from which Grip_Validated derives
    ''' it.
    ''' </summary>
    Private lIOPropertyNames As String() = {"Center", "Grip", "Thickness", "HatchAngle", "HatchPattern", "HatchScale", "IsHollowShape",
      "AutoCalcProperties", "DisplayCentroid", "DisplayCentroidPlastic", "DisplayProperties"}

    Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
      Get
        Return lIOPropertyNames
      End Get
    End Property

    Protected Friend Overrides Sub GetClassSpecificDependecies(e As IeEntity,
  ByRef dependencyList As DependencyList)
    End Sub

    ''' <summary>
    ''' Nothing beyond the named properties is stored, so reading succeeds without consuming input.
    ''' </summary>
    Protected Friend Overrides Function ReadClassSpecificData(e As IeEntity, tr As IO1.Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
      Return True
    End Function

    Protected Friend Overrides Sub WriteClassSpecificData(e As IeEntity, tw As TextWriter, ioContext As IOContextEnum)
    End Sub

#End Region 'Read and Write

    Protected Friend Overrides Sub PreTransform(transformType As TransformTypeEnum, child As IeEntity,
         Optional selectedParentGrips As IList(Of Grip) = Nothing)
    End Sub

    Protected Friend Overrides Sub PostTransform(transformType As TransformTypeEnum, child As IeEntity,
         Optional selectedParentGrips As IList(Of Grip) = Nothing)
    End Sub

    ''' <summary>
    ''' Thickness scales with the transform, and is divided instead when the inverse is applied. For
    ''' a scale of 2, center (1, 0) and grip (2, 0) become (2, 0) and (4, 0), so the radius becomes
    ''' 2.
    ''' </summary>
    Public Overrides Sub Transform(e As IeEntity, tp As TransformProvider, inverse As Boolean, annoMetaScale As Double)
      Dim ce As eCircle = DirectCast(e, eCircle)
      Dim m As MainClassLibrary.Matrix
      If inverse Then m = tp.MatrixInv Else m = tp.Matrix
      If inverse Then
        ce.lThickness /= tp.Scale
      Else
        ce.lThickness *= tp.Scale
      End If
      ' The center moves with validation off, so Center_Validated does not shift the grip. The
      ' grip moves with validation on, so Grip_Validated re-derives radius, orientation and angle
      ' from both transformed points.
      ce.Center.CausesValidation = False
      Vector2d.Transform(ce.Center, m)
      ce.Center.CausesValidation = True
      Vector2d.Transform(ce.Grip, m)
    End Sub

    Public Overrides Sub Translate(parent As IeEntity, child As IeEntity, v As Vector2d)
      MyBase.Translate(parent, child, v)
    End Sub

    ''' <summary>
    ''' Keeps Center_Validated from firing while the base translation runs.
    ''' </summary>
    Public Overrides Sub Translate(e As IeEntity, v As Vector2d)
      Dim ec As eCircle = DirectCast(e, eCircle)
      ec.lCenter.CausesValidation = False
      MyBase.Translate(e, v)
      ec.lCenter.CausesValidation = True
    End Sub
  End Class

#End Region 'Public Classes

End Class
