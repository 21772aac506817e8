''' <summary>
''' Represents a three-component vector (base row bound 2) that turns validation on at construction
''' and adds arithmetic operators, cross products, the angle between vectors, rotation about an axis
''' and line intersection in the x-y plane. Operators and shared helpers leave their operands
''' unchanged and fill a fresh Vector3d through the indexer. SetValues changes this vector in place,
''' following the base class's pattern: write the values, raise Validating, and restore the old
''' values on Cancel. Magnitude, Dot and the EPS tolerance come from VectorBase, and GetRotated
''' relies on Matrix multiplication.
''' </summary>
Public Class Vector3d
    Inherits VectorBase

    Public Function Clone() As Vector3d
        Return New Vector3d(Me(0), Me(1), Me(2))
    End Function

    Private lEPS As Double = 0.000001

    Public Sub New()
        ' The argument is an upper bound, so the array holds three elements, all zero.
        MyBase.New(2)
        CausesValidation = True
    End Sub

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        MyBase.New(2)
        lArray(0) = x
        lArray(1) = y
        lArray(2) = z
        CausesValidation = True
    End Sub

    ''' <summary>
    ''' All three values are written before Validating is raised, so handlers see the new vector; on
    ''' Cancel the saved copy replaces the whole array and False is returned.
    ''' </summary>
    Public Function SetValues(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Boolean
        Dim vea As New ValidatingEventArgs(lArray.Clone, New Double() {x, y, z})
        lArray(0) = x
        lArray(1) = y
        lArray(2) = z
        Me.OnValidating(vea)
        If vea.Cancel Then
            lArray = vea.OldValue
            Me.OnNotValidated(vea)
            Return False
        Else
            Me.OnValidated(vea)
            Return True
        End If
    End Function

#Region "Operators"

    ''' <summary>
    ''' Each result element is written through the indexer, which with validation on copies the
    ''' array and raises events on the new vector for every element.
    ''' </summary>
    Public Overloads Shared Operator +(ByVal a As Vector3d, ByVal b As Vector3d) As Vector3d
        Dim v As New Vector3d
        For i As Integer = 0 To a.RowBound
            v(i) = a(i) + b(i)
        Next
        Return v
    End Operator

    Public Overloads Shared Operator -(ByVal a As Vector3d, ByVal b As Vector3d) As Vector3d
        Dim v As New Vector3d
        For i As Integer = 0 To a.RowBound
            v(i) = a(i) - b(i)
        Next
        Return v
    End Operator

    Public Overloads Shared Operator -(ByVal a As Vector3d) As Vector3d
        Dim v As New Vector3d
        For i As Integer = 0 To a.RowBound
            v(i) = -a(i)
        Next
        Return v
    End Operator

    Public Overloads Shared Operator *(ByVal n As Double, ByVal v As Vector3d) As Vector3d
        Dim w As New Vector3d
        For i As Integer = 0 To v.RowBound
            w(i) = v(i) * n
        Next
        Return w
    End Operator

    Public Overloads Shared Operator *(ByVal v As Vector3d, ByVal n As Double) As Vector3d
        Dim w As New Vector3d
        For i As Integer = 0 To v.RowBound
            w(i) = v(i) * n
        Next
        Return w
    End Operator

    ''' <summary>
    ''' Only a matrix with column bound 2 is accepted; each result row r sums m(r, c) * v(c), so the
    ''' identity maps (1, 2, 3) to (1, 2, 3). Rows go into a three-element vector, so m's row bound
    ''' must not exceed 2.
    ''' </summary>
    Public Overloads Shared Operator *(ByVal m As Matrix, ByVal v As Vector3d) As Vector3d
        If m.ColumnBound <> v.RowBound Then
            Throw New ArgumentException("Vector3d.*: Incompatible dimensions")
        Else
            Dim newvect As New Vector3d
            For r As Integer = 0 To m.RowBound
                For c As Integer = 0 To v.RowBound
                    newvect(r) = m(r, c) * v(c) + newvect(r)
                Next
            Next
            Return newvect
        End If
    End Operator

    Public Overloads Shared Operator /(ByVal v As Vector3d, ByVal n As Double) As Vector3d
        Dim w As New Vector3d
        For i As Integer = 0 To v.RowBound
            w(i) = v(i) / n
        Next
        Return w
    End Operator

#End Region

    Public Shared Function Angle(ByVal v0 As Vector3d, ByVal v1 As Vector3d) As Double
        ' Clamping to [-1, 1] keeps rounding just past 1 from making Acos return NaN; (1, 0, 0)
        ' and (0, 1, 0) give dot 0 and pi/2 radians, as does a zero vector, whose unit vector is
        ' zero.
        Dim angleCos As Double = System.Math.Max(-1.0, System.Math.Min(1.0, Dot(UnitVector(v0), UnitVector(v1))))

        Return System.Math.Acos(angleCos)

    End Function

    ''' <summary>
    ''' xy needs at least three elements; any beyond index 2 are ignored.
    ''' </summary>
    Public Shared Function ConvertFrom(ByVal xy() As Double) As Vector3d
        Return New Vector3d(xy(0), xy(1), xy(2))
    End Function

    ''' <summary>
    ''' Copies rows up to the lesser row bound of this or v
    ''' </summary>
    Public Shared Function ConvertFrom(ByVal v As VectorBase) As Vector3d
        ' A Vector2d source fills x and y and leaves z at 0.
        Dim newVector As New Vector3d
        For i As Integer = 0 To System.Math.Min(v.RowBound, newVector.RowBound)
            newVector(i) = v(i)
        Next
        Return newVector
    End Function

    Public Shared Function Cross(ByVal a As Vector3d, ByVal b As Vector3d) As Vector3d
        Dim c As New Vector3d
        c(0) = a.lArray(1) * b(2) - a.lArray(2) * b(1)
        c(1) = a.lArray(2) * b(0) - a.lArray(0) * b(2)
        c(2) = a.lArray(0) * b(1) - a.lArray(1) * b(0)
        Return c
    End Function

    ''' <summary>
    ''' Treats b as a 3D vector with z = 0, so the terms that would multiply b's z drop out.
    ''' </summary>
    Public Shared Function Cross(ByVal a As Vector3d, ByVal b As Vector2d) As Vector3d
        Dim c As New Vector3d
        c(0) = -a.lArray(2) * b(1)
        c(1) = a.lArray(2) * b(0)
        c(2) = a.lArray(0) * b(1) - a.lArray(1) * b(0)
        Return c
    End Function

    Public Shared Function Distance(ByVal point0 As Vector3d, ByVal point1 As Vector3d) As Double

        Dim result As Double
        For i As Integer = 0 To point0.RowBound
            result += (point0(i) - point1(i)) ^ 2
        Next
        Return Math.Sqrt(result)
    End Function

    Public Shared Function GetRotated(ByVal point As Vector3d, ByVal axis As Vector3d, ByVal angle As Double) As Vector3d

        ' Rotation by angle about the local z axis, written as three rows.
        Dim angleMatrix As Matrix = Matrix.ConvertFrom( _
        2, _
        2, _
        Math.Cos(angle), -Math.Sin(angle), 0, _
        Math.Sin(angle), Math.Cos(angle), 0, _
        0, 0, 1)

        ' The frame's third row is the unit axis, xAxis is perpendicular to it and yAxis = bAxis x
        ' xAxis, so trans maps world coordinates into the axis frame.
        Dim bAxis As Vector3d = UnitVector(axis)

        Dim xAxis As New Vector3d

        Dim trans As New Matrix(2, 2)

        ' Near an x-aligned axis 1 - bx² approaches zero, so the perpendicular is taken in the x-z
        ' plane instead; otherwise (0, -bz, by) / sqrt(1 - bx²) has unit length because by² + bz²
        ' = 1 - bx².
        If Math.Abs(1 - bAxis(0) ^ 2) < point.EPS Then
            xAxis(0) = -bAxis(2) * Math.Sqrt(1 / (bAxis(0) ^ 2 + bAxis(2) ^ 2))
            xAxis(1) = 0
            xAxis(2) = bAxis(0) * Math.Sqrt(1 / (bAxis(0) ^ 2 + bAxis(2) ^ 2))
        Else
            xAxis(0) = 0
            xAxis(1) = -bAxis(2) * Math.Sqrt(1 / (1 - bAxis(0) ^ 2))
            xAxis(2) = bAxis(1) * Math.Sqrt(1 / (1 - bAxis(0) ^ 2))
        End If

        Dim yAxis As Vector3d = Cross(bAxis, xAxis)
        For i As Integer = 0 To 2
            trans(0, i) = xAxis(i)
            trans(1, i) = yAxis(i)
            trans(2, i) = bAxis(i)
        Next

        ' Maps into the axis frame, rotates, and maps back with the transpose, the inverse of an
        ' orthonormal matrix. For axis (0, 0, 1), xAxis = (0, -1, 0) and yAxis = (1, 0, 0), and
        ' rotating (1, 0, 0) by pi/2 gives (0, 1, 0).
        Return Matrix.Transpose(trans) * angleMatrix * trans * point

    End Function

    ''' <summary>
    ''' Determines the intersection of two line segments
    ''' </summary>
    ''' <param name="p0">Start of first line segment</param>
    ''' <param name="p1">End of first line segment</param>
    ''' <param name="p2">Start of second line segment</param>
    ''' <param name="p3">End of second line segment</param>
    ''' <param name="OnSegment">If nonzero, returns true only if the point lies within the segment, use 2 for Fuzz adjusting on segment, 1 for on Segment</param>
    ''' <param name="IntersectionPoint">Intersection point, returned by reference</param>
    ''' <param name="Fuzz">Amount to fudge the ends of the segment (Segment +/- Fuzz) for calculation of OnSegment = 2</param>
    ''' <returns>True if lines intersect, False otherwise</returns>
    Public Shared Function Intersection(ByVal p0 As Vector3d, _
                                        ByVal p1 As Vector3d, _
                                        ByVal p2 As Vector3d, _
                                        ByVal p3 As Vector3d, _
                                        Optional ByVal OnSegment As Integer = 0, _
                                        Optional ByRef IntersectionPoint As Vector3d = Nothing, _
                                        Optional ByVal Fuzz As Double = 0.000001) As Boolean

        ' d is the 2D cross product (p1 - p0) x (p3 - p2) from x and y only; zero means parallel
        ' lines or a zero-length segment, and IntersectionPoint is left unchanged.
        Dim d As Double = _
p1(0) * p3(1) - p1(0) * p2(1) - p0(0) * p3(1) + p0(0) * p2(1) _
- p3(0) * p1(1) + p3(0) * p0(1) + p2(0) * p1(1) - p2(0) * p0(1)

        If d = 0 Then Return False

        ' t runs along p0-p1 and s along p2-p3. For p0 = (0, 0), p1 = (2, 0), p2 = (1, -1), p3 =
        ' (1, 1): d = 4, t = s = 0.5, point (1, 0); z is interpolated along the first segment.
        Dim t As Double = (-p0(0) * p3(1) + p0(0) * p2(1) - p2(1) * p3(0) _
            + p3(0) * p0(1) - p2(0) * p0(1) + p2(0) * p3(1)) / d

        IntersectionPoint = p0 + t * (p1 - p0)

        ' Mode 0 tests the infinite lines, so any non-parallel pair returns True.
        If OnSegment = 0 Then Return True

        Dim s As Double = -(p1(1) * p0(0) - p2(0) * p1(1) + p2(0) * p0(1) - p1(0) * p0(1) _
            + p1(0) * p2(1) - p0(0) * p2(1)) / d

        ' Mode 1 accepts t and s in [0, 1] inclusive; mode 2 requires both strictly between Fuzz
        ' and 1 - Fuzz, so a hit within Fuzz of an end returns False, as does any other mode.
        If OnSegment = 1 And 0 <= t And t <= 1 And 0 <= s And s <= 1 Then Return True
        If OnSegment = 2 And Fuzz < t And Fuzz < 1 - t And Fuzz < s And Fuzz < 1 - s Then Return True

        Return False
    End Function

    Public Shared Function InterpolatedPoint(ByVal p0 As Vector3d, ByVal p1 As Vector3d, ByVal Factor As Double) As Vector3d
        ' Factor 0 gives p0, 1 gives p1, 0.5 the midpoint; values outside [0, 1] extrapolate.
        Return p0 + Factor * (p1 - p0)
    End Function

    Public Shared Function UnitVector(ByVal v As Vector3d) As Vector3d
        Dim w As New Vector3d
        Dim mag As Double = Magnitude(v)
        ' A zero vector comes back as a zero vector instead of dividing by zero.
        If mag > 0 Then
            For i As Integer = 0 To v.RowBound
                w(i) = v.lArray(i) / mag
            Next
        End If
        Return w
    End Function

End Class
