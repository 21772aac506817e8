' Implements a rotatable text annotation entity and its entity class, which lays out, draws,
' selects, snaps and transforms it. The entity keeps an anchor (TextLocation), a control point, a
' unit direction vector, a flip sign and a width, and these must stay consistent: the control
' point sits at anchor + flip × width × direction, with width halved when centered. Property
' setters, grip validation handlers and transforms each update these fields, resync the control
' point, and then call cText.CalculateLayoutBox. That call rebuilds the full box, the text-fitted
' box and the per-line sub-boxes, which the bounding box, selection, indexing and snapping then
' read. Most setters throw unless the entity is open for editing.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.ComponentModel

Imports MainClassLibrary


Public Class eText
    Inherits eEntity
    Implements IeAngle
    Implements IeAnnotation
    Implements IeSpaceable

    Protected lAlignment As Alignment
    Private lAngle As Double
    ''' <summary>
    ''' Marks the text's width and direction: it lies on the text baseline at the end the grip
    ''' drags, and is projected back onto that line whenever it is edited through validation.
    ''' </summary>
    Private lControlPoint As New Vector2d
    ''' <summary>
    ''' Set to -1 for right alignment and 1 otherwise, so the control point lies on the side of the
    ''' anchor where the text extends, while the angle still points in reading direction.
    ''' </summary>
    Private flip As Integer = 1
    Private lIsEditing As Boolean
    ''' <summary>
    ''' Box of the whole text width (lWidth) and the laid-out height, rotated about the anchor by
    ''' the angle; rebuilt only by CalculateLayoutBox.
    ''' </summary>
    Protected lLayoutBox As New BoxRotated
    Protected lLayoutBoxFitted As New BoxRotated
    Private lMask As Boolean = True
    Private lMetaScale As Double = 1.0
    ''' <summary>
    ''' One rotated box per rendered line, in drawing coordinates; selection tests use these so
    ''' clicks between short lines miss the text.
    ''' </summary>
    Protected lSubBoxes As BoxRotated()
    ''' <summary>
    ''' The user's text as stored; the renderer may show DefaultText instead when this is blank (see
    ''' UpdateTextInternal).
    ''' </summary>
    Protected lText As String = ""
    Private lTextAnchor As New Vector2d
    Protected lTextRenderer As New TextRenderer
    Protected lTextStyle As TextStyle
    ''' <summary>
    ''' Unit vector (cos Angle, sin Angle), kept in step with lAngle by the Angle setter, Mirror and
    ''' Transform.
    ''' </summary>
    Private lUnitVector As New Vector2d(1, 0)
    ''' <summary>
    ''' Full text width in drawing units; for centered text the control point sits only half this
    ''' distance from the anchor.
    ''' </summary>
    Protected lWidth As Double = 100

    ''' <summary>
    ''' Shared by all text entities as the placeholder shown when the text is blank.
    ''' </summary>
    Private Shared lDefaultText As String = "(enter text)"

#Region "Properties"

    Public Property Alignment As Alignment
        Get
            Return lAlignment
        End Get
        Set(value As Alignment)
            ' Changing alignment keeps the anchor fixed and moves the control point to the other
            ' side when switching to or from right alignment.
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            If value = Me.lAlignment Then Exit Property
            lAlignment = value

            If lAlignment.H = HorizontalAlignmentEnum.Right Then
                flip = -1
            Else
                flip = 1
            End If

            ' The control point is re-placed before the angle is derived from it; since flip ×
            ' (control − anchor) is the direction vector times a positive width, the angle stays
            ' unchanged.
            SyncControlPoint()
            lAngle = Vector2d.Angle(flip * (lControlPoint - lTextAnchor))
            EntityClass.CalculateLayoutBox(Me)
        End Set
    End Property

    <Units("rad")>
    Public Property Angle As Double
        Get
            Return lAngle
        End Get
        Set(value As Double)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            ' Normalizes into [0, 2π); for example -π/2 becomes 3π/2 and 7π/2 becomes 3π/2.
            Do While value < 0 : value += 2 * System.Math.PI : Loop
            Do While value >= 2 * System.Math.PI : value -= 2 * System.Math.PI : Loop

            lAngle = value

            ' The direction vector must be updated before SyncControlPoint, which places the
            ' control point along it.
            lUnitVector.SetValues(System.Math.Cos(lAngle), System.Math.Sin(lAngle))
            SyncControlPoint()
            EntityClass.CalculateLayoutBox(Me)
        End Set
    End Property

    Public Shadows ReadOnly Property EntityClass As cText
        Get
            ' The base class object is always a cText for this entity, so the cast gives typed
            ' access to CalculateLayoutBox and the other class members.
            Return CType(MyBase.EntityClass, cText)
        End Get
    End Property

    <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Length)>
    Public ReadOnly Property ControlPoint() As Vector2d
        Get
            Return lControlPoint
        End Get
    End Property

    Public Shared Property DefaultText As String
        Get
            Return lDefaultText
        End Get
        Set(value As String)
            ' An empty string is ignored, so the placeholder can never become empty.
            If value <> "" Then lDefaultText = value
        End Set
    End Property

    ReadOnly Property HorizontalAlignment As HorizontalAlignmentEnum Implements IeAnnotation.HorizontalAlignment
        Get
            Return lAlignment.H
        End Get
    End Property

    Property IsEditing As Boolean Implements IeAnnotation.IsEditing
        Get
            Return lIsEditing
        End Get
        Friend Set(value As Boolean)
            lIsEditing = value
        End Set
    End Property

    ReadOnly Property IsSpaceable As Boolean Implements IeSpaceable.IsSpaceable
        Get
            Return True
        End Get
    End Property

    ReadOnly Property IsWidthVariable As Boolean Implements IeAnnotation.IsWidthVariable
        Get
            Return True
        End Get
    End Property

    ReadOnly Property LayoutBox As BoxRotated Implements IeAnnotation.LayoutBox
        Get
            Return lLayoutBox
        End Get
    End Property

    ''' <summary>
    ''' LayoutBoxFitted is the same as LayoutBox, except the width of LayoutBoxFitted is fitted to
    ''' the text. LayoutBoxFitted can be used to find the selection area and the IntersectArea of
    ''' the text.
    ''' </summary>
    ReadOnly Property LayoutBoxFitted As BoxRotated Implements IeAnnotation.LayoutBoxFitted, IeSpaceable.LayoutBoxFitted
        Get
            Return lLayoutBoxFitted
        End Get
    End Property

    Property Mask() As Boolean Implements IeAnnotation.Mask
        Get
            Return lMask
        End Get
        Set(value As Boolean)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            lMask = value
        End Set
    End Property

    ReadOnly Property MinTextWidth As Double
        Get
            ' Smallest width the control-point grip accepts: one font height at the current
            ' annotation and meta scale, e.g. scale 10 × meta 1 × height 0.25 = 2.5.
            Return EntityList.AnnotationScale * lMetaScale * lTextStyle.FontHeight
        End Get
    End Property

    Public Property MetaScale As Double Implements IeAnnotation.MetaScale
        Get
            Return lMetaScale
        End Get
        Set(value As Double)
            ' Unlike most setters, this one does not require the entity to be open.
            lMetaScale = value
            EntityClass.CalculateLayoutBox(Me)
        End Set
    End Property

    Public Overridable Property RenderMode As TextRenderer.RenderModeEnum
        Get
            Return lTextRenderer.RenderMode
        End Get
        Set(ByVal value As TextRenderer.RenderModeEnum)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            If lTextRenderer.RenderMode = value Then Exit Property
            lTextRenderer.RenderMode = value
            EntityClass.CalculateLayoutBox(Me)
            ' Unlike the other setters, this one also asks the entity list to redraw the entity.
            EntityList.Invalidate(Me)
        End Set
    End Property

    ReadOnly Property SubBoxes As IEnumerable(Of BoxRotated) Implements IeAnnotation.SubBoxes
        Get
            Return lSubBoxes
        End Get
    End Property

    <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Length)>
    ReadOnly Property TextLocation() As Vector2d Implements IeAnnotation.TextLocation
        Get
            Return lTextAnchor
        End Get
    End Property

    Property Text() As String Implements IeAnnotation.Text
        Get
            Return lText
        End Get
        Set(ByVal value As String)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            lText = value
            UpdateTextInternal()
        End Set
    End Property

    Private ReadOnly Property TextRenderer As TextRenderer Implements IeAnnotation.TextRenderer
        Get
            Return lTextRenderer
        End Get
    End Property

    Public Overridable Property TextStyle() As TextStyle Implements IeAnnotation.TextStyle
        Get
            Return lTextStyle
        End Get
        Set(ByVal value As TextStyle)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")

            ' The Closed handler is attached only while the entity has a nonzero handle;
            ' OnHandleChanged attaches and detaches it when the handle changes, so both places
            ' must agree.
            If lTextStyle IsNot Nothing AndAlso Handle <> 0 Then
                RemoveHandler lTextStyle.Closed, AddressOf TextStyle_Closed
            End If

            lTextStyle = value

            If lTextStyle IsNot Nothing AndAlso Handle <> 0 Then
                AddHandler lTextStyle.Closed, AddressOf TextStyle_Closed
            End If
            ' Setting the style to Nothing skips layout, because CalculateLayoutBox needs the
            ' style's font.
            If lTextStyle IsNot Nothing Then EntityClass.CalculateLayoutBox(Me)
        End Set
    End Property

    ''' <summary>
    ''' Gets or set the width of the textbox. The width can not be changed directly; instead,
    ''' set ControlPoint equal to a point that lies a to the right of TextLocation (or to the
    ''' left if the text is right aligned).
    ''' </summary>
    <UnitsProvider("CadPanel", CadPanel.UnitsEnum.Length)>
    Public Property TextWidth() As Double Implements IeAnnotation.TextWidth
        Get
            Return lWidth
        End Get
        Set(ByVal value As Double)
            If Not IsOpen Then Throw New System.Exception("Not open for editing.")
            ' The control point is moved to match the new width without validation; unlike a grip
            ' drag, no minimum-width check applies here.
            lWidth = value
            SyncControlPoint()
            EntityClass.CalculateLayoutBox(Me)
        End Set
    End Property
#End Region

#Region "Methods"

    Protected Overrides Function CheckIfValid(Optional ByRef msg As String = "") As Boolean
        ' Zero or negative widths are rejected; ControlPoint_Validating separately enforces the
        ' larger MinTextWidth for grip edits.
        If lWidth <= 0 Then
            msg = "Width must be greater than zero."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Creates grips for the text entity.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
        ' Grip 0 is the anchor and grip 1 the control point; Translate relies on grip 0 being the
        ' anchor.
        lGrips.Clear()

        Dim g0 As LinkedGrip = New LinkedGrip(Me, 0, lTextAnchor)
        Dim g1 As LinearGrip = New LinearGrip(Me, 1, lControlPoint, Me)

        lGrips.Add(g0)
        lGrips.Add(g1)

        ' Linking the grips makes the control point a dependent of the anchor, so moving the
        ' anchor grip carries the width grip with it.
        g0.ConstrainedGrips.Add(g1)
        g1.ConstrainingGrips.Add(g0)

        g1.Appearance = GripAppearanceEnum.HorizRectangle

        OnGripsCreated(New EventArgs)
    End Sub

    Protected Overridable Sub EntityList_AnnotationScaleChanged(sender As Object, e As AnnotationScaleChangedEventArgs)
        eText.ScaleForNewAnnoScale(Me, e.OldScale, e.NewScale)
    End Sub

    Public Function GetAngle(g As LinearGrip) As Double Implements IeAngle.GetAngle
        Return lAngle
    End Function

    ''' <summary>
    ''' Step order matters: grips and validation handlers must exist first, and the text style must
    ''' be set before CalculateLayoutBox, which asks the style for a font.
    ''' </summary>
    Protected Overridable Sub Init()
        lMetaScale = 1
        CreateGrips()
        lTextRenderer.Text = DefaultText
        lTextRenderer.AddMarginXY = True
        EntityClass.AddValidationHandlers(Me, lControlPoint)
        EntityClass.AddValidationHandlers(Me, lTextAnchor)
        AddHandler lControlPoint.Validating, AddressOf ControlPoint_Validating
        AddHandler lTextAnchor.Validated, AddressOf Anchor_Validated
        lTextStyle = Me.CadPanel.TextStyleDictionary.DefaultItem
        ' Initial width is 1.5 × annotation scale, e.g. 15 at annotation scale 10.
        lWidth = EntityList.AnnotationScale * lMetaScale * 1.5
        SyncControlPoint()
        EntityClass.CalculateLayoutBox(Me)
    End Sub

    ''' <summary>
    ''' Moves the text so that <paramref name="newLocation"/> coincides with LayoutBoxFitted.Location.
    ''' </summary>
    Public Sub MoveLayoutBoxFitted(newLocation As Vector2d) Implements IeSpaceable.MoveLayoutBoxFitted
        ' Opens the entity list and the entity only if they were closed, and afterwards closes
        ' only what was opened here, in reverse order.
        Dim wasEntityListOpen As Boolean = EntityList.IsOpen : If Not wasEntityListOpen Then EntityList.Open()

        Dim wasOpen As Boolean = IsOpen : If Not wasOpen Then Open()
        ' Offset from the fitted box's current corner to the target; shifting the anchor by it
        ' shifts the whole layout by the same amount.
        Dim tx As Vector2d = newLocation - lLayoutBoxFitted.Location
        ' Validation on the anchor stays enabled, so the handlers attached in Init can resync the
        ' control point and the layout.
        Vector2d.Assign(Me.TextLocation + tx, Me.TextLocation)
        If Not wasOpen Then Close()

        If Not wasEntityListOpen Then EntityList.Close()
    End Sub
#End Region

#Region "Constructors"

    ''' <summary>
    ''' For subclasses that supply their own entity class object.
    ''' </summary>
    Protected Sub New(eLst As EntityList, ci As cEntity)
        MyBase.New(eLst, ci)
        Init()
    End Sub

    Public Sub New(eLst As EntityList)
        ' Looks up the shared cText object registered on the entity list's panel.
        MyBase.New(eLst, eLst.CadPanel.GetEntityClass(GetType(cText)))
        Init()
    End Sub
#End Region

#Region "Event Handlers"
    Protected Overrides Sub OnEntityListChanged(e As EntityListChangedEventArgs)
        ' Moving to a list with a different annotation scale rescales the text as if that list's
        ' scale had changed.
        If e.OldList.AnnotationScale <> e.NewList.AnnotationScale Then
            EntityList_AnnotationScaleChanged(Nothing, New AnnotationScaleChangedEventArgs(e.OldList.AnnotationScale, e.NewList.AnnotationScale))
        End If
        MyBase.OnEntityListChanged(e)
    End Sub

    Protected Overrides Sub OnHandleChanged(e As HandleChangedEventArgs)
        ' Handle 0 means the entity is not registered; both event subscriptions are removed only
        ' when leaving a nonzero handle, and added only when leaving zero, so neither is attached
        ' twice.
        If Handle = 0 Then
            If e.OldHandle <> 0 Then
                RemoveHandler e.OldEntityList.AnnotationScaleChanged, AddressOf EntityList_AnnotationScaleChanged
                RemoveHandler lTextStyle.Closed, AddressOf TextStyle_Closed
            End If
        Else
            If e.OldHandle = 0 Then
                AddHandler EntityList.AnnotationScaleChanged, AddressOf EntityList_AnnotationScaleChanged
                AddHandler lTextStyle.Closed, AddressOf TextStyle_Closed
            End If
        End If
        MyBase.OnHandleChanged(e)
    End Sub

    Public Shared Sub ScaleForNewAnnoScale(e As eText, oldScale As Double, newScale As Double)

        ' For example, an old scale of 10 and a new scale of 20 give factor 2, so a width of 15
        ' becomes 30 and the control point doubles its distance from the anchor.
        Dim factor As Double = newScale / oldScale

        With e
            .lWidth *= factor
            ' Validation is suspended so ControlPoint_Validating does not re-project the point or
            ' recompute the width a second time.
            .lControlPoint.CausesValidation = False
            Vector2d.Scale(.lControlPoint, .lTextAnchor, factor)
            .lControlPoint.CausesValidation = True
            .EntityClass.CalculateLayoutBox(e)
            .EntityClass.CalculateBoundingBox(e)
        End With
    End Sub

    Protected Overridable Sub TextStyle_Closed(sender As Object, e As ObjectChangedEventArgs)
        ' A style change can change font metrics, so both the layout and the bounding box are
        ' rebuilt.
        EntityClass.CalculateLayoutBox(Me)
        EntityClass.CalculateBoundingBox(Me)
    End Sub
#End Region

#Region "Private and Friend Methods"

    ''' <summary>
    ''' Updates the string to be rendered.
    ''' </summary>
    Protected Overridable Sub UpdateTextInternal()
        ' Text made only of spaces and line feeds shows the placeholder while lText keeps the
        ' blank value; for example " \n " renders as the placeholder. Tabs and carriage returns
        ' are not stripped, so they count as content.
        If lText.Replace(" ", "").Replace(vbLf, "") = "" Then
            lTextRenderer.Text = DefaultText
        Else
            lTextRenderer.Text = lText
        End If
        EntityClass.CalculateLayoutBox(Me)
    End Sub

    Private Sub ControlPoint_Validating(sender As Object, e As ValidatingEventArgs)
        ' The projection of the drag onto the direction, times flip, is the width in reading
        ' direction; e.g. anchor (0,0), angle 0, left aligned, drag to (30,5) gives 30.
        Dim u As Vector2d = lControlPoint - lTextAnchor
        If VectorBase.Dot(lUnitVector, u) * flip < MinTextWidth Then
            ' Cancelling rejects drags that are shorter than one font height or that cross to the
            ' wrong side of the anchor.
            e.Cancel = True
            Exit Sub
        End If

        Dim width As Double = VectorBase.Dot(lUnitVector, u) * flip
        lControlPoint.CausesValidation = False
        ' Snaps the control point onto the text line, e.g. (30,5) becomes (30,0); validation is
        ' off so this assignment does not re-enter the handler.
        Vector2d.Assign(lTextAnchor + VectorBase.Dot(lUnitVector, u) * lUnitVector, lControlPoint)
        lControlPoint.CausesValidation = True
        If Alignment.H = HorizontalAlignmentEnum.Center Then
            ' A centered control point marks half the width, so a projection of 30 gives a width
            ' of 60.
            lWidth = 2 * width
        Else
            lWidth = width
        End If

        EntityClass.CalculateLayoutBox(Me)
    End Sub

    Private Sub Anchor_Validated(sender As Object, e As ValidatingEventArgs)
        ' The anchor has moved, so the control point is re-placed from the unchanged width and
        ' direction.
        SyncControlPoint()
        EntityClass.CalculateLayoutBox(Me)
    End Sub

    ''' <summary>
    ''' Adjusts ControlPoint.X as needed to agree with the width of the text.
    ''' </summary>
    Private Sub SyncControlPoint()
        Dim w As Double = lWidth
        If Alignment.H = HorizontalAlignmentEnum.Center Then w *= 0.5
        lControlPoint.CausesValidation = False
        ' For example, anchor (10,0), angle 0, width 40: left gives (50,0), centered gives (30,0),
        ' and right gives (-30,0).
        lControlPoint.SetValues(lTextAnchor(0) + flip * w * lUnitVector(0), lTextAnchor(1) + flip * w * lUnitVector(1))
        lControlPoint.CausesValidation = True
    End Sub
#End Region

#Region "Class cText"

    ''' <summary>
    ''' Per-kind class object for text entities: it holds the layout calculation and the selection,
    ''' snapping, editing, copying and transform logic, all of which act on eText instances passed
    ''' in.
    ''' </summary>
    Public Class cText
        Inherits cEntity
        Implements IcAssignPartialHomogeneous
        Implements IcEditAnnotation
        Implements IcSpellCheck

        Protected lPCSAngle As Single
        Protected lPCSBox As RectangleF
        Protected lPCSCenter As PointF
        Protected lPCSFont As Font

        Protected Sub New(cp As CadPanel, name As String)
            MyBase.New(cp, name)
        End Sub

        Public Sub New(cp As CadPanel)
            MyBase.New(cp, "Text")
        End Sub

#Region "cEntity Members"

        Public Overrides ReadOnly Property DrawOrderPriority As DrawOrderPriorityEnum
            Get
                Return DrawOrderPriorityEnum.Annotation
            End Get
        End Property

        Public Overrides ReadOnly Property DoubleClickTransactor As ItEditorByDoubleClick
            Get
                ' The EditAnnotation transactor is fetched once and cached for later double
                ' clicks.
                If lDoubleClickTransactor Is Nothing Then lDoubleClickTransactor = CType(CadPanel.GetCommandTransactor("EditAnnotation"), ItEditorByDoubleClick)
                Return lDoubleClickTransactor
            End Get
        End Property

        Public Overrides ReadOnly Property Editor As EntityEditorClassSpecific
            Get
                ' A new editor object is built on every access.
                Return New EntityEditorText(CadPanel)
            End Get
        End Property

        Public Overrides ReadOnly Property eType As Type
            Get
                Return GetType(eText)
            End Get
        End Property

        Public Overrides ReadOnly Property LayerForNewItem As Layer
            Get
                Return CadPanel.LayerDictionary("Annotations")
            End Get
        End Property

        ''' <summary>
        ''' Copies every geometric and text field; vector copies run with validation off so the
        ''' destination's handlers do not re-project or reject them. Sub-boxes are copied as new
        ''' objects, while the text style is shared by reference. lIsEditing is not copied.
        ''' </summary>
        Protected Friend Overrides Sub Assign(source As eEntity, dest As eEntity)
            With CType(source, eText)
                With CType(dest, eText)
                    .lAngle = CType(source, eText).lAngle
                    .lMask = CType(source, eText).lMask
                    Box.Assign(CType(source, eText).lBoundingBox, .lBoundingBox)

                    .lControlPoint.CausesValidation = False
                    Vector2d.Assign(CType(source, eText).lControlPoint, .lControlPoint)
                    .lControlPoint.CausesValidation = True

                    .flip = CType(source, eText).flip
                    .lAlignment = CType(source, eText).lAlignment
                    .lLayoutBox.SetValues(CType(source, eText).lLayoutBox.Location, CType(source, eText).lLayoutBox.Width, CType(source, eText).lLayoutBox.Height, CType(source, eText).lLayoutBox.Angle)
                    .lLayoutBoxFitted.SetValues(CType(source, eText).lLayoutBoxFitted.Location, CType(source, eText).lLayoutBoxFitted.Width, CType(source, eText).lLayoutBoxFitted.Height, CType(source, eText).lLayoutBoxFitted.Angle)
                    ReDim .lSubBoxes(CType(source, eText).lSubBoxes.Length - 1)
                    For i As Integer = 0 To .lSubBoxes.Length - 1
                        .lSubBoxes(i) = New BoxRotated(CType(source, eText).lSubBoxes(i).Location, CType(source, eText).lSubBoxes(i).Width, CType(source, eText).lSubBoxes(i).Height, CType(source, eText).lSubBoxes(i).Angle)
                    Next

                    .lTextAnchor.CausesValidation = False
                    Vector2d.Assign(CType(source, eText).lTextAnchor, .lTextAnchor)
                    .lTextAnchor.CausesValidation = True

                    .lUnitVector.CausesValidation = False
                    Vector2d.Assign(CType(source, eText).lUnitVector, .lUnitVector)
                    .lUnitVector.CausesValidation = True

                    .lText = CType(source, eText).lText
                    .lMetaScale = CType(source, eText).lMetaScale
                    MainClassLibrary.TextRenderer.Match(CType(source, eText).lTextRenderer, .lTextRenderer)
                    .lTextStyle = CType(source, eText).lTextStyle
                    .lWidth = CType(source, eText).lWidth
                    ' Re-renders the text (with placeholder handling) and recomputes the layout,
                    ' which overwrites the layout boxes copied above with values computed for the
                    ' destination.
                    .UpdateTextInternal()
                End With
            End With
        End Sub

        ''' <summary>
        ''' Copies only formatting through the public setters, so the destination must be open (the
        ''' setters throw otherwise) and each change triggers its own layout; text, position and
        ''' width are kept.
        ''' </summary>
        Public Sub AssignPartialHomogeneous(source As eEntity, dest As eEntity) Implements IcAssignPartialHomogeneous.AssignPartialHomogeneous
            With CType(source, eText)
                With CType(dest, eText)
                    .lMask = CType(source, eText).lMask
                    .Angle = CType(source, eText).lAngle
                    .Alignment = CType(source, eText).lAlignment
                    .TextStyle = CType(source, eText).lTextStyle
                    .RenderMode = CType(source, eText).RenderMode
                End With
            End With
        End Sub

        Protected Friend Overrides Sub CalculateBoundingBox(e As IeEntity)
            With CType(e, eText)
                ' Corners of the fitted box, so empty space in the full-width box does not enlarge
                ' the bounds.
                Dim pPoints() As Vector2d = .lLayoutBoxFitted.GetPoints(False)
                MainClassLibrary.BoundingBox.CalculateExtents(.BoundingBox, pPoints)
            End With
        End Sub

        Public Overridable Sub CalculateLayoutBox(et As eText)
            ' Lays the text out at the current width; the size is then taken from
            ' LayoutSizeWithMargin, which includes the margins turned on by AddMarginXY in Init,
            ' in place of the Layout return value.
            Dim textFont As Font = et.TextStyle.GetFont(et.EntityList.AnnotationScale * et.lMetaScale)
            Dim textSize As SizeF = MainClassLibrary.TextRenderer.Layout(et.lTextRenderer, et.CadPanel.Graphics, textFont, CSng(et.TextWidth), et.Alignment, True, True)
            textSize = et.lTextRenderer.LayoutSizeWithMargin
            Dim upperLeft As Double
            Dim fittedLeft As Double
            ' The full box's left edge comes from TextWidth, and the fitted box's from the
            ' measured text width; e.g. centered at x 100 with width 40 and text 30 wide gives 80
            ' and 85.
            Select Case et.Alignment.H
                Case HorizontalAlignmentEnum.Left
                    upperLeft = et.TextLocation(0)
                    fittedLeft = et.TextLocation(0)
                Case HorizontalAlignmentEnum.Center
                    upperLeft = et.TextLocation(0) - et.TextWidth / 2
                    fittedLeft = et.TextLocation(0) - textSize.Width / 2
                Case HorizontalAlignmentEnum.Right
                    upperLeft = et.TextLocation(0) - et.TextWidth
                    fittedLeft = et.TextLocation(0) - textSize.Width
            End Select
            Dim bottom As Double
            ' Places the bottom edge from the anchor; e.g. top aligned at y 50 with height 12
            ' gives a bottom of 38.
            Select Case et.Alignment.V
                Case VerticalAlignmentEnum.Bottom
                    bottom = et.TextLocation(1)
                Case VerticalAlignmentEnum.Center
                    bottom = et.TextLocation(1) - textSize.Height / 2
                Case VerticalAlignmentEnum.Top
                    bottom = et.TextLocation(1) - textSize.Height
            End Select
            Dim v1 As Vector2d = New Vector2d(upperLeft, bottom)
            ' Corners are computed unrotated and then rotated about the anchor, so the anchor
            ' stays fixed for any angle.
            Vector2d.Rotate(v1, et.TextLocation, et.Angle)
            et.lLayoutBox.SetValues(v1, et.TextWidth, textSize.Height, et.Angle)

            v1.SetValues(fittedLeft, bottom)
            Vector2d.Rotate(v1, et.TextLocation, et.Angle)
            et.lLayoutBoxFitted.SetValues(v1, textSize.Width, textSize.Height, et.Angle)

            Dim textRect As RectangleF = New RectangleF(New PointF(0, 0), textSize)
            ' Line rectangles come back in a frame measured down from the top of the text area.
            Dim lineRectF() As RectangleF = MainClassLibrary.TextRenderer.GetLineAreas(et.lTextRenderer, et.CadPanel.Graphics, textRect)
            Dim v As Vector2d = New Vector2d
            Dim mtx As Matrix = Matrix.Identity(2)
            Vector2d.Rotate(mtx, et.Angle)
            ' The matrix rotates a local point by the text angle and then moves it to the fitted
            ' box's corner.
            Vector2d.Translate(mtx, et.lLayoutBoxFitted.Location)
            Dim boxRot(lineRectF.Length - 1) As BoxRotated
            For i As Integer = 0 To lineRectF.Length - 1
                ' Flips to a bottom-up frame: with a fitted height of 20, a line with Bottom 10
                ' starts 10 above the box bottom.
                v.SetValues(lineRectF(i).X, et.LayoutBoxFitted.Height - lineRectF(i).Bottom)
                boxRot(i) = New BoxRotated(mtx * v, lineRectF(i).Width, lineRectF(i).Height, et.Angle)
            Next
            et.lSubBoxes = boxRot
        End Sub

        Public Overrides Sub DrawClassSpecific(e As IeEntity, args As DrawArgs)
            Dim et As eText = CType(e, eText)
            ' While the text is being edited, the normal drawing is skipped.
            If et.lIsEditing Then Exit Sub
            TormeVex.TextStyle.DrawText(CType(e, IeAnnotation), args, et.lAlignment)
        End Sub

        Public Overrides Function GetNew(eLst As EntityList) As eEntity
            Return New eText(eLst)
        End Function

        Protected Friend Overrides Function Indexes(e As IeEntity, b As IBox) As Boolean
            With CType(e, eText)
                ' Indexed if either box contains the other, in the looser crossing mode.
                If Box.Contains(b, .LayoutBoxFitted, True) Then Return True
                If Box.Contains(.LayoutBoxFitted, b, True) Then Return True
            End With
            Return False
        End Function

        Protected Overrides Sub ReplaceTextInternal(args As FindTextArgsCollection.FindTextArgs)
            With CType(args.Entity, IeAnnotation)
                ' Goes through the Text setter, so the entity must be open or the setter throws.
                .Text = args.NewText
            End With
        End Sub

        Public Overridable Sub ReplaceText(args As SpellCheckArgs) Implements IcSpellCheck.ReplaceText
            With CType(args.Entity, IeAnnotation)
                .Text = args.Text
            End With
        End Sub

        Protected Overrides Function RequestMatchesInternal(e As IeEntity, c As FindTextArgsCollection) As Boolean
            ' The whole stored text (not the placeholder) is offered for matching under the name
            ' "Text".
            Return c.TryMatch(CType(e, IeAnnotation).Text, e, Nothing, "Text")
        End Function

        Public Overridable Function RequestSpellCheck(e As IeEntity, ByRef retArgs() As SpellCheckArgs) As Boolean Implements IcSpellCheck.RequestSpellCheck
            With CType(e, IeAnnotation)
                ' The whole text is returned as a single spell-check item located at the entity's
                ' bounding box.
                ReDim retArgs(0)
                retArgs(0) = New SpellCheckArgs(.Text, e, Nothing, e.BoundingBox, Nothing)
            End With
            Return True
        End Function

        ''' <summary>
        ''' Returns True if <paramref name="point0"/>, <paramref name="point1"/> selects <paramref name="e"/>.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, point0 As Vector2d, point1 As Vector2d) As Boolean
            With CType(e, eText)
                For Each subBox As BoxRotated In .lSubBoxes
                    ' Hits when the segment touches any line's box, with a tolerance of 1e-6.
                    If Box.Intersects(subBox, point0, point1, Nothing, 0.000001, False) Then Return True
                Next
            End With
            Return False
        End Function

        ''' <summary>
        ''' Returns True if <paramref name="b"/> selects <paramref name="e"/>.
        ''' </summary>
        Public Overrides Function Selects(e As IeEntity, b As IBox, crossing As Boolean) As Boolean
            With CType(e, eText)
                If crossing Then
                    ' A crossing window needs to touch only one line box, while a plain window
                    ' must contain the whole fitted box.
                    For Each subBox As BoxRotated In .lSubBoxes
                        If Box.Contains(b, subBox, crossing) Then Return True
                    Next
                    Return False
                Else
                    Return Box.Contains(b, .lLayoutBoxFitted, crossing)
                End If
            End With
        End Function

        Public Overrides Function Selects(e As IeEntity, point As Vector2d, radius As Double) As Boolean
            With CType(e, eText)
                For Each subBox As BoxRotated In .lSubBoxes
                    ' The point must lie inside a line box.
                    If Box.Contains(subBox, point, True) Then Return True
                Next
            End With
            Return False
        End Function

        Public Overrides Function Snap(e As IeEntity, sc As SnapConstraint) As Boolean
            ' An open entity offers no snap points.
            If e.IsOpen Then Exit Function
            ' Offers the anchor as an insertion snap only when the pick point lies on one of the
            ' text's lines.
            If sc.FlagsList.Contains(SnapFlagsEnum.Insertion) AndAlso Selects(e, sc.PointToConstrain, sc.PickRadius) Then
                Dim et As eText = CType(e, eText)
                sc.SnapSets.Add(New SnapSet(sc, SnapFlagsEnum.Insertion, et.TextLocation, CType(e, eEntity)))
            End If
        End Function

        Public Overridable ReadOnly Property CanEditMultiple As Boolean Implements IcEditAnnotation.CanEditMultiple
            Get
                Return True
            End Get
        End Property

        Public Overridable Function GetInternalAnnotationEditor(entities As ReadOnlyList(Of eEntity), t As tEditAnnotation) As tEditAnnotation.InternalAnnotationEditor Implements IcEditAnnotation.GetInternalAnnotationEditor
            Return New InternalAnnotationEditorText(t)
        End Function

        ''' <summary>
        ''' Names of the properties saved and loaded for this class; no extra data is read or
        ''' written by the class-specific methods below.
        ''' </summary>
        Protected lIOPropertyNames() As String = {"MetaScale", "Alignment", "Angle", "TextLocation", "Text", _
                                                  "TextStyle", "TextWidth", "Mask", "RenderMode"}
        Protected Friend Overrides ReadOnly Property IOPropertyNames As String()
            Get
                Return lIOPropertyNames
            End Get
        End Property
        Protected Friend Overrides Sub GetClassSpecificDependecies(e As IeEntity, ByRef dependencyList As DependencyList)
            With CType(e, eText)
                ' The dependency is recorded by the style's string form.
                dependencyList.AddDependency(DependencyType.TextStyleRef, .TextStyle.ToString)
            End With
        End Sub

        Protected Friend Overrides Function ReadClassSpecificData(e As IeEntity, tr As IO1.Rdr, fileVersion As Version, ioContext As IOContextEnum, ByRef errorLog As String) As Boolean
            Return True
        End Function

        Protected Friend Overrides Sub WriteClassSpecificData(e As IeEntity, tw As System.IO.TextWriter, ioContext As IOContextEnum)
        End Sub
#End Region

#Region "cEntity transformer Members"

        Protected Friend Overrides Sub PreTransform(transformType As TransformTypeEnum, child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)
        End Sub

        Protected Friend Overrides Sub PostTransform(transformType As TransformTypeEnum, child As IeEntity, Optional selectedParentGrips As IList(Of Grip) = Nothing)
        End Sub

        Public Overrides Sub Mirror(parent As IeEntity, child As IeEntity, point0 As Vector2d, point1 As Vector2d)
            Dim et As eText = CType(child, eText)

            With CType(parent, eText)
                ' Works on clones so the parent is not changed when parent and child are the same
                ' entity.
                Dim anchor As Vector2d = .lTextAnchor.Clone
                Dim cPoint As Vector2d = .lControlPoint.Clone
                ' Left and right alignment swap unless the absolute dot product of the unit
                ' mirror line and the unit control direction is within 1e-4 of 1. Centered
                ' alignment never changes.
                Dim dProd As Double = VectorBase.Dot((point1 - point0), (.lControlPoint - .lTextAnchor)) / (VectorBase.Magnitude(point1 - point0) * VectorBase.Magnitude(.lControlPoint - .lTextAnchor))
                Dim newAlignment As Alignment = .lAlignment
                If System.Math.Abs(1 - System.Math.Abs(dProd)) > 0.0001 Then
                    Select Case newAlignment.H
                        Case HorizontalAlignmentEnum.Center
                        Case HorizontalAlignmentEnum.Left
                            newAlignment.H = HorizontalAlignmentEnum.Right
                        Case HorizontalAlignmentEnum.Right
                            newAlignment.H = HorizontalAlignmentEnum.Left
                    End Select
                End If
                ' Mirroring both points and then deriving the angle keeps the text readable; e.g.
                ' left-aligned text at angle 0 mirrored across a vertical line becomes
                ' right-aligned, its control point ends up left of the anchor, and flip -1 still
                ' yields angle 0.
                Vector2d.Mirror(anchor, point0, point1)
                Vector2d.Mirror(cPoint, point0, point1)

                et.lTextAnchor.CausesValidation = False
                Vector2d.Assign(anchor, et.lTextAnchor)
                et.lTextAnchor.CausesValidation = True

                et.lControlPoint.CausesValidation = False
                Vector2d.Assign(cPoint, et.lControlPoint)
                et.lControlPoint.CausesValidation = True

                et.lAlignment = newAlignment

                If et.lAlignment.H = HorizontalAlignmentEnum.Right Then
                    et.flip = -1
                Else
                    et.flip = 1
                End If

                ' The angle comes from the mirrored points rather than from the parent's angle,
                ' and the direction vector is reset to match it.
                et.lAngle = Vector2d.Angle(et.flip * (et.lControlPoint - et.lTextAnchor))
                et.lUnitVector.SetValues(System.Math.Cos(et.lAngle), System.Math.Sin(et.lAngle))
                et.EntityClass.CalculateLayoutBox(et)
            End With
        End Sub

        Public Overrides Sub Rotate(parent As IeEntity, child As IeEntity, centerPoint As Vector2d, angle As Double)
            With CType(parent, eText)
                With CType(child, eText)
                    ' The anchor is rotated about the center with validation off; the Angle setter
                    ' then adds the rotation, normalizes it and re-places the control point, so
                    ' the child must be open.
                    .TextLocation.CausesValidation = False
                    Vector2d.Assign(Vector2d.GetRotated(CType(parent, eText).TextLocation, centerPoint, angle), .TextLocation)
                    .TextLocation.CausesValidation = True
                    .Angle = CType(parent, eText).Angle + angle
                End With
            End With
        End Sub

        Public Overrides Sub Scale(parent As IeEntity, child As IeEntity, basePoint As Vector2d, scaleFactor As Double)
            PreTransform(eEntity.TransformTypeEnum.Scale, child)
            ' Scales the grips that are not constrained by another grip about the base point.
            Grip.Scale(cEntity.GetUnconstrainedGripPairs(parent, child), basePoint, scaleFactor)
            PostTransform(eEntity.TransformTypeEnum.Scale, child)
        End Sub

        Public Overrides Sub Translate(e As IeEntity, v As Vector2d)
            ' Moves only grip 0, which is the anchor; the control point is expected to follow
            ' through the anchor's validation and SyncControlPoint.
            VectorBase.Add(v, e.Grips(0).GrippedPoint)
        End Sub

        Public Overrides Sub Transform(e As IeEntity, tp As TransformProvider, inverse As Boolean, annoMetaScale As Double)
            With CType(e, eText)
                Dim mtx As Matrix
                If inverse Then
                    ' The inverse divides by the factors the forward path multiplies by; e.g.
                    ' scale 2 with annoMetaScale 1 changes width 15 to 30 and meta scale 1 to 2,
                    ' and the inverse restores them.
                    .lWidth /= tp.Scale
                    .lMetaScale /= tp.Scale * annoMetaScale
                    mtx = CType(tp.MatrixInv.Clone, Matrix)
                Else
                    .lWidth *= tp.Scale
                    .lMetaScale *= tp.Scale * annoMetaScale
                    mtx = CType(tp.Matrix.Clone, Matrix)
                End If

                ' Both points are transformed with validation off so neither handler re-projects a
                ' point before the other has moved.
                .lControlPoint.CausesValidation = False
                .lTextAnchor.CausesValidation = False
                Vector2d.Transform(.TextLocation, mtx)
                Vector2d.Transform(.ControlPoint, mtx)
                .lTextAnchor.CausesValidation = True
                .lControlPoint.CausesValidation = True

                ' A mirroring transform swaps left and right alignment, like Mirror, but without
                ' its parallel-line test.
                If tp.IsMirrored Then   ' Adjust the alignment.
                    If .lAlignment.H = HorizontalAlignmentEnum.Left Then
                        .lAlignment.H = HorizontalAlignmentEnum.Right
                    ElseIf .lAlignment.H = HorizontalAlignmentEnum.Right Then
                        .lAlignment.H = HorizontalAlignmentEnum.Left
                    End If
                End If

                If .lAlignment.H = HorizontalAlignmentEnum.Right Then
                    .flip = -1
                Else
                    .flip = 1
                End If
                ' As in Mirror, the angle and direction are derived from the transformed points,
                ' and then the layout is rebuilt.
                .lAngle = Vector2d.Angle(.flip * (.lControlPoint - .lTextAnchor))
                .lUnitVector.SetValues(System.Math.Cos(.lAngle), System.Math.Sin(.lAngle))
                CalculateLayoutBox(CType(e, eText))
            End With
        End Sub
#End Region

    End Class

#End Region

End Class
