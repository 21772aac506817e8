' Turns a polyline or spline entity, held in lineEntity, into an annotation leader whose first
' point carries the arrow and whose last point anchors optional wrapped text. Point-list calls go
' to the wrapped line, and each change that can move the last point ends in SetTextControlPoints.
' That method rebuilds the control, landing and leader vectors, attaches their validation handlers
' and recreates the grips. SyncControlPoints then puts the control and landing points on the side
' of the anchor away from the leader and sets Alignment, which sets flip and the text angle. The
' validating handlers keep dragged points on the text axis and feed width and landing length back
' to cLeader.CalculateLayoutBox, and Open and OnClosing open and close the wrapped line together
' with the leader.
Imports MainClassLibrary
Imports MainClassLibrary.Vector2d

Partial Public Class eLeader


    Inherits eEntity
    Implements IeSpaceable, IeAngle
    Implements IeAnnotation
    Implements IeFencePointList


#Region "Member Variables"

    Private lArrowStyle As ArrowStyleEnum = ArrowStyleEnum.TriangleClosedFilled
    ''' <summary>
    ''' Stored as edited; the scale used for drawing comes from AnnotationStyle.GetArrowScale, which
    ''' also takes annotation scale times meta scale.
    ''' </summary>
    Private lArrowScale As Double = 1 ' default
    ''' <summary>
    ''' Init, the LineStyle setter and cLeader.Assign each create this as an ePolyline or eSpline
    ''' matching lLineStyle; Thickness and the arc-data methods cast it on that pairing.
    ''' </summary>
    Protected lineEntity As IeFencePointList ' must be a line entity
    Private lLineStyle As LineStyleEnum = LineStyleEnum.Polyline
    ''' <summary>
    ''' When True, DrawClassSpecific first draws the line and arrow with the mask pen and brush,
    ''' then the text, then the line again with the normal pen.
    ''' </summary>
    Private lMask As Boolean = True

    ''' 
    ''' the first point of the leader line points
    ''' 
    Private lPoint0 As MainClassLibrary.Vector2d

    ''' <summary>
    ''' True only while a file is read, so the reflective TextAngle assignment does not move control
    ''' points before their stored values arrive.
    ''' </summary>
    Private suppressSyncControlPoints As Boolean

    Protected lAlignment As Alignment
    ''' <summary>
    ''' +1 for left or center alignment and -1 for right. It multiplies projections onto lUnitVector
    ''' so the width and landing checks test a positive length on either side, and it adds PI to the
    ''' angle in ControlAngle and SyncControlPoints.
    ''' </summary>
    Private flip As Integer = 1 ' used for EditAnnotation
    Private lHasLanding As Boolean = True
    ''' <summary>
    ''' Set by UpdateTextInternal when an &lt;x&gt; or &lt;y&gt; tag was replaced; then
    ''' Point0_Validated and PostTransform re-expand the text so the coordinates shown follow the
    ''' first point.
    ''' </summary>
    Private hasTag As Boolean

    Private lHasText As Boolean = True

    Private lIsEditing As Boolean '  DrawClassSpecific does not draw text when True 

    ''' <summary>
    ''' Init sets this to 0.8 times the font size (size 2.5 gives 2.0). Annotation-scale changes and
    ''' matrix transforms rescale it, and dragging the landing point or reading a file measures it
    ''' again.
    ''' </summary>
    Private lLandingLength As Double ' length of the landing line
    ''' <summary>
    ''' lLayoutBox is TextWidth wide, while lLayoutBoxFitted takes the width the renderer actually
    ''' laid out. Both come from CalculateLayoutBox, and the fitted one feeds the bounding box,
    ''' spacing and TextLeader_Validating.
    ''' </summary>
    Protected lLayoutBox As New MainClassLibrary.BoxRotated ' box around text
    Protected lLayoutBoxFitted As New MainClassLibrary.BoxRotated ' box around text
    Private lMetaScale As Double = 1

    ''' <summary>
    ''' One rotated box per laid-out text row, rebuilt by CalculateLayoutBox and used by the Selects
    ''' overloads for hit tests on the text.
    ''' </summary>
    Protected lSubBoxes As MainClassLibrary.BoxRotated() ' text is composed of lines and each line has a box
    Protected lText As String = ""
    Private lTextAnchor As Vector2d ' same as the last point in the leader line points. This is for display purposes.
    Private lTextAngle As Double ' angle of text in radians
    Private lTextControl As Vector2d ' control the length of the text
    Private lTextLanding As Vector2d ' control the length of the short segment that connects the leader line end point with the text  

    ''' <summary>
    ''' Set from Points(1, True) in SetTextControlPoints. SyncControlPoints projects it onto the
    ''' text direction to choose a side, and its validation moves the text across when the leader
    ''' would cross it.
    ''' </summary>
    Private lTextLeader As Vector2d
    Protected lTextRenderer As New MainClassLibrary.TextRenderer ' one object for rendering text instead of a new one for each drawing 
    Protected lTextStyle As TextStyle
    ''' <summary>
    ''' Set only by the TextAngle setter and by Assign; the validating handlers project dragged
    ''' points onto it.
    ''' </summary>
    Private lUnitVector As Vector2d = New MainClassLibrary.Vector2d(1, 0) ' unit vector in the direction of the lTextAnchor to lTextControl
    Protected lTextWidth As Double

    ''' <summary>
    ''' Shared by every leader and loaded into the renderer by Init; the DefaultText setter ignores
    ''' empty values.
    ''' </summary>
    Private Shared lDefaultText As String = "(enter text)"

#End Region ' " Member Variables "

#Region "Properties"

    ' for editing only, no other purposes -  multiply this property by the annoScale and metaScale to get ArrowScale used in CalculateBoundingBox and Draw
    <NumericValidationAttributes(UseRangeEnum.Both, 0.1, 3, False)>
    Public Property ArrowScale() As Double
        Get
            Return lArrowScale
        End Get
        Set(ByVal Value As Double)
            ' Like the other editing setters, this throws unless the entity is open, so callers
            ' must Open it first.
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lArrowScale = Value
        End Set
    End Property


    Public Property ArrowStyle() As ArrowStyleEnum
        Get
            Return lArrowStyle
        End Get
        Set(ByVal Value As ArrowStyleEnum)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lArrowStyle = Value
        End Set
    End Property

    Public Shadows ReadOnly Property EntityClass As cLeader
        Get
            ' Narrows the inherited class object to cLeader so that CalculateLayoutBox and the
            ' other leader members can be reached.
            Return DirectCast(MyBase.EntityClass, cLeader)
        End Get
    End Property

    Public Overrides Property EntityUIState() As EntityUIState
        Get
            Return MyBase.EntityUIState
        End Get
        Set(ByVal value As EntityUIState)
            MyBase.EntityUIState = value
            ' The wrapped line is drawn through its own class, so it gets the same UI state as the
            ' leader.
            lineEntity.EntityUIState = Me.EntityUIState
        End Set
    End Property


    Public ReadOnly Property FencePointCount As Integer Implements IeFencePointList.FencePointCount
        Get
            Return lineEntity.FencePointCount
        End Get
    End Property

    Public ReadOnly Property FencePoints As ReadOnlyList(Of Vector2d) Implements IeFencePointList.FencePoints
        Get
            Return lineEntity.FencePoints
        End Get
    End Property

    Public Overrides Property Layer() As Layer
        Get
            Return MyBase.Layer
        End Get

        Set(ByVal Value As Layer)

            MyBase.Layer = Value
            ' Keeps the wrapped line on the leader's layer, as Init, LineStyle and Assign do when
            ' they create it.
            lineEntity.Layer = Me.Layer
        End Set
    End Property

    Public Property LineStyle As LineStyleEnum
        Get
            Return lLineStyle
        End Get

        Set(value As LineStyleEnum)

            If Not IsOpen Then Throw New Exception("Not open for editing.")
            ' Returning early when the style is unchanged avoids throwing away the wrapped line
            ' and its grips.
            If lLineStyle = value Then Exit Property

            ' The points are captured before the swap because the replacement line entity starts
            ' empty.
            Dim pnts As ReadOnlyList(Of Vector2d) = lineEntity.Points

            lLineStyle = value

            If LineStyle = LineStyleEnum.Polyline Then
                lineEntity = New ePolyline(Me.CadPanel.CurrentEntityList)
            Else
                lineEntity = New eSpline(Me.CadPanel.CurrentEntityList)
            End If

            ' The new line is opened, as the leader is open here, and left open so that OnClosing
            ' closes it along with the leader.
            lineEntity.Open()

            lineEntity.Layer = Me.Layer
            lineEntity.EntityUIState = Me.EntityUIState

            lineEntity.AddPointRange(pnts)

            ' Grips are recreated because the old ones belonged to the discarded line entity.
            CreateGrips()

        End Set

    End Property


    Public Property Mask() As Boolean Implements IeAnnotation.Mask
        Get
            Return lMask
        End Get
        Set(ByVal Value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lMask = Value
        End Set
    End Property

    ' the first point of the line points
    Public ReadOnly Property Point0() As Vector2d ' for display purposes
        Get
            Return lPoint0
        End Get

    End Property

    Public ReadOnly Property PointCount() As Integer Implements IeFencePointList.PointCount
        Get
            Return lineEntity.PointCount
        End Get

    End Property

    Public ReadOnly Property Points() As ReadOnlyList(Of Vector2d) Implements IeFencePointList.Points
        Get
            Return lineEntity.Points
        End Get

    End Property

#Region "Properties - from IeAnnotation interface"

    Public Overridable Property RenderMode() As MainClassLibrary.TextRenderer.RenderModeEnum
        Get
            Return lTextRenderer.RenderMode
        End Get

        Set(value As MainClassLibrary.TextRenderer.RenderModeEnum)
            If Not Me.IsOpen Then Throw New System.Exception("Not open for editing.")
            If lTextRenderer.RenderMode = value Then Return
            lTextRenderer.RenderMode = value

            ' Render mode changes the text metrics, so the layout box is recomputed and this
            ' entity is invalidated for redraw.
            Me.EntityClass.CalculateLayoutBox(Me)

            Me.EntityList.Invalidate(Me)

        End Set

    End Property

#End Region ' "Properties - from IeAnnotation interface" 

    <NumericValidationAttributes(UseRangeEnum.Minimum, 0, 1),
    UnitsProviderAttribute("CadPanel", 2)> Public Property Thickness() As Double

        Get
            ' Thickness lives on the wrapped line; the cast is chosen from lLineStyle, which has
            ' to match the concrete type of lineEntity.
            If lLineStyle = LineStyleEnum.Polyline Then
                Return DirectCast(lineEntity, ePolyline).Thickness
            Else
                Return DirectCast(lineEntity, eSpline).Thickness
            End If

        End Get

        Set(value As Double)
            If lLineStyle = LineStyleEnum.Polyline Then
                DirectCast(lineEntity, ePolyline).Thickness = value
            Else
                DirectCast(lineEntity, eSpline).Thickness = value
            End If
        End Set

    End Property

#Region "Properties - Text"

    Public Property Alignment As MainClassLibrary.Alignment
        Get
            Return lAlignment
        End Get
        Private Set(value As MainClassLibrary.Alignment)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            If value = lAlignment Then Exit Property

            lAlignment = value

            ' Center and Left both give flip = 1; only Right gives -1.
            Select Case lAlignment.H
                Case HorizontalAlignmentEnum.Center
                    flip = 1
                Case HorizontalAlignmentEnum.Left
                    flip = 1
                Case HorizontalAlignmentEnum.Right
                    flip = -1
            End Select

            ' The angle is recomputed from the control direction. A right-aligned leader with the
            ' control at anchor + (-3, 0) gets Angle((3, 0)) = 0 instead of PI.
            lTextAngle = Vector2d.Angle(CDbl(flip) * (lTextControl - lTextAnchor))
        End Set
    End Property

    <UnitsAttribute("rad")>
    Public Property ControlAngle As Double
        Get
            ' The direction from anchor to control point: the text angle itself, or turned by PI
            ' for right-aligned text. GetAngle passes it to the linear grips.
            If flip = 1 Then Return lTextAngle
            Return lTextAngle + Math.PI
        End Get
        Set(value As Double)
        End Set
    End Property

    Public Shared Property DefaultText As String
        Get
            Return lDefaultText
        End Get
        Set(value As String)
            ' An empty value is ignored, so the previous default is kept.
            If value <> "" Then lDefaultText = value
        End Set
    End Property

    Public Property HasLanding As Boolean
        Get
            Return lHasLanding
        End Get
        Set(value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lHasLanding = value
            ' Landing and text presence decide which control vectors and grips exist, so both are
            ' rebuilt.
            SetTextControlPoints()
        End Set
    End Property

    Public Overridable Property HasText As Boolean
        Get
            ' Text needs a segment to hang from: with zero or one point this is False even when
            ' lHasText is True.
            If Not lHasText OrElse PointCount <= 1 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lHasText = value
            SetTextControlPoints()
        End Set
    End Property

    Public ReadOnly Property HorizontalAlignment As HorizontalAlignmentEnum Implements IeAnnotation.HorizontalAlignment
        Get
            Return lAlignment.H
        End Get
    End Property

    Public Property IsEditing As Boolean Implements IeAnnotation.IsEditing
        Get
            Return lIsEditing
        End Get
        Friend Set(value As Boolean)
            lIsEditing = value
        End Set
    End Property

    Public ReadOnly Property IsSpaceable As Boolean Implements IeSpaceable.IsSpaceable
        Get
            ' Only leaders that currently show text take part in spacing.
            Return HasText
        End Get
    End Property

    Public ReadOnly Property IsWidthVariable As Boolean Implements IeAnnotation.IsWidthVariable
        Get
            Return True
        End Get
    End Property

    <UnitsProviderAttribute("CadPanel", 2)>
    Public ReadOnly Property LandingLength As Double
        Get
            Return lLandingLength
        End Get
    End Property

    Public ReadOnly Property LayoutBox As BoxRotated Implements IeAnnotation.LayoutBox
        Get
            Return lLayoutBox
        End Get
    End Property

    Public ReadOnly Property LayoutBoxFitted As BoxRotated Implements IeAnnotation.LayoutBoxFitted, IeSpaceable.LayoutBoxFitted
        Get
            Return lLayoutBoxFitted
        End Get
    End Property

    Public Property MetaScale As Double Implements IeAnnotation.MetaScale
        Get
            Return lMetaScale
        End Get
        Set(value As Double)
            lMetaScale = value
            ' The font used for layout is sized from annotation scale times meta scale, so the
            ' layout box is recalculated at once.
            EntityClass.CalculateLayoutBox(Me)
        End Set
    End Property

    Public ReadOnly Property MinTextWidth As Double
        Get
            ' One font height at the current scale: annotation scale 2, meta scale 1 and font
            ' height 0.25 give 0.5. TextWidth and the drag handlers reject widths below or at this
            ' value.
            Return Me.EntityList.AnnotationScale * lMetaScale * lTextStyle.FontHeight
        End Get
    End Property

    Public ReadOnly Property SubBoxes As IEnumerable(Of BoxRotated) Implements IeAnnotation.SubBoxes
        Get
            Return lSubBoxes
        End Get
    End Property

    Public Property Text As String Implements IeAnnotation.Text
        Get
            Return lText
        End Get
        Set(value As String)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            lText = value
            ' Re-expands the <x>/<y> tags against the first point and lays out again when text is
            ' shown.
            UpdateTextInternal()
        End Set
    End Property

    <UnitsAttribute("rad")>
    Public Property TextAngle As Double
        Get
            Return lTextAngle
        End Get
        Set(value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")

            ' normalize to [0, 2*PI)
            Do While value < 0
                ' Normalizes into [0, 2·PI): -PI/2 becomes 3·PI/2, and 5·PI becomes PI.
                value += 2 * Math.PI
            Loop
            Do While value >= 2 * Math.PI
                value -= 2 * Math.PI
            Loop

            Dim args As New ValidatingEventArgs(lTextAngle, value)
            lTextAngle = value
            ' The unit vector is refreshed here because the validating handlers project dragged
            ' points onto it.
            lUnitVector.SetValues(Math.Cos(lTextAngle), Math.Sin(lTextAngle))
            ' Control and landing points are placed again along the new angle; this sets
            ' Alignment, which needs the entity open.
            SyncControlPoints(Me)
        End Set
    End Property

    <UnitsProviderAttribute("CadPanel", 2)>
    Public ReadOnly Property TextLocation As Vector2d Implements IeAnnotation.TextLocation
        Get
            Return lTextAnchor
        End Get
    End Property

    <UnitsProviderAttribute("CadPanel", 2)>
    Public ReadOnly Property TextControl As Vector2d
        Get
            Return lTextControl
        End Get
    End Property

    <UnitsProviderAttribute("CadPanel", 2)>
    Public ReadOnly Property TextLanding As Vector2d
        Get
            Return lTextLanding
        End Get
    End Property

    <UnitsProviderAttribute("CadPanel", 2)>
    Public ReadOnly Property TextLeader As Vector2d
        Get
            Return lTextLeader
        End Get
    End Property

    Private ReadOnly Property TextRenderer As MainClassLibrary.TextRenderer Implements IeAnnotation.TextRenderer
        Get
            Return lTextRenderer
        End Get
    End Property

    Public Overridable Property TextStyle As TextStyle Implements IeAnnotation.TextStyle
        Get
            Return lTextStyle
        End Get
        Set(value As TextStyle)
            If Not IsOpen Then Throw New Exception("Not open for editing.")

            ' The Closed handler only exists while the entity has a handle, as OnHandleChanged
            ' attaches and detaches it. Unsubscribing from the previous style first keeps it from
            ' still triggering relayouts.
            If lTextStyle IsNot Nothing AndAlso Handle <> 0 Then
                RemoveHandler lTextStyle.Closed, AddressOf TextStyle_Closed
            End If

            lTextStyle = value

            If lTextStyle IsNot Nothing AndAlso Handle <> 0 Then
                AddHandler lTextStyle.Closed, AddressOf TextStyle_Closed
                EntityClass.CalculateLayoutBox(Me)
            End If
        End Set
    End Property

    Public Property TextWidth As Double Implements IeAnnotation.TextWidth
        Get
            Return lTextWidth
        End Get
        Set(value As Double)
            If Not IsOpen Then Throw New Exception("Not open for editing.")
            ' Widths at or below MinTextWidth are ignored without an error.
            If value <= MinTextWidth Then Exit Property

            lTextWidth = value

            ' Without shown text the width is only stored; layout and control points wait until
            ' text appears.
            If HasText Then
                EntityClass.CalculateLayoutBox(Me)
                SyncControlPoints(Me)
            End If
        End Set
    End Property

#End Region ' "Properties - Text"

#End Region


    Public Function AddPoint(ByRef point As MainClassLibrary.Vector2d) As Boolean Implements IeFencePointList.AddPoint
        ' The line entity decides whether the point is taken; on success the control points are
        ' rebuilt because the last point, which anchors the text, may be new.
        If lineEntity.AddPoint(point) Then

            SetTextControlPoints()

            Return True
        Else
            Return False

        End If

    End Function

    Public Function AddPointRange(ByVal points As IList(Of Vector2d)) As Boolean Implements IeFencePointList.AddPointRange
        ' Same pattern as AddPoint: only a successful add rebuilds the text control points.
        If lineEntity.AddPointRange(points) Then

            SetTextControlPoints()

            Return True

        Else
            Return False

        End If

    End Function

    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        ' Validity and its message come from the wrapped line alone.
        msg = lineEntity.ValidationMessage
        Return lineEntity.IsValid
    End Function

    Public Sub ClearPoints() Implements IeFencePointList.ClearPoints

        ' With no points HasText becomes False, so the rebuild drops the text vectors and their
        ' grips.
        lineEntity.ClearPoints()
        SetTextControlPoints()

    End Sub


    Protected Overrides Sub CreateGrips()
        '
        'When there is no text, grips are located at the points of the leader line (one grip per point)
        'When there is text:
        '    -The number of grips will always be n+1. 
        '    
        '    -Leader line points are in collection PointsColl, which can have two or more points
        '    
        '    -Index of last point in PointsColl is (n-1) and index of last point is n
        '    
        '    -The first n grips are associated with points in points collection at associated indices
        '    
        '    -Grip at index n is associated with TextControlPoint, right side Grip
        ' 
        '    -Grip at index (n-1) is associated with TextLanding point and has two constraining grips:
        '     1) Grip assoc with last Point
        '     2) Grip assoc with TextControlPoint
        '
        'There is an option to disconnect the landing segment from the text.
        'If the landing segment is disconnected, i.e., HasLanding = False, then Grip at n-1 is assoc with TextAnchor point.

        lGrips.Clear()

        Dim i As Integer

        ' Fetched once so the grip indexes below are computed against one point list.
        Dim pntsColl As ReadOnlyList(Of Vector2d) = Points

        If HasText AndAlso lHasLanding Then
            '
            ' Total number of grips will always be n+1.
            ' Grips with index i = 0, 1..(n-2) are assoc with lineEntity.Points(i)
            ' Grip with index n-1 is assoc with TextLanding point
            ' Grips with index n is assoc with TextControl point
            '
            Dim pntCntr As Integer = pntsColl.Count + 1

            ' The wrapped line's grips are reused and re-pointed at this leader, so their indexes
            ' run on into the text grips added after them.
            For Each Grip As Grip In lineEntity.Grips ' first n are derived from lineEntity.Points
                Grip.SetEntityAndIndex(Me, i)
                lGrips.Add(Grip)
                i += 1
            Next

            ' TextLanding end
            Dim gripTextLanding As Object = New LinearGrip(Me, i, lTextLanding, Me) ' Grip Index = i
            lGrips.Add(gripTextLanding)
            i += 1

            ' TextControl end
            Dim gripTextControl As Object = New LinearGrip(Me, i, lTextControl, Me) ' Grip Index = i
            lGrips.Add(gripTextControl)

            ' Constraining grips
            gripTextLanding.ConstrainingGrips.Add(Grips(pntCntr - 3)) ' constraining grip
            gripTextControl.ConstrainingGrips.Add(Grips(pntCntr - 3)) ' constraining grip

            ' Grips Appearance
            gripTextLanding.Appearance = GripAppearanceEnum.LeftArrow ' arrow pointing to left
            gripTextControl.Appearance = GripAppearanceEnum.RightArrow ' arrow pointing to right
            '
        ElseIf HasText Then ' no landing line
            '
            ' The total number of grips will always be n+1
            ' Grips with index i = 0, 1..(n-2) are assoc with lineEntity.Points(i)
            ' Grip with index n-1 is assoc with TextAnchor point because there is no landing line
            ' Grips with index n is assoc with TextControl point
            '

            Dim pntCntr As Integer = pntsColl.Count

            ' Same reuse of the line's grips as in the landing branch.
            For Each Grip As Grip In lineEntity.Grips ' first n grips are derived from lineEntity.Points
                Grip.SetEntityAndIndex(Me, i)
                lGrips.Add(Grip)
                i += 1
            Next

            ' TextAnchor end
            Dim gripTextAnchor As LinkedGrip = New LinkedGrip(Me, i, lTextAnchor)
            lGrips.Add(gripTextAnchor)
            i += 1

            '
            ' TextControl end
            '

            Dim gripTextControl As Object = New LinearGrip(Me, i, lTextControl, Me) ' The Index = i

            lGrips.Add(gripTextControl)

            ' Dragging the anchor grip also carries the control grip along through
            ' ConstrainedGrips.
            gripTextAnchor.ConstrainedGrips.Add(gripTextControl)


            gripTextControl.ConstrainingGrips.Add(gripTextAnchor) ' constraining grip
            ' pntCntr is Count here, so this is Grips(Count - 2), the same index the landing
            ' branch uses.
            gripTextControl.ConstrainingGrips.Add(Grips(pntCntr - 2)) ' constraining grip

            ' Grips Appearance
            gripTextControl.Appearance = GripAppearanceEnum.RightArrow ' arrow pointing to right
            '
        Else ' no text
            '
            ' one grip per leader line point
            '
            For Each Grip As Grip In lineEntity.Grips
                ' Without text each grip maps one-to-one to a line point.
                Grip.SetEntityAndIndex(Me, i)
                lGrips.Add(Grip)
                i += 1
            Next

        End If

        ' Raised after every branch so listeners can bind to the new grip list.
        OnGripsCreated(New EventArgs)

    End Sub

    Protected Overridable Sub EntityList_AnnotationScaleChanged(sender As Object, e As AnnotationScaleChangedEventArgs)
        ' Handles a change of the list's annotation scale by rescaling text width, landing and
        ' control points by the ratio.
        ScaleForNewAnnoScale(Me, e.OldScale, e.NewScale)
    End Sub

    Public Function GetAngle(g As LinearGrip) As Double Implements IeAngle.GetAngle
        Return ControlAngle
    End Function

    Public Function GetClosestSegment(ByVal point As Vector2d) As Integer Implements IeFencePointList.GetClosestSegment

        Return lineEntity.GetClosestSegment(point)

    End Function

    Protected Overridable Sub Init()
        '
        ' called by all public constructors
        '
        lMetaScale = 1

        ' The renderer starts with the shared default text until Text is set.
        lTextRenderer.Text = DefaultText

        lTextRenderer.AddMarginX = True

        lTextStyle = Me.CadPanel.TextStyleDictionary.DefaultItem

        ' Landing length starts at 0.8 times the font size at the current scale, e.g. 0.8 × 2.5 =
        ' 2.0.
        lLandingLength = 0.8 * Me.TextStyle.GetFont(Me.EntityList.AnnotationScale * lMetaScale).Size

        lineEntity = New ePolyline(Me.CadPanel.CurrentEntityList)

        ' The new line is opened only to set its layer and UI state and is closed again; Open on
        ' the leader reopens it later.
        lineEntity.Open()
        lineEntity.Layer = Me.Layer
        lineEntity.EntityUIState = Me.EntityUIState

        lineEntity.Close()

        ' Initial wrap width is 1.5 times annotation scale times meta scale, e.g. 3 at annotation
        ' scale 2.
        lTextWidth = Me.EntityList.AnnotationScale * lMetaScale * 1.5

        ' Layout and control points are only computed when text can be shown, which needs at least
        ' two points.
        If HasText Then
            Me.EntityClass.CalculateLayoutBox(Me)
            SyncControlPoints(Me)
        End If

    End Sub


    Public Function InsertPoint(ByRef point As Vector2d, ByRef index As Integer) As Boolean Implements IeFencePointList.InsertPoint
        'called by IeFence interface to allow vertex creation in a fence dragging event
        If lineEntity.InsertPoint(point, index) Then ' index is passed as ByRef
            ' The index is ByRef, so the line entity may report back where the point actually
            ' went.
            SetTextControlPoints()
            Return True
        Else
            Return False

        End If

    End Function

#Region "IeLocatable"

    Sub MoveLayoutBoxFitted(ByVal newLocation As Vector2d) Implements IeSpaceable.MoveLayoutBoxFitted

        If Not lHasText Then Return

        ' The entity list and the entity are opened only if they were closed, and both states are
        ' restored at the end, so the method works in either state.
        Dim visible As Boolean = EntityList.IsOpen

        If Not visible Then EntityList.Open()
        Dim iAmOpen As Boolean = IsOpen
        If Not iAmOpen Then Open()

        ' The offset between the requested and current fitted-box location moves the anchor:
        ' fitted box at (10, 5) and new location (12, 5) shift the anchor by (2, 0).
        Dim delta As Vector2d = newLocation - lLayoutBoxFitted.Location

        ' The anchor is overwritten in place, so the handlers attached in SetTextControlPoints
        ' stay on the same object.
        Vector2d.Assign(TextLocation + delta, TextLocation)

        If Not iAmOpen Then Close()
        If Not visible Then EntityList.Close()

    End Sub

#End Region ' "IeLocatable" 

    Protected Sub New(ByVal eLst As EntityList, ByVal ci As eEntity.cEntity)

        ' Subclasses pass their own class object; both constructors finish with Init after the
        ' base is built.
        MyBase.New(eLst, ci)

        Init()

    End Sub

    Sub New(ByVal eLst As EntityList)

        ' Uses the cLeader class object registered on the panel.
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(eLeader.cLeader)))

        Init()

    End Sub


    Protected Friend Overrides Sub OnClosing()
        MyBase.OnClosing()

        ' The wrapped line is closed together with the leader.
        lineEntity.Close()

    End Sub

    Protected Overrides Sub OnEntityListChanged(e As eEntity.EntityListChangedEventArgs)
        ' A move between lists with different annotation scales is handled as a scale change: 100
        ' to 50 halves text width and landing.
        If e.OldList.AnnotationScale <> e.NewList.AnnotationScale Then EntityList_AnnotationScaleChanged(Nothing, New AnnotationScaleChangedEventArgs(e.OldList.AnnotationScale, e.NewList.AnnotationScale))
        MyBase.OnEntityListChanged(e)
    End Sub

    Protected Overrides Sub OnHandleChanged(e As eEntity.HandleChangedEventArgs)
        ' Handle 0 means the entity has left its list: the handlers on the old list and on the
        ' text style are detached.
        If Handle = 0 Then
            If e.OldHandle <> 0 Then
                RemoveHandler e.OldEntityList.AnnotationScaleChanged, AddressOf EntityList_AnnotationScaleChanged
                RemoveHandler lTextStyle.Closed, AddressOf TextStyle_Closed
            End If

        ElseIf e.OldHandle = 0 Then

            ' On entering a list the handlers are attached and both boxes are computed, since
            ' layout depends on the list's annotation scale.
            AddHandler EntityList.AnnotationScaleChanged, AddressOf EntityList_AnnotationScaleChanged
            AddHandler lTextStyle.Closed, AddressOf TextStyle_Closed
            EntityClass.CalculateLayoutBox(Me)
            EntityClass.CalculateBoundingBox(Me)
        End If

        MyBase.OnHandleChanged(e)

    End Sub

    Public Overrides Sub Open()
        MyBase.Open()
        ' The wrapped line is opened together with the leader; OnClosing closes it.
        lineEntity.Open()
    End Sub


    Protected Overridable Sub Point0_Validated(sender As Object, e As ValidatingEventArgs)

        ' Only tagged text depends on the first point, so other moves skip the re-expansion.
        If hasTag Then
            UpdateTextInternal()
        End If
    End Sub

    Public Function RemovePoint(ByVal point As Vector2d) As Boolean Implements IeFencePointList.RemovePoint

        ' A leader keeps at least two points: removal is refused at two or fewer, so a three-point
        ' leader can lose one point and then no more.
        If PointCount <= 2 Then Return False

        If lineEntity.RemovePoint(point) Then

            ' The last point may have been removed, so the anchor and control vectors are rebuilt.
            SetTextControlPoints()

            If lHasText Then
                ' set alignment
                If lTextControl(0) - lTextAnchor(0) >= 0 Then
                    ' A zero or positive x from anchor to control gives left alignment, a negative
                    ' x gives right; the Alignment setter also updates flip and the text angle.
                    Alignment = New MainClassLibrary.Alignment(VerticalAlignmentEnum.Top, HorizontalAlignmentEnum.Left)
                Else
                    Alignment = New MainClassLibrary.Alignment(VerticalAlignmentEnum.Top, HorizontalAlignmentEnum.Right)

                End If

            End If
            Return True
        Else
            Return False
        End If

    End Function


    ' Shared for class specific edit transactors. Use only for Editing, not for rescaling.
    Shared Sub ScaleForNewAnnoScale(ByVal e As eLeader, ByVal oldScale As Double, ByVal newScale As Double)
        If e.HasText Then

            ' ratio = new / old, e.g. 50 / 100 = 0.5 halves the text width, landing length and
            ' distances of the control and landing from the anchor.
            Dim ratio As Double = newScale / oldScale

            e.lTextWidth *= ratio
            ' Validation is off while the points move, so the validating handlers neither snap nor
            ' reject the intermediate positions.
            e.lTextControl.CausesValidation = False

            e.lLandingLength *= ratio

            Vector2d.Scale(e.lTextControl, e.lTextAnchor, ratio)

            If e.lHasLanding Then
                e.lTextLanding.CausesValidation = False
                Vector2d.Scale(e.lTextLanding, e.lTextAnchor, ratio)
                e.lTextLanding.CausesValidation = True
            End If

            e.lTextControl.CausesValidation = True

            e.EntityClass.CalculateLayoutBox(e)
            e.EntityClass.CalculateBoundingBox(e)

        End If
    End Sub

    Private Shared Sub SyncControlPoints(ByVal le As eLeader)
        ' reset other control points
        ' you want these flipped vectors only for editing
        If le.suppressSyncControlPoints Then
            ' Skipped while a file is read; see suppressSyncControlPoints.
            Return
        End If

        le.EntityClass.CalculateLayoutBox(le)

        Dim width As Double = le.lTextWidth, theta As Double
        ' The span from anchor to control is the text width plus the landing length when a landing
        ' exists.
        If le.lHasLanding Then width += le.lLandingLength

        Dim aux As Vector2d = le.lTextLeader - le.lTextAnchor ' line between lTextLeader and lTextAnchor
        theta = le.lTextAngle
        If le.flip = -1 Then theta += Math.PI

        Dim unitVector = New Vector2d(Math.Cos(theta), Math.Sin(theta))
        ' The leader point's projection decides the side. With theta 0, width 3 (text 2 + landing
        ' 1) and the leader 4 units along +x, 4 > 1.5, so the control goes to anchor - 3·u and the
        ' landing to anchor - 1·u, away from the leader.
        Dim dotProd As Double = VectorBase.Dot(aux, unitVector)

        If dotProd > width / 2 Then ' left side
            le.lTextControl.CausesValidation = False
            Vector2d.Assign(le.lTextAnchor - width * unitVector, le.lTextControl)
            le.lTextControl.CausesValidation = True

            If le.HasLanding Then
                le.lTextLanding.CausesValidation = False
                Vector2d.Assign(le.lTextAnchor - le.lLandingLength * unitVector, le.lTextLanding)
                le.lTextLanding.CausesValidation = True
            End If

        Else ' right side
            le.lTextControl.CausesValidation = False
            Vector2d.Assign(le.lTextAnchor + width * unitVector, le.lTextControl)
            le.lTextControl.CausesValidation = True

            If le.HasLanding Then
                le.lTextLanding.CausesValidation = False
                Vector2d.Assign(le.lTextAnchor + le.lLandingLength * unitVector, le.lTextLanding)
                le.lTextLanding.CausesValidation = True
            End If

        End If
        '
        ' set alignment
        '

        unitVector = le.lTextControl - le.lTextAnchor
        ' Left alignment when x ≥ -0.1·y: (-3, 0) gives -3 ≥ 0, False, so TopRight; (-0.05, 1)
        ' gives -0.05 ≥ -0.1, True, so TopLeft. Setting Alignment throws if the leader is not
        ' open.
        If unitVector(0) >= -0.1 * unitVector(1) Then
            le.Alignment = MainClassLibrary.Alignment.TopLeft
        Else
            le.Alignment = MainClassLibrary.Alignment.TopRight
        End If
    End Sub

    Protected Friend Sub SetTextControlPoints()

        ' All old handlers are detached first so that a rebuild never subscribes a handler twice
        ' or keeps one on a vector about to be replaced.
        If lTextAnchor IsNot Nothing Then RemoveHandler lTextAnchor.Validated, AddressOf TextAnchor_Validated
        If lTextControl IsNot Nothing Then RemoveHandler lTextControl.Validating, AddressOf TextControlPoint_Validating
        If lTextLanding IsNot Nothing Then RemoveHandler lTextLanding.Validating, AddressOf TextLanding_Validating
        If lTextLeader IsNot Nothing Then RemoveHandler lTextLeader.Validating, AddressOf TextLeader_Validating
        If lPoint0 IsNot Nothing Then RemoveHandler lPoint0.Validated, AddressOf Point0_Validated

        If PointCount = 0 Then
            lPoint0 = Nothing
        Else
            ' The first point is watched so that <x>/<y> tags follow it.
            lPoint0 = lineEntity.Points(0)
            AddHandler lPoint0.Validated, AddressOf Point0_Validated
        End If

        If HasText Then
            ' The anchor is the line's last point and the leader point comes from Points(1, True);
            ' control and landing are new vectors that SyncControlPoints positions below.
            lTextAnchor = Points.Last
            lTextLeader = Points(1, True)
            lTextControl = New Vector2d

            ' The class-level validation handlers are registered on each vector before the
            ' leader's own handlers are added.
            EntityClass.AddValidationHandlers(Me, lTextAnchor)
            EntityClass.AddValidationHandlers(Me, lTextControl)
            EntityClass.AddValidationHandlers(Me, lTextLeader)

            AddHandler lTextAnchor.Validated, AddressOf TextAnchor_Validated
            AddHandler lTextControl.Validating, AddressOf TextControlPoint_Validating
            AddHandler lTextLeader.Validating, AddressOf TextLeader_Validating

            ' A landing vector exists only with a landing, so code using lTextLanding checks
            ' HasLanding first.
            If lHasLanding Then
                lTextLanding = New Vector2d
                EntityClass.AddValidationHandlers(Me, lTextLanding)
                AddHandler lTextLanding.Validating, AddressOf TextLanding_Validating
            Else
                lTextLanding = Nothing
            End If

            ' Grips are built before syncing so the grip objects hold the new control and landing
            ' vectors that SyncControlPoints then positions.
            CreateGrips()
            SyncControlPoints(Me)
        Else
            lTextAnchor = Nothing
            lTextControl = Nothing
            lTextLanding = Nothing
            lTextLeader = Nothing
            CreateGrips()
        End If

        ' Runs in both branches so the displayed text and tag state match the current first point.
        UpdateTextInternal()

    End Sub

    Private Sub TextControlPoint_Validating(sender As Object, e As ValidatingEventArgs)
        Dim width As Double
        Dim startPoint As Vector2d

        ' Width is measured from the landing end when there is a landing, otherwise from the
        ' anchor.
        If lHasLanding Then
            startPoint = lTextLanding
        Else
            startPoint = lTextAnchor
        End If

        Dim delta As Vector2d = lTextControl - startPoint

        ' The drag is cancelled when the projected width is below MinTextWidth, which includes
        ' drags to the wrong side, where flip times the projection is negative.
        If VectorBase.Dot(lUnitVector, delta) * flip < MinTextWidth Then
            e.Cancel = True
            Return
        End If

        width = VectorBase.Dot(lUnitVector, delta) * flip

        lTextControl.CausesValidation = False
        ' The control point is snapped back onto the text axis: with u = (1, 0), start (0, 0) and
        ' a drag to (3, 2), it becomes (3, 0) and the width 3.
        Vector2d.Assign(startPoint + VectorBase.Dot(lUnitVector, delta) * lUnitVector, lTextControl)
        lTextControl.CausesValidation = True

        lTextWidth = width
        EntityClass.CalculateLayoutBox(Me)
    End Sub

    Private Sub TextAnchor_Validated(sender As Object, e As ValidatingEventArgs)
        ' After the anchor moves, the control and landing points are placed again and the text is
        ' laid out anew.
        SyncControlPoints(Me)
        EntityClass.CalculateLayoutBox(Me)
    End Sub

    Private Sub TextLanding_Validating(sender As Object, e As ValidatingEventArgs)
        Dim projection As Double
        Dim delta As Vector2d = lTextLanding - lTextAnchor

        ' Landing is rejected when its projection onto the text direction, times flip, is below
        ' MinTextWidth, so it cannot cross to the other side of the anchor.
        projection = VectorBase.Dot(lUnitVector, delta)

        If projection * flip < MinTextWidth Then
            e.Cancel = True
            Return
        End If

        lTextLanding.CausesValidation = False
        ' The landing point is snapped onto the text axis.
        Vector2d.Assign(lTextAnchor + projection * lUnitVector, lTextLanding)
        lTextLanding.CausesValidation = True

        lTextControl.CausesValidation = False
        ' The control point keeps the current TextWidth past the new landing, so moving the
        ' landing shifts the text instead of resizing it.
        Vector2d.Assign(lTextLanding + CDbl(flip) * lUnitVector * lTextWidth, lTextControl)
        lTextControl.CausesValidation = True

        ' The landing length is measured again from the snapped point.
        lLandingLength = Vector2d.Distance(lTextAnchor, lTextLanding)
        EntityClass.CalculateLayoutBox(Me)
    End Sub

    Private Sub TextLeader_Validating(sender As Object, e As ValidatingEventArgs)
        Dim theta, dotProd As Double
        ' The text's extent is its fitted width plus the landing length.
        Dim width As Double = lLayoutBoxFitted.Width
        If lHasLanding Then width += lLandingLength

        Dim unitVector As Vector2d
        ' Projects the leader point onto the text direction; more than 80% of the extent along
        ' means the leader would cross the text.
        Dim aux As Vector2d = Points(1, True) - lTextAnchor

        theta = lTextAngle
        If flip = -1 Then theta += Math.PI

        unitVector = New Vector2d(Math.Cos(theta), Math.Sin(theta))
        dotProd = VectorBase.Dot(aux, unitVector)

        If dotProd > width * 0.8 Then
            ' the leader crosses the text: move the text to the other side
            Dim newAnchor As Vector2d
            If lHasLanding Then
                ' With theta 0 and an extent of 5, the anchor moves to the landing (or anchor)
                ' plus (5, 0), and the old anchor position becomes the control point, so the text
                ' swaps sides.
                newAnchor = lTextLanding + width * unitVector
            Else
                newAnchor = lTextAnchor + width * unitVector
            End If

            lTextControl.CausesValidation = False
            Vector2d.Assign(lTextAnchor, lTextControl)
            lTextControl.CausesValidation = True

            lTextAnchor.CausesValidation = False
            Vector2d.Assign(newAnchor, lTextAnchor)
            lTextAnchor.CausesValidation = True

            If HasLanding Then
                lTextLanding.CausesValidation = False
                Vector2d.Assign(lTextAnchor - lLandingLength * unitVector, lTextLanding)
                lTextLanding.CausesValidation = True
            End If

            ' Alignment follows the new side by the sign of the x difference, as in RemovePoint.
            If lTextControl(0) - lTextAnchor(0) >= 0 Then
                Alignment = New MainClassLibrary.Alignment(VerticalAlignmentEnum.Top, HorizontalAlignmentEnum.Left)
            Else
                Alignment = New MainClassLibrary.Alignment(VerticalAlignmentEnum.Top, HorizontalAlignmentEnum.Right)
            End If

            EntityClass.CalculateLayoutBox(Me)
        End If
    End Sub

    Protected Overridable Sub TextStyle_Closed(sender As Object, e As ObjectChangedEventArgs)
        ' The style's font may have changed, so the layout box and then the bounding box are
        ' recomputed.
        EntityClass.CalculateLayoutBox(Me)
        EntityClass.CalculateBoundingBox(Me)
    End Sub

    Protected Overridable Sub UpdateTextInternal()
        ' hasTag is cleared and only set again if this pass finds a tag.
        hasTag = False

        ' Only spaces and line feeds count as blank; such text shows eText.DefaultText, while
        ' lText keeps what was entered.
        If lText.Replace(" ", "").Replace(vbLf, "") = "" Then
            lTextRenderer.Text = eText.DefaultText
        ElseIf lPoint0 IsNot Nothing Then
            Dim txt As String = lText

            ' Example: "X=<x>" with the first point at x 12.5 becomes "X=" followed by 12.5
            ' formatted through LengthFormatTracking.
            If txt.Contains("<x>") Then
                txt = txt.Replace("<x>", Me.CadPanel.LengthFormatTracking.GetFormattedString(lPoint0(0)))
                hasTag = True
            End If

            If txt.Contains("<y>") Then
                txt = txt.Replace("<y>", Me.CadPanel.LengthFormatTracking.GetFormattedString(lPoint0(1)))
                hasTag = True
            End If

            lTextRenderer.Text = txt
        Else
            ' Without a first point, tags are shown literally.
            lTextRenderer.Text = lText
        End If

        ' Layout only happens when text can be shown.
        If HasText Then
            EntityClass.CalculateLayoutBox(Me)
        End If
    End Sub

    ''' <summary>
    ''' Chooses the concrete type of lineEntity: ePolyline for Polyline, eSpline for Spline.
    ''' </summary>
    Public Enum LineStyleEnum As Integer
        Polyline = 0
        Spline = 1
    End Enum

End Class
