' Holds the shared state of a search for the closed outline around internalPoint, plus the two
' helper classes the search walks with. Segment is one piece of a boundary between two
' intersection points, carrying its arc geometry and its distance to internalPoint. Stub is an
' ordered chain of segments, grown end to end until it loops back on itself. Points are compared
' by reference throughout, so every list and dictionary must hold the one shared Vector2d instance
' for each intersection. Cancel only raises a flag, which the long-running steps poll through
' CheckIfCanceled.
Imports System.Math
Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    ''' <summary>
    ''' Interval between message pumps in CheckIfCanceled; it does not end the search.
    ''' </summary>
    Private Const timeOutMilliseconds As Integer = 1000

    ''' <summary>
    ''' Input boundaries; FindBoundaryIntersections copies them into boundariesValid and never
    ''' changes this list.
    ''' </summary>
    Private boundariesIn As List(Of BoundarySegment)
    ''' <summary>
    ''' Each intersection point mapped to every valid boundary passing through it; pointsByBoundary
    ''' is its inverse, and the two must be edited together.
    ''' </summary>
    Private boundariesByPoint As New Dictionary(Of Vector2d, List(Of BoundarySegment))
    ''' <summary>
    ''' Working set of boundaries: lines lying on other lines are dropped, circles are replaced by
    ''' arcs, and boundaries with fewer than two points are removed.
    ''' </summary>
    Private boundariesValid As New List(Of BoundarySegment)
    Private cadPanel As CadPanel
    Private canceled As Boolean
    ''' <summary>
    ''' Circles left with fewer than two intersection points; they become standalone circle shapes.
    ''' </summary>
    Private circleIslands As New List(Of BoundarySegment)
    ''' <summary>
    ''' Candidate shape and chain drawn by CadPanel_DrawTemp while showWork is on.
    ''' </summary>
    Private cShp As eShape
    Private cStub As Stub
    Private eLst As EntityList
    ''' <summary>
    ''' Distance tolerance for treating two points as one and for the on-segment and on-arc tests.
    ''' </summary>
    Private fuzz As Double
    Private internalPoint As Vector2d
    ''' <summary>
    ''' Unique intersection points, each being the key instance used in boundariesByPoint.
    ''' </summary>
    Private points As New List(Of Vector2d)
    Private pointsByBoundary As New Dictionary(Of BoundarySegment, List(Of Vector2d))
    ''' <summary>
    ''' Unused segments, nearest to internalPoint first; CloseStubs seeds new chains from the head
    ''' and removes each segment it consumes.
    ''' </summary>
    Private segments As New List(Of Segment)
    ''' <summary>
    ''' Each point mapped to the segments that start or end there.
    ''' </summary>
    Private segmentsByPoint As New Dictionary(Of Vector2d, List(Of Segment))
    Private shapeEnts As New List(Of IeShape)
    Private showWork As Boolean
    Private stubsClosed As New List(Of Stub)
    Private stubsOpen As New List(Of Stub)
    ''' <summary>
    ''' Last time CheckIfCanceled pumped messages.
    ''' </summary>
    Private timeStarted As Date
    ''' <summary>
    ''' Intersections outside this box are ignored.
    ''' </summary>
    Private viewLimit As BoxAligned

    ''' <summary>
    ''' Only sets the flag; the running step stops at its next CheckIfCanceled poll.
    ''' </summary>
    Public Sub Cancel()
        canceled = True
    End Sub

End Class

Partial Public Class HatchBoundaryFinder

    ''' <summary>
    ''' Piece of one boundary from point0 to point1, where both ends are shared intersection
    ''' instances; arcs also carry center, radius and the angles of this piece, which may run
    ''' against the boundary's own direction.
    ''' </summary>
    Private Class Segment
        Implements IComparable(Of Segment)

        ''' <summary>
        ''' Returns the negation of the = test below: two segments differ unless they are the same
        ''' kind, join the same two point objects in either order and, for arcs, agree on sweep size
        ''' and on center within fuzz.
        ''' </summary>
        Public Shared Operator <>(seg0 As Segment, seg1 As Segment) As Boolean

            If seg0.bdy.SegmentType <> seg1.bdy.SegmentType Then
                Return True
            End If

            If seg0.bdy.SegmentType = BoundarySegment.TypeEnum.Line Then
                If seg0.point0 Is seg1.point0 AndAlso seg0.point1 Is seg1.point1 Then
                    'same
                ElseIf seg0.point1 Is seg1.point0 AndAlso seg0.point0 Is seg1.point1 Then
                    'same
                Else
                    Return True
                End If

                Return False
            Else
                If seg0.point0 Is seg1.point0 AndAlso seg0.point1 Is seg1.point1 Then
                    'same
                ElseIf seg0.point1 Is seg1.point0 AndAlso seg0.point0 Is seg1.point1 Then
                    'same
                Else
                    Return True
                End If
            End If

            'same

            If Abs(seg0.sweepAngle) = Abs(seg1.sweepAngle) Then
                ' Comparing sweep magnitudes ignores the direction of travel, so a copy from
                ' GetReversed can match its original.
                If Vector2d.Eq(seg0.center, seg1.center, seg0.hbf.fuzz) Then
                    Return False
                End If
            End If

            Return True

        End Operator


        ''' <summary>
        ''' Equal when both are the same kind and join the same two point objects in either order.
        ''' Arcs must also match in sweep size and, within fuzz, in center, because two different
        ''' arcs can join the same pair of points, e.g. sweeps of 1 and 2π−1 radians.
        ''' </summary>
        Public Shared Operator =(seg0 As Segment, seg1 As Segment) As Boolean

            If seg0.bdy.SegmentType <> seg1.bdy.SegmentType Then
                Return False
            End If

            If seg0.bdy.SegmentType = BoundarySegment.TypeEnum.Line Then
                If seg0.point0 Is seg1.point0 AndAlso seg0.point1 Is seg1.point1 Then
                    'same
                ElseIf seg0.point1 Is seg1.point0 AndAlso seg0.point0 Is seg1.point1 Then
                    'same
                Else
                    Return False
                End If

                Return True
            Else
                If seg0.point0 Is seg1.point0 AndAlso seg0.point1 Is seg1.point1 Then
                    'same
                ElseIf seg0.point1 Is seg1.point0 AndAlso seg0.point0 Is seg1.point1 Then
                    'same
                Else
                    Return False
                End If
            End If

            'same

            If Abs(seg0.sweepAngle) = Abs(seg1.sweepAngle) Then
                If Vector2d.Eq(seg0.center, seg1.center, seg0.hbf.fuzz) Then
                    Return True
                End If
            End If

            Return False

        End Operator


        Friend bdy As BoundarySegment
        Friend center As Vector2d
        ''' <summary>
        ''' Distance from internalPoint set by SetDistance; it is the only key CompareTo uses.
        ''' </summary>
        Friend dist As Double
        Private hbf As HatchBoundaryFinder
        Friend point0 As Vector2d
        Friend point1 As Vector2d
        Friend radius As Double
        ''' <summary>
        ''' Angle of point0 about center.
        ''' </summary>
        Friend startAngle As Double
        ''' <summary>
        ''' Signed angle from point0 to point1 along the boundary arc.
        ''' </summary>
        Friend sweepAngle As Double

        ''' <summary>
        ''' Orders by dist alone, so sorting puts the segments nearest internalPoint first.
        ''' </summary>
        Public Function CompareTo(ByVal other As Segment) As Integer Implements IComparable(Of Segment).CompareTo
            Return dist.CompareTo(other.dist)
        End Function


        ''' <summary>
        ''' New segment on the same boundary running from point1 to point0, used when a chain
        ''' arrives at a segment's point1; the constructor recomputes the arc angles, and dist is
        ''' left at zero.
        ''' </summary>
        Public Shared Function GetReversed(ByVal seg As Segment) As Segment
            Return New Segment(seg.hbf, seg.bdy, seg.point1, seg.point0)
        End Function


        Public Sub New(ByVal hbf As HatchBoundaryFinder, ByVal bdy As BoundarySegment,
                       ByVal point0 As Vector2d, ByVal point1 As Vector2d)
            Me.hbf = hbf
            Me.bdy = bdy
            Me.point0 = point0
            Me.point1 = point1
            ' Lines need nothing beyond the endpoints.
            If bdy.SegmentType <> BoundarySegment.TypeEnum.Arc Then Exit Sub
            center = bdy.Point0
            radius = bdy.Radius
            Dim v0 As Vector2d = point0 - center
            startAngle = Vector2d.Angle(v0)
            Dim cmp As New Vector2d.ArcPositionComparer(center, radius, bdy.StartAngle, bdy.SweepAngle)
            ' The flag passed to Angle is True when the boundary's sweep sign and the direction of
            ' travel agree, that is, forward along a positive sweep or backward along a negative
            ' one, so the measured angle runs along the boundary arc and not around the rest of
            ' the circle.
            sweepAngle = Vector2d.Angle(v0, point1 - center, (bdy.SweepAngle > 0) = (cmp.Compare(point1, point0) > 0))
        End Sub

        Public Overrides Function ToString() As String
            Return bdy.SegmentType.ToString & " " & point0.ToString & "->" & point1.ToString
        End Function

        ''' <summary>
        ''' Distance from internalPoint to the nearest point of the piece, falling back to the
        ''' piece's midpoint when the nearest point of its line lies outside it. Example: for a line
        ''' (0,0)-(10,0) and internalPoint (5,3), the foot (5,0) lies on the piece, giving 3; for
        ''' internalPoint (20,3) the foot (20,0) is off it, so the midpoint (5,0) gives about 15.30.
        ''' </summary>
        Public Shared Sub SetDistance(ByVal seg As Segment, ByVal hbf As HatchBoundaryFinder)

            Dim irPoint As Vector2d = Nothing

            If seg.bdy.SegmentType = BoundarySegment.TypeEnum.Line Then
                Dim d As Double = Vector2d.Distance(hbf.internalPoint, seg.point0, seg.point1,
                                                    OnSegmentOptionEnum.Extend, irPoint)
                If Vector2d.OnSegment(irPoint, seg.point0, seg.point1, hbf.fuzz) Then
                    seg.dist = d
                Else
                    seg.dist = Vector2d.Distance(hbf.internalPoint, Vector2d.InterpolatedPoint(seg.point0, seg.point1, 1 / 2))
                End If
            Else
                ' Arc case: the nearest point on the full circle counts only if it falls within
                ' this piece's angles; otherwise the distance is taken to point0 turned by half
                ' the sweep.
                Dim d As Double = Vector2d.Distance(hbf.internalPoint, seg.center, seg.radius, irPoint)
                If Vector2d.OnArc(irPoint, seg.center, seg.radius, seg.startAngle, seg.sweepAngle, False, Nothing, hbf.fuzz, 0.000001) Then
                    seg.dist = d
                Else
                    seg.dist = Vector2d.Distance(hbf.internalPoint, Vector2d.GetRotated(seg.point0, seg.center, seg.sweepAngle / 2))
                End If
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Chain of connected segments; points holds each segment's point0 in order, so the chain's
    ''' final end point is EndSeg.point1 and is not in points.
    ''' </summary>
    Private Class Stub
        Implements IEnumerable(Of Segment)

        Private lEndSeg As Segment
        Private hbf As HatchBoundaryFinder
        Private lIsClosed As Boolean
        Friend points As New List(Of Vector2d)
        Private segments As New List(Of Segment)

        Public ReadOnly Property Count() As Integer
            Get
                Return segments.Count
            End Get
        End Property

        Public ReadOnly Property EndSeg() As Segment
            Get
                Return lEndSeg
            End Get
        End Property

        Public ReadOnly Property IsClosed() As Boolean
            Get
                Return lIsClosed
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Segment
            Get
                Return segments(index)
            End Get
        End Property

        Public Sub Add(ByVal seg As Segment)
            points.Add(seg.point0)
            segments.Add(seg)
            lEndSeg = seg
        End Sub

        ''' <summary>
        ''' Copies the end segment and both lists but not lIsClosed; CloseStubs only clones chains
        ''' that are still open.
        ''' </summary>
        Public Function Clone() As Stub
            Dim ret As New Stub(hbf)
            ret.lEndSeg = lEndSeg
            ret.points = points.Clone
            ret.segments = segments.Clone
            Return ret
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Segment) Implements IEnumerable(Of Segment).GetEnumerator
            Return segments.GetEnumerator
        End Function

        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return segments.GetEnumerator
        End Function

        Public Sub New(ByVal hbf As HatchBoundaryFinder)
            Me.hbf = hbf
        End Sub

        Public Overrides Function ToString() As String
            Dim ret As String = ""
            For Each v As Vector2d In points
                ret &= v.ToString("0.0") & ", "
            Next
            ret &= EndSeg.point1.ToString("0.0")
            Return ret
        End Function

        ''' <summary>
        ''' Closes the chain when its end point reappears among its earlier start points, trimming
        ''' any lead-in before the loop. Example: points A, B, C, D with EndSeg D→B give ndx 1, so A
        ''' and A→B are dropped, leaving B→C→D→B. An end point that matches only the last start
        ''' point, a piece ending where it began, does not close the chain.
        ''' </summary>
        Public Function TryClose() As Boolean

            ' A chain of one segment cannot close.
            If points.Count < 2 Then Return False

            Dim ndx As Integer = points.IndexOf(EndSeg.point1)

            If ndx < 0 OrElse ndx >= points.Count - 1 Then
                Return False
            End If

            If ndx > 0 Then
                segments.RemoveRange(0, ndx)
                points.RemoveRange(0, ndx)
            End If

            lIsClosed = True

            ' The trimmed, closed chain is handed to AddStub with False.
            hbf.AddStub(Me, False)

            Return True

        End Function

    End Class

End Class
