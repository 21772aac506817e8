' Builds a cloud-style outline by replacing each straight or arc segment of the base polyline with
' a chain of small bumps, and writes the result into the constrained polyline. Amplitude sets the
' bump size and Flip sets which side the bumps face. Setting either one requires the entity to be
' open and calls UpdateConstrainedPolyline, which leads to the override here. The nested cCloud
' class supplies the type metadata and copies both fields on assign. It also toggles Flip whenever
' the geometry is mirrored.
Imports MainClassLibrary

Public Class eCloud

    Inherits ePolylineSpecial

#Region "Constructors"

    Public Sub New(eLst As EntityList)

        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cCloud)))
        ' Default amplitude; the bump length derived from it is later multiplied by the annotation
        ' scale.
        lAmplitude = 0.25

    End Sub

#End Region

#Region "ClassMembers"

    Public ReadOnly Property EntityClass As cCloud
        Get
            Return CType(MyBase.EntityClass, cCloud)
        End Get
    End Property

#End Region

#Region "CloudProperties"

    Private lAmplitude As Double

    ''' <summary>
    ''' Only values above 0 are accepted.
    ''' </summary>
    <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1, True)>
    Public Property Amplitude As Double
        Get
            Return lAmplitude
        End Get
        Set(value As Double)

            ' Edits are only allowed while the entity is open; the early exit below avoids
            ' regenerating the outline when the value is unchanged.
            If Not IsOpen Then Throw New Exception("Not Open for editing; use 'Open' method first.")
            If value = lAmplitude Then Exit Property
            lAmplitude = value
            UpdateConstrainedPolyline()

        End Set
    End Property

    Private lFlip As Boolean
    Public Property Flip As Boolean
        Get
            Return lFlip
        End Get
        Set(value As Boolean)

            ' Same open check as Amplitude; toggling Flip regenerates the outline with the bump
            ' offsets negated.
            If Not IsOpen Then Throw New Exception("Not Open for editing; use 'Open' method first.")
            If value = lFlip Then Exit Property
            lFlip = value
            UpdateConstrainedPolyline()

        End Set
    End Property

#End Region

#Region "Implementations"

    ''' <summary>
    ''' Walks each consecutive point pair of ps and appends the segment start, then alternates bump
    ''' apexes and division points; every apex is also added to arcGrips.
    ''' </summary>
    Protected Overrides Sub UpdateConstrainedPolylineInternal(ByRef ps As ReadOnlyList(Of Vector2d), _
                ByRef points As List(Of Vector2d), ByRef arcGrips As List(Of Vector2d))

        Dim A0, A1 As Double
        Dim ad As ArcData


        Dim alen, siglen As Double
        Dim q As Double
        Dim N As Integer
        Dim I, J As Integer
        Dim v As Vector2d

        ' Target bump length. It is raised to at least 1/200 of the bounding box diagonal so that
        ' a small amplitude on a large shape stays bounded; amplitude 0.25 at scale 100 gives 10,
        ' and a diagonal of 4000 raises it to 20.
        Dim max As Double = lAmplitude * EntityList.AnnotationScale * 0.4
        ' The bounding box is recalculated first so that lBoundingBox is current when it is read
        ' below.
        CType(EntityClass, ePolylineSpecial.cPolylineSpecial).CalculateBoundingBox(Me)

        max = Math.Max(max, CType(lBoundingBox, Box).Diagonal / 200) ' Dib op 200 als niet te groot

        Dim pt, pc As Vector2d, rr As Double

        Dim slen1 As Vector2d
        Dim siglen1 As Double = 1

        ' Negating the sign moves every apex offset to the opposite side of the path.
        If Flip Then siglen1 = -1

        For I = 0 To ps.Count - 2
            pt = ps(I)
            pc = ps(I + 1)
            If IsArcVertex(pc) AndAlso Not GetArcData(pc).IsLine Then
                ad = GetArcData(pc)
                ' The arc length sets the bump count; radius 10 with a sweep of pi/2 gives about
                ' 15.7, which with max 5 gives N = 3.
                alen = ad.Radius * Math.Abs(ad.SweepAngle)
                ' The offset sign follows the arc direction, so the apex side stays consistent for
                ' clockwise and counterclockwise arcs.
                siglen = -Math.Sign(ad.SweepAngle)
                N = CInt(alen / max)
                If N < 1 Then N = 1

                q = ad.SweepAngle / N

                A0 = 0
                ' A1 is the absolute angle at the middle of the first sub-arc; rr is half the
                ' sub-arc length and is used as the radial offset of the apex.
                A1 = ad.StartAngle + (q / 2)
                rr = (ad.Radius * Math.Abs(q)) / 2

                points.Add(pt.Clone, False)
                slen1 = New Vector2d(System.Math.Cos(A1) * siglen1 * siglen * rr, Math.Sin(A1) * siglen1 * siglen * rr)
                ' Apex = the start point rotated halfway through the sub-arc about the centre,
                ' pushed radially by rr.
                points.Add(Vector2d.GetRotated(pt, ad.Center, A0 + (q / 2)) + slen1, False)
                arcGrips.Add(points.Last, False)

                ' Each further sub-arc adds its division point on the arc and then its offset
                ' apex.
                For J = 1 To N - 1
                    A0 += q
                    A1 += q
                    slen1.SetValues(System.Math.Cos(A1) * siglen1 * siglen * rr, Math.Sin(A1) * siglen1 * siglen * rr)
                    points.Add(Vector2d.GetRotated(pt, ad.Center, A0), False)
                    points.Add(Vector2d.GetRotated(pt, ad.Center, A0 + (q / 2)) + slen1, False)
                    arcGrips.Add(points.Last, False)
                Next
                I += 1

            Else
                v = pc - pt
                alen = VectorBase.Magnitude(v)
                If alen <= 0 Then Continue For

                Vector2d.ConvertToUnitVector(v)
                ' The perpendicular of the unit direction gives the side direction for the apex
                ' offsets.
                slen1 = Vector2d.GetRotated90(v, False)

                ' The count is rounded to the nearest integer; length 47 with max 10 gives 5
                ' bumps, each 9.4 long with an apex offset of 4.7.
                N = CInt(((alen / max) + 0.5))
                v *= alen / N
                VectorBase.Scale(slen1, (siglen1 * VectorBase.Magnitude(v)) / (2))


                ' VStep accumulates the distance from pt to the next division point.
                Dim VStep As Vector2d = v.Clone


                points.Add(pt.Clone, False)
                points.Add(pt + (0.5 * VStep) + slen1, False)
                arcGrips.Add(points.Last, False)

                For J = 1 To N - 1
                    points.Add(pt + VStep, False)
                    points.Add(pt + VStep + (0.5 * v) + slen1, False)
                    arcGrips.Add(points.Last, False)
                    VectorBase.Add(VStep, v)
                Next
            End If
        Next I
        ' Each segment only adds its own start point, so the final point of ps closes the chain.
        points.Add(ps.Last.Clone, False)

    End Sub

#End Region

#Region " Class cCloud"

    Public Class cCloud

        Inherits ePolylineSpecial.cPolylineSpecial
        Implements IcAssignPartialHomogeneous

        Sub New(cp As CadPanel)
            MyBase.New(cp, "Cloud")
        End Sub

        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                Return New EntityEditorCloud(CadPanel)
            End Get
        End Property

        ''' <summary>
        ''' Property names used for reading and writing cloud entities.
        ''' </summary>
        Private Shared lIOPropertyNames As String() = {"Amplitude", "Flip"}
        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property

#Region "eEntity"

        Public Overrides ReadOnly Property eType As Type
            Get
                Return GetType(eCloud)
            End Get
        End Property

        Protected Friend Overrides Sub Assign(ByVal Source As eEntity, ByVal Dest As eEntity)

            ' Amplitude and Flip are copied directly into the fields, bypassing the setters' open
            ' check and regeneration, before the base assign runs.
            AssignPartialHomogeneous(Source, Dest)
            MyBase.Assign(Source, Dest)

        End Sub

        Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity
            Return New eCloud(eLst)
        End Function

        Public Overrides Sub Mirror(ByVal parent As IeEntity, ByVal child As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d)
            ' The mirrored child gets the opposite Flip of its parent.
            CType(child, eCloud).lFlip = Not CType(parent, eCloud).lFlip
            MyBase.Mirror(parent, child, point0, point1)
        End Sub

#End Region

#Region "IcAssignPartialHomogeneous"

        Public Sub AssignPartialHomogeneous(Source As eEntity, ByVal Dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous

            Dim S As eCloud = CType(Source, eCloud)
            Dim D As eCloud = CType(Dest, eCloud)

            D.lAmplitude = S.lAmplitude
            D.lFlip = S.lFlip
        End Sub

#End Region

#Region "Transform"

        Public Overrides Sub Transform(ByVal e As IeEntity, tp As TransformProvider, ByVal inverse As Boolean, annoMetaScale As Double)

            ' A mirroring transform reverses the path orientation, so Flip is toggled to keep the
            ' bump side relative to the shape.
            If tp.IsMirrored Then CType(e, eCloud).lFlip = Not CType(e, eCloud).lFlip
            MyBase.Transform(e, tp, inverse, annoMetaScale)

        End Sub

#End Region

    End Class

#End Region

End Class
