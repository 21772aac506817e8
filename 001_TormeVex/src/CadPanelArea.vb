' Maps a rectangle of world coordinates onto a device rectangle and renders CAD entities into it,
' whether the target is a panel, a bitmap or a metafile. GetBitmap, GetMetafile and SaveMetafile
' size their drawing surface from the view limits and the annotation scale, then call
' DrawCadPanel. DrawCadPanel builds a CadPanelArea holding the layout rectangle, the view limits
' and one scale factor, and gives it to the DrawArgs as the transform before DrawTo runs. The
' FromPCS and ToPCS overloads all share that factor and flip the y axis, so world y grows upward
' while device y grows downward.
Imports System.Drawing.Imaging
Imports MainClassLibrary

Public Class CadPanelArea
  Implements ITransformPCS
  Private layoutArea As RectangleF
  Private viewLimit As New BoxAligned
  ''' <summary>
  ''' World units per device unit, shared by every conversion; it is assigned only in DrawCadPanel.
  ''' </summary>
  Private WCS_PCSScaleFactor As Double

  Public Shared Sub DrawCadPanel(ByVal entities As System.Collections.Generic.IEnumerable(Of eEntity), ByVal layoutArea As RectangleF,
                                 ByVal layout As Layout, ByVal viewLimit As BoxAligned, ByVal fillBackground As Boolean,
                                 ByVal args As DrawArgs)
    Dim cadPanelAreaClass As New CadPanelArea
    cadPanelAreaClass.layoutArea = layoutArea
    cadPanelAreaClass.viewLimit = viewLimit
    ' Taking the larger ratio gives one uniform scale that fits the whole view both ways; e.g. a
    ' 200 x 100 view in a 100 x 100 area gives max(2, 1) = 2, so the drawing fills the width and,
    ' since world Bottom lands on the area's bottom edge, the top 50 units stay empty.
    cadPanelAreaClass.WCS_PCSScaleFactor = Math.Max(cadPanelAreaClass.viewLimit.Width/cadPanelAreaClass.layoutArea.Width,
                                                  cadPanelAreaClass.viewLimit.Height/cadPanelAreaClass.layoutArea.Height)
    args.TransformPCS = cadPanelAreaClass
    args.TransformPCSPenWidth = cadPanelAreaClass
    Dim grfx As Graphics = args.Graphics
    ' Saving first lets Restore undo both the clip and any Graphics changes made by DrawTo.
    Dim currState As Drawing2D.GraphicsState = grfx.Save
    grfx.SetClip(layoutArea)
    If fillBackground Then
      Using brush As New SolidBrush(args.BackgroundColor)
        grfx.FillRectangle(brush, Rectangle.Round(layoutArea))
      End Using
    End If
    layout.CadPanel.DrawTo(entities, args)
    grfx.Restore(currState)
  End Sub

  Public Shared Function GetBitmap(ByVal layout As Layout, ByVal entities As System.Collections.Generic.IEnumerable(Of eEntity),
                                   ByVal viewLimit As BoxAligned, ByVal resolution As Double,
                                   ByVal pixFrmt As PixelFormat, ByVal args As DrawArgs) As Bitmap
    ' Device pixels per panel length unit: the resolution is divided by the annotation scale and
    ' passed through Units.Convert from the panel's length units to inches.
    Dim px_to_in As Double =
      Units.Convert(resolution/layout.AnnotationScale,
                    (layout.CadPanel.LengthUnits), Units.GetUnits("in"))
    ' Total pixel count (width times height), checked before any Bitmap is allocated.
    Dim size_px As Integer = CInt(viewLimit.Width*px_to_in*viewLimit.Height*px_to_in)
    If size_px > 100000000 Then
      Throw New System.Exception("The requested bitmap is too large " & _
                                "(bigger than 100 megapixels). " & _
                                "Try reducing the resolution or " & _
                                "increasing the annotation scale.")
    End If
    Dim sizeF As New SizeF(CSng(viewLimit.Width*px_to_in),
                           CSng(viewLimit.Height*px_to_in))
    Dim layoutArea As New RectangleF(0, 0, sizeF.Width, sizeF.Height)
    Dim bmp As New Bitmap(CInt(layoutArea.Width), CInt(layoutArea.Height),
                          pixFrmt)
    ' A new DrawArgs built from the caller's receives the Graphics set below and the transforms
    ' set in DrawCadPanel, rather than the caller's own args object.
    Dim args1 As New DrawArgs(args)
    bmp.SetResolution(resolution, resolution)
    Using grfx As Graphics = Graphics.FromImage(bmp)
      grfx.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
      grfx.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
      grfx.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      args1.Graphics = grfx
      ' Bitmaps get the background colour filled first; the metafile paths pass False and record
      ' only the entities.
      DrawCadPanel(entities, layoutArea, layout, viewLimit, True, args1)
    End Using
    Return bmp
  End Function

  Public Shared Function GetMetafile(ByVal layout As Layout, ByVal entities As System.Collections.Generic.IEnumerable(Of eEntity),
                                     ByVal viewLimit As BoxAligned, ByVal emfType As EmfType,
                                     ByVal args As DrawArgs) As Metafile
    ' 96 device units per world unit at annotation scale 1; a scale of 2 halves the frame in each
    ' direction.
    Dim in_to_px As Double = 96/layout.AnnotationScale
    Dim sizeF As New SizeF(CSng(viewLimit.Width*in_to_px), CSng(viewLimit.Height*in_to_px))
    Dim layoutArea As New RectangleF(0, 0, sizeF.Width, sizeF.Height)
    Dim mtf As Metafile
    Using grfx As Graphics = layout.CadPanel.CreateGraphics
      mtf = New Metafile(grfx.GetHdc, emfType)
      Using grfx1 As Graphics = Graphics.FromImage(mtf)
        args.Graphics = grfx1
        ' The Metafile flag is set in args.Context only for the length of this draw and toggled
        ' back afterwards.
        args.Context = args.Context Or DrawContextEnum.Metafile
        DrawCadPanel(entities, layoutArea, layout, viewLimit, False, args)
        args.Context = args.Context Xor DrawContextEnum.Metafile
      End Using
    End Using
    Return mtf
  End Function

  Friend Sub New()
  End Sub

  Public Shared Sub SaveMetafile(ByVal path As String, ByVal layout As Layout,
                                 ByVal entities As System.Collections.Generic.IEnumerable(Of eEntity),
                                 ByVal viewLimit As BoxAligned,
                                 ByVal emfType As EmfType, ByVal args As DrawArgs)
    Dim in_to_px As Double = 96/layout.AnnotationScale
    Dim sizeF As New SizeF(CSng(viewLimit.Width*in_to_px), CSng(viewLimit.Height*in_to_px))
    Dim layoutArea As New RectangleF(0, 0, sizeF.Width, sizeF.Height)
    Dim mtf As Metafile
    Using grfx As Graphics = layout.CadPanel.CreateGraphics
      ' Records straight into the file at path; the reference device handle is needed only while
      ' the metafile is being created, so it is released at once.
      mtf = New Metafile(path, grfx.GetHdc, emfType)
      grfx.ReleaseHdc()
      Using grfx1 As Graphics = Graphics.FromImage(mtf)
        args.Graphics = grfx1
        DrawCadPanel(entities, layoutArea, layout, viewLimit, False, args)
      End Using
    End Using
    ' Disposing the metafile closes it and ends recording to the file.
    mtf.Dispose()
  End Sub

  Public Function FromPCS(ByVal distance As Single) As Double Implements ITransformPCS.FromPCS
    Return distance*WCS_PCSScaleFactor
  End Function

  Public Function FromPCS(ByVal x As Single, ByVal y As Single) As Vector2d Implements ITransformPCS.FromPCS
    ' Inverse of ToPCS: removes the area offset, scales up, and measures y from the area's bottom
    ' edge, so PCS y = layoutArea.Y + Height maps to viewLimit.Bottom.
    Return New Vector2d((x - layoutArea.X)*WCS_PCSScaleFactor + viewLimit.Left,
                        (layoutArea.Height - y + layoutArea.Y)*WCS_PCSScaleFactor + viewLimit.Bottom)
  End Function

  Public Function FromPCS(ByVal rf As System.Drawing.RectangleF) As IBox Implements ITransformPCS.FromPCS
    ' Because of the y flip, the rectangle's PCS bottom edge is its lowest world y, so its
    ' bottom-left corner becomes the box's point.
    Dim pt As Vector2d = FromPCS(rf.Left, rf.Bottom)
    Return New BoxAligned(pt, FromPCS(rf.Width), FromPCS(rf.Height))
  End Function

  Public Overloads Function ToPCS(ByVal distance As Double) As Single Implements ITransformPCS.ToPCS
    Return CSng(distance/WCS_PCSScaleFactor)
  End Function

  Public Overloads Function ToPCS(ByVal x As Double, ByVal y As Double) As System.Drawing.PointF Implements ITransformPCS.ToPCS
    Dim dspX As Double, dspY As Double
    ToPCS(x, y, dspX, dspY)
    Return New PointF(CSng(dspX), CSng(dspY))
  End Function

  Public Overloads Sub ToPCS(ByVal x As Double, ByVal y As Double, ByRef xPCS As Double, ByRef yPCS As Double) Implements ITransformPCS.ToPCS
    ' With scale 2, view Left and Bottom 0, and area (0, 0, 100, 100), world (200, 100) maps to x
    ' = 100 and y = 100 - 50 = 50.
    xPCS = (x - viewLimit.Left)/WCS_PCSScaleFactor + layoutArea.X
    yPCS = layoutArea.Height - (y - viewLimit.Bottom)/WCS_PCSScaleFactor + layoutArea.Y
  End Sub

  Public Overloads Function ToPCS(ByVal p As MainClassLibrary.Vector2d) As PointF Implements ITransformPCS.ToPCS
    Return ToPCS(p(0), p(1))
  End Function

  Public Overloads Function ToPCS(ByVal points() As MainClassLibrary.Vector2d) As PointF() Implements ITransformPCS.ToPCS
    Return Array.ConvertAll(Of MainClassLibrary.Vector2d, PointF)(points, AddressOf ToPCS)
  End Function

  Public Overloads Sub ToPCS(ByVal box As IBox, ByRef rect As RectangleF,
                             ByRef center As PointF, ByRef angle As Single) Implements ITransformPCS.ToPCS
    ' center is actually the PCS image of the box's top-left corner; the direction from it to the
    ' top-right corner gives the box's on-screen rotation in degrees.
    Dim pt As PointF = ToPCS(box.GetTopRight) : center = ToPCS(box.GetTopLeft)
    angle = CSng(Vector2d.Angle(pt.X - center.X, pt.Y - center.Y)*180/Math.PI)
    rect.X = center.X : rect.Y = center.Y : rect.Width = ToPCS(box.Width)
    rect.Height = ToPCS(box.Height)
  End Sub

  Public Overloads Sub ToPCS(ByVal center As MainClassLibrary.Vector2d, ByVal radiusWCS As Double,
                             ByVal startAngleWCS As Double, ByVal sweepAngleWCS As Double,
                             ByRef rect As RectangleF, ByRef startAnglePCS As Single,
                             ByRef sweepAnglePCS As Single) Implements ITransformPCS.ToPCS
    Dim radPCS As Double = ToPCS(radiusWCS)
    Dim p0 As PointF = ToPCS(center)
    rect.X = CSng(p0.X - radPCS) : rect.Y = CSng(p0.Y - radPCS)
    rect.Width = CSng(2*radPCS) : rect.Height = rect.Width
    ' Screen angles turn clockwise because y points down, so world angles are mirrored: a start of
    ' π/2 (straight up) becomes 270 and a sweep of π/2 becomes -90, which point and turn the same
    ' way on screen.
    startAnglePCS = CSng(360 - 180/Math.PI*startAngleWCS)
    sweepAnglePCS = CSng(-180/Math.PI*sweepAngleWCS)
  End Sub

End Class
