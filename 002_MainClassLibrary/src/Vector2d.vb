Imports System.Drawing
Imports MainClassLibrary.Math1

''' <summary>
''' A two-component vector on VectorBase, x in slot 0 and y in slot 1. Its shared members cover 2D
''' transforms, intersections, containment and section properties. Angles are in radians,
''' counterclockwise positive.
''' </summary>
Public Class Vector2d
    Inherits VectorBase

    ''' <summary>
    ''' Every constructor increments this shared counter, so each instance gets its own increasing
    ''' handle within the process.
    ''' </summary>
    Private Shared currentHandle As Long
    Private handle As Long


  ''' <summary>
  ''' The copy is built by the (x, y) constructor, so it has CausesValidation True whatever the
  ''' source had, and none of the source's event handlers.
  ''' </summary>
  Public Function Clone() As Vector2d
    Return ConvertFrom(lArray)
  End Function
#Region " Constructors "
  Public Sub New()
    MyBase.New(1)
    CausesValidation = True
    currentHandle += 1
    handle = currentHandle
  End Sub
  Public Sub New(ByVal x As Double, ByVal y As Double)
    Me.New(x, y, True)
  End Sub
  Public Sub New(ByVal x As Double, ByVal y As Double, ByVal causesValidation As Boolean)
    MyBase.New(1)
    lArray(0) = x : lArray(1) = y
    Me.CausesValidation = causesValidation
    currentHandle += 1
    handle = currentHandle
  End Sub
  Public Sub New(ByVal causesValidation As Boolean)
    MyBase.New(1, causesValidation)
    currentHandle += 1
    handle = currentHandle
  End Sub
#End Region

  ' public methods
  Public Function SetValues(ByVal x As Double, ByVal y As Double) As Boolean
    If CausesValidation Then
      Dim ve As New ValidatingEventArgs(lArray.Clone(), New Double() {x, y})
      ' The proposed values are written before OnValidating so handlers see them in the vector.
      ' The clone held by ve restores the old array if a handler cancels.
      lArray(0) = x
      lArray(1) = y
      OnValidating(ve)
      If ve.Cancel Then
        lArray = DirectCast(ve.OldValue, Double())
        OnNotValidated(ve)
        Return False
      End If
      OnValidated(ve)
      Return True
    End If
    lArray(0) = x
    lArray(1) = y
    Return True
  End Function

#Region "Standard Operators"
  Public Shared Operator +(ByVal a As Vector2d, ByVal b As Vector2d) As Vector2d
    ' Results are created with the causesValidation False constructor. Loops follow the first
    ' operand's bounds, so the second needs at least as many components.
    Dim rv As New Vector2d(False)
    For i As Integer = 0 To a.RowBound
      rv(i) = a(i) + b(i)
    Next
    Return rv
  End Operator
  Public Shared Operator -(ByVal a As Vector2d, ByVal b As Vector2d) As Vector2d
    Dim rv As New Vector2d(False)
    For i As Integer = 0 To a.RowBound
      rv(i) = a(i) - b(i)
    Next
    Return rv
  End Operator
  Public Shared Operator -(ByVal a As Vector2d) As Vector2d
    Dim rv As New Vector2d(False)
    For i As Integer = 0 To a.RowBound
      rv(i) = -a(i)
    Next
    Return rv
  End Operator
  Public Shared Operator *(ByVal n As Double, ByVal v As Vector2d) As Vector2d
    Dim rval As New Vector2d(False)
    For i As Integer = 0 To v.RowBound
      rval(i) = v(i) * n
    Next
    Return rval
  End Operator
  Public Shared Operator *(ByVal v As Vector2d, ByVal n As Double) As Vector2d
    Dim rval As New Vector2d(False)
    For i As Integer = 0 To v.RowBound
      rval(i) = v(i) * n
    Next
    Return rval
  End Operator
  Public Shared Operator /(ByVal v As Vector2d, ByVal n As Double) As Vector2d
    Dim rval As New Vector2d(False)
    For i As Integer = 0 To v.RowBound
      rval(i) = v(i) / n
    Next
    Return rval
  End Operator
  Public Shared Operator *(ByVal m As Matrix, ByVal v As Vector2d) As Vector2d
    Dim rval As New Vector2d(False)

    ' With a 3x3 affine matrix (RowBound 2), v is read as (x, y, 1): column 2 adds the translation
    ' and row 2 is never evaluated. Example: a translation of (5, 7) applied to (1, 2) gives (6,
    ' 9). Any other size is a plain product over v's components.
    If m.RowBound = 2 Then  ' excuse the constants, I know this is ugly but it seems to be way faster than the loop
      For i As Integer = 0 To 1
        For j As Integer = 0 To 2
          If j = 2 Then
            rval(i) = rval(i) + m(i, j)
          Else
            rval(i) = rval(i) + m(i, j) * v(j)
          End If
        Next
      Next
    Else
      For i As Integer = 0 To m.RowBound
        For j As Integer = 0 To v.RowBound
          rval(i) = rval(i) + m(i, j) * v(j)
        Next
      Next
    End If

    Return rval
  End Operator
#End Region

  Public Shared Function Abs(ByVal v As Vector2d) As Vector2d
    Return New Vector2d(Math.Abs(v(0)), Math.Abs(v(1)))
  End Function
  Public Shared Function Angle(ByVal x As Double, ByVal y As Double) As Double
    Const RAD360 As Double = 2 * Math.PI
    Dim rval As Double = Math.Atan2(y, x)
    ' The result lies in [0, 2pi). Values within 1e-6 of zero are snapped to 0 so a tiny negative
    ' angle does not wrap to almost 2pi; for example Atan2(-1e-9, 1) gives 0, not 6.283.
    If Math.Abs(rval) < 0.000001 Then
      rval = 0
    ElseIf rval < 0 Then
      rval += RAD360
    End If
    Return rval
  End Function
  Public Shared Function Angle(ByVal v As Vector2d) As Double
    Const RAD360 As Double = 2 * Math.PI
    Dim rval As Double = Math.Atan2(v(1), v(0))
    If Math.Abs(rval) < 0.000001 Then
      rval = 0
    ElseIf rval < 0 Then
      rval += RAD360
    End If
    Return rval
  End Function
  ''' <summary>
  ''' Signed angle from v0 to v1 in (-pi, pi], counterclockwise positive, taken as the atan2 of
  ''' cross and dot. Example: (1,0) to (0,1) gives pi/2.
  ''' </summary>
  Public Shared Function Angle(ByVal v0 As Vector2d, ByVal v1 As Vector2d) As Double
    Dim rval, c, s As Double
    ' find the angle that rotates v0 around the origin so the resulting vector will be collinear with v1
    '   http://www.eggheadcafe.com/articles/20020906.asp
    c = v0(0) * v1(1) - v0(1) * v1(0)
    s = v0(0) * v1(0) + v0(1) * v1(1)
    rval = Math.Atan2(c, s)
    Return rval
  End Function
  ''' <summary>
  ''' The same angle forced to one sign: [0, 2pi) when returnPositiveAngle is True, [-2pi, 0)
  ''' otherwise. Example: (1,0) to (0,-1) is -pi/2, or 3pi/2 in the positive form.
  ''' </summary>
  Public Shared Function Angle(ByVal v0 As Vector2d, ByVal v1 As Vector2d, ByVal returnPositiveAngle As Boolean) As Double
    Const PI2 As Double = 2 * Math.PI
    Dim rval, c, s As Double
    c = v0(0) * v1(1) - v0(1) * v1(0)
    s = v0(0) * v1(0) + v0(1) * v1(1)
    rval = Math.Atan2(c, s)
    If returnPositiveAngle = (rval >= 0) Then
      Return rval
    ElseIf returnPositiveAngle Then
      Return rval + PI2
    Else
      Return rval - PI2
    End If
  End Function
  Public Shared Function Assign(ByVal source As VectorBase, ByVal destination As Vector2d) As Boolean
    Return destination.SetValues(source(0), source(1))
  End Function
  Public Shared Function Assign(ByVal sourceAngle As Double, ByVal destination As Vector2d) As Boolean
    Return destination.SetValues(Math.Cos(sourceAngle), Math.Sin(sourceAngle))
  End Function
  Public Shared Function Assign(ByVal source As System.Drawing.PointF, ByVal destination As Vector2d) As Boolean
    Return destination.SetValues(source.X, source.Y)
  End Function
  Public Shared Sub AssignRotate90(ByVal source As Vector2d, ByVal destination As Vector2d, ByVal clockwise As Boolean)
    If clockwise Then
      destination.SetValues(source(1), -source(0))
    Else
      destination.SetValues(-source(1), source(0))
    End If
  End Sub
  ''' <summary>
  ''' Direction halfway between v0 and v1. Opposite inputs sum to zero and give (0, 0).
  ''' </summary>
  Public Shared Function BisectingVector(ByVal v0 As Vector2d, ByVal v1 As Vector2d) As Vector2d
    Return UnitVector(UnitVector(v0) + UnitVector(v1))
  End Function
  ''' <summary>
  ''' Area properties of a closed polygon: at least 3 points, and the first point equal to the last.
  ''' Ix and Iy are about centroidal axes parallel to x and y, and Iz = Ix + Iy. retCentroid must be
  ''' an existing instance because it is filled in place through SetValues, not replaced.
  ''' </summary>
  Public Shared Sub CalculateGeometricalProperties(ByVal points As IList(Of Vector2d), _
                                                   ByRef retCentroid As Vector2d, _
                                                   ByRef retLength As Double, _
                                                   ByRef retArea As Double, _
                                                   ByRef retIx As Double, _
                                                   ByRef retIy As Double, _
                                                   ByRef retIz As Double, _
                                                   ByRef retSx As Double, _
                                                   ByRef retSy As Double, _
                                                   ByRef retPointsCounterClockwise As Boolean)

    ' resets the return values
    retCentroid.SetValues(0, 0)
    retLength = 0
    retArea = 0
    retIx = 0
    retIy = 0
    retIz = 0
    retSx = 0
    retSy = 0

    Dim c As Double

    ' The outputs above are already reset to zero when this throws.
    If points.Count < 3 OrElse points(0) <> points(points.Count - 1) Then
      Throw New Exception("Invalid shape; it must be closed and have more than 2 points.")
    End If

    ' 1st seg area props
    Dim i As Integer
    Dim seg0area, seg0areaSig, segArea As Double
    Dim b0, b1, h0, h1 As Double

    ' 1st seg area centr
    Dim cx0, cx0cx As Double
    Dim cy0, cy0cy As Double

    ' total area props
    Dim area As Double = 0

    ' total area centr
    Dim cx As Double = 0
    Dim cy As Double = 0

    ' total length
    Dim totLength As Double = 0

    ' points
    Dim p0, p1 As Vector2d
    Dim b, h As Double

    ' moments of inertia
    Dim ix0, ix1, iy0, iy1 As Double

    ' Ix,Iy for the whole shape
    Dim ixOrig As Double = 0
    Dim iyOrig As Double = 0

    ' find maximum distance from fibers to compute the section moduli
    Dim maxyt, maxxr As Double

    For i = 0 To points.Count - 2
      p0 = points(i)
      p1 = points(i + 1)
      b0 = p0(0)
      b1 = p1(0)
      h0 = p0(1)
      h1 = p1(1)

      ' areas and moments of inertia
      b = b0 - b1
      h = h1 - h0
      ' Each edge adds the rectangle from y = 0 up to h0 over width b plus the triangle b*h/2
      ' above it. Since b runs from b0 to b1 reversed, the sum is the signed area, positive for
      ' counterclockwise points. Example: for the unit square (0,0),(1,0),(1,1),(0,1),(0,0) only
      ' the top edge contributes, giving 1.
      seg0area = h0 * b
      seg0areaSig = b * h / 2
      segArea = seg0area + seg0areaSig

      ' length
      totLength += Math.Sqrt((b0 - b1) ^ 2 + (h0 - h1) ^ 2)

      ' moments of inertia
      ix0 = b * h0 ^ 3 / 3 ' ignore height divided by twelve, it should be close to zero
      ix1 = b * h ^ 3 / 12 + seg0areaSig * (2 * h0 * (h0 + (h1 - h0) / 3) - h0 ^ 2)

      iy0 = h0 * b ^ 3 / 12 + seg0area * (b0 - b / 2) ^ 2
      iy1 = h * b ^ 3 / 4 + seg0areaSig * (2 * b0 * (b0 - 2 * b / 3) - b0 ^ 2)

      ' acculumate to total area moments of inertia
      ixOrig = ixOrig + ix0 + ix1
      iyOrig = iyOrig + iy0 + iy1

      ' calculate the 1st segment's centroid
      cx0 = (b0 + b1) / 2
      cx0cx = (2 * b1 + b0) / 3
      cy0 = (h0) / 2
      cy0cy = (h1 + 2 * h0) / 3

      ' total ares centroid
      cx += cx0 * seg0area + cx0cx * seg0areaSig
      cy += cy0 * seg0area + cy0cy * seg0areaSig
      area += segArea

    Next

    ' With a signed area of exactly 0 the moment sums are not divided and are returned as the
    ' centroid.
    If area <> 0 Then
      cx = cx / area
      cy = cy / area
    End If

    ' Ix and Iy were summed about the global axes, and the parallel-axis term moves them to the
    ' centroid. This runs on the signed sums, so it also holds for clockwise input before the sign
    ' flip below. Unit square: 1/3 - 1*0.5^2 = 1/12.
    ixOrig -= (area * cy ^ 2)
    iyOrig -= (area * cx ^ 2)

    ' A negative signed area means the points run clockwise. Area and inertias are turned
    ' positive, and the flag reports the orientation.
    If area < 0 Then
      retArea = -area
      retIx = -ixOrig
      retIy = -iyOrig
      retPointsCounterClockwise = False
    Else
      retArea = area
      retIx = ixOrig
      retIy = iyOrig
      retPointsCounterClockwise = True
    End If


    retIz = retIx + retIy

    retCentroid.SetValues(cx, cy)

    retLength = totLength

    ' maxxr and maxyt are the largest |dx| and |dy| from the centroid to any vertex, and the
    ' radial distance goes to c. Unit square: both are 0.5, so Sx = Sy = (1/12)/0.5 = 1/6. If all
    ' points coincide they are 0, and the moduli become Infinity or NaN without an exception.
    FindMaxFiberDistance(points, retCentroid, maxxr, maxyt, c)

    retSx = retIx / maxyt
    retSy = retIy / maxxr

  End Sub
  ''' <summary>
  ''' Properties of an outline made of thin strips of constant thickness, one strip per consecutive
  ''' point pair. No closure check is made, so open outlines are accepted.
  ''' </summary>
  Public Shared Sub CalculateGeometricalProperties(ByVal points As IList(Of Vector2d), _
                                                   ByVal thickness As Double, _
                                                   ByRef retCentroid As Vector2d, _
                                                   ByRef retLength As Double, _
                                                   ByRef retArea As Double, _
                                                   ByRef retIx As Double, _
                                                   ByRef retIy As Double, _
                                                   ByRef retIz As Double, _
                                                   ByRef retSx As Double, _
                                                   ByRef retSy As Double)

    ' resets the return values
    retCentroid.SetValues(0, 0)
    retLength = 0
    retArea = 0
    retIx = 0
    retIy = 0
    retIz = 0
    retSx = 0
    retSy = 0

    ' make sure a nonzero thickness is used to compute the area and moments of inertia
    Dim thk As Double = thickness
    ' Thickness 0 is replaced by 1 so that the centroid, which divides by the area, still comes
    ' out. Area and inertias are zeroed again at the end, while length and centroid are kept.
    If thk = 0 Then thk = 1

    ' total area centroid
    Dim cx, cy, cx0, cy0 As Double

    ' length of the current segment
    Dim len0 As Double

    ' angle of the current segment
    Dim angle As Double

    ' points that define the segment
    Dim p0, p1 As Vector2d

    ' x/y coordinates of p1
    Dim x0, y0, x1, y1 As Double

    Dim maxx, maxy, maxr As Double

    For i As Integer = 0 To points.Count - 2
      p0 = points(i)
      p1 = points(i + 1)
      x0 = p0(0)
      x1 = p1(0)
      y0 = p0(1)
      y1 = p1(1)

      angle = Math.Atan2(y1 - y0, x1 - x0)

      ' length and area of the segment
      len0 = Math.Sqrt((x1 - x0) ^ 2 + (y1 - y0) ^ 2)
      retLength += len0

      ' u and v of the segment's centroid
      cx0 = (x0 + x1) / 2
      cy0 = (y0 + y1) / 2

      ' area moment about the y axis
      cx += thk * len0 * cx0
      ' area moment about the x axis
      cy += thk * len0 * cy0

      ' Each strip is a thin rectangle len0 by thk turned by angle. Its own inertias (thk^3*len/12
      ' across, thk*len^3/12 along) are rotated, and len*thk times the squared midpoint offset is
      ' added about the global axis. Example: (0,0)-(2,0) with thk 1 adds 8/12 + 2*1^2 = 8/3 to
      ' Iy, which drops to 2/3 after the centroid shift.
      retIx += thk * ((thk ^ 2 / 12) * len0 * Math.Cos(angle) ^ 2 + len0 ^ 3 / 12 * Math.Sin(angle) ^ 2 + len0 * cy0 ^ 2)
      retIy += thk * ((thk ^ 2 / 12) * len0 * Math.Sin(angle) ^ 2 + len0 ^ 3 / 12 * Math.Cos(angle) ^ 2 + len0 * cx0 ^ 2)

    Next
    retArea = retLength * thk


    cx = cx / retArea
    cy = cy / retArea

    retIx = retIx - retArea * cy ^ 2
    retIy = retIy - retArea * cx ^ 2

    retCentroid.SetValues(cx, cy)
    retIz = retIx + retIy

    FindMaxFiberDistance(points, retCentroid, maxx, maxy, maxr)

    retSx = retIx / maxy
    retSy = retIy / maxx

    ' Only a thickness of exactly 0 triggers this reset. Length and centroid from the
    ' unit-thickness pass remain.
    If thickness = 0 Then
      retArea = 0
      retIx = 0
      retIy = 0
      retIz = 0
      retSx = 0
      retSy = 0
    End If

  End Sub
  ''' <summary>
  ''' Solid circle: I = pi*r^4/4 about any diameter, written as r^2*A/4. Iz is the polar moment 2I
  ''' and S = I/r. Example r = 2: A = 4pi, I = 4pi, S = 2pi.
  ''' </summary>
  Public Shared Sub CalculateGeometricalProperties(ByVal center As Vector2d, _
                                                   ByVal radius As Double, _
                                                   ByRef retLength As Double, _
                                                   ByRef retArea As Double, _
                                                   ByRef retIxy As Double, _
                                                   ByRef retIz As Double, _
                                                   ByRef retSxy As Double)

    retArea = (radius ^ 2) * Math.PI
    retIxy = (radius ^ 2) * retArea / 4
    retIz = retIxy * 2
    retLength = radius * 2 * Math.PI
    retSxy = retIxy / radius

  End Sub
  Public Shared Sub CalculateGeometricalProperties(ByVal center As Vector2d, _
                                                   ByVal radius As Double, _
                                                   ByVal thickness As Double, _
                                                   ByRef retLength As Double, _
                                                   ByRef retArea As Double, _
                                                   ByRef retIxy As Double, _
                                                   ByRef retIz As Double, _
                                                   ByRef retSxy As Double)

    retLength = 2 * Math.PI * radius
    retArea = retLength
    retIxy = Math.PI * radius ^ 3
    retArea *= thickness
    retIxy *= thickness

    retIz = retIxy * 2
    retSxy = retIxy / radius

  End Sub
  ''' <summary>
  ''' Thin circular arc. Its centroid lies on the bisector start + sweep/2, at 2r*sin(sweep/2)/sweep
  ''' from the center. That ratio is even in the sweep, so a negative sweep gives the same distance.
  ''' Example: a half circle has its centroid 2r/pi, about 0.637r, from the center. A sweep of 0
  ''' divides by zero. Unlike the polygon overloads, retCentroid is replaced by a new vector.
  ''' </summary>
  Public Shared Sub CalculateGeometricalProperties(ByVal center As Vector2d, _
                                                   ByVal radius As Double, _
                                                   ByVal startAngle As Double, _
                                                   ByVal sweepAngle As Double, _
                                                   ByVal thickness As Double, _
                                                   ByRef retCentroid As Vector2d, _
                                                   ByRef retLength As Double, _
                                                   ByRef retArea As Double, _
                                                   ByRef retIx As Double, _
                                                   ByRef retIy As Double, _
                                                   ByRef retIz As Double, _
                                                   ByRef retSx As Double, _
                                                   ByRef retSy As Double)

    Dim angle0, angle1 As Double

    ' center of gravity 
    Dim cg As Double = 2 * radius * Math.Sin(sweepAngle / 2) / sweepAngle

    ' u/v of centroid
    Dim cxy As Vector2d = DirectionVector(startAngle + sweepAngle / 2) * cg

    ' centroid
    retCentroid = center + cxy

    ' length
    retLength = Math.Abs(sweepAngle) * radius
    retArea = retLength
    ' The inertia integrals below need angle1 > angle0 so that angle1 - angle0 is a positive
    ' sweep.
    If sweepAngle > 0 Then
      angle0 = startAngle
      angle1 = angle0 + sweepAngle
    Else
      angle1 = startAngle
      angle0 = angle1 + sweepAngle
    End If

    ' moments of inertia
    retIx = radius ^ 3 * (0.5 * (angle1 - angle0) - 0.25 * (Math.Sin(2 * angle1) - Math.Sin(2 * angle0)))
    retIy = radius ^ 3 * (0.5 * (angle1 - angle0) + 0.25 * (Math.Sin(2 * angle1) - Math.Sin(2 * angle0)))

    ' The integrals above are about the circle center and per unit thickness. The shift to the
    ' centroid uses the per-unit area too, so it must run before the thickness multiply. Check: a
    ' full circle has cxy = 0 and Ix = pi*r^3, matching the ring overload.
    retIx -= retArea * cxy(1) ^ 2
    retIy -= retArea * cxy(0) ^ 2

    retArea *= thickness
    retIx *= thickness
    retIy *= thickness

    retIz = retIx + retIy

    Dim maxx, maxy, maxr As Double
    FindMaxFiberDistance(center, radius, startAngle, sweepAngle, retCentroid, maxx, maxy, maxr)

    retSx = retIx / maxy
    retSy = retIy / maxx

  End Sub
  ''' <summary>
  ''' For each axis, finds the split line leaving equal area on both sides (the plastic neutral
  ''' axis), then Z = A0*c0 + A1*c1 about it. Example: a b by h rectangle splits at h/2 into two
  ''' halves of bh/2 whose centroids are h/4 away, so Z = bh^2/4. plasticCentroid must be an
  ''' existing instance, and only components that converge are written.
  ''' </summary>
  Public Shared Sub CalculatePlasticSectionModuli(ByVal points As IList(Of Vector2d), _
                                                  ByRef plasticCentroid As Vector2d, _
                                                  ByRef retZx As Double, _
                                                  ByRef retZy As Double, _
                                                  Optional ByVal iterationLimit As Integer = 10, _
                                                  Optional ByVal tolerance As Double = 0.0001)

    ' This is meant for convex polygons, and won't work on non simple shapes.
    ' Based on a fast bounding box algorithm for the plastic neutral centroid in biaxial bending

    '***************************************************************************
    ' find the elastic neutral axis and elastic modulus
    Dim A, m, xr, yr As Double
    Dim ccw As Boolean
    Dim xy As New Vector2d
    ' Only the elastic centroid in xy feeds the search, as the first guess for d. The other
    ' outputs go to scratch variables.
    CalculateGeometricalProperties(points, xy, A, A, xr, yr, A, A, m, ccw)

    '******************************************************************************

    ' used to return the areas on either side of the plastic neutral axis
    Dim areas(1) As Double
    Dim centroids(1) As Double
    Dim d As Double

    ' make a bounding box for the points
    Dim bbPts(points.Count - 1) As Vector2d
    points.CopyTo(bbPts, 0)
    Dim bb As New BoundingBox(bbPts)
    Dim maxOrd, minOrd As Double

    ' assume that the cross-sectional area is symetric, 
    ' therefore, the centroid is at half the total area
    ' find the approximate location of the plastic neutral axis
    Dim dy, f, fplus, derivative As Double
    Dim zpy, zploptimal As Double
    Dim ii As Integer
    Dim found As Boolean

    ' tolerance serves twice: as the forward-difference step and as the area-imbalance threshold.
    ' Both are absolute amounts, so their effect depends on the units of the coordinates.
    dy = tolerance


    ' i = 0 moves a vertical line x = d and yields Zy; i = 1 moves a horizontal line y = d and
    ' yields Zx.
    For i As Integer = 0 To 1

      d = xy(i)

      If i = 0 Then
        minOrd = bb.Left
        maxOrd = bb.Right
      Else
        minOrd = bb.Bottom
        maxOrd = bb.Top
      End If

      ' resets the iteration count and the found flag
      ii = 0 : found = False

      Do Until found OrElse ii >= iterationLimit
        ' computes new f and derivative at the new y value
        CalculateSplitAreaProperties(points, i, d, areas, Nothing)
        ' areas(1) is the left/bottom part and areas(0) the right/top part. So f > 0 means the
        ' left/bottom part is larger and the line must move left or down.
        f = areas(1) - areas(0)

        If Math.Abs(f) < tolerance Then
          found = True
          Exit Do
        End If

        ' computes new f and derivative at the new y value
        CalculateSplitAreaProperties(points, i, d + dy, areas, Nothing)
        fplus = areas(1) - areas(0)

        ' For a polygon this slope is about twice the width of the section along the split line,
        ' because shifting the line by dy moves that strip from one side to the other. For a
        ' rectangle of width b it is 2b.
        derivative = (fplus - f) / dy

        ' resets the found flag in case it was previously set to True
        found = False

        ' this is the Newton's method
        If derivative = 0 Then
          ' old y becomes the new minOrd or maxOrd
          d = maxOrd
        Else
          zpy = -f / derivative
          ' The bracket starts as the bounding box. Each step makes the current d the bound on the
          ' side it is leaving, and a Newton step that would leave the bracket becomes the
          ' midpoint between d and the far bound.
          If zpy > 0 Then
            minOrd = d
            ' check if the new value is out of bounds
            If d + zpy > maxOrd Then
              ' set it to be an average of the upper bound and the old value
              d = 0.5 * (maxOrd + d)
            Else
              ' otherwise set the new value by adding
              d += zpy
            End If
          ElseIf zpy < 0 Then
            maxOrd = d
            ' check if the new value is out of bounds
            If d + zpy < minOrd Then
              ' set it to be an average of the lower bound and the old value
              d = 0.5 * (minOrd + d)
            Else
              ' otherwise set the new value by adding
              d += zpy
            End If
          End If

        End If

        ' increment the iteration count
        ii += 1

      Loop


      ' computes the plastic centroid
      If found Then

        ' computes the areas and their centroidal distances
        CalculateSplitAreaProperties(points, i, d, areas, centroids)
        plasticCentroid(i) = d
        ' centroids hold distances from the split line, so each part contributes its area times
        ' its lever arm.
        zploptimal = areas(0) * centroids(0) + areas(1) * centroids(1)
        If i = 0 Then
          retZy = zploptimal   ' section modulus about the y axis for bending about the x axis
        Else
          retZx = zploptimal  ' section modulus about the x axis for bending about the y axis
        End If

      Else

        ' When convergence cannot be reached for a polygon
        ' This may happen when the polygon is not convex or the tolerance is too small
        If i = 0 Then
          ' -1 flags no convergence within iterationLimit, and that plasticCentroid component
          ' keeps its previous value.
          retZy = -1
        Else
          retZx = -1
        End If

      End If

    Next

  End Sub
  ''' <summary>
  ''' Same bracketed search as the polygon overload, with each part's area taken as length times
  ''' thickness. This overload allows 100 iterations by default instead of 10.
  ''' </summary>
  Public Shared Sub CalculatePlasticSectionModuli(ByVal points As IList(Of Vector2d), _
                                                  ByVal thickness As Double, _
                                                  ByRef plasticCentroid As Vector2d, _
                                                  ByRef retZx As Double, _
                                                  ByRef retZy As Double, _
                                                  Optional ByVal iterationLimit As Integer = 100, _
                                                  Optional ByVal tolerance As Double = 0.0001)

    ' This is meant for convex polygons, and won't work on non simple shapes.
    ' Based on a fast bounding box algorithm for the plastic neutral centroid in biaxial bending

    '***************************************************************************
    ' find the elastic neutral axis and elastic modulus
    Dim A, m, xr, yr As Double
    Dim xy As New Vector2d
    ' xy is filled in place by SetValues, so it must exist before the call. Only that centroid is
    ' used as the starting guess.
    CalculateGeometricalProperties(points, thickness, xy, A, A, xr, yr, A, m, A)

    '******************************************************************************

    ' used to return the areas on either side of the plastic neutral axis
    Dim areas(1) As Double
    Dim centroids(1) As Double
    Dim d As Double

    ' make a bounding box for the points
    Dim bbPts(points.Count - 1) As Vector2d
    points.CopyTo(bbPts, 0)
    Dim bb As New BoundingBox(bbPts)
    Dim maxOrd, minOrd As Double

    ' assume that the cross-sectional area is symetric, 
    ' therefore, the centroid is at half the total area
    ' find the approximate location of the plastic neutral axis
    Dim dy, f, fplus, derivative As Double
    Dim zpy, zploptimal As Double
    Dim ii As Integer
    Dim found As Boolean


    dy = tolerance

    For i As Integer = 0 To 1

      d = xy(i)

      If i = 0 Then
        minOrd = bb.Left
        maxOrd = bb.Right
      Else
        minOrd = bb.Bottom
        maxOrd = bb.Top
      End If

      ' resets the iteration count and the found flag
      ii = 0 : found = False

      Do Until found OrElse ii >= iterationLimit
        ' computes new f and derivative at the new y value
        CalculateSplitAreaProperties(points, thickness, i, d, areas, Nothing)
        f = areas(1) - areas(0)

        If Math.Abs(f) < tolerance Then
          found = True
          Exit Do
        End If

        ' computes new f and derivative at the new y value
        CalculateSplitAreaProperties(points, thickness, i, d + dy, areas, Nothing)
        fplus = areas(1) - areas(0)

        derivative = (fplus - f) / dy

        ' resets the found flag in case it was previously set to True
        found = False

        ' this is the Newton's method
        If derivative = 0 Then
          ' old y becomes the new minOrd or maxOrd
          d = maxOrd
        Else
          zpy = -f / derivative
          If zpy > 0 Then
            minOrd = d
            ' check if the new value is out of bounds
            If d + zpy > maxOrd Then
              ' set it to be an average of the upper bound and the old value
              d = 0.5 * (maxOrd + d)
            Else
              ' otherwise set the new value by adding
              d += zpy
            End If
          ElseIf zpy < 0 Then
            maxOrd = d
            ' check if the new value is out of bounds
            If d + zpy < minOrd Then
              ' set it to be an average of the lower bound and the old value
              d = 0.5 * (minOrd + d)
            Else
              ' otherwise set the new value by adding
              d += zpy
            End If
          End If

        End If

        ' increment the iteration count
        ii += 1

      Loop

      ' computes the plastic centroid
      If found Then

        ' computes the areas and their centroidal distances
        CalculateSplitAreaProperties(points, thickness, i, d, areas, centroids)
        plasticCentroid(i) = d
        zploptimal = areas(0) * centroids(0) + areas(1) * centroids(1)
        If i = 0 Then
          retZy = zploptimal   ' section modulus about the y axis for bending about the x axis
        Else
          retZx = zploptimal  ' section modulus about the x axis for bending about the y axis
        End If

      Else

        ' When convergence cannot be reached for a polygon
        ' This may happen when the polygon is not convex or the tolerance is too small
        If i = 0 Then
          retZy = -1
        Else
          retZx = -1
        End If

      End If

    Next

  End Sub
  ''' <summary>
  ''' Solid circle: each half has area pi*r^2/2 with its centroid 4r/(3pi) from the diameter, so Z =
  ''' 2*(pi*r^2/2)*4r/(3pi) = 4r^3/3. Example r = 1: Z is about 1.333.
  ''' </summary>
  Public Shared Sub CalculatePlasticSectionModuli(ByVal center As Vector2d, _
                                                  ByVal radius As Double, _
                                                  ByRef plasticCentroid As Vector2d, _
                                                  ByRef retZxy As Double)

    ' plasticCentroid is replaced by a copy of center, so later edits to one do not move the
    ' other.
    plasticCentroid = center.Clone
    retZxy = 4 * radius ^ 3 / 3

  End Sub
  Public Shared Sub CalculatePlasticSectionModuli(ByVal center As Vector2d, _
                                                  ByVal radius As Double, _
                                                  ByVal thickness As Double, _
                                                  ByRef plasticCentroid As Vector2d, _
                                                  ByRef retZxy As Double)

    ' plasticCentroid is replaced by a copy of center, as in the solid-circle overload.
    plasticCentroid = center.Clone
    retZxy = 4 * thickness * radius ^ 2

  End Sub
  ''' <summary>
  ''' Same bracketed Newton search as the polygon overload, applied to a thin arc. The bracket comes
  ''' from the box that BoundingBox.CalculateExtents fills for this arc.
  ''' </summary>
  Public Shared Sub CalculatePlasticSectionModuli(ByVal center As Vector2d, _
                                                  ByVal radius As Double, _
                                                  ByVal startAngle As Double, _
                                                  ByVal sweepAngle As Double, _
                                                  ByVal thickness As Double, _
                                                  ByRef plasticCentroid As Vector2d, _
                                                  ByRef retZx As Double, _
                                                  ByRef retZy As Double, _
                                                  Optional ByVal iterationLimit As Integer = 10, _
                                                  Optional ByVal tolerance As Double = 0.0001)

    ' Based on a fast bounding box algorithm for the plastic neutral centroid in biaxial bending

    '***************************************************************************
    ' find the elastic neutral axis and elastic modulus
    Dim A, m, xr, yr As Double
    Dim xy As New Vector2d
    CalculateGeometricalProperties(center, radius, startAngle, sweepAngle, thickness, xy, A, A, xr, yr, A, m, A)

    '******************************************************************************

    ' used to return the areas on either side of the plastic neutral axis
    Dim areas(1) As Double
    Dim centroids(1) As Double
    Dim d As Double

    ' make a bounding box for the points
    Dim bb As New BoundingBox
    BoundingBox.CalculateExtents(bb, center, radius, startAngle, sweepAngle, False)
    Dim maxOrd, minOrd As Double

    ' assume that the cross-sectional area is symetric, 
    ' therefore, the centroid is at half the total area
    ' find the approximate location of the plastic neutral axis
    Dim dy, f, fplus, derivative As Double
    Dim zpy, zploptimal As Double
    Dim ii As Integer
    Dim found As Boolean

    dy = tolerance

    For i As Integer = 0 To 1

      d = xy(i)

      If i = 0 Then
        minOrd = bb.Left
        maxOrd = bb.Right
      Else
        minOrd = bb.Bottom
        maxOrd = bb.Top
      End If

      ' resets the iteration count and the found flag
      ii = 0 : found = False


      Do Until found OrElse ii >= iterationLimit
        ' computes new f and derivative at the new y value
        CalculateSplitAreaProperties(center, radius, startAngle, sweepAngle, thickness, i, d, areas, Nothing)
        f = areas(1) - areas(0)

        If Math.Abs(f) < tolerance Then
          found = True
          Exit Do
        End If

        ' computes new f and derivative at the new y value
        CalculateSplitAreaProperties(center, radius, startAngle, sweepAngle, thickness, i, d + dy, areas, Nothing)
        fplus = areas(1) - areas(0)

        derivative = (fplus - f) / dy

        ' resets the found flag in case it was previously set to True
        found = False

        ' this is the Newton's method
        If derivative = 0 Then
          ' old y becomes the new minOrd or maxOrd
          d = maxOrd
        Else
          zpy = -f / derivative
          If zpy > 0 Then
            minOrd = d
            ' check if the new value is out of bounds
            If d + zpy > maxOrd Then
              ' set it to be an average of the upper bound and the old value
              d = 0.5 * (maxOrd + d)
            Else
              ' otherwise set the new value by adding
              d += zpy
            End If
          ElseIf zpy < 0 Then
            maxOrd = d
            ' check if the new value is out of bounds
            If d + zpy < minOrd Then
              ' set it to be an average of the lower bound and the old value
              d = 0.5 * (minOrd + d)
            Else
              ' otherwise set the new value by adding
              d += zpy
            End If
          End If

        End If

        ' increment the iteration count
        ii += 1

      Loop

      ' computes the plastic centroid
      If found Then

        ' computes the areas and their centroidal distances
        CalculateSplitAreaProperties(center, radius, startAngle, sweepAngle, thickness, i, d, areas, centroids)
        plasticCentroid(i) = d
        zploptimal = areas(0) * centroids(0) + areas(1) * centroids(1)
        If i = 0 Then
          retZy = zploptimal   ' section modulus about the y axis for bending about the x axis
        Else
          retZx = zploptimal  ' section modulus about the x axis for bending about the y axis
        End If
      Else
        ' When convergence cannot be reached for a polygon
        ' This may happen when the polygon is not convex or the tolerance is too small
        If i = 0 Then
          retZy = -1
        Else
          retZx = -1
        End If

      End If
    Next

  End Sub
  ''' <summary>
  ''' Cuts a closed polygon with the line where coordinate axisIndex equals axisOrdinate. For each
  ''' side it returns the area and the distance of that side's centroid from the line. Index 0 is
  ''' the side at or right/above the line, and index 1 the left/below side. retAreas needs two
  ''' slots; pass Nothing for retCentroids to get areas only. Example: the unit square cut at x =
  ''' 0.5 gives areas 0.5 and 0.5, and distances 0.25 and 0.25.
  ''' </summary>
  Public Shared Sub CalculateSplitAreaProperties(ByVal points As IList(Of Vector2d), _
                                                 ByVal axisIndex As Integer, _
                                                 ByVal axisOrdinate As Double, _
                                                 ByRef retAreas() As Double, _
                                                 ByRef retCentroids() As Double)

    If points.Count < 3 OrElse points(0) <> points(points.Count - 1) Then
      Throw New Exception("Invalid shape; it must be closed and have more than 2 points.")
    End If

    ' new shapes
    Dim shape0, shape1 As New List(Of Vector2d)


    ' area props
    Dim totArea, seg0afx, seg1afx, seg0afxCenter As Double
    Dim b, h As Double
    Dim v0, v1 As Double
    Dim i, k As Integer
    Dim rightTop As Integer

    ' intersection points
    Dim p0, p1 As Vector2d
    Dim vIntr0 As Vector2d

    ' temporary containers of either shape0 or shape1
    Dim _pts As List(Of Vector2d)

    rightTop = 0
    ' rightTop is the other coordinate index, the one interpolated along a crossing edge.
    If axisIndex = 0 Then rightTop = 1

    Dim b0, b1, h0, h1 As Double

    ' loops over line segments, ignores last point if it's the same as the first
    For i = 0 To points.Count - 2
      p0 = points(i)
      p1 = points(i + 1)

      ' find segments that lie on the rightTop or on the leftBot
      Select Case True
        ' A vertex exactly on the line counts as right/top (>=), so an edge that only touches the
        ' line from that side is not treated as crossing.
        Case (p0(axisIndex) >= axisOrdinate) AndAlso (p1(axisIndex) >= axisOrdinate)
          shape1.Add(p0, False)
        Case (p0(axisIndex) < axisOrdinate) AndAlso (p1(axisIndex) < axisOrdinate)
          shape0.Add(p0, False)
        Case Else

          If p0(axisIndex) >= axisOrdinate Then
            shape1.Add(p0, False)
          Else
            shape0.Add(p0, False)
          End If

          ' Compute intersection point to the rightTop or leftBot line by x or y value
          vIntr0 = New Vector2d()
          vIntr0(axisIndex) = axisOrdinate
          ' Only edges with one end below and the other at or above the line reach here, so the
          ' two coordinates differ and the divisor is nonzero. Example: (0,0)-(1,2) cut at x = 0.5
          ' gives y = 1.
          vIntr0(rightTop) = p0(rightTop) + (axisOrdinate - p0(axisIndex)) * (p1(rightTop) - p0(rightTop)) / (p1(axisIndex) - p0(axisIndex))

          ' Assign the intersection point to the shape on the rightTop
          shape1.Add(vIntr0, False)

          ' Assign the intersection point to the shape on the leftBot
          shape0.Add(vIntr0, False)

      End Select
    Next

    ' assigns the last point
    p0 = points(points.Count - 1)
    ' The loop adds only start points, so the closing point is placed here.
    If p0(axisIndex) >= axisOrdinate Then
      shape1.Add(p0, False)
    Else
      shape0.Add(p0, False)
    End If

    ' sets shape0 and shape1 as closed
    If shape1.Count > 0 AndAlso shape1(0) <> shape1.Last Then shape1.Add(shape1(0), False)
    ' Each part is closed with its own first instance so the area loop below also covers the edge
    ' back to the start.
    If shape0.Count > 0 AndAlso shape0(0) <> shape0.Last Then shape0.Add(shape0(0), False)

    ' computes area, length and centroid
    For k = 0 To 1

      If k = 0 Then
        _pts = shape1
      Else
        _pts = shape0
      End If

      totArea = 0
      seg1afx = 0

      ' loops over line segments
      For i = 0 To _pts.Count - 2
        p0 = _pts(i)
        p1 = _pts(i + 1)
        b0 = p0(0)
        b1 = p1(0)
        h0 = p0(1)
        h1 = p1(1)

        ' areas and moments of inertia
        b = b0 - b1
        h = h1 - h0
        seg0afx = h0 * b
        seg0afxCenter = b * h / 2
        totArea += seg0afx + seg0afxCenter

        If Not retCentroids Is Nothing Then

          ' v0/v1
          If axisIndex = 0 Then
            v0 = (b0 + b1) / 2
            v1 = (2 * b1 + b0) / 3
          Else
            v0 = (h0) / 2
            v1 = (h1 + 2 * h0) / 3
          End If

          seg1afx += v0 * seg0afx + v1 * seg0afxCenter

        End If

      Next

      ' The absolute value makes the result independent of point orientation.
      retAreas(k) = Math.Abs(totArea)

      ' The centroid is a first moment over the signed area, so the sign cancels. An empty part
      ' keeps whatever retCentroids(k) held before.
      If Not retCentroids Is Nothing AndAlso totArea <> 0 Then
        retCentroids(k) = Math.Abs((seg1afx / totArea) - axisOrdinate)
      End If

    Next

  End Sub
  ''' <summary>
  ''' Thin outline version: each part is a chain of strips, its area is length times thickness, and
  ''' its centroid comes from strip midpoints. Neither the input nor the parts are checked or closed
  ''' here.
  ''' </summary>
  Public Shared Sub CalculateSplitAreaProperties(ByVal points As IList(Of Vector2d), _
                                                 ByVal thickness As Double, _
                                                 ByVal axisIndex As Integer, _
                                                 ByVal axisOrdinate As Double, _
                                                 ByRef retAreas() As Double, _
                                                 ByRef retCentroids() As Double)

    ' new shapes
    Dim shape0, shape1 As New List(Of Vector2d)


    ' area props
    Dim totLen, seg0afx, len As Double
    Dim i, rightTop, ii As Integer

    ' intersection points
    Dim p0, p1 As Vector2d
    Dim vIntr0 As Vector2d

    ' temporary containers of either shape0 or shape1
    Dim _pts As List(Of Vector2d)

    rightTop = 0
    If axisIndex = 0 Then rightTop = 1

    Dim b0, b1, h0, h1 As Double

    ' loops over line segments, ignores last point if it's the same as the first
    For i = 0 To points.Count - 2
      p0 = points(i)
      p1 = points(i + 1)

      ' find segments that lie on the rightTop or on the leftBot
      Select Case True
        Case (p0(axisIndex) >= axisOrdinate) AndAlso (p1(axisIndex) >= axisOrdinate)
          shape1.Add(p0, False)
        Case (p0(axisIndex) < axisOrdinate) AndAlso (p1(axisIndex) < axisOrdinate)
          shape0.Add(p0, False)
        Case Else

          If p0(axisIndex) >= axisOrdinate Then
            shape1.Add(p0, False)
          Else
            shape0.Add(p0, False)
          End If

          ' Compute intersection point to the rightTop or leftBot line by x or y value
          vIntr0 = New Vector2d()
          vIntr0(axisIndex) = axisOrdinate
          vIntr0(rightTop) = p0(rightTop) + (axisOrdinate - p0(axisIndex)) * (p1(rightTop) - p0(rightTop)) / (p1(axisIndex) - p0(axisIndex))

          ' Assign the intersection point to the shape on the rightTop
          shape1.Add(vIntr0, False)

          ' Assign the intersection point to the shape on the leftBot
          shape0.Add(vIntr0, False)

      End Select
    Next

    ' assigns the last point
    p0 = points(points.Count - 1)
    If p0(axisIndex) >= axisOrdinate Then
      shape1.Add(p0, False)
    Else
      shape0.Add(p0, False)
    End If

    ' computes area, length and centroid
    For i = 0 To 1

      If i = 0 Then
        _pts = shape1
      Else
        _pts = shape0
      End If

      totLen = 0
      seg0afx = 0

      ' loops over line segments
      For ii = 0 To _pts.Count - 2
        p0 = _pts(ii)
        p1 = _pts(ii + 1)
        ' Pieces with both ends exactly on the split line add no length. This keeps the chord
        ' between two cut points from counting as material, but an outline segment lying exactly
        ' on the line is dropped as well.
        If p0(axisIndex) <> axisOrdinate OrElse p1(axisIndex) <> axisOrdinate Then
          b0 = p0(0)
          b1 = p1(0)
          h0 = p0(1)
          h1 = p1(1)


          ' areas and moments of inertia
          len = Math.Sqrt((b1 - b0) ^ 2 + (h1 - h0) ^ 2)
          totLen += len

          ' v0/v1
          If Not retCentroids Is Nothing Then
            If axisIndex = 0 Then
              seg0afx += len * (b0 + b1) / 2
            Else
              seg0afx += len * (h0 + h1) / 2
            End If
          End If

        End If
      Next

      ' thickness is used as given, so a zero thickness gives zero areas.
      retAreas(i) = Math.Abs(totLen * thickness)

      If Not retCentroids Is Nothing AndAlso totLen <> 0 Then
        retCentroids(i) = Math.Abs((seg0afx / totLen) - axisOrdinate)
      End If

    Next

  End Sub
  ''' <summary>
  ''' Solid circle cut by a line, with the same index meaning as the polygon overload. Each part is
  ''' a circular segment of area r^2/2*(theta - sin theta), where theta is the angle it subtends at
  ''' the center.
  ''' </summary>
  Public Shared Sub CalculateSplitAreaProperties(ByVal center As Vector2d, _
                                                 ByVal radius As Double, _
                                                 ByVal axisIndex As Integer, _
                                                 ByVal axisOrdinate As Double, _
                                                 ByRef retAreas() As Double, _
                                                 ByRef retCentroids() As Double)

    ' The whole circle lies right/above the line, and only that side's centroid distance is
    ' written.
    If center(axisIndex) - radius > axisOrdinate Then
      retAreas(0) = Math.PI * radius ^ 2
      retAreas(1) = 0
      If Not retCentroids Is Nothing Then
        retCentroids(0) = center(axisIndex) - axisOrdinate
      End If
    ElseIf center(axisIndex) + radius < axisOrdinate Then
      retAreas(0) = 0
      retAreas(1) = Math.PI * radius ^ 2
      If Not retCentroids Is Nothing Then
        retCentroids(1) = axisOrdinate - center(axisIndex)
      End If
    Else
      Dim _d, angleSplit, angleSplit1 As Double
      _d = axisOrdinate - center(axisIndex)
      If _d > 0 Then
        ' _d > 0 puts the line right/above the center, so the right/top part is the smaller
        ' segment with theta = 2*acos(|d|/r). Example: d = 0 gives theta = pi for both parts and
        ' area pi*r^2/2 each.
        angleSplit = 2 * Math.Acos(Math.Abs(_d) / radius)
        angleSplit1 = 2 * Math.PI - angleSplit
      Else
        angleSplit1 = 2 * Math.Acos(Math.Abs(_d) / radius)
        angleSplit = 2 * Math.PI - angleSplit1
      End If
      retAreas(0) = radius ^ 2 / 2 * (angleSplit - Math.Sin(angleSplit))
      retAreas(1) = radius ^ 2 / 2 * (angleSplit1 - Math.Sin(angleSplit1))
      If Not retCentroids Is Nothing Then
        ' A segment's centroid lies 4r*sin^3(theta/2)/(3(theta - sin theta)) from the center.
        ' Subtracting or adding d turns that into a distance from the line. At d = 0 both are
        ' 4r/(3pi), about 0.424r.
        retCentroids(0) = 4 * radius * Math.Sin(angleSplit / 2) ^ 3 / 3 / (angleSplit - Math.Sin(angleSplit)) - _d
        retCentroids(1) = 4 * radius * Math.Sin(angleSplit1 / 2) ^ 3 / 3 / (angleSplit1 - Math.Sin(angleSplit1)) + _d
      End If

    End If
  End Sub
  Public Shared Sub CalculateSplitAreaProperties(ByVal center As Vector2d, _
                                                 ByVal radius As Double, _
                                                 ByVal thickness As Double, _
                                                 ByVal axisIndex As Integer, _
                                                 ByVal axisOrdinate As Double, _
                                                 ByRef retAreas() As Double, _
                                                 ByRef retCentroids() As Double)

    If center(axisIndex) - radius > axisOrdinate Then
      retAreas(0) = 2 * Math.PI * radius * thickness
      retAreas(1) = 0
      If Not retCentroids Is Nothing Then
        retCentroids(0) = center(axisIndex) - axisOrdinate
      End If
    ElseIf center(axisIndex) + radius < axisOrdinate Then
      retAreas(0) = 0
      retAreas(1) = 2 * Math.PI * radius * thickness
      If Not retCentroids Is Nothing Then
        retCentroids(1) = axisOrdinate - center(axisIndex)
      End If
    Else
      ' A ring crossed by the line is handled as a full 2pi arc starting at angle 0.
      CalculateSplitAreaProperties(center, radius, 0, 2 * Math.PI, thickness, axisIndex, axisOrdinate, retAreas, retCentroids)
    End If
  End Sub
  Public Shared Sub CalculateSplitAreaProperties(ByVal center As Vector2d, _
                                                 ByVal radius As Double, _
                                                 ByVal startAngle As Double, _
                                                 ByVal sweepAngle As Double, _
                                                 ByVal thickness As Double, _
                                                 ByVal axisIndex As Integer, _
                                                 ByVal axisOrdinate As Double, _
                                                 ByRef retAreas() As Double, _
                                                 ByRef retCentroids() As Double)

    ' Splits the arc into two parts, slicing it with the line through axisOrdinate.
    ' Returns the area and centroid of each part.

    Dim areaPart1, zp2 As Double
    Dim outerIndex, rightTop As Integer
    Dim vIntr() As Vector2d = Nothing
    Dim v0 As New Vector2d
    Dim v1 As New Vector2d
    Dim vcIntr0 As Vector2d

    ' Set the new shape
    Dim shape0 As New List(Of Vector2d)

    rightTop = 0
    If axisIndex = 0 Then rightTop = 1

    '******************************************************************************
    ' Find The crossing between the split line and the arc.
    ' 2 points is normal case , one intersection point is possible when radius is equal to DV
    ' if no crossing just ignore this shape

    v0(axisIndex) = axisOrdinate : v0(rightTop) = 0
    ' v0 and v1 both lie on the split line. With the Extend option only their direction matters,
    ' so the span of 10 has no effect.
    v1(axisIndex) = axisOrdinate : v1(rightTop) = 10


    '*****************************************************************************
    ' Initializes the areas and centroids of each part
    retAreas(0) = 0
    ' Both sides start at zero because the loop below only adds to them.
    retAreas(1) = 0
    If Not retCentroids Is Nothing Then
      retCentroids(0) = 0
      retCentroids(1) = 0
    End If

    ' Sets the start point
    shape0.Add(GetArcStartPoint(center, radius, startAngle), False)

    'Sets the intersection points  
    If Intersection(v0, v1, OnSegmentOptionEnum.Extend, center, radius, startAngle, sweepAngle, OnSegmentOptionEnum.ExcludingEnds, vIntr, 0.000001, 0.000001) = IntersectionResult.Point Then

      ' Sorting along the sweep makes shape0 run start, cut points, end, so each consecutive pair
      ' bounds one piece of the arc.
      Array.Sort(vIntr, New ArcPositionComparer(center, radius, startAngle, sweepAngle))

      shape0.AddRange(vIntr)

    End If

    ' Sets the end point
    shape0.Add(GetArcEndPoint(center, radius, startAngle, sweepAngle), False)

    '*************************************************************************
    ' Starts the loop
    Dim zp1 As Integer
    ' thisAlpha is the absolute angle where the current piece starts, and vCen0 is its direction
    ' from the center.
    Dim thisAlpha As Double = startAngle
    Dim alpha As Double
    Dim vCen0 As New Vector2d(Math.Cos(thisAlpha), Math.Sin(thisAlpha))
    Dim vCen As Vector2d

    For outerIndex = 0 To shape0.Count - 2

      ' centroids
      vCen = (shape0(outerIndex + 1) - center)
      ' alpha is the signed angle of this piece, with the same sign as sweepAngle, so the pieces
      ' add up to the sweep.
      alpha = Angle(vCen0, vCen, (sweepAngle > 0))
      ' Each piece goes whole to the side of its midpoint; because pieces end at the cut points,
      ' none straddles the line. A midpoint at or right/above the line goes to index 0.
      vcIntr0 = InterpolatedPoint(center, radius, thisAlpha, alpha, 0.5)

      ' areas
      areaPart1 = Math.Abs(alpha) * radius * thickness

      ' distributes the computed area to the lower or upper side
      If vcIntr0(axisIndex) >= axisOrdinate Then
        zp1 = 0
      Else
        zp1 = 1
      End If

      retAreas(zp1) += areaPart1

      If Not retCentroids Is Nothing Then
        ' First moment of the piece about the center: its area times the arc-centroid distance
        ' 2r*sin(alpha/2)/alpha, projected through the piece's bisector. The ratio is even in
        ' alpha, so negative pieces work too.
        zp2 = areaPart1 * 2 * radius * Math.Sin(alpha / 2) / alpha

        If axisIndex = 0 Then
          retCentroids(zp1) += zp2 * Math.Cos(thisAlpha + alpha / 2)
        Else
          retCentroids(zp1) += zp2 * Math.Sin(thisAlpha + alpha / 2)
        End If

      End If

      vCen0 = vCen
      thisAlpha = Angle(vCen0)

    Next


    ' computes centroidal distances
    If Not retCentroids Is Nothing Then
      For outerIndex = 0 To 1
        If retAreas(outerIndex) <> 0 Then retCentroids(outerIndex) /= retAreas(outerIndex)
        ' Dividing the moments by the area gives the centroid offset from the center, and adding
        ' center - axisOrdinate turns it into a distance from the line. An empty side ends up as
        ' |center - axisOrdinate|.
        retCentroids(outerIndex) += center(axisIndex) - axisOrdinate
        retCentroids(outerIndex) = Math.Abs(retCentroids(outerIndex))
      Next
    End If

  End Sub
  ''' <summary>
  ''' Reports the largest per-axis distance from referencePoint to any listed point, and separately
  ''' the largest straight-line distance. A repeated closing point is included, and an empty list
  ''' leaves x, y and r unchanged. Example: the unit square about (0.5, 0.5) gives x = y = 0.5 and r
  ''' about 0.707.
  ''' </summary>
  Public Shared Sub FindMaxFiberDistance(ByVal points As IList(Of Vector2d), _
                                         ByVal referencePoint As Vector2d, _
                                         ByRef x As Double, _
                                         ByRef y As Double, _
                                         ByRef r As Double)
    Dim v As Vector2d
    Dim tx, ty As Double


    For i As Integer = 0 To points.Count - 1
      v = points(i)

      If i = 0 Then
        x = Math.Abs(referencePoint(0) - v(0))
        y = Math.Abs(referencePoint(1) - v(1))
        r = Math.Sqrt(x ^ 2 + y ^ 2)
      Else
        tx = Math.Abs(referencePoint(0) - v(0))
        ty = Math.Abs(referencePoint(1) - v(1))
        x = Math.Max(x, tx)
        y = Math.Max(y, ty)
        r = Math.Max(r, Math.Sqrt(tx ^ 2 + ty ^ 2))
      End If

    Next
  End Sub
  ''' <summary>
  ''' Full-circle bounds: the center offset plus the radius, per axis and radially.
  ''' </summary>
  Public Shared Sub FindMaxFiberDistance(ByVal center As Vector2d, _
                                         ByVal radius As Double, _
                                         ByVal referencePoint As Vector2d, _
                                         ByRef x As Double, _
                                         ByRef y As Double, _
                                         ByRef r As Double)

    x = Math.Abs(center(0) - referencePoint(0)) + radius
    y = Math.Abs(center(1) - referencePoint(1)) + radius
    r = Vector2d.Distance(referencePoint, center) + radius

  End Sub
  Public Shared Sub FindMaxFiberDistance(ByVal center As Vector2d, _
                                         ByVal radius As Double, _
                                         ByVal startAngle As Double, _
                                         ByVal sweepAngle As Double, _
                                         ByVal referencePoint As Vector2d, _
                                         ByRef x As Double, _
                                         ByRef y As Double, _
                                         ByRef r As Double)

    ' Along an arc, extreme x and y occur at its ends or at the axis points it passes, so only
    ' those points are tested.
    Dim quadrants() As Vector2d = GetQuadrants(center, radius, startAngle, sweepAngle)

    Dim pts As New List(Of Vector2d)(quadrants)

    pts.Add(GetArcStartPoint(center, radius, startAngle), False)
    pts.Add(GetArcEndPoint(center, radius, startAngle, sweepAngle), False)

    Vector2d.FindMaxFiberDistance(pts, referencePoint, x, y, r)

  End Sub
  ''' <summary>
  ''' Collects points lying on the segment between their neighbours (within fuzz) and repeats passes
  ''' until one finds none. It works on a copy, so shapePoints is not changed; the points to drop
  ''' come back in ptsToRemove, and the result says whether there are any.
  ''' </summary>
  Public Shared Function CleanShape(ByVal shapePoints As IList(Of Vector2d), _
                                    ByRef ptsToRemove As List(Of Vector2d), _
                                    Optional ByVal fuzz As Double = 0.000001) As Boolean

    ptsToRemove = New List(Of Vector2d)
    Dim i, jLast, nrPts As Integer
    Dim p0, p1, p2 As Vector2d
    Dim continueChecking As Boolean
    Dim newPts As New List(Of Vector2d)
    Dim _cln As New List(Of Vector2d)(shapePoints)

    Dim _finished As Boolean = True

    ' _finished starts True for the first pass and is set again whenever a pass removes something,
    ' which asks for another pass.
    Do While _finished

      jLast = 0
      i = 0
      _finished = False
      nrPts = _cln.Count

      ' specially treats the first point, because the second may be shared by two duplicate points
      If _cln(0) Is _cln(nrPts - 1) Then
        ' Reached only when the first and last entries are the same instance (Is compares
        ' references), as in a closed outline that repeats its first object.
        i = -1
        p0 = _cln(_cln.Count - 2)
        continueChecking = True

        Do While continueChecking

          ' continue looping only if new points were removed
          continueChecking = False

          ' didn't arrive at the beginning end
          If i + 2 < nrPts Then
            p1 = _cln(i + 1)
            p2 = _cln(i + 2)
            If OnSegment(p1, p0, p2, fuzz) Then
              newPts.Add(p1, False)
              continueChecking = True ' try to continue checking
              i += 1  ' increments the points counter
              _finished = True  ' makes sure the loop is repeated at least once more
            End If
          End If

        Loop

        jLast = i + 1
      End If

      ' treats the rest of the points
      For i = jLast To nrPts - 3

        p0 = _cln(i)
        p1 = _cln(i + 1)
        p2 = _cln(i + 2)
        continueChecking = True

        Do While continueChecking

          ' continue looping only if new points were removed
          continueChecking = False

          ' didn't arrive at the beginning end
          If i + 2 < nrPts Then
            p1 = _cln(i + 1)
            p2 = _cln(i + 2)
            If OnSegment(p1, p0, p2, fuzz) Then
              newPts.Add(p1, False)
              continueChecking = True ' try to continue checking
              i += 1  ' increments the points counter
              _finished = True  ' makes sure the loop is repeated at least once more
            End If
          End If

        Loop
      Next

      ' removes the new points from _cln and assigns them to ptsToRemove
      ptsToRemove.AddRange(newPts)
      _cln.RemoveRange(newPts)
      newPts.Clear()
    Loop

    Return ptsToRemove.Count > 0

  End Function
  ''' <summary>
  ''' Ties keep the earliest point, and an empty list returns Nothing.
  ''' </summary>
  Public Shared Function Closest(ByVal referencePoint As Vector2d, _
                                 ByVal ParamArray points As Vector2d()) As Vector2d
    Dim lastDistance, currentDistance As Double
    Dim closestPoint As Vector2d = Nothing
    Dim isFirst As Boolean = True

    For Each p As Vector2d In points
      currentDistance = Vector2d.Distance(referencePoint, p)
      If isFirst OrElse lastDistance > currentDistance Then
        lastDistance = currentDistance
        closestPoint = p
        isFirst = False
      End If
    Next

    Return closestPoint
  End Function
  ''' <summary>
  ''' Winding-angle test: sums the signed angles each edge subtends at point. About 2pi in size
  ''' means inside and about 0 means outside, with 0.1 rad between them. Example: the center of a
  ''' square sees four edges of pi/2 each, for a sum of 2pi. The list may be open or closed.
  ''' </summary>
  Public Shared Function Contains(ByVal shapePoints As IList(Of Vector2d), _
                                  ByVal point As Vector2d, _
                                  Optional ByVal includeOnEdge As Boolean = True, _
                                  Optional ByVal fuzz As Double = 0.000001) As Boolean
    Dim sum, angle As Double
    Dim i, N As Integer
    Dim p0, p1, v0, v1 As Vector2d

    ' A repeated closing point is skipped, and for an open list the last edge wraps to the first
    ' point.
    If shapePoints(shapePoints.Count - 1) = shapePoints(0) Then
      N = shapePoints.Count - 2
    Else
      N = shapePoints.Count - 1
    End If

    ' loops around the points
    For i = 0 To N

      ' gets the i th and i+1 th vertexes
      p0 = shapePoints(i)

      If i = N AndAlso i + 1 = shapePoints.Count Then
        p1 = shapePoints(0)
      Else
        p1 = shapePoints(i + 1)
      End If


      ' get the angle of the line to the test point
      v0 = p0 - point
      v1 = p1 - point

      ' determines whether the point is on the edge
      If OnSegment(point, p0, p1, fuzz) Then Return includeOnEdge

      ' to determine the difference between angles, substract the cross product between the two vectors
      angle = Vector2d.Angle(v0, v1)

      'If the angle is greater than PI then subtract 2 * PI
      If angle > Math.PI Then angle -= 2 * Math.PI

      sum += angle

    Next

    ' removes the negative sign if any
    sum = Math.Abs(sum)

    If Math.Abs(Math.Abs(sum) - 2 * Math.PI) < 0.1 Then Return True

    Return False
  End Function
  ''' <summary>
  ''' True needs every point inside. An empty points list returns True, and the first point found
  ''' outside returns False.
  ''' </summary>
  Public Shared Function Contains(ByVal containerShapePoints As IList(Of Vector2d), _
                                  ByVal points As IList(Of Vector2d), _
                                  Optional ByVal includeOnEdge As Boolean = True, _
                                  Optional ByVal fuzz As Double = 0.000001) As Boolean

    Dim sum, angle As Double
    Dim i, N As Integer
    Dim p0, p1, v0, v1 As Vector2d

    If containerShapePoints(containerShapePoints.Count - 1) = containerShapePoints(0) Then
      N = containerShapePoints.Count - 2
    Else
      N = containerShapePoints.Count - 1
    End If

    ' loops around the points
    For Each point As Vector2d In points

      ' The angle sum restarts for each tested point.
      sum = 0

      ' loops around the polygon segments
      For i = 0 To N

        ' gets the i th and i+1 th vertexes
        p0 = containerShapePoints(i)

        If i = N AndAlso i + 1 = containerShapePoints.Count Then
          p1 = containerShapePoints(0)
        Else
          p1 = containerShapePoints(i + 1)
        End If

        ' get the angle of the line to the test point
        v0 = p0 - point
        v1 = p1 - point

        ' determines whether the point is on the edge
        If includeOnEdge AndAlso OnSegment(point, p0, p1, fuzz) Then sum = 2 * Math.PI : Exit For

        ' to determine the difference between angles, substract the cross product between the two vectors
        angle = Vector2d.Angle(v0, v1)

        ' if the angle is greater than PI then subtract 2 * PI
        If angle > Math.PI Then angle -= 2 * Math.PI

        ' sum of the differences taken around the test point
        sum += angle

      Next


      sum = Math.Abs(sum)

      If Math.Abs(Math.Abs(sum) - 2 * Math.PI) >= 0.1 Then Return False

    Next

    Return True

  End Function
  Public Shared Function Contains(ByVal shapePoints As IList(Of Vector2d), _
                                  ByVal point As Vector2d, _
                                  ByRef pointOnSegment As Vector2d, _
                                  ByRef onSegmentIndex As Integer, _
                                  ByVal onSegmentFuzz As Double) As Vector2d.ShapePointRelationship
    Dim sum, angle As Double
    Dim i, N As Integer
    Dim p0, p1, v0, v1 As Vector2d

    If shapePoints(shapePoints.Count - 1) = shapePoints(0) Then
      N = shapePoints.Count - 2
    Else
      N = shapePoints.Count - 1
    End If

    ' loops around the points
    For i = 0 To shapePoints.Count - 2

      ' gets the i th and i+1 th vertexes
      p0 = shapePoints(i)

      If i = N AndAlso i + 1 = shapePoints.Count Then
        p1 = shapePoints(0)
      Else
        p1 = shapePoints(i + 1)
      End If


      ' Each edge ends at the next listed point, so the closing edge is tested only when the list
      ' repeats its first point at the end.
      p1 = shapePoints(i + 1)

      ' get the angle of the line to the test point
      v0 = p0 - point
      v1 = p1 - point

      ' determines whether the point is on the edge

      If OnSegment(point, p0, p1, pointOnSegment, onSegmentFuzz) Then
        onSegmentIndex = i
        Return Vector2d.ShapePointRelationship.OnSegment
      End If

      ' to determine the difference between angles, substract the cross product between the two vectors
      angle = Vector2d.Angle(v0, v1)

      sum += angle
    Next

    ' Inside when the summed angle is within 0.1 rad of 2pi in size.
    angle = Math.Abs(Math.Abs(sum) - 2 * Math.PI)

    If angle < 0.1 Then
      Return Vector2d.ShapePointRelationship.Inside
    Else
      Return Vector2d.ShapePointRelationship.Outside
    End If

  End Function
  Public Shared Function ContainsOnEdge(ByVal shapePoints As IList(Of Vector2d), _
                                        ByVal point As Vector2d, _
                                        Optional ByVal fuzz As Double = 0.000001) As Boolean
    Dim sum, angle As Double
    Dim i, N As Integer
    Dim p0, p1, v0, v1 As Vector2d
    Dim getsOutLoop As Boolean

    If shapePoints(shapePoints.Count - 1) = shapePoints(0) Then
      N = shapePoints.Count - 2
    Else
      N = shapePoints.Count - 1
    End If

    ' loops around the points
    For i = 0 To N

      ' gets the i th and i+1 th vertexes
      p0 = shapePoints(i)

      If i = N AndAlso i + 1 = shapePoints.Count Then
        p1 = shapePoints(0)
      Else
        p1 = shapePoints(i + 1)
      End If

      ' get the angle of the line to the test point
      v0 = p0 - point
      v1 = p1 - point

      ' determines whether the point is on the edge
      If OnSegment(point, p0, p1, fuzz) Then getsOutLoop = True

      ' to determine the difference between angles, substract the cross product between the two vectors
      angle = Vector2d.Angle(v0, v1)

      ' if the angle is greater than PI then subtract 2 * PI
      If angle > Math.PI Then angle -= 2 * Math.PI

      ' sum of the differences taken around the test point
      sum += angle

    Next

    ' All edges are visited even after a hit. True needs an edge hit, and an edge hit alone is
    ' enough.
    If Not getsOutLoop Then Return False

    ' removes the negative sign if any
    sum = Math.Abs(sum)


    If Math.Abs(Math.Abs(sum) - 2 * Math.PI) < 0.1 Then Return True

    Return True
  End Function
  ''' <summary>
  ''' Works in place; a zero vector is left as it is rather than becoming NaN.
  ''' </summary>
  Public Shared Sub ConvertToUnitVector(ByVal v As Vector2d)
    Dim m As Double = Magnitude(v)
    If m > 0 Then
      For i As Integer = 0 To v.RowBound
        v(i) /= m
      Next
    End If
  End Sub
  Public Shared Function ConvertFrom(ByVal xy() As Double) As Vector2d
    Return New Vector2d(xy(0), xy(1))
  End Function
  Public Shared Function ConvertFrom(ByVal pf As PointF) As Vector2d
    Return New Vector2d(pf.X, pf.Y)
  End Function
  ''' <summary>
  ''' Copies only the components both vectors have. Extra components of v are dropped, and missing
  ''' ones keep their initial value.
  ''' </summary>
  Public Shared Function ConvertFrom(ByVal v As VectorBase) As Vector2d
    Dim rval As New Vector2d
    For i As Integer = 0 To Math.Min(v.RowBound, rval.RowBound)
      rval(i) = v(i)
    Next
    Return rval
  End Function
  ''' <summary>
  ''' Narrows to Single, so only about seven significant digits survive.
  ''' </summary>
  Public Shared Function ConvertTo(ByVal v As Vector2d) As PointF
    Dim pf As PointF
    pf.X = CSng(v.lArray(0))
    pf.Y = CSng(v.lArray(1))
    Return pf
  End Function
  ''' <summary>
  ''' Only the z component is written: the signed parallelogram area, positive when b lies
  ''' counterclockwise from a.
  ''' </summary>
  Public Shared Function Cross(ByVal a As Vector2d, ByVal b As Vector2d) As Vector3d
    Dim rval As New Vector3d
    rval(2) = a(0) * b(1) - a(1) * b(0)
    Return rval
  End Function
  Public Shared Function Distance(ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Double
    Dim rval As Double
    For i As Integer = 0 To point0.RowBound
      rval += (point0(i) - point1(i)) ^ 2
    Next
    Return Math.Sqrt(rval)
  End Function
  Public Shared Function Distance(ByVal point As Vector2d, _
                                  ByVal endPoint0 As Vector2d, _
                                  ByVal endPoint1 As Vector2d, _
                                  ByVal onSegmentOption As OnSegmentOptionEnum, _
                                  Optional ByRef retPoint As Vector2d = Nothing) As Double
    retPoint = Vector2d.Nearest(point, endPoint0, endPoint1, onSegmentOption)
    Return Vector2d.Distance(point, retPoint)
  End Function
  Public Shared Function Distance(ByVal point As Vector2d, _
                                  ByVal center As Vector2d, _
                                  ByVal radius As Double, _
                                  Optional ByRef retPoint As Vector2d = Nothing) As Double


    retPoint = Vector2d.Nearest(point, center, radius)
    Return Vector2d.Distance(point, retPoint)


  End Function
  Public Shared Function Distance(ByVal point As Vector2d, _
                                  ByVal center As Vector2d, _
                                  ByVal radius As Double, _
                                  ByVal startAngle As Double, _
                                  ByVal sweepAngle As Double, _
                                  ByVal onSegmentOption As OnSegmentOptionEnum, _
                                  Optional ByRef retPoint As Vector2d = Nothing) As Double
    retPoint = Vector2d.Nearest(point, center, radius, startAngle, sweepAngle, onSegmentOption)
    Return Vector2d.Distance(point, retPoint)
  End Function
  Public Shared Function DirectionVector(ByVal angle As Double) As Vector2d
    Return New Vector2d(Math.Cos(angle), Math.Sin(angle))
  End Function
  ''' <summary>
  ''' Points from b toward a, and is a zero vector when they coincide.
  ''' </summary>
  Public Shared Function DirectionVector(ByVal a As Vector2d, ByVal b As Vector2d) As Vector2d
    Return UnitVector(a - b)
  End Function
  ''' <summary>
  ''' Returns the Farthest point on a extended line defined with circle center and the Given point
  ''' </summary>
  ''' <param name="point"></param>
  ''' <param name="Center"></param>
  ''' <param name="Radius"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function Farthest(ByVal point As Vector2d, ByVal Center As Vector2d, ByVal Radius As Double) As Vector2d
    ' A negative factor steps from the center away from point, giving the far end of the diameter
    ' through point. Example: center (0,0), radius 1 and point (2,0) give (-1,0).
    Return InterpolatedPoint(Center, point, -Radius / Vector2d.Distance(point, Center))
  End Function
  Public Shared Function GetArcEndPoint(ByVal center As Vector2d, _
                                        ByVal radius As Double, _
                                        ByVal startAngle As Double, _
                                        ByVal sweepAngle As Double) As Vector2d


    Return New Vector2d(center(0) + radius * Math.Cos(startAngle + sweepAngle), _
                        center(1) + radius * Math.Sin(startAngle + sweepAngle))


  End Function
  Public Shared Function GetArcStartPoint(ByVal center As Vector2d, _
                                          ByVal radius As Double, _
                                          ByVal startAngle As Double) As Vector2d

    Return New Vector2d(center(0) + radius * Math.Cos(startAngle), _
                        center(1) + radius * Math.Sin(startAngle))

  End Function
  ''' <summary>
  ''' The circle through three points is centered where the perpendicular bisectors of p0-p1 and
  ''' p1-p2 cross. For collinear points the radius becomes +Infinity and center is set to NaN in
  ''' place, so center must then be an existing instance. On success center is replaced by the new
  ''' crossing point.
  ''' </summary>
  Public Shared Sub GetCircle(ByVal p0 As Vector2d, ByVal p1 As Vector2d, ByVal p2 As Vector2d, _
                              ByRef radius As Double, ByRef center As Vector2d)
    Dim v01 As Vector2d = InterpolatedPoint(p0, p1, 0.5)
    Dim v12 As Vector2d = InterpolatedPoint(p1, p2, 0.5)


    ' Turning p1 by 90 degrees about the midpoint gives a second point on the perpendicular
    ' bisector.
    Dim vc1 As Vector2d = GetRotated(p1, v01, Math.PI / 2)
    Dim vc2 As Vector2d = GetRotated(p2, v12, Math.PI / 2)

    If Intersection(v01, vc1, OnSegmentOptionEnum.Extend, v12, vc2, OnSegmentOptionEnum.Extend, center, 0.000001) = IntersectionResult.Point Then
      radius = Vector2d.Distance(p0, center)
    Else
      radius = Double.PositiveInfinity
      center.SetValues(Double.NaN, Double.NaN)
    End If


  End Sub
  Public Shared Function GetClones(ByVal lst As IEnumerable(Of Vector2d)) As List(Of Vector2d)
    Dim ret As New List(Of Vector2d)

    For Each v As Vector2d In lst
      ret.Add(v.Clone, False)
    Next

    Return ret
  End Function
  Public Shared Function GetCross(ByVal a As Vector2d, ByVal b As Vector2d) As Double
    Return a(0) * b(1) - a(1) * b(0)
  End Function
  ''' <summary>
  ''' Closed polygon for the full circle, starting and ending at angle 0. CInt rounds
  ''' 2pi/angleSegment, so the step is adjusted to fit a whole number of segments. The default pi/10
  ''' gives 20 segments and 21 points.
  ''' </summary>
  Public Shared Function GetFencePoints(ByVal center As Vector2d, _
                                        ByVal radius As Double, _
                                        Optional ByVal angleSegment As Double = Math.PI / 10) As List(Of Vector2d)
    Dim theta As Double  'angle per segment
    Dim p0 As Vector2d
    Dim thNum As Integer 'number of segments in the arc
    Dim ret As New List(Of Vector2d)

    p0 = New Vector2d(center(0) + radius, center(1))
    thNum = CInt(Math.Abs(2 * Math.PI / angleSegment))
    theta = 2 * Math.PI / thNum
    ret.Add(p0.Clone, False)


    For i As Integer = 0 To thNum - 2
      Rotate(p0, center, theta)
      ret.Add(p0.Clone, False)
    Next
    ' The closing point is recomputed instead of rotated once more, so it matches the start
    ' exactly without the error built up by repeated rotation. It is a new instance, not the first
    ' one.
    ret.Add(New Vector2d(center(0) + radius, center(1)), False)

    Return ret

  End Function
  Public Shared Function GetFencePoints(ByVal center As Vector2d, _
                                        ByVal radius As Double, _
                                        ByVal startAngle As Double, _
                                        ByVal sweepAngle As Double, _
                                        Optional ByVal minimumSegmentCount As Integer = 3, _
                                        Optional ByVal angleSegment As Double = Math.PI / 10, _
                                        Optional ByVal includeFirstPoint As Boolean = True, _
                                        Optional ByVal includeLastPoint As Boolean = True) As List(Of Vector2d)

    Dim theta As Double  'angle per segment
    Dim p0 As Vector2d
    Dim thNum As Integer 'number of segments in the arc
    Dim ret As New List(Of Vector2d)

    p0 = New Vector2d(center(0) + radius * Math.Cos(startAngle), center(1) + radius * Math.Sin(startAngle))
    ' Uses at least minimumSegmentCount segments. Example: a sweep of pi/2 with step pi/10 gives 5
    ' segments (6 points with both ends), while a sweep of pi/10 still gets 3.
    thNum = CInt(Math.Max(Math.Abs(sweepAngle / angleSegment), minimumSegmentCount))
    theta = sweepAngle / thNum
    If includeFirstPoint Then ret.Add(p0.Clone, False)


    For i As Integer = 0 To thNum - 2
      Rotate(p0, center, theta)
      ret.Add(p0.Clone, False)
    Next
    If includeLastPoint Then ret.Add(New Vector2d(center(0) + radius * Math.Cos(startAngle + sweepAngle), center(1) + radius * Math.Sin(startAngle + sweepAngle)), False)

    Return ret


  End Function
  ''' <summary>
  ''' Points on an elliptical arc with semi-axes radius0 along local x and radius1 along local y,
  ''' turned by orientationAngle and moved to center through m. The angles are polar angles in the
  ''' local frame.
  ''' </summary>
  Public Shared Function GetFencePoints(ByVal center As Vector2d, _
                                        ByVal radius0 As Double, _
                                        ByVal radius1 As Double, _
                                        ByVal orientationAngle As Double, _
                                        ByVal startAngle As Double, _
                                        ByVal sweepAngle As Double, _
                                        Optional ByVal minimumSegmentCount As Integer = 3, _
                                        Optional ByVal angleSegment As Double = Math.PI / 10, _
                                        Optional ByVal includeFirstPoint As Boolean = True, _
                                        Optional ByVal includeLastPoint As Boolean = True) As List(Of Vector2d)


    Dim theta, seglen, r, alpha, currentSweep As Double
    Dim p As Vector2d
    Dim ret As New List(Of Vector2d)
    Dim n As Integer
    Dim m As Matrix
    Dim thisAngle As Double


    ' m rotates first and then translates, so points are built around the origin and transformed
    ' once.
    m = Matrix.Identity(2)
    Rotate(m, orientationAngle)

    Translate(m, center)


    ' if first point is included
    n = 0

    ' computes the radius of the rotated ellipse at the start angle
    p = New Vector2d(center(0) + radius0 * Math.Cos(startAngle), center(1) + radius0 * Math.Sin(startAngle))

    ' coefficients for radial calculation for the ellipse
    Dim radialBase As Double = radius0 * radius1
    Dim radialMin As Double = Math.Min(radius0, radius1)

    Dim thNum As Integer 'number of segments in the arc
    thisAngle = startAngle
    thNum = CInt(Math.Max(Math.Abs(sweepAngle / angleSegment), minimumSegmentCount))
    seglen = sweepAngle / thNum

    currentSweep = Math.Abs(sweepAngle)

    If Not includeFirstPoint Then n = 1


    ' last point is never included unless the last exit
    Do While Math.Abs(alpha) < currentSweep
      ' Polar radius of the ellipse: r = ab / sqrt((a*sin t)^2 + (b*cos t)^2). Example a = 2, b =
      ' 1: r = 2 at t = 0 and 1 at t = pi/2.
      r = radialBase / Math.Sqrt((radius0 * Math.Sin(thisAngle)) ^ 2 + (radius1 * Math.Cos(thisAngle)) ^ 2)
      p = New Vector2d(r * Math.Cos(thisAngle), r * Math.Sin(thisAngle))
      Transform(p, m)

      If n = 0 Then ret.Add(p, False) Else n = 0
      ' The step shrinks by (rmin/r)^2, so points are denser where the curve is far from the
      ' center; for a circle the step is exactly sweepAngle/thNum. The loop compares magnitudes,
      ' so negative sweeps work, and the end point is left to the block below.
      theta = seglen * ((radialMin / r) ^ 2)
      thisAngle += theta
      alpha += theta
    Loop


    If includeLastPoint Then
      thisAngle = startAngle + sweepAngle
      r = radius0 * radius1 / Math.Sqrt((radius0 * Math.Sin(thisAngle)) ^ 2 + (radius1 * Math.Cos(thisAngle)) ^ 2)
      p = New Vector2d(r * Math.Cos(thisAngle), r * Math.Sin(thisAngle))
      Transform(p, m)
      ret.Add(p, False)
    End If

    Return ret

  End Function
  ''' <summary>
  ''' Reflection across the line through basePoint and toPoint keeps the part of u along the line
  ''' and reverses the rest. Example: (1,1) across the x axis gives (1,-1). If the two line points
  ''' coincide the direction is zero, and the point is reflected through basePoint.
  ''' </summary>
  Public Shared Function GetMirrored(ByVal point As Vector2d, ByVal basePoint As Vector2d, ByVal toPoint As Vector2d) As Vector2d
    Dim v As Vector2d = UnitVector(toPoint - basePoint)
    Dim u As Vector2d = point - basePoint ' Point u relative to the basePoint.
    Return basePoint + 2 * (Vector2d.Dot(u, v) * v) - u
  End Function
  Public Shared Function GetMirrored(ByVal m As Matrix, ByVal basePoint As Vector2d, ByVal toPoint As Vector2d) As Matrix

    Dim rval As Matrix = CType(m.Clone, Matrix)
    ' Turning by -angle puts the mirror line on the y axis, where negating x reflects across it;
    ' the turn and shift are then undone. m itself is left unchanged.
    Dim angle As Double = Vector2d.Angle(toPoint - basePoint) + Math.PI / 2

    ' Make mirror function around point basePoint with direction "toPoint-basePoint".

    ' Translates the matrix along the reverse vector of base point
    rval(0, 2) -= basePoint(0)
    rval(1, 2) -= basePoint(1)

    ' rotates it to the positive x direction
    Rotate(rval, -angle)

    'Operates the matrix as mirrors along y=0 in this local system, then roattes and translates is back,
    '  and finally translates the matrix by "basePoint"
    rval = Matrix.ConvertFrom(2, 2, New Double() {-1, 0, 0, 0, 1, 0, 0, 0, 1}) * rval
    Rotate(rval, angle)

    rval(0, 2) += basePoint(0)
    rval(1, 2) += basePoint(1)
    Return rval
  End Function
  ''' <summary>
  ''' Returns the axis points of the circle (top, left, bottom, right) that the arc passes through.
  ''' </summary>
  Public Shared Function GetQuadrants(ByVal center As Vector2d, _
                                      ByVal radius As Double, _
                                      ByVal startAngle As Double, _
                                      ByVal sweepAngle As Double) As Vector2d()
    Dim ret As New List(Of Vector2d)
    Dim angle As Double

    ' A negative sweep is turned into the same arc swept positively from its other end.
    If sweepAngle < 0 Then
      startAngle += sweepAngle
      sweepAngle = -sweepAngle
    End If

    'now startAngle must be greater than 0
    If startAngle < 0 Then startAngle += 2 * Math.PI

    'the startAngle is within the range [0,2PI]
    ' check the four quadrants
    For q As Integer = 1 To 8
      ' The axis angles are taken as pi/2, pi, ... 4pi, so angle 0 is matched as 2pi, and an arc
      ' that passes 2pi also meets the axis points of the next turn. startAngle was shifted by at
      ' most one turn. Example: start 0, sweep pi/2 reports only the top point.
      angle = q * Math.PI / 2 - startAngle

      If angle >= 0 AndAlso angle <= sweepAngle Then
        Select Case q
          Case 1, 5 : ret.Add(New Vector2d(center(0), center(1) + radius), False)
          Case 2, 6 : ret.Add(New Vector2d(center(0) - radius, center(1)), False)
          Case 3, 7 : ret.Add(New Vector2d(center(0), center(1) - radius), False)
          Case 4, 8 : ret.Add(New Vector2d(center(0) + radius, center(1)), False)
        End Select
      End If
    Next
    Return ret.ToArray
  End Function
  Public Shared Function GetQuadrantClosest(ByVal center As Vector2d, _
                                      ByVal radius As Double, _
                                      ByVal angle0 As Double, _
                                      ByVal sweepAngle As Double, _
                                      ByVal point As Vector2d) As Vector2d
    Dim vs As Vector2d() = GetQuadrants(center, radius, angle0, sweepAngle)
    ' Nothing when the arc passes no axis point.
    If vs.Length = 0 Then Return Nothing

    Dim closestPoint As Vector2d = Nothing
    Dim slctLen As Double
    For Each p As Vector2d In vs
      If closestPoint Is Nothing Then
        closestPoint = p
        slctLen = Vector2d.Distance(point, p)
      ElseIf Vector2d.Distance(point, p) < slctLen Then
        closestPoint = p
        slctLen = Vector2d.Distance(point, p)
      End If
    Next
    Return closestPoint
  End Function
  ''' <summary>
  ''' Rotates about the origin, counterclockwise for positive angles.
  ''' </summary>
  Public Shared Function GetRotated(ByVal point As Vector2d, ByVal angle As Double) As Vector2d
    Return New Vector2d(point(0) * Math.Cos(angle) - point(1) * Math.Sin(angle), _
                        point(0) * Math.Sin(angle) + point(1) * Math.Cos(angle))
  End Function
  ''' <summary>
  ''' Applies a rotation about center after m, as shift(center)*rotate*shift(-center)*m. It returns
  ''' a new matrix and does not change m.
  ''' </summary>
  Public Shared Function GetRotated(ByVal m As Matrix, ByVal center As Vector2d, ByVal angle As Double) As Matrix
    Dim rval As Matrix

    rval = Matrix.ConvertFrom(2, 2, _
                      New Double() {Math.Cos(angle) * m(0, 0) - Math.Sin(angle) * m(1, 0), _
                                    Math.Cos(angle) * m(0, 1) - Math.Sin(angle) * m(1, 1), _
                                    Math.Cos(angle) * m(0, 2) - Math.Cos(angle) * center(0) - Math.Sin(angle) * m(1, 2) + Math.Sin(angle) * center(1) + center(0), _
                                    Math.Sin(angle) * m(0, 0) + Math.Cos(angle) * m(1, 0), _
                                    Math.Sin(angle) * m(0, 1) + Math.Cos(angle) * m(1, 1), _
                                    Math.Sin(angle) * m(0, 2) - Math.Sin(angle) * center(0) + Math.Cos(angle) * m(1, 2) - Math.Cos(angle) * center(1) + center(1), _
                                    0, 0, 1})

    Return rval
  End Function
  Public Shared Function GetRotated(ByVal point As Vector2d, ByVal center As Vector2d, ByVal angle As Double) As Vector2d
    ' rotate as if rotating sum vector by angle with center of system at centroid

    Dim v As Vector2d = point - center

    Rotate(v, angle)
    Vector2d.Add(center, v)

    Return v
  End Function
  Public Shared Function GetRotated90(ByVal v As Vector2d, _
                                      ByVal clockwise As Boolean) As Vector2d
    Dim rval As Vector2d
    If clockwise Then
      rval = New Vector2d(v(1), -v(0))
    Else
      rval = New Vector2d(-v(1), v(0))
    End If
    Return rval
  End Function
  ''' <summary>
  ''' Example: (3,0) scaled by 2 about (1,0) gives (5,0).
  ''' </summary>
  Public Shared Function GetScaled(ByVal v As Vector2d, ByVal basePoint As Vector2d, ByVal scaleFactor As Double) As Vector2d
    Return basePoint + scaleFactor * (v - basePoint)
  End Function
  Public Shared Function GetScaled(ByVal m As Matrix, ByVal basePoint As Vector2d, ByVal scaleFactor As Double) As Matrix
    Return Matrix.ConvertFrom(2, 2, _
                      New Double() {scaleFactor * m(0, 0), scaleFactor * m(0, 1), scaleFactor * (m(0, 2) - basePoint(0)) + basePoint(0), _
                                    scaleFactor * m(1, 0), scaleFactor * m(1, 1), scaleFactor * (m(1, 2) - basePoint(1)) + basePoint(1), _
                                    0, 0, 1})

  End Function
  Public Shared Function GetTransformed(ByVal point As Vector2d, ByVal m As Matrix) As Vector2d
    Dim retpt As Vector2d = point.Clone
    Transform(retpt, m)
    Return retpt
  End Function
  Public Shared Function GetTranslated(ByVal m As Matrix, ByVal v As Vector2d) As Matrix
    Dim rval As Matrix = CType(m.Clone, Matrix)
    rval(0, 2) += v(0)
    rval(1, 2) += v(1)
    Return rval
  End Function
  ''' <summary>
  ''' factor 0 gives firstPoint and 1 gives otherPoint; values outside [0, 1] extrapolate.
  ''' </summary>
  Public Shared Function InterpolatedPoint(ByVal firstPoint As Vector2d, _
                                           ByVal otherPoint As Vector2d, _
                                           ByVal factor As Double) As Vector2d
    Return firstPoint + factor * (otherPoint - firstPoint)
  End Function
  Public Shared Function InterpolatedPoint(ByVal center As Vector2d, _
                                           ByVal radius As Double, _
                                           ByVal startAngle As Double, _
                                           ByVal sweepAngle As Double, _
                                           ByVal factor As Double) As Vector2d
    Return New Vector2d(center(0) + radius * Math.Cos(startAngle + factor * sweepAngle), _
                        center(1) + radius * Math.Sin(startAngle + factor * sweepAngle))
  End Function
  ''' <summary>
  ''' Finds the point of intersection of two line segments
  ''' and checks whether the intersection point is really on the line segments.
  ''' </summary>
  Public Shared Function Intersection(ByVal p0 As Vector2d, _
                                      ByVal p1 As Vector2d, _
                                      ByVal onSegmentOption0 As OnSegmentOptionEnum, _
                                      ByVal p2 As Vector2d, _
                                      ByVal p3 As Vector2d, _
                                      ByVal onSegmentOption1 As OnSegmentOptionEnum, _
                                      Optional ByRef intersectionPoint As Vector2d = Nothing, _
                                      Optional ByVal fuzz As Double = 0.000001) As IntersectionResult

    ' d ==> determinant of the two segment directions
    Dim d As Double = p1(0) * p3(1) - p1(0) * p2(1) - p0(0) * p3(1) + p0(0) * p2(1) - p3(0) * p1(1) + p3(0) * p0(1) + p2(0) * p1(1) - p2(0) * p0(1)

    ' d is the cross product of p1 - p0 and p3 - p2. Dividing by both lengths gives |sin| of the
    ' angle between them, so below 1e-4 (about 0.0057 degrees) the segments count as parallel
    ' whatever their size.
    Dim lengthProduct As Double = Distance(p0, p1) * Distance(p2, p3)

    ' If the area is sufficiently small
    If Math.Abs(d) / lengthProduct < 0.0001 Then
      '  Checks wher is each vertex in case there is no intersection.
      Dim bOnP As Boolean() = New Boolean(3) {}

      ' If one point overlap
      bOnP(0) = OnSegment(p0, p2, p3, fuzz)
      bOnP(1) = OnSegment(p1, p2, p3, fuzz)
      bOnP(2) = OnSegment(p2, p0, p1, fuzz)
      bOnP(3) = OnSegment(p3, p0, p1, fuzz)
      ' Counts how many endpoints lie on the other segment. Collinear segments that share one end
      ' give 2, reported below as a Point. A count of 2 without a shared end is Overlap, and any
      ' other count falls through to None.
      Dim sum As Byte = 0

      ' Checks how many points overlap
      Dim i As Byte
      For i = 0 To 3
        If bOnP(i) Then
          sum += 1
        End If
      Next

      ' No intersection points
      If sum = 0 Then
        Return IntersectionResult.None
      ElseIf sum = 2 Then
        ' If the segments share an end point, that point is the intersection point
        If (onSegmentOption0 = OnSegmentOptionEnum.IncludingEnds OrElse onSegmentOption0 = OnSegmentOptionEnum.Extend) AndAlso _
           (onSegmentOption1 = OnSegmentOptionEnum.IncludingEnds OrElse onSegmentOption1 = OnSegmentOptionEnum.Extend) Then
          Select Case True
            Case Vector2d.Eq(p0, p2, fuzz)
              intersectionPoint = p0.Clone
            Case Vector2d.Eq(p1, p2, fuzz)
              intersectionPoint = p1.Clone
            Case Vector2d.Eq(p0, p3, fuzz)
              intersectionPoint = p0.Clone
            Case Vector2d.Eq(p1, p3, fuzz)
              intersectionPoint = p1.Clone
            Case Else
              ' both lines cover each other
              Return IntersectionResult.Overlap
          End Select
          Return IntersectionResult.Point
        End If
      End If
      Return IntersectionResult.None

    Else

      ' not parallel, compute the intersection point
      intersectionPoint = New Vector2d()
      Dim b, g As Double

      ' b is the position along p0 to p1, 0 at p0 and 1 at p1. With both segments extendable, this
      ' is the crossing of the two infinite lines.
      b = (-p0(0) * p3(1) + p0(0) * p2(1) - p2(1) * p3(0) + p3(0) * p0(1) - p2(0) * p0(1) + p2(0) * p3(1)) / d

      ' intersectionPoint is assigned before the on-segment checks, so a None result below still
      ' leaves the line-line crossing in it.
      intersectionPoint = p0 + b * (p1 - p0)

      ' if the two segments are allowed to be extended
      If onSegmentOption0 = OnSegmentOptionEnum.Extend AndAlso onSegmentOption1 = OnSegmentOptionEnum.Extend Then
        Return IntersectionResult.Point
      End If


      ' see if the intersection point is on both line segments
      Dim bf0fy, bf1fy As Double

      ' fuzz is a length, and dividing by each segment length turns it into parameter units.
      ' Example: for a segment of length 10, a fuzz of 1e-6 becomes 1e-7.
      bf0fy = fuzz / Distance(p0, p1)
      bf1fy = fuzz / Distance(p2, p3)

      ' g is the matching position along p2 to p3.
      g = -(p1(1) * p0(0) - p2(0) * p1(1) + p2(0) * p0(1) - p1(0) * p0(1) + p1(0) * p2(1) - p0(0) * p2(1)) / d

      ' determines if the point is contained in first line segment
      If onSegmentOption0 <> OnSegmentOptionEnum.Extend Then
        Select Case onSegmentOption0
          Case OnSegmentOptionEnum.IncludingEnds
            If -bf0fy <= b AndAlso b <= 1 + bf0fy Then GoTo Line1
          Case OnSegmentOptionEnum.ExcludingEnds
            If bf0fy < b AndAlso bf0fy < 1 - b Then GoTo Line1
        End Select
        Return IntersectionResult.None
      End If

Line1:

      ' determines if the point is contained in second line segment
      If onSegmentOption1 <> OnSegmentOptionEnum.Extend Then
        Select Case onSegmentOption1
          Case OnSegmentOptionEnum.IncludingEnds
            If -bf1fy <= g AndAlso g <= 1 + bf1fy Then GoTo Line2
          Case OnSegmentOptionEnum.ExcludingEnds
            If bf1fy < g AndAlso bf1fy < 1 - g Then GoTo Line2
        End Select
        Return IntersectionResult.None
      End If

Line2:

      Return IntersectionResult.Point

    End If
  End Function
  ''' <summary>
  ''' Solves |p0 + t*d - center|^2 = r^2 for t along the unit direction d, so each root is a
  ''' distance from p0 that can be compared with segLen. Example: p0 (-2,0), p1 (2,0) and the unit
  ''' circle at the origin give t^2 - 4t + 3 = 0, so t = 1 and 3 and the points are (-1,0) and
  ''' (1,0).
  ''' </summary>
  Public Shared Function Intersection(ByVal p0 As Vector2d, _
                                        ByVal p1 As Vector2d, _
                                        ByVal center As Vector2d, _
                                        ByVal radius As Double, _
                                        Optional ByVal onSegmentOption As OnSegmentOptionEnum = OnSegmentOptionEnum.Extend, _
                                        Optional ByRef intersectionPoints() As Vector2d = Nothing, _
                                        Optional ByVal fuzz As Double = 0.000001) As IntersectionResult
    Dim i As Integer
    Dim results As List(Of Vector2d)
    Dim d As Vector2d
    Dim segLen As Double
    Dim solutions() As Double

    d = UnitVector(p1 - p0)
    segLen = Distance(p1, p0)

    solutions = Math1.SolveQuadratic(1, 2 * Vector2d.Dot((p0 - center), d), Vector2d.Dot(p0, p0) + Vector2d.Dot(center, center) - 2 * Vector2d.Dot(p0, center) - radius ^ 2)
    ' A Nothing result and a NaN first root both count as a miss.
    If solutions Is Nothing Then Return IntersectionResult.None
    If Double.IsNaN(solutions(0)) Then Return IntersectionResult.None


    results = New List(Of Vector2d)

    Select Case onSegmentOption
      Case OnSegmentOptionEnum.IncludingEnds
        For i = 0 To solutions.Length - 1
          If -fuzz <= solutions(i) And solutions(i) <= segLen + fuzz Then
            results.Add(p0 + d * solutions(i), False)
          End If
        Next
      Case OnSegmentOptionEnum.Extend
        For i = 0 To solutions.Length - 1
          results.Add(p0 + d * solutions(i), False)
        Next
      Case OnSegmentOptionEnum.ExcludingEnds
        For i = 0 To solutions.Length - 1
          If fuzz <= solutions(i) And solutions(i) <= segLen - fuzz Then
            results.Add(p0 + d * solutions(i), False)
          End If
        Next
    End Select

    ' intersectionPoints is assigned only when something was found; on None it keeps the caller's
    ' value.
    If results.Count > 0 Then
      intersectionPoints = results.ToArray
      Return IntersectionResult.Point
    Else
      Return IntersectionResult.None
    End If

  End Function
  Public Shared Function Intersection(ByVal p0 As Vector2d, _
                                      ByVal p1 As Vector2d, _
                                      ByVal onSegmentOptionLine As OnSegmentOptionEnum, _
                                      ByVal center As Vector2d, _
                                      ByVal radius As Double, _
                                      ByVal startAngle As Double, _
                                      ByVal sweepAngle As Double, _
                                      ByVal onSegmentOptionArc As OnSegmentOptionEnum, _
                                      Optional ByRef intersectionPoints() As Vector2d = Nothing, _
                                      Optional ByVal distanceFuzz As Double = 0.000001, _
                                      Optional ByVal angleFuzz As Double = 0.000001) As IntersectionResult
    Dim pts() As Vector2d = Nothing

    ' computes intersection depending on the line segment properties
    Dim intrRes As IntersectionResult
    ' The line is first tested against the full circle, and the arc limits are applied to those
    ' points afterwards.
    intrRes = Intersection(p0, p1, center, radius, onSegmentOptionLine, pts, distanceFuzz)

    If intrRes = IntersectionResult.Point Then

      If onSegmentOptionArc = OnSegmentOptionEnum.Extend Then
        intersectionPoints = pts
        Return IntersectionResult.Point
      End If

      Dim lst As New List(Of Vector2d)
      Dim pt As Vector2d = Nothing

      ' loops and gets out the points on the arc
      For Each v As Vector2d In pts
        ' OnArc also returns pt, the point snapped onto the circle or onto an arc end, and that is
        ' what gets returned.
        If OnArc(v, center, radius, startAngle, sweepAngle, (onSegmentOptionArc = OnSegmentOptionEnum.ExcludingEnds), pt, distanceFuzz, angleFuzz) Then
          lst.Add(pt, False)
        End If
      Next

      ' checks whether there are any points on the segment
      If lst.Count = 0 Then
        Return IntersectionResult.None
      Else
        ' returns the points on the satisfying the arc and segment criteria
        intersectionPoints = lst.ToArray
        Return IntersectionResult.Point
      End If

    Else
      Return intrRes
    End If
  End Function
  ''' <summary>
  ''' The same center and radius within fuzz is reported as Overlap. Concentric circles with
  ''' different radii make B infinite and return None.
  ''' </summary>
  Public Shared Function Intersection(ByVal center0 As Vector2d, _
                                      ByVal radius0 As Double, _
                                      ByVal center1 As Vector2d, _
                                      ByVal radius1 As Double, _
                                      Optional ByRef intersectionPoints() As Vector2d = Nothing, _
                                      Optional ByVal fuzz As Double = 0.000001) As IntersectionResult
    Dim distCenters As Double
    distCenters = Distance(center0, center1)

    ' same circle
    If distCenters < fuzz AndAlso Math.Abs(radius1 - radius0) < fuzz Then Return IntersectionResult.Overlap

    ' Law of cosines in the triangle center1, center0, crossing point: B is the cosine of the
    ' angle at center1 between the line of centers and the radius to a crossing. Example: centers
    ' (0,0) and (2,0) with both radii sqrt(2) give B about 0.707, C = 45 degrees and points (1, 1)
    ' and (1, -1).
    Dim B As Double = (distCenters ^ 2 + radius1 ^ 2 - radius0 ^ 2) / 2 / radius1 / distCenters

    ' A slight overshoot past +1 or -1 from rounding is clamped, so nearly tangent circles still
    ' meet at one point.
    If Math.Abs(B) > 1 + fuzz Then
      Return IntersectionResult.None
    ElseIf B > 1 Then
      B = 1
    ElseIf B < -1 Then
      B = -1
    End If
    ' This is the point on circle1 facing center0; turning it by +C and -C about center1 gives the
    ' crossings.
    Dim v As Vector2d = Nearest(center0, center1, radius1)
    Dim C As Double = Math.Acos(B)

    ' The tangent case within fuzz gives one point. intersectionPoints is reallocated, so any
    ' array the caller passed is replaced.
    If Math.Abs(Math.Abs(B) - 1) < fuzz Then
      ' only one intersection point
      ReDim intersectionPoints(0)
      intersectionPoints(0) = GetRotated(v, center1, C)
    Else
      ' then there are two intersections
      ReDim intersectionPoints(1)
      intersectionPoints(0) = GetRotated(v, center1, C)
      intersectionPoints(1) = GetRotated(v, center1, -C)
    End If

    Return IntersectionResult.Point

  End Function
  Public Shared Function Intersection(ByVal center0 As Vector2d, _
                                      ByVal radius0 As Double, _
                                      ByVal center1 As Vector2d, _
                                      ByVal radius1 As Double, _
                                      ByVal startAngle As Double, _
                                      ByVal sweepAngle As Double, _
                                      Optional ByVal onSegmentOption As OnSegmentOptionEnum = OnSegmentOptionEnum.Extend, _
                                      Optional ByRef intersectionPoints() As Vector2d = Nothing, _
                                      Optional ByVal distanceFuzz As Double = 0.000001, _
                                      Optional ByVal angleFuzz As Double = 0.000001) As IntersectionResult

    Dim pts() As Vector2d = Nothing
    Dim intrRes As IntersectionResult
    Dim v As Vector2d

    intrRes = Intersection(center0, radius0, center1, radius1, pts, distanceFuzz)

    Select Case intrRes
      Case IntersectionResult.None
        Return IntersectionResult.None
      Case IntersectionResult.Overlap
        Return IntersectionResult.Overlap
      Case IntersectionResult.Point
        Dim lst As New List(Of Vector2d)

        For Each v In pts
          If onSegmentOption = OnSegmentOptionEnum.Extend OrElse OnArc(v, center1, radius1, startAngle, sweepAngle, (onSegmentOption = OnSegmentOptionEnum.ExcludingEnds), , distanceFuzz, angleFuzz) Then lst.Add(v, False)
        Next

        If lst.Count > 0 Then
          intersectionPoints = lst.ToArray
          Return IntersectionResult.Point
        Else
          Return IntersectionResult.None
        End If
    End Select

  End Function
  Public Shared Function Intersection(ByVal center0 As Vector2d, _
                                      ByVal radius0 As Double, _
                                      ByVal startAngle0 As Double, _
                                      ByVal sweepAngle0 As Double, _
                                      ByVal onSegmentOption0 As OnSegmentOptionEnum, _
                                      ByVal center1 As Vector2d, _
                                      ByVal radius1 As Double, _
                                      ByVal startAngle1 As Double, _
                                      ByVal sweepAngle1 As Double, _
                                      ByVal onSegmentOption1 As OnSegmentOptionEnum, _
                                      Optional ByRef intersectionPoints() As Vector2d = Nothing, _
                                      Optional ByVal distanceFuzz As Double = 0.000001, _
                                      Optional ByVal angleFuzz As Double = 0.000001) As IntersectionResult
    Dim pts() As Vector2d = Nothing
    Dim intrRes As IntersectionResult
    Dim v As Vector2d

    intrRes = Intersection(center0, radius0, center1, radius1, pts, distanceFuzz)

    Select Case intrRes
      Case IntersectionResult.None
        Return IntersectionResult.None
      Case IntersectionResult.Overlap
        Return IntersectionResult.Overlap
      Case IntersectionResult.Point
        Dim lst As New List(Of Vector2d)

        For Each v In pts
          If (onSegmentOption0 = OnSegmentOptionEnum.Extend OrElse OnArc(v, center0, radius0, startAngle0, sweepAngle0, (onSegmentOption0 = OnSegmentOptionEnum.ExcludingEnds), , distanceFuzz, angleFuzz)) AndAlso _
             (onSegmentOption1 = OnSegmentOptionEnum.Extend OrElse OnArc(v, center1, radius1, startAngle1, sweepAngle1, (onSegmentOption1 = OnSegmentOptionEnum.ExcludingEnds), , distanceFuzz, angleFuzz)) Then

            lst.Add(v, False)

          End If
        Next

        If lst.Count > 0 Then
          intersectionPoints = lst.ToArray
          Return IntersectionResult.Point
        Else
          Return IntersectionResult.None
        End If
    End Select


  End Function
  ''' <summary>
  ''' Finds where a segment crosses each segment of a polyline, with ends included on the polyline
  ''' side. Returns False, leaving intersectionPoints as passed, when nothing is found.
  ''' </summary>
  Public Shared Function Intersection(ByVal p0 As Vector2d, _
                                      ByVal p1 As Vector2d, _
                                      ByVal onSegmentOption As OnSegmentOptionEnum, _
                                      ByVal points As IList(Of Vector2d), _
                                      ByRef intersectionPoints() As Vector2d, _
                                      Optional ByVal fuzz As Double = 0.000001) As Boolean
    Dim i As Integer

    Dim lst As List(Of Vector2d) = Nothing
    Dim bufferPnt As Vector2d = Nothing

    For i = 0 To points.Count - 2
      ' Each Point result stores a new vector in bufferPnt, so list entries do not alias one
      ' another.
      If Intersection(p0, p1, onSegmentOption, points(i), points(i + 1), OnSegmentOptionEnum.IncludingEnds, bufferPnt, fuzz) = IntersectionResult.Point Then
        If lst Is Nothing Then lst = New List(Of Vector2d)
        lst.Add(bufferPnt, False)
      End If
    Next

    If lst Is Nothing Then Return False


    ' A crossing at a shared polyline vertex is found on both adjoining segments. Exactly equal
    ' neighbours (fuzz 0) are merged; only adjacent duplicates are removed.
    i = 0
    Do While i < lst.Count - 1
      If Vector2d.Eq(lst(i), lst(i + 1), 0) Then
        lst.RemoveAt(i + 1)
      Else
        i += 1
      End If
    Loop
    intersectionPoints = lst.ToArray

    Return True

  End Function
  ''' <summary>
  ''' Writes through Assign and SetValues, so a vector whose validation cancels keeps its old value.
  ''' </summary>
  Public Shared Sub Mirror(ByVal point As Vector2d, ByVal basePoint As Vector2d, ByVal toPoint As Vector2d)
    Dim v As Vector2d = UnitVector(toPoint - basePoint)
    Dim u As Vector2d = point - basePoint ' Point u relative to the basePoint.
    Assign(basePoint + 2 * (Vector2d.Dot(u, v) * v) - u, point)
  End Sub
  Public Shared Sub Mirror(ByVal points As IEnumerable(Of Vector2d), ByVal basePoint As Vector2d, ByVal toPoint As Vector2d)
    Dim v As Vector2d = UnitVector(toPoint - basePoint)
    Dim u As Vector2d  ' Point u relative to the basePoint.

    For Each p As Vector2d In points
      u = p - basePoint
      Assign(basePoint + 2 * (Vector2d.Dot(u, v) * v) - u, p)
    Next

  End Sub
  ''' <summary>
  ''' Foot of the perpendicular from point. t is a distance from endPoint0 because v1 is a unit
  ''' vector. Beyond the segment, IncludingEnds clamps to a copy of the nearer end and ExcludingEnds
  ''' returns Nothing; the ends themselves, within EPS, still count as inside.
  ''' </summary>
  Public Shared Function Nearest(ByVal point As Vector2d, _
                                 ByVal endPoint0 As Vector2d, _
                                 ByVal endPoint1 As Vector2d, _
                                 ByVal onSegmentOption As OnSegmentOptionEnum) As Vector2d


    Dim t As Double
    Dim v0, v1 As Vector2d

    v0 = endPoint1 - endPoint0
    v1 = UnitVector(v0)


    t = Vector2d.Dot(v1, point - endPoint0)

    If onSegmentOption = OnSegmentOptionEnum.Extend Then
      Return endPoint0 + t * v1
    Else
      If t < -endPoint0.EPS Then
        ' point lies beyond endPoint0
        If onSegmentOption = OnSegmentOptionEnum.IncludingEnds Then Return endPoint0.Clone
        Return Nothing
      ElseIf t > Vector2d.Magnitude(v0) + endPoint1.EPS Then
        ' point lies beyond endPoint 1
        If onSegmentOption = OnSegmentOptionEnum.IncludingEnds Then Return endPoint1.Clone
        Return Nothing
      Else
        ' point lies within the segment
        Return endPoint0 + t * v1
      End If
    End If

  End Function
  Public Shared Function Nearest(ByVal point As Vector2d, ByVal points As IList(Of Vector2d), Optional ByRef minDist As Double = 0) As Vector2d
    ' Find the closest point on polyline points which is the closest point from the polyline to the Given point.

    Dim v0, v1, v, u As Vector2d
    Dim t As Double

    ' The first vertex is the starting candidate. Later candidates are only feet of perpendiculars
    ' that fall within a segment.
    Dim vClosest As Vector2d = points(0).Clone
    minDist = Vector2d.Distance(point, vClosest)

    Dim v1mv0 As Vector2d

    For i As Integer = 0 To points.Count - 2
      v0 = points(i)
      v1 = points(i + 1)
      v1mv0 = v1 - v0
      u = UnitVector(v1mv0)
      t = Vector2d.Dot(u, point - v0)

      ' checks whether v lies within the segment
      If -v0.EPS <= t AndAlso t <= Vector2d.Magnitude(v1mv0) + v1.EPS Then
        ' sets the return point
        v = v0 + t * u ' point on segment
        t = Vector2d.Distance(point, v)
        If t < minDist Then
          minDist = t
          vClosest = v
        End If
      End If
    Next

    Return vClosest
  End Function
  Public Shared Function Nearest(ByVal point As Vector2d, ByVal center As Vector2d, ByVal radius As Double) As Vector2d
    Return InterpolatedPoint(center, point, radius / Vector2d.Distance(point, center))
  End Function
  ''' <summary>
  ''' When the radial projection is off the arc, IncludingEnds falls back to the closer arc end and
  ''' ExcludingEnds returns Nothing.
  ''' </summary>
  Public Shared Function Nearest(ByVal point As Vector2d, _
                                 ByVal center As Vector2d, _
                                 ByVal radius As Double, _
                                 ByVal startAngle As Double, _
                                 ByVal sweepAngle As Double, _
                                 ByVal onSegmentOption As OnSegmentOptionEnum) As Vector2d
    Dim v As Vector2d
    v = InterpolatedPoint(center, point, radius / Vector2d.Distance(point, center))

    If onSegmentOption = OnSegmentOptionEnum.Extend Then Return v

    Dim start, [end] As Vector2d


    If onSegmentOption = OnSegmentOptionEnum.IncludingEnds Then
      If OnArc(v, center, radius, startAngle, sweepAngle, False, Nothing, 0.000001, 0.000001) Then Return v


      start = New Vector2d(center(0) + radius * Math.Cos(startAngle), center(1) + radius * Math.Sin(startAngle))
      ' The end is found by turning the start about the center by sweepAngle, which works for
      ' either sign.
      [end] = GetRotated(start, center, sweepAngle)

      Return Closest(point, start, [end])
    Else
      If OnArc(v, center, radius, startAngle, sweepAngle, True, Nothing, 0.000001, 0.000001) Then Return v
      'not on arc
      Return Nothing
    End If

  End Function
  ''' <summary>
  ''' Determines whether the Given point lies on the arc.
  ''' </summary>
  ''' <param name="point"></param>
  ''' <param name="center"></param>
  ''' <param name="radius"></param>
  ''' <param name="startAngle"></param>
  ''' <param name="sweepAngle"></param>
  ''' <param name="returnPoint"></param>
  ''' <param name="distanceFuzz"></param>
  ''' <param name="angleFuzz"></param>
  Public Shared Function OnArc(ByVal point As Vector2d, _
                               ByVal center As Vector2d, _
                               ByVal radius As Double, _
                               ByVal startAngle As Double, _
                               ByVal sweepAngle As Double, _
                               Optional ByVal excludeEnds As Boolean = False, _
                               Optional ByRef returnPoint As Vector2d = Nothing, _
                               Optional ByVal distanceFuzz As Double = 0.000001, _
                               Optional ByVal angleFuzz As Double = 0.000001) As Boolean

    ' Two checks: the distance from the center within distanceFuzz of radius, then the angle
    ' within the sweep, with angleFuzz in radians.
    Dim dist, d, s, ea As Double

    dist = Vector2d.Distance(point, center)

    ' checks the condition of a point lying ON the circle
    s = Math.Abs(dist - radius)

    If s > distanceFuzz Then Return False

    ' point lies ON the circle
    s = startAngle
    ea = sweepAngle

    ' A negative sweep is turned into the same arc swept positively from its other end.
    If sweepAngle < 0 Then
      s += sweepAngle
      ea = -ea
    End If

    ' checks the angle condition
    d = Vector2d.Angle(point - center) - s
    ' d is the point's angle measured from the low end, wrapped once into about [0, 2pi). Example:
    ' start 3pi/2, sweep pi, point at pi/4 gives d = pi/4 - 3pi/2 + 2pi = 3pi/4, which is within
    ' pi, so the point is on the arc.
    If d < -angleFuzz Then
      d += 2 * Math.PI
    ElseIf d + angleFuzz >= 2 * Math.PI Then
      d -= 2 * Math.PI
    End If

    ' checks the arc condition
    If excludeEnds AndAlso (angleFuzz <= d AndAlso d <= ea - angleFuzz) Then
      returnPoint = InterpolatedPoint(center, point, radius / dist)
      Return True
    ElseIf Not excludeEnds AndAlso (-angleFuzz <= d AndAlso d <= ea + angleFuzz) Then
      ' sets the return point
      ' - if the point lies at the start point, the start point is returned
      ' - if the point lies at the end point, the end point is returned
      ' - else compute the point that lies on the arc
      If Math.Abs(d) < angleFuzz Then
        ' Points within angleFuzz of an end are snapped to that exact end, so they match arc ends
        ' computed elsewhere.
        returnPoint = New Vector2d(center(0) + radius * Math.Cos(s), center(1) + radius * Math.Sin(s))
      ElseIf Math.Abs(ea - d) < angleFuzz Then
        d = s + ea
        returnPoint = New Vector2d(center(0) + radius * Math.Cos(d), center(1) + radius * Math.Sin(d))
      Else
        ' the point is anywhere on the arc
        returnPoint = InterpolatedPoint(center, point, radius / dist)
      End If
      Return True
    Else
      Return False
    End If

  End Function
  Public Shared Function OnCircle(ByVal p As Vector2d, _
                                  ByVal center As Vector2d, _
                                  ByVal radius As Double, _
                                  Optional ByRef returnPoint As Vector2d = Nothing, _
                                  Optional ByVal fuzz As Double = 0.000001) As Boolean
    Dim d As Double
    d = Vector2d.Distance(p, center)
    ' returnPoint is projected onto the circle. d = 0 can only pass when radius is within fuzz of
    ' 0, and then the center is returned.
    If Math.Abs(d - radius) <= fuzz Then
      If d = 0 Then
        returnPoint = center.Clone
      Else
        returnPoint = InterpolatedPoint(center, p, radius / d)
      End If
      Return True
    Else
      Return False
    End If
  End Function
  Public Shared Function OnSegment(ByVal p As Vector2d, _
                                   ByVal endPoint0 As Vector2d, _
                                   ByVal endPoint1 As Vector2d, _
                                   ByRef locationParameter As Double, _
                                   ByRef returnPoint As Vector2d, _
                                   ByVal fuzz As Double) As Boolean
    Return OnSegment(p, endPoint0, endPoint1, 0, locationParameter, returnPoint, fuzz)
  End Function
  Public Shared Function OnSegment(ByVal p As Vector2d, _
                                   ByVal endPoint0 As Vector2d, _
                                   ByVal endPoint1 As Vector2d, _
                                   ByRef locationParameter As Double, _
                                   ByVal fuzz As Double) As Boolean
    Return OnSegment(p, endPoint0, endPoint1, 0, locationParameter, Nothing, fuzz)
  End Function
  Public Shared Function OnSegment(ByVal p As Vector2d, _
                                   ByVal endPoint0 As Vector2d, _
                                   ByVal endPoint1 As Vector2d, _
                                   ByRef returnPoint As Vector2d, _
                                   ByVal fuzz As Double) As Boolean
    Return OnSegment(p, endPoint0, endPoint1, 0, 0, returnPoint, fuzz)
  End Function
  Public Shared Function OnSegment(ByVal p As Vector2d, _
                                   ByVal endPoint0 As Vector2d, _
                                   ByVal endPoint1 As Vector2d, _
                                   Optional ByVal fuzz As Double = 0.000001) As Boolean
    Return OnSegment(p, endPoint0, endPoint1, 0, 0, Nothing, fuzz)
  End Function
  ''' <summary>
  ''' Core segment test. thickness widens the band by half its value on each side, and
  ''' locationParameter is the distance from endPoint0 along the segment in length units. Example:
  ''' segment (0,0)-(10,0), p (4, 0.5), thickness 2 gives a half band of 1, so True with
  ''' locationParameter 4 and returnPoint (4, 0).
  ''' </summary>
  Public Shared Function OnSegment(ByVal p As Vector2d, _
                                   ByVal endPoint0 As Vector2d, _
                                   ByVal endPoint1 As Vector2d, _
                                   ByVal thickness As Double, _
                                   ByRef locationParameter As Double, _
                                   ByRef returnPoint As Vector2d, _
                                   ByVal fuzz As Double) As Boolean
    Dim vec As Vector2d
    Dim len, holeLow, holeHigh As Double
    Dim d As Double
    d = thickness / 2
    ' check if p lies outside the segment
    fuzz += d
    For i As Integer = 0 To 2 - 1
      If endPoint0(i) <= endPoint1(i) Then
        holeLow = endPoint0(i) - fuzz
        holeHigh = endPoint1(i) + fuzz
      Else
        holeLow = endPoint1(i) - fuzz
        holeHigh = endPoint0(i) + fuzz
      End If
      Dim dum As Double
      dum = (holeLow - p(i)) * (holeHigh - p(i))
      ' The product is positive only when p lies outside the widened range on this axis, which
      ' rejects it before any projection.
      If (holeLow - p(i)) * (holeHigh - p(i)) > 0 Then Return False ' p lies outside the segment
    Next
    ' The half thickness is removed so the end checks below use fuzz alone, then added back for
    ' the final distance check.
    fuzz -= d
    vec = endPoint1 - endPoint0
    vec = UnitVector(vec)

    locationParameter = Vector2d.Dot(vec, p - endPoint0)
    len = Magnitude(endPoint1 - endPoint0)

    If locationParameter < -fuzz OrElse len + fuzz < locationParameter Then Return False 'p lies out of [endPoint0, endPoint1]

    If locationParameter <= 0 AndAlso -fuzz < locationParameter Then
      '  sets the return point
      returnPoint = endPoint0
    ElseIf len <= locationParameter AndAlso locationParameter < len + fuzz Then
      ' At the ends, returnPoint is the endpoint instance itself, not a copy, so changing it
      ' changes the endpoint.
      returnPoint = endPoint1
    Else
      ' the point is anywhere within the segment
      returnPoint = endPoint0 + locationParameter * vec
    End If

    ' check on the distance
    fuzz += d
    Return Vector2d.Distance(returnPoint, p) < fuzz

  End Function
  ''' <summary>
  ''' Determines whether the two line segments overlap each other.
  ''' </summary>
  ''' <param name="p0"></param>
  ''' <param name="p1"></param>
  ''' <param name="p2"></param>
  ''' <param name="p3"></param>
  ''' <param name="fuzz"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function Overlap(ByVal p0 As Vector2d, _
                                 ByVal p1 As Vector2d, _
                                 ByVal p2 As Vector2d, _
                                 ByVal p3 As Vector2d, _
                                 Optional ByVal fuzz As Double = 0.000001) As Boolean
    ' d ==> determinant of the two segment directions
    Dim d As Double = p1(0) * p3(1) - p1(0) * p2(1) - p0(0) * p3(1) + p0(0) * p2(1) - p3(0) * p1(1) + p3(0) * p0(1) + p2(0) * p1(1) - p2(0) * p0(1)
    ' Normalized as in Intersection to |sin| of the angle between the segments, but with a looser
    ' limit of 0.001.
    d = Math.Abs(d) / Distance(p2, p3) / Distance(p0, p1)

    Dim sum As Byte = 0

    ' If the area is sufficiently small
    If d < 0.001 Then

      ' If one point overlap
      If OnSegment(p0, p2, p3, fuzz) Then
        sum += 1
      End If
      If OnSegment(p1, p2, p3, fuzz) Then
        sum += 1
      End If
      ' Overlap needs two endpoint hits in total, counted across both segments.
      If sum > 1 Then Return True ' At least 2 points lie on the other segment so overlap

      If OnSegment(p2, p0, p1, fuzz) Then
        sum += 1
      End If
      If sum > 1 Then Return True ' At least 2 points lie on the other segment so overlap

      If OnSegment(p3, p0, p1, fuzz) Then
        sum += 1
      End If
      If sum > 1 Then Return True ' At least 2 points lie on the other segment so overlap

    End If

    Return False


  End Function
  ''' <summary>
  ''' Determines if the given Shape lies over or under the other shape
  ''' </summary>
  ''' <param name="points0"></param>
  ''' <param name="points1"></param>
  ''' <param name="fuzz"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function OverlappingShapes(ByVal points0 As IList(Of Vector2d), _
                                           ByVal points1 As IList(Of Vector2d), _
                                           Optional ByVal fuzz As Double = 0.000001) As Boolean


    'by evaluating similar pieces
    'takes into account #vertices, the order of vertices, the coordinates of vertices, the location of the first point

    Dim i As Integer
    Dim nr As Integer 'counts the number of vertices
    Dim startPoint As Integer 'the starting point in searching for equals points in the two lists
    Dim counter As Integer
    Dim d As Double
    Dim found As Boolean
    Dim v As Vector2d

    ' Same outline in either direction and from any start vertex: the counts must match,
    ' points0(0) is located in points1, and both lists are then walked in step. Index nr - 1 is
    ' never visited and wraps to 0, which treats the last entry as a repeat of the first.
    nr = points0.Count
    If nr <> points1.Count Then Return False

    v = points0(0) 'take the first vertex as the starting point
    Do While startPoint < points1.Count
      d = Distance(v, points1(startPoint))
      If d < fuzz Then
        found = True
        Exit Do
      End If
      startPoint += 1
    Loop
    If Not found Then Return False


    ' find out whether the shapes are in same or opposite direction
    counter = startPoint

    ' this counts the index assuming they are different directions
    startPoint += 1
    If startPoint = -1 Then
      startPoint += nr - 2
    ElseIf startPoint = nr - 1 Then
      startPoint = 0
    End If
    v = points0(1)
    d = Distance(v, points1(startPoint))

    Dim di As Integer

    ' If points0(1) matches the next entry of points1 the walk goes forward, otherwise backward.
    If d < fuzz Then
      di = 1
    Else
      di = -1
    End If


    ' goes back to the original startPoint value
    startPoint = counter
    For i = 0 To nr - 1
      d = Distance(points0(i), points1(startPoint))
      If d > fuzz Then Return False

      startPoint += di
      If startPoint = -1 Then
        startPoint = nr - 2
      ElseIf startPoint = nr - 1 Then
        startPoint = 0
      End If

    Next

    Return True

  End Function
  ''' <summary>
  ''' Accepts forms such as "(1.5, -2)", "[1.5,-2]" or "1.5,-2": surrounding brackets and spaces are
  ''' trimmed and the rest is split on commas. CDbl follows the current culture, so a decimal comma
  ''' would clash with the separator. Extra parts are ignored, and fewer than two throw.
  ''' </summary>
  Public Shared Function Parse(ByVal s As String) As Vector2d
    Dim str As String() = s.Trim(" {}()[]".ToCharArray()).Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
    Return New Vector2d(CDbl(str(0)), CDbl(str(1)))
  End Function
  ''' <summary>
  ''' Zero counts as positive: the origin is quadrant 1, (0,-1) is 4 and (-1,0) is 2.
  ''' </summary>
  Public Shared Function Quadrant(ByVal v As Vector2d) As Integer
    If v(0) >= 0 Then
      If v(1) >= 0 Then
        Return 1
      Else
        Return 4
      End If
    Else
      If v(1) >= 0 Then
        Return 2
      Else
        Return 3
      End If
    End If
  End Function
  Public Shared Sub Rotate(ByVal point As Vector2d, ByVal angle As Double)
    point.SetValues(point(0) * Math.Cos(angle) - point(1) * Math.Sin(angle), _
                    point(0) * Math.Sin(angle) + point(1) * Math.Cos(angle))
  End Sub
  Public Shared Sub Rotate90(ByVal v As Vector2d, ByVal clockwise As Boolean)
    If clockwise Then
      v.SetValues(v(1), -v(0))
    Else
      v.SetValues(-v(1), v(0))
    End If
  End Sub
  ''' <summary>
  ''' Left-multiplies by a rotation about the origin, translation column included, so the rotation
  ''' applies after m's existing transform. The bottom row is reset to 0, 0, 1.
  ''' </summary>
  Public Shared Sub Rotate(ByVal m As Matrix, ByVal angle As Double)
    Matrix.SetValues(m, _
                     New Double() {Math.Cos(angle) * m(0, 0) - Math.Sin(angle) * m(1, 0), _
                                   Math.Cos(angle) * m(0, 1) - Math.Sin(angle) * m(1, 1), _
                                   Math.Cos(angle) * m(0, 2) - Math.Sin(angle) * m(1, 2), _
                                   Math.Sin(angle) * m(0, 0) + Math.Cos(angle) * m(1, 0), _
                                   Math.Sin(angle) * m(0, 1) + Math.Cos(angle) * m(1, 1), _
                                   Math.Sin(angle) * m(0, 2) + Math.Cos(angle) * m(1, 2), _
                                   0, 0, 1})
  End Sub
  Public Shared Sub Rotate(ByVal point As Vector2d, ByVal center As Vector2d, ByVal angle As Double)
    ' Rotate vector around a center by angle

    point.SetValues((point(0) - center(0)) * Math.Cos(angle) - (point(1) - center(1)) * Math.Sin(angle) + center(0), _
                    (point(0) - center(0)) * Math.Sin(angle) + (point(1) - center(1)) * Math.Cos(angle) + center(1))

  End Sub
  ''' <summary>
  ''' Same as the rotation above, but about center: shift(center)*rotate*shift(-center)*m.
  ''' </summary>
  Public Shared Sub Rotate(ByVal m As Matrix, ByVal center As Vector2d, ByVal angle As Double)
    Matrix.SetValues(m, _
                New Double() {Math.Cos(angle) * m(0, 0) - Math.Sin(angle) * m(1, 0), _
                              Math.Cos(angle) * m(0, 1) - Math.Sin(angle) * m(1, 1), _
                              Math.Cos(angle) * m(0, 2) - Math.Cos(angle) * center(0) - Math.Sin(angle) * m(1, 2) + Math.Sin(angle) * center(1) + center(0), _
                              Math.Sin(angle) * m(0, 0) + Math.Cos(angle) * m(1, 0), _
                              Math.Sin(angle) * m(0, 1) + Math.Cos(angle) * m(1, 1), _
                              Math.Sin(angle) * m(0, 2) - Math.Sin(angle) * center(0) + Math.Cos(angle) * m(1, 2) - Math.Cos(angle) * center(1) + center(1), _
                              0, 0, 1})

  End Sub
  Public Shared Sub Rotate(ByVal points As IEnumerable(Of Vector2d), _
                           ByVal center As Vector2d, _
                           ByVal angle As Double)

    For Each p As Vector2d In points
      Rotate(p, center, angle)
    Next
  End Sub
  Public Shared Sub Rotate(ByVal points As IEnumerable(Of Vector2d), _
                           ByVal angle As Double)

    For Each p As Vector2d In points
      Rotate(p, angle)
    Next
  End Sub
  Public Shared Sub Rotate(ByVal x As Double, ByVal y As Double, _
                           ByVal center As Vector2d, _
                           ByVal angle As Double, _
                           ByRef retX As Double, _
                           ByRef retY As Double)
    Dim tx, ty As Double
    tx = x
    ty = y

    retX = (tx - center(0)) * Math.Cos(angle) - (ty - center(1)) * Math.Sin(angle) + center(0)
    retY = (tx - center(0)) * Math.Sin(angle) + (ty - center(1)) * Math.Cos(angle) + center(1)
  End Sub
  Public Shared Sub Scale(ByVal v As Vector2d, ByVal basePoint As Vector2d, ByVal scaleFactor As Double)
    ' Equivalent to basePoint + scaleFactor*(v - basePoint).
    v.SetValues(basePoint(0) * (1 - scaleFactor) + scaleFactor * v(0), basePoint(1) * (1 - scaleFactor) + scaleFactor * v(1))
  End Sub
  Public Shared Sub Scale(ByVal v As Vector2d, ByVal basePoint As Vector2d, ByVal scaleFactorX As Double, ByVal scaleFactorY As Double)
    v.SetValues(basePoint(0) * (1 - scaleFactorX) + scaleFactorX * v(0), basePoint(1) * (1 - scaleFactorY) + scaleFactorY * v(1))
  End Sub
  Public Shared Sub Scale(ByVal m As Matrix, ByVal scaleFactor As Double)
    Matrix.SetValues(m, _
                     New Double() {scaleFactor * m(0, 0), scaleFactor * m(0, 1), scaleFactor * m(0, 2), _
                                   scaleFactor * m(1, 0), scaleFactor * m(1, 1), scaleFactor * m(1, 2), _
                                   0, 0, 1})

  End Sub
  Public Shared Sub Scale(ByVal m As Matrix, ByVal basePoint As Vector2d, ByVal scaleFactor As Double)
    Matrix.SetValues(m, _
                     New Double() {scaleFactor * m(0, 0), scaleFactor * m(0, 1), scaleFactor * (m(0, 2) - basePoint(0)) + basePoint(0), _
                                   scaleFactor * m(1, 0), scaleFactor * m(1, 1), scaleFactor * (m(1, 2) - basePoint(1)) + basePoint(1), _
                                   0, 0, 1})
  End Sub
  Public Shared Sub Scale(ByVal m As Matrix, ByVal basePoint As Vector2d, ByVal scaleFactorX As Double, ByVal scaleFactorY As Double)
    ' Row 0 scales x and row 1 scales y, each about basePoint, translation included.
    Matrix.SetValues(m, _
                     New Double() {scaleFactorX * m(0, 0), scaleFactorX * m(0, 1), scaleFactorX * (m(0, 2) - basePoint(0)) + basePoint(0), _
                                   scaleFactorY * m(1, 0), scaleFactorY * m(1, 1), scaleFactorY * (m(1, 2) - basePoint(1)) + basePoint(1), _
                                   0, 0, 1})
  End Sub
  Public Shared Sub Scale(ByVal vectors As IEnumerable(Of Vector2d), ByVal basePoint As Vector2d, ByVal scaleFactor As Double)
    For Each v As Vector2d In vectors
      Assign(basePoint + scaleFactor * (v - basePoint), v)
    Next
  End Sub
  Public Shared Sub Transform(ByVal point As Vector2d, ByVal m As Matrix)
    ' Affine use of the first two rows; m's bottom row is never read.
    point.SetValues(m(0, 2) + m(0, 0) * point(0) + m(0, 1) * point(1), _
                    m(1, 2) + m(1, 0) * point(0) + m(1, 1) * point(1))
  End Sub
  Public Shared Sub Transform(ByVal points() As Vector2d, ByVal m As Matrix)
    Dim v As Vector2d
    For Each v In points
      v.SetValues(m(0, 2) + m(0, 0) * v(0) + m(0, 1) * v(1), _
                  m(1, 2) + m(1, 0) * v(0) + m(1, 1) * v(1))
    Next
  End Sub
  Public Shared Sub Transform(ByVal sourcePoints As Vector2d(), ByVal destinationPoints As Vector2d(), ByVal m As Matrix)
    ' destinationPoints must hold existing instances and be at least as long as sourcePoints. Both
    ' SetValues arguments are evaluated before writing, so the same array may serve as source and
    ' destination.
    For i As Integer = 0 To sourcePoints.Length - 1
      destinationPoints(i).SetValues(m(0, 2) + m(0, 0) * sourcePoints(i)(0) + m(0, 1) * sourcePoints(i)(1), _
                                     m(1, 2) + m(1, 0) * sourcePoints(i)(0) + m(1, 1) * sourcePoints(i)(1))
    Next
  End Sub
  Public Shared Sub Translate(ByVal point As Vector2d, ByVal v As Vector2d)
    point.SetValues(point(0) + v(0), point(1) + v(1))
  End Sub
  Public Shared Sub Translate(ByVal m As Matrix, ByVal v As Vector2d)
    m(0, 2) += v(0)
    m(1, 2) += v(1)
  End Sub
  Public Shared Sub Translate(ByVal points As IEnumerable(Of Vector2d), ByVal v As Vector2d)
    For Each p As Vector2d In points
      p.SetValues(p(0) + v(0), p(1) + v(1))
    Next
  End Sub

  ''' <summary>
  ''' At least two numeric parts are required, and extra parts are ignored. retVector is set only on
  ''' success, and errMsg only on failure.
  ''' </summary>
  Public Shared Function TryParse(ByVal s As String, ByRef retVector As Vector2d, ByRef errMsg As String) As Boolean
    Dim str As String() = s.Trim(" {}()[]".ToCharArray()).Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
    If str.Length >= 2 AndAlso Array.TrueForAll(str, AddressOf Math1.IsNumericString) Then
      retVector = New Vector2d(CDbl(str(0)), CDbl(str(1)))
      Return True
    Else
      errMsg = "Invalid format for Vector2d input string: " & s
      Return False
    End If
  End Function
  ''' <summary>
  ''' A zero vector gives (0, 0) rather than NaN, and callers such as BisectingVector pass that on.
  ''' </summary>
  Public Shared Function UnitVector(ByVal v As Vector2d) As Vector2d
    Dim rval As New Vector2d
    Dim mag As Double

    mag = Magnitude(v)
    If mag > 0 Then
      For i As Integer = 0 To v.RowBound
        rval(i) = v(i) / mag
      Next
    End If
    Return rval
  End Function
  ''' <summary>
  ''' Orders by distance from BasePoint, nearest first. BasePoint must be set before sorting.
  ''' </summary>
  Public Class BasePointComparer : Implements IComparer(Of Vector2d)
    Private lBasePoint As Vector2d

    Public Property BasePoint() As Vector2d
      Get
        Return lBasePoint
      End Get
      Set(ByVal value As Vector2d)
        lBasePoint = value
      End Set
    End Property

    Public Function Compare(ByVal x As Vector2d, _
                            ByVal y As Vector2d) As Integer Implements IComparer(Of Vector2d).Compare
      Dim d0, d1 As Double
      d0 = Vector2d.Distance(x, lBasePoint)
      d1 = Vector2d.Distance(y, lBasePoint)
      Return d0.CompareTo(d1)
    End Function

  End Class
  ''' <summary>
  ''' Orders points by their projection on the direction fromPoint to toPoint; the direction is not
  ''' normalized, which does not change the order. With CompareAbs the side is ignored, and points
  ''' sort by distance from the perpendicular through fromPoint. The parameterless constructor
  ''' leaves the direction unset, so Reset must run before Compare or Parameterize.
  ''' </summary>
  Public Class LinearComparer : Implements IComparer(Of Vector2d)
    Private lCompareAbs As Boolean
    Public ReadOnly Property CompareAbs() As Boolean
      Get
        Return lCompareAbs
      End Get
    End Property

    Private lFromPoint As Vector2d
    Public ReadOnly Property FromPoint() As Vector2d
      Get
        Return lFromPoint
      End Get
    End Property

    Private lToPoint As Vector2d
    Public ReadOnly Property ToPoint() As Vector2d
      Get
        Return lToPoint
      End Get
    End Property

    Private v As Vector2d

    Public Function Compare(ByVal x As Vector2d, ByVal y As Vector2d) As Integer Implements System.Collections.Generic.IComparer(Of Vector2d).Compare
      Dim _x, _y As Vector2d
      Dim t, h As Double

      _x = x - lFromPoint
      _y = y - lFromPoint


      If lCompareAbs Then
        t = Math.Abs(Vector2d.Dot(v, _x))
        h = Math.Abs(Vector2d.Dot(v, _y))
      Else
        t = Vector2d.Dot(v, _x)
        h = Vector2d.Dot(v, _y)
      End If

      Return t.CompareTo(h)

    End Function

    Public Sub New()
    End Sub
    Public Sub New(ByVal fromPoint As Vector2d, ByVal toPoint As Vector2d)
      Reset(fromPoint, toPoint)
    End Sub
    Public Sub New(ByVal fromPoint As Vector2d, ByVal toPoint As Vector2d, ByVal compareAbs As Boolean)
      Reset(fromPoint, toPoint, compareAbs)
    End Sub

    ''' <summary>
    ''' 0 at fromPoint and 1 at toPoint, using projections for points off the line. Example: from
    ''' (0,0) to (4,0), the point (2,3) gives 0.5.
    ''' </summary>
    Public Function Parameterize(ByVal points() As Vector2d) As Double()
      ' Returns locations of points on the vector. If argument point is not on the vector, then 
      ' returns the parameters of its projection.

      'the returning array should have the same number of elements as the argument array
      Dim rval(points.Length - 1) As Double
      Dim tv As Vector2d = Vector2d.UnitVector(v)
      Dim tm As Double

      tm = Magnitude(v)

      For i As Integer = 0 To points.Length - 1
        rval(i) = Vector2d.Dot(tv, points(i) - lFromPoint) / tm
      Next

      Return rval
    End Function
    Public Sub Reset(ByVal fromPoint As Vector2d, ByVal toPoint As Vector2d)
      Reset(fromPoint, toPoint, False)
    End Sub
    Public Sub Reset(ByVal fromPoint As Vector2d, ByVal toPoint As Vector2d, ByVal compareAbs As Boolean)
      lFromPoint = fromPoint
      lToPoint = toPoint
      v = toPoint - fromPoint
      lCompareAbs = compareAbs
    End Sub

  End Class

  ''' <summary>
  ''' Orders points along the arc in its sweep direction. Angles are measured from the arc's
  ''' low-angle end, and the order is reversed for negative sweeps, so the point nearest the start
  ''' comes first.
  ''' </summary>
  Public Class ArcPositionComparer : Implements IComparer(Of Vector2d)

#Region " Properties "
    Private lCenter As Vector2d
    Public ReadOnly Property Center() As Vector2d
      Get
        Return lCenter
      End Get
    End Property

    Private lRadius As Double
    Public ReadOnly Property Radius() As Double
      Get
        Return lRadius
      End Get
    End Property

    Private lStartAngle As Double
    Public ReadOnly Property StartAngle() As Double
      Get
        Return lStartAngle
      End Get
    End Property

    Private lSweepAngle As Double
    Public ReadOnly Property SweepAngle() As Double
      Get
        Return lSweepAngle
      End Get
    End Property
#End Region

    Private startAngleInternal As Double

    Public Function Compare(ByVal x As Vector2d, ByVal y As Vector2d) As Integer Implements IComparer(Of Vector2d).Compare
      Dim t, h, e As Double
      t = Vector2d.Angle(x - lCenter) - startAngleInternal
      h = Vector2d.Angle(y - lCenter) - startAngleInternal

      e = 0.000001
      ' Wraps once into about [-e, 2pi - e], so a point within 1e-6 before the low end sorts as if
      ' at that end rather than a full turn later.
      If t < -e Then
        t += 2 * Math.PI
      ElseIf t - 2 * Math.PI > -e Then
        t -= 2 * Math.PI
      End If

      If h < -e Then
        h += 2 * Math.PI
      ElseIf h - 2 * Math.PI > -e Then
        h -= 2 * Math.PI
      End If
      If lSweepAngle > 0 Then
        Return t.CompareTo(h)
      Else
        Return h.CompareTo(t)
      End If
    End Function

    Public Sub New()
    End Sub
    Public Sub New(ByVal center As Vector2d, ByVal radius As Double, ByVal startAngle As Double, ByVal sweepAngle As Double)
      SetProperties(center, radius, startAngle, sweepAngle)
    End Sub

    ''' <summary>
    ''' 0 at the start and 1 at the end. A point off the arc goes to whichever end is nearer across
    ''' the gap: values more than halfGap past an end are shifted by one full turn. Example: a sweep
    ''' of pi/2 gives halfGap 1.5 and a turn of 4 units, so a point at start + 3pi/2 first gives 3,
    ''' which becomes -1 (pi/2 before the start).
    ''' </summary>
    Public Function Parameterize(ByVal points() As Vector2d) As Double()
      ' returns locations of points in terms of 0-1 parameters based the start and end angle respectively

      Dim rval(points.Length - 1) As Double
      Dim x As Double
      Dim ang, r As Double
      Dim paramLimit, fullAngle, halfGap As Double


      fullAngle = 2 * Math.PI
      ' sets the limit of the return parameter
      paramLimit = Math.Abs(lSweepAngle)
      halfGap = (fullAngle - paramLimit) / paramLimit / 2

      x = fullAngle / paramLimit
      For i As Integer = 0 To points.Length - 1
        ang = Vector2d.Angle(points(i) - lCenter) - lStartAngle
        Do While ang <= -fullAngle
          ang += fullAngle
        Loop
        Do While ang >= fullAngle
          ang -= fullAngle
        Loop
        r = ang / lSweepAngle

        If r > 1 AndAlso r - 1 > halfGap Then
          r -= x
        ElseIf r < 0 AndAlso r < -halfGap Then
          r += x
        End If

        rval(i) = r
      Next

      Return rval
    End Function
    Public Sub SetProperties(ByVal center As Vector2d, ByVal radius As Double, ByVal startAngle As Double, ByVal sweepAngle As Double)
      lCenter = center
      lRadius = radius
      lStartAngle = startAngle
      lSweepAngle = sweepAngle
      startAngleInternal = lStartAngle
      ' For a negative sweep the internal start is the far end, so Compare can measure every angle
      ' counterclockwise from the lower end.
      If lSweepAngle < 0 Then startAngleInternal += lSweepAngle
    End Sub
  End Class

  Public Enum ShapePointRelationship As Integer
    Outside = 0
    Inside = 1
    OnSegment = 2
  End Enum

End Class
