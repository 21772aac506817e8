' Base for polylines drawn as a decorated shape rather than as the user's points. Each instance
' owns a second ePolyline, the constrained polyline. UpdateConstrainedPolyline rebuilds it from
' the user's points through the subclass's UpdateConstrainedPolylineInternal whenever points,
' arcs, thickness, validation or transforms change. Open and close are mirrored onto it, and
' cPolylineSpecial passes bounding box, drawing, hit testing, snapping, boundaries and explode to
' it, so what is seen and picked is the decorated shape. The shared Convert functions build any of
' these types from a line or from arc data.
Imports System.Drawing.Drawing2D
Imports MainClassLibrary

Public MustInherit Class ePolylineSpecial : Inherits ePolyline
    '--does not support isprimitiveline

    Public Enum PolylineType
        Polyline
        Breakline
        Roughline
        Cloud
        Rebar
        Pipe
    End Enum

    ''' <summary>
    ''' Creates the target type and opens it, copies shared properties with AssignPartial, and adds
    ''' clones of the two end points before closing. A pipe whose copied thickness is 0 gets 5.
    ''' </summary>
    Public Shared Function Convert(ln As eLine, tp As PolylineType) As ePolyline

        Dim ret As ePolyline = Nothing
        Select Case tp
            Case PolylineType.Breakline
                ret = New eBreakLine(ln.EntityList)
            Case PolylineType.Cloud
                ret = New eCloud(ln.EntityList)
            Case PolylineType.Pipe
                ret = New ePipe(ln.EntityList)
            Case PolylineType.Polyline
                ret = New ePolyline(ln.EntityList)
            Case PolylineType.Rebar
                ret = New eRebar(ln.EntityList)
            Case PolylineType.Roughline
                ret = New eRoughLine(ln.EntityList)
        End Select
        ret.Open()
        AssignPartial(ln, ret)
        If tp = PolylineType.Pipe AndAlso ret.Thickness = 0 Then ret.Thickness = 5
        ret.AddPoint(ln.Point0.Clone)
        ret.AddPoint(ln.Point1.Clone)
        ret.Close()

        Return ret
    End Function

    ''' <summary>
    ''' Same steps as the line overload, but copies every vertex. For each source arc vertex, the
    ''' clone just added is passed to SetArcSegment so the arc carries over.
    ''' </summary>
    Public Shared Function Convert(e As IeArcData, tp As PolylineType) As ePolyline

        Dim ret As ePolyline = Nothing
        Select Case tp
            Case PolylineType.Breakline
                ret = New eBreakLine(e.EntityList)
            Case PolylineType.Cloud
                ret = New eCloud(e.EntityList)
            Case PolylineType.Pipe
                ret = New ePipe(e.EntityList)
            Case PolylineType.Polyline
                ret = New ePolyline(e.EntityList)
            Case PolylineType.Rebar
                ret = New eRebar(e.EntityList)
            Case PolylineType.Roughline
                ret = New eRoughLine(e.EntityList)
        End Select
        ret.Open()
        AssignPartial(e, ret)
        If tp = PolylineType.Pipe AndAlso ret.Thickness = 0 Then ret.Thickness = 5
        With e
            Dim p1 As Vector2d
            For i = 0 To .PointCount - 1
                p1 = .Points(i).Clone
                ret.AddPoint(p1)
                If .IsArcVertex(.Points(i)) Then
                    ret.EntityClass.SetArcSegment(ret, p1)

                End If
            Next

        End With

        ret.Close()
        Return ret

    End Function

    ''' <summary>
    ''' IsAssignableFrom also matches subclasses, so the specific types are tested first and
    ''' ePolyline last as the catch-all. For any other entity the function returns False and leaves
    ''' retType unchanged.
    ''' </summary>
    Public Shared Function GetConverToTypeFromEntity(e As eEntity, ByRef retType As PolylineType) As Boolean

        Dim typ = e.GetType

        If GetType(eBreakLine).IsAssignableFrom(typ) Then
            retType = PolylineType.Breakline
            Return True
        ElseIf GetType(eCloud).IsAssignableFrom(typ) Then
            retType = PolylineType.Cloud
            Return True
        ElseIf GetType(ePipe).IsAssignableFrom(typ) Then
            retType = PolylineType.Pipe
            Return True
        ElseIf GetType(eRebar).IsAssignableFrom(typ) Then
            retType = PolylineType.Rebar
            Return True
        ElseIf GetType(eRoughLine).IsAssignableFrom(typ) Then
            retType = PolylineType.Roughline
            Return True
        ElseIf GetType(ePolyline).IsAssignableFrom(typ) Then
            retType = PolylineType.Polyline
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Created in the constructor; the members below use it without null checks.
    ''' </summary>
    Protected lConstrainedPolyline As ePolyline

    Public ReadOnly Property ConstrainedPolyline As ePolyline
        Get
            Return lConstrainedPolyline
        End Get
    End Property

    Public Overrides Property Layer As Layer
        Get
            Return MyBase.Layer
        End Get
        Set(value As Layer)
            MyBase.Layer = value
            ' The constrained polyline is opened only if needed for the change and then returned
            ' to its prior state.
            Dim b = lConstrainedPolyline.IsOpen
            If Not b Then lConstrainedPolyline.Open()
            lConstrainedPolyline.Layer = value
            If Not b Then lConstrainedPolyline.Close()
        End Set
    End Property

    ''' <summary>
    ''' Opacity of the highlighted spine on a 0 to 10 scale. DrawClassSpecific maps it to alpha as
    ''' value/10*255, so the default 3 gives 76.5, which the implicit Integer conversion rounds to
    ''' 76.
    ''' </summary>
    Private Shared lSpineOpacity As Double = 3
    <NumericValidationAttributes(UseRangeEnum.Both, 0, 10)>
    Public Shared Property SpineOpacity As Double
        Get
            Return lSpineOpacity
        End Get
        Set(value As Double)
            lSpineOpacity = value
        End Set
    End Property

    Public Overrides Property Thickness As Double
        Get
            Return MyBase.Thickness
        End Get
        Set(value As Double)
            MyBase.Thickness = value
            ' Subclasses can return False from ThicknessAppliesToConstrainedPline to keep
            ' thickness off the derived shape and skip this rebuild.
            If ThicknessAppliesToConstrainedPline Then UpdateConstrainedPolyline()
        End Set
    End Property

    Protected Overrides Sub Item_Validated(ByVal sender As Object, ByVal e As ValidatingEventArgs)
        MyBase.Item_Validated(sender, e)
        ' Rebuilds after a point validates. PreTransform turns validation off so that a
        ' whole-entity transform does not rebuild once per point.
        UpdateConstrainedPolyline()

    End Sub

    Protected Sub New(ByVal eLst As EntityList, ByVal ci As eEntity.cEntity)
        MyBase.New(eLst, ci)
        ' Must exist before UpdateConstrainedPolyline, which opens it. That rebuild calls the
        ' subclass override before the subclass constructor body has run, so subclass fields are
        ' still at their defaults.
        lConstrainedPolyline = New ePolyline(eLst)
        UpdateConstrainedPolyline()

    End Sub

    Protected Overrides Sub OnArcDataChanged()
        MyBase.OnArcDataChanged()
        UpdateConstrainedPolyline()
    End Sub

    Protected Friend Overrides Sub OnClosing()
        ' Keeps the constrained polyline's open state in step with the owner: it is closed before
        ' the owner and opened before the owner's Opened handling.
        lConstrainedPolyline.Close()
        MyBase.OnClosing()
    End Sub

    Protected Overrides Sub OnOpened(e As EventArgs)
        lConstrainedPolyline.Open()
        MyBase.OnOpened(e)
    End Sub

    Protected Overrides Sub OnPointListChanged()
        MyBase.OnPointListChanged()
        UpdateConstrainedPolyline()
    End Sub

    Protected Overridable ReadOnly Property ThicknessAppliesToConstrainedPline As Boolean
        Get
            Return True
        End Get
    End Property

    Protected MustOverride Sub UpdateConstrainedPolylineInternal(ByRef ps As ReadOnlyList(Of Vector2d), ByRef points As List(Of Vector2d), ByRef arcGrips As List(Of Vector2d))

    ''' <summary>
    ''' With 0 or 1 points the derived shape is cleared. Otherwise the subclass fills fresh lists
    ''' from Points, which it receives as ps, while the local ps here is its output. The old points
    ''' are then cleared, the layer and, where it applies, the thickness are copied, the new points
    ''' are added, and each arc grip is marked as an arc segment. The original open state is
    ''' restored at the end.
    ''' </summary>
    Protected Sub UpdateConstrainedPolyline()
        Dim b = lConstrainedPolyline.IsOpen
        If Not b Then lConstrainedPolyline.Open()

        If PointCount <= 1 Then
            lConstrainedPolyline.ClearPoints()
        Else
            Dim arcGrips As New List(Of Vector2d)
            Dim ps As New List(Of Vector2d)
            UpdateConstrainedPolylineInternal(Points, ps, arcGrips)
            lConstrainedPolyline.ClearPoints()
            lConstrainedPolyline.Layer = lLayer
            If ThicknessAppliesToConstrainedPline Then lConstrainedPolyline.Thickness = lThickness
            lConstrainedPolyline.AddPointRange(ps)

            For Each p In arcGrips
                lConstrainedPolyline.EntityClass.SetArcSegment(lConstrainedPolyline, p)

            Next
        End If

        If Not b Then lConstrainedPolyline.Close()
    End Sub
    Public MustInherit Class cPolylineSpecial : Inherits cPolyline
        ''' <summary>
        ''' Empty array: this class adds no I/O property names.
        ''' </summary>
        Private Shared lIOPropertyNames(-1) As String

        Protected Friend Overrides Sub Assign(source As eEntity, dest As eEntity)
            MyBase.Assign(source, dest)
            ' Rebuilds after the copy so the destination's derived shape matches its new points.
            CType(dest, ePolylineSpecial).UpdateConstrainedPolyline()

        End Sub

        Protected Friend Overrides Sub CalculateBoundingBox(e As IeEntity)
            Dim ePln As ePolylineSpecial = CType(e, ePolylineSpecial)
            ' With two or more points the box comes from the derived shape, which includes the
            ' zigzags and the end cushions past the user's points.
            If ePln.PointCount > 1 Then
                ePln.lConstrainedPolyline.EntityClass.CalculateBoundingBox(ePln.lConstrainedPolyline)
                Box.Assign(ePln.lConstrainedPolyline.BoundingBox, ePln.lBoundingBox)
            Else
                MyBase.CalculateBoundingBox(e)
            End If

        End Sub

        Public Overrides Sub DrawClassSpecific(ByVal e As IeEntity, ByVal args As DrawArgs)
            Dim ePln = CType(e, ePolylineSpecial)


            If ePln.PointCount > 1 Then

                ' In the highlight context, the user's own path (the spine) is drawn first with
                ' the layer pen at reduced alpha. The derived shape is then drawn on top in every
                ' context.
                If (args.Context And DrawContextEnum.Highlight) Then

                    Dim pn As Pen = Layer.GetPen(ePln.Layer, Layer.PenTypeEnum.Default, args)
                    pn.Color = Color.FromArgb(ePolylineSpecial.lSpineOpacity / 10 * 255, pn.Color)

                    Using path As New GraphicsPath
                        AddToPath(e, path, args.TransformPCS)
                        args.Graphics.DrawPath(pn, path)
                    End Using

                End If
                CType(ePln.lConstrainedPolyline.EntityClass, cPolyline).DrawClassSpecific(ePln.lConstrainedPolyline, args)


            End If


        End Sub

        Public Overrides Function Explode(ByVal entity As eEntity, ByRef retEntities As List(Of eEntity)) As Boolean
            Dim ePln = CType(entity, ePolylineSpecial)
            ' Exploding yields only a copy of the derived shape; the user's points are not kept.
            retEntities.Add(ePln.lConstrainedPolyline.Clone, False)
            Return True
        End Function

        Public Overrides Function GetAllBoundaries(e As eEntity, sc As SelectionContext) As List(Of BoundarySegment)
            Dim ePln = CType(e, ePolylineSpecial)
            ' Boundaries come from the derived shape, not from the user's points.
            Return CType(ePln.lConstrainedPolyline.EntityClass, cPolyline).GetAllBoundaries(ePln.lConstrainedPolyline, sc)
        End Function

        ''' <summary>
        ''' Reverses PreTransform by turning validation on grip points back on after a whole-entity
        ''' transform. The shape is then rebuilt once for every transform type.
        ''' </summary>
        Protected Friend Overrides Sub PostTransform(transformType As eEntity.TransformTypeEnum, child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)
            MyBase.PostTransform(transformType, child, selectedParentGrips)
            If selectedParentGrips Is Nothing Then
                Select Case transformType
                    Case eEntity.TransformTypeEnum.Scale, TransformTypeEnum.Mirror, TransformTypeEnum.ByMatrix
                        For Each g In child.Grips
                            g.GrippedPoint.CausesValidation = True
                        Next
                    Case TransformTypeEnum.Rotate, TransformTypeEnum.Translate
                        For Each g In child.Grips
                            g.GrippedPoint.CausesValidation = True
                        Next
                    Case Else
                        Throw New Exception
                End Select
            End If

            CType(child, ePolylineSpecial).UpdateConstrainedPolyline()
        End Sub

        ''' <summary>
        ''' With no parent grips selected, the whole entity is being transformed, so validation on
        ''' each grip point is switched off and Item_Validated does not rebuild for every point. A
        ''' transform type other than the five listed throws.
        ''' </summary>
        Protected Friend Overrides Sub PreTransform(transformType As eEntity.TransformTypeEnum, child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)
            MyBase.PreTransform(transformType, child, selectedParentGrips)
            If selectedParentGrips Is Nothing Then
                Select Case transformType
                    Case eEntity.TransformTypeEnum.Scale, TransformTypeEnum.Mirror, TransformTypeEnum.ByMatrix
                        For Each g In child.Grips
                            g.GrippedPoint.CausesValidation = False
                        Next
                    Case TransformTypeEnum.Rotate, TransformTypeEnum.Translate
                        For Each g In child.Grips
                            g.GrippedPoint.CausesValidation = False
                        Next
                    Case Else
                        Throw New Exception
                End Select
            End If

        End Sub

        ''' <summary>
        ''' All three Selects overloads and Snap test the derived shape, so clicking a zigzag or
        ''' cushion picks the entity.
        ''' </summary>
        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point0 As Vector2d, ByVal point1 As Vector2d) As Boolean
            Dim ePln = CType(e, ePolylineSpecial)
            If ePln.lConstrainedPolyline.EntityClass.Selects(ePln.lConstrainedPolyline, point0, point1) Then Return True

            Return False
        End Function

        Public Overrides Function Selects(ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) As Boolean
            Dim ePln = CType(e, ePolylineSpecial)
            If ePln.lConstrainedPolyline.EntityClass.Selects(ePln.lConstrainedPolyline, point, radius) Then Return True

            Return False
        End Function

        Public Overrides Function Selects(ByVal e As IeEntity, ByVal b As IBox, ByVal crossing As Boolean) As Boolean
            Dim ePln = CType(e, ePolylineSpecial)
            If ePln.lConstrainedPolyline.EntityClass.Selects(ePln.lConstrainedPolyline, b, crossing) Then Return True

            Return False
        End Function

        Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
            Dim ePln = CType(e, ePolylineSpecial)
            If ePln.lConstrainedPolyline.EntityClass.Snap(ePln.lConstrainedPolyline, sc) Then Return True

            Return False
        End Function

        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property

        Public Sub New(ByVal cp As CadPanel, ByVal className As String)
            MyBase.New(cp, className)
        End Sub

    End Class

End Class
