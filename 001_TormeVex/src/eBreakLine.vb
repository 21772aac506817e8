' Draws a break line: a polyline whose rendered shape adds a small zigzag at the middle of every
' straight or arc segment. The user's points stay in the inherited point list.
' UpdateConstrainedPolylineInternal turns them into a decorated point list, which the base class
' loads into its derived polyline. The zigzag size follows the entity list's annotation scale, so
' the entity listens to AnnotationScaleChanged while its handle is nonzero and rebuilds on each
' change. Flip moves the zigzag to the other side, and cBreakline copies it between entities.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports MainClassLibrary

Public Class eBreakLine : Inherits ePolylineSpecial

    Public Sub New(ByVal eLst As EntityList)
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cBreakline)))

    End Sub

    ''' <summary>
    ''' The decoration size is read from AnnotationScale, so a scale change rebuilds the derived
    ''' points first. The bounding box is then recalculated, because CalculateBoundingBox takes it
    ''' from those points.
    ''' </summary>
    Private Sub EntityList_AnnotationScaleChanged(sender As Object, e As System.EventArgs)
        UpdateConstrainedPolyline()
        EntityClass.CalculateBoundingBox(Me) 'bounding box may have changed

    End Sub

    ''' <summary>
    ''' Handle 0 means the entity has left its list, and the handler is removed from the old list
    ''' only if the old handle was nonzero. A nonzero handle adds the handler only when coming from
    ''' 0, so moving between two nonzero handles never subscribes twice.
    ''' </summary>
    Protected Overrides Sub OnHandleChanged(e As HandleChangedEventArgs)
        Select Case Handle
            Case 0
                If e.OldHandle Then RemoveHandler e.OldEntityList.AnnotationScaleChanged, AddressOf EntityList_AnnotationScaleChanged
            Case Else
                If e.OldHandle = 0 Then AddHandler EntityList.AnnotationScaleChanged, AddressOf EntityList_AnnotationScaleChanged
        End Select
        MyBase.OnHandleChanged(e)
    End Sub

    ''' <summary>
    ''' ps holds the user's points and is only read; points and arcGrips are outputs filled by
    ''' appending. Each segment adds its start point plus four zigzag points around its middle. The
    ''' first segment's start point is replaced by a cushion pushed back past the line start, and
    ''' after the last segment a cushion is added beyond the line end. The line's own end points
    ''' therefore appear only through those cushions.
    ''' </summary>
    Protected Overrides Sub UpdateConstrainedPolylineInternal(ByRef ps As ReadOnlyList(Of Vector2d), ByRef points As List(Of Vector2d), ByRef arcGrips As List(Of Vector2d))
        Dim d, l, Graphics As Double, p0, p1, p2 As Vector2d
        Dim arc As ArcData
        Dim r As Double = EntityList.AnnotationScale
        Dim f As Double = 1
        ' f = -1 swaps the side each zigzag tip leans to.
        If Flip Then f = -1

        For i = 0 To ps.Count - 2
            p0 = ps(i)
            p1 = ps(i + 1)
            ' An arc segment runs from p0 through arc vertex p1 to ps(i + 2), so an arc vertex
            ' must never be the last point.
            If IsArcVertex(p1) AndAlso Not GetArcData(p1).IsLine Then
                'curve case: could have pline vertex in center (end node of multi-sweep arc)
                arc = GetArcData(p1)
                ' Arc length, with its sign taken from the sweep direction.
                l = -arc.Radius * arc.SweepAngle
                d = Vector2d.Distance(p0, ps(i + 2))
                ' The straight-case fraction is scaled by chord over arc length, so the zigzag
                ' along the curve is sized as it would be on a chord of length d.
                Graphics = Math.Min(0.2, r / 20 / d) * Math.Abs(d / l)
                'limit and allow for case of sharp curve
                If i = 0 Then
                    points.Add(Vector2d.GetRotated(p0, arc.Center, -Graphics * arc.SweepAngle), False)

                Else
                    points.Add(p0.Clone, False)
                End If

                points.Add(Vector2d.GetRotated(p0, arc.Center, arc.SweepAngle * (0.25 - 0.5 * Graphics)), False)
                ' Arc grips lie between neighbouring output points; UpdateConstrainedPolyline
                ' later marks each one as an arc segment so these pieces are drawn curved.
                arcGrips.Add(points.Last, False)
                'first arc grip is closer to previous point

                points.Add(Vector2d.GetRotated(p0, arc.Center, arc.SweepAngle * (0.5 - Graphics)), False)
                p2 = Vector2d.GetRotated(p0, arc.Center, arc.SweepAngle * 0.5)
                Dim u = Vector2d.UnitVector(p2 - arc.Center)
                p2 = Vector2d.GetRotated(p0, arc.Center, arc.SweepAngle * (0.5 - Graphics / 2))
                ' u is the radial direction at the arc midpoint; the two zigzag tips move along it
                ' in opposite directions.
                points.Add(p2 - f * l * u * Graphics, False)
                p2 = Vector2d.GetRotated(p0, arc.Center, arc.SweepAngle * (0.5 + Graphics / 2))
                points.Add(p2 + f * l * u * Graphics, False)

                points.Add(Vector2d.GetRotated(p0, arc.Center, arc.SweepAngle * (0.5 + Graphics)), False)
                points.Add(Vector2d.GetRotated(p0, arc.Center, arc.SweepAngle * (0.75 + 0.5 * Graphics)), False)
                arcGrips.Add(points.Last, False)

                '2nd is closer to end

                If i = ps.Count - 3 Then
                    points.Add(Vector2d.GetRotated(ps(i + 2), arc.Center, Graphics * arc.SweepAngle), False)

                End If

                ' Changing the For variable skips ps(i + 1), which was the arc's middle vertex.
                i += 1 'skip pt1
            Else
                'straight case

                p2 = p1 - p0
                d = VectorBase.Magnitude(p2)
                ' A zero-length segment adds nothing, not even its start point.
                If d > 0 Then
                    Dim p22 As Vector2d = Vector2d.GetRotated90(p2, False)
                    ' Both the along and across offsets are Graphics times d, which is r/20 in
                    ' drawing units until the cap applies. With r = 1 and d = 10, Graphics = 0.005
                    ' and the tips sit 0.05 off the line. Once d < r/4, the 0.2 cap makes the tips
                    ' shrink with the segment.
                    Graphics = Math.Min(0.2, r / 20 / d)
                    '-relative to annotation scale so decoration drawn same with scale as with zoom
                    If i = 0 Then
                        points.Add(p0 - Graphics * p2, False)
                        'add cushion at start
                    Else
                        points.Add(p0.Clone, False)
                    End If


                    points.Add(p0 + p2 * (0.5 - Graphics), False)
                    ' p22 is perpendicular and has length d, so each tip sits Graphics*d across,
                    ' on opposite sides for the two tips.
                    points.Add(p0 + p2 * (0.5 - Graphics / 2) - f * p22 * Graphics, False)
                    points.Add(p0 + p2 * (0.5 + Graphics / 2) + f * p22 * Graphics, False)
                    points.Add(p0 + p2 * (0.5 + Graphics), False)

                    If i = ps.Count - 2 Then 'add cushion at end
                        points.Add(p1 + Graphics * p2, False)
                    End If

                End If
            End If
        Next
    End Sub

    Public Class cBreakline : Inherits ePolylineSpecial.cPolylineSpecial
        Implements IcAssignPartialHomogeneous
        ''' <summary>
        ''' Names of the properties this class adds for I/O.
        ''' </summary>
        Private Shared lIOPropertyNames As String() = {"Flip"}

        Public Sub New(ByVal cp As CadPanel)
            MyBase.New(cp, "Breakline")

        End Sub

        Public Overrides ReadOnly Property eType As Type
            Get
                Return GetType(eBreakLine)
            End Get
        End Property

        Protected Friend Overrides Sub Assign(source As eEntity, dest As eEntity)
            ' Flip is copied before the base Assign, whose cPolylineSpecial step rebuilds the
            ' derived points and so already sees the new value.
            AssignPartialHomogeneous(source, dest)
            MyBase.Assign(source, dest)
        End Sub

        Public Sub AssignPartialHomogeneous(source As eEntity, dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
            Dim ePlnTyp = CType(source, eBreakLine)
            Dim ePlnTo = CType(dest, eBreakLine)

            ' Sets the field directly, skipping the Flip setter's open check and rebuild.
            ePlnTo.lFlip = ePlnTyp.lFlip
        End Sub

        Public Overrides Function GetNew(eLst As EntityList) As eEntity
            Return New eBreakLine(eLst)
        End Function

        Public Overrides Sub Mirror(parent As IeEntity, child As IeEntity, point0 As Vector2d, point1 As Vector2d)
            MyBase.Mirror(parent, child, point0, point1)

        End Sub

        Public Overrides Sub Transform(e As IeEntity, tp As TransformProvider, inverse As Boolean, annoMetaScale As Double)
            MyBase.Transform(e, tp, inverse, annoMetaScale)

        End Sub

        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property

    End Class

    Private lFlip As Boolean
    Public Property Flip As Boolean
        Get
            Return lFlip
        End Get
        Set(value As Boolean)
            ' The entity must be open; setting the same value returns without a rebuild.
            If Not IsOpen Then Throw New Exception("Not Open for editing; use 'Open' method first.")
            If value = lFlip Then
                Exit Property
            End If

            lFlip = value
            UpdateConstrainedPolyline()

        End Set
    End Property

End Class
