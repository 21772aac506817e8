''' <summary>
''' Axis-aligned box computed from geometry. The shared CalculateExtents overloads take the smallest
''' and largest X and Y over points, coordinate arrays, arcs, edge values or items exposing a
''' BoundingBox. They write the result through setValues as a corner plus a width and height. Each
''' overload either replaces the box or, with considerExistingBounds, only grows it around its
''' current edges. Envelope uses the growing form to merge other boxes into one.
''' </summary>
Public Class BoundingBox
    Inherits BoxAligned
    Public Function Clone() As BoundingBox
        Return New BoundingBox(lLocation.Clone, Me.Width, Me.Height)
    End Function
    Public Sub New()
    End Sub
    Public Sub New(ByVal location As Vector2d, ByVal width As Double, ByVal height As Double)
        MyBase.New(location, width, height)
    End Sub
    Public Sub New(ByVal points() As Vector2d)
        CalculateExtents(Me, points)
    End Sub
    Public Sub New(ByVal corner0 As Vector2d, ByVal corner1 As Vector2d)
        CalculateExtents(Me, {corner0, corner1})
    End Sub

    Public Shared Sub CalculateExtents(ByVal bb As BoundingBox, ByVal X() As Double, ByVal Y() As Double)
        CalculateExtents(bb, X, Y, False)
    End Sub
    ''' <summary>
    ''' Y is indexed with X's indices, so it needs at least as many entries as X. Without existing
    ''' bounds, the first point seeds all four edges. With no points at all the edges stay 0, and
    ''' the box becomes zero-sized at the origin.
    ''' </summary>
    Public Shared Sub CalculateExtents(ByVal bb As BoundingBox, ByVal X() As Double, ByVal Y() As Double, ByVal considerExistingBounds As Boolean)
        Dim left, bottom, right, top As Double
        If considerExistingBounds Then
            left = bb.left : bottom = bb.bottom : right = bb.right : top = bb.top
            For i As Integer = 0 To X.Length - 1
                If left > X(i) Then left = X(i)
                If right < X(i) Then right = X(i)
                If bottom > Y(i) Then bottom = Y(i)
                If top < Y(i) Then top = Y(i)
            Next
        Else
            For i As Integer = 0 To X.Length - 1
                If i = 0 Then
                    left = X(0) : bottom = Y(0) : right = X(0) : top = Y(0)
                Else
                    If left > X(i) Then left = X(i)
                    If right < X(i) Then right = X(i)
                    If bottom > Y(i) Then bottom = Y(i)
                    If top < Y(i) Then top = Y(i)
                End If
            Next
        End If
        ' setValues receives the minimum corner and the width and height; X {1, 4} with Y {2, -3}
        ' gives left 1, bottom -3, width 3, height 5.
        bb.setValues(left, bottom, right - left, top - bottom)
    End Sub
    Public Shared Sub CalculateExtents(ByVal bb As BoundingBox, ByVal ParamArray pointsLists() As IEnumerable(Of Vector2d))
        CalculateExtents(bb, False, pointsLists)
    End Sub
    ''' <summary>
    ''' The first point of the first non-empty list seeds the edges, whichever list it comes from.
    ''' With considerExistingBounds the current box is the start instead, so points can only push
    ''' its edges outward.
    ''' </summary>
    Public Shared Sub CalculateExtents(ByVal bb As BoundingBox, ByVal considerExistingBounds As Boolean, ByVal ParamArray pointsLists() As IEnumerable(Of Vector2d))
        Dim left, bottom, right, top As Double
        Dim first As Boolean = True
        If considerExistingBounds Then
            left = bb.left : bottom = bb.bottom : right = bb.right : top = bb.top
            first = False
        End If
        For Each points As IEnumerable(Of Vector2d) In pointsLists
            For Each p As Vector2d In points
                If first Then
                    ' p(0) is read as X and p(1) as Y.
                    left = p(0) : bottom = p(1) : right = p(0) : top = p(1)
                    first = False
                Else
                    If left > p(0) Then left = p(0)
                    If right < p(0) Then right = p(0)
                    If bottom > p(1) Then bottom = p(1)
                    If top < p(1) Then top = p(1)
                End If
            Next
        Next
        bb.setValues(left, bottom, right - left, top - bottom)
    End Sub
    Public Shared Sub CalculateExtents(ByVal bb As BoundingBox, ByVal ParamArray points() As Vector2d)
        CalculateExtents(bb, False, points)
    End Sub
    Public Shared Sub CalculateExtents(ByVal bb As BoundingBox, ByVal considerExistingBounds As Boolean, ByVal ParamArray points() As Vector2d)
        Dim left, bottom, right, top As Double
        Dim first As Boolean = True
        If considerExistingBounds Then
            left = bb.left : bottom = bb.bottom : right = bb.right : top = bb.top
            first = False
        End If
        For Each p As Vector2d In points
            If first Then
                left = p(0) : bottom = p(1) : right = p(0) : top = p(1)
                first = False
            Else
                If left > p(0) Then left = p(0)
                If right < p(0) Then right = p(0)
                If bottom > p(1) Then bottom = p(1)
                If top < p(1) Then top = p(1)
            End If
        Next
        bb.setValues(left, bottom, right - left, top - bottom)
    End Sub
    ''' <summary>
    ''' The arc's extent comes from the points Vector2d.GetQuadrants returns plus the arc's start
    ''' and end points, all passed to the point overload.
    ''' </summary>
    Public Shared Sub CalculateExtents(ByVal bb As BoundingBox, ByVal center As Vector2d, ByVal radius As Double, ByVal startAngle As Double, ByVal sweepAngle As Double, ByVal considerExistingBounds As Boolean)
        Dim bbox() As Vector2d = Vector2d.GetQuadrants(center, radius, startAngle, sweepAngle)
        Dim L As New List(Of Vector2d)(bbox)
        L.Add(Vector2d.GetArcStartPoint(center, radius, startAngle))
        L.Add(Vector2d.GetArcEndPoint(center, radius, startAngle, sweepAngle))
        BoundingBox.CalculateExtents(bb, considerExistingBounds, L.ToArray)
    End Sub
    ''' <summary>
    ''' With considerExistingBounds, each edge keeps whichever of the given and current values lies
    ''' further out, and setValues runs only if at least one edge grew. Example: a box spanning
    ''' 0..10 by 0..10, given left -5, bottom 2, right 8, top 12, becomes left -5, bottom 0, right
    ''' 10, top 12, so width 15 and height 12.
    ''' </summary>
    Public Shared Sub CalculateExtents(ByVal bb As BoundingBox, ByVal left As Double, ByVal bottom As Double, ByVal right As Double, ByVal top As Double, Optional ByVal considerExistingBounds As Boolean = False)
        If considerExistingBounds Then
            Dim change As Boolean
            If bb.left > left Then
                change = True
            Else : left = bb.left
            End If
            If bb.right < right Then
                change = True
            Else : right = bb.right
            End If
            If bb.bottom > bottom Then
                change = True
            Else : bottom = bb.bottom
            End If
            If bb.top < top Then
                change = True
            Else : top = bb.top
            End If
            If change Then bb.setValues(left, bottom, right - left, top - bottom)
            Return
        End If
        ' Without existing bounds the given edges replace the box, and the write is skipped when
        ' they already match exactly.
        If bb.left = left AndAlso bb.bottom = bottom AndAlso bb.right = right AndAlso bb.top = top Then
            Return
        End If
        bb.setValues(left, bottom, right - left, top - bottom)
    End Sub
    ''' <summary>
    ''' Each entry must be usable as IBoundingBox, and the edges of its box, not its points, are
    ''' merged. With existing bounds, the current edges are the starting values and the first item
    ''' is compared like the rest.
    ''' </summary>
    Public Shared Sub CalculateExtents(ByVal bb As BoundingBox, ByVal considerExistingBounds As Boolean, ByVal items As IEnumerable)
        Dim right, left, bottom, top As Double
        Dim first As Boolean = True
        If considerExistingBounds Then
            left = bb.Left
            bottom = bb.Bottom
            right = bb.Right
            top = bb.Top
        End If
        For Each i As IBoundingBox In items
            Dim b As BoundingBox = i.BoundingBox
            If first AndAlso Not considerExistingBounds Then
                left = b.left
                bottom = b.bottom
                right = b.right
                top = b.top
                first = False
            Else
                If left > b.left Then left = b.left
                If right < b.right Then right = b.right
                If bottom > b.bottom Then bottom = b.bottom
                If top < b.top Then top = b.top
            End If
        Next
        ' The merged edges go to the edge overload with the same flag, which skips the write when
        ' nothing would change.
        CalculateExtents(bb, left, bottom, right, top, considerExistingBounds)
    End Sub

    ''' <summary>
    ''' Grows destination to cover every box given; it never shrinks, and with no boxes it is left
    ''' as it is.
    ''' </summary>
    Public Shared Sub Envelope(ByVal destination As BoundingBox, ByVal ParamArray boxes() As BoundingBox)
        Dim left As Double = destination.Left
        Dim bottom As Double = destination.Bottom
        Dim right As Double = destination.Right
        Dim top As Double = destination.Top
        For Each b As BoundingBox In boxes
            If left > b.Left Then left = b.Left
            If right < b.Right Then right = b.Right
            If bottom > b.Bottom Then bottom = b.Bottom
            If top < b.Top Then top = b.Top
        Next
        CalculateExtents(destination, left, bottom, right, top, True)
    End Sub

End Class
