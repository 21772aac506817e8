' Shows a live view of a 2D mesh while it is being built, and lets the user pause, single-step,
' throttle or cancel the meshing work. ShowDialog stores a worker delegate that OnShown starts
' asynchronously. The worker calls Pause and RefreshElements from its own thread; these calls are
' marshalled onto the UI thread, where the nested Panel snapshots the mesh and draws it. While
' paused, the UI thread spins in a sleep-and-DoEvents loop until a button clears the shared pause
' flag, and the worker stays blocked in Invoke until then. When the worker ends, its callback
' keeps any exception text for the Stack button and closes the dialog.
Imports TormeVex.Meshing
Imports MainClassLibrary
Imports System.ComponentModel

Partial Friend Class MeshingDebugDialog
    Inherits Form
#Region "panel"
    Partial Private Class Panel
        Inherits PanelOwnerDraw
        Implements ITransformPCS

        Public Sub New()
            Call MyBase.New
        End Sub
        ''' <summary>
        ''' Blue marks are drawn two pixels larger than red ones, so a vertex that is in both lists
        ''' still shows both circles.
        ''' </summary>
        Private blueVertices As New List(Of Drawing.PointF)({})
        ''' <summary>
        ''' Set by the dialog constructor; DrawCrossSection reads the handles checkbox through it,
        ''' so drawing before it is set fails.
        ''' </summary>
        Friend debugDialog As MeshingDebugDialog
        Private edge() As Drawing.PointF
        ''' <summary>
        ''' Stays False until ResetLayout finds a mesh and non-zero panel and mesh sizes, so
        ''' UpdateElements keeps retrying the fit until then.
        ''' </summary>
        Private isLayoutSet As Boolean
        Private lMesh As TormeVex.Meshing.Mesh
        ''' <summary>
        ''' polys, hasParent, txts and txtsP are index-aligned: entry k of each describes the k-th
        ''' mesh element from the last UpdateElements call.
        ''' </summary>
        Private polys As New List(Of Drawing.PointF())()
        Private hasParent As New List(Of Boolean)({})
        Private redVertices As New List(Of Drawing.PointF)({})
        Private refiningElement() As Drawing.PointF
        ''' <summary>
        ''' Vertex mark radius in model units, set by ResetLayout to a thousandth of the laid-out
        ''' box diagonal and converted to pixels at draw time, so marks grow when zooming in.
        ''' </summary>
        Private vRadius As Single = 1
        Private shp() As Drawing.PointF
        Friend txt As String = ""
        Private txts As New List(Of String)({})
        Private txtsP As New List(Of Drawing.PointF)({})
        ''' <summary>
        ''' Visible model rectangle. Its location is the lower-left corner that FromPCS and ToPCS
        ''' measure from, and its size is the panel size times the scale factor.
        ''' </summary>
        Private currentViewLimit As New BoxAligned
        Private isPanning As Boolean
        Private layoutBox As New BoundingBox
        Private maxViewScale As Double
        Private minViewScale As Double
        ''' <summary>
        ''' Snapshot of the view taken at each panning step, used as the base for the next shift.
        ''' </summary>
        Private oldViewLimit As New BoxAligned
        Private panningBasePoint As Drawing.Point
        ''' <summary>
        ''' Model units per pixel, so larger values zoom out; SetViewLimit and OnMouseWheel keep it
        ''' between minViewScale and maxViewScale.
        ''' </summary>
        Private FCS_PCSScaleFactor As Double = 1.0#
        Public Property Mesh() As TormeVex.Meshing.Mesh
            Get
                Return lMesh
            End Get
            Set(value As TormeVex.Meshing.Mesh)
                lMesh = value
            End Set
        End Property
        ''' <summary>
        ''' Draws back to front: shaded parented elements, all element outlines, the shape, the
        ''' edge, the refining element, the vertex marks, the optional handle labels and the status
        ''' text, then Render presents the result. The shape is blue when there are no elements and
        ''' yellow over them.
        ''' </summary>
        Public Sub DrawCrossSection()
            If lMesh Is Nothing Then Return
            Dim g As Drawing.Graphics = Me.Graphics
            Dim bd As Drawing.SolidBrush
            Dim pen As New Drawing.Pen(Drawing.Brushes.Black)
            g.Clear(Drawing.Color.White)
            bd = New Drawing.SolidBrush(Drawing.Color.FromArgb(100, Drawing.Color.Gray))
            Dim i As Integer
            ' i tracks the position in polys so that hasParent(i) belongs to the same element;
            ' only elements with a parent shape are filled in translucent gray.
            For Each sh As Drawing.PointF() In polys
                If hasParent(i) Then
                    g.FillPolygon(bd, ToPCS(sh))
                End If
                i += 1
            Next
            bd.Dispose()
            pen.Dispose()
            pen = New Drawing.Pen(Drawing.Brushes.Black, 1)
            For Each sh As Drawing.PointF() In polys
                g.DrawPolygon(pen, ToPCS(sh))
            Next
            pen.Dispose()
            If polys.Count = 0 Then
                pen = New Drawing.Pen(Drawing.Brushes.Blue, 2)
            Else
                pen = New Drawing.Pen(Drawing.Brushes.Yellow, 2)
            End If
            If shp IsNot Nothing Then g.DrawPolygon(pen, ToPCS(shp))
            If edge IsNot Nothing Then
                pen.Dispose()
                pen = New Drawing.Pen(Drawing.Brushes.Green, 2)
                g.DrawLine(pen, ToPCS(edge(0).X, edge(0).Y), ToPCS(edge(1).X, edge(1).Y))
            End If
            pen.Dispose()
            If refiningElement IsNot Nothing Then
                g.FillPolygon(Drawing.Brushes.Pink, ToPCS(refiningElement))
                g.DrawPolygon(Drawing.Pens.Red, ToPCS(refiningElement))
            End If
            Dim rad As Single = ToPCS(vRadius)
            For Each vert As Drawing.PointF In redVertices
                Dim pt As Drawing.PointF = ToPCS(vert.X, vert.Y)
                g.DrawEllipse(Drawing.Pens.Red, pt.X - rad, pt.Y - rad, 2 * rad, 2 * rad)
            Next
            ' Blue marks and the handle circles use this radius, two pixels wider than the red
            ' marks.
            rad = ToPCS(vRadius) + 2
            For Each vert As Drawing.PointF In blueVertices
                Dim pt As Drawing.PointF = ToPCS(vert.X, vert.Y)
                g.DrawEllipse(Drawing.Pens.Blue, pt.X - rad, pt.Y - rad, 2 * rad, 2 * rad)
            Next
            If debugDialog.chkbDrawHandles.Checked Then
                ' Labels are the 1-based element numbers, drawn at each element's first vertex.
                For i = 0 To txts.Count - 1
                    Dim pt As Drawing.PointF = ToPCS(txtsP(i).X, txtsP(i).Y)
                    g.DrawString(txts(i), Font, Drawing.Brushes.Black, pt)
                    g.DrawEllipse(Drawing.Pens.Gray, pt.X - rad, pt.Y - rad, 2 * rad, 2 * rad)
                Next
            End If
            If txt <> "" Then
                g.DrawString(txt, Font, Drawing.Brushes.Black, 10, 10)
            End If
            Render()
        End Sub
        ''' <summary>
        ''' Takes a snapshot of the mesh elements (shaded where they belong to a shape, numbered for
        ''' the handles option), the marked vertices, shape, edge and refining element, then redraws.
        ''' </summary>
        Friend Sub UpdateElements(e As Mesh.Element3, redVerts As IEnumerable(Of Mesh.Vertex), blueVerts As IEnumerable(Of Mesh.Vertex), s As Mesh.Shape, ed As Mesh.Edge, text As String)
            ' The view is fitted to the mesh only on the first successful layout; later calls keep
            ' the current pan and zoom until a resize.
            If Not isLayoutSet Then ResetLayout()
            polys.Clear() : hasParent.Clear() : txts.Clear() : txtsP.Clear()
            ' Coordinates are copied into new Single points, so later mesh changes do not alter
            ' what is drawn until the next call. Only the first two coordinates of each vertex are
            ' used.
            For Each el As Mesh.Element In lMesh.Elements
                Dim pts(el.VertexBound) As Drawing.PointF
                For i As Integer = 0 To el.VertexBound
                    pts(i) = New Drawing.PointF(CSng(el(i)(0)), CSng(el(i)(1)))
                Next
                polys.Add(pts)
                hasParent.Add(el.ParentShape IsNot Nothing)
                ' Count after Add gives a 1-based label: the first element is labelled 1.
                txts.Add(polys.Count.ToString)
                txtsP.Add(pts(0))
            Next
            redVertices.Clear()
            If redVerts IsNot Nothing Then redVertices.AddRange(From v In redVerts Select New Drawing.PointF(CSng(v(0)), CSng(v(1))))
            blueVertices.Clear()
            If blueVerts IsNot Nothing Then blueVertices.AddRange(From v In blueVerts Select New Drawing.PointF(CSng(v(0)), CSng(v(1))))
            shp = If(s Is Nothing, Nothing, (From p In s.Points Select New Drawing.PointF(CSng(p(0)), CSng(p(1)))).ToArray)
            edge = If(ed Is Nothing, Nothing, (From v In ed.lVertices Select New Drawing.PointF(CSng(v(0)), CSng(v(1)))).ToArray)
            ' Only the first three vertices of the refining element are drawn.
            refiningElement = If(e Is Nothing, Nothing, (From i In Enumerable.Range(0, 3) Select New Drawing.PointF(CSng(e.Vertices(i)(0)), CSng(e.Vertices(i)(1)))).ToArray)
            txt = text
            DrawCrossSection()
        End Sub
        Private Function ToPCS(points() As Drawing.PointF) As Drawing.PointF()
            Return Array.ConvertAll(points, Function(p) ToPCS(p.X, p.Y))
        End Function
        ''' <summary>
        ''' Fits the view to the mesh bounding box enlarged by a fifth of its diagonal, and sets the
        ''' zoom range from that box and the panel size. Example: an enlarged diagonal of 50 on a
        ''' 300 by 200 panel gives maxViewScale 50/500*10 = 1 unit per pixel and minViewScale
        ''' 0.000001.
        ''' </summary>
        Private Sub ResetLayout()
            ' With no mesh, or with a zero panel or mesh size, the zoom range collapses to exactly
            ' 1 and isLayoutSet stays False, so the fit is tried again later.
            If lMesh Is Nothing OrElse Me.Height = 0 OrElse Me.Width = 0 OrElse lMesh.BoundingBox.Width = 0 OrElse lMesh.BoundingBox.Height = 0 Then
                maxViewScale = 1
                minViewScale = 1
                Return
            End If
            Call Box.Assign(lMesh.BoundingBox, layoutBox)
            Call Box.Inflate(layoutBox, layoutBox.Diagonal * 0.2)
            maxViewScale = layoutBox.Diagonal / (Me.Height + Me.Width) * 10
            minViewScale = maxViewScale * 0.000001
            SetViewLimit(layoutBox)
            vRadius = layoutBox.Diagonal * 0.001
            isLayoutSet = True
        End Sub
        Protected Overrides Sub OnBackColorChanged(e As EventArgs)
            MyBase.OnBackColorChanged(e)
            Call DrawCrossSection()
        End Sub
        ''' <summary>
        ''' The middle button starts panning; capturing the mouse keeps move and up events arriving
        ''' when the pointer leaves the panel.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            If e.Button = MouseButtons.Middle Then
                isPanning = True
                Me.Capture = True
                panningBasePoint.X = e.X
                panningBasePoint.Y = e.Y
                oldViewLimit.SetValues(currentViewLimit)
            End If
            MyBase.OnMouseDown(e)
        End Sub
        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            ' Taking focus on hover lets the panel receive mouse wheel events without a click.
            If Not Me.Focused Then Call Me.Focus()
            If isPanning Then
                ' The model-space difference between the last and current pointer positions shifts
                ' the view opposite to the drag, so the drawing follows the pointer. Rebasing
                ' after each move makes the shifts add up step by step.
                Dim v As Vector2d = FromPCS(panningBasePoint.X, panningBasePoint.Y)
                Dim vNext As Vector2d = FromPCS(e.X, e.Y)
                Dim delta As Vector2d = v - vNext
                Call Vector2d.Assign(oldViewLimit.Location + delta, currentViewLimit.Location)
                panningBasePoint.X = e.X
                panningBasePoint.Y = e.Y
                oldViewLimit.SetValues(currentViewLimit)
                Call DrawCrossSection()
            End If
            MyBase.OnMouseMove(e)
        End Sub
        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            If e.Button = MouseButtons.Middle AndAlso isPanning Then
                isPanning = False
                Me.Capture = False
                Cursor = Cursors.Default
            End If
            MyBase.OnMouseUp(e)
        End Sub
        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            ' Each wheel notch of 120 scales by 1.5: one notch up gives f = 1/1.5 and zooms in,
            ' one notch down gives 1.5 and zooms out. A step that would leave the allowed range is
            ' ignored entirely rather than clamped.
            Dim f As Double = 1.5 ^ (-e.Delta / 120.0#)
            If FCS_PCSScaleFactor * f < minViewScale Then Exit Sub
            If FCS_PCSScaleFactor * f > maxViewScale Then Exit Sub
            ' The model point under the pointer is taken before the scale changes; moving the view
            ' origin toward it by the factor f keeps that point under the pointer. Example: origin
            ' 0, pointer at model 10 and f = 0.5 give a new origin of 10 + (0 - 10) * 0.5 = 5.
            Dim pOnPlane As Vector2d = FromPCS(e.X, e.Y)
            FCS_PCSScaleFactor *= f
            Dim v As Vector2d = currentViewLimit.Location - pOnPlane
            currentViewLimit.SetValues(pOnPlane + v * f, currentViewLimit.Width * f, currentViewLimit.Height * f)
            Call DrawCrossSection()
            MyBase.OnMouseWheel(e)
        End Sub
        ''' <summary>
        ''' Every resize refits the view to the mesh, discarding the current pan and zoom.
        ''' </summary>
        Protected Overrides Sub OnResize(eventargs As EventArgs)
            MyBase.OnResize(eventargs)
            Call ResetLayout()
        End Sub
        Public Function FromPCS(distance As Single) As Double Implements ITransformPCS.FromPCS
            Return distance * FCS_PCSScaleFactor
        End Function
        ''' <summary>
        ''' Inverse of ToPCS: pixel y grows downward, so it is measured from the panel's bottom edge
        ''' before scaling and adding the view origin.
        ''' </summary>
        Public Function FromPCS(x As Single, y As Single) As Vector2d Implements ITransformPCS.FromPCS
            Dim result As New Vector2d(x * FCS_PCSScaleFactor + currentViewLimit.Left, (Me.Height - y) * FCS_PCSScaleFactor + currentViewLimit.Bottom)
            Return result
        End Function
        ''' <summary>
        ''' Uses the rectangle's bottom-left pixel as the box corner, so the box is anchored at its
        ''' lower-left point in model space.
        ''' </summary>
        Public Function FromPCS(rf As Drawing.RectangleF) As IBox Implements ITransformPCS.FromPCS
            Return New BoxAligned(FromPCS(rf.Left, rf.Bottom), FromPCS(rf.Width), FromPCS(rf.Height))
        End Function
        Public Function ToPCS(distance As Double) As Single Implements ITransformPCS.ToPCS
            Return distance / FCS_PCSScaleFactor
        End Function
        Public Function ToPCS(x As Double, y As Double) As Drawing.PointF Implements ITransformPCS.ToPCS
            Dim xPCS As Double
            Dim yPCS As Double
            ToPCS(x, y, xPCS, yPCS)
            Dim result As New Drawing.PointF(CSng(xPCS), CSng(yPCS))
            Return result
        End Function
        ''' <summary>
        ''' Maps model to pixel coordinates: x is offset from the view's left edge and divided by
        ''' the scale, and y is flipped so that model up is screen up. Example: scale 0.5, view left
        ''' 10, bottom 0 and panel height 200 map model (20, 30) to pixel (20, 140).
        ''' </summary>
        Public Sub ToPCS(x As Double, y As Double, ByRef xPCS As Double, ByRef yPCS As Double) Implements ITransformPCS.ToPCS
            xPCS = (x - currentViewLimit.Left) / FCS_PCSScaleFactor
            yPCS = (Me.Height) - (y - currentViewLimit.Bottom) / FCS_PCSScaleFactor
        End Sub
        Public Function ToPCS(p As Vector2d) As Drawing.PointF Implements ITransformPCS.ToPCS
            Return ToPCS(p(0), p(1))
        End Function
        Public Function ToPCS(points() As Vector2d) As Drawing.PointF() Implements ITransformPCS.ToPCS
            Return Array.ConvertAll(Of Vector2d, Drawing.PointF)(points, AddressOf ToPCS)
        End Function
        ''' <summary>
        ''' Returns the pixel position of the box's top-left corner as both the rect origin and the
        ''' center, plus the angle of the top edge in pixel space in degrees, for drawing a rotated
        ''' rectangle.
        ''' </summary>
        Public Sub ToPCS(box As IBox, ByRef rect As Drawing.RectangleF, ByRef center As Drawing.PointF, ByRef angle As Single) Implements ITransformPCS.ToPCS
            Dim topRight As Drawing.PointF = ToPCS(box.GetTopRight)
            center = ToPCS(box.GetTopLeft)
            angle = Vector2d.Angle(topRight.X - center.X, topRight.Y - center.Y) * 180.0# / Math.PI
            rect.X = center.X
            rect.Y = center.Y
            rect.Width = ToPCS(box.Width)
            rect.Height = ToPCS(box.Height)
        End Sub
        ''' <summary>
        ''' Converts an arc to GDI form: the pixel bounding square of the circle, with angles turned
        ''' into degrees and negated because the y axis is flipped. Example: a start angle of pi/2
        ''' becomes 360 - 90 = 270, which points up on screen in GDI.
        ''' </summary>
        Public Sub ToPCS(center As Vector2d, radiusWCS As Double, startAngleWCS As Double, sweepAngleWCS As Double, ByRef rect As Drawing.RectangleF, ByRef startAnglePCS As Single, ByRef sweepAnglePCS As Single) Implements ITransformPCS.ToPCS
            Dim radiusPCS As Double = ToPCS(radiusWCS)
            Dim centerPCS As Drawing.PointF = ToPCS(center)
            rect.X = centerPCS.X - radiusPCS
            rect.Y = centerPCS.Y - radiusPCS
            rect.Width = 2 * radiusPCS
            rect.Height = rect.Width
            startAnglePCS = 360.0# - 180 / Math.PI * startAngleWCS
            sweepAnglePCS = -180 / Math.PI * sweepAngleWCS
        End Sub
        ''' <summary>
        ''' Picks the scale at which the whole requested box fits the panel, using the larger of the
        ''' width and height ratios, and clamps it to the zoom range. It then widens the view to
        ''' fill the panel and centres it on the box. Example: a 100 by 50 box on a 200 by 200 panel
        ''' gives scale 0.5 and a 100 by 100 view, shifted down 25 units to centre the box
        ''' vertically.
        ''' </summary>
        Private Sub SetViewLimit(newViewLimit As IBox)
            Dim c As Integer = Me.Height
            Dim iX As Integer = Me.Width
            Dim windowWidth As Double = newViewLimit.Width
            Dim windowHeight As Double = newViewLimit.Height
            If (iX < 0) Then iX = CInt(0.5 * Me.Width)
            Dim scaleTemp As Double = System.Math.Max(windowWidth / iX, windowHeight / c)
            If (scaleTemp > maxViewScale) Then
                FCS_PCSScaleFactor = maxViewScale
            ElseIf (scaleTemp < minViewScale) Then
                FCS_PCSScaleFactor = minViewScale
            Else
                FCS_PCSScaleFactor = scaleTemp
            End If
            windowWidth = FCS_PCSScaleFactor * iX
            windowHeight = FCS_PCSScaleFactor * c
            Dim basePoint As New Vector2d((newViewLimit.Left + newViewLimit.Right - windowWidth) / 2.0#, (newViewLimit.Top + newViewLimit.Bottom - windowHeight) / 2.0#)
            currentViewLimit.SetValues(basePoint, windowWidth, windowHeight)
        End Sub
    End Class
#End Region
    Private lIsMeshingPaused As Boolean
    ''' <summary>
    ''' Time of the last drawn refresh, used to throttle refreshes to one per 200 ms while skipping.
    ''' </summary>
    Private lastRefresh As Date
    Private mesh As Meshing.Mesh
    Private ownerForm As Form
    ''' <summary>
    ''' Set by Step so that the run pauses again at the next Pause or refresh.
    ''' </summary>
    Private pauseAtNext As Boolean
    ''' <summary>
    ''' Holds the worker's stack trace from its last Pause or refresh, or the text of the exception
    ''' it ended with; the Stack button shows it.
    ''' </summary>
    Private stack As String = ""
    ''' <summary>
    ''' Mesh status during which refreshes are throttled; Skip sets it to the current status and
    ''' Step resets it to NotBegun.
    ''' </summary>
    Private lSkipStatus As TormeVex.Meshing.Mesh.StatusEnum = TormeVex.Meshing.Mesh.StatusEnum.NotBegun
    Public Property IsMeshingPaused() As Boolean
        Get
            Return lIsMeshingPaused
        End Get
        Set(value As Boolean)
            ' Once the mesh is canceled, the pause flag can no longer be changed through this
            ' property.
            If mesh.Status = TormeVex.Meshing.Mesh.StatusEnum.Canceled Then Return
            UpdateText(value)
            lIsMeshingPaused = value
        End Set
    End Property
    Public ReadOnly Property SkipStatus() As TormeVex.Meshing.Mesh.StatusEnum
        Get
            Return lSkipStatus
        End Get
    End Property
    ''' <summary>
    ''' Skipping resumes the run and throttles redraws for as long as the mesh stays in its current
    ''' status.
    ''' </summary>
    Private Sub bSkip_Click(sender As Object, e As EventArgs) Handles bSkip.Click
        lSkipStatus = mesh.Status
        If lIsMeshingPaused Then lIsMeshingPaused = False
    End Sub
    Private Sub bStack_Click(sender As Object, e As EventArgs) Handles bStack.Click
        Call LogForm.Show(Me, "Stack Trace", stack, MessageBoxIcon.Asterisk)
    End Sub
    Private Sub bStep_Click(sender As Object, e As EventArgs) Handles bStep.Click
        ' Step only works while paused. It clears the skip status so that every refresh draws, and
        ' arms pauseAtNext so the run stops at the next Pause or refresh.
        If Not lIsMeshingPaused Then Return
        lSkipStatus = TormeVex.Meshing.Mesh.StatusEnum.NotBegun
        pauseAtNext = True
        IsMeshingPaused = False
    End Sub
    Private Sub bPause_Click(sender As Object, e As EventArgs) Handles bPause.Click
        IsMeshingPaused = Not IsMeshingPaused
    End Sub
    Private Sub bCancel_Click(sender As Object, e As EventArgs) Handles bCancel.Click
        ' The field is set directly because the property setter ignores changes once the mesh is
        ' canceled; clearing it frees any pause loop.
        mesh.CancelUI()
        lIsMeshingPaused = False
        Call UpdateText(False)
    End Sub
    Private Sub chkbDrawHandles_CheckedChanged(sender As Object, e As EventArgs) Handles chkbDrawHandles.CheckedChanged
        Call pnl.DrawCrossSection()
    End Sub
    Private Sub CloseIfVisible()
        ' The guard avoids closing a dialog that is already hidden or closed.
        If Not Me.Visible Then Return
        Call Me.Close()
    End Sub
    Protected Overrides Sub OnClosed(e As EventArgs)
        MyBase.OnClosed(e)
    End Sub
    ''' <summary>
    ''' Runs when the worker delegate ends. EndInvoke rethrows any exception the worker raised, and
    ''' its text is kept for the Stack button; the dialog is then closed on the UI thread.
    ''' </summary>
    Private Sub DelegateCallback(ar As IAsyncResult)
        Try
            Call [delegate].EndInvoke(ar)
        Catch ex As Exception
            stack = ex.ToString()
        End Try
        Call Me.TryInvoke(New IO1.GenericDelegate(AddressOf CloseIfVisible))
    End Sub
#Region "constructors/destructor"
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        Call InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.pnl.debugDialog = Me
    End Sub
#End Region
    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        ' Clearing the pause flag lets any pause loop exit, so a blocked worker can continue while
        ' the dialog closes.
        lIsMeshingPaused = False
        mesh.ShowMeshingDialog = False
        MyBase.OnClosing(e)
    End Sub
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Call pnl.DrawCrossSection()
    End Sub
    ''' <summary>
    ''' The worker is started only after the dialog is on screen, asynchronously, with the dialog
    ''' and its arguments, so the UI thread stays free to draw and handle button clicks. Only
    ''' ShowDialog sets the delegate.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If [delegate] Is Nothing Then Return
        Call [delegate].BeginInvoke(Me, delegateArgs, AddressOf DelegateCallback, Nothing)
    End Sub
    Dim [delegate] As MeshDialogDelegate
    Dim delegateArgs As Object
#Region "public methods"
    ''' <summary>
    ''' When called from the worker, the flag is set first and the call is repeated on the UI thread
    ''' with Invoke. Invoke does not return until the UI-thread call leaves its pause loop; the
    ''' worker then waits out the frame delay from tbFrame, in milliseconds.
    ''' </summary>
    Public Sub Pause(appendMsg As String)
        lIsMeshingPaused = True
        UpdateText(lIsMeshingPaused)
        If Me.InvokeRequired Then
            stack = System.Environment.StackTrace
            Me.Invoke(New IO1.GenericDelegate1(AddressOf Pause), New Object() {appendMsg})

            Dim t0 As Date = Date.Now
            While (Date.Now - t0).TotalMilliseconds < tbFrame.Number
                System.Threading.Thread.Sleep(0)
            End While
            Return
        End If
        ' On the UI thread, pending events are handled, the message is appended below the panel
        ' text after a blank line, and the view is redrawn.
        Application.DoEvents()
        pnl.txt &= vbLf & vbLf & appendMsg
        Call pnl.DrawCrossSection()
        ' The loop sleeps in 100 ms steps and pumps events so the buttons stay responsive. The
        ' pause button, Step, Skip, Cancel and closing the dialog all end it by clearing
        ' lIsMeshingPaused.
        If pauseAtNext OrElse IsMeshingPaused Then
            IsMeshingPaused = True
            pauseAtNext = False
            While lIsMeshingPaused
                System.Threading.Thread.Sleep(100)
                Application.DoEvents()
            End While

        End If
    End Sub
    Public Sub RefreshElements(Optional e As Meshing.Mesh.Element3 = Nothing, Optional redVerts As IEnumerable(Of Meshing.Mesh.Vertex) = Nothing, Optional blueVerts As IEnumerable(Of Meshing.Mesh.Vertex) = Nothing, Optional shp As Meshing.Mesh.Shape = Nothing, Optional ed As Meshing.Mesh.Edge = Nothing, Optional text As String = "")
        Call RefreshElementsInternal(e, redVerts, blueVerts, shp, ed, text)
    End Sub
    ''' <summary>
    ''' Entry point for worker redraws. While the mesh status equals the skip status and the run is
    ''' not paused, a call within 200 ms of the last drawn refresh returns without drawing; for
    ''' example, a call 150 ms after the last one is dropped.
    ''' </summary>
    Private Sub RefreshElementsInternal(e As Meshing.Mesh.Element3, redVerts As IEnumerable(Of Meshing.Mesh.Vertex), blueVerts As IEnumerable(Of Meshing.Mesh.Vertex), shp As Meshing.Mesh.Shape, ed As Meshing.Mesh.Edge, text As String)
        If mesh.Status = lSkipStatus AndAlso Not IsMeshingPaused Then
            If (Date.Now - lastRefresh).TotalMilliseconds < 200 Then Return
        End If
        Call Me.UpdateText(lIsMeshingPaused)
        ' From the worker thread, the same call is run on the UI thread with Invoke and the worker
        ' then waits out the frame delay; lastRefresh is set by the UI-thread call.
        If InvokeRequired Then
            Application.DoEvents()
            stack = System.Environment.StackTrace
            Me.Invoke(New IO1.GenericDelegate6(AddressOf RefreshElementsInternal), New Object() {e, redVerts, blueVerts, shp, ed, text})
            Dim t0 As Date = Date.Now
            While (Date.Now - t0).TotalMilliseconds < tbFrame.Number
                System.Threading.Thread.Sleep(0)
            End While
            Return
        End If

        pnl.UpdateElements(e, redVerts, blueVerts, shp, ed, text)

        ' Same pause loop as in Pause: a pending step or an active pause blocks here, which keeps
        ' the worker waiting inside Invoke.
        If pauseAtNext OrElse IsMeshingPaused Then
            IsMeshingPaused = True
            pauseAtNext = False
            While lIsMeshingPaused
                System.Threading.Thread.Sleep(100)
                Application.DoEvents()
            End While
        End If
        lastRefresh = Date.Now
    End Sub
    Public Sub RefreshElements()
        Call RefreshElementsInternal(Nothing, Nothing, Nothing, Nothing, Nothing, "")
    End Sub
    ''' <summary>
    ''' Shows the dialog without a worker, centred over the owner when the owner is a Form. An owner
    ''' form that needs Invoke belongs to another thread, so in that case the dialog is shown
    ''' without an owner.
    ''' </summary>
    Public Overloads Sub Show(owner As IWin32Window, msh As Meshing.Mesh)
        mesh = msh
        pnl.Mesh = msh
        If Text = "" Then Text = Application.ProductName
        If owner IsNot Nothing AndAlso GetType(Form).IsAssignableFrom(owner.GetType) Then
            ownerForm = CType(owner, Form)
            StartPosition = FormStartPosition.Manual
            Me.Location = New Drawing.Point(CInt((ownerForm.Left + ownerForm.Right - Me.Width) / 2), CInt((ownerForm.Top + ownerForm.Bottom - Me.Height) / 2))
        Else
            ownerForm = Nothing
            StartPosition = FormStartPosition.CenterScreen
        End If
        If ownerForm Is Nothing OrElse ownerForm.InvokeRequired Then
            MyBase.Show()
        Else
            MyBase.Show(owner)
        End If
    End Sub
    ''' <summary>
    ''' Same placement as Show, but also stores the worker delegate that OnShown starts. It returns
    ''' when the dialog closes, which DelegateCallback does when the worker ends.
    ''' </summary>
    Public Overloads Function ShowDialog(owner As IWin32Window, msh As Meshing.Mesh, [delegate] As MeshDialogDelegate, delegateArgs As Object) As DialogResult
        mesh = msh
        pnl.Mesh = msh
        Me.[delegate] = [delegate]
        Me.delegateArgs = delegateArgs
        If Text = "" Then Text = Application.ProductName
        If owner IsNot Nothing AndAlso GetType(Form).IsAssignableFrom(owner.GetType) Then
            ownerForm = CType(owner, Form)
            StartPosition = FormStartPosition.Manual
            Me.Location = New Drawing.Point(CInt((ownerForm.Left + ownerForm.Right - Me.Width) / 2), CInt((ownerForm.Top + ownerForm.Bottom - Me.Height) / 2))
        Else
            ownerForm = Nothing
            StartPosition = FormStartPosition.CenterScreen
        End If
        If ownerForm Is Nothing OrElse ownerForm.InvokeRequired Then
            Return MyBase.ShowDialog()
        End If
        Return MyBase.ShowDialog(owner)
    End Function
#End Region
#Region "private methods"
    ''' <summary>
    ''' The title shows the mesh status text, with "...stopped" added while paused. The pause button
    ''' shows the go icon while stopped and the stop icon while running. Calls from other threads
    ''' are passed to the UI thread.
    ''' </summary>
    Private Sub UpdateText(stopped As Boolean)
        If Me.InvokeRequired Then
            Call Me.TryInvoke(New IO1.GenericDelegate1(AddressOf UpdateText), New Object() {stopped})
            Return
        End If
        Me.Text = mesh.StatusText
        If stopped Then
            Me.Text &= "...stopped"
            bPause.Image = My.Resources.Icon16_Go
        Else
            bPause.Image = My.Resources.Icon16_Stop
        End If
    End Sub
#End Region

End Class
