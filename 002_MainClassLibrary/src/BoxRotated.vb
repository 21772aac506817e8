''' <summary>
''' Models a rectangle anchored at its bottom-left corner and rotated about it, with the width
''' running along (cos, sin) of Angle and the height along (-sin, cos). Setting Angle rebuilds a
''' rotation matrix and its inverse, which the local/global transforms and the two-corner SetValues
''' use, so each constructor creates the matrices before setting Angle. OnChanged caches the
''' axis-aligned world bounds that Left, Right, Bottom and Top return, and FindExtents repeats that
''' arithmetic for any box.
''' </summary>
Public Class BoxRotated
    Inherits Box

    ' A box that can have any angle relative to the x-axis. The angle is ALWAYS the angle of the width vector.
    ' The width and the height define only the size (area).

    Public Overrides Property Angle As Double
        Get
            Return MyBase.Angle
        End Get
        Set(value As Double)

            ' Wraps the angle into [0, 2π) by whole turns, e.g. 7 becomes about 0.717 and -1 about
            ' 5.283.
            While value >= 2 * Math.PI
                value -= 2 * Math.PI
            End While
            While value < 0
                value += 2 * Math.PI
            End While

            ' lTransform must already exist because SetValues fills it in place; the inverse is
            ' recomputed so TransformToGlobal stays the reverse of TransformToLocal.
            Matrix.SetValues(lTransform, New Double() {Math.Cos(value), Math.Sin(value), -Math.Sin(value), Math.Cos(value)})
            lTransformInv = Matrix.Inverse(lTransform)
            MyBase.Angle = value

        End Set
    End Property

    ''' <summary>
    ''' Gives the cached lowest world y of the four corners, not an edge of the rotated box; the
    ''' other three properties give the remaining bounding-box limits.
    ''' </summary>
    Public Overrides ReadOnly Property Bottom() As Double
        Get
            Return lBottom
        End Get
    End Property

    Public Overrides ReadOnly Property Left() As Double
        Get
            Return lLeft
        End Get
    End Property

    Public Overrides ReadOnly Property Right() As Double
        Get
            Return lRight
        End Get
    End Property

    Public Overrides ReadOnly Property Top() As Double
        Get
            Return lTop
        End Get
    End Property

    Public Function Clone() As BoxRotated

        Return New BoxRotated(lLocation, lWidth, lHeight, Angle)

    End Function

    Public Overrides Function Clone1() As IBox

        Return New BoxRotated(lLocation, lWidth, lHeight, Angle)

    End Function

    ''' <summary>
    ''' Uses the same arithmetic as OnChanged but reads b directly, leaving its cache alone.
    ''' Example: location (0,0), width 2, height 1, angle π/2 gives corner x values 0, 0, -1, -1 and
    ''' y values 0, 2, 2, 1, so left -1, right 0, bottom 0, top 2.
    ''' </summary>
    Public Shared Sub FindExtents(ByVal b As BoxRotated, ByRef left As Double, ByRef right As Double, ByRef bottom As Double, ByRef top As Double)

        Dim ai As Double() ' temporary array

        Dim xRT, yRT As Double ' coordinates of the top-right corner from the local coordinate system
        ' This is the end of the width vector, the point GetBottomRight returns; the other corners
        ' add height times (-sin, cos).
        xRT = b.lLocation(0) + b.lWidth * Math.Cos(b.Angle)
        yRT = b.lLocation(1) + b.lWidth * Math.Sin(b.Angle)

        ai = {b.lLocation(0), xRT, xRT - b.lHeight * Math.Sin(b.Angle), b.lLocation(0) - b.lHeight * Math.Sin(b.Angle)}
        left = Math1.Min(ai)
        right = Math1.Max(ai)

        ai = {b.lLocation(1), yRT, yRT + b.lHeight * Math.Cos(b.Angle), b.lLocation(1) + b.lHeight * Math.Cos(b.Angle)}
        bottom = Math1.Min(ai)
        top = Math1.Max(ai)

    End Sub

    Public Overrides Function GetBottomRight() As Vector2d

        Return New Vector2d(lLocation(0) + lWidth * Math.Cos(Angle), lLocation(1) + lWidth * Math.Sin(Angle))

    End Function

    ''' <summary>
    ''' Adds half the width vector and half the height vector to the anchor corner.
    ''' </summary>
    Public Function GetCenter() As Vector2d

        ' Returns the location of the center of the box.

        Return New Vector2d(lLocation(0) + 0.5 * (lWidth * Math.Cos(Angle) - lHeight * Math.Sin(Angle)), lLocation(1) + 0.5 * (lWidth * Math.Sin(Angle) + lHeight * Math.Cos(Angle)))

    End Function

    ''' <summary>
    ''' Corners run bottom-left, bottom-right, top-right, top-left; when closed, the fifth entry is
    ''' the same Vector2d object as the first.
    ''' </summary>
    Public Overrides Function GetPoints(ByVal closed As Boolean) As Vector2d()

        Dim x, y As Double
        x = lLocation(0) + lWidth * Math.Cos(Angle)
        y = lLocation(1) + lWidth * Math.Sin(Angle)
        If closed Then
            Dim bl As Vector2d
            bl = lLocation.Clone
            Return {bl, _
                    New Vector2d(x, y), _
                    New Vector2d(x - lHeight * Math.Sin(Angle), y + lHeight * Math.Cos(Angle)), _
                    New Vector2d(lLocation(0) - lHeight * Math.Sin(Angle), lLocation(1) + lHeight * Math.Cos(Angle)), _
                    bl}
        Else
            Return {lLocation.Clone, _
                    New Vector2d(x, y), _
                    New Vector2d(x - lHeight * Math.Sin(Angle), y + lHeight * Math.Cos(Angle)), _
                    New Vector2d(lLocation(0) - lHeight * Math.Sin(Angle), lLocation(1) + lHeight * Math.Cos(Angle))}
        End If

    End Function

    Public Overrides Function GetTopLeft() As Vector2d

        Return New Vector2d(lLocation(0) - lHeight * Math.Sin(Angle), _
                            lLocation(1) + lHeight * Math.Cos(Angle))

    End Function

    Public Overrides Function GetTopRight() As Vector2d

        ' Returns the location of the top right corner of the box.

        Return New Vector2d(lLocation(0) + lWidth * Math.Cos(Angle) - lHeight * Math.Sin(Angle), _
                            lLocation(1) + lWidth * Math.Sin(Angle) + lHeight * Math.Cos(Angle))

    End Function

    Public Sub New()

        ' Both matrices hold identity values until Angle is set, since the Angle setter fills
        ' lTransform rather than creating it.
        lTransform = Matrix.ConvertFrom(1, 1, {1, 0, 0, 1})
        lTransformInv = Matrix.ConvertFrom(1, 1, {1, 0, 0, 1})
        lLocation = New Vector2d

    End Sub

    Public Sub New(ByVal location As Vector2d, ByVal width As Double, ByVal height As Double, ByVal angle As Double)
        MyBase.New(location, width, height)
        lTransform = Matrix.ConvertFrom(1, 1, {1, 0, 0, 1})
        lTransformInv = Matrix.ConvertFrom(1, 1, {1, 0, 0, 1})
        Me.Angle = angle
    End Sub

    Public Sub New(ByVal ba As BoxAligned, ByVal angle As Double)
        MyBase.New(ba.Location, ba.Width, ba.Height)
        lTransform = Matrix.ConvertFrom(1, 1, {1, 0, 0, 1})
        lTransformInv = Matrix.ConvertFrom(1, 1, {1, 0, 0, 1})
        Me.Angle = angle
    End Sub

    ''' <summary>
    ''' Bounds are refreshed before the base handler runs, so whatever it reaches already sees the
    ''' new values.
    ''' </summary>
    Protected Overrides Sub OnChanged(ByVal e As ObjectChangedEventArgs)

        Dim ai As Double() ' temporary array

        Dim xRT, yRT As Double ' coordinates of the top-right corner from the local coordinate system
        xRT = lLocation(0) + lWidth * Math.Cos(Angle)
        yRT = lLocation(1) + lWidth * Math.Sin(Angle)

        ai = {lLocation(0), xRT, xRT - lHeight * Math.Sin(Angle), lLocation(0) - lHeight * Math.Sin(Angle)}
        lLeft = Math1.Min(ai)
        lRight = Math1.Max(ai)

        ai = {lLocation(1), yRT, yRT + lHeight * Math.Cos(Angle), lLocation(1) + lHeight * Math.Cos(Angle)}
        lBottom = Math1.Min(ai)
        lTop = Math1.Max(ai)

        MyBase.OnChanged(e)

    End Sub

    Public Overloads Sub SetValues(ByVal left As Double, ByVal bottom As Double, ByVal width As Double, ByVal height As Double, ByVal angle As Double)

        SetValues(left, bottom, width, height)
        Me.Angle = angle

    End Sub

    Public Overloads Sub SetValues(ByVal botLeft As Vector2d, ByVal width As Double, ByVal height As Double, ByVal angle As Double)

        SetValues(botLeft, width, height)
        Me.Angle = angle

    End Sub

    ''' <summary>
    ''' Fits a box at the current angle with corner0 and corner1 as opposite corners: both are
    ''' rotated into the box's frame, bounded there, and the bottom-left is rotated back. Example:
    ''' angle π/2, corners (0,0) and (-1,2) map to (0,0) and (2,1), giving anchor (0,0), width 2,
    ''' height 1.
    ''' </summary>
    Public Overloads Sub SetValues(ByVal corner0 As Vector2d, ByVal corner1 As Vector2d)

        Dim v0, v1, hv As Vector2d
        Dim left, bottom, right, top As Double

        v0 = lTransform * corner0
        v1 = lTransform * corner1
        left = Math.Min(v0(0), v1(0))
        bottom = Math.Min(v0(1), v1(1))
        right = Math.Max(v0(0), v1(0))
        top = Math.Max(v0(1), v1(1))

        hv = lTransformInv * New Vector2d(left, bottom)
        SetValues(hv, right - left, top - bottom)

    End Sub

    ''' <summary>
    ''' Subtracts the anchor, then rotates so the width lies along x; the anchor maps to the origin
    ''' and GetBottomRight to (width, 0).
    ''' </summary>
    Public Overrides Function TransformToLocal(ByVal point As Vector2d) As Vector2d

        Return lTransform * (point - lLocation)

    End Function

    Public Overrides Function TransformToGlobal(ByVal localPoint As Vector2d) As Vector2d

        Return lTransformInv * localPoint + lLocation

    End Function

    Private Sub UpdateTransform()

    End Sub

    ''' <summary>
    ''' Rotation by -Angle (world to local) and its inverse; the world bounds cached by OnChanged.
    ''' </summary>
    Private lTransform, lTransformInv As Matrix
    ''' <summary>
    ''' Written only in OnChanged.
    ''' </summary>
    Private lBottom, lLeft, lRight, lTop As Double

End Class
