#Region "Imports statements"

Imports MainClassLibrary.Charting
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
#End Region

Namespace Charting

    ''' <summary>
    ''' This class is the base class for all charting series.  The class implements those methods and properties that are
    ''' common to all series on a chart and provides virtual methods that are series-specific.
    ''' </summary>
    Public Class Series
        Implements ISeries
        Implements IRaisesObjectChangedEvent

#Region "Protected member variables"

        ''' <summary>
        ''' The array of category label strings on the category X axis
        ''' </summary>
        ''' <remarks>lCategoriesX length and lValuesX length are the same with all indexes aligned, as are
        ''' ValuesY and lCategoriesY.</remarks>
        Protected lCategoriesX As String()

        ''' <summary>
        ''' The array of category label strings on the category Y axis
        ''' </summary>
        Protected lCategoriesY As String()

        ''' <summary>
        ''' The parent chart
        ''' </summary>
        Protected lChart As ChartRenderer

        ''' <summary>
        ''' The error message text for the current error condition.
        ''' </summary>
        Private lErrorMessage As String

        ''' <summary>
        ''' The list of all indexes of the values array for which the slope is zero
        ''' </summary>
        Private lExtremaI As Integer()

        ''' <summary>
        ''' true if the series is in an error state, false if valid.
        ''' </summary>
        Private lHasError As Boolean

        ''' <summary>
        ''' true to ignore this series when fitting the bounding box
        ''' </summary>
        Private lIgnoreForAutoExtents As Boolean = False

        ''' <summary>
        ''' Map of index to original data index.  Markers that have been removed by the optimizer
        ''' are not included in this list
        ''' </summary>
        Private indexMap As Integer()

        ''' <summary>
        ''' true if the series drawing should be faded
        ''' </summary>
        Private lIsFaded As Boolean

        ''' <summary>
        ''' true if initial data has been populated internal variables valuesX, valuesY, etc
        ''' </summary>
        Private isDataInit As Boolean

        ''' <summary>
        ''' true if series is selected
        ''' </summary>
        Private lIsSelected As Boolean

        ''' <summary>
        ''' True if a layout is currently valid
        ''' </summary>
        Private lIsValidLayout As Boolean

        ''' <summary>
        ''' The frequency with which labels are drawn according to the LabelFrequencyType.
        ''' Default is every 1 label
        ''' </summary>
        Private lLabelFrequency As Integer = 0

        ''' <summary>
        ''' The frequency type for labels
        ''' </summary>
        Private lLabelFrequencyType As MarkerFrequencyTypeEnum

        ''' <summary>
        ''' True to draw the label with masking rectangle, False to have no mask
        ''' </summary>
        Private lLabelMask As Boolean

        ''' <summary>
        ''' The alignment of the label text relative to the marker position
        ''' </summary>
        Private lLabelAlignment As Alignment

        ''' <summary>
        ''' The angle of text with positive values in clockwise direction.
        ''' </summary>
        Private lLabelAngle As Double

        ''' <summary>
        ''' The x offset in scaled points for placing the point label relative to the marker
        ''' position.  This value is independent of the value of the XLabelLayout property.
        ''' </summary>
        ''' <remarks>To compute the point CS, transform the original point and add the offset
        ''' values scaled by LayoutScale.</remarks>
        Private lLabelOffsetX As Double

        ''' <summary>
        ''' The y offset in scaled points for placing the point label relative to the marker
        ''' position.  This value is independent of the value of the XLabelLayout property.
        ''' </summary>
        ''' <remarks>To compute the point CS, transform the original point and add the offset
        ''' values scaled by LayoutScale with the y value negated</remarks>
        Private lLabelOffsetY As Double

        ''' <summary>
        ''' The label string
        ''' </summary>
        ''' <remarks>Optional text variables that may be contained in the string are:
        ''' 
        ''' <x>					The x label value or category string depending on the x axis type.
        ''' <x(string)>			The x label value formatted according to the string.
        ''' <y>					The y label value or category string depending on the y axis type.
        ''' <y(string)>			The y label value formatted according to the string.
        ''' <s>					The name of the series.
        ''' 
        ''' The process replaces the matched text locations with the appropriate x and y value based
        ''' on the specified formatting options.  Formatting options are exactly those specified by
        ''' the Microsoft string Format command with the addition option of specifying the string as
        ''' "m", which specifies mathematical string formatting suitable for <see cref="TextObject"/> type
        ''' mathematical text render.</remarks>
        Private lLabelText As String = ""

        ''' <summary>
        ''' The size of the legend swatch image
        ''' </summary>
        Private lLegendImageSize As SizeF

        ''' <summary>
        ''' The layout coordinate system rectangle of the swatch
        ''' </summary>
        Private lLegendLayoutArea As RectangleF

        ''' <summary>
        ''' Gets or sets the type of the legend location
        ''' </summary>
        Private lLegendLocation As LegendLocationEnum = LegendLocationEnum.Internal

        ''' <summary>
        ''' Gets or sets the line style of the series
        ''' </summary>
        ''' <remarks>This object also contains the <see cref="MainClassLibrary.LineStyle"/>
        ''' Pen object for the series.</remarks>
        Private lLineStyle As LineStyle = New LineStyle(Color.Red, 1, LineStyle.DashStyleEnum.Continuous, LineStyle.CompoundLineEnum.Single)

        ''' <summary>
        ''' The frequency with which markers are drawn according to the MarkerFrequencyType.
        ''' Default is every 1 marker
        ''' </summary>
        Private lMarkerFrequency As Integer = 0

        ''' <summary>
        ''' The frequency type for markers
        ''' </summary>
        Private lMarkerFrequencyType As MarkerFrequencyTypeEnum

        ''' <summary>
        ''' The pen object to use for markers
        ''' </summary>
        ''' <remarks>Use this object to set the color for the marker center.  Default is the same as the line color.</remarks>
        Protected markerPen As Pen = New Pen(Color.Red, 1)

        ''' <summary>
        ''' The solid brush object used to fill the interior of the marker
        ''' </summary>
        Protected markerFillBrush As SolidBrush = New SolidBrush(Color.LightPink)

        ''' <summary>
        ''' Gets or sets the scale factor for the marker size.  The default is 1.5.  Values must
        ''' be non-negative.
        ''' </summary>
        Private lMarkerScale As Single = 1.5F

        ''' <summary>
        ''' Gets or sets the marker style to be used
        ''' </summary>
        Private lMarkerStyle As MarkerStyleEnum

        ''' <summary>
        ''' if true the markers are drawn under the lines 
        ''' </summary>
        ''' <remarks>Default is false (markers are drawn over lines)</remarks>
        Private lMarkerUnderLine As Boolean

        ''' <summary>
        ''' The index of the value having the greatest value of values array absolute value.
        ''' </summary>
        Private lMaxAbsIx As Integer

        ''' <summary>
        ''' The index of the value having the greatest value of values array absolute value.
        ''' </summary>
        Private lMaxAbsIy As Integer

        ''' <summary>
        ''' The index of the value having the greatest value of the x values array.
        ''' </summary>
        Private lMaxIx As Integer

        ''' <summary>
        ''' The index of the value having the greatest value of the y values array.
        ''' </summary>
        Private lMaxIy As Integer

        ''' <summary>
        ''' The index of the value having the least value of the x values array.
        ''' </summary>
        Private lMinIx As Integer

        ''' <summary>
        ''' The index of the value having the least value of the y values array.
        ''' </summary>
        Private lMinIy As Integer

        ''' <summary>
        ''' The unique name for this series 
        ''' </summary>
        Private lName As String

        ''' <summary>
        ''' Determines how the calculated points are to be drawn.  Use this to change the way
        ''' the line connects the points.
        ''' </summary>
        Private lPlotSpecial As PlotSpecialEnum

        ''' <summary>
        ''' Array of CS point values
        ''' </summary>
        Protected Friend lPointsCS As PointF()

        ''' <summary>
        ''' The collection of point labels for this series
        ''' </summary>
        Private lPointLabels As PointLabelCollection = New PointLabelCollection(Me)

        ''' <summary>
        ''' Controls how text is rendered
        ''' </summary>
        Private lRenderTextMode As TextRenderer.RenderModeEnum = TextRenderer.RenderModeEnum.IgnoreSpecialChars

        ''' <summary>
        ''' If true, the <see cref="AppearanceChanged"/> event is not raised
        ''' </summary>
        Protected suppressAppearanceChangedEvent As Boolean

        ''' <summary>
        ''' If true, highlight is not drawn in chart.
        ''' </summary>
        Private lSuppressHighlight As Boolean

        ''' <summary>
        ''' List of x category values for each corresponding y value
        ''' </summary>
        ''' <remarks>X length and valuesX length are the same with all indexes aligned.</remarks>
        Private lValuesX As Double()

        ''' <summary>
        ''' Array of y values
        ''' </summary>
        Private lValuesY As Double()

        ''' <summary>
        ''' The values used to draw the series
        ''' </summary>
        ''' <remarks>
        ''' When one or both types are Category, the corresponding values here are indexes of the categories:
        ''' 0 for the first defined category, 1 for the second, etc.
        ''' </remarks>
        Protected valuesInternalX As Double()

        ''' <summary>
        ''' The values used to draw the series
        ''' </summary>
        ''' <remarks>
        ''' When one or both types are Category, the corresponding values here are indexes of the categories:
        ''' 0 for the first defined category, 1 for the second, etc.
        ''' </remarks>
        Protected valuesInternalY As Double()

        ''' <summary>
        ''' Gets a value that indicates whether the values contain non-numeric categories or dates
        ''' </summary>
        Private lValueTypesX As ValueTypeEnum

        ''' <summary>
        ''' Gets a value that indicates whether the values contain non-numeric categories or dates
        ''' </summary>
        Private lValueTypesY As ValueTypeEnum

#End Region

#Region "Public member variables"


        ''' <summary>
        ''' The array of marker styles used by default for series marker.
        ''' </summary>
        Public Shared defaultMarkerStyles As MarkerStyleEnum() = {MarkerStyleEnum.Circle, MarkerStyleEnum.Diamond, _
                        MarkerStyleEnum.Square, MarkerStyleEnum.Triangle, MarkerStyleEnum.X, MarkerStyleEnum.Plus}

        ''' <summary>
        ''' The array of line styles used by default for series line types.
        ''' </summary>
        Public Shared defaultLineStyles As LineStyle.DashStyleEnum() = {LineStyle.DashStyleEnum.DashDot, _
                    LineStyle.DashStyleEnum.DashDoubleDot, LineStyle.DashStyleEnum.Dot, LineStyle.DashStyleEnum.LongDash, _
                    LineStyle.DashStyleEnum.LongDashShortDash, LineStyle.DashStyleEnum.MediumDash, LineStyle.DashStyleEnum.ShortDash}

#End Region

#Region "Events"

        ''' <summary>
        ''' Occurs when the appearance of the RenderableObject has changed
        ''' </summary>
        Public Event AppearanceChanged As ObjectChangedEventHandler

        ''' <summary>
        ''' Occurs when the Changed event RenderableObject is changed
        ''' </summary>
        Public Event Changed As ObjectChangedEventHandler Implements IRaisesObjectChangedEvent.Changed

#End Region

#Region "Public properties"

        ''' <summary>
        ''' The bounding box (minimum rectangle) for the series in the CS coordinate system.
        ''' </summary>
        Public ReadOnly Property BoundingBox() As BoundingBox Implements IBoundingBox.BoundingBox
            Get
                ' A clone is returned so callers cannot change the stored box.
                Return lBoundingBox.Clone()
            End Get
        End Property
        Private lBoundingBox As New BoundingBox()

        ''' <summary>
        ''' The array of category label string on the category X axis
        ''' </summary>
        Public ReadOnly Property CategoriesX() As String()
            Get
                ' lCategoriesX is Nothing unless x data was set as categories, so this is valid
                ' only for category x data.
                Return DirectCast(lCategoriesX.Clone(), String())
            End Get
        End Property

        ''' <summary>
        ''' Gets the ith category label
        ''' </summary>
        Public ReadOnly Property CategoriesX(ByVal index As Integer) As String
            Get
                Return lCategoriesX(index)
            End Get
        End Property

        ''' <summary>
        ''' The array of category label string on the category Y axis corresponding
        ''' to the value set of ValuesY
        ''' </summary>
        Public ReadOnly Property CategoriesY() As String()
            Get
                Return DirectCast(lCategoriesY.Clone(), String())
            End Get
        End Property

        ''' <summary>
        ''' Gets the ith category label
        ''' </summary>
        Public ReadOnly Property CategoriesY(ByVal index As Integer) As String
            Get
                Return lCategoriesY(index)
            End Get
        End Property

        ''' <summary>
        ''' Gets the parent Chart of the series
        ''' </summary>
        Public ReadOnly Property Chart() As ChartRenderer Implements ISeries.Chart
            Get
                Return lChart
            End Get
        End Property

        ''' <summary>
        ''' Gets the message text for the current error condition.
        ''' </summary>
        Public ReadOnly Property ErrorMessage() As String Implements ISeries.ErrorMessage
            Get
                Return lErrorMessage
            End Get
        End Property

        ''' <summary>
        ''' Gets the list of all indexes of the values array for which the slope is zero
        ''' </summary>
        ''' <remarks>Notice that data cleaning may remove non-extrama points, so indexes
        ''' always correspond to the original data indexes and may be non-consecutive.
        ''' Extrema indicate maxima and minima in the data combined, so for a full list
        ''' use Minima together with Maxima properties.</remarks>
        Public ReadOnly Property ExtremaI() As Integer()
            Get
                ' lExtremaI is Nothing until the first successful Layout.
                Return DirectCast(lExtremaI.Clone(), Integer())
            End Get
        End Property

        ''' <summary>
        ''' Gets a value that indicates whether the series is in an error state.
        ''' </summary>
        Public ReadOnly Property HasError() As Boolean Implements ISeries.HasError
            Get
                Return lHasError
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the value to true toignore this series when fitting the bounding box
        ''' </summary>
        Public Property IgnoreForAutoExtents() As Boolean Implements ISeries.IgnoreForAutoExtents
            Get
                Return lIgnoreForAutoExtents
            End Get
            Set(ByVal value As Boolean)
                lIgnoreForAutoExtents = value
                ' This raises Changed even when the value is unchanged.
                OnChanged(New ObjectChangedEventArgs(Me, "IgnoreForAutoExtents"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value indicating if the series should be drawn in fade mode.
        ''' </summary>
        ''' <remarks>Fade mode is when the series is drawn using specific values from the 
        ''' appearance scheme.</remarks>
        Public Property IsFaded() As Boolean Implements ISeries.IsFaded
            Get
                Return lIsFaded
            End Get
            Set(ByVal value As Boolean)
                ' Setting the same value raises no event, so repeated assignment does not trigger
                ' a re-layout.
                If lIsFaded = value Then Exit Property
                lIsFaded = value
                OnChanged(New ObjectChangedEventArgs(Me, "IsFaded"))
            End Set
        End Property

        ''' <summary>
        ''' Gets a value indicating if the object can be selected.
        ''' </summary>
        ''' <remarks>Returns true for a series.</remarks>
        Public ReadOnly Property IsSelectable() As Boolean Implements ISeries.IsSelectable
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the series as selected
        ''' </summary>
        ''' <remarks>
        ''' Changing this value does not raise an ObjectChanged event.
        ''' </remarks>
        Public Property IsSelected() As Boolean Implements ISeries.IsSelected
            Get
                Return lIsSelected
            End Get
            Friend Set(ByVal value As Boolean)
                If lIsSelected = value Then Exit Property
                lIsSelected = value
            End Set
        End Property

        ''' <summary>
        ''' Gets a value that is true if marker and label layout geometry are currently valid
        ''' </summary>
        Public ReadOnly Property IsValidLayout() As Boolean Implements ISeries.IsValidLayout
            Get
                Return lIsValidLayout
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the label location relative to the point
        ''' </summary>
        Public Property LabelAlignment() As Alignment
            Get
                Return lLabelAlignment
            End Get
            Set(ByVal value As Alignment)
                lLabelAlignment = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "LabelAlignment"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the angle of the point label text.  
        ''' </summary>
        ''' <remarks>Positive values are clockwise, negative values are counterclockwise.</remarks>
        <UnitsAttribute("°")> _
        Public Property LabelAngle() As Double
            Get
                Return lLabelAngle
            End Get
            Set(ByVal value As Double)
                lLabelAngle = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "LabelAngle"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the frequency with which the point labels are to be drawn.
        ''' </summary>
        Public Property LabelFrequency() As Integer
            Get
                Return lLabelFrequency
            End Get
            Set(ByVal value As Integer)
                lLabelFrequency = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "LabelFrequency"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the type of frequency with which the point labels are to be drawn.
        ''' </summary>
        Public Property LabelFrequencyType() As MarkerFrequencyTypeEnum
            Get
                Return lLabelFrequencyType
            End Get
            Set(ByVal value As MarkerFrequencyTypeEnum)
                lLabelFrequencyType = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "LabelFrequencyType"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value of true causes each point label to have a small masked area
        ''' behind it to improve readability.
        ''' </summary>
        Public Property LabelMask() As Boolean
            Get
                Return lLabelMask
            End Get
            Set(ByVal value As Boolean)
                lLabelMask = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "LabelMask"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the x offset in scaled points for placing the point label relative to the marker
        ''' position.  This value is independent of the value of the XLabelLayout property.
        ''' </summary>
        ''' <remarks>To compute the point CS, transform the original point and add the offset
        ''' values scaled by LayoutScale.</remarks>
        Public Property LabelOffsetX() As Double
            Get
                Return lLabelOffsetX
            End Get
            Set(ByVal value As Double)
                lLabelOffsetX = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "LabelOffsetX"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the y offset in scaled points for placing the point label relative to the marker
        ''' position.  This value is independent of the value of the XLabelLayout property.
        ''' </summary>
        ''' <remarks>To compute the point CS, transform the original point and add the offset
        ''' values scaled by LayoutScale with the y value negated</remarks>
        Public Property LabelOffsetY() As Double
            Get
                Return lLabelOffsetY
            End Get
            Set(ByVal value As Double)
                lLabelOffsetY = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "LabelOffsetY"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the label string for each point on the series
        ''' </summary>
        ''' <remarks>The string can contain special text and formatting for x and y values.
        ''' The variables are contained in angle brackets <>.  The optional
        ''' formatting code follows the variable and must start with an open parenthesis "(" and end with
        ''' a close parenthesis ")".  See the Series class for replacement details. The process replaces
        ''' the matched text locations with the appropriate x and y value based
        ''' on the specified formatting options.  Formatting options are exactly those specified by
        ''' the Microsoft string Format command with the addition option of specifying the string as
        ''' "m", which specifies mathematical string formatting suitable for <see cref="TextObject"/> type
        ''' mathematical text render.</remarks>
        ''' <example>Some examples of the use of the replacement variables:
        ''' <code>
        ''' "Values are (<x>, <y(f2)>)"
        ''' "Name of series is <s>"</code></example>
        Public Property LabelText() As String
            Get
                Return lLabelText
            End Get
            Set(ByVal value As String)
                lLabelText = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "LabelText"))
            End Set
        End Property

        ''' <summary>
        ''' Gets the size of the legend swatch image
        ''' </summary>
        ''' <remarks>Coordinate values are in scaled points because the <see cref="Swatch"/> object
        ''' is scaled by the layout scale factor.</remarks>
        Public ReadOnly Property LegendImageSize() As SizeF Implements ISeries.LegendImageSize
            Get
                Return lLegendImageSize
            End Get
        End Property

        ''' <summary>
        ''' Gets the size of the legend swatch image
        ''' </summary>
        ''' <remarks>Resulting unit is in Scaled Points, which is an absolute measurement
        ''' in standard size units anchored to the legend area normal point size that expands as 
        ''' chart scale increases.</remarks>
        Public ReadOnly Property LegendLayoutArea() As RectangleF Implements ISeries.LegendLayoutArea
            Get
                Return lLegendLayoutArea
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the location of the legend relative to the GraphArea.
        ''' </summary>
        ''' <remarks>If not specified, the default value of Internal is used by the Chart in
        ''' layout logic.</remarks>
        Public Property LegendLocation() As LegendLocationEnum Implements ISeries.LegendLocation
            Get
                Return lLegendLocation
            End Get
            Set(ByVal value As LegendLocationEnum)
                lLegendLocation = value
                OnChanged(New ObjectChangedEventArgs(Me, "LegendLocation"))
            End Set
        End Property

        ''' <summary>
        ''' Gets the line style of the series
        ''' </summary>
        ''' <remarks>This object also contains the <see cref="MainClassLibrary.LineStyle"/>
        ''' Pen object for the series.</remarks>
        Public ReadOnly Property LineStyle() As LineStyle
            Get
                Return lLineStyle
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the frequency with which markers are drawn as determined by the
        ''' MarkerFrequencyType.
        ''' </summary>
        <NumericValidationAttributes(UseRangeEnum.Both, 0, 1000, False, False, False)> _
        Public Property MarkerFrequency() As Integer
            Get
                Return lMarkerFrequency
            End Get
            Set(ByVal value As Integer)
                lMarkerFrequency = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "MarkerFrequency"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the type of frequency with which markers are drawn.
        ''' </summary>
        Public Property MarkerFrequencyType() As MarkerFrequencyTypeEnum
            Get
                Return lMarkerFrequencyType
            End Get
            Set(ByVal value As MarkerFrequencyTypeEnum)
                lMarkerFrequencyType = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "MarkerFrequencyType"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the color for the marker edge
        ''' </summary>
        Public Property MarkerColor() As Color
            Get
                Return markerPen.Color
            End Get
            Set(ByVal value As Color)
                markerPen.Color = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "MarkerColor"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the marker fill color
        ''' </summary>
        Public Property MarkerFillColor() As Color
            Get
                Return markerFillBrush.Color
            End Get
            Set(ByVal value As Color)
                markerFillBrush.Color = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "MarkerFillColor"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the scale factor for the marker size. Default is 1.5.
        ''' </summary>
        <NumericValidationAttributes(UseRangeEnum.Both, 0, 5, True, False, False)> _
        Public Property MarkerScale() As Single
            Get
                Return lMarkerScale
            End Get
            Set(ByVal value As Single)
                ' Zero passes this check and gives zero-size markers.
                If value < 0 Then
                    Throw New Exception("Scale must be greater than zero.")
                End If
                lMarkerScale = value
                ' The marker edge width follows the line width. Example: scale 1.5 and line width
                ' 1 give 0.375; line width 3 gives 1.125.
                markerPen.Width = CSng(lMarkerScale * lLineStyle.Width * 0.25)
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "MarkerScale"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value indicating what marker style is to be used when drawing.
        ''' </summary>
        Public Property MarkerStyle() As MarkerStyleEnum
            Get
                Return lMarkerStyle
            End Get
            Set(ByVal value As MarkerStyleEnum)
                ' Returning on an unchanged value also skips the line/marker visibility rule
                ' below.
                If lMarkerStyle = value Then Exit Property
                lMarkerStyle = value

                ' force a line to display if none has been set
                If value = MarkerStyleEnum.None AndAlso lLineStyle.DashStyle = LineStyle.DashStyleEnum.None Then
                    ' At least one of marker and line must stay visible. LineStyle_Changed
                    ' enforces the reverse case.
                    lLineStyle.DashStyle = LineStyle.DashStyleEnum.Continuous
                    ' This path raises no AppearanceChanged or Changed event from the series.
                    Exit Property
                End If

                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "MarkerStyle"))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the value of true if the markers are drawn under the lines 
        ''' </summary>
        ''' <remarks>Default is false (markers are drawn over lines)</remarks>
        Public Property MarkerUnderLine() As Boolean
            Get
                Return lMarkerUnderLine
            End Get
            Set(ByVal value As Boolean)
                If lMarkerUnderLine = value Then Exit Property
                lMarkerUnderLine = value
                OnAppearanceChanged(New ObjectChangedEventArgs(Me, "MarkerUnderLine"))
            End Set
        End Property

        ''' <summary>
        ''' Gets the index of the value having the greatest value of values array absolute value.
        ''' </summary>
        Public ReadOnly Property MaxAbsIx() As Integer
            Get
                Return lMaxAbsIx
            End Get
        End Property

        ''' <summary>
        ''' Gets the index of the value having the greatest value of values array absolute value.
        ''' </summary>
        Public ReadOnly Property MaxAbsIy() As Integer
            Get
                Return lMaxAbsIy
            End Get
        End Property

        ''' <summary>
        ''' Gets the index of the value having the greatest value of the x values array.
        ''' </summary>
        Public ReadOnly Property MaxIx() As Integer
            Get
                Return lMaxIx
            End Get
        End Property

        ''' <summary>
        ''' Gets the index of the value having the greatest value of the y values array.
        ''' </summary>
        Public ReadOnly Property MaxIy() As Integer
            Get
                Return lMaxIy
            End Get
        End Property

        ''' <summary>
        ''' Gets the index of the value having the least value of the x values array.
        ''' </summary>
        Public ReadOnly Property MinIx() As Integer
            Get
                Return lMinIx
            End Get
        End Property

        ''' <summary>
        ''' Gets the index of the value having the least value of the y values array.
        ''' </summary>
        Public ReadOnly Property MinIy() As Integer
            Get
                Return lMinIy
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the unique name of the series.
        ''' </summary>
        Public Property Name() As String Implements ISeries.Name
            Get
                Return lName
            End Get
            Set(ByVal value As String)
                ' In Visual Basic, Nothing compares equal to "", so Nothing is rejected as well.
                If value = "" Then Throw New Exception("Blank names not allowed")
                lName = value
                OnChanged(New ObjectChangedEventArgs(Me, "Name"))
            End Set
        End Property

        ''' <summary>
        ''' Gets a value indicating whether the plot uses a special "histogram" constructions
        ''' that draws two lines for every connection between points.
        ''' </summary>
        Public ReadOnly Property PlotHistogram() As Boolean
            Get
                ' Histogram and step modes change how many CS points each value produces, which is
                ' why PlotSpecial invalidates the layout.
                Return lPlotSpecial = PlotSpecialEnum.HistogramX OrElse lPlotSpecial = PlotSpecialEnum.HistogramY
            End Get
        End Property

        ''' <summary>
        ''' Gets a value indicating whether the plot uses a special "step" constructions
        ''' that draws steps between adjacent points with a right angle.
        ''' </summary>
        Public ReadOnly Property PlotStep() As Boolean
            Get
                Return lPlotSpecial = PlotSpecialEnum.StepX OrElse lPlotSpecial = PlotSpecialEnum.StepY
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets a value indicating whether the line is drawn as a horizontal-vertical "histogram"
        ''' where the plot has a horizontal line at each data point joined by a vertical line
        ''' </summary>
        Public Property PlotSpecial() As PlotSpecialEnum
            Get
                Return lPlotSpecial
            End Get
            Set(ByVal value As PlotSpecialEnum)
                ' This ends early on an unchanged value, so the layout is not invalidated without
                ' need.
                If lPlotSpecial = value Then Exit Property
                lPlotSpecial = value

                'invalidate the layout since the CS data must be recalculated
                lIsValidLayout = False

                OnChanged(New ObjectChangedEventArgs(Me, "PlotSpecial"))
            End Set
        End Property

        ''' <summary>
        ''' The array of CS point values for each x and corresponding y value.
        ''' </summary>
        ''' <remarks>X and Points arrays have the same size and all indexes are aligned, i.e.
        ''' PointsCS(0) is the coordinate value for (x,y) = (values X(0), values Y(0)).</remarks>
        Public ReadOnly Property PointsCS(ByVal index As Integer) As PointF
            Get
                Return lPointsCS(index)
            End Get
        End Property

        ''' <summary>
        ''' Gets an array of point CS values for each x and corresponding y value.
        ''' </summary>
        Public ReadOnly Property PointsCS() As PointF()
            Get
                If lPointsCS Is Nothing Then Return Nothing
                ' This is Nothing until the first successful Layout.
                Return DirectCast(lPointsCS.Clone(), PointF())
            End Get
        End Property

        ''' <summary>
        ''' Gets the collection of point labels for this series
        ''' </summary>
        Public ReadOnly Property PointLabels() As PointLabelCollection
            Get
                Return lPointLabels
            End Get
        End Property

        ''' <summary>
        ''' Gets the number of points that represent the series.  This number may be different from
        ''' the ValuesX and ValuesY length because of the optimizer function which discards points
        ''' deemed unnecessary.
        ''' </summary>
        Public ReadOnly Property PointCount() As Integer
            Get
                ' Before Layout this is the number of values set. After Layout it is the number
                ' kept by close-point removal.
                Return lValuesX.Length
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the render text mode for the series text drawing
        ''' </summary>
        Public Property RenderTextMode() As TextRenderer.RenderModeEnum Implements ISeries.RenderTextMode
            Get
                Return lRenderTextMode
            End Get
            Set(ByVal value As TextRenderer.RenderModeEnum)
                If value = lRenderTextMode Then Exit Property
                lRenderTextMode = value
                ' Only the chart layout is invalidated. No Changed event is raised.
                lChart.InvalidateLayout()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value indicating whether to suppress highlight drawing for this
        ''' series, even when it is selected.
        ''' </summary>
        Public Property SuppressHighlight() As Boolean
            Get
                Return lSuppressHighlight
            End Get
            Set(ByVal value As Boolean)
                lSuppressHighlight = value
            End Set
        End Property

        ''' <summary>
        ''' The list of x category values for each corresponding y value.
        ''' </summary>
        ''' <remarks>X and values arrays have the same size and all indexes are aligned, i.e.
        ''' values X(0) is the coordinate value for (x,y) = (values X(0), values Y(0)).
        ''' 
        ''' Get/Set this property if one or both of ValueTypeX/Y are equal to ValueTypeEnum.Category
        ''' In this case the assigned category values must be an array of Integer values representing
        ''' either the markers to be drawn (when assgning) or category index values (when getting)
        ''' where the first category specified takes index value 0, sceond 1, etc.
        ''' </remarks>
        Public ReadOnly Property ValuesX() As Double()
            Get
                ' After Layout, lValuesX holds only the kept points, so these indexes match the
                ' kept-point indexes used by markers.
                Return DirectCast(lValuesX.Clone(), Double())
            End Get
        End Property

        ''' <summary>
        ''' Gets the ith array on x values
        ''' </summary>
        Public ReadOnly Property ValuesX(ByVal index As Integer) As Double
            Get
                Return lValuesX(index)
            End Get
        End Property

        ''' <summary>
        ''' The array of y-values that, together with the array of x-values
        ''' define the series values.
        ''' </summary>
        ''' <remarks>
        ''' When one or both types are Category, the corresponding values here are indexes of the categories:
        ''' 0 for the first defined category, 1 for the second, etc.
        ''' </remarks>
        Public ReadOnly Property ValuesY() As Double()
            Get
                Return DirectCast(lValuesY.Clone(), Double())
            End Get
        End Property

        ''' <summary>
        ''' Gets the ith y value
        ''' </summary>
        Public ReadOnly Property ValuesY(ByVal index As Integer) As Double
            Get
                Return lValuesY(index)
            End Get
        End Property

        ''' <summary>
        ''' Gets  a value that indicates whether the values contain non-numeric values
        ''' </summary>
        Public ReadOnly Property ValueTypesX() As ValueTypeEnum
            Get
                Return lValueTypesX
            End Get
        End Property

        ''' <summary>
        ''' Gets  a value that indicates whether the values contain non-numeric values
        ''' </summary>
        Public ReadOnly Property ValueTypesY() As ValueTypeEnum
            Get
                Return lValueTypesY
            End Get
        End Property

#End Region

#Region "Public methods"

        ''' <summary>
        ''' Clears the current data and error state for the series
        ''' </summary>
        Public Shared Sub ClearError(ByVal ser As Series)
            ' ClearError resets the error fields only. The layout becomes valid again at the next
            ' successful Layout.
            ser.lHasError = False
            ser.lErrorMessage = ""
            ' lChart must be set, which both constructors do.
            ser.lChart.InvalidateLayout()
        End Sub

#End Region

#Region "ISeries Members"

        ''' <summary>
        ''' Draws the series on the Graphics target
        ''' </summary>
        ''' <remarks>This is the base class method.  In derived classes that use a different graphic element collection or 
        ''' already have a Graphics context available, create an override of this Draw method that is public.  
        ''' It is a  good practice in those overrides to also call this base method to draw standard elements
        ''' as determined by this base's implementation.</remarks>
        Protected Friend Overridable Sub Draw(ByVal g As Graphics, ByVal context As GraphicsContextEnum)
            ' Drawing relies on lPointsCS, lExtremaI and the min/max indexes from Layout. Until
            ' Layout succeeds nothing is drawn, and that includes while the series is in an error
            ' state.
            If Not lIsValidLayout Then Exit Sub

            ' context is a bit mask, so lines and labels can be requested together or separately.
            If (CInt(context) And GraphicsContextEnum.LineContext) > 0 Then

                Dim linePen As Pen = Nothing
                Dim markerPen As Pen = Nothing
                Dim markerFillBrush As SolidBrush = Nothing

                ' The highlight pass goes first, with a pen 2 units wider, so the normal drawing
                ' sits inside it and the highlight shows as a border.
                If lIsSelected AndAlso Not lSuppressHighlight Then
                    GetPens(Me, True, linePen, markerPen, markerFillBrush)
                    DrawInternal(Me, g, linePen, markerPen, markerFillBrush)
                    DisposePens(linePen, markerPen, markerFillBrush)
                End If
                ' GetPens overwrites all three ByRef variables, so pens from the highlight pass do
                ' not leak into this pass.
                GetPens(Me, False, linePen, markerPen, markerFillBrush)
                DrawInternal(Me, g, linePen, markerPen, markerFillBrush)
                DisposePens(linePen, markerPen, markerFillBrush)
            End If


            ' Text is drawn after lines so labels sit on top of this series.
            If (CInt(context) And GraphicsContextEnum.TextContext) > 0 Then Me.PointLabels.Draw(g)

        End Sub

        ''' <summary>
        ''' The interface call goes through the overridable Draw so derived series are used.
        ''' </summary>
        Private Sub ISeries_Draw(ByVal g As System.Drawing.Graphics, ByVal context As GraphicsContextEnum) Implements ISeries.Draw
            Me.Draw(g, context)
        End Sub

        ''' <summary>
        ''' The function that performs the actual series drawing
        ''' </summary>
        Private Shared Sub DrawInternal(ByVal ser As Series, _
        ByVal g As Graphics, ByVal linePen As Pen, ByVal markerPen As Pen, ByVal markerFillBrush As SolidBrush)

            Dim i As Integer
            Dim rect As RectangleF
            Dim pt As PointF
            Dim freq As Integer

            ' DrawLines needs at least two points, so a single-point series draws markers only.
            ' The line is drawn here first when markers go on top, and at the end of the method
            ' when MarkerUnderLine is True.
            If Not linePen Is Nothing AndAlso ser.lPointsCS.Length > 1 AndAlso Not ser.lMarkerUnderLine Then ' draw the line
                If ser.PlotHistogram Then
                    For i = 0 To ser.lValuesX.Length - 1
                        ' Each histogram value is a separate segment from its base point at 2 * i
                        ' to its data point at 2 * i + 1. Consecutive values are not joined.
                        g.DrawLine(linePen, ser.lPointsCS(2 * i), ser.lPointsCS(2 * i + 1))
                    Next
                Else
                    ' Step plots draw one polyline through the corner points as well as the data
                    ' points.
                    g.DrawLines(linePen, ser.lPointsCS)
                End If
            End If

            If Not markerPen Is Nothing Then

                ' start with a slightly larger rectangle than the visible area as a clipping
                ' region for drawing markers.  This allows a marker partially off the edge
                ' to be drawn, while ensuring that if the marker is drawn but is not visible
                ' then the count still increases properly.
                rect = RectangleF.Inflate(ser.lChart.GraphArea, 6, 6)

                ' freq starts at -1 so the first point always gets a marker. After each marker it
                ' is reloaded with MarkerFrequency and counted down once per point, so markers
                ' land every MarkerFrequency + 1 points. Example: frequency 2 marks points 0, 3,
                ' 6; frequency 0 marks every point. The count keeps running for points outside
                ' rect, so spacing stays even across the edge.
                If ser.lMarkerFrequencyType = MarkerFrequencyTypeEnum.EvenlySpaced Then

                    ' Draws a marker at freq intervals, starting at the first point.

                    freq = -1
                    For i = 0 To ser.lValuesX.Length - 1
                        If ser.PlotHistogram Then

                            ' histogram plot, special handling
                            pt = ser.lPointsCS(2 * i + 1)

                        ElseIf ser.PlotStep Then

                            ' with the first point use only one marker at the new location, if more than one
                            ' point determine if this is the first time through
                            If freq < 0 AndAlso i > 0 Then
                                ' For step plots the corner marker is drawn only on the same pass
                                ' as the point marker. It is skipped for i = 0, which has no
                                ' corner.
                                pt = ser.lPointsCS(2 * i - 1)
                                ' test for ready to display
                                If rect.Contains(pt) Then
                                    DrawMarker(g, ser.lMarkerStyle, pt, markerPen, markerFillBrush, ser.lMarkerScale, ser.lChart.LayoutScale)
                                End If
                            End If
                            ' show only the new location
                            pt = ser.lPointsCS(2 * i)

                        Else
                            ' For plain plots the kept index equals the lPointsCS index.
                            pt = ser.lPointsCS(i)
                        End If

                        If freq < 0 Then
                            freq = ser.lMarkerFrequency 'reload the countdown value
                            If rect.Contains(pt) Then
                                DrawMarker(g, ser.lMarkerStyle, pt, markerPen, markerFillBrush, ser.lMarkerScale, ser.lChart.LayoutScale)
                            End If
                        End If
                        ' This decrements on every point, whether a marker was drawn or not.
                        freq -= 1

                    Next

                ElseIf ser.lMarkerFrequencyType = MarkerFrequencyTypeEnum.Extrema Then ' Extrema frequency

                    ' Draws markers at all extrema points
                    For Each i In ser.lExtremaI
                        ' lExtremaI holds kept-point indexes, so the lPointsCS formulas apply to
                        ' it directly.
                        If ser.PlotHistogram Then
                            ' histogram plot, special handling
                            pt = ser.lPointsCS(2 * i + 1)
                        ElseIf ser.PlotStep Then
                            ' with the first point use only one marker at the new location, if more than one
                            ' point determine if this is the first time through
                            If i > 0 Then
                                pt = ser.lPointsCS(2 * i - 1)
                                ' test for ready to display
                                If rect.Contains(pt) Then
                                    DrawMarker(g, ser.lMarkerStyle, pt, markerPen, markerFillBrush, ser.lMarkerScale, ser.lChart.LayoutScale)
                                End If
                            End If
                            ' draw only the new location
                            pt = ser.lPointsCS(2 * i)
                        Else
                            pt = ser.lPointsCS(i)
                        End If

                        If rect.Contains(pt) Then DrawMarker(g, ser.lMarkerStyle, pt, markerPen, markerFillBrush, ser.lMarkerScale, ser.lChart.LayoutScale)
                    Next

                ElseIf ser.lMarkerFrequencyType = MarkerFrequencyTypeEnum.Maxima Then ' Maxima frequency

                    ' Draws markers at the maximum and minimum x and y points
                    For Each i In New Integer() {ser.lMaxIx, ser.lMaxIy, ser.lMinIx, ser.lMinIy}
                        ' The four indexes can coincide, for example when the same point is both
                        ' max x and max y. That marker is then drawn more than once.
                        If ser.PlotHistogram Then
                            ' histogram plot, special handling
                            pt = ser.lPointsCS(2 * i + 1)
                        ElseIf ser.PlotStep Then
                            ' with the first point use only one marker at the new location, if more than one
                            ' point determine if this is the first time through
                            If i > 0 Then
                                pt = ser.lPointsCS(2 * i - 1)
                                ' test for ready to display
                                If rect.Contains(pt) Then
                                    DrawMarker(g, ser.lMarkerStyle, pt, markerPen, markerFillBrush, ser.lMarkerScale, ser.lChart.LayoutScale)
                                End If
                            End If
                            ' draw only the new location
                            pt = ser.lPointsCS(2 * i)
                        Else
                            pt = ser.lPointsCS(i)
                        End If

                        If rect.Contains(pt) Then DrawMarker(g, ser.lMarkerStyle, pt, markerPen, markerFillBrush, ser.lMarkerScale, ser.lChart.LayoutScale)
                    Next

                Else ' all other marker plot types draw only one marker

                    ' EvenlySpaced, Extrema and Maxima are handled above, so every remaining enum
                    ' value is one of these single-point cases.
                    Select Case ser.lMarkerFrequencyType
                        Case MarkerFrequencyTypeEnum.FirstPoint
                            i = 0
                        Case MarkerFrequencyTypeEnum.LastPoint
                            ' This is the last kept point, which is always the last data point
                            ' because close-point removal never drops it.
                            i = ser.lValuesX.Length - 1
                        Case MarkerFrequencyTypeEnum.MaxAbsX
                            i = ser.lMaxAbsIx
                        Case MarkerFrequencyTypeEnum.MaxAbsY
                            i = ser.lMaxAbsIy
                        Case MarkerFrequencyTypeEnum.MaxX
                            i = ser.lMaxIx
                        Case MarkerFrequencyTypeEnum.MaxY
                            i = ser.lMaxIy
                        Case MarkerFrequencyTypeEnum.MinX
                            i = ser.lMinIx
                        Case MarkerFrequencyTypeEnum.MinY
                            i = ser.lMinIy
                    End Select

                    ' Only one marker is drawn, using the same index formulas as above.
                    If ser.PlotHistogram Then
                        ' histogram plot, special handling
                        pt = ser.lPointsCS(2 * i + 1)
                    ElseIf ser.PlotStep Then
                        ' with the first point use only one marker at the new location, if more than one
                        ' point determine if this is the first time through
                        If i > 0 Then
                            pt = ser.lPointsCS(2 * i - 1)
                            ' test for ready to display
                            If rect.Contains(pt) Then
                                DrawMarker(g, ser.lMarkerStyle, pt, markerPen, markerFillBrush, ser.lMarkerScale, ser.lChart.LayoutScale)
                            End If
                        End If
                        ' draw only the new location
                        pt = ser.lPointsCS(2 * i)
                    Else
                        pt = ser.lPointsCS(i)
                    End If

                    If rect.Contains(pt) Then DrawMarker(g, ser.lMarkerStyle, pt, markerPen, markerFillBrush, ser.lMarkerScale, ser.lChart.LayoutScale)

                End If

            End If

            ' The line is drawn over the markers only in MarkerUnderLine mode.
            If Not linePen Is Nothing AndAlso ser.lPointsCS.Length > 1 AndAlso ser.lMarkerUnderLine Then ' draw the line
                If ser.PlotHistogram Then
                    For i = 0 To ser.lValuesX.Length - 1
                        g.DrawLine(linePen, ser.lPointsCS(2 * i), ser.lPointsCS(2 * i + 1))
                    Next
                Else
                    g.DrawLines(linePen, ser.lPointsCS)
                End If
            End If

        End Sub

        Private Sub ISeries_DrawPointLabels(ByVal g As System.Drawing.Graphics) Implements ISeries.DrawPointLabels
            ' if the series is invalid for any reason do not attempt anything
            If Not lIsValidLayout Then Exit Sub
            ' An empty label template means no labels are drawn at all, whatever the frequency
            ' settings.
            If lLabelText = "" Then Exit Sub

            ' start with a slightly larger rectangle than the visible area as a clipping
            ' region for drawing labels.  This allows a label partially off the edge
            ' to be drawn, while ensuring that if the label is drawn but is not visible
            ' then the count still increases properly.
            Dim rect As RectangleF = RectangleF.Inflate(lChart.GraphArea, 6, 6)

            Dim i As Integer
            Dim freq As Integer

            Dim pt As PointF

            ' ptOffset turns the label offset from scaled points into CS units. The y offset is
            ' negated: LabelOffsetY 5 at LayoutScale 2 becomes -10, so a positive offset runs
            ' opposite to CS y.
            Dim ptOffset As PointF
            ' One TextObject is reused for every label. Only Anchor and Text change per point.
            Dim labelText As New TextObject(ChartRenderer.GetTextStyle(lChart, ItemTypeEnum.SeriesLabel))
            labelText.RenderMode = lRenderTextMode

            ' calculate the offset from the object CS coordinate to the mid point of the label
            ptOffset = New PointF(CSng(lLabelOffsetX * lChart.LayoutScale), CSng(-lLabelOffsetY * lChart.LayoutScale))
            labelText.Angle = lLabelAngle
            labelText.Alignment = lLabelAlignment
            ' Labels take the axis line colour, not the series colour.
            labelText.TextStyle.ForeColor = lChart.LineColors(ItemTypeEnum.Axis)
            If lLabelMask Then
                ' The mask is painted in the graph area fill colour so it hides the lines behind
                ' the text without showing as a separate box.
                labelText.TextStyle.BackColor = lChart.FillColors(ItemTypeEnum.GraphArea)
            Else
                labelText.TextStyle.BackColor = Color.Transparent
            End If

            If Me.lLabelFrequencyType = MarkerFrequencyTypeEnum.EvenlySpaced Then

                ' Draws a label at freq intervals, starting at the first point.

                freq = -1
                ' The countdown works the same as for markers: labels go on every LabelFrequency +
                ' 1 kept points, starting at the first.
                For i = 0 To lValuesX.Length - 1
                    If PlotHistogram Then
                        ' always use the last point of the histogram plot
                        pt = lPointsCS(2 * i + 1)
                    ElseIf PlotStep Then
                        ' always use the last point of the step plot
                        pt = lPointsCS(2 * i)
                    Else
                        pt = lPointsCS(i)
                    End If
                    If freq < 0 Then
                        freq = lLabelFrequency 'reload the countdown value
                        ' A label is drawn only when its point is inside the inflated graph area
                        ' and its anchor is inside the chart layout area. Either way the countdown
                        ' continues.
                        If rect.Contains(pt) Then
                            labelText.Anchor = New PointF(pt.X + ptOffset.X, pt.Y + ptOffset.Y)

                            ' draw the label only if it is inside the chart, but do continue through the labels
                            If lChart.LayoutArea.Contains(labelText.Anchor) Then
                                ' indexMap turns the kept index into the original index that
                                ' GetLabelText expects.
                                labelText.Text = GetLabelText(indexMap(i))
                                labelText.Draw(g)
                            End If
                        End If
                    End If
                    freq -= 1
                Next

            ElseIf Me.lLabelFrequencyType = MarkerFrequencyTypeEnum.Extrema Then ' Extrema frequency

                ' Draws labels at all extrema points
                For Each i In lExtremaI
                    If PlotHistogram Then
                        ' always use the last point of the histogram plot
                        pt = lPointsCS(2 * i + 1)
                    ElseIf PlotStep Then
                        ' always use the last point of the step plot
                        pt = lPointsCS(2 * i)
                    Else
                        pt = lPointsCS(i)
                    End If

                    ' Extrema labels skip the graph area test and check only the anchor against
                    ' the layout area.
                    labelText.Anchor = New PointF(pt.X + ptOffset.X, pt.Y + ptOffset.Y)

                    ' the measured label is outside the chart
                    ' so don't draw but do continue through the labels
                    If Not lChart.LayoutArea.Contains(labelText.Anchor) Then Continue For

                    ' As above, the kept index is mapped back to the original data index.
                    labelText.Text = GetLabelText(indexMap(i))
                    labelText.Draw(g)
                Next

            Else ' all other type plot and label one point only

                ' The single-point cases mirror the marker selection in DrawInternal.
                Select Case Me.lLabelFrequencyType
                    Case MarkerFrequencyTypeEnum.FirstPoint
                        i = 0
                    Case MarkerFrequencyTypeEnum.LastPoint
                        i = lValuesX.Length - 1
                    Case MarkerFrequencyTypeEnum.MaxAbsX
                        i = lMaxAbsIx
                    Case MarkerFrequencyTypeEnum.MaxAbsY
                        i = lMaxAbsIy
                    Case MarkerFrequencyTypeEnum.MaxX
                        i = lMaxIx
                    Case MarkerFrequencyTypeEnum.MaxY
                        i = lMaxIy
                    Case MarkerFrequencyTypeEnum.MinX
                        i = lMinIx
                    Case MarkerFrequencyTypeEnum.MinY
                        i = lMinIy
                End Select

                If PlotHistogram Then
                    ' always use the last point of the histogram plot
                    pt = lPointsCS(2 * i + 1)
                ElseIf PlotStep Then
                    ' always use the last point of the step plot
                    pt = lPointsCS(2 * i)
                Else
                    pt = lPointsCS(i)
                End If

                labelText.Anchor = New PointF(pt.X + ptOffset.X, pt.Y + ptOffset.Y)

                ' the measured label is outside the chart so don't draw
                If Not lChart.LayoutArea.Contains(labelText.Anchor) Then Exit Sub

                ' An anchor outside the layout area ends the method before this point.
                labelText.Text = GetLabelText(indexMap(i))
                labelText.Draw(g)

            End If

        End Sub

        ''' <summary>
        ''' Draws the specified MarkerStyle at the requested location for the render target.
        ''' Only valid for MarkerStyles of filled squares, circles, diamonds, triangles, and x or plus
        ''' symbols.
        ''' </summary>
        ''' <param name="g">Graphics target to draw marker on</param>
        ''' <param name="ms">MarkerStyleEnum type marker to draw</param>
        ''' <param name="location">Location to draw marker in current CS</param>
        ''' <param name="markerPen">Pen for marker</param>
        ''' <param name="markerFillBrush">Marker fill brush</param>
        ''' <param name="markerScale">Scale for marker, e.g. 1 for unit size marker, 2 for double size, etc</param>
        ''' <param name="layoutScale">Layout scale of the chart</param>
        Public Shared Sub DrawMarker(ByVal g As Graphics, ByVal ms As MarkerStyleEnum, ByVal location As PointF, _
       ByVal markerPen As Pen, ByVal markerFillBrush As Brush, ByVal markerScale As Single, ByVal layoutScale As Single)

            ' None draws nothing. Any other value not listed below builds an empty path.
            If ms = MarkerStyleEnum.None Then Exit Sub
            ' build the marker path at unit size first; the scale factors are applied afterwards

            Dim path As New GraphicsPath
            Dim mat As Drawing2D.Matrix

            With path
                Select Case ms
                    Case MarkerStyleEnum.Circle
                        ' Every shape is built in a unit box about 4 wide centred on the origin.
                        ' The scale matrix below sets the final size. Example: a circle at
                        ' MarkerScale 1.5 and layoutScale 2 comes out 4 * 3 = 12 CS units across.
                        .AddEllipse(New RectangleF(-2, -2, 4, 4))
                    Case MarkerStyleEnum.Diamond
                        .AddRectangle(New RectangleF(-2, -2, 4, 4))
                        mat = New Drawing2D.Matrix
                        ' Rotating the square by 45 degrees about the origin stretches its extent
                        ' to the diagonal, about 5.66 units across.
                        mat.Rotate(45)
                        path.Transform(mat)
                        mat.Dispose()
                    Case MarkerStyleEnum.Minus
                        .AddLine(-2, 0, 2, 0)
                    Case MarkerStyleEnum.Plus
                        ' The two strokes are closed as separate figures so DrawPath does not join
                        ' their ends. Their fill has no area, so only the outline shows.
                        .AddLine(-2, 0, 2, 0)
                        .CloseFigure()
                        .AddLine(0, -2, 0, 2)
                        .CloseFigure()
                    Case MarkerStyleEnum.Square
                        ' The square is 3.5 units wide, not 4.
                        .AddRectangle(New RectangleF(-1.75F, -1.75F, 3.5F, 3.5F))
                    Case MarkerStyleEnum.Triangle
                        ' The triangle's vertices run from y = -2.65 to y = 1.65, so its extent is
                        ' not centred on the origin.
                        .AddLine(-2.15F, 1.65F, 2.15F, 1.65F)
                        .AddLine(2.15F, 1.65F, 0F, -2.65F)
                        .AddLine(0F, -2.65F, -2.15F, 1.65F)
                        .CloseFigure()
                    Case MarkerStyleEnum.X
                        .AddLine(-2, -2, 2, 2)
                        .CloseFigure()
                        .AddLine(-2, 2, 2, -2)
                        .CloseFigure()
                End Select
            End With

            mat = New Drawing2D.Matrix
            ' Scaling happens before the translate (Append), so the marker grows about its own
            ' centre and location is not scaled.
            mat.Scale(markerScale * layoutScale, markerScale * layoutScale)
            mat.Translate(location.X, location.Y, MatrixOrder.Append)
            path.Transform(mat)

            ' Fill comes before the outline so the pen edge stays visible over the fill.
            g.FillPath(markerFillBrush, path)

            g.DrawPath(markerPen, path)

            mat.Dispose()
            path.Dispose()

        End Sub

        ''' <summary>
        ''' Draws the series to the bounds parameters
        ''' </summary>
        ''' <param name="g">Graphics target for the swatch drawing</param>
        ''' <param name="bounds">The RectangleF in current GS coordinate system showing the area
        ''' to draw the swatch</param>
        ''' <param name="scale">The scaling factor to apply to the drawing, e.g. 1 for actual size,
        ''' < 1 for smaller, > 1 for larger. Value must be non-zero and positive (a negative number will not draw 
        ''' a mirrored image).</param>
        Public Overridable Sub DrawSwatch(ByVal g As Graphics, ByVal bounds As RectangleF, ByVal scale As Single) Implements ISeries.DrawSwatch
            Dim linePen As Pen = Nothing
            Dim markerPen As Pen = Nothing
            Dim markerFill As SolidBrush = Nothing

            ' Highlighting here depends only on IsSelected; SuppressHighlight is not consulted.
            If lIsSelected Then
                GetPens(Me, True, linePen, markerPen, markerFill)
                DrawSwatchInternal(Me, g, linePen, markerPen, markerFill, bounds, scale)
                DisposePens(linePen, markerPen, markerFill)
            End If

            GetPens(Me, False, linePen, markerPen, markerFill)
            ' The normal swatch is drawn over the highlight, as in Draw.
            DrawSwatchInternal(Me, g, linePen, markerPen, markerFill, bounds, scale)
            DisposePens(linePen, markerPen, markerFill)
        End Sub

        Private Shared Sub DrawSwatchInternal(ByVal ser As Series, ByVal g As Graphics, ByVal linePen As Pen, _
            ByVal markerPen As Pen, ByVal markerFill As SolidBrush, ByVal bounds As RectangleF, ByVal scale As Single)

            Dim a As PointF, b As PointF
            ' The swatch line runs across the vertical middle of bounds, inset by the chart gap at
            ' each end.
            Dim vPos As Single = bounds.Y + bounds.Height / 2
            a = New PointF(bounds.Left + ser.lChart.gap, vPos)
            b = New PointF(bounds.Right - ser.lChart.gap, vPos)

            If Not linePen Is Nothing AndAlso Not ser.lMarkerUnderLine Then ' draw the line
                g.DrawLine(linePen, a, b)
            End If

            If Not markerPen Is Nothing Then
                Dim c As New PointF((a.X + b.X) * 0.5, a.Y)
                ' The marker sits at the horizontal centre of the line. scale multiplies the
                ' layout scale, so a scale of 0.5 draws a half-size marker.
                DrawMarker(g, ser.lMarkerStyle, c, markerPen, markerFill, ser.lMarkerScale, ser.lChart.LayoutScale * scale)
            End If


            If Not linePen Is Nothing AndAlso ser.lMarkerUnderLine Then ' draw the line
                g.DrawLine(linePen, a, b)
            End If
        End Sub

        ''' <summary>
        ''' Returns the location of the point label relative to the point's (x,y) value in the CS coordinate system.
        ''' </summary>
        ''' <param name="ser">Series containing point</param>
        ''' <param name="pointIndex">Index of point in series</param>
        ''' <param name="retPt">The returned PointF location in CS coordinates</param>
        ''' <returns>True if the location was returned, False otherwise.  No exception is thrown</returns>
        ''' <remarks>If false is returned, the reason is most likely that the master layout
        ''' is currently invalid creating an undefined transform during the layout process.  This
        ''' function is normally used during the layout logic phase to test for collision.  If false
        ''' is returned, the function should return false to break out of the layout calculation since
        ''' the master layout will be recalculated merely to make this calculation succeed.</remarks>
        Public Shared Function GetLabelLocation(ByVal ser As Series, ByVal pointIndex As Integer, ByRef retPt As PointF) As Boolean

            ' pointIndex is an original data index, not a kept index, because valuesInternalX/Y
            ' are never thinned.
            Dim x As Double = ser.valuesInternalX(pointIndex)
            Dim y As Double = ser.valuesInternalY(pointIndex)

            ' Passing an empty message means a failed transform reports only False and does not
            ' change the series error text.
            If Not ser.lChart.TryTransformGSToCS(x, y, retPt, "") Then Return False

            Return True

        End Function

        ''' <summary>
        ''' Get the text string to display as a label at the pointIndex for the values using the label
        ''' string (lLabelText) and value types (lValueTypesX/Y) specified
        ''' </summary>
        ''' <param name="pointIndex">For types Values, the x is valuesX(pointIndex), Y is valuesY(pointIndex), XCategory/YCategory
        ''' corresponding index values, for Categories catLabelsX(pointIndex) and catLabelsY(pointIndex) are returned</param>
        ''' <returns>Derived text string</returns>
        ''' <remarks>Typically used when formatting a point labels.</remarks>
        Protected Overridable Function GetLabelText(ByVal pointIndex As Integer) As String

            Dim ms As String = ""
            ' Placeholders are replaced in a copy, so lLabelText stays unchanged for the next
            ' point.
            Dim ls As String = lLabelText

            ' Plain <x> and formatted <x(...)> are exclusive. When the plain form is present, any
            ' formatted ones are left as written.
            If ls.Contains("<x>") Then
                Select Case lValueTypesX
                    Case ValueTypeEnum.Category
                        ls = ls.Replace("<x>", lCategoriesX(pointIndex))
                    Case ValueTypeEnum.Date
                        ls = ls.Replace("<x>", Date.FromFileTime(CLng(valuesInternalX(pointIndex))).ToString(lChart.AxisX.NumberFormat))
                    Case ValueTypeEnum.Numeric
                        If lChart.AxisX.ValueType = ValueTypeEnum.Date Then
                            ' Date values are stored as file-time ticks in a Double. FromFileTime
                            ' turns them back into local time before formatting with the axis
                            ' number format.
                            Dim dt As Date = Date.FromFileTime(CLng(valuesInternalX(pointIndex)))
                            ls = ls.Replace("<x>", dt.ToString(lChart.AxisX.NumberFormat))
                        ElseIf lRenderTextMode = TextRenderer.RenderModeEnum.AsMathExpression Then
                            ' In math-expression mode the commas from number grouping are stripped
                            ' from the formatted text, so 1,234 becomes 1234.
                            ls = ls.Replace("<x>", MainClassLibrary.Math1.Format(valuesInternalX(pointIndex)).Replace(",", ""))
                        Else
                            ls = ls.Replace("<x>", MainClassLibrary.Math1.Format(valuesInternalX(pointIndex)))
                        End If
                End Select
            Else
                Select Case lValueTypesX
                    Case ValueTypeEnum.Numeric, ValueTypeEnum.Date
                        Dim f As Match
                        ' The non-greedy group stops at the first ")>", so <x(f2)> and <x(0.0)>
                        ' each yield just their own format code.
                        Dim rex As New Regex("<x\((.*?)\)>")
                        f = rex.Match(ls)
                        If Not f Is Nothing AndAlso f.Success Then
                            ' Matches are collected from ls before any replacement. Replace swaps
                            ' every identical occurrence at once, so a repeated placeholder is
                            ' formatted only once.
                            For Each m As Match In rex.Matches(ls)
                                ms = m.Result("$1").Trim
                                If lRenderTextMode = TextRenderer.RenderModeEnum.AsMathExpression Then
                                    ' Removing commas from the format code drops group separators.
                                    ' For example "#,##0" becomes "###0".
                                    ms = ms.Replace(",", "")
                                End If

                                ' The format code goes to Double.ToString, so any standard or
                                ' custom numeric format string is accepted here.
                                ls = ls.Replace(m.Value, valuesInternalX(pointIndex).ToString(ms))
                            Next
                        End If
                End Select
            End If

            If ls.Contains("<y>") Then
                Select Case lValueTypesY
                    Case ValueTypeEnum.Category
                        ls = ls.Replace("<y>", lCategoriesY(pointIndex))
                    Case ValueTypeEnum.Date
                        ls = ls.Replace("<y>", valuesInternalY(pointIndex).ToString("yyyy-MM-dd"))
                    Case ValueTypeEnum.Numeric
                        If lRenderTextMode = TextRenderer.RenderModeEnum.AsMathExpression Then
                            ls = ls.Replace("<y>", MainClassLibrary.Math1.Format(valuesInternalY(pointIndex)).Replace(",", ""))
                        Else
                            ls = ls.Replace("<y>", MainClassLibrary.Math1.Format(valuesInternalY(pointIndex)))
                        End If
                End Select
            Else
                Select Case lValueTypesY
                    Case ValueTypeEnum.Numeric, ValueTypeEnum.Date
                        Dim f As Match
                        Dim rex As New Regex("<y\((.*?)\)>")
                        f = rex.Match(ls)
                        If Not f Is Nothing AndAlso f.Success Then
                            For Each m As Match In rex.Matches(ls)
                                ms = m.Result("$1").Trim
                                If lRenderTextMode = TextRenderer.RenderModeEnum.AsMathExpression Then
                                    ms = ms.Replace(",", "")
                                End If

                                ls = ls.Replace(m.Value, valuesInternalY(pointIndex).ToString(ms))
                            Next
                        End If
                End Select
            End If

            ' The series name is inserted last, so a name that itself contains <x> or <y> is not
            ' expanded.
            If ls.Contains("<s>") Then
                ls = ls.Replace("<s>", Name)
            End If

            Return ls
        End Function

        ''' <summary>
        ''' Gets the line and marker pens for the series using depending on the series state
        ''' </summary>
        ''' <param name="forSelected">True to draw for selected instance, which may be indexed or proxy</param>
        ''' <remarks>The pen objects are set in the chart value scheme object render list.  If the corresponding
        ''' items are deleted in the renderer list after this object is created, the save may later throw an
        ''' exception.  The Series class, should only use these items as temporary objects for the class lifetime,
        ''' but should NOT serialize these objects.  Instead, serialize the appropriate recipe items from
        ''' which the pen can be created again (such as a color for a SolidBrush).  Colors can be serialized,
        ''' brushes cannot.</remarks>
        Private Shared Sub GetPens(ByVal s As Series, ByVal forSelected As Boolean, ByRef lnPen As Pen, ByRef mkrPen As Pen, _
            ByRef mkrFill As SolidBrush)

            Dim haveLine As Boolean, haveMarker As Boolean

            haveLine = s.lLineStyle.DashStyle <> LineStyle.DashStyleEnum.None
            ' haveMarker is False only when a line exists and the marker is None or the series is
            ' faded. With no line, marker pens are always made, and DrawMarker then does nothing
            ' for None.
            haveMarker = Not (haveLine AndAlso (s.lMarkerStyle = MarkerStyleEnum.None OrElse s.lIsFaded))

            If haveLine Then
                If forSelected Then
                    lnPen = DirectCast(ChartRenderer.GetPen(s.lChart, ItemTypeEnum.SeriesSelected).Clone, Pen)
                    ' The highlight pen is 2 units wider than the line pen before layout scaling.
                    ' Example: width 1 at LayoutScale 2 gives 6.
                    lnPen.Width = s.lChart.LayoutScale * (2 + s.lLineStyle.Pen.Width)
                Else
                    If s.lIsFaded Then
                        lnPen = DirectCast(ChartRenderer.GetPen(s.lChart, ItemTypeEnum.SeriesFaded).Clone, Pen)
                        lnPen.Width = s.lLineStyle.Pen.Width * s.lChart.LayoutScale
                    Else
                        ' The pen is cloned so scaling its width does not change the series' own
                        ' pen.
                        lnPen = DirectCast(s.lLineStyle.Pen.Clone, Pen)
                        lnPen.Width *= s.lChart.LayoutScale
                    End If
                End If
            Else
                lnPen = Nothing
            End If

            If haveMarker Then
                If forSelected Then
                    mkrPen = DirectCast(ChartRenderer.GetPen(s.lChart, ItemTypeEnum.SeriesSelected).Clone, Pen)
                    mkrPen.Width = s.lChart.LayoutScale * (2 + s.markerPen.Width)
                    ' The highlight marker is filled with the same brush as its pen, so it draws
                    ' as a solid shape in the selection colour.
                    mkrFill = DirectCast(mkrPen.Brush, SolidBrush)
                Else
                    If s.lIsFaded Then
                        mkrPen = DirectCast(ChartRenderer.GetPen(s.lChart, ItemTypeEnum.SeriesFaded).Clone, Pen)
                        ' this is the series main color scaled to DPI
                        mkrPen.Width *= s.lChart.LayoutScale
                        mkrFill = DirectCast(mkrPen.Brush, SolidBrush)
                    Else
                        mkrPen = DirectCast(s.markerPen.Clone, Pen)
                        mkrPen.Width *= s.lChart.LayoutScale
                        ' The fill is the series' own brush, not a copy, so callers must not
                        ' dispose it.
                        mkrFill = s.markerFillBrush
                    End If

                End If

            Else
                mkrPen = Nothing
                mkrFill = Nothing
            End If

        End Sub

        ''' <summary>
        ''' Releases what GetPens made; the series' own marker fill brush stays.
        ''' </summary>
        Private Sub DisposePens(ByVal lnPen As Pen, ByVal mkrPen As Pen, ByVal mkrFill As SolidBrush)
            If lnPen IsNot Nothing Then lnPen.Dispose()
            If mkrPen IsNot Nothing Then mkrPen.Dispose()
            If mkrFill IsNot Nothing AndAlso mkrFill IsNot Me.markerFillBrush Then mkrFill.Dispose()
        End Sub

        ''' <summary>
        ''' Returns the swatch size before layout scaling. Example: DashPatternLength 40, line width
        ''' 3 and MarkerScale 1.5 give a width of Max(30, 44, 26) = 44 and a height of Max(10, 6, 8)
        ''' = 10. A transparent line with no marker gives an empty size.
        ''' </summary>
        Public Shared Function GetSwatchSize(ByVal ser As Series) As SizeF

            Dim sz As New SizeF

            ' should consider length of centered text string for overall size
            If ser.LineStyle.Color <> Color.Transparent Then
                ' The width is 10% longer than one dash pattern so at least one full pattern
                ' shows, and never less than 30.
                sz.Width = CSng(Math.Max(30, 1.1 * ser.LineStyle.DashPatternLength))
                sz.Height = Math.Max(10, 2 * ser.LineStyle.Width)
            End If
            If ser.MarkerStyle <> MarkerStyleEnum.None Then
                ' This matches the marker extent in DrawMarker, 4 units times the scale, plus a
                ' margin.
                sz.Height = Math.Max(sz.Height, ser.MarkerScale * 4 + 2)
                sz.Width = Math.Max(sz.Width, (ser.MarkerScale + 5) * 4)
            End If

            Return sz

        End Function

        ''' <summary>
        ''' Sets the legend swatch size, scaled by the layout scale, and the size of the legend
        ''' entry, the swatch followed by the name.
        ''' </summary>
        Public Sub CalculateLegendLayoutSize(ByVal g As Graphics) Implements ISeries.CalculateLegendLayoutSize
            lLegendImageSize = GetSwatchSize(Me)
            lLegendImageSize = New SizeF(lLegendImageSize.Width * lChart.LayoutScale, lLegendImageSize.Height * lChart.LayoutScale)
            lLegendLayoutArea.Size = ChartRenderer.LegendClass.GetEntrySize(lChart, g, Name, lLegendImageSize)
        End Sub

        Protected Friend Overridable Function Layout(ByRef isTransparent As Boolean) As Boolean

            ' the layout is invalid until it has been recalculated
            lIsValidLayout = False
            ' Any marker or line colour with alpha below 255 makes this True. A style of None does
            ' not count, whatever its colour.
            isTransparent = False

            ' always determine if series is transparent
            If lMarkerStyle <> MarkerStyleEnum.None Then
                If MarkerColor.A <> 255 OrElse MarkerFillColor.A <> 255 Then isTransparent = True
            End If
            If lLineStyle.DashStyle <> LineStyle.DashStyleEnum.None Then
                If lLineStyle.Color.A <> 255 Then isTransparent = True
            End If

            ' Transparency is worked out before this return so the caller gets a correct
            ' isTransparent even when the series cannot be laid out.
            If lHasError Then Return False

            ' This covers a series whose data was never set. The error message is set here, but
            ' lHasError is left unchanged.
            If valuesInternalX Is Nothing OrElse valuesInternalY Is Nothing Then
                lErrorMessage = "No data"
                Return False
            End If

            Dim xlo As Double, ylo As Double, xhi As Double, yhi As Double

            Dim lExtrema As New List(Of Integer)(New Integer() {})
            Dim first As Boolean = True

            Dim i As Integer
            Dim listIndexMap As New List(Of Integer)
            Dim listPoints As New List(Of PointF)(New PointF() {})
            Dim n As Integer
            Dim listX As New List(Of Double)(New Double() {})
            Dim listY As New List(Of Double)(New Double() {})
            Dim xo As Double = Nothing, yo As Double = Nothing
            Dim x As Double
            Dim y As Double


            Dim ptCS1 As PointF

            Dim dxo, dxz As Double, dyu, dyz As Double

            ' starting cutoff for sequential points test
            Dim cutOff As Single

            Dim pt As New PointF(0, 0)
            Dim pp As Integer

            ' n is the last original index. An empty data set gives -1, so the loop does not run
            ' and every array comes out empty.
            n = Me.valuesInternalX.Length - 1
            ' The cutoff is in CS units, so close-point removal depends on zoom and layout scale
            ' rather than on the data values.
            If lChart.RemoveClosePoints Then
                ' arbitrary choice for cutoff criterion
                If lMarkerStyle <> MarkerStyleEnum.None Then
                    ' Example: MarkerScale 1.5 gives a cutoff of 3, and with LayoutScale 2 that
                    ' becomes 6 CS units. With no marker and line width 1 it is 5, or 10 at
                    ' LayoutScale 2.
                    cutOff = lMarkerScale * 2
                Else
                    cutOff = lLineStyle.Width * 5
                End If
                cutOff *= lChart.LayoutScale
            Else
                cutOff = 0
            End If

            ' Subtracting the transform of the CS origin leaves only the scale part, so minGS(0)
            ' and minGS(1) hold the GS distance that cutOff CS units span along x and y. The y
            ' argument is negated, as with the label offsets, because CS y runs the other way. The
            ' test below compares absolute differences against these components directly, so a
            ' component that came out negative would stop every point from being dropped on that
            ' axis.
            Dim minGS As Vector2d = lChart.TransformCSToGS(cutOff, -cutOff) - lChart.TransformCSToGS(0, 0)

            For i = 0 To n
                x = valuesInternalX(i)
                y = valuesInternalY(i)

                ' The first and last points are never dropped, so the drawn line always spans the
                ' whole data range. The distance is measured from the last kept point (xo, yo),
                ' not the previous raw point, so a long run of tiny steps is still kept once the
                ' drift adds up past the cutoff. With cutOff zero only exact repeats of the last
                ' kept point are dropped.
                If i <> 0 AndAlso i <> n Then
                    ' for points other than the first or last point, determine if this point is sufficiently
                    ' close to the previous to be rejected.
                    If Math.Abs(xo - x) <= minGS(0) AndAlso Math.Abs(yo - y) <= minGS(1) Then Continue For
                End If

                ' The three lists grow together, one entry per kept point, so index k in listX,
                ' listY and listIndexMap all describe the same point. listIndexMap(k) is the
                ' original data index, which label text and category lookups need.
                listX.Add(x)
                listY.Add(y)
                listIndexMap.Add(i)
                ' set the last drawn x,y coordinates
                xo = x : yo = y

                ' get the value in CS coordinates.  Restore transformation.
                If Not lChart.TryTransformGSToCS(x, y, pt, lErrorMessage) Then Return False

                ' Histogram plots add two CS points per kept value, the base point and then the
                ' data point, so lPointsCS ends up with 2 * k entries and value i sits at 2 * i +
                ' 1. Step plots add a corner before every point but the first, giving 2 * k - 1
                ' entries with value i at 2 * i and its corner at 2 * i - 1. The drawing and label
                ' code indexes lPointsCS with these same formulas.
                If Me.PlotHistogram Then
                    Dim pTemp As PointF
                    Select Case Me.lPlotSpecial
                        Case PlotSpecialEnum.HistogramX
                            ' add a point at the flat zero for the y component (a location on the x axis 
                            ' for the entire plot as defined by current axis ranges)
                            If Not lChart.TryTransformGSToCS(x, 0, pTemp, lErrorMessage) Then Return False
                        Case PlotSpecialEnum.HistogramY
                            ' add a point at the flat zero for the x component (a location on the y axis 
                            ' for the entire plot as defined by current axis ranges)
                            If Not lChart.TryTransformGSToCS(0, y, pTemp, lErrorMessage) Then Return False
                    End Select
                    ' add a horizontal line from the zero location of one coordinate to the true 
                    ' location of the other coordinate
                    listPoints.Add(pTemp)
                ElseIf Me.PlotStep AndAlso pp > 0 Then
                    ' add a horizontal line from x1,y1 to x2,y1 or a vertical line from x1,y1 to x1,y2
                    If Me.lPlotSpecial = PlotSpecialEnum.StepX Then
                        ' For StepX the corner takes the new point's x and keeps the previous CS
                        ' point's y.
                        Dim sp As PointF = listPoints.Last
                        ptCS1 = New PointF(pt.X, sp.Y)
                    ElseIf Me.lPlotSpecial = PlotSpecialEnum.StepY Then
                        ' For StepY the corner keeps the previous CS point's x and takes the new
                        ' point's y.
                        ptCS1 = New PointF(listPoints.Last.X, pt.Y)
                    End If
                    ' The corner goes in before the data point so DrawLines passes through it on
                    ' the way to the new value.
                    listPoints.Add(ptCS1)
                End If
                ' This is the data point itself. It is always added last for its value, which is
                ' what puts values at 2 * i + 1 for histograms and 2 * i for steps.
                listPoints.Add(pt)

                ' Min and max indexes are recorded as pp, the kept-point index, not i, so they
                ' index lValuesX and the lPointsCS formulas rather than the original input arrays.
                If first Then
                    ' initialize the x and y limits
                    xhi = x : lMaxIx = pp : yhi = y : lMaxIy = pp
                    xlo = x : lMinIx = pp : ylo = y : lMinIy = pp
                    ' don't need to set this false on every loop
                    first = False
                Else
                    ' compare with limits to see if these are new extrema and set new values
                    If xhi < x Then xhi = x : lMaxIx = pp
                    If yhi < y Then yhi = y : lMaxIy = pp
                    If xlo > x Then xlo = x : lMinIx = pp
                    If ylo > y Then ylo = y : lMinIy = pp
                End If

                ' Determine if this point is an extrema, not that this includes
                ' inflection points and locations where the function is not differentiable
                If 0 < i AndAlso i < (valuesInternalX.Length - 1) Then ' core points

                    ' The slopes use the original neighbours at i - 1 and i + 1, even when those
                    ' neighbours were dropped as close points. Example: y values 1, 3, 2 give dyz
                    ' = 2 and dyu = -1; the product is negative, so the middle point is an
                    ' extremum. A flat step gives a product of zero and is not counted. A sign
                    ' change in x alone is enough, which catches curves that double back
                    ' horizontally.
                    dxz = valuesInternalX(i) - valuesInternalX(i - 1)
                    dxo = valuesInternalX(i + 1) - valuesInternalX(i)

                    dyz = valuesInternalY(i) - valuesInternalY(i - 1)
                    dyu = valuesInternalY(i + 1) - valuesInternalY(i)

                    ' find where the derivative in the x or y direction is zero and add
                    ' it to the extrema indexes
                    If dxz * dxo < 0 OrElse dyz * dyu < 0 Then lExtrema.Add(pp)

                Else ' first and last points are always extrema by definition

                    ' With a single data point, i = 0 is both first and last, so it is added only
                    ' once.
                    lExtrema.Add(pp)
                End If

                ' pp counts kept points only, so it also serves as the running index into listX
                ' and listPoints.
                pp += 1

            Next

            ' convert lists to user arrays
            lValuesX = listX.ToArray
            lValuesY = listY.ToArray
            ' Labels convert the kept index back through indexMap, because categories and
            ' valuesInternalX/Y stay in original index order.
            indexMap = listIndexMap.ToArray
            lPointsCS = listPoints.ToArray

            ' the index of the greatest absolute value is taken from the maximum or the minimum
            If Math.Abs(xhi) > Math.Abs(xlo) Then
                ' A tie in absolute value goes to the minimum: with xhi = 4 and xlo = -4 the index
                ' of -4 is used.
                lMaxAbsIx = lMaxIx
            Else
                lMaxAbsIx = lMinIx
            End If

            If Math.Abs(yhi) > Math.Abs(ylo) Then
                lMaxAbsIy = lMaxIy
            Else
                lMaxAbsIy = lMinIy
            End If

            lExtremaI = lExtrema.ToArray

            ' This is set only after every array has been replaced. Any early return above leaves
            ' lIsValidLayout False and the arrays from the previous layout in place.
            lIsValidLayout = True
            Return True

        End Function

        ''' <summary>
        ''' The interface call goes through the overridable Layout so derived series are used.
        ''' </summary>
        Private Function ISeries_Layout(ByRef isTransparent As Boolean) As Boolean Implements ISeries.Layout
            Return Me.Layout(isTransparent)
        End Function
#End Region

#Region "Methods and functions"

        ''' <summary>
        ''' Handles the line style changed event to enforce linestyle and markerstyle relationship, and
        ''' appropriately reflect changes.
        ''' </summary>
        Private Sub LineStyle_Changed(ByVal sender As Object, ByVal e As ObjectChangedEventArgs)

            ' check new value to ensure one of the styles is visible
            If lMarkerStyle = MarkerStyleEnum.None AndAlso lLineStyle.DashStyle = LineStyle.DashStyleEnum.None Then
                ' If both styles end up None, a circle marker is forced so the series stays
                ' visible.
                lMarkerStyle = MarkerStyleEnum.Circle
            End If

            ' marker default color can be tied to fill brush to save user a call
            If lMarkerStyle = MarkerStyleEnum.None AndAlso e.ChangedPropertyName = "Color" Then
                ' The marker colours follow the line colour only while no marker style is set, so
                ' a chosen marker colour is not overwritten.
                markerPen.Color = Me.LineStyle.Color
                ' The fill is a luminance-shifted version of the edge colour.
                markerFillBrush.Color = Color1.ShiftLuminescence(markerPen.Color, 20, -1)
            ElseIf e.ChangedPropertyName = "Width" Then ' marker line width is a quarter of the line width
                ' This keeps the marker edge width rule from the MarkerScale setter in step when
                ' the line width changes.
                markerPen.Width = CSng(lMarkerScale * lLineStyle.Width * 0.25)
            End If

            ' The line style change is passed on as a nested argument so listeners can see which
            ' property changed.
            OnAppearanceChanged(New ObjectChangedEventArgs(Me, "LineStyle", e))
        End Sub

        ''' <summary>
        ''' Sets the destination series object to the same properties as the source object
        ''' </summary>
        ''' <param name="source">Series object to read values from</param>
        ''' <param name="destination">Series object to write values to</param>
        ''' <remarks>No events are raised while making the change</remarks>
        Public Shared Sub Match(ByVal source As Series, ByVal destination As Series)
            ' Match copies appearance first and then the non-visual settings. The name is not
            ' copied, so names stay unique.
            MatchAppearance(source, destination)
            ' the name is not copied over
            destination.lIgnoreForAutoExtents = source.lIgnoreForAutoExtents
            destination.lLegendLocation = source.lLegendLocation
            destination.lRenderTextMode = source.lRenderTextMode
        End Sub

        ''' <summary>
        ''' Sets the destination series object to the same property appearance values as the Source object
        ''' </summary>
        ''' <param name="source">Series object to read values from</param>
        ''' <param name="destination">Series object to write values to</param>
        ''' <remarks>No events are raised while making the change</remarks>
        Public Shared Sub MatchAppearance(ByVal source As Series, ByVal destination As Series)
            ' Fields are written directly, so the setter rules, such as forcing a visible line, do
            ' not run.
            destination.lPlotSpecial = source.lPlotSpecial
            destination.lLabelAlignment = source.lLabelAlignment
            destination.lLabelAngle = source.lLabelAngle
            destination.lLabelFrequency = source.lLabelFrequency
            destination.lLabelFrequencyType = source.lLabelFrequencyType
            destination.lLabelMask = source.lLabelMask
            destination.lLabelOffsetX = source.lLabelOffsetX
            destination.lLabelOffsetY = source.lLabelOffsetY
            destination.lLabelText = source.lLabelText
            destination.lMarkerStyle = source.lMarkerStyle
            destination.lMarkerScale = source.lMarkerScale
            destination.MarkerColor = source.MarkerColor
            destination.MarkerFillColor = source.MarkerFillColor
            destination.lMarkerFrequencyType = source.lMarkerFrequencyType
            destination.lMarkerFrequency = source.lMarkerFrequency
            destination.lMarkerUnderLine = source.lMarkerUnderLine
            ' Line style values are copied into the destination's own LineStyle object, which
            ' keeps its handler attached.
            LineStyle.Match(source.LineStyle, destination.LineStyle)
            destination.lRenderTextMode = source.lRenderTextMode
        End Sub

        ''' <summary>
        ''' Sets the destination series object to the same property appearance values as the Source object
        ''' </summary>
        ''' <param name="source">Series object to read values from</param>
        ''' <param name="destination">Series object to write values to</param>
        ''' <remarks>No events are raised while making the change</remarks>
        Public Shared Sub MatchAppearance(ByVal source As SeriesStyleScheme, ByVal destination As Series)
            ' Only marker and line settings come from the scheme. Label and plot settings are left
            ' as they are.
            destination.lMarkerStyle = source.MarkerStyle
            destination.lMarkerScale = source.MarkerScale
            destination.MarkerColor = source.MarkerEdgeColor
            destination.MarkerFillColor = source.MarkerFillColor
            destination.lLineStyle.Width = source.LineWidth
            destination.lLineStyle.Color = source.LineColor
            destination.lLineStyle.DashStyle = source.DashStyle
        End Sub


        ''' <summary>
        ''' Initializes the new Series object
        ''' </summary>
        ''' <param name="chart">Chart this series belongs to</param>
        Public Sub New(ByVal chart As ChartRenderer)
            ' A new series starts in an error state, so Layout refuses it until data is set.
            lChart = chart
            lName = "Series"
            lLineStyle.Pen.LineJoin = LineJoin.Round
            ' Example: the default scale 1.5 and line width 1 give a marker edge width of 0.375.
            markerPen.Width = CSng(lMarkerScale * lLineStyle.Width * 0.25)
            ' The error is cleared by the first successful SetPoints.
            lHasError = True
            lErrorMessage = "Not initialized"

            ' when the line style changes, generate an approprate change to the relation
            AddHandler Me.lLineStyle.Changed, AddressOf LineStyle_Changed
        End Sub

        ''' <summary>
        ''' Initializes the new Series object with the specified name
        ''' </summary>
        ''' <param name="chart">Chart this series belongs to</param>
        ''' <param name="name">Name of the series.  This may be blank if a name is not required.
        ''' If provided, the name must be unique within the series collection</param>
        Public Sub New(ByVal chart As ChartRenderer, ByVal name As String)
            lChart = chart
            ' The name is not checked here, unlike the Name setter.
            lName = name
            markerPen.Width = CSng(lMarkerScale * lLineStyle.Width * 0.25)
            lLineStyle.Pen.LineJoin = LineJoin.Round
            lHasError = True
            lErrorMessage = "Not initialized"

            ' when the line style changes, generate an approprate change to the relation
            AddHandler Me.lLineStyle.Changed, AddressOf LineStyle_Changed
        End Sub

        ''' <summary>
        ''' Raises the Changed type event after calling the base class version of this method
        ''' </summary>
        Protected Overridable Sub OnAppearanceChanged(ByVal e As ObjectChangedEventArgs)
            ' Suppression affects only AppearanceChanged. Changed is always raised, so the chart
            ' is still invalidated.
            If Not suppressAppearanceChangedEvent Then
                RaiseEvent AppearanceChanged(Me, e)
            End If
            OnChanged(e)
        End Sub

        ''' <summary>
        ''' Raises the Changed type event
        ''' </summary>
        Protected Overridable Sub OnChanged(ByVal e As ObjectChangedEventArgs)
            ' A series not yet added to the chart does not invalidate it, but listeners still get
            ' Changed.
            If lChart.SeriesCollection.Contains(Me) Then lChart.InvalidateLayout()
            RaiseEvent Changed(Me, e)
        End Sub

        ''' <summary>
        ''' Populates the list with category string values
        ''' </summary>
        ''' <param name="ser">Series object to provide categories</param>
        ''' <param name="asXAxis">true to request categories in the horizontal axis, false to request vertical</param>
        ''' <param name="catLst">List object containing list of categories</param>
        ''' <remarks>Uses the specified series to return all categories contained on the axis specified.</remarks>
        Public Shared Sub RequestCategories(ByVal ser As Series, ByVal asXAxis As Boolean, ByRef catLst As List(Of String))
            ' Categories are added in the order first seen and not repeated. catLst must not be
            ' Nothing. Contains is a linear search, so many categories make this slower.
            If asXAxis Then
                If ser.lCategoriesX Is Nothing Then Exit Sub
                For Each s As String In ser.lCategoriesX
                    If Not catLst.Contains(s) Then catLst.Add(s)
                Next
            Else
                If ser.lCategoriesY Is Nothing Then Exit Sub
                For Each s As String In ser.lCategoriesY
                    If Not catLst.Contains(s) Then catLst.Add(s)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Sets the default marker style for the series to the index-th default marker.
        ''' </summary>
        ''' <param name="s">Series to change</param>
        ''' <param name="index">Value anywhere from 0 up counts against default marker list, cycling
        ''' through to the beginning after marker
        ''' </param>
        Public Shared Sub SetDefaultMarker(ByVal s As Series, ByVal index As Integer)
            ' set the configured marker and marker line color from the color scheme
            s.lMarkerStyle = defaultMarkerStyles(index Mod 6)
        End Sub

        ''' <summary>
        ''' Sets a set of series defaults based on the input parameters
        ''' </summary>
        ''' <param name="s">Series to change</param>
        ''' <param name="markerStyle">The style of marker to use</param>
        ''' <param name="dashStyle">The line dash style of the line</param>
        ''' <remarks>the color scheme is used to set the main color from the 5th size band and a darker
        ''' color from the lightest band for the marker outline.</remarks>
        Public Shared Sub SetDefaultProperties(ByVal s As Series, ByVal colorScheme As HueEnum, _
            ByVal markerStyle As MarkerStyleEnum, ByVal dashStyle As LineStyle.DashStyleEnum)

            ' set the configured marker and marker line color from the color scheme
            s.lMarkerStyle = markerStyle
            ' The marker edge and fill come from the same hue at different brightness levels, with
            ' the fill at alpha 150.
            s.markerPen.Color = Color1.GetColorSchemeColor(colorScheme, LuminescenceEnum.Darkest, 255)
            s.markerFillBrush.Color = Color1.GetColorSchemeColor(colorScheme, LuminescenceEnum.Dark, 150)

            ' set the line mainline color to the 4th best contrast to the background dark color
            s.lLineStyle.Color = Color1.GetColorSchemeColor(colorScheme, LuminescenceEnum.Dark, 100)
            ' The line width is fixed at 3 whatever the scheme.
            s.lLineStyle.Width = 3
            s.lLineStyle.DashStyle = dashStyle

        End Sub

        ''' <summary>
        ''' Sets a set of series defaults based for index from the 12 band color ramp
        ''' </summary>
        ''' <param name="s">Series to change</param>
        ''' <param name="index">The color index to assign</param>
        ''' <param name="showMarker">True to show marker in a default color set</param>
        ''' <remarks>The main color index is determined by the index parameter.  The marker outline and
        ''' line colors are determined by the lightest and 4th best contrast dark color of the same range.
        ''' </remarks>
        Public Shared Sub SetDefaultProperties(ByVal s As Series, ByVal index As Integer, ByVal showMarker As Boolean)

            ' set the configured marker and marker line color from the color scheme
            If showMarker Then
                ' index Mod 6 cycles through the six default markers. A negative index gives a
                ' negative remainder and fails the array lookup.
                s.lMarkerStyle = defaultMarkerStyles(index Mod 6)
                ' index Mod 12 picks one of twelve hues, so index 13 gets the same colours as
                ' index 1.
                s.markerPen.Color = Color1.GetColorSchemeColor(CType(index Mod 12, HueEnum), LuminescenceEnum.Darkest, 255)
                s.markerFillBrush.Color = Color1.GetColorSchemeColor(CType(index Mod 12, HueEnum), LuminescenceEnum.Dark, 150)
            Else
                s.lMarkerStyle = MarkerStyleEnum.None
            End If

            ' set the line mainline color to the 4th best contrast to the background dark color
            s.lLineStyle.Color = Color1.GetColorSchemeColor(CType(index Mod 12, HueEnum), LuminescenceEnum.Dark, 100)
            s.lLineStyle.Width = 3

        End Sub

        ''' <summary>
        ''' Sets a set of series defaults based for index from the 12 band color ramp
        ''' </summary>
        ''' <param name="s">Series to change</param>
        ''' <param name="index">The color index to assign</param>
        ''' <param name="showMarker">True to show marker in a default color set</param>
        ''' <param name="enumerateLineType">true to set line dash type by incrementing through a list
        ''' until no more are available, when the list is grabbed from the beginning</param>
        ''' <remarks>The main color index is determined by the index parameter.  The marker outline and
        ''' line colors are determined by the lightest and 4th best contrast dark color of the same range.
        ''' </remarks>
        Public Shared Sub SetDefaultProperties(ByVal s As Series, ByVal index As Integer, ByVal showMarker As Boolean, _
                                       ByVal enumerateLineType As Boolean)

            ' The line style is applied after the colour defaults, so it cannot be undone by them.
            SetDefaultProperties(s, index, showMarker)
            ' set the line style
            If enumerateLineType Then s.lLineStyle.DashStyle = defaultLineStyles(index Mod 7)

        End Sub

        ''' <summary>
        ''' Sets a set of series defaults based for index from the 12 band color ramp from the specified
        ''' ColorScheme
        ''' </summary>
        ''' <param name="s">Series to change</param>
        ''' <param name="index">The color index to assign</param>
        ''' <param name="showMarker">True to show marker in a default color set</param>
        ''' <param name="colorScheme">The ColorsSchemeEnum 12-color scheme to use for marker and line default
        ''' colors</param>
        ''' <param name="enumerateLineType">true to set line dash type by incrementing through a list
        ''' until no more are available, when the list is grabbed from the beginning</param>
        ''' <remarks>The main color index is determined by the index parameter.  The marker outline and
        ''' line colors are determined by the lightest and 4th best contrast dark color of the same range.
        ''' </remarks>
        Public Shared Sub SetDefaultProperties(ByVal s As Series, ByVal index As Integer, ByVal showMarker As Boolean, _
            ByVal colorScheme As HueEnum, ByVal enumerateLineType As Boolean)

            ' set the configured marker and marker line color from the color scheme
            If showMarker Then
                ' Marker styles cycle every 6 indexes and dash styles every 7, so a given
                ' combination repeats only every 42 indexes.
                s.lMarkerStyle = defaultMarkerStyles(index Mod 6)
                s.markerPen.Color = Color1.GetColorSchemeColor(colorScheme, LuminescenceEnum.Darkest, 255)
                s.markerFillBrush.Color = Color1.GetColorSchemeColor(colorScheme, LuminescenceEnum.Dark, 150)
            Else
                s.lMarkerStyle = MarkerStyleEnum.None
            End If

            ' set the line style
            If enumerateLineType Then
                ' Index Mod 7 matches the seven entries of defaultLineStyles.
                s.LineStyle.DashStyle = defaultLineStyles(index Mod 7)
            End If
            ' set the line mainline color to the 4th best contrast to the background dark color
            s.lLineStyle.Color = Color1.GetColorSchemeColor(colorScheme, LuminescenceEnum.Dark, 150)
            s.lLineStyle.Width = 3

        End Sub

        ''' <summary>
        ''' Sets the name and error state of the series, and invalidates the layout
        ''' </summary>
        Public Shared Sub SetError(ByVal ser As Series, ByVal msg As String)
            ' Layout returns False at once while lHasError is True, so the series stays hidden
            ' until the error is cleared.
            ser.lIsValidLayout = False
            ser.lHasError = True
            ser.lErrorMessage = msg
            ser.lChart.InvalidateLayout()
        End Sub

        ''' <summary>
        ''' Sets the layout location of the legend swatch image origin
        ''' </summary>
        ''' <param name="x">Horizontal location of image left edge CS coordinate in scaled points</param>
        ''' <param name="y">Vertical location of image top edge CS coordinate in scaled points</param>
        Friend Sub SetLegendLayoutLocation(ByVal x As Single, ByVal y As Single)
            ' Only the origin moves; the stored size is left unchanged.
            lLegendLayoutArea.X = x : lLegendLayoutArea.Y = y
        End Sub

        Private Sub ISeries_SetLegendLayoutLocation(ByVal x As Single, ByVal y As Single) Implements ISeries.SetLegendLayoutLocation
            Me.SetLegendLayoutLocation(x, y)
        End Sub

        ''' <summary>
        ''' Sets the data points for the series to the specified arrays of X and Y values.
        ''' </summary>
        ''' <param name="valuesX">Array of x-axis values</param>
        ''' <param name="valuesY">Array of y-axis values</param>
        Public Overridable Sub SetPoints(ByVal valuesX() As Double, ByVal valuesY() As Double)
            ' invalidate current layout
            lIsValidLayout = False

            ' set types
            lCategoriesX = Nothing : lCategoriesY = Nothing

            ' SetPoints fully replaces the value types and categories, so earlier category data
            ' does not survive a numeric reset.
            lValueTypesX = ValueTypeEnum.Numeric : lValueTypesY = ValueTypeEnum.Numeric

            ' use the smaller size when original arrays do not conform
            Dim n As Integer = Math.Min(valuesX.Length, valuesY.Length) - 1

            ' a single point is always set to a marker only
            If n = 0 AndAlso Me.lMarkerStyle = MarkerStyleEnum.None Then Me.lMarkerStyle = MarkerStyleEnum.Circle

            Dim i As Integer
            Dim d As Double
            Dim dxMin As Double, dxMax As Double, dyMin As Double, dyMax As Double

            ' Extra elements in the longer array are ignored. A single point forces a Circle
            ' marker if none is set, because no line can be drawn through one point.
            For i = 0 To n

                d = valuesX(i)
                ' Validation stops at the first bad value. SetError leaves the earlier data arrays
                ' unchanged and the layout invalid.
                If Double.IsInfinity(d) Then
                    SetError(Me, "Infinite x-value at index " & i.ToString & ".")
                    Exit Sub
                ElseIf Double.IsNaN(d) Then
                    SetError(Me, "NaN x-value at index " & i.ToString & ".")
                    Exit Sub
                End If
                d = valuesY(i)
                If Double.IsInfinity(d) Then
                    SetError(Me, "Infinite y-value at index " & i.ToString & ".")
                    Exit Sub
                ElseIf Double.IsNaN(d) Then
                    SetError(Me, "NaN y-value at index " & i.ToString & ".")
                    Exit Sub
                End If

                ' Index 0 seeds the running min and max so values of any sign give the right
                ' bounds.
                If i = 0 Then
                    dxMin = valuesX(0) : dxMax = dxMin
                    dyMin = valuesY(0) : dyMax = dyMin
                Else
                    If dxMin > valuesX(i) Then dxMin = valuesX(i)
                    If dxMax < valuesX(i) Then dxMax = valuesX(i)
                    If dyMin > valuesY(i) Then dyMin = valuesY(i)
                    If dyMax < valuesY(i) Then dyMax = valuesY(i)
                End If
            Next

            ' set  bounds area
            lBoundingBox.SetValues(dxMin, dyMin, dxMax - dxMin, dyMax - dyMin)

            ' internal points representation
            ' set the internal values equal to the derived values depending on axis type
            ReDim valuesInternalX(n) : ReDim valuesInternalY(n)
            ' Copying makes the internal arrays independent of the caller's arrays, so changing
            ' them later has no effect.
            Array.Copy(valuesX, valuesInternalX, n + 1) : Array.Copy(valuesY, valuesInternalY, n + 1)

            ' lValuesX shares the internal array until Layout replaces it with the thinned list.
            lValuesX = valuesInternalX : lValuesY = valuesInternalY

            ' The constructor's "Not initialized" error is cleared only on the first successful
            ' call. An error set by a later call stays until ClearError is called.
            If Me.isDataInit = False Then
                Series.ClearError(Me)
                Me.isDataInit = True
            End If
            ' Changed invalidates the chart layout only when the series is already in the chart's
            ' collection.
            OnChanged(New ObjectChangedEventArgs(Me, "Points"))
        End Sub

        ''' <summary>
        ''' Sets the data points for the series to the specified array of x date values and y-values array
        ''' </summary>
        ''' <param name="datesX">Array of x values for each y-value.  Dates must be unique, ordered sequentially and without 
        ''' equal values (such as repeats in the case of a daily resolution from a time series), but need not be equally spaced.</param>
        ''' <param name="valuesY">Array of y-values for the date items. length and index must match, i.e. the y-value at
        ''' index k corresponds to the k-th item in the valuesY array.
        ''' </param>
        ''' <remarks>The equivilent value type of the date array is used for numerical algorithms.</remarks>
        Public Overridable Sub SetPoints(ByVal datesX() As Date, ByVal valuesY() As Double)

            ' invalidate current layout
            lIsValidLayout = False

            ' set types
            lCategoriesX = Nothing : lCategoriesY = Nothing

            lValueTypesX = ValueTypeEnum.Date : lValueTypesY = ValueTypeEnum.Numeric

            ' use the smaller size when original arrays do not conform
            Dim n As Integer = Math.Min(datesX.Length, valuesY.Length) - 1

            ' a single point is always set to a marker only
            If n = 0 AndAlso Me.lMarkerStyle = MarkerStyleEnum.None Then Me.lMarkerStyle = MarkerStyleEnum.Circle

            ' The arrays are sized before the loop because x values are converted and stored as
            ' the loop goes.
            ReDim valuesInternalX(n) : ReDim valuesInternalY(n)
            Dim i As Integer
            Dim d As Double
            Dim dxMin As Double, dxMax As Double, dyMin As Double, dyMax As Double


            For i = 0 To n

                ' ToFileTime converts local time to UTC ticks of 100 ns and throws for dates
                ' before 1601. Ticks near 1.3e17 are above 2^53, about 9.0e15, so the Double holds
                ' them to within about 16 ticks, which is 1.6 µs.
                d = datesX(i).ToFileTime
                If Double.IsInfinity(d) Then
                    SetError(Me, "Infinite x-value at index " & i.ToString & ".")
                    Exit Sub
                ElseIf Double.IsNaN(d) Then
                    SetError(Me, "NaN x-value at index " & i.ToString & ".")
                    Exit Sub
                End If
                ' Values already stored stay in valuesInternalX if a later element fails
                ' validation.
                valuesInternalX(i) = d
                d = valuesY(i)

                If Double.IsInfinity(d) Then
                    SetError(Me, "Infinite y-value at index " & i.ToString & ".")
                    Exit Sub
                ElseIf Double.IsNaN(d) Then
                    SetError(Me, "NaN y-value at index " & i.ToString & ".")
                    Exit Sub
                End If
                If i = 0 Then
                    dxMin = valuesInternalX(0) : dxMax = dxMin
                    dyMin = valuesY(0) : dyMax = dyMin
                Else
                    If dxMin > valuesInternalX(i) Then dxMin = valuesInternalX(i)
                    If dxMax < valuesInternalX(i) Then dxMax = valuesInternalX(i)
                    If dyMin > valuesY(i) Then dyMin = valuesY(i)
                    If dyMax < valuesY(i) Then dyMax = valuesY(i)
                End If
            Next

            ' set  bounds area
            lBoundingBox.SetValues(dxMin, dyMin, dxMax - dxMin, dyMax - dyMin)


            ' internal points representation
            ' set the internal values equal to the derived values depending on axis type
            Array.Copy(valuesY, valuesInternalY, n + 1)

            ' Both value arrays are the same objects as the internal arrays until Layout.
            lValuesX = valuesInternalX
            lValuesY = valuesInternalY

            ' As in the numeric overload, only the first successful call clears the initial error.
            If Me.isDataInit = False Then
                ClearError(Me)
                Me.isDataInit = True
            End If
            OnChanged(New ObjectChangedEventArgs(Me, "Points"))

        End Sub

        ''' <summary>
        ''' Sets the data points for the series to the specified array of x text values and y-values array
        ''' </summary>
        ''' <param name="categoriesX">Array of x-values.</param>
        ''' <param name="valuesY">Array of y-values.</param>
        ''' <remarks>Do not modify the categoriesX array before calling since the
        ''' points() must maintain the current category order for the points.
        ''' </remarks>
        Public Overridable Sub SetPoints(ByVal categoriesX() As String, ByVal valuesY() As Double)

            ' invalidate current layout
            lIsValidLayout = False

            ' set types
            lCategoriesY = Nothing

            ' valuesInternalX stays all zeros until SetValuesForCategories fills in the category
            ' positions.
            lValueTypesX = ValueTypeEnum.Category : lValueTypesY = ValueTypeEnum.Numeric

            ' use the smaller size when original arrays do not conform
            Dim n As Integer = Math.Min(categoriesX.Length, valuesY.Length) - 1
            ' a single point is always set to a marker only
            If n = 0 AndAlso Me.lMarkerStyle = MarkerStyleEnum.None Then Me.lMarkerStyle = MarkerStyleEnum.Circle

            Dim i As Integer
            Dim d As Double
            Dim dyMin As Double
            Dim dyMax As Double

            ' Blank categories are rejected because a category is looked up by its label.
            For i = 0 To n
                If categoriesX(i) = "" Then SetError(Me, "Blank category x-value at index " & i.ToString & ".") : Exit Sub
                d = valuesY(i)
                If Double.IsInfinity(d) Then SetError(Me, "Infinite y-value at index " & i.ToString & ".") : Exit Sub
                If Double.IsNaN(d) Then SetError(Me, "NaN y-value at index " & i.ToString & ".") : Exit Sub
                If i = 0 OrElse dyMin > valuesY(i) Then dyMin = valuesY(i)
                If i = 0 OrElse dyMax < valuesY(i) Then dyMax = valuesY(i)
            Next

            ' set  bounds area
            lBoundingBox.SetValues(0, dyMin, 0, dyMax - dyMin)

            ' Labels and values stay aligned by index, so label i belongs to y value i.
            ReDim lCategoriesX(n) ' assign labels
            ' The y values get their own array here, separate from the caller's.
            ReDim valuesInternalX(n) : ReDim valuesInternalY(n) ' assign numeric values

            Array.Copy(categoriesX, lCategoriesX, n + 1)

            ' initialize the values array
            Array.Copy(valuesY, valuesInternalY, n + 1)

            ' lValuesX shares valuesInternalX, so the category positions set later show up here
            ' too.
            lValuesX = valuesInternalX : lValuesY = valuesInternalY

            ' this is only valid if the series is part of a chart
            If lChart.SeriesCollection.Contains(Me) Then lChart.AxisX.AddCategories(categoriesX)

            If Me.isDataInit = False Then
                ClearError(Me)
                Me.isDataInit = True
            End If
            OnChanged(New ObjectChangedEventArgs(Me, "Points"))

        End Sub

        ''' <summary>
        ''' Sets the data points for the series to the specified array of x-date values and y category strings array
        ''' </summary>
        ''' <param name="valuesX">Array of values for each x-value</param>
        ''' <param name="categoriesY">Array of strings to use as category values for the corresponding valuesX</param>
        ''' <remarks>Do not modify the categoriesY array before calling since the
        ''' points() must maintain the current category order for the points.
        ''' </remarks>
        Public Overridable Sub SetPoints(ByVal valuesX() As Double, ByVal categoriesY() As String)

            ' invalidate current layout
            lIsValidLayout = False

            ' set types
            lCategoriesX = Nothing

            lValueTypesX = ValueTypeEnum.Numeric : lValueTypesY = ValueTypeEnum.Category

            ' use the smaller size when original arrays do not conform
            Dim n As Integer = Math.Min(valuesX.Length, categoriesY.Length) - 1

            ' a single point is always set to a marker only
            If n = 0 AndAlso Me.lMarkerStyle = MarkerStyleEnum.None Then Me.lMarkerStyle = MarkerStyleEnum.Circle

            Dim i As Integer
            Dim d As Double
            Dim dxMin As Double
            Dim dxMax As Double

            For i = 0 To n
                d = valuesX(i)
                If Double.IsInfinity(d) Then SetError(Me, "Infinite x-value at index " & i.ToString & ".") : Exit Sub
                If Double.IsNaN(d) Then SetError(Me, "NaN x-value at index " & i.ToString & ".") : Exit Sub
                If categoriesY(i) = "" Then SetError(Me, "Blank category y-value at index " & i.ToString & ".") : Exit Sub
                If i = 0 OrElse dxMin > valuesX(i) Then dxMin = valuesX(i)
                If i = 0 OrElse dxMax < valuesX(i) Then dxMax = valuesX(i)
            Next

            ' set  bounds area
            lBoundingBox.SetValues(dxMin, 0, dxMax - dxMin, 0)

            ' Category labels are kept in their original order; later lookups rely on that order.
            ReDim lCategoriesY(n) ' assign labels
            ReDim valuesInternalX(n) : ReDim valuesInternalY(n) ' assign numeric values

            Array.Copy(valuesX, valuesInternalX, n + 1)
            Array.Copy(categoriesY, lCategoriesY, n + 1)

            lValuesX = valuesInternalX : lValuesY = valuesInternalY

            ' this is only valid if the series is part of a chart
            If lChart.SeriesCollection.Contains(Me) Then lChart.AxisY.AddCategories(categoriesY)

            If Me.isDataInit = False Then
                ClearError(Me)
                Me.isDataInit = True
            End If
            OnChanged(New ObjectChangedEventArgs(Me, "Points"))

        End Sub

        ''' <summary>
        ''' Sets the data points for the series to the specified array of x category strings
        ''' and corresponding list of y category strings
        ''' </summary>
        ''' <param name="categoriesX">Array of string categories for each x-value</param>
        ''' <param name="categoriesY">Array of string categories for each corresponding y-value.</param>
        ''' <remarks>Do not modify the categoriesX or categoriesY arrays before calling since the
        ''' points() must maintain the current category order for the points.
        ''' </remarks>
        Public Overridable Sub SetPoints(ByVal categoriesX() As String, ByVal categoriesY() As String)

            ' invalidate current layout
            lIsValidLayout = False

            ' The old category arrays are replaced only after every label passes validation.
            lValueTypesX = ValueTypeEnum.Category : lValueTypesY = ValueTypeEnum.Category

            ' use the smaller size when original arrays do not conform
            Dim n As Integer = Math.Min(categoriesX.Length, categoriesY.Length) - 1

            Dim i As Integer

            ' Both labels are checked at each index before any state changes, apart from the value
            ' types set above.
            For i = 0 To n
                If categoriesX(i) = "" Then SetError(Me, "Blank category x-value at index " & i.ToString & ".") : Exit Sub
                If categoriesY(i) = "" Then SetError(Me, "Blank category y-value at index " & i.ToString & ".") : Exit Sub
            Next

            ' a single point is always set to a marker only
            If n = 0 AndAlso Me.lMarkerStyle = MarkerStyleEnum.None Then Me.lMarkerStyle = MarkerStyleEnum.Circle

            ' Both category arrays are sized to the shorter input, so each x label pairs with a y
            ' label.
            ReDim lCategoriesX(n) : ReDim lCategoriesY(n) ' set categories
            ReDim valuesInternalX(n) : ReDim valuesInternalY(n) ' assign numerical arrays.

            Array.Copy(categoriesX, lCategoriesX, n + 1)
            Array.Copy(categoriesY, lCategoriesY, n + 1)

            lValuesX = valuesInternalX : lValuesY = valuesInternalY

            ' Pure category data has no numeric extent, so the bounding box is empty.
            lBoundingBox.SetValues(0, 0, 0, 0)

            ' this is only valid if the series is part of a chart
            If lChart.SeriesCollection.Contains(Me) Then lChart.AxisX.AddCategories(categoriesX)
            ' Each axis gets its categories only while this series is part of the chart.
            If lChart.SeriesCollection.Contains(Me) Then lChart.AxisY.AddCategories(categoriesY)

            If Me.isDataInit = False Then
                ClearError(Me)
                Me.isDataInit = True
            End If
            OnChanged(New ObjectChangedEventArgs(Me, "Points"))
        End Sub

        ''' <summary>
        ''' Sets the data points for the series from the specified dictionary values array
        ''' </summary>
        ''' <param name="values">Dictionary containing value keyed by categories to be
        ''' inset into the series values.</param>
        ''' <param name="asXValues">True to reset x values, false to reset y values</param>
        Friend Sub SetValuesForCategories(ByVal values As Dictionary(Of String, Double), ByVal asXValues As Boolean)

            ' Each category label maps to its numeric axis position. A label missing from values
            ' throws KeyNotFoundException.
            If asXValues Then

                Dim i As Integer

                For i = 0 To valuesInternalX.Length - 1
                    ' Duplicate labels map to the same position, so repeated categories plot at
                    ' one place on the axis.
                    valuesInternalX(i) = values(lCategoriesX(i))
                Next
            Else
                Dim i As Integer

                For i = 0 To valuesInternalY.Length - 1
                    valuesInternalY(i) = values(lCategoriesY(i))
                Next
            End If

        End Sub

        ''' <summary>
        ''' Returns the string that represents the current object.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' ToString returns the name, which is what lists and editors show for the series.
            Return Name
        End Function

#End Region

#Region "Enumerations"

        ''' <summary>
        ''' Defines the possible frequency types used to decide if markers are placed on the line
        ''' </summary>
        Public Enum MarkerFrequencyTypeEnum
            ''' <summary>
            ''' The markers are placed a fixed number (frequency) of items apart, starting with the
            ''' first point.
            ''' </summary>
            EvenlySpaced

            ''' <summary>
            ''' Markers are placed at extrema positions (slope zero points)
            ''' </summary>
            Extrema

            ''' <summary>
            ''' The location of the maximum value of absolute X values
            ''' </summary>
            MaxAbsX

            ''' <summary>
            ''' The location of the maximum value of absolute Y values
            ''' </summary>
            MaxAbsY

            ''' <summary>
            ''' The location of the maximum value of X values
            ''' </summary>
            MaxX

            ''' <summary>
            ''' The location of the maximum value of Y values
            ''' </summary>
            MaxY

            ''' <summary>
            ''' The location of the minimum value of X values
            ''' </summary>
            MinX

            ''' <summary>
            ''' The location of the minimum value of Y values
            ''' </summary>
            MinY

            ''' <summary>
            ''' The marker is placed on the first point line
            ''' </summary>
            FirstPoint

            ''' <summary>
            ''' The marker is placed on the last point of the line
            ''' </summary>
            LastPoint

            ' The marker at location of local and absolute minimum or maximum value
            Maxima
        End Enum

        ''' <summary>
        ''' Defines the possible marker styles used on a plot
        ''' </summary>
        ''' <remarks>The center CS coordinate for the points is always at the x, y value when drawing a marker.</remarks>
        Public Enum MarkerStyleEnum
            ''' <summary>
            ''' No marker drawn
            ''' </summary>
            None

            ''' <summary>
            ''' A filled square
            ''' </summary>
            Square

            ''' <summary>
            ''' A filled circle
            ''' </summary>
            Circle

            ''' <summary>
            ''' A filled square rotated by 45 degrees
            ''' </summary>
            Diamond

            ''' <summary>
            ''' A filled triangle
            ''' </summary>
            Triangle

            ''' <summary>
            ''' Draws a pair of lines intersecting in an 'X' shape
            ''' </summary>
            X = 20

            ''' <summary>
            ''' Draws an orthogonal pair of lines intersecting in a '+' shape
            ''' </summary>
            Plus

            ''' <summary>
            ''' A short horizontal line
            ''' </summary>
            Minus
        End Enum

        ''' <summary>
        ''' Defines the possible plot types
        ''' </summary>
        Public Enum PlotSpecialEnum As Integer
            ''' <summary>Normal line segments</summary>
            None

            ''' <summary>A vertical line at each point extended to the x axis</summary>
            HistogramX

            ''' <summary>A horizontal line at each point extended to the y axis.</summary>
            HistogramY

            ''' <summary>Horizontal line from previous point to current x value, followed by
            ''' vertical line to new point</summary>
            StepX

            ''' <summary>Vertical line from previous point to current y value, followed by
            ''' Horizontal line to new point</summary>
            StepY

        End Enum

#End Region

    End Class

End Namespace
