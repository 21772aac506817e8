' Represents a pipe drawn as a band along a polyline. The constrained polyline is a plain copy of
' the input points. Drawing strokes it with a wide compound pen whose outer tenths form two walls,
' then draws a perpendicular cap line at each end. The drawn width is Thickness times MetaScale;
' Transform scales MetaScale along with the geometry, and Assign copies it.
Imports MainClassLibrary

Public Class ePipe

    Inherits ePolylineSpecial

#Region "Constructors"

    Public Sub New(eLst As EntityList)

        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cPipe)))
        ' Starting thickness; the drawn width is this value multiplied by MetaScale.
        lThickness = 5


    End Sub
#End Region

#Region "ClassMembers"

    Public ReadOnly Property EntityClass As cPipe
        Get
            Return CType(MyBase.EntityClass, cPipe)
        End Get
    End Property

#End Region

#Region "PipeProperties"

    Private lMetaScale As Double = 1
    Public Property MetaScale As Double
        Get
            Return lMetaScale
        End Get
        Set(value As Double)

            ' Changing MetaScale requires an open entity and regenerates the constrained polyline.
            If Not IsOpen Then Throw New Exception("Not open for changes. Call 'Open' method first.")
            lMetaScale = value
            UpdateConstrainedPolyline()

        End Set
    End Property

#End Region

#Region "Implementations"

    ''' <summary>
    ''' Copies every input point unchanged; a copied arc vertex is the same object in both points
    ''' and arcGrips.
    ''' </summary>
    Protected Overrides Sub UpdateConstrainedPolylineInternal(ByRef ps As ReadOnlyList(Of Vector2d), _
            ByRef points As List(Of Vector2d), ByRef arcGrips As List(Of Vector2d))

        For I = 0 To ps.Count - 1
            Dim Pv As Vector2d = ps(I).Clone

            points.Add(Pv, False)
            If IsArcVertex(ps(I)) Then arcGrips.Add(Pv, False)

        Next
    End Sub

#End Region

#Region " Class cPipe"

    Public Class cPipe

        Inherits cPolylineSpecial

        Public Sub New(cp As CadPanel)
            MyBase.New(cp, "Pipe")
        End Sub


        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                Return New EntityEditorPipe(CadPanel)
            End Get
        End Property

#Region "eEntity"

        Public Overrides ReadOnly Property eType As Type
            Get
                Return GetType(ePipe)
            End Get
        End Property

        ''' <summary>
        ''' Property names used for reading and writing pipe entities.
        ''' </summary>
        Private Shared lIOPropertyNames As String() = {"MetaScale", "Thickness"}
        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property

        Protected Friend Overrides Sub Assign(ByVal Source As eEntity, ByVal Dest As eEntity)

            With CType(Dest, ePipe)
                ' MetaScale is copied into the field before the base class assigns the rest.
                .lMetaScale = CType(Source, ePipe).lMetaScale
            End With
            MyBase.Assign(Source, Dest)

        End Sub

        Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity
            Return New ePipe(eLst)
        End Function

#End Region

#Region "Draw"

        Public Overrides Sub DrawClassSpecific(ByVal e As IeEntity, ByVal args As DrawArgs)

            Dim Pp As ePipe = CType(e, ePipe)

            ' With no thickness, or fewer than two points, there is no band to draw, so the base
            ' drawing is used instead.
            If Pp.Thickness <= 0 OrElse Pp.PointCount <= 1 Then
                MyBase.DrawClassSpecific(e, args)
                Exit Sub
            End If

            If (args.Context And DrawContextEnum.Highlight) <> 0 Then
                Dim P4 As Pen = TormeVex.Layer.GetPen(Pp.Layer, TormeVex.Layer.PenTypeEnum.Default, args)
                ' Alpha is SpineOpacity / 10 * 255, so a SpineOpacity of 10 gives a fully opaque
                ' highlight spine.
                P4.Color = Color.FromArgb(CInt(ePolylineSpecial.SpineOpacity / 10 * 255), P4.Color)
                Dim Gp As New Drawing2D.GraphicsPath
                AddToPath(CType(e, eEntity), Gp, args.TransformPCS)
                args.Graphics.DrawPath(P4, Gp)
                Gp.Dispose()
            End If

            Dim Args1 As New DrawArgs(args)
            ' The pen is cloned so that width and compound changes do not alter the caller's
            ' LinePen.
            Dim P1 As Pen = CType(args.LinePen.Clone(), Pen)


            Args1.LinePen = P1
            Args1.LinePen.LineJoin = Drawing2D.LineJoin.Miter
            P1.Width = args.TransformPCS.ToPCS(Pp.Thickness * Pp.lMetaScale)
            P1.Color = args.LinePen.Color
            ' Two strokes, from 0 to 0.1 and from 0.9 to 1 of the width, form the walls; thickness
            ' 5 with MetaScale 2 gives a width of 10 and walls of 1 each.
            P1.CompoundArray = {0.0F, 0.1F, 0.9F, 1.0F}

            Pp.lConstrainedPolyline.EntityClass.DrawClassSpecific(Pp.lConstrainedPolyline, Args1)

            With Args1.LinePen
                ' The caps are drawn with a solid pen narrowed to a single wall's width.
                .Width = CSng(.Width * 0.1)
                .CompoundArray = {0.0F, 1.0F}
            End With

            DrawOutlineEndcap(Pp, True, Args1)
            DrawOutlineEndcap(Pp, False, Args1)
            P1.Dispose()

        End Sub

        ''' <summary>
        ''' Draws a line across the full pipe width at one end of the constrained polyline,
        ''' perpendicular to the path's direction there.
        ''' </summary>
        Private Sub DrawOutlineEndcap(ep As ePipe, atStart As Boolean, args As DrawArgs)

            If ep.lConstrainedPolyline.PointCount < 2 Then Exit Sub

            Dim p1, p2 As Vector2d
            Dim pt1, pt2 As PointF

            Dim lPs As ReadOnlyList(Of Vector2d) = ep.lConstrainedPolyline.Points
            If atStart Then
                p1 = lPs(0)
                p2 = lPs(1)
            Else
                p1 = lPs.Last
                p2 = lPs(lPs.Count - 2)
            End If

            Dim UV As Vector2d

            ' Next to an arc vertex, the tangent is the radius vector turned 90 degrees, with the
            ' turn direction chosen by the sweep sign and the end; otherwise the chord to the
            ' neighbour is used.
            If ep.IsArcVertex(p2) Then
                Dim ad As ArcData = ep.GetArcData(p2)
                If atStart Then
                    UV = Vector2d.GetRotated90(p1 - ad.Center, ad.SweepAngle < 0)
                Else
                    UV = Vector2d.GetRotated90(p1 - ad.Center, ad.SweepAngle > 0)
                End If
            Else
                UV = p2 - p1
            End If
            ' Turning the tangent gives the cross direction; it is normalised so that the
            ' half-width offsets below are exact.
            Vector2d.Rotate90(UV, False)

            Vector2d.ConvertToUnitVector(UV)

            pt1 = args.TransformPCS.ToPCS(p1 - (UV * ep.lMetaScale * ep.Thickness / 2))
            pt2 = args.TransformPCS.ToPCS(p1 + (UV * ep.lMetaScale * ep.Thickness / 2))

            args.Graphics.DrawLine(args.LinePen, pt1, pt2)

        End Sub
#End Region

#Region "Transform"

        Public Overrides Sub Transform(ByVal e As IeEntity, tp As TransformProvider, ByVal inverse As Boolean, annoMetaScale As Double)

            Dim Pe As ePipe = CType(e, ePipe)
            If inverse Then
                ' An inverse transform divides by the scale and a forward one multiplies, so the
                ' width scales with the geometry; a scale of 2 turns MetaScale 1 into 2.
                Pe.lMetaScale /= tp.Scale
            Else
                Pe.lMetaScale *= tp.Scale
            End If

            MyBase.Transform(e, tp, inverse, annoMetaScale)

        End Sub

#End Region

    End Class

#End Region

End Class
