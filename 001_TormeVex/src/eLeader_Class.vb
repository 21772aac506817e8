' Holds the class-level behavior shared by leaders in the nested cLeader. It lays out text into
' layout, fitted and per-row boxes, extends the line's bounding box with them, and draws a mask
' pass, the text and the arrowed line. Selection, snapping, trim, extend and arc-data queries
' combine the text boxes and landing segment with calls forwarded to the wrapped line's own class.
' Copying, transforms and file reading work on the wrapped line first and then set the text
' vectors with validation switched off, so the eLeader validating handlers do not reshape points
' mid-operation. Reading picks a format by file version and then derives landing length, text
' width and alignment from the restored points.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports MainClassLibrary
Imports MainClassLibrary.Vector2d

Partial Public Class eLeader
    Inherits eEntity

#Region "cLeader Inner Class"

    ''' <summary>
    ''' Each member receives the leader as an argument and casts it to eLeader; geometry of the line
    ''' itself is passed on to the wrapped line's class object.
    ''' </summary>
    Public Class cLeader
        Inherits eEntity.cEntity
        Implements IcAssignPartialHomogeneous
        Implements IcEditAnnotation
        Implements IcArcData
        Implements IcExtend
        Implements IcTrim
        Implements IcSpellCheck

        '
        ' Protected Class-scope Variables for geometry
        '

#Region "Protected Class-scope Variables - Geometry"

        Protected lPCSAngle As Single
        Protected lPCSBox As RectangleF

        '
        ' Protected Class-scope Variables for drawing in pcs
        '

        Protected lPCSFont As Font

        Protected lPCSLocation As PointF

#End Region 'Protected Class-scope Variables - Geometry


        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Annotation
            End Get
        End Property

#Region "Protected Class-scope Variables - Properties Access"

        Protected lIOPropertyNames() As String

        ''' <summary>
        ''' This order is the file format: WriteClassSpecificData joins these four with '|', and
        ''' ReadClassSpecificData_1_0_0_20 reads them back by index, taking TextLanding only when
        ''' the leader has a landing.
        ''' </summary>
        Private Shared ioProps As String() = {"Text", "TextAngle", "TextControl", "TextLanding"}

#End Region ' "Protected Class-scope Variables - Properties Access"


        Public Overrides ReadOnly Property DoubleClickTransactor As ItEditorByDoubleClick
            Get
                ' Looked up once by command name and cached for later double clicks.
                If lDoubleClickTransactor Is Nothing Then

                    lDoubleClickTransactor = CadPanel.GetCommandTransactor("EditAnnotation")

                End If

                Return lDoubleClickTransactor

            End Get

        End Property

        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                ' A new editor object is built on every access.
                Return New EntityEditorLeader(Me.CadPanel)
            End Get

        End Property


        Public Overrides ReadOnly Property eType() As System.Type
            Get
                Return GetType(eLeader)
            End Get

        End Property

        Public Overrides ReadOnly Property LayerForNewItem() As Layer

            Get
                ' New leaders go on the panel's layer named "Annotations".
                Return Me.CadPanel.LayerDictionary("Annotations")
            End Get

        End Property

        Protected Friend Overrides Sub Assign( _
            ByVal source As eEntity, ByVal dest As eEntity)

            Dim j As Integer

            Dim lSourceLeader As eLeader = DirectCast(source, eLeader)
            Dim lDestinationLeader As eLeader = DirectCast(dest, eLeader)

            ' The line style is copied first and a fresh line entity of the matching type is
            ' built, so the destination gets its own line object.
            lDestinationLeader.lLineStyle = lSourceLeader.lLineStyle

            Select Case lDestinationLeader.lLineStyle
                Case eLeader.LineStyleEnum.Polyline
                    lDestinationLeader.lineEntity = New ePolyline(lDestinationLeader.CadPanel.CurrentEntityList)

                Case eLeader.LineStyleEnum.Spline
                    lDestinationLeader.lineEntity = New eSpline(lDestinationLeader.CadPanel.CurrentEntityList)

            End Select

            ' The new line is opened and left open, as in the LineStyle setter, then filled
            ' through its own class's Assign.
            lDestinationLeader.lineEntity.Open()

            lDestinationLeader.lineEntity.Layer = lDestinationLeader.Layer
            lDestinationLeader.lineEntity.EntityUIState = lDestinationLeader.EntityUIState

            lDestinationLeader.lineEntity.EntityClass.Assign(lSourceLeader.lineEntity, lDestinationLeader.lineEntity)

            ' Creates fresh control vectors and grips for the copied points; their coordinates are
            ' overwritten from the source further down.
            lDestinationLeader.SetTextControlPoints()

            Box.Assign(lSourceLeader.lBoundingBox, lDestinationLeader.lBoundingBox)

            lDestinationLeader.lArrowStyle = lSourceLeader.lArrowStyle
            lDestinationLeader.lArrowScale = lSourceLeader.lArrowScale

            ' set this first because setting it to false hides the control and 
            ' anchor Points 

            If lDestinationLeader.HasText <> lSourceLeader.lHasText Then lDestinationLeader.HasText = lSourceLeader.lHasText

            ' HasText and HasLanding go through their setters, which rebuild control points and
            ' throw unless the destination is open.
            If lDestinationLeader.lHasLanding <> lSourceLeader.lHasLanding Then lDestinationLeader.HasLanding = lSourceLeader.lHasLanding

            ' Copied as raw fields, so the Alignment setter's recomputation of flip and text angle
            ' does not run; the angle is copied separately below.
            lDestinationLeader.flip = lSourceLeader.flip

            lDestinationLeader.lAlignment = lSourceLeader.lAlignment

            If lDestinationLeader.HasText Then
                '
                lDestinationLeader.lTextControl.CausesValidation = False
                ' Coordinates are copied into the destination's own vectors with validation off,
                ' so the control, anchor and landing handlers neither snap nor reject them.
                Vector2d.Assign(lSourceLeader.lTextControl, lDestinationLeader.lTextControl)
                lDestinationLeader.lTextControl.CausesValidation = True

                lDestinationLeader.lTextAnchor.CausesValidation = False
                Vector2d.Assign(lSourceLeader.lTextAnchor, lDestinationLeader.lTextAnchor)
                lDestinationLeader.lTextAnchor.CausesValidation = True

                If lDestinationLeader.lHasLanding Then
                    lDestinationLeader.lTextLanding.CausesValidation = False
                    Vector2d.Assign(lSourceLeader.lTextLanding, lDestinationLeader.lTextLanding)
                    lDestinationLeader.lTextLanding.CausesValidation = True

                End If


                lDestinationLeader.lLayoutBox.SetValues(lSourceLeader.lLayoutBox.Location, _
                    lSourceLeader.lLayoutBox.Width, _
                    lSourceLeader.lLayoutBox.Height, _
                    lSourceLeader.lLayoutBox.Angle)

                lDestinationLeader.lLayoutBoxFitted.SetValues(lSourceLeader.lLayoutBoxFitted.Location, _
                    lSourceLeader.lLayoutBoxFitted.Width, _
                    lSourceLeader.lLayoutBoxFitted.Height, _
                    lSourceLeader.lLayoutBoxFitted.Angle)

                ' Expects the source to have computed sub-boxes; each box is rebuilt with a cloned
                ' location so the two leaders do not share location vectors.
                ReDim lDestinationLeader.lSubBoxes(0 To lSourceLeader.lSubBoxes.Length - 1)

                For j = 0 To lDestinationLeader.lSubBoxes.Length - 1
                    lDestinationLeader.lSubBoxes(j) = New MainClassLibrary.BoxRotated(lSourceLeader.lSubBoxes(j).Location.Clone, _
                        lSourceLeader.lSubBoxes(j).Width, lSourceLeader.lSubBoxes(j).Height, _
                        lSourceLeader.lSubBoxes(j).Angle)
                Next

            End If


            lDestinationLeader.lText = lSourceLeader.lText

            lDestinationLeader.lMask = lSourceLeader.lMask

            ' Copies the renderer's settings, including the render mode, into the destination's
            ' renderer.
            MainClassLibrary.TextRenderer.Match(lSourceLeader.lTextRenderer, lDestinationLeader.lTextRenderer)

            lDestinationLeader.hasTag = lSourceLeader.hasTag

            lDestinationLeader.lTextStyle = lSourceLeader.lTextStyle

            lDestinationLeader.lTextWidth = lSourceLeader.lTextWidth

            lDestinationLeader.lTextAngle = lSourceLeader.lTextAngle

            lDestinationLeader.lLandingLength = lSourceLeader.lLandingLength

            Vector2d.Assign(lSourceLeader.lUnitVector, lDestinationLeader.lUnitVector)
            lDestinationLeader.lMetaScale = lSourceLeader.lMetaScale

            ' Re-expands <x>/<y> tags against the destination's first point and lays out again
            ' when text is shown.
            lDestinationLeader.UpdateTextInternal()

            '
        End Sub


#Region "cLeader AssignPartialHomogeneous"

        ''' <summary>
        ''' Assigns the style properties of the source leader to the destination leader
        ''' </summary>
        ''' <param name="source"></param>
        ''' <param name="dest"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub AssignPartialHomogeneous(ByVal source As eEntity, ByVal dest As eEntity)

            ' The destination is opened only if needed and closed again afterwards, since the
            ' setters used here need it open.
            Dim lDest As Boolean = dest.IsOpen
            If Not lDest Then dest.Open()
            Dim eSrc = DirectCast(source, eLeader)
            Dim eDest = DirectCast(dest, eLeader)

            eDest.TextStyle = eSrc.TextStyle
            ' LineStyle comes before Thickness because the Thickness setter casts lineEntity by
            ' the current style, which must already match the rebuilt line.
            eDest.LineStyle = eSrc.LineStyle
            eDest.Thickness = eSrc.Thickness
            eDest.ArrowStyle = eSrc.ArrowStyle
            eDest.ArrowScale = eSrc.ArrowScale
            eDest.RenderMode = eSrc.RenderMode
            ' Set only when different because the setter rebuilds control points and grips.
            If eDest.HasLanding <> eSrc.HasLanding Then eDest.HasLanding = eSrc.HasLanding


            If Not lDest Then dest.Close()

        End Sub

        Private Sub IcAssignPartialHomogeneous_AssignPartialHomogeneous(ByVal source As eEntity, ByVal dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
            Me.AssignPartialHomogeneous(source, dest)
        End Sub

#End Region ' cLeader AssignPartialHomogeneous

#Region "BoundingBox, LayoutBox & Drawing"

        '
        ' Public Class-scope Methods for geometry & bounding box calculation
        '

        Protected Friend Overrides Sub CalculateBoundingBox(ByVal e As IeEntity)

            ' Cast the Interface to the lower class for execution
            Dim lLeader As eLeader = DirectCast(e, eLeader)

            ' access the class of the lineEntity and call its recalculate method
            lLeader.lineEntity.EntityClass.CalculateBoundingBox(lLeader.lineEntity)

            ' Assign to the output the Bounding box of the lineEntity
            Box.Assign(DirectCast(lLeader.lineEntity, IBoundingBox).BoundingBox, _
                DirectCast(e, IBoundingBox).BoundingBox)

            ' Text extends the box with the corners of the fitted layout box, so the layout box
            ' has to be current first, as OnHandleChanged and TextStyle_Closed arrange.
            If lLeader.HasText Then
                MainClassLibrary.BoundingBox.CalculateExtents(lLeader.BoundingBox, True, lLeader.LayoutBoxFitted.GetPoints(False))

            End If

        End Sub

        Public Overridable Sub CalculateLayoutBox(ByVal le As eLeader)

            ' Without text nothing is recomputed, and the boxes and sub-boxes keep their previous
            ' values.
            If Not le.HasText Then Return ' return because there is nothing to do

            Dim subBoxes As MainClassLibrary.BoxRotated() ' represents the Rows of text
            ' Font size follows annotation scale times meta scale.
            Dim font As Font = le.TextStyle.GetFont(le.EntityList.AnnotationScale * le.lMetaScale)
            Dim boxPCS As RectangleF
            Dim transformMatrix As MainClassLibrary.Matrix
            Dim vector As Vector2d
            Dim rectBoxes As RectangleF() ' Represents the input for rendering in the PCS

            ' the layout of the text is calculated by the lTextRenderer
            Dim sizeF As SizeF = MainClassLibrary.TextRenderer.Layout(le.lTextRenderer, _
                le.CadPanel.Graphics, _
                font, _
                CSng(le.lTextWidth), _
                le.lAlignment, True, True)

            ' Layout wraps at TextWidth; from here on the size includes margins, so the fitted
            ' width can differ from TextWidth.
            sizeF = le.lTextRenderer.LayoutSizeWithMargin ' size to include margins   

            Dim flip As Single
            Dim pt As Vector2d
            Dim xPCS, x As Single

            ' left aligned text starts at the text location, right aligned text ends there
            If le.Alignment.H = HorizontalAlignmentEnum.Left Then
                xPCS = CSng(le.TextLocation(0))
                x = CSng(le.TextLocation(0))
                flip = 1
            Else
                ' With anchor x 10, TextWidth 5, fitted width 4 and landing 1, right alignment
                ' gives xPCS = 10 - 5 - 1 = 4 and x = 10 - 4 - 1 = 5, while left alignment gives
                ' 11 for both.
                xPCS = CSng(le.TextLocation(0) - le.TextWidth)
                x = CSng(le.TextLocation(0) - sizeF.Width)
                flip = -1
            End If

            If le.HasLanding Then
                xPCS = CSng(xPCS + flip * le.LandingLength)
                x = CSng(x + flip * le.LandingLength)
            End If


            ' The lower edge is anchor y minus the layout height plus the first line's ascent
            ' minus 0.3 font sizes: anchor y 0, height 3, ascent 0.8 and font size 1 give -2.5.
            Dim yPCS As Single = CSng(le.TextLocation(1) - sizeF.Height + le.lTextRenderer.LineAscent(0) - 0.3 * font.Size)
            vector = New MainClassLibrary.Vector2d(xPCS, yPCS)
            ' Corners are placed unrotated first and then turned about the anchor by the text
            ' angle, so the text pivots around its anchor.
            Vector2d.Rotate(vector, le.TextLocation, le.TextAngle) ' The origin of rotation is the location of the text
            le.lLayoutBox.SetValues(vector, le.TextWidth, sizeF.Height, le.TextAngle) ' set the new values

            vector.SetValues(x, yPCS)
            ' Rotate the bounding box of the fitted text
            Vector2d.Rotate(vector, le.TextLocation, le.TextAngle)
            'Set the new values of the bounding box fitted
            le.lLayoutBoxFitted.SetValues(vector, sizeF.Width, sizeF.Height, le.TextAngle)

            ' Calculate the sub boxes of the text lines

            boxPCS = New RectangleF(New PointF(), sizeF)

            ' Row areas are measured inside a box at the origin, in the text's own unrotated
            ' space.
            rectBoxes = MainClassLibrary.TextRenderer.GetLineAreas(le.lTextRenderer, Me.CadPanel.Graphics, boxPCS)
            pt = New Vector2d()
            ' transformation from the text box to the WCS
            transformMatrix = MainClassLibrary.Matrix.Identity(2)
            Vector2d.Rotate(transformMatrix, le.TextAngle)
            Vector2d.Translate(transformMatrix, le.LayoutBoxFitted.Location)


            ReDim subBoxes(0 To rectBoxes.Length - 1)
            For k = 0 To rectBoxes.Length - 1
                ' RectangleF y grows downward, so Height - Bottom gives each row's lower edge
                ' measured up from the box bottom: height 10 and a row bottom of 4 give y 6.
                pt.SetValues(rectBoxes(k).X, le.LayoutBoxFitted.Height - rectBoxes(k).Bottom)

                ' Each row offset is rotated by the text angle and moved to the fitted box
                ' location.
                subBoxes(k) = New MainClassLibrary.BoxRotated(transformMatrix * pt, rectBoxes(k).Width, rectBoxes(k).Height, le.TextAngle)
            Next

            le.lSubBoxes = subBoxes


        End Sub

        Public Overrides Sub DrawClassSpecific( _
            ByVal e As IeEntity, ByVal args As DrawArgs)

            Dim lE As eLeader = DirectCast(e, eLeader)

            ' Both line passes need at least two points because the arrow uses points 0 and 1; the
            ' mask pass runs before the text so the text is drawn over it.
            If lE.Points.Count > 1 AndAlso lE.lMask Then DrawLineAndArrow(DirectCast(e, eLeader), args, True)

            ' Text is hidden while it is being edited in place.
            If lE.HasText AndAlso Not lE.IsEditing Then
                TormeVex.TextStyle.DrawText(e, args, lE.lAlignment)
            End If

            ' The visible line and arrow are drawn last, on top of the text.
            If lE.Points.Count > 1 Then DrawLineAndArrow(DirectCast(e, eLeader), args, False)

        End Sub

        Protected Sub DrawLineAndArrow(ByVal le As eLeader, ByVal args As DrawArgs, ByVal mask As Boolean)

            ' The pen is never thinner than the line thickness converted with ToPCS.
            TormeVex.Layer.SetPenWidth(args.LinePen, Math.Max(args.LinePen.Width, args.TransformPCS.ToPCS(le.Thickness)))

            Dim arrowPoint, lastPoint As Vector2d
            Dim arrowHeadLength As Double
            Dim pen As Pen
            Dim brush As SolidBrush
            Dim arrowScale As Double

            If mask Then
                ' Mask pen and brush come from DrawArgs and are not disposed here; only the clones
                ' made in the other branch are disposed at the end.
                pen = DrawArgs.GetMaskPen(le.CadPanel, args)
                brush = DrawArgs.GetMaskBrush(le.CadPanel, args)

            Else
                pen = DirectCast(args.LinePen.Clone, Pen)
                brush = DirectCast(args.FillBrush.Clone, SolidBrush)

            End If

            ' the arrow point is the first point of the leader line
            Dim pnts As ReadOnlyList(Of Vector2d) = le.Points
            ' lastPoint starts at the second point and moves to where a circle of radius
            ' arrowHeadLength around the first point meets the line, giving the base of the arrow
            ' head.
            lastPoint = pnts(1)
            arrowPoint = pnts(0)

            arrowScale = Me.CadPanel.AnnotationStyle.GetArrowScale(le.EntityList.AnnotationScale * le.lMetaScale, le.ArrowScale)

            arrowHeadLength = AnnotationStyle.GetArrowHeadLength(le.ArrowStyle, arrowScale)

            Dim gPath As New System.Drawing.Drawing2D.GraphicsPath

            If le.LineStyle = LineStyleEnum.Polyline Then
                ' reset lastPoint to the intersection of the line with the arrow head
                Dim ple As ePolyline = DirectCast(le.lineEntity, ePolyline)
                Dim eClass As ePolyline.cPolyline = ple.EntityClass

                Dim arcData As ArcData = Nothing
                Dim intersectionPoints() As Vector2d = Nothing

                ' Every segment is tested and a later hit overwrites an earlier one, so the last
                ' intersection along the line is used.
                For i As Integer = 0 To pnts.Count - 2

                    If eClass.CheckForArcDataAtNextPoint(ple, pnts(i), arcData) Then

                        If Vector2d. _
                            Intersection(arrowPoint, arrowHeadLength, _
                                arcData.Center, arcData.Radius, arcData.StartAngle, arcData.SweepAngle, _
                                OnSegmentOptionEnum.IncludingEnds, intersectionPoints) = IntersectionResult.Point Then

                            lastPoint = intersectionPoints(0)
                        End If
                        ' After an arc test the loop skips one extra index; assigning the loop
                        ' variable inside a VB For loop does change the next iteration.
                        i += 1

                    Else

                        If Vector2d.Intersection _
                            (pnts(i), pnts(i + 1), arrowPoint, arrowHeadLength, _
                                OnSegmentOptionEnum.IncludingEnds, intersectionPoints) = IntersectionResult.Point Then
                            ' Example: arrow point (0, 0), head length 2 and a straight segment to
                            ' (5, 0) give a hit at (2, 0), so the head spans (2, 0) to (0, 0).
                            lastPoint = intersectionPoints(0)
                        End If
                    End If

                Next

            ElseIf le.LineStyle = LineStyleEnum.Spline Then
                Dim sple As eSpline = DirectCast(le.lineEntity, eSpline)
                ' Splines are tested segment by segment over their FencePoints.
                Dim lfps As ReadOnlyList(Of Vector2d) = sple.FencePoints
                Dim ips() As Vector2d = Nothing

                For i As Integer = 0 To lfps.Count - 2

                    If Vector2d.Intersection _
                            (lfps(i), lfps(i + 1), arrowPoint, arrowHeadLength, _
                                OnSegmentOptionEnum.IncludingEnds, ips) = IntersectionResult.Point Then
                        lastPoint = ips(0)
                    End If

                Next

            End If

            Dim savedState As GraphicsState = Nothing

            ' For closed heads the head outline is clipped out so the line stroke does not show
            ' through it; the graphics state is saved so the clip can be undone.
            If AnnotationStyle.AddToPathIfClosed(gPath, args.TransformPCS, le.ArrowStyle, arrowScale, lastPoint, arrowPoint) Then
                ' exclude the closed arrow head from the drawing area of the line

                savedState = args.Graphics.Save()

                args.Graphics.SetClip(gPath, CombineMode.Exclude)

            End If

            ' draw the line

            gPath.Dispose()
            ' The arrow-head path is no longer needed, and a fresh path collects the line itself.
            gPath = New GraphicsPath

            CType(le.lineEntity.EntityClass, IcAddToPath).AddToPath(le.lineEntity, gPath, args.TransformPCS)

            If le.HasText AndAlso le.HasLanding Then
                Dim flip As Integer = 1
                ' flip = -1 needed for the lTextLanding point
                If le.Alignment.H = HorizontalAlignmentEnum.Right Then
                    flip = -1
                End If
                ' The landing is drawn as a straight segment from the last point to the landing
                ' point.
                gPath.AddLine(args.TransformPCS.ToPCS(le.Points.Last), args.TransformPCS.ToPCS(le.TextLanding))
            End If

            args.Graphics.DrawPath(pen, gPath)

            ' restore saved state
            If savedState IsNot Nothing Then args.Graphics.Restore(savedState)

            '
            ' Draw the arrow head
            '
            AnnotationStyle.DrawArrowHead _
               (args.Graphics, args.TransformPCS, pen, brush, le.ArrowStyle, arrowScale, lastPoint, arrowPoint)

            gPath.Dispose()
            ' Only the clones made here are disposed; the mask pen and brush are left to DrawArgs.
            If Not mask Then
                pen.Dispose()
                brush.Dispose()
            End If

        End Sub

#End Region  'Public Class-scope Methods




#Region "Geometric Editing"

        '
        ' Public Class-scope Methods for geometric editing
        '

        Protected Friend Overrides Function Indexes(ByVal e As IeEntity, _
            ByVal b As IBox) As Boolean

            Dim le As eLeader = DirectCast(e, eLeader)


            If le.HasText Then

                ' Containment in either direction between box and text layout box counts;
                ' otherwise the line's own selection test decides.
                If Box.Contains(b, le.LayoutBox, True) Then Return True
                If Box.Contains(le.LayoutBox, b, True) Then Return True

            End If

            Return le.lineEntity.EntityClass.Selects(le.lineEntity, b, True)

        End Function

#End Region ' Public Class-scope Methods for geometric editing

#Region "Extend"

        Public Sub GetExtendableSegments(e As eEntity, segments As MainClassLibrary.List(Of eEntity.ExtentableSegment)) Implements IcExtend.GetExtendableSegments

            Dim le As eLeader = DirectCast(e, eLeader)
            Dim lExtend As IcExtend = DirectCast(le.lineEntity.EntityClass, IcExtend)

            Dim segs As New MainClassLibrary.List(Of eEntity.ExtentableSegment)({})

            lExtend.GetExtendableSegments(le.lineEntity, segs)

            ' Only the first segment the line reports is offered, re-owned by the leader so the
            ' extend acts on it; the line must report at least one segment.
            segs(0).Entity = le

            segments.Add(segs(0), False)

        End Sub

#End Region ' "Extend"

#Region "Factory"

        Public Overrides Function GetNew(ByVal eLst As EntityList) As eEntity
            ' Factory used to create new leaders in a given list.
            Return New eLeader(eLst)
        End Function

#End Region ' Factory

#Region "Constructors"

        Protected Sub New(ByVal cp As CadPanel, _
            ByVal name As String)

            MyBase.New(cp, name)
            ' The names listed here are what IOPropertyNames returns; the text vectors are handled
            ' separately through ioProps.
            lIOPropertyNames = {"MetaScale", "ArrowStyle", "ArrowScale", "HasText", _
                "HasLanding", "LineStyle", "TextStyle", _
                "Mask", "RenderMode"}

        End Sub

        Public Sub New(ByVal cp As CadPanel)

            ' Registers the class under the name "Leader".
            MyBase.New(cp, "Leader")

            lIOPropertyNames = {"MetaScale", "ArrowStyle", "ArrowScale", "HasText", _
                "HasLanding", "LineStyle", "TextStyle", "Mask", "RenderMode"}

        End Sub

#End Region ' Constructors

        Protected Overrides Sub ReplaceTextInternal(ByVal args As FindTextArgsCollection.FindTextArgs)
            Dim ia1 As IeAnnotation = args.Entity
            ' Goes through the IeAnnotation.Text setter, so the leader must be open and tags are
            ' re-expanded.
            ia1.Text = args.NewText

        End Sub

        Public Overridable Sub ReplaceText(args As SpellCheckArgs) Implements IcSpellCheck.ReplaceText

            Dim ia As IeAnnotation = args.Entity
            ' Same path as find-and-replace: the spell checker's text replaces the whole leader
            ' text.
            ia.Text = args.Text

        End Sub

        Protected Overrides Function RequestMatchesInternal(ByVal e As IeEntity, ByVal c As FindTextArgsCollection) _
            As Boolean

            Return c.TryMatch(CType(e, IeText).Text, e, Nothing, "Text")

        End Function

        Public Overridable Function RequestSpellCheck(ByVal e As IeEntity, ByRef retArgs() As SpellCheckArgs) As Boolean Implements IcSpellCheck.RequestSpellCheck

            ReDim retArgs(0)

            ' One entry covers the whole text, with the leader's bounding box as its area; the
            ' method always returns True.
            retArgs(0) = New SpellCheckArgs(DirectCast(e, IeText).Text, e, Nothing, DirectCast(e, IBoundingBox).BoundingBox, Nothing)

            Return True

        End Function

        Public Overrides Function Selects( _
          ByVal e As IeEntity, _
          ByVal point0 As MainClassLibrary.Vector2d, _
          ByVal point1 As MainClassLibrary.Vector2d) As Boolean

            Dim le As eLeader = DirectCast(e, eLeader)


            Dim pointsColl As ReadOnlyList(Of Vector2d) = le.Points

            If le.HasText Then

                Dim box As MainClassLibrary.BoxRotated

                ' Any text row box hit counts first, then the landing segment, and only then the
                ' line itself.
                For Each box In le.lSubBoxes
                    If MainClassLibrary.Box.Intersects(box, point0, point1, Nothing) Then Return True
                Next

                If le.HasLanding Then
                    If MainClassLibrary.Vector2d.Intersection(point0, point1, _
                        OnSegmentOptionEnum.IncludingEnds, _
                        le.TextLocation, le.TextLanding, _
                        OnSegmentOptionEnum.IncludingEnds, Nothing) = _
                        IntersectionResult.Point Then Return True
                End If

            End If

            Return le.lineEntity.EntityClass.Selects(le.lineEntity, point0, point1)

        End Function

        Public Overrides Function Selects( _
          ByVal e As IeEntity, _
          ByVal b As MainClassLibrary.IBox, ByVal crossing As Boolean) As Boolean

            Dim le As eLeader = DirectCast(e, eLeader)

            Dim box As MainClassLibrary.BoxRotated


            ' Crossing selects when anything touches the box; a window needs everything inside.
            If crossing Then
                ' If the box contains any of the sub-boxes Or the segment TextAnchor to TextLanding

                If le.HasText Then
                    For Each box In le.lSubBoxes
                        ' Crossing: any row box or the landing touching the box selects the
                        ' leader.
                        If MainClassLibrary.Box.Contains(b, box, crossing) Then Return True
                    Next

                    If le.HasLanding AndAlso MainClassLibrary.Box.Contains(b, crossing, le.TextLocation, le.TextLanding) Then Return True

                End If

            Else
                ' If the box contains all sub-boxes
                If le.HasText Then
                    For Each box In le.lSubBoxes
                        ' Window: every row box and the landing must be inside, and the line must
                        ' then also pass the window test for an overall True.
                        If Not MainClassLibrary.Box.Contains(b, box, crossing) Then Return False
                    Next

                    If le.HasLanding AndAlso Not MainClassLibrary.Box.Contains(b, crossing, le.TextLocation, le.TextLanding) Then Return False

                End If

            End If

            Return le.lineEntity.EntityClass.Selects(le.lineEntity, b, crossing)

        End Function


        Public Overrides Function Selects( _
            ByVal e As IeEntity, ByVal point As Vector2d, ByVal radius As Double) _
            As Boolean

            Dim le As eLeader = DirectCast(e, eLeader)

            If le.HasText Then

                Dim box As BoxRotated

                For Each box In le.lSubBoxes
                    ' Row boxes are tested by containment only, without the radius; the landing
                    ' uses the radius.
                    If MainClassLibrary.Box.Contains(box, point, True) Then Return True
                Next

                If le.HasLanding AndAlso Vector2d.OnSegment(point, le.TextLocation, le.TextLanding, radius) Then Return True

            End If

            Return le.lineEntity.EntityClass.Selects(le.lineEntity, point, radius)

        End Function

        Public Overrides Function Snap(ByVal e As IeEntity, ByVal sc As SnapConstraint) As Boolean
            '
            ' Snaps to the leader line first, then to the landing segment
            '

            Dim defined As Boolean
            Dim point0, point1 As Vector2d
            Dim intersectionPoint As Vector2d = Nothing
            Dim intersectionPoints() As Vector2d = Nothing

            Dim le As eLeader = DirectCast(e, eLeader)

            ' Snaps on the line take precedence; the landing is only tried when the line gives
            ' none.
            If le.lineEntity.EntityClass.Snap(le.lineEntity, sc) Then Return True

            ' While the leader is open only the line is snapped.
            If le.IsOpen Then Return False

            If le.HasText AndAlso le.HasLanding Then

                ' The pick must lie within PickRadius of the landing; intersectionPoint receives
                ' the point found on it, used later for the Nearest and Intersection snaps.
                If Vector2d.OnSegment _
                    (sc.PointToConstrain, _
                    le.TextLocation, le.TextLanding, _
                    intersectionPoint, sc.PickRadius) Then

                    defined = True

                Else

                    Return False

                End If

                point0 = le.TextLocation ' The same as the last point in the leader line points
                point1 = le.TextLanding

            Else

                Return False

            End If

            If defined Then
                ' cycle through list of desired snaps

                For Each flag As SnapFlagsEnum In sc.FlagsList

                    ' Each flag works on its own copy of the pick point.
                    Dim point As Vector2d = sc.PointToConstrain.Clone

                    Select Case flag

                        Case SnapFlagsEnum.Center
                            ' n/a

                        Case SnapFlagsEnum.EndPoint
                            ' closest end point of the landing segment
                            Vector2d.Assign(Vector2d.Closest(point, point0, point1), point)

                            sc.SnapSets.Add(New SnapSet(sc, flag, point, le))


                        Case SnapFlagsEnum.Insertion
                            ' n/a

                        Case SnapFlagsEnum.Midpoint

                            Vector2d.Assign(Vector2d.InterpolatedPoint(point0, point1, 0.5), point)
                            sc.SnapSets.Add(New SnapSet(sc, flag, point, le))

                        Case SnapFlagsEnum.Nearest


                            Vector2d.Assign(intersectionPoint, point)
                            sc.SnapSets.Add(New SnapSet(sc, flag, point, le))

                        Case SnapFlagsEnum.Perpendicular

                            If sc.BasePoint IsNot Nothing Then

                                ' Foot of the perpendicular from the base point to the extended
                                ' landing line, skipped when it coincides with the base point.
                                point = Vector2d.Nearest(sc.BasePoint, point0, point1, OnSegmentOptionEnum.Extend)
                                If Not Vector2d.Eq(point, sc.BasePoint) Then
                                    sc.SnapSets.Add(New SnapSet(sc, flag, point, le))
                                End If

                            End If

                        Case SnapFlagsEnum.Intersection

                            ' With no segment stored yet, the landing is recorded as a line for a
                            ' later pick to intersect with.
                            If sc.IntersectionArgs.SegmentType = IntersectionArgs.SegmentTypeEnum.None Then
                                ' Implicitly define line segment with point0 and point1
                                sc.IntersectionArgs.SetLineArgs _
                                    (sc, le, intersectionPoint, point0, point1, OnSegmentOptionEnum.Extend)

                            Else

                                Select Case sc.IntersectionArgs.SegmentType

                                    Case IntersectionArgs.SegmentTypeEnum.Arc

                                        ' The landing is extended for the intersection, and the
                                        ' hit nearest the pick is used.
                                        If Vector2d.Intersection(point0, point1, _
                                            OnSegmentOptionEnum.Extend, _
                                            sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, _
                                            sc.IntersectionArgs.StartAngle, sc.IntersectionArgs.SweepAngle, _
                                            sc.IntersectionArgs.OnSegmentOption, intersectionPoints) = IntersectionResult.Point Then

                                            Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, intersectionPoints), point)
                                            sc.SnapSets.Add(New SnapSet(sc, flag, point, le))

                                        End If

                                    Case IntersectionArgs.SegmentTypeEnum.Circle

                                        If Vector2d.Intersection(point0, point1, _
                                            sc.IntersectionArgs.Point0, sc.IntersectionArgs.Radius, _
                                            OnSegmentOptionEnum.Extend, intersectionPoints) = IntersectionResult.Point Then

                                            Vector2d.Assign(Vector2d.Closest(sc.PointToConstrain, intersectionPoints), point)
                                            sc.SnapSets.Add(New SnapSet(sc, flag, point, le))

                                        End If

                                    Case IntersectionArgs.SegmentTypeEnum.Line

                                        ' Line against line: the stored line keeps its own
                                        ' on-segment option while the landing is extended.
                                        If Vector2d.Intersection _
                                            (sc.IntersectionArgs.Point0, sc.IntersectionArgs.Point1, _
                                            sc.IntersectionArgs.OnSegmentOption, _
                                            point0, point1, OnSegmentOptionEnum.Extend, _
                                            point) = IntersectionResult.Point Then

                                            sc.SnapSets.Add(New SnapSet(sc, flag, point, le))

                                        End If

                                End Select

                            End If
                    End Select

                Next

            End If

            ' Returns True whenever the pick was on the landing, even if no flag added a snap set.
            Return True

        End Function

#Region "TRIM"

        Public Function Trim( _
            ByVal e As eEntity, _
            ByVal boundaries As MainClassLibrary.List(Of BoundarySegment), _
            ByVal s As sSelector, _
            ByRef retEntities As MainClassLibrary.List(Of eEntity)) As Boolean Implements IcTrim.Trim

            Dim le As eLeader = DirectCast(e, eLeader)

            Dim lTrim As IcTrim = DirectCast(le.lineEntity.EntityClass, IcTrim)

            ' list of the new entities
            Dim newEntities As New MainClassLibrary.List(Of eEntity)({})
            Dim trimmed As Boolean = False


            ' get the trimmed lines
            If lTrim.Trim(le.lineEntity, boundaries, s, newEntities) Then


                ' Each trimmed piece becomes a separate leader: every setting is copied from the
                ' original, then its line is replaced by the piece and the control points are
                ' rebuilt so the text hangs from the piece's last point.
                For Each newEntity As IePointList In newEntities

                    Dim lNewEntity As New eLeader(Me.CadPanel.CurrentEntityList)

                    lNewEntity.Open()

                    eEntity.Assign(le, lNewEntity)
                    eEntity.Assign(newEntity, lNewEntity.lineEntity)

                    lNewEntity.SetTextControlPoints()

                    lNewEntity.Close()

                    retEntities.Add(lNewEntity, False)

                    trimmed = True


                Next

            End If

            ' False when the line was not trimmed or produced no pieces.
            Return trimmed

        End Function

#End Region ' "TRIM"

#Region "Interface IcArcData "


        Public Function CanSetArcData(ByVal e As eEntity, _
            ByVal point As Vector2d, Optional ByRef msg As String = "") As Boolean Implements IcArcData.CanSetArcData

            Dim le As eLeader = DirectCast(e, eLeader)
            ' Arc segments exist only on polylines; a spline leader answers False.
            If le.LineStyle = LineStyleEnum.Polyline Then
                Dim lclass As ePolyline.cPolyline = _
                    DirectCast(le.lineEntity.EntityClass, ePolyline.cPolyline)

                Return lclass.CanSetArcData(le.lineEntity, point, msg)

            Else
                Return False

            End If

        End Function

        Public Function CheckForArcDataAtAdjacentPoint(ByVal e As eEntity, _
            ByVal currentPoint As Vector2d, _
            ByRef arcData() As ArcData, _
            ByRef affectedIndices() As Integer) As Boolean


            Dim le As eLeader = DirectCast(e, eLeader)

            If le.LineStyle = LineStyleEnum.Polyline Then

                Dim lClass As ePolyline.cPolyline = _
                    DirectCast(le.lineEntity.EntityClass, ePolyline.cPolyline)


                ' Passed to the polyline class with the wrapped line in place of the leader.
                Return lClass.CheckForArcDataAtAdjacentPoint(le.lineEntity, currentPoint, arcData, affectedIndices)


            Else

                Return False

            End If

        End Function

        Public Function CheckForArcDataAtNextPoint(ByVal e As eEntity, _
            ByVal point As Vector2d, _
            Optional ByRef retArcData As ArcData = Nothing, _
            Optional ByRef gripIndex As Integer = -1) As Boolean

            Dim le As eLeader = DirectCast(e, eLeader)

            If le.LineStyle = LineStyleEnum.Polyline Then

                Dim lClass As ePolyline.cPolyline = _
                    DirectCast(le.lineEntity.EntityClass, ePolyline.cPolyline)

                ' Same delegation; the grip index comes from the polyline and refers to its own
                ' grips.
                Return lClass.CheckForArcDataAtNextPoint(le.lineEntity, point, retArcData, gripIndex)
            Else

                Return False

            End If

        End Function

        Public Function SetArcSegment(ByVal e As eEntity, _
            ByVal point As Vector2d, Optional ByRef msg As String = "") As Boolean Implements IcArcData.SetArcSegment

            Dim le As eLeader = DirectCast(e, eLeader)

            If le.LineStyle = LineStyleEnum.Polyline Then

                Dim lClass As ePolyline.cPolyline = _
                    DirectCast(le.lineEntity.EntityClass, ePolyline.cPolyline)

                ' The polyline turns the segment at the point into an arc; spline leaders refuse.
                Return lClass.SetArcSegment(le.lineEntity, point, msg)

            Else

                Return False

            End If

        End Function

#End Region ' "Interface IcArcData "

#Region "IcEditAnnotation"

        Public Overridable ReadOnly Property CanEditMultiple() As Boolean Implements IcEditAnnotation.CanEditMultiple
            Get
                ' Several leaders can be edited together.
                Return True
            End Get

        End Property

        Public Overridable Function GetInternalAnnotationEditor(entities As ReadOnlyList(Of eEntity), t As tEditAnnotation) As tEditAnnotation.InternalAnnotationEditor Implements IcEditAnnotation.GetInternalAnnotationEditor

            ' Leaders share the plain text annotation editor.
            Return New InternalAnnotationEditorText(t)

        End Function

#End Region '  IcEditAnnotation

#Region "Read/Write"

        Protected Friend Overrides ReadOnly Property IOPropertyNames() As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property

        Protected Friend Overrides Sub GetClassSpecificDependecies(ByVal e As IeEntity, ByRef dependencyList As DependencyList)

            Dim le As eLeader = e
            ' The text style is recorded by its string form as a dependency, so it must be set.
            dependencyList.AddDependency(DependencyType.TextStyleRef, le.TextStyle.ToString)

        End Sub

        ''' <summary>
        ''' Reads the class-specific data (leader line, text and text control points) according to the file version.
        ''' </summary>
        ''' <param name="rdr"></param>
        ''' <param name="fileVersion"></param>
        ''' <param name="ioContext"></param>
        ''' <param name="errorLog"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Friend Overrides Function ReadClassSpecificData( _
            ByVal e As IeEntity, _
            ByVal rdr As IO1.Rdr, ByVal fileVersion As Version, _
            ByVal ioContext As IOContextEnum, _
            ByRef errorLog As String) As Boolean

            Select Case fileVersion
                Case Is < New Version(1, 0, 1, 0)

                    Select Case fileVersion.Revision

                        Case Is < 20

                            Return ReadClassSpecificData_1_0_0_19(e, _
                                rdr, fileVersion, _
                                ioContext, errorLog)
                        Case Else

                            Return ReadClassSpecificData_1_0_0_20(e, _
                                rdr, fileVersion, _
                                ioContext, errorLog)
                    End Select

                Case Else

                    Return ReadClassSpecificData_1_0_0_20(e, _
                        rdr, fileVersion, _
                        ioContext, errorLog)

            End Select


        End Function

        Private Function ReadClassSpecificData_1_0_0_20(ByVal e As IeEntity, _
            ByVal rdr As IO1.Rdr, _
            ByVal fileVersion As Version, _
            ByVal ioContext As IOContextEnum, _
            ByRef errorLog As String) As Boolean

            ' The first line goes to eEntity.Read, which reads the nested line entity.
            Dim lLine As String = rdr.ReadLine
            Dim dummyEntityName As String = ""

            Dim leader As eLeader = e
            Dim lPointList As IePointList = CType(eEntity.Read(rdr, fileVersion, ioContext, lLine, _
                e.EntityList, dummyEntityName), IePointList)
            If lPointList Is Nothing Then Return False


            ' The loaded line is copied into the leader's own line entity instead of replacing it.
            eEntity.Assign(CType(lPointList, eEntity), CType(leader.lineEntity, eEntity))

            If leader.HasText Then
                ' The text block is split on '|' and read by position in ioProps order.
                Dim rawPropBlock = rdr.ReadBlankLines
                Dim rawProps As String() = rawPropBlock.Split(New Char() {"|"c})

                ' Sync is suppressed so that setting TextAngle below does not move control points
                ' before their stored values are read.
                leader.suppressSyncControlPoints = True ' suppress when making changes
                ' Creates the text vectors and grips that the stored values are then written into.
                leader.SetTextControlPoints()
                Dim i As Integer = 0
                MainClassLibrary.Reflection.SetPropertyValue(e, ioProps(i), _
                    rawProps(i))

                i += 1
                MainClassLibrary.Reflection.SetPropertyValue(e, ioProps(i), _
                  rawProps(i))

                ' Validation is off so the stored control point is taken as is, without the width
                ' check.
                leader.lTextControl.CausesValidation = False ' temporarily turn off validation event handlers

                i += 1
                MainClassLibrary.Reflection.SetPropertyValue(e, ioProps(i), _
                    rawProps(i))
                leader.lTextControl.CausesValidation = True

                Dim anchor As Vector2d
                If leader.HasLanding Then
                    leader.lTextLanding.CausesValidation = False
                    i += 1
                    MainClassLibrary.Reflection.SetPropertyValue(e, ioProps(i), _
                        rawProps(i))
                    leader.lTextLanding.CausesValidation = True

                    ' sync length of landing line
                    anchor = leader.lTextLanding
                    ' Landing length comes from the stored points: landing (1, 0) and anchor (0,
                    ' 0) give 1.
                    leader.lLandingLength = Vector2d.Distance(anchor, leader.lTextAnchor)
                Else
                    anchor = leader.lTextAnchor
                End If

                ' Width is the distance from landing or anchor to control: control (6, 0) and
                ' landing (1, 0) give 5.
                Dim unitVector As Vector2d = leader.lTextControl - anchor
                ' Assign the magnitude as Width 
                leader.lTextWidth = VectorBase.Magnitude(unitVector)

                ' sync Alignment
                unitVector = Vector2d.UnitVector(leader.lTextControl - leader.lTextAnchor)

                ' Same tilted test as SyncControlPoints, applied here to the normalized direction.
                If unitVector(0) >= -0.1 * unitVector(1) Then
                    leader.Alignment = MainClassLibrary.Alignment.TopLeft
                Else
                    leader.Alignment = MainClassLibrary.Alignment.TopRight

                End If
                ' Clearing the flag restores normal syncing for later edits.
                leader.suppressSyncControlPoints = False

            Else
                ' Without text only the first-point watch and the grips need rebuilding.
                leader.SetTextControlPoints()

            End If

            Return True


        End Function

        Private Function ReadClassSpecificData_1_0_0_19(ByVal e As IeEntity, _
            ByVal tr As IO1.Rdr, _
            ByVal fileVersion As Version, _
            ByVal ioContext As IOContextEnum, _
            ByRef errorLog As String) As Boolean

            Dim lLine As String = tr.ReadLine
            Dim dummyEntityName As String = ""

            Dim leader As eLeader = e
            Dim pntList As IePointList = CType(eEntity.Read(tr, fileVersion, ioContext, lLine, _
                e.EntityList, dummyEntityName), IePointList)
            If pntList Is Nothing Then Return False

            eEntity.Assign(CType(pntList, eEntity), CType(leader.lineEntity, eEntity))

            If leader.HasText Then
                leader.suppressSyncControlPoints = True ' suppress when making changes
                leader.SetTextControlPoints() ' setting up grips

                ' Text is stored on a "Text = " line with line feeds written as the literal vbLf,
                ' which is turned back into a line feed.
                tr.ReadUntilWildCardTag("Text = *", lLine)
                leader.Text = lLine.Substring("Text = ".Length).Replace("vbLf", vbLf)

                ' The following lines are each applied as a property assignment by reflection;
                ' validation on the control point is off around the second one.
                MainClassLibrary.Reflection.SetPropertyValue(e, tr.ReadLine)
                leader.lTextControl.CausesValidation = False ' temporarily turn off validation event handlers

                MainClassLibrary.Reflection.SetPropertyValue(e, tr.ReadLine)
                leader.lTextControl.CausesValidation = True

                Dim anchor As Vector2d
                If leader.HasLanding Then
                    leader.lTextLanding.CausesValidation = False
                    MainClassLibrary.Reflection.SetPropertyValue(e, tr.ReadLine)
                    leader.lTextLanding.CausesValidation = True
                    anchor = leader.lTextLanding
                    ' sync length of landing
                    leader.lLandingLength = Vector2d.Distance(anchor, leader.lTextAnchor)
                Else
                    anchor = leader.lTextAnchor
                End If
                Dim unitVector As Vector2d = leader.lTextControl - anchor

                leader.lTextWidth = VectorBase.Magnitude(unitVector)
                ' sync Alignment

                If leader.lTextControl(0) - leader.lTextAnchor(0) >= 0 Then
                    ' Older files set alignment from the sign of the x difference alone, without
                    ' the tilt used by the newer reader.
                    leader.Alignment = MainClassLibrary.Alignment.TopLeft
                Else
                    leader.Alignment = MainClassLibrary.Alignment.TopRight

                End If
                leader.suppressSyncControlPoints = False

            Else
                leader.SetTextControlPoints()
            End If
            Return True


        End Function

        Protected Friend Overrides Sub WriteClassSpecificData( _
            ByVal e As IeEntity, _
            ByVal tw As System.IO.TextWriter, _
            ByVal ioContext As IOContextEnum)

            Dim leader As eLeader = DirectCast(e, eLeader)
            ' The line entity is written first as a nested entity, then the text values only when
            ' text is shown, matching what the readers expect.
            eEntity.Write(leader.lineEntity, tw, ioContext)


            If leader.HasText Then
                MainClassLibrary.Reflection.WritePropertyValues(tw, leader, ioProps, "|"c)
            End If

        End Sub

#End Region ' Read/Write

#Region "Transform"

        Protected Friend Overrides Sub PostTransform( _
            ByVal transformType As TransformTypeEnum, ByVal child As IeEntity, _
            Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)


            Dim leader As eLeader = DirectCast(child, eLeader)
            ' The wrapped line is post-processed first, with the same grips.
            leader.lineEntity.EntityClass.PostTransform(transformType, leader.lineEntity, selectedParentGrips)

            ' Transforms driven by selected grips need nothing further here.
            If selectedParentGrips IsNot Nothing Then Return

            Select Case transformType

                Case TransformTypeEnum.Rotate, _
                    TransformTypeEnum.Mirror, _
                    TransformTypeEnum.ByMatrix

                Case TransformTypeEnum.Translate
                    ' Re-enables the validation that PreTransform turned off for a translate, then
                    ' lays the text out again.
                    For Each g As Grip In child.Grips
                        g.GrippedPoint.CausesValidation = True
                    Next

                    CalculateLayoutBox(DirectCast(child, eLeader))

                ' Transform types other than the four listed throw, here and in PreTransform.
                Case Else
                    Throw New Exception

            End Select

            ' The first point may have moved, so tagged text is re-expanded.
            If leader.hasTag Then leader.UpdateTextInternal()

        End Sub

        Protected Friend Overrides Sub PreTransform( _
            ByVal transformType As TransformTypeEnum, ByVal child As IeEntity, Optional ByVal selectedParentGrips As IList(Of Grip) = Nothing)

            ' With grips given, the type check is skipped and only the line's pre-transform runs.
            If selectedParentGrips IsNot Nothing Then GoTo point

            Select Case transformType

                Case TransformTypeEnum.Rotate, _
                    TransformTypeEnum.Mirror, _
                    TransformTypeEnum.ByMatrix

                Case TransformTypeEnum.Translate
                    ' A translate moves every grip point together, so validation is off to keep
                    ' the handlers from snapping points to intermediate positions.
                    For Each g As Grip In child.Grips
                        g.GrippedPoint.CausesValidation = False
                    Next

                Case Else
                    Throw New Exception

            End Select

point:
            Dim leader As eLeader = DirectCast(child, eLeader)
            leader.lineEntity.EntityClass.PreTransform(transformType, leader.lineEntity, selectedParentGrips)


        End Sub

        Public Overrides Sub Mirror(parent As IeEntity, child As IeEntity, point0 As Vector2d, point1 As Vector2d)

            Dim le As eLeader = child
            Dim lep As eLeader = parent
            Dim eClass As eEntity.cEntity = le.lineEntity.EntityClass
            ' The wrapped line gets its own pre-transform before its points are mirrored.
            eClass.PreTransform(TransformTypeEnum.Mirror, le.lineEntity, Nothing)

            eClass.Mirror(lep.lineEntity, le.lineEntity, point0, point1) ' This is necessary; otherwise, the points will not be mirrored

            If le.HasText Then

                If le.HasLanding Then
                    le.TextLanding.CausesValidation = False
                    ' Landing and control come from the parent's points mirrored across
                    ' point0-point1, with validation off.
                    Vector2d.Assign(GetMirrored(lep.TextLanding, point0, point1), le.TextLanding)
                    le.TextLanding.CausesValidation = True
                End If

                le.TextControl.CausesValidation = False
                Vector2d.Assign(GetMirrored(lep.TextControl, point0, point1), le.TextControl)
                le.TextControl.CausesValidation = True


                ' Change text angle so it flips
                le.TextAngle = Vector2d.Angle(CDbl(le.flip) * (le.TextControl - le.TextLocation))

            End If

            ' Finishes the line's transform after the text points are placed.
            eClass.PostTransform(TransformTypeEnum.Mirror, le.lineEntity, Nothing)

        End Sub

        Public Overrides Sub Rotate(parent As IeEntity, child As IeEntity, centerPoint As Vector2d, angle As Double)

            Dim le As eLeader = child
            Dim lep As eLeader = parent
            Dim eClass As eEntity.cEntity = le.lineEntity.EntityClass


            ' Same sequence as Mirror: line pre-transform, line rotation, text points, line
            ' post-transform.
            eClass.PreTransform(TransformTypeEnum.Rotate, le.lineEntity, Nothing)

            eClass.Rotate(lep.lineEntity, le.lineEntity, centerPoint, angle) ' rotates the points of the leader line

            If le.HasText Then

                If le.HasLanding Then
                    le.TextLanding.CausesValidation = False
                    ' Landing and control come from the parent's points rotated about the center,
                    ' with validation off.
                    Vector2d.Assign(GetRotated(lep.TextLanding, centerPoint, angle), le.TextLanding)
                    le.TextLanding.CausesValidation = True
                End If

                le.TextControl.CausesValidation = False
                Vector2d.Assign(GetRotated(lep.TextControl, centerPoint, angle), le.TextControl)
                le.TextControl.CausesValidation = True
                ' Change text angle so it flips
                le.TextAngle = Vector2d.Angle(CDbl(le.flip) * (le.TextControl - le.TextLocation))

            End If

            eClass.PostTransform(TransformTypeEnum.Rotate, le.lineEntity, Nothing)

        End Sub

        Public Overrides Sub Scale( _
            ByVal parent As IeEntity, ByVal child As IeEntity, _
            ByVal basePoint As Vector2d, ByVal scaleFactor As Double)

            Dim le As eLeader = child
            Dim lep As eLeader = parent
            Dim eClass As eEntity.cEntity = le.lineEntity.EntityClass
            eClass.PreTransform(TransformTypeEnum.Scale, le.lineEntity, Nothing)

            If le.HasText Then

                Dim g As Grip
                Dim gNew As Grip

                For Each g In child.Grips

                    ' Non-linked grip points have validation off while the line is scaled.
                    If Not g.IsLinked Then g.GrippedPoint.CausesValidation = False
                Next

                eClass.Scale(lep.lineEntity, le.lineEntity, basePoint, scaleFactor) ' Scale the points in lineEntity (not just grips)

                For Each gNew In child.Grips
                    ' don't allow automatic relocation of linked grips
                    If Not gNew.IsLinked Then gNew.GrippedPoint.CausesValidation = True

                Next

                ' The text location is set from the parent's scaled location after the line is
                ' scaled.
                Vector2d.Assign(GetScaled(lep.TextLocation, basePoint, scaleFactor), le.TextLocation)

            Else

                eClass.Scale(lep.lineEntity, le.lineEntity, basePoint, scaleFactor)

            End If

            ' Ends the line's scale transform.
            eClass.PostTransform(TransformTypeEnum.Scale, le.lineEntity, Nothing)

        End Sub


        Public Overrides Sub Transform _
            (ByVal e As IeEntity, ByVal tp As TransformProvider,
            ByVal inverse As Boolean, annoMetaScale As Double)

            Dim le As eLeader = DirectCast(e, eLeader)

            Dim eClass As eEntity.cEntity = le.lineEntity.EntityClass

            eClass.PreTransform(TransformTypeEnum.ByMatrix, le.lineEntity, Nothing)

            Dim aMatrix As MainClassLibrary.Matrix

            ' scale the text dimensions with the transformation
            If inverse Then
                ' Example: tp.Scale 2 and annoMetaScale 1 double TextWidth, landing length and
                ' MetaScale; the inverse divides by the same factors.
                le.lTextWidth /= tp.Scale
                le.lMetaScale /= tp.Scale * annoMetaScale
                If le.HasLanding Then le.lLandingLength /= tp.Scale
                aMatrix = tp.MatrixInv

            Else
                le.lTextWidth *= tp.Scale
                le.lMetaScale *= tp.Scale * annoMetaScale
                If le.HasLanding Then le.lLandingLength *= tp.Scale
                aMatrix = tp.Matrix
            End If

            ' prevent revalidations after every Point has been transformed
            If le.HasText Then

                ' Anchor, control, leader and landing have validation off while the line and the
                ' free vectors are transformed.
                Dim pMulti As New MainClassLibrary.List(Of Vector2d)({})

                pMulti.Add(le.lTextAnchor, False)
                pMulti.Add(le.lTextControl, False)
                pMulti.Add(le.lTextLeader, False)
                If le.HasLanding Then pMulti.Add(le.lTextLanding, False)

                For Each vector As Vector2d In pMulti
                    vector.CausesValidation = False
                Next
                eClass.Transform(le.lineEntity, tp, inverse, annoMetaScale)

                ' Only landing and control are transformed here; anchor and leader are left to the
                ' line's transform, as they were taken from its points.
                If le.HasLanding Then Vector2d.Transform(le.lTextLanding, aMatrix)
                Vector2d.Transform(le.lTextControl, aMatrix)

                For Each vector As Vector2d In pMulti
                    vector.CausesValidation = True
                Next
                ' The angle is recomputed from the transformed control direction, which also
                ' refreshes lUnitVector and places the control points again.
                le.TextAngle = Vector2d.Angle(CDbl(le.flip) * (le.lTextControl - le.lTextAnchor))
            Else

                eClass.Transform(le.lineEntity, tp, inverse, annoMetaScale)

            End If

            ' Ends the wrapped line's matrix transform.
            eClass.PostTransform(TransformTypeEnum.ByMatrix, le.lineEntity, Nothing)

        End Sub
#End Region 'Transform

    End Class 'cLeader

#End Region '  cLeader Inner class

End Class
