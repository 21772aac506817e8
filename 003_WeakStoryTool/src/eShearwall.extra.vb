' Computes a shearwall's effective load-deformation backbone from its sheathing assembly, and lets
' shearwall entities be drawn, picked, snapped, offset and saved. UpdateStatusLocal checks
' geometry and perforation data, then derives the height factor lFactorDh, the perforation factor
' lFactorQperf and the overturning factor lFactorQot. It writes the scaled curve into Backbone and
' finally sets Status. The nested cShearwall class is the entity class the CAD framework calls for
' copying, extents, drawing, hit-testing, snapping and file IO. Its shared CalculateLayoutBoxes
' builds the rotated wall and label rectangles that DrawClassSpecific later converts to paper
' coordinates.
Imports TormeVex
Imports MainClassLibrary
Imports MainClassLibrary.ApplicationFramework

Partial Public Class eShearwall

    ''' <summary>
    ''' Recomputes validity, factors and the wall backbone. Every failure path logs a line and
    ''' clears IsValidComponent; most also jump to Done, so Status is set once at the end. All ten
    ''' backbone forces are cleared first, so a wall that fails any check carries zero force.
    ''' </summary>
    Protected Overrides Sub UpdateStatusLocal()

        Dim factorV As Double
        For i As Integer = 0 To 9
            Backbone.Force(i) = 0.0
        Next

        ' Lengths below 1e-6 in count as zero. The aspect ratio and the hold-down estimate further
        ' down divide by the length.
        If Length < 0.000001 Then
            ComponentBase.AddLogLine(Me, "Zero length.")

            IsValidComponent = False

            GoTo Done

        End If

        ' With no openings, the full-height sum is forced to the whole wall length in feet. sumLin
        ' then equals lLength, so the solid-wall perforation check below passes.
        If lSumOpenArea = 0.0 Then
            lSumFullHeight = lLength / 12.0
        End If
        ' Gravity per length is levels × psf × tributary feet, e.g. 2 × 20 × 4 = 160. Multiplying
        ' by length in inches over 12000 gives kips: a 120 in wall carries 160 × 10 / 1000 = 1.6
        ' kips.
        lGravityUnitLoad = lGravityLevels * lGravityAreaLoad * lGravityTribWidth
        lGravitylLoad = lGravityUnitLoad * lLength / 12000.0

        ' Unless overridden, height is re-read from the level's story height on every status
        ' update, so story-height changes flow through here.
        If Not lOverrideHeight Then lHeight = lLevel.StoryHeight
        lAspectRatio = Height / lLength

        ' Assembly checks run in order: missing, invalid, then a retrofit assembly on a wall
        ' flagged as removed during retrofit. Any of these skips the Else branch, so Backbone
        ' keeps its zeroed forces.
        If lSheathingAssembly Is Nothing Then

            ComponentBase.AddLogLine(Me, "No assembly assigned.")
            IsValidComponent = False
        ElseIf Not lSheathingAssembly.IsValid Then

            ComponentBase.AddLogLine(Me, "Invalid assembly.")
            IsValidComponent = False
        ElseIf (lSheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) > 0 AndAlso lIsRemovedDuringRetrofit Then

            ComponentBase.AddLogLine(Me, "Retrofit assembly assigned to wall removed during retrofit.")
            IsValidComponent = False
        Else
            If (lSheathingAssembly.AssemblyType And AssemblyTypeEnum.AbsoluteForceBackbone) <> 0 Then

                'note: we assume absolute backbone is stated for default full height wall; no need for scaling
                'and also there is no Qot factor for absolute force backbones
                factorV = 1.0
                lFactorDh = 1.0
            Else
                ' The height factor scales the assembly's Backbone(i) values for walls shorter
                ' than the level's maximum wall height, using the 0.7 power of the ratio. For
                ' example, 96 in against 120 in gives 0.8^0.7 ≈ 0.855. An exact match skips the
                ' power.
                If lHeight = lLevel.MaxWallHeight Then
                    lFactorDh = 1.0
                Else
                    lFactorDh = (lHeight / lLevel.MaxWallHeight) ^ 0.7
                End If

                ' Retrofit assemblies always use the computed overturning factor, so the hold-down
                ' check further down applies to them. The stored option is cleared as a side
                ' effect.
                If (lSheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) <> 0 Then
                    lUseSimplifiedQot = False
                End If

                ' Open area (ft²) and full-height length (ft) are brought to in² and in to match
                ' lLength and lHeight. The first check rejects data where openings plus
                ' full-height wall area exceed the gross area Lw·H by more than 1 in². The second
                ' requires, when there are no openings, that full-height length matches the wall
                ' length within half an inch.
                Dim sumAin2 As Double = lSumOpenArea * 144.0
                Dim sumLin As Double = lSumFullHeight * 12.0
                If sumAin2 + (sumLin - lLength) * lHeight > 1.0 Then

                    ComponentBase.AddLogLine(Me, "Invalid perforation data (sumA + sumL*H > Lw*H).")

                    IsValidComponent = False
                    GoTo Done
                ElseIf sumAin2 = 0.0 AndAlso Math.Abs(sumLin - lLength) > 0.5 Then

                    ComponentBase.AddLogLine(Me, "Invalid perforation data (sumA = 0, sumL < Lw).")
                    IsValidComponent = False
                    GoTo Done

                End If

                ' c = 1/(1 + A/(H·ΣL)). Example: 2880 in² of openings, H = 96 and ΣL = 120 give
                ' 1/(1 + 0.25) = 0.8, so Qperf = 0.92·0.8 − 0.72·0.64 + 0.8·0.512 ≈ 0.685. A solid
                ' wall has c = 1 and Qperf = 0.92 − 0.72 + 0.8 = 1.
                Dim c As Double = 1.0 / (1.0 + sumAin2 / lHeight / sumLin)
                lFactorQperf = 0.92 * c - 0.72 * c ^ 2 + 0.8 * c ^ 3
                ' factorV turns the assembly's force values into wall forces with the same
                ' length/12000 scaling the Vmax label uses for kips, reduced by Qperf.
                factorV = lLength * lFactorQperf / 12000
                If UseSimplifiedQot Then
                    ' The simplified overturning factor depends only on the number of gravity
                    ' levels above: 0 gives 0, 1 gives 0.75, 2 gives 0.8, 3 gives 0.85, and four
                    ' or more give 0.95.
                    Select Case lGravityLevels
                        Case 0
                            lFactorQot = 0.0
                        Case 1
                            lFactorQot = 0.75
                        Case 2
                            lFactorQot = 0.8
                        Case 3
                            lFactorQot = 0.85
                        Case Else
                            lFactorQot = 0.95
                    End Select
                Else
                    ' The peak scaled force over all backbone points serves as the design shear
                    ' for the overturning comparison.
                    Dim designUnitShear As Double = 0
                    For i As Integer = 0 To 9
                        designUnitShear = Math.Max(lSheathingAssembly.Backbone.Force(i) * factorV, designUnitShear)
                    Next

                    ' The overturning moment from shear (peak force × height) is compared with the
                    ' resisting moment from half the gravity load plus the hold-down in kips (lbs
                    ' / 1000), times the wall length. Qot = min(0.4(1 + 1.5·G/S), 1). G/S = 0.5
                    ' gives 0.7, G/S ≥ 1 reaches the cap of 1, and with no gravity or hold-down
                    ' Qot is 0.4.
                    Dim maxOTbyShear As Double = designUnitShear * lHeight
                    Dim maxOTbyGravity As Double = (lGravitylLoad / 2.0 + lHoldDownStrength / 1000.0) * lLength
                    lFactorQot = Math.Min(0.4 * (1.0 + 1.5 * maxOTbyGravity / maxOTbyShear), 1)
                    ' For retrofit assemblies any Qot below 1 is a hard failure. The logged demand
                    ' S/L − P/2 is the hold-down force that would make the resisting moment equal
                    ' the shear moment.
                    If (lSheathingAssembly.AssemblyType And AssemblyTypeEnum.Retrofit) > 0 AndAlso lFactorQot < 1 Then

                        Dim approximateHoldDown As Double = maxOTbyShear / lLength - lGravitylLoad / 2.0

                        ComponentBase.AddLogLine(Me, "Insufficient hold-down on retrofit wall; approximate HD demand = " & approximateHoldDown.ToString("0.0") & " kips.")
                        IsValidComponent = False
                        GoTo Done
                    End If
                End If

                ' Overturning is applied last, so factorV = length / 12000 × Qperf × Qot.
                factorV *= lFactorQot
            End If


            ' Absolute-force assemblies arrive here with both factors at 1 and are copied
            ' unchanged. Other assemblies get their Backbone(i) values scaled by lFactorDh and
            ' their forces by factorV.
            For i As Integer = 0 To 9
                Backbone(i) = lSheathingAssembly.Backbone(i) * lFactorDh
                Backbone.Force(i) = lSheathingAssembly.Backbone.Force(i) * factorV
            Next

            IsValidComponent = True

        End If
' Every path converges here. Status holds the text that the Status label later shows.
Done:
        If IsValidComponent Then
            IsValidComponent = True

            Status = "OK"

        Else
            Status = "Invalid"
        End If

    End Sub

#Region "cEntity and IOMethods"

    ''' <summary>
    ''' Entity class for shearwalls; the framework passes an eShearwall to each override. The PCS
    ''' fields are scratch values overwritten on every draw call.
    ''' </summary>
    Public Class cShearwall
        Inherits eEntity.cEntity
        Implements IcOffset

        Private lPCSPoint0 As Drawing.PointF
        Private lPCSPoint1 As Drawing.PointF
        Private lPCSAngle As Single
        Private lPCSBox As Drawing.RectangleF
        Private lPCSFont As Drawing.Font
        Private lPCSLocation As Drawing.PointF
        Private stringFormat As Drawing.StringFormat
        Friend textStyle As TormeVex.TextStyle

        ''' <summary>
        ''' Property names serialized for this class. The sheathing assembly is written separately,
        ''' by WriteClassSpecificData.
        ''' </summary>
        Friend Shared lIOPropertyNames As String() = {"GravityAreaLoad", "GravityLevels", "GravityTribWidth", "Height", "HoldDownStrength", "IsRemovedDuringRetrofit", "OverrideHeight", "SumFullHeight", "SumOpenArea", "Point0", "Point1", "UseSimplifiedQot"}

        Public Overrides ReadOnly Property DrawOrderPriority() As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Line
            End Get
        End Property

        Public Overrides ReadOnly Property eType() As Type
            Get
                Return GetType(eShearwall)
            End Get
        End Property

        ''' <summary>
        ''' Copies inputs and cached geometry from one wall to another. Validation is switched off
        ''' around each point copy, so the destination's Validating and Validated handlers do not
        ''' recompute orientation, length or boxes mid-copy. Midpoint, angle, orientation and boxes
        ''' are copied directly instead. Setting SheathingAssembly first rebinds the destination's
        ''' assembly handlers and may pin its length.
        ''' </summary>
        Protected Overrides Sub Assign(source As eEntity, dest As eEntity)
            Dim csw = DirectCast(source, eShearwall)
            Dim dsw = DirectCast(dest, eShearwall)

            dsw.SheathingAssembly = csw.lSheathingAssembly

            dsw.Point0.CausesValidation = False
            Vector2d.Assign(csw.Point0, dsw.Point0)
            dsw.Point0.CausesValidation = True

            dsw.Point1.CausesValidation = False
            Vector2d.Assign(csw.Point1, dsw.Point1)
            dsw.Point1.CausesValidation = True

            Vector2d.Assign(csw.lMidpoint, dsw.lMidpoint)
            dsw.lAngle = csw.lAngle
            Vector2d.Assign(csw.lOrientation, dsw.lOrientation)
            Box.Assign(csw.lLayoutBox, dsw.lLayoutBox)
            Box.Assign(csw.lTextLayoutBox0, dsw.lTextLayoutBox0)
            Box.Assign(csw.lTextLayoutBox1, dsw.lTextLayoutBox1)

            dsw.lLength = csw.lLength
            dsw.lGravityAreaLoad = csw.lGravityAreaLoad
            dsw.lGravityLevels = csw.lGravityLevels
            dsw.lGravitylLoad = csw.lGravitylLoad
            dsw.lGravityTribWidth = csw.lGravityTribWidth
            dsw.lHoldDownStrength = csw.lHoldDownStrength
            dsw.lIsRemovedDuringRetrofit = csw.lIsRemovedDuringRetrofit
            dsw.lSumFullHeight = csw.lSumFullHeight
            dsw.lSumOpenArea = csw.lSumOpenArea
            dsw.lOverrideHeight = csw.lOverrideHeight
            dsw.lHeight = csw.lHeight
            dsw.lUseSimplifiedQot = csw.lUseSimplifiedQot

        End Sub

        ''' <summary>
        ''' Extents come only from the two end points, so the drawn wall width and the labels lie
        ''' outside the bounding box.
        ''' </summary>
        Protected Overrides Sub CalculateBoundingBox(e As IeEntity)

            Dim sw = DirectCast(e, eShearwall)
            Dim extents As BoundingBox = sw.BoundingBox

            MainClassLibrary.BoundingBox.CalculateExtents(extents, {sw.Point0, sw.Point1})
        End Sub

        ''' <summary>
        ''' Builds the wall rectangle and the two label rectangles in drawing units. The wall box is
        ''' as long as the wall and as tall as the building wall width, or as the first GetMFDims
        ''' value for absolute-force assemblies. It is shifted half its height perpendicular to the
        ''' wall, so the wall line runs down its middle.
        ''' </summary>
        Public Shared Sub CalculateLayoutBoxes(e As eShearwall)

            Dim height As Double
            If e.SheathingAssembly IsNot Nothing AndAlso (e.SheathingAssembly.AssemblyType And AssemblyTypeEnum.AbsoluteForceBackbone) > 0 Then
                e.lSheathingAssembly.GetMFDims(height, 0.0)
            Else
                height = Units.Convert(e.Level.Building.WallWidth, Units.GetUnits("in"), e.CadPanel.LengthUnits)
            End If
            Dim length As Double = Units.Convert(e.Length, Units.GetUnits("in"), e.CadPanel.LengthUnits)
            e.LayoutBox.Height = height
            e.LayoutBox.Width = length

            Dim vp As Vector2d = Vector2d.GetRotated(e.Orientation, Math.PI / 2)
            Vector2d.Assign(e.Point0 - vp * height / 2, e.LayoutBox.Location)

            e.LayoutBox.Angle = e.Angle

            ' Label boxes are one font line high at the current annotation scale. Box 0 sits
            ' against the side of the wall box that the +90° rotation of the orientation points
            ' to; box 1 sits one line beyond the opposite side.
            Dim font As Drawing.Font = DirectCast(e.EntityClass, cShearwall).textStyle.GetFont(e.Layout.AnnotationScale)
            height = font.Height
            e.TextLayoutBox0.Width = length
            e.TextLayoutBox1.Width = length

            e.TextLayoutBox0.Height = height
            e.TextLayoutBox1.Height = height

            e.TextLayoutBox0.Angle = e.Angle
            e.TextLayoutBox1.Angle = e.Angle

            vp = Vector2d.GetRotated(e.Orientation, Math.PI / 2)
            Vector2d.Assign(e.Point0 + vp * e.LayoutBox.Height / 2, e.TextLayoutBox0.Location)
            Vector2d.Assign(e.Point0 - vp * (e.LayoutBox.Height / 2 + height), e.TextLayoutBox1.Location)

            ' Walls pointing leftward (x component below −0.1) have both label boxes turned 180°
            ' about the midpoint. This also swaps their sides and keeps the text from reading
            ' upside down.
            If e.Orientation(0) < -0.1 Then
                Box.Rotate(e.TextLayoutBox0, e.Midpoint, Math.PI)
                Box.Rotate(e.TextLayoutBox1, e.Midpoint, Math.PI)
            End If
        End Sub

        ''' <summary>
        ''' Draws one wall in paper coordinates. The graphics transform is rotated to the wall box's
        ''' paper angle so the box can be drawn axis-aligned, then reset before the end symbols and
        ''' before each label. With no assembly the box gets a gray fill; absolute-force assemblies
        ''' get an outline only; other assemblies use assembly colours. Selection makes that
        ''' assembly fill opaque and sets the pen width to 3.
        ''' </summary>
        Public Overrides Sub DrawClassSpecific(entity As IeEntity, args As DrawArgs)
            Dim e = DirectCast(entity, eShearwall)

            Using transform As New Drawing2D.Matrix
                lPCSFont = textStyle.GetFont(args.TransformPCS, e.Layout.AnnotationScale)
                args.TransformPCS.ToPCS(e.LayoutBox, lPCSBox, lPCSLocation, lPCSAngle)
                transform.RotateAt(lPCSAngle, lPCSLocation, Drawing2D.MatrixOrder.Prepend)
                args.Graphics.Transform = transform

                Dim pen As Drawing.Pen = args.LinePen
                Dim solidBrushAlpha As Byte = 150
                Dim fillColor As Drawing.Color = Drawing.Color.FromArgb(solidBrushAlpha, Drawing.Color.Gray)
                Dim solidBrush As New Drawing.SolidBrush(fillColor)
                If e.IsSelected Then
                    solidBrushAlpha = 255
                    pen.Width = 3
                End If
                If e.SheathingAssembly Is Nothing Then

                    args.Graphics.FillRectangle(solidBrush, lPCSBox.X, lPCSBox.Y, lPCSBox.Width, _
                        lPCSBox.Height)
                    args.Graphics.DrawRectangle(pen, lPCSBox.X, lPCSBox.Y, lPCSBox.Width, _
                        lPCSBox.Height)

                ElseIf (e.SheathingAssembly.AssemblyType And AssemblyTypeEnum.AbsoluteForceBackbone) <> 0 Then
                    pen.Color = Color1.GetColorSchemeColor(e.SheathingAssembly.ColorScheme, LuminescenceEnum.Medium, 150)
                    args.Graphics.DrawRectangle(pen, lPCSBox.X, lPCSBox.Y, lPCSBox.Width, _
                        lPCSBox.Height)
                Else

                    pen.Color = Color1.GetColorSchemeColor(e.SheathingAssembly.ColorScheme, LuminescenceEnum.Medium, 255)
                    solidBrush.Color = Color1.GetColorSchemeColor(e.SheathingAssembly.ColorScheme, LuminescenceEnum.Lighter, solidBrushAlpha)

                    args.Graphics.FillRectangle(solidBrush, lPCSBox.X, lPCSBox.Y, lPCSBox.Width, _
                        lPCSBox.Height)

                    args.Graphics.DrawRectangle(pen, lPCSBox.X, lPCSBox.Y, lPCSBox.Width, _
                        lPCSBox.Height)
                End If
                args.Graphics.ResetTransform()
                solidBrush.Dispose()

                Dim height, length As Double
                ' Absolute-force walls also get a one-drawing-unit-wide symbol at each end, drawn
                ' from each end point toward the other, with the GetMFDims values as depth and bar
                ' width.
                If e.SheathingAssembly IsNot Nothing AndAlso (e.SheathingAssembly.AssemblyType And AssemblyTypeEnum.AbsoluteForceBackbone) > 0 Then
                    pen.Color = Color1.GetColorSchemeColor(e.SheathingAssembly.ColorScheme, LuminescenceEnum.Light, 255)
                    pen.DashStyle = Drawing2D.DashStyle.Solid
                    pen.Width = args.TransformPCS.ToPCS(1.0)
                    e.lSheathingAssembly.GetMFDims(height, length)
                    DrawWF(args.Graphics, args.TransformPCS, pen, length, height, e.Point0, e.Point1)
                    DrawWF(args.Graphics, args.TransformPCS, pen, length, height, e.Point1, e.Point0)
                End If

                ' Labels are skipped when the annotation scale maps to less than 2 paper units.
                If args.TransformPCS.ToPCS(e.EntityList.AnnotationScale) < 2.0F Then Exit Sub

                ' Both labels are centred horizontally. The top label hugs the far edge of box 0
                ' and the bottom label the near edge of box 1; both are drawn with the pen's brush
                ' in the current pen colour.
                If lTopLabelType <> ShearwallLabelTypeEnum.None Then

                    transform.Reset()
                    args.TransformPCS.ToPCS(e.TextLayoutBox0, lPCSBox, lPCSLocation, lPCSAngle)
                    transform.RotateAt(lPCSAngle, lPCSLocation, Drawing2D.MatrixOrder.Prepend)
                    args.Graphics.Transform = transform

                    stringFormat.Alignment = Drawing.StringAlignment.Center
                    stringFormat.LineAlignment = Drawing.StringAlignment.Far

                    Using textBrush As Drawing.Brush = pen.Brush
                        args.Graphics.DrawString(GetLabel(e, lTopLabelType), lPCSFont, textBrush, lPCSBox, stringFormat)
                    End Using
                    args.Graphics.ResetTransform()

                End If

                ' Exiting here or above still disposes the transform, through the Using block.
                If lBotLabelType = ShearwallLabelTypeEnum.None Then Exit Sub

                transform.Reset()
                args.TransformPCS.ToPCS(e.TextLayoutBox1, lPCSBox, lPCSLocation, lPCSAngle)
                transform.RotateAt(lPCSAngle, lPCSLocation, Drawing2D.MatrixOrder.Prepend)
                args.Graphics.Transform = transform

                stringFormat.Alignment = Drawing.StringAlignment.Center
                stringFormat.LineAlignment = Drawing.StringAlignment.Near

                Using textBrush As Drawing.Brush = pen.Brush
                    args.Graphics.DrawString(GetLabel(e, lBotLabelType), lPCSFont, textBrush, lPCSBox, stringFormat)
                End Using
                args.Graphics.ResetTransform()
            End Using
        End Sub


        ''' <summary>
        ''' Draws three lines in model coordinates: a line of length d from basePoint toward
        ''' toPoint, and two bars of length bf centred on it and perpendicular at distances 0 and d.
        ''' The matrix rotates the local x axis onto the base-to-target direction and then moves the
        ''' origin to basePoint. Each local point pair is transformed and converted to paper points
        ''' before drawing.
        ''' </summary>
        Public Shared Sub DrawWF(g As Drawing.Graphics, t As ITransformPCS, pen As Drawing.Pen, d As Double, bf As Double, basePoint As Vector2d, toPoint As Vector2d)

            Dim m As Matrix = Matrix.Identity(2)

            Vector2d.Rotate(m, Vector2d.Angle(toPoint - basePoint))
            Vector2d.Translate(m, basePoint)
            Dim v0 As Vector2d() = New Vector2d(1) {}
            Dim v1 As Vector2d() = New Vector2d(1) {}
            Dim p0 As Drawing.PointF() = New Drawing.PointF(1) {}

            v0(0) = New Vector2d
            v0(1) = New Vector2d
            v1(0) = New Vector2d
            v1(1) = New Vector2d
            '
            v0(0).SetValues(0.0, 0)
            v0(1).SetValues(d, 0)
            Vector2d.Transform(v0, v1, m)
            p0 = t.ToPCS(v1)
            g.DrawLines(pen, p0)
            '
            v0(0).SetValues(0.0, -bf / 2.0)
            v0(1).SetValues(0.0, bf / 2.0)
            Vector2d.Transform(v0, v1, m)
            p0 = t.ToPCS(v1)
            g.DrawLines(pen, p0)
            '
            v0(0).SetValues(d, -bf / 2.0)
            v0(1).SetValues(d, bf / 2.0)
            Vector2d.Transform(v0, v1, m)
            p0 = t.ToPCS(v1)
            g.DrawLines(pen, p0)


        End Sub


        Public Overrides Function GetNew(eLst As EntityList) As eEntity
            Return New eShearwall(eLst)
        End Function

        ''' <summary>
        ''' Returns a clone moved perpendicular to the wall by distance, toward the picked point.
        ''' The direction runs from the foot of the point on the extended wall line to the point
        ''' itself. Edits to both points are bracketed by Open and Close on the clone.
        ''' </summary>
        Public Function GetOffsetClone(e As eEntity, point As Vector2d, distance As Double) As eEntity Implements IcOffset.GetOffsetClone
            If distance <= 0 Then Throw New Exception("distance must be > 0")

            Dim sw = DirectCast(e.Clone, eShearwall)
            Dim offsetvect As Vector2d = Vector2d.UnitVector(point - Vector2d.Nearest(point, sw.Point0, sw.Point1, OnSegmentOptionEnum.Extend)) * distance

            sw.Open()
            Vector2d.Add(offsetvect, sw.Point0)
            Vector2d.Add(offsetvect, sw.Point1)
            sw.Close()
            GetOffsetClone = sw
        End Function

#Region "Input"

        ''' <summary>
        ''' Each class instance keeps its own copy of the typographic format. NoWrap and NoClip are
        ''' set, LineLimit is toggled by Xor and trimming is off, so labels render on one line and
        ''' may extend past their boxes.
        ''' </summary>
        Public Sub New(cp As CadPanel)
            MyBase.New(cp, "Shearwall")
            stringFormat = CType(Drawing.StringFormat.GenericTypographic.Clone(), Drawing.StringFormat)
            stringFormat.FormatFlags = CType(stringFormat.FormatFlags Or Drawing.StringFormatFlags.NoWrap, Drawing.StringFormatFlags)
            stringFormat.FormatFlags = CType(stringFormat.FormatFlags Or Drawing.StringFormatFlags.NoClip, Drawing.StringFormatFlags)
            stringFormat.FormatFlags = CType(stringFormat.FormatFlags Xor Drawing.StringFormatFlags.LineLimit, Drawing.StringFormatFlags)
            stringFormat.Trimming = Drawing.StringTrimming.None
        End Sub


        ''' <summary>
        ''' Segment pick: true only when the wall and the pick segment, ends included, meet at a
        ''' single point within a tolerance of 1e-6.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, point0 As Vector2d, point1 As Vector2d) As Boolean

            Dim sw = DirectCast(e, eShearwall)
            Dim intersectionPoint As Vector2d = Nothing
            Return Vector2d.Intersection(sw.Point0, sw.Point1, OnSegmentOptionEnum.IncludingEnds, point0, point1, OnSegmentOptionEnum.IncludingEnds, intersectionPoint, 0.000001) = IntersectionResult.Point

        End Function

        ''' <summary>
        ''' Point pick: true when the point lies within radius of the wall segment.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, point As Vector2d, radius As Double) As Boolean

            Dim sw = DirectCast(e, eShearwall)
            If Vector2d.OnSegment(point, sw.Point0, sw.Point1, radius) Then Return True

            Return False

        End Function

        ''' <summary>
        ''' Window pick: passes both end points to Box.Contains, with crossing choosing the crossing
        ''' test.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, b As IBox, crossing As Boolean) As Boolean


            Dim sw = DirectCast(e, eShearwall)
            Return Box.Contains(b, crossing, {sw.Point0, sw.Point1})

        End Function

        ''' <summary>
        ''' Adds snap candidates for this wall and returns True. It returns the default False when
        ''' the wall is open for editing or the cursor is outside the pick radius of the segment. pc
        ''' receives the nearest point on the segment and is reused by Nearest and by the first
        ''' Intersection case.
        ''' </summary>
        Public Overrides Function Snap(e As IeEntity, sc As SnapConstraint) As Boolean
            If e.IsOpen Then Exit Function

            Dim sw = DirectCast(e, eShearwall)
            Dim pc As Vector2d = Nothing
            Dim p As Vector2d() = Nothing

            If Not Vector2d.OnSegment(sc.PointToConstrain, sw.Point0, sw.Point1, pc, sc.PickRadius) Then Exit Function

            For Each f As SnapFlagsEnum In sc.FlagsList
                Dim constrainedPoint As Vector2d = sc.PointToConstrain.Clone
                Select Case f

                    Case SnapFlagsEnum.EndPoint

                        Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, {sw.Point0, sw.Point1}), constrainedPoint)

                        sc.SnapSets.Add(New SnapSet(sc, f, constrainedPoint, sw))

                    Case SnapFlagsEnum.Nearest

                        Vector2d.Assign(pc, constrainedPoint)

                        sc.SnapSets.Add(New SnapSet(sc, f, constrainedPoint, sw))

                    Case SnapFlagsEnum.Midpoint

                        Vector2d.Assign(Vector2d.InterpolatedPoint(sw.Point0, sw.Point1, 0.5), constrainedPoint)

                        sc.SnapSets.Add(New SnapSet(sc, f, constrainedPoint, sw))

                    ' Perpendicular uses the foot of the base point on the extended wall line. A
                    ' base point already on that line gives no snap.
                    Case SnapFlagsEnum.Perpendicular
                        If sc.BasePoint IsNot Nothing Then

                            pc = Vector2d.Nearest(sc.BasePoint, sw.Point0, sw.Point1, OnSegmentOptionEnum.Extend)

                            If Vector2d.Eq(pc, sc.BasePoint, 0.0) Then Continue For
                            Vector2d.Assign(pc, constrainedPoint)

                            sc.SnapSets.Add(New SnapSet(sc, f, constrainedPoint, sw))
                        End If
                    ' With no first segment recorded, this wall is stored as that segment. Later
                    ' picks intersect its extended line with a stored circle, keeping the solution
                    ' closest to the cursor, or with a stored line.
                    Case SnapFlagsEnum.Intersection
                        Select Case sc.IntersectionArgs.SegmentType
                            Case IntersectionArgs.SegmentTypeEnum.None
                                sc.IntersectionArgs.SetLineArgs(sc, sw, pc, sw.Point0, sw.Point1, OnSegmentOptionEnum.Extend)
                            Case IntersectionArgs.SegmentTypeEnum.Circle
                                If Vector2d.Intersection(sw.Point0, sw.Point1, sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, OnSegmentOptionEnum.Extend, p, 0.000001) <> IntersectionResult.Point Then Continue For

                                Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, p), constrainedPoint)

                                sc.SnapSets.Add(New SnapSet(sc, f, constrainedPoint, sw))
                            Case IntersectionArgs.SegmentTypeEnum.Line
                                If Vector2d.Intersection(sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, sc.IntersectionArgs.OnSegmentOption, sw.Point0, sw.Point1, OnSegmentOptionEnum.Extend, pc, 0.000001) <> IntersectionResult.Point Then Continue For
                                Vector2d.Assign(pc, constrainedPoint)

                                sc.SnapSets.Add(New SnapSet(sc, f, constrainedPoint, sw))
                            Case Else

                        End Select

                End Select

            Next f

            Return True

        End Function

#End Region

#Region "Output"

        Protected Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property

        Protected Overrides Sub GetClassSpecificDependecies(e As IeEntity, ByRef dependencyList As DependencyList)

        End Sub

        ''' <summary>
        ''' Reads one line of the form "SheathingAssembly = name", as WriteClassSpecificData writes
        ''' it. The text after '=' is trimmed and looked up in the document's assembly collection; a
        ''' value containing "Nothing" leaves the wall without an assembly.
        ''' </summary>
        Protected Overrides Function ReadClassSpecificData(e As IeEntity, tr As IO1.Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errLog As String) As Boolean

            Dim sw = DirectCast(e, eShearwall)
            Dim lCadPanel = DirectCast(e.CadPanel, CadPanel)


            Dim line As String = CType(tr, IO.StreamReader).ReadLine()
            Dim words As String() = line.Split({"="c})
            Dim saName As String = words(1)
            If Not saName Like "*Nothing*" Then
                sw.SheathingAssembly = lCadPanel.Document.SheathingAssemblies(saName.Trim)
            End If
            Return True
        End Function


        ''' <summary>
        ''' Writes the counterpart line; an unassigned wall writes the literal Nothing.
        ''' </summary>
        Protected Overrides Sub WriteClassSpecificData(e As IeEntity, tw As IO.TextWriter, ioContext As IOContextEnum)
            Dim sw = DirectCast(e, eShearwall)
            If sw.SheathingAssembly Is Nothing Then
                tw.WriteLine("SheathingAssembly = Nothing")
            Else
                tw.WriteLine("SheathingAssembly = " & sw.SheathingAssembly.Name)
            End If
        End Sub

        Protected Overrides Sub PreTransform(transformType As eEntity.TransformTypeEnum, child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)
        End Sub

        Protected Overrides Sub PostTransform(transformType As eEntity.TransformTypeEnum, child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)

        End Sub

#End Region


    End Class

#End Region

End Class
