' Paints a panel through two chained buffered surfaces: callers draw lasting content on the outer
' buffer exposed by Graphics, which is copied onto an inner buffer, which is then copied to the
' window. Both buffers are rebuilt when the handle is created and on each resize. Render runs
' after every paint-related message and raises DrawTemp twice, before and after the outer buffer
' is copied, so handlers can draw temporary content beneath or above it.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class PanelOwnerDrawDoubleBuffered
    Inherits Panel

    ''' <summary>
    ''' Owns both buffers and is disposed only on explicit disposal.
    ''' </summary>
    Private bufferedGraphicsContext As New BufferedGraphicsContext()
    Private buffer0 As BufferedGraphics
    Private buffer1 As BufferedGraphics
    Private windowGraphics As Graphics
    ''' <summary>
    ''' Derived classes set this to make Render skip all drawing.
    ''' </summary>
    Protected suppressRender As Boolean

    ''' <summary>
    ''' Returns early on a disposed or disposing control, since CreateGraphics cannot be called on
    ''' one.
    ''' </summary>
    Private Sub CreateBuffers()

        If (Me.IsDisposed) Then
            Return
        End If
        If (Me.Disposing) Then
            Return
        End If

        ' Old buffers are freed before reallocating at the new size, or each resize would leak one
        ' pair.
        If (buffer0 IsNot Nothing) Then
            buffer0.Dispose()
        End If
        If (buffer1 IsNot Nothing) Then
            buffer1.Dispose()
        End If

        If (windowGraphics IsNot Nothing) Then
            windowGraphics.Dispose()
        End If
        windowGraphics = Me.CreateGraphics()
        buffer1 = bufferedGraphicsContext.Allocate(windowGraphics, Me.DisplayRectangle)
        ' buffer0 renders onto buffer1's surface, so buffer1 must exist first; both cover
        ' DisplayRectangle.
        buffer0 = bufferedGraphicsContext.Allocate(buffer1.Graphics, Me.DisplayRectangle)

        SetBufferGraphicsProperties()

    End Sub

    Sub New()

        MyBase.SetStyle(ControlStyles.Selectable, True)
        ' With UserPaint off, drawing is driven by the paint messages handled in WndProc rather
        ' than OnPaint.
        MyBase.SetStyle(ControlStyles.UserPaint, False)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        ' The base destroys the window first, since a paint handled while it does so still
        ' renders through the buffers.
        MyBase.Dispose(disposing)

        If (buffer0 IsNot Nothing) Then
            buffer0.Dispose()
        End If
        If (buffer1 IsNot Nothing) Then
            buffer1.Dispose()
        End If
        ' The buffers are released on either path, while the window graphics and context are
        ' released only on explicit disposal.
        If disposing Then
            If (windowGraphics IsNot Nothing) Then
                windowGraphics.Dispose()
            End If
            bufferedGraphicsContext.Dispose()
        End If

    End Sub

    Public Enum DrawEventItemEnum
        BeforeBuffer0
        AfterBuffer0
    End Enum

    Public Event DrawTemp(sender As Object, e As DrawTempEventArgs)

    Public Class DrawTempEventArgs : Inherits EventArgs

        ''' <summary>
        ''' Starts as BeforeBuffer0, the enum's zero member.
        ''' </summary>
        Private lDrawEventItem As DrawEventItemEnum
        Private lGraphics As Graphics

        Public Property DrawEventItem() As DrawEventItemEnum
            Get
                Return lDrawEventItem
            End Get
            Friend Set(value As DrawEventItemEnum)
                lDrawEventItem = value
            End Set
        End Property

        Public ReadOnly Property Graphics() As Graphics
            Get
                Return lGraphics
            End Get
        End Property

        Public Sub New(ByVal g As Graphics)
            lGraphics = g
        End Sub

    End Class

#Region "Mouse Handlers"

    Protected Overridable Sub OnDrawTemp(e As DrawTempEventArgs)
        RaiseEvent DrawTemp(Me, e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)

        ' Releasing a click focuses the panel, which the Selectable style permits.
        If Me.Focused = False Then
            Me.Focus()
        End If

        MyBase.OnMouseUp(e)
    End Sub

#End Region

    ''' <summary>When the handle for the panel is created, we need to
    ''' create buffers, and set their properties.</summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)

        CreateBuffers()

        'Call the base class handler.
        MyBase.OnHandleCreated(e)
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        MyBase.OnHandleDestroyed(e)
    End Sub

    ''' <summary>When the panel is resized, buffers need to be re-created
    ''' to the new size.</summary>
    Protected Overrides Sub OnResize(eventargs As EventArgs)

        CreateBuffers()
        MyBase.OnResize(eventargs)
    End Sub

    ''' <summary>
    ''' Nothing until the handle is created, so reading this earlier throws.
    ''' </summary>
    Public ReadOnly Property Graphics() As Graphics
        Get
            Return buffer0.Graphics
        End Get
    End Property

    Public Sub Render()

        If suppressRender Then Exit Sub

        ' Without a handle the buffers have not been allocated.
        If Me.IsHandleCreated = False Then
            Exit Sub
        End If

        buffer1.Graphics.Clear(Me.BackColor)

        ' One args instance serves both raises; the first reports BeforeBuffer0, so its handlers
        ' draw under buffer0's content.
        Dim rea As New DrawTempEventArgs(buffer1.Graphics)
        OnDrawTemp(rea)

        ' Copies buffer0 onto buffer1, covering what the first handlers drew wherever buffer0 has
        ' pixels.
        buffer0.Render()

        rea.DrawEventItem = DrawEventItemEnum.AfterBuffer0
        OnDrawTemp(rea)

        ' Pushes the finished composite to the window surface.
        buffer1.Render()

    End Sub

    ''' <summary> Sets the base buffer properties. </summary>
    Protected Overridable Sub SetBufferGraphicsProperties()

    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Dim mflag = CType(m.Msg, WM_MessageEnum)

        Select Case mflag

            Case WM_MessageEnum.Paint, WM_MessageEnum.NCPaint, WM_MessageEnum.EraseBkgnd
                MyBase.WndProc(m)
                ' Rendering after base processing overwrites whatever the default handling
                ' painted.
                Render()

            Case WM_MessageEnum.MouseWheel

                ' The message reaches the base only when the helper returns False.
                If ControlExtensions.PreProcessMouseWheelMsg(Me, m) = False Then
                    'disables scroll wheel on parents
                    Me.Focus()
                    MyBase.WndProc(m)
                End If


            Case Else
                MyBase.WndProc(m)
        End Select


    End Sub

End Class
