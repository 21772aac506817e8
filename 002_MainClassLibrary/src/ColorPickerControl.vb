''' <summary>
''' Picks a color with one ColorBar per component (alpha, red, green, blue, hue, saturation,
''' luminescence) and shows the result in a swatch. The color may be null, meaning several differing
''' colors: then only the components they share are shown (-1 for the others), and every edit is
''' reported through ColorComponentChanged until the components of one family (ARGB or AHSL) are all
''' known again.
''' </summary>
Public Class ColorPickerControl
    Inherits UserControl
    Implements IBaseColorProvider

#Region " Fields "

    Private Shared ReadOnly componentOrder() As ColorComponentEnum = {ColorComponentEnum.Alpha, ColorComponentEnum.Red, ColorComponentEnum.Green, ColorComponentEnum.Blue, ColorComponentEnum.Hue, ColorComponentEnum.Saturation, ColorComponentEnum.Luminescence}
    Private bars As New Dictionary(Of ColorComponentEnum, ColorBar)
    ''' <summary>
    ''' The value of every component; -1 where the component is unknown.
    ''' </summary>
    Private lComponents As New Dictionary(Of ColorComponentEnum, Integer)
    Private ignoreBarChange As Boolean
    Private lDisableAlpha As Boolean
    Private lSelectedColor As Color
    Private lSelectedColorIsNull As Boolean
    Private pnlSwatch As Panel

#End Region ' Fields

#Region " Events "

    Public Event BaseColorChanged As EventHandler Implements IBaseColorProvider.BaseColorChanged
    Public Event ColorComponentChanged As ColorComponentChangedEventHandler
    Public Event SelectedColorChanged As EventHandler

#End Region ' Events

#Region " Properties "

    Public Property BarBackColor() As Color
        Get
            Return bars(ColorComponentEnum.Alpha).BarBackColor
        End Get
        Set(ByVal value As Color)
            For Each bar As ColorBar In bars.Values
                bar.BarBackColor = value
            Next
        End Set
    End Property

    Public Property BaseColor() As Color Implements IBaseColorProvider.BaseColor
        Get
            Return lSelectedColor
        End Get
        Set(ByVal value As Color)
            SelectedColor = value
        End Set
    End Property

    Public ReadOnly Property BaseColorIsNull() As Boolean Implements IBaseColorProvider.BaseColorIsNull
        Get
            Return lSelectedColorIsNull
        End Get
    End Property

    ''' <summary>
    ''' Hides the alpha bar; the alpha of the color is kept as it is.
    ''' </summary>
    Public Property DisableAlpha() As Boolean
        Get
            Return lDisableAlpha
        End Get
        Set(ByVal value As Boolean)
            lDisableAlpha = value
            bars(ColorComponentEnum.Alpha).Visible = Not value
        End Set
    End Property

    Public ReadOnly Property Hue() As Integer Implements IBaseColorProvider.Hue
        Get
            Return lComponents(ColorComponentEnum.Hue)
        End Get
    End Property

    Public ReadOnly Property Luminescence() As Integer Implements IBaseColorProvider.Luminescence
        Get
            Return lComponents(ColorComponentEnum.Luminescence)
        End Get
    End Property

    Public ReadOnly Property Saturation() As Integer Implements IBaseColorProvider.Saturation
        Get
            Return lComponents(ColorComponentEnum.Saturation)
        End Get
    End Property

    Public Property SelectedColor() As Color
        Get
            Return lSelectedColor
        End Get
        Set(ByVal value As Color)
            Dim d As New Dictionary(Of ColorComponentEnum, Integer)
            For Each cmp As ColorComponentEnum In componentOrder
                d.Add(cmp, Color1.GetComponent(value, cmp))
            Next
            Color1.GetHSL(value, d(ColorComponentEnum.Hue), d(ColorComponentEnum.Saturation), d(ColorComponentEnum.Luminescence))
            SetComponents(d, False)
        End Set
    End Property

    Public ReadOnly Property SelectedColorIsNull() As Boolean
        Get
            Return lSelectedColorIsNull
        End Get
    End Property

#End Region ' Properties

#Region " Methods "

    Public Sub New()
        Dim x As Integer
        For Each cmp As ColorComponentEnum In componentOrder
            Dim bar As New ColorBar
            bar.ColorComponentType = cmp
            bar.Location = New Point(x, 0)
            x += bar.Width + 4
            bars.Add(cmp, bar)
            lComponents.Add(cmp, 0)
            Me.Controls.Add(bar)
        Next
        pnlSwatch = New Panel
        pnlSwatch.BorderStyle = BorderStyle.FixedSingle
        pnlSwatch.Bounds = New Rectangle(x, 19, 60, 60)
        Me.Controls.Add(pnlSwatch)
        Me.Size = New Size(x + 64, bars(ColorComponentEnum.Alpha).Height)

        ' The bars read the components through IBaseColorProvider, so they are started after the
        ' components exist.
        SelectedColor = Color.Black
        For Each bar As ColorBar In bars.Values
            bar.Init(Me)
            AddHandler bar.SelectedIndexChanged, AddressOf Bar_SelectedIndexChanged
        Next
    End Sub

    ''' <summary>
    ''' A bar moved: the component is reported, and the color is rebuilt from the component's family
    ''' when that family is fully known (always so for a color that is not null).
    ''' </summary>
    Private Sub Bar_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If ignoreBarChange Then Return
        Dim bar As ColorBar = DirectCast(sender, ColorBar)
        Dim cmp As ColorComponentEnum = bar.ColorComponentType
        lComponents(cmp) = bar.SelectedIndex

        Dim changed As New Dictionary(Of ColorComponentEnum, Integer)
        changed.Add(cmp, bar.SelectedIndex)
        RaiseEvent ColorComponentChanged(Me, New ColorComponentChangedArgs(changed))

        Dim isHSL As Boolean = (cmp = ColorComponentEnum.Hue OrElse cmp = ColorComponentEnum.Saturation OrElse cmp = ColorComponentEnum.Luminescence)
        ' Alpha belongs to both families.
        If Not UpdateColorFromComponents(isHSL) AndAlso Not (cmp = ColorComponentEnum.Alpha AndAlso UpdateColorFromComponents(True)) Then Return

        RaiseEvent BaseColorChanged(Me, New EventArgs)
        RaiseEvent SelectedColorChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Shows the given components; a missing or negative entry leaves that component unknown. The
    ''' color is null unless all of alpha, red, green and blue, or all of alpha, hue, saturation and
    ''' luminescence are given. SelectedColorChanged is raised unless suppressEvents is True.
    ''' </summary>
    Public Sub SetComponents(ByVal components As Dictionary(Of ColorComponentEnum, Integer), ByVal suppressEvents As Boolean)
        For Each cmp As ColorComponentEnum In componentOrder
            If Not components.TryGetValue(cmp, lComponents(cmp)) OrElse lComponents(cmp) < 0 Then lComponents(cmp) = -1
        Next
        If Not UpdateColorFromComponents(False) Then UpdateColorFromComponents(True)

        ignoreBarChange = True
        For Each cmp As ColorComponentEnum In componentOrder
            bars(cmp).SelectedIndex = lComponents(cmp)
        Next
        ignoreBarChange = False

        RaiseEvent BaseColorChanged(Me, New EventArgs)
        If Not suppressEvents Then RaiseEvent SelectedColorChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Rebuilds the color from the ARGB or the AHSL components and recalculates the other family.
    ''' Returns False, and makes the color null, when a component of that family is unknown.
    ''' </summary>
    Private Function UpdateColorFromComponents(ByVal fromHSL As Boolean) As Boolean
        Dim family() As ColorComponentEnum
        If fromHSL Then
            family = {ColorComponentEnum.Alpha, ColorComponentEnum.Hue, ColorComponentEnum.Saturation, ColorComponentEnum.Luminescence}
        Else
            family = {ColorComponentEnum.Alpha, ColorComponentEnum.Red, ColorComponentEnum.Green, ColorComponentEnum.Blue}
        End If
        For Each cmp As ColorComponentEnum In family
            If lComponents(cmp) < 0 Then
                lSelectedColorIsNull = True
                pnlSwatch.BackColor = Me.BackColor
                Return False
            End If
        Next

        If fromHSL Then
            lSelectedColor = Color1.FromHSL(lComponents(ColorComponentEnum.Hue), lComponents(ColorComponentEnum.Saturation), lComponents(ColorComponentEnum.Luminescence), CByte(lComponents(ColorComponentEnum.Alpha)))
            lComponents(ColorComponentEnum.Red) = lSelectedColor.R
            lComponents(ColorComponentEnum.Green) = lSelectedColor.G
            lComponents(ColorComponentEnum.Blue) = lSelectedColor.B
        Else
            lSelectedColor = Color.FromArgb(lComponents(ColorComponentEnum.Alpha), lComponents(ColorComponentEnum.Red), lComponents(ColorComponentEnum.Green), lComponents(ColorComponentEnum.Blue))
            Color1.GetHSL(lSelectedColor, lComponents(ColorComponentEnum.Hue), lComponents(ColorComponentEnum.Saturation), lComponents(ColorComponentEnum.Luminescence))
        End If
        lSelectedColorIsNull = False
        pnlSwatch.BackColor = Color.FromArgb(255, lSelectedColor)
        Return True
    End Function

#End Region ' Methods

End Class
