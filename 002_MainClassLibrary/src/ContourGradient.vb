#Region " Imports "

Imports System.Drawing
Imports System.Drawing.Drawing2D

#End Region ' Imports

''' <summary>
''' Class that implements gradients for contourline colors and colors
''' to fill the canvas surface color as computed using gradient interpolation.
''' </summary>
Public Class ContourGradient

#Region " Fields "

    Private lColors() As Color      ' Stores ordered colors.
    Private lHardStep As Boolean    ' Indicates whether to use smooth or hard step function.
    ''' <summary>
    ''' Every method that replaces lColors also sets this to its length. Bounds in the fill and
    ''' interpolation code read lCount, while length checks read the array, so the two must stay
    ''' equal.
    ''' </summary>
    Private lCount As Integer       ' Holds the number of colors.

    ' The lContourValues dictionary holds multiple arrays of values, 
    ' each array holds values corresponding to a color.
    ' The color index corresponds to the index of the contour value.
    Private lContourValues As New Dictionary(Of Object, Double())

#End Region ' Fields

#Region " Public Members "

    ''' <summary>
    ''' Gets or sets the individual contour gradient colors.
    ''' </summary>
    Default Public Property Colors(ByVal index As Integer) As Color
        Get
            Return lColors(index)
        End Get
        Set(ByVal value As Color)
            ' Replaces a color in place without clearing contour values, since the count, and so
            ' each values array's required length, stays the same.
            lColors(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value that indicates whether to use hardstop or smooth gradient.
    ''' </summary>
    Public Property HardStep() As Boolean
        Get
            Return lHardStep
        End Get
        Set(ByVal value As Boolean)
            lHardStep = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the values array corresponding to the specified key.
    ''' The length of the values array must be equal to the number of colors in the Color collection.
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ContourValues(ByVal key) As Double()
        Get
            ' A key with no values array throws KeyNotFoundException.
            Return lContourValues(key)
        End Get
        Set(ByVal values() As Double)
            ' Unlike AddContourValues, this stores the caller's array itself with no length or
            ' order check, and adds or replaces the key.
            lContourValues(key) = values
        End Set
    End Property

    ''' <summary>
    ''' Returns whether the specified key exists in the collection.
    ''' </summary>
    Public ReadOnly Property ContainsKey(ByVal key) As Boolean
        Get
            Return lContourValues.ContainsKey(key)
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of colors in the gradient.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return lCount
        End Get
    End Property

    ''' <summary>
    ''' Adds a color to the gradient.
    ''' </summary>
    ''' <remarks>
    ''' Also adds a color by incrementing the last undefined hue in the 
    ''' ordered color list by the difference between the last and the second
    ''' last color hue in the list. ie the next color is added in sequence
    ''' relative to the last color and color sequence is preserved.
    ''' </remarks>
    Public Sub AddColor()
        ' Needs at least one color already present.
        Dim lastColor As Color = lColors(lCount - 1)
        Dim addColor As Color
        ' Hue step used when there is only one color to extend from.
        Dim lastHues As Integer = 30
        Dim tmp() As Color

        ' Compute the hue rotation increment.
        ' This way, the newest color maintains sequence with the rest.
        If lCount > 1 Then
            ' Continues the step between the last two hues. For example, hues 60 then 90 give a
            ' step of 30, so the new color is the last one advanced by 30. A negative difference
            ' continues a falling sequence.
            lastHues = Color1.GetHue(lastColor) - Color1.GetHue(lColors(lCount - 2))
        End If
        addColor = Color1.IncrementHue(lastColor, lastHues)

        ' Discard any existing predefined colors
        lContourValues.Clear()

        ' Create an array one element larger
        ReDim tmp(lColors.Length)

        ' Copy old colors to new colors
        For k As Integer = 0 To lColors.Length - 1
            tmp(k) = lColors(k)
        Next

        ' Add our new color as the last element in the array
        tmp(tmp.Length - 1) = addColor

        ' Resize Colors() array
        lColors = tmp

        ' Update colors count.
        lCount = lColors.Length
    End Sub

    ''' <summary>
    ''' Adds the specified key-values pair to the collection of cauples.
    ''' </summary>
    ''' <param name="key">A pole key.</param>
    ''' <param name="poleValues">The corresponding monotonic increasing set of values.</param>
    ''' <remarks></remarks>
    Public Sub AddContourValues(ByVal key As Object, ByVal poleValues() As Double)
        ' Values array must have the same length as colors array.
        If poleValues.Length <> lCount Then
            ' Each values array pairs one threshold with each color, so its length must equal the
            ' current count.
            Throw New Exception("Arrays of values and colors must be of the same length.")
        End If

        ' Equal neighbours pass and only a decreasing pair is rejected. For example, {0, 10, 10,
        ' 20} is accepted and {0, 20, 10} is not.
        For k As Integer = 0 To poleValues.Length - 2
            If poleValues(k) > poleValues(k + 1) Then
                Throw New Exception("Array of values must be monotonically increasing.")
            End If
        Next

        ' Stores a copy so later edits to the caller's array cannot undo the checks above.
        ' Dictionary.Add throws on a key that already exists.
        lContourValues.Add(key, CType(poleValues.Clone(), Double()))
    End Sub

    ''' <summary>
    ''' Assigns parameters of the source ContourGradient object 
    ''' to the destination ContourGradient object.
    ''' </summary>
    ''' <param name="source">Source ContourGradient to copy.</param>
    ''' <param name="dest">Destination ContourGradient to copy to.</param>
    ''' <remarks></remarks>
    Public Shared Sub Assign(ByVal source As ContourGradient, _
                             ByVal dest As ContourGradient)
        ' SetColors copies the array and clears dest's contour values. The source's contour values
        ' are not carried over.
        dest.SetColors(source.lColors)
        dest.lHardStep = source.lHardStep
    End Sub

    ''' <summary>
    ''' Clears the collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()
        lContourValues.Clear()
    End Sub

    ''' <summary>
    ''' Fills the specified Rectangle with the gradient corresponding to the relative 
    ''' orientation of its dimensions.
    ''' </summary>
    ''' <param name="g">Graphics onto which to draw.</param>
    ''' <param name="r">Rectangle to fill.</param>
    ''' <remarks></remarks>
    Public Sub FillRectangleWithGradient(ByVal g As Graphics, _
                                         ByVal r As RectangleF)

        ' A square rectangle gets a vertical gradient.
        FillRectangleWithGradient(g, r, r.Width > r.Height)
    End Sub

    ''' <summary>
    ''' Fills the specified Rectangle with the gradient, corresponding to specified 
    ''' orientations and colors.
    ''' </summary>
    ''' <param name="g">Graphics onto which to draw.</param>
    ''' <param name="r">Rectangle to fill.</param>
    ''' <param name="horiz">Gradient direction.</param>
    ''' <param name="c0">Starting color.</param>
    ''' <param name="c1">Ending color.</param>
    ''' <remarks></remarks>
    Public Shared Sub FillRectangleWithGradient(ByVal g As Graphics, _
                                                ByVal r As RectangleF, ByVal horiz As Boolean, _
                                                ByVal c0 As Color, ByVal c1 As Color)
        Dim lgr As LinearGradientBrush
        Dim p0 As PointF
        Dim p1 As PointF

        If horiz Then
            p0 = New PointF(r.Left, r.Top)
            p1 = New PointF(r.Right, r.Top)
        Else
            ' Vertical gradients run bottom to top, so the first color sits at the bottom.
            p0 = New PointF(r.Left, r.Bottom)
            p1 = New PointF(r.Left, r.Top)
        End If

        lgr = New LinearGradientBrush(p0, p1, c0, c1)
        lgr.WrapMode = WrapMode.TileFlipX
        g.FillRectangle(lgr, r.X, r.Y, r.Width, r.Height)
        lgr.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the specified Rectangle with the gradient corresponding to the specified 
    ''' orientation.
    ''' </summary>
    ''' <param name="g">Graphics onto which to draw.</param>
    ''' <param name="r">Rectangle to fill.</param>
    ''' <param name="horiz">True if the gradient should be horizontal, false for vertical gradient.</param>
    ''' <remarks></remarks>
    Public Sub FillRectangleWithGradient(ByVal g As Graphics, _
                                         ByVal r As RectangleF, _
                                         ByVal horiz As Boolean)
        Dim blend As New ColorBlend
        Dim lgr As LinearGradientBrush
        Dim p0 As PointF
        Dim p1 As PointF
        ' One evenly spaced position per color; pos(0) keeps its default of 0.
        Dim pos(lCount - 1) As Single

        if horiz then 
            p0 = new PointF(r.Left, r.Top)
            p1 = new PointF(r.Right, r.Top)
        else
            p0 = new PointF(r.Left, r.Bottom)
            p1 = new PointF(r.Left, r.Top)
        End if

        For j As Integer = 1 To lCount - 2
            ' VB's / divides in floating point. For example, 4 colors give positions 0, 1/3, 2/3
            ' and 1.
            pos(j) = j / (lCount - 1)
        Next

        ' ColorBlend needs the first position to be 0 and the last to be 1. Setting the last one
        ' outside the loop makes it exactly 1, and with two colors the loop does not run, giving
        ' {0, 1}.
        pos(lCount - 1) = 1.0F

        blend.Positions = pos
        blend.Colors = lColors

        ' The start and end colors passed here are replaced by the blend assigned next.
        lgr = New LinearGradientBrush(p0, p1, lColors(0), lColors(lCount - 1))
        lgr.InterpolationColors = blend

        g.FillRectangle(lgr, r.X, r.Y, r.Width, r.Height)
        lgr.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the specified Rectangle with the gradient corresponding to the specified 
    ''' orientation.
    ''' </summary>
    ''' <param name="g">Graphics onto which to draw.</param>
    ''' <param name="fillRect">Rectangle to fill.</param>
    ''' <param name="blendRect">Rectangle to use for blending purposes (clipping).</param>
    ''' <param name="horiz">True if the gradient should be horizontal, false for vertical gradient.</param>
    ''' <remarks></remarks>
    Public Sub FillRectangleWithGradient(ByVal g As Graphics, _
                                         ByVal fillRect As RectangleF, _
                                         ByVal blendRect As Rectangle, _
                                         ByVal horiz As Boolean)
        Dim blend As New ColorBlend
        Dim lgr As LinearGradientBrush
        Dim p0 As PointF
        Dim p1 As PointF
        Dim pos(lCount - 1) As Single

        if horiz then 
            ' The gradient spans blendRect, not fillRect, so a fill inside blendRect shows only
            ' the matching slice of the full gradient.
            p0 = new PointF(blendRect.Left, blendRect.Top)
            p1 = new PointF(blendRect.Right, blendRect.Top)
        else
            p0 = new PointF(blendRect.Left, blendRect.Bottom)
            p1 = new PointF(blendRect.Left, blendRect.Top)
        End if

        For j As Integer = 1 To lCount - 2
            pos(j) = j / (lCount - 1)
        Next

        pos(lCount - 1) = 1.0F

        blend.Positions = pos
        blend.Colors = lColors

        lgr = New LinearGradientBrush(p0, p1, lColors(0), lColors(lCount - 1))
        lgr.InterpolationColors = blend

        g.FillRectangle(lgr, fillRect.X, fillRect.Y, fillRect.Width, fillRect.Height)
        lgr.Dispose()
    End Sub

    ''' <summary>
    ''' Gets the array of colors associated with this gradient.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetColors() As Drawing.Color()
        ' Returns a copy; edits to it do not reach the gradient.
        Return CType(lColors.Clone, Color())
    End Function

    ''' <summary>
    ''' Returns the interpolated color according to the specified value, 
    ''' relative to values of the specified key.
    ''' </summary>
    ''' <param name="key">The key pointing at the set of values to 
    ''' interpolate the color against.</param>
    ''' <param name="value">The current value.</param>
    Public Function GetInterpolatedColor(ByVal key As Object, ByVal value As Double) As Color
        ' A key with no values array throws KeyNotFoundException.
        Return GetInterpolatedColor(value, lContourValues(key))
    End Function

    ''' <summary>
    ''' Returns the interpolated color according to the specified sequence of values.
    ''' </summary>
    ''' <param name="poleValues">Sequence of values in property Values.</param>
    ''' <param name="value">Value to interpolate.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInterpolatedColor(ByVal value As Double, ByVal ParamArray poleValues() As Double) As Color

        ' ParamArray lets the thresholds be passed inline, one per color.
        If poleValues.Length <> lColors.Length Then
            Throw New ArgumentException _
                ("Length of poleValues array must equal length of Colors array.")
        End If

        ' Handle the cases where the value is either below the smallest value or
        ' either exceeds the largest value.
        If value <= poleValues(0) Then
            ' Values at or below the first threshold take the first color, and values at or above
            ' the last take the last color.
            Return lColors(0)
        End If

        ' A NaN value fails every comparison here and in the loop, so the function ends and
        ' returns the default Color.
        If value >= poleValues(lCount - 1) Then
            Return lColors(lCount - 1)
        End If

        ' Loop through the sequence.
        For k As Integer = 0 To poleValues.Length - 2

            ' Check if the value can be found between the current and the next value
            ' in the sequence.
            If poleValues(k) <= value AndAlso _
                value <= poleValues(k + 1) Then

                ' The color shall not be smoothly interpolated.
                If lHardStep Then
                    ' With hard steps, every value in an interval takes the color of the
                    ' interval's lower threshold.
                    Return lColors(k)
                End If

                ' Define interpolation parameters.
                Dim min As Double = poleValues(k), max As Double = poleValues(k + 1)
                ' An interval with equal ends is never chosen here, because the range checks above
                ' or an earlier interval match that value first. So max - min below is never zero.
                ' For example, min 10, max 20 and value 15 give ratio 0.5. Alpha 255 to 0 at that
                ' ratio gives 127.5, which the Integer assignment rounds to 128.
                Dim c1 As Color = lColors(k), c2 As Color = lColors(k + 1)
                ' Store the initial color alpha channel values.
                Dim lowerAlpha As Double = c1.A, upperAlpha As Double = c2.A
                ' Temporary variables for HSL interpolation.
                Dim hue1 As Double, sat1 As Double, lum1 As Double
                Dim hue2 As Double, sat2 As Double, lum2 As Double
                ' HSL values variables.
                Dim h As Integer, s As Integer, l As Integer
                ' Alpha value variable.
                Dim a As Integer

                ' Get the HSL values for the first color.
                Color1.GetHSL(c1, hue1, sat1, lum1)
                ' Get the HSL values for the second color.
                Color1.GetHSL(c2, hue2, sat2, lum2)

                ' Compute the ratio value.
                Dim ratio As Double = (value - min) / (max - min)

                ' Interpolate the alpha channel value.
                a = lowerAlpha + ((upperAlpha - lowerAlpha) * ratio)

                ' Interpolate hue and saturation, handling the grey values edge cases.
                If lum1 = 0.000 OrElse lum1 = 100.000 Then
                    ' Lightness 0 or 100 (black or white) carries no usable hue. Hue and
                    ' saturation therefore come entirely from the other color, and two such colors
                    ' give grey.
                    If lum2 = 0.000 OrElse lum2 = 100.000 Then
                        h = 0
                        s = 0
                    Else
                        h = hue2
                        s = sat2
                    End If
                ElseIf lum2 = 0.000 OrElse lum2 = 100.000 Then
                    If lum1 = 0.000 OrElse lum1 = 100.000 Then
                        h = 0
                        s = 0
                    Else
                        h = hue1
                        s = sat1
                    End If
                ElseIf sat1 = 0.000 Then
                    If sat2 = 0.000 Then
                        h = 0
                        s = 0
                    Else
                        ' With one unsaturated color, the hue is taken from the other so the blend
                        ' does not pass through an unrelated hue. Saturation is still
                        ' interpolated.
                        h = hue2
                        s = sat1 + ((sat2 - sat1) * ratio)
                    End If
                ElseIf sat2 = 0.000 Then
                    If sat1 = 0.000 Then
                        h = 0
                        s = 0
                    Else
                        h = hue1
                        s = sat1 + ((sat2 - sat1) * ratio)
                    End If
                Else
                    ' Hue is interpolated linearly without wrapping at 360. Fractional h, s and l
                    ' are rounded when assigned to Integer.
                    h = hue1 + ((hue2 - hue1) * ratio)
                    s = sat1 + ((sat2 - sat1) * ratio)
                End If

                ' Interpolate the luminescence value.
                l = lum1 + ((lum2 - lum1) * ratio)

                ' Return the interpolated color.
                Return Color1.FromHSL(h, s, l, CByte(a))
            End If

        Next

    End Function

    ''' <summary>
    ''' Removes a color at the specified index. This makes color count decrease by 1.
    ''' </summary>
    ''' <remarks>
    ''' Colors collection can not be empty.
    ''' </remarks>
    Public Sub RemoveColorAt(ByVal index As Integer)
        ' A single color cannot be removed.
        If lColors.Length = 1 Then
            Throw New ArgumentException("Colors array must have length greater than one.")
        End If

        ' Discard any existing predefined colors
        lContourValues.Clear()

        ' Create a collection of colors smaller by one element.
        Dim tmp(lColors.Length - 2) As Color

        ' Copy the old collection to the new one.
        For k As Integer = 0 To lColors.Length - 2
            ' Keeps every color except the one at index.
            tmp(k) = lColors(If(k < index, k, k + 1))
        Next

        ' Replace the color collection.
        lColors = tmp

        ' Update the color count.
        lCount = lColors.Length
    End Sub

    ''' <summary>
    ''' Remove the specified value from the collection.
    ''' </summary>
    ''' <param name="key">The key to remove from the dictionary.</param>
    ''' <remarks></remarks>
    Public Sub RemoveContourValues(ByVal key)
        ' Removing a key that is not present does nothing.
        lContourValues.Remove(key)
    End Sub

    ''' <summary>
    ''' Sets the Color array of this gradient.
    ''' </summary>
    ''' <param name="colors">The desired Color array.</param>
    ''' <remarks></remarks>
    Public Sub SetColors(ByVal colors() As Drawing.Color)
        ' A gradient needs at least two colors. A Nothing array throws on reading Length.
        If colors.Length <= 1 Then
            Throw New ArgumentException("Colors array must have length greater than one.")
        End If

        ' Discard any existing predefined colors
        lContourValues.Clear()

        ' Store new colors collection.
        lCount = colors.Length
        ' Copies the array so the caller keeps no reference into the gradient.
        lColors = CType(colors.Clone(), Color())
    End Sub

    ''' <summary>
    ''' Sets the colors count to the specified value. This removes 
    ''' any colors over the new number of desired colors.
    ''' </summary>
    ''' <param name="count">The desired count for the colors array.</param>
    ''' <remarks>
    ''' The colors count must be greater or equal than 2.
    ''' Ie. ContourGradient must have at least 2 colors.
    ''' </remarks>
    Public Sub SetColorCount(ByVal count As Integer)
        ' Discard any existing predefined colors
        lContourValues.Clear()

        ' Count is not checked here. A count of 0 gives an empty array, and a negative count
        ' throws.
        Dim tmp(count - 1) As Color

        For k As Integer = 0 To Math.Min(lColors.Length, count) - 1
            ' Growing fills the new slots with the default Color (all channels zero). For example,
            ' setting 3 colors to 5 keeps three and adds two such entries. Shrinking drops the
            ' tail.
            tmp(k) = lColors(k)
        Next

        ' Store new colors collection.
        lColors = tmp

        ' Update colors count.
        lCount = lColors.Length
    End Sub

#End Region ' Public Members

End Class
