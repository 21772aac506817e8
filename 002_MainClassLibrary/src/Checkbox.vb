' A check box that, when an image is assigned for its current state, paints itself instead of
' using the standard look. It draws the background, the caption aligned per TextAlign, the state
' image scaled to fit and centered, an optional rounded border with an inner highlight while
' checked, and a translucent wash when disabled or indeterminate. The TextAlign setter keeps a
' StringFormat in step, OnForeColorChanged keeps the text brush in step, and OnResize rebuilds the
' border paths, so OnPaint only reads these cached drawing objects. Without an image for the
' state, painting falls back to the base control.
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class Checkbox
    Inherits System.Windows.Forms.CheckBox

#Region "Variables"
    ''' <summary>
    ''' Gray pen for the outer border, drawn whenever ShowBorder is True and an image is being
    ''' painted.
    ''' </summary>
    Private borderPen As New Pen(Color.FromArgb(&H70, &H70, &H70))
    ''' <summary>
    ''' Lighter pen for the inner path, drawn only while Checked is True, which covers both the
    ''' Checked and Indeterminate states.
    ''' </summary>
    Private borderHighlightPen As New Pen(Color.FromArgb(200, 200, 200))
    ''' <summary>
    ''' Both paths are rebuilt by OnResize and only read by OnPaint; the outer one sits one pixel
    ''' inside the client edge, the inner one two pixels.
    ''' </summary>
    Private borderPath As GraphicsPath
    Private borderHighlightPath As GraphicsPath

    Private lCheckedImage As Image
    Private ignoreChange As Boolean

    Private lShowBorder As Boolean = True

    ''' <summary>
    ''' In image mode the caption is drawn with this brush instead of by the base control, so
    ''' OnForeColorChanged has to keep its color current.
    ''' </summary>
    Private stringBrush As New SolidBrush(Me.ForeColor)
    ''' <summary>
    ''' Created by UpdateStringFormat the first time TextAlign is set, then reused and edited in
    ''' place.
    ''' </summary>
    Private stringFormat As StringFormat

    Private lUncheckedImage As Image
#End Region

#Region "Properties"
    Public Property CheckedImage As Image
        Get
            Return lCheckedImage
        End Get
        Set(ByVal value As Image)
            lCheckedImage = value
        End Set
    End Property

    Public Property ShowBorder As Boolean
        Get
            Return lShowBorder
        End Get
        Set(ByVal value As Boolean)
            lShowBorder = value
        End Set
    End Property

    Public Overrides Property TextAlign As ContentAlignment
        Get
            Return MyBase.TextAlign
        End Get
        Set(ByVal value As ContentAlignment)
            ' The StringFormat is updated before the base value is stored, so the next paint
            ' already uses the new alignment.
            UpdateStringFormat(value)
            MyBase.TextAlign = value
        End Set
    End Property

    Public Property UncheckedImage As Image
        Get
            Return lUncheckedImage
        End Get
        Set(ByVal value As Image)
            lUncheckedImage = value
        End Set
    End Property
#End Region

#Region "Event methods"
    Protected Overrides Sub OnForeColorChanged(ByVal e As EventArgs)
        MyBase.OnForeColorChanged(e)
        ' Keeps the cached brush matching ForeColor for the caption drawn in OnPaint.
        stringBrush.Color = Me.ForeColor
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim img As Image = Nothing

        ' Indeterminate shares the checked image; a state whose image is not assigned leaves img
        ' as Nothing.
        Select Case Me.CheckState
            Case CheckState.Checked, CheckState.Indeterminate
                img = lCheckedImage

            Case CheckState.Unchecked
                img = lUncheckedImage
        End Select

        If img Is Nothing Then
            ' No image for this state, so the standard check box appearance is painted.
            MyBase.OnPaint(e)
        Else
            Dim destinationPoint As Point
            Dim imageRectangle As Rectangle
            Dim clientBoundsWithoutBorder As Integer

            ' Painting order is background, caption, image, border, then overlay, so each later
            ' step covers the earlier ones.
            MyBase.OnPaintBackground(e)

            ' The caption spans the whole client rectangle and is placed by stringFormat, so the
            ' image drawn next may cover part of it.
            e.Graphics.DrawString(Me.Text, Me.Font, stringBrush, Me.ClientRectangle, stringFormat)

            ' Calculate the image rectangle.
            Dim imgSize As Size = img.Size
            Dim bounds As Size = Me.ClientSize

            ' Center cases halve the free space: a client width of 100 and an image width of 40
            ' give X = 30.
            Select Case Me.ImageAlign
                Case ContentAlignment.BottomCenter
                    destinationPoint.X = (bounds.Width - imgSize.Width) / 2
                    destinationPoint.Y = bounds.Height - imgSize.Height - clientBoundsWithoutBorder
                Case ContentAlignment.BottomLeft
                    destinationPoint.X = clientBoundsWithoutBorder
                    destinationPoint.Y = bounds.Height - imgSize.Height - clientBoundsWithoutBorder
                Case ContentAlignment.BottomRight
                    destinationPoint.X = bounds.Width - imgSize.Width - clientBoundsWithoutBorder
                    destinationPoint.Y = bounds.Height - imgSize.Height - clientBoundsWithoutBorder
                Case ContentAlignment.MiddleCenter
                    destinationPoint.X = (bounds.Width - imgSize.Width) / 2
                    destinationPoint.Y = (bounds.Height - imgSize.Height) / 2
                Case ContentAlignment.MiddleLeft
                    destinationPoint.X = clientBoundsWithoutBorder
                    destinationPoint.Y = (bounds.Height - imgSize.Height) / 2
                Case ContentAlignment.MiddleRight
                    destinationPoint.X = bounds.Width - imgSize.Width - clientBoundsWithoutBorder
                    destinationPoint.Y = (bounds.Height - imgSize.Height) / 2
                Case ContentAlignment.TopCenter
                    destinationPoint.X = (bounds.Width - imgSize.Width) / 2
                    destinationPoint.Y = clientBoundsWithoutBorder
                Case ContentAlignment.TopLeft
                    destinationPoint.X = clientBoundsWithoutBorder
                    destinationPoint.Y = clientBoundsWithoutBorder
                Case ContentAlignment.TopRight
                    destinationPoint.X = bounds.Width - imgSize.Width - clientBoundsWithoutBorder
                    destinationPoint.Y = clientBoundsWithoutBorder
            End Select

            ' Calculate the dimensions.
            Dim scale As Single = Math.Min((Me.ClientSize.Width - 8) / img.Width, (Me.ClientSize.Height - 8) / img.Height)
            ' The scale keeps a 4-pixel margin per side, keeps the aspect ratio and may enlarge
            ' the image: a 108 x 58 client with a 50 x 25 image gives min(100/50, 50/25) = 2 and a
            ' 100 x 50 rectangle, which centering places at (4, 4) when Width and Height are also
            ' 108 x 58.
            imageRectangle = New Rectangle(0, 0, img.Width * scale, img.Height * scale)

            ' Center the image.
            imageRectangle.X = (Me.Width - imageRectangle.Width) / 2
            imageRectangle.Y = (Me.Height - imageRectangle.Height) / 2

            ' Draw the image.
            e.Graphics.DrawImage(img, imageRectangle)

            If lShowBorder = True Then
                ' Draw the border.
                e.Graphics.DrawPath(borderPen, borderPath)

                If Me.Checked Then
                    ' Checked is True for the Indeterminate state too, so the highlight appears
                    ' there as well.
                    e.Graphics.DrawPath(borderHighlightPen, borderHighlightPath)
                End If
            End If

            ' Draw a semi-transparent overlay if the checkbox is disabled.
            If Not Me.Enabled OrElse Me.CheckState = CheckState.Indeterminate Then
                ' An alpha of 150 over BackColor washes out everything drawn so far; it applies to
                ' the Indeterminate state as well as to a disabled control.
                Using overlayBrush As New SolidBrush(Color.FromArgb(150, Me.BackColor))
                    e.Graphics.FillRectangle(overlayBrush, Me.ClientRectangle)
                End Using
            End If
        End If
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        ' Inflating by -1 moves each side in by one pixel, and the second Inflate moves the
        ' highlight one pixel further in.
        Dim rect As Rectangle = Rectangle.Inflate(Me.ClientRectangle, -1, -1)
        ' The path from the previous resize is disposed before it is replaced, releasing its GDI+
        ' resources.
        If borderPath IsNot Nothing Then borderPath.Dispose()
        borderPath = GraphicalStyles.GetRoundedRectanglePath(rect, 3)
        rect.Inflate(-1, -1)
        If borderHighlightPath IsNot Nothing Then borderHighlightPath.Dispose()
        borderHighlightPath = GraphicalStyles.GetRoundedRectanglePath(rect, 2)

        MyBase.OnResize(e)
    End Sub

    ''' <summary>
    ''' The horizontal part of the alignment sets Alignment (Left Near, Center Center, Right Far)
    ''' and the vertical part sets LineAlignment (Top Near, Middle Center, Bottom Far).
    ''' </summary>
    Private Sub UpdateStringFormat(ByVal alignment As ContentAlignment)
        If stringFormat Is Nothing Then
            ' Cloning gives a private copy, so editing it leaves the shared GenericDefault
            ' instance unchanged.
            stringFormat = CType(StringFormat.GenericDefault.Clone, StringFormat)
        End If
        With stringFormat
            Select Case alignment
                Case ContentAlignment.BottomCenter
                    .Alignment = StringAlignment.Center
                    .LineAlignment = StringAlignment.Far
                Case ContentAlignment.BottomLeft
                    .Alignment = StringAlignment.Near
                    .LineAlignment = StringAlignment.Far
                Case ContentAlignment.BottomRight
                    .Alignment = StringAlignment.Far
                    .LineAlignment = StringAlignment.Far
                Case ContentAlignment.MiddleCenter
                    .Alignment = StringAlignment.Center
                    .LineAlignment = StringAlignment.Center
                Case ContentAlignment.MiddleLeft
                    .Alignment = StringAlignment.Near
                    .LineAlignment = StringAlignment.Center
                Case ContentAlignment.MiddleRight
                    .Alignment = StringAlignment.Far
                    .LineAlignment = StringAlignment.Center
                Case ContentAlignment.TopCenter
                    .Alignment = StringAlignment.Center
                    .LineAlignment = StringAlignment.Near
                Case ContentAlignment.TopLeft
                    .Alignment = StringAlignment.Near
                    .LineAlignment = StringAlignment.Near
                Case ContentAlignment.TopRight
                    .Alignment = StringAlignment.Far
                    .LineAlignment = StringAlignment.Near
            End Select
        End With
    End Sub
#End Region

#Region "Window Procedure"
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' A wheel message is first offered to PreProcessMouseWheelMsg; only when that returns
        ' False does the box take focus and pass the message on, and a True result swallows it.
        Select Case CType(m.Msg, WM_MessageEnum)
            Case WM_MessageEnum.MouseWheel
                If Not ControlExtensions.PreProcessMouseWheelMsg(Me, m) Then
                    Me.Focus()
                    MyBase.WndProc(m)
                End If

            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub
#End Region
End Class
