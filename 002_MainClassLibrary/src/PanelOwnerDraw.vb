''' <summary>
''' Panel with one persistent back buffer, the single-buffer sibling of
''' PanelOwnerDrawDoubleBuffered. Owners draw into Graphics and call Render to show it; a repaint
''' copies the buffer again, and OnPaint overrides may draw on top of it.
''' </summary>
Public Class PanelOwnerDraw
    Inherits Panel

    Private bufferedGraphicsContext As New BufferedGraphicsContext()
    Private buffer As BufferedGraphics

    Public Sub New()
        MyBase.SetStyle(ControlStyles.Selectable, True)
    End Sub

    ''' <summary>
    ''' The buffer is made on first use, so this creates the handle if needed. Its size follows the
    ''' panel, and a resize starts a new, blank buffer.
    ''' </summary>
    Public ReadOnly Property Graphics() As Graphics
        Get
            If buffer Is Nothing Then CreateBuffer()
            Return buffer.Graphics
        End Get
    End Property

    Private Sub CreateBuffer()
        If Me.IsDisposed Then Return
        ' CreateGraphics may create the handle, which comes back here first.
        Dim g As Graphics = Me.CreateGraphics()
        If buffer IsNot Nothing Then buffer.Dispose()
        Dim r As Rectangle = Me.DisplayRectangle
        r.Width = Math.Max(1, r.Width)
        r.Height = Math.Max(1, r.Height)
        buffer = bufferedGraphicsContext.Allocate(g, r)
        buffer.Graphics.Clear(Me.BackColor)
    End Sub

    Public Sub Render()
        If buffer Is Nothing OrElse Not Me.IsHandleCreated Then Exit Sub
        buffer.Render()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If buffer IsNot Nothing Then buffer.Dispose()
        buffer = Nothing
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        CreateBuffer()
        MyBase.OnHandleCreated(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If buffer IsNot Nothing Then buffer.Render(e.Graphics)
        MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub OnResize(ByVal eventargs As EventArgs)
        If Me.IsHandleCreated Then CreateBuffer()
        MyBase.OnResize(eventargs)
    End Sub

End Class
