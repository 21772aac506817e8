' Draws and measures the arrowheads that end annotation leader lines, both on the drawing and as
' previews in a style combo box. Every style is stored once in shared tables as local points with
' the tip at the origin and the arrow pointing along +x, plus an anchor point where the leader
' line attaches. The constructor fills these tables the first time any instance is created, so the
' shared methods rely on at least one instance having been built. Each draw call builds a scale,
' rotate and translate matrix, maps the local points into a scratch buffer, and converts them to
' screen coordinates before drawing by style.
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports MainClassLibrary

Partial Public Class AnnotationStyle
    ''' <summary>
    ''' Every style that gets table entries, in order; InitializeArrows builds the dictionaries only
    ''' from this list, so a style left out here has no points or anchor to look up.
    ''' </summary>
    Friend Shared arrowStyles() As ArrowStyleEnum = {
        ArrowStyleEnum.Arch,
        ArrowStyleEnum.CircleEmpty,
        ArrowStyleEnum.CircleFilled,
        ArrowStyleEnum.SquareEmpty,
        ArrowStyleEnum.SquareFilled,
        ArrowStyleEnum.Tick,
        ArrowStyleEnum.RightTriangleClosedEmpty,
        ArrowStyleEnum.RightTriangleClosedFilled,
        ArrowStyleEnum.RightTriangleOpen,
        ArrowStyleEnum.RightTriangleClosedEmptyFlip,
        ArrowStyleEnum.RightTriangleClosedFilledFlip,
        ArrowStyleEnum.RightTriangleOpenFlip,
        ArrowStyleEnum.TriangleClosedEmpty,
        ArrowStyleEnum.TriangleClosedFilled,
        ArrowStyleEnum.TriangleOpen,
        ArrowStyleEnum.None
    }

    ''' <summary>
    ''' Local point on the +x axis where the leader line joins each style, kept in the same units as
    ''' the base points.
    ''' </summary>
    Private Shared arrowAnchors As MainClassLibrary.Dictionary(Of ArrowStyleEnum, Vector2d)
    ''' <summary>
    ''' arrowPoints holds the untransformed base shape of each style, and arrowPointsPool holds a
    ''' second, separate array of the same length per style. Each draw overwrites the pool array, so
    ''' the base shape is never changed and the pool contents last only until the next call for that
    ''' style.
    ''' </summary>
    Private Shared arrowPoints, arrowPointsPool As MainClassLibrary.Dictionary(Of ArrowStyleEnum, Vector2d())
    Private cadPanel As CadPanel
    ''' <summary>
    ''' Conversion factor from inches to the panel's length units, times 1.5; GetArrowScale
    ''' multiplies it in.
    ''' </summary>
    Private arrowScale As Double
    '--Constructors
    Public Sub New(ByVal cp As CadPanel)
        Me.cadPanel = cp
        ' With the panel in inches the conversion constant is 1, so arrowScale is 1.5.
        arrowScale = Units.GetConversionConstant(Units.GetUnits("in"),
                                                 cp.LengthUnits) * 1.5
        AddHandler cp.UnitsOrFormatChanged, AddressOf Me.CadPanel_FormattingChanged
        ' The tables are shared, so only the first instance builds them; later instances reuse
        ' them.
        If arrowAnchors Is Nothing Then
            AnnotationStyle.InitializeArrows()
        End If
    End Sub
    '--Shared Methods
    Private Shared Sub InitializeArrows()
        ' GetBaseArrowPoints is called twice per style so that the base array and the pool array
        ' are distinct objects and transforming into one leaves the other untouched.
        arrowAnchors = New MainClassLibrary.Dictionary(Of ArrowStyleEnum, Vector2d)
        arrowPoints = New MainClassLibrary.Dictionary(Of ArrowStyleEnum, Vector2d())
        arrowPointsPool = New MainClassLibrary.Dictionary(Of ArrowStyleEnum, Vector2d())
        'fill the arrow point andchor dictionary
        For Each style In arrowStyles
            arrowAnchors.Add(style, GetArrowAnchor(style))
            arrowPoints.Add(style, GetBaseArrowPoints(style))
            arrowPointsPool.Add(style, GetBaseArrowPoints(style))
        Next style
    End Sub
    '--Methods
    Public Shared Function AddToPathIfClosed(ByRef pth As GraphicsPath,
                                             ByVal t As ITransformPCS,
                                             ByVal style As ArrowStyleEnum,
                                             ByVal scale As Double,
                                             ByVal basePoint As Vector2d,
                                             ByVal toPoint As Vector2d) As Boolean
        ' Builds the same scale, rotate and translate matrix as DrawArrowHead, with the angle
        ' taken from basePoint toward toPoint so the tip sits on toPoint.
        Dim T11 As MainClassLibrary.Matrix = MainClassLibrary.Matrix.Identity(2)
        'scale
        T11(0, 0) *= scale
        T11(1, 1) *= scale
        'rotate
        Vector2d.Rotate(T11, Vector2d.Angle(toPoint - basePoint))
        'translate
        Vector2d.Translate(T11, toPoint)
        Dim pkt() As Vector2d
        If style = ArrowStyleEnum.None Then
            'no arrow to add
        Else
            Dim pts() As PointF, p() As Vector2d = arrowPoints(style)
            ' The transformed points go into the shared pool buffer, and the base points in p are
            ' only read.
            pkt = AnnotationStyle.arrowPointsPool(style)
            Vector2d.Transform(p, pkt, T11)

            'transform the points a second time into local coordinates of the arrow
            'with local origin situated at the anchor
            pts = t.ToPCS(pkt)
            'add the new arrow points to the existing path
            Select Case style
                Case ArrowStyleEnum.CircleFilled, ArrowStyleEnum.CircleEmpty
                    ' Circles use their single point as the centre, and the radius of 0.015 local
                    ' units is scaled and then converted to a screen distance through t.
                    Dim r As Single = t.ToPCS(0.015 * scale)
                    pth.AddEllipse(pts(0).X - r, pts(0).Y - r, 2 * r, 2 * r)
                Case ArrowStyleEnum.SquareEmpty, ArrowStyleEnum.SquareFilled,
                     ArrowStyleEnum.Tick, ArrowStyleEnum.TriangleClosedEmpty,
                     ArrowStyleEnum.TriangleClosedFilled,
                     ArrowStyleEnum.RightTriangleClosedEmpty, ArrowStyleEnum.RightTriangleClosedFilled,
                     ArrowStyleEnum.RightTriangleClosedEmptyFlip, ArrowStyleEnum.RightTriangleClosedFilledFlip
                    ' These styles become closed figures in pth, so the caller can use the path,
                    ' for example for filling or hit testing.
                    pth.AddPolygon(pts)
                Case ArrowStyleEnum.None, ArrowStyleEnum.Arch, ArrowStyleEnum.TriangleOpen,
                     ArrowStyleEnum.RightTriangleOpen, ArrowStyleEnum.RightTriangleOpenFlip
                    ' These styles add nothing to pth and report False, which tells the caller the
                    ' style did not add a closed figure.
                    Return False
            End Select
        End If
        ' The None style skips the Select entirely, so it also ends here and returns True without
        ' adding anything to pth.
        Return True
    End Function

    ''' <summary>
    ''' Runs whenever the panel's units or format change, so arrows keep their physical size after a
    ''' unit switch.
    ''' </summary>
    Protected Overridable Sub CadPanel_FormattingChanged(ByVal sender As Object,
                                                         ByVal e As EventArgs)
        Me.arrowScale = CType(Units.GetConversionConstant(Units.GetUnits("in"), cadPanel.LengthUnits), Double) * 1.5
    End Sub
    ''' <summary>
    ''' Owner-draw handler for the arrow-style combo box: paints the background, then a preview of
    ''' the item's style.
    ''' </summary>
    Public Sub cobArrows_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
        Dim cob As ComboBoxEnum = CType(sender, ComboBoxEnum)
        Dim sb As SolidBrush
        ' Selected items get a background colour shifted from the back colour; other items use the
        ' default background.
        If (e.State And DrawItemState.Selected) <> 0 Then
            'Fill background using selected color
            sb = New SolidBrush(Color1.ShiftLuminescence(e.BackColor, 10, -1))
            e.Graphics.FillRectangle(sb, e.Bounds)
            sb.Dispose()
        Else
            e.DrawBackground()
        End If

        If (e.State And DrawItemState.Focus) <> 0 Then
            e.DrawFocusRectangle()
        End If
        ' An index of -1 means there is no item to draw, so only the background and focus
        ' rectangle are painted.
        If e.Index = -1 Then Exit Sub

        'draw the arrow
        Using itemPen As New Pen(e.ForeColor), itemBrush As New SolidBrush(Color1.ShiftLuminescence(e.BackColor, -10, -1))
            ' GetEnumValue gives the style of the item; CInt turns it into an Integer, which is
            ' then passed as the ArrowStyleEnum argument.
            AnnotationStyle.DrawArrow(e.Graphics, e.Bounds,
                                      itemPen, itemBrush,
                                      CInt(cob.GetEnumValue(e.Index)))
        End Using
    End Sub
    Public Shared Function DrawArrowHead(ByVal g As Graphics,
                                          ByVal t As ITransformPCS,
                                          ByVal pen As Pen,
                                          ByVal fillBrush As Brush,
                                          ByVal style As ArrowStyleEnum, ByVal scale As Double,
                                          ByVal basePoint As Vector2d,
                                          ByVal toPoint As Vector2d) As PointF
        ' Works out the direction from basePoint to toPoint and hands off to the overload that
        ' takes an angle.
        Return DrawArrowHead(g, t, pen, fillBrush, style, scale, toPoint, Vector2d.Angle(toPoint - basePoint))
    End Function
    Public Shared Function DrawArrowHead(ByVal g As Graphics,
                                          ByVal t As ITransformPCS,
                                          ByVal pen As Pen,
                                          ByVal fillBrush As Brush,
                                          ByVal style As ArrowStyleEnum, ByVal scale As Double,
                                          ByVal toPoint As Vector2d,
                                          ByVal angle As Double) As PointF
        'The method draws the arrow located at ToPoint that is parallel
        'to the line from the FromPoint to the ToPoint. By convention,
        'the FromPoint is the BasePoint for the text box, and the ToPoint
        'is the anchor 
        Dim T11 As MainClassLibrary.Matrix = MainClassLibrary.Matrix.Identity(2)
        'scale
        T11(0, 0) *= scale
        T11(1, 1) *= scale
        'rotate
        Vector2d.Rotate(T11, angle)
        'translate
        Vector2d.Translate(T11, toPoint)
        'instantiate the local pen
        Dim localPen As Pen = CType(pen.Clone, Pen)
        ' The caller's pen is cloned so that setting round caps and joins does not change it; the
        ' clone is disposed after drawing.
        localPen.EndCap = LineCap.Round
        localPen.LineJoin = LineJoin.Round
        localPen.StartCap = LineCap.Round
        If style = ArrowStyleEnum.None Then
            'no arrow to draw
        Else
            Dim pkt() As Vector2d, p() As Vector2d = arrowPoints(style), pts() As PointF
            pkt = AnnotationStyle.arrowPointsPool(style)
            ' Maps the base shape into the pool buffer with T11, then t converts those points to
            ' screen coordinates.
            Vector2d.Transform(p, pkt, T11)

            'transform the points a second time into local coordinates of the arrow
            'with local origin situated at the anchor
            pts = t.ToPCS(pkt)
            'draw the arrow head
            Select Case style
                ' Arch and Tick are always filled and then outlined; Square, Circle and
                ' closed-triangle styles fill only in their Filled variants.
                Case ArrowStyleEnum.Arch
                    g.FillPolygon(fillBrush, pts)
                    g.DrawPolygon(localPen, pts)
                Case ArrowStyleEnum.CircleEmpty, ArrowStyleEnum.CircleFilled
                    Dim r As Single = t.ToPCS(0.015 * scale)
                    If style = ArrowStyleEnum.CircleFilled Then
                        g.FillEllipse(fillBrush, pts(0).X - r, pts(0).Y - r, 2 * r, 2 * r)
                    End If
                    g.DrawEllipse(localPen, pts(0).X - r, pts(0).Y - r, 2 * r, 2 * r)
                Case ArrowStyleEnum.None
                    'noting to draw
                Case ArrowStyleEnum.SquareEmpty, ArrowStyleEnum.SquareFilled
                    If style = ArrowStyleEnum.SquareFilled Then
                        g.FillPolygon(fillBrush, pts)
                    End If
                    g.DrawPolygon(localPen, pts)
                Case ArrowStyleEnum.Tick
                    g.FillPolygon(fillBrush, pts)
                    g.DrawPolygon(localPen, pts)
                Case ArrowStyleEnum.RightTriangleClosedEmpty, ArrowStyleEnum.RightTriangleClosedFilled,
                     ArrowStyleEnum.RightTriangleClosedEmptyFlip, ArrowStyleEnum.RightTriangleClosedFilledFlip,
                     ArrowStyleEnum.TriangleClosedEmpty, ArrowStyleEnum.TriangleClosedFilled
                    ' Only the three Filled triangle variants are filled; every closed triangle
                    ' gets an outline.
                    If style = ArrowStyleEnum.TriangleClosedFilled OrElse
                     style = ArrowStyleEnum.RightTriangleClosedFilled OrElse
                     style = ArrowStyleEnum.RightTriangleClosedFilledFlip Then
                        g.FillPolygon(fillBrush, pts)
                    End If
                    g.DrawPolygon(localPen, pts)
                Case ArrowStyleEnum.RightTriangleOpen, ArrowStyleEnum.RightTriangleOpenFlip,
                     ArrowStyleEnum.TriangleOpen
                    ' Open styles are polylines, so DrawLines leaves them unclosed.
                    g.DrawLines(localPen, pts)
            End Select 'Style
        End If
        ' The returned point is the style's anchor put through the same T11 and t. For example,
        ' TriangleClosedFilled with anchor (-0.06, 0), scale 2, angle 0 and toPoint (5, 5) gives
        ' (4.88, 5) before screen conversion, which is the base of the triangle. For None the
        ' anchor is the origin, so toPoint itself is returned.
        localPen.Dispose()
        'calculate the point that the leader line must connect to
        Return t.ToPCS(T11 * arrowAnchors(style))
    End Function
    ''' <summary>
    ''' Draws a style preview inside a combo item's rectangle. The arrow points right, with its tip
    ''' at three-quarters of the width, and a leader line runs from one-quarter of the width to the
    ''' anchor.
    ''' </summary>
    Private Shared Sub DrawArrow(ByVal g As Graphics,
                                 ByVal bounds As Rectangle,
                                 ByVal pen As Pen,
                                 ByVal fillBrush As Brush,
                                 ByVal style As ArrowStyleEnum)
        'The method draws the arrow located at AnchorPt that is parallel
        'to the line from the FromPoint to the ToPoint. By convention,
        'the FromPoint is the BasePoint for the text box, and the ToPoint
        'is the anchor 
        If style = ArrowStyleEnum.None Then
            'no arrow to draw; draw a line parallel to the arrowhead direction
            Dim b As Rectangle = Rectangle.Inflate(bounds, -4, -4)
            ' None is shown as the inset rectangle crossed by one diagonal.
            g.DrawLine(pen, b.X, b.Y, b.Right, b.Bottom)
            g.DrawRectangle(pen, b)
        Else
            Dim p() As Vector2d = arrowPoints(style),
                pkt() As Vector2d = arrowPointsPool(style),
                anchorPt, toPoint As Vector2d
            Dim s As Double
            Dim ptf() As PointF
            Dim t11 As MainClassLibrary.Matrix = MainClassLibrary.Matrix.Identity(2)
            ' The arrow size follows the item height; a 16-pixel item gives s = 160, so a closed
            ' triangle is 0.06 × 160 = 9.6 pixels long and 3.2 pixels wide.
            s = 10 * bounds.Height
            ' Both points lie at half the height, so the rotation angle below is zero and the
            ' arrow points in +x.
            anchorPt = New Vector2d(bounds.Width / 4, bounds.Height / 2)
            toPoint = New Vector2d(3 * bounds.Width / 4, bounds.Height / 2)
            '1. scale
            t11(0, 0) *= s
            t11(1, 1) *= s
            '3. rotate
            Vector2d.Rotate(t11, toPoint, Vector2d.Angle(toPoint - anchorPt))
            '4. translate
            Vector2d.Translate(t11, toPoint)
            'multiply the constant arrow points by the transformation matrix and store
            'the transformed points in pkt()
            Vector2d.Transform(p, pkt, t11)

            'transform the points a second time into local coordinates of the arrow
            'with local origin situated at the anchor
            ptf = ToPCS(pkt, bounds)

            'draw the arrow head
            Select Case style
                Case ArrowStyleEnum.Arch
                    g.FillPolygon(fillBrush, ptf)
                    g.DrawPolygon(pen, ptf)
                Case ArrowStyleEnum.CircleEmpty, ArrowStyleEnum.CircleFilled
                    ' ToPCS(distance) returns its input unchanged, so a 160 scale gives a circle
                    ' radius of 2.4 pixels.
                    Dim r As Single = CSng(ToPCS(0.015 * s))
                    If style = ArrowStyleEnum.CircleFilled Then
                        g.FillEllipse(fillBrush, ptf(0).X - r, ptf(0).Y - r, 2 * r, 2 * r)
                    End If
                    g.DrawEllipse(pen, ptf(0).X - r, ptf(0).Y - r, 2 * r, 2 * r)
                Case ArrowStyleEnum.None
                    'noting to draw
                Case ArrowStyleEnum.SquareEmpty, ArrowStyleEnum.SquareFilled
                    If style = ArrowStyleEnum.SquareFilled Then
                        g.FillPolygon(fillBrush, ptf)
                    End If
                    g.DrawPolygon(pen, ptf)
                Case ArrowStyleEnum.Tick
                    g.FillPolygon(fillBrush, ptf)
                    g.DrawPolygon(pen, ptf)
                Case ArrowStyleEnum.RightTriangleClosedEmpty, ArrowStyleEnum.RightTriangleClosedFilled,
                     ArrowStyleEnum.RightTriangleClosedEmptyFlip, ArrowStyleEnum.RightTriangleClosedFilledFlip,
                     ArrowStyleEnum.TriangleClosedEmpty, ArrowStyleEnum.TriangleClosedFilled
                    If style = ArrowStyleEnum.TriangleClosedFilled OrElse
                     style = ArrowStyleEnum.RightTriangleClosedFilled OrElse
                     style = ArrowStyleEnum.RightTriangleClosedFilledFlip Then
                        g.FillPolygon(fillBrush, ptf)
                    End If
                    g.DrawPolygon(pen, ptf)
                Case ArrowStyleEnum.RightTriangleOpen, ArrowStyleEnum.RightTriangleOpenFlip,
                     ArrowStyleEnum.TriangleOpen
                    ' ToPCS flips y against bounds.Bottom. With bounds.Y = 32 and Height = 16, the
                    ' local y of 8 maps to 48 - 8 = 40, which matches the leader line's start at
                    ' bounds.Y + Height / 2.
                    g.DrawLines(pen, ptf)
            End Select 'Style

            'draw the line from midpoint of textbox to the arrowhead
            g.DrawLine(pen, New PointF(CType(bounds.X + bounds.Width / 4, Single),
                                       CType(bounds.Y + bounds.Height / 2, Single)),
                       ToPCS(t11 * arrowAnchors(style), bounds))
        End If
    End Sub
    ''' <summary>
    ''' Returns the local attachment point for the leader line on the -x side of the tip, given in
    ''' local units before scaling.
    ''' </summary>
    Private Shared Function GetArrowAnchor(ByVal style As ArrowStyleEnum) As Vector2d
        Select Case style
            Case ArrowStyleEnum.Arch
                Return New Vector2d
            Case ArrowStyleEnum.CircleEmpty, ArrowStyleEnum.CircleFilled
                ' A point on the rim of the radius 0.015 circle that is centred on the tip.
                Return New Vector2d(-0.015, 0)
            Case ArrowStyleEnum.SquareEmpty, ArrowStyleEnum.SquareFilled
                ' The back edge of the square, whose half-side is also 0.0168.
                Return New Vector2d(-0.0168, 0)
            Case ArrowStyleEnum.Tick
                Return New Vector2d
            Case ArrowStyleEnum.RightTriangleClosedEmpty, ArrowStyleEnum.RightTriangleClosedFilled,
                ArrowStyleEnum.RightTriangleClosedEmptyFlip, ArrowStyleEnum.RightTriangleClosedFilledFlip,
                ArrowStyleEnum.TriangleClosedEmpty, ArrowStyleEnum.TriangleClosedFilled
                ' The middle of the back edge of the closed triangles, whose base is at x = -0.06.
                Return New Vector2d(-0.06, 0)
            Case ArrowStyleEnum.RightTriangleOpen, ArrowStyleEnum.RightTriangleOpenFlip,
                 ArrowStyleEnum.TriangleOpen
                Return New Vector2d
            Case ArrowStyleEnum.None
                Return New Vector2d
            Case Else
                ' Styles not handled here return Nothing.
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Final arrow scale is the product of the base scale, the annotation scale and the unit
    ''' factor; with 1, 2 and 1.5 the result is 3.
    ''' </summary>
    Public Function GetArrowScale(ByVal baseArrowScale As Double, annoScale As Double) As Double
        Return baseArrowScale * annoScale * Me.arrowScale
    End Function
    ''' <summary>
    ''' Shape outlines in local units, with the tip at the origin and the tail toward -x. The number
    ''' of points sets how each style is drawn: polygon, polyline, or a single centre point.
    ''' </summary>
    Private Shared Function GetBaseArrowPoints(ByVal style As ArrowStyleEnum) As Vector2d()
        Select Case style
            ' The six points visit the origin twice, which gives two barbs that meet at the tip.
            Case ArrowStyleEnum.Arch
                Dim pkt(5) As Vector2d
                pkt(0) = New Vector2d(0, 0)
                pkt(1) = New Vector2d(-0.0516, 0.03)
                pkt(2) = New Vector2d(-0.0378, 0.0462)
                pkt(3) = New Vector2d(0, 0)
                pkt(4) = New Vector2d(-0.0378, -0.0462)
                pkt(5) = New Vector2d(-0.0516, -0.03)
                Return pkt
            Case ArrowStyleEnum.CircleEmpty, ArrowStyleEnum.CircleFilled
                Return {New Vector2d}
            Case ArrowStyleEnum.SquareEmpty, ArrowStyleEnum.SquareFilled
                ' A square of side 2 × 0.0168 centred on the tip.
                Dim s As Double = 0.0168
                Dim pkt(3) As Vector2d
                pkt(0) = New Vector2d(-s, s)
                pkt(1) = New Vector2d(-s, -s)
                pkt(2) = New Vector2d(s, -s)
                pkt(3) = New Vector2d(s, s)
                Return pkt
            Case ArrowStyleEnum.Tick
                ' Four corners of a thin bar set diagonally across the origin.
                Dim s As Double = 0.0234, d As Double = 0.0162
                Dim pkt(3) As Vector2d
                pkt(0) = New Vector2d(s, -d)
                pkt(1) = New Vector2d(-d, s)
                pkt(2) = New Vector2d(-s, d)
                pkt(3) = New Vector2d(d, -s)
                Return pkt
            ' The right angle is at (-0.06, 0), so the triangle lies only on the +y side of the
            ' shaft; the Flip variant below mirrors it to -y.
            Case ArrowStyleEnum.RightTriangleClosedEmpty, ArrowStyleEnum.RightTriangleClosedFilled
                Dim pkt(2) As Vector2d
                pkt(0) = New Vector2d(-0.06, 0.01)
                pkt(1) = New Vector2d(-0.06, 0)
                pkt(2) = New Vector2d(0, 0)
                Return pkt
            Case ArrowStyleEnum.RightTriangleClosedEmptyFlip, ArrowStyleEnum.RightTriangleClosedFilledFlip
                Dim pkt(2) As Vector2d
                pkt(0) = New Vector2d(-0.06, -0.01)
                pkt(1) = New Vector2d(-0.06, 0)
                pkt(2) = New Vector2d(0, 0)
                Return pkt
            ' Open styles list their points in drawing order for DrawLines; the three-point
            ' TriangleOpen runs from one barb through the tip to the other.
            Case ArrowStyleEnum.RightTriangleOpen
                Dim pkt(1) As Vector2d
                pkt(0) = New Vector2d(-0.0522, 0.03)
                pkt(1) = New Vector2d(0, 0)
                Return pkt
            Case ArrowStyleEnum.RightTriangleOpenFlip
                Dim pkt(1) As Vector2d
                pkt(0) = New Vector2d(-0.0522, -0.03)
                pkt(1) = New Vector2d(0, 0)
                Return pkt
            Case ArrowStyleEnum.TriangleClosedEmpty, ArrowStyleEnum.TriangleClosedFilled
                Dim pkt(2) As Vector2d
                pkt(0) = New Vector2d(-0.06, 0.01)
                pkt(1) = New Vector2d(-0.06, -0.01)
                pkt(2) = New Vector2d(0, 0)
                Return pkt
            Case ArrowStyleEnum.TriangleOpen
                Dim pkt(2) As Vector2d
                pkt(0) = New Vector2d(-0.0522, 0.03)
                pkt(1) = New Vector2d(0, 0)
                pkt(2) = New Vector2d(-0.0522, -0.03)
                Return pkt
            Case ArrowStyleEnum.None
                Return {New Vector2d}
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Gives how far back from the tip the head reaches, scaled. It uses the same local sizes as
    ''' the shapes, so a closed triangle at scale 2 gives 0.12.
    ''' </summary>
    Public Shared Function GetArrowHeadLength(ByVal style As ArrowStyleEnum, ByVal scale As Double) As Double
        Select Case style
            Case ArrowStyleEnum.None
                Return 0.0
            Case ArrowStyleEnum.Arch, ArrowStyleEnum.CircleEmpty, ArrowStyleEnum.CircleFilled, ArrowStyleEnum.Tick, ArrowStyleEnum.RightTriangleOpen, ArrowStyleEnum.RightTriangleOpenFlip, ArrowStyleEnum.TriangleOpen
                ' These styles share the circle's radius length, 0.015 scaled.
                Return scale * 0.015
            Case ArrowStyleEnum.SquareEmpty, ArrowStyleEnum.SquareFilled
                Return scale * 0.0168
            Case ArrowStyleEnum.RightTriangleClosedEmpty, ArrowStyleEnum.RightTriangleClosedFilled,
            ArrowStyleEnum.RightTriangleClosedEmptyFlip, ArrowStyleEnum.RightTriangleClosedFilledFlip, ArrowStyleEnum.TriangleClosedEmpty, ArrowStyleEnum.TriangleClosedFilled
                Return scale * 0.06
            Case Else
                ' Returns Nothing for styles not handled above, which as a Double is zero.
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Preview distances need no unit change, so the value is passed through.
    ''' </summary>
    Public Shared Function ToPCS(ByVal distance As Double) As Double
        Return distance
    End Function
    ''' <summary>
    ''' Keeps x as it is and measures y up from bounds.Bottom, so a larger local y is drawn higher
    ''' on the screen.
    ''' </summary>
    Public Shared Function ToPCS(ByVal x As Double, ByVal y As Double, ByVal bounds As Rectangle) As PointF
        'transforms the 2d local coordinate (x,y) to PCS point used to position
        'leader lines on the screen, given the bouds of a text box
        Dim pf As New PointF(CType(x, Single), CType(bounds.Bottom - y, Single))
        Return pf
    End Function
    Public Shared Function ToPCS(ByVal p As Vector2d, ByVal bounds As Rectangle) As PointF
        'transforms the 2d local coordinate to PCS point used to position
        'leader lines on the screen, given the bouds of a text box
        Return ToPCS(p(0), p(1), bounds)
    End Function
    Public Shared Function ToPCS(ByVal points() As Vector2d, ByVal bounds As Rectangle) As PointF()
        ' Converts each point with the single-point overload and keeps the input order, which
        ' polygons and polylines depend on.
        Return Array.ConvertAll(points, Function(p) ToPCS(p, bounds))
    End Function
End Class
