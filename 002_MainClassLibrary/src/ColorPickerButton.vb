''' <summary>
''' Button showing a color swatch; a click opens a ColorPickerDialog, and a color chosen with OK
''' becomes SelectedColor. A null color (SelectedColorIsNull) stands for several differing colors and
''' shows an empty swatch.
''' </summary>
Public Class ColorPickerButton
    Inherits Button

#Region " Fields "

    Private lColorBarBackColor As Color = SystemColors.Control
    Private lDialogText As String = ""
    Private lDisableAlpha As Boolean
    Private lSelectedColor As Color = Color.Black
    Private lSelectedColorIsNull As Boolean

#End Region ' Fields

    Public Event SelectedColorChanged As EventHandler

#Region " Properties "

    Public Property ColorBarBackColor() As Color
        Get
            Return lColorBarBackColor
        End Get
        Set(ByVal value As Color)
            lColorBarBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Title of the dialog; when empty the dialog shows "Choose: " and the button text.
    ''' </summary>
    Public Property DialogText() As String
        Get
            Return lDialogText
        End Get
        Set(ByVal value As String)
            lDialogText = value
        End Set
    End Property

    Public Property DisableAlpha() As Boolean
        Get
            Return lDisableAlpha
        End Get
        Set(ByVal value As Boolean)
            lDisableAlpha = value
        End Set
    End Property

    ''' <summary>
    ''' Setting a color clears SelectedColorIsNull and raises SelectedColorChanged.
    ''' </summary>
    Public Property SelectedColor() As Color
        Get
            Return lSelectedColor
        End Get
        Set(ByVal value As Color)
            lSelectedColor = value
            lSelectedColorIsNull = False
            Me.Invalidate()
            RaiseEvent SelectedColorChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property SelectedColorIsNull() As Boolean
        Get
            Return lSelectedColorIsNull
        End Get
        Set(ByVal value As Boolean)
            lSelectedColorIsNull = value
            Me.Invalidate()
        End Set
    End Property

#End Region ' Properties

#Region " Overrides "

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        Using dlg As New ColorPickerDialog
            Dim cp As ColorPickerControl = dlg.ColorPickerControl
            If lDialogText = "" Then
                dlg.Text = "Choose: " + Me.Text
            Else
                dlg.Text = lDialogText
            End If
            cp.DisableAlpha = lDisableAlpha
            cp.BarBackColor = lColorBarBackColor
            If lSelectedColorIsNull Then
                cp.SetComponents(New Dictionary(Of ColorComponentEnum, Integer), True)
            Else
                cp.SelectedColor = lSelectedColor
            End If
            If dlg.ShowDialog(Me) = DialogResult.OK AndAlso Not cp.SelectedColorIsNull Then
                Me.SelectedColor = cp.SelectedColor
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The swatch is a square on the side named by ImageAlign (left unless a right alignment is set).
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim side As Integer = Me.ClientSize.Height - 10
        Dim r As New Rectangle(5, 5, side, side)
        If Me.ImageAlign = ContentAlignment.MiddleRight OrElse Me.ImageAlign = ContentAlignment.TopRight OrElse Me.ImageAlign = ContentAlignment.BottomRight Then
            r.X = Me.ClientSize.Width - side - 5
        End If
        If Not lSelectedColorIsNull Then
            Using b As New SolidBrush(lSelectedColor)
                e.Graphics.FillRectangle(b, r)
            End Using
        End If
        e.Graphics.DrawRectangle(Pens.Gray, r)
    End Sub

#End Region ' Overrides

End Class
