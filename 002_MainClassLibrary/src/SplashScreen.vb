Option Strict On
Option Explicit On 

Imports System
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class SplashScreen
    Inherits Form

    ''' <summary>
    ''' Arc sweep in degrees drawn from 0; dAngle is the sweep per increment.
    ''' </summary>
    Dim angle As Single
    Dim anglePrev As Single
    Dim lBaseText As String
    Dim btnArea As Rectangle
    Dim buttonPen As Pen
    Const circleSize As Integer = 120
    Dim lCurrentValue As Integer
    Dim gradientBrush As Brush
    Dim buffer As Bitmap
    Dim bufferRect As Rectangle
    Dim bufferRect1 As Rectangle
    Dim centerIcon As Icon
    Dim circleRect As Rectangle
    Dim dAngle As Single
    Dim hasBtn As Boolean
    Dim lIsCanceled As Boolean
    Dim lNumberOfIncrements As Integer
    Dim ownerForm As Form

    '' Brush and blending for orbiting circle

    Dim penGray As Pen
    Dim penBlend As Pen

    Dim lStatusText As String
    Dim textRect As Rectangle

    Dim titleText As String

    Public Property BaseText() As String
        Get
            Return lBaseText
        End Get
        Set(ByVal Value As String)
            lBaseText = Value
        End Set
    End Property

    Public Property CurrentValue() As Integer
        Get
            Return lCurrentValue
        End Get
        Set(ByVal Value As Integer)
            ' After cancel, progress updates are ignored so "Canceling..." stays on screen.
            If lIsCanceled Then
                Exit Property
            End If
            ' An unchanged value skips the new bitmap and repaint.
            If Value = lCurrentValue Then
                Exit Property
            End If

            ' Capped so the arc never passes a full circle. With 8 increments dAngle is 45, and a
            ' value of 10 draws 360 degrees, not 450.
            lCurrentValue = Math.Min(Value, lNumberOfIncrements)
            angle = lCurrentValue * dAngle
            ResetBuffer()
            PaintBmp()
        End Set

    End Property

    Public ReadOnly Property IsCanceled() As Boolean
        Get
            Return lIsCanceled
        End Get
    End Property

    Public Property NumberOfIncrements() As Integer
        Get
            Return lNumberOfIncrements
        End Get
        Set(ByVal Value As Integer)
            If lIsCanceled Then
                Exit Property
            End If
            '1 is a safe minm.
            lNumberOfIncrements = Math.Max(Value, 1)

            ' Changing the count restarts progress from zero.
            angle = 0
            anglePrev = 0
            lCurrentValue = 0

            'dAngle as a ByProduct, set it to the base increase for each iteration
            dAngle = 360.0F / lNumberOfIncrements

            'now initialize the control's appearence
            ResetBuffer()
            PaintBmp()

        End Set
    End Property
    'Writing the value of this property inside a loop, repaints only if the string changes
    'for better performance
    Public Property StatusText() As String
        Get
            Return lStatusText
        End Get
        Set(ByVal Value As String)
            If lIsCanceled Then
                Exit Property
            ElseIf Value = lStatusText Then
                Exit Property
            End If

            lStatusText = Value
            PaintBmp()
        End Set
    End Property

    Public Shadows Sub Hide()
        'erase the clutter
        Using g As Graphics = CreateGraphics()
            g.Clear(BackColor)
        End Using
        MyBase.Hide()
    End Sub

    ''' <summary>
    ''' Not capped and ignores cancel. lCurrentValue is not updated, so a later CurrentValue set
    ''' recomputes angle from its own value. An empty msg keeps the previous status.
    ''' </summary>
    Public Sub Increase(Optional ByVal msg As String = "", Optional increments As Integer = 1)

        If msg <> "" Then
            lStatusText = msg
        End If

        ' With 20 increments dAngle is 18, so Increase(, 3) adds 54 degrees.
        angle += (dAngle * increments)

        SetBoundsFromOwner()
        PaintBmp()
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        If btnArea.Contains(e.X, e.Y) Then
            ' Status is set before the flag so its own cancel guard still lets the text through.
            StatusText = "Canceling..."
            lIsCanceled = True
        End If

        MyBase.OnMouseClick(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        PaintBmp()
    End Sub

    ''' <summary>
    ''' Update bitmap for current state and repaint form
    ''' </summary>
    ''' 
    Private Sub PaintBmp()
        ' A 32 pixel icon in a 120 pixel circle sits 44 pixels in from each edge.
        Dim iconLoc As Point      'locate the icon inside circle
        If centerIcon IsNot Nothing Then
            iconLoc = New Point(
                    CInt(circleRect.X + (circleRect.Width - centerIcon.Width) / 2),
                    CInt(circleRect.Y + (circleRect.Height - centerIcon.Height) / 2))
        End If

        '' Draw background and everything else on the buffer (--## Dispose() it ##--)
        Using gr As Graphics = Graphics.FromImage(buffer)
            ' Everything is drawn off-screen first and copied in one DrawImage, so partial frames
            ' never reach the screen.
            gr.Clear(BackColor)
            '' Set mode for producing best quality anti-aliased text and images
            gr.InterpolationMode = InterpolationMode.HighQualityBicubic
            gr.SmoothingMode = SmoothingMode.HighQuality

            '' Draw spinning circles
            gr.DrawEllipse(penGray, circleRect)
            ' GDI+ starts the arc at 3 o'clock and sweeps clockwise.
            gr.DrawArc(penBlend, circleRect, 0, angle)

            '' Draw the logo
            If centerIcon IsNot Nothing Then
                gr.DrawIcon(centerIcon, iconLoc.X, iconLoc.Y)
            End If

            gr.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            ' The title line comes first, then the optional base text and the status, with no
            ' separator after the title's line feed.
            Dim whole As String = titleText
            If lBaseText <> "" Then
                whole &= lBaseText
            End If
            whole &= lStatusText

            gr.DrawString(whole, Me.Font, Brushes.Black, CType(textRect, RectangleF))
        End Using   '' Dispose buffered graphics

        '' Draw image of buffer to screen
        Using g As Graphics = CreateGraphics()

            '' Draw image of buffer to screen
            g.DrawImage(buffer, bufferRect1.Location)
            ''  draw the button: a custom x
            'get the center of the rectangle
            Dim fc As New Point(
                CInt(btnArea.X + btnArea.Width / 2),
                CInt(btnArea.Y + btnArea.Height / 2))
            ' The cancel X is drawn straight to the screen after the buffer copy, as two 8 pixel
            ' diagonals through btnArea's center.
            Dim d As Integer = 4
            g.DrawLine(buttonPen, fc.X - d, fc.Y - d, fc.X + d, fc.Y + d)
            g.DrawLine(buttonPen, fc.X - d, fc.Y + d, fc.X + d, fc.Y - d)

        End Using

        anglePrev = angle
        BringToFront()

    End Sub   '' private PaintBmp()

    Private Sub ResetBuffer()
        If buffer IsNot Nothing Then buffer.Dispose()
        buffer = New Bitmap(bufferRect.Width, bufferRect.Height)
    End Sub

    Overloads Sub Show(ByVal ownerForm As Form, ByVal numberOfIncrements As Integer)
        Show(ownerForm, numberOfIncrements, Nothing)
    End Sub

    Overloads Sub Show(ByVal ownerForm As Form, ByVal numberOfIncrements As Integer, _
                       ByVal centerIcon As Icon)
        Show(ownerForm, numberOfIncrements, centerIcon, False)
    End Sub

    ' standard call, showCancelButton defaults to False
    Overloads Sub Show(
        ByVal ownerForm As Form,
        ByVal numberOfIncrements As Integer,
        ByVal centerIcon As Icon, ByVal showCancelButton As Boolean)

        ' We need to know who we're centered on.
        Me.ownerForm = ownerForm
        ' The trailing line feed puts base and status text on the next line.
        titleText = Application.ProductName + vbLf

        ' Set icon in picture box, defaulting to owner form icon
        If centerIcon Is Nothing Then
            ' Without an explicit icon, the owner's icon is used only if the owner shows one.
            ' ownerForm must not be Nothing here.
            If ownerForm.ShowIcon AndAlso (ownerForm.Icon IsNot Nothing) Then
                Me.centerIcon = ownerForm.Icon
            Else
                Me.centerIcon = Nothing
            End If
        Else
            Me.centerIcon = centerIcon
        End If

        hasBtn = showCancelButton
        ''   SET UP BUFFERS
        penBlend.Color = Color.Blue

        Dim pFrom As Point = circleRect.Location
        Dim pTo As New Point(circleRect.Right, circleRect.Bottom)

        Dim gradientBlend As New Blend(3)
        ' Equal factors and positions give an even dark-to-light blue gradient along circleRect's
        ' diagonal.
        gradientBlend.Factors = New Single() {0F, 0.5F, 1.0F}
        gradientBlend.Positions = New Single() {0F, 0.5F, 1.0F}

        Dim b As New LinearGradientBrush(
            pFrom, pTo, Color.DarkBlue, Color.LightBlue)
        b.Blend = gradientBlend

        ' The gradient is fixed in space, so the arc's color depends on its position around the
        ' circle, not on progress.
        If penBlend IsNot Nothing Then penBlend.Dispose()
        penBlend = New Pen(b, 8)
        If gradientBrush IsNot Nothing Then gradientBrush.Dispose()
        gradientBrush = b

        ' Unlike the property setter there is no minimum of 1 here, so callers must pass at least
        ' 1.
        Me.lNumberOfIncrements = numberOfIncrements
        'dAngle as a ByProduct, set it to the base increase for each iteration
        dAngle = 360.0F / numberOfIncrements

        ' The buffer must exist before showing, because the paint that follows draws into it.
        ResetBuffer()
        SetBoundsFromOwner()

        MyBase.Show(ownerForm)
    End Sub  '' Show()

End Class   '' class SplashScreen
