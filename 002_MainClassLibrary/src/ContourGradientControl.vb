''' <summary>
''' A user control that owns one ContourGradient, shows its colors through the owner-drawn inner
''' ButtonPanel, and changes it through add, remove and hard-step controls. The constructor builds a
''' three-color gradient and hands that same instance to the panel, so control and panel share one
''' state. Each edit repaints the panel, and count changes then raise ColorCountChanged. SyncWith
''' copies an outside gradient in and AssignTo copies this one out. Both go through
''' ContourGradient.Assign, which copies colors and the hard-step flag but clears the destination's
''' contour values through SetColors.
''' </summary>
Public Class ContourGradientControl

#Region " Inner Types "

    ''' <summary>
    ''' Event data that names which gradient color changed, by its index in the color array.
    ''' </summary>
    Public Class ColorChangedEventArgs
        Inherits EventArgs
        Private lColorIndex As Integer

        Public ReadOnly Property ColorIndex() As Integer
            Get
                Return lColorIndex
            End Get
        End Property

        Public Sub New(ByVal index As Integer)
            lColorIndex = index
        End Sub
    End Class

#End Region ' Inner Types

#Region " Inner Class ButtonPanel "

    Partial Private Class ButtonPanel
        Inherits PanelOwnerDraw

#Region " Fields "

        ''' <summary>
        ''' One hit area per gradient color, indexed like cg's colors. OnMouseMove reads the first
        ''' cg.Count entries, so the array must hold at least that many.
        ''' </summary>
        Private btnAreas() As RectangleF
        Public cg As ContourGradient
        Public cgc As ContourGradientControl
        ''' <summary>
        ''' Set to -1 when no area is under the pointer; it is read only while isButtonHot is True.
        ''' </summary>
        Private hotButtonIndex As Integer
        Private hotPen As New Pen(Brushes.Black)
        Private isButtonHot As Boolean

#End Region ' Fields

#Region " Ctor "

        Public Sub New()
            MyBase.New()
        End Sub

#End Region ' Ctor

#Region " Event Handlers "

        Protected Overrides Sub OnMouseMove(e As System.Windows.Forms.MouseEventArgs)
            Dim oldState As Boolean
            Dim oldIndex As Integer

            ' The previous hover state is kept so that Refresh runs only when the hot button
            ' changes, not on every mouse move.
            oldState = Me.isButtonHot
            oldIndex = Me.hotButtonIndex
            Me.isButtonHot = False
            Me.hotButtonIndex = -1

            ' The first area that contains the pointer wins, and the search stops there.
            For i As Integer = 0 To Me.cg.Count - 1
                With Me.btnAreas(i)
                    If .Contains(e.X, e.Y) = True Then
                        Me.isButtonHot = True
                        Me.hotButtonIndex = i
                        Exit For
                    End If
                End With
            Next i

            If Me.isButtonHot <> oldState OrElse Me.hotButtonIndex <> oldIndex Then
                Me.Refresh()
            End If

            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)

            If Me.isButtonHot = True Then
                ' The outline contrasts with the swatch: white on a black color, black on any
                ' other.
                If Me.cg.Colors(hotButtonIndex) = Drawing.Color.Black Then
                    hotPen.Color = Drawing.Color.White
                Else
                    hotPen.Color = Drawing.Color.Black
                End If

                e.Graphics.DrawRectangle( _
                    hotPen, Rectangle.Round(btnAreas(hotButtonIndex)))
            End If

        End Sub

        Protected Overrides Sub OnSizeChanged(e As System.EventArgs)
            MyBase.OnSizeChanged(e)
            ' PaintPanel runs again so the panel's drawing follows the new size.
            PaintPanel()
        End Sub

#End Region ' Event Handlers

    End Class

#End Region ' Inner Class ButtonPanel

#Region " Fields "

    Private lAllowAddButtons As Boolean
    Private lContourGradient As MainClassLibrary.ContourGradient

#End Region ' Fields

#Region " Events "

    Public Event ColorCountChanged As EventHandler
    Public Event ColorChanged(ByVal sender As Object, ByVal e As ColorChangedEventArgs)

#End Region ' Events

#Region " Properties "

    Public Property AllowAddRemoveButtons() As Boolean
        Get
            Return lAllowAddButtons
        End Get
        Set(ByVal value As Boolean)
            ' One flag drives both buttons, so they are always shown or hidden together.
            lAllowAddButtons = value
            bAdd.Visible = value
            bRemove.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' Reads from the shared gradient. Writes to a color go through ContourGradient's own settable
    ''' indexer.
    ''' </summary>
    Default Public ReadOnly Property Colors(ByVal index As Integer) As Color
        Get
            Return lContourGradient.Colors(index)
        End Get
    End Property

    Public ReadOnly Property ColorCount() As Integer
        Get
            Return lContourGradient.Count
        End Get
    End Property

#End Region ' Properties

#Region " Methods "

    Public Sub AssignTo(ByVal cg As ContourGradient)
        ContourGradient.Assign(lContourGradient, cg)
    End Sub

#Region " Event Handlers "

    Private Sub bAdd_Click(sender As System.Object, e As System.EventArgs) _
        Handles bAdd.Click
        ' AddColor appends a hue-shifted color and drops all stored contour values. The panel is
        ' repainted before the event fires, so handlers see the new count.
        lContourGradient.AddColor()
        pnl.PaintPanel()
        RaiseEvent ColorCountChanged(Me, New EventArgs)
    End Sub

    Private Sub bRemove_Click(sender As System.Object, e As System.EventArgs) _
        Handles bRemove.Click
        ' The control keeps at least two colors. RemoveColorAt itself refuses only at one, and
        ' here it always removes the last color.
        If lContourGradient.Count = 2 Then
            Exit Sub
        End If
        lContourGradient.RemoveColorAt(lContourGradient.Count - 1)
        pnl.PaintPanel()
        RaiseEvent ColorCountChanged(Me, New EventArgs)
    End Sub

    Private Sub chkbHardStep_CheckedChanged(sender As System.Object, e As System.EventArgs) _
        Handles chkbHardStep.CheckedChanged
        ' The flag switches GetInterpolatedColor between smooth blending and returning the lower
        ' band color, so the panel is redrawn.
        lContourGradient.HardStep = chkbHardStep.Checked
        pnl.PaintPanel()
    End Sub

#End Region

    ''' <summary>
    ''' Writes each color in place through the indexer. It keeps the contour values, does not
    ''' repaint and raises no event.
    ''' </summary>
    Public Sub ClearColors(ByVal color As Color)
        For k As Integer = 0 To lContourGradient.Count - 1
            lContourGradient.Colors(k) = color
        Next
    End Sub

    Public Sub New()
        Me.InitializeComponent()

        ' Create the contour gradient.
        Me.lContourGradient = New MainClassLibrary.ContourGradient()

        ' Initialize the contourGradient to three default colors.
        Dim listOfColors As New List(Of Color)(New Color() {})
        ' Three colors meet SetColors' minimum of two colors.
        listOfColors.Add(Color.Gray, False)
        listOfColors.Add(Color.Yellow, False)
        listOfColors.Add(Color.Red, False)

        ' Set the contour gradient colors to the colors of the list.
        Me.lContourGradient.SetColors(listOfColors.ToArray())

        ' The panel's handlers read cg directly, so both references must be set here before the
        ' panel draws or handles the mouse.
        pnl.cgc = Me
        pnl.cg = Me.lContourGradient
    End Sub

    Private Sub OnColorChanged(ByVal e As ColorChangedEventArgs)
        RaiseEvent ColorChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Assign replaces this gradient's colors and flag and clears its contour values. Setting the
    ''' check box raises CheckedChanged only when the value differs. The explicit PaintPanel covers
    ''' the case where it does not.
    ''' </summary>
    Public Sub SyncWith(ByVal cg As ContourGradient)
        ContourGradient.Assign(cg, Me.lContourGradient)
        chkbHardStep.Checked = cg.HardStep
        pnl.PaintPanel()
    End Sub

#End Region ' Methods

End Class
