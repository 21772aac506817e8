' Provides a color-component slider that draws a gradient for one ARGB or HSL component into an
' off-screen bitmap on Panel1 and tracks a selected index along it. The selected index is also
' mirrored in a numeric text box. Init must run first: it stores the IBaseColorProvider, sets
' isLoaded (SetIndexInternal does nothing before that), builds the gradient, then subscribes to
' BaseColorChanged. Mouse drags, arrow keys and text entry all converge on SelectedIndex and
' SetIndexInternal, which raises SelectedIndexChanged and repaints. Provider changes flow the
' other way through UpdateColorGradient, which copies the provider's component into the index
' without raising the event.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Public Class ColorBar

    Private lArrowSize As Size
    Private lBaseColorProvider As IBaseColorProvider
    Protected lBitmap As Bitmap
    Private lColorComponentType As ColorComponentEnum
    ''' <summary>
    ''' Set only while SelectedIndexChanged is being raised, so BaseColorChanged notifications
    ''' caused by handlers do not re-sync the index and regenerate the gradient mid-update.
    ''' </summary>
    Private ignoreBaseColorChanged As Boolean
    Protected isLoaded As Boolean
    Private lMaxIndex As Int32
    Private lLabelText As String
    Private lOrientHorizontal As Boolean

    ''' <summary>
    ''' Ranges from 0 to lMaxIndex; -1 means no selection, in which case GetSelectedColor returns
    ''' Color.Empty and the text box is cleared.
    ''' </summary>
    Protected lSelectedIndex As Int32

    Public Property BarBackColor() As Color
        Get
            Return Me.Panel1.BackColor
        End Get
        Set(value As Color)
            Me.Panel1.BackColor = value
            ' The bitmap first exists after Panel1_Resize, so before that the new back color is
            ' simply picked up when the gradient is first built.
            If Me.lBitmap IsNot Nothing Then
                Me.UpdateColorGradient()
            End If
        End Set
    End Property

    Public ReadOnly Property BaseColorProvider() As IBaseColorProvider
        Get
            Return Me.lBaseColorProvider
        End Get
    End Property

    Public Property ColorComponentType() As ColorComponentEnum
        Get
            Return Me.lColorComponentType
        End Get
        Set(value As ColorComponentEnum)
            Me.lColorComponentType = value

            ' An explicit LabelText wins; otherwise the label shows the component's initial, e.g.
            ' "H" for Hue.
            If Me.lLabelText = "" Then
                If value = ColorComponentEnum.None Then
                    Me.label.Text = ""
                Else
                    Me.label.Text = value.ToString().Substring(0, 1)
                End If
            End If

            ' The range depends on the component: ARGB channels are 0–255, Hue is 0–360, and
            ' everything else, including None, is 0–100.
            Select Case value
                Case ColorComponentEnum.Red, ColorComponentEnum.Green, ColorComponentEnum.Blue, ColorComponentEnum.Alpha
                    Me.TextBox1.Maximum = 255
                    Me.lMaxIndex = 255

                Case ColorComponentEnum.Hue
                    Me.TextBox1.Maximum = 360
                    Me.lMaxIndex = 360

                Case Else
                    Me.TextBox1.Maximum = 100
                    Me.lMaxIndex = 100
            End Select

            ' Clamps an out-of-range selection when switching components, e.g. index 300 under Hue
            ' becomes 255 after switching to Red, and goes through the setter so the event fires.
            If Me.lSelectedIndex > Me.lMaxIndex Then
                Me.SelectedIndex = Me.lMaxIndex
            End If
        End Set
    End Property

    Public Property LabelText() As String
        Get
            Return Me.lLabelText
        End Get
        Set(ByVal value As String)
            Me.lLabelText = value

            If Me.lLabelText = "" AndAlso Me.lColorComponentType <> ColorComponentEnum.None Then
                Me.label.Text = Me.lColorComponentType.ToString().Substring(0, 1)
            Else
                Me.label.Text = value
            End If

            ' Refits Panel1 between the label and the text box, e.g. label.Right 20 and
            ' TextBox1.Left 258 give x = 22 and width 258 − 20 − 4 = 234.
            If Me.lOrientHorizontal Then
                Me.Panel1.Location = New Point(Me.label.Right + 2, Me.label.Top)

                Me.Panel1.Size = New Size(Me.TextBox1.Left - Me.label.Right - 4, Me.TextBox1.Height)
            End If
        End Set
    End Property

    Public ReadOnly Property MaxIndex() As Int32
        Get
            Return Me.lMaxIndex
        End Get
    End Property

    Public Property OrientHorizontal() As Boolean
        Get
            Return Me.lOrientHorizontal
        End Get
        Set(value As Boolean)
            ' Skipping an unchanged value avoids re-running the layout routine, which resets the
            ' control's size.
            If value = Me.lOrientHorizontal Then Return
            Me.lOrientHorizontal = value
            If value Then
                Me.InitializeComponentOrientH()
            Else
                Me.InitializeComponentOrientV()
            End If
        End Set
    End Property

    Public Property SelectedIndex() As Int32
        Get
            Return Me.lSelectedIndex
        End Get
        Set(value As Int32)
            Me.SetIndexInternal(value, False)
        End Set
    End Property

    Public Event SelectedIndexChanged As EventHandler

    Private Sub BaseColorProvider_BaseColorChanged(sender As Object, e As EventArgs)
        If Me.ignoreBaseColorChanged Then Return
        Me.UpdateColorGradient()
    End Sub

    ''' <summary>
    ''' Maps a pixel along the bar to an index. Horizontally, X=50 on a 101-pixel bitmap for Red
    ''' gives CInt(50/100·255) = 128. Vertically, the scale is inverted so the top is the maximum:
    ''' Y=50 on a 201-pixel bitmap for Hue gives CInt((1 − 50/200)·360) = 270.
    ''' </summary>
    Protected Function CalculateIndexFromMousePosition(point As Point) As Int32
        Dim position As Int32
        Dim totalLength As Single

        If Me.lOrientHorizontal Then
            totalLength = Me.lBitmap.Width - 1
            position = point.X
        Else
            totalLength = Me.lBitmap.Height - 1
            position = point.Y
            Return Me.CalculateCappedIndex(CInt((1 - position / totalLength) * Me.lMaxIndex))
        End If

        Return Me.CalculateCappedIndex(CInt(position / totalLength * Me.lMaxIndex))
    End Function

    ''' <summary>
    ''' Clamps to [0, MaxIndex], so drags past either end and key steps beyond the limits pin to the
    ''' ends.
    ''' </summary>
    Protected Function CalculateCappedIndex(ByVal i As Int32) As Int32
        Return Math.Min(Me.MaxIndex, Math.Max(0, i))
    End Function

    Protected Function GetColorAtIndex(ByVal index As Int32) As Color
        Select Case Me.ColorComponentType
            Case ColorComponentEnum.Alpha, ColorComponentEnum.Blue, ColorComponentEnum.Green, ColorComponentEnum.Red
                ' An ARGB bar has nothing to vary without a base color, so it yields Color.Empty.
                If Me.lBaseColorProvider.BaseColorIsNull Then Return Color.Empty
                Dim baseColor = Me.BaseColorProvider.BaseColor
                Dim alpha As Byte = baseColor.A
                Dim r As Byte = baseColor.R
                Dim g As Byte = baseColor.G
                Dim b As Byte = baseColor.B

                ' Only the bar's own channel is replaced by the index; the base color supplies the
                ' others. CByte is in range because these components have a maximum of 255.
                Select Case Me.ColorComponentType
                    Case ColorComponentEnum.Alpha
                        alpha = CByte(index)
                    Case ColorComponentEnum.Blue
                        b = CByte(index)
                    Case ColorComponentEnum.Green
                        g = CByte(index)
                    Case ColorComponentEnum.Red
                        r = CByte(index)
                End Select
                Return Color.FromArgb(alpha, r, g, b)

            Case Else
                Dim hue As Int32
                Dim saturation As Int32
                Dim luminescence As Int32
                Dim alpha As Byte
                ' With no base color, the provider's HSL values are used where positive (hue also
                ' when zero). Otherwise the defaults hue 0, saturation 100 and luminescence 50
                ' apply, and the color is opaque.
                If Me.lBaseColorProvider.BaseColorIsNull Then
                    hue = If(Me.lBaseColorProvider.Hue >= 0, Me.lBaseColorProvider.Hue, 0)
                    saturation = If(Me.lBaseColorProvider.Saturation > 0, Me.lBaseColorProvider.Saturation, 100)
                    luminescence = If(Me.lBaseColorProvider.Luminescence > 0, Me.lBaseColorProvider.Luminescence, 50)
                    alpha = 255
                Else
                    hue = Me.BaseColorProvider.Hue
                    saturation = Me.BaseColorProvider.Saturation
                    luminescence = Me.BaseColorProvider.Luminescence
                    alpha = Me.BaseColorProvider.BaseColor.A
                End If

                Select Case Me.ColorComponentType
                    Case ColorComponentEnum.Hue
                        hue = index
                    Case ColorComponentEnum.Luminescence
                        luminescence = index
                    Case ColorComponentEnum.Saturation
                        saturation = index
                End Select
                Return Color1.FromHSL(hue, saturation, luminescence, alpha)

        End Select
    End Function

    Public Function GetSelectedColor() As Color
        If Me.lSelectedIndex = -1 Then
            Return Color.Empty
        End If

        Dim col As Color = Me.GetColorAtIndex(Me.lSelectedIndex)
        Return col
    End Function

    ''' <summary>
    ''' The handler is attached only after the first gradient build, so that initial build cannot be
    ''' re-entered through BaseColorChanged.
    ''' </summary>
    Public Sub Init(ByVal baseColorProvider As IBaseColorProvider)
        Me.lBaseColorProvider = baseColorProvider
        Me.isLoaded = True

        Me.UpdateColorGradient()

        AddHandler Me.lBaseColorProvider.BaseColorChanged, AddressOf BaseColorProvider_BaseColorChanged
    End Sub

    Private Sub Panel1_MouseDown(sender As Object, e As MouseEventArgs) Handles Panel1.MouseDown
        Me.Panel1.Focus()
        ' Capturing the mouse keeps MouseMove events flowing while dragging outside the panel, and
        ' MouseMove only updates the index while the capture holds. MouseUp releases it.
        Me.Panel1.Capture = True
        Me.SelectedIndex = Me.CalculateIndexFromMousePosition(e.Location)
    End Sub

    Private Sub Panel1_MouseMove(sender As Object, e As MouseEventArgs) Handles Panel1.MouseMove
        If Me.Panel1.Capture Then
            Me.SelectedIndex = Me.CalculateIndexFromMousePosition(e.Location)
        End If
    End Sub

    Private Sub Panel1_Resize(sender As Object, e As EventArgs) Handles Panel1.Resize
        ' The bitmap is recreated to match the panel's display rectangle. The old one is disposed
        ' only after the field points to its replacement, and the gradient is then rebuilt at the
        ' new size.
        Dim oldBitmap = Me.lBitmap
        Using panelGraphics = Me.Panel1.CreateGraphics()
            Me.lBitmap = New Bitmap(Me.Panel1.DisplayRectangle.Width, Me.Panel1.DisplayRectangle.Height, panelGraphics)
        End Using
        If oldBitmap IsNot Nothing Then oldBitmap.Dispose()
        Me.UpdateColorGradient()
    End Sub

    Private Sub Panel1_MouseUp(sender As Object, e As MouseEventArgs) Handles Panel1.MouseUp
        Me.Panel1.Capture = False
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Me.PaintPanel()
    End Sub

    ''' <summary>
    ''' While Panel1 has focus, Up/Down step the index by 1 and PageUp/PageDown by 10, consuming the
    ''' key.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        If Me.Panel1.Focused Then
            Select Case keyData
                Case Keys.Up
                    Me.SelectedIndex = Me.CalculateCappedIndex(Me.lSelectedIndex + 1)
                    Return True
                Case Keys.Down
                    Me.SelectedIndex = Me.CalculateCappedIndex(Me.lSelectedIndex - 1)
                    Return True
                Case Keys.PageUp
                    Me.SelectedIndex = Me.CalculateCappedIndex(Me.lSelectedIndex + 10)
                    Return True
                Case Keys.PageDown
                    Me.SelectedIndex = Me.CalculateCappedIndex(Me.lSelectedIndex - 10)
                    Return True
            End Select
        End If

        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Protected Overrides Function ProcessKeyPreview(ByRef m As Message) As Boolean
        Dim keyDown = CType(CInt(m.WParam), Keys)

        ' While Panel1 has focus, these keys are reported as handled in the preview stage; the
        ' index change itself happens in ProcessDialogKey.
        If Me.Panel1.Focused Then
            Select Case keyDown
                Case Keys.Up, Keys.Down, Keys.PageDown, Keys.PageUp
                    Return True
            End Select
        End If

        Return MyBase.ProcessKeyPreview(m)
    End Function

    ''' <summary>
    ''' The single place where the index changes. It is a no-op before Init or when the value is
    ''' unchanged, so re-setting the same index raises no event. The text box is always updated, but
    ''' with suppressEventAndPaint the event, gradient refresh and repaint are skipped;
    ''' UpdateColorGradient uses that when syncing from the provider.
    ''' </summary>
    Private Sub SetIndexInternal(index As Int32, suppressEventAndPaint As Boolean)
        If Me.isLoaded = False Then Return
        If Me.lSelectedIndex = index Then Return
        Me.lSelectedIndex = index


        If index < 0 Then
            Me.TextBox1.SetTextToNull()
        Else
            Me.TextBox1.SetNumberWithoutValidation(Me.lSelectedIndex)
        End If
        Me.TextBox1.Refresh()


        If suppressEventAndPaint Then Return

        Me.ignoreBaseColorChanged = True

        ' The null state is captured before raising the event so the code can detect whether a
        ' handler made the provider's base color appear or disappear.
        Dim oldBaseColorIsNull = Me.lBaseColorProvider.BaseColorIsNull
        RaiseEvent SelectedIndexChanged(Me, New EventArgs())

        ' The gradient is rebuilt only if that null state flipped, or when a Luminescence bar sits
        ' at either end (0 or 100); otherwise the existing bitmap is just repainted.
        If oldBaseColorIsNull <> Me.lBaseColorProvider.BaseColorIsNull OrElse
            Me.ColorComponentType = ColorComponentEnum.Luminescence AndAlso (Me.lSelectedIndex = 0 OrElse Me.lSelectedIndex = 100) Then

            Me.UpdateColorGradientInternal()
        End If

        Me.ignoreBaseColorChanged = False

        Me.PaintPanel()
    End Sub

    Private Sub TextBox1_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles TextBox1.Validated
        ' Pushes the typed number back through the setter, so it raises SelectedIndexChanged like
        ' a mouse change.
        Me.SelectedIndex = CType(Me.TextBox1.Number, Int32)
    End Sub

    Private Sub UpdateColorGradient()
        If Me.BaseColorProvider Is Nothing Then Return

        Dim newIndex As Int32

        ' With a base color, the index is taken from the provider's matching component, e.g. Green
        ' from BaseColor.G, and applied silently. With no base color, the current index is kept
        ' and only the gradient is redrawn.
        If Not Me.lBaseColorProvider.BaseColorIsNull Then
            Select Case Me.ColorComponentType
                Case ColorComponentEnum.Hue
                    newIndex = Me.BaseColorProvider.Hue
                Case ColorComponentEnum.Luminescence
                    newIndex = Me.BaseColorProvider.Luminescence
                Case ColorComponentEnum.Saturation
                    newIndex = Me.BaseColorProvider.Saturation
                Case ColorComponentEnum.Alpha
                    newIndex = Me.BaseColorProvider.BaseColor.A
                Case ColorComponentEnum.Blue
                    newIndex = Me.BaseColorProvider.BaseColor.B
                Case ColorComponentEnum.Green
                    newIndex = Me.BaseColorProvider.BaseColor.G
                Case ColorComponentEnum.Red
                    newIndex = Me.BaseColorProvider.BaseColor.R
            End Select

            Me.SetIndexInternal(newIndex, True)
        End If

        Me.UpdateColorGradientInternal()

        Me.PaintPanel()

    End Sub

    Protected Sub UpdateColorGradientInternal()
        Dim componentB As Byte
        Dim componentR As Byte
        Dim componentG As Byte
        Select Case Me.ColorComponentType
            Case ColorComponentEnum.Alpha, ColorComponentEnum.Blue, ColorComponentEnum.Green, ColorComponentEnum.Red
                ' An ARGB bar with no base color is just cleared to the panel's back color.
                If Me.BaseColorProvider.BaseColorIsNull Then
                    Using gClear = Graphics.FromImage(Me.lBitmap)
                        gClear.Clear(Me.Panel1.BackColor)
                    End Using
                    Return
                End If
                Dim baseColor = Me.BaseColorProvider.BaseColor
                Dim componentA As Byte = baseColor.A
                componentR = baseColor.R
                componentG = baseColor.G
                componentB = baseColor.B

                Dim minColor As Color
                Dim maxColor As Color
                Select Case Me.ColorComponentType
                    Case ColorComponentEnum.Alpha
                        minColor = Color.FromArgb(0, componentR, componentG, componentB)
                        maxColor = Color.FromArgb(255, componentR, componentG, componentB)
                        ' The index is overwritten directly from the base color here, bypassing
                        ' SetIndexInternal, so neither the text box nor SelectedIndexChanged is
                        ' updated by this assignment.
                        lSelectedIndex = componentA

                    Case ColorComponentEnum.Blue
                        minColor = Color.FromArgb(componentA, componentR, componentG, 0)
                        maxColor = Color.FromArgb(componentA, componentR, componentG, 255)
                        lSelectedIndex = componentB

                    Case ColorComponentEnum.Green
                        minColor = Color.FromArgb(componentA, componentR, 0, componentB)
                        maxColor = Color.FromArgb(componentA, componentR, 255, componentB)
                        lSelectedIndex = componentG

                    Case ColorComponentEnum.Red
                        minColor = Color.FromArgb(componentA, 0, componentG, componentB)
                        maxColor = Color.FromArgb(componentA, 255, componentG, componentB)
                        lSelectedIndex = componentR
                End Select
                Dim pointStart As Point
                Dim pointEnd As Point

                If Me.OrientHorizontal Then
                    pointStart = New Point(0, 0)
                    pointEnd = New Point(lBitmap.Width, 0)
                Else
                    pointStart = New Point(0, 0)
                    pointEnd = New Point(0, lBitmap.Height)
                    Dim reverse = pointEnd
                    pointEnd = pointStart
                    pointStart = reverse
                End If

                Using lbrushV As New LinearGradientBrush(pointStart, pointEnd, minColor, maxColor), g = Graphics.FromImage(Me.lBitmap)
                    g.Clear(Color.Transparent)
                    g.FillRectangle(lbrushV, 0, 0, lBitmap.Width, lBitmap.Height)
                End Using

            ' HSL components are not linear in RGB, so every pixel row or column gets its own
            ' line. For example, on a 200-pixel horizontal Hue bar, column 100 uses index
            ' CInt(100/200·360) = 180.
            Case Else
                Dim c1 As Point
                Dim c2 As Point
                Dim count As Single

                Using p As New Pen(Color.Black)
                    If Me.OrientHorizontal Then
                        count = lBitmap.Width
                        c2.Y = lBitmap.Height
                    Else
                        count = lBitmap.Height
                        c2.X = lBitmap.Width
                    End If

                    Using g As Graphics = Graphics.FromImage(lBitmap)
                        g.Clear(Me.Panel1.BackColor)

                        For i As Int32 = 0 To CInt(count - 1)
                            Dim c = Me.GetColorAtIndex(CInt(i / count * Me.MaxIndex))
                            p.Color = c
                            If Me.OrientHorizontal Then
                                c1.X = i
                                c2.X = i
                            Else
                                ' Vertical lines are drawn from the bottom up so index 0 sits at
                                ' the bottom edge.
                                c1.Y = CInt(count - i - 1)
                                c2.Y = CInt(count - i - 1)
                            End If
                            g.DrawLine(p, c1, c2)
                        Next
                    End Using
                End Using
        End Select
    End Sub

    Private Sub InitializeComponentOrientH()
        Me.SuspendLayout()
        Me.Size = New Size(300, 30)
        Me.label.Location = New Point(0, 0)
        Me.label.Anchor = System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top
        Me.TextBox1.Size = New Size(40, 20)
        Me.TextBox1.Location = New Point(Me.Width - Me.TextBox1.Width - 2, Me.label.Top)
        Me.TextBox1.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.Panel1.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right Or System.Windows.Forms.AnchorStyles.Top
        Me.Panel1.Location = New Point(Me.label.Right + 2, Me.label.Top)
        Me.Panel1.Size = New Size(Me.TextBox1.Left - Me.label.Right - 4, Me.TextBox1.Height)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private Sub InitializeComponentOrientV()
        Me.SuspendLayout()
        Me.Size = New Size(40, 300)
        Me.label.Location = New Point(0, 0)
        Me.label.AutoSize = True
        Me.label.Anchor = System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top
        Me.TextBox1.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.TextBox1.Size = New Size(Me.Width, 20)
        Me.TextBox1.Location = New Point(Me.label.Left, Me.Height - Me.TextBox1.Height - 2)
        Me.Panel1.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right Or System.Windows.Forms.AnchorStyles.Top
        Me.Panel1.Location = New Point(Me.label.Left, Me.label.Bottom + 2)
        Me.Panel1.Size = New Size(Me.Width, Me.TextBox1.Top - Me.label.Bottom - 4)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
