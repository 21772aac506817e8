''' <summary>
''' Renders a fitted preview image of a block definition and supplies the model-to-pixel mapping
''' used while drawing it. Setting the definition or the size re-renders at once. UpdateThumbnail
''' measures the block through a temporary reference, then derives a margin-inset drawing area and
''' one uniform scale. The ITransformPCS members read that area, the view limits and the scale, so
''' they are only meaningful after a render has run.
''' </summary>
Public Class BlockThumbnailProvider
    Implements ITransformPCS, IDisposable

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposing releases the current thumbnail bitmap, and the flag makes repeated calls
        ' harmless.
        If Not Me.disposedValue Then
            If disposing Then
                If Me.lThumbnail IsNot Nothing Then Me.lThumbnail.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private lBlockDefinition As BlockDefinition
    Public Property BlockDefinition As BlockDefinition
        Get
            Return Me.lBlockDefinition
        End Get
        Set(value As BlockDefinition)
            Me.lBlockDefinition = value
            ' Every assignment re-renders, so setting both properties one after the other renders
            ' twice. The two-argument constructor assigns the fields directly and renders once.
            Call UpdateThumbnail()
        End Set
    End Property

    Private layoutArea As Rectangle
    Private lLayoutSize As Size
    Public Property LayoutSize As Size
        Get
            Return Me.lLayoutSize
        End Get
        Set(value As Size)
            Me.lLayoutSize = value
            Call UpdateThumbnail()
        End Set
    End Property

    Private viewLimit As New MainClassLibrary.BoxAligned
    Private wcs_pcsScaleFactor As Double
    Private lThumbnail As Image
    Public ReadOnly Property Thumbnail As Image
        Get
            Return Me.lThumbnail
        End Get
    End Property

    Public Sub New()
        Call MyBase.New()
    End Sub

    Public Sub New(ByVal bd As BlockDefinition, ByVal layoutSize As Size)
        Call MyBase.New()
        Me.lBlockDefinition = bd
        Me.lLayoutSize = layoutSize
        Call Me.UpdateThumbnail()
    End Sub

    ''' <summary>
    ''' With no definition, or with either size at zero, it returns early and leaves the previous
    ''' thumbnail and mapping untouched.
    ''' </summary>
    Private Sub UpdateThumbnail()
        If Me.lBlockDefinition Is Nothing Then Exit Sub

        If Me.lLayoutSize.Width = 0 OrElse Me.lLayoutSize.Height = 0 Then Exit Sub

        ' A temporary reference to the definition is opened, assigned and closed so that its
        ' bounding box can serve as the view limits.
        Dim block As New eBlockReference(Me.BlockDefinition.CadPanel.CurrentEntityList)
        block.Open()
        block.BlockDefinition = Me.BlockDefinition
        block.Close()

        Call Me.viewLimit.SetValues(block.BoundingBox)

        ' The margin is 5% of the larger side on all four edges. For a 200x100 size, bulx = 10 and
        ' the drawing area is at X=10, Y=10 with size 180x80.
        Dim bulx As Integer = CInt(0.05 * Math.Max(Me.lLayoutSize.Width, Me.lLayoutSize.Height))
        Me.layoutArea.Width = Me.lLayoutSize.Width - 2 * bulx
        Me.layoutArea.Height = Me.lLayoutSize.Height - 2 * bulx
        Me.layoutArea.X = bulx
        Me.layoutArea.Y = bulx

        ' Taking the larger ratio fits the block in both directions and keeps its aspect. A 90x20
        ' bounding box in the 180x80 area gives max(0.5, 0.25) = 0.5 model units per pixel, so the
        ' block fills the width and leaves space vertically.
        Me.wcs_pcsScaleFactor = Math.Max(Me.viewLimit.Width / layoutArea.Width, Me.viewLimit.Height / layoutArea.Height)
        Me.lThumbnail = New Bitmap(Me.lLayoutSize.Width + 1, Me.lLayoutSize.Height + 1)
        Using tg As Graphics = Graphics.FromImage(Me.lThumbnail)
            tg.Clear(Me.lBlockDefinition.CadPanel.BackColor)
            Dim drawArgs As New DrawArgs(Me.lBlockDefinition.entityList, tg, Me, Me, DrawContextEnum.Normal, Me.lBlockDefinition.CadPanel.DisplayAlternateColors, Color.Transparent)

            eEntity.Draw(block, drawArgs)
        End Using
    End Sub

#Region "ITransformPCS Members"

    Public Function FromPCS(ByVal distance As Single) As Double Implements ITransformPCS.FromPCS
        Return distance * Me.wcs_pcsScaleFactor
    End Function

    Public Function FromPCS(ByVal x As Single, ByVal y As Single) As MainClassLibrary.Vector2d Implements ITransformPCS.FromPCS
        ' This is the inverse of the point ToPCS. Pixel x is shifted by the margin and scaled, and
        ' pixel y is measured up from the area's bottom edge, because pixel y grows downward while
        ' model y grows upward.
        Return New MainClassLibrary.Vector2d((x - Me.layoutArea.X) * Me.wcs_pcsScaleFactor + Me.viewLimit.Left, (Me.layoutArea.Height + Me.layoutArea.Y - y) * Me.wcs_pcsScaleFactor + Me.viewLimit.Bottom)
    End Function

    Public Function FromPCS(ByVal rf As System.Drawing.RectangleF) As MainClassLibrary.iBox Implements ITransformPCS.FromPCS
        Dim p0 As MainClassLibrary.Vector2d = Me.FromPCS(rf.Left, rf.Bottom)
        Return New MainClassLibrary.BoxAligned(p0, Me.FromPCS(rf.Width), Me.FromPCS(rf.Height))
    End Function

    Public Function ToPCS(ByVal distance As Double) As Single Implements ITransformPCS.ToPCS
        Return CSng(distance / Me.wcs_pcsScaleFactor)
    End Function

    Public Function ToPCS(ByVal x As Double, ByVal y As Double) As System.Drawing.PointF Implements ITransformPCS.ToPCS
        Dim xPCS As Double, yPCS As Double
        Call Me.ToPCS(x, y, xPCS, yPCS)
        Return New PointF(xPCS, yPCS)
    End Function

    Public Sub ToPCS(ByVal x As Double, ByVal y As Double, ByRef xPCS As Double, ByRef yPCS As Double) Implements ITransformPCS.ToPCS
        xPCS = (x - Me.viewLimit.Left) / Me.wcs_pcsScaleFactor + Me.layoutArea.X
        ' Model y is flipped here. With the 180x80 area at (10,10) and scale 0.5, a point at
        ' viewLimit.Bottom lands at pixel y 90, and one 40 model units higher lands at y 10.
        yPCS = Me.layoutArea.Height - (y - Me.viewLimit.Bottom) / Me.wcs_pcsScaleFactor + Me.layoutArea.Y
    End Sub

    Public Function ToPCS(ByVal p As MainClassLibrary.Vector2d) As System.Drawing.PointF Implements ITransformPCS.ToPCS
        Return Me.ToPCS(p(0), p(1))
    End Function

    Public Function ToPCS(ByVal points() As MainClassLibrary.Vector2d) As System.Drawing.PointF() Implements ITransformPCS.ToPCS
        Return Array.ConvertAll(Of MainClassLibrary.Vector2d, PointF)(points, AddressOf ToPCS)
    End Function

    Public Sub ToPCS(ByVal box As MainClassLibrary.iBox, ByRef rect As System.Drawing.RectangleF, ByRef center As System.Drawing.PointF, ByRef angle As Single) Implements ITransformPCS.ToPCS
        ' The box's top-left corner becomes the rectangle corner, and the angle is that of its top
        ' edge in pixel space, so a rotated box yields a rotated rectangle of scaled size.
        Dim upperRight As PointF = Me.ToPCS(box.GetTopRight)
        center = Me.ToPCS(box.GetTopLeft)
        angle = CSng(MainClassLibrary.Vector2d.Angle(upperRight.X - center.X, upperRight.Y - center.Y) * 180 / Math.PI)
        rect.X = center.X
        rect.Y = center.Y
        rect.Width = Me.ToPCS(box.Width)
        rect.Height = Me.ToPCS(box.Height)
    End Sub

    Public Sub ToPCS(ByVal center As MainClassLibrary.Vector2d, ByVal radiusWCS As Double, ByVal startAngleWCS As Double, ByVal sweepAngleWCS As Double, ByRef rect As RectangleF, ByRef startAnglePCS As Single, ByRef sweepAnglePCS As Single) Implements ITransformPCS.ToPCS
        Dim radiusPCS As Double = Me.ToPCS(radiusWCS)
        Dim centerPCS As PointF = Me.ToPCS(center)
        rect.X = CSng(centerPCS.X - radiusPCS)
        rect.Y = CSng(centerPCS.Y - radiusPCS)
        rect.Width = CSng(2 * radiusPCS)
        rect.Height = rect.Width
        ' Radians become degrees counted the other way round because y is flipped. A start of pi/2
        ' becomes 270, and every sweep changes sign.
        startAnglePCS = CSng(360 - 180 / Math.PI * startAngleWCS)
        sweepAnglePCS = -CSng(180 / Math.PI * sweepAngleWCS)
    End Sub

#End Region

End Class
