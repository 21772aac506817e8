Imports System.Drawing.Drawing2D
Imports MainClassLibrary

''' <summary>
''' Class which stores objects needed to draw eEntity objects in EntityList
''' </summary>
''' <remarks></remarks>
Public Class DrawArgs

    Private lBackgroundColor As Color
    Private lContext As DrawContextEnum
    Private lCustomArgs As Object = Nothing
    Private lEntityList As EntityList
    Private lFillBrush As SolidBrush
    Private lGraphics As Graphics
    Private lGraphicsContext As GraphicsContextEnum
    Private lLayerByBlockProvider As eEntity
    Private lLayerColorOverride As IeLayerColorOverride
    Private lLayerOverride As IeLayerOverride
    Private lLayout As Layout
    Private lLinePen As Pen
    Private lTransformPCS As ITransformPCS
    Private lTransformPCSPenWidth As ITransformPCS
    Private lUseAlternateColors As Boolean
    Private lViewLimit As IBox
    Private lViewTarget As Vector2d

    ''' <summary>
    ''' Draw color
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property BackgroundColor As Color
        Get
            Return lBackgroundColor
        End Get
        Set(value As Color)
            lBackgroundColor = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/Sets DrawContext
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Context As DrawContextEnum
        Get
            Return lContext
        End Get
        Set(value As DrawContextEnum)
            lContext = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets custom arguments which are used to draw eEntity objects. or sharing info for parallel drawings
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CustomArgs As Object
        Get
            Return lCustomArgs
        End Get
        Set(value As Object)
            lCustomArgs = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/Sets EntityList
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EntityList As EntityList
        Get
            Return lEntityList
        End Get
        Set(value As EntityList)
            lEntityList = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/Sets FillBrush
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FillBrush As SolidBrush
        Get
            Return lFillBrush
        End Get
        Set(value As SolidBrush)
            lFillBrush = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/Sets Graphics Object used to draw
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Graphics As Graphics
        Get
            Return lGraphics
        End Get
        Set(value As Graphics)
            lGraphics = value
        End Set
    End Property

    ''' <summary>
    ''' Graphics Context to draw
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GraphicsContext As GraphicsContextEnum
        Get
            Return lGraphicsContext
        End Get
        Set(value As GraphicsContextEnum)
            lGraphicsContext = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/Sets the eEntity to which LayerByBlock's will reference
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LayerByBlockProvider As eEntity
        Get
            Return lLayerByBlockProvider
        End Get
        Set(value As eEntity)
            lLayerByBlockProvider = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/Sets LayerColorOverride
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LayerColorOverride As IeLayerColorOverride
        Get
            Return lLayerColorOverride
        End Get
        Set(value As IeLayerColorOverride)
            lLayerColorOverride = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/Sets LayerOverride
    ''' use this to override layerproperties (interaction with nodes etc)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LayerOverride As IeLayerOverride
        Get
            Return lLayerOverride
        End Get
        Set(value As IeLayerOverride)
            lLayerOverride = value
        End Set
    End Property

    ''' <summary>
    ''' The layout in which this render is done
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Layout As Layout
        Get
            Return lLayout
        End Get
        Set(ByVal value As Layout)
            lLayout = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/Sets LinePen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LinePen As Pen
        Get
            Return lLinePen
        End Get
        Set(value As Pen)
            lLinePen = value
        End Set
    End Property

    ''' <summary>
    ''' LOC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TransformPCS As ITransformPCS
        Get
            Return lTransformPCS
        End Get
        Set(value As ITransformPCS)
            lTransformPCS = value
        End Set
    End Property

    ''' <summary>
    ''' LOC With Penwidth Scale used
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TransformPCSPenWidth As ITransformPCS
        Get
            Return lTransformPCSPenWidth
        End Get
        Set(value As ITransformPCS)
            lTransformPCSPenWidth = value
        End Set
    End Property

    ''' <summary>
    ''' if TRUE  <see cref="eEntity.GetAlternateColor">eEntity.GetAlternateColor</see>
    ''' will be used instead of <see cref="eEntity.GetColor">eEntity.GetColor</see>
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UseAlternateColors As Boolean
        Set(value As Boolean)
            lUseAlternateColors = value
        End Set
        Get
            Return lUseAlternateColors
        End Get
    End Property

    ''' <summary>
    ''' Gets/Sets the viewlimit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ViewLimit As IBox
        Get
            Return lViewLimit
        End Get
        Set(value As IBox)
            lViewLimit = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/Sets the viewtarget
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ViewTarget As Vector2d
        Get
            Return lViewTarget
        End Get
        Set(value As Vector2d)
            lViewTarget = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the mask brush
    ''' </summary>
    ''' <param name="cp">CadPanel</param>
    ''' <param name="args">DrawArgs</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMaskBrush(cp As CadPanel, args As DrawArgs) As SolidBrush
        ' Alpha runs from opaque at MaskTransparency 0 to fully transparent at 100. At 50:
        ' 50/100*255 = 127.5, which CByte rounds to 128. Values outside 0 to 100 make CByte throw
        ' OverflowException.
        Return New SolidBrush(Color.FromArgb(CByte((100 - cp.MaskTransparency) / 100 * 255), args.BackgroundColor))
    End Function

    ''' <summary>
    ''' Gets the mask pen
    ''' </summary>
    ''' <param name="cp">CadPanel</param>
    ''' <param name="args">DrawArgs</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMaskPen(cp As CadPanel, args As DrawArgs) As Pen
        Dim w As Single

        ' A zero-width pen draws one pixel wide in GDI+, so the mask gets a fixed width of 3
        ' instead. LinePen must not be Nothing here.
        If args.LinePen.Width = 0 Then
            w = 3
        Else
            ' The mask is triple width for thin pens and at most 4 wider for thick ones. For
            ' example, width 1 gives 3, width 2 gives 6, and width 3 gives min(9, 7) = 7.
            w = Math.Min(args.lLinePen.Width * 3, args.lLinePen.Width + 4)
        End If

        Return New Pen(Color.FromArgb(CByte((100 - cp.MaskTransparency) / 100 * 255), args.BackgroundColor), w)
    End Function

    Public Sub New(args As DrawArgs)
        ' The copy shares references with the source (entity list, Graphics, transforms,
        ' overrides). FillBrush, LinePen and CustomArgs are not copied and stay Nothing.
        Me.New(args.lEntityList, args.lGraphics, args.lTransformPCS, args.lTransformPCSPenWidth, args.lContext, args.lUseAlternateColors, args.lBackgroundColor)
        ' Assigned after the chained constructor, so the source's Layout replaces any layout taken
        ' from the entity list.
        lLayout = args.lLayout
        lViewLimit = args.lViewLimit
        lViewTarget = args.lViewTarget
        lLayerByBlockProvider = args.lLayerByBlockProvider
        lLayerColorOverride = args.lLayerColorOverride
        lLayerOverride = args.lLayerOverride
        lGraphicsContext = args.lGraphicsContext
    End Sub

    Public Sub New(eLst As EntityList, graphics As Graphics, transformPCS As ITransformPCS, transformPCSPenWidth As ITransformPCS, context As DrawContextEnum, useAlternateColors As Boolean, backColor As Color)
        lEntityList = eLst
        ' eLst must not be Nothing. Layout is set only when the list is a LayoutEntityList and
        ' otherwise stays Nothing.
        If GetType(Layout.LayoutEntityList).IsAssignableFrom(eLst.GetType) Then
            lLayout = CType(eLst, Layout.LayoutEntityList).Layout
        End If

        lContext = context
        lGraphics = graphics
        lTransformPCS = transformPCS
        lTransformPCSPenWidth = transformPCSPenWidth
        lUseAlternateColors = useAlternateColors
        lBackgroundColor = backColor


        ' By default both the vector and the bitmap graphics contexts are enabled.
        lGraphicsContext = GraphicsContextEnum.Vector Or GraphicsContextEnum.Bitmap

    End Sub

    ''' <summary>
    ''' True if selected entities should be draw depending on current draw context
    ''' </summary>
    ''' <param name="e"> IeEntity</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShouldDrawSelected(e As IeEntity) As Boolean
        ' With the Selected flag set, every entity is drawn selected. Without it, only a selected
        ' entity is, and only when the Unselected flag is not set.
        Return (Me.Context And DrawContextEnum.Selected) > 0 OrElse (e.IsSelected AndAlso (Me.Context And DrawContextEnum.Unselected) = 0)
    End Function

End Class
