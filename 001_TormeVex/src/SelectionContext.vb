' Captures the geometry of a selection as a fixed value for the selection query: a selector kind
' plus a box, one or two points, a crossing flag and a pick radius. The constructor is private, so
' only the shared factory methods fill the fields. Factories either build from raw geometry,
' convert a live sSelector, or re-express an existing context in a transform's local coordinates.
' Points and boxes are cloned or transformed into new objects, so later edits to the source
' selector don't alter a context already handed out.
Imports MainClassLibrary
Public Class SelectionContext
    ' describes geometric properties of a selection (for idGetSelection function).

    Public Enum SelectorTypeEnum
        Unknown = 0
        Line = 2
        Point = 3
        Box = 4
        All = 5
        Previous = 6
    End Enum

    ''' <summary>
    ''' Created on first read of NullSelectionContext and then shared; its type is Unknown and every
    ''' geometry field keeps its default.
    ''' </summary>
    Private Shared lNullSelectionContext As SelectionContext

    ''' <summary>
    ''' Only Box contexts set lBox, only Line sets lPoint1 and only Point sets lPickPointRadius;
    ''' fields a kind doesn't use stay at their defaults.
    ''' </summary>
    Private lBox As IBox
    Private lCrossing As Boolean
    Private lPoint0 As Vector2d
    Private lPoint1 As Vector2d
    Private lPickPointRadius As Double
    Private lSelectorType As SelectorTypeEnum


    Public ReadOnly Property Box As IBox
        Get
            Return lBox
        End Get
    End Property

    Public ReadOnly Property Crossing As Boolean
        Get
            Return lCrossing
        End Get
    End Property

    Public ReadOnly Property PickPointRadius As Double
        Get
            Return lPickPointRadius
        End Get
    End Property

    Public ReadOnly Property Point0 As Vector2d
        Get
            Return lPoint0
        End Get
    End Property

    Public ReadOnly Property Point1 As Vector2d
        Get
            Return lPoint1
        End Get
    End Property

    Public ReadOnly Property SelectorType As SelectorTypeEnum
        Get
            Return lSelectorType
        End Get
    End Property

    Public Shared Function GetNewCrossingLineSelectionContext(
            ByVal point0 As Vector2d,
            ByVal point1 As Vector2d) As SelectionContext

        Dim output As New SelectionContext

        output.lSelectorType = SelectorTypeEnum.Line
        ' Every factory that builds a Line context sets Crossing to True.
        output.lCrossing = True

        output.lPoint0 = point0.Clone
        output.lPoint1 = point1.Clone

        Return output
    End Function

    Public Shared Function GetNewPickPointSelectionContext(
            ByVal point As Vector2d,
            ByVal radius As Double) As SelectionContext

        Dim output As New SelectionContext

        output.lSelectorType = SelectorTypeEnum.Point
        output.lPoint0 = point.Clone
        output.lPickPointRadius = radius

        Return output
    End Function

    Public Shared Function GetNewSelectionContext(ByVal s As sSelector) As SelectionContext
        ' selector can be one of:
        Dim window As sWindowBox
        Dim crossingLine As sCrossingLine
        Dim pickPoint As sPickPoint

        Dim output As New SelectionContext

        ' Only Box, Line and Point selectors are converted; any other selector type returns a
        ' context left as Unknown with no geometry. The DirectCast in each branch throws if the
        ' object's runtime class doesn't match the type it reports.
        Select Case s.SelectorType
            Case TormeVex.SelectorTypeEnum.Box
                        window = DirectCast(s, sWindowBox)
                        output.lSelectorType = SelectorTypeEnum.Box
                        ' window.Crossing is computed from the corner points each time it is read,
                        ' so its value at this moment is frozen into the context.
                        output.lCrossing = window.Crossing
                        output.lBox = window.Box.Clone
            Case TormeVex.SelectorTypeEnum.Line
                        crossingLine = DirectCast(s, sCrossingLine)
                        output.lSelectorType = SelectorTypeEnum.Line
                        output.lCrossing = True
                        output.lPoint0 = crossingLine.Point0.Clone
                        output.lPoint1 = crossingLine.Point1.Clone
            Case TormeVex.SelectorTypeEnum.Point
                        pickPoint = DirectCast(s, sPickPoint)
                        output.lSelectorType = SelectorTypeEnum.Point
                        ' PointWCS and RadiusWCS are world-coordinate values, so a context built
                        ' here starts in WCS.
                        output.lPoint0 = pickPoint.PointWCS.Clone
                        output.lPickPointRadius = pickPoint.RadiusWCS
        End Select

        Return output
    End Function

    Public Shared Function GetNewSelectAllSelectionContext() As SelectionContext
        Dim output As New SelectionContext

        output.lSelectorType = SelectorTypeEnum.All

        Return output
    End Function

    Public Shared Function GetNewSelectPreviousSelectionContext() As SelectionContext
        Dim output As New SelectionContext

        output.lSelectorType = SelectorTypeEnum.Previous

        Return output
    End Function

    Public Shared Function GetNewWindowSelectionContext(ByVal box As IBox,
                                             ByVal crossing As Boolean) As SelectionContext
        ' for sWindowBox instance, specify box as box parameter and
        ' crossing as base class's Crossing parameter:

        Dim output As New SelectionContext

        output.lSelectorType = SelectorTypeEnum.Box
        output.lCrossing = crossing
        ' The clone keeps later edits to the caller's box from reaching this context.
        output.lBox = box.Clone

        Return output
    End Function

    Public Shared Function GetTransformedToLocal(ByVal sc0 As SelectionContext,
                                 ByVal t As TransformProvider) As SelectionContext
        ' returns a selection context is same shape, but transformed to the coordinate
        ' system of transform t.  Transform t is usually that of a block or Xref reference,
        ' and selection context is usually in WCS to begin with.
        ' For pick point, radius is transformed by first point; shape remains circular.

        Dim output As New SelectionContext

        ' All, Previous and Unknown contexts are not carried over: the result for them is Unknown.
        ' The Point branch reads sc0's private fields directly; Box and Line read the public
        ' properties, which return the same fields.
        Select Case sc0.SelectorType
            Case SelectorTypeEnum.Box
                        output.lSelectorType = SelectorTypeEnum.Box
                        output.lCrossing = sc0.Crossing
                        ' The crossing flag is copied as is rather than recomputed from the
                        ' transformed box.
                        output.lBox = TransformProvider.ToLocal(t, sc0.Box)

            Case SelectorTypeEnum.Line
                        output.lSelectorType = SelectorTypeEnum.Line
                        output.lCrossing = True
                        output.lPoint0 = TransformProvider.ToLocal(t, sc0.Point0)
                        output.lPoint1 = TransformProvider.ToLocal(t, sc0.Point1)

            Case SelectorTypeEnum.Point
                        output.lSelectorType = SelectorTypeEnum.Point
                        output.lPoint0 = TransformProvider.ToLocal(t, sc0.lPoint0)
                        output.lPickPointRadius = TransformProvider.ToLocal(t, sc0.lPickPointRadius)

        End Select

        Return output

    End Function

    Public Shared ReadOnly Property NullSelectionContext() As SelectionContext
        Get
            ' The instance is created on the first call and the same one is returned on every
            ' later call.
            If lNullSelectionContext Is Nothing Then lNullSelectionContext = New SelectionContext

            Return lNullSelectionContext
        End Get
    End Property

    Private Sub New()
    End Sub

End Class
