' Owner-drawn panel that shows a single TextObject, aligned and optionally rotated inside the
' client area. Style properties write into the TextObject's TextStyle and redraw. The alignment,
' orientation and font properties, along with resizing, go through SetAnchor, which recomputes the
' rotation, layout width, alignment and anchor point, then redraws. Drawing runs only after the
' window handle exists; OnHandleCreated performs the first draw. DrawInternal clears the base
' class's Graphics, draws the text, and passes the result to the base Render.
Imports System.Drawing

Public Class TextRendererControl
    Inherits PanelOwnerDraw

#Region " Declarations "

    Private lHorizontalAlignment As HorizontalAlignmentEnum
    Private lOrientVertical As Boolean
    ''' <summary>
    ''' Holds the text together with its style, rotation, alignment and anchor. Every draw in this
    ''' control goes through it.
    ''' </summary>
    Private textObject As TextObject
    Private lVerticalAlignment As VerticalAlignmentEnum
#End Region

#Region " Constructor "


    Public Sub New()
        ' The TextObject starts with the base font. Its anchor is only provisional until the first
        ' SetAnchor call, which happens on resize or on an alignment change.
        textObject = New TextObject(New TextStyle(MyBase.Font))
        ' text margin set true
        textObject.AddMarginXY = True
        textObject.Anchor = Me.ClientRectangle.Location

    End Sub

#End Region

#Region " Override Properties "

    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal color As Color)
            ' DrawInternal sets TextStyle.BackColor again from this value, replacing Transparent
            ' with White.
            textObject.TextStyle.BackColor = color
            MyBase.BackColor = color
            DrawInternal()
        End Set
    End Property

    Public Overrides Property Font() As Font
        Get
            Return textObject.TextStyle.Font
        End Get
        Set(ByVal value As Font)
            ' A font change can move the text, so this calls SetAnchor rather than DrawInternal
            ' alone; SetAnchor redraws once the handle exists.
            textObject.TextStyle.Font = value

            ' rerender text
            Me.SetAnchor()
        End Set
    End Property

    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal color As Color)
            textObject.TextStyle.ForeColor = color
            MyBase.ForeColor = color
            DrawInternal()
        End Set
    End Property

#End Region

#Region " New Properties "

    <System.ComponentModel.Browsable(True)>
    Public Property HorizontalAlignment() As HorizontalAlignmentEnum
        Get
            Return lHorizontalAlignment
        End Get
        Set(ByVal Value As HorizontalAlignmentEnum)
            ' Setting the value it already has is ignored, so no relayout or redraw is triggered.
            If lHorizontalAlignment = Value Then
                Return
            End If
            lHorizontalAlignment = Value
            SetAnchor()
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    Public Property OrientVertical() As Boolean
        Get
            Return lOrientVertical
        End Get
        Set(ByVal Value As Boolean)
            If lOrientVertical = Value Then
                Return
            End If
            lOrientVertical = Value
            SetAnchor()
        End Set
    End Property

    Public Property RenderMode() As TextRenderer.RenderModeEnum
        Get
            Return textObject.RenderMode
        End Get
        Set(ByVal Value As TextRenderer.RenderModeEnum)
            ' There is no redraw here, so the new mode takes effect on the next draw.
            textObject.RenderMode = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    Public Overrides Property Text() As String
        Get
            Return textObject.Text
        End Get
        Set(ByVal Value As String)
            ' Before the handle exists, DrawInternal returns at once. The text is drawn later from
            ' OnHandleCreated.
            textObject.Text = Value

            ' re-render content
            DrawInternal()
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    Public Property VerticalAlignment() As VerticalAlignmentEnum
        Get
            Return lVerticalAlignment
        End Get
        Set(ByVal Value As VerticalAlignmentEnum)
            If lVerticalAlignment = Value Then
                Return
            End If
            lVerticalAlignment = Value
            SetAnchor()
        End Set
    End Property

#End Region

#Region " New Methods "

    Private Sub DrawInternal()


        ' check if control is ready for drawing
        If Not Me.IsHandleCreated Then
            Return
        End If

        ' assign background-color
        If Me.BackColor = Color.Transparent Then
            textObject.TextStyle.BackColor = Color.White
        Else
            textObject.TextStyle.BackColor = Me.BackColor
        End If

        ' clear background
        Me.Graphics.Clear(textObject.TextStyle.BackColor)

        ' draw text
        textObject.Draw(Me.Graphics)

        ' render text
        Me.Render()

    End Sub

#End Region

#Region " OverrideMethods "

    Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)

        MyBase.OnHandleCreated(e)

        ' draw initial content
        Me.DrawInternal()

        ' create background image
        Me.Refresh()

    End Sub

    Protected Overrides Sub OnResize(ByVal eventargs As System.EventArgs)

        MyBase.OnResize(eventargs)
        Me.SetAnchor()

    End Sub

#End Region

#Region " New Method "

    Private Sub SetAnchor()

        ' Leaves a 4-pixel margin on each side. For a 200x100 client area the result is Left 4,
        ' Right 196, Top 4, Bottom 96.
        Dim rectContent As Rectangle = Rectangle.Inflate(Me.ClientRectangle, -4, -4)

        Dim textHorizontalAlignment As HorizontalAlignmentEnum
        Dim textVerticalAlignment As VerticalAlignmentEnum
        Dim textAnchorX, textAnchorY As Single

        ' The text is rotated 90 degrees, so the control's axes map onto the text's other axis.
        ' The control's horizontal alignment chooses the text's vertical alignment (Left→Top,
        ' Right→Bottom). The control's vertical alignment chooses the text's horizontal alignment,
        ' reversed (Top→Right, Bottom→Left). The layout width uses the client height because lines
        ' run vertically.
        If lOrientVertical Then

            ' set text-layout orientation
            textObject.Angle = 90.0
            textObject.LayoutWidth = Me.ClientRectangle.Height

            ' page-alignment
            Select Case lHorizontalAlignment
                Case HorizontalAlignmentEnum.Left
                    textAnchorX = rectContent.Left
                    textVerticalAlignment = VerticalAlignmentEnum.Top
                Case HorizontalAlignmentEnum.Center
                    ' With the 200x100 example, the anchor X is 0.5 * (4 + 196) = 100.
                    textAnchorX = CType(0.5 * (rectContent.Left + rectContent.Right), Single)
                    textVerticalAlignment = VerticalAlignmentEnum.Center
                Case HorizontalAlignmentEnum.Right
                    textAnchorX = rectContent.Right
                    textVerticalAlignment = VerticalAlignmentEnum.Bottom
            End Select
            Select Case lVerticalAlignment
                Case VerticalAlignmentEnum.Top
                    textAnchorY = rectContent.Top
                    textHorizontalAlignment = HorizontalAlignmentEnum.Right
                Case VerticalAlignmentEnum.Center
                    ' With the 200x100 example, the anchor Y is 0.5 * (4 + 96) = 50.
                    textAnchorY = CType(0.5 * (rectContent.Top + rectContent.Bottom), Single)
                    textHorizontalAlignment = HorizontalAlignmentEnum.Center
                Case VerticalAlignmentEnum.Bottom
                    textAnchorY = rectContent.Bottom
                    textHorizontalAlignment = HorizontalAlignmentEnum.Left
            End Select

        Else

            ' set text-layout orientation
            textObject.Angle = 0.0
            ' Unrotated text maps each axis directly, and lines wrap to the full client width.
            textObject.LayoutWidth = Me.ClientRectangle.Width

            ' line-alignment
            Select Case lHorizontalAlignment
                Case HorizontalAlignmentEnum.Left
                    textAnchorX = rectContent.Left
                    textHorizontalAlignment = HorizontalAlignmentEnum.Left
                Case HorizontalAlignmentEnum.Center
                    textAnchorX = CType(0.5 * (rectContent.Left + rectContent.Right), Single)
                    textHorizontalAlignment = HorizontalAlignmentEnum.Center
                Case HorizontalAlignmentEnum.Right
                    textAnchorX = rectContent.Right
                    textHorizontalAlignment = HorizontalAlignmentEnum.Right
            End Select
            Select Case lVerticalAlignment
                Case VerticalAlignmentEnum.Top
                    textAnchorY = rectContent.Top
                    textVerticalAlignment = VerticalAlignmentEnum.Top
                Case VerticalAlignmentEnum.Center
                    textAnchorY = CType(0.5 * (rectContent.Top + rectContent.Bottom), Single)
                    textVerticalAlignment = VerticalAlignmentEnum.Center
                Case VerticalAlignmentEnum.Bottom
                    textAnchorY = rectContent.Bottom
                    textVerticalAlignment = VerticalAlignmentEnum.Bottom
            End Select
        End If

        ' set alignment and anchor
        textObject.Alignment = New Alignment(textVerticalAlignment, textHorizontalAlignment)
        textObject.Anchor = New PointF(textAnchorX, textAnchorY)
        ' Without a handle, the new alignment and anchor are only stored; the first draw in
        ' OnHandleCreated uses them.
        If Me.IsHandleCreated Then
            ' re-draw text
            DrawInternal()

            ' update composite surface
            Me.Refresh()
        End If

    End Sub

#End Region

End Class
